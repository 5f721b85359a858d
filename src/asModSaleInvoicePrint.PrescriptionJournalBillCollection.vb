' Builds and shows or exports three Crystal Reports documents from ADO recordsets: a doctor's
' prescription, a journal voucher and a bill-collection statement. Each procedure opens its own
' connection and opens recordsets in the order of the report's tables. It binds them to the tables
' by position, applies paper, orientation, margin and printer settings, then either previews in
' Sk_FrmReport (P_Type 0) or exports through Sk_ExportCrystalReport. The prescription path first
' rewrites the shared Temp4 table, and the journal path reads temp4 after calling
' RG_PrepareTaxCalProductWise. IsSqlLiteralList guards the list that the bill-collection query
' splices into its SQL.
Imports System.Text.RegularExpressions
Imports ADODB
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Partial Module asModSaleInvoicePrint

    ''' <summary>
    ''' Prints or exports the prescription whose sno is P_Invno, pulling in its diagnoses and any
    ''' money entry adjusted against it.
    ''' </summary>
    Function rkPrescriptionReport(ByRef P_RptName As String, ByRef P_Invno As String, Optional ByVal P_Type As Integer = 0, Optional ByVal P_PrtSetup As Integer = 0 _
                                          , Optional ByVal P_Papersize As Integer = 0, Optional ByVal P_Height As Integer = 0 _
                                          , Optional ByVal P_Width As Integer = 0 _
                                          , Optional ByVal P_Orientation As Integer = 0 _
                                          , Optional ByVal P_Top As Integer = 0, Optional ByVal P_Bottom As Integer = 0, Optional ByVal P_Left As Integer = 0, Optional ByVal P_Right As Integer = 0, Optional ByVal NoofCopies As Integer = 0, Optional ByVal P_ProdOrder As Integer = 0)
        ' Under On Error Resume Next a failing step, such as a missing report file or field, is
        ' skipped and the following lines still run, so the closing and copy-back steps at the end
        ' are reached even after a failure.
        On Error Resume Next
        Dim SqlPrescriptionDiagnosisDetail As String = String.Empty
        Dim Sqldoctorprescription As String = String.Empty
        Dim SqlDoctor As String = String.Empty
        Dim SqlPatient As String = String.Empty
        Dim Sqlcompany As String = String.Empty
        Dim SqlTemp4 As String = String.Empty
        Dim Sqlmedicinerecommended As String = String.Empty
        Dim Sqlproduct As String = String.Empty
        Dim SqlDosage As String = String.Empty
        Dim sqlString As String = String.Empty
        Dim pDocName As String = String.Empty
        Dim pPath As String = String.Empty
        Dim sqlTempRecNo As String = String.Empty
        Dim I As Integer
        Dim cnnPrescription As ADODB.Connection

        cnnPrescription = New ADODB.Connection
        cnnPrescription.Open(ConnectionString)

        Dim objReportDoc As New ReportDocument
        Dim sourceDir As String
        Dim DBDestDir As String
        Dim obj As Object
        Dim Frm As New Sk_FrmReport
        Dim F As Sk_FrmReport = Frm
        Dim objRecordSet() As Recordset
        Dim arr() As String

        Dim RsPrescriptionDiagnosisDetail As New ADODB.Recordset
        Dim NewRsTemp As New ADODB.Recordset

        With RsPrescriptionDiagnosisDetail
            ' Temp4 is emptied first so that the single row added below is the only one the
            ' report's Temp4 table receives. The delete runs through Recordset.Open and returns no
            ' rows.
            .Open("delete * from Temp4", cnnPrescription, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        End With

        RsPrescriptionDiagnosisDetail = New ADODB.Recordset
        ' Apostrophes are doubled, so a number such as O'1 becomes the literal 'O''1'.
        SqlPrescriptionDiagnosisDetail = "SELECT * FROM prescriptionDiagnosisDetail WHERE SNO='" & Replace(P_Invno, "'", "''") & "'"
        With RsPrescriptionDiagnosisDetail
            .Open(SqlPrescriptionDiagnosisDetail, cnnPrescription, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            If .RecordCount > 0 Then
                .MoveFirst()
            End If
        End With
        ' Diagnosis names and values build two parallel strings separated by Chr(13): rows A, B, C
        ' give "A" Chr(13) "B" Chr(13) "C", with the values lined up the same way. With no
        ' diagnosis rows the loop does not run and both variables stay Nothing.
        Dim tDiagnosisName, tDiagnosisValue As String
        Dim tFirstRow As Boolean = True
        While RsPrescriptionDiagnosisDetail.EOF = False
            ' The first row starts each string and every later row appends a separator plus its
            ' value, so no leading Chr(13) appears.
            If tFirstRow Then
                tDiagnosisName = "" & RsPrescriptionDiagnosisDetail.Fields("diagnosisName").Value
            Else
                tDiagnosisName = tDiagnosisName & Chr(13) & RsPrescriptionDiagnosisDetail.Fields("diagnosisName").Value
            End If

            If tFirstRow Then
                tDiagnosisValue = "" & RsPrescriptionDiagnosisDetail.Fields("diagnosisValue").Value
            Else
                tDiagnosisValue = tDiagnosisValue & Chr(13) & RsPrescriptionDiagnosisDetail.Fields("diagnosisValue").Value
            End If
            tFirstRow = False
            RsPrescriptionDiagnosisDetail.MoveNext()
        End While
        NewRsTemp = New ADODB.Recordset
        With NewRsTemp
            ' TOP 1 only supplies an updatable recordset with Temp4's columns. AddNew then appends
            ' one row carrying the prescription number and the two joined strings.
            .Open("SELECT TOP 1 * FROM TEMP4", cnnPrescription, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockPessimistic)
            .AddNew()
            .Fields("sno").Value = P_Invno
            .Fields("TempField").Value = tDiagnosisName
            .Fields("TempField1").Value = tDiagnosisValue
            .UpdateBatch(AffectEnum.adAffectCurrent)
        End With
        NewRsTemp.UpdateBatch(AffectEnum.adAffectCurrent)

        Dim rstCmAdjSaleInv As ADODB.Recordset
        rstCmAdjSaleInv = New ADODB.Recordset
        ' Finds money entries adjusted against this prescription: adjustvalue rows whose tono is
        ' the number and whose totype, compared in upper case, is PRESCRIPTION, joined to money on
        ' mno = fromno for the date.
        sqlTempRecNo = "select [money].mdate,adjustvalue.* from [money] inner join adjustvalue on [money].mno=adjustvalue.fromno where tono='" & Replace(P_Invno, "'", "''") & "' and UCASE(totype)='PRESCRIPTION'"
        rstCmAdjSaleInv.Open(sqlTempRecNo, cnnPrescription, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        Dim CMNo As String = ""
        Dim CMDate As String = ""
        Dim CMAmt As String = ""

        ' Only the first matching row is used. With no match CMNo, CMDate and CMAmt stay empty
        ' strings, so the report gets empty MNo, MDate and MAmt columns.
        If rstCmAdjSaleInv.RecordCount > 0 Then
            CMNo = rstCmAdjSaleInv.Fields("fromno").Value
            CMDate = rstCmAdjSaleInv.Fields("mdate").Value
            CMAmt = rstCmAdjSaleInv.Fields("amount").Value
        End If

        ' The adjustment values are spliced in as constant columns MNo, MDate and MAmt, so the
        ' report reads them from its doctorprescription table. Quotes are doubled as in the other
        ' literals.
        Sqldoctorprescription = "SELECT doctorprescription.*,'" & Replace(CMNo, "'", "''") & "' as MNo,'" & Replace(CMDate, "'", "''") & "' as MDate,'" & Replace(CMAmt, "'", "''") & "' as MAmt FROM doctorprescription WHERE sno='" & Replace(P_Invno, "'", "''") & "'"
        SqlDoctor = "SELECT * FROM doctor"
        SqlPatient = "SELECT * FROM patient"
        Sqlcompany = "SELECT * FROM company"
        SqlTemp4 = "SELECT * FROM TEMP4"
        Sqlmedicinerecommended = "SELECT * FROM medicineRecommended WHERE sno='" & Replace(P_Invno, "'", "''") & "'"
        Sqlproduct = "SELECT * FROM product"
        SqlDosage = "SELECT * FROM Dosage"

        ' This order fixes the table binding: doctorprescription, doctor, patient, company, Temp4,
        ' medicineRecommended, product, Dosage. Split cuts on every null character, so no query
        ' text, including the spliced advance values, may contain one.
        sqlString = Sqldoctorprescription & vbNullChar & SqlDoctor & vbNullChar & SqlPatient & vbNullChar & Sqlcompany & vbNullChar & SqlTemp4 & vbNullChar & Sqlmedicinerecommended & vbNullChar & Sqlproduct & vbNullChar & SqlDosage

        ' Splitting gives eight queries, indexes 0 to 7, and objRecordSet is sized to the same
        ' upper bound.
        arr = Split(sqlString, Delimiter:=vbNullChar)

        ReDim objRecordSet(UBound(arr))
        Dim pFileName As String
        Dim pMargin As CrystalDecisions.Shared.PageMargins
        For I = 0 To UBound(arr)
            objRecordSet(I) = New ADODB.Recordset
            objRecordSet(I).Open(arr(I), cnnPrescription, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        Next I

        If P_RptName <> "" Then
            P_RptName = P_RptName
        Else
            ' P_RptName is ByRef, so a caller passing an empty name gets
            ' C13_DoctorPrescription.rpt written back into its variable.
            P_RptName = "C13_DoctorPrescription.rpt"
        End If

        objReportDoc.Dispose()
        objReportDoc = Nothing
        objReportDoc = New ReportDocument

        ' Report files are loaded from the WArea folder.
        pFileName = WArea & "\" & P_RptName
        objReportDoc.FileName = pFileName

        For I = 0 To objReportDoc.Database.Tables.Count - 1
            objReportDoc.Database.Tables(I).SetDataSource(objRecordSet(I))
        Next I

        objReportDoc.VerifyDatabase()
        objReportDoc.Refresh()
        ' P_Papersize is used directly as a PaperSize value, and 256 is replaced by the printer's
        ' default size.
        objReportDoc.PrintOptions.PaperSize = P_Papersize
        If P_Papersize = "256" Then
            objReportDoc.PrintOptions.PaperSize = PaperSize.DefaultPaperSize
        End If
        ' Orientation 1 forces portrait and 2 landscape; any other value keeps the orientation
        ' stored in the report.
        If P_Orientation = 1 Then
            objReportDoc.PrintOptions.PaperOrientation = PaperOrientation.Portrait
        End If
        If P_Orientation = 2 Then
            objReportDoc.PrintOptions.PaperOrientation = PaperOrientation.Landscape
        End If
        ' Margins start from the report's stored margins, and only positive arguments replace a
        ' side, after conversion by Sk_ConvInchtoPixel. For example, P_Top = 1 with the rest 0
        ' changes only the top margin.
        pMargin = objReportDoc.PrintOptions.PageMargins
        If P_Top > 0 Then pMargin.topMargin = Sk_ConvInchtoPixel(P_Top)
        If P_Bottom > 0 Then pMargin.bottomMargin = Sk_ConvInchtoPixel(P_Bottom)
        If P_Left > 0 Then pMargin.leftMargin = Sk_ConvInchtoPixel(P_Left)
        If P_Right > 0 Then pMargin.rightMargin = Sk_ConvInchtoPixel(P_Right)
        objReportDoc.PrintOptions.ApplyPageMargins(pMargin)

        objReportDoc.PrintOptions.PrinterName = PrinterNamejk
        ' P_Type 0 shows the modal viewer. Any other value is passed to Sk_ExportCrystalReport
        ' with the document name Pres-<number>, and a non-blank returned path is opened through
        ' ShellExecute.
        If P_Type = 0 Then
            F.Sk_CViewer.ReportSource = objReportDoc
            F.Sk_CViewer.Zoom(100)
            F.ShowDialog()
        Else
            pDocName = "Pres-" & P_Invno
            pPath = Sk_ExportCrystalReport(objReportDoc, P_Type, pDocName, 1)
            If LTrim(RTrim(pPath)) <> "" Then
                ShellExecute(Frm.Handle.ToInt32, "Open", pPath, Nothing, Nothing, 3)
            End If
        End If

        ' ShowDialog blocks until the viewer closes, so the recordsets and document are released
        ' only after the preview ends.
        For I = LBound(objRecordSet) To UBound(objRecordSet)
            objRecordSet(I).Close()
        Next I
        objReportDoc.Close()
        objReportDoc.Dispose()
        RsPrescriptionDiagnosisDetail.Close()
        NewRsTemp.Close()
        rstCmAdjSaleInv.Close()
        cnnPrescription.Close()

        ' If Sk_TempReport.rpt exists, it is copied over the report file in WArea and then
        ' deleted.
        If Sk_FileExists("Sk_TempReport.rpt") = True Then
            obj = CreateObject("Scripting.FilesystemObject") : sourceDir = WArea & "\Sk_TempReport.rpt" : DBDestDir = WArea & "\" & P_RptName
            obj.CopyFile(sourceDir, DBDestDir) : obj.DeleteFile(sourceDir)
        End If
        F = Nothing
    End Function
    ''' <summary>
    ''' Prints or exports journal voucher P_Mno with its detail lines, voucher types, parties,
    ''' company and one copy-label row per copy number.
    ''' </summary>
    Function SK_MJournalMnoPreview(ByRef P_RptName As String, ByRef P_Mno As String, Optional ByRef P_Type As Integer = 0 _
                                          , Optional ByRef P_PrtSetup As Integer = 0 _
                                          , Optional ByRef P_Papersize As Integer = 0 _
                                          , Optional ByRef P_Height As Integer = 0 _
                                          , Optional ByRef P_Width As Integer = 0 _
                                          , Optional ByRef P_Orientation As Integer = 0 _
                                          , Optional ByRef P_Top As Integer = 0 _
                                          , Optional ByRef P_Bottom As Integer = 0 _
                                          , Optional ByRef P_Left As Integer = 0 _
                                          , Optional ByRef P_Right As Integer = 0, Optional ByRef NoofCopies As Short = 0, Optional ByRef ShowCurBal As Short = 0)
        ' Errors are skipped line by line here too, so the closing steps still run after a
        ' failure.
        On Error Resume Next

        Dim DBDestDir As String
        Dim sourceDir As String
        Dim SNo As String
        Dim pFileName As String
        Dim I As Integer
        Dim Frm As New Sk_FrmReport
        Dim F As Sk_FrmReport = Frm
        With F
            Dim cnnMjournal As ADODB.Connection
            Dim rstMjournal As ADODB.Recordset
            Dim rstMjournalDetail As ADODB.Recordset
            Dim rstVchtype As ADODB.Recordset
            Dim rstParty As ADODB.Recordset
            Dim rstCompany As ADODB.Recordset
            Dim rstPcopymaster As ADODB.Recordset
            Dim rptApp As CrystalDecisions.CrystalReports.Engine.ReportDocument
            Dim pTable As CrystalDecisions.CrystalReports.Engine.Table
            Dim pTable1 As CrystalDecisions.CrystalReports.Engine.Table
            Dim pTable2 As CrystalDecisions.CrystalReports.Engine.Table
            Dim pTable3 As CrystalDecisions.CrystalReports.Engine.Table
            Dim pTable4 As CrystalDecisions.CrystalReports.Engine.Table
            Dim pTable5 As CrystalDecisions.CrystalReports.Engine.Table
            Dim obj As Object
            Dim Nocopy As Integer
            Dim PcopyList As String

            ' The copy list becomes a quoted IN list: NoofCopies 3 gives '1','2','3', while 0 or a
            ' negative count gives '1'.
            Nocopy = NoofCopies
            PcopyList = ""

            If Val(Nocopy) > 0 Then
                I = 1
                Do Until Val(I) > Val(Nocopy)
                    If PcopyList = "" Then
                        PcopyList = "'" & I & "'"
                    Else
                        PcopyList = PcopyList & "," & "'" & I & "'"
                    End If
                    I = I + 1
                Loop
            Else
                PcopyList = "'1'"
            End If

            cnnMjournal = New ADODB.Connection
            rstMjournal = New ADODB.Recordset
            rstMjournalDetail = New ADODB.Recordset
            rstVchtype = New ADODB.Recordset
            rstParty = New ADODB.Recordset
            rstCompany = New ADODB.Recordset
            rstPcopymaster = New ADODB.Recordset

            cnnMjournal.Open(ConnectionString)
            ' The viewer form is captioned before it is shown.
            .Text = "Print Preview"

            rptApp = Nothing
            rptApp = New ReportDocument

            pFileName = WArea & "\" & P_RptName
            rptApp.FileName = pFileName

            ' Six tables are taken by fixed index, so the report must define at least six, ordered
            ' as the SetDataSource calls below: Mjournal, detail, Vchtype, Party, Company,
            ' Pcopymaster.
            pTable = rptApp.Database.Tables(0)
            pTable1 = rptApp.Database.Tables(1)
            pTable2 = rptApp.Database.Tables(2)
            pTable3 = rptApp.Database.Tables(3)
            pTable4 = rptApp.Database.Tables(4)
            pTable5 = rptApp.Database.Tables(5)

            ' The quoted number is passed to RG_PrepareTaxCalProductWise before the Mjournal
            ' query, which reads temp4. That order matters because the query left-joins temp4 on
            ' invno = mno.
            SNo = "'" & P_Mno & "'"
            Dim pMargin As CrystalDecisions.Shared.PageMargins
            RG_PrepareTaxCalProductWise(SNo, 777, 0, "")

            ' The left join keeps the voucher row even without a temp4 match, leaving the temp4
            ' columns Null. Trimming both sides lets " J12 " match a stored "J12".
            rstMjournal.Open("Select Mjournal.*,temp4.string1,temp4.string2,temp4.string3,temp4.string4,temp4.string5,temp4.double1 ,temp4.string6 as HSNCODE From Mjournal left join temp4 on Mjournal.mno=temp4.invno Where Ltrim(Rtrim(Mno)) = '" & Replace(LTrim(RTrim(P_Mno)), "'", "''") & "'", cnnMjournal, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            rstMjournalDetail.Open("Select * From  Mjournaldetail Where Ltrim(Rtrim(Mno)) = '" & Replace(LTrim(RTrim(P_Mno)), "'", "''") & "'", cnnMjournal, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            rstVchtype.Open("Select * From Vchtype", cnnMjournal, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            rstParty.Open("Select * From Party", cnnMjournal, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            rstCompany.Open("Select * From Company", cnnMjournal, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            ' Only Pcopymaster rows whose Pcopyno value is in the copy list reach the report.
            rstPcopymaster.Open("Select * From Pcopymaster Where Val(Pcopyno) In (" & PcopyList & ")", cnnMjournal, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            pTable.SetDataSource(rstMjournal)
            pTable1.SetDataSource(rstMjournalDetail)
            pTable2.SetDataSource(rstVchtype)
            pTable3.SetDataSource(rstParty)
            pTable4.SetDataSource(rstCompany)
            pTable5.SetDataSource(rstPcopymaster)

            rptApp.VerifyDatabase()
            rptApp.Refresh()

            rptApp.PrintOptions.PaperSize = P_Papersize
            If P_Papersize = "256" Then
                rptApp.PrintOptions.PaperSize = PaperSize.DefaultPaperSize

            End If
            If P_Orientation = 1 Then
                rptApp.PrintOptions.PaperOrientation = PaperOrientation.Portrait
            End If
            If P_Orientation = 2 Then
                rptApp.PrintOptions.PaperOrientation = PaperOrientation.Landscape
            End If

            pMargin = rptApp.PrintOptions.PageMargins
            If P_Top > 0 Then pMargin.topMargin = Sk_ConvInchtoPixel(P_Top)
            If P_Bottom > 0 Then pMargin.bottomMargin = Sk_ConvInchtoPixel(P_Bottom)
            If P_Left > 0 Then pMargin.leftMargin = Sk_ConvInchtoPixel(P_Left)
            If P_Right > 0 Then pMargin.rightMargin = Sk_ConvInchtoPixel(P_Right)
            rptApp.PrintOptions.ApplyPageMargins(pMargin)

            rptApp.PrintOptions.PrinterName = PrinterNamejk

            ' The preview closes the form after the dialog returns. The export uses the name
            ' MJRL-<number>, and the path it returns is not opened here.
            If P_Type = 0 Then
                .Sk_CViewer.ReportSource = rptApp
                .Sk_CViewer.Zoom(100)
                .ShowDialog()
                .Close()
            Else
                Sk_ExportCrystalReport(rptApp, P_Type, "MJRL-" & P_Mno, 1)
            End If

            rstMjournal.Close()
            rstMjournalDetail.Close()
            rstVchtype.Close()
            rstParty.Close()
            rstCompany.Close()
            rstPcopymaster.Close()
            cnnMjournal.Close()
            rptApp.Close()
            rptApp.Dispose()

            If Sk_FileExists("Sk_TempReport.rpt") = True Then
                obj = CreateObject("Scripting.FilesystemObject") : sourceDir = WArea & "\Sk_TempReport.rpt" : DBDestDir = WArea & "\" & P_RptName
                obj.CopyFile(sourceDir, DBDestDir) : obj.DeleteFile(sourceDir)

            End If

        End With
        ' F and Frm refer to the same form, so Frm.Close still reaches it after F is cleared.
        F = Nothing
        Frm.Close()
    End Function
    ''' <summary>
    ''' Prints or exports bill-adjustment rows whose sno is in P_Invno, a comma-separated list of
    ''' SQL literals such as 'B1','B2'.
    ''' </summary>
    Function RG_BillCollPreview(ByVal P_RptName As String, ByVal P_Invno As String, Optional ByVal P_Type As Integer = 0, Optional ByVal P_PrtSetup As Integer = 0 _
                                          , Optional ByVal P_Papersize As Integer = 0, Optional ByVal P_Height As Integer = 0 _
                                          , Optional ByVal P_Width As Integer = 0, Optional ByVal P_Orientation As Integer = 0 _
                                          , Optional ByVal P_Top As Integer = 0, Optional ByVal P_Bottom As Integer = 0, Optional ByVal P_Left As Integer = 0, Optional ByVal P_Right As Integer = 0, Optional ByVal NoofCopies As Integer = 0, Optional ByVal P_ProdOrder As Integer = 0)
        On Error Resume Next

        Dim DBDestDir As String
        Dim sourceDir As String
        Dim pPath As String
        Dim pDocName As String
        Dim I As Integer
        Dim sqlStringCollection As String = String.Empty
        Dim SqlMoney As String = String.Empty
        Dim SqlParty5 As String = String.Empty
        Dim SqlDistrict As String = String.Empty
        Dim SqlCompany As String = String.Empty
        Dim SqlParty4 As String = String.Empty
        Dim SqlParty3 As String = String.Empty
        Dim SqlParty2 As String = String.Empty
        Dim SqlParty1 As String = String.Empty
        Dim SqlParty As String = String.Empty
        Dim SqlBillAdjustment As String = String.Empty
        Dim C As Integer
        Dim strtmp As String
        Dim dup As Integer
        Dim CnnBillAdjustment As New ADODB.Connection
        Dim rstBillAdjustment As New ADODB.Recordset
        Dim arrSqlquerycollection() As String
        Dim pFileName As String
        Dim objReportDoc As New ReportDocument
        Dim obj As Object
        Dim objRecordSetCollection() As Recordset
        Dim Frm As New Sk_FrmReport
        Dim F As Sk_FrmReport = Frm
        With F
            If Val(CStr(NoofCopies)) = 0 Then
                NoofCopies = 1
            End If

            dup = NoofCopies

            strtmp = ""
            If Val(dup) > 0 Then
                C = 1
                Do Until Val(C) > Val(dup)
                    If strtmp = "" Then
                        strtmp = "'" & C & "'"
                    Else
                        strtmp = strtmp & "," & "'" & C & "'"
                    End If
                    C = C + 1
                Loop
            Else
                strtmp = "'1'"
            End If

            ' The list is checked before any connection is opened. If it fails, the function
            ' returns with no preview or export.
            If Not IsSqlLiteralList(P_Invno) Then
                Exit Function
            End If

            CnnBillAdjustment.Open(ConnectionString)

            ' P_Invno is inserted into the IN clause unchanged, so this query depends on the
            ' IsSqlLiteralList check above.
            SqlBillAdjustment = "SELECT * from BillAdjustment WHERE sno in (" & P_Invno & ") "
            ' The party subqueries take codes from every BillAdjustment row, not only the rows
            ' selected by P_Invno.
            SqlParty = "SELECT * from party WHERE PCODE IN (SELECT DISTINCT PCODE from BillAdjustment)"
            SqlParty1 = "SELECT * from party WHERE PCODE IN (SELECT DISTINCT Salespersonno from BillAdjustment)"
            SqlParty2 = "select * from party where accounttype=17"
            SqlParty3 = "select * from party where accounttype=16"
            SqlParty4 = "select * from party where accounttype=11"
            SqlCompany = "SELECT * FROM company"
            SqlDistrict = "SELECT * FROM district"
            SqlParty5 = "SELECT * FROM party WHERE PCODE IN (SELECT DISTINCT Collectedby from BillAdjustment)"
            SqlMoney = "SELECT * FROM [money]"

            ' The queries are joined with "::" and split back into ten, indexes 0 to 9. A query
            ' text containing "::" would split into extra pieces and shift every later index.
            sqlStringCollection = SqlBillAdjustment & "::" & SqlParty & "::" & SqlParty1 & "::" & SqlParty2 & "::" & SqlParty3 & "::" & SqlParty4 & "::" & SqlCompany & "::" & SqlDistrict & "::" & SqlParty5 & "::" & SqlMoney

            arrSqlquerycollection = Split(sqlStringCollection, Delimiter:="::")

            ReDim objRecordSetCollection(UBound(arrSqlquerycollection))
            Dim pMargin As CrystalDecisions.Shared.PageMargins
            For I = LBound(arrSqlquerycollection) To UBound(arrSqlquerycollection)
                objRecordSetCollection(I) = New Recordset
                objRecordSetCollection(I).Open(arrSqlquerycollection(I), CnnBillAdjustment, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            Next I

            objReportDoc = Nothing
            objReportDoc = New ReportDocument

            pFileName = WArea & "\" & P_RptName
            objReportDoc.FileName = pFileName

            For I = 0 To objReportDoc.Database.Tables.Count - 1
                objReportDoc.Database.Tables(I).SetDataSource(objRecordSetCollection(I))
            Next I

            objReportDoc.VerifyDatabase()
            objReportDoc.Refresh()

            ' Paper is fixed to A4 here, and the right margin is copied from the left so both
            ' sides match.
            objReportDoc.PrintOptions.PaperSize = CrystalDecisions.Shared.PaperSize.PaperA4

            pMargin = objReportDoc.PrintOptions.PageMargins

            pMargin.rightMargin = pMargin.leftMargin

            objReportDoc.PrintOptions.ApplyPageMargins(pMargin)
            objReportDoc.PrintOptions.PrinterName = PrinterNamejk

            ' The export name includes the raw list, so 'B1','B2' yields BILLCOLLECTION-'B1','B2'.
            ' A non-blank returned path is opened through ShellExecute.
            If P_Type = 0 Then
                F.Sk_CViewer.ReportSource = objReportDoc
                F.Sk_CViewer.Zoom(100)
                F.ShowDialog()
                F.Close()
            Else
                pDocName = "BILLCOLLECTION-" & P_Invno
                pPath = Sk_ExportCrystalReport(objReportDoc, P_Type, pDocName, 1)
                If LTrim(RTrim(pPath)) <> "" Then
                    ShellExecute(Frm.Handle.ToInt32, "Open", pPath, Nothing, Nothing, 3)
                End If
            End If

            CnnBillAdjustment.Close()
            objReportDoc.Close()
            objReportDoc.Dispose()

            ' As in the other procedures, a leftover Sk_TempReport.rpt replaces the report file in
            ' WArea and is then deleted.
            If Sk_FileExists("Sk_TempReport.rpt") = True Then
                obj = CreateObject("Scripting.FilesystemObject") : sourceDir = WArea & "\Sk_TempReport.rpt" : DBDestDir = WArea & "\" & P_RptName
                obj.CopyFile(sourceDir, DBDestDir) : obj.DeleteFile(sourceDir)
            End If

        End With
        F = Nothing
        Frm.Close()
    End Function

    ''' <summary>
    ''' Returns True only when the whole text is one or more comma-separated items, each a
    ''' single-quoted string or a number, with optional spaces around items. Nothing returns False.
    ''' </summary>
    Private Function IsSqlLiteralList(ByVal P_List As String) As Boolean
        If P_List Is Nothing Then Return False
        ' An item is either quotes around any characters except a lone apostrophe, with ''
        ' standing for one apostrophe inside, or an optionally signed number with an optional
        ' decimal part, such as -3.5.
        Dim pItem As String = "(?:'(?:[^']|'')*'|[-+]?\d+(?:\.\d+)?)"
        ' The ^ and $ anchors force the entire text to match. "'A''B', 12" passes, while "'A'B'",
        ' "1,,2", "B1" and the empty string fail.
        Return Regex.IsMatch(P_List, "^\s*" & pItem & "\s*(?:,\s*" & pItem & "\s*)*$")
    End Function
End Module
