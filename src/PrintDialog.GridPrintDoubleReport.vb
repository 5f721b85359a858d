' Writes the rows of a flex grid to a text file as a paged, fixed-width report for a character
' printer, using control characters for print mode and emphasis. GridPrintDoubleReport picks the
' columns to print: fixed columns first, then columns whose row 1 cell is red. It stores their
' indices in the shared dclick array from index 1. It then walks every grid row, placing each cell
' at a running tab position derived from the column width. CompanyHeadDosGeneralReport and
' GridPrintHeadReport are called while file number 1 is open, and at each page break the footer,
' page number, headers and grid row 0 are written again. Before returning it closes the file and
' resets the used dclick entries to -1.
Partial Friend Class PrintDialog
	Inherits System.Windows.Forms.Form
	
	''''this routine print tables in general format
	''''noof parameters -11
	''''comphead - to print or not to print company header - bool
    ''''rhead - to print or not to print report header - bool
    ''''printmode - dota print or deskjet printing
    ''''footer - to print or not to print footer remarks - bool
    ''''note - note for footer
    ''''remarks - remarks 
    ''''pageno -bool value to allow page no with contd... or not,
    ''''tar - grid where the values to be printed from,horizontal flex grid ,
    Function GridPrintDoubleReport(ByRef comphead As Boolean, ByRef rhead As Boolean, _
                                   ByRef printmode As Short, ByRef footer As Boolean, ByRef note As Short, ByRef remarks As String, _
                                   ByRef pagelen As Short, ByRef linespace As Object, ByRef pageno As Boolean, ByRef tar As Object, _
                                   ByRef pX As Object) As Object
        ' Errors are logged through objErr. A message about a locked record or a failed update
        ' waits two seconds and retries the same statement, while any other error resumes at the
        ' next statement.
        On Error GoTo AlneLorSaveErr
        Dim i As Object
        Dim b As Object
        Dim h As Object
        Dim Remarks1 As String
        Dim [rem] As Object
        Dim s As Object
        Dim ph As Object
        Dim rs As Object
        Dim chk As Object
        Dim hs As Object
        Dim chw As Object
        Dim cwidth As Short
        Dim e As Object
        Dim colcnt As Object
        Dim v As Object
        Dim rec As Object
        Dim blnk As Object
        Dim pcolno As Object
        Dim pcol As Object
        Dim coln As Object
        Dim i1 As Object
        Dim c As Object
        Dim rv As Object
        Dim Xl As Object
        Dim pagec As Object
        Dim rownum As Object
        Dim x As Object
        Dim a1 As Object
        Dim s2 As Object
        Dim colnum As Object
        Dim disp As Object
        Dim colv As Object
        Dim helpx As Object
        Dim col As Short
        Dim pwidth As Short

        Dim tar1 As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid
        ' Fixed-length buffers of 10, 6 and 4 characters receive right-set cell text for alignment
        ' codes 7, 6 and 8. RSet pads shorter text on the left and keeps only the leftmost
        ' characters of longer text.
        Dim dispsix As New Microsoft.VisualBasic.Compatibility.VB6.FixedLengthString(10)
        Dim disptwo As New Microsoft.VisualBasic.Compatibility.VB6.FixedLengthString(6)
        Dim dispeight As New Microsoft.VisualBasic.Compatibility.VB6.FixedLengthString(4)
        Dim cpcols As New Microsoft.VisualBasic.Compatibility.VB6.FixedLengthString(80)
        col = 0
        pwidth = 1
        tar1 = tar
        rec = tar1.Rows
        colcnt = tar1.Cols
        ph = tar1.FindForm()
        i1 = Len(remarks)
        If i1 > 0 Then
            ' Remarks longer than 70 characters are split at the first space at or after position
            ' 70. For example, a 90-character remark with a space at 75 gives Remarks1 of 74
            ' characters and [rem] from character 76 on. With no such space, Remarks1 keeps the
            ' whole text and [rem] is empty.
            If i1 > 70 Then
                Xl = InStr(70, remarks, " ")
                If Xl = 0 Then Xl = i1 + 1
                Remarks1 = Mid(remarks, 1, Xl - 1)
                [rem] = Mid(remarks, Xl + 1, Len(remarks))
            Else
                Remarks1 = remarks
                [rem] = " "
            End If
        Else
            Remarks1 = "  "
            [rem] = " "
        End If

        ' File number 1 is closed first in case an earlier run left it open, and any earlier
        ' print.txt is deleted so the report starts empty.
        FileClose(1)
        If IO.File.Exists(WArea & "\OPERATION\PRINTING\print.txt") Then
            IO.File.Delete(WArea & "\OPERATION\PRINTING\print.txt")
        End If

        FileOpen(1, WArea & "\OPERATION\PRINTING\print.txt", OpenMode.Output)
        c = 0

        Print(1, Chr(18))

        ' pcolno is set to 1 here, so pcol is 80 and sets the length of every rule and the
        ' page-number tab positions.
        pcolno = 1

        If pcolno = 1 Then
            pcol = 80
        Else
            pcol = 136
        End If

        ' c collects the lines reserved on each page: four for the company header, chw returned by
        ' GridPrintHeadReport, two for a footer note and two more below.
        If comphead = True Then
            CompanyHeadDosGeneralReport(pcolno)
            PrintLine(1, TAB(4), New String("-", pcol))
            c = c + 4
        End If

        If rhead = True Then
            chw = GridPrintHeadReport(ph, pcolno)
            c = c + chw
        End If


        ''''print main report

        If footer = True Then
            If note = 1 Then
                c = c + 2
            End If

        End If

        ' printmode 1 writes Chr(18) and printmode 2 writes Chr(15). The same choice is repeated
        ' after each rule and header so the body keeps the selected mode.
        If printmode = 1 Then
            Print(1, Chr(18))
        ElseIf printmode = 2 Then
            Print(1, Chr(15))
        End If
        Print(1, "  ")



        c = c + 2
        ' c becomes the number of body lines per page. For example, pagelen 72 with both headers
        ' (chw 6) and a footer note gives c = 4 + 6 + 2 + 2 = 14, then 72 - 18 = 54.
        c = pagelen - (c + 4)

        s = 0
        pagec = 0


        '29/06/2005 start
        For colv = 0 To tar1.FixedCols - 1
            ' Fixed columns are always printed, in grid order, starting at dclick(1). pagec counts
            ' the chosen columns.
            pagec = pagec + 1
            dclick(pagec) = colv
        Next colv
        ' Other columns are chosen by a red back colour in row 1 and print after the fixed ones.
        For colv = 0 To tar1.Cols - 1
            tar1.Row = 1
            tar1.Col = colv
            If (tar1.CellBackColor.Equals(System.Drawing.Color.Red)) Then
                pagec = pagec + 1
                dclick(pagec) = colv
            End If
        Next colv

        ''get grid on each page and write it to file
        x = 1
        ' rownum runs from 1 to rec and addresses grid row rownum - 1, so rownum 1 is header row
        ' 0. coln restarts at tab 4 for each row.
        For rownum = 1 To rec
            ''''check for page length and check proformna is completed
            coln = 4

            For s2 = 1 To pagec
                rv = dclick(s2)

                hs = 1
                chk = 0

                ' Only column 0 is tested. A blue back colour there marks the whole row as a
                ' separator.
                For colnum = 0 To 0
                    tar1.Row = rownum - 1
                    tar1.Col = colnum
                    If tar1.CellBackColor.Equals(System.Drawing.Color.Blue) Then
                        chk = 1
                    End If
                Next colnum

                If chk = 1 Then

                    For a1 = 1 To pagec


                        colnum = dclick(a1)
                        tar1.Row = rownum - 1
                        tar1.Col = colnum

                        ' The rule length is 1 plus each chosen column's width in characters plus
                        ' one, matching the spacing of printed cells. For example, widths 10 and 5
                        ' give 1 + 11 + 6 = 18 dashes.
                        hs = hs + Int(tar1.ColWidth(colnum) / 135) + 1
                    Next a1
                    PrintLine(1, TAB(4), New String("-", hs))
                    ' Jumping to MOVEFWD skips the rest of the row, its blank lines and the
                    ' page-break test, so separator rows do not count toward the page length.
                    GoTo MOVEFWD
                End If


                tar1.Row = rownum - 1
                tar1.Col = rv
                rs = 0
                ' A yellow cell is wrapped in Chr(27) & "G" and Chr(27) & "H". rs records this so
                ' coln advances past the extra characters.
                If tar1.CellBackColor.Equals(System.Drawing.Color.Yellow) Then
                    rs = 1
                End If
                ' The printable width is ColWidth divided by 135, truncated. For example, ColWidth
                ' 1400 gives 10 characters.
                cwidth = Int(tar1.ColWidth(rv) / 135)
                disp = tar1.TextMatrix(rownum - 1, rv)
                ' In the header row a right-aligned cell is shifted right by cwidth - b. In other
                ' rows RSet pads it to cwidth instead, so both place the text flush with the
                ' column's right edge. For example, "123.45" with cwidth 8 starts at coln + 2.
                If tar1.ColAlignment(rv) = 7 Then
                    dispsix.Value = RSet(disp, Len(dispsix.Value))
                    If rownum = 1 Then
                        b = Len(Mid(LTrim(dispsix.Value), 1, cwidth))
                        If rs = 1 Then

                            Print(1, TAB(coln + (cwidth - b)), Chr(27) & "G" & Mid(LTrim(dispsix.Value), 1, cwidth) & Chr(27) & "H")
                        Else
                            Print(1, TAB(coln + (cwidth - b)), Mid(LTrim(dispsix.Value), 1, cwidth))
                        End If

                    Else
                        If rs = 1 Then

                            Print(1, TAB(coln), Chr(27) & "G" & RSet(Mid(LTrim(dispsix.Value), 1, cwidth), cwidth) & Chr(27) & "H")
                        Else
                            Print(1, TAB(coln), RSet(Mid(LTrim(dispsix.Value), 1, cwidth), cwidth))
                        End If

                    End If

                Else

                    ' Codes 6 and 8 follow the same steps as code 7 but use buffers of 6 and 4
                    ' characters, so longer text is cut to that length before cwidth applies.
                    If tar1.ColAlignment(rv) = 6 Then
                        disptwo.Value = RSet(disp, Len(disptwo.Value))
                        If rownum = 1 Then
                            b = Len(Mid(LTrim(disptwo.Value), 1, cwidth))
                            If rs = 1 Then
                                Print(1, TAB(coln + (cwidth - b)), Chr(27) & "G" & Mid(LTrim(disptwo.Value), 1, cwidth) & Chr(27) & "H")
                            Else
                                Print(1, TAB(coln + (cwidth - b)), Mid(LTrim(disptwo.Value), 1, cwidth))
                            End If
                        Else
                            If rs = 1 Then
                                Print(1, TAB(coln), Chr(27) & "G" & RSet(Mid(LTrim(disptwo.Value), 1, cwidth), cwidth) & Chr(27) & "H")
                            Else
                                Print(1, TAB(coln), RSet(Mid(LTrim(disptwo.Value), 1, cwidth), cwidth))
                            End If

                        End If
                    Else
                        If tar1.ColAlignment(rv) = 8 Then
                            dispeight.Value = RSet(disp, Len(dispeight.Value))
                            If rownum = 1 Then
                                b = Len(Mid(LTrim(dispeight.Value), 1, cwidth))

                                If rs = 1 Then
                                    Print(1, TAB(coln + (cwidth - b)), Chr(27) & "G" & Mid(LTrim(dispeight.Value), 1, cwidth) & Chr(27) & "H")
                                Else
                                    Print(1, TAB(coln + (cwidth - b)), Mid(LTrim(dispeight.Value), 1, cwidth))
                                End If
                            Else

                                If rs = 1 Then
                                    Print(1, TAB(coln), Chr(27) & "G" & RSet(Mid(LTrim(dispeight.Value), 1, cwidth), cwidth) & Chr(27) & "H")
                                Else
                                    Print(1, TAB(coln), RSet(Mid(LTrim(dispeight.Value), 1, cwidth), cwidth))
                                End If

                            End If
                        Else
                            ' Any other alignment prints left-justified text cut to cwidth,
                            ' followed by a trailing space.
                            disp = Mid(tar1.TextMatrix(rownum - 1, rv), 1, cwidth) & " "
                            If rs = 1 Then
                                Print(1, TAB(coln), Chr(27) & "G" & disp & Chr(27) & "H")
                            Else
                                Print(1, TAB(coln), disp)
                            End If

                        End If
                    End If
                End If
                If rs = 1 Then
                    ' An emphasised cell moves the next column four places further right than a
                    ' plain cell, for the four escape characters.
                    coln = coln + (cwidth + 5)
                Else
                    coln = coln + (cwidth + 1)
                End If
                If tar1.CellBackColor.Equals(System.Drawing.Color.Yellow) Then
                    rs = 0
                End If

            Next s2


            ''''PRINT FOOTER
            ''''NOTE STATEMENTS 
            ''''remarks
            ''''page no 
            If rownum = 1 Then
                ' After the header row a full-width rule follows and the print mode is selected
                ' again.
                PrintLine(1, TAB(4), Chr(18) & New String("-", pcol))
                If printmode = 1 Then
                    Print(1, Chr(18))
                ElseIf printmode = 2 Then
                    Print(1, Chr(15))
                End If
            End If

            ' linespace - 1 blank lines follow each row. s counts them, so rownum + s is the
            ' number of body lines printed.
            For blnk = 1 To linespace - 1
                s = s + 1

                PrintLine(1, TAB(4), " ")

            Next blnk

            ' v is the per-page line count used only for the return value. On the first page it is
            ' reduced by pX.
            If x = 1 Then
                v = c - pX
            Else
                v = c
            End If

            ' A page break falls when the printed line count plus pX is a multiple of c, and never
            ' after the last row. For example, linespace 2, c 50 and pX 0 break after every 25 rows.
            If (((rownum + s + pX) Mod c) = 0 And rownum < rec) Then
                ' At a page break the page is closed with a rule, then the note remarks when
                ' footer is set and note is 1. The page number and continuation mark follow when
                ' pageno is set, then four line feeds.
                PrintLine(1, TAB(4), Chr(18) & New String("-", pcol))
                coln = 4
                Print(1, Chr(18))
                If footer = True Then
                    If note = 1 Then

                        PrintLine(1, Remarks1)
                        PrintLine(1, [rem])
                    End If
                End If

                If pageno = True Then

                    PrintLine(1, TAB(pcol - 20), "Page : " & x, TAB(pcol - 10), " Contd...")

                End If

                For i = 1 To 4
                    Print(1, Chr(10))
                Next i

                ' The continuation mark is written again at the top of the new page, before the
                ' headers.
                PrintLine(1, TAB(pcol - 10), " Contd...")

                ' x counts pages from 1 and is printed in each page footer.
                x = x + 1

                If comphead = True Then
                    CompanyHeadDosGeneralReport(pcolno)
                    PrintLine(1, TAB(4), New String("-", pcol))

                End If

                If rhead = True Then
                    chw = GridPrintHeadReport(ph, pcolno)

                End If

                If printmode = 1 Then
                    Print(1, Chr(18))
                ElseIf printmode = 2 Then
                    Print(1, Chr(15))
                End If

                Print(1, "  ")

                ' Grid row 0 is reprinted as column headings on the new page, without the yellow
                ' emphasis, using the same width and right-alignment rules as the body. coln is
                ' back at 4 from the break.
                For h = 1 To pagec

                    helpx = dclick(h)
                    tar1.Row = 0
                    tar1.Col = helpx
                    cwidth = Int(tar1.ColWidth(helpx) / 135)
                    disp = tar1.TextMatrix(0, helpx)

                    disp = Mid(tar1.TextMatrix(0, helpx), 1, cwidth) & " "
                    If tar1.ColAlignment(helpx) = 7 Then
                        dispsix.Value = RSet(disp, Len(dispsix.Value))
                        b = Len(Mid(LTrim(dispsix.Value), 1, cwidth))

                        Print(1, TAB(coln + (cwidth - b)), Mid(LTrim(dispsix.Value), 1, cwidth))

                    Else
                        If tar1.ColAlignment(helpx) = 6 Then
                            disptwo.Value = RSet(disp, Len(disptwo.Value))
                            b = Len(Mid(LTrim(disptwo.Value), 1, cwidth))
                            Print(1, TAB(coln + (cwidth - b)), Mid(LTrim(disptwo.Value), 1, cwidth))
                        Else
                            If tar1.ColAlignment(helpx) = 8 Then
                                dispeight.Value = RSet(disp, Len(dispeight.Value))
                                b = Len(Mid(LTrim(dispeight.Value), 1, cwidth))
                                Print(1, TAB(coln + (cwidth - b)), Mid(LTrim(dispeight.Value), 1, cwidth))
                            Else
                                disp = Mid(tar1.TextMatrix(0, helpx), 1, cwidth) & " "
                                Print(1, TAB(coln), disp)
                            End If
                        End If
                    End If
                    ' coln advances one place past each heading width, so headings line up with
                    ' body cells that are not emphasised.
                    coln = coln + (cwidth + 1)

                Next h

                PrintLine(1, TAB(4), New String("-", pcol))


                If printmode = 1 Then
                    Print(1, Chr(18))
                ElseIf printmode = 2 Then
                    Print(1, Chr(15))
                End If

            End If
