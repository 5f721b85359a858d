Partial Friend Class PrintDialog
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Prints the grid rows from the lower to the higher of Row and RowSel into a text file, using
    ''' dot-matrix printer control codes. It adds an optional company head, a title, column
    ''' headings, page breaks with repeated headings, and footer remarks, then returns (last row +
    ''' extra blank lines) Mod the last page limit.
    ''' </summary>
    Function GridPrintSelectedReport(ByVal comphead As Boolean,
                                 ByVal rhead As Boolean, ByVal printmode As Integer,
                                 ByVal footer As Boolean, ByVal note As Integer,
                                 ByVal remarks As String, ByVal pagelen As Integer, ByVal linespace As Integer, ByVal PageNo As Boolean,
                                 ByVal tar As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid, ByVal pX As Object)
        ' Every error goes to RhsErr. Lock errors are retried there, and any other error continues
        ' at the statement after the one that failed.
        On Error GoTo RhsErr
        Dim TFlexGrd As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid
        TFlexGrd = tar
        Dim tForm As Form = TFlexGrd.Parent
        Dim DoneOnce As Integer
        DoneOnce = 0

        Dim cnt As Integer
        cnt = 1

        Dim maxrows As Object
        maxrows = TFlexGrd.Rows
        Dim maxcols As Object
        maxcols = TFlexGrd.Cols
        Dim remarklen As Object
        remarklen = Len(remarks)
        Dim remarklen1 As Object
        Dim remark1 As String
        Dim remark2 As String
        ' Remarks longer than 70 characters are split at the first space at or after position 70.
        ' For example, 90 characters with a space at 75 give remark1 = characters 1-74 and remark2
        ' = characters 76-90. With no such space, remark1 takes everything and remark2 is empty.
        If Not remarklen <= 0 Then
            If remarklen > 70 Then
                remarklen1 = InStr(70, remarks, " ")
                If remarklen1 = 0 Then remarklen1 = remarklen + 1
                remark1 = Mid(remarks, 1, remarklen1 - 1)
                remark2 = Mid(remarks, remarklen1 + 1, Len(remarks))
            Else
                remark1 = remarks
                remark2 = " "
            End If
        Else
            remark1 = "  "
            remark2 = " "
        End If
        Dim cm As Object
        Dim a As Object
        Dim b As Object
        Dim row As Object
        Dim col As Object
        Dim rowcount As Object
        Dim hdr As Object
        Dim x As Object
        Dim strng As Object
        Dim i As Object
        Dim startx As Object
        Dim j As Object
        Dim reportcolcount As Object
        Dim maxln As Object
        Dim repval As String
        Dim maxcol As Integer = 10
        Dim fracol As Integer = 6
        Dim amtcol As Integer = 4
        Dim dig As Integer
        Dim strng1 As Object
        ' File number 1 is closed before it is reopened. The two head functions also write to file
        ' number 1, so it must be open before they are called.
        FileClose(1)
        ' Only a selection of more than one row is printed. For example, Row 8 and RowSel 3 print
        ' rows 3 to 8. A single selected row returns 0 and writes nothing.
        If Not (TFlexGrd.Row = TFlexGrd.RowSel) Then
            row = Math.Min(TFlexGrd.Row, TFlexGrd.RowSel)
            rowcount = Math.Max(TFlexGrd.Row, TFlexGrd.RowSel)
        Else
            GridPrintSelectedReport = 0
            Exit Function
        End If
        Dim prtfile As String
        prtfile = System.Windows.Forms.Application.StartupPath & "\OPERATION\PRINTING\print.txt"
        If System.IO.File.Exists(prtfile) Then
            System.IO.File.Delete(prtfile)
        End If
        FileOpen(1, System.Windows.Forms.Application.StartupPath & "\OPERATION\PRINTING\print.txt", OpenMode.Output)
        j = 0
        Print(1, Chr(18))
        ' a is fixed at 1, so the width is 80 columns and both head functions use their narrow
        ' format.
        a = 1
        If a = 1 Then
            reportcolcount = 80
        Else
            reportcolcount = 136
        End If
        If comphead = True Then
            Call CompanyHeadDosGeneralReport(a)
            Print(1, TAB(4), New String("-", reportcolcount))
            ' A flat 4 lines is reserved for the company block, and the count returned by
            ' CompanyHeadDosGeneralReport is not used.
            j = j + 4
        End If
        If rhead Then
            strng = GridPrintHeadReport(tForm, a)
            j = j + strng
        End If
        ' Two lines are reserved for remark1 and remark2 only when note is 1.
        If footer Then
            If note = 1 Then
                j = j + 2
            End If
        End If
        ' Chr(18) selects normal pitch and Chr(15) selects condensed pitch. Any other printmode
        ' sends neither code and keeps the current pitch.
        If printmode = 1 Then
            Print(1, Chr(18))
        ElseIf printmode = 2 Then
            Print(1, Chr(15))
        End If
        Print(1, "  ")
        j = j + 2
        ' j becomes the number of body lines per page. For example, pagelen 66 with both heads, a
        ' one-row title and a footer note gives j = 4 + 1 + 2 + 2 = 9, so j = 66 - 13 = 53.
        j = pagelen - (j + 4)
        i = 0
        ' hdr is a 1-based list of the grid column indexes to print, and startx holds its count.
        ReDim hdr(TFlexGrd.Cols)
        startx = 0
        For col = 0 To TFlexGrd.FixedCols - 1
            startx = startx + 1
            hdr(startx) = col
        Next col
        Dim chk As Object
        chk = 0
        startx = 0
        ' A column is printed if its row-1 cell is red. If no column is red, startx is still 0, so
        ' the loop below takes every column from 0.
        For col = 0 To TFlexGrd.Cols - 1
            TFlexGrd.Row = 1
            TFlexGrd.Col = col
            If TFlexGrd.CellBackColor.Equals(Color.Red) Then
                startx = startx + 1
                hdr(startx) = col
                chk = 1
            End If
        Next col
        If chk = 0 Then
            For col = startx To TFlexGrd.Cols - 1
                TFlexGrd.Row = 1
                TFlexGrd.Col = col
                startx = startx + 1
                hdr(startx) = col
                chk = 1
            Next col
        End If
        Print(1, TAB(4), Chr(18) & New String("-", reportcolcount))
        If printmode = 1 Then
            Print(1, Chr(18))
        ElseIf printmode = 2 Then
            Print(1, Chr(15))
        End If
        strng = 0
        strng1 = 1
        ' Each column gets width / 135 characters, so a ColWidth of 1350 gives dig = 10.
        ' Alignments 6, 7 and 8 are the grid's right-aligned settings. For these the padding from
        ' RSet is trimmed and the text is tabbed right by dig - b. For example, "Amount" with dig
        ' 10 starts at strng1 + 4.
        For col = 1 To startx
            cm = hdr(col)
            TFlexGrd.Row = 0
            TFlexGrd.Col = cm
            dig = CInt(Int(TFlexGrd.ColWidth(cm) / 135))
            x = TFlexGrd.TextMatrix(0, cm)
            x = Mid(TFlexGrd.TextMatrix(0, cm), 1, dig)
            If TFlexGrd.ColAlignment(cm) = 7 Then
                repval = RSet(x, maxcol)
                b = Len(Strings.Left(LTrim(repval), dig))
                Print(1, TAB(strng1 + (dig - b)), Strings.Left(LTrim(repval), dig))
            ElseIf TFlexGrd.ColAlignment(cm) = 6 Then
                repval = RSet(x, fracol)
                b = Len(Strings.Left(LTrim(repval), dig))
                Print(1, TAB(strng1 + (dig - b)), Strings.Left(LTrim(repval), dig))
            ElseIf TFlexGrd.ColAlignment(cm) = 8 Then
                repval = RSet(x, amtcol)
                b = Len(Strings.Left(LTrim(repval), dig))
                Print(1, TAB(strng1 + (dig - b)), Strings.Left(LTrim(repval), dig))
            Else
                x = Mid(TFlexGrd.TextMatrix(0, cm), 1, dig) & " "
                Print(1, TAB(strng1), x)
            End If
            ' Each column takes dig characters plus one separating space.
            strng1 = strng1 + dig + 1
        Next col
        Print(1, TAB(4), Chr(18) & New String("-", reportcolcount))
        If printmode = 1 Then
            Print(1, Chr(18))
        ElseIf printmode = 2 Then
            Print(1, Chr(15))
        End If
        maxln = 1
        Dim y As Object
        Dim w As Object
        Dim k As Object
        Dim ln As Object
        Dim chcklen As Object
        ' Each row checks the cell in column 0. A blue cell makes the row a separator: a rule is
        ' printed and the jump to NextRow skips line spacing and the page check.
        For row = row To rowcount
            strng1 = 1
            w = 0
            For col = 1 To startx
                cm = hdr(col)
                TFlexGrd.Row = row
                Dim uflg As Object
                uflg = 1
                Dim gflg As Object
                gflg = 0
                For k = 0 To 0
                    TFlexGrd.Col = 0
                    If TFlexGrd.CellBackColor.Equals(Color.Blue) Then
                        gflg = 1
                        Exit For
                    End If
                Next
                If gflg = 1 Then
                    Print(1, TAB(4), New String("-", Val(reportcolcount)))
                    GoTo NextRow
                Else

                    TFlexGrd.Col = cm
                    y = 0
                    ' A yellow cell is printed between ESC G and ESC H, which turn double-strike
                    ' on and off on ESC/P printers.
                    If TFlexGrd.CellBackColor.Equals(Color.Yellow) Then
                        y = 1
                    End If
                    dig = CInt(Int(TFlexGrd.ColWidth(cm) / 135))
                    x = TFlexGrd.TextMatrix(row, cm)
                    ' Row 1 is aligned like a heading. Other rows print the rightmost dig
                    ' characters of the RSet field. RSet keeps only the leftmost maxcol
                    ' characters, so with dig 12 a value fills at most 10 columns.
                    If TFlexGrd.ColAlignment(cm) = 7 Then
                        repval = RSet(x, maxcol)
                        If row = 1 Then
                            b = Len(Strings.Left(LTrim(repval), dig))
                            If y = 1 Then
                                Print(1, TAB(strng1 + (dig - b)), Chr(27) & "G" & Strings.Left(LTrim(repval), dig) & Chr(27) & "H")
                            Else
                                Print(1, TAB(strng1 + (dig - b)), Strings.Left(LTrim(repval), dig))
                            End If
                        Else
                            If y = 1 Then
                                Print(1, TAB(strng1), Chr(27) & "G" & Strings.Right(repval, dig) & Chr(27) & "H")
                            Else
                                Print(1, TAB(strng1), Strings.Right(repval, dig))
                            End If
                        End If
                    ElseIf TFlexGrd.ColAlignment(cm) = 6 Then
                        repval = RSet(x, fracol)
                        If row = 1 Then
                            b = Len(Strings.Left(LTrim(repval), dig))
                            If y = 1 Then
                                Print(1, TAB(strng1 + (dig - b)), Chr(27) & "G" & Strings.Left(LTrim(repval), dig) & Chr(27) & "H")
                            Else
                                Print(1, TAB(strng1 + (dig - b)), Strings.Left(LTrim(repval), dig))
                            End If
                        Else
                            If y = 1 Then
                                Print(1, TAB(strng1), Chr(27) & "G" & Strings.Right(repval, dig) & Chr(27) & "H")
                            Else
                                Print(1, TAB(strng1), Strings.Right(repval, dig))
                            End If
                        End If
                    ElseIf TFlexGrd.ColAlignment(cm) = 8 Then
                        repval = RSet(x, amtcol)
                        If row = 1 Then
                            b = Len(Strings.Left(LTrim(repval), dig))
                            If y = 1 Then
                                Print(1, TAB(strng1 + (dig - b)), Chr(27) & "G" & Strings.Left(LTrim(repval), dig) & Chr(27) & "H")
                            Else
                                Print(1, TAB(strng1 + (dig - b)), Strings.Left(LTrim(repval), dig))
                            End If
                        Else
                            If y = 1 Then
                                Print(1, TAB(strng1), Chr(27) & "G" & Strings.Right(repval, dig) & Chr(27) & "H")
                            Else
                                Print(1, TAB(strng1), Strings.Right(repval, dig))
                            End If
                        End If
                    Else
                        x = Mid(TFlexGrd.TextMatrix(row, cm), 1, dig) & " "
                        If y = 1 Then
                            Print(1, TAB(strng1), Chr(27) & "G" & x & Chr(27) & "H")
                        Else
                            Print(1, TAB(strng1), x)
                        End If
                    End If
                End If
                ' The four escape bytes count as written columns for Tab, so a bold cell moves the
                ' next column four places further along.
                If y = 1 Then
                    strng1 = strng1 + dig + 5
                Else
                    strng1 = strng1 + dig + 1
                End If
                If TFlexGrd.CellBackColor.Equals(Color.Yellow) Then
                    y = 0
                End If
            Next col
            ' Each row is followed by linespace - 1 blank lines. i counts them so that the page
            ' check includes them.
            For x = 1 To linespace - 1
                i = i + 1
                Print(1, TAB(4), " ")
            Next
            ' The first page ends at j - pX lines. Each later page adds j more, so with j 53 and
            ' pX 0 the limits are 53, 106, 159 and so on.
            If maxln = 1 Then
                chcklen = j - pX
            Else
                chcklen = (j - pX) + (maxln - 1) * j
            End If
            If (row + i) >= chcklen And row < maxrows Then
                Print(1, TAB(4), Chr(18) & New String("-", Val(reportcolcount)))
                strng1 = 1
                ' At a page break the remarks print only when note is 1. At the end of the report
                ' they print whenever footer is set.
                If Not footer = False Then
                    If note = 1 Then
                        Print(1, TAB(1), remark1)
                        Print(1, TAB(1), remark2)
                    End If
                End If

                If Not PageNo = False Then
                    ' With an 80-column width, the page number goes at column 60 and "Contd..." at
                    ' column 70.
                    Print(1, TAB(reportcolcount - 20), "Page : " & maxln, TAB(reportcolcount - 10), "Contd...")
                End If
                ' Four line feeds end the page. The next page opens with "Contd..." and then the
                ' repeated heads.
                For ln = 1 To 4
                    Print(1, vbLf)
                Next
                Print(1, TAB(reportcolcount - 10), "Contd...")
                maxln = maxln + 1
                If Not comphead = False Then
                    CompanyHeadDosGeneralReport(a)
                    Print(1, TAB(4), New String("-", Val(reportcolcount)))
                End If
                If rhead Then
                    strng = GridPrintHeadReport(tForm, a)
                    Print(1, " ")
                End If
                If printmode = 1 Then
                    Print(1, Chr(18))
                ElseIf printmode = 2 Then
                    Print(1, Chr(15))
                End If
                strng = 0
                ' The repeated headings take their column indexes from dclick, one for each
                ' position up to startx. When startx is 0, every grid column is printed in order.
                For col = 0 To maxcols - 1
                    If Not startx <= 0 Then
                        If strng = startx Then
                            Exit For
                        End If
                        strng = strng + 1
                        col = dclick(strng)
                    End If
                    TFlexGrd.Row = 0
                    TFlexGrd.Col = col
                    dig = CInt(Int(TFlexGrd.ColWidth(col) / 135))
                    x = TFlexGrd.TextMatrix(0, col)
                    x = Mid(TFlexGrd.TextMatrix(0, col), 1, dig) & " "
                    If TFlexGrd.ColAlignment(col) = 7 Then
                        repval = RSet(x, maxcol)
                        b = Len(Strings.Left(LTrim(repval), dig))
                        Print(1, TAB(strng1 + (dig - b)), Strings.Left(LTrim(repval), dig))
                    ElseIf TFlexGrd.ColAlignment(col) = 6 Then
                        repval = RSet(x, fracol)
                        b = Len(Strings.Left(LTrim(repval), dig))
                        Print(1, TAB(strng1 + (dig - b)), Strings.Left(LTrim(repval), dig))
                    ElseIf TFlexGrd.ColAlignment(col) = 8 Then
                        repval = RSet(x, amtcol)
                        b = Len(Strings.Left(LTrim(repval), dig))
                        Print(1, TAB(strng1 + (dig - b)), Strings.Left(LTrim(repval), dig))
                    Else
                        x = Mid(TFlexGrd.TextMatrix(0, col), 1, dig) & " "
                        Print(1, TAB(strng1), x)
                    End If
                    strng1 = strng1 + dig + 1
                Next col
                Print(1, TAB(4), Chr(18) & New String("-", Val(reportcolcount)))
                If printmode = 1 Then
                    Print(1, Chr(18))
                ElseIf printmode = 2 Then
                    Print(1, Chr(15))
                End If
            End If
' Separator rows jump here, so they add no spacing lines and never trigger a page break.
NextRow:
        Next row
        Print(1, TAB(4), Chr(18) & New String("-", Val(reportcolcount)))
        Print(1, Chr(18))
        If Not footer = False Then
            Print(1, TAB(1), remark1)
            Print(1, TAB(1), remark2)
        End If
        ' The final page number is printed at column 70.
        If Not PageNo = False Then
            Print(1, TAB(reportcolcount - 10), "Page : " & maxln)
        End If
        For ln = 1 To 4
            Print(1, vbLf)
        Next
        ' Closing the file flushes all output to print.txt.
        FileClose(1)


        ' The chosen column list is cleared after printing.
        For col = 1 To startx
            hdr(col) = -1
        Next
        startx = 0

        ' After the loop, row is one past the last printed row. For example, rows 3 to 8 with
        ' linespace 2 give row 9 and i 6, and with chcklen 53 the result is 15 Mod 53 = 15.
        GridPrintSelectedReport = (row + i) Mod chcklen
        Exit Function
RhsErr:
        ' The error is passed to objErr.pmsRuntimeExceptionTracker before it is handled.
        objErr.pmsRuntimeExceptionTracker(Err(), "AlneLorSaveErr", True)
        ' Lock or update errors wait 2 seconds, and then Resume retries the same statement.
        If Err.Description.Contains("currently locked by user") Or Err.Description.Contains("Could not update") Then
            System.Threading.Thread.Sleep(2000)
            Resume
        End If
        ' Any other error continues with the statement after the one that failed.
        Resume Next
    End Function


End Class
