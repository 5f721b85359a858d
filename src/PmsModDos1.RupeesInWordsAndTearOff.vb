' Spells computed rupee amounts in words, totals transfer-out MRP, counts cases on sale or
' transfer-out invoices, and feeds blank lines for tear-off printing. RSINWORDS evaluates an
' expression whose !name:param! tokens are resolved through ParaMeterValue, then builds the
' wording from RupeesInWords calls. The invoice totals read detail rows through GlobalConnection.
' Case counting depends on the current row of Mytable900, and tear-off feeding on the current row
' of Mytable328, so both must be positioned before these are called.
Option Strict Off
Option Explicit On
Imports ADODB
Imports System.Data.OleDb
Imports System.Data.SqlClient
Partial Module PmsModDos1

	''' <summary>
	''' Scans d1 one character at a time and applies + - * / strictly left to right, with no
	''' precedence; errors are skipped by On Error Resume Next. Example: "!a:b!+5" with
	''' ParaMeterValue("a-&gt;b") returning 100.5 gives s = 105.5 and "Rupees &lt;105 in words&gt;
	''' and Paise &lt;50 in words&gt; Only."
	''' </summary>
	Function RSINWORDS(ByRef d1 As Object, Optional ByRef MyTempSale As Recordset = Nothing) As Object
		On Error Resume Next
		Dim xx As Object
		Dim a As Object
		Dim x As Object
		Dim i As Object
		Dim n As Object
		Dim r As Double
		Dim s As Double
		Dim t As String
		Dim v As String
		Dim z As Object
		Dim aa As Object

		xx = d1

		For i = 1 To Len(xx)
			If Mid(xx, i, 1) = "!" Then
				' The token runs up to the next "!"; if there is none, n keeps whatever characters
				' were already gathered.
				x = InStr(i + 1, xx, "!")
				If x > 0 Then
					n = Mid(xx, i + 1, x - (i + 1))
				End If

				If Len(n) > 0 Then
					a = InStr(n, ":")
					If a > 0 Then
						Dim p1 As Object, p2 As Object, wkstr As String, value As Short
						p1 = Mid(n, 1, a - 1)
						p2 = Mid(n, a + 1)
						wkstr = p1 & "->" & p2
						value = 20
						' A name:param token is looked up as "name->param" with a fixed value
						' argument of 20.
						r = ParaMeterValue(wkstr, value, MyTempSale)
						z = r
					Else
						z = n
					End If

					If Len(t) > 0 Then
						Select Case t
							Case "+"
								s = s + z
							Case "-"
								s = s - z
							Case "*"
								s = s * z
							Case "/"
								s = s / z
							Case Else
						End Select

						t = ""
						i = ""
					Else
						s = r
					End If

					' Moves the loop index to the closing "!" so scanning resumes after the token;
					' with no closing "!", it jumps to the end and stops the loop.
					If x > 0 Then
						i = x
					Else
						i = Len(xx)
					End If
					n = ""
				End If
			Else
				aa = Mid(xx, i, 1)
				Select Case aa
					Case "+"
						t = aa
					Case "-"
						t = aa
					Case "*"
						t = aa
					Case "/"
						t = aa
					Case Else
						' Characters outside "!" tokens build up a literal operand in n.
						n = n & aa
				End Select
			End If
		Next


		' A plain literal after the last operator, such as the 5 in "!a:b!+5", is only applied
		' here, after the loop.
		If Len(t) > 0 And Len(n) > 0 Then
			Select Case t
				Case "+"
					s = s + n
				Case "-"
					s = s - n
				Case "*"
					s = s * n
				Case "/"
					s = s / n
				Case Else
			End Select
		End If

		aa = s
		x = aa
		' Keeps the fraction as two-decimal text, so 105.5 gives "0.50" and the paise figure
		' becomes 50.
		a = Format(aa - Int(aa), "########0.00")

		xx = "Rupees "
		If a <> 0 Then
			i = Int(aa)
			RupeesInWords(i, v)
			xx = xx & v & " and Paise "
			i = CLng(a * 100)
			RupeesInWords(i, v)
			xx = xx & v & " Only."
		Else
			i = aa
			RupeesInWords(i, v)
			aa = i
			xx = xx & v & " Only."
		End If

		RSINWORDS = xx
	End Function

    ''' <summary>
    ''' Sums mrp × quantity over every transferoutdetail row of the invoice, with leading spaces
    ''' trimmed and quotes doubled in invno. With no rows the result is "0.00".
    ''' </summary>
    Function RG_ToutMrpTotal(ByRef invno As String, ByRef constr As String)
        Dim Mytable1 As Recordset
        Dim i As Object

        Mytable1 = New Recordset
        ' A static cursor (type 3) is opened so that RecordCount holds a real count.
        Mytable1.Open("select transferoutdetail.* from transferoutdetail where invno ='" & Replace(LTrim(invno), "'", "''") & "' order by recpos", GlobalConnection, 3, -1)
        If Mytable1.RecordCount > 0 Then

            Mytable1.MoveFirst()
            i = 0
            While Mytable1.EOF = False
                i = i + Mytable1.Fields("mrp").Value * Mytable1.Fields("quantity").Value
                Mytable1.MoveNext()
            End While

        End If
        Mytable1.Close()
        RG_ToutMrpTotal = Format(i, "######0.00")
    End Function

	''' <summary>
	''' Adds up cases for a SALE or TOUT invoice, where each row's units are quantity + freequantity
	''' + repqty.
	''' </summary>
	Function SaleTotalCases(ByRef stype As String, ByRef constr As String, ByRef s_t_invno As String) As Object

		Dim g As Object
		Dim k As Object
		Dim cas As Object
		Dim mp1 As Object
		Dim mpunit As Object
		Dim localsalerecord As Object
		Dim puqty As Object
		Dim squantity As Object
		Dim sfreequantity As Object
		Dim srepqty As Object
		Dim sno1 As Object
		Dim Mytable1 As Recordset
		Dim i As Object
		Dim j As Object
		Dim fTotQty As Object

		Dim noofcase As Object
		Dim T1 As Object
		Dim T2 As Object
		Dim T3 As Object

		Dim Inditems As String
		Mytable1 = New Recordset
		If stype = "SALE" Then
			localsalerecord = s_t_invno
			Mytable1.Open("select saledetail.pno1,saledetail.quantity,saledetail.freequantity,saledetail.repqty, product.noofcase from saledetail left join product on saledetail.pno1=product.pno1 where saledetail.invno = '" & Replace(localsalerecord, "'", "''") & "' order by recpos", GlobalConnection, 3, -1)
		ElseIf stype = "TOUT" Then
			localsalerecord = s_t_invno
			Mytable1.Open("select transferoutdetail.pno1,transferoutdetail.quantity,transferoutdetail.freequantity,transferoutdetail.repqty, product.noofcase from transferoutdetail left join product on transferoutdetail.pno1=product.pno1 where transferoutdetail.invno = '" & Replace(localsalerecord, "'", "''") & "' order by recpos", GlobalConnection, 3, -1)
		End If

		j = 0
		j = Mytable1.RecordCount
		If Val(j) > 0 Then
			Mytable1.MoveFirst()
			i = 0
			While Mytable1.EOF = False
				i = i + (Mytable1.Fields("quantity").Value + Mytable1.Fields("freequantity").Value + Mytable1.Fields("repqty").Value)
				noofcase = 0
				noofcase = Mytable1.Fields("noofcase").Value


				If Mytable900.Fields("casecalculation").Value = False Then
					If Val(noofcase) > 0 Then
						' With casecalculation off, an exact multiple adds only its quotient.
						' Otherwise the quotient goes to T1 and the remainder to fTotQty, so 25
						' units at 12 per case add 2 cases and 1 loose unit.
						If (Mytable1.Fields("quantity").Value + Mytable1.Fields("freequantity").Value + Mytable1.Fields("repqty").Value) / noofcase = Int((Mytable1.Fields("quantity").Value + Mytable1.Fields("freequantity").Value + Mytable1.Fields("repqty").Value) / noofcase) Then
							T1 = T1 + Val(LTrim(RTrim(Str(CDbl(Format((Mytable1.Fields("quantity").Value + Mytable1.Fields("freequantity").Value + Mytable1.Fields("repqty").Value) / noofcase, "########0"))))))
						Else
							T3 = Int((Mytable1.Fields("quantity").Value + Mytable1.Fields("freequantity").Value + Mytable1.Fields("repqty").Value) / noofcase)
							T2 = (Mytable1.Fields("quantity").Value + Mytable1.Fields("freequantity").Value + Mytable1.Fields("repqty").Value) Mod noofcase
							T1 = T1 + Val(T3)
							fTotQty = fTotQty + Val(T2)
						End If


					Else
						' If noofcase is zero or negative, units are multiplied by its negation,
						' so a zero noofcase adds nothing.
						T1 = T1 + Val(LTrim(RTrim(Str(CDbl(Format((Mytable1.Fields("quantity").Value + Mytable1.Fields("freequantity").Value + Mytable1.Fields("repqty").Value) * (noofcase * -1), "########0.00"))))))
					End If
				ElseIf Mytable900.Fields("casecalculation").Value = True Then
					' With casecalculation on, every row is split into whole cases plus loose
					' units, with no noofcase check.
					T3 = Int((Mytable1.Fields("quantity").Value + Mytable1.Fields("freequantity").Value + Mytable1.Fields("repqty").Value) / noofcase)
					T2 = (Mytable1.Fields("quantity").Value + Mytable1.Fields("freequantity").Value + Mytable1.Fields("repqty").Value) Mod noofcase
					T1 = T1 + Val(T3)
					fTotQty = fTotQty + Val(T2)
				End If
				Mytable1.MoveNext()
			End While
			' ActualCases returns whole cases only; otherwise loose units are appended, as in
			' "2-1". With no rows, nothing is assigned to the return value.
			If Mytable900.Fields("ActualCases").Value = True Then
				SaleTotalCases = T1
			Else
				If Val(fTotQty) > 0 Then
					SaleTotalCases = T1 & "-" & fTotQty
				Else
					SaleTotalCases = T1
				End If

			End If
		End If
		' The recordset is closed only if it was opened, since a stype other than SALE or TOUT
		' opens nothing.
		If Mytable1.State = ObjectStateEnum.adStateOpen Then
			Mytable1.Close()
		End If

	End Function
    ''' <summary>
    ''' When tearoff is set, writes notearspace line feeds to file number 1, which must already be
    ''' open; errors are suppressed.
    ''' </summary>
    Sub TearOffPrint()
        On Error Resume Next
        Dim i As Object
        Dim k As Object
        If Mytable328.Fields("tearoff").Value = True Then
            For i = 1 To Mytable328.Fields("notearspace").Value
                Print(1, Chr(10))
            Next i
        End If
    End Sub
End Module
