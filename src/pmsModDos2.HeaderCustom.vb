' Prints invoice heading blocks to printer file number 1, which must already be open, using layout
' settings from the current row of Mytable900. HeaderDosGeneralCustom reads a text template from
' the headline10 field and splits it into lines. It expands each "~"-terminated field formula into
' a value from ParaMeterValue, formats it with TextStyle and prints it at its tab column.
' InvoicePrintDosGeneral4444HalfPageHead prints the product table's caption row between two dash
' rules. When page2 is set, it repeats each band at a second horizontal offset.
Option Strict Off
Option Explicit On

Imports ADODB
Imports Microsoft.VisualBasic.Compatibility.VB6
Partial Module pmsModDos2

    ''' <summary>
    ''' Returns the headersize field of Mytable900 on every path, so callers get the configured
    ''' header height, not a count of printed lines. When fmtp is 1 the layout prints with empty
    ''' values; MyTempSale is only passed on to ParaMeterValue.
    ''' </summary>
    Public Function HeaderDosGeneralCustom(Optional ByRef MyTempSale As Recordset = Nothing, Optional ByRef fmtp As Short = 0)

        ' With Resume Next, a malformed formula does not stop printing. For example, fewer than
        ' three commas gives a negative Mid length; that statement is skipped and its variable
        ' keeps the value it had before.
        On Error Resume Next
        Dim count As Object
        Dim TildePos, X, Y, ScanPos As Object
        Dim HeaderLineText As Object
        Dim ParamName As String
        Dim Style As Object
        Dim ValueParameter As String
        Dim Formula As Object
        Dim TempString As FixedLengthString = New FixedLengthString(25)
        Dim NextA As Object
        Dim TabPos As Object
        Dim FieldWidth As Short
        Dim RedoRecSet As Recordset = New Recordset
        Dim CommaPos As Integer
        Dim HeadersAll(0 To 100) As Object
        Dim HEDLOOPCOUNTER As Short
        Dim WidthText As Object
        Dim Justify As Object
        Dim PrintText As String
        Dim HeaderText As Object


        count = 1
        Dim headersize As Object
        HeaderText = SafeDosFieldString(Mytable900, "headline10", "")
        ' An empty template prints nothing and only reports the configured height.
        If Len(HeaderText) = 0 Then
            HeaderDosGeneralCustom = Mytable900.Fields("headersize").Value()
        Else

            Dim strcom As String
            strcom = Interaction.Command()
            Dim spmode As String
            If InStr(strcom, "@") > 0 Then
                spmode = Split(strcom, "@")(1)
            Else
                spmode = ""
            End If

            X = 1
            HeaderText = LTrim(RTrim(HeaderText))
            ' Splits the template at each carriage return into HeadersAll, starting at index 1.
            ' Each stored line runs from X through the character after the CR (Y - X + 2
            ' characters), and X then jumps past the CR LF pair. For "A~" & vbCrLf & "B~" &
            ' vbCrLf, the first pass has X=1 and Y=3, and the second has X=5 and Y=7. Text after
            ' the last CR is not collected.
            While X <= Len(HeaderText) - 1
                Y = InStr(CInt(X), HeaderText, Chr(13))
                If Y > 0 Then
                    If X = 1 Then
                        HeadersAll(count) = Mid(LTrim(RTrim(HeaderText)), CInt(X), CInt(Y - (X - 2)))
                    Else
                        HeadersAll(count) = Mid(LTrim(RTrim(HeaderText)), CInt(X), CInt(Y - (X - 2)))
                    End If
                    X = Y + 2
                    count = count + 1
                Else
                    Exit While
                End If
            End While
            ' count ends one past the last stored line, so the final pass reads an empty element
            ' and prints nothing.
            For HEDLOOPCOUNTER = 1 To count
                HeaderLineText = HeadersAll(HEDLOOPCOUNTER)
                X = Len(HeaderLineText)
                ScanPos = 1
                While ScanPos < X
                    ' Each "~" closes one formula, which is the text from ScanPos up to the tilde;
                    ' scanning resumes just after it. Anything after a line's last tilde,
                    ' including its line break, is never printed.
                    TildePos = InStr(CInt(ScanPos), CStr(HeaderLineText), "~")
                    If TildePos > 0 Then
                        Formula = Mid(HeaderLineText, CInt(ScanPos), CInt(TildePos - ScanPos))
                        ScanPos = TildePos + 1
                        ' A formula has the form Name,Tab,Style,WidthJustify. For "INVNO,10,B,12R"
                        ' this gives ParamName "INVNO", TabPos "10" and Style "B". WidthText is
                        ' "12R", FieldWidth is 12 because Val stops at the letter, and Justify is
                        ' "R".
                        CommaPos = InStr(1, Formula, ",")
                        ParamName = Mid(Formula, 1, CommaPos - 1)
                        NextA = CommaPos + 1
                        CommaPos = InStr(CInt(NextA), Formula, ",")
                        TabPos = Mid(Formula, CInt(NextA), CInt(CommaPos - NextA))
                        NextA = CommaPos + 1
                        CommaPos = InStr(CInt(NextA), Formula, ",")
                        Style = Mid(Formula, CInt(NextA), CInt(CommaPos - NextA))
                        NextA = CommaPos + 1

                        FieldWidth = Val(Mid(Formula, CInt(NextA), Len(Formula) - CommaPos))
                        WidthText = Mid(Formula, CInt(NextA), Len(Formula) - CommaPos)
                        Justify = Right(WidthText, 1)
                        NextA = CommaPos + 1
                        ValueParameter = ""

                        ' When fmtp is 1 the value stays empty, so each position prints only what
                        ' TextStyle makes of an empty string.
                        If fmtp = 1 Then
                        Else
                            ValueParameter = CStr(ParaMeterValue(ParamName, FieldWidth, MyTempSale))
                        End If
                        ' The rule names listed here, such as DASH and SLINE, keep the full value
                        ' from ParaMeterValue; every other value is cut to FieldWidth.
                        If UCase(ParamName) = "DASH" Then
                            ValueParameter = ValueParameter
                        ElseIf UCase(ParamName) = "DDASH" Then
                            ValueParameter = ValueParameter
                        ElseIf UCase(ParamName) = "GDASH" Then
                            ValueParameter = ValueParameter
                        ElseIf UCase(ParamName) = "GDDASH" Then
                            ValueParameter = ValueParameter
                        ElseIf UCase(ParamName) = "SLINE" Then
                            ValueParameter = ValueParameter
                        ElseIf UCase(ParamName) = "SLINE1" Then
                            ValueParameter = ValueParameter
                        ElseIf UCase(ParamName) = "SDASH" Then
                            ValueParameter = ValueParameter
                        ElseIf UCase(ParamName) = "SDDASH" Then
                            ValueParameter = ValueParameter
                        Else
                            ' "R" keeps the rightmost FieldWidth characters and any other final
                            ' character keeps the leftmost. For example, "123456" with width 4
                            ' gives "3456" or "1234".
                            If UCase(Justify) = "R" Then
                                ValueParameter = Right(ValueParameter, CInt(FieldWidth))
                            Else
                                ValueParameter = Mid(ValueParameter, 1, CInt(FieldWidth))
                            End If
                        End If

                        PrintText = ""
                        PrintText = TextStyle(ValueParameter, Style, FieldWidth)
                        ' TabPos is text compared with 0 through late binding, and a column of 0
                        ' or less prints at the current position. Print does not end the line, so
                        ' consecutive fields share it.
                        If TabPos > 0 Then
                            Print(1, TAB(CShort(TabPos)), PrintText)
                        Else
                            Print(1, PrintText)
                        End If

                    Else
                        ScanPos = ScanPos + 1
                    End If
                End While
            Next

            ' The loop counter value is replaced at once by the configured headersize, which is
            ' what gets returned.
            headersize = HEDLOOPCOUNTER
            headersize = Mytable900.Fields("headersize").Value()
            HeaderDosGeneralCustom = headersize
        End If

    End Function

    ''' <summary>
    ''' Prints a dash rule, a caption row and another dash rule. Tabs(i) is the column for caption
    ''' tval(i); index 0 is never read and entries of 0 or less are skipped. InP is the invoice
    ''' number looked up in Sale.
    ''' </summary>
    Public Function InvoicePrintDosGeneral4444HalfPageHead(ByRef InP As Object, ByRef Tabs() As Short, ByRef tval() As String, Optional ByRef Dis_Count As Object = Nothing) As Short
        '----------------------------------------------------------------------------------------------
        'PRODUCT NAME AND PRINTING THE CENTER VOL AVG DISCOUNT GST BASIC SERVICE ICAMT ODCAMIT OTHER CESS ADDL CESS AMOUNT
        '--------------------------------------------------------------------------------------------------------------------------------------
        On Error Resume Next
        Dim TabVal As Object
        Dim LoopCounter As Object
        Dim TempQty As New FixedLengthString(7)
        Dim TempVol As New FixedLengthString(8)
        Dim TempAvg As New FixedLengthString(5)
        Dim TempDis As New FixedLengthString(11)
        Dim tempxx As New FixedLengthString(11)
        Dim profcode As Integer = 0
        Dim Mytemp10 As Recordset = New Recordset
        If Mytemp10.State = 1 Then Mytemp10.Close()
        ' Single quotes in the invoice number are doubled so it stays one SQL string literal.
        Mytemp10.Open("Select pcode From Sale Where invno='" & Replace(InP & "", "'", "''") & "'", asModSaleInvoicePrint.GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        profcode = Mytemp10.Fields("pcode").Value
        If Mytemp10.State = 1 Then Mytemp10.Close()
        Dim suffix, prefix As Object
        prefix = Mytable1000.Fields("prefix").Value
        suffix = Mytable1000.Fields("suffix").Value


        ' ESC ! with a zero argument resets the printer's print-mode flags, so styles from earlier
        ' output do not carry into the rule.
        Print(1, TAB(1), Chr(27) & "!" & Chr(0))

        Print(1, New String("-"c, Mytable900.Fields("prodlinesize").Value))

        ' When page2 is set, a second copy of the band starts at page2posline for rules, or at
        ' page2pos plus each tab for captions. TAB moves to the next line if that column has
        ' already been passed.
        If Mytable900.Fields("page2").Value = True Then
            Dim PosX As Object
            PosX = Mytable900.Fields("page2posline").Value
            Print(1, TAB(CShort(PosX)), New String("-"c, Mytable900.Fields("prodlinesize").Value))
        End If

        ' LoopCounter starts as Nothing, which late-bound addition treats as 0, so the three
        ' increments make the function return 3.
        LoopCounter = LoopCounter + 1

        ' A printmidstyle of 5 skips PrintStyle, so the captions stay in the mode just reset.
        If Mytable900.Fields("printmidstyle").Value <> 5 Then
            PrintStyle()
        End If
        For TabVal = 1 To UBound(Tabs)
            If Tabs(TabVal) > 0 Then
                If Mytable900.Fields("hline").Value = False Then
                    Print(1, TAB(CShort(Tabs(TabVal))), tval(TabVal))
                Else
                    ' When hline is set, a "|" goes before each caption and one after the last,
                    ' drawing column separators.
                    Print(1, TAB(CShort(Tabs(TabVal))), "|" & tval(TabVal))
                End If
            End If
        Next
        If (Mytable900.Fields("hline").Value) = False Then
        Else
            Print(1, "|")
        End If
        If Mytable900.Fields("page2").Value = True Then
            Dim page2PosX As Object
            page2PosX = Mytable900.Fields("page2pos").Value
            For TabVal = 1 To UBound(Tabs)
                If Tabs(TabVal) > 0 Then
                    If Mytable900.Fields("hline").Value = False Then
                        Print(1, TAB(CShort(page2PosX + Tabs(TabVal))), tval(TabVal))
                    Else
                        Print(1, TAB(CShort(page2PosX + Tabs(TabVal))), "|" & tval(TabVal))
                    End If
                End If
            Next
            If (Mytable900.Fields("hline").Value) = False Then
            Else
                Print(1, "|")
            End If
        End If
        LoopCounter = LoopCounter + 1

        Print(1, TAB(1), Chr(27) & "!" & Chr(0))
        Print(1, New String("-"c, Mytable900.Fields("prodlinesize").Value))

        If Mytable900.Fields("page2").Value = True Then
            Dim PosX As Object
            PosX = Mytable900.Fields("page2posline").Value
            Print(1, TAB(CShort(PosX)), New String("-"c, Mytable900.Fields("prodlinesize").Value))
        End If
        LoopCounter = LoopCounter + 1

        ' The late-bound count of 3 is converted to the Short return type.
        Return LoopCounter

    End Function


End Module
