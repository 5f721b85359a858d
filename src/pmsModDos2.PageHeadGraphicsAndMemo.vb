' Writes a three-row table header to file number 1, and provides helpers that pad text and split
' memo text into lines. HalfPageHeadGraphics sends a print-style escape code from Mytable900
' before each row. It draws the top and bottom border rows from a sorted copy of the column
' positions, and prints the captions in the caller's order. NoOfLinesMemo and LinesMemo scan text
' the same way, so the first can size the array that the second fills.
Option Strict Off
Option Explicit On

Imports ADODB.DataTypeEnum
Imports System.IO.File
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6
Partial Module pmsModDos2
	''' <summary>
	''' Returns the number of rows written, three, counted in local_y, which starts as Nothing and
	''' is added as zero.
	''' </summary>
	Public Function HalfPageHeadGraphics(ByRef InP As Object, ByRef Tabs() As Short, ByRef tval() As String) As Short
		On Error Resume Next
		'HalfPageHeadGraphics

		'** This function will create a double line head for the document **

		'		***************** HEADER FOR THD DOCUMENT ***********
		Dim local_counter As Object
		Dim I As Object
		Dim local_y As Object
		Dim bs As Object
		Dim f As Object
		Dim Start As Object
		Dim IT As Object
		Dim K As Object
		Dim MAT As Object
		Dim TMj As Object
		Dim SP As Object
		Dim sp1 As Object

		Dim x As Object
		Dim y As Object
		Dim Mysup As New Microsoft.VisualBasic.Compatibility.VB6.FixedLengthString(7)
		Dim MyInp As New Microsoft.VisualBasic.Compatibility.VB6.FixedLengthString(8)
		Dim Rise As New Microsoft.VisualBasic.Compatibility.VB6.FixedLengthString(5)
		Dim Grig As New Microsoft.VisualBasic.Compatibility.VB6.FixedLengthString(11)
		Dim MyId As New Microsoft.VisualBasic.Compatibility.VB6.FixedLengthString(11)

		x = Mytable1000.Fields("prefix").Value
		y = Mytable1000.Fields("suffix").Value
		PrintLine(1, Chr(27) & "6")

		If Mytable900.Fields("printmidstyle").Value = 1 Then
			Print(1, Chr(27) & "!" & Chr(1)) 'fat
		Else
			If Mytable900.Fields("printmidstyle").Value = 2 Then
				Print(1, Chr(27) & "!" & Chr(4)) 'underline
			Else
				If Mytable900.Fields("printmidstyle").Value = 3 Then
					Print(1, Chr(27) & "!" & Chr(0))
				End If
			End If
		End If

		Dim Tabsmy() As Short
		' The sorted copy makes the borders run left to right, while Tabs keeps its order for the
		' caption row. Index 0 is never read.
		Tabsmy = VB6.CopyArray(Tabs)
		For bs = 1 To UBound(Tabsmy)
			For f = 1 To bs - 1
				If Tabsmy(bs) < Tabsmy(f) Then
					Start = Tabsmy(bs)
					Tabsmy(bs) = Tabsmy(f)
					Tabsmy(f) = Start
				End If
			Next f
		Next bs

		K = 9999
		For IT = 1 To UBound(Tabsmy) 'min of valid values of the array
			If Tabsmy(IT) > K < K Then K = Tabsmy(IT)
		Next IT
		MAT = K
		TMj = 0
		I = 0
		SP = 2

		' Zero positions are skipped. The first junction is placed directly, and each later
		' junction is preceded by fill characters from SP to the column before it. Example:
		' positions 5 and 10 give a junction at 5, fills at 6 to 9, and a junction at 10.
		For sp1 = TMj + 1 To UBound(Tabsmy)
			If Tabsmy(sp1) > 0 Then
				If I = 0 Then
					Print(1, TAB(Tabsmy(sp1)), Chr(203))
					I = 1
				Else
					For local_counter = SP To Tabsmy(sp1) - 1
						Print(1, Chr(205))
					Next local_counter
					Print(1, TAB(Tabsmy(sp1)), Chr(203))
				End If
				SP = Tabsmy(sp1) + 1
			End If
		Next sp1
		local_y = local_y + 1

		If Mytable900.Fields("printmidstyle").Value = 1 Then
			Print(1, TAB(1), Chr(27) & "!" & Chr(1)) 'fat
		Else
			If Mytable900.Fields("printmidstyle").Value = 2 Then
				Print(1, TAB(1), Chr(27) & "!" & Chr(4)) 'underline
			Else
				If Mytable900.Fields("printmidstyle").Value = 3 Then
					Print(1, TAB(1), Chr(27) & "!" & Chr(0))
				End If
			End If
		End If

		I = 0
		' The first positive position only sets I, so its caption is not printed. Each later
		' column prints a separator and its tval text.
		For sp1 = 1 To UBound(Tabs)
			If Tabs(sp1) > 0 Then
				If I = 0 Then
					I = 1
				Else
					Print(1, TAB(Tabs(sp1)), Chr(186) & tval(sp1))
				End If
			End If
		Next sp1
		local_y = local_y + 1
		SP = 2
		I = 0
		TMj = 0

		If Mytable900.Fields("printmidstyle").Value = 1 Then
			Print(1, TAB(1), Chr(27) & "!" & Chr(1)) 'fat
		Else
			If Mytable900.Fields("printmidstyle").Value = 2 Then
				Print(1, TAB(1), Chr(27) & "!" & Chr(4)) 'underline
			Else
				If Mytable900.Fields("printmidstyle").Value = 3 Then
					Print(1, TAB(1), Chr(27) & "!" & Chr(0))
				End If
			End If
		End If


		For sp1 = TMj + 1 To UBound(Tabsmy)
			If Tabsmy(sp1) > 0 Then
				If I = 0 Then
					Print(1, TAB(Tabsmy(sp1)), Chr(202))
					I = 1
				Else
					For local_counter = SP To Tabsmy(sp1) - 1
						Print(1, Chr(205))
					Next local_counter
					Print(1, TAB(Tabsmy(sp1)), Chr(202))
				End If
				SP = Tabsmy(sp1) + 1
			End If
		Next sp1
		Print(1, TAB(1), Chr(27) & "!" & Chr(0))
		local_y = local_y + 1
		HalfPageHeadGraphics = local_y
	End Function

	Public Function AlignLeft(ByRef TXT As String, ByRef within As Short) As Object
		Dim diaf As Object
		Dim tm As Object
		' Width is measured on the trimmed text, but the untrimmed text is padded. For example,
		' "ab " within 5 gives diaf 3 and a six-character result. Longer text is returned uncut.
		tm = Len(LTrim(RTrim(TXT)))
		diaf = within - tm
		If diaf > 0 Then
			AlignLeft = TXT & Space(diaf)
		Else
			AlignLeft = TXT
		End If
	End Function

	Public Function NoOfLinesMemo(ByRef Tempx As Object) As Object
		Dim tl As Object
		Dim icount As Object
		Dim tpos As Object
		icount = 1
		tl = 1
		' Counts vbCr marks plus one, stepping two characters past each mark to skip the CRLF
		' pair. Empty input gives 1, and "a" & vbCrLf gives 2.
		Do While icount <= (Len(Tempx) - 1)
			tpos = InStr(icount, Tempx, vbCr)
			If tpos > 0 Then
				tl = tl + 1
				icount = tpos + 2
			Else
				Exit Do
			End If
		Loop 
		NoOfLinesMemo = tl
	End Function

	Public Function LinesMemo(ByRef Tempx As Object, ByRef PnAr() As String) As Object
		On Error Resume Next
		'LinesMemo
		'fills an array with the pieces of text that are separated by enter
		'used for memo records mostly for the lines that appear in the print out

		Dim icount As Object
		Dim tl As Object
		Dim M As Object
		icount = 1
		M = 1
		' PnAr must already be large enough, for example sized from NoOfLinesMemo. On Error Resume
		' Next swallows writes past its end.
		Do While icount <= (Len(Tempx) - 1)
			tl = InStr(icount, Tempx, vbCr)
			If tl > 0 Then
				PnAr(M) = Mid(Tempx, icount, tl - icount)
				M = M + 1
				icount = tl + 2
			Else
				' Text with no vbCr becomes one trimmed line, while split lines keep their spaces.
				If M = 1 Then PnAr(M) = LTrim(RTrim(Tempx))
				Exit Do
			End If
		Loop 
		' Stores the text after the last vbCr. A trailing CRLF adds nothing here.
		If M > 1 And icount <= Len(Tempx) Then PnAr(M) = Mid(Tempx, icount)
	End Function
End Module
