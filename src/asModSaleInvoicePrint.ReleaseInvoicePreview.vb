Option Strict Off
Option Explicit On

Imports ADODB
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Partial Module asModSaleInvoicePrint

	''' <summary>
	''' Fills the report's seven tables from the database, then shows it in a modal viewer or
	''' exports it and opens the file. P_Invno goes into the IN (...) clauses exactly as given, with
	''' no quoting, so the caller must pass ready SQL list text such as 5,7. The function's return
	''' value is never assigned.
	''' </summary>
	Public Function SK_ReleaseInvoicePreview(ByRef P_RptName As String, ByRef P_Invno As String, ByRef P_MTable As String, ByRef P_Dtable As String, Optional ByRef P_Type As Integer = 0, Optional ByRef P_PrtSetup As Integer = 0, Optional ByRef P_Papersize As Integer = 0, Optional ByRef P_Height As Integer = 0, Optional ByRef P_Width As Integer = 0, Optional ByRef P_Orientation As Integer = 0, Optional ByRef P_Top As Integer = 0, Optional ByRef P_Bottom As Integer = 0, Optional ByRef P_Left As Integer = 0, Optional ByRef P_Right As Integer = 0, Optional ByRef NoofCopies As Short = 0) As Object
		' Any failing statement is skipped. A query that fails to open leaves its report table
		' without data, and the report still gets printed or exported.
		On Error Resume Next
		'This Function use as a Print Report


		Dim Query As String = String.Empty
		Dim TMPSource As String
		Dim RepPath As String
		Dim RPath As String

		Dim Pcp As Integer
		Dim Conn As Connection
		Dim MRs As Recordset
		Dim PaDRs As Recordset
		Dim PcDRs As Recordset
		Dim Prs As Recordset
		Dim Srs As Recordset
		Dim Crs As Recordset
        Dim grs As Recordset
		Dim Varrs As Recordset
        Dim Pcopyrs As Recordset
		Dim Report As ReportDocument
		Dim MTable As Table
		Dim PaDTable As Table
		Dim PTable As Table
		Dim STable As Table
		Dim CTable As Table
		Dim Vartable As Table
		Dim PcopyTable As Table
        Dim ReportForm As Sk_FrmReport = New Sk_FrmReport
		Dim vForm As Sk_FrmReport = ReportForm
        Dim Copylst As String
        Dim Cntcopy As Integer
        Dim FsoObj As Object
        ' NoofCopies is read but not changed. A count of 0 or less falls to the else branch and
        ' gives '1'. For example, 2 gives '1','2', which later selects one Pcopymaster row per
        ' copy.
        Pcp = NoofCopies
        Copylst = ""
        If Val(Pcp) > 0 Then
            Cntcopy = 1
            Do While Val(Cntcopy) <= Val(Pcp)
                If Copylst = "" Then
                    Copylst = "'" & Cntcopy & "'"
                Else
                    Copylst = Copylst & ",'" & Cntcopy & "'"
                End If
                Cntcopy = Cntcopy + 1
            Loop
        Else
            Copylst = "'1'"
        End If
        Conn = New Connection
        MRs = New Recordset
        PaDRs = New Recordset
        PcDRs = New Recordset
        Prs = New Recordset
        Srs = New Recordset
        grs = New Recordset
        Crs = New Recordset
        Varrs = New Recordset
        Pcopyrs = New Recordset

        Conn.Open(ConnectionString)

		vForm.Text = "Print Preview"
		Report = Nothing
		Report = New ReportDocument
        ' The report template is loaded from the work area folder WArea, using the file name
        ' passed in.
        TMPSource = WArea & "\" & P_RptName
		Report.FileName = (TMPSource)
		' The report must have at least seven tables, in this order: master, detail, Party,
		' Product, Stock, Company and Pcopymaster. Tables(5) gets the Company recordset.
		MTable = Report.Database.Tables(0)
		PaDTable = Report.Database.Tables(1)
        PTable = Report.Database.Tables(2)
		STable = Report.Database.Tables(3)
		CTable = Report.Database.Tables(4)
		Vartable = Report.Database.Tables(5)
        PcopyTable = Report.Database.Tables(6)
        ' This correlated subquery counts the detail rows of the chosen invoices for each product.
        ' Both updates below use it, through an iif that turns a null count into 0, so they touch
        ' only products that appear on these invoices.
        Query = "Select Count(" & P_Dtable & ".Pno1) From " & P_Dtable & " Where " & P_Dtable & ".Pno1 = Product.Pno1 And " & P_Dtable & ".invno in (" & P_Invno & ")"
        ' compdetail is set to null first, so the next update rebuilds it from the current comp
        ' names. Without this step, names from earlier prints would remain.
        PaDRs.Open("UPDATE product INNER JOIN (prodcompdetail INNER JOIN [comp] ON prodcompdetail.compno = [comp].compno) ON product.pno1 = prodcompdetail.pno SET product.compdetail = null Where iif((" & Query & ") Is Not Null,(" & Query & "),0) > (0)", Conn, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic)
        ' When compdetail already holds text, the comp name is appended after ' + '. Otherwise the
        ' name starts the value.
        PaDRs.Open("UPDATE product INNER JOIN (prodcompdetail INNER JOIN [comp] ON prodcompdetail.compno = [comp].compno) ON product.pno1 = prodcompdetail.pno SET product.compdetail = iif(product.compdetail Is Not Null,product.compdetail + ' + ' + [comp].compname,[comp].compname) Where iif((" & Query & ") Is Not Null,(" & Query & "),0) > (0)", Conn, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic)
        MRs.Open("Select * From " & P_MTable & " Where Invno in (" & LTrim(RTrim(P_Invno)) & ")", Conn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        ' This pivots variety columns [1] to [15] by QFR. 'Q' or null goes to UV, 'F' to FUV and
        ' 'R' to RUV, and each branch fills the other two sets with zeros. Grouping then merges
        ' the branches into one row. For example, a Q row with [2]=4 and an R row with [2]=1 give
        ' UV2=4 and RUV2=1. invno is compared through Val, so the list must be numeric.
        Query = "SELECT invno, pno1, batchno, productPos,EntType, SUM(A) AS UV1, SUM(A1) AS UV2, SUM(A2) AS UV3, SUM(A3) AS UV4, SUM(A4) AS UV5, SUM(A5) AS UV6, SUM(A6) AS UV7, SUM(A7)AS UV8, SUM(A8) AS UV9, SUM(A9) AS UV10, SUM(A10) AS UV11, SUM(A11) AS UV12, SUM(A12) AS UV13, SUM(A13) AS UV14, SUM(A14) AS UV15, SUM(B) AS FUV1,SUM(B1) AS FUV2, SUM(B2) AS FUV3, SUM(B3) AS FUV4, SUM(B4) AS FUV5, SUM(B5) AS FUV6, SUM(B6) AS FUV7, SUM(B7) AS FUV8, SUM(B8) AS FUV9, SUM(B9)AS FUV10, SUM(B10) AS FUV11, SUM(B11) AS FUV12, SUM(B12) AS FUV13, SUM(B13) AS FUV14, SUM(B14) AS FUV15, SUM(C) AS RUV1, SUM(C1) AS RUV2, SUM(C2)AS RUV3, SUM(C3) AS RUV4, SUM(C4) AS RUV5, SUM(C5) AS RUV6, SUM(C6) AS RUV7, SUM(C7) AS RUV8, SUM(C8) AS RUV9, SUM(C9) AS RUV10, SUM(C10)AS RUV11, SUM(C11) AS RUV12, SUM(C12) AS RUV13, SUM(C13) AS RUV14, SUM(C14) AS RUV15 FROM (SELECT  invno, pno1, batchno, productPos,EntType, [1] AS A, [2] AS A1, [3] AS A2, [4] AS A3, [5] AS A4, [6] AS A5, [7] AS A6, [8] AS A7, [9] AS A8, [10] AS A9, [11] AS A10," & "[12] AS A11, [13] AS A12, [14] AS A13, [15] AS A14, 0 AS B, 0 AS B1, 0 AS B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, 0 AS B7, 0 AS B8, 0 AS B9, 0 AS B10," & "0 AS B11, 0 AS B12, 0 AS B13, 0 AS B14, 0 AS C, 0 AS C1, 0 AS C2, 0 AS C3, 0 AS C4, 0 AS C5, 0 AS C6, 0 AS C7, 0 AS C8, 0 AS C9, 0 AS C10, 0 AS C11, 0 AS C12, 0 AS C13, 0 AS C14 From InDetailVariety WHERE IIF(InDetailVariety.QFR IS NULL,'Q',InDetailVariety.QFR) = ('Q') AND (Val(invno) IN (" & P_Invno & "))Union All SELECT invno, pno1, batchno, productPos,EntType, 0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, 0 AS A6, 0 AS A7, 0 AS A8, 0 AS A9, 0 AS A10, 0 AS A11, 0 AS A12," & "0 AS A13, 0 AS A14, [1] AS B, [2] AS B1, [3] AS B2, [4] AS B3, [5] AS B4, [6] AS B5, [7] AS B6, [8] AS B7, [9] AS B8, [10] AS B9, [11] AS B10, [12] AS B11, [13] AS B12, [14] AS B13, [15] AS B14, 0 AS C, 0 AS C1, 0 AS C2, 0 AS C3, 0 AS C4, 0 AS C5, 0 AS C6, 0 AS C7, 0 AS C8, 0 AS C9, 0 AS C10, 0 AS C11," & "0 AS C12, 0 AS C13, 0 AS C14 FROM InDetailVariety InDetailVariety_2 WHERE (QFR = 'F') AND (Val(invno) IN (" & P_Invno & ")) Union All SELECT invno, pno1, batchno, productPos,EntType, 0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, 0 AS A6, 0 AS A7, 0 AS A8, 0 AS A9, 0 AS A10, 0 AS A11, 0 AS A12," & "0 AS A13, 0 AS A14, 0 AS B, 0 AS B1, 0 AS B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, 0 AS B7, 0 AS B8, 0 AS B9, 0 AS B10, 0 AS B11, 0 AS B12, 0 AS B13," & "0 AS B14, [1] AS C, [2] AS C1, [3] AS C2, [4] AS C3, [5] AS C4, [6] AS C5, [7] AS C6, [8] AS C7, [9] AS C8, [10] AS C9, [11] AS C10, [12] AS C11, [13] AS C12," & "[14] AS C13, [15] AS C14 FROM InDetailVariety InDetailVariety_1 WHERE (QFR = 'R') AND (Val(invno) IN (" & P_Invno & "))) derivedtbl_1 GROUP BY invno, pno1, batchno, productPos,EntType"

        ' Query is reused here, and its pivot text is embedded as AA. Detail lines are matched on
        ' productPos, batchno, pno1 and the numeric invoice number. A line with no variety row
        ' gets EntType 31201 through the IIF, so it is kept. Lines whose variety EntType is
        ' anything other than 31201 are dropped.
        Query = "Select " & P_Dtable & ".*,AA.UV1 As UV1,AA.UV2 As UV2, AA.UV3 As UV3,AA.UV4 As UV4,AA.UV5 As UV5,AA.UV6 As UV6,AA.UV7 As UV7,AA.UV8 As UV8,AA.UV9 As UV9,AA.UV10 As UV10,  AA.UV11 As UV11,AA.UV12 As UV12,AA.UV13 As UV13,AA.UV14 As UV14,AA.UV15 As UV15,AA.FUV1 As FUV1,AA.FUV2 As FUV2,AA.FUV3 As FUV3,AA.FUV4 As FUV4,AA.FUV5 As FUV5,  AA.FUV6 As FUV6,AA.FUV7 As FUV7,AA.FUV8 As FUV8,AA.FUV9 As FUV9,AA.FUV10 As FUV10,AA.FUV11 As FUV11,AA.FUV12 As FUV12,AA.FUV13 As FUV13,AA.FUV14 As FUV14,AA.FUV15 As FUV15,  AA.RUV1 As RUV1,AA.RUV2 As RUV2,AA.RUV3 As RUV3,AA.RUV4 As RUV4,AA.RUV5 As RUV5,AA.RUV6 As RUV6,AA.RUV7 As RUV7,AA.RUV8 As RUV8,AA.RUV9 As RUV9,AA.RUV10 As RUV10, AA.RUV11 As RUV11,AA.RUV12 As RUV12,AA.RUV13 As RUV13,AA.RUV14 As RUV14,AA.RUV15 As RUV15 From  (" & P_Dtable & " LEFT JOIN (" & Query & ") AS AA ON (" & P_Dtable & ".productPos=AA.productPos)  AND (" & P_Dtable & ".batchno=AA.batchno) AND (" & P_Dtable & ".pno1=AA.pno1) AND (" & P_Dtable & ".Invno=Val(AA.INVNO))) Where " & P_Dtable & ".Invno in (" & LTrim(RTrim(P_Invno)) & ") AND IIF(AA.EntType IS NOT NULL,AA.EntType,31201)=(31201)"

        PaDRs.Open(Query, Conn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        Prs.Open("Select * From Party", Conn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
		Srs.Open("Select * From Product", Conn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
		Crs.Open("Select * From Stock", Conn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        grs.Open("Select * From Company", Conn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        ' One Pcopymaster row is selected per copy number in Copylst, so the report can repeat its
        ' content once for each copy.
        Pcopyrs.Open("Select * From Pcopymaster Where Val(Pcopyno) In (" & Copylst & ")", Conn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        MTable.SetDataSource(MRs)
        PaDTable.SetDataSource(PaDRs)
        PTable.SetDataSource(Prs)
		STable.SetDataSource(Srs)
		CTable.SetDataSource(Crs)
        Vartable.SetDataSource(grs)
        PcopyTable.SetDataSource(Pcopyrs)
        ' Verification and refresh run only after every table has its data source. Calling them
        ' earlier would use the template's own data.
        Report.VerifyDatabase()
        Report.Refresh()

        ' Paper size 256 is replaced by 0. Orientation 1 sets portrait and 2 sets landscape. Any
        ' other value keeps the template's orientation.
        Report.PrintOptions.PaperSize = P_Papersize
		If P_Papersize = "256" Then
            Report.PrintOptions.PaperSize = 0
        End If

        If P_Orientation = 1 Then
            Report.PrintOptions.PaperOrientation = CrystalDecisions.Shared.PaperOrientation.Portrait
        End If
        If P_Orientation = 2 Then
            Report.PrintOptions.PaperOrientation = CrystalDecisions.Shared.PaperOrientation.Landscape
        End If

        ' Only margins greater than 0 are converted from inches and replaced, and the others keep
        ' the template values. The edited copy takes effect only through ApplyPageMargins.
        Dim Margins As PageMargins = Report.PrintOptions.PageMargins
        With Margins
            If P_Top > 0 Then .topMargin = Sk_ConvInchtoPixel(P_Top)
            If P_Bottom > 0 Then .bottomMargin = Sk_ConvInchtoPixel(P_Bottom)
            If P_Left > 0 Then .leftMargin = Sk_ConvInchtoPixel(P_Left)
            If P_Right > 0 Then .rightMargin = Sk_ConvInchtoPixel(P_Right)
        End With
        Report.PrintOptions.ApplyPageMargins(Margins)
        ' The printer comes from the shared PrinterNamejk value, not from a parameter.
        Report.PrintOptions.PrinterName = PrinterNamejk

        ' Type 0 blocks on the viewer dialog at 100% zoom. Any other type is passed to
        ' Sk_ExportCrystalReport with the title REL- plus the invoice list. A non-blank returned
        ' path is then opened with show command 3.
        If P_Type = 0 Then
            vForm.Sk_CViewer.ReportSource = Report
            vForm.Sk_CViewer.Zoom(100)
            vForm.ShowDialog()
        Else
            RepPath = "REL-" & P_Invno
            RPath = Sk_ExportCrystalReport(Report, P_Type, RepPath, 1)
            If LTrim(RTrim(RPath)) <> "" Then
                ShellExecute((ReportForm.Handle.ToInt32), "Open", RPath, Nothing, Nothing, 3)
            End If
        End If

        ' Every recordset and the connection are closed before the report document is closed and
        ' disposed.
        MRs.Close()
        PaDRs.Close()
        Prs.Close()
        Srs.Close()
        Crs.Close()
        grs.Close()
        Pcopyrs.Close()
        Conn.Close()
        Report.Close()
        Report.Dispose()
        ' This copy runs after the report document is closed and disposed. If Sk_TempReport.rpt
        ' exists, it overwrites the template file in the work area and is then deleted.
        If Sk_FileExists("Sk_TempReport.rpt") Then
            FsoObj = CreateObject("Scripting.FilesystemObject")
            TMPSource = WArea & "\Sk_TempReport.rpt"
            RepPath = WArea & "\" & P_RptName
            FsoObj.CopyFile(TMPSource, RepPath)
            FsoObj.DeleteFile(TMPSource)
        End If
        ' The form is closed and disposed whether it was shown or used only as the ShellExecute
        ' window handle.
        vForm = Nothing
        ReportForm.Close()
        ReportForm.Dispose()
	End Function
End Module
