' Builds and prints the column-heading band of a money printout from settings in the current rows
' of Mytable900 and Mytable1000. ProdColumnHeaderAccount fills parallel arrays of tab columns and
' heading texts, starting at index 1, from the enabled columns and sorts them by column.
' MoneyPrintDosGeneral4444HalfPageHead then writes those arrays to file number 1 between two
' dashed rules. When page2 is set, it repeats each line at an offset to make a second half-page
' copy. The arrays must be filled by the first call before the second uses them.
Imports ADODB
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Partial Module pmsModDos2
    ''' <summary>
    ''' Returns how many headings were placed, or 0 when Mytable900 has no current record.
    ''' </summary>
    Function ProdColumnHeaderAccount(ByRef Tabs() As Short, ByRef tval() As String) 'produce column header
        ' With errors resumed, an array index out of range or a missing field skips only that
        ' statement, so a short array silently loses headings instead of failing.
        On Error Resume Next
        Dim tstr, tswap, i, j, tmtabval As Object
        Dim tsno, tproduct, tamountrate, tnetsaleamt As Object
        Dim tage1, tage2, tage3 As Object
        Dim tlinelen, tnoofitems, tnetamount, tamountrate1, tnetswithtax, tqty As Object
        Dim tratefmt As New Microsoft.VisualBasic.Compatibility.VB6.FixedLengthString(7)
        Dim tproductfmt As New Microsoft.VisualBasic.Compatibility.VB6.FixedLengthString(10)
        Dim theadfmt As New Microsoft.VisualBasic.Compatibility.VB6.FixedLengthString(9)
        Dim tagefmt As New Microsoft.VisualBasic.Compatibility.VB6.FixedLengthString(8)
        Dim tsnofmt As New Microsoft.VisualBasic.Compatibility.VB6.FixedLengthString(6)
        Dim tnofmt As New Microsoft.VisualBasic.Compatibility.VB6.FixedLengthString(5)
        Dim tnetfmt As New Microsoft.VisualBasic.Compatibility.VB6.FixedLengthString(11)
        Dim ttaxfmt As New Microsoft.VisualBasic.Compatibility.VB6.FixedLengthString(11)

        If Not SafeDosHasCurrentRecord(Mytable900) Then ProdColumnHeaderAccount = 0 : Exit Function
        tqty = 0 : tnetswithtax = 0 : tamountrate1 = 0 : tnetamount = 0 : tnoofitems = 0 : tlinelen = 0
        tage3 = 0 : tage2 = 0 : tage1 = 0
        tnetsaleamt = 0 : tamountrate = 0 : tproduct = 0 : tsno = 0 : tmtabval = 0


        With Mytable900
            ' Each enabled flag appends one slot, in the fixed order sno, product, amountrate,
            ' netsaleamount. Empty heading text becomes a single space so the slot still prints.
            If .Fields("sno").Value = True Then
                tmtabval = tmtabval + 1
                Tabs(tmtabval) = .Fields("snocol").Value
                If Len(SafeDosFieldString(Mytable900, "snoprint", "")) > 0 Then
                    tval(tmtabval) = SafeDosFieldString(Mytable900, "snoprint", "")
                Else
                    tval(tmtabval) = " "
                End If
            End If
            If .Fields("product").Value = True Then
                tmtabval = tmtabval + 1
                Tabs(tmtabval) = .Fields("productcol").Value

                If Len(SafeDosFieldString(Mytable900, "productprint", "")) > 0 Then
                    tval(tmtabval) = SafeDosFieldString(Mytable900, "productprint", "")
                Else
                    tval(tmtabval) = " "
                End If
            End If
            If .Fields("amountrate").Value = True Then
                tmtabval = tmtabval + 1
                Tabs(tmtabval) = .Fields("amountratecol").Value

                If Len(SafeDosFieldString(Mytable900, "amountrateprint", "")) > 0 Then
                    ' Amount headings of up to 7 characters are right-aligned in a 9-character
                    ' field, so "Rate" becomes five spaces followed by "Rate". Longer text is kept
                    ' as it is, without padding.
                    If Len(SafeDosFieldString(Mytable900, "amountrateprint", "")) <= Len(tratefmt.Value) Then
                        theadfmt.Value = RSet(SafeDosFieldString(Mytable900, "amountrateprint", ""), Len(theadfmt.Value))
                        tval(tmtabval) = theadfmt.Value
                    Else
                        tval(tmtabval) = SafeDosFieldString(Mytable900, "amountrateprint", "")
                    End If
                Else
                    tval(tmtabval) = " "
                End If
            End If

            If .Fields("netsaleamount").Value = True Then
                tmtabval = tmtabval + 1
                Tabs(tmtabval) = .Fields("netsaleamountcol").Value

                If Len(SafeDosFieldString(Mytable900, "netsaleamountprint", "")) > 0 Then
                    If Len(SafeDosFieldString(Mytable900, "netsaleamountprint", "")) <= Len(tratefmt.Value) Then
                        theadfmt.Value = RSet(SafeDosFieldString(Mytable900, "netsaleamountprint", ""), Len(theadfmt.Value))
                        tval(tmtabval) = theadfmt.Value
                    Else
                        tval(tmtabval) = SafeDosFieldString(Mytable900, "netsaleamountprint", "")
                    End If
                Else
                    tval(tmtabval) = " "
                End If
            End If
        End With

        ' Bubble sort by tab column that swaps headings alongside, so each text keeps its column;
        ' Tabs 40, 5, 20 become 5, 20, 40. Ascending order matters because a TAB to a column left
        ' of the current position jumps to the next output line.
        For j = 1 To tmtabval - 1


            For i = 1 To (tmtabval - j)
                If Tabs(i) > Tabs(i + 1) Then
                    tswap = Tabs(i)
                    Tabs(i) = Tabs(i + 1)
                    Tabs(i + 1) = tswap

                    tstr = tval(i)
                    tval(i) = tval(i + 1)
                    tval(i + 1) = tstr
                End If
            Next i
        Next j
        ProdColumnHeaderAccount = tmtabval
    End Function

    ''' <summary>
    ''' Returns the count of printed lines: a rule, the headings and a second rule, which always
    ''' gives 3.
    ''' </summary>
    Function MoneyPrintDosGeneral4444HalfPageHead(ByRef InP As Object, ByRef Tabs() As Short, ByRef tval() As String) As Short
        On Error Resume Next
        Dim tage1, i, j, varHPos As Object
        Dim tamountrate As New Microsoft.VisualBasic.Compatibility.VB6.FixedLengthString(7)
        Dim tage2 As New Microsoft.VisualBasic.Compatibility.VB6.FixedLengthString(8)
        Dim tnoofitems As New Microsoft.VisualBasic.Compatibility.VB6.FixedLengthString(5)
        Dim tnetamount As New Microsoft.VisualBasic.Compatibility.VB6.FixedLengthString(11)
        Dim tnetswithtax As New Microsoft.VisualBasic.Compatibility.VB6.FixedLengthString(11)

        Dim prelen, sufflen As Object

        prelen = Mytable1000.Fields("prefix").Value
        sufflen = Mytable1000.Fields("suffix").Value

        ' TAB(1) starts a fresh line once output has moved past column 1. ESC ! 0 is the ESC/P
        ' print-mode select with every mode bit cleared.
        Print(1, TAB(1), Chr(27) + Chr(33) + Chr(0))

        Print(1, New String("-"c, Mytable900.Fields("prodlinesize").Value))
        ' Print adds no line break, so the page2 rule lands on the same output line at column
        ' page2posline. This pairs the two half-page copies side by side.
        If Mytable900.Fields("page2").Value = True Then
            varHPos = Mytable900.Fields("page2posline").Value
            Print(1, TAB(varHPos), New String("-"c, Mytable900.Fields("prodlinesize").Value))
        End If

        ' j starts as Nothing, which adds as 0, so the three increments yield 3 whether or not
        ' page2 is set.
        j = j + 1
        PrintStyle()

        For i = 1 To UBound(Tabs)


            ' Slots whose column is 0 or less, including entries left unfilled, are skipped.
            If Tabs(i) > 0 Then
                If Mytable900.Fields("hline").Value = False Then
                    Print(1, TAB(Tabs(i)), tval(i))
                Else
                    ' When hline is set, each heading gets a leading bar, and one extra bar after
                    ' the last heading closes the row.
                    Print(1, TAB(Tabs(i)), "|" & tval(i))
                End If
            End If

        Next i
        If Mytable900.Fields("hline").Value = False Then
        Else
            Print(1, "|")
        End If

        If Mytable900.Fields("page2").Value = True Then
            tage1 = Mytable900.Fields("page2pos").Value

            For i = 1 To UBound(Tabs)
                If Tabs(i) > 0 Then
                    If Mytable900.Fields("hline").Value = False Then
                        ' Second-copy headings sit page2pos columns to the right of their
                        ' first-copy positions.
                        Print(1, TAB(tage1 + Tabs(i)), tval(i))
                    Else
                        Print(1, TAB(tage1 + Tabs(i)), "|" & tval(i))
                    End If
                End If
            Next i
            If Mytable900.Fields("hline").Value = False Then
            Else
                Print(1, "|")
            End If
        End If
        j = j + 1

        Print(1, TAB(1), Chr(27) + Chr(33) + Chr(0))


        Print(1, New String("-"c, Mytable900.Fields("prodlinesize").Value))
        If Mytable900.Fields("page2").Value = True Then
            varHPos = Mytable900.Fields("page2posline").Value
            Print(1, TAB(varHPos), New String("-"c, Mytable900.Fields("prodlinesize").Value))
        End If

        j = j + 1


        MoneyPrintDosGeneral4444HalfPageHead = j
    End Function


End Module
