' Estimates how many printed pages a hierarchical flex grid needs, without printing anything.
' First it packs the grid's columns into horizontal bands, each fitting one print line of a fixed
' character width. Then it pages every band through the chosen rows, counting row, rule and
' spacing lines against a usable page length left after headers. Cell back colors act as markers:
' red or zero width in row 1 decides which columns are measured, magenta flags a column that costs
' an extra line, and blue on a row adds one more line. The grid's Row and Col are moved as it runs
' and stay on the last cell visited.
Partial Friend Class PrintDialog
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns the page total over all column bands. P_AllColSel 2 uses the current selection, 1
    ''' uses the whole grid with color and width filtering, and any other value uses the whole grid
    ''' unfiltered.
    ''' </summary>
    Public Function SK_NoofPrintPages(ByVal P_Tgt As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid,
                                      ByVal P_NormalCon As Integer,
                                      ByVal P_AllColSel As Integer,
                                      ByVal P_CHeader As Integer,
                                      ByVal P_RHeader As Integer,
                                      ByVal P_PageNo As Integer,
                                      ByVal P_CHeaderText As String,
                                      ByVal P_RHeaderText As String,
                                      ByVal P_PageLength As Integer,
                                      ByVal P_LineSpacing As Integer,
                                      ByVal P_VLine As Integer,
                                      ByVal P_Hline As Integer,
                                      ByVal P_Papersize As Integer, ByVal P_Collate As Integer, Optional ByVal P_FromPage As Long = 0, Optional ByVal P_ToPage As Long = 0, Optional ByVal P_CompanyHeader As String = "", Optional ByVal P_CURROW As Long = 1, Optional ByVal P_Rowsel As Long = 1)
        ' With On Error Resume Next a failing grid call is skipped and counting goes on, so the
        ' function returns whatever total it reaches instead of raising.
        On Error Resume Next
        Dim L_LinePosition As Object
        ' Sets the line width in characters: P_NormalCon above zero gives 120 or 190, otherwise 80
        ' or 132, with the larger figure when P_Papersize is above 80.
        If Val(P_NormalCon) > 0 Then
            If P_Papersize <= 80 Then L_LinePosition = 120
            If P_Papersize > 80 Then L_LinePosition = 190
        Else
            If P_Papersize <= 80 Then L_LinePosition = 80
            If P_Papersize > 80 Then L_LinePosition = 132
        End If
        Dim L_RowStart As Object
        Dim L_RowEnd As Object
        Dim L_ColStart As Object
        Dim L_ColEnd As Object
        Dim L_ChkPaint As Object
        ' Col and ColSel are read here, before the loops below move the current cell. Rows come
        ' from P_CURROW and P_Rowsel rather than from the grid.
        If Val(P_AllColSel) = 2 Then
            L_RowStart = P_CURROW
            L_RowEnd = P_Rowsel
            L_ColStart = P_Tgt.Col
            L_ColEnd = P_Tgt.ColSel
            L_ChkPaint = 0
            ' A one-row selection, where start equals end, widens to every row from 1 to Rows-1,
            ' leaving out row 0.
            If Val(L_RowStart) = Val(L_RowEnd) Then
                L_RowStart = 1
                L_RowEnd = P_Tgt.Rows - 1
            End If
            ' A one-column selection likewise widens to every column from 0 to Cols-1.
            If Val(L_ColStart) = Val(L_ColEnd) Then
                L_ColStart = 0
                L_ColEnd = P_Tgt.Cols - 1
            End If
        Else
            L_ChkPaint = 0
            L_RowStart = 1
            L_RowEnd = P_Tgt.Rows - 1
            L_ColStart = 0
            L_ColEnd = P_Tgt.Cols - 1
        End If
        Dim L_ColWidth As Object
        Dim L_CalcColWidth As Object
        Dim L_CalcColWidth1 As Object
        Dim L_CalcColWidth2 As Object
        Dim L_VLinePosition As Object
        Dim L_VLinePrintPos As Object
        Dim L_ColRange As Object
        Dim L_VLineStartPos As Object
        Dim L_VLinePosition1 As Object
        Dim L_ColBands As Object
        Dim L_CellColor As Object
        Dim L_VRed As Object
        Dim L_Col As Integer
        ' L_ChkPaint becomes 5 if any column in range has a red back color in row 1. Otherwise it
        ' becomes 6 if any column has zero width, and otherwise it stays 0, so every column is
        ' measured.
        If Val(P_AllColSel) = 1 Or Val(P_AllColSel) = 2 Then
            For L_Col = L_ColStart To L_ColEnd
                P_Tgt.Row = 1
                P_Tgt.Col = L_Col
                If P_Tgt.CellBackColor = Color.Red Then
                    L_ChkPaint = 5
                    Exit For
                End If
            Next
            If L_ChkPaint = 0 Then
                For L_Col = L_ColStart To L_ColEnd
                    P_Tgt.Row = 1
                    P_Tgt.Col = L_Col
                    If P_Tgt.ColWidth(L_Col) = 0 Then
                        L_ChkPaint = 6
                        Exit For
                    End If
                Next
            End If
        End If
        L_ColWidth = 0
        L_VLineStartPos = L_ColStart
        For L_Col = L_ColStart To L_ColEnd
            P_Tgt.Row = 1
            P_Tgt.Col = L_Col
            ' A column's width counts when no marker applies, when it is red, or in mode 6 when
            ' its width is above zero. In mode 5 only red columns add width. Columns left out
            ' still get a color entry below.
            If L_ChkPaint = 0 Or P_Tgt.CellBackColor = Color.Red Or (P_Tgt.ColWidth(L_Col) > 0 And L_ChkPaint = 6) Then
                L_CalcColWidth = P_Tgt.ColWidth(L_Col)
                ' Widths below -1 are treated as 1000 twips.
                If L_CalcColWidth < -1 Then L_CalcColWidth = 1000
                L_CalcColWidth1 = L_CalcColWidth / 135 ' Fixedwidth factor for crystal report
                ' Characters taken are width/135 truncated, plus one. For example, 1440 gives
                ' 10.67, then 10, then 11, and a zero width still takes 1.
                L_CalcColWidth2 = Int(Val(L_CalcColWidth1))
                L_CalcColWidth2 = L_CalcColWidth2 + 1
                L_VLinePosition = Val(L_VLinePosition) + Val(L_CalcColWidth2)
                ' With an 80-character line and 11-character columns starting at 0, the totals run
                ' 11 to 77. Column 7 brings it to 88, which is handled by the overflow branch. An
                ' exact fill instead closes the band at this column and restarts the total at
                ' zero.
                If Val(L_VLinePosition) = Val(L_LinePosition) Then
                    L_VLinePrintPos = L_Col
                    L_ColRange = Val(L_VLineStartPos) & "-" & Val(L_VLinePrintPos)
                    L_VLineStartPos = L_Col + 1
                    L_VLinePosition = 0
                    L_VLinePosition1 = 0
                    If L_ColBands = "" Then
                        L_ColBands = L_ColRange
                    Else
                        L_ColBands = L_ColBands & "," & L_ColRange
                    End If
                Else
                    ' On overflow the band closes at the previous column, giving "0-6" in the
                    ' example above. This column then seeds the new band's total, 11.
                    If Val(L_VLinePosition) > Val(L_LinePosition) Then
                        L_VLinePrintPos = L_Col - 1
                        L_ColRange = Val(L_VLineStartPos) & "-" & Val(L_VLinePrintPos)
                        L_VLineStartPos = L_Col
                        L_VLinePosition = Val(L_CalcColWidth2)
                        L_VLinePosition1 = 0
                        If L_ColBands = "" Then
                            L_ColBands = L_ColRange
                        Else
                            L_ColBands = L_ColBands & "," & L_ColRange
                        End If
                    End If
                End If
                ' Repeats the same test on the total as the block above left it. Because that
                ' block already reset the total, this only fires when one column's own width
                ' reaches the line width.
                If Val(P_VLine) > 0 Then
                    If Val(L_VLinePosition) = Val(L_LinePosition) Then
                        L_VLinePrintPos = L_Col
                        L_ColRange = Val(L_VLineStartPos) & "-" & Val(L_VLinePrintPos)
                        L_VLineStartPos = L_Col + 1
                        L_VLinePosition = 0
                        L_VLinePosition1 = 0
                        If L_ColBands = "" Then
                            L_ColBands = L_ColRange
                        Else
                            L_ColBands = L_ColBands & "," & L_ColRange
                        End If
                    Else
                        If Val(L_VLinePosition) > Val(L_LinePosition) Then
                            L_VLinePrintPos = L_Col - 1
                            L_ColRange = Val(L_VLineStartPos) & "-" & Val(L_VLinePrintPos)
                            L_VLineStartPos = L_Col
                            L_VLinePosition = Val(L_CalcColWidth2)
                            L_VLinePosition1 = 0
                            If L_ColBands = "" Then
                                L_ColBands = L_ColRange
                            Else
                                L_ColBands = L_ColBands & "," & L_ColRange
                            End If
                        End If
                    End If
                End If
                ' Measured columns are tagged RED whatever their real color. Unmeasured ones are
                ' tagged MAGENTA or DEFAULT from their row-1 back color.
                L_CellColor = "RED"
            Else
                If P_Tgt.CellBackColor = Color.Magenta Then
                    L_CellColor = "MAGENTA"
                Else
                    L_CellColor = "DEFAULT"
                End If
            End If
            ' L_VRed gets one entry for every column from first to last, measured or not, so it is
            ' later indexed by column minus the first column.
            If L_VRed = "" Then
                L_VRed = L_CellColor
            Else
                L_VRed = L_VRed & "," & L_CellColor
            End If
            L_VLinePosition1 = L_VLinePosition1 + 1  '' For Magenta Color indicate selected column
        Next
        ' After the For loop L_Col is one past L_ColEnd, so this marks the last column. The final
        ' band is added when no band exists yet, or when it is not empty.
        L_VLinePrintPos = L_Col - 1 '' last column value
        L_ColRange = Val(L_VLineStartPos) & "-" & Val(L_VLinePrintPos)
        L_VLinePosition = 0
        L_VLinePosition1 = 0
        If L_ColBands = "" Then
            L_ColBands = L_ColRange
        ElseIf Val(L_VLineStartPos) <= Val(L_VLinePrintPos) Then
            L_ColBands = L_ColBands & "," & L_ColRange
        End If
        Dim L_HeaderLineCount As Object, L_PageHeader As Object, L_Header As Object, L_PageLength As Object
        L_HeaderLineCount = 0
        L_PageHeader = 0
        ' Each non-blank line of P_CHeaderText, split on carriage return, counts, plus one. For
        ' example, "A", "" and "B" give 2 + 1 = 3.
        If Val(P_CHeader) > 0 Then
            L_Header = Split(P_CHeaderText, vbCr)
            For L_Col = LBound(L_Header) To UBound(L_Header)
                If LTrim(RTrim(L_Header(L_Col))) <> "" Then
                    L_HeaderLineCount = Val(L_HeaderLineCount) + 1
                End If
            Next
            L_HeaderLineCount = Val(L_HeaderLineCount) + 1
        End If
        ' Row header text longer than the line width is counted as two lines.
        If Val(P_RHeader) > 0 Then
            If Len(P_RHeaderText) > Val(L_LinePosition) Then
                L_HeaderLineCount = Val(L_HeaderLineCount) + 2
            Else
                L_HeaderLineCount = Val(L_HeaderLineCount) + 1
            End If
        End If
        L_HeaderLineCount = Val(L_HeaderLineCount) + 1
        If Val(P_PageNo) > 0 Then
            L_PageHeader = Val(L_PageHeader) + 1
        End If
        ' For example, P_PageLength 66 with a column header worth 3, a short row header worth 1,
        ' the fixed line and a page number gives 66 - 5 - 1 - 4 = 56.
        L_PageLength = Val(P_PageLength) - Val(L_HeaderLineCount) - Val(L_PageHeader) - 4
        Dim L_ArrDb As Object
        Dim L_PageCount As Object
        Dim L_DbPrintLineCount As Object
        Dim L_ToPage As Object
        Dim L_ShowRowColor As Object
        L_ArrDb = Split(L_ColBands, ",")
        L_PageCount = 0
        L_DbPrintLineCount = 0
        L_ToPage = P_ToPage
        L_ShowRowColor = Split(L_VRed, ",")
        ' L_ColStart is overwritten per band below, so the first column is kept here to index the
        ' color list.
        Dim L_TagColStart As Object = L_ColStart
        Dim L_Db As Object
        Dim L_ArrShowRow As Object
        Dim L_PageLineCount As Object
        Dim L_RowWidth As Object
        Dim L_RowText As Object
        Dim L_SelectedCol As Object
        Dim L_PrintLine As Object
        Dim L_RowColWidth As Object
        Dim K As Object
        ' Each band is paged on its own through all chosen rows, and starting a band adds a page.
        For L_Db = LBound(L_ArrDb) To UBound(L_ArrDb)
            L_ArrShowRow = Split(L_ArrDb(L_Db), "-")
            L_ColStart = Val(L_ArrShowRow(0))
            L_ColEnd = Val(L_ArrShowRow(1))
            L_PageLineCount = 0
            L_PageCount = Val(L_PageCount) + 1
            ' L_Col is reused as the row index. The row's marker color is read at the first
            ' non-fixed column.
            For L_Col = L_RowStart To L_RowEnd
                P_Tgt.Col = P_Tgt.FixedCols
                P_Tgt.Row = L_Col
                L_RowWidth = 0
                ' A blue row costs one extra line and can break a page, but it does not take part
                ' in the page-number adjustment.
                If P_Tgt.CellBackColor = Color.Blue Then
                    L_PageLineCount = L_PageLineCount + 1
                    If Val(L_PageLineCount) = Val(L_PageLength) Then
                        L_PageLineCount = 0
                        L_PageCount = Val(L_PageCount) + 1
                    End If
                End If
                L_RowText = ""
                L_SelectedCol = 0
                L_PrintLine = ""
                L_RowColWidth = 0
                ' Any MAGENTA column inside this band's range sets the flag when L_ChkPaint is 5
                ' or 6.
                For K = L_ColStart To L_ColEnd
                    If L_ShowRowColor(K - Val(L_TagColStart)) = "MAGENTA" And L_ChkPaint > 0 Then
                        L_SelectedCol = 5 ''Only Selected Column
                    End If
                Next
                L_PageLineCount = L_PageLineCount + 1
                ' A page breaks only when the count lands exactly on the length: the count resets
                ' and a page is added. With page numbers on, the first break or band end anywhere
                ' shortens L_PageLength by one for every later page, and L_DbPrintLineCount = 5
                ' marks that as done.
                If Val(L_PageLineCount) = Val(L_PageLength) Then
                    If Val(P_PageNo) > 0 Then
                        If Val(L_DbPrintLineCount) = 0 Then
                            L_DbPrintLineCount = 5
                            L_PageLength = Val(L_PageLength) - 1
                        End If
                    End If
                    L_PageLineCount = 0
                    L_PageCount = Val(L_PageCount) + 1
                End If
                ' A row in a band holding a MAGENTA column costs one more line.
                If Val(L_SelectedCol) > 0 And L_ChkPaint > 0 Then
                    L_PageLineCount = L_PageLineCount + 1
                    If Val(L_PageLineCount) = Val(L_PageLength) Then
                        If Val(P_PageNo) > 0 Then
                            If Val(L_DbPrintLineCount) = 0 Then
                                L_DbPrintLineCount = 5
                                L_PageLength = Val(L_PageLength) - 1
                            End If
                        End If
                        L_PageLineCount = 0
                        L_PageCount = Val(L_PageCount) + 1
                    End If
                End If
                ' A horizontal rule costs one line per row.
                If Val(P_Hline) > 0 Then
                    L_PageLineCount = L_PageLineCount + 1
                    If Val(L_PageLineCount) = Val(L_PageLength) Then
                        If Val(P_PageNo) > 0 Then
                            If Val(L_DbPrintLineCount) = 0 Then
                                L_DbPrintLineCount = 5
                                L_PageLength = Val(L_PageLength) - 1
                            End If
                        End If
                        L_PageLineCount = 0
                        L_PageCount = Val(L_PageCount) + 1
                    End If
                End If
                ' Line spacing is added in one step of P_LineSpacing lines.
                If Val(P_LineSpacing) > 0 Then
                    L_PageLineCount = L_PageLineCount + Val(P_LineSpacing)
                    If Val(L_PageLineCount) = Val(L_PageLength) Then
                        If Val(P_PageNo) > 0 Then
                            If Val(L_DbPrintLineCount) = 0 Then
                                L_DbPrintLineCount = 5
                                L_PageLength = Val(L_PageLength) - 1
                            End If
                        End If
                        L_PageLineCount = 0
                        L_PageCount = Val(L_PageCount) + 1
                    End If
                End If
            Next
            ' Leftover lines at the end of a band were already counted as a page at the band start
            ' or the last break, so only the reset and the one-time page-number adjustment happen
            ' here.
            If Val(L_PageLineCount) > 0 Then
                If Val(P_PageNo) > 0 Then
                    If Val(L_DbPrintLineCount) = 0 Then
                        L_DbPrintLineCount = 5
                        L_PageLength = Val(L_PageLength) - 1
                    End If
                End If
                L_PageLineCount = 0
            End If
        Next
        SK_NoofPrintPages = Val(L_PageCount)
    End Function
End Class
