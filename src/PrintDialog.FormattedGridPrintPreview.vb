Imports System.Drawing.Printing
Imports ADODB
Imports System.Windows.Forms.Clipboard
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Partial Friend Class PrintDialog
    Inherits System.Windows.Forms.Form
    Public Sub RG_FormattedGridPrintPreview(ByVal P_RptName As String, ByVal P_Tgt As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid, _
                                       ByVal P_ReportTitle As String, Optional ByVal P_CompanyHeader As Long = 0, Optional ByVal P_ReportHeader As Long = 0, _
                                       Optional ByVal P_PageFooter As Long = 0, Optional ByVal P_NoofPages As Long = 0, Optional ByVal P_ReportDateTime As Long = 0, _
                                       Optional ByVal P_ReportDatetimeLocation As String = "", Optional ByVal P_Font As Long = 0, Optional ByVal P_Orientation As Long = 0)
        ' Any failing statement jumps to Hell, whose Resume Next continues at the statement after
        ' the failing one, so the routine never stops on an error and the caller sees no
        ' exception.
        On Error GoTo Hell
        'P_ReportDateTime   1 = true , 0 = False where as P_ReportDatetimeLocation is a String that will be printed in 
        'footer section as if we pass gettext(me.caption) in that case form name can be print
        'Can be positioned toright by -- ltrim(rtrim(gettext(me.caption))) & space
        'or can be positioned to left by space & ltrim(rtrim(gettext(me.caption)))

        'Declare Variable
        Dim G_GridStack, G_TmpRs As New Recordset
        ' Empties GridData before this run's rows are written, so the report shows only the
        ' current selection. A delete statement returns no open recordset, which is why the State
        ' check guards the Close.
        G_GridStack.Open("Delete * From GridData", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If G_GridStack.State = 1 Then G_GridStack.Close()
        ' Reopened with pessimistic locking so AddNew and Update can write rows into GridData.
        G_GridStack.Open("Select * From GridData", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockPessimistic)
        Dim G_BandWidthChar, G_PageWidthChar, G_ColWidthTwips, G_ColWidthChar, G_CurrentWidthChar, G_CurCrCol, G_BandEndCol, G_BaseCol As Object
        Dim G_FromRow, G_ToRow, G_FromCol, G_ToCol, G_Font, G_ColumnOrder, G_ColSeries, G_ColSeriesStr, G_SeriesPointer As Object
        Dim G_Header, G_Pre, G_G_Tmp, G_Exist, G_MoreColumn, G_Variable, G_StackStr, G_TmpStr, G_ItemStr, G_PadStr, G_TmpPrn, G_AddSpace As Object
        Dim G_PostStr, G_GetLastPos, G_GetLastCol, G_LastSpaceItem, G_LastCell, G_PostStrHead, G_ReportName As Object
        Dim G_MergeColStr, G_LineStr As String
        Dim G_ColSeriesArr As String()
        Dim G_CharWidth, G_ExtraChar, G_ColPointer As Integer
        Dim G_AddWidthTwips As Long

        'Setting font and orientation for report
        If P_Font > 8 Then
            ' Widens every column for larger fonts. Font 10 adds 200 twips and font 14 adds 720,
            ' while fonts up to 8 add nothing.
            If P_Font > 12 Then G_AddWidthTwips = (P_Font - 8) * 120 Else G_AddWidthTwips = (P_Font - 8) * 100
        Else
            G_AddWidthTwips = 0
        End If

        'Default values
        If P_Font = 0 Then G_Font = 8 Else G_Font = P_Font
        G_BandWidthChar = 120
        If P_Orientation = 2 Then G_BandWidthChar = 210
        G_PageWidthChar = (Val(G_BandWidthChar) * 1000) / Val(G_Font)
        G_PageWidthChar = Fix(Val(G_PageWidthChar))

        G_FromRow = Math.Min(P_Tgt.Row, P_Tgt.RowSel)
        G_ToRow = Math.Max(P_Tgt.Row, P_Tgt.RowSel)

        G_FromCol = P_Tgt.Col
        G_ToCol = P_Tgt.ColSel
        G_ColumnOrder = 0
        'Steps to remove columns for printing the that are invisible

        'Considers all the selected columns

        'Do not consider if all columns are selected for search purpose
        'If selection of rows is all the properties are to be copied accordingly
        'looks if column in any row are selected whose color is red for decesions
        'color of the selected cell of the column is looked in only first row
        If Val(G_FromRow) = Val(G_ToRow) Then
            ' A single-row selection is widened to rows 1 through Rows - 1, which skips the header
            ' row 0.
            G_FromRow = 1
            G_ToRow = P_Tgt.Rows - 1
        End If

        If Val(G_FromCol) = Val(G_ToCol) Then
            ' A single-column selection is widened to every column, fixed columns included.
            G_FromCol = 0
            G_ToCol = P_Tgt.Cols - 1
        End If

        'If selection is done by marking red color ColorScheme=red to search red column (Color for not to print)
        For G_ColPointer = G_FromCol To G_ToCol
            P_Tgt.Row = 1
            P_Tgt.Col = G_ColPointer
            ' Only row 1 is checked for red, and the check moves the grid's current cell. Any red
            ' column switches the report to mode 5.
            If P_Tgt.CellBackColor = Color.Red Then
                G_ColumnOrder = 5
                Exit For
            End If
        Next

        'Other clauses
        If G_ColumnOrder = 0 Then
            For G_ColPointer = G_FromCol To G_ToCol
                P_Tgt.Row = 1
                P_Tgt.Col = G_ColPointer
                ' When there is no red column, a zero-width column switches the report to mode 6,
                ' which hides zero-width columns.
                If P_Tgt.get_ColWidth(G_ColPointer) = 0 Then
                    G_ColumnOrder = 6
                    Exit For
                End If
            Next
        End If

        'Check with all the column properties if not satified then still setColumn=false
        G_CurCrCol = 0
        G_BaseCol = G_FromCol
        For G_ColPointer = G_FromCol To G_ToCol
            P_Tgt.Row = 1
            P_Tgt.Col = G_ColPointer
            ' This filter decides which columns are printed. Mode 0 prints every column, mode 5
            ' prints red-marked columns, mode 6 prints columns with nonzero width, and fixed
            ' columns always print. The same test runs again when the header is built and when
            ' cells are printed, so all three must stay identical or the band widths will not
            ' match the printed text.
            If G_ColumnOrder = 0 Or P_Tgt.CellBackColor = Color.Red Or (P_Tgt.get_ColWidth(G_ColPointer) > 0 And G_ColumnOrder = 6) Or G_ColPointer <= P_Tgt.FixedCols - 1 Then
                G_ColWidthTwips = P_Tgt.get_ColWidth(G_ColPointer) + G_AddWidthTwips
                ' A negative width is treated as 1000 twips.
                If G_ColWidthTwips <= -1 Then G_ColWidthTwips = 1000
                ' Converts twips to characters at 14 twips per font point. At font 8, a 1440-twip
                ' column gives 1440 / 112 = 12.86, truncated to 12 characters.
                G_ColWidthChar = G_ColWidthTwips / (G_Font * 14)
                G_ColWidthChar = Fix(Val(G_ColWidthChar))
                G_CurrentWidthChar = Val(G_CurrentWidthChar) + Val(G_ColWidthChar)
                ' The running width is checked against G_BandWidthChar, so a band holds at most
                ' 120 characters in portrait or 210 in landscape. An exact fill closes the band
                ' after this column.
                If (Val(G_CurrentWidthChar) = Val(G_BandWidthChar)) Then
                    G_BandEndCol = G_ColPointer
                    G_Pre = Val(G_BaseCol) & "-" & Val(G_BandEndCol) 'current range determined before reset
                    G_BaseCol = G_ColPointer + 1
                    G_CurrentWidthChar = 0 'reset width
                    G_G_Tmp = 0
                    If G_Header = "" Then
                        G_Header = G_Pre 'set header is first time
                    Else
                        G_Header = G_Header & "," & G_Pre
                    End If
                    'Column finish  if matching
                ElseIf Val(G_CurrentWidthChar) > Val(G_BandWidthChar) Then
                    ' On overflow the band ends at the previous column, and this column becomes
                    ' the first one of the next band.
                    G_BandEndCol = G_ColPointer - 1
                    G_Pre = Val(G_BaseCol) & "-" & Val(G_BandEndCol)
                    G_BaseCol = G_ColPointer
                    G_CurrentWidthChar = G_ColWidthChar
                    G_G_Tmp = 0
                    If G_Header = "" Then
                        G_Header = G_Pre
                    Else
                        G_Header = G_Header & "," & G_Pre
                    End If
                End If
            End If
            G_G_Tmp = G_G_Tmp + 1 'it consits of number of columns
        Next
        'Exceeding width-If column count does exceed page width
        G_BandEndCol = G_ColPointer - 1
        G_Pre = Val(G_BaseCol) & "-" & Val(G_BandEndCol)
        G_CurrentWidthChar = 0
        G_G_Tmp = 0
        If G_Header = "" Then
            G_Header = G_Pre
        Else
            G_Header = G_Header & "," & G_Pre
        End If
        'Put columns and rows search range in stack

        'Separate the columns and rows searchrange starting range
        G_ColSeries = Split(G_Header, ",")
        ' Each band is a separate pass over all selected rows. Every grid row is therefore written
        ' once per band, and its Sno repeats across bands.
        For G_SeriesPointer = LBound(G_ColSeries) To UBound(G_ColSeries)
            G_ColSeriesStr = Split(G_ColSeries(G_SeriesPointer), "-")
            G_FromCol = Val(G_ColSeriesStr(0))
            G_ToCol = Val(G_ColSeriesStr(1))
            G_StackStr = ""
            G_TmpStr = ""
            G_MergeColStr = ""
            'Search should be between Search From and search to for  the Column
            For G_ColPointer = G_FromCol To G_ToCol
                P_Tgt.Row = 1
                P_Tgt.Col = G_ColPointer
                'Unnecessary column should be removed
                If G_ColumnOrder = 0 Or P_Tgt.CellBackColor = Color.Red Or (P_Tgt.get_ColWidth(G_ColPointer) > 0 And G_ColumnOrder = 6) Or G_ColPointer <= P_Tgt.FixedCols - 1 Then
                    G_ColWidthTwips = G_AddWidthTwips + P_Tgt.get_ColWidth(G_ColPointer) 'font size
                    If G_ColWidthTwips <= -1 Then G_ColWidthTwips = 1000
                    'Width of column in character length
                    G_CharWidth = Fix(G_ColWidthTwips / (G_Font * 14))
                    G_CharWidth = Fix(Val(G_CharWidth))
                    'Get column header text filled/Removed pading spaces
                    G_ItemStr = LTrim(RTrim(P_Tgt.get_TextMatrix(0, G_ColPointer)))
                    'Get Extra Character to be added with column text
                    G_ExtraChar = Len(Trim(G_ItemStr))
                    'To add space if alignment is right at beginning of cell
                    If P_Tgt.get_ColAlignment(G_ColPointer) = 7 Then
                        If G_ExtraChar >= G_CharWidth Then
                            ' Right-aligned text that is too wide keeps G_CharWidth - 2 characters
                            ' between two spaces, so the cell stays exactly G_CharWidth wide.
                            G_PadStr = Space(1) & Strings.Left(G_ItemStr, G_CharWidth - 2) & Space(1)
                        Else
                            ' Right alignment pads on the left and leaves one trailing space. For
                            ' example, width 10 with "123" gives 6 spaces, "123" and 1 space.
                            G_PadStr = Space(G_CharWidth - G_ExtraChar - 1) & G_ItemStr & Space(1)
                        End If
                    Else
                        'DEFAULT LEFT ALIGNMENT OR CENTER
                        If G_ExtraChar >= G_CharWidth Then
                            ' Left or centre text that is too wide keeps G_CharWidth - 1
                            ' characters plus a trailing space.
                            G_PadStr = Strings.Left(G_ItemStr, G_CharWidth - 1) & Space(1)
                        Else
                            G_PadStr = G_ItemStr & Space(G_CharWidth - G_ExtraChar)
                        End If
                    End If
                    'Merge if row is filled  or start the row and search column
                    'TmpStr row string whose filled
                    If G_TmpStr = "" Then
                        G_TmpStr = G_PadStr
                    Else
                        G_TmpStr = G_TmpStr & G_PadStr
                    End If
                    If G_MergeColStr = "" Then
                        G_MergeColStr = G_ColPointer.ToString
                    Else
                        'We get in forward direction(Left to Right Column)
                        G_MergeColStr = G_MergeColStr & "," & G_ColPointer.ToString
                    End If
                End If
            Next

            'MergeColStr is a csv string of all columns visible and invisible for the particular search
            'range in forward direction
            'the print will start from top to bottom in a vertical manner

            'TmpStr is a string that contains all columns in a single row single loop
            'It represents a full width of page for single row and get printed as single line
            If G_MergeColStr = "" Then Exit For
            For G_ColPointer = G_FromRow To G_ToRow 'Search Row Range
                'Add empty record
                G_GridStack.AddNew()
                'Set initial column
                P_Tgt.Col = P_Tgt.FixedCols
                P_Tgt.Row = G_ColPointer
                G_Exist = 0
                'Here Width of column is ignored
                If P_Tgt.CellBackColor = Color.Blue Then
                    ' The dash line is 80 characters for orientation 1, 120 for orientation 2 and
                    ' 50 otherwise.
                    If P_Orientation = 1 Then
                        G_LineStr = New String("-"c, 80)
                    ElseIf P_Orientation = 2 Then
                        G_LineStr = New String("-"c, 120)
                    Else
                        G_LineStr = New String("-"c, 50)
                    End If
                    If G_StackStr = "" Then
                        G_StackStr = G_LineStr
                    Else
                        G_StackStr = G_StackStr & "<BR>" & G_LineStr
                    End If
                Else
                    G_TmpPrn = ""
                    G_MoreColumn = 0
                    G_PostStr = ""
                    G_GetLastPos = 0
                    G_ColSeriesArr = Split(G_MergeColStr, ",")
                    Dim LngI As Integer, LngLBound As Integer, LngUBound As Integer
                    LngLBound = LBound(G_ColSeriesArr)
                    LngUBound = UBound(G_ColSeriesArr)
                    For LngI = LngLBound To LngUBound
                        G_Variable = Val(G_ColSeriesArr(LngI))
                        G_ColWidthTwips = G_AddWidthTwips + P_Tgt.get_ColWidth(G_Variable)
                        If G_ColWidthTwips <= -1 Then G_ColWidthTwips = 1000
                        G_CharWidth = Fix(G_ColWidthTwips / (G_Font * 14))
                        G_CharWidth = Fix(Val(G_CharWidth))
                        P_Tgt.Row = G_ColPointer
                        P_Tgt.Col = G_Variable
                        ' Yellow cells are wrapped in <b> so they print bold. In mode 0 every
                        ' merged column qualifies.
                        If P_Tgt.CellBackColor = Color.Yellow Then
                            If G_ColumnOrder = 0 Then
                                G_ItemStr = LTrim(RTrim(P_Tgt.get_TextMatrix(G_ColPointer, G_Variable)))
                                G_ExtraChar = Len(Trim(G_ItemStr))
                                If P_Tgt.get_ColAlignment(G_Variable) = 7 Then
                                    If G_ExtraChar >= G_CharWidth Then
                                        G_AddSpace = RG_FillSpace(1) & Strings.Left(G_ItemStr, G_CharWidth - 2) & RG_FillSpace(1)
                                    Else
                                        G_AddSpace = RG_FillSpace(G_CharWidth - G_ExtraChar - 1) & G_ItemStr & RG_FillSpace(1)
                                    End If
                                Else
                                    'Default Left Alignment or Center
                                    If G_ExtraChar >= G_CharWidth Then
                                        G_AddSpace = Strings.Left(G_ItemStr, G_CharWidth - 1) & RG_FillSpace(1)
                                    Else
                                        G_AddSpace = G_ItemStr & RG_FillSpace(G_CharWidth - G_ExtraChar)
                                    End If
                                End If
                                G_AddSpace = "<b>" & G_AddSpace & "</b>"
                                'G_TmpPrn is the string that contains prepared columns of the current row
                                If G_TmpPrn = "" Then
                                    G_TmpPrn = G_AddSpace
                                Else
                                    G_TmpPrn = G_TmpPrn & G_AddSpace
                                End If
                                ' The width of the last printed column is remembered because any
                                ' magenta cells that follow are fitted into it.
                                G_GetLastPos = G_CharWidth 'It represents the actual width of last yellow
                            Else
                                P_Tgt.Row = 1
                                P_Tgt.Col = G_Variable 'Set row pointer as column pointer becomes fixedcol
                                'part to fixedcol col if color is red and default check of column order default or red order
                                If (G_ColumnOrder <> 0 And P_Tgt.CellBackColor = Color.Red) Or _
                                        (P_Tgt.get_ColWidth(G_Variable) > 0 And G_ColumnOrder = 6) Or G_Variable <= P_Tgt.FixedCols Then
                                    G_ItemStr = LTrim(RTrim(P_Tgt.get_TextMatrix(G_ColPointer, G_Variable)))
                                    G_ExtraChar = Len(Trim(G_ItemStr))
                                    If P_Tgt.get_ColAlignment(G_Variable) = 7 Then
                                        If G_ExtraChar >= G_CharWidth Then
                                            G_AddSpace = RG_FillSpace(1) & Strings.Left(G_ItemStr, G_CharWidth - 2) & RG_FillSpace(1)
                                        Else
                                            ' Padding is written as one &nbsp; entity per
                                            ' character, because the stored text already carries
                                            ' <b> and <BR> markup. For example, a count of 3 gives
                                            ' "&nbsp;&nbsp;&nbsp;".
                                            G_AddSpace = StrDup((G_CharWidth - G_ExtraChar - 1), "&").Replace("&", "&nbsp;") & G_ItemStr & RG_FillSpace(1)
                                        End If
                                    Else
                                        'DEFAULT Left Alignment OR Center
                                        If G_ExtraChar >= G_CharWidth Then
                                            G_AddSpace = Strings.Left(G_ItemStr, G_CharWidth - 1) & RG_FillSpace(1)
                                        Else
                                            G_AddSpace = G_ItemStr & StrDup(G_CharWidth - G_ExtraChar, "&").Replace("&", "&nbsp;")
                                        End If
                                    End If
                                    G_AddSpace = "<b>" & G_AddSpace & "</b>"
                                    If G_TmpPrn = "" Then
                                        G_TmpPrn = G_AddSpace
                                    Else
                                        G_TmpPrn = G_TmpPrn & G_AddSpace
                                    End If
                                    G_GetLastPos = G_CharWidth
                                End If
                            End If
                        Else 'Records
                            P_Tgt.Row = 1
                            P_Tgt.Col = G_Variable
                            'To print the main record
                            'All order @i.e ColumnReduction blank or 5 and color is red
                            'or ColumnOrder is 6-blank and column selects
                            'or fixed columns
                            If G_ColumnOrder = 0 Or P_Tgt.CellBackColor = Color.Red Or _
                                    (P_Tgt.get_ColWidth(G_Variable) > 0 And G_ColumnOrder = 6) _
                                    Or G_Variable <= P_Tgt.FixedCols - 1 Then
                                G_ItemStr = LTrim(RTrim(P_Tgt.get_TextMatrix(G_ColPointer, G_Variable)))
                                'Unnecessary characters
                                If InStr(G_ItemStr, Space(2)) > 0 Then G_ItemStr = Replace(G_ItemStr, Space(2), Space(1))
                                G_ExtraChar = Len(Trim(G_ItemStr))
                                If P_Tgt.get_ColAlignment(G_Variable) = 7 Then
                                    If G_ExtraChar >= G_CharWidth Then
                                        G_AddSpace = RG_FillSpace(1) & Strings.Left(G_ItemStr, G_CharWidth - 2) & RG_FillSpace(1)
                                    Else
                                        G_AddSpace = StrDup((G_CharWidth - G_ExtraChar - 1), "&").Replace("&", "&nbsp;") & G_ItemStr & RG_FillSpace(1)
                                    End If
                                Else
                                    'Default Left Alignment OR Center
                                    If G_ExtraChar >= G_CharWidth Then
                                        G_AddSpace = Strings.Left(G_ItemStr, G_CharWidth - 1) & RG_FillSpace(1)
                                    Else
                                        G_AddSpace = G_ItemStr & StrDup(G_CharWidth - G_ExtraChar, "&").Replace("&", "&nbsp;")
                                    End If
                                End If
                                'Entire Row is yellow bocause of selection
                                'Which is not the case in this part
                                If G_TmpPrn = "" Then
                                    G_TmpPrn = G_AddSpace
                                Else
                                    G_TmpPrn = G_TmpPrn & G_AddSpace
                                End If
                                G_GetLastPos = G_CharWidth
                            Else
                                'All order @I.E count = 5 and color is magenta and greater than zero
                                'or working for selecting the row filling the data ... magenta
                                If P_Tgt.CellBackColor = Color.Magenta Then  'Chop half character from data
                                    If G_ColumnOrder > 0 Then
                                        ' Magenta text takes the width of the last printed column,
                                        ' not its own. It goes into G_PostStr, which becomes an
                                        ' extra line under the row.
                                        G_GetLastCol = G_GetLastPos  'Remaining width of last yellow
                                        G_ItemStr = LTrim(RTrim(P_Tgt.get_TextMatrix(G_ColPointer, G_Variable)))
                                        'Remove spaces from cell from left and right
                                        G_ExtraChar = Len(Trim(G_ItemStr))
                                        If G_ExtraChar > G_GetLastCol Then
                                            G_AddSpace = Strings.Left(G_ItemStr, G_GetLastCol - 1) & RG_FillSpace(1)
                                        Else
                                            'G_GetLastCol lefted in blank spaces
                                            G_AddSpace = G_ItemStr & RG_FillSpace(G_GetLastCol - G_ExtraChar)
                                        End If
                                        ' G_PostStr carries the width of containing merge string of
                                        ' non yellow single column string added to  I.e. red compliment column
                                        ' width is stored
                                        If G_PostStr = "" Then
                                            G_PostStr = G_AddSpace
                                        Else
                                            ' A later magenta cell overwrites the tail of the post
                                            ' string. For example, with a length of 20 and
                                            ' G_GetLastCol of 8, the first 12 characters are kept
                                            ' and the new text is appended.
                                            G_LastSpaceItem = Len(G_PostStr)  'Length of Last whole Column Searched
                                            G_LastCell = G_LastSpaceItem - G_GetLastCol  'length screened
                                            G_PostStrHead = Strings.Left(G_PostStr, G_LastCell)   'ActualCell
                                            G_PostStr = G_PostStrHead & G_AddSpace 'Complete contents received
                                        End If
                                        G_MoreColumn = 5
                                    End If
                                End If
                            End If
                            'Red column keeps its width as blank space in the post string
                            If G_ColumnOrder > 0 And P_Tgt.CellBackColor = Color.Red Then
                                If G_PostStr = "" Then
                                    G_PostStr = StrDup(G_CharWidth, "&").Replace("&", "&nbsp;")
                                Else
                                    G_PostStr = G_PostStr & StrDup(G_CharWidth, "&").Replace("&", "&nbsp;")
                                End If
                            End If
                        End If
                    Next
                    'TmpPrn becomes string that can be printed in a single row
                    'If it is the first string of any row then it is assigned to stack string
                    'otherwise it is concatanated with stack string
                    'concatenated with <BR> which means a new line of row is starting
                    If G_StackStr = "" Then
                        G_StackStr = G_TmpPrn
                    Else
                        G_StackStr = G_StackStr & "<BR>" & G_TmpPrn
                    End If
                    'MoreColumn is set when magenta cells were added to the post string
                    If Val(G_MoreColumn) > 0 And G_ColumnOrder > 0 Then
                        If G_StackStr = "" Then
                            G_StackStr = G_PostStr
                        Else
                            G_StackStr = G_StackStr & "<BR>" & G_PostStr
                        End If
                    End If
                End If
                'Record Prepared
                G_GridStack.Fields!Sno.Value = Val(G_ColPointer)
                G_GridStack.Fields!Griddata.Value = G_StackStr
                G_GridStack.Fields!Header.Value = G_TmpStr
                If P_CompanyHeader = 0 Then G_GridStack.Fields!CompanyHeader.Value = False Else G_GridStack.Fields!CompanyHeader.Value = True
                If P_ReportHeader = 0 Then G_GridStack.Fields!ReportHeader.Value = False Else G_GridStack.Fields!ReportHeader.Value = True
                If P_PageFooter = 0 Then G_GridStack.Fields!PageFooter.Value = False Else G_GridStack.Fields!PageFooter.Value = True
                If P_NoofPages = 0 Then G_GridStack.Fields!Noofpages.Value = False Else G_GridStack.Fields!Noofpages.Value = True
                If P_ReportDateTime = 0 Then G_GridStack.Fields!Reportdatetime.Value = False Else G_GridStack.Fields!Reportdatetime.Value = True
                ' The location text is stored only when it is not blank.
                If LTrim(RTrim(P_ReportDatetimeLocation)) <> "" Then G_GridStack.Fields!ReportdatetimeLocation.Value = P_ReportDatetimeLocation
                ' Cleared after each row so the next record starts empty.
                G_StackStr = ""
                G_GridStack.Update()
            Next
        Next

        If G_GridStack.State = 1 Then G_GridStack.Close()
        'Prepare data sources of report
        Dim G_Rs() As Recordset
        Dim G_Query1, G_Query2, G_QueryAll As String
        Dim G_QueryCount As Integer
        Dim G_QueryArr As String()
        G_Query1 = String.Empty
        G_Query2 = String.Empty
        G_Query1 = "Select * From GridData"
        G_Query2 = "SELECT * FROM company"
        G_QueryAll = ""
        ' The report's table i is bound to G_Rs(i), so the report must list GridData first and
        ' company second, with no more than two tables.
        G_QueryAll = G_Query1 & "::" & G_Query2
        G_QueryArr = Split(G_QueryAll, "::")
        G_QueryCount = UBound(G_QueryArr)
        ReDim G_Rs(G_QueryCount)
        For G_ColPointer = LBound(G_QueryArr) To UBound(G_QueryArr)
            G_Rs(G_ColPointer) = New Recordset
            G_Rs(G_ColPointer).Open(G_QueryArr(G_ColPointer), GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        Next
        ' The report file is loaded from the application's startup folder.
        G_ReportName = Application.StartupPath & "\" & P_RptName
        'Prepare Report
        Dim oReport As New ReportDocument
        Dim G_TitleObj As TextObject
        Dim G_TableIndex As Integer
        oReport.FileName = G_ReportName
        ' The title goes into the report object named "Text6". Renaming that object in the report
        ' leaves the title unset.
        G_TitleObj = oReport.ReportDefinition.ReportObjects("Text6")
        G_TitleObj.Text = P_ReportTitle
        For G_TableIndex = 0 To oReport.Database.Tables.Count - 1
            oReport.Database.Tables(G_TableIndex).SetDataSource(G_Rs(G_TableIndex))
        Next
        ' Runs after every table has its data source, so the schema is checked against the
        ' recordsets just bound.
        oReport.VerifyDatabase()
        oReport.Refresh()
        'Show Report
        Dim FrmRptView As New Sk_FrmReport
        With FrmRptView
            ' Only orientation 2 prints landscape, matching the 210-character band width.
            If P_Orientation = 2 Then oReport.PrintOptions.PaperOrientation = PaperOrientation.Landscape _
                     Else oReport.PrintOptions.PaperOrientation = PaperOrientation.Portrait
            .Sk_CViewer.ReportSource = oReport
            .Sk_CViewer.Zoom(100)
            ' The viewer is modal, so the routine returns only after the preview closes.
            .ShowDialog()
        End With
        FrmRptView.Dispose()
        oReport.Close()
        oReport.Dispose()
        For G_ColPointer = LBound(G_Rs) To UBound(G_Rs)
            If G_Rs(G_ColPointer).State = 1 Then G_Rs(G_ColPointer).Close()
        Next
        Exit Sub
Hell:
        Resume Next
    End Sub
End Class
