' Turns the rows of a DataGridView into fixed-width text lines, stores them in the GridData table
' and shows them through a Crystal report in a modal viewer. The single method first empties
' GridData over OleDb. It then splits the grid's printable columns into page-width chunks, and for
' each chunk builds a padded header line and one text record per grid row. Cell colours steer the
' layout: red cells in row 0 pick columns, blue rows become dash lines, yellow cells are bolded
' and magenta columns feed a second line. The table is then read back through ADO with the company
' table and bound to the caller's report file, so the insert phase must finish before the report
' is opened.
Imports System.Data.OleDb
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Partial Friend Class PrintDialog
    Inherits System.Windows.Forms.Form

#Region "Property"
#End Region

#Region "Methods"
#Region "General"
#Region "Report"

    ''' <summary>
    ''' P_Font is a point size where 0 means 8, P_Orientation 2 gives landscape and wider chunks,
    ''' and the header, footer and page-count arguments are used only as zero or nonzero switches.
    ''' </summary>
    Public Sub RG_FormattedGridPrintPreview_Net(ByVal P_RptName As String, ByVal P_Tgt As DataGridView, ByVal P_ReportTitle As String,
      Optional ByVal P_CompanyHeader As Long = 0, Optional ByVal P_ReportHeader As Long = 0, Optional ByVal P_PageFooter As Long = 0,
      Optional ByVal P_NoofPages As Long = 0, Optional ByVal P_ReportDateTime As Long = 0, Optional ByVal P_ReportDatetimeLocation As String = "",
      Optional ByVal P_Font As Long = 0, Optional ByVal P_Orientation As Long = 0)
        ' Any runtime error skips to the next statement, so a failing step does not stop the
        ' method and later steps run with whatever values the variables then hold.
        On Error Resume Next
        Dim RecCount As Object
        Dim GridFromRow As Object, GridToRow As Object, ChunkFromCol As Object, ColWidth As Object, ColChars As Object, ChunkToCol As Object, CautionCol As Object
        Dim LoopIdx As Integer, CharCnt As Object
        Dim ColIndex As Integer
        Dim jr As Object, ColRange As Object, StartCol As Object, ColCounter As Object, ColRanges As Object
        Dim dtsGrid As New DataTable
        Dim SqlCommand As String = String.Empty
        Dim OleConn As New OleDbConnection
        ' The connection string comes from asModSaleInvoicePrint, and the ADO connection opened
        ' later uses the same string, so both phases work on one database.
        OleConn.ConnectionString = asModSaleInvoicePrint.ConnectionString
        OleConn.Open()
        ' GridData is emptied first because the report reads the whole table, so it must hold only
        ' the rows written by this call.
        SqlCommand = "Delete * from GridData"
        Dim sqlcmd1 As OleDbCommand = New OleDbCommand(SqlCommand, OleConn)
        sqlcmd1.ExecuteNonQuery()
        Dim ColFontWidth As Long
        ' Fonts above 8 widen every column before its width is measured: font 10 adds (10-8)*100 =
        ' 200, font 12 adds 400, font 14 adds (14-8)*120 = 720, and font 8 or 0 adds nothing.
        If P_Font > 8 Then
            If P_Font > 12 Then
                ColFontWidth = (P_Font - 8) * 120
            Else
                ColFontWidth = (P_Font - 8) * 100
            End If
        Else
            ColFontWidth = 0
        End If
        Dim FontSize As Object
        ' A zero font stands for 8, so every division by FontSize below uses 8 rather than zero.
        If P_Font = 0 Then
            FontSize = 8
        Else
            FontSize = P_Font
        End If
        Dim ChunkBudget As Object
        ChunkBudget = 120
        ' The chunk budget rises from 120 to 210 units for orientation 2, which is also the value
        ' that sets landscape paper when the report is shown.
        If P_Orientation = 2 Then
            ChunkBudget = 210
        End If
        RecCount = Val(ChunkBudget) * 100 / Val(FontSize)
        RecCount = Fix(Val(RecCount))
        GridFromRow = 0
        GridToRow = 0
        ChunkFromCol = 0
        ChunkToCol = 0
        CautionCol = 0
        ' Both ranges start at zero and end at the last row and last column, so every row and
        ' every column of the grid is covered.
        If (Val(GridFromRow) = Val(GridToRow)) Then
            GridFromRow = 0
        End If
        GridToRow = P_Tgt.Rows.Count - 1
        If (Val(ChunkFromCol) = Val(ChunkToCol)) Then
            ChunkFromCol = 0
        End If
        ChunkToCol = P_Tgt.Columns.Count - 1
        ' CautionCol ends as 5 when any cell of row 0 is red and 6 otherwise. It stays 0 only when
        ' the grid has no columns. With 5 only red-marked columns print; with 6 every visible
        ' column prints, and red ones print even when hidden.
        For LoopIdx = ChunkFromCol To ChunkToCol
            If (P_Tgt.Item(LoopIdx, 0).Style.BackColor = Color.Red) Then
                CautionCol = 5
                Exit For
            End If
        Next LoopIdx
        If CautionCol = 0 Then
            For LoopIdx = ChunkFromCol To ChunkToCol
                If (P_Tgt.Item(LoopIdx, 0).Style.BackColor = Color.Red) Then
                    CautionCol = 5
                Else
                    CautionCol = 6
                End If
                Exit For
            Next LoopIdx
        End If
        CharCnt = 0
        ' Columns are grouped into page-width chunks. Each printed column costs Fix(width /
        ' (FontSize * 14)) units against ChunkBudget; at font 8 a 300-wide column costs
        ' Fix(300 / 112) = 2 units. Reaching the budget exactly ends the chunk at this column.
        ' Passing it ends the chunk before this column, which then starts the next chunk. Ranges
        ' collect as "start-end" pairs joined by commas, such as "0-9,10-17".
        For LoopIdx = ChunkFromCol To ChunkToCol
            ' Columns that fail this test add nothing to the budget but stay inside their chunk's
            ' range, so the same test is applied again when the text is built.
            If (P_Tgt.Item(LoopIdx, 0).Style.BackColor = Color.Red) Or (P_Tgt.Columns.Item(LoopIdx).Visible = True And CautionCol = 6) Then
                ColWidth = P_Tgt.Columns.Item(LoopIdx).Width + ColFontWidth
                ' A negative width falls back to 100 before it is converted to units.
                If ColWidth <= -1 Then
                    ColWidth = 100
                End If
                ColChars = ColWidth / (FontSize * 14)
                ColChars = Fix(Val(ColChars))
                CharCnt = Val(CharCnt) + Val(ColChars)
                If Val(CharCnt) = Val(ChunkBudget) Then
                    jr = LoopIdx
                    ColRange = Val(StartCol) & "-" & Val(jr)
                    StartCol = LoopIdx + 1
                    CharCnt = 0
                    ColCounter = 0
                    If (ColRanges = "") Then
                        ColRanges = ColRange
                    Else
                        ColRanges = ColRanges & "," & ColRange
                    End If
                ElseIf Val(CharCnt) > Val(ChunkBudget) Then
                    jr = LoopIdx - 1
                    ColRange = Val(StartCol) & "-" & Val(jr)
                    StartCol = LoopIdx
                    CharCnt = Val(ColChars)
                    ColCounter = 0
                    If (ColRanges = "") Then
                        ColRanges = ColRange
                    Else
                        ColRanges = ColRanges & "," & ColRange
                    End If
                End If
            End If
            ColCounter = ColCounter + 1
        Next LoopIdx
        ' After the loop LoopIdx is one past the last column, so the columns from StartCol to
        ' the end form the final range.
        jr = LoopIdx - 1
        ColRange = Val(StartCol) & "-" & Val(jr)
        CharCnt = 0
        ColCounter = 0
        If (ColRanges = "") Then
            ColRanges = ColRange
        Else
            ColRanges = ColRanges & "," & ColRange
        End If
        Dim StrArray As Object
        ' Each "start-end" pair becomes one chunk, and every grid row is written once per chunk
        ' with that chunk's header.
        StrArray = Split(ColRanges, ",")
        Dim i As Object
        For i = LBound(StrArray) To UBound(StrArray) Step 1
            Dim ChunkEnds As Object
            Dim ColumnString As Object
            ChunkEnds = Split(StrArray(i), "-")
            ChunkFromCol = Val(ChunkEnds(0))
            ChunkToCol = Val(ChunkEnds(1))
            Dim GridDataText As Object
            Dim HeaderLineStr As Object
            GridDataText = ""
            HeaderLineStr = ""
            For LoopIdx = ChunkFromCol To ChunkToCol
                If (P_Tgt.Item(LoopIdx, 0).Style.BackColor = Color.Red) Or (P_Tgt.Columns.Item(LoopIdx).Visible = True And CautionCol = 6) Then
                    ColWidth = ColFontWidth + P_Tgt.Columns.Item(LoopIdx).Width
                    If ColWidth <= -1 Then
                        ColWidth = 100
                    End If
                    ' Within a chunk, a column's width in characters is its widened width divided
                    ' by 10 and truncated, so a 100-wide column at font 8 gives 10 characters.
                    ColChars = ColWidth / 10
                    ColChars = Fix(Val(ColChars))
                    ColumnString = ""
                    ' The header text is the column's Name, trimmed, and is not its header
                    ' caption.
                    ColumnString = LTrim(RTrim(P_Tgt.Columns.Item(LoopIdx).Name))
                    CharCnt = Len(Trim(ColumnString))
                    ' Each field comes out exactly ColChars wide. Right-aligned names get
                    ' ColChars-len-1 leading spaces and one trailing space, so "Qty" in 10 becomes
                    ' six spaces, Qty and one space. A name too long for the column is cut, for
                    ' example "Description" in 10 becomes "Descripti" plus a space.
                    If P_Tgt.Columns.Item(LoopIdx).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight Then
                        If CharCnt >= ColChars Then
                            ColumnString = Space(1) & Strings.Left(ColumnString, ColChars - 2) & Space(1)
                        Else
                            ColumnString = Space(ColChars - CharCnt - 1) & ColumnString & Space(1)
                        End If
                    Else
                        If CharCnt >= ColChars Then
                            ColumnString = Strings.Left(ColumnString, ColChars - 1) & Space(1)
                        Else
                            ColumnString = ColumnString & Space(ColChars - CharCnt)

                        End If
                    End If
                    If HeaderLineStr = "" Then
                        HeaderLineStr = ColumnString
                    Else
                        HeaderLineStr = HeaderLineStr & ColumnString
                    End If
                End If
            Next LoopIdx
            ' Every grid row is written once for each chunk.
            For LoopIdx = GridFromRow To GridToRow
                ' The row marker is the cell whose column index equals the number of frozen
                ' columns. When it is blue, the whole row prints as a dash line of 80 characters
                ' for orientation 1, 120 for orientation 2 and 50 otherwise.
                If P_Tgt.Item(P_Tgt.Columns.GetColumnCount(DataGridViewElementStates.Frozen), LoopIdx).Style.BackColor = Color.Blue Then
                    Dim DashLine As String
                    If P_Orientation = 1 Then
                        DashLine = New String("-"c, 80)
                    ElseIf P_Orientation = 2 Then
                        DashLine = New String("-"c, 120)
                    Else
                        DashLine = New String("-"c, 50)
                    End If
                    ' GridDataText is empty at the start of each row, so a dash row forms a record
                    ' on its own.
                    If GridDataText = "" Then
                        GridDataText = DashLine
                    Else
                        GridDataText = GridDataText & "<BR>" & DashLine
                    End If
                Else
                    ' TDetails collects the row's main line, BTDetails its optional second line,
                    ' and LastColChars the width of the last cell placed on the main line.
                    Dim CellPadded As Object
                    Dim TDetails As Object
                    TDetails = ""
                    Dim SecondLineFlag As Object
                    SecondLineFlag = 0
                    Dim BTDetails As Object
                    BTDetails = ""
                    Dim LastColChars As Object
                    LastColChars = 0
                    ' Every column in the chunk's range is visited here, and whether its cell
                    ' prints is decided cell by cell.
                    For ColIndex = ChunkFromCol To ChunkToCol
                        ColWidth = ColFontWidth + P_Tgt.Columns.Item(ColIndex).Width
                        If ColWidth <= -1 Then
                            ColWidth = 100
                        End If
                        ColChars = ColWidth / 10
                        ColChars = Fix(Val(ColChars))
                        ' A yellow cell is padded by the header rules and wrapped in bold tags.
                        ' Because CautionCol is never negative, this happens whether or not its
                        ' column is selected for printing.
                        If (P_Tgt.Item(ColIndex, LoopIdx).Style.BackColor = Color.Yellow) Then
                            If (CautionCol >= 0) Then
                                ColumnString = ""
                                ColumnString = LTrim(RTrim(P_Tgt.Item(ColIndex, LoopIdx).Value))
                                CharCnt = Len(Trim(ColumnString))
                                If P_Tgt.Columns.Item(ColIndex).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight Then
                                    If CharCnt >= ColChars Then
                                        CellPadded = RG_FillSpace(1) & Strings.Left(ColumnString, ColChars - 2) & RG_FillSpace(1)
                                    Else
                                        CellPadded = RG_FillSpace(ColChars - CharCnt - 1) & ColumnString & RG_FillSpace(1)
                                    End If
                                Else
                                    If CharCnt >= ColChars Then
                                        CellPadded = Strings.Left(ColumnString, ColChars - 1) & RG_FillSpace(1)
                                    Else
                                        CellPadded = ColumnString & RG_FillSpace(ColChars - CharCnt)
                                    End If
                                End If
                                CellPadded = "<b>" & CellPadded & "</b>"
                                If TDetails = "" Then
                                    TDetails = CellPadded
                                Else
                                    TDetails = TDetails & CellPadded
                                End If
                                ' This width is what a following magenta column uses to place its
                                ' value on the second line.
                                LastColChars = ColChars
                            Else
                                If (CautionCol <> 0 And (P_Tgt.Item(LoopIdx, 0).Style.BackColor = Color.Red)) Or (P_Tgt.Columns.Item(ColIndex).Visible = True And CautionCol = 6) Then
                                    ColumnString = ""
                                    ColumnString = LTrim(RTrim(P_Tgt.Item(ColIndex, LoopIdx).Value))
                                    CharCnt = Len(Trim(ColumnString))
                                    If P_Tgt.Columns.Item(ColIndex).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight Then
                                        If CharCnt >= ColChars Then
                                            CellPadded = RG_FillSpace(1) & Strings.Left(ColumnString, ColChars - 2) & RG_FillSpace(1)
                                        Else
                                            CellPadded = RG_FillSpace(ColChars - CharCnt - 1) & ColumnString & RG_FillSpace(1)
                                        End If
                                    Else
                                        If CharCnt >= ColChars Then
                                            CellPadded = Strings.Left(ColumnString, ColChars - 1) & RG_FillSpace(1)
                                        Else
                                            CellPadded = ColumnString & RG_FillSpace(ColChars - CharCnt)
                                        End If
                                    End If
                                    CellPadded = "<b>" & CellPadded & "</b>"
                                    If TDetails = "" Then
                                        TDetails = CellPadded
                                    Else
                                        TDetails = TDetails & CellPadded
                                    End If
                                    LastColChars = ColChars
                                End If
                            End If
                        Else
                            ' Plain cells print only in selected columns, chosen by the same row-0
                            ' red or visibility test as the header, so they line up under the
                            ' header fields.
                            If (P_Tgt.Item(ColIndex, 0).Style.BackColor = Color.Red) Or (P_Tgt.Columns.Item(ColIndex).Visible = True And CautionCol = 6) Then


                                ColumnString = ""

                                ColumnString = LTrim(RTrim(P_Tgt.Item(ColIndex, LoopIdx).Value))
                                ' The replacement makes a single pass, so runs of spaces are
                                ' shortened rather than collapsed. Three or four spaces both
                                ' become two, for example "a    b" becomes "a  b".
                                If InStr(ColumnString, Space(2)) > 0 Then
                                    ColumnString = Replace(ColumnString, Space(2), Space(1))
                                End If
                                CharCnt = Len(Trim(ColumnString))
                                If P_Tgt.Columns.Item(ColIndex).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight Then
                                    If CharCnt >= ColChars Then
                                        CellPadded = RG_FillSpace(1) & Strings.Left(ColumnString, ColChars - 2) & RG_FillSpace(1)
                                    Else
                                        CellPadded = RG_FillSpace(ColChars - CharCnt - 1) & ColumnString & RG_FillSpace(1)
                                    End If
                                Else
                                    If CharCnt >= ColChars Then
                                        CellPadded = Strings.Left(ColumnString, ColChars - 1) & RG_FillSpace(1)
                                    Else
                                        CellPadded = ColumnString & RG_FillSpace(ColChars - CharCnt)
                                    End If
                                End If
                                If TDetails = "" Then
                                    TDetails = CellPadded
                                Else
                                    TDetails = TDetails & CellPadded
                                End If
                                LastColChars = ColChars
                            ElseIf P_Tgt.Item(ColIndex, 0).Style.BackColor = Color.Magenta Then
                                If CautionCol > 0 Then
                                    Dim bcom As Object
                                    ' LastColChars holds the width of the last column printed on the
                                    ' first line. The magenta value is cut or padded to that width
                                    ' and replaces the last bcom characters of BTDetails, so it
                                    ' lands on the second line under that preceding column, over
                                    ' the spaces laid down for it.
                                    bcom = LastColChars
                                    ColumnString = ""
                                    ColumnString = LTrim(RTrim(P_Tgt.Item(ColIndex, LoopIdx).Value))
                                    CharCnt = Len(Trim(ColumnString))
                                    ' The test here is strictly greater, so a value exactly bcom
                                    ' long is kept whole with no trailing space, while "Remarks"
                                    ' in a width of 10 gets three spaces of padding.
                                    If CharCnt > bcom Then
                                        CellPadded = Strings.Left(ColumnString, bcom - 1) & RG_FillSpace(1)
                                    Else
                                        CellPadded = ColumnString & RG_FillSpace(bcom - CharCnt)
                                    End If
                                    Dim BTDetailsLen As Object
                                    Dim KeepLen As Object
                                    Dim KeptText As Object
                                    ' Example: if BTDetails is 30 characters and bcom is 10, the
                                    ' first 20 are kept and the 10-character value is appended, so
                                    ' the line stays 30 long. On an empty line the value simply
                                    ' starts it.
                                    If BTDetails = "" Then
                                        BTDetails = CellPadded
                                    Else
                                        BTDetailsLen = Len(BTDetails)
                                        KeepLen = BTDetailsLen - bcom
                                        KeptText = Strings.Left(BTDetails, KeepLen)
                                        BTDetails = KeptText & CellPadded
                                    End If
                                    SecondLineFlag = 5
                                End If
                            End If

                            ' Only non-yellow cells of red-marked columns reserve blank space on
                            ' the second line. The slot the magenta value later overwrites is the
                            ' one laid down here for the column just before it, since both are the
                            ' same ColChars wide.
                            If (CautionCol > 0) And (P_Tgt.Item(ColIndex, 0).Style.BackColor = Color.Red) Then
                                If BTDetails = "" Then
                                    BTDetails = RG_FillSpace(ColChars)
                                Else
                                    BTDetails = BTDetails & RG_FillSpace(ColChars)
                                End If
                            End If
                        End If
                    Next
                    ' Within a record, the <BR> marker separates only a row's main line from its
                    ' second line.
                    If GridDataText = "" Then
                        GridDataText = TDetails
                    Else
                        GridDataText = GridDataText & "<BR>" & TDetails
                    End If
                    ' The second line is written only when a magenta cell filled it and set
                    ' SecondLineFlag.
                    If (Val(SecondLineFlag) > 0) And (CautionCol > 0) Then
                        If GridDataText = "" Then
                            GridDataText = BTDetails
                        Else
                            GridDataText = GridDataText & "<BR>" & BTDetails
                        End If
                    End If
                End If
                Dim CompanyHeaderFlag As Integer, ReportHeaderFlag As Integer, PageFooterFlag As Integer, DateTimeFlag As Integer, NoofPagesFlag As Integer
                ' Each optional switch is stored as 1 when nonzero and 0 otherwise. The values are
                ' recomputed for every row but are the same for the whole call.
                If (P_CompanyHeader = 0) Then
                    CompanyHeaderFlag = 0
                Else
                    CompanyHeaderFlag = 1
                End If
                If (P_ReportHeader = 0) Then
                    ReportHeaderFlag = 0
                Else
                    ReportHeaderFlag = 1
                End If
                If (P_PageFooter = 0) Then
                    PageFooterFlag = 0
                Else
                    PageFooterFlag = 1
                End If
                If (P_ReportDateTime = 0) Then
                    DateTimeFlag = 0
                Else
                    DateTimeFlag = 1
                End If
                If (P_NoofPages = 0) Then
                    NoofPagesFlag = 0
                Else
                    NoofPagesFlag = 1
                End If
                Dim reportdatetime As String
                ' A blank or all-space location is stored as an empty string. A leading space is
                ' added when the value is bound below.
                If LTrim(RTrim(P_ReportDatetimeLocation)) <> "" Then
                    reportdatetime = P_ReportDatetimeLocation
                Else
                    reportdatetime = ""
                End If
                ' OleDb binds "?" placeholders by position, so the AddWithValue calls must stay in
                ' the same order as the column list; their names are not used for matching.
                SqlCommand = "insert into GridData(Sno,Griddata,Header,CompanyHeader,ReportHeader,PageFooter, Noofpages,ReportdatetimeLocation) values(?,?,?,?,?,?,?,?)"
                Dim sqlcmd As OleDbCommand = New OleDbCommand(SqlCommand, OleConn)
                ' Sno is the grid row index, so records from different chunks share the same Sno
                ' values, and they are inserted chunk by chunk.
                sqlcmd.Parameters.AddWithValue("@Sno", Val(LoopIdx))
                sqlcmd.Parameters.AddWithValue("@Griddata", CStr(GridDataText))
                sqlcmd.Parameters.AddWithValue("@Header", CStr(HeaderLineStr))
                sqlcmd.Parameters.AddWithValue("@CompanyHeader", CompanyHeaderFlag)
                sqlcmd.Parameters.AddWithValue("@ReportHeader", ReportHeaderFlag)
                sqlcmd.Parameters.AddWithValue("@PageFooter", PageFooterFlag)
                sqlcmd.Parameters.AddWithValue("@Noofpages", NoofPagesFlag)
                sqlcmd.Parameters.AddWithValue("@ReportdatetimeLocation", " " & reportdatetime)
                sqlcmd.ExecuteNonQuery()
                ' GridDataText is cleared after each insert so each record holds one grid row. The
                ' header string HeaderLineStr is stored again on every record of the chunk.
                GridDataText = ""
            Next LoopIdx
        Next i
        ' The OleDb connection is closed before the ADO recordsets read the table back.
        OleConn.Close()
        OleConn.Dispose()

        Dim ADOConn As New ADODB.Connection
        ADOConn.ConnectionString = asModSaleInvoicePrint.ConnectionString
        ADOConn.Open()
        Dim sqlDB As String = String.Empty, strCompany As String = String.Empty
        sqlDB = "Select * From GridData"
        strCompany = "Select * FROM company"
        Dim astrScheme As String = ""
        Dim strSqlArray() As String
        Dim RowSet As Integer
        Dim rsRptInfo() As ADODB.Recordset
        ' Joining the two queries with "::" and splitting them again gives a two-element array, so
        ' rsRptInfo holds the GridData recordset at index 0 and the company recordset at index 1.
        astrScheme = sqlDB & "::" & strCompany
        strSqlArray = Split(astrScheme, "::")
        RowSet = UBound(strSqlArray)
        ReDim rsRptInfo(RowSet)
        Dim strPath As Object
        For LoopIdx = LBound(strSqlArray) To UBound(strSqlArray)
            rsRptInfo(LoopIdx) = New ADODB.Recordset
            rsRptInfo(LoopIdx).Open(strSqlArray(LoopIdx), ADOConn, ADODB.CursorTypeEnum.adOpenStatic)
        Next LoopIdx
        ' The report file is looked up by the caller's name in the application's startup folder.
        strPath = System.Windows.Forms.Application.StartupPath & "\" & P_RptName
        Dim CryRpt As New ReportDocument
        CryRpt.FileName = strPath
        Dim txtObj As TextObject
        ' The report must contain a text object named "Text6", which receives the caller's title.
        txtObj = CryRpt.ReportDefinition.ReportObjects.Item("Text6")
        txtObj.Text = P_ReportTitle
        Dim TableIndex As Integer
        ' Tables are bound by position, so the report file must list GridData first and company
        ' second to receive the matching recordsets.
        For TableIndex = 0 To CryRpt.Database.Tables.Count - 1
            CryRpt.Database.Tables(TableIndex).SetDataSource(rsRptInfo(TableIndex))
        Next
        CryRpt.VerifyDatabase()
        CryRpt.Refresh()

        Dim frmRep As Sk_FrmReport
        frmRep = New Sk_FrmReport
        With frmRep
            ' Only orientation 2 gives landscape paper; 0, 1 and any other value print portrait.
            If P_Orientation = 2 Then
                CryRpt.PrintOptions.PaperOrientation = CrystalDecisions.Shared.PaperOrientation.Landscape
            Else
                CryRpt.PrintOptions.PaperOrientation = CrystalDecisions.Shared.PaperOrientation.Portrait
            End If
            .Sk_CViewer.ReportSource = CryRpt
            .Sk_CViewer.Zoom(100)
            ' ShowDialog blocks until the viewer is closed, so the cleanup below runs only after
            ' the user leaves the preview.
            .ShowDialog()
        End With
        ' The form, the report, each recordset and the ADO connection are released in turn. The
        ' rows stay in GridData until the next call empties the table.
        frmRep.Dispose()
        CryRpt.Close()
        CryRpt.Dispose()
        For LoopIdx = LBound(rsRptInfo) To UBound(rsRptInfo)
            rsRptInfo(LoopIdx).Close()
        Next LoopIdx
        ADOConn.Close()
    End Sub

#End Region
#End Region
#End Region


End Class
