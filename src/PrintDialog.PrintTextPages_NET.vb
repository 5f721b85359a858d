' Turns the rows and columns of a DataGridView into paged plain text for a raw text printer,
' returning all pages as one string whose lines are joined by the "|P|M|S|" separator. Cell back
' colors steer the layout: red row-0 cells mark columns that count toward line width, magenta
' columns can feed an extra line, yellow cells are wrapped in two caller strings, a cyan column-0
' cell ends the heading rows and a blue one adds a blank line above its row. The line width comes
' from paper size and print mode, and optional header settings come from the database. The columns
' are split into sets that each fit one line, and a page-top block is built. Each set's data rows
' are then walked, flushing a page whenever its body line count reaches the computed page length.
' Page numbers run on across sets, and only pages from P_FromPage to P_ToPage go into the result.
Imports System.Data.OleDb

Partial Friend Class PrintDialog
	Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The result builds up in the function name itself, which is Nothing until the first page is
    ''' added; late-bound comparison treats Nothing as equal to "", so the first page is stored
    ''' without a leading separator. P_FromPage, P_ToPage and P_RHeaderText are reassigned inside
    ''' the body, which only changes this call's ByVal copies.
    ''' </summary>
    Function SK_PrintTextPages_NET(ByVal P_Tgt As DataGridView, ByVal P_NormalCon As Integer, ByVal P_AllColSel As Integer, ByVal P_CHeader As Integer, ByVal P_RHeader As Integer, ByVal P_PageNo As Integer, ByVal P_CHeaderText As Object, ByVal P_RHeaderText As Object, ByVal P_PageLength As Integer, ByVal P_LineSpacing As Integer, ByVal P_VLine As Integer, ByVal P_Hline As Integer, ByVal P_Papersize As Integer, ByVal P_Collate As Integer, Optional ByVal P_FromPage As Long = 0, Optional ByVal P_ToPage As Long = 0, Optional ByVal P_YellowTxt1 As String = "", Optional ByVal P_YellowTxt2 As String = "", Optional ByVal P_CURROW As Long = 1, Optional ByVal P_Rowsel As Long = 1, Optional ByVal frm As Object = Nothing) As Object
        '========================================================================================================================================================
        'THIS FUNCTION TAKES THE INPUT DATA AS DATA-GRID-VIEW AND RETURN A RETURNSTRING TEXT AFTER RELEVENT FORMATING TO BE PRINTED ON A RAW PRINT DRIVER
        '========================================================================================================================================================
        On Error Resume Next
        ' Under On Error Resume Next a failing statement is skipped and the next one runs, so the
        ' build carries on with whatever values the variables already held. Most working values
        ' are late-bound Objects that start as Nothing and pass the = "" tests used to pick the
        ' first item of each list.
        Dim SK_ColStrWdth As Object
        Dim SK_CustHdng, CustomHdSize, SK_DistrPrintID As Object
        Dim SK_Row1, SK_Row2, SK_Col1, SK_Col2, SK_CustCol, SK_ColStrLen As Object
        Dim SK_ColLen, SK_CalColwd, SK_Colstrl, SK_Colend, SK_Col_No, SK_Colstart, SK_ColCnt, SK_TotCol_NO, SK_CalColorPos, SK_CalColor As Object
        Dim SK_CurLine, SK_LineCnt, SK_K As Object
        Dim SK_CustomHeader, SK_NoSpaceTxt, SK_TmpSpaces, SK_InitSpace, SK_HdrString As Object
        Dim SK_RightHeaderString, SK_RightHeaderString1, SK_RightHeaderLeft, SK_ArrayCol, SK_Hdrstring1, SK_Spaces, SK_StrSpace, SK_Spaces2, SK_lenoftxt, SK_ReturnStr1 As Object
        Dim SK_CyanRow, SK_i, SK_PageLen, SK_BlankStr As Object
        Dim SK_TabArray, SK_PageNo, SK_ContdSet, SK_ToPageSet, SK_ColHeadVal, SK_ColStr As Object
        Dim SK_CalRow, SK_ColHead2, SK_Colhead3, SK_Linestr, SK_UnderLine, SK_Colhead4, SK_Row As Object
        Dim SK_CalColVal, SK_CalColVal1, SK_ColTxt, SK_CalCol, SK_Contd, SK_CntdLen As Object
        Dim SK_ColHead1, SK_ExTotCol, SK_SelRedStr, SK_Hlinestr, SK_FVal, SK_Colhead5, SK_NoOfCol_Wdth, SK_Chk, SK_TotRows As Object
        Dim SK_Col, i, SK_CalColWidth As Integer
        Dim DtPrintDetails As New DataTable
        Dim BaseCmd As OleDbDataAdapter
        Dim CmpCon As New OleDbConnection
        Dim SelectCmd As String = String.Empty

        ' A zero start page means printing from page 1; every page is later compared against this
        ' lower bound before it is added.
        If P_FromPage = 0 Then P_FromPage = 1
        ' SK_ColStrWdth is the line width in characters: 120 or 190 in condensed mode, 80 or 132
        ' otherwise, split on P_Papersize at 80. Centering, right-aligned page labels, dashed
        ' rules and column-set breaks are all measured against it.
        If Val(P_NormalCon) > 0 Then 'Condensed Print
            If P_Papersize <= 80 Then SK_ColStrWdth = 120
            If P_Papersize > 80 Then SK_ColStrWdth = 190
        Else
            If P_Papersize <= 80 Then SK_ColStrWdth = 80
            If P_Papersize > 80 Then SK_ColStrWdth = 132
        End If
        '---------------------- CUSTOM HEADER ------------------
        CmpCon.ConnectionString = asModSaleInvoicePrint.ConnectionString
        ' The connection serves only the two header-setting reads and is closed right after them.
        CmpCon.Open()
        SelectCmd = String.Empty

        SelectCmd = "select * from parameter"
        BaseCmd = New OleDbDataAdapter(SelectCmd, CmpCon)
        BaseCmd.Fill(DtPrintDetails)
        ' The combo box text picks the distributionparameter record. Appending "" when binding it
        ' makes sure a string is bound even when the selection is empty.
        SK_DistrPrintID = Combo1.Text
        SK_CustHdng = 0 'CustomHeader
        CustomHdSize = 0
        ' Only row 0 of the parameter table is read. When its CustomHeadReport flag is set,
        ' SK_CustHdng becomes 1, and the header lines, the right header and the closing rule use
        ' HeaderSize as their width instead of SK_ColStrWdth.
        If DtPrintDetails.Rows(0).Item("CustomHeadReport") = True Then 'That Check Box Is Set Then Goahead
            Dim dtDistPara As New DataTable
            Dim daDistPara As New OleDbDataAdapter
            SelectCmd = "select * from distributionparameter where recordname=?"
            daDistPara = New OleDbDataAdapter(SelectCmd, CmpCon)
            daDistPara.SelectCommand.Parameters.AddWithValue("recordname", SK_DistrPrintID & "")
            daDistPara.Fill(dtDistPara)
            SK_CustHdng = 1
            CustomHdSize = dtDistPara.Rows(0).Item("HeaderSize") ' TAKE IT SEPERATELY THE HEADER SIZE
        End If
        CmpCon.Close()
        '=====================================================================================================
        'THE IF LOOP IS BECAUSE IF USER HAS PUT TO PRINT ONLY SELECTED ROWS, THEN ROWS FROM SELECTED HEADER ROWS HAS TO BE TAKEN AND THEN ROWS FROM ROWSSEL TILL THE END
        'ELSE IF THE FULL VIEW OF GRID IS TO BE PRINTED, THEN ROWS START FROM 0 HEADER IS FOR NON-ZERO ROWS AND I.E. DONE IN THE ELSE PART

        If Val(P_AllColSel) = 2 Then
            ' In selection mode P_CURROW and P_Rowsel bound the rows; equal values mean no row
            ' range was chosen, so rows 1 to the last are used instead.
            SK_Row1 = P_CURROW
            SK_Row2 = P_Rowsel
            SK_Col1 = P_Tgt.CurrentCell.ColumnIndex
            ' The columns are taken as a contiguous run starting at the current cell's column. For
            ' example, current column 3 with 4 selected columns gives columns 3 to 6.
            SK_Col2 = SK_Col1 + P_Tgt.SelectedColumns.Count - 1
            SK_CustCol = 0
            If Val(SK_Row1) = Val(SK_Row2) Then
                SK_Row1 = 1
                SK_Row2 = P_Tgt.Rows.Count - 1
            End If
            ' SK_Col1 is the current cell's column and SK_Col2 the last selected column. When one
            ' column or none is selected, all columns are used.
            If Val(SK_Col2) <= Val(SK_Col1) Then
                SK_Col1 = 0
                SK_Col2 = P_Tgt.Columns.Count - 1
            End If
        Else '---THIS PART GOES IF VIEW IS NORNAR EDIT OR FULL VIEW OF CHEQUE PRINT
            SK_CustCol = 0
            ' Full-grid mode starts at row 0; the data loop later starts at SK_Row1 + SK_CyanRow.
            SK_Row1 = 0
            SK_Row2 = P_Tgt.Rows.Count - 1
            SK_Col1 = 0
            SK_Col2 = P_Tgt.Columns.Count - 1
        End If

        ' SK_CustCol is decided only in modes 1 and 2. It is 5 when any column in range has a red
        ' row-0 cell, else 6 when any has zero width, else 0. With 0 every column in range prints;
        ' with 5 or 6 only RED-tagged columns print and MAGENTA columns can add an extra line
        ' under each row.
        If Val(P_AllColSel) = 1 Or Val(P_AllColSel) = 2 Then
            For i = SK_Col1 To SK_Col2
                If P_Tgt.Item(i, 0).Style.BackColor = Color.Red Then
                    SK_CustCol = 5 'Red Color Column
                    Exit For
                End If
            Next i
            If SK_CustCol = 0 Then
                For i = SK_Col1 To SK_Col2
                    If P_Tgt.Columns(i).Width = 0 Then
                        SK_CustCol = 6 '-- Hidden Column
                        Exit For
                    End If
                Next i
            End If
        End If

        ' SK_Colstrl is the running character width of the current set and SK_Colstart its first
        ' column. SK_TotCol_NO collects finished sets as "start-end" pairs joined by commas, such
        ' as "0-11,12-20".
        SK_ColStrLen = 0
        ' Columns before SK_Col1 get a "DEFAULT" tag so tags can be indexed by column number.
        SK_Colstart = SK_Col1
        For i = 0 To SK_Col1 - 1
            If SK_CalColor = "" Then
                SK_CalColor = "DEFAULT"
            Else
                SK_CalColor = SK_CalColor & ",DEFAULT"
            End If
        Next i
        ' Only red-tagged columns add to the set width, at their print width of pixel width / 10,
        ' truncated, plus one. When SK_CustCol is 6, every column wider than 0 is tagged red. A
        ' set closes when the sum reaches or passes SK_ColStrWdth. Example: at 132 chars with red
        ' columns 100 pixels wide (11 chars each), 12 columns make 132, so "0-11" closes and the
        ' next set starts at column 12 with nothing counted.
        For i = SK_Col1 To SK_Col2
            If P_Tgt.Item(i, 0).Style.BackColor = Color.Red Or (SK_CustCol = 6 And P_Tgt.Columns(i).Width > 0) Then
                SK_CalColWidth = P_Tgt.Columns(i).Width
                ' A negative pixel width is replaced by 100, which counts as 100 / 10 + 1 = 11
                ' characters.
                If Not (SK_CalColWidth > -1) Then SK_CalColWidth = 100 '-1 MEANS NO VALUE IN TGT DST FLDWIDTH FIELD FOR THAT COL
                SK_ColLen = SK_CalColWidth / 10
                SK_CalColwd = Int(Val(SK_ColLen)) '< in chars >
                SK_CalColwd = SK_CalColwd + 1
                SK_Colstrl = Val(SK_Colstrl) + Val(SK_CalColwd)
                ' An equal sum ends the set at this column, and the next set starts empty. A
                ' larger sum means this column does not fit, so the set ends at i - 1 and this
                ' column opens the next set with its width already counted. Example: width 80, a
                ' sum of 75 and a 9-character column give 84, so SK_Colstrl restarts at 9.
                If Val(SK_Colstrl) = Val(SK_ColStrWdth) Then
                    SK_Colend = i
                    SK_Col_No = Val(SK_Colstart) & "-" & Val(SK_Colend)
                    SK_Colstart = i + 1
                    SK_Colstrl = 0
                    SK_ColCnt = 0
                    If SK_TotCol_NO = "" Then
                        SK_TotCol_NO = SK_Col_No
                    Else
                        SK_TotCol_NO = SK_TotCol_NO & "," & SK_Col_No
                    End If
                Else
                    If Val(SK_Colstrl) > Val(SK_ColStrWdth) Then
                        SK_Colend = i - 1
                        SK_Col_No = Val(SK_Colstart) & "-" & Val(SK_Colend)
                        SK_Colstart = i
                        SK_Colstrl = Val(SK_CalColwd)
                        SK_ColCnt = 0
                        If SK_TotCol_NO = "" Then
                            SK_TotCol_NO = SK_Col_No
                        Else
                            SK_TotCol_NO = SK_TotCol_NO & "," & SK_Col_No
                        End If
                    End If
                End If
                ' With P_VLine set, the same two tests run again on the updated sum. After a reset
                ' to 0 neither matches; after a restart at this column's width they match only
                ' when that one column alone reaches or passes SK_ColStrWdth.
                If Val(P_VLine) > 0 Then
                    If Val(SK_Colstrl) = Val(SK_ColStrWdth) Then
                        SK_Colend = i
                        SK_Col_No = Val(SK_Colstart) & "-" & Val(SK_Colend)
                        SK_Colstart = i + 1
                        SK_Colstrl = 0
                        SK_ColCnt = 0
                        If SK_TotCol_NO = "" Then
                            SK_TotCol_NO = SK_Col_No
                        Else
                            SK_TotCol_NO = SK_TotCol_NO & "," & SK_Col_No
                        End If
                    Else
                        If Val(SK_Colstrl) > Val(SK_ColStrWdth) Then
                            SK_Colend = i - 1
                            SK_Col_No = Val(SK_Colstart) & "-" & Val(SK_Colend)
                            SK_Colstart = i
                            SK_Colstrl = Val(SK_CalColwd)
                            SK_ColCnt = 0
                            If SK_TotCol_NO = "" Then
                                SK_TotCol_NO = SK_Col_No
                            Else
                                SK_TotCol_NO = SK_TotCol_NO & "," & SK_Col_No
                            End If
                        End If
                    End If
                End If
                ' Red columns, and under SK_CustCol 6 every visible column, are tagged RED. These
                ' tags later decide which columns print, looked up by column index.
                SK_CalColorPos = "RED"
            Else
                ' Non-red columns are tagged MAGENTA or DEFAULT by their row-0 cell color; MAGENTA
                ' only has an effect when SK_CustCol is above 0.
                If P_Tgt.Item(i, 0).Style.BackColor = Color.Magenta Then
                    SK_CalColorPos = "MAGENTA"
                Else
                    SK_CalColorPos = "DEFAULT"
                End If
            End If
            ' SK_CalColor gets one tag per column, counting from column 0, so it is indexed by
            ' column number.
            If SK_CalColor = "" Then
                SK_CalColor = SK_CalColorPos
            Else
                SK_CalColor = SK_CalColor & "," & SK_CalColorPos
            End If
            SK_ColCnt = SK_ColCnt + 1
        Next i

        ' A finished For leaves i one past SK_Col2, so the last set always ends at SK_Col2. With
        ' no earlier break the result is one set from SK_Col1 to SK_Col2.
        SK_Colend = i - 1
        SK_Col_No = Val(SK_Colstart) & "-" & Val(SK_Colend)
        SK_Colstrl = 0 : SK_ColCnt = 0
        If SK_TotCol_NO = "" Then
            SK_TotCol_NO = SK_Col_No
        Else
            SK_TotCol_NO = SK_TotCol_NO & "," & SK_Col_No
        End If

        ' SK_CurLine counts the lines at the top of each page before the body: header lines, the
        ' rule, the right header, the blank line and the extra heading rows. SK_LineCnt counts the
        ' page-number line. Both are subtracted from P_PageLength to give the body length.
        SK_CurLine = 0
        SK_LineCnt = 0
        If Val(P_PageNo) > 0 And Val(SK_K) > 0 Then SK_CurLine = Val(SK_CurLine) + 1

        ' Custom header lines lose all spaces, not just the outer ones, and are then centered in
        ' HeaderSize. Example: HeaderSize 40 and "AB CD" become "ABCD", 4 characters, so (40 - 4)
        ' / 2 = 18 leading spaces. Lines that are empty without spaces are skipped and not
        ' counted.
        If SK_CustHdng = 1 Then
            If Val(P_CHeader) > 0 Then 'CHeader YES
                SK_CustomHeader = Split(P_CHeaderText, vbCr)
                For i = LBound(SK_CustomHeader) To UBound(SK_CustomHeader)
                    SK_NoSpaceTxt = Replace(SK_CustomHeader(i), " ", "")
                    If Len(SK_NoSpaceTxt) > 0 Then
                        SK_CustomHeader(i) = SK_NoSpaceTxt
                        SK_TmpSpaces = 0 : SK_InitSpace = 0
                        'INSERT SPACES S THAT ITS IN CENTRE
                        SK_TmpSpaces = Val(CustomHdSize) - Val(Len(Trim(SK_CustomHeader(i))))
                        SK_InitSpace = Val(SK_TmpSpaces) / 2
                        SK_InitSpace = Fix(Val(SK_InitSpace))
                        If SK_HdrString = "" Then
                            SK_HdrString = Space(Val(SK_InitSpace)) & SK_CustomHeader(i)
                        Else
                            SK_HdrString = SK_HdrString & "|P|M|S|" & Space(Val(SK_InitSpace)) & SK_CustomHeader(i)
                        End If
                        SK_CurLine = Val(SK_CurLine) + 1
                    End If
                Next i
                ' A dashed rule HeaderSize characters long closes the header block and adds one
                ' more line to SK_CurLine, even when every header line was blank.
                If SK_HdrString = "" Then
                    SK_HdrString = New String("-"c, Val(CustomHdSize))
                Else
                    SK_HdrString = SK_HdrString & "|P|M|S|" & New String("-"c, Val(CustomHdSize))
                End If
                SK_CurLine = Val(SK_CurLine) + 1
            End If
        Else
            ' Without the custom setting each non-blank line is trimmed at both ends and centered
            ' in SK_ColStrWdth. For example, a 12-character line at width 80 gets (80 - 12) / 2 =
            ' 34 leading spaces, and no trailing padding is added.
            If Val(P_CHeader) > 0 Then 'CHeader YES
                SK_CustomHeader = Split(P_CHeaderText, vbCr)
                For i = LBound(SK_CustomHeader) To UBound(SK_CustomHeader)
                    If LTrim(RTrim(LTrim(RTrim(SK_CustomHeader(i))))) <> "" Then
                        SK_CustomHeader(i) = LTrim(RTrim(SK_CustomHeader(i)))
                        SK_TmpSpaces = 0 : SK_InitSpace = 0
                        'INSERT SPACES S THAT ITS IN CENTRE
                        SK_TmpSpaces = Val(SK_ColStrWdth) - Val(Len(Trim(SK_CustomHeader(i))))
                        SK_InitSpace = Val(SK_TmpSpaces) / 2
                        SK_InitSpace = Fix(Val(SK_InitSpace))
                        If SK_HdrString = "" Then
                            SK_HdrString = Space(Val(SK_InitSpace)) & SK_CustomHeader(i)
                        Else
                            SK_HdrString = SK_HdrString & "|P|M|S|" & Space(Val(SK_InitSpace)) & SK_CustomHeader(i)
                        End If
                        SK_CurLine = Val(SK_CurLine) + 1
                    End If
                Next i
                ' Here the closing rule spans the full line width.
                If SK_HdrString = "" Then
                    SK_HdrString = New String("-"c, Val(SK_ColStrWdth))
                Else
                    SK_HdrString = SK_HdrString & "|P|M|S|" & New String("-"c, Val(SK_ColStrWdth))
                End If
                SK_CurLine = Val(SK_CurLine) + 1
            End If
        End If

        If SK_CustHdng = 1 Then
            If Val(P_RHeader) > 0 Then 'RHeader YES
                ' With the custom header, a right header longer than HeaderSize is cut into two
                ' uncentered lines of up to HeaderSize characters each. Example: HeaderSize 30 and
                ' 70 characters give characters 1 to 30 and 31 to 60, and the last 10 are not
                ' printed.
                If Len(P_RHeaderText) > Val(CustomHdSize) Then
                    SK_RightHeaderString = Mid(P_RHeaderText, 1, Val(CustomHdSize))
                    SK_HdrString = SK_HdrString & "|P|M|S|" & SK_RightHeaderString
                    SK_RightHeaderString1 = Mid(P_RHeaderText, Val(CustomHdSize) + 1, Val(CustomHdSize))
                    SK_HdrString = SK_HdrString & "|P|M|S|" & SK_RightHeaderString1
                    SK_CurLine = Val(SK_CurLine) + 2
                Else
                    SK_HdrString = SK_HdrString & "|P|M|S|" & P_RHeaderText
                    SK_CurLine = Val(SK_CurLine) + 1
                End If
            End If
        Else
            If Val(P_RHeader) > 0 Then 'RHeader YES
                ' A right header longer than the line width is split at the last space within its
                ' first 80 characters, scanning backward; Mid returns "" for positions past that
                ' prefix, so they never match. Both halves are trimmed and centered. If no space
                ' is found, both halves stay empty and each line holds only the "|~|" marker.
                If Len(P_RHeaderText) > Val(SK_ColStrWdth) Then
                    SK_RightHeaderLeft = Strings.Left(P_RHeaderText, 80)
                    SK_ArrayCol = Len(SK_RightHeaderLeft)
                    SK_ArrayCol = Len(P_RHeaderText)
                    For i = SK_ArrayCol To 1 Step -1
                        SK_Hdrstring1 = Mid(SK_RightHeaderLeft, i, 1)
                        If SK_Hdrstring1 = " " Then
                            SK_Spaces = Strings.Left(P_RHeaderText, i)
                            SK_Spaces = LTrim(RTrim(SK_Spaces))
                            SK_TmpSpaces = 0 : SK_InitSpace = 0 : SK_StrSpace = 0
                            SK_TmpSpaces = Val(SK_ColStrWdth) - Val(Len(SK_Spaces))
                            SK_InitSpace = Val(SK_TmpSpaces) / 2
                            SK_InitSpace = Fix(Val(SK_InitSpace))
                            SK_StrSpace = Val(SK_TmpSpaces) - Val(SK_InitSpace)
                            ' Centering example: at width 80, a 49-character first half gives (80
                            ' - 49) / 2 = 15.5, which Fix turns into 15 leading spaces.
                            SK_Spaces = Space(Val(SK_InitSpace)) & SK_Spaces
                            SK_Spaces2 = Strings.Right(P_RHeaderText, Len(P_RHeaderText) - i)
                            SK_Spaces2 = LTrim(RTrim(SK_Spaces2))
                            SK_TmpSpaces = 0 : SK_InitSpace = 0 : SK_StrSpace = 0
                            SK_TmpSpaces = Val(SK_ColStrWdth) - Val(Len(SK_Spaces2))
                            SK_InitSpace = Val(SK_TmpSpaces) / 2
                            SK_InitSpace = Fix(Val(SK_InitSpace))
                            SK_StrSpace = Val(SK_TmpSpaces) - Val(SK_InitSpace)
                            SK_Spaces2 = Space(Val(SK_InitSpace)) & SK_Spaces2
                            Exit For
                        End If
                    Next i

                    ' The marker goes in front of the centering spaces before the trim below, so
                    ' that trim cannot remove the spaces that center the text.
                    SK_Spaces = "|~|" & SK_Spaces
                    SK_Spaces2 = "|~|" & SK_Spaces2

                    SK_ReturnStr1 = LTrim(RTrim(SK_Spaces)) & "|P|M|S|" & LTrim(RTrim(SK_Spaces2))

                    SK_CurLine = Val(SK_CurLine) + 2
                Else
                    ' A right header that fits on one line is centered the same way, marked with
                    ' "|~|" and counts as one header line.
                    SK_TmpSpaces = 0 : SK_InitSpace = 0 : SK_StrSpace = 0
                    SK_TmpSpaces = Val(SK_ColStrWdth) - Val(Len(P_RHeaderText))
                    SK_InitSpace = Val(SK_TmpSpaces) / 2
                    SK_InitSpace = Fix(Val(SK_InitSpace))
                    SK_StrSpace = Val(SK_TmpSpaces) - Val(SK_InitSpace)
                    P_RHeaderText = Space(Val(SK_InitSpace)) & P_RHeaderText
                    P_RHeaderText = "|~|" & P_RHeaderText
                    SK_ReturnStr1 = P_RHeaderText

                    SK_CurLine = Val(SK_CurLine) + 1
                End If

                If SK_HdrString = "" Then
                    SK_HdrString = SK_ReturnStr1
                Else
                    SK_HdrString = SK_HdrString & "|P|M|S|" & SK_ReturnStr1
                End If
            End If
        End If

        ' One 10-space line always ends the page-top block, whether or not any header was built,
        ' and it is counted in SK_CurLine.
        If SK_HdrString = "" Then
            SK_HdrString = Space(10)
        Else
            SK_HdrString = SK_HdrString & "|P|M|S|" & Space(10)
        End If
        SK_CurLine = Val(SK_CurLine) + 1

        ' SK_CyanRow is the first row from 1 onward whose column-0 cell is cyan. Rows 0 to
        ' SK_CyanRow print as heading rows on every page, so that index is added to the page-top
        ' line count. With no cyan row it stays 0, and only the column names head the page.
        SK_CyanRow = 0
        For SK_i = 1 To P_Tgt.Rows.Count - 1
            If P_Tgt.Item(0, SK_i).Style.BackColor = Color.Cyan Then
                SK_CyanRow = SK_i
                Exit For
            End If
        Next SK_i
        If SK_CyanRow > 0 Then SK_CurLine = Val(SK_CurLine) + SK_CyanRow
        If Val(P_PageNo) > 0 Then SK_LineCnt = Val(SK_LineCnt) + 1
        ' Example: P_PageLength 66, two centered header lines plus their rule (3), the blank line
        ' (4), no cyan row and page numbers on (SK_LineCnt 1) give 66 - 4 - 1 - 4 = 57 body lines
        ' per page.
        SK_PageLen = Val(P_PageLength) - Val(SK_CurLine) - Val(SK_LineCnt) - 4
        ' SK_BlankStr holds P_LineSpacing lines of 10 spaces, the gap after each data row when
        ' vertical lines are off; with P_LineSpacing 0 it stays empty.
        i = 0
        Do While Not (i >= Val(P_LineSpacing))
            If SK_BlankStr = "" Then
                SK_BlankStr = Space(10)
            Else
                SK_BlankStr = SK_BlankStr & "|P|M|S|" & Space(10)
            End If
            i = i + 1
        Loop

        ' Each "start-end" entry is one column set. The sets are printed one after another, each
        ' through all data rows, so a wide grid prints its first columns for every row before the
        ' next columns begin.
        SK_TabArray = Split(SK_TotCol_NO, ",")
        SK_PageNo = 0
        SK_ContdSet = 0
        ' SK_ToPageSet keeps the caller's last page. When it is 0, P_ToPage is kept one ahead of
        ' the current page, so every page is added and every page but the last of the last column
        ' set says "Contd...".
        SK_ToPageSet = P_ToPage
        SK_ColHeadVal = Split(SK_CalColor, ",")

        For SK_K = LBound(SK_TabArray) To UBound(SK_TabArray)
            SK_ColStr = Split(SK_TabArray(SK_K), "-")
            SK_Col1 = Val(SK_ColStr(0))
            SK_Col2 = Val(SK_ColStr(1))
            SK_CalRow = 0
            SK_ColHead2 = ""
            ' Each set begins on a new page number; SK_PageNo is never reset, so numbering runs on
            ' across sets.
            SK_PageNo = Val(SK_PageNo) + 1
            SK_Colhead3 = ""
            SK_Linestr = ""
            SK_UnderLine = ""
            SK_Colhead4 = ""
            If Val(SK_ToPageSet) = 0 Then
                P_ToPage = Val(SK_PageNo) + 1
            End If
            SK_CyanRow = 0
            For SK_i = 1 To P_Tgt.Rows.Count - 1
                If P_Tgt.Item(0, SK_i).Style.BackColor = Color.Cyan Then
                    SK_CyanRow = SK_i
                    Exit For
                End If
            Next SK_i

            '---- column headings
            For SK_Row = 0 To SK_CyanRow
                ' The underline and the vertical-line template are rebuilt for each heading row,
                ' so after this loop they match the last heading row. SK_Colhead3 keeps every
                ' heading row, each ended by a separator.
                SK_UnderLine = ""
                SK_Linestr = ""
                For i = SK_Col1 To SK_Col2
                    If SK_CustCol = 0 Or SK_ColHeadVal(i) = "RED" Then
                        ' A column prints Int(pixel width / 10) + 1 characters wide, so 75 pixels
                        ' give 7 + 1 = 8. The set split and the data rows use the same formula,
                        ' which keeps headings and data aligned.
                        SK_CalColWidth = P_Tgt.Columns(i).Width
                        If Not (SK_CalColWidth > -1) Then SK_CalColWidth = 100 '-1 MEANS NO VALUE IN TGT DST FLDWIDTH FIELD FOR THAT COL
                        SK_ColLen = SK_CalColWidth / 10
                        SK_CalColwd = Int(Val(SK_ColLen))
                        SK_CalColwd = SK_CalColwd + 1
                        SK_CalColwd = Int(Val(SK_ColLen)) '< in chars >
                        SK_CalColwd = SK_CalColwd + 1
                        SK_CalColVal = Val(SK_CalColwd)
                        SK_CalColVal1 = SK_CalColVal
                        ' Heading row 0 shows the column Names; later heading rows show the cell
                        ' values of that row.
                        SK_ColTxt = LTrim(RTrim(If(Val(SK_Row) = 0, P_Tgt.Columns(i).Name, Convert.ToString(P_Tgt.Item(i, SK_Row).Value))))
                        SK_lenoftxt = Len(SK_ColTxt)
                        If SK_UnderLine = "" Then
                            SK_UnderLine = New String("-"c, Val(SK_CalColVal))
                        Else
                            SK_UnderLine = SK_UnderLine & New String("-"c, Val(SK_CalColVal))
                        End If
                        ' With vertical lines one character goes to the leading "|" added below,
                        ' so the text area shrinks by one and the column keeps its total width.
                        If Val(P_VLine) > 0 Then SK_CalColVal = SK_CalColVal - 1

                        ' Right-aligned columns pad on the left and keep one trailing space;
                        ' others pad on the right. Text that is too long is cut to width - 1 plus
                        ' a space. At 8 characters, "1234.5" right-aligned becomes one space, the
                        ' text and a space, and "ABCDEFGHIJ" becomes "ABCDEFG ".
                        If P_Tgt.Columns(i).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight Then
                            If SK_lenoftxt >= SK_CalColVal Then
                                SK_Colhead4 = Strings.Left(SK_ColTxt, SK_CalColVal - 1) & Space(1)
                            Else
                                SK_Colhead4 = Space(SK_CalColVal - SK_lenoftxt - 1) & SK_ColTxt & Space(1)
                            End If
                        Else
                            If SK_lenoftxt >= SK_CalColVal Then
                                SK_Colhead4 = Strings.Left(SK_ColTxt, SK_CalColVal - 1) & Space(1)
                            Else
                                SK_Colhead4 = SK_ColTxt & Space(SK_CalColVal - SK_lenoftxt)
                            End If
                        End If
                        ' Both yellow strings must be non-blank. They wrap the padded text of
                        ' columns whose row-0 cell is yellow and are added on top of the column
                        ' width.
                        If LTrim(RTrim(P_YellowTxt1)) <> "" And LTrim(RTrim(P_YellowTxt2)) <> "" Then
                            If P_Tgt.Item(i, 0).Style.BackColor = Color.Yellow Then
                                SK_Colhead4 = P_YellowTxt1 & SK_Colhead4 & P_YellowTxt2
                            End If
                        End If
                        If Val(P_VLine) > 0 Then SK_Colhead4 = "|" & SK_Colhead4
                        ' SK_Linestr repeats the column layout as "|" plus blanks, giving spacing
                        ' lines that carry the vertical rules between data rows.
                        If Val(P_VLine) > 0 Then
                            If SK_Linestr = "" Then
                                SK_Linestr = "|" & Space(SK_CalColVal)
                            Else
                                SK_Linestr = SK_Linestr & "|" & Space(SK_CalColVal)
                            End If
                        End If
                        If SK_Colhead3 = "" Then
                            SK_Colhead3 = SK_Colhead4
                        Else
                            SK_Colhead3 = SK_Colhead3 & SK_Colhead4
                        End If
                    End If
                Next i
                SK_Colhead3 = SK_Colhead3 & "|P|M|S|"
            Next SK_Row

            SK_Colhead3 = SK_Colhead3 & SK_UnderLine

            '---- data rows
            For i = SK_Row1 + SK_CyanRow To SK_Row2
                SK_CalCol = 0
                ' A blue column-0 cell puts a 10-space line above the row; it counts as a body
                ' line and can complete a page on its own.
                If P_Tgt.Item(0, i).Style.BackColor = Color.Blue Then
                    If SK_ColHead2 = "" Then
                        SK_ColHead2 = Space(10)
                    Else
                        SK_ColHead2 = SK_ColHead2 & "|P|M|S|" & Space(10)
                    End If
                    SK_CalRow = SK_CalRow + 1
                    ' A flush wraps the collected body in SK_ColHead2. The heading lines and the
                    ' page-top block go in front, a right-aligned "Contd..." line goes first once
                    ' SK_ContdSet is set, and the page label and two blank lines go after. The
                    ' same sequence repeats after each kind of body line below.
                    If Val(SK_CalRow) = Val(SK_PageLen) Then
                        SK_ColHead2 = SK_Colhead3 & "|P|M|S|" & SK_ColHead2
                        If SK_HdrString <> "" Then
                            SK_ColHead2 = SK_HdrString & "|P|M|S|" & SK_ColHead2
                        End If
                        If Val(SK_ContdSet) > 0 Then
                            SK_Contd = "Contd..."
                            SK_CntdLen = Len(SK_Contd) + 5
                            ' The label ends 5 characters before the line width: "Contd..." is 8
                            ' characters, 8 + 5 = 13, so at width 80 it follows 67 spaces.
                            SK_Contd = Space(Val(SK_ColStrWdth) - Val(SK_CntdLen)) & SK_Contd
                            SK_ColHead2 = SK_Contd & "|P|M|S|" & SK_ColHead2
                        End If
                        If Val(P_PageNo) > 0 Then
                            SK_Contd = "Page " & Val(SK_PageNo)
                            ' "Contd..." is added to the page label while the page number is below
                            ' P_ToPage. When no end page was given, P_ToPage is kept one ahead, so
                            ' every flushed page gets it.
                            If Val(SK_PageNo) < Val(P_ToPage) Then
                                SK_Contd = SK_Contd & "  Contd..."
                            End If
                            SK_CntdLen = Len(SK_Contd) + 5
                            SK_Contd = Space(Val(SK_ColStrWdth) - Val(SK_CntdLen)) & SK_Contd
                            SK_ColHead2 = SK_ColHead2 & "|P|M|S|" & SK_Contd
                            ' The first labelled page sets SK_ContdSet and shortens SK_PageLen by
                            ' one, making room for the "Contd..." line that every later page
                            ' carries at its top. Without page numbers SK_ContdSet stays 0 and no
                            ' top line is ever added.
                            If Val(SK_ContdSet) = 0 Then
                                SK_ContdSet = 5
                                SK_PageLen = Val(SK_PageLen) - 1
                            End If
                        End If
                        SK_ColHead2 = SK_ColHead2 & "|P|M|S|" & Space(10) & "|P|M|S|" & Space(10)
                        ' Pages outside P_FromPage to P_ToPage are still built and numbered but
                        ' not added, so page numbers match those of a full print.
                        If Val(SK_PageNo) >= Val(P_FromPage) And Val(SK_PageNo) <= Val(P_ToPage) Then
                            If SK_PrintTextPages_NET = "" Then
                                SK_PrintTextPages_NET = SK_ColHead2
                            Else
                                SK_PrintTextPages_NET = SK_PrintTextPages_NET & "|P|M|S|" & SK_ColHead2
                            End If
                        End If
                        ' The counters restart for the next page, and with no end page given,
                        ' P_ToPage moves one past the new page number.
                        SK_CalRow = 0
                        SK_PageNo = Val(SK_PageNo) + 1
                        SK_ColHead2 = ""
                        If Val(SK_ToPageSet) = 0 Then
                            P_ToPage = Val(SK_PageNo) + 1
                        End If
                    End If
                End If
                SK_ColHead1 = ""
                SK_ExTotCol = 0
                SK_SelRedStr = ""
                SK_Hlinestr = 0
                For SK_Col = SK_Col1 To SK_Col2
                    ' The width is computed for every column, printed or not, because the
                    ' red-column padding below needs it too.
                    SK_CalColWidth = P_Tgt.Columns(SK_Col).Width
                    If Not (SK_CalColWidth > -1) Then SK_CalColWidth = 100 '-1 MEANS NO VALUE IN TGT DST FLDWIDTH FIELD FOR THAT COL
                    SK_FVal = SK_CalColWidth / 10
                    SK_CalColVal = Int(Val(SK_FVal))
                    SK_CalColVal = SK_CalColVal + 1
                    SK_CalColVal = Int(Val(SK_FVal)) '< in chars >
                    SK_CalColVal = SK_CalColVal + 1
                    ' Only printing columns join the row line: all columns when SK_CustCol is 0,
                    ' otherwise the RED-tagged ones. The text is formatted like a heading cell,
                    ' except that the yellow test looks at the data cell itself.
                    If SK_CustCol = 0 Or SK_ColHeadVal(SK_Col) = "RED" Then
                        SK_ColTxt = LTrim(RTrim(Convert.ToString(P_Tgt.Item(SK_Col, i).Value)))
                        SK_lenoftxt = Len(Trim(SK_ColTxt))
                        If Val(P_VLine) > 0 Then SK_CalColVal = SK_CalColVal - 1
                        If P_Tgt.Columns(SK_Col).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight Then
                            If SK_lenoftxt >= SK_CalColVal Then
                                SK_Colhead5 = Strings.Left(SK_ColTxt, SK_CalColVal - 1) & Space(1)
                            Else
                                SK_Colhead5 = Space(SK_CalColVal - SK_lenoftxt - 1) & SK_ColTxt & Space(1)
                            End If
                        Else
                            If SK_lenoftxt >= SK_CalColVal Then
                                SK_Colhead5 = Strings.Left(SK_ColTxt, SK_CalColVal - 1) & Space(1)
                            Else
                                SK_Colhead5 = SK_ColTxt & Space(SK_CalColVal - SK_lenoftxt)
                            End If
                        End If
                        If LTrim(RTrim(P_YellowTxt1)) <> "" And LTrim(RTrim(P_YellowTxt2)) <> "" Then
                            If P_Tgt.Item(SK_Col, i).Style.BackColor = Color.Yellow Then
                                SK_Colhead5 = P_YellowTxt1 & SK_Colhead5 & P_YellowTxt2
                            End If
                        End If
                        If Val(P_VLine) > 0 Then SK_Colhead5 = "|" & SK_Colhead5
                        If SK_ColHead1 = "" Then
                            SK_ColHead1 = SK_Colhead5
                        Else
                            SK_ColHead1 = SK_ColHead1 & SK_Colhead5
                        End If
                        If Val(P_Hline) > 0 Then
                            SK_Hlinestr = SK_CalColVal + 1
                        Else
                            SK_Hlinestr = SK_CalColVal
                        End If
                    Else
                        ' Under SK_CustCol 5 or 6 a MAGENTA column is left out of the row. Its
                        ' text becomes an extra line indented SK_CalColVal1 + 1 spaces,
                        ' SK_CalColVal1 being the width last set while building headings. Example:
                        ' width 80, SK_CalColVal1 8 and a 31-character column: 80 - 8 + 2 = 74 >
                        ' 31, so 9 spaces and up to 31 characters follow.
                        If SK_ColHeadVal(SK_Col) = "MAGENTA" Then
                            If SK_CustCol > 0 Then
                                SK_NoOfCol_Wdth = SK_Hlinestr
                                SK_ColTxt = LTrim(RTrim(Convert.ToString(P_Tgt.Item(SK_Col, i).Value)))
                                SK_lenoftxt = Len(Trim(SK_ColTxt))
                                If Val(P_VLine) > 0 Then SK_NoOfCol_Wdth = SK_NoOfCol_Wdth - 1
                                If SK_ColStrWdth - SK_CalColVal1 + 2 > SK_CalColVal Then
                                    SK_Colhead5 = Space(SK_CalColVal1 + 1) & Strings.Left(SK_ColTxt, SK_CalColVal) & Space(1)
                                Else
                                    SK_Colhead5 = Space(SK_CalColVal1 + 1) & Strings.Left(SK_ColTxt, SK_CalColVal - SK_CalColVal1 - 2) & Space(1)
                                End If
                                If Val(P_VLine) > 0 Then SK_Colhead5 = "|" & SK_Colhead5
                                SK_SelRedStr = SK_Colhead5
                                ' SK_ExTotCol marks that this row needs the extra line; with
                                ' several magenta columns only the last one's text is kept.
                                SK_ExTotCol = 5
                            End If
                        End If
                    End If
                    ' Red columns add blanks of their width to SK_SelRedStr. Blanks from red
                    ' columns before the magenta column are replaced when it is reached; those
                    ' after it lengthen the extra line.
                    If SK_CustCol > 0 And P_Tgt.Item(SK_Col, 0).Style.BackColor = Color.Red Then
                        If SK_SelRedStr = "" Then
                            SK_SelRedStr = Space(SK_CalColVal)
                        Else
                            SK_SelRedStr = SK_SelRedStr & Space(SK_CalColVal)
                        End If
                    End If
                Next SK_Col
                If SK_ColHead2 = "" Then
                    SK_ColHead2 = SK_ColHead1
                Else
                    SK_ColHead2 = SK_ColHead2 & "|P|M|S|" & SK_ColHead1
                End If
                SK_CalRow = SK_CalRow + 1
                ' Equality is enough here because the count grows by exactly one per line.
                If Val(SK_CalRow) = Val(SK_PageLen) Then
                    SK_ColHead2 = SK_Colhead3 & "|P|M|S|" & SK_ColHead2
                    If SK_HdrString <> "" Then
                        SK_ColHead2 = SK_HdrString & "|P|M|S|" & SK_ColHead2
                    End If
                    If Val(SK_ContdSet) > 0 Then
                        SK_Contd = "Contd..."
                        SK_CntdLen = Len(SK_Contd) + 5
                        SK_Contd = Space(Val(SK_ColStrWdth) - Val(SK_CntdLen)) & SK_Contd
                        SK_ColHead2 = SK_Contd & "|P|M|S|" & SK_ColHead2
                    End If
                    If Val(P_PageNo) > 0 Then
                        SK_Contd = "Page " & Val(SK_PageNo)
                        If Val(SK_PageNo) < Val(P_ToPage) Then
                            SK_Contd = SK_Contd & "  Contd..."
                        End If
                        SK_CntdLen = Len(SK_Contd) + 5
                        SK_Contd = Space(Val(SK_ColStrWdth) - Val(SK_CntdLen)) & SK_Contd
                        SK_ColHead2 = SK_ColHead2 & "|P|M|S|" & SK_Contd
                        If Val(SK_ContdSet) = 0 Then
                            SK_ContdSet = 5
                            SK_PageLen = Val(SK_PageLen) - 1
                        End If
                    End If
                    SK_ColHead2 = SK_ColHead2 & "|P|M|S|" & Space(10) & "|P|M|S|" & Space(10)
                    If Val(SK_PageNo) >= Val(P_FromPage) And Val(SK_PageNo) <= Val(P_ToPage) Then
                        If SK_PrintTextPages_NET = "" Then
                            SK_PrintTextPages_NET = SK_ColHead2
                        Else
                            SK_PrintTextPages_NET = SK_PrintTextPages_NET & "|P|M|S|" & SK_ColHead2
                        End If
                    End If
                    SK_ColHead2 = ""
                    SK_CalRow = 0
                    SK_PageNo = Val(SK_PageNo) + 1
                    If Val(SK_ToPageSet) = 0 Then
                        P_ToPage = Val(SK_PageNo) + 1
                    End If
                End If
                ' The magenta line needs SK_CustCol above 0 and takes a body line of its own, so
                ' it can also complete a page.
                If Val(SK_ExTotCol) > 0 And SK_CustCol > 0 Then
                    If SK_ColHead2 = "" Then
                        SK_ColHead2 = SK_SelRedStr
                    Else
                        SK_ColHead2 = SK_ColHead2 & "|P|M|S|" & SK_SelRedStr
                    End If
                    SK_CalRow = SK_CalRow + 1
                    If Val(SK_CalRow) = Val(SK_PageLen) Then
                        SK_ColHead2 = SK_Colhead3 & "|P|M|S|" & SK_ColHead2
                        If SK_HdrString <> "" Then
                            SK_ColHead2 = SK_HdrString & "|P|M|S|" & SK_ColHead2
                        End If
                        If Val(SK_ContdSet) > 0 Then
                            SK_Contd = "Contd..."
                            SK_CntdLen = Len(SK_Contd) + 5
                            SK_Contd = Space(Val(SK_ColStrWdth) - Val(SK_CntdLen)) & SK_Contd
                            SK_ColHead2 = SK_Contd & "|P|M|S|" & SK_ColHead2
                        End If
                        If Val(P_PageNo) > 0 Then
                            SK_Contd = "Page " & Val(SK_PageNo)
                            If Val(SK_PageNo) < Val(P_ToPage) Then
                                SK_Contd = SK_Contd & "  Contd..."
                            End If
                            SK_CntdLen = Len(SK_Contd) + 5
                            SK_Contd = Space(Val(SK_ColStrWdth) - Val(SK_CntdLen)) & SK_Contd
                            SK_ColHead2 = SK_ColHead2 & "|P|M|S|" & SK_Contd
                            If Val(SK_ContdSet) = 0 Then
                                SK_ContdSet = 5
                                SK_PageLen = Val(SK_PageLen) - 1
                            End If
                        End If
                        SK_ColHead2 = SK_ColHead2 & "|P|M|S|" & Space(10) & "|P|M|S|" & Space(10)
                        If Val(SK_PageNo) >= Val(P_FromPage) And Val(SK_PageNo) <= Val(P_ToPage) Then
                            If SK_PrintTextPages_NET = "" Then
                                SK_PrintTextPages_NET = SK_ColHead2
                            Else
                                SK_PrintTextPages_NET = SK_PrintTextPages_NET & "|P|M|S|" & SK_ColHead2
                            End If
                        End If
                        SK_ColHead2 = ""
                        SK_CalRow = 0
                        SK_PageNo = Val(SK_PageNo) + 1
                        If Val(SK_ToPageSet) = 0 Then
                            P_ToPage = Val(SK_PageNo) + 1
                        End If
                    End If
                End If
                ' With horizontal lines, the last heading row's underline follows each row, except
                ' right after a flush, when SK_CalRow is 0 and the rule would open the next page.
                If Val(P_Hline) > 0 And Val(SK_CalRow) > 0 Then
                    If SK_ColHead2 = "" Then
                        SK_ColHead2 = SK_UnderLine
                    Else
                        SK_ColHead2 = SK_ColHead2 & "|P|M|S|" & SK_UnderLine
                    End If
                    SK_CalRow = SK_CalRow + 1
                    If Val(SK_CalRow) = Val(SK_PageLen) Then
                        SK_ColHead2 = SK_Colhead3 & "|P|M|S|" & SK_ColHead2
                        If SK_HdrString <> "" Then
                            SK_ColHead2 = SK_HdrString & "|P|M|S|" & SK_ColHead2
                        End If
                        If Val(SK_ContdSet) > 0 Then
                            SK_Contd = "Contd..."
                            SK_CntdLen = Len(SK_Contd) + 5
                            SK_Contd = Space(Val(SK_ColStrWdth) - Val(SK_CntdLen)) & SK_Contd
                            SK_ColHead2 = SK_Contd & "|P|M|S|" & SK_ColHead2
                        End If
                        If Val(P_PageNo) > 0 Then
                            SK_Contd = "Page " & Val(SK_PageNo)
                            If Val(SK_PageNo) < Val(P_ToPage) Then
                                SK_Contd = SK_Contd & "  Contd..."
                            End If
                            SK_CntdLen = Len(SK_Contd) + 5
                            SK_Contd = Space(Val(SK_ColStrWdth) - Val(SK_CntdLen)) & SK_Contd
                            SK_ColHead2 = SK_ColHead2 & "|P|M|S|" & SK_Contd
                            If Val(SK_ContdSet) = 0 Then
                                SK_ContdSet = 5
                                SK_PageLen = Val(SK_PageLen) - 1
                            End If
                        End If
                        SK_ColHead2 = SK_ColHead2 & "|P|M|S|" & Space(10) & "|P|M|S|" & Space(10)
                        If Val(SK_PageNo) >= Val(P_FromPage) And Val(SK_PageNo) <= Val(P_ToPage) Then
                            If SK_PrintTextPages_NET = "" Then
                                SK_PrintTextPages_NET = SK_ColHead2
                            Else
                                SK_PrintTextPages_NET = SK_PrintTextPages_NET & "|P|M|S|" & SK_ColHead2
                            End If
                        End If
                        SK_ColHead2 = ""
                        SK_CalRow = 0
                        SK_PageNo = Val(SK_PageNo) + 1
                        If Val(SK_ToPageSet) = 0 Then
                            P_ToPage = Val(SK_PageNo) + 1
                        End If
                    End If
                End If
                ' Spacing lines follow each row unless a page was just flushed. With vertical
                ' lines they are rebuilt from SK_Linestr so the rules continue; otherwise the
                ' 10-space lines are used. SK_CalRow rises by P_LineSpacing at once, hence the >=
                ' test: at SK_PageLen 57, SK_CalRow 56 plus 2 lines gives 58 and still closes the
                ' page.
                If Val(P_LineSpacing) > 0 And Val(SK_CalRow) > 0 Then
                    If Val(P_VLine) > 0 Then
                        SK_BlankStr = ""
                        SK_Chk = 0
                        Do While Not (SK_Chk >= Val(P_LineSpacing))
                            If SK_BlankStr = "" Then
                                SK_BlankStr = SK_Linestr
                            Else
                                SK_BlankStr = SK_BlankStr & "|P|M|S|" & SK_Linestr
                            End If
                            SK_Chk = SK_Chk + 1
                        Loop
                        If SK_BlankStr <> "" Then
                            SK_ColHead2 = SK_ColHead2 & "|P|M|S|" & SK_BlankStr
                        End If
                    Else
                        If SK_BlankStr <> "" Then
                            SK_ColHead2 = SK_ColHead2 & "|P|M|S|" & SK_BlankStr
                        End If
                    End If
                    SK_CalRow = SK_CalRow + Val(P_LineSpacing)
                    If Val(SK_CalRow) >= Val(SK_PageLen) Then
                        SK_ColHead2 = SK_Colhead3 & "|P|M|S|" & SK_ColHead2
                        If SK_HdrString <> "" Then
                            SK_ColHead2 = SK_HdrString & "|P|M|S|" & SK_ColHead2
                        End If
                        If Val(SK_ContdSet) > 0 Then
                            SK_Contd = "Contd..."
                            SK_CntdLen = Len(SK_Contd) + 5
                            SK_Contd = Space(Val(SK_ColStrWdth) - Val(SK_CntdLen)) & SK_Contd
                            SK_ColHead2 = SK_Contd & "|P|M|S|" & SK_ColHead2
                        End If
                        If Val(P_PageNo) > 0 Then
                            SK_Contd = "Page " & Val(SK_PageNo)
                            If Val(SK_PageNo) < Val(P_ToPage) Then
                                SK_Contd = SK_Contd & "  Contd..."
                            End If
                            SK_CntdLen = Len(SK_Contd) + 5
                            SK_Contd = Space(Val(SK_ColStrWdth) - Val(SK_CntdLen)) & SK_Contd
                            SK_ColHead2 = SK_ColHead2 & "|P|M|S|" & SK_Contd
                            If Val(SK_ContdSet) = 0 Then
                                SK_ContdSet = 5
                                SK_PageLen = Val(SK_PageLen) - 1
                            End If
                        End If
                        SK_ColHead2 = SK_ColHead2 & "|P|M|S|" & Space(10) & "|P|M|S|" & Space(10)
                        If Val(SK_PageNo) >= Val(P_FromPage) And Val(SK_PageNo) <= Val(P_ToPage) Then
                            If SK_PrintTextPages_NET = "" Then
                                SK_PrintTextPages_NET = SK_ColHead2
                            Else
                                SK_PrintTextPages_NET = SK_PrintTextPages_NET & "|P|M|S|" & SK_ColHead2
                            End If
                        End If
                        SK_ColHead2 = ""
                        SK_CalRow = 0
                        SK_PageNo = Val(SK_PageNo) + 1
                        If Val(SK_ToPageSet) = 0 Then
                            P_ToPage = Val(SK_PageNo) + 1
                        End If
                    End If
                End If
            Next i

            '---- last page of this column set
            If Val(SK_CalRow) > 0 Then
                If SK_CustHdng = 1 Then
                    SK_ColHead2 = SK_ColHead2 & "|P|M|S|" & New String("-"c, Val(CustomHdSize))
                Else
                    SK_ColHead2 = SK_ColHead2 & "|P|M|S|" & New String("-"c, Val(SK_ColStrWdth))
                End If
                SK_ColHead2 = SK_Colhead3 & "|P|M|S|" & SK_ColHead2
                If SK_HdrString <> "" Then
                    SK_ColHead2 = SK_HdrString & "|P|M|S|" & SK_ColHead2
                End If
                If Val(SK_ContdSet) > 0 Then
                    SK_Contd = "Contd..."
                    SK_CntdLen = Len(SK_Contd) + 5
                    SK_Contd = Space(Val(SK_ColStrWdth) - Val(SK_CntdLen)) & SK_Contd
                    SK_ColHead2 = SK_Contd & "|P|M|S|" & SK_ColHead2
                End If
                If Val(P_PageNo) > 0 Then
                    SK_Contd = "Page " & Val(SK_PageNo)
                    ' The final page of the last set never says "Contd..."; final pages of earlier
                    ' sets do while their number is below P_ToPage, since more columns follow.
                    If Val(SK_PageNo) < Val(P_ToPage) Then
                        If SK_K = UBound(SK_TabArray) Then
                            SK_Contd = SK_Contd
                        Else
                            SK_Contd = SK_Contd & "  Contd..."
                        End If
                    Else
                        SK_Contd = SK_Contd
                    End If
                    SK_CntdLen = Len(SK_Contd) + 5
                    SK_Contd = Space(Val(SK_ColStrWdth) - Val(SK_CntdLen)) & SK_Contd
                    SK_ColHead2 = SK_ColHead2 & "|P|M|S|" & SK_Contd
                    If Val(SK_ContdSet) = 0 Then
                        SK_ContdSet = 5
                        SK_PageLen = Val(SK_PageLen) - 1
                    End If
                End If
                ' For every set but the last, the page is padded with 10-space lines up to
                ' SK_PageLen, so it reaches full length before the next set's first page starts.
                ' For example, SK_PageLen 56 and 20 body lines add 36 blank lines.
                If SK_K < UBound(SK_TabArray) Then
                    If Val(SK_PageLen) > Val(SK_CalRow) Then
                        SK_TotRows = Val(SK_PageLen) - Val(SK_CalRow)
                        i = 0
                        Do While Not (i >= Val(SK_TotRows))
                            SK_ColHead2 = SK_ColHead2 & "|P|M|S|" & Space(10)
                            i = i + 1
                        Loop
                    End If
                End If
                ' A last blank line ends the page, which is added only inside the requested range;
                ' SK_PageNo is not raised here because the next set raises it when it starts.
                SK_ColHead2 = SK_ColHead2 & "|P|M|S|" & Space(10)
                If Val(SK_PageNo) >= Val(P_FromPage) And Val(SK_PageNo) <= Val(P_ToPage) Then
                    If SK_PrintTextPages_NET = "" Then
                        SK_PrintTextPages_NET = SK_ColHead2
                    Else
                        SK_PrintTextPages_NET = SK_PrintTextPages_NET & "|P|M|S|" & SK_ColHead2
                    End If
                End If
                SK_ColHead2 = ""
                SK_CalRow = 0
            End If
        Next SK_K
    End Function

End Class
