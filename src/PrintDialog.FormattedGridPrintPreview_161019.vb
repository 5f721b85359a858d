' Turns the selected part of a hierarchical flex grid into lines of text in the GridData table,
' then shows them through a Crystal report in a modal viewer. The one method empties GridData and
' works out which columns print and how many characters each takes. It splits those columns into
' ranges that fit one printed line, then writes one record per grid row per range, holding a
' padded header line and the row's text with <BR> and <b> markup. Cell back colours steer the
' layout: red and zero widths in row 1 choose columns, blue rows become dashed lines, yellow cells
' print bold and magenta columns add a second line. GridData and company are then reopened and
' bound, in that order, to the report's tables before the report is shown.
Partial Friend Class PrintDialog
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' The Long flags default to False, which converts to 0, and any nonzero value stores True in
    ''' the matching GridData column. P_Orientation 2 gives landscape with 210 characters per line;
    ''' any other value gives portrait with 120. P_Font 0 means 8 point. P_RptName is a file name
    ''' inside the application's startup folder.
    ''' </summary>
    Public Sub RG_FormattedGridPrintPreview_161019(ByVal P_RptName As String, ByVal P_Tgt As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid, ByVal P_ReportTitle As String, Optional ByVal P_CompanyHeader As Long = False, Optional ByVal P_ReportHeader As Long = False, Optional ByVal P_PageFooter As Long = False, Optional ByVal P_NoofPages As Long = 0, Optional ByVal P_ReportDateTime As Long = 0, Optional ByVal P_ReportDatetimeLocation As String = "", Optional ByVal P_Font As Long = 0, Optional ByVal P_Orientation As Long = 0)
        ' Each error shows its description in a message box and execution resumes at the statement
        ' after the failing one, so the method carries on past failures instead of stopping.
        On Error GoTo Err_Executed
        Dim P_RS As New ADODB.Recordset
        Dim RsTemp As New ADODB.Recordset
        'GridData is a Table or Query, Should Have the Same Fields as in the Declaration
        P_RS.Open("Delete * From GridData", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ' A DELETE returns no rows, so the recordset is normally left closed; closing only when
        ' open lets the same object be reopened.
        If P_RS.State = 1 Then P_RS.Close()
        ' Reopened with a static cursor and pessimistic locking so AddNew and Update can append
        ' the rows built below.
        P_RS.Open("Select * From GridData", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockPessimistic)

        'Declarations
        Dim RowIndex, ColIndex As Integer
        Dim ColMaxWidth, TotalCurPageRows, StrSpacestoFill, FromRow, ToRow, FromCol, ToCol, ColUsedSpace, firstcolused, flagpr As Object
        Dim CellText, ExtendedText, HeaderExtText, CellTextLen, ColLength, ActualColUsedspace, ColPrintRange, ColumnRange As Object
        Dim CellStr, HeaderStr As Object
        Dim SplitArr, tmpSplitArr, DistinctColList, SplitIndex, I As Object
        Dim ExtLengh, BdrPrtFlag, TmpColor As Object
        Dim TmpExtendedHdr, BdrFlag, BdrTmpString, FirstTmpLen, SecondColNewUsedLenght, BdrTmpStringFirstCS As Object
        Dim PrinterFontSize, PrintPgWidthChars, PrintPgWidthLimit As Object
        Dim PrintExtenedColwidth As Long
        ' Extra twips added to every column width so larger fonts get more room: (P_Font - 8) x
        ' 100 for sizes 9 to 12 and x 120 above 12. For example, font 10 adds 200 and font 14 adds
        ' 720, while 8 or less adds nothing.
        If P_Font > 8 Then
            If P_Font > 12 Then
                PrintExtenedColwidth = (P_Font - 8) * 120
            Else
                PrintExtenedColwidth = (P_Font - 8) * 100
            End If
        Else
            PrintExtenedColwidth = 0
        End If
        If P_Font = 0 Then
            PrinterFontSize = 8
        Else
            PrinterFontSize = P_Font
        End If
        'There Are 120 Possible Characters in a Print line for font 10 TNR, Based on orientation 
        PrintPgWidthChars = 120
        ' Characters per printed line; every column range must fit within this budget.
        If P_Orientation = 2 Then PrintPgWidthChars = 210
        PrintPgWidthLimit = Val(PrintPgWidthChars) * 1000 / Val(PrinterFontSize)
        PrintPgWidthLimit = Fix(Val(PrintPgWidthLimit))
        ' Row bounds are put in order with Min and Max so a selection dragged upward still runs
        ' top to bottom; the column bounds are taken from Col and ColSel as they are.
        FromRow = Math.Min(P_Tgt.Row, P_Tgt.RowSel) 'store existing grid row selected 
        ToRow = Math.Max(P_Tgt.Row, P_Tgt.RowSel) 'store existing grid row selected 
        FromCol = P_Tgt.Col 'store existing grid column selected 
        ToCol = P_Tgt.ColSel 'store existing grid column selected
        BdrPrtFlag = 0
        ' A one-row or one-column selection widens that axis to all data rows from 1, leaving
        ' header row 0 out, or to all columns.
        If Val(FromRow) = Val(ToRow) Then FromRow = 1 : ToRow = P_Tgt.Rows - 1
        If Val(FromCol) = Val(ToCol) Then FromCol = 0 : ToCol = P_Tgt.Cols - 1
        ' BdrPrtFlag picks the column mode from row 1. It is 5 if any row 1 cell is red, so only
        ' red columns print; else 6 if any column has zero width, so only visible columns print;
        ' else 0, so all print. Fixed columns print in every mode.
        For ColIndex = FromCol To ToCol
            ' CellBackColor reads the current cell, so Row and Col are moved to the cell being
            ' tested.
            P_Tgt.Row = 1
            P_Tgt.Col = ColIndex

            If (P_Tgt.CellBackColor = Color.Red) Then
                BdrPrtFlag = 5
                Exit For
            End If
        Next
        If BdrPrtFlag = 0 Then
            For ColIndex = FromCol To ToCol
                P_Tgt.Row = 1
                P_Tgt.Col = ColIndex
                If P_Tgt.ColWidth(ColIndex) = 0 Then
                    BdrPrtFlag = 6
                    Exit For
                End If
            Next
        End If

        flagpr = 0
        For ColIndex = FromCol To ToCol
            P_Tgt.Row = 1
            P_Tgt.Col = ColIndex
            ' The same inclusion test is repeated when building the header and the plain cells, so
            ' all of them must agree for the ranges to match what is printed.
            If (BdrPrtFlag = 0 Or (P_Tgt.CellBackColor = Color.Red) Or (P_Tgt.ColWidth(ColIndex) > 0 And BdrPrtFlag = 6)) Or (ColIndex <= P_Tgt.FixedCols - 1) Then
                ColMaxWidth = P_Tgt.ColWidth(ColIndex) + PrintExtenedColwidth
                If ColMaxWidth <= -1 Then
                    ColMaxWidth = 1000
                End If
                ' Width in characters is the width in twips divided by 14 x font size, truncated;
                ' a width of -1 or less counts as 1000 twips. For example, 1200 twips at font 8
                ' gives 1200 / 112 = 10.7, which truncates to 10.
                ColUsedSpace = ColMaxWidth / (PrinterFontSize * 14)
                ColUsedSpace = Fix(Val(ColUsedSpace))
                StrSpacestoFill = Val(StrSpacestoFill) + Val(ColUsedSpace)

                ' On an exact fit the range closes at this column and the next range starts after
                ' it. For example, with 120 characters, columns of 50 and 70 reach 120, closing
                ' the range at the second column.
                If Val(StrSpacestoFill) = Val(PrintPgWidthChars) Then  '  
                    ColPrintRange = ColIndex
                    ColumnRange = (Val(firstcolused)) & "-" & (Val(ColPrintRange))
                    firstcolused = ColIndex + 1
                    StrSpacestoFill = 0
                    TotalCurPageRows = 0

                    ' DistinctColList is a comma-separated list of from-to pairs. It starts as
                    ' Nothing, which VB treats as equal to an empty string.
                    If DistinctColList = "" Then
                        DistinctColList = ColumnRange
                    Else
                        DistinctColList = DistinctColList & "," & ColumnRange
                    End If

                ElseIf Val(StrSpacestoFill) > Val(PrintPgWidthChars) Then
                    ' On overflow this column does not fit, so the range ends at the previous
                    ' column and this one opens the next range, whose total restarts at its own
                    ' width. For example, 50, 50 and 30 against 120 gives 130, so the range closes
                    ' after the second column and the total restarts at 30.
                    ColPrintRange = ColIndex - 1
                    ColumnRange = (Val(firstcolused)) & "-" & (Val(ColPrintRange))
                    firstcolused = ColIndex
                    StrSpacestoFill = Val(ColUsedSpace)
                    TotalCurPageRows = 0
                    If DistinctColList = "" Then
                        DistinctColList = ColumnRange
                    Else
                        DistinctColList = DistinctColList & "," & ColumnRange
                    End If

                End If
            End If
            TotalCurPageRows = TotalCurPageRows + 1

        Next

        ' After the loop ColIndex is one past ToCol, so this closes the last range at ToCol. It is
        ' added when the list is still empty or when the range holds at least one column. An exact
        ' fit on the final column leaves firstcolused past ToCol, so nothing more is added.
        ColPrintRange = ColIndex - 1
        ColumnRange = (Val(firstcolused)) & "-" & (Val(ColPrintRange))
        StrSpacestoFill = 0
        TotalCurPageRows = 0
        If DistinctColList = "" Then
            DistinctColList = ColumnRange
        ElseIf Val(firstcolused) <= Val(ColPrintRange) Then
            DistinctColList = DistinctColList & "," & ColumnRange

        End If

        ' Each range builds its header once and then writes one record per selected row, so a wide
        ' grid gives several records per row that share the same Sno.
        SplitArr = Split(DistinctColList, ",")
        For SplitIndex = LBound(SplitArr) To UBound(SplitArr)
            tmpSplitArr = Split(SplitArr(SplitIndex), "-")
            FromCol = Val(tmpSplitArr(0))
            ToCol = Val(tmpSplitArr(1))
            CellStr = ""
            HeaderStr = ""
            For ColIndex = FromCol To ToCol
                P_Tgt.Row = 1
                P_Tgt.Col = ColIndex
                If (BdrPrtFlag = 0 Or (P_Tgt.CellBackColor = Color.Red) Or (P_Tgt.ColWidth(ColIndex) > 0 And BdrPrtFlag = 6)) Or (ColIndex <= P_Tgt.FixedCols - 1) Then
                    ColMaxWidth = PrintExtenedColwidth + P_Tgt.ColWidth(ColIndex)
                    If ColMaxWidth <= -1 Then
                        ColMaxWidth = 1000
                    End If
                    ColLength = ColMaxWidth / (PrinterFontSize * 14)
                    ColLength = Fix(Val(ColLength))
                    ' Header text comes from row 0, and each column is padded or cut to exactly
                    ' ColLength characters, keeping a trailing space as a gap. For alignment 7 the
                    ' text is pushed right: 'Amount' in 10 gives 3 spaces, 'Amount' and 1 space.
                    ' Otherwise the text is left-justified, and text that does not fit is cut to
                    ' ColLength - 1, or to ColLength - 2 after a leading space.
                    CellText = LTrim(RTrim(P_Tgt.TextMatrix(0, ColIndex)))
                    CellTextLen = Len(Trim(CellText))
                    If P_Tgt.ColAlignment(ColIndex) = 7 Then
                        If CellTextLen >= ColLength Then
                            HeaderExtText = Space(1) & Microsoft.VisualBasic.Left(CellText, ColLength - 2) & Space(1)
                        Else
                            HeaderExtText = Space(ColLength - CellTextLen - 1) & CellText & Space(1)
                        End If
                    Else
                        If CellTextLen >= ColLength Then
                            HeaderExtText = Microsoft.VisualBasic.Left(CellText, ColLength - 1) & Space(1)
                        Else
                            HeaderExtText = CellText & Space(ColLength - CellTextLen)
                        End If
                    End If
                    If HeaderStr = "" Then HeaderStr = HeaderExtText Else HeaderStr = HeaderStr & HeaderExtText

                End If
            Next

            For RowIndex = FromRow To ToRow
                ' One new record per grid row; its printable lines collect in CellStr, which is
                ' cleared before each Update.
                P_RS.AddNew()
                ' The row's colour is read at the first non-fixed column. A blue cell there turns
                ' the whole row into a dashed line of 80, 120 or 50 characters for orientation 1,
                ' 2 or any other value.
                P_Tgt.Col = P_Tgt.FixedCols
                P_Tgt.Row = RowIndex
                TmpColor = 0
                If P_Tgt.CellBackColor = Color.Blue Then
                    Dim ext2 As String
                    If P_Orientation = 1 Then
                        ext2 = New String("-"c, 80)
                    ElseIf P_Orientation = 2 Then
                        ext2 = New String("-"c, 120)
                    Else
                        ext2 = New String("-"c, 50)
                    End If
                    If CellStr = "" Then CellStr = ext2 Else CellStr = CellStr & "<BR>" & ext2

                Else
                    ' Per-row accumulators: TmpExtendedHdr holds the main line, BdrTmpString an
                    ' optional second line, and ExtLengh the width of the last column written to
                    ' the main line.
                    TmpExtendedHdr = ""
                    BdrFlag = 0
                    BdrTmpString = ""
                    ExtLengh = 0
                    For I = FromCol To ToCol
                        ColMaxWidth = PrintExtenedColwidth + P_Tgt.ColWidth(I)
                        If ColMaxWidth <= -1 Then
                            ColMaxWidth = 1000
                        End If
                        ColLength = ColMaxWidth / (PrinterFontSize * 14)
                        ColLength = Fix(Val(ColLength))

                        P_Tgt.Row = RowIndex
                        P_Tgt.Col = I
                        ' Yellow cells print bold, with <b> tags around the padded text. With
                        ' BdrPrtFlag 0 every yellow cell prints; otherwise the row 1 test applies,
                        ' and here it also lets through the column at index FixedCols.
                        If P_Tgt.CellBackColor = Color.Yellow Then ' If Extended Case
                            If BdrPrtFlag = 0 Then
                                CellText = LTrim(RTrim(P_Tgt.TextMatrix(RowIndex, I)))
                                CellTextLen = Len(Trim(CellText))
                                If P_Tgt.ColAlignment(I) = 7 Then
                                    If CellTextLen >= ColLength Then
                                        ExtendedText = RG_FillSpace(1) & Microsoft.VisualBasic.Left(CellText, ColLength - 2) & RG_FillSpace(1)
                                    Else
                                        ExtendedText = RG_FillSpace(ColLength - CellTextLen - 1) & CellText & RG_FillSpace(1)
                                    End If
                                Else
                                    If CellTextLen >= ColLength Then
                                        ExtendedText = Microsoft.VisualBasic.Left(CellText, ColLength - 1) & RG_FillSpace(1)
                                    Else
                                        ExtendedText = CellText & RG_FillSpace(ColLength - CellTextLen)
                                    End If
                                End If

                                ExtendedText = "<b>" & ExtendedText & "</b>"
                                If TmpExtendedHdr = "" Then TmpExtendedHdr = ExtendedText Else TmpExtendedHdr = TmpExtendedHdr & ExtendedText
                                ExtLengh = ColLength
                            Else
                                ' The current cell moves to row 1, so the colour test reads row 1
                                ' of this column while the text still comes from RowIndex.
                                P_Tgt.Row = 1
                                P_Tgt.Col = I
                                If (BdrPrtFlag <> 0 And P_Tgt.CellBackColor = Color.Red) Or (P_Tgt.ColWidth(I) > 0 And BdrPrtFlag = 6) Or I <= P_Tgt.FixedCols Then
                                    CellText = LTrim(RTrim(P_Tgt.TextMatrix(RowIndex, I)))
                                    CellTextLen = Len(Trim(CellText))
                                    If P_Tgt.ColAlignment(I) = 7 Then
                                        If CellTextLen >= ColLength Then
                                            ExtendedText = RG_FillSpace(1) & Microsoft.VisualBasic.Left(CellText, ColLength - 2) & RG_FillSpace(1)
                                        Else
                                            ExtendedText = RG_FillSpace(ColLength - CellTextLen - 1) & CellText & RG_FillSpace(1)
                                        End If
                                    Else
                                        If CellTextLen >= ColLength Then
                                            ExtendedText = Microsoft.VisualBasic.Left(CellText, ColLength - 1) & RG_FillSpace(1)
                                        Else
                                            ExtendedText = CellText & RG_FillSpace(ColLength - CellTextLen)
                                        End If
                                    End If
                                    ExtendedText = "<b>" & ExtendedText & "</b>"
                                    If TmpExtendedHdr = "" Then TmpExtendedHdr = ExtendedText Else TmpExtendedHdr = TmpExtendedHdr & ExtendedText

                                    ExtLengh = ColLength

                                End If

                            End If

                        Else

                            ' From here on the colour checks, including the magenta and red ones
                            ' below, read row 1 of column I; only the text is taken from RowIndex.
                            P_Tgt.Row = 1
                            P_Tgt.Col = I
                            If (BdrPrtFlag = 0 Or (P_Tgt.CellBackColor = Color.Red) Or (P_Tgt.ColWidth(I) > 0 And BdrPrtFlag = 6)) Or I <= P_Tgt.FixedCols - 1 Then
                                CellText = LTrim(RTrim(P_Tgt.TextMatrix(RowIndex, I)))
                                ' Collapses double spaces in one pass. Replace works on pairs that
                                ' do not overlap, so four spaces become two rather than one.
                                If InStr(CellText, Space(2)) > 0 Then 'whether two consecutive spaces in a cell
                                    CellText = Replace(CellText, Space(2), Space(1)) 'Replace the two Consecutive str with one space for alignment adjustment purpose
                                End If
                                CellTextLen = Len(Trim(CellText))
                                If P_Tgt.ColAlignment(I) = 7 Then
                                    If CellTextLen >= ColLength Then
                                        ExtendedText = RG_FillSpace(1) & Microsoft.VisualBasic.Left(CellText, ColLength - 2) & RG_FillSpace(1)
                                    Else
                                        ExtendedText = RG_FillSpace(ColLength - CellTextLen - 1) & CellText & RG_FillSpace(1)
                                    End If
                                Else
                                    If CellTextLen >= ColLength Then
                                        ExtendedText = Microsoft.VisualBasic.Left(CellText, ColLength - 1) & RG_FillSpace(1)
                                    Else
                                        ExtendedText = CellText & RG_FillSpace(ColLength - CellTextLen)
                                    End If
                                End If
                                If TmpExtendedHdr = "" Then TmpExtendedHdr = ExtendedText Else TmpExtendedHdr = TmpExtendedHdr & ExtendedText
                                ' Kept so a following magenta column can reuse this column's slot
                                ' on the second line.
                                ExtLengh = ColLength
                            Else
                                ' A column left off the main line but magenta in row 1 supplies
                                ' text for the second line. The text is fitted to ExtLengh and
                                ' replaces the last ExtLengh characters of BdrTmpString, so it
                                ' prints under the latest printed column. For example, a red
                                ' 10-character column first adds 10 spaces; a following magenta
                                ' 'Note' then gives Left(..., 0) followed by 'Note' and 6 spaces.
                                If P_Tgt.CellBackColor = Color.Magenta Then
                                    If BdrPrtFlag > 0 Then
                                        ActualColUsedspace = ExtLengh
                                        CellText = LTrim(RTrim(P_Tgt.TextMatrix(RowIndex, I)))
                                        CellTextLen = Len(Trim(CellText))
                                        If CellTextLen > ActualColUsedspace Then
                                            ExtendedText = Microsoft.VisualBasic.Left(CellText, ActualColUsedspace - 1) & RG_FillSpace(1)
                                        Else
                                            ExtendedText = CellText & RG_FillSpace(ActualColUsedspace - CellTextLen)
                                        End If
                                        If BdrTmpString = "" Then
                                            BdrTmpString = ExtendedText
                                        Else
                                            FirstTmpLen = Len(BdrTmpString)
                                            SecondColNewUsedLenght = FirstTmpLen - ActualColUsedspace
                                            BdrTmpStringFirstCS = Microsoft.VisualBasic.Left(BdrTmpString, SecondColNewUsedLenght)
                                            BdrTmpString = BdrTmpStringFirstCS & ExtendedText
                                        End If
                                        BdrFlag = 5
                                    End If
                                End If
                            End If
                            ' Each red column reserves blank space of its own width on the second
                            ' line, so magenta text lines up under the right column.
                            If (BdrPrtFlag > 0 And P_Tgt.CellBackColor = Color.Red) Then
                                If BdrTmpString = "" Then
                                    BdrTmpString = RG_FillSpace(ColLength)
                                Else
                                    BdrTmpString = BdrTmpString & RG_FillSpace(ColLength)
                                End If
                            End If
                        End If
                    Next

                    ' CellStr is empty here, so the main line is stored as it is; the second line
                    ' follows a <BR> only when a magenta column supplied text.
                    If CellStr = "" Then CellStr = TmpExtendedHdr Else CellStr = CellStr & "<BR>" & TmpExtendedHdr

                    If Val(BdrFlag) > 0 And BdrPrtFlag > 0 Then
                        If CellStr = "" Then CellStr = BdrTmpString Else CellStr = CellStr & "<BR>" & BdrTmpString
                    End If
                End If
                ' Sno holds the grid row index, and the option flags are copied into every record.
                P_RS.Fields("Sno").Value = Val(RowIndex)
                P_RS.Fields("Griddata").Value = CellStr
                P_RS.Fields("Header").Value = HeaderStr
                If P_CompanyHeader = 0 Then
                    P_RS.Fields("CompanyHeader").Value = False
                Else
                    P_RS.Fields("CompanyHeader").Value = True
                End If
                If P_ReportHeader = 0 Then
                    P_RS.Fields("ReportHeader").Value = False
                Else
                    P_RS.Fields("ReportHeader").Value = True
                End If
                If P_PageFooter = 0 Then
                    P_RS.Fields("PageFooter").Value = False
                Else
                    P_RS.Fields("PageFooter").Value = True
                End If
                If P_NoofPages = 0 Then
                    P_RS.Fields("Noofpages").Value = False
                Else
                    P_RS.Fields("Noofpages").Value = True
                End If
                If P_ReportDateTime = 0 Then
                    P_RS.Fields("Reportdatetime").Value = False
                Else
                    P_RS.Fields("Reportdatetime").Value = True
                End If
                ' The date and time location is written only when it is not blank; otherwise the
                ' field is left unset.
                If LTrim(RTrim(P_ReportDatetimeLocation)) <> "" Then
                    P_RS.Fields("ReportdatetimeLocation").Value = P_ReportDatetimeLocation
                End If
                CellStr = ""
                P_RS.Update()
            Next
        Next

        Dim FinalSql, FinalSql2 As String
        FinalSql = String.Empty
        FinalSql2 = String.Empty
        FinalSql = "Select * From GridData"
        FinalSql2 = "SELECT * FROM company"
        Dim TmpArr As String
        TmpArr = ""
        ' The two queries are joined with '::' and split again, giving one recordset per query:
        ' GridData at index 0 and company at index 1.
        TmpArr = FinalSql & "::" & FinalSql2
        Dim kArr() As String
        kArr = Split(TmpArr, "::")
        Dim Arrint As Integer
        Arrint = UBound(kArr)
        Dim rs(Arrint) As ADODB.Recordset
        Dim V As Integer
        For V = LBound(kArr) To UBound(kArr)
            rs(V) = New ADODB.Recordset
            rs(V).Open(kArr(V), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        Next
        'Second recordset added in the above function to attach with crystal report 
        Dim CrptPath As Object
        ' The report file is loaded from the startup folder, and its text object 'Text6' receives
        ' the title.
        CrptPath = Application.StartupPath & "\" & P_RptName
        Dim REPORT As New CrystalDecisions.CrystalReports.Engine.ReportDocument
        REPORT.FileName = CrptPath
        Dim oText As CrystalDecisions.CrystalReports.Engine.TextObject
        oText = REPORT.ReportDefinition.ReportObjects("Text6")
        oText.Text = P_ReportTitle
        Dim VK As Integer
        ' Tables are bound by position, so the report's first table takes the grid data and the
        ' second the company data. A report with more tables than recordsets raises an index error
        ' here.
        For VK = 0 To REPORT.Database.Tables.Count - 1
            REPORT.Database.Tables(VK).SetDataSource(rs(VK))
        Next
        REPORT.VerifyDatabase()
        REPORT.Refresh()
        Dim F As New Sk_FrmReport
        With F

            ' Paper orientation follows the same P_Orientation rule used for the line width.
            If P_Orientation = 2 Then
                REPORT.PrintOptions.PaperOrientation = CrystalDecisions.Shared.PaperOrientation.Landscape
            Else
                REPORT.PrintOptions.PaperOrientation = CrystalDecisions.Shared.PaperOrientation.Portrait
            End If
            .Sk_CViewer.ReportSource = REPORT
            .Sk_CViewer.Zoom(100)
            ' ShowDialog blocks until the viewer closes, so the form, the report and the
            ' recordsets are released only after that.
            .ShowDialog()
        End With
        F.Dispose()
        REPORT.Close()
        REPORT.Dispose()
        ' Only recordsets that are still open are closed.
        For V = LBound(rs) To UBound(rs)
            If rs(V).State = 1 Then rs(V).Close()
        Next
        If P_RS.State = 1 Then P_RS.Close()
        Exit Sub
Err_Executed:
        MsgBox(Err.Description)
        Resume Next
    End Sub
End Class
