' Builds a print preview of the selected part of a flex grid. It turns the grid into fixed-width
' text lines, writes one GridData record per grid row and shows a report bound to that table.
' Column widths are converted to character counts from the font size, and the chosen columns are
' split into groups that fit the page width. Each group gets its own padded header line and its
' own pass over the rows. Cell back colors steer the layout: red or zero-width cells in row 1
' decide which columns print, magenta columns go on a second line under the preceding column,
' yellow cells print bold and blue rows print as a dashed rule. Afterwards GridData and the
' company table are opened as recordsets, bound in order to the report's tables and shown in a
' modal viewer, then closed.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports ADODB
Partial Friend Class PrintDialog
	Inherits System.Windows.Forms.Form
	Sub RG_FormattedGridPrintPreview_171019(ByVal P_RptName As String, ByVal P_Tgt As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid, ByVal P_ReportTitle As String, Optional ByVal P_CompanyHeader As Long = 0, Optional ByVal P_ReportHeader As Long = 0, Optional ByVal P_PageFooter As Long = 0, Optional ByVal P_NoofPages As Long = 0, Optional ByVal P_ReportDateTime As Long = 0, Optional ByVal P_ReportDatetimeLocation As String = "", Optional ByVal P_Font As Long = 0, Optional ByVal P_Orientation As Long = 0)
		' Any runtime error shows its description in a message box, and Resume Next carries on
		' with the statement after the one that failed, so a failure inside a loop does not stop
		' the rest of the preview.
		On Error GoTo EER
		Dim MCharWid As Object
        Dim P_CharLen As Object
        Dim CalWid As Long
        Dim M_CharLen As Object
        Dim Chkover As Object
        Dim MCalWid As Object
        Dim MOverCharLen As Object
        Dim MOverColPos As Object
        Dim M_FromRowNo As Object
        Dim M_ToRowNo As Object
        Dim M_LineLen As Object
        Dim m_DataStr As Object
        Dim M_Data As Object
        Dim m_Str As String
        Dim m_OverColNo As Object
        Dim m_MGrDatStr As Object
        Dim m_HeadStr As Object
        Dim m_MSpcLen As Object
        Dim m_VarStr As Object
        Dim m_DataLen As Object
        Dim m_SpcLen As Object
        Dim M_ColList As Object
        Dim M_OverWriteData As Object
        Dim m_SpcInsert As Object
        Dim Overflag As Object
        Dim OverwriteCol As Object
        Dim StrColList As String
        Dim FromColNo As Object
        Dim StrData() As String
        Dim ColData As Object
        Dim ColDataLen As Object
        Dim M_ColNo As Object
        Dim OverColPos As Object
        Dim M_ColInc As Object
        Dim SubPClen As Object
        Dim M_KeepLen As Object
        Dim M_KeptStr As Object

		Dim Rst_Temp As New ADODB.Recordset
		Dim Rst_Comp As New ADODB.Recordset
		Dim RepFormName As Object

		' Empties GridData first so the report only sees rows written by this call. Opening a
		' recordset on a DELETE runs the statement, and the State check closes it only if it came
		' back open.
		Rst_Temp.Open("Delete * From GridData", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
		If Rst_Temp.State = 1 Then Rst_Temp.Close()

		' Kept open with a pessimistic lock for the AddNew/Update pairs below, and closed only at
		' the very end.
		Rst_Temp.Open("Select * From GridData", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockPessimistic)

		' Extra width, in twips, added to every column when the font is larger than 8. For
		' example, font 10 adds (10-8)*100 = 200 and font 14 adds (14-8)*120 = 720.
		CalWid = 0
		If P_Font > 8 Then
			If P_Font > 12 Then
				CalWid = (P_Font - 8) * 120
			Else
				CalWid = (P_Font - 8) * 100
			End If
		End If

		' Point size used as the divisor when converting twips to characters; a zero font means
		' size 8.
		If P_Font = 0 Then
			MCharWid = 8
		Else
			MCharWid = P_Font
		End If

		' Character budget for one printed line: 120 normally, 210 when P_Orientation is 2, which
		' the report later prints in landscape.
		P_CharLen = 120
		If P_Orientation = 2 Then
			P_CharLen = 210
		End If

		M_CharLen = (Val(P_CharLen) * 1000) / Val(MCharWid)
		M_CharLen = Fix(Val(M_CharLen))

		' Row and Col are read before any loop moves the current cell, because the loops below
		' keep reassigning P_Tgt.Row and P_Tgt.Col. Swapping the values keeps the range ascending
		' whichever way the selection was dragged.
		M_FromRowNo = P_Tgt.Row
		M_ToRowNo = P_Tgt.RowSel
		If Val(M_FromRowNo) > Val(M_ToRowNo) Then
			M_FromRowNo = P_Tgt.RowSel
			M_ToRowNo = P_Tgt.Row
		End If
		M_ColNo = P_Tgt.Col
		M_ColInc = P_Tgt.ColSel
		OverColPos = 0

		' When the selection covers one row, the data rows 1 to Rows - 1 print instead, leaving
		' out header row 0.
		If Val(M_FromRowNo) = Val(M_ToRowNo) Then
			M_FromRowNo = 1
			M_ToRowNo = P_Tgt.Rows - 1
		End If

		' A single-column selection prints every column, from 0 to Cols - 1.
		If Val(M_ColNo) = Val(M_ColInc) Then
			M_ColNo = 0
			M_ColInc = P_Tgt.Cols - 1
		End If

		Dim CntI As Integer
		' Picks the column mode from row 1. If any selected column has a red row-1 cell,
		' OverColPos becomes 5 and only red columns (plus fixed ones) print. The later checks
		' against OverColPos depend on this value.
		For CntI = M_ColNo To M_ColInc
			P_Tgt.Row = 1
			P_Tgt.Col = CntI
			If P_Tgt.CellBackColor = System.Drawing.Color.Red Then
				OverColPos = 5
				Exit For
			End If
		Next CntI

		' Without red columns, a zero-width column switches to mode 6, where only columns wider
		' than zero print. If neither is found, mode stays 0 and every column prints.
		If OverColPos = 0 Then
			For CntI = M_ColNo To M_ColInc
				P_Tgt.Row = 1
				P_Tgt.Col = CntI
                If P_Tgt.get_ColWidth(CntI) = 0 Then
                    OverColPos = 6
                    Exit For
                End If
            Next CntI
        End If

        MOverCharLen = 0
        FromColNo = M_ColNo
        ' Splits the selected columns into page-width groups stored as "from-to" pairs in
        ' m_SpcInsert. Each printed column counts Fix((ColWidth + CalWid) / (MCharWid * 14))
        ' characters. For example, at font 0 a 1500-twip column is Fix(1500/112) = 13, so nine
        ' columns total 117 and the tenth reaches 130 > 120; group "0-8" closes and column 9
        ' starts the next group with 13. Columns that do not print add nothing to the total but
        ' still sit inside a group's index range.
        For CntI = M_ColNo To M_ColInc
            P_Tgt.Row = 1
            P_Tgt.Col = CntI
            If OverColPos = 0 Or P_Tgt.CellBackColor = System.Drawing.Color.Red Or (P_Tgt.get_ColWidth(CntI) > 0 And OverColPos = 6) Or CntI <= P_Tgt.FixedCols - 1 Then
                MCalWid = P_Tgt.get_ColWidth(CntI) + CalWid
                ' A width below zero is treated as 1000 twips before conversion.
                If MCalWid <= -1 Then MCalWid = 1000
                MOverCharLen = MCalWid / (MCharWid * 14)
                MOverCharLen = Fix(Val(MOverCharLen))
                m_DataLen = Val(m_DataLen) + Val(MOverCharLen)
                ' When the total hits the budget exactly, the current column ends the group. When
                ' it overshoots, the current column moves to the next group and its own width
                ' seeds the new total.
                If Val(m_DataLen) = Val(P_CharLen) Then
                    MOverColPos = CntI
                    M_Data = Val(FromColNo) & "-" & Val(MOverColPos)
                    FromColNo = CntI + 1
                    m_DataLen = 0
                    m_SpcLen = 0
                    If m_SpcInsert = "" Then
                        m_SpcInsert = M_Data
                    Else
                        m_SpcInsert = m_SpcInsert & "," & M_Data
                    End If
                ElseIf Val(m_DataLen) > Val(P_CharLen) Then
                    MOverColPos = CntI - 1
                    M_Data = Val(FromColNo) & "-" & Val(MOverColPos)
                    FromColNo = CntI
                    m_DataLen = MOverCharLen
                    m_SpcLen = 0
                    If m_SpcInsert = "" Then
                        m_SpcInsert = M_Data
                    Else
                        m_SpcInsert = m_SpcInsert & "," & M_Data
                    End If
                End If
            End If
            m_SpcLen = m_SpcLen + 1
        Next CntI

        ' After the loop CntI is one past M_ColInc, so the final group runs up to the last
        ' selected column. It is added only if columns remain after the last closed group.
        MOverColPos = CntI - 1
        M_Data = Val(FromColNo) & "-" & Val(MOverColPos)
        m_DataLen = 0
        m_SpcLen = 0
        If Val(FromColNo) <= Val(MOverColPos) Then
            If m_SpcInsert = "" Then
                m_SpcInsert = M_Data
            Else
                m_SpcInsert = m_SpcInsert & "," & M_Data
            End If
        End If

        M_ColList = Split(m_SpcInsert, ",")
        Dim CntJ As Object
        ' Each column group gets its own header string and its own full pass over the selected
        ' rows, so a grid split into two groups produces two records per row.
        For CntJ = LBound(M_ColList) To UBound(M_ColList)
            M_Data = Split(M_ColList(CntJ), "-")
            M_ColNo = Val(M_Data(0))
            M_ColInc = Val(M_Data(1))
            m_DataStr = ""
            M_OverWriteData = ""
            StrColList = ""
            ' Builds the header line from row-0 captions of the printing columns, each fitted to
            ' exactly Chkover characters. StrColList records which columns the row pass must
            ' visit.
            For CntI = M_ColNo To M_ColInc
                P_Tgt.Row = 1
                P_Tgt.Col = CntI
                If OverColPos = 0 Or P_Tgt.CellBackColor = System.Drawing.Color.Red Or (P_Tgt.get_ColWidth(CntI) > 0 And OverColPos = 6) Or CntI <= P_Tgt.FixedCols - 1 Then
                    MCalWid = CalWid + P_Tgt.get_ColWidth(CntI)
                    If MCalWid <= -1 Then MCalWid = 1000
                    Chkover = MCalWid / (MCharWid * 14)
                    Chkover = Fix(Val(Chkover))
                    ColData = LTrim(RTrim(P_Tgt.get_TextMatrix(0, CntI)))
                    ColDataLen = (Len(Trim(ColData)))
                        ' Alignment 7 is padded on the left, other alignments on the right. With
                        ' Chkover 10 and caption "Amount" (6), this gives three spaces, "Amount"
                        ' and one space, or "Amount" and four spaces. A caption of 10 or more
                        ' characters is cut to 8 between two spaces, or to 9 plus a space.
                        If P_Tgt.get_ColAlignment(CntI) = 7 Then
                            If ColDataLen >= Chkover Then
                                OverwriteCol = Space(1) & VB.Left(ColData, Chkover - 2) & Space(1)
                            Else
                                OverwriteCol = Space(Chkover - ColDataLen - 1) & ColData & Space(1)
                            End If
                        Else
                            If ColDataLen >= Chkover Then
                                OverwriteCol = VB.Left(ColData, Chkover - 1) & Space(1)
                            Else
                                OverwriteCol = ColData & Space(Chkover - ColDataLen)
                            End If
                        End If
                    If M_OverWriteData = "" Then
                        M_OverWriteData = OverwriteCol
                    Else
                        M_OverWriteData = M_OverWriteData & OverwriteCol
                    End If
                    If StrColList = "" Then
                        StrColList = CntI.ToString
                    Else
                        StrColList = StrColList & "," & CntI.ToString
                    End If
                ElseIf P_Tgt.CellBackColor = System.Drawing.Color.Magenta Then
                    ' Columns with a magenta row-1 cell do not print in their own slot, but are
                    ' still listed so that the row pass can place their text on the second line.
                    If StrColList = "" Then
                        StrColList = CntI.ToString
                    Else
                        StrColList = StrColList & "," & CntI.ToString
                    End If
                End If
            Next CntI
            ' Writes one record per selected row for this group. Each row's text is rebuilt from
            ' scratch and cleared again after Update.
            For CntI = M_FromRowNo To M_ToRowNo
                Rst_Temp.AddNew()
                ' The row's first non-fixed cell decides whether the whole row is a separator. A
                ' blue cell prints a dashed line of 80 characters for orientation 1, 120 for
                ' orientation 2 and 50 otherwise.
                P_Tgt.Col = P_Tgt.FixedCols
                P_Tgt.Row = CntI
                Overflag = 0
                If P_Tgt.CellBackColor = System.Drawing.Color.Blue Then
                    If P_Orientation = 1 Then
                        m_Str = New String("-"c, 80)
                    ElseIf P_Orientation = 2 Then
                        m_Str = New String("-"c, 120)
                    Else
                        m_Str = New String("-"c, 50)
                    End If
                    If m_DataStr = "" Then
                        m_DataStr = m_Str
                    Else
                        m_DataStr = m_DataStr & "<BR>" & m_Str
                    End If
                Else
                    ' Per-row buffers. m_HeadStr holds the main line, m_MGrDatStr the second line
                    ' and m_MSpcLen flags that the second line is used. m_VarStr remembers the
                    ' width of the last column written to the main line.
                    m_HeadStr = ""
                    m_MSpcLen = 0
                    m_MGrDatStr = ""
                    m_VarStr = 0
                    StrData = Split(StrColList, ",")
                    Dim CntN As Integer
                    For CntN = LBound(StrData) To UBound(StrData)
                        m_OverColNo = Val(StrData(CntN))
                        MCalWid = CalWid + P_Tgt.get_ColWidth(m_OverColNo)
                        If MCalWid <= -1 Then MCalWid = 1000
                        Chkover = MCalWid / (MCharWid * 14)
                        Chkover = Fix(Val(Chkover))
                        P_Tgt.Row = CntI
                        P_Tgt.Col = m_OverColNo
                        ' Yellow cells print bold using the same fitting rules as the header. Only
                        ' the row's own cell color is checked here; the other branches look at row
                        ' 1.
                        If P_Tgt.CellBackColor = System.Drawing.Color.Yellow Then
                            If OverColPos = 0 Then
                                ColData = LTrim(RTrim(P_Tgt.get_TextMatrix(CntI, m_OverColNo)))
                                ColDataLen = (Len(Trim(ColData)))
                                    If P_Tgt.get_ColAlignment(m_OverColNo) = 7 Then
                                        If ColDataLen >= Chkover Then
                                            OverwriteCol = RG_FillSpace(1) & VB.Left(ColData, Chkover - 2) & RG_FillSpace(1)
                                        Else
                                            OverwriteCol = RG_FillSpace(Chkover - ColDataLen - 1) & ColData & RG_FillSpace(1)
                                        End If
                                    Else
                                        If ColDataLen >= Chkover Then
                                            OverwriteCol = VB.Left(ColData, Chkover - 1) & RG_FillSpace(1)
                                        Else
                                            OverwriteCol = ColData & RG_FillSpace(Chkover - ColDataLen)
                                        End If
                                    End If
                                OverwriteCol = "<b>" & OverwriteCol & "</b>"
                                If m_HeadStr = "" Then
                                    m_HeadStr = OverwriteCol
                                Else
                                    m_HeadStr = m_HeadStr & OverwriteCol
                                End If
                                m_VarStr = Chkover
                            Else
                                ' In modes 5 and 6 a yellow cell still prints only if its column
                                ' qualifies by its row-1 color or width. This test uses
                                ' m_OverColNo <= FixedCols, which also admits the first non-fixed
                                ' column.
                                P_Tgt.Row = 1
                                P_Tgt.Col = m_OverColNo
                                If (OverColPos <> 0 And P_Tgt.CellBackColor = System.Drawing.Color.Red) Or (P_Tgt.get_ColWidth(m_OverColNo) > 0 And OverColPos = 6) Or m_OverColNo <= P_Tgt.FixedCols Then
                                    ColData = LTrim(RTrim(P_Tgt.get_TextMatrix(CntI, m_OverColNo)))
                                    ColDataLen = (Len(Trim(ColData)))
                                        If P_Tgt.get_ColAlignment(m_OverColNo) = 7 Then
                                            If ColDataLen >= Chkover Then
                                                OverwriteCol = RG_FillSpace(1) & VB.Left(ColData, Chkover - 2) & RG_FillSpace(1)
                                            Else
                                                OverwriteCol = RG_FillSpace(Chkover - ColDataLen - 1) & ColData & RG_FillSpace(1)
                                            End If
                                        Else
                                            If ColDataLen >= Chkover Then
                                                OverwriteCol = VB.Left(ColData, Chkover - 1) & RG_FillSpace(1)
                                            Else
                                                OverwriteCol = ColData & RG_FillSpace(Chkover - ColDataLen)
                                            End If
                                        End If
                                    OverwriteCol = "<b>" & OverwriteCol & "</b>"
                                    If m_HeadStr = "" Then
                                        m_HeadStr = OverwriteCol
                                    Else
                                        m_HeadStr = m_HeadStr & OverwriteCol
                                    End If
                                    m_VarStr = Chkover
                                End If
                            End If
                        Else
                            ' For non-yellow cells the column is judged by its row-1 color, with
                            ' the same inclusion test as the grouping pass. P_Tgt.Row stays at 1
                            ' for the magenta and red checks that follow.
                            P_Tgt.Row = 1
                            P_Tgt.Col = m_OverColNo
                            If OverColPos = 0 Or P_Tgt.CellBackColor = System.Drawing.Color.Red Or (P_Tgt.get_ColWidth(m_OverColNo) > 0 And OverColPos = 6) Or m_OverColNo <= P_Tgt.FixedCols - 1 Then
                                ColData = LTrim(RTrim(P_Tgt.get_TextMatrix(CntI, m_OverColNo)))
                                ' One Replace pass turns each pair of spaces into one, so runs
                                ' shrink rather than vanish. For example, "A   B" with three
                                ' spaces becomes "A  B" with two.
                                If (InStr(ColData, Space(2))) > 0 Then
                                    ColData = Replace(ColData, Space(2), Space(1))
                                End If
                                ColDataLen = (Len(Trim(ColData)))
                                    If P_Tgt.get_ColAlignment(m_OverColNo) = 7 Then
                                        If ColDataLen >= Chkover Then
                                            OverwriteCol = RG_FillSpace(1) & VB.Left(ColData, Chkover - 2) & RG_FillSpace(1)
                                        Else
                                            OverwriteCol = RG_FillSpace(Chkover - ColDataLen - 1) & ColData & RG_FillSpace(1)
                                        End If
                                    Else
                                        If ColDataLen >= Chkover Then
                                            OverwriteCol = VB.Left(ColData, Chkover - 1) & RG_FillSpace(1)
                                        Else
                                            OverwriteCol = ColData & RG_FillSpace(Chkover - ColDataLen)
                                        End If
                                    End If
                                If m_HeadStr = "" Then
                                    m_HeadStr = OverwriteCol
                                Else
                                    m_HeadStr = m_HeadStr & OverwriteCol
                                End If
                                m_VarStr = Chkover
                            Else
                                ' A magenta column's text goes on the second line under the column
                                ' printed just before it, fitted to that column's width
                                ' (m_VarStr). Text longer than the width is cut to width minus one
                                ' plus a space; text of exactly that length fills it with no
                                ' trailing space.
                                If P_Tgt.CellBackColor = System.Drawing.Color.Magenta Then
                                    If OverColPos > 0 Then
                                        SubPClen = m_VarStr
                                        ColData = LTrim(RTrim(P_Tgt.get_TextMatrix(CntI, m_OverColNo)))
                                        ColDataLen = (Len(Trim(ColData)))
                                        If ColDataLen > SubPClen Then
                                            OverwriteCol = VB.Left(ColData, SubPClen - 1) & RG_FillSpace(1)
                                        Else
                                            OverwriteCol = ColData & RG_FillSpace(SubPClen - ColDataLen)
                                        End If
                                        If m_MGrDatStr = "" Then
                                            m_MGrDatStr = OverwriteCol
                                        Else
                                            ' Replaces the last SubPClen characters of the second
                                            ' line with the magenta text. For example, if the
                                            ' second line ends in 10 blanks padded for a red
                                            ' column and the text is "Note", those blanks become
                                            ' "Note" plus six spaces, lined up under the red
                                            ' column's text.
                                            M_LineLen = Len(m_MGrDatStr)
                                            M_KeepLen = M_LineLen - SubPClen
                                            M_KeptStr = VB.Left(m_MGrDatStr, M_KeepLen)
                                            m_MGrDatStr = M_KeptStr & OverwriteCol
                                        End If
                                        m_MSpcLen = 5
                                    End If
                                End If
                            End If
                            ' In modes 5 and 6, every red column pads the second line with blanks
                            ' of its own width. This keeps later magenta text aligned with the
                            ' main line.
                            If OverColPos > 0 And P_Tgt.CellBackColor = System.Drawing.Color.Red Then
                                If m_MGrDatStr = "" Then
                                    m_MGrDatStr = RG_FillSpace(Chkover)
                                Else
                                    m_MGrDatStr = m_MGrDatStr & RG_FillSpace(Chkover)
                                End If
                            End If
                        End If
                    Next CntN
                    ' The main line goes first; the second line is appended after a "<BR>"
                    ' separator only when some magenta column filled it.
                    If m_DataStr = "" Then
                        m_DataStr = m_HeadStr
                    Else
                        m_DataStr = m_DataStr & "<BR>" & m_HeadStr
                    End If
                    If Val(m_MSpcLen) > 0 And OverColPos > 0 Then
                        If m_DataStr = "" Then
                            m_DataStr = m_MGrDatStr
                        Else
                            m_DataStr = m_DataStr & "<BR>" & m_MGrDatStr
                        End If
                    End If
                End If

                ' Sno is the grid row index, so when several column groups exist the same Sno
                ' appears once per group. Header carries the group's caption line, repeated on
                ' every record of that group.
                Rst_Temp.Fields("Sno").Value = Val(CntI)
                Rst_Temp.Fields("Griddata").Value = m_DataStr
                Rst_Temp.Fields("Header").Value = M_OverWriteData

                ' Each optional flag is stored as a Boolean on every record: zero gives False and
                ' any other value gives True.
                If P_CompanyHeader = 0 Then
                    Rst_Temp.Fields("CompanyHeader").Value = False
                Else
                    Rst_Temp.Fields("CompanyHeader").Value = True
                End If

                If P_ReportHeader = 0 Then
                    Rst_Temp.Fields("ReportHeader").Value = False
                Else
                    Rst_Temp.Fields("ReportHeader").Value = True
                End If

                If P_PageFooter = 0 Then
                    Rst_Temp.Fields("PageFooter").Value = False
                Else
                    Rst_Temp.Fields("PageFooter").Value = True
                End If

                If P_NoofPages = 0 Then
                    Rst_Temp.Fields("Noofpages").Value = False
                Else
                    Rst_Temp.Fields("Noofpages").Value = True
                End If

                If P_ReportDateTime = 0 Then
                    Rst_Temp.Fields("Reportdatetime").Value = False
                Else
                    Rst_Temp.Fields("Reportdatetime").Value = True
                End If

                ' The location is written only when it is not blank; otherwise the field keeps
                ' whatever AddNew gives it.
                If LTrim(RTrim(P_ReportDatetimeLocation)) <> "" Then
                    Rst_Temp.Fields("ReportdatetimeLocation").Value = P_ReportDatetimeLocation
                End If

                ' Clearing here makes the next row start with an empty string, so the "<BR>" joins
                ' above never carry text over from another row.
                m_DataStr = ""
                Rst_Temp.Update()
            Next CntI
        Next CntJ

		Dim Rs() As ADODB.Recordset
		Dim GridSql As String
		Dim Cst As String
        Dim JoinedSql As String

		GridSql = String.Empty
		Cst = String.Empty

		' The two queries are joined with "::" and split again, which yields exactly two
		' recordsets in this order: GridData first, then company.
		GridSql = "Select * From GridData"
		Cst = "SELECT * FROM company"

		JoinedSql = ""
		JoinedSql = GridSql & "::" & Cst

		Dim Strarray() As String
		Strarray = Split(JoinedSql, "::")
		Dim J As Integer
		J = UBound(Strarray)

		ReDim Rs(J)

        ' These recordsets are opened only after every GridData record has been updated, so the
        ' report reads the rows just written.
        For CntI = LBound(Strarray) To UBound(Strarray)
            Rs(CntI) = New ADODB.Recordset
            Rs(CntI).Open(Strarray(CntI), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        Next CntI

        ' The report file must be in the application's startup folder. Its text object "Text6"
        ' receives the title.
        RepFormName = Application.StartupPath & "\" & P_RptName

        Dim Report As ReportDocument
        Report = New ReportDocument
        Report.FileName = RepFormName

        Dim TabHead As CrystalDecisions.CrystalReports.Engine.TextObject
        TabHead = Report.ReportDefinition.ReportObjects("Text6")
        TabHead.Text = P_ReportTitle

        Dim j1 As Integer
        ' Report tables are bound by position to Rs, so the report's first table gets GridData and
        ' its second gets company. A report with more than two tables would index past the end of
        ' Rs.
        For j1 = 0 To Report.Database.Tables.Count - 1
            Report.Database.Tables(j1).SetDataSource(Rs(j1))
        Next

        ' Verifying and refreshing after binding makes the report use the recordsets just
        ' attached.
        Report.VerifyDatabase()
        Report.Refresh()

        Dim FrmRpt As New Sk_FrmReport
        With FrmRpt
            ' Orientation 2 prints in landscape, matching the 210-character line budget; any other
            ' value prints in portrait.
            If P_Orientation = 2 Then
                Report.PrintOptions.PaperOrientation = PaperOrientation.Landscape
            Else
                Report.PrintOptions.PaperOrientation = PaperOrientation.Portrait
            End If
            .Sk_CViewer.ReportSource = Report
            .Sk_CViewer.Zoom(100)
            .ShowDialog()
        End With
        ' ShowDialog blocks until the viewer closes, so the report and recordsets are closed only
        ' after the user has finished with the preview.
        FrmRpt.Dispose()
        Report.Close()
        Report.Dispose()
        For CntI = LBound(Rs) To UBound(Rs)
            If Rs(CntI).State = 1 Then Rs(CntI).Close()
        Next CntI
        If Rst_Temp.State = 1 Then Rst_Temp.Close()
        Exit Sub
EER:
        MsgBox(Err.Description)
        Resume Next
    End Sub

End Class
