' Prints an outstanding-dues statement for one party code to file number 1, which must already be
' open for output. It runs only when Mytable3 holds records. It first lists unpaid distribution
' rows from openingbalance, then unpaid sale and transfer-out invoices. Both sections feed one
' shared row counter c and three shared running totals, so the closing total line covers every row
' printed. Because of On Error Resume Next, a failing line is skipped silently and printing
' carries on.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.Compatibility

Partial Module pmsModDos2
    ''' <summary>
    ''' Returns c, the number of lines counted, only when c is above zero; otherwise the Object
    ''' result is left unset.
    ''' </summary>
    Public Function SaleOutstandingPartyPrint4444(ByRef pcode) As Object
        On Error Resume Next

        Dim i, c As Object
        Dim e As New ADODB.Recordset
        Dim Tsales, TextAmount, TextPaid, TextDues, Tpaid, Tdues, Tamount, Error_Renamed, Tcount, Pcount, Scount As Object
        Dim DueDays As Short
        Dim Tot(11) As String
        ' A 12-character buffer: RSet right-aligns each amount or heading inside it, so "Paid"
        ' becomes eight spaces plus "Paid" and the columns at tabs 43, 56 and 70 line up.
        Dim x As New VB6.FixedLengthString(12)
        Dim Rs, R3 As ADODB.Recordset
        Tsales = 0
        TextAmount = 0
        TextPaid = 0
        TextDues = 0
        Tpaid = 0
        Tdues = 0
        Tamount = 0
        Error_Renamed = 0
        i = 0
        Tcount = 0
        Pcount = 0
        Scount = 0
        c = 0

        Rs = New ADODB.Recordset
        R3 = New ADODB.Recordset
        If Mytable3.RecordCount > 0 Then
            With R3
                ' Str puts a leading space before a positive number, so the party code is trimmed
                ' before it goes into the query text. Only rows with paid still below dramount are
                ' fetched.
                .Open("select openingbalance.* from  openingbalance where ((paid < dramount) and (pcode=" & LTrim(RTrim(Str(pcode))) & ") and type='Distribution') order by date,no1", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic)

                If .RecordCount > 0 Then
                    .MoveFirst()
                    ' Counting the header here makes c nonzero, which stops the sales section from
                    ' printing a second header. With two opening rows, c ends at 3.
                    c = c + 1
                    Print(1, TAB(1), Chr(18) & Chr(15))
                    PrintLine(1, TAB(1), "Total Outstanding:")
                    Print(1, TAB(1), New String("=", 80))
                    Print(1, TAB(2), "Type", TAB(15), "Inv. Dt.", TAB(25), "Due Dt.", TAB(35), "Days")
                    x.Value = RSet("Gross", Len(x.Value))
                    Print(1, TAB(43), x.Value)
                    x.Value = RSet("Paid", Len(x.Value))
                    Print(1, TAB(56), x.Value)
                    x.Value = RSet("Dues", Len(x.Value))
                    Print(1, TAB(70), x.Value)
                    Print(1, TAB(1), New String("-", 80))
                    While Not .EOF
                        c = c + 1
                        ' Resetting first means that if the day count below fails, for example by
                        ' overflowing a Short, the skipped line leaves 0 and no days are printed.
                        DueDays = 0
                        ' This is the whole-day gap from the due date to today. It is positive
                        ' only when the row is overdue: due ten days ago gives 10, and a future
                        ' due date prints nothing.
                        DueDays = Today.ToOADate() - CDate(.Fields("duedate").Value).ToOADate()
                        PrintLine(1, TAB(1), "O-Dist-" & LTrim(RTrim(.Fields("no1").Value)))
                        Print(1, TAB(15), Format(.Fields("date").Value, "dd/MM/yy"))
                        Print(1, TAB(25), Format(.Fields("duedate").Value, "dd/MM/yy"))
                        If DueDays > 0 Then Print(1, TAB(35), DueDays)
                        x.Value = RSet(Format(.Fields("dramount").Value, "########0.00"), Len(x.Value))
                        Print(1, TAB(43), x.Value)
                        ' All three totals run across both sections, so the final line sums
                        ' opening rows and invoices together.
                        TextAmount = TextAmount + .Fields("dramount").Value
                        x.Value = RSet(Format(.Fields("paid").Value, "########0.00"), Len(x.Value))
                        Print(1, TAB(56), x.Value)
                        TextPaid = TextPaid + .Fields("paid").Value
                        x.Value = RSet(Format(.Fields("dramount").Value - .Fields("paid").Value, "########0.00"), Len(x.Value))
                        Print(1, TAB(70), x.Value)
                        TextDues = TextDues + .Fields("dramount").Value - .Fields("paid").Value
                        .MoveNext()
                    End While
                    ' The control bytes written before the block are sent again in reverse order
                    ' after it.
                    Print(1, Chr(15) & Chr(18))
                End If

            End With
            If R3.State = 1 Then R3.Close()
            ' Rs has not been opened yet, so the state check avoids closing a closed recordset.
            If Rs.State = 1 Then Rs.Close()

            With Rs
                ' UNION merges unpaid sale and transferout rows for the party into one list
                ' ordered by invoice date and number.
                .Open("(select type,invno,invdate,lrdate,duedate,gross,paid from  sale where (paid < gross) and (pcode=" & LTrim(RTrim(Str(pcode))) & ")) union (select type,invno,invdate,lrdate,duedate,gross,paid from  transferout where (paid < gross) and (pcode=" & LTrim(RTrim(Str(pcode))) & ")) order by invdate,invno", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic)

                If .RecordCount > 0 Then
                    .MoveFirst()
                    Print(1, TAB(1), Chr(18) & Chr(15))
                    ' The header appears here only when the opening-balance section printed
                    ' nothing.
                    If c = 0 Then
                        PrintLine(1, TAB(1), "Sales Outstanding:")
                        Print(1, TAB(1), New String("=", 80))
                        Print(1, TAB(2), "Type", TAB(15), "Inv. Dt.", TAB(25), "Due Dt.", TAB(35), "Days")
                        x.Value = RSet("Gross", Len(x.Value))
                        Print(1, TAB(43), x.Value)
                        x.Value = RSet("Paid", Len(x.Value))
                        Print(1, TAB(56), x.Value)
                        x.Value = RSet("Dues", Len(x.Value))
                        Print(1, TAB(70), x.Value)
                        Print(1, TAB(1), New String("-", 80))
                    End If
                    While Not .EOF
                        c = c + 1
                        If .Fields("type").Value = "SALE" Then
                            ' For sale rows, the numberd of that invoice is looked up. A positive
                            ' numberd is printed in place of invno.
                            OpenDosByValues(e, "select numberd from sale where invno=?", .Fields("invno").Value)
                            If e.Fields("numberd").Value > 0 Then
                                Print(1, TAB(1), "Sale-" & LTrim(RTrim(Str(e.Fields("numberd").Value))))
                            Else
                                Print(1, TAB(1), "Sale-" & LTrim(RTrim(.Fields("invno").Value)))
                            End If
                        Else
                            Print(1, TAB(1), "Tout-" & LTrim(RTrim(Str(.Fields("invno").Value))))
                        End If
                        Print(1, TAB(15), Format(.Fields("invdate").Value, "dd/MM/yy"))
                        Print(1, TAB(25), Format(.Fields("duedate").Value, "dd/MM/yy"))
                        DueDays = 0
                        DueDays = Today.ToOADate() - CDate(.Fields("duedate").Value).ToOADate()
                        If DueDays > 0 Then Print(1, TAB(35), DueDays)
                        x.Value = RSet(Format(.Fields("gross").Value, "########0.00"), Len(x.Value))
                        Print(1, TAB(43), x.Value)
                        TextAmount = TextAmount + .Fields("gross").Value
                        x.Value = RSet(Format(.Fields("paid").Value, "########0.00"), Len(x.Value))
                        Print(1, TAB(56), x.Value)
                        TextPaid = TextPaid + .Fields("paid").Value
                        x.Value = RSet(Format(.Fields("gross").Value - .Fields("paid").Value, "########0.00"), Len(x.Value))
                        Print(1, TAB(70), x.Value)
                        TextDues = TextDues + .Fields("gross").Value - .Fields("paid").Value
                        .MoveNext()
                    End While
                    Print(1, Chr(15) & Chr(18))
                End If
            End With
            If Rs.State = 1 Then Rs.Close()
            ' The total block and the return value are produced only if at least one section
            ' printed something.
            If c > 0 Then
                Print(1, Chr(18) & Chr(15))
                Print(1, TAB(1), New String("-", 80))
                Print(1, TAB(4), "Total: ")
                x.Value = RSet(Format(TextAmount, "########0.00"), Len(x.Value))
                Print(1, TAB(43), x.Value)
                x.Value = RSet(Format(TextPaid, "########0.00"), Len(x.Value))
                Print(1, TAB(56), x.Value)
                x.Value = RSet(Format(TextDues, "########0.00"), Len(x.Value))
                Print(1, TAB(70), x.Value)
                Print(1, TAB(1), New String("=", 80))
                Print(1, Chr(15) & Chr(18))
                SaleOutstandingPartyPrint4444 = c
            End If
        End If
    End Function
End Module
