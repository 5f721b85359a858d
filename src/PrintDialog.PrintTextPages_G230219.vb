Partial Friend Class PrintDialog
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' P_NormalCon &gt; 0 selects the wider condensed line widths. P_AllColSel 1 or 2 turns on
    ''' column filtering by row-1 colour or zero width, and 2 also limits the output to the
    ''' selection given by P_CURROW/P_Rowsel and Col/ColSel. P_FromPage..P_ToPage limits which pages
    ''' are returned, and a to-page of 0 means no upper limit. The yellow texts wrap cells with a
    ''' yellow back colour only when both are non-blank.
    ''' </summary>
    Function SK_PrintTextPages_G230219(ByVal P_Tgt As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid, ByVal P_NormalCon As Integer, ByVal P_AllColSel As Integer, ByVal P_CHeader As Integer, ByVal P_RHeader As Integer, ByVal P_PageNo As Integer, ByVal P_CHeaderText As Object, ByVal P_RHeaderText As Object, ByVal P_PageLength As Integer, ByVal P_LineSpacing As Integer, ByVal P_VLine As Integer, ByVal P_Hline As Integer, ByVal P_Papersize As Integer, ByVal P_Collate As Integer, Optional ByVal P_FromPage As Long = 0, Optional ByVal P_ToPage As Long = 0, Optional ByVal P_YellowTxt1 As String = "", Optional ByVal P_YellowTxt2 As String = "", Optional ByVal P_CURROW As Long = 1, Optional ByVal P_Rowsel As Long = 1)
        ' Any failing step, such as a missing field, a bad array index or an invalid grid
        ' property, is skipped and execution carries on with the next statement, so bad input
        ' gives partial or odd text rather than an exception.
        On Error Resume Next
        ' A from-page of 0 is treated as page 1, so every page from the first on passes the lower
        ' bound of the page filter.
        If P_FromPage = 0 Then
            P_FromPage = 1
        End If
        Dim P_CharPerLine As Object
        ' Line width in characters: condensed gives 120 for paper size up to 80 and 190 above it,
        ' normal gives 80 and 132. For example, normal print on paper size 132 gives 132
        ' characters per line.
        If Val(P_NormalCon) > 0 Then
            If P_Papersize <= 80 Then P_CharPerLine = 120
            If P_Papersize > 80 Then P_CharPerLine = 190
        Else
            If P_Papersize <= 80 Then P_CharPerLine = 80
            If P_Papersize > 80 Then P_CharPerLine = 132
        End If
        ' When the custom header is on, company header lines are centred in HeaderSize characters
        ' instead of the line width, and the closing rule uses HeaderSize as well; both values
        ' stay 0 otherwise.
        Dim SK_ENV_HEADERON As Object
        Dim SK_ENV_HEADERSIZE As Object
        SK_ENV_HEADERON = 0
        SK_ENV_HEADERSIZE = 0
        Dim Col_Range, StrQr As Object
        Dim Col_RangeList As Object
        Dim SubCnt As Integer
        Dim End_Col, Col_Cnt, From_Col_G As Object
        Dim P_RowCur, P_RowEnd, P_ColStart, P_ColEnd, P_AllCol As Object
        ' The combo text is the record name used to look up the header size for this report.
        StrQr = Combo1.Text
        ' Only when the current Mytable328 row has CustomHeadReport set is the
        ' distributionparameter row read; quotes in the name are doubled so they stay inside the
        ' SQL literal.
        If PmsModDos1.Mytable328.Fields("CustomHeadReport").Value = True Then
            Dim RsCustomInfo As New ADODB.Recordset
            RsCustomInfo.Open("select * from distributionparameter where recordname='" & Replace(StrQr, "'", "''") & "'", asModSaleInvoicePrint.GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            SK_ENV_HEADERON = 1
            SK_ENV_HEADERSIZE = RsCustomInfo.Fields("HeaderSize").Value
            RsCustomInfo.Close()
        End If
        ' Mode 2 prints the selected block. A one-row selection (row equals row-select) widens to
        ' all data rows 1..Rows-1, and a one-column selection widens to all columns 0..Cols-1.
        If Val(P_AllColSel) = 2 Then
            P_RowCur = P_CURROW
            P_RowEnd = P_Rowsel
            P_ColStart = P_Tgt.Col
            P_ColEnd = P_Tgt.ColSel
            P_AllCol = 0
            If Val(P_RowCur) = Val(P_RowEnd) Then
                P_RowCur = 1
                P_RowEnd = P_Tgt.Rows - 1
            End If
            If Val(P_ColStart) = Val(P_ColEnd) Then
                P_ColStart = 0
                P_ColEnd = P_Tgt.Cols - 1
            End If
        Else
            ' Every other mode prints all data rows from row 1 and all columns from column 0.
            P_AllCol = 0
            P_RowCur = 1
            P_RowEnd = P_Tgt.Rows - 1
            P_ColStart = 0
            P_ColEnd = P_Tgt.Cols - 1
        End If
        ' P_AllCol ends as 0 when every column prints. It ends as 5 when some column in range has
        ' a red back colour in row 1, and then only red and fixed columns print. It ends as 6 when
        ' nothing is red but some column has zero width, and then only columns with a non-zero
        ' width print.
        If Val(P_AllColSel) = 1 Or Val(P_AllColSel) = 2 Then
            For SubCnt = P_ColStart To P_ColEnd
                ' CellBackColor reads the grid's current cell, so Row and Col are moved before
                ' each read; row 1 carries the colour marks for each column.
                P_Tgt.Row = 1
                P_Tgt.Col = SubCnt
                If P_Tgt.CellBackColor = Color.Red Then
                    P_AllCol = 5
                    Exit For
                End If
            Next SubCnt
            If P_AllCol = 0 Then
                For SubCnt = P_ColStart To P_ColEnd
                    P_Tgt.Row = 1
                    P_Tgt.Col = SubCnt
                    If P_Tgt.ColWidth(SubCnt) = 0 Then
                        P_AllCol = 6
                        Exit For
                    End If
                Next SubCnt
            End If
        End If
        ' Splits the columns into bands that fit one line. Width in characters is twips / 135, so
        ' 1350 twips gives 10 characters, and the widths are summed as the loop goes.
        Dim SK_ENV_COLTOTAL, SK_ENV_COLTWIPS, SK_ENV_COLDIV, SK_ENV_COLCHAR, SK_ENV_COLWIDTH As Object
        Dim SK_ENV_CURCOLTXT, SK_ENV_PRECOLTXT As Object
        SK_ENV_COLTOTAL = 0
        From_Col_G = P_ColStart
        For SubCnt = P_ColStart To P_ColEnd
            P_Tgt.Row = 1
            P_Tgt.Col = SubCnt
            ' A column counts toward the bands when every column prints, when it is red, when it
            ' is non-zero in mode 6, or when it is a fixed column. Fixed columns therefore always
            ' count.
            If P_AllCol = 0 Or P_Tgt.CellBackColor = Color.Red Or ((P_Tgt.ColWidth(SubCnt) > 0) And (P_AllCol = 6)) Or SubCnt <= P_Tgt.FixedCols - 1 Then
                SK_ENV_COLTWIPS = P_Tgt.ColWidth(SubCnt)
                ' A negative column width is treated as 1000 twips, about 7.4 characters.
                If SK_ENV_COLTWIPS <= -1 Then SK_ENV_COLTWIPS = 1000
                SK_ENV_COLDIV = SK_ENV_COLTWIPS / 135
                ' Band splitting uses the fractional width (1000/135 = 7.407), while cell printing
                ' further down uses Int + 1 (8), so printed cells can be wider than the band sum
                ' allowed.
                SK_ENV_COLCHAR = SK_ENV_COLDIV
                SK_ENV_COLWIDTH = Val(SK_ENV_COLWIDTH) + Val(SK_ENV_COLCHAR)
                ' Exact fit closes the band on this column. With width 80 and columns of 40 and
                ' 40, the second column makes 80, the range "0-1" is stored, and the next band
                ' starts at column 2 with a zero total.
                If Val(SK_ENV_COLWIDTH) = Val(P_CharPerLine) Then
                    End_Col = SubCnt
                    Col_Range = Val(From_Col_G) & "-" & Val(End_Col)
                    From_Col_G = SubCnt + 1
                    SK_ENV_COLWIDTH = 0
                    Col_Cnt = 0
                    If Col_RangeList = "" Then
                        Col_RangeList = Col_Range
                    Else
                        Col_RangeList = Col_RangeList & "," & Col_Range
                    End If
                Else
                    ' Overflow closes the band before this column, which then starts the next band
                    ' with its own width. With width 80 and columns of 50 and 40, the total 90
                    ' stores "0-0", and the total restarts at 40 from column 1.
                    If Val(SK_ENV_COLWIDTH) > Val(P_CharPerLine) Then
                        End_Col = SubCnt - 1
                        Col_Range = Val(From_Col_G) & "-" & Val(End_Col)
                        From_Col_G = SubCnt
                        SK_ENV_COLWIDTH = Val(SK_ENV_COLCHAR)
                        Col_Cnt = 0
                        If Col_RangeList = "" Then
                            Col_RangeList = Col_Range
                        Else
                            Col_RangeList = Col_RangeList & "," & Col_Range
                        End If
                    End If
                End If
                ' With vertical lines on, the same exact-fit and overflow tests are run a second
                ' time on the running total left by the first pass.
                If Val(P_VLine) > 0 Then
                    If Val(SK_ENV_COLWIDTH) = Val(P_CharPerLine) Then
                        End_Col = SubCnt
                        Col_Range = Val(From_Col_G) & "-" & Val(End_Col)
                        From_Col_G = SubCnt + 1
                        SK_ENV_COLWIDTH = 0
                        Col_Cnt = 0
                        If Col_RangeList = "" Then
                            Col_RangeList = Col_Range
                        Else
                            Col_RangeList = Col_RangeList & "," & Col_Range
                        End If
                    Else
                        If Val(SK_ENV_COLWIDTH) > Val(P_CharPerLine) Then
                            End_Col = SubCnt - 1
                            Col_Range = Val(From_Col_G) & "-" & Val(End_Col)
                            From_Col_G = SubCnt
                            SK_ENV_COLWIDTH = Val(SK_ENV_COLCHAR)
                            Col_Cnt = 0
                            If Col_RangeList = "" Then
                                Col_RangeList = Col_Range
                            Else
                                Col_RangeList = Col_RangeList & "," & Col_Range
                            End If
                        End If
                    End If
                End If
                ' The tag "RED" here means "printed", whatever the real colour. Excluded columns
                ' are tagged MAGENTA or DEFAULT from their row-1 back colour, and later MAGENTA
                ' columns give continuation lines.
                SK_ENV_CURCOLTXT = "RED"
            Else
                If P_Tgt.CellBackColor = Color.Magenta Then
                    SK_ENV_CURCOLTXT = "MAGENTA"
                Else
                    SK_ENV_CURCOLTXT = "DEFAULT"
                End If
            End If
            ' Tags are kept as a comma list in column order, starting at P_ColStart.
            If SK_ENV_PRECOLTXT = "" Then
                SK_ENV_PRECOLTXT = SK_ENV_CURCOLTXT
            Else
                SK_ENV_PRECOLTXT = SK_ENV_PRECOLTXT & "," & SK_ENV_CURCOLTXT
            End If
            Col_Cnt = Col_Cnt + 1
        Next SubCnt
        ' After the loop SubCnt is P_ColEnd + 1, so the columns not yet placed form the last band.
        ' For example, width 80 with columns of 50, 40 and 20 gives "0-0,1-2".
        End_Col = SubCnt - 1
        Col_Range = Val(From_Col_G) & "-" & Val(End_Col)
        SK_ENV_COLWIDTH = 0
        Col_Cnt = 0
        If Col_RangeList = "" Then
            Col_RangeList = Col_Range
        Else
            Col_RangeList = Col_RangeList & "," & Col_Range
        End If
        Dim SK_ENV_STARTROW, SK_ENV_TOTALROW As Object
        Dim SK_ENV_ADDEDCOLNU As Object
        ' STARTROW counts the lines printed above the body of each page, and TOTALROW counts the
        ' footer lines; both feed the body length below.
        SK_ENV_STARTROW = 0
        SK_ENV_TOTALROW = 0
        'Compute Company Header Start
        If Val(P_PageNo) > 0 And Val(SK_ENV_ADDEDCOLNU) > 0 Then
            SK_ENV_STARTROW = Val(SK_ENV_STARTROW) + 1
        End If
        Dim SK_ENV_ADDEDCOMHD, SK_ENV_TXT, SK_ENV_HEADLEFTSPACE, SK_ENV_HEADFORTXT, SK_ENV_PFCOMHEADER As Object
        ' Custom header: all spaces are removed from each line, and the line is centred in
        ' HeaderSize. With HeaderSize 60, "AB CD" becomes "ABCD" (length 4) with Fix(56 / 2) = 28
        ' leading spaces.
        If SK_ENV_HEADERON = 1 Then
            If Val(P_CHeader) > 0 Then
                ' Header text is split on carriage returns. Only non-empty lines are printed, and
                ' each one adds one to the start-row count.
                SK_ENV_ADDEDCOMHD = Split(P_CHeaderText, Chr(13))
                For SubCnt = LBound(SK_ENV_ADDEDCOMHD) To UBound(SK_ENV_ADDEDCOMHD)
                    SK_ENV_TXT = Replace(SK_ENV_ADDEDCOMHD(SubCnt), " ", "")
                    If Len(SK_ENV_TXT) > 0 Then
                        SK_ENV_ADDEDCOMHD(SubCnt) = SK_ENV_TXT
                        SK_ENV_HEADLEFTSPACE = 0
                        SK_ENV_HEADFORTXT = 0
                        SK_ENV_HEADLEFTSPACE = Val(SK_ENV_HEADERSIZE) - Val(Len(Trim(SK_ENV_ADDEDCOMHD(SubCnt))))
                        SK_ENV_HEADFORTXT = Val(SK_ENV_HEADLEFTSPACE) / 2
                        SK_ENV_HEADFORTXT = Fix(Val(SK_ENV_HEADFORTXT))
                        If SK_ENV_PFCOMHEADER = "" Then
                            SK_ENV_PFCOMHEADER = Space(Val(SK_ENV_HEADFORTXT)) & SK_ENV_ADDEDCOMHD(SubCnt)
                        Else
                            SK_ENV_PFCOMHEADER = SK_ENV_PFCOMHEADER & "|P|M|S|" & Space(Val(SK_ENV_HEADFORTXT)) & SK_ENV_ADDEDCOMHD(SubCnt)
                        End If
                        SK_ENV_STARTROW = Val(SK_ENV_STARTROW) + 1
                    End If
                Next SubCnt
                ' A dashed rule of HeaderSize characters follows the company lines and is counted
                ' as one more header line.
                If SK_ENV_PFCOMHEADER = "" Then
                    SK_ENV_PFCOMHEADER = New String("-"c, Val(SK_ENV_HEADERSIZE))
                Else
                    SK_ENV_PFCOMHEADER = SK_ENV_PFCOMHEADER & "|P|M|S|" & New String("-"c, Val(SK_ENV_HEADERSIZE))
                End If
                SK_ENV_STARTROW = Val(SK_ENV_STARTROW) + 1
            End If
        Else
            ' Normal header: lines keep their inner spaces and are centred in the line width.
            ' "Sales Report" (12 characters) at width 80 gets Fix(68 / 2) = 34 leading spaces.
            If Val(P_CHeader) > 0 Then
                SK_ENV_ADDEDCOMHD = Split(P_CHeaderText, Chr(13))
                For SubCnt = LBound(SK_ENV_ADDEDCOMHD) To UBound(SK_ENV_ADDEDCOMHD)
                    If LTrim(RTrim(LTrim(RTrim(SK_ENV_ADDEDCOMHD(SubCnt))))) <> "" Then
                        SK_ENV_ADDEDCOMHD(SubCnt) = LTrim(RTrim(SK_ENV_ADDEDCOMHD(SubCnt)))
                        SK_ENV_HEADLEFTSPACE = 0
                        SK_ENV_HEADFORTXT = 0
                        SK_ENV_HEADLEFTSPACE = Val(P_CharPerLine) - Val(Len(Trim(SK_ENV_ADDEDCOMHD(SubCnt))))
                        SK_ENV_HEADFORTXT = Val(SK_ENV_HEADLEFTSPACE) / 2
                        SK_ENV_HEADFORTXT = Fix(Val(SK_ENV_HEADFORTXT))
                        If SK_ENV_PFCOMHEADER = "" Then
                            SK_ENV_PFCOMHEADER = Space(Val(SK_ENV_HEADFORTXT)) & SK_ENV_ADDEDCOMHD(SubCnt)
                        Else
                            SK_ENV_PFCOMHEADER = SK_ENV_PFCOMHEADER & "|P|M|S|" & Space(Val(SK_ENV_HEADFORTXT)) & SK_ENV_ADDEDCOMHD(SubCnt)
                        End If
                        SK_ENV_STARTROW = Val(SK_ENV_STARTROW) + 1
                    End If
                Next SubCnt
                If SK_ENV_PFCOMHEADER = "" Then
                    ' The rule under the company lines is as wide as the page line.
                    SK_ENV_PFCOMHEADER = New String("-"c, Val(P_CharPerLine))
                Else
                    SK_ENV_PFCOMHEADER = SK_ENV_PFCOMHEADER & "|P|M|S|" & New String("-"c, Val(P_CharPerLine))
                End If
                SK_ENV_STARTROW = Val(SK_ENV_STARTROW) + 1
            End If
        End If
        'Compute Company Header End
        'Right Column Header Add Start
        Dim SK_ENV_NHEADER1, SK_ENV_NHEADER2 As Object
        Dim SK_ENV_CBRAK1, SK_ENV_SPLITLEN1, SK_ENV_CONCHARC, SK_ENV_FIRSTROWC, SK_ENV_CENTERTEXT, SK_ENV_SECROWPT, SK_ENV_PF_CRHEADER As Object
        Dim SK_ENV_TRCELLLEN As Object
        ' With the custom header on, a report header longer than HeaderSize is cut by position
        ' into two chunks of at most HeaderSize characters, and any text past twice that length is
        ' dropped; these lines are appended without centring.
        If SK_ENV_HEADERON = 1 Then
            If Val(P_RHeader) > 0 Then
                If Len(P_RHeaderText) > Val(SK_ENV_HEADERSIZE) Then
                    SK_ENV_NHEADER1 = Mid(P_RHeaderText, 1, Val(SK_ENV_HEADERSIZE))
                    SK_ENV_PFCOMHEADER = SK_ENV_PFCOMHEADER & "|P|M|S|" & SK_ENV_NHEADER1
                    SK_ENV_NHEADER2 = Mid(P_RHeaderText, Val(SK_ENV_HEADERSIZE) + 1, Val(SK_ENV_HEADERSIZE))
                    SK_ENV_PFCOMHEADER = SK_ENV_PFCOMHEADER & "|P|M|S|" & SK_ENV_NHEADER2
                Else
                    SK_ENV_PFCOMHEADER = SK_ENV_PFCOMHEADER & "|P|M|S|" & P_RHeaderText
                End If
            End If
        Else
            If Val(P_RHeader) > 0 Then
                ' A report header longer than the line width is wrapped at the last space within
                ' the first width characters. With width 80, a 100-character text and its last
                ' space at position 75, the two lines are characters 1..75 and 76..100, each
                ' trimmed and centred.
                If Len(P_RHeaderText) > Val(P_CharPerLine) Then
                    SK_ENV_CBRAK1 = Strings.Left(P_RHeaderText, Val(P_CharPerLine))
                    SK_ENV_SPLITLEN1 = Len(SK_ENV_CBRAK1)
                    SK_ENV_SPLITLEN1 = Len(P_RHeaderText)
                    ' The loop starts at the full text length, but Mid past the end of the cut
                    ' text returns "", so the scan only matters from the end of the first width
                    ' characters backward.
                    For SubCnt = SK_ENV_SPLITLEN1 To 1 Step -1
                        SK_ENV_CONCHARC = Mid(SK_ENV_CBRAK1, SubCnt, 1)
                        If SK_ENV_CONCHARC = " " Then
                            SK_ENV_FIRSTROWC = Strings.Left(P_RHeaderText, SubCnt)
                            SK_ENV_FIRSTROWC = LTrim(RTrim(SK_ENV_FIRSTROWC))
                            SK_ENV_HEADLEFTSPACE = 0
                            SK_ENV_HEADFORTXT = 0
                            SK_ENV_CENTERTEXT = 0
                            SK_ENV_HEADLEFTSPACE = Val(P_CharPerLine) - Val(Len(SK_ENV_FIRSTROWC))
                            SK_ENV_HEADFORTXT = Val(SK_ENV_HEADLEFTSPACE) / 2
                            SK_ENV_HEADFORTXT = Fix(Val(SK_ENV_HEADFORTXT))
                            SK_ENV_CENTERTEXT = Val(SK_ENV_HEADLEFTSPACE) - Val(SK_ENV_HEADFORTXT)
                            SK_ENV_FIRSTROWC = Space(Val(SK_ENV_HEADFORTXT)) & SK_ENV_FIRSTROWC
                            SK_ENV_SECROWPT = Strings.Right(P_RHeaderText, Len(P_RHeaderText) - SubCnt)
                            SK_ENV_SECROWPT = LTrim(RTrim(SK_ENV_SECROWPT))
                            SK_ENV_HEADLEFTSPACE = 0
                            SK_ENV_HEADFORTXT = 0
                            SK_ENV_CENTERTEXT = 0
                            SK_ENV_HEADLEFTSPACE = Val(P_CharPerLine) - Val(Len(SK_ENV_SECROWPT))
                            SK_ENV_HEADFORTXT = Val(SK_ENV_HEADLEFTSPACE) / 2
                            SK_ENV_HEADFORTXT = Fix(Val(SK_ENV_HEADFORTXT))
                            SK_ENV_CENTERTEXT = Val(SK_ENV_HEADLEFTSPACE) - Val(SK_ENV_HEADFORTXT)
                            SK_ENV_SECROWPT = Space(Val(SK_ENV_HEADFORTXT)) & SK_ENV_SECROWPT
                            Exit For
                        End If
                    Next SubCnt
                    ' Both lines get the "|~|" prefix before trimming, so the centring spaces
                    ' after the marker survive the trim. If no space was found, both lines are
                    ' just the marker.
                    SK_ENV_FIRSTROWC = "|~|" & SK_ENV_FIRSTROWC
                    SK_ENV_SECROWPT = "|~|" & SK_ENV_SECROWPT
                    SK_ENV_PF_CRHEADER = LTrim(RTrim(SK_ENV_FIRSTROWC)) & "|P|M|S|" & LTrim(RTrim(SK_ENV_SECROWPT))
                    ' The wrapped header takes two lines above the body.
                    SK_ENV_STARTROW = Val(SK_ENV_STARTROW) + 2
                Else
                    SK_ENV_HEADLEFTSPACE = 0
                    SK_ENV_HEADFORTXT = 0
                    SK_ENV_CENTERTEXT = 0
                    ' A short report header is centred; 20 characters at width 80 gets 30 leading
                    ' spaces. Only the local copy of the ByVal parameter is changed.
                    SK_ENV_HEADLEFTSPACE = Val(P_CharPerLine) - Val(Len(P_RHeaderText))
                    SK_ENV_HEADFORTXT = Val(SK_ENV_HEADLEFTSPACE) / 2
                    SK_ENV_HEADFORTXT = Fix(Val(SK_ENV_HEADFORTXT))
                    SK_ENV_CENTERTEXT = Val(SK_ENV_HEADLEFTSPACE) - Val(SK_ENV_HEADFORTXT)
                    P_RHeaderText = Space(Val(SK_ENV_HEADFORTXT)) & P_RHeaderText
                    P_RHeaderText = "|~|" & P_RHeaderText
                    SK_ENV_PF_CRHEADER = P_RHeaderText
                    SK_ENV_STARTROW = Val(SK_ENV_STARTROW) + 1
                End If
                If SK_ENV_PFCOMHEADER = "" Then
                    SK_ENV_PFCOMHEADER = SK_ENV_PF_CRHEADER
                Else
                    SK_ENV_PFCOMHEADER = SK_ENV_PFCOMHEADER & "|P|M|S|" & SK_ENV_PF_CRHEADER
                End If
            End If
        End If
        ' A blank ten-space spacer line always ends the header block and is counted.
        If SK_ENV_PFCOMHEADER = "" Then
            SK_ENV_PFCOMHEADER = Space(10)
        Else
            SK_ENV_PFCOMHEADER = SK_ENV_PFCOMHEADER & "|P|M|S|" & Space(10)
        End If
        SK_ENV_STARTROW = Val(SK_ENV_STARTROW) + 1
        'Right Column Header Add End
        Dim SK_ENV_CELLP_CNT, SK_ENV_DBDTAHR, SK_ENV_TOTROWPAGE, SK_ENV_VLINEROW As Object
        ' The first data row whose column-0 text is cyan marks the end of the caption block. Rows
        ' 0 up to that row print as column captions and are skipped as data; 0 means only row 0 is
        ' a caption.
        SK_ENV_CELLP_CNT = 0
        For SK_ENV_DBDTAHR = 1 To P_Tgt.Rows - 1
            P_Tgt.Row = SK_ENV_DBDTAHR
            P_Tgt.Col = 0
            If P_Tgt.CellForeColor = Color.Cyan Then
                SK_ENV_CELLP_CNT = SK_ENV_DBDTAHR
                Exit For
            End If
        Next SK_ENV_DBDTAHR
        If SK_ENV_CELLP_CNT > 0 Then
            SK_ENV_STARTROW = Val(SK_ENV_STARTROW) + SK_ENV_CELLP_CNT
        End If
        ' A page-number footer takes one body line.
        If Val(P_PageNo) > 0 Then
            SK_ENV_TOTALROW = Val(SK_ENV_TOTALROW) + 1
        End If
        ' Body lines per page = page length - header lines - footer lines - 4. For example, page
        ' length 66, 5 header lines and page numbers on gives 66 - 5 - 1 - 4 = 56.
        SK_ENV_TOTROWPAGE = Val(P_PageLength) - Val(SK_ENV_STARTROW) - Val(SK_ENV_TOTALROW) - 4
        SubCnt = 0
        ' Pre-builds P_LineSpacing blank lines used for spacing between rows when vertical lines
        ' are off; a spacing of 2 gives two ten-space lines.
        Do Until SubCnt >= Val(P_LineSpacing)
            If SK_ENV_VLINEROW = "" Then
                SK_ENV_VLINEROW = Space(10)
            Else
                SK_ENV_VLINEROW = SK_ENV_VLINEROW & "|P|M|S|" & Space(10)
            End If
            SubCnt = SubCnt + 1
        Loop
        'Adding Stored Column After
        Dim SK_ENV_ADDEDCOL, SK_ENV_ROWCOUNTGOODADD, SK_ENV_CONTDROW, SK_ENV_TOPAGESET, SK_ENV_COLTXTARR As Object
        Dim SK_ENV_COLWDSTA, SK_ENV_COUNT, SK_ENV_ADDROWC, SK_ENV_STRECALCOLFINPR, SK_ENV_LVLINE, SK_ENV_PREV_CELLP, SK_ENV_TRCELLP As Object
        Dim SK_ENV_ROWCELLP, P_Char, SK_ENV_LASTCOLCHAR, SK_ENV_TRCELL As Object
        Dim SK_ENV_HEADROW, SK_ENV_PRNPOSTNS, SK_ENV_POSTNSLEN, SK_ENV_FINPRNSTR As Object
        Dim SK_ENV_PREHEADERP, SK_ENV_LCOLPTXT, SK_ENV_GCOLPTXT, SK_ENV_STCPHEADBLNK As Object
        Dim SK_ENV_ADDEDCOLNUP, SK_ENV_CHARDIV, SK_ENV_DATACELLP, SK_ENV_STCPHEADBLNKCNT, SK_ENV_VLINESPACE, SK_ENV_BLANKLOOPS As Object
        SK_ENV_ADDEDCOL = Split(Col_RangeList, ",")
        SK_ENV_ROWCOUNTGOODADD = 0
        SK_ENV_CONTDROW = 0
        ' With no to-page given, P_ToPage is kept one past the current page, so every page passes
        ' the range filter and shows "Contd..." until the band's last page.
        SK_ENV_TOPAGESET = P_ToPage
        ' Leading commas shift the tags so the array is indexed by grid column. With ColStart 2
        ' and tags "RED,DEFAULT" the string is ",,RED,DEFAULT", giving index 2 = RED and index 3 =
        ' DEFAULT.
        SK_ENV_COLTXTARR = Split(New String(","c, Val(P_ColStart)) & SK_ENV_PRECOLTXT, ",")
        ' Each column band prints as its own run of pages, and page numbering carries on from band
        ' to band without resetting.
        For SK_ENV_ADDEDCOLNU = LBound(SK_ENV_ADDEDCOL) To UBound(SK_ENV_ADDEDCOL)
            SK_ENV_COLWDSTA = Split(SK_ENV_ADDEDCOL(SK_ENV_ADDEDCOLNU), "-")
            P_ColStart = Val(SK_ENV_COLWDSTA(0))
            P_ColEnd = Val(SK_ENV_COLWDSTA(1))
            SK_ENV_COUNT = 0
            SK_ENV_ADDROWC = ""
            ' The page counter starts at 1 on the first band only, because later bands find it
            ' already non-zero.
            If Val(SK_ENV_ROWCOUNTGOODADD) = 0 Then SK_ENV_ROWCOUNTGOODADD = 1
            SK_ENV_STRECALCOLFINPR = ""
            SK_ENV_LVLINE = ""
            SK_ENV_PREV_CELLP = ""
            SK_ENV_TRCELLP = ""
            If Val(SK_ENV_TOPAGESET) = 0 Then
                P_ToPage = Val(SK_ENV_ROWCOUNTGOODADD) + 1
            End If
            SK_ENV_CELLP_CNT = 0
            For SK_ENV_DBDTAHR = 1 To P_Tgt.Rows - 1
                P_Tgt.Row = SK_ENV_DBDTAHR
                P_Tgt.Col = 0
                If P_Tgt.CellForeColor = Color.Cyan Then
                    SK_ENV_CELLP_CNT = SK_ENV_DBDTAHR
                    Exit For
                End If
            Next SK_ENV_DBDTAHR
            ' Builds the caption lines, one for each caption row 0..cyan row, each ended by the
            ' separator. The dashed rule is rebuilt for every caption row, so the one kept is that
            ' of the last row.
            For SK_ENV_ROWCELLP = 0 To SK_ENV_CELLP_CNT
                SK_ENV_PREV_CELLP = ""
                For SubCnt = P_ColStart To P_ColEnd
                    P_Tgt.Row = 1
                    P_Tgt.Col = SubCnt
                    If P_AllCol = 0 Or SK_ENV_COLTXTARR(SubCnt) = "RED" Then
                        SK_ENV_COLTWIPS = P_Tgt.ColWidth(SubCnt)
                        If SK_ENV_COLTWIPS <= -1 Then SK_ENV_COLTWIPS = 1000
                        SK_ENV_COLDIV = SK_ENV_COLTWIPS / 135
                        ' Printed cell width is Int(twips / 135) + 1; 1350 twips gives 11
                        ' characters and 1000 gives 8.
                        SK_ENV_COLCHAR = Int(Val(SK_ENV_COLDIV))
                        SK_ENV_COLCHAR = SK_ENV_COLCHAR + 1
                        P_Char = Val(SK_ENV_COLCHAR)
                        ' Remembers the width of the last printed caption column; continuation
                        ' lines use it as their indent.
                        SK_ENV_LASTCOLCHAR = P_Char
                        SK_ENV_TRCELL = LTrim(RTrim(P_Tgt.TextMatrix(SK_ENV_ROWCELLP, SubCnt)))
                        SK_ENV_TRCELLLEN = Len(SK_ENV_TRCELL)
                        If SK_ENV_PREV_CELLP = "" Then
                            SK_ENV_PREV_CELLP = New String("-"c, Val(P_Char))
                        Else
                            SK_ENV_PREV_CELLP = SK_ENV_PREV_CELLP & New String("-"c, Val(P_Char))
                        End If
                        ' With vertical lines, one character of the cell is given to the "|" added
                        ' in front of it below.
                        If Val(P_VLine) > 0 Then
                            P_Char = P_Char - 1
                        End If
                        ' Alignment 7 pads on the left and leaves one trailing space; others pad
                        ' on the right. With width 11 and "123.50", the result is 4 spaces, the
                        ' text and 1 space, or the text and 5 spaces. Text of 11 or more
                        ' characters is cut to 10 characters plus a space.
                        If P_Tgt.ColAlignment(SubCnt) = 7 Then
                            If SK_ENV_TRCELLLEN >= P_Char Then
                                SK_ENV_TRCELLP = Strings.Left(SK_ENV_TRCELL, P_Char - 1) & Space(1)
                            Else
                                SK_ENV_TRCELLP = Space(P_Char - SK_ENV_TRCELLLEN - 1) & SK_ENV_TRCELL & Space(1)
                            End If
                        Else
                            If SK_ENV_TRCELLLEN >= P_Char Then
                                SK_ENV_TRCELLP = Strings.Left(SK_ENV_TRCELL, P_Char - 1) & Space(1)
                            Else
                                SK_ENV_TRCELLP = SK_ENV_TRCELL & Space(P_Char - SK_ENV_TRCELLLEN)
                            End If
                        End If
                        ' Column 0 also gets a leading bar, and every cell ends with a bar, so
                        ' cells join into one boxed line.
                        If SubCnt = 0 Then
                            SK_ENV_TRCELLP = "|" & SK_ENV_TRCELLP & "|"
                        Else
                            SK_ENV_TRCELLP = SK_ENV_TRCELLP & "|"
                        End If
                        ' Caption cells are checked for yellow in row 1, and wrapped in the two
                        ' marker texts only when both are non-blank.
                        If LTrim(RTrim(P_YellowTxt1)) <> "" And LTrim(RTrim(P_YellowTxt2)) <> "" Then
                            P_Tgt.Row = 1
                            P_Tgt.Col = SubCnt
                            If P_Tgt.CellBackColor = Color.Yellow Then
                                SK_ENV_TRCELLP = P_YellowTxt1 & SK_ENV_TRCELLP & P_YellowTxt2
                            End If
                        End If
                        If Val(P_VLine) > 0 Then
                            SK_ENV_TRCELLP = "|" & SK_ENV_TRCELLP
                        End If
                        ' Builds a row of bars and blanks matching the cell layout, used for line
                        ' spacing when vertical lines are on.
                        If Val(P_VLine) > 0 Then
                            If SK_ENV_LVLINE = "" Then
                                SK_ENV_LVLINE = "|" & Space(P_Char)
                            Else
                                SK_ENV_LVLINE = SK_ENV_LVLINE & "|" & Space(P_Char)
                            End If
                        End If
                        If SK_ENV_STRECALCOLFINPR = "" Then
                            SK_ENV_STRECALCOLFINPR = SK_ENV_TRCELLP
                        Else
                            SK_ENV_STRECALCOLFINPR = SK_ENV_STRECALCOLFINPR & SK_ENV_TRCELLP
                        End If
                    End If
                Next SubCnt
                SK_ENV_STRECALCOLFINPR = SK_ENV_STRECALCOLFINPR & "|P|M|S|"
            Next SK_ENV_ROWCELLP
            SK_ENV_STRECALCOLFINPR = SK_ENV_STRECALCOLFINPR & SK_ENV_PREV_CELLP
            ' Data starts after the caption rows. The colour marks of a row are read from the
            ' first non-fixed column.
            For SubCnt = P_RowCur + SK_ENV_CELLP_CNT To P_RowEnd
                P_Tgt.Col = P_Tgt.FixedCols
                P_Tgt.Row = SubCnt
                SK_ENV_HEADROW = 0
                ' A blue row gets a blank line in front of it, which counts toward the page and
                ' can close the page by itself.
                If P_Tgt.CellBackColor = Color.Blue Then
                    If SK_ENV_ADDROWC = "" Then
                        SK_ENV_ADDROWC = Space(10)
                    Else
                        SK_ENV_ADDROWC = SK_ENV_ADDROWC & "|P|M|S|" & Space(10)
                    End If
                    SK_ENV_COUNT = SK_ENV_COUNT + 1
                    ' Closing a page: the captions, then the company header, are put in front of
                    ' the body. After the first numbered page, a right-aligned "Contd..." goes on
                    ' top and the body is one line shorter to make room for it.
                    If Val(SK_ENV_COUNT) = Val(SK_ENV_TOTROWPAGE) Then
                        SK_ENV_ADDROWC = SK_ENV_STRECALCOLFINPR & "|P|M|S|" & SK_ENV_ADDROWC
                        If SK_ENV_PFCOMHEADER <> "" Then
                            SK_ENV_ADDROWC = SK_ENV_PFCOMHEADER & "|P|M|S|" & SK_ENV_ADDROWC
                        End If
                        If Val(SK_ENV_CONTDROW) > 0 Then
                            SK_ENV_PRNPOSTNS = "Contd..."
                            SK_ENV_POSTNSLEN = Len(SK_ENV_PRNPOSTNS) + 5
                            ' Right-aligns the marker to end five characters short of the right
                            ' edge: at width 80, "Contd..." (8 characters) gets 80 - 13 = 67
                            ' leading spaces.
                            SK_ENV_PRNPOSTNS = Space(Val(P_CharPerLine) - Val(SK_ENV_POSTNSLEN)) & SK_ENV_PRNPOSTNS
                            SK_ENV_ADDROWC = SK_ENV_PRNPOSTNS & "|P|M|S|" & SK_ENV_ADDROWC
                        End If
                        If Val(P_PageNo) > 0 Then
                            SK_ENV_PRNPOSTNS = "Page " & Val(SK_ENV_ROWCOUNTGOODADD)
                            ' "Contd..." follows the page number while pages remain before the
                            ' to-page. "Page 3  Contd..." is 16 characters, so at width 80 it gets
                            ' 59 spaces.
                            If Val(SK_ENV_ROWCOUNTGOODADD) < Val(P_ToPage) Then
                                SK_ENV_PRNPOSTNS = SK_ENV_PRNPOSTNS & "  Contd..."
                            End If
                            SK_ENV_POSTNSLEN = Len(SK_ENV_PRNPOSTNS) + 5
                            SK_ENV_PRNPOSTNS = Space(Val(P_CharPerLine) - Val(SK_ENV_POSTNSLEN)) & SK_ENV_PRNPOSTNS
                            SK_ENV_ADDROWC = SK_ENV_ADDROWC & "|P|M|S|" & SK_ENV_PRNPOSTNS
                            If Val(SK_ENV_CONTDROW) = 0 Then
                                SK_ENV_CONTDROW = 5
                                SK_ENV_TOTROWPAGE = Val(SK_ENV_TOTROWPAGE) - 1
                            End If
                        End If
                        ' Two blank lines end each full page.
                        SK_ENV_ADDROWC = SK_ENV_ADDROWC & "|P|M|S|" & Space(10) & "|P|M|S|" & Space(10)
                        ' Only pages inside the from..to range are added to the result; pages
                        ' outside it are still counted so numbering stays right.
                        If Val(SK_ENV_ROWCOUNTGOODADD) >= Val(P_FromPage) And Val(SK_ENV_ROWCOUNTGOODADD) <= Val(P_ToPage) Then
                            If SK_ENV_FINPRNSTR = "" Then
                                SK_ENV_FINPRNSTR = SK_ENV_ADDROWC
                            Else
                                SK_ENV_FINPRNSTR = SK_ENV_FINPRNSTR & "|P|M|S|" & SK_ENV_ADDROWC
                            End If
                        End If
                        SK_ENV_COUNT = 0
                        SK_ENV_ROWCOUNTGOODADD = Val(SK_ENV_ROWCOUNTGOODADD) + 1
                        SK_ENV_ADDROWC = ""
                        If Val(SK_ENV_TOPAGESET) = 0 Then
                            P_ToPage = Val(SK_ENV_ROWCOUNTGOODADD) + 1
                        End If
                    End If
                End If
                SK_ENV_PREHEADERP = ""
                SK_ENV_LCOLPTXT = 0
                SK_ENV_GCOLPTXT = ""
                SK_ENV_STCPHEADBLNK = 0
                For SK_ENV_ADDEDCOLNUP = P_ColStart To P_ColEnd
                    SK_ENV_COLTWIPS = P_Tgt.ColWidth(SK_ENV_ADDEDCOLNUP)
                    If SK_ENV_COLTWIPS <= -1 Then SK_ENV_COLTWIPS = 1000
                    SK_ENV_CHARDIV = SK_ENV_COLTWIPS / 135
                    P_Char = Int(Val(SK_ENV_CHARDIV))
                    P_Char = P_Char + 1
                    ' Printed columns produce a padded cell. When filtering is on, a MAGENTA
                    ' column's text goes into a separate continuation line printed under the row.
                    If P_AllCol = 0 Or SK_ENV_COLTXTARR(SK_ENV_ADDEDCOLNUP) = "RED" Then
                        SK_ENV_TRCELL = LTrim(RTrim(P_Tgt.TextMatrix(SubCnt, SK_ENV_ADDEDCOLNUP)))
                        SK_ENV_TRCELLLEN = Len(Trim(SK_ENV_TRCELL))
                        If Val(P_VLine) > 0 Then
                            P_Char = P_Char - 1
                        End If
                        If P_Tgt.ColAlignment(SK_ENV_ADDEDCOLNUP) = 7 Then
                            If SK_ENV_TRCELLLEN >= P_Char Then
                                SK_ENV_DATACELLP = Strings.Left(SK_ENV_TRCELL, P_Char - 1) & Space(1)
                            Else
                                SK_ENV_DATACELLP = Space(P_Char - SK_ENV_TRCELLLEN - 1) & SK_ENV_TRCELL & Space(1)
                            End If
                        Else
                            If SK_ENV_TRCELLLEN >= P_Char Then
                                SK_ENV_DATACELLP = Strings.Left(SK_ENV_TRCELL, P_Char - 1) & Space(1)
                            Else
                                SK_ENV_DATACELLP = SK_ENV_TRCELL & Space(P_Char - SK_ENV_TRCELLLEN)
                            End If
                        End If
                        If SK_ENV_ADDEDCOLNUP = 0 Then
                            SK_ENV_DATACELLP = "|" & SK_ENV_DATACELLP & "|"
                        Else
                            SK_ENV_DATACELLP = SK_ENV_DATACELLP & "|"
                        End If
                        If LTrim(RTrim(P_YellowTxt1)) <> "" And LTrim(RTrim(P_YellowTxt2)) <> "" Then
                            P_Tgt.Row = SubCnt
                            P_Tgt.Col = SK_ENV_ADDEDCOLNUP
                            If P_Tgt.CellBackColor = Color.Yellow Then
                                SK_ENV_DATACELLP = P_YellowTxt1 & SK_ENV_DATACELLP & P_YellowTxt2
                            End If
                        End If
                        If Val(P_VLine) > 0 Then
                            SK_ENV_DATACELLP = "|" & SK_ENV_DATACELLP
                        End If
                        If SK_ENV_PREHEADERP = "" Then
                            SK_ENV_PREHEADERP = SK_ENV_DATACELLP
                        Else
                            SK_ENV_PREHEADERP = SK_ENV_PREHEADERP & SK_ENV_DATACELLP
                        End If
                        If Val(P_Hline) > 0 Then
                            SK_ENV_STCPHEADBLNK = P_Char + 1
                        Else
                            SK_ENV_STCPHEADBLNK = P_Char
                        End If
                    Else
                        If SK_ENV_COLTXTARR(SK_ENV_ADDEDCOLNUP) = "MAGENTA" Then
                            If P_AllCol > 0 Then
                                P_Tgt.Col = SK_ENV_ADDEDCOLNUP
                                SK_ENV_STCPHEADBLNKCNT = SK_ENV_STCPHEADBLNK
                                SK_ENV_TRCELL = LTrim(RTrim(P_Tgt.TextMatrix(SubCnt, SK_ENV_ADDEDCOLNUP)))
                                SK_ENV_TRCELLLEN = Len(Trim(SK_ENV_TRCELL))
                                If Val(P_VLine) > 0 Then
                                    SK_ENV_STCPHEADBLNKCNT = SK_ENV_STCPHEADBLNKCNT - 1
                                End If
                                ' The continuation text is indented by the last caption column's
                                ' width + 1. With width 80, last width 11 and a 30-character
                                ' magenta column, 71 > 30, so the text is 12 spaces, the first 30
                                ' characters and a space.
                                If (P_CharPerLine - SK_ENV_LASTCOLCHAR) + 2 > P_Char Then
                                    SK_ENV_DATACELLP = Space(SK_ENV_LASTCOLCHAR + 1) & Strings.Left(SK_ENV_TRCELL, P_Char) & Space(1)
                                Else
                                    SK_ENV_DATACELLP = Space(SK_ENV_LASTCOLCHAR + 1) & Strings.Left(SK_ENV_TRCELL, P_Char - SK_ENV_LASTCOLCHAR - 2) & Space(1)
                                End If
                                If Val(P_VLine) > 0 Then
                                    SK_ENV_DATACELLP = "|" & SK_ENV_DATACELLP
                                End If
                                ' Each MAGENTA column replaces the continuation text, so only the
                                ' last one in the band is printed; the flag marks that a
                                ' continuation line exists.
                                SK_ENV_GCOLPTXT = SK_ENV_DATACELLP
                                SK_ENV_LCOLPTXT = 5
                            End If
                        End If
                    End If
                    If P_AllCol > 0 And P_Tgt.CellBackColor = Color.Red Then
                        If SK_ENV_GCOLPTXT = "" Then
                            SK_ENV_GCOLPTXT = Space(P_Char)
                        Else
                            SK_ENV_GCOLPTXT = SK_ENV_GCOLPTXT & Space(P_Char)
                        End If
                    End If
                Next SK_ENV_ADDEDCOLNUP
                If SK_ENV_ADDROWC = "" Then
                    SK_ENV_ADDROWC = SK_ENV_PREHEADERP
                Else
                    SK_ENV_ADDROWC = SK_ENV_ADDROWC & "|P|M|S|" & SK_ENV_PREHEADERP
                End If
                ' The caption rule line is appended under every data line.
                SK_ENV_ADDROWC = SK_ENV_ADDROWC & "|P|M|S|" & SK_ENV_PREV_CELLP
                SK_ENV_COUNT = SK_ENV_COUNT + 1
                ' Same page-closing steps as for the blue blank line, applied after the data line.
                If Val(SK_ENV_COUNT) = Val(SK_ENV_TOTROWPAGE) Then
                    SK_ENV_ADDROWC = SK_ENV_STRECALCOLFINPR & "|P|M|S|" & SK_ENV_ADDROWC
                    If SK_ENV_PFCOMHEADER <> "" Then
                        SK_ENV_ADDROWC = SK_ENV_PFCOMHEADER & "|P|M|S|" & SK_ENV_ADDROWC
                    End If
                    If Val(SK_ENV_CONTDROW) > 0 Then
                        SK_ENV_PRNPOSTNS = "Contd..."
                        SK_ENV_POSTNSLEN = Len(SK_ENV_PRNPOSTNS) + 5
                        SK_ENV_PRNPOSTNS = Space(Val(P_CharPerLine) - Val(SK_ENV_POSTNSLEN)) & SK_ENV_PRNPOSTNS
                        SK_ENV_ADDROWC = SK_ENV_PRNPOSTNS & "|P|M|S|" & SK_ENV_ADDROWC
                    End If
                    If Val(P_PageNo) > 0 Then
                        SK_ENV_PRNPOSTNS = "Page " & Val(SK_ENV_ROWCOUNTGOODADD)
                        If Val(SK_ENV_ROWCOUNTGOODADD) < Val(P_ToPage) Then
                            SK_ENV_PRNPOSTNS = SK_ENV_PRNPOSTNS & "  Contd..."
                        End If
                        SK_ENV_POSTNSLEN = Len(SK_ENV_PRNPOSTNS) + 5
                        SK_ENV_PRNPOSTNS = Space(Val(P_CharPerLine) - Val(SK_ENV_POSTNSLEN)) & SK_ENV_PRNPOSTNS
                        SK_ENV_ADDROWC = SK_ENV_ADDROWC & "|P|M|S|" & SK_ENV_PRNPOSTNS
                        If Val(SK_ENV_CONTDROW) = 0 Then
                            SK_ENV_CONTDROW = 5
                            SK_ENV_TOTROWPAGE = Val(SK_ENV_TOTROWPAGE) - 1
                        End If
                    End If
                    SK_ENV_ADDROWC = SK_ENV_ADDROWC & "|P|M|S|" & Space(10) & "|P|M|S|" & Space(10)
                    If Val(SK_ENV_ROWCOUNTGOODADD) >= Val(P_FromPage) And Val(SK_ENV_ROWCOUNTGOODADD) <= Val(P_ToPage) Then
                        If SK_ENV_FINPRNSTR = "" Then
                            SK_ENV_FINPRNSTR = SK_ENV_ADDROWC
                        Else
                            SK_ENV_FINPRNSTR = SK_ENV_FINPRNSTR & "|P|M|S|" & SK_ENV_ADDROWC
                        End If
                    End If
                    SK_ENV_ADDROWC = ""
                    SK_ENV_COUNT = 0
                    SK_ENV_ROWCOUNTGOODADD = Val(SK_ENV_ROWCOUNTGOODADD) + 1
                    If Val(SK_ENV_TOPAGESET) = 0 Then
                        P_ToPage = Val(SK_ENV_ROWCOUNTGOODADD) + 1
                    End If
                End If
                ' The continuation line is its own counted body line and can close the page.
                If Val(SK_ENV_LCOLPTXT) > 0 And P_AllCol > 0 Then
                    If SK_ENV_ADDROWC = "" Then
                        SK_ENV_ADDROWC = SK_ENV_GCOLPTXT
                    Else
                        SK_ENV_ADDROWC = SK_ENV_ADDROWC & "|P|M|S|" & SK_ENV_GCOLPTXT
                    End If
                    SK_ENV_COUNT = SK_ENV_COUNT + 1
                    If Val(SK_ENV_COUNT) = Val(SK_ENV_TOTROWPAGE) Then
                        SK_ENV_ADDROWC = SK_ENV_STRECALCOLFINPR & "|P|M|S|" & SK_ENV_ADDROWC
                        If SK_ENV_PFCOMHEADER <> "" Then
                            SK_ENV_ADDROWC = SK_ENV_PFCOMHEADER & "|P|M|S|" & SK_ENV_ADDROWC
                        End If
                        If Val(SK_ENV_CONTDROW) > 0 Then
                            SK_ENV_PRNPOSTNS = "Contd..."
                            SK_ENV_POSTNSLEN = Len(SK_ENV_PRNPOSTNS) + 5
                            SK_ENV_PRNPOSTNS = Space(Val(P_CharPerLine) - Val(SK_ENV_POSTNSLEN)) & SK_ENV_PRNPOSTNS
                            SK_ENV_ADDROWC = SK_ENV_PRNPOSTNS & "|P|M|S|" & SK_ENV_ADDROWC
                        End If
                        If Val(P_PageNo) > 0 Then
                            SK_ENV_PRNPOSTNS = "Page " & Val(SK_ENV_ROWCOUNTGOODADD)
                            If Val(SK_ENV_ROWCOUNTGOODADD) < Val(P_ToPage) Then
                                SK_ENV_PRNPOSTNS = SK_ENV_PRNPOSTNS & "  Contd..."
                            End If
                            SK_ENV_POSTNSLEN = Len(SK_ENV_PRNPOSTNS) + 5
                            SK_ENV_PRNPOSTNS = Space(Val(P_CharPerLine) - Val(SK_ENV_POSTNSLEN)) & SK_ENV_PRNPOSTNS
                            SK_ENV_ADDROWC = SK_ENV_ADDROWC & "|P|M|S|" & SK_ENV_PRNPOSTNS
                            If Val(SK_ENV_CONTDROW) = 0 Then
                                SK_ENV_CONTDROW = 5
                                SK_ENV_TOTROWPAGE = Val(SK_ENV_TOTROWPAGE) - 1
                            End If
                        End If
                        SK_ENV_ADDROWC = SK_ENV_ADDROWC & "|P|M|S|" & Space(10) & "|P|M|S|" & Space(10)
                        If Val(SK_ENV_ROWCOUNTGOODADD) >= Val(P_FromPage) And Val(SK_ENV_ROWCOUNTGOODADD) <= Val(P_ToPage) Then
                            If SK_ENV_FINPRNSTR = "" Then
                                SK_ENV_FINPRNSTR = SK_ENV_ADDROWC
                            Else
                                SK_ENV_FINPRNSTR = SK_ENV_FINPRNSTR & "|P|M|S|" & SK_ENV_ADDROWC
                            End If
                        End If
                        SK_ENV_ADDROWC = ""
                        SK_ENV_COUNT = 0
                        SK_ENV_ROWCOUNTGOODADD = Val(SK_ENV_ROWCOUNTGOODADD) + 1
                        If Val(SK_ENV_TOPAGESET) = 0 Then
                            P_ToPage = Val(SK_ENV_ROWCOUNTGOODADD) + 1
                        End If
                    End If
                End If
                ' With horizontal lines on, a dashed rule is added under the row unless a page has
                ' just been closed (count 0).
                If Val(P_Hline) > 0 And Val(SK_ENV_COUNT) > 0 Then
                    If SK_ENV_ADDROWC = "" Then
                        SK_ENV_ADDROWC = SK_ENV_PREV_CELLP
                    Else
                        SK_ENV_ADDROWC = SK_ENV_ADDROWC & "|P|M|S|" & SK_ENV_PREV_CELLP
                    End If
                    SK_ENV_COUNT = SK_ENV_COUNT + 1
                    If Val(SK_ENV_COUNT) = Val(SK_ENV_TOTROWPAGE) Then
                        SK_ENV_ADDROWC = SK_ENV_STRECALCOLFINPR & "|P|M|S|" & SK_ENV_ADDROWC
                        If SK_ENV_PFCOMHEADER <> "" Then
                            SK_ENV_ADDROWC = SK_ENV_PFCOMHEADER & "|P|M|S|" & SK_ENV_ADDROWC
                        End If
                        If Val(SK_ENV_CONTDROW) > 0 Then
                            SK_ENV_PRNPOSTNS = "Contd..."
                            SK_ENV_POSTNSLEN = Len(SK_ENV_PRNPOSTNS) + 5
                            SK_ENV_PRNPOSTNS = Space(Val(P_CharPerLine) - Val(SK_ENV_POSTNSLEN)) & SK_ENV_PRNPOSTNS
                            SK_ENV_ADDROWC = SK_ENV_PRNPOSTNS & "|P|M|S|" & SK_ENV_ADDROWC
                        End If
                        If Val(P_PageNo) > 0 Then
                            SK_ENV_PRNPOSTNS = "Page " & Val(SK_ENV_ROWCOUNTGOODADD)
                            If Val(SK_ENV_ROWCOUNTGOODADD) < Val(P_ToPage) Then
                                SK_ENV_PRNPOSTNS = SK_ENV_PRNPOSTNS & "  Contd..."
                            End If
                            SK_ENV_POSTNSLEN = Len(SK_ENV_PRNPOSTNS) + 5
                            SK_ENV_PRNPOSTNS = Space(Val(P_CharPerLine) - Val(SK_ENV_POSTNSLEN)) & SK_ENV_PRNPOSTNS
                            SK_ENV_ADDROWC = SK_ENV_ADDROWC & "|P|M|S|" & SK_ENV_PRNPOSTNS
                            If Val(SK_ENV_CONTDROW) = 0 Then
                                SK_ENV_CONTDROW = 5
                                SK_ENV_TOTROWPAGE = Val(SK_ENV_TOTROWPAGE) - 1
                            End If
                        End If
                        SK_ENV_ADDROWC = SK_ENV_ADDROWC & "|P|M|S|" & Space(10) & "|P|M|S|" & Space(10)
                        If Val(SK_ENV_ROWCOUNTGOODADD) >= Val(P_FromPage) And Val(SK_ENV_ROWCOUNTGOODADD) <= Val(P_ToPage) Then
                            If SK_ENV_FINPRNSTR = "" Then
                                SK_ENV_FINPRNSTR = SK_ENV_ADDROWC
                            Else
                                SK_ENV_FINPRNSTR = SK_ENV_FINPRNSTR & "|P|M|S|" & SK_ENV_ADDROWC
                            End If
                        End If
                        SK_ENV_ADDROWC = ""
                        SK_ENV_COUNT = 0
                        SK_ENV_ROWCOUNTGOODADD = Val(SK_ENV_ROWCOUNTGOODADD) + 1
                        If Val(SK_ENV_TOPAGESET) = 0 Then
                            P_ToPage = Val(SK_ENV_ROWCOUNTGOODADD) + 1
                        End If
                    End If
                End If
                ' Spacing rows are added only within a page. With vertical lines on, the bar row
                ' is repeated P_LineSpacing times; otherwise the pre-built blank rows are used.
                If Val(P_LineSpacing) > 0 And Val(SK_ENV_COUNT) > 0 Then
                    If Val(P_VLine) > 0 Then
                        SK_ENV_VLINEROW = ""
                        SK_ENV_VLINESPACE = 0
                        Do While Not (SK_ENV_VLINESPACE >= Val(P_LineSpacing))
                            If SK_ENV_VLINEROW = "" Then
                                SK_ENV_VLINEROW = SK_ENV_LVLINE
                            Else
                                SK_ENV_VLINEROW = SK_ENV_VLINEROW & "|P|M|S|" & SK_ENV_LVLINE
                            End If
                            SK_ENV_VLINESPACE = SK_ENV_VLINESPACE + 1
                        Loop
                        If SK_ENV_VLINEROW <> "" Then
                            SK_ENV_ADDROWC = SK_ENV_ADDROWC & "|P|M|S|" & SK_ENV_VLINEROW
                        End If
                    Else
                        If SK_ENV_VLINEROW <> "" Then
                            SK_ENV_ADDROWC = SK_ENV_ADDROWC & "|P|M|S|" & SK_ENV_VLINEROW
                        End If
                    End If
                    ' The count jumps by P_LineSpacing here, and a page is closed when the
                    ' count reaches or passes the body length.
                    SK_ENV_COUNT = SK_ENV_COUNT + Val(P_LineSpacing)
                    ' The spacing can push the count past the body length. For example, body 56,
                    ' count 55 and spacing 2 gives 57, which closes the page with one line more
                    ' than the body length.
                    If Val(SK_ENV_COUNT) >= Val(SK_ENV_TOTROWPAGE) Then
                        SK_ENV_ADDROWC = SK_ENV_STRECALCOLFINPR & "|P|M|S|" & SK_ENV_ADDROWC
                        If SK_ENV_PFCOMHEADER <> "" Then
                            SK_ENV_ADDROWC = SK_ENV_PFCOMHEADER & "|P|M|S|" & SK_ENV_ADDROWC
                        End If
                        If Val(SK_ENV_CONTDROW) > 0 Then
                            SK_ENV_PRNPOSTNS = "Contd..."
                            SK_ENV_POSTNSLEN = Len(SK_ENV_PRNPOSTNS) + 5
                            SK_ENV_PRNPOSTNS = Space(Val(P_CharPerLine) - Val(SK_ENV_POSTNSLEN)) & SK_ENV_PRNPOSTNS
                            SK_ENV_ADDROWC = SK_ENV_PRNPOSTNS & "|P|M|S|" & SK_ENV_ADDROWC
                        End If
                        If Val(P_PageNo) > 0 Then
                            SK_ENV_PRNPOSTNS = "Page " & Val(SK_ENV_ROWCOUNTGOODADD)
                            If Val(SK_ENV_ROWCOUNTGOODADD) < Val(P_ToPage) Then
                                SK_ENV_PRNPOSTNS = SK_ENV_PRNPOSTNS & "  Contd..."
                            End If
                            SK_ENV_POSTNSLEN = Len(SK_ENV_PRNPOSTNS) + 5
                            SK_ENV_PRNPOSTNS = Space(Val(P_CharPerLine) - Val(SK_ENV_POSTNSLEN)) & SK_ENV_PRNPOSTNS
                            SK_ENV_ADDROWC = SK_ENV_ADDROWC & "|P|M|S|" & SK_ENV_PRNPOSTNS
                            If Val(SK_ENV_CONTDROW) = 0 Then
                                SK_ENV_CONTDROW = 5
                                SK_ENV_TOTROWPAGE = Val(SK_ENV_TOTROWPAGE) - 1
                            End If
                        End If
                        SK_ENV_ADDROWC = SK_ENV_ADDROWC & "|P|M|S|" & Space(10) & "|P|M|S|" & Space(10)
                        If Val(SK_ENV_ROWCOUNTGOODADD) >= Val(P_FromPage) And Val(SK_ENV_ROWCOUNTGOODADD) <= Val(P_ToPage) Then
                            If SK_ENV_FINPRNSTR = "" Then
                                SK_ENV_FINPRNSTR = SK_ENV_ADDROWC
                            Else
                                SK_ENV_FINPRNSTR = SK_ENV_FINPRNSTR & "|P|M|S|" & SK_ENV_ADDROWC
                            End If
                        End If
                        SK_ENV_ADDROWC = ""
                        SK_ENV_COUNT = 0
                        SK_ENV_ROWCOUNTGOODADD = Val(SK_ENV_ROWCOUNTGOODADD) + 1
                        If Val(SK_ENV_TOPAGESET) = 0 Then
                            P_ToPage = Val(SK_ENV_ROWCOUNTGOODADD) + 1
                        End If
                    End If
                End If
            Next SubCnt
            ' Leftover lines make the last page of the band. A full-width rule closes the body,
            ' and the captions, header and footer are added as for a full page.
            If Val(SK_ENV_COUNT) > 0 Then
                If SK_ENV_HEADERON = 1 Then
                    SK_ENV_ADDROWC = SK_ENV_ADDROWC & "|P|M|S|" & New String("-"c, Val(SK_ENV_HEADERSIZE))
                Else
                    SK_ENV_ADDROWC = SK_ENV_ADDROWC & "|P|M|S|" & New String("-"c, Val(P_CharPerLine))
                End If
                SK_ENV_ADDROWC = SK_ENV_STRECALCOLFINPR & "|P|M|S|" & SK_ENV_ADDROWC
                If SK_ENV_PFCOMHEADER <> "" Then
                    SK_ENV_ADDROWC = SK_ENV_PFCOMHEADER & "|P|M|S|" & SK_ENV_ADDROWC
                End If
                If Val(SK_ENV_CONTDROW) > 0 Then
                    SK_ENV_PRNPOSTNS = "Contd..."
                    SK_ENV_POSTNSLEN = Len(SK_ENV_PRNPOSTNS) + 5
                    SK_ENV_PRNPOSTNS = Space(Val(P_CharPerLine) - Val(SK_ENV_POSTNSLEN)) & SK_ENV_PRNPOSTNS
                    SK_ENV_ADDROWC = SK_ENV_PRNPOSTNS & "|P|M|S|" & SK_ENV_ADDROWC
                End If
                If Val(P_PageNo) > 0 Then
                    SK_ENV_PRNPOSTNS = "Page " & Val(SK_ENV_ROWCOUNTGOODADD)
                    If Val(SK_ENV_ROWCOUNTGOODADD) < Val(P_ToPage) Then
                        ' On the last band the footer shows just "Page n"; earlier bands keep
                        ' "Contd..." while pages remain.
                        If SK_ENV_ADDEDCOLNU = UBound(SK_ENV_ADDEDCOL) Then
                            SK_ENV_PRNPOSTNS = SK_ENV_PRNPOSTNS
                        Else
                            SK_ENV_PRNPOSTNS = SK_ENV_PRNPOSTNS & "  Contd..."
                        End If
                    Else
                        SK_ENV_PRNPOSTNS = SK_ENV_PRNPOSTNS
                    End If
                    SK_ENV_POSTNSLEN = Len(SK_ENV_PRNPOSTNS) + 5
                    SK_ENV_PRNPOSTNS = Space(Val(P_CharPerLine) - Val(SK_ENV_POSTNSLEN)) & SK_ENV_PRNPOSTNS
                    SK_ENV_ADDROWC = SK_ENV_ADDROWC & "|P|M|S|" & SK_ENV_PRNPOSTNS
                    If Val(SK_ENV_CONTDROW) = 0 Then
                        SK_ENV_CONTDROW = 5
                        SK_ENV_TOTROWPAGE = Val(SK_ENV_TOTROWPAGE) - 1
                    End If
                End If
                ' Every band except the last pads its partial page with blank lines to full body
                ' height. With body 56 and count 20, 36 blank lines are added, so the next band
                ' starts on a fresh page.
                If SK_ENV_ADDEDCOLNU < UBound(SK_ENV_ADDEDCOL) Then
                    If Val(SK_ENV_TOTROWPAGE) > Val(SK_ENV_COUNT) Then
                        SK_ENV_BLANKLOOPS = Val(SK_ENV_TOTROWPAGE) - Val(SK_ENV_COUNT)
                        SubCnt = 0
                        Do Until SubCnt >= Val(SK_ENV_BLANKLOOPS)
                            SK_ENV_ADDROWC = SK_ENV_ADDROWC & "|P|M|S|" & Space(10)
                            SubCnt = SubCnt + 1
                        Loop
                    End If
                End If
                SK_ENV_ADDROWC = SK_ENV_ADDROWC & "|P|M|S|" & Space(10)
                ' When no page falls inside the range, nothing is ever assigned to the result, and
                ' the function returns Nothing.
                If Val(SK_ENV_ROWCOUNTGOODADD) >= Val(P_FromPage) And Val(SK_ENV_ROWCOUNTGOODADD) <= Val(P_ToPage) Then
                    If SK_ENV_FINPRNSTR = "" Then
                        SK_ENV_FINPRNSTR = SK_ENV_ADDROWC
                    Else
                        SK_ENV_FINPRNSTR = SK_ENV_FINPRNSTR & "|P|M|S|" & SK_ENV_ADDROWC
                    End If
                End If
                SK_ENV_ADDROWC = ""
                SK_ENV_COUNT = 0
                SK_ENV_ROWCOUNTGOODADD = Val(SK_ENV_ROWCOUNTGOODADD) + 1
            End If
        Next SK_ENV_ADDEDCOLNU
        ' Adding Stored Column After End
        SK_PrintTextPages_G230219 = SK_ENV_FINPRNSTR
    End Function
End Class
