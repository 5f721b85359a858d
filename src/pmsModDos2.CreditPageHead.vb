' Writes a column-heading block to file number 1 and returns a line count to the caller. A row of
' dashes, a row of headings and another row of dashes are written in that order. When the "page2"
' setting is on, each row is repeated further along the same line at an offset read from
' Mytable900. The settings come from the shared Mytable900 record, which must already be
' positioned.
Imports Microsoft.VisualBasic.Compatibility

Partial Module pmsModDos2
    Public Function CreditPrintDosGeneral4444HalfPageHead(ByRef InP As Object, ByRef Tabs() As Short, ByRef tval() As String) As Short
        ' Any failing field read or write is skipped and execution continues with the next
        ' statement.
        On Error Resume Next

        Dim i As Object
        Dim llinelength As Object
        Dim Locnum As Object
        Dim tline1 As New VB6.FixedLengthString(7)
        Dim tline2 As New VB6.FixedLengthString(8)
        Dim tline3 As New VB6.FixedLengthString(5)
        Dim tline4 As New VB6.FixedLengthString(11)
        Dim tline5 As New VB6.FixedLengthString(11)
        Dim tPrefix As Object
        Dim tsuffix As Object
        tPrefix = Mytable1000.Fields("prefix").Value
        tsuffix = Mytable1000.Fields("suffix").Value

        ' TAB(1) moves output to a new line when the current column is already past column 1.
        Print(1, TAB(1), ChrW(27) & "!" & ChrW(0))
        Print(1, New String("-"c, Mytable900.Fields("prodlinesize").Value))
        If Mytable900.Fields("page2").Value = True Then
            Locnum = Mytable900.Fields("page2posline").Value
            Print(1, TAB(Locnum), New String("-"c, Mytable900.Fields("prodlinesize").Value))
        End If
        llinelength = llinelength + 1
        PrintStyle()
        ' Index 0 is skipped, and only entries with a positive tab are printed. For example, Tabs
        ' {0,5,20} places tval(1) at column 5 and tval(2) at column 20.
        For i = 1 To UBound(Tabs)

            If Tabs(i) > 0 Then
                If Mytable900.Fields("hline").Value = False Then
                    Print(1, TAB(Tabs(i)), tval(i))
                Else
                    Print(1, TAB(Tabs(i)), "|" & tval(i))
                End If
            End If
        Next i
        If Mytable900.Fields("hline").Value = False Then
        Else
            Print(1, "|")
        End If
        If Mytable900.Fields("page2").Value = True Then
            Locnum = Mytable900.Fields("page2pos").Value
            ' The second copy uses the same tabs shifted by page2pos, so 5 becomes 45 when
            ' page2pos is 40.
            For i = 1 To UBound(Tabs)
                If Tabs(i) > 0 Then
                    If Mytable900.Fields("hline").Value = False Then
                        Print(1, TAB(Locnum + Tabs(i)), tval(i))
                    Else
                        Print(1, TAB(Locnum + Tabs(i)), "|" & tval(i))
                    End If
                End If
            Next i
            If Mytable900.Fields("hline").Value = False Then
            Else
                Print(1, "|")
            End If
        End If
        llinelength = llinelength + 1
        Print(1, TAB(1), ChrW(27) & "!" & ChrW(0))
        Print(1, New String("-"c, Mytable900.Fields("prodlinesize").Value))
        If Mytable900.Fields("page2").Value = True Then
            Locnum = Mytable900.Fields("page2posline").Value
            Print(1, TAB(Locnum), New String("-"c, Mytable900.Fields("prodlinesize").Value))
        End If
        llinelength = llinelength + 1

        ' There are three increments, so the function returns 3.
        CreditPrintDosGeneral4444HalfPageHead = llinelength
    End Function

End Module