MOVEFWD:
        Next rownum
        ' The last page closes with a rule and, when footer is set, both remark lines regardless
        ' of note. The page number and four line feeds follow.
        PrintLine(1, TAB(4), Chr(18) & New String("-", pcol))
        Print(1, Chr(18))

        If footer = True Then

            PrintLine(1, Remarks1)
            PrintLine(1, [rem])
        End If


        If pageno = True Then
            PrintLine(1, TAB(pcol - 10), "Page : " & x)
        End If

        For i = 1 To 4

            Print(1, Chr(10))
        Next i

        FileClose(1)

        '29/06/2005 end

        ''''''make all the dclicks equal to -1

        For e = 1 To pagec
            ' The used dclick entries are reset to -1 so a later caller starts with no columns
            ' selected.
            dclick(e) = -1
        Next e
        pagec = 0
        ' After the loop rownum is rec + 1, so the result is the printed line count plus one,
        ' modulo v. For example, 30 rows with linespace 2 and no separator rows give s = 30, and
        ' with v = 54 the result is 61 Mod 54 = 7.
        GridPrintDoubleReport = (rownum + s) Mod v

        Exit Function
AlneLorSaveErr: 
        objErr.pmsRuntimeExceptionTracker(Err, "AlneLorSaveErr", True)
        If Err.Description.Contains("currently locked by user") Or Err.Description.Contains("Could not update") Then
            System.Threading.Thread.Sleep(2000)
            Resume
        Else
            Resume Next
        End If
    End Function
End Class
