' Builds a money-receipt report for one or more receipt numbers passed as a comma-separated
' string. It first fills the temp3 work table with one row per receipt, holding adjusted-bill
' details and an optional current balance, and then binds six recordsets to the report's tables by
' position. After that it takes one of three paths: export a PDF to OPERATION\MAILDOC and return
' its name, show a modal preview, or export through Sk_ExportCrystalReport and open the result.
' The order matters because the Money query left-joins temp3 and temp4, so both must be prepared
' before it runs.
Imports ADODB
Imports System.IO
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Partial Module asModSaleInvoicePrint

    ''' <summary>
    ''' Only the mail path assigns a return value (the PDF file name). The preview and export paths
    ''' return nothing.
    ''' </summary>
    Function SK_MoneyPrintPreview(ByRef P_RptName As String, ByRef P_Mno As String, Optional ByRef P_Type As Integer = 0, Optional ByRef P_PrtSetup As Integer = 0, Optional ByRef P_Papersize As Integer = 0, Optional ByRef P_Height As Integer = 0, Optional ByRef P_Width As Integer = 0, Optional ByRef P_Orientation As Integer = 0, Optional ByRef P_Top As Integer = 0, Optional ByRef P_Bottom As Integer = 0, Optional ByRef P_Left As Integer = 0, Optional ByRef P_Right As Integer = 0, Optional ByRef NoofCopies As Short = 0, Optional ByRef P_ProdOrder As Short = 0, Optional ByRef ShowCurBal As Short = 0, Optional ByRef MailInvoice As Short = 0)
        ' A failing statement is skipped and the next one runs, so a failed query or export does
        ' not stop the later binding and closing steps.
        On Error Resume Next
        Dim WFso As Object
        Dim Pdfreportfilename, WDestfilename, WSourcefilename, WCrpname As String
        Dim I, Z As Integer
        Dim WMoneySql, WHere As String
        Dim con As ADODB.Connection
        Dim Rs, Rs1, Rs2, Rs3, Rs4, Rs5 As ADODB.Recordset
        Dim LevDate As Date
        Dim CurBal As String
        Dim Curbalamt As Double
        Dim MnoArr() As String
        Dim Mno, MnoWhere As String

        Dim report As ReportDocument
        Dim Moneytable, MoneyDetailtable, DistrictTbl, PartyTbl As Table
        Dim CompanyTbl, CopyMasterTbl As Table
        Dim Frm As New Sk_FrmReport
        Dim NewForm As Sk_FrmReport
        Dim CopyNoWhere As String
        Dim IntNoofCopy As Integer

        NewForm = Frm
        ' Builds a quoted list of copy numbers from 1 to NoofCopies, for example 3 gives
        ' '1','2','3'; zero or a negative count gives '1'. The list selects which Pcopymaster rows
        ' reach the report.
        IntNoofCopy = NoofCopies
        CopyNoWhere = ""
        If Val(IntNoofCopy) > 0 Then
            I = 1
            Do Until Val(I) > Val(IntNoofCopy)
                If CopyNoWhere = "" Then
                    CopyNoWhere = "'" & I & "'"
                Else
                    CopyNoWhere = CopyNoWhere & "," & "'" & I & "'"
                End If
                I += 1
            Loop
        Else
            CopyNoWhere = "'" & "1" & "'"
        End If

        con = New ADODB.Connection
        Rs = New ADODB.Recordset
        Rs1 = New ADODB.Recordset
        Rs2 = New ADODB.Recordset
        Rs3 = New ADODB.Recordset
        Rs4 = New ADODB.Recordset
        Rs5 = New ADODB.Recordset
        con.Open(ConnectionString)
        NewForm.Text = "Print Preview"
        Mno = P_Mno

        ' Each receipt number has its quotes doubled and is wrapped in quotes, so "A1,B'2" becomes
        ' 'A1','B''2'. Items are not trimmed here, while the later queries compare against
        ' Ltrim(Rtrim(Mno)).
        MnoArr = Split(Mno, ",")
        For I = LBound(MnoArr) To UBound(MnoArr)
            If MnoWhere = "" Then
                MnoWhere = "'" & Replace(MnoArr(I), "'", "''") & "'"
            Else
                MnoWhere = MnoWhere & "," & "'" & Replace(MnoArr(I), "'", "''") & "'"
            End If
        Next
        WHere = MnoWhere

        NewForm.Text = "Print Preview"
        If Rs.State = 1 Then Rs.Close()
        ' Clears temp3 so it holds only the rows written by this call.
        Rs.Open("delete from temp3", con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        Dim StNo, StDate, StGross, StAdjAmt, AdjBalance As String
        For I = LBound(MnoArr) To UBound(MnoArr)
            ' These outputs are reset for each receipt so one receipt's adjustment values cannot
            ' carry into the next. Sk_BillAdjustmentDetail fills them by reference.
            StNo = ""
            StDate = ""
            StGross = ""
            StAdjAmt = ""
            AdjBalance = ""
            Curbalamt = 0
            Sk_BillAdjustmentDetail(MnoArr(I), 4, con, StNo, StDate, StGross, StAdjAmt, AdjBalance, Nothing, Nothing)
            If Rs.State = 1 Then Rs.Close()
            Rs.Open("select top 1  mdate,pcode from moneydetail " & _
                    "where mno = '" & Replace(MnoArr(I), "'", "''") & "'" & _
                    " and acctype='Cr'", con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockPessimistic)
            ' When no Cr detail row exists, Z and LevDate keep the previous receipt's
            ' values, and Curbalamt is 0.
            If Rs.RecordCount > 0 Then
                Z = (Rs.Fields("pcode").Value)
                LevDate = (Rs.Fields("mdate").Value)
                ' Moves the date one day past the Cr row's mdate before it is passed to
                ' ReturnBalance, for example the 10th becomes the 11th.
                LevDate = DateTime.FromOADate(LevDate.ToOADate + 1)
                If Val(ShowCurBal) > 0 Then
                    Curbalamt = ReturnBalance(Z, LevDate, "")
                Else
                    Curbalamt = 0
                End If
            End If
            ' Negative balances are shown unsigned with a Cr. suffix, so -250.5 becomes "250.50
            ' Cr."; zero and positive values get Dr., for example "0.00 Dr.".
            If Curbalamt < 0 Then
                CurBal = Format((Curbalamt * (-1)), "######0.00") & " Cr."
            Else
                CurBal = Format((Curbalamt), "#######0.00") & " Dr."
            End If

            If Rs.State = 1 Then Rs.Close()
            ' temp3 is reopened for each receipt and one row is written, keyed by InvNo. InvNo is
            ' the join key used by the Money query below.
            Rs.Open("select * from temp3", con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic)
            Rs.AddNew()
            Rs.Fields("InvNo").Value = MnoArr(I)
            Rs.Fields("AdjBillno").Value = StNo
            ' An empty adjusted-bill date is stored as DBNull rather than an empty string.
            If StDate <> "" Then
                Rs.Fields("AdjBillDate").Value = StDate
            Else
                Rs.Fields("AdjBillDate").Value = DBNull.Value
            End If
            Rs.Fields("curbal").Value = CurBal
            Rs.Fields("AdjBillGross").Value = StGross
            Rs.Fields("AdjAmt").Value = StAdjAmt
            Rs.Fields("AdjBalance").Value = AdjBalance
            Rs.UpdateBatch(AffectEnum.adAffectCurrent)
        Next
        report = Nothing
        report = New ReportDocument

        ' The report file is loaded from the WArea folder.
        WCrpname = WArea + "\" & P_RptName
        report.FileName = WCrpname

        ' Tables are taken by index 0 to 5, so the report's table order must match the recordsets
        ' bound to them below.
        Moneytable = report.Database.Tables(0)
        MoneyDetailtable = report.Database.Tables(1)
        DistrictTbl = report.Database.Tables(2)
        PartyTbl = report.Database.Tables(3)
        CompanyTbl = report.Database.Tables(4)
        CopyMasterTbl = report.Database.Tables(5)
        ' Runs before the Money query, which left-joins temp4 on invno.
        RG_PrepareTaxCalProductWise(WHere, 6, 0, "")

        If Rs.State = 1 Then Rs.Close()
        ' The LEFT JOINs keep Money rows that have no temp3 or temp4 match; temp4.string6 is
        ' exposed as HSNCODE.
        WMoneySql = "Select [Money].*,temp3.AdjBillno As AdjBillno, " & _
                       "temp3.AdjBillDate As AdjBillDate,temp3.AdjBillGross As AdjBillGross," & _
                       "temp3.AdjAmt As AdjAmt, temp3.AdjBalance As AdjBalance,temp3.curbal As CurBal," & _
                       "temp4.string1,temp4.string2,temp4.string3, temp4.string4,temp4.string5,temp4.double1,temp4.string6 as HSNCODE" & _
                       " From ([Money] LEFT JOIN temp3 on [Money].mno=temp3.invno) left join temp4 on [money].mno=temp4.invno" & _
                       " Where Ltrim(Rtrim(Mno)) in (" & WHere & ") "
        Rs.Open(WMoneySql, con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        Rs1.Open("Select * From Moneydetail " & _
        "Where Ltrim(Rtrim(Mno)) IN (" & WHere & ")", con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        Rs2.Open("Select * From District", con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        Rs3.Open("Select * From Party", con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        Rs4.Open("Select * From Company", con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        ' Pcopyno is converted with Val and compared against the quoted copy list built earlier.
        Rs5.Open("Select * From Pcopymaster " & _
        "Where Val(Pcopyno) In (" & CopyNoWhere & ")", con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        Moneytable.SetDataSource(Rs)
        MoneyDetailtable.SetDataSource(Rs1)
        DistrictTbl.SetDataSource(Rs2)
        PartyTbl.SetDataSource(Rs3)
        CompanyTbl.SetDataSource(Rs4)
        CopyMasterTbl.SetDataSource(Rs5)
        ' Verification and refresh come after every SetDataSource call, so the report reads the
        ' recordsets just bound.
        report.VerifyDatabase()
        report.Refresh()
        report.PrintOptions.PaperSize = P_Papersize
        ' A paper size of 256 is replaced with the printer's default size.
        If P_Papersize = 256 Then
            report.PrintOptions.PaperSize = PaperSize.DefaultPaperSize
        End If
        ' Orientation 1 sets portrait and 2 sets landscape; any other value leaves the report's
        ' own setting.
        If P_Orientation = 1 Then report.PrintOptions.PaperOrientation = PaperOrientation.Portrait
        If P_Orientation = 2 Then report.PrintOptions.PaperOrientation = PaperOrientation.Landscape

        Dim PrintMarging As PageMargins = report.PrintOptions.PageMargins
        ' Only positive margins override the report's margins; each is converted with
        ' Sk_ConvInchtoPixel before being applied.
        If P_Top > 0 Then
            PrintMarging.topMargin = Sk_ConvInchtoPixel(P_Top)
        End If
        If P_Bottom > 0 Then
            PrintMarging.bottomMargin = Sk_ConvInchtoPixel(P_Bottom)
        End If
        If P_Left > 0 Then
            PrintMarging.leftMargin = Sk_ConvInchtoPixel(P_Left)
        End If
        If P_Right > 0 Then
            PrintMarging.rightMargin = Sk_ConvInchtoPixel(P_Right)
        End If
        report.PrintOptions.ApplyPageMargins(PrintMarging)
        report.PrintOptions.PrinterName = PrinterNamejk
        ' The mail path creates OPERATION\MAILDOC if needed and names the file from the receipt
        ' list without quotes, so 'A1','B2' gives MONEY_A1,B2.pdf. It then closes the data objects
        ' and jumps to SkipClose, skipping the temp report copy.
        If MailInvoice = 1 Then
            Dim StrPath As String
            StrPath = My.Application.Info.DirectoryPath + "\OPERATION"
            If Directory.Exists(StrPath) = False Then
                Directory.CreateDirectory(StrPath)
            End If
            StrPath = My.Application.Info.DirectoryPath + "\OPERATION\" + "MAILDOC"
            If Directory.Exists(StrPath) = False Then
                Directory.CreateDirectory(StrPath)
            End If
            Dim Objfile = Nothing
            Dim filename As String
            filename = StrPath + "\MONEY_" + Replace(WHere, "'", "")
            report.ExportToDisk(ExportFormatType.PortableDocFormat, filename & ".pdf")
            SK_MoneyPrintPreview = "MONEY_" + Replace(WHere, "'", "") & ".pdf"
            Rs.Close()
            Rs1.Close()
            Rs2.Close()
            Rs3.Close()
            Rs4.Close()
            Rs5.Close()
            con.Close()
            GoTo SkipClose
        End If
        ' Type 0 shows a modal preview at 100% zoom; ShowDialog blocks until the form is closed.
        If P_Type = 0 Then
            NewForm.Sk_CViewer.ReportSource = report
            NewForm.Sk_CViewer.Zoom(100)
            NewForm.ShowDialog()
            GoTo SkipPrint
        End If
        ' Other types export under the name MRT- followed by the receipt list. A non-empty
        ' returned path is opened with ShellExecute using show mode 3.
        Pdfreportfilename = "MRT-" & P_Mno
        Dim wFilepath As String
        wFilepath = Sk_ExportCrystalReport(report, P_Type, Pdfreportfilename, 1)
        If LTrim(RTrim(wFilepath)) <> "" Then
            ShellExecute(Frm.Handle.ToInt32, "Open", wFilepath, vbNullString, vbNullString, 3)
        End If
SkipPrint:
        Rs.Close()
        Rs1.Close()
        Rs2.Close()
        Rs3.Close()
        Rs4.Close()
        Rs5.Close()
        con.Close()
        ' If Sk_TempReport.rpt is found, it is copied over the report file in WArea and then
        ' deleted.
        If Sk_FileExists("Sk_TempReport.rpt") Then
            WFso = CreateObject("Scripting.FilesystemObject")
            WSourcefilename = WArea & "\Sk_TempReport.rpt"
            WDestfilename = WArea & "\" & P_RptName
            WFso.CopyFile(WSourcefilename, WDestfilename)
            WFso.DeleteFile(WSourcefilename)
        End If
SkipClose:
        ' Every path ends here, where the form is closed and the report is closed and disposed.
        NewForm = Nothing
        Frm.Close()
        report.Close()
        report.Dispose()
    End Function

End Module
