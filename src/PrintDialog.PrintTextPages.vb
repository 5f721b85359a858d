' Turns the contents of an MSHFlexGrid into plain-text report pages for a fixed-width printer. The
' pages come back as one string whose lines are joined by the token "|P|M|S|". The function first
' reads report settings from the parameter table, decides which rows and columns print, and splits
' the printed columns into groups that each fit the paper width in characters. It then builds a
' header block and column headings, and walks every data row once for each column group. A page
' closes whenever the running line count reaches the computed body limit, and only pages numbered
' inside the requested from/to range are kept in the result.
Imports Microsoft.VisualBasic.PowerPacks
Imports System.Drawing.Printing
Imports ADODB
Imports MSHierarchicalFlexGridLib

Imports System.Data.OleDb
Imports System
Imports System.Math
Imports Microsoft.VisualBasic
Imports WindowsApplication2
Imports System.Drawing
Imports Microsoft.Office.Interop.Access.Dao

Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.IO
Imports Microsoft.VisualBasic.Compatibility
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.Compatibility.VB6

Partial Friend Class PrintDialog
    Inherits System.Windows.Forms.Form
#Region "Print in page range  for text file on Bharat 906 and Start "

    ''' <summary>
    ''' Returns the kept pages as one string, or Nothing when no page falls within
    ''' P_FromPage..P_ToPage. P_AllColSel of 2 prints the current row and column selection. A value
    ''' of 1 prints everything but honours red or hidden columns, and any other value prints every
    ''' column. P_VLine adds "|" column borders and P_Hline adds a dashed rule after each row.
    ''' P_LineSpacing adds that many blank lines after each row. A P_ToPage of 0 means no upper page
    ''' limit.
    ''' </summary>
    Public Function SK_PrintTextPages(ByVal P_Tgt As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid, ByVal P_NormalCon As Integer, ByVal P_AllColSel As Integer, ByVal P_CHeader As Integer, ByVal P_RHeader As Integer, ByVal P_PageNo As Integer, ByVal P_CHeaderText As Object, ByVal P_RHeaderText As Object, ByVal P_PageLength As Integer, ByVal P_LineSpacing As Integer, ByVal P_VLine As Integer, ByVal P_Hline As Integer, ByVal P_Papersize As Integer, ByVal P_Collate As Integer, Optional ByVal P_FromPage As Long = 0, Optional ByVal P_ToPage As Long = 0, Optional ByVal P_YellowTxt1 As String = "", Optional ByVal P_YellowTxt2 As String = "", Optional ByVal P_CURROW As Long = 1, Optional ByVal P_Rowsel As Long = 1) As Object
        ' Under this setting a failing statement is skipped and the next one runs, so a missing
        ' field or a bad value leaves earlier values in place instead of stopping the build.
        On Error Resume Next
        ' State 1 is ADO's open state; the shared recordset is closed first because opening an
        ' already open recordset raises an error.
        If Mytable328.State = 1 Then
            Mytable328.Close()
        End If

        ' Cursor type 3 is static and lock type -1 is unspecified; only the CustomHeadReport field
        ' of the current row is read from it below.
        Mytable328.Open("select * from parameter", GlobalConnection, 3, -1)

        ' A start page of 0 means printing starts from the first page.
        If P_FromPage = 0 Then
            P_FromPage = 1
        End If
        '///////////Paper With //////////
        Dim V_PaperWidth As Object
        ' Converts the paper size into the number of characters a line may hold, using the larger
        ' pair of widths when P_NormalCon is positive. For example, P_NormalCon 0 with P_Papersize
        ' 80 gives 80 characters, and P_Papersize 100 gives 132.
        If Val(P_NormalCon) > 0 Then
            If P_Papersize <= 80 Then
                V_PaperWidth = 120
            End If
            If P_Papersize > 80 Then
                V_PaperWidth = 190
            End If
        Else
            If P_Papersize <= 80 Then
                V_PaperWidth = 80
            End If
            If P_Papersize > 80 Then
                V_PaperWidth = 132
            End If
        End If
        '///////////////////
        Dim V_Header, V_HeaderSize, V_AddChar, V_TotalWidth, V_FixLineLen, V_LineLen, V_ColWidth
        Dim V_FixLine, V_RXStFix, V_RXEndFix, V_RYStFix, V_RYEndFix, V_RowStart, V_RowEnd, V_ColStart, V_ColEnd, V_ColFix, V_RowCol
        Dim V_ColNo, V_Val, cntr, V_Arcnt, V_LineSpace, V_Clmn, V_Row, V_BlankLine As Integer
        Dim V_PrintText, V_PrtT20, V_HeadText, V_Sw, V_ContFlag, V_PageLimit, V_TotalPage, V_HeadLineCnt, V_ToPageCheck, V_PageNo, v_PageNoStartFrom As Object
        Dim V_PagesText, V_ExtraRedStr, V_ExtraRedSw, V_ColorCyan, V_BlueFlag, V_TextRed, V_TextCol, V_AllRow, V_ColCnt, V_C20, V_Col20 As Object
        Dim v_Print1, v_Print2, v_Print3, v_Print20, v_rhszLine, v_rhszLine1, V_RHead, V_RHead1, V_RHeadLines, V_RHLine1, V_RHLine2, V_DLine As Object
        Dim V_Val1, V_Val2, V_Val3, V_Val11, V_LVal, V_TdVal, V_StrLen, V_LenHead, V_LenHeadR, V_SpaceChar, V_FistChr, V_Achar, V_LineSpacing As Object
        Dim RightC, LeftC, V_RightC, V_LeftC, tbl, tbl2 As Object

        ' The combo's text names the distributionparameter record whose HeaderSize applies when
        ' custom headers are switched on.
        V_AddChar = Combo1.Text
        V_Header = 0
        V_HeaderSize = 0
        ' With custom headers, the left header lines, the split of the right header and the
        ' closing rule of each page all use V_HeaderSize instead of the paper width. If no
        ' matching record exists, the failed field read is skipped, leaving V_Header at 1 and
        ' V_HeaderSize at 0.
        If Mytable328.Fields("CustomHeadReport").Value = True Then
            Dim tbldistributionparameter As New ADODB.Recordset
            tbldistributionparameter.Open("select * from distributionparameter where recordname='" & V_AddChar & "'", GlobalConnection, 3, -1)
            V_Header = 1
            V_HeaderSize = tbldistributionparameter.Fields("HeaderSize").Value
            tbldistributionparameter.Close()
        End If

        '////////////////// Detecting , or - /////////////////
        If Val(P_AllColSel) = 2 Then
            ' Rows come from the caller's current and selected rows, and columns from the grid's
            ' own Col and ColSel. A selection spanning a single row is widened to all data rows,
            ' and one spanning a single column is widened to all columns.
            V_RowStart = P_CURROW
            V_RowEnd = P_Rowsel
            V_ColStart = P_Tgt.Col
            V_ColEnd = P_Tgt.ColSel
            V_ColFix = 0
            If Val(V_RowStart) = Val(V_RowEnd) Then
                V_RowStart = 1
                V_RowEnd = P_Tgt.Rows - 1
            End If
            'In the case of col sel 
            If Val(V_ColStart) = Val(V_ColEnd) Then
                V_ColStart = 0
                V_ColEnd = P_Tgt.Cols - 1
            End If
        Else
            ' Data rows start at 1 because grid row 0 is printed separately as the column heading
            ' line.
            V_ColFix = 0
            V_RowStart = 1
            V_RowEnd = P_Tgt.Rows - 1
            V_ColStart = 0
            V_ColEnd = P_Tgt.Cols - 1
        End If
        'Checking Is there any hidden or red column for all row selection else it bypass this code 
        ''//////////////////////////////////////////////////////////
        If Val(P_AllColSel) = 1 Or Val(P_AllColSel) = 2 Then
            ' Only row 1 is inspected. A red background there marks the columns to print (V_ColFix
            ' 5); failing that, any zero-width column sets V_ColFix 6 so that only visible columns
            ' print. V_ColFix 0 prints every column in range. Setting Row and Col here moves the
            ' grid's current cell.
            For V_Val = V_ColStart To V_ColEnd
                P_Tgt.Row = 1
                P_Tgt.Col = V_Val
                If P_Tgt.CellBackColor = Color.Red Then
                    V_ColFix = 5
                    Exit For
                End If
            Next
            If V_ColFix = 0 Then
                For V_Val = V_ColStart To V_ColEnd
                    P_Tgt.Row = 1
                    P_Tgt.Col = V_Val
                    If P_Tgt.get_ColWidth(V_Val) = 0 Then
                        V_ColFix = 6
                        Exit For
                    End If
                Next
            End If
        End If
        ' Detecting of that row which is contanue in next report
        V_TotalWidth = 0
        ' V_SelColStart anchors the V_Col20 tag list: the tag for column c sits at index c -
        ' V_SelColStart, with one entry per column in range whether or not that column prints.
        Dim V_SelColStart As Integer
        V_SelColStart = V_ColStart
        ' V_RYEndFix holds the first column of the group being filled; each closed group is added
        ' to V_RowCol as "start-end", with groups joined by commas.
        V_RYEndFix = V_ColStart
        For V_ColNo = V_ColStart To V_ColEnd
            P_Tgt.Row = 1
            P_Tgt.Col = V_ColNo
            ' A column prints when nothing is filtered, when its row-1 cell is red, when it is
            ' visible under V_ColFix 6, or when it is a fixed column. Every printing column is
            ' tagged "RED" in V_Col20 whatever its colour, so that tag later simply means "print
            ' this column".
            If V_ColFix = 0 Or P_Tgt.CellBackColor = Color.Red Or (P_Tgt.get_ColWidth(V_ColNo) > 0 And V_ColFix = 6) Or V_ColNo <= (P_Tgt.FixedCols - 1) Then
                V_ColWidth = P_Tgt.get_ColWidth(V_ColNo)
                ' A width of -1 or less is treated as 1000 twips.
                If V_ColWidth <= -1 Then
                    V_ColWidth = 1000
                End If
                ' Widths are in twips, and 135 twips count as one character. Grouping uses
                ' Int(...)+1, as printing below does, so the default 1000 counts as 8 characters.
                V_LineLen = Int(V_ColWidth / 135) + 1
                V_FixLine = V_LineLen
                V_TotalWidth = Val(V_TotalWidth) + Val(V_FixLine)
                ' An exact fill closes the group including this column, and the next group starts
                ' after it. Overflow closes the group at the previous column and starts a new one
                ' with this column's width already counted. For example, at 80 characters with
                ' columns of 1440 twips (11 characters each), seven columns make 77 and the eighth
                ' makes 88, so "0-6" is recorded and the total restarts at 11.
                If Val(V_TotalWidth) = Val(V_PaperWidth) Then
                    V_RXStFix = V_ColNo
                    V_RYStFix = Val(V_RYEndFix) & "-" & Val(V_RXStFix)
                    V_RYEndFix = V_ColNo + 1
                    V_TotalWidth = 0
                    V_ColCnt = 0
                    If V_RowCol = "" Then
                        V_RowCol = V_RYStFix
                    Else
                        V_RowCol = V_RowCol & "," & V_RYStFix
                    End If
                ElseIf Val(V_TotalWidth) > Val(V_PaperWidth) Then
                    V_RXStFix = V_ColNo - 1
                    V_RYStFix = Val(V_RYEndFix) & "-" & Val(V_RXStFix)
                    V_RYEndFix = V_ColNo
                    V_TotalWidth = Val(V_FixLine)
                    V_ColCnt = 0
                    If V_RowCol = "" Then
                        V_RowCol = V_RYStFix
                    Else
                        V_RowCol = V_RowCol & "," & V_RYStFix
                    End If
                End If
                ' With vertical lines the same boundary test runs again on the updated total. It
                ' can only close another group when this column alone reaches the paper width,
                ' because otherwise the total is already below it.
                If Val(P_VLine) > 0 Then
                    If Val(V_TotalWidth) = Val(V_PaperWidth) Then
                        V_RXStFix = V_ColNo
                        V_RYStFix = Val(V_RYEndFix) & "-" & Val(V_RXStFix)
                        V_RYEndFix = V_ColNo + 1
                        V_TotalWidth = 0
                        V_ColCnt = 0
                        If V_RowCol = "" Then
                            V_RowCol = V_RYStFix
                        Else
                            V_RowCol = V_RowCol & "," & V_RYStFix
                        End If
                    ElseIf Val(V_TotalWidth) > Val(V_PaperWidth) Then
                        V_RXStFix = V_ColNo - 1
                        V_RYStFix = Val(V_RYEndFix) & "-" & Val(V_RXStFix)
                        V_RYEndFix = V_ColNo
                        V_TotalWidth = Val(V_FixLine)
                        V_ColCnt = 0
                        If V_RowCol = "" Then
                            V_RowCol = V_RYStFix
                        Else
                            V_RowCol = V_RowCol & "," & V_RYStFix
                        End If
                    End If
                End If
                V_C20 = "RED"
            Else
                ' Columns left out of the printed set but magenta on row 1 are printed later as an
                ' extra indented line under each data row, and only while V_ColFix is non-zero.
                If P_Tgt.CellBackColor = Color.Magenta Then 'for Money Receipt printing for Monthly Collection of Painters
                    V_C20 = "MAGENTA"
                Else
                    V_C20 = "DEFAULT"
                End If
            End If
            If V_Col20 = "" Then
                V_Col20 = V_C20
            Else
                V_Col20 = V_Col20 & "," & V_C20
            End If
            V_ColCnt = V_ColCnt + 1
        Next
        ' After the loop V_ColNo is one past V_ColEnd, so the last open group is closed at
        ' V_ColEnd.
        V_RXStFix = V_ColNo - 1
        V_RYStFix = Val(V_RYEndFix) & "-" & Val(V_RXStFix)
        V_TotalWidth = 0
        V_ColCnt = 0
        If V_RowCol = "" Then
            V_RowCol = V_RYStFix
        Else
            V_RowCol = V_RowCol & "," & V_RYStFix
        End If
        '''''''''''''''''''Check If Page No Printing Or Not'''

        V_HeadLineCnt = 0
        ' V_HeadLineCnt counts the lines placed above the body of each page, and V_PageNo counts
        ' the page-number line below it; both are subtracted from the page length further down.
        V_PageNo = 0
        If Val(P_PageNo) > 0 And Val(v_PageNoStartFrom) > 0 Then
            V_HeadLineCnt = Val(V_HeadLineCnt) + 1
        End If
        ' Left header: each non-blank line of P_CHeaderText, split on carriage returns, is centred
        ' and appended to V_PrtT20, followed by a dashed rule. Every appended line adds one to
        ' V_HeadLineCnt.
        If V_Header = 1 Then
            If Val(P_CHeader) > 0 Then
                tbl = Split(P_CHeaderText, vbCr)
                For cntr = LBound(tbl) To UBound(tbl)
                    ' In the custom-header branch every space is removed from the line, not only
                    ' the outer ones, before centring in V_HeaderSize. For example, a HeaderSize
                    ' of 40 and a 10-character line give Fix(30 / 2) = 15 leading spaces.
                    tbl2 = Replace(tbl(cntr), " ", "")
                    If Len(tbl2) > 0 Then
                        tbl(cntr) = tbl2
                        LeftC = 0
                        RightC = 0
                        LeftC = Val(V_HeaderSize) - Val(Len(Trim(tbl(cntr))))
                        RightC = Val(LeftC) / 2
                        RightC = Fix(Val(RightC))
                        If V_PrtT20 = "" Then
                            V_PrtT20 = Space(Val(RightC)) & tbl(cntr)
                        Else
                            V_PrtT20 = V_PrtT20 & "|P|M|S|" & Space(Val(RightC)) & tbl(cntr)
                        End If
                        V_HeadLineCnt = Val(V_HeadLineCnt) + 1
                    End If
                Next
                If V_PrtT20 = "" Then
                    V_PrtT20 = New String("-"c, Val(V_HeaderSize))
                Else
                    V_PrtT20 = V_PrtT20 & "|P|M|S|" & New String("-"c, Val(V_HeaderSize))
                End If
                V_HeadLineCnt = Val(V_HeadLineCnt) + 1
            End If
        Else
            If Val(P_CHeader) > 0 Then
                tbl = Split(P_CHeaderText, vbCr)
                For cntr = LBound(tbl) To UBound(tbl)
                    If LTrim(RTrim(LTrim((RTrim(tbl(cntr)))))) <> "" Then
                        tbl(cntr) = LTrim(RTrim(tbl(cntr)))
                        LeftC = 0
                        RightC = 0
                        ' The line is centred in the paper width, with the odd space going to the
                        ' right. For example, width 80 and a 13-character line give Fix(67 / 2) =
                        ' 33 leading spaces.
                        LeftC = Val(V_PaperWidth) - Val(Len(Trim(tbl(cntr))))
                        RightC = Val(LeftC) / 2
                        RightC = Fix(Val(RightC))
                        If V_PrtT20 = "" Then
                            V_PrtT20 = Space(Val(RightC)) & tbl(cntr)
                        Else
                            V_PrtT20 = V_PrtT20 & "|P|M|S|" & Space(Val(RightC)) & tbl(cntr)
                        End If
                        V_HeadLineCnt = Val(V_HeadLineCnt) + 1
                    End If
                Next
                If V_PrtT20 = "" Then
                    V_PrtT20 = New String("-"c, Val(V_PaperWidth))
                Else
                    V_PrtT20 = V_PrtT20 & "|P|M|S|" & New String("-"c, Val(V_PaperWidth))
                End If
                V_HeadLineCnt = Val(V_HeadLineCnt) + 1
            End If
        End If
        ' Putting Right Header
        If V_Header = 1 Then
            If Val(P_RHeader) > 0 Then
                ' A custom right header longer than V_HeaderSize is cut into two chunks of that
                ' size without centring, and text beyond twice that size is dropped.
                If Len(P_RHeaderText) > Val(V_HeaderSize) Then
                    V_RHead = Mid(P_RHeaderText, 1, Val(V_HeaderSize))
                    V_PrtT20 = V_PrtT20 & "|P|M|S|" & V_RHead
                    V_RHead1 = Mid(P_RHeaderText, Val(V_HeaderSize) + 1, Val(V_HeaderSize))
                    V_PrtT20 = V_PrtT20 & "|P|M|S|" & V_RHead1
                    V_HeadLineCnt = Val(V_HeadLineCnt) + 2
                Else
                    V_PrtT20 = V_PrtT20 & "|P|M|S|" & P_RHeaderText
                    V_HeadLineCnt = Val(V_HeadLineCnt) + 1
                End If
            End If
        Else
            If Val(P_RHeader) > 0 Then
                ' A long right header is split into two centred lines at the last space within its
                ' first 80 characters. The scan starts at the full text length, where Mid returns
                ' an empty string, and walks back. If those 80 characters hold no space, both
                ' lines end up as the bare "|~|" prefix.
                If Len(P_RHeaderText) > Val(V_PaperWidth) Then
                    V_RHead = Strings.Left(P_RHeaderText, 80)
                    V_LenHead = Len(V_RHead)
                    V_LenHead = Len(P_RHeaderText)
                    For V_Arcnt = V_LenHead To 1 Step -1
                        V_Achar = Mid(V_RHead, V_Arcnt, 1)
                        If V_Achar = " " Then
                            V_RHLine1 = Strings.Left(P_RHeaderText, V_Arcnt)
                            V_RHLine1 = LTrim(RTrim(V_RHLine1))
                            V_LeftC = 0
                            V_RightC = 0
                            V_SpaceChar = 0
                            V_LeftC = Val(V_PaperWidth) - Val(Len(V_RHLine1))
                            V_RightC = Val(V_LeftC) / 2
                            V_RightC = Fix(Val(V_RightC))
                            V_SpaceChar = Val(V_LeftC) - Val(V_RightC)
                            V_RHLine1 = Space(Val(V_RightC)) & V_RHLine1
                            'First Line of Right Header

                            V_RHLine2 = Strings.Right(P_RHeaderText, V_LenHead - V_Arcnt)
                            V_RHLine2 = LTrim(RTrim(V_RHLine2))
                            V_LeftC = 0
                            V_RightC = 0
                            V_SpaceChar = 0
                            V_LeftC = Val(V_PaperWidth) - Val(Len(V_RHLine2))
                            V_RightC = Val(V_LeftC) / 2
                            V_RightC = Fix(Val(V_RightC))
                            V_SpaceChar = Val(V_LeftC) - Val(V_RightC)
                            V_RHLine2 = Space(Val(V_RightC)) & V_RHLine2
                            'Second Line of Right Header
                            Exit For
                        End If
                    Next
                    ' Both right-header lines carry the "|~|" prefix, as does the short form
                    ' below. The trimming that follows keeps the centring spaces because the
                    ' prefix comes before them.
                    V_RHLine1 = "|~|" & V_RHLine1
                    V_RHLine2 = "|~|" & V_RHLine2

                    V_RHeadLines = LTrim(RTrim(V_RHLine1)) & "|P|M|S|" & LTrim(RTrim(V_RHLine2))
                    V_HeadLineCnt = Val(V_HeadLineCnt) + 2
                Else
                    V_LeftC = 0
                    V_RightC = 0
                    V_SpaceChar = 0
                    V_LeftC = Val(V_PaperWidth) - Val(Len(P_RHeaderText))
                    V_RightC = Val(V_LeftC) / 2
                    V_RightC = Fix(Val(V_RightC))
                    V_SpaceChar = Val(V_LeftC) - Val(V_RightC)
                    P_RHeaderText = Space(Val(V_RightC)) & P_RHeaderText
                    P_RHeaderText = "|~|" & P_RHeaderText
                    V_RHeadLines = P_RHeaderText
                    V_HeadLineCnt = Val(V_HeadLineCnt) + 1
                End If
                If V_PrtT20 = "" Then
                    V_PrtT20 = V_RHeadLines
                Else
                    V_PrtT20 = V_PrtT20 & "|P|M|S|" & V_RHeadLines
                End If
            End If
        End If
        ' A ten-space blank line always closes the header block, so V_PrtT20 is never empty past
        ' this point and is prepended to every page.
        If V_PrtT20 = "" Then
            V_PrtT20 = Space(10)
        Else
            V_PrtT20 = V_PrtT20 & "|P|M|S|" & Space(10)
        End If
        V_HeadLineCnt = Val(V_HeadLineCnt) + 1
        'For Cyan Color Purpose
        V_ColorCyan = 0
        ' The first row from 1 whose column-0 text is cyan ends a multi-row heading: grid rows 0
        ' to that row print as heading lines, and that row number is added to the header line
        ' count.
        For CyanChk = 1 To P_Tgt.Rows - 1
            P_Tgt.Row = CyanChk
            P_Tgt.Col = 0
            If P_Tgt.CellForeColor = Color.Cyan Then
                V_ColorCyan = CyanChk
                Exit For
            End If
        Next
        If V_ColorCyan > 0 Then
            V_HeadLineCnt = Val(V_HeadLineCnt) + V_ColorCyan
        End If
        'End Cyan

        If Val(P_PageNo) > 0 Then
            V_PageNo = Val(V_PageNo) + 1
        End If
        ' Body lines per page are the page length minus the header lines, the page-number line and
        ' four more; for example 72 - 6 - 1 - 4 = 61. The first page that prints a page number
        ' lowers this by one more, for the "Contd..." line that then heads each later page.
        V_PageLimit = Val(P_PageLength) - Val(V_HeadLineCnt) - Val(V_PageNo) - 4
        V_LineSpace = 0
        ' Pre-builds P_LineSpacing blank lines, used after each row when vertical lines are off.
        Do Until V_LineSpace >= Val(P_LineSpacing)
            If V_LineSpacing <> "" Then
                V_LineSpacing = V_LineSpacing & "|P|M|S|" & Space(10)
            Else
                V_LineSpacing = Space(10)
            End If
            V_LineSpace = V_LineSpace + 1
        Loop
        V_AllRow = Split(V_RowCol, ",")
        V_TotalPage = 0
        V_ContFlag = 0
        V_ToPageCheck = P_ToPage
        V_TextRed = Split(V_Col20, ",")
        ' Each column group produces its own run of pages. V_TotalPage is set to 1 only for the
        ' first group and keeps counting, so page numbers continue from one group to the next.
        For V_RowNo = LBound(V_AllRow) To UBound(V_AllRow) ' for page again start to printout
            V_TextCol = Split(V_AllRow(V_RowNo), "-")
            V_ColStart = Val(V_TextCol(0))
            V_ColEnd = Val(V_TextCol(1))
            V_Sw = 0 : V_PrintText = "" : V_HeadText = "" : v_Print2 = ""
            If V_RowNo = LBound(V_AllRow) Then V_TotalPage = Val(V_TotalPage) + 1
            V_DLine = "" : v_Print20 = ""
            '////////////////////////////// New Print Code here Dated 14-07-2008 /////////////////////////////////////////
            If Val(V_ToPageCheck) = 0 Then
                P_ToPage = Val(V_TotalPage) + 1
            End If

            V_ColorCyan = 0
            'For Cyan Color Purpose
            For CyanChk = 1 To P_Tgt.Rows - 1
                P_Tgt.Row = CyanChk
                P_Tgt.Col = 0
                If P_Tgt.CellForeColor = Color.Cyan Then
                    V_ColorCyan = CyanChk
                    Exit For
                End If
            Next

            ' Builds one heading line per grid row, from 0 through V_ColorCyan, out of this
            ' group's printing columns. Cells are padded and cut exactly like data cells, and the
            ' dashed rule V_DLine is then appended as the last heading line.
            For C1 = 0 To V_ColorCyan
                V_DLine = ""
                v_Print2 = ""
                For V_Clmn = V_ColStart To V_ColEnd
                    P_Tgt.Row = 1
                    P_Tgt.Col = V_Clmn
                    ' Because the index is offset by V_SelColStart, the tag lookup matches the
                    ' order in which tags were stored; with V_ColFix 5 or 6 only the columns
                    ' tagged "RED" appear.
                    If V_ColFix = 0 Or V_TextRed(V_Clmn - V_SelColStart) = "RED" Then 'working for all without condition to solve print problem
                        V_ColWidth = P_Tgt.get_ColWidth(V_Clmn)
                        If V_ColWidth <= -1 Then
                            V_ColWidth = 1000
                        End If

                        V_LineLen = V_ColWidth / 135

                        V_LineLen = Int(Val(V_LineLen))
                        V_LineLen = V_LineLen + 1
                        V_Val1 = Val(V_LineLen)
                        V_FistChr = V_Val1

                        V_TdVal = LTrim(RTrim(P_Tgt.get_TextMatrix(C1, V_Clmn)))
                        V_StrLen = Len(V_TdVal)

                        If V_DLine = "" Then
                            V_DLine = New String("-"c, Val(V_Val1))
                        Else
                            V_DLine = V_DLine & New String("-"c, Val(V_Val1))
                        End If
                        ' With vertical lines one character of each column goes to the "|" border,
                        ' keeping the line width unchanged. For example, with 11 characters,
                        ' borders on and a right-aligned "1234.50", the cell is two spaces, the
                        ' text and one space (10 characters), plus "|" for 11.
                        If Val(P_VLine) > 0 Then
                            V_Val1 = V_Val1 - 1
                        End If
                        ' Alignment 7 is padded on the left so the value ends one space before the
                        ' next column; any other alignment is left-justified. A value that does
                        ' not fit is cut to one less than the width and followed by a space.
                        If P_Tgt.get_ColAlignment(V_Clmn) = 7 Then
                            If V_StrLen >= V_Val1 Then
                                v_Print20 = Strings.Left(V_TdVal, V_Val1 - 1) & Space(1)
                            Else
                                v_Print20 = Space(V_Val1 - V_StrLen - 1) & V_TdVal & Space(1)
                            End If
                        Else
                            If V_StrLen >= V_Val1 Then
                                v_Print20 = Strings.Left(V_TdVal, V_Val1 - 1) & Space(1)
                            Else
                                v_Print20 = V_TdVal & Space(V_Val1 - V_StrLen)
                            End If
                        End If

                        ' Yellow cells are wrapped in the two caller strings only when both are
                        ' non-blank; here row 1 is tested, and for data the row itself. The
                        ' wrappers add characters beyond the column width.
                        If LTrim(RTrim(P_YellowTxt1)) <> "" And LTrim(RTrim(P_YellowTxt2)) <> "" Then
                            P_Tgt.Row = 1
                            P_Tgt.Col = V_Clmn
                            If P_Tgt.CellBackColor = Color.Yellow Then
                                v_Print20 = P_YellowTxt1 & v_Print20 & P_YellowTxt2
                            End If
                        End If

                        If Val(P_VLine) > 0 Then
                            v_Print20 = "|" & v_Print20
                        End If
                        ' v_Print2 is a blank row with the same borders, used as the spacing line
                        ' after each data row when vertical lines are on.
                        If Val(P_VLine) > 0 Then
                            If v_Print2 = "" Then
                                v_Print2 = "|" & Space(V_Val1)
                            Else
                                v_Print2 = v_Print2 & "|" & Space(V_Val1)
                            End If
                        End If

                        If V_HeadText = "" Then
                            V_HeadText = v_Print20
                        Else
                            V_HeadText = V_HeadText & v_Print20
                        End If

                    End If
                Next
                V_HeadText = V_HeadText & "|P|M|S|"
            Next
            V_HeadText = V_HeadText & V_DLine

            ' Body rows start after the cyan heading rows. A blue background on the first
            ' non-fixed cell of a row inserts a blank line before that row, and the blank line
            ' counts toward the page like any other line.
            For V_Row = V_RowStart + V_ColorCyan To V_RowEnd
                P_Tgt.Col = P_Tgt.FixedCols
                P_Tgt.Row = V_Row
                V_BlueFlag = 0
                If P_Tgt.CellBackColor = Color.Blue Then
                    If V_PrintText = "" Then
                        V_PrintText = Space(10)
                    Else
                        V_PrintText = V_PrintText & "|P|M|S|" & Space(10)
                    End If
                    V_Sw = V_Sw + 1
                    ' This page break is repeated after every kind of body line. The page is
                    ' assembled as an optional Contd... line, the header block, the headings, the
                    ' body and then the page number, followed by two blank lines. It is kept only
                    ' if its number lies in the requested range, and the line counter restarts at
                    ' zero.
                    If Val(V_Sw) = Val(V_PageLimit) Then
                        V_PrintText = V_HeadText & "|P|M|S|" & V_PrintText
                        '******* Change with Right Header Check**********
                        If V_PrtT20 <> "" Then
                            V_PrintText = V_PrtT20 & "|P|M|S|" & V_PrintText
                        End If
                        If Val(V_ContFlag) > 0 Then
                            ' The text is right-aligned so it ends five characters before the
                            ' paper edge: "Contd..." has 8 characters, so at width 80 it gets 80 -
                            ' 13 = 67 leading spaces.
                            v_rhszLine = "Contd..." : v_rhszLine1 = Len(v_rhszLine) + 5
                            v_rhszLine = Space(Val(V_PaperWidth) - Val(v_rhszLine1)) & v_rhszLine
                            V_PrintText = v_rhszLine & "|P|M|S|" & V_PrintText
                        End If
                        If Val(P_PageNo) > 0 Then
                            ' "Contd..." is added while the page is below P_ToPage. For example,
                            ' "Page 3  Contd..." has 16 characters, so at width 80 it gets 80 - 21
                            ' = 59 leading spaces.
                            v_rhszLine = "Page " & Val(V_TotalPage)
                            If Val(V_TotalPage) < Val(P_ToPage) Then
                                v_rhszLine = v_rhszLine & "  Contd..."
                            End If
                            v_rhszLine1 = Len(v_rhszLine) + 5
                            v_rhszLine = Space(Val(V_PaperWidth) - Val(v_rhszLine1)) & v_rhszLine
                            V_PrintText = V_PrintText & "|P|M|S|" & v_rhszLine
                            ' The first page-number line switches on the Contd... line at the top
                            ' of every later page, and one body line is given up to make room for
                            ' it.
                            If Val(V_ContFlag) = 0 Then
                                V_ContFlag = 5 'Condition to be checked
                                V_PageLimit = Val(V_PageLimit) - 1
                            End If
                        End If
                        V_PrintText = V_PrintText & "|P|M|S|" & Space(10) & "|P|M|S|" & Space(10)
                        If Val(V_TotalPage) >= Val(P_FromPage) And Val(V_TotalPage) <= Val(P_ToPage) Then
                            If V_PagesText = "" Then
                                V_PagesText = V_PrintText
                            Else
                                V_PagesText = V_PagesText & "|P|M|S|" & V_PrintText
                            End If
                        End If
                        V_Sw = 0
                        V_TotalPage = Val(V_TotalPage) + 1
                        V_PrintText = ""
                        If Val(V_ToPageCheck) = 0 Then
                            P_ToPage = Val(V_TotalPage) + 1
                        End If
                    End If
                End If
                '/////////////////////
                v_Print1 = ""
                V_ExtraRedSw = 0
                V_ExtraRedStr = ""
                V_Val2 = 0
                ' Builds one printed line for the row from this group's printing columns,
                ' formatted the same way as the headings.
                For V_Col = V_ColStart To V_ColEnd

                    V_ColWidth = P_Tgt.get_ColWidth(V_Col)
                    If V_ColWidth <= -1 Then
                        V_ColWidth = 1000
                    End If

                    V_LineLen = V_ColWidth / 135

                    V_LineLen = Int(Val(V_LineLen))
                    V_LineLen = V_LineLen + 1
                    If V_ColFix = 0 Or V_TextRed(V_Col - V_SelColStart) = "RED" Then
                        V_TdVal = LTrim(RTrim(P_Tgt.get_TextMatrix(V_Row, V_Col)))
                        V_StrLen = Len(Trim(V_TdVal))
                        If Val(P_VLine) > 0 Then
                            V_LineLen = V_LineLen - 1
                        End If
                        If P_Tgt.get_ColAlignment(V_Col) = 7 Then
                            If V_StrLen >= V_LineLen Then
                                v_Print3 = Strings.Left(V_TdVal, V_LineLen - 1) & Space(1)
                            Else
                                v_Print3 = Space(V_LineLen - V_StrLen - 1) & V_TdVal & Space(1)
                            End If
                        Else
                            If V_StrLen >= V_LineLen Then
                                v_Print3 = Strings.Left(V_TdVal, V_LineLen - 1) & Space(1)
                            Else
                                v_Print3 = V_TdVal & Space(V_LineLen - V_StrLen)
                            End If
                        End If

                        If LTrim(RTrim(P_YellowTxt1)) <> "" And LTrim(RTrim(P_YellowTxt2)) <> "" Then
                            P_Tgt.Row = V_Row
                            P_Tgt.Col = V_Col
                            If P_Tgt.CellBackColor = Color.Yellow Then
                                v_Print3 = P_YellowTxt1 & v_Print3 & P_YellowTxt2
                            End If
                        End If

                        If Val(P_VLine) > 0 Then
                            v_Print3 = "|" & v_Print3
                        End If
                        If v_Print1 = "" Then
                            v_Print1 = v_Print3
                        Else
                            v_Print1 = v_Print1 & v_Print3
                        End If
                        If Val(P_Hline) > 0 Then
                            V_Val2 = V_LineLen + 1
                        Else
                            V_Val2 = V_LineLen
                        End If
                    Else
                        ' A magenta column goes on its own extra line, indented by V_FistChr + 1,
                        ' where V_FistChr is the width of the last heading column. It keeps up to
                        ' its own width in characters, or that width less V_FistChr + 2 when the
                        ' paper width minus V_FistChr, plus 2, does not exceed it.
                        If V_TextRed(V_Col - V_SelColStart) = "MAGENTA" Then
                            If V_ColFix > 0 Then
                                P_Tgt.Col = V_Col
                                V_Val11 = V_Val2
                                V_TdVal = LTrim(RTrim(P_Tgt.get_TextMatrix(V_Row, V_Col)))

                                V_StrLen = Len(Trim(V_TdVal))
                                If Val(P_VLine) > 0 Then
                                    V_Val11 = V_Val11 - 1
                                End If
                                If ((V_PaperWidth - V_FistChr) + 2) > V_LineLen Then
                                    v_Print3 = Space(V_FistChr + 1) & Strings.Left(V_TdVal, V_LineLen) & Space(1)
                                Else
                                    v_Print3 = Space(V_FistChr + 1) & Strings.Left(V_TdVal, V_LineLen - V_FistChr - 2) & Space(1)
                                End If
                                If Val(P_VLine) > 0 Then
                                    v_Print3 = "|" & v_Print3
                                End If
                                V_ExtraRedStr = v_Print3 : V_ExtraRedSw = 5
                            End If
                        End If
                    End If
                    ' CellBackColor reads the grid's current cell, which this loop moves only in
                    ' the yellow and magenta branches. A red result pads the extra line with the
                    ' column's width in spaces.
                    If V_ColFix > 0 And P_Tgt.CellBackColor = Color.Red Then
                        If V_ExtraRedStr = "" Then
                            V_ExtraRedStr = Space(V_LineLen)
                        Else
                            V_ExtraRedStr = V_ExtraRedStr & Space(V_LineLen)
                        End If
                    End If
                Next
                ' A page that fills on the row line is closed at once. The extra magenta line may
                ' then start the next page, but the rule and spacing below need V_Sw above zero,
                ' so they are never written at the top of a fresh page.
                If V_PrintText = "" Then
                    V_PrintText = v_Print1
                Else
                    V_PrintText = V_PrintText & "|P|M|S|" & v_Print1
                End If
                V_Sw = V_Sw + 1

                If Val(V_Sw) = Val(V_PageLimit) Then
                    V_PrintText = V_HeadText & "|P|M|S|" & V_PrintText
                    '******* Change with Right Header Check**********
                    If V_PrtT20 <> "" Then
                        V_PrintText = V_PrtT20 & "|P|M|S|" & V_PrintText
                    End If
                    If Val(V_ContFlag) > 0 Then
                        v_rhszLine = "Contd..." : v_rhszLine1 = Len(v_rhszLine) + 5
                        v_rhszLine = Space(Val(V_PaperWidth) - Val(v_rhszLine1)) & v_rhszLine
                        V_PrintText = v_rhszLine & "|P|M|S|" & V_PrintText
                    End If
                    If Val(P_PageNo) > 0 Then
                        v_rhszLine = "Page " & Val(V_TotalPage)
                        If Val(V_TotalPage) < Val(P_ToPage) Then
                            v_rhszLine = v_rhszLine & "  Contd..."
                        End If
                        v_rhszLine1 = Len(v_rhszLine) + 5
                        v_rhszLine = Space(Val(V_PaperWidth) - Val(v_rhszLine1)) & v_rhszLine
                        V_PrintText = V_PrintText & "|P|M|S|" & v_rhszLine
                        If Val(V_ContFlag) = 0 Then
                            V_ContFlag = 5
                            V_PageLimit = Val(V_PageLimit) - 1
                        End If
                    End If
                    V_PrintText = V_PrintText & "|P|M|S|" & Space(10) & "|P|M|S|" & Space(10)
                    If Val(V_TotalPage) >= Val(P_FromPage) And Val(V_TotalPage) <= Val(P_ToPage) Then
                        If V_PagesText = "" Then
                            V_PagesText = V_PrintText
                        Else
                            V_PagesText = V_PagesText & "|P|M|S|" & V_PrintText
                        End If
                    End If
                    V_PrintText = ""
                    V_Sw = 0
                    V_TotalPage = Val(V_TotalPage) + 1
                    If Val(V_ToPageCheck) = 0 Then
                        P_ToPage = Val(V_TotalPage) + 1
                    End If
                End If

                '//////////////////////////////////////////////////////////////
                If Val(V_ExtraRedSw) > 0 And V_ColFix > 0 Then
                    If V_PrintText = "" Then
                        V_PrintText = V_ExtraRedStr
                    Else
                        V_PrintText = V_PrintText & "|P|M|S|" & V_ExtraRedStr
                    End If
                    V_Sw = V_Sw + 1
                    If Val(V_Sw) = Val(V_PageLimit) Then
                        V_PrintText = V_HeadText & "|P|M|S|" & V_PrintText
                        '******* Change with Right Header Check**********
                        If V_PrtT20 <> "" Then
                            V_PrintText = V_PrtT20 & "|P|M|S|" & V_PrintText
                        End If
                        If Val(V_ContFlag) > 0 Then
                            v_rhszLine = "Contd..." : v_rhszLine1 = Len(v_rhszLine) + 5
                            v_rhszLine = Space(Val(V_PaperWidth) - Val(v_rhszLine1)) & v_rhszLine
                            V_PrintText = v_rhszLine & "|P|M|S|" & V_PrintText
                        End If
                        If Val(P_PageNo) > 0 Then
                            v_rhszLine = "Page " & Val(V_TotalPage)
                            If Val(V_TotalPage) < Val(P_ToPage) Then
                                v_rhszLine = v_rhszLine & "  Contd..."
                            End If
                            v_rhszLine1 = Len(v_rhszLine) + 5
                            v_rhszLine = Space(Val(V_PaperWidth) - Val(v_rhszLine1)) & v_rhszLine
                            V_PrintText = V_PrintText & "|P|M|S|" & v_rhszLine
                            If Val(V_ContFlag) = 0 Then
                                V_ContFlag = 5
                                V_PageLimit = Val(V_PageLimit) - 1
                            End If
                        End If
                        V_PrintText = V_PrintText & "|P|M|S|" & Space(10) & "|P|M|S|" & Space(10)
                        If Val(V_TotalPage) >= Val(P_FromPage) And Val(V_TotalPage) <= Val(P_ToPage) Then
                            If V_PagesText = "" Then
                                V_PagesText = V_PrintText
                            Else
                                V_PagesText = V_PagesText & "|P|M|S|" & V_PrintText
                            End If
                        End If
                        V_PrintText = ""
                        V_Sw = 0
                        V_TotalPage = Val(V_TotalPage) + 1
                        If Val(V_ToPageCheck) = 0 Then
                            P_ToPage = Val(V_TotalPage) + 1
                        End If
                    End If
                End If
                '////////////////////////////////////////////////////////////
                If Val(P_Hline) > 0 And Val(V_Sw) > 0 Then
                    If V_PrintText = "" Then
                        V_PrintText = V_DLine
                    Else
                        V_PrintText = V_PrintText & "|P|M|S|" & V_DLine
                    End If
                    V_Sw = V_Sw + 1
                    If Val(V_Sw) = Val(V_PageLimit) Then
                        V_PrintText = V_HeadText & "|P|M|S|" & V_PrintText
                        '******* Change with Right Header Check**********
                        If V_PrtT20 <> "" Then
                            V_PrintText = V_PrtT20 & "|P|M|S|" & V_PrintText
                        End If
                        If Val(V_ContFlag) > 0 Then
                            v_rhszLine = "Contd..." : v_rhszLine1 = Len(v_rhszLine) + 5
                            v_rhszLine = Space(Val(V_PaperWidth) - Val(v_rhszLine1)) & v_rhszLine
                            V_PrintText = v_rhszLine & "|P|M|S|" & V_PrintText
                        End If
                        If Val(P_PageNo) > 0 Then
                            v_rhszLine = "Page " & Val(V_TotalPage)
                            If Val(V_TotalPage) < Val(P_ToPage) Then
                                v_rhszLine = v_rhszLine & "  Contd..."
                            End If
                            v_rhszLine1 = Len(v_rhszLine) + 5
                            v_rhszLine = Space(Val(V_PaperWidth) - Val(v_rhszLine1)) & v_rhszLine
                            V_PrintText = V_PrintText & "|P|M|S|" & v_rhszLine
                            If Val(V_ContFlag) = 0 Then
                                V_ContFlag = 5
                                V_PageLimit = Val(V_PageLimit) - 1
                            End If
                        End If
                        V_PrintText = V_PrintText & "|P|M|S|" & Space(10) & "|P|M|S|" & Space(10)
                        If Val(V_TotalPage) >= Val(P_FromPage) And Val(V_TotalPage) <= Val(P_ToPage) Then
                            If V_PagesText = "" Then
                                V_PagesText = V_PrintText
                            Else
                                V_PagesText = V_PagesText & "|P|M|S|" & V_PrintText
                            End If
                        End If
                        V_PrintText = ""
                        V_Sw = 0
                        V_TotalPage = Val(V_TotalPage) + 1
                        If Val(V_ToPageCheck) = 0 Then
                            P_ToPage = Val(V_TotalPage) + 1
                        End If
                    End If
                End If
                '////////////////////////////////////////

                If Val(P_LineSpacing) > 0 And Val(V_Sw) > 0 Then
                    If Val(P_VLine) > 0 Then
                        V_LineSpacing = ""
                        V_LVal = 0
                        Do While Not V_LVal >= Val(P_LineSpacing)
                            If V_LineSpacing = "" Then
                                V_LineSpacing = v_Print2
                            Else
                                V_LineSpacing = V_LineSpacing & "|P|M|S|" & v_Print2
                            End If
                            V_LVal = V_LVal + 1
                        Loop
                        If V_LineSpacing <> "" Then
                            V_PrintText = V_PrintText & "|P|M|S|" & V_LineSpacing
                        End If
                    Else
                        If V_LineSpacing <> "" Then
                            V_PrintText = V_PrintText & "|P|M|S|" & V_LineSpacing
                        End If
                    End If
                    V_Sw = V_Sw + Val(P_LineSpacing)
                    If Val(V_Sw) >= Val(V_PageLimit) Then
                        V_PrintText = V_HeadText & "|P|M|S|" & V_PrintText
                        '******* Change with Right Header Check**********
                        If V_PrtT20 <> "" Then
                            V_PrintText = V_PrtT20 & "|P|M|S|" & V_PrintText
                        End If
                        If Val(V_ContFlag) > 0 Then
                            v_rhszLine = "Contd..." : v_rhszLine1 = Len(v_rhszLine) + 5
                            v_rhszLine = Space(Val(V_PaperWidth) - Val(v_rhszLine1)) & v_rhszLine
                            V_PrintText = v_rhszLine & "|P|M|S|" & V_PrintText
                        End If
                        If Val(P_PageNo) > 0 Then
                            v_rhszLine = "Page " & Val(V_TotalPage)
                            If Val(V_TotalPage) < Val(P_ToPage) Then
                                v_rhszLine = v_rhszLine & "  Contd..."
                            End If
                            v_rhszLine1 = Len(v_rhszLine) + 5
                            v_rhszLine = Space(Val(V_PaperWidth) - Val(v_rhszLine1)) & v_rhszLine
                            V_PrintText = V_PrintText & "|P|M|S|" & v_rhszLine
                            If Val(V_ContFlag) = 0 Then
                                V_ContFlag = 5
                                V_PageLimit = Val(V_PageLimit) - 1
                            End If
                        End If
                        V_PrintText = V_PrintText & "|P|M|S|" & Space(10) & "|P|M|S|" & Space(10)
                        If Val(V_TotalPage) >= Val(P_FromPage) And Val(V_TotalPage) <= Val(P_ToPage) Then
                            If V_PagesText = "" Then
                                V_PagesText = V_PrintText
                            Else
                                V_PagesText = V_PagesText & "|P|M|S|" & V_PrintText
                            End If
                        End If
                        V_PrintText = ""
                        V_Sw = 0
                        V_TotalPage = Val(V_TotalPage) + 1
                        If Val(V_ToPageCheck) = 0 Then
                            P_ToPage = Val(V_TotalPage) + 1
                        End If
                    End If

                End If
            Next

            ' Leftover rows form the group's last page. A closing dashed rule is added, the page
            ' is assembled as above, and "Contd..." after the page number is dropped on the last
            ' group.
            If Val(V_Sw) > 0 Then

                If V_Header = 1 Then
                    V_PrintText = V_PrintText & "|P|M|S|" & New String("-"c, Val(V_HeaderSize))
                Else
                    V_PrintText = V_PrintText & "|P|M|S|" & New String("-"c, Val(V_PaperWidth))
                End If

                V_PrintText = V_HeadText & "|P|M|S|" & V_PrintText
                If V_PrtT20 <> "" Then
                    V_PrintText = V_PrtT20 & "|P|M|S|" & V_PrintText
                End If
                If Val(V_ContFlag) > 0 Then
                    v_rhszLine = "Contd..." : v_rhszLine1 = Len(v_rhszLine) + 5
                    v_rhszLine = Space(Val(V_PaperWidth) - Val(v_rhszLine1)) & v_rhszLine
                    V_PrintText = v_rhszLine & "|P|M|S|" & V_PrintText
                End If
                If Val(P_PageNo) > 0 Then
                    v_rhszLine = "Page " & Val(V_TotalPage)
                    If Val(V_TotalPage) < Val(P_ToPage) Then
                        If V_RowNo = UBound(V_AllRow) Then '09-10-05
                            v_rhszLine = v_rhszLine
                        Else
                            v_rhszLine = v_rhszLine & "  Contd..."
                        End If
                    Else
                        v_rhszLine = v_rhszLine
                    End If
                    v_rhszLine1 = Len(v_rhszLine) + 5
                    v_rhszLine = Space(Val(V_PaperWidth) - Val(v_rhszLine1)) & v_rhszLine
                    V_PrintText = V_PrintText & "|P|M|S|" & v_rhszLine
                    If Val(V_ContFlag) = 0 Then
                        V_ContFlag = 5
                        V_PageLimit = Val(V_PageLimit) - 1 ':to introduce printing all lines in perticular page with out any mismatch
                    End If
                End If
                ' Every group but the last is padded with blank lines up to the page limit, so all
                ' its pages have the same body length. For example, a limit of 61 with 40 lines
                ' used adds 21 blank lines.
                If V_RowNo < UBound(V_AllRow) Then '09-10-05
                    If Val(V_PageLimit) > Val(V_Sw) Then
                        V_Val3 = Val(V_PageLimit) - Val(V_Sw)
                        V_BlankLine = 0
                        Do Until V_BlankLine >= Val(V_Val3)
                            V_PrintText = V_PrintText & "|P|M|S|" & Space(10)
                            V_BlankLine = V_BlankLine + 1
                        Loop
                    End If

                End If
                ' The last page of a group gets one trailing blank line instead of two, then the
                ' same range test. If the rows filled the previous page exactly, V_Sw is 0 and no
                ' extra page is made.
                V_PrintText = V_PrintText & "|P|M|S|" & Space(10)
                If Val(V_TotalPage) >= Val(P_FromPage) And Val(V_TotalPage) <= Val(P_ToPage) Then
                    If V_PagesText = "" Then
                        V_PagesText = V_PrintText
                    Else
                        V_PagesText = V_PagesText & "|P|M|S|" & V_PrintText
                    End If
                End If
                V_PrintText = ""
                V_Sw = 0
                V_TotalPage = Val(V_TotalPage) + 1
            End If
        Next

        ' Pages are joined by the same "|P|M|S|" token that separates their lines.
        SK_PrintTextPages = V_PagesText
    End Function
#End Region


End Class
