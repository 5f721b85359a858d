' Builds one print preview or file export of a set of invoices from a Crystal Reports file, fed by
' ADO recordsets from one database connection. The function first rewrites product.compdetail for
' the products on those invoices. It then opens seven recordsets and binds them by position to the
' report's seven tables. The detail recordset joins each invoice line to per-variety quantity
' totals. Print settings are applied next, then the report is shown in a modal viewer or exported
' and opened. Last, it closes everything and copies any Sk_TempReport.rpt in WArea back over the
' report file.
Imports ADODB
Imports CrystalDecisions.Shared

Partial Module asModSaleInvoicePrint


    ''' <summary>
    ''' None of the ByRef arguments is assigned inside the body, so callers see no changes to them;
    ''' the function returns no value.
    ''' </summary>
    Public Function SK_SurplusInvoicePreview(ByRef P_RptName As String, ByRef P_Invno As String, ByRef P_MTable As String, ByRef P_Dtable As String, Optional ByRef P_Type As Integer = 0, Optional ByRef P_PrtSetup As Integer = 0, Optional ByRef P_Papersize As Integer = 0, Optional ByRef P_Height As Integer = 0, Optional ByRef P_Width As Integer = 0, Optional ByRef P_Orientation As Integer = 0, Optional ByRef P_Top As Integer = 0, Optional ByRef P_Bottom As Integer = 0, Optional ByRef P_Left As Integer = 0, Optional ByRef P_Right As Integer = 0, Optional ByRef NoofCopies As Short = 0)

        ' Any failing statement is skipped and the next one runs, so a missing table, bad SQL or
        ' absent report file gives an empty or partial report instead of an exception.
        On Error Resume Next
        Dim FSO As Object
        Dim TempSFile, NewSFile, SReportName, ExpFileName As String
        Dim Str As String = String.Empty
        Dim K As Integer
        Dim TempStr As String
        Dim NewPC As Integer
        Dim SCnn As ADODB.Connection
        Dim Sk_RsMaster, Sk_RsDetail, Sk_RsParty, Sk_RsProd, Sk_RsStock, Sk_rsComp, Sk_rsInDetailVariety, sk_RsDetailQty, Sk_RsPcopyset As ADODB.Recordset
        Dim Sk_Report As CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim Sk_ReportTable1, Sk_ReportTable2, Sk_ReportTable3, Sk_ReportTable4, Sk_ReportTable5, Sk_ReportTable6, Sk_ReportTable7 As CrystalDecisions.CrystalReports.Engine.Table
        Dim SK_SQLComp, Sqlpreview As String
        Dim InvNo As String

        Dim SK_Frmrpt As New Sk_FrmReport
        With SK_Frmrpt

            ' Builds the quoted copy-number list for the Pcopymaster filter, e.g. NoofCopies = 3
            ' gives '1','2','3'.
            NewPC = NoofCopies
            TempStr = ""
            If Val(NewPC) > 0 Then
                For K = 1 To NewPC
                    If TempStr = "" Then
                        TempStr = "'" & K & "'"
                    Else
                        TempStr = TempStr & "," & "'" & K & "'"
                    End If
                Next
            Else
                ' Zero or negative copy counts fall back to copy number 1 only.
                TempStr = "'1'"
            End If
            SCnn = New ADODB.Connection
            Sk_RsMaster = New ADODB.Recordset
            Sk_RsDetail = New ADODB.Recordset
            Sk_RsParty = New ADODB.Recordset
            Sk_RsProd = New ADODB.Recordset
            Sk_RsStock = New ADODB.Recordset
            Sk_rsComp = New ADODB.Recordset
            Sk_rsInDetailVariety = New ADODB.Recordset
            sk_RsDetailQty = New ADODB.Recordset
            Sk_RsPcopyset = New ADODB.Recordset

            ' One connection serves the two UPDATEs and all seven SELECTs, and it is closed only
            ' at the end.
            SCnn.Open(ConnectionString)

            .Text = "Print Preview"
            Sk_Report = Nothing
            Sk_Report = New CrystalDecisions.CrystalReports.Engine.ReportDocument
            SReportName = WArea & "\" & P_RptName

            ' Loading the file here must precede the table lookups below, which read the report's
            ' database definition.
            Sk_Report.FileName = SReportName

            ' Recordsets are bound by table index, so the report must list its tables in this
            ' order: master, detail, party, product, stock, company, copy set.
            Sk_ReportTable1 = Sk_Report.Database.Tables(0)
            Sk_ReportTable2 = Sk_Report.Database.Tables(1)
            Sk_ReportTable3 = Sk_Report.Database.Tables(2)
            Sk_ReportTable4 = Sk_Report.Database.Tables(3)
            Sk_ReportTable5 = Sk_Report.Database.Tables(4)
            Sk_ReportTable6 = Sk_Report.Database.Tables(5)
            Sk_ReportTable7 = Sk_Report.Database.Tables(6)

            ' Each number of the list passes through Val, so "12A" becomes 12 and text with no
            ' leading digits becomes 0.
            InvNo = Sk_NumericInList(P_Invno)
            ' Correlated subquery counting this invoice set's detail rows for the outer product,
            ' so only products that appear on these invoices are touched.
            Str = "Select Count(" & P_Dtable & ".Pno1) From " & P_Dtable & " Where " & P_Dtable & ".Pno1 = Product.Pno1 And " & P_Dtable & ".invno IN " & "(" & InvNo & ")"
            ' The clearing pass must run before the appending pass; otherwise company names from
            ' earlier runs would stay in compdetail. An UPDATE returns no rows, so Sk_RsProd stays
            ' closed and can be opened again.
            Sk_RsProd.Open("UPDATE product INNER JOIN (prodcompdetail INNER JOIN [comp] ON prodcompdetail.compno = [comp].compno) ON product.pno1 = prodcompdetail.pno SET product.compdetail = null Where iif((" & Str & ") Is Not Null,(" & Str & "),0) > (0)", SCnn, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
            ' Appends each joined company name to compdetail with ' + ' between names; a null
            ' compdetail takes just the name, so two companies yield "A + B".
            Sk_RsProd.Open("UPDATE product INNER JOIN (prodcompdetail INNER JOIN [comp] ON prodcompdetail.compno = [comp].compno) ON product.pno1 = prodcompdetail.pno SET product.compdetail = iif(product.compdetail Is Not Null,product.compdetail + ' + ' + [comp].compname,[comp].compname) Where iif((" & Str & ") Is Not Null,(" & Str & "),0) > (0)", SCnn, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
            Sk_RsMaster.Open("Select * From " & P_MTable & " Where Invno in (" & InvNo & ")", SCnn, CursorTypeEnum.adOpenStatic)
            ' Pivots InDetailVariety by QFR: Q or null rows fill UV1-UV15, F rows fill FUV1-FUV15,
            ' and R rows fill RUV1-RUV15 from columns [1]-[15], with zeros elsewhere. The union is
            ' then summed per invno, pno1, batchno, productPos and EntType. For example, an F row
            ' with [3] = 5 adds 5 to FUV3 only.
            SK_SQLComp = "SELECT invno, pno1, batchno, productPos,EntType, SUM(A) AS UV1, " & _
                "SUM(A1) AS UV2, SUM(A2) AS UV3, SUM(A3) AS UV4, SUM(A4) AS UV5, SUM(A5) " & _
                "AS UV6, SUM(A6) AS UV7, SUM(A7)AS UV8, SUM(A8) AS UV9, SUM(A9) AS UV10, " & _
                "SUM(A10) AS UV11, SUM(A11) AS UV12, SUM(A12) AS UV13, SUM(A13) AS UV14, " & _
                "SUM(A14) AS UV15, SUM(B) AS FUV1,SUM(B1) AS FUV2, SUM(B2) AS FUV3, SUM(B3) " & _
                "AS FUV4, SUM(B4) AS FUV5, SUM(B5) AS FUV6, SUM(B6) AS FUV7, SUM(B7) AS FUV8, " & _
                "SUM(B8) AS FUV9, SUM(B9)AS FUV10, SUM(B10) AS FUV11, SUM(B11) AS FUV12, " & _
                "SUM(B12) AS FUV13, SUM(B13) AS FUV14, SUM(B14) " & _
                "AS FUV15, SUM(C) AS RUV1, SUM(C1) AS RUV2, SUM(C2)AS RUV3, " & _
                "SUM(C3) AS RUV4, SUM(C4) AS RUV5, SUM(C5) AS RUV6, SUM(C6) AS RUV7, SUM(C7) AS RUV8, " & _
                "SUM(C8) AS RUV9, SUM(C9) AS RUV10, SUM(C10)AS RUV11, SUM(C11) AS RUV12, " & _
                "SUM(C12) AS RUV13, SUM(C13) AS RUV14, SUM(C14) AS RUV15 FROM (SELECT " & _
                " invno, pno1, batchno, productPos,EntType, " & _
                "[1] AS A, [2] AS A1, [3] AS A2, [4] AS A3, [5] AS A4, [6] AS A5, [7] AS A6, " & _
                "[8] AS A7, [9] AS A8, [10] AS A9, [11] AS A10,[12] AS A11, [13] AS A12, [14] AS A13, [15] " & _
                "AS A14, 0 AS B, 0 AS B1, 0 AS B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, 0 AS B7, " & _
                "0 AS B8, 0 AS B9, 0 AS B10,0 AS B11, 0 AS B12, 0 AS B13, 0 AS B14, 0 AS C, 0 AS C1, 0 AS C2, 0 " & _
                "AS C3, 0 AS C4, 0 AS C5, 0 AS C6, 0 AS C7, 0 AS C8, 0 AS C9, 0 AS C10, 0 " & _
                "AS C11, 0 AS C12, 0 AS C13, 0 AS C14 From InDetailVariety " & _
                "WHERE IIF(InDetailVariety.QFR IS NULL,'Q',InDetailVariety.QFR) = ('Q') AND (Val(invno) IN " & _
                "(" & InvNo & "))" & _
                "Union All SELECT invno, pno1, batchno, productPos,EntType, 0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, " & _
                "0 AS A6, 0 AS A7, 0 AS A8, 0 AS A9, 0 AS A10, 0 AS A11, 0 AS A12," & _
                "0 AS A13, 0 AS A14, [1] AS B, [2] AS B1, [3] AS B2, [4] AS B3, [5] AS B4, [6] AS B5, [7] AS B6, [8] AS B7, " & _
                "[9] AS B8, [10] AS B9, [11] AS B10, [12] AS B11, [13] AS B12, [14] AS B13, " & _
                "[15] AS B14, 0 AS C, 0 AS C1, 0 AS C2, 0 AS C3, 0 AS C4, 0 AS C5, 0 " & _
                "AS C6, 0 AS C7, 0 AS C8, 0 AS C9, 0 AS C10, 0 AS C11," & _
                "0 AS C12, 0 AS C13, 0 AS C14 FROM InDetailVariety InDetailVariety_2 " & _
                "WHERE (QFR = 'F') AND (Val(invno) IN (" & InvNo & ")) " & _
                "Union All SELECT invno, pno1, batchno, productPos,EntType, 0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, 0 AS A6, " & _
                "0 AS A7, 0 AS A8, 0 AS A9, 0 AS A10, 0 AS A11, 0 AS A12,0 AS A13, 0 AS A14, " & _
                "0 AS B, 0 AS B1, 0 AS B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, 0 AS B7, 0 AS B8, 0 AS B9, " & _
                "0 AS B10, 0 AS B11, 0 AS B12, 0 AS B13,0 AS B14, " & _
                "[1] AS C, [2] AS C1, [3] AS C2, [4] AS C3, [5] AS C4, [6] AS C5, " & _
                "[7] AS C6, [8] AS C7, [9] AS C8, [10] AS C9, [11] AS C10, [12] AS C11, " & _
                "[13] AS C12,[14] AS C13, [15] AS C14 FROM InDetailVariety InDetailVariety_1 " & _
                "WHERE (QFR = 'R') AND (Val(invno) IN (" & InvNo & "))) derivedtbl_1 " & _
                "GROUP BY invno, pno1, batchno, productPos,EntType"

            ' Left join keeps every detail line of the selected invoices, and lines with no
            ' variety data get null UV/FUV/RUV values. The EntType test keeps lines with no match
            ' or with EntType 3701, and drops lines whose matches all carry another EntType. invno
            ' on the aggregated side goes through Val so it compares numerically with the detail
            ' Invno.
            Sqlpreview = "Select " & P_Dtable & ".*,AA.UV1 As UV1, AA.UV2 As UV2, AA.UV3 As UV3," & _
                "AA.UV4 As UV4,AA.UV5 As UV5,AA.UV6 As UV6,AA.UV7 As UV7,AA.UV8 As UV8,AA.UV9 As UV9,AA.UV10 As UV10,  " & _
                "AA.UV11 As UV11,AA.UV12 As UV12,AA.UV13 As UV13,AA.UV14 As UV14,AA.UV15 As UV15," & _
                "AA.FUV1 As FUV1,AA.FUV2 As FUV2,AA.FUV3 As FUV3,AA.FUV4 As FUV4,AA.FUV5 As FUV5,  " & _
                "AA.FUV6 As FUV6,AA.FUV7 As FUV7,AA.FUV8 As FUV8,AA.FUV9 As FUV9,AA.FUV10 As FUV10," & _
                "AA.FUV11 As FUV11,AA.FUV12 As FUV12,AA.FUV13 As FUV13,AA.FUV14 As FUV14,AA.FUV15 As FUV15,  " & _
                "AA.RUV1 As RUV1,AA.RUV2 As RUV2,AA.RUV3 As RUV3,AA.RUV4 As RUV4,AA.RUV5 As RUV5," & _
                "AA.RUV6 As RUV6,AA.RUV7 As RUV7,AA.RUV8 As RUV8,AA.RUV9 As RUV9,AA.RUV10 As RUV10, " & _
                "AA.RUV11 As RUV11,AA.RUV12 As RUV12,AA.RUV13 As RUV13,AA.RUV14 As RUV14,AA.RUV15 As RUV15" & _
                " From (" & P_Dtable & " LEFT JOIN (" & SK_SQLComp & ") AS AA " & _
                "ON (" & P_Dtable & ".productPos=AA.productPos)  AND (" & P_Dtable & ".batchno=AA.batchno) " & _
                "AND (" & P_Dtable & ".pno1=AA.pno1) AND (" & P_Dtable & ".Invno=Val(AA.INVNO))) Where " & P_Dtable & ".Invno in (" & InvNo & ") " & _
                "AND IIF(AA.EntType IS NULL,3701,AA.EntType)=(3701)"


            ' Static cursors give the report fixed snapshots that can be navigated both ways.
            Sk_RsDetail.Open(Sqlpreview, SCnn, CursorTypeEnum.adOpenStatic)
            Sk_RsParty.Open("Select * From Party", SCnn, CursorTypeEnum.adOpenStatic)
            Sk_RsProd.Open("Select * From Product", SCnn, CursorTypeEnum.adOpenStatic)
            Sk_RsStock.Open("Select * From Stock", SCnn, CursorTypeEnum.adOpenStatic)
            Sk_rsComp.Open("Select * From Company", SCnn, CursorTypeEnum.adOpenStatic)
            ' Limits the copy-setting rows to the copy numbers built at the top of the function.
            Sk_RsPcopyset.Open("Select * From Pcopymaster Where Val(Pcopyno) In (" & TempStr & ")", SCnn, CursorTypeEnum.adOpenStatic)
            Sk_ReportTable1.SetDataSource(Sk_RsMaster)
            Sk_ReportTable2.SetDataSource(Sk_RsDetail)
            Sk_ReportTable3.SetDataSource(Sk_RsParty)
            Sk_ReportTable4.SetDataSource(Sk_RsProd)
            Sk_ReportTable5.SetDataSource(Sk_RsStock)
            Sk_ReportTable6.SetDataSource(Sk_rsComp)
            Sk_ReportTable7.SetDataSource(Sk_RsPcopyset)
            ' Checks the bound data against the report's table definitions before refreshing, so
            ' the field layout of each recordset must match its report table.
            Sk_Report.VerifyDatabase()
            Sk_Report.Refresh()

            ' The integer is stored as the enum value first; the value 256 is then replaced by the
            ' default paper size.
            Sk_Report.PrintOptions.PaperSize = P_Papersize
            If P_Papersize = "256" Then
                Sk_Report.PrintOptions.PaperSize = PaperSize.DefaultPaperSize
            End If
            ' Any orientation value other than Portrait or Landscape leaves the report file's own
            ' orientation in place.
            If P_Orientation = PaperOrientation.Portrait Then
                Sk_Report.PrintOptions.PaperOrientation = PaperOrientation.Portrait
            End If
            If P_Orientation = PaperOrientation.Landscape Then
                Sk_Report.PrintOptions.PaperOrientation = PaperOrientation.Landscape
            End If

            ' Starts from the report's current margins, so a margin left at zero or below keeps
            ' its stored value.
            Dim SkReportMargin As CrystalDecisions.Shared.PageMargins
            SkReportMargin = Sk_Report.PrintOptions.PageMargins
            If P_Top > 0 Then
                Dim Sk_1 As Integer
                Sk_1 = Sk_ConvInchtoPixel(P_Top)
                SkReportMargin.topMargin = Sk_1
            End If
            If P_Bottom > 0 Then
                Dim Sk_1 As Integer
                Sk_1 = Sk_ConvInchtoPixel(P_Bottom)
                SkReportMargin.bottomMargin = Sk_1
            End If
            If P_Left > 0 Then
                Dim Sk_1 As Integer
                Sk_1 = Sk_ConvInchtoPixel(P_Left)
                SkReportMargin.leftMargin = Sk_1
            End If
            If P_Right > 0 Then
                Dim Sk_1 As Integer
                Sk_1 = Sk_ConvInchtoPixel(P_Right)
                SkReportMargin.rightMargin = Sk_1
            End If
            ' Margin edits take effect only through this call, because PageMargins is a structure
            ' held as a local copy.
            Sk_Report.PrintOptions.ApplyPageMargins(SkReportMargin)
            ' PrinterNamejk is read from module-level state set elsewhere.
            Sk_Report.PrintOptions.PrinterName = PrinterNamejk

            ' Type 0 shows the modal viewer, which blocks until the user closes it. Any other
            ' value is passed to the export routine as the export kind.
            If P_Type = 0 Then
                .Sk_CViewer.ReportSource = Sk_Report
                .Sk_CViewer.Zoom(100)
                .ShowDialog()
            Else
                ' The export name uses the raw P_Invno text, not the Val-converted list.
                ExpFileName = "SUR-" & P_Invno
                Dim Sk_ExpMsg As String
                Sk_ExpMsg = Sk_ExportCrystalReport(Sk_Report, P_Type, ExpFileName, 1)
                ' A blank result skips the open step; otherwise the returned text is handed to
                ' ShellExecute as the document to open, maximized.
                If LTrim(RTrim(Sk_ExpMsg)) <> "" Then
                    ShellExecute(SK_Frmrpt.Handle.ToInt32, "Open", Sk_ExpMsg, vbNullString, vbNullString, vbMaximizedFocus)
                End If
            End If
            ' Sk_rsInDetailVariety and sk_RsDetailQty were created but never opened, so they are
            ' not closed here.
            Sk_RsMaster.Close() : Sk_RsDetail.Close() : Sk_RsParty.Close() : Sk_RsProd.Close() : Sk_RsStock.Close() : Sk_rsComp.Close() : Sk_RsPcopyset.Close() : SCnn.Close()
            Sk_Report.Close() : Sk_Report.Dispose()
            ' Runs after the report is closed and disposed, so the report file is no longer held
            ' when it is replaced.
            If Sk_FileExists("Sk_TempReport.rpt") = True Then
                FSO = CreateObject("Scripting.FilesystemObject")
                TempSFile = WArea & "\Sk_TempReport.rpt"
                NewSFile = WArea & "\" & P_RptName
                ' CopyFile overwrites an existing target by default, so the temporary report
                ' replaces P_RptName before the temporary file is deleted.
                FSO.CopyFile(TempSFile, NewSFile)
                FSO.DeleteFile(TempSFile)
            End If
        End With
        SK_Frmrpt.Close()
    End Function

End Module
