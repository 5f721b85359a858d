Imports ADODB
Imports System.IO

Partial Module asModSaleInvoicePrint

''' <summary>
''' Takes a command string split on "|PMS|" and reads the login, connection string, printer, mail
''' flag and PDF settings from it into shared module fields. It then sets the work-area path from
''' local.accdb or the application folder, opens GlobalConnection, and hands the job to a preview or
''' print routine picked by the first field. pmsShowPrintDialog fills and shows the print options
''' window. WA_UpdateShareContext turns a numeric code into entry and table hints. The two
''' van-loading routines run one recordset per "::"-separated query, bind them to a Crystal report
''' by position, and show it in a modal viewer.
''' </summary>
Sub Main_menu(get_val As String)
    Dim filepath As String = ""
    ' On any error, PmsErr logs it and resumes at the next statement, so a missing field or a
    ' failed open does not end the routine.
    On Error GoTo PmsErr
    Dim sp() As String = Split(get_val, "|PMS|")
    filepath = My.Application.Info.DirectoryPath & "\" & sp(8)    'Connection file Path
    LoginOperator = sp(9)
    File_Flg = 0
    ConnectionString = sp(10)
    PrinterNamejk = sp(12)
    Dim Mail_Flag As Short = 0
    ' A missing or non-numeric field 13 gives Val("") = 0.
    Mail_Flag = Val(GetOptionalCommandPart(sp, 13, ""))
    Dim Pdf_Name As String = GetOptionalCommandPart(sp, 14, "")
    Dim Pdf_Folder As String = GetOptionalCommandPart(sp, 15, "")
    ' If a mobile-number parameter lands in the PDF name or folder position, that position is
    ' treated as empty.
    If WA_IsCommandMobileParam(Pdf_Name) Then Pdf_Name = ""
    If WA_IsCommandMobileParam(Pdf_Folder) Then Pdf_Folder = ""
    Dim local_conn_file As String = My.Application.Info.DirectoryPath & "\local.accdb"
    Dim connstr As String
    Dim LConn As New Connection
    Dim sqlstr As String
    Dim rs As New Recordset
    ' Only the first LocalInfo row's FilePath is used. Without local.accdb, the work area is the
    ' application folder.
    If System.IO.File.Exists(local_conn_file) Then
        connstr = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & My.Application.Info.DirectoryPath & "\local.accdb;Persist Security Info=False;Jet OLEDB:Database Password="
        LConn.Open(connstr)
        sqlstr = "Select * from LocalInfo"
        ' A static cursor lets RecordCount return the real row count, so the check below is
        ' meaningful.
        rs.Open(sqlstr, LConn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If rs.RecordCount > 0 Then
            WArea = rs.Fields("FilePath").Value
            WAreaAppPath = rs.Fields("FilePath").Value
        End If
        rs.Close()
        LConn.Close()
    Else
        WArea = My.Application.Info.DirectoryPath
        WAreaAppPath = My.Application.Info.DirectoryPath
    End If
    Dim Fso = Nothing
    GlobalConnection = New Connection
    GlobalConnection.ConnectionString = ConnectionString
    GlobalConnection.Open()
    Dim dosrs As New Recordset
    ' The mode comes from the first 12 characters of "|PMS|" field 0. These first three checks
    ' trim spaces, but GRID_PREVIEW and FORM_PREVIEW do not. Preview modes split the whole string
    ' again on "@" and index those fields.
    If RTrim(LTrim(Left(sp(0), 12))) = "CUST_PREVIEW" Then
        Dim getval1() As String = Split(get_val, "@")
        Dim Sub_Process As String
        Dim sub_Process1 As String
        Dim Report_Title As String
        Dim Report_Name As String
        Sub_Process = getval1(1)
        sub_Process1 = getval1(2)
        Report_Name = getval1(3)
        ReportFromDate = getval1(4)
        ReportToDate = getval1(5)
        Report_Title = getval1(6)
        If Sub_Process = "DAYBOOK" Then
            RG_DayBookPrint(Report_Name, sub_Process1)
        ElseIf Sub_Process = "REPORT" Then
            RG_ShowCustomPreview(Report_Name, sub_Process1, Report_Title)
        ElseIf Sub_Process = "PASSBOOK" Then
            ' The field must hold three "#"-separated values. Fewer values raise an index error,
            ' which is logged and skipped.
            Dim passbookParts() As String = Split(sub_Process1, "#")
            RG_PassBookLedger(Report_Name, passbookParts(0), passbookParts(1), passbookParts(2))
        ElseIf Sub_Process = "VANLOAD" Then
            ' Waits one second before building the van report.
            Sleep(1000)
            RG_VanLoad(Report_Name, sub_Process1)
        ElseIf Sub_Process = "VANLOADQ" Then
            Sleep(1000)
            RG_QuotationVanLoadingOnCrystal(Report_Name, sub_Process1)
        End If
    ElseIf RTrim(LTrim(Left(sp(0), 12))) = "DOSP_PREVIEW" Then
        ' "@" fields 1 to 7 carry the print type, the data value, the report name, the copy count,
        ' the master table, the detail table and the output path.
        Dim getval1() As String = Split(get_val, "@")
        Dim Sub_Process As String
        Dim sub_Process1 As String
        Dim Print_Copies As Short
        Dim Master_Table As String
        Dim Detail_Table As String
        Dim savePath As String
        Dim Report_Name As String
        Sub_Process = getval1(1)
        sub_Process1 = getval1(2)
        Report_Name = getval1(3)
        Print_Copies = Val(getval1(4))
        Master_Table = getval1(5)
        Detail_Table = getval1(6)
        savePath = getval1(7)
        Dim dosconn As New Connection
        Dim stroos As String
        dosconn.ConnectionString = ConnectionString
        dosconn.Open()
        Dim counti As Short = 0
        Dim jpm_flg As Boolean = False
        stroos = "Select sectorid from company where sectorid=5"
        dosrs.Open(stroos, dosconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        counti = dosrs.RecordCount
        ' Any company row with sectorid 5 sets the project type to PMSR. No rows gives PMSW.
        If counti > 0 Then
            jpm_flg = True
        End If
        dosrs.Close()
        dosconn.Close()
        If jpm_flg Then
            asProjectType = "PMSR"
        Else
            asProjectType = "PMSW"
        End If
        ' The work area is reset to the application folder, which replaces any path read from
        ' local.accdb.
        WArea = My.Application.Info.DirectoryPath
        WAreaAppPath = My.Application.Info.DirectoryPath
        ' A type that matches no group runs no print routine, but printconf.txt is still written
        ' below.
        If Sub_Process = "DISTRIBUTION" Or Sub_Process = "TRANSFEROUT" Or Sub_Process = "SAMPLE" Or Sub_Process = "PACKINGSLIP" Or Sub_Process = "QUOTATION" Then
            InvoicePrintDosGeneral4444Half(sub_Process1, Report_Name, Print_Copies, Master_Table, Detail_Table, savePath)
        ElseIf Sub_Process = "PURCHASE" Or Sub_Process = "TRANSFERIN" Or Sub_Process = "CHALLAN" Then
            PurchasePrintDosGeneral4444Half(sub_Process1, Report_Name, Print_Copies, Master_Table, Detail_Table, savePath)
        ElseIf Sub_Process = "MJOURNAL" Or Sub_Process = "MONEYRECEIPT" Or Sub_Process = "VOUCHER" Or Sub_Process = "JOURNAL" Then
            MoneyPrintDosGeneral4444Half(sub_Process1, Report_Name, Print_Copies, Master_Table, Detail_Table, savePath)
        ElseIf Sub_Process = "CREDITNOTE" Or Sub_Process = "DEBITNOTE" Or Sub_Process = "REPLACEIN" Then
            CreditPrintDosGeneral4444Half(sub_Process1, Report_Name, Print_Copies, Master_Table, Detail_Table, savePath)
        ElseIf Sub_Process = "REPLACEOUT" Then
            ReplaceOutPrintDosGeneral4444Half(sub_Process1, Report_Name, Print_Copies, Master_Table, Detail_Table, savePath)
        ElseIf Sub_Process = "SALEORDER" Or Sub_Process = "ORDERFORM" Then
            OrderInPrintDosGeneral203Half(sub_Process1, Report_Name, Print_Copies, Master_Table, Detail_Table, savePath)
        ElseIf Sub_Process = "GODOWNTRANSFER" Or Sub_Process = "HOLD" Or Sub_Process = "BREAKAGE" Or Sub_Process = "SURPLUS" Or Sub_Process = "SHORTAGE" Or Sub_Process = "RELEASE" Then
            PrintDosGeneral4444Half(sub_Process1, Report_Name, Print_Copies, Master_Table, Detail_Table, savePath)
        ElseIf Sub_Process = "SCHEMECIRCULAR" Then
            CompanySchemePrint(sub_Process1)
        End If
        ' A state of 1 means the connection is open.
        If GlobalConnection.State = 1 Then GlobalConnection.Close()
        'When you click on print button then a file created in software folder
        If System.IO.File.Exists(My.Application.Info.DirectoryPath & "\printconf.txt") Then
            System.IO.File.Delete(My.Application.Info.DirectoryPath & "\printconf.txt")
        End If
        ' printconf.txt is recreated only after the print routine has returned, and it records
        ' savePath.
        FileOpen(1, My.Application.Info.DirectoryPath & "\printconf.txt", OpenMode.Output)
        PrintLine(1, "File Written Completed: " & savePath)
        FileClose(1)    ' close the file.
        ' The End below ends the whole process at once. DOSP_PREVIEW therefore never reaches Exit
        ' Sub.
        Fso = Nothing
        End
    ElseIf RTrim(LTrim(Left(sp(0), 12))) = "BARC_PREVIEW" Then
        Dim getval1() As String = Split(get_val, "@")
        RG_BarCodeprint(getval1(1), getval1(2))
    ElseIf Left(sp(0), 12) = "GRID_PREVIEW" Then
        Dim getval1() As String = Split(get_val, "@")
        RG_GridPreview(getval1(1), getval1(2))
    ElseIf Left(sp(0), 12) = "FORM_PREVIEW" Then
        Dim getval1() As String = Split(get_val, "@")
        ' The dialog tag comes from "@" field 1, while its text comes from "|PMS|" field 2.
        pmsShowPrintDialog(getval1(1), sp(2))
    Else
        ' Any other first field is a Windows print job. It uses "|PMS|" fields 0 to 7, with field
        ' 3 passed through Val, plus the mail flag and PDF settings.
        WindowsPrintingCustom(sp(0), sp(1), sp(2), Val(sp(3)), sp(4), sp(5), sp(6), sp(7), Mail_Flag, Pdf_Name, Pdf_Folder)
    End If
    Exit Sub 'Error handling
PmsErr:
    ' The error is logged under the name "Main", with Erl giving the failing line label if there
    ' is one.
    Call LogErrorjk("Main", Err.Number, ErrorToString(), Erl)
    Resume Next
End Sub

Public Sub pmsShowPrintDialog(PrintDialogTag As String, Text5Text As String, Optional Combo1Text As String = "", Optional Option14Tag As String = "", Optional stateCode As String = "00", Optional PartyMobileNumber As String = "", Optional PartyName As String = "")
    'Go to the print option window
    On Error Resume Next
    ' With On Error Resume Next, a failing control assignment is skipped and the dialog still
    ' opens.
    Dim Tmp_frm As New PrintDialog
    Tmp_frm.Frame8.Visible = True
    Tmp_frm.Combo1.Text = Combo1Text
    Tmp_frm.Option14.Tag = Option14Tag
    Tmp_frm.Tag = PrintDialogTag
    Tmp_frm.Text5.Text = Text5Text
    Tmp_frm.txtMobileNo.Text = PartyMobileNumber
    ' The trimmed number is saved in the shared WA_LastKnownMobileFromUI before the dialog opens,
    ' so later code can read it.
    WA_LastKnownMobileFromUI = PartyMobileNumber.Trim()
    Tmp_frm.txtPartyName.Text = PartyName
    ' Only a positive numeric state code is shown. The default "00" and any non-numeric text leave
    ' the label blank, while "19" is shown as "19".
    If Val(stateCode) > 0 Then
        Tmp_frm.lblPartyStateCode.Text = stateCode
    Else
        Tmp_frm.lblPartyStateCode.Text = ""
    End If
    ' ShowDialog is modal, so the routine returns only after the window closes.
    Tmp_frm.ShowDialog()
End Sub


Public Sub WA_UpdateShareContext(ByVal recNo As String, ByVal remarksStyle As Integer)
    WA_CurrentRecNo = recNo.Trim()
    ' Both hints are cleared first. An unlisted code, such as 9999, leaves them empty while the
    ' record number is still kept.
    WA_CurrentEntryHint = ""
    WA_CurrentMainTableHint = ""
    ' Each code sets an upper-case entry hint and a lower-case table name. For example, 1102 gives
    ' SALE/sale, 31302 gives DEBIT/debit, and 1302 gives SALEORDER/orderin.
    Select Case remarksStyle
        Case 1102
            WA_CurrentEntryHint = "SALE"
            WA_CurrentMainTableHint = "sale"
        Case 2102
            WA_CurrentEntryHint = "PURCHASE"
            WA_CurrentMainTableHint = "purchase"
        Case 2202
            WA_CurrentEntryHint = "CHALLAN"
            WA_CurrentMainTableHint = "challan"
        Case 3102
            WA_CurrentEntryHint = "CREDIT"
            WA_CurrentMainTableHint = "credit"
        Case 31302
            WA_CurrentEntryHint = "DEBIT"
            WA_CurrentMainTableHint = "debit"
        Case 3202
            WA_CurrentEntryHint = "TRANSFERIN"
            WA_CurrentMainTableHint = "transferin"
        Case 3302
            WA_CurrentEntryHint = "TRANSFEROUT"
            WA_CurrentMainTableHint = "transferout"
        Case 1302
            WA_CurrentEntryHint = "SALEORDER"
            WA_CurrentMainTableHint = "orderin"
        Case 1402
            WA_CurrentEntryHint = "SAMPLE"
            WA_CurrentMainTableHint = "sample"
        Case 1502
            WA_CurrentEntryHint = "MONEY"
            WA_CurrentMainTableHint = "money"
        Case 5102
            WA_CurrentEntryHint = "VOUCHER"
            WA_CurrentMainTableHint = "voucher"
        Case 5202
            WA_CurrentEntryHint = "JOURNAL"
            WA_CurrentMainTableHint = "journal"
        Case 5302
            WA_CurrentEntryHint = "MJOURNAL"
            WA_CurrentMainTableHint = "mjournal"
    End Select
End Sub


Sub RG_QuotationVanLoadingOnCrystal(ByRef P_RptName As String, ByRef R_Query As String)
    On Error Resume Next
    Dim SC_Con As New Connection
    Dim rpt As CrystalDecisions.CrystalReports.Engine.ReportDocument
    Dim rs() As Recordset
    Dim rptsource As String, wppath As String, TempFso As Object
    Dim ri, Count_Tbl, rj, rk As Integer
    Dim R_Query1() As String
    Dim s As New Sk_FrmReport
    ' s1 and s are the same form instance.
    Dim s1 As Sk_FrmReport = s
    SC_Con.Open(ConnectionString)
    s1.Text = "Print Preview"
    ' Each "::"-separated query gets its own recordset at the same index. For example, "q1::q2"
    ' fills rs(0) and rs(1).
    R_Query1 = Split(R_Query, "::")
    Count_Tbl = UBound(R_Query1)
    ReDim rs(0 To Count_Tbl)
    For ri = LBound(R_Query1) To UBound(R_Query1)
        rs(ri) = New Recordset
        rs(ri).Open(R_Query1(ri), SC_Con, CursorTypeEnum.adOpenStatic)
    Next
    rpt = Nothing
    rpt = New CrystalDecisions.CrystalReports.Engine.ReportDocument
    wppath = WArea & "\" & P_RptName
    rpt.FileName = wppath
    ' Main-report table i is bound to recordset i, so the query order must match the report's
    ' table order.
    For ri = 0 To rpt.Database.Tables.Count - 1
        rpt.Database.Tables(ri).SetDataSource(rs(ri))
    Next
    If rpt.Subreports.Count > 0 Then
        For rj = 0 To rpt.Subreports.Count - 1
            For rk = 0 To rpt.Subreports(rj).Database.Tables.Count - 1
                ' Each subreport's tables are bound from rs(0) upward, the same order used for the
                ' main report's tables.
                rpt.Subreports(rj).Database.Tables(rk).SetDataSource(rs(rk))
            Next
        Next
    End If
    ' The database is verified and then refreshed after binding, so the preview reflects the new
    ' recordsets.
    rpt.VerifyDatabase()
    rpt.Refresh()
    ' The title shows the shared ReportFromDate and ReportToDate as dd/MM/yy, for example "From
    ' 01/04/24 To 30/04/24".
    rpt.SummaryInfo.ReportTitle = "Van Loading Report From " & Format(ReportFromDate, "dd/MM/yy") & " To " & Format(ReportToDate, "dd/MM/yy")
    s1.Sk_CViewer.ReportSource = rpt
    s1.Sk_CViewer.Zoom(100)
    s1.ShowDialog()
    s1.Close()
    ' The report and recordsets are released only after the modal viewer has closed.
    rpt.Close()
    rpt.Dispose()
    For ri = LBound(rs) To UBound(rs)
        rs(ri).Close()
    Next
    SC_Con.Close()
    ' If Sk_FileExists finds Sk_TempReport.rpt, the work-area copy is written over the template
    ' path and then deleted.
    If Sk_FileExists("Sk_TempReport.rpt") Then
        TempFso = CreateObject("Scripting.FilesystemObject")
        rptsource = WArea & "\Sk_TempReport.rpt"
        wppath = WArea & "\" & P_RptName
        TempFso.CopyFile(rptsource, wppath)
        TempFso.DeleteFile(rptsource)
    End If
    s1 = Nothing
    s.Close()
End Sub


Sub RG_VanLoad(ByRef P_RptName As String, ByRef R_Query As String)
    On Error Resume Next
    Dim SC_Con As New Connection
    Dim rpt As CrystalDecisions.CrystalReports.Engine.ReportDocument
    Dim rs() As Recordset
    Dim rptsource As String, wppath As String, TempFso As Object
    Dim ri, Count_Tbl, rj, rk As Integer
    Dim R_Query1() As String

    SC_Con.Open(ConnectionString)
    R_Query1 = Split(R_Query, "::")
    Count_Tbl = UBound(R_Query1)
    ReDim rs(0 To Count_Tbl)
    For ri = LBound(R_Query1) To UBound(R_Query1)
        rs(ri) = New Recordset
        ' This routine uses a dynamic cursor, where the quotation version uses a static one. The
        ' binding by index is the same.
        rs(ri).Open(R_Query1(ri), SC_Con, CursorTypeEnum.adOpenDynamic)
    Next
    rpt = New CrystalDecisions.CrystalReports.Engine.ReportDocument
    wppath = WArea & "\" & P_RptName
    rpt.FileName = wppath

    For ri = 0 To rpt.Database.Tables.Count - 1
        rpt.Database.Tables(ri).SetDataSource(rs(ri))
    Next
    If rpt.Subreports.Count > 0 Then
        For rj = 0 To rpt.Subreports.Count - 1
            For rk = 0 To rpt.Subreports(rj).Database.Tables.Count - 1
                rpt.Subreports(rj).Database.Tables(rk).SetDataSource(rs(rk))
            Next
        Next
    End If

    ' The viewer form is created only after every table has its data source.
    Dim VanFrm As New Sk_FrmReport
    Dim VanFrm1 As Sk_FrmReport = VanFrm
    rpt.VerifyDatabase()
    rpt.Refresh()
    rpt.SummaryInfo.ReportTitle = "Van Loading Report From " & Format(ReportFromDate, "dd/MM/yy") & " To " & Format(ReportToDate, "dd/MM/yy")
    VanFrm1.Sk_CViewer.ReportSource = rpt
    VanFrm1.Sk_CViewer.Zoom(100)
    VanFrm1.ShowDialog()
    VanFrm1.Close()
    rpt.Close()
    rpt.Dispose()

    For ri = LBound(rs) To UBound(rs)
        rs(ri).Close()
    Next
    SC_Con.Close()
    If Sk_FileExists("Sk_TempReport.rpt") Then
        TempFso = CreateObject("Scripting.FilesystemObject")
        rptsource = WArea & "\Sk_TempReport.rpt"
        wppath = WArea & "\" & P_RptName
        TempFso.CopyFile(rptsource, wppath)
        TempFso.DeleteFile(rptsource)
    End If
    VanFrm1 = Nothing
End Sub


End Module
