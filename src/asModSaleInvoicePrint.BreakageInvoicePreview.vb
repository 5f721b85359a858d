Imports ADODB
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Partial Module asModSaleInvoicePrint


    Public Function SK_BreakageInvoicePreview(ByRef P_RptName As String, ByRef P_Invno As String, ByRef P_MTable As String, ByRef P_Dtable As String, Optional ByRef P_Type As Integer = 0, Optional ByRef P_PrtSetup As Integer = 0, Optional ByRef P_Papersize As Integer = 0, Optional ByRef P_Height As Integer = 0, Optional ByRef P_Width As Integer = 0, Optional ByRef P_Orientation As Integer = 0, Optional ByRef P_Top As Integer = 0, Optional ByRef P_Bottom As Integer = 0, Optional ByRef P_Left As Integer = 0, Optional ByRef P_Right As Integer = 0, Optional ByRef NoofCopies As Short = 0)
        ' On Error Resume Next lets every statement that raises an error be skipped with execution
        ' going on to the next one. So the report setup, the viewer or export, and the cleanup at
        ' the end all still run if an earlier query or data-source step fails.
        On Error Resume Next
        Dim w As String = String.Empty
        Dim FilePathO, FilePathN, ReportPath, PdfFilename, SkQry As String
        Dim CopiesNo As Integer
        Dim PNo As String
        Dim i As Integer
        Dim Report As ReportDocument

        Dim SkCnn As Connection
        Dim SkRs1, SkRs2, SkRs3, SkRs4, SkRs5, SkRs6, SkRs7, SkRs8, SkRs9 As Recordset

        Dim SkTb1, SkTb2, SkTb3, SkTb5, SkTb6, SkTb7, SkTb8 As Table

        Dim ReportForm As New Sk_FrmReport
        Dim SkReportView As Sk_FrmReport = ReportForm
        Dim FsoF As Object

        ' PNo becomes a quoted list of copy numbers for the Pcopymaster filter. NoofCopies = 3
        ' gives "'1','2','3'", and zero or a negative count gives "'1'", so at least one copy row
        ' is always requested.
        CopiesNo = NoofCopies
        PNo = ""
        If Val(CopiesNo) > 0 Then
            For i = 1 To CopiesNo
                If PNo = "" Then
                    PNo = "'" & i & "'"
                Else
                    PNo = PNo & ",'" & i & "'"
                End If
            Next i
        Else
            PNo = "'" & 1 & "'"
        End If

        Dim DetailCountQry As String

        SkCnn = New Connection
        SkRs1 = New Recordset
        SkRs2 = New Recordset
        SkRs3 = New Recordset
        SkRs4 = New Recordset
        SkRs5 = New Recordset
        SkRs6 = New Recordset
        SkRs7 = New Recordset
        SkRs8 = New Recordset
        SkRs9 = New Recordset


        SkCnn.Open(ConnectionString)

        SkReportView.Text = "Print Preview"

        Report = Nothing
        Report = New ReportDocument

        ReportPath = WArea & "\" & P_RptName
        Report.FileName = ReportPath

        ' The report file must hold at least seven tables. Indexes 0 to 6 are bound in order to
        ' master, detail, Party, Product, Stock, Company and Pcopymaster recordsets.
        SkTb1 = Report.Database.Tables(0)
        SkTb2 = Report.Database.Tables(1)
        SkTb3 = Report.Database.Tables(2)
        SkTb5 = Report.Database.Tables(3)
        SkTb6 = Report.Database.Tables(4)
        SkTb7 = Report.Database.Tables(5)
        SkTb8 = Report.Database.Tables(6)


        ' This is a correlated subquery that counts detail rows for the outer Product row within
        ' the invoices in P_Invno. P_Invno is pasted raw into IN (...), so it must already be a
        ' comma-separated list of invoice numbers such as "12,13".
        DetailCountQry = "Select Count(" & P_Dtable & ".Pno1) From " & P_Dtable & " Where " & P_Dtable & ".Pno1 = Product.Pno1 And " & P_Dtable & ".invno in (" & P_Invno & ")"

        ' compdetail is first cleared for every product that has component rows and appears on the
        ' listed invoices. The next statement appends onto any existing value, so skipping this
        ' step would let names pile up across repeated previews. Opening an action query leaves
        ' SkRs2 closed, so it can be opened again.
        SkRs2.Open("UPDATE product INNER JOIN (prodcompdetail INNER JOIN [comp] ON prodcompdetail.compno = [comp].compno) ON product.pno1 = prodcompdetail.pno SET product.compdetail = null Where iif((" & DetailCountQry & ") Is Not Null,(" & DetailCountQry & "),0) > (0)", SkCnn, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic)
        ' The SET expression starts compdetail with the component name when it is null. Otherwise
        ' it appends " + " and the name, building a text like "X + Y" for a product joined to
        ' components X and Y.
        SkRs2.Open("UPDATE product INNER JOIN (prodcompdetail INNER JOIN [comp] ON prodcompdetail.compno = [comp].compno) ON product.pno1 = prodcompdetail.pno SET product.compdetail = iif(product.compdetail Is Not Null,product.compdetail + ' + ' + [comp].compname,[comp].compname) Where iif((" & DetailCountQry & ") Is Not Null,(" & DetailCountQry & "),0) > (0)", SkCnn, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic)

        ' Master rows are read for the same invoice list and become report table 0.
        SkRs1.Open("Select * From " & P_MTable & " Where Invno in (" & LTrim(RTrim(P_Invno)) & ")", SkCnn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        ' This pivots OutDetailVariety by QFR. 'Q' rows (null QFR counts as 'Q') put columns
        ' [1]..[15] into A..A14, 'F' rows into B..B14, and 'R' rows into C..C14, with zeros
        ' elsewhere. The grouped SUMs then give UV1-15, FUV1-15 and RUV1-15 per invno, pno1,
        ' batchno, productPos and EntType. For example, a 'Q' row with [1]=5 and an 'F' row with
        ' [1]=2 for one key yield UV1=5, FUV1=2, RUV1=0. invno is compared through Val(), so text
        ' invoice numbers still match the numeric list.
        SkQry = "SELECT invno, pno1, batchno, productPos,EntType, SUM(A) AS UV1, SUM(A1) AS UV2, SUM(A2) AS UV3, SUM(A3) AS UV4, SUM(A4) AS UV5, SUM(A5) AS UV6, SUM(A6) AS UV7, " &
        "SUM(A7)AS UV8, SUM(A8) AS UV9, SUM(A9) AS UV10, SUM(A10) AS UV11, SUM(A11) AS UV12, SUM(A12) AS UV13, SUM(A13) AS UV14, SUM(A14) AS UV15, SUM(B) AS FUV1," &
        "SUM(B1) AS FUV2, SUM(B2) AS FUV3, SUM(B3) AS FUV4, SUM(B4) AS FUV5, SUM(B5) AS FUV6, SUM(B6) AS FUV7, SUM(B7) AS FUV8, SUM(B8) AS FUV9, SUM(B9)AS FUV10, " &
        "SUM(B10) AS FUV11, SUM(B11) AS FUV12, SUM(B12) AS FUV13, SUM(B13) AS FUV14, SUM(B14) AS FUV15, SUM(C) AS RUV1, SUM(C1) AS RUV2, SUM(C2)AS RUV3, SUM(C3) AS RUV4, SUM(C4) AS RUV5, SUM(C5) AS RUV6, SUM(C6) AS RUV7, " &
        "SUM(C7) AS RUV8, SUM(C8) AS RUV9, SUM(C9) AS RUV10, SUM(C10)AS RUV11, SUM(C11) AS RUV12, SUM(C12) AS RUV13, SUM(C13) AS RUV14, SUM(C14) AS RUV15 FROM " &
        "(SELECT  invno, pno1, batchno, productPos,EntType, [1] AS A, [2] AS A1, [3] AS A2, [4] AS A3, [5] AS A4, [6] AS A5, [7] AS A6, [8] AS A7, [9] AS A8, [10] AS A9, [11] AS A10," &
        "[12] AS A11, [13] AS A12, [14] AS A13, [15] AS A14, 0 AS B, 0 AS B1, 0 AS B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, 0 AS B7, 0 AS B8, 0 AS B9, 0 AS B10," &
        "0 AS B11, 0 AS B12, 0 AS B13, 0 AS B14, 0 AS C, 0 AS C1, 0 AS C2, 0 AS C3, 0 AS C4, 0 AS C5, 0 AS C6, 0 AS C7, 0 AS C8, 0 AS C9, 0 AS C10, 0 AS C11, 0 AS C12, 0 AS C13, 0 AS C14 " &
        "From OutDetailVariety WHERE IIF(OutDetailVariety.QFR IS NULL,'Q',OutDetailVariety.QFR) = ('Q') AND (Val(invno) IN (" & P_Invno & "))" &
        "Union All" &
        " SELECT invno, pno1, batchno, productPos,EntType, 0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, 0 AS A6, 0 AS A7, 0 AS A8, 0 AS A9, 0 AS A10, 0 AS A11, 0 AS A12," &
        "0 AS A13, 0 AS A14, [1] AS B, [2] AS B1, [3] AS B2, [4] AS B3, [5] AS B4, [6] AS B5, [7] AS B6, [8] AS B7, [9] AS B8, [10] AS B9, [11] AS B10, [12] AS B11, [13] AS B12, [14] AS B13, " &
        "[15] AS B14, 0 AS C, 0 AS C1, 0 AS C2, 0 AS C3, 0 AS C4, 0 AS C5, 0 AS C6, 0 AS C7, 0 AS C8, 0 AS C9, 0 AS C10, 0 AS C11," &
        "0 AS C12, 0 AS C13, 0 AS C14 FROM OutDetailVariety OutDetailVariety_2 WHERE (QFR = 'F') AND (Val(invno) IN (" & P_Invno & ")) " &
        "Union All" &
        " SELECT invno, pno1, batchno, productPos,EntType, 0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, 0 AS A6, 0 AS A7, 0 AS A8, 0 AS A9, 0 AS A10, 0 AS A11, 0 AS A12," &
        "0 AS A13, 0 AS A14, 0 AS B, 0 AS B1, 0 AS B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, 0 AS B7, 0 AS B8, 0 AS B9, 0 AS B10, 0 AS B11, 0 AS B12, 0 AS B13," &
        "0 AS B14, [1] AS C, [2] AS C1, [3] AS C2, [4] AS C3, [5] AS C4, [6] AS C5, [7] AS C6, [8] AS C7, [9] AS C8, [10] AS C9, [11] AS C10, [12] AS C11, " &
        "[13] AS C12,[14] AS C13, [15] AS C14 FROM OutDetailVariety OutDetailVariety_1 WHERE (QFR = 'R') AND (Val(invno) IN (" & P_Invno & "))) derivedtbl_1" &
        " GROUP BY invno, pno1, batchno, productPos,EntType"


        ' The pivot, aliased AA, is left-joined onto the detail table by productPos, batchno, pno1
        ' and numeric invoice number. Detail rows with no pivot match survive with null UV/FUV/RUV
        ' columns, because a null EntType is treated as 3801. Matched rows are kept only when
        ' their EntType is 3801.
        SkQry = "Select " & P_Dtable & ".*,AA.UV1 As UV1,AA.UV2 As UV2, AA.UV3 As UV3,AA.UV4 As UV4,AA.UV5 As UV5,AA.UV6 As UV6,AA.UV7 As UV7,AA.UV8 As UV8,AA.UV9 As UV9,AA.UV10 As UV10, " &
                " AA.UV11 As UV11,AA.UV12 As UV12,AA.UV13 As UV13,AA.UV14 As UV14,AA.UV15 As UV15,AA.FUV1 As FUV1,AA.FUV2 As FUV2,AA.FUV3 As FUV3,AA.FUV4 As FUV4,AA.FUV5 As FUV5, " &
                " AA.FUV6 As FUV6,AA.FUV7 As FUV7,AA.FUV8 As FUV8,AA.FUV9 As FUV9,AA.FUV10 As FUV10,AA.FUV11 As FUV11,AA.FUV12 As FUV12,AA.FUV13 As FUV13,AA.FUV14 As FUV14,AA.FUV15 As FUV15, " &
                " AA.RUV1 As RUV1,AA.RUV2 As RUV2,AA.RUV3 As RUV3,AA.RUV4 As RUV4,AA.RUV5 As RUV5,AA.RUV6 As RUV6,AA.RUV7 As RUV7,AA.RUV8 As RUV8,AA.RUV9 As RUV9,AA.RUV10 As RUV10, " &
                "AA.RUV11 As RUV11,AA.RUV12 As RUV12,AA.RUV13 As RUV13,AA.RUV14 As RUV14,AA.RUV15 As RUV15 From (" & P_Dtable & " LEFT JOIN (" & SkQry & ") AS AA ON (" &
                P_Dtable & ".productPos=AA.productPos)  AND (" & P_Dtable & ".batchno=AA.batchno) AND (" & P_Dtable & ".pno1=AA.pno1) AND (" & P_Dtable & ".Invno=Val(AA.INVNO))) Where " & P_Dtable & ".Invno in (" & LTrim(RTrim(P_Invno)) & ") AND IIF(AA.EntType IS NOT NULL,AA.EntType,3801)=(3801)"

        ' This joined detail set becomes report table 1.
        SkRs2.Open(SkQry, SkCnn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        ' Party, Product, Stock and Company are loaded whole with no filter.
        SkRs3.Open("Select * From Party", SkCnn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        SkRs4.Open("Select * From Product", SkCnn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        SkRs5.Open("Select * From Stock", SkCnn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        SkRs6.Open("Select * From Company", SkCnn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        ' Only Pcopymaster rows whose numeric Pcopyno is in the PNo list are loaded.
        SkRs8.Open("Select * From Pcopymaster Where Val(Pcopyno) In (" & PNo & ")", SkCnn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        ' Each SetDataSource call pairs a table index with its recordset. Changing the order here
        ' would feed the wrong data to a report table.
        SkTb1.SetDataSource(SkRs1)
        SkTb2.SetDataSource(SkRs2)
        SkTb3.SetDataSource(SkRs3)
        SkTb5.SetDataSource(SkRs4)
        SkTb6.SetDataSource(SkRs5)
        SkTb7.SetDataSource(SkRs6)
        SkTb8.SetDataSource(SkRs8)

        ' VerifyDatabase followed by Refresh makes the report re-read the recordsets just
        ' attached.
        Report.VerifyDatabase()
        Report.Refresh()

        ' P_Papersize is taken as a PaperSize value. A value of 256 is replaced with the default
        ' paper size.
        Report.PrintOptions.PaperSize = P_Papersize

        '### Set Old Paper Size ###
        If P_Papersize = "256" Then
            Report.PrintOptions.PaperSize = PaperSize.DefaultPaperSize
        End If

        ' Only 1 (portrait) and 2 (landscape) change orientation. Any other value keeps the
        ' orientation saved in the report.
        If P_Orientation = 1 Then
            Report.PrintOptions.PaperOrientation = PaperOrientation.Portrait
        End If
        If P_Orientation = 2 Then
            Report.PrintOptions.PaperOrientation = PaperOrientation.Landscape
        End If

        ' Only margins passed as positive values are overridden, after conversion by
        ' Sk_ConvInchtoPixel. Zero keeps the report's own margin, and the edited margins take
        ' effect only through ApplyPageMargins.
        Dim PgSetup As PageMargins = Report.PrintOptions.PageMargins

        If P_Top > 0 Then
            PgSetup.topMargin = Sk_ConvInchtoPixel(P_Top)
        End If

        If P_Bottom > 0 Then
            PgSetup.bottomMargin = Sk_ConvInchtoPixel(P_Bottom)
        End If

        If P_Left > 0 Then
            PgSetup.leftMargin = Sk_ConvInchtoPixel(P_Left)
        End If

        If P_Right > 0 Then
            PgSetup.rightMargin = Sk_ConvInchtoPixel(P_Right)
        End If

        Report.PrintOptions.ApplyPageMargins(PgSetup)
        ' The printer comes from PrinterNamejk and is not a parameter.
        Report.PrintOptions.PrinterName = PrinterNamejk


        ' P_Type 0 shows a modal viewer at 100% zoom, so the cleanup below waits until the user
        ' closes it. Any other P_Type is passed to Sk_ExportCrystalReport with the name "BRK-"
        ' plus P_Invno, e.g. "BRK-12,13" for two invoices.
        If P_Type = 0 Then
            SkReportView.Sk_CViewer.ReportSource = Report
            SkReportView.Sk_CViewer.Zoom(100)
            SkReportView.ShowDialog()
        Else
            PdfFilename = "BRK-" & P_Invno
            w = Sk_ExportCrystalReport(Report, P_Type, PdfFilename, 1)
            ' A blank returned path means nothing is opened. Otherwise ShellExecute opens the
            ' exported file with show command 3, a maximized window in Win32.
            If LTrim(RTrim(w)) <> "" Then
                ShellExecute(ReportForm.Handle.ToInt32, "Open", w, vbNullString, vbNullString, 3)
            End If
        End If

        ' The report is closed and disposed before the recordsets and connection it was bound to
        ' are closed.
        Report.Close()
        Report.Dispose()

        SkRs1.Close()
        SkRs2.Close()
        SkRs3.Close()
        SkRs4.Close()
        SkRs5.Close()
        SkRs6.Close()
        SkRs8.Close()

        SkCnn.Close()


        '##############################################################################################################

        If Sk_FileExists("Sk_TempReport.rpt") Then
            ' When Sk_TempReport.rpt exists, it is copied over the report file in WArea and then
            ' deleted, so later previews load the replaced layout.
            FsoF = CreateObject("Scripting.FilesystemObject")

            FilePathN = WArea & "\Sk_TempReport.rpt"
            FilePathO = WArea & "\" & P_RptName

            FsoF.CopyFile(FilePathN, FilePathO)
            FsoF.DeleteFile(FilePathN)
        End If

        '##############################################################################################################

        SkReportView = Nothing

        ' The preview form is closed last, after both the viewer path and the export path have
        ' finished.
        ReportForm.Close()


    End Function

End Module
