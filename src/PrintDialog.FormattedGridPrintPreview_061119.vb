' Prints a block of an MSHFlexGrid through a Crystal report, by turning the grid into text rows in
' the GridData table, which the report then reads together with the company table. Columns are
' first grouped into ranges whose summed character widths fit one printed line. Each range is then
' written as its own run of records: one shared header string and one record per grid row. Cell
' colours steer the output: red in row 1 or a zero column width picks which columns print, blue
' rows become dashed lines, yellow cells turn bold, and magenta cells in non-printed columns can
' go on a second line. GridData is emptied at the start, so each call replaces whatever an earlier
' call left there.
Imports CrystalDecisions.CrystalReports.Engine

Partial Friend Class PrintDialog
    Inherits System.Windows.Forms.Form
    ''Grid Printig

    Public Sub RG_FormattedGridPrintPreview_061119(ByVal P_RptName As String, ByVal P_Tgt As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid, ByVal P_ReportTitle As String, Optional ByVal P_CompanyHeader As Long = 0, Optional ByVal P_ReportHeader As Long = 0, Optional ByVal P_PageFooter As Long = 0, Optional ByVal P_NoofPages As Long = 0, Optional ByVal P_ReportDateTime As Long = 0, Optional ByVal P_ReportDatetimeLocation As String = "", Optional ByVal P_Font As Long = 0, Optional ByVal P_Orientation As Long = 0)
        ' On any runtime error the message is shown, and Resume Next continues with the statement
        ' after the failing one. The method therefore keeps going with whatever state that step
        ' left, for example an unopened recordset or a half-filled GridData.
        On Error GoTo ErrPart
        Dim J1, J2, GAP, Fsiz, ItemsTot, PK, StrRow, EndRow, PrnString, RangeStartCol, ColMark, strRangeList, ColmStrTmp, ColmTotwdth, RangeEndCol, I1, I2 As Object
        Dim RangeIdx, RangeEnds, ReportStr, strHead, PrintStr, HdngStr, RowLineStr, CellHideFlag, ReportStrcellHide, ColmLeng, I3, hdgSTR, TempCellWidth, CellHideLeng1, CellHideLeng2, CellhideStr As Object
        Dim ColmList As String
        Dim ColmStr1() As String
        Dim ReportStrLine As String
        Dim I, J, K, K3, I11, PrintStrLeng As Integer
        Dim GRRs As New ADODB.Recordset
        ' The delete runs through Recordset.Open and yields no open rowset, which is why the state
        ' is tested before closing. Rows from an earlier call are removed before any new ones are
        ' added.
        GRRs.Open("Delete * From GridData", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If GRRs.State = 1 Then GRRs.Close()
        ' Reopened with pessimistic locking so that each grid row can be added below through
        ' AddNew and Update.
        GRRs.Open("Select * From GridData", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockPessimistic)

        ' LengAdjust widens every column for larger fonts: size 10 gives (10-8)*100 = 200, size 14
        ' gives (14-8)*120 = 720, and size 8 or below, including the default 0, gives 0.
        Dim LengAdjust As Long
        If P_Font > 8 Then
            If P_Font > 12 Then
                LengAdjust = (P_Font - 8) * 120
            Else
                LengAdjust = (P_Font - 8) * 100
            End If
        Else
            LengAdjust = 0
        End If
        ' Fsiz is a divisor in every width calculation, so a font of 0 falls back to 8 here rather
        ' than dividing by zero.
        If P_Font = 0 Then
            Fsiz = 8
        Else
            Fsiz = P_Font
        End If


        ' J2 is the character budget of one printed line: 120, or 210 when orientation 2 selects
        ' landscape further down.
        J2 = 120
        If P_Orientation = 2 Then
            J2 = 210
        End If
        J1 = Val(J2) * 1000 / Val(Fsiz)
        J1 = Fix(Val(J1))
        ' The selection must be read before the loops below move the current cell through Row and
        ' Col. Those moves change Row, Col, RowSel and ColSel. Min and Max accept a selection made
        ' in either direction.
        StrRow = Math.Min(P_Tgt.Row, P_Tgt.RowSel)
        EndRow = Math.Max(P_Tgt.Row, P_Tgt.RowSel)
        I1 = P_Tgt.Col
        I2 = P_Tgt.ColSel
        ColMark = 0
        ' A selection of a single row means no block was chosen, so every data row from 1 to
        ' Rows-1 prints. Row 0 is kept for the header text.
        If Val(StrRow) = Val(EndRow) Then
            StrRow = 1
            EndRow = P_Tgt.Rows - 1
        End If
        ' In the same way, a selection of a single column widens to all columns, 0 to Cols-1.
        If Val(I1) = Val(I2) Then
            I1 = 0
            I2 = P_Tgt.Cols - 1
        End If
        ' ColMark is the column-selection mode. It becomes 5 as soon as any column in the span has
        ' a red back colour in row 1. In that mode, only red columns and fixed columns print.
        For I = I1 To I2
            P_Tgt.Row = 1
            P_Tgt.Col = I
            If P_Tgt.CellBackColor = System.Drawing.Color.Red Then
                ColMark = 5
                Exit For
            End If
        Next I

        ' If no column is red, ColMark becomes 6 when some column has zero width, and then only
        ' columns with a width above zero print. ColMark stays 0 when neither marker is found, and
        ' then every column prints.
        If ColMark = 0 Then
            For I = I1 To I2
                P_Tgt.Row = 1
                P_Tgt.Col = I
                If P_Tgt.get_ColWidth(I) = 0 Then
                    ColMark = 6
                    Exit For
                End If
            Next I
        End If
        ' Columns are split into ranges that each fit J2 characters. For example, with J2 = 120
        ' and printed widths of 50, 50 and 30, the total reaches 130 at column 2. That closes the
        ' range "0-1", and "2-2" starts with a total of 30.
        ItemsTot = 0
        For I = I1 To I2
            P_Tgt.Row = 1
            P_Tgt.Col = I

            ' The header loop and the row loop repeat this same print filter. Columns that fail it
            ' still belong to the current range, but they add no width to it.
            If (ColMark = 0 Or P_Tgt.CellBackColor = System.Drawing.Color.Red Or (P_Tgt.get_ColWidth(I) > 0 And ColMark = 6) Or I <= P_Tgt.FixedCols - 1) Then
                GAP = P_Tgt.get_ColWidth(I) + LengAdjust
                ' Any negative width is counted as 1000 before the conversion.
                If GAP <= -1 Then
                    GAP = 1000
                End If
                ' Width becomes a character count, truncated. At size 8 the divisor is 112, so a
                ' width of 1500 gives 13.39, which becomes 13.
                PK = GAP / (Fsiz * 14)
                PK = Fix(Val(PK))
                ItemsTot = Val(ItemsTot) + Val(PK)

                ' When the total lands exactly on the budget, this column closes the range, and
                ' the next range starts at the following column with a total of zero.
                If Val(ItemsTot) = Val(J2) Then
                    RangeEndCol = I
                    PrnString = Val(RangeStartCol) & "-" & Val(RangeEndCol)
                    RangeStartCol = I + 1
                    ItemsTot = 0
                    ColmTotwdth = 0

                    If strRangeList = "" Then
                        strRangeList = PrnString
                    Else
                        strRangeList = strRangeList & "," & PrnString
                    End If

                ElseIf Val(ItemsTot) > Val(J2) Then
                    ' On overflow, the range ends at the previous column, and this column opens
                    ' the next range carrying its own width.
                    RangeEndCol = I - 1
                    PrnString = Val(RangeStartCol) & "-" & Val(RangeEndCol)
                    RangeStartCol = I
                    ItemsTot = Val(PK)
                    ColmTotwdth = 0

                    If strRangeList = "" Then
                        strRangeList = PrnString
                    Else
                        strRangeList = strRangeList & "," & PrnString
                    End If
                End If
            End If
            ColmTotwdth = ColmTotwdth + 1
        Next I
        RangeEndCol = I - 1
        PrnString = Val(RangeStartCol) & "-" & Val(RangeEndCol)
        ItemsTot = 0
        ColmTotwdth = 0


        If strRangeList = "" Then
            strRangeList = PrnString
        Else
            strRangeList = strRangeList & "," & PrnString
        End If

        ' strRangeList holds ranges as "start-end" joined by commas, e.g. "0-7,8-12". Each range
        ' prints as its own block of rows.
        ColmStrTmp = Split(strRangeList, ",")
        For RangeIdx = LBound(ColmStrTmp) To UBound(ColmStrTmp)
            RangeEnds = Split(ColmStrTmp(RangeIdx), "-")
            I1 = Val(RangeEnds(0))
            I2 = Val(RangeEnds(1))
            ReportStr = ""
            strHead = ""
            ColmList = ""
            'Header Formation
            For J = I1 To I2
                ' Row 1 is current while testing colours because the red marker is read from that
                ' row.
                P_Tgt.Row = 1
                P_Tgt.Col = J
                If (ColMark = 0 Or P_Tgt.CellBackColor = System.Drawing.Color.Red Or (P_Tgt.get_ColWidth(J) > 0 And ColMark = 6) Or J <= P_Tgt.FixedCols - 1) Then
                    GAP = LengAdjust + P_Tgt.get_ColWidth(J)
                    If GAP <= -1 Then
                        GAP = 1000
                    End If
                    ' The width is truncated as in the split above, so 11.6 gives 11 here too.
                    I11 = Fix(GAP / (Fsiz * 14))
                    I11 = Val(I11)
                    ' Header text comes from row 0 of the grid, so the header stays the same for
                    ' every record of this range.
                    PrintStr = LTrim(RTrim(P_Tgt.get_TextMatrix(0, J)))
                    PrintStrLeng = Len(Trim(PrintStr))

                    ' Alignment 7 is padded on the left so the text sits at the right edge. With
                    ' I11 = 10 and "Amount", the result is 3 spaces, "Amount" and 1 space, which
                    ' is exactly 10 characters.
                    If P_Tgt.get_ColAlignment(J) = 7 Then
                        If PrintStrLeng >= I11 Then
                            ' Over-long text is cut so the field keeps its width of I11: one
                            ' space, I11-2 characters, then one space.
                            HdngStr = Space(1) & Strings.Left(PrintStr, I11 - 2) & Space(1)
                        Else
                            HdngStr = Space(I11 - PrintStrLeng - 1) & PrintStr & Space(1)
                        End If
                    Else
                        If PrintStrLeng >= I11 Then
                            HdngStr = Strings.Left(PrintStr, I11 - 1) & Space(1)
                        Else
                            HdngStr = PrintStr & Space(I11 - PrintStrLeng)
                        End If
                    End If

                    If strHead = "" Then
                        strHead = HdngStr
                    Else
                        strHead = strHead & HdngStr
                    End If

                End If
                ' ColmList keeps every column of this range, and each data row applies the same
                ' filter as the header.
                If ColmList = "" Then
                    ColmList = J.ToString
                Else
                    ColmList = ColmList & "," & J.ToString
                End If
            Next J
            'Report Printing..
            For K = StrRow To EndRow
                GRRs.AddNew()
                ' Separator rows are recognised by a blue back colour in the first non-fixed
                ' column.
                P_Tgt.Col = P_Tgt.FixedCols
                P_Tgt.Row = K
                ColmTotwdth = 0
                If P_Tgt.CellBackColor = System.Drawing.Color.Blue Then
                    If P_Orientation = 1 Then
                        ' Dash lengths depend only on orientation: 80 for 1, 120 for 2, and 50
                        ' otherwise. They are not tied to J2.
                        ReportStrLine = New String("-"c, 80)
                    Else
                        If P_Orientation = 2 Then
                            ReportStrLine = New String("-"c, 120)
                        Else
                            ReportStrLine = New String("-"c, 50)
                        End If
                    End If
                    If ReportStr = "" Then
                        ReportStr = ReportStrLine
                    Else
                        ReportStr = ReportStr & "<BR>" & ReportStrLine
                    End If

                Else
                    ' RowLineStr builds the visible line. ReportStrcellHide builds an optional
                    ' second line. ColmLeng remembers the width of the most recently printed
                    ' column.
                    RowLineStr = ""
                    CellHideFlag = 0
                    ReportStrcellHide = ""
                    ColmLeng = 0

                    ColmStr1 = Split(ColmList, ",")
                    For K3 = LBound(ColmStr1) To UBound(ColmStr1)
                        I3 = Val(ColmStr1(K3))
                        GAP = LengAdjust + P_Tgt.get_ColWidth(I3)
                        If GAP <= -1 Then
                            GAP = 1000
                        End If
                        I11 = Fix(GAP / (Fsiz * 14))
                        I11 = Val(I11)

                        P_Tgt.Row = K
                        P_Tgt.Col = I3
                        ' Yellow cells print in bold. Colour is read at row K here, unlike the
                        ' row-1 marker checks.
                        If P_Tgt.CellBackColor = System.Drawing.Color.Yellow Then
                            ' With ColMark 0 every column prints, so no filter is needed, and
                            ' padding comes from RG_FillSpace.
                            If ColMark = 0 Then
                                PrintStr = LTrim(RTrim(P_Tgt.get_TextMatrix(K, I3)))
                                PrintStrLeng = Len(Trim(PrintStr))
                                If P_Tgt.get_ColAlignment(I3) = 7 Then
                                    If PrintStrLeng >= I11 Then
                                        hdgSTR = RG_FillSpace(1) & Strings.Left(PrintStr, I11 - 2) & RG_FillSpace(1)
                                    Else
                                        hdgSTR = RG_FillSpace(I11 - PrintStrLeng - 1) & PrintStr & RG_FillSpace(1)
                                    End If
                                Else
                                    If PrintStrLeng >= I11 Then
                                        hdgSTR = Strings.Left(PrintStr, I11 - 1) & RG_FillSpace(1)
                                    Else
                                        hdgSTR = PrintStr & RG_FillSpace(I11 - PrintStrLeng)
                                    End If
                                End If
                                hdgSTR = "<b>" & hdgSTR & "</b>"
                                If RowLineStr = "" Then
                                    RowLineStr = hdgSTR
                                Else
                                    RowLineStr = RowLineStr & hdgSTR
                                End If
                                ' The width is kept so that a later magenta cell in a hidden
                                ' column can reuse it.
                                ColmLeng = I11
                            Else
                                P_Tgt.Row = 1
                                P_Tgt.Col = I3
                                ' This copy of the filter requires red only together with ColMark
                                ' not 0, because the ColMark 0 case was handled in the branch
                                ' above.
                                If (ColMark <> 0 And P_Tgt.CellBackColor = System.Drawing.Color.Red) Or (P_Tgt.get_ColWidth(I3) > 0 And ColMark = 6) Or I3 <= P_Tgt.FixedCols - 1 Then
                                    PrintStr = LTrim(RTrim(P_Tgt.get_TextMatrix(K, I3)))
                                    PrintStrLeng = Len(Trim(PrintStr))


                                    If P_Tgt.get_ColAlignment(I3) = 7 Then
                                        If PrintStrLeng >= I11 Then
                                            hdgSTR = RG_FillSpace(1) & Strings.Left(PrintStr, I11 - 2) & RG_FillSpace(1)
                                        Else
                                            ' Padding here is one &nbsp; per position, so the
                                            ' string's Len is larger than its printed width: six
                                            ' characters per padded position.
                                            hdgSTR = StrDup(I11 - PrintStrLeng - 1, "&").Replace("&", "&nbsp;") & PrintStr & RG_FillSpace(1)
                                        End If
                                    Else
                                        If PrintStrLeng >= I11 Then
                                            hdgSTR = Strings.Left(PrintStr, I11 - 1) & RG_FillSpace(1)
                                        Else
                                            ' For left-aligned text the padding follows the value,
                                            ' again one &nbsp; per missing position.
                                            hdgSTR = PrintStr & StrDup(I11 - PrintStrLeng, "&").Replace("&", "&nbsp;")
                                        End If
                                    End If

                                    hdgSTR = "<b>" & hdgSTR & "</b>"
                                    If RowLineStr = "" Then
                                        RowLineStr = hdgSTR
                                    Else
                                        RowLineStr = RowLineStr & hdgSTR
                                    End If
                                    ColmLeng = I11
                                End If
                            End If

                        Else

                            'ColMark : 5-Invisible-Red
                            P_Tgt.Row = 1
                            P_Tgt.Col = I3
                            If (ColMark = 0 Or P_Tgt.CellBackColor = System.Drawing.Color.Red Or (P_Tgt.get_ColWidth(I3) > 0 And ColMark = 6) Or I3 <= P_Tgt.FixedCols - 1) Then
                                PrintStr = LTrim(RTrim(P_Tgt.get_TextMatrix(K, I3)))
                                ' A single Replace pass halves runs of spaces rather than removing
                                ' them, so four spaces become two.
                                If InStr(PrintStr, Space(2)) > 0 Then
                                    PrintStr = Replace(PrintStr, Space(2), Space(1))
                                End If
                                PrintStrLeng = Len(Trim(PrintStr))
                                If P_Tgt.get_ColAlignment(I3) = 7 Then
                                    If PrintStrLeng >= I11 Then
                                        hdgSTR = RG_FillSpace(1) & Strings.Left(PrintStr, I11 - 2) & RG_FillSpace(1)
                                    Else
                                        hdgSTR = StrDup(I11 - PrintStrLeng - 1, "&").Replace("&", "&nbsp;") & PrintStr & RG_FillSpace(1)
                                    End If
                                Else
                                    If PrintStrLeng >= I11 Then
                                        hdgSTR = Strings.Left(PrintStr, I11 - 1) & RG_FillSpace(1)
                                    Else
                                        hdgSTR = PrintStr & StrDup(I11 - PrintStrLeng, "&").Replace("&", "&nbsp;")
                                    End If
                                End If
                                If RowLineStr = "" Then
                                    RowLineStr = hdgSTR
                                Else
                                    RowLineStr = RowLineStr & hdgSTR
                                End If
                                ColmLeng = I11


                            Else
                                ' For a column that is not printed, its cell in row K is examined.
                                ' Magenta marks text that is moved to the second line.
                                P_Tgt.Row = K
                                If P_Tgt.CellBackColor = System.Drawing.Color.Magenta Then
                                    If ColMark > 0 Then
                                        ' The text borrows the width of the last printed column to
                                        ' its left. If none has printed yet in this row, the width
                                        ' is 0.
                                        TempCellWidth = ColmLeng
                                        PrintStr = LTrim(RTrim(P_Tgt.get_TextMatrix(K, I3)))
                                        PrintStrLeng = Len(Trim(PrintStr))
                                        If PrintStrLeng > TempCellWidth Then
                                            hdgSTR = Strings.Left(PrintStr, TempCellWidth - 1) & RG_FillSpace(1)
                                        Else
                                            hdgSTR = PrintStr & RG_FillSpace(TempCellWidth - PrintStrLeng)
                                        End If

                                        If ReportStrcellHide = "" Then
                                            ReportStrcellHide = hdgSTR
                                        Else
                                            ' The last TempCellWidth characters of the second line
                                            ' are dropped and replaced by this text. For example,
                                            ' a 40-character line with width 10 keeps 30
                                            ' characters and then gets the new 10.
                                            CellHideLeng1 = Len(ReportStrcellHide)
                                            CellHideLeng2 = CellHideLeng1 - TempCellWidth
                                            CellhideStr = Strings.Left(ReportStrcellHide, CellHideLeng2)
                                            ReportStrcellHide = CellhideStr & hdgSTR
                                        End If
                                        ' CellHideFlag marks that the second line has content and
                                        ' must be written below.
                                        CellHideFlag = 5
                                    End If
                                End If
                                ' Row goes back to 1 so that the red test below reads the column
                                ' marker.
                                P_Tgt.Row = 1
                            End If
                            ' Row 1 is current here. Each red column adds I11 &nbsp; entities to
                            ' the second line so later content lines up under the first line.
                            If (ColMark > 0 And P_Tgt.CellBackColor = System.Drawing.Color.Red) Then
                                If ReportStrcellHide = "" Then
                                    ReportStrcellHide = StrDup(I11, "&").Replace("&", "&nbsp;")
                                Else
                                    ReportStrcellHide = ReportStrcellHide & StrDup(I11, "&").Replace("&", "&nbsp;")
                                End If
                            End If


                        End If
                    Next K3

                    If ReportStr = "" Then
                        ReportStr = RowLineStr
                    Else
                        ReportStr = ReportStr & "<BR>" & RowLineStr
                    End If

                    ' The second line is written only when a magenta cell filled it and a marker
                    ' mode is active. Otherwise its placeholders are dropped.
                    If Val(CellHideFlag) > 0 And (ColMark > 0) Then
                        If ReportStr = "" Then
                            ReportStr = ReportStrcellHide
                        Else
                            ReportStr = ReportStr & "<BR>" & ReportStrcellHide
                        End If
                    End If

                End If
                ' Sno takes the grid row number, so the same Sno values occur again for each
                ' range.
                GRRs.Fields("Sno").Value = Val(K)
                GRRs.Fields("Griddata").Value = ReportStr
                GRRs.Fields("Header").Value = strHead
                ' Every record carries the same option flags, stored as Booleans, where any
                ' non-zero argument means True.
                If P_CompanyHeader = 0 Then
                    GRRs.Fields("CompanyHeader").Value = False
                Else
                    GRRs.Fields("CompanyHeader").Value = True
                End If
                If P_ReportHeader = 0 Then
                    GRRs.Fields("ReportHeader").Value = False
                Else
                    GRRs.Fields("ReportHeader").Value = True
                End If
                If P_PageFooter = 0 Then
                    GRRs.Fields("PageFooter").Value = False
                Else
                    GRRs.Fields("PageFooter").Value = True
                End If
                If P_NoofPages = 0 Then
                    GRRs.Fields("Noofpages").Value = False
                Else
                    GRRs.Fields("Noofpages").Value = True
                End If
                If P_ReportDateTime = 0 Then
                    GRRs.Fields("Reportdatetime").Value = False
                Else
                    GRRs.Fields("Reportdatetime").Value = True
                End If
                ' The location is written only when it is not blank. Otherwise the field keeps the
                ' value a new record gets.
                If LTrim(RTrim(P_ReportDatetimeLocation)) <> "" Then
                    GRRs.Fields("ReportdatetimeLocation").Value = P_ReportDatetimeLocation
                End If
                ' Clearing ReportStr makes each record hold a single grid row: its line, or its
                ' dashed line, plus any second line.
                ReportStr = ""
                GRRs.Update()
            Next K
        Next RangeIdx
        ' GridData must be closed after its updates so that it can be reread below for the report.
        If GRRs.State = 1 Then GRRs.Close()
        'string Getting

        Dim StrSql, StrSql2 As String
        Dim SSa() As ADODB.Recordset
        Dim SqlStr As String
        Dim SSb() As String
        Dim UBnd As Integer
        StrSql = String.Empty
        StrSql2 = String.Empty
        StrSql = "Select * From GridData"
        StrSql2 = "SELECT * FROM company"

        SqlStr = ""
        ' The two queries are joined with "::" and split again, which yields one open recordset
        ' per query in SSa, in query order.
        SqlStr = StrSql & "::" & StrSql2
        SSb = Split(SqlStr, "::")
        UBnd = UBound(SSb)
        ReDim SSa(UBnd)
        Dim Icnt As Integer
        For Icnt = LBound(SSb) To UBound(SSb)
            SSa(Icnt) = New ADODB.Recordset : SSa(Icnt).Open(SSb(Icnt), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        Next
        'Crystal Report Calling
        Dim IntCnt As Integer
        Dim OpPath As Object
        ' The report file is looked up next to the executable by the name the caller passed.
        OpPath = Application.StartupPath & "\" & P_RptName
        Dim BookReportDocument As New ReportDocument
        BookReportDocument.FileName = OpPath
        'Text Report Name
        Dim oTxt As TextObject
        ' The report title goes into the report's text object "Text6".
        oTxt = BookReportDocument.ReportDefinition.ReportObjects("Text6")
        oTxt.Text = P_ReportTitle
        'Update Crystal Solving
        For IntCnt = 0 To (BookReportDocument.Database.Tables.Count - 1)
            BookReportDocument.Database.Tables(IntCnt).SetDataSource(SSa(IntCnt))
        Next
        ' VerifyDatabase and Refresh make the report use the data sources just bound.
        BookReportDocument.VerifyDatabase()
        BookReportDocument.Refresh()


        Dim ObjPubRepForm As New Sk_FrmReport
        With ObjPubRepForm
            ' Orientation 2 selects landscape, matching the 210-character budget chosen at the
            ' start.
            If P_Orientation = 2 Then
                BookReportDocument.PrintOptions.PaperOrientation = CrystalDecisions.Shared.PaperOrientation.Landscape
            Else
                BookReportDocument.PrintOptions.PaperOrientation = CrystalDecisions.Shared.PaperOrientation.Portrait
            End If
            .Sk_CViewer.ReportSource = BookReportDocument
            .Sk_CViewer.Zoom(100)
            ' The viewer is modal, so the cleanup below waits until the user closes the preview.
            .ShowDialog()
        End With
        ObjPubRepForm.Dispose()
        BookReportDocument.Close()
        BookReportDocument.Dispose()
        ' Only recordsets that are still open are closed.
        For Icnt = LBound(SSa) To UBound(SSa)
            If SSa(Icnt).State = 1 Then SSa(Icnt).Close()
        Next
        ' Exit Sub keeps normal flow out of the error handler below.
        Exit Sub
ErrPart:
        MsgBox(Err.Description)
        ' Resume Next returns to the statement after the one that failed instead of leaving the
        ' method.
        Resume Next
    End Sub
End Class
