' Writes the rows of a hierarchical flex grid to a plain text file as a dot-matrix style report,
' using printer control characters for pitch and emphasis. Column widths in twips become character
' widths, and cell colours pick the layout: blue rows become rule lines and yellow cells are
' printed in double-strike. The code counts lines against a per-page budget. At each page break it
' prints the footer and page number, then repeats the headings and the grid's first row. All
' output goes through file number 1, so the file must stay open between the helper heading calls
' and the grid rows.
Option Strict Off
Option Explicit On
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Drawing.Printing


Partial Friend Class PrintDialog
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns 1 when the grid has only two rows and two columns, and otherwise returns the line
    ''' count left over on the last page; pagelen is the page length in lines, and pX is taken off
    ''' the first break point.
    ''' </summary>
    Public Function GridPrintAllReport(ByVal comphead As Boolean, ByVal rhead As Boolean, _
                            ByVal printmode As Integer, ByVal footer As Boolean, _
                            ByVal note As Integer, ByVal remarks As String, ByVal pagelen As Integer, _
                            ByVal linespace As Integer, ByVal PageNo As Boolean, ByVal tar As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid, ByVal pX As Object) As Object


        Dim maxrow As Object
        Dim maxcol As Object
        Dim ctr As Object
        Dim ctr2 As Object
        Dim lenght As Object
        Dim wr As Integer
        Dim remark1 As Object
        Dim remark2 As Object
        Dim fm As Object
        Dim pcount As Object
        Dim hlen As Object
        Dim vline As Object
        Dim pl As Object
        Dim fvar As Object
        Dim rht As Object
        Dim sp As Object
        Dim wid As Integer
        Dim crl As Object
        Dim txt As Object
        Dim lf As Object
        ' Any runtime error is reported through objErr and then resumed at the next statement, so
        ' one failing write does not stop the rest of the report.
        On Error GoTo AlneLorSaveErr

        Const headlen As Short = 11
        Dim rightstr As String
        Const datlen As Short = 6
        Dim rightstr2 As String
        Const captlen As Short = 4
        Dim rightstr3 As String
        Dim ctr1 As Integer
        Dim shw As Integer

        Dim gr As Integer
        Dim gd As Integer

        With tar
            maxrow = .Rows
            maxcol = .Cols

            gd = 0
            gr = 1

            ' The grid's parent form is passed to GridPrintHeadReport so that the report heading
            ' can be built for that form.
            Dim frmname As Form = .Parent

NoDeclModeHead:
            lenght = Len(remarks)

            If lenght > 0 Then
                ' Long remarks are split at the first space found from position 70 onward; for an
                ' 80-character remark with a space at 75, remark1 holds characters 1 to 74 and
                ' remark2 holds 76 to 80.
                If lenght > 70 Then
                    pl = InStr(70, remarks, " ")
                    ' With no space after position 70, the whole remark goes into remark1, and Mid
                    ' past the end leaves remark2 empty.
                    If pl = 0 Then pl = lenght + 1
                    remark1 = Mid(remarks, 1, pl - 1)
                    remark2 = Mid(remarks, pl + 1, Len(remarks))
                Else
                    remark1 = remarks
                    remark2 = " "
                End If
            Else
                ' Placeholder text keeps the two footer lines printed even when there are no
                ' remarks.
                remark1 = "  "
                remark2 = " "
            End If
            ' File number 1 is closed first so that an earlier run that left it open cannot make
            ' FileOpen fail.
            FileClose(1)

            Dim prtfilename As String = Application.StartupPath & "\OPERATION\PRINTING\print.txt"
            If System.IO.File.Exists(prtfilename) Then
                System.IO.File.Delete(prtfilename)
            End If
            FileOpen(1, Application.StartupPath & "\OPERATION\PRINTING\print.txt", OpenMode.Output)
            pcount = 0

            Print(1, TAB(1), Chr(18))
            ' A grid of exactly two rows and two columns is treated as having nothing to print, so
            ' the file keeps only the opening pitch code.
            If maxrow = 2 And maxcol = 2 Then
                GridPrintAllReport = 1 'CARE
                FileClose(1)
                Exit Function

            End If

NodeclModeNext:
            ' fm is fixed at 1 here, so gr is always 80, and gr sets the width of every rule and
            ' the page-number columns.
            fm = 1
            If fm = 1 Then
                gr = 80

            Else

                gr = 136
            End If
            If comphead Then
                ' The company heading is counted as five lines, the rule included, when the page
                ' budget is worked out.
                CompanyHeadDosGeneralReport(fm)

                Print(1, TAB(4), New String("-", gr))
                pcount += 5
            End If
            If rhead Then
                ' GridPrintHeadReport's return value is taken as the number of heading lines it
                ' wrote.
                hlen = GridPrintHeadReport(frmname, fm)
                pcount += hlen
            End If
            If footer Then
                If note = 1 Then
                    pcount += 2
                End If
            End If

            ' Chr(18) cancels condensed print and Chr(15) selects it on ESC/P printers, so
            ' printmode 2 gives narrow text for the grid body.
            If printmode = 1 Then
                Print(1, Chr(18))
            ElseIf printmode = 2 Then
                Print(1, Chr(15))
            End If
            Print(1, "  ")
            pcount += 2
            ' pcount becomes the number of body lines per page; for example pagelen 66 with a
            ' company head (5), a three-line report head, a footer note (2) and the blank line (2)
            ' gives 66 - (12 + 4) = 50.
            pcount = pagelen - (pcount + 4)

            vline = 0
            pl = 1
            For wr = 1 To maxrow

                rht = 4


                For ctr = 0 To maxcol - 1
                    crl = ctr
                    ' Selecting the cell through Row and Col is what makes CellBackColor report
                    ' that cell's colour.
                    .Row = wr - 1
                    .Col = crl

                    If .CellBackColor.Equals(System.Drawing.Color.Blue) Then
                        sp = 1
                        For ctr1 = 0 To maxcol - 1
                            ' A blue cell turns the whole row into a rule as wide as all columns
                            ' together; widths of 1350 and 2700 twips give 1 + (10 + 1) + (20 + 1)
                            ' = 33 dashes.
                            sp = sp + Int(.ColWidth(ctr1) / 135) + 1
                        Next ctr1
                        Print(1, TAB(4), New String("-", sp))
                        ' Jumping to the end of the row also skips the line spacing and the
                        ' page-break check, so rule rows are not counted in the page budget.
                        GoTo dontdoanything

                    End If
                    shw = 0
                    If .CellBackColor.Equals(System.Drawing.Color.Yellow) Then
                        shw = 1
                    End If


                    ' 135 twips are treated as one character; a ColWidth of 1350 gives a
                    ' 10-character column.
                    wid = Int(.ColWidth(crl) / 135)

                    txt = .TextMatrix(wr - 1, crl)


                    If .ColAlignment(crl) = 7 Then
                        ' RSet right-justifies the trimmed text in 11 characters; the header row
                        ' is left-trimmed and then tabbed forward by the unused width, so "Amount"
                        ' in a 10-wide column starts 4 places right of rht.
                        rightstr = RSet(LTrim(RTrim(txt)), headlen)
                        If wr = 1 Then
                            lf = Len(Strings.Left(LTrim(rightstr), wid))

                            If shw = 1 Then
                                Print(1, TAB(rht + (wid - lf)), Chr(27) & "G" & (Strings.Left(LTrim(rightstr), wid)) & Chr(27) & "H")
                            Else
                                Print(1, TAB(rht + (wid - lf)), Strings.Left(LTrim(rightstr), wid))

                            End If
                        Else
                            If shw = 1 Then
                                ' Data rows take the rightmost wid characters of the padded text;
                                ' "125.50" in an 8-wide column prints as two spaces followed by
                                ' "125.50".
                                Print(1, TAB(rht), (Chr(27) & "G") & Strings.Right(rightstr, wid))
                                Print(1, Chr(27) & "H")
                            Else
                                Print(1, TAB(rht), (Strings.Right(rightstr, wid)))

                            End If

                        End If


                    ElseIf .ColAlignment(crl) = 6 Then
                        rightstr2 = RSet(txt, datlen)
                        If wr = 1 Then
                            lf = Len(Strings.Left(LTrim(rightstr2), wid))

                            If shw = 1 Then
                                Print(1, TAB(rht + (wid - lf)), Chr(27) & "G" & (Strings.Left(LTrim(rightstr2), wid)))
                                Print(1, Chr(27) & "H")
                            Else

                                Print(1, TAB(rht + (wid - lf)), Strings.Left(LTrim(rightstr2), wid))
                            End If
                        Else

                            If shw = 1 Then
                                Print(1, TAB(rht), (Chr(27) & "G") & Strings.Right(rightstr2, wid))
                                Print(1, Chr(27) & "H")
                            Else

                                Print(1, TAB(rht), (Strings.Right(rightstr2, wid)))
                            End If
                        End If

                    ElseIf .ColAlignment(crl) = 8 Then
                        rightstr3 = RSet(LTrim(RTrim(txt)), captlen)
                        If wr = 1 Then
                            If shw = 1 Then
                                Print(1, TAB(rht), (Chr(27) & "G") & Strings.Left(LTrim(rightstr3), wid))

                                Print(1, Chr(27) & "H")
                            Else

                                Print(1, TAB(rht), (Strings.Left(LTrim(rightstr3), wid)))
                            End If
                        Else
                            If shw = 1 Then
                                Print(1, TAB(rht), (Chr(27) & "G") & Strings.Right(rightstr3, wid))
                                Print(1, Chr(27) & "H")
                            Else

                                Print(1, TAB(rht), (Strings.Right(rightstr3, wid)))
                            End If

                        End If

                    Else
                        ' Columns with any other alignment print left-aligned, cut to the column
                        ' width.
                        If shw = 1 Then
                            txt = Mid(.TextMatrix(wr - 1, crl), 1, wid)

                            Print(1, TAB(rht), (Chr(27) & "G" & txt))
                            Print(1, Chr(27) & "H")
                        Else

                            txt = Mid(.TextMatrix(wr - 1, crl), 1, wid)
                            Print(1, TAB(rht), txt)
                        End If
                    End If
                    ' Highlighted cells advance four extra columns to allow for the escape
                    ' characters written into the line, so the next TAB is not already passed.
                    If shw = 1 Then
                        rht = rht + (wid + 5)
                    Else
                        rht = rht + (wid + 1)

                    End If


                    If .CellBackColor.Equals(System.Drawing.Color.Yellow) Then shw = 0


                Next ctr
                If wr = 1 Then
                    ' Print adds no line end, but a TAB to a column already passed moves to the
                    ' next line, which is how this rule and each new row start on fresh lines.
                    Print(1, TAB(4), (Chr(18) & New String("-", gr)))
                    If printmode = 1 Then
                        Print(1, Chr(18))
                    ElseIf printmode = 2 Then
                        Print(1, Chr(15))
                    End If
                End If


                ' A linespace of n adds n - 1 blank lines after each row; vline counts them
                ' because they use up the page just as data rows do.
                For ctr = 1 To linespace - 1
                    vline = vline + 1
                    Print(1, TAB(4), " ")
                Next ctr


                If pl = 1 Then
                    ' fvar is the cumulative line count at which the current page is full; with
                    ' pcount 50 and pX 0, the breaks fall at 50, 100 and 150.
                    fvar = (pcount - pX)
                Else

                    fvar = (pcount - pX) + (pl - 1) * pcount
                End If

                ' Break when data lines plus blank spacing lines reach the running page
                ' budget. The last row never breaks, so the closing footer is not printed twice.
                If ((wr + vline) >= fvar) And (wr < maxrow) Then
                    Print(1, Chr(18))

                    Print(1, TAB(4), New String("-", gr))
                    rht = 4


                    If footer Then
                        If note = 1 Then
                            Print(1, TAB(1), remark1)
                            Print(1, TAB(1), remark2)

                        End If
                    End If

                    If PageNo Then
                        ' With gr at 80, the page number starts at column 60 and "Contd..." at
                        ' column 70.
                        Print(1, TAB(gr - 20), "Page : " & pl, TAB(gr - 10), " Contd...")
                    End If
                    ' Four bare line feeds push the next page's output away from this page's
                    ' footer.
                    For ctr = 1 To 4
                        Print(1, Chr(10))
                    Next ctr

                    pl = pl + 1
                    Print(1, TAB(gr - 10), " Contd...")
                    If comphead Then
                        CompanyHeadDosGeneralReport(fm)
                        Print(1, TAB(4), New String("-", gr))
                    End If
                    If rhead Then
                        ' Repeated headings do not change pcount, which keeps the page budget from
                        ' the first page.
                        hlen = GridPrintHeadReport(frmname, fm)
                    End If
                    If printmode = 1 Then
                        Print(1, Chr(18))
                    ElseIf printmode = 2 Then
                        Print(1, Chr(15))
                    End If


                    ' The grid's first row is reprinted as column captions on each continued page,
                    ' using the same right-justification as the first page.
                    For ctr = 0 To maxcol - 1
                        .Row = 0
                        .Col = ctr
                        wid = Int(.ColWidth(ctr) / 135)
                        txt = .TextMatrix(0, ctr)
                        txt = (Mid(.TextMatrix(0, ctr), 1, wid)) & " "
                        If .ColAlignment(ctr) = 7 Then
                            rightstr = RSet(txt, headlen)
                            lf = Len(Strings.Left(LTrim(rightstr), wid))

                            Print(1, TAB(rht + (wid - lf)), Strings.Left(LTrim(rightstr), wid))
                        Else
                            If .ColAlignment(ctr) = 6 Then
                                rightstr2 = RSet(txt, datlen)
                                lf = Len(Strings.Left(LTrim(rightstr2), wid))
                                Print(1, TAB(rht + (wid - lf)), Strings.Left(LTrim(rightstr2), wid))
                            Else
                                If .ColAlignment(ctr) = 8 Then
                                    rightstr3 = RSet(txt, captlen)
                                    lf = Len(Strings.Left(LTrim(rightstr3), wid))
                                    Print(1, TAB(rht + (wid - lf)), Strings.Left(LTrim(rightstr3), wid))

                                Else

                                    txt = (Mid(.TextMatrix(0, ctr), 1, wid)) & " "
                                    Print(1, TAB(rht), txt)
                                End If
                            End If
                        End If
                        rht = rht + (wid + 1)
                    Next ctr
                    Print(1, TAB(4), (Chr(18) & New String("-", gr)))
                    If printmode = 1 Then
                        Print(1, Chr(18))
                    ElseIf printmode = 2 Then
                        Print(1, Chr(15))
                    End If
                End If
dontdoanything:
            Next wr
            For ctr = 1 To ctr2
                dclick(ctr) = True
            Next ctr

            ' The closing rule and footer are printed only here for the last page, which is why
            ' the in-loop break skips the last row.
            Print(1, TAB(4), (Chr(18) & New String("-", gr)))
            Print(1, Chr(18))

            If footer Then
                Print(1, TAB(1), remark1)
                Print(1, TAB(1), remark2)
            End If

            If PageNo Then

                Print(1, TAB(gr - 10), "Page : " & pl)
            End If
            For ctr = 1 To 4
                Print(1, Chr(10))
            Next ctr

        End With

        FileClose(1)

        ' When the For loop ends, wr is maxrow + 1, so the result is the lines used on the final
        ' page; 60 rows with no spacing and pcount 50 give 61 Mod 50 = 11.
        GridPrintAllReport = ((wr + vline) Mod pcount)

        Exit Function
AlneLorSaveErr:
        ' After logging, Resume Next continues with the statement after the one that failed.
        objErr.pmsRuntimeExceptionTracker(Err, "AlneLorSaveErr", True)
        Resume Next

    End Function
End Class
