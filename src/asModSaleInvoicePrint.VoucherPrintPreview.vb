' Builds a Crystal Reports voucher for one or more comma-separated invoice numbers and then either
' shows it in a modal preview or exports it and opens the exported file. Data flows in a fixed
' order: the copy-number list and the quoted invoice list are built first. Then the shared temp3
' table is emptied and refilled with one bill-adjustment row per invoice, and
' RG_PrepareTaxCalProductWise runs. Only after that does the voucher query join temp3 and temp4,
' so these steps cannot be reordered. Six recordsets are bound by position to the report's tables,
' print options are applied, and every recordset, the connection and the report are closed at the
' end.
Option Strict Off
Option Explicit On


Imports CrystalDecisions.Shared
Imports ADODB
Imports CrystalDecisions.CrystalReports.Engine
Partial Module asModSaleInvoicePrint


    '**************************************************VOUCHER PRINT PREVIEW

    Public Function SK_VoucherPrintPreview(ByRef P_RptName As String, ByRef P_Invno As String, Optional ByRef P_Type As Integer = 0, Optional ByRef P_PrtSetup As Integer = 0, Optional ByRef P_Papersize As Integer = 0, Optional ByRef P_Height As Integer = 0, Optional ByRef P_Width As Integer = 0, Optional ByRef P_Orientation As Integer = 0, Optional ByRef P_Top As Integer = 0, Optional ByRef P_Bottom As Integer = 0, Optional ByRef P_Left As Integer = 0, Optional ByRef P_Right As Integer = 0, Optional ByRef NoofCopies As Short = 0)


        ' Errors do not stop the routine, so a failed open, query or field write is skipped and
        ' every later step still runs, including the cleanup at the end.
        On Error Resume Next
        Dim frmPrintPreview As New Sk_FrmReport()

        Dim J As Integer
        Dim I As Integer
        Dim BackUpTargetPath, BackUpSourcePath As String
        Dim VhrExportName As String
        Dim ExportInvno As String
        Dim MInvno As String

        Dim GP_NoofCopies As Integer
        Dim NofCpy As String

        GP_NoofCopies = (NoofCopies)

        NofCpy = ""

        ' Turns the copy count into a quoted list for the Pcopymaster filter, e.g. 3 gives
        ' '1','2','3'; a count of zero or less falls back to '1'.
        If CDbl(Val(GP_NoofCopies)) > 0 Then
            For I = 1 To CDbl(Val(GP_NoofCopies))
                If NofCpy = "" Then
                    NofCpy = "'" & I & "'"
                Else
                    NofCpy = NofCpy & ",'" & I & "'"
                End If
            Next I
        Else
            NofCpy = "'1'"
        End If

        Dim Rptvoucher As ReportDocument
        Dim P_Vno As String

        '**************************************Adodc
        Dim MyCn As New ADODB.Connection
        Dim THead As New ADODB.Recordset
        Dim TDetail As New ADODB.Recordset
        Dim TDistrict As New ADODB.Recordset
        Dim TParty As New ADODB.Recordset
        Dim TCompany As New ADODB.Recordset
        Dim TPcopy As New ADODB.Recordset
        Dim tblV_Head As CrystalDecisions.CrystalReports.Engine.Table
        Dim tblV_Detail As CrystalDecisions.CrystalReports.Engine.Table
        Dim tblV_District As CrystalDecisions.CrystalReports.Engine.Table
        Dim tblV_Party As CrystalDecisions.CrystalReports.Engine.Table
        Dim tblV_Company As CrystalDecisions.CrystalReports.Engine.Table
        Dim tblV_Pcopy As CrystalDecisions.CrystalReports.Engine.Table

        '********************************************

        MyCn.Open(ConnectionString)

        '*********************************Voucher Rpt

        frmPrintPreview.Text = "Print Preview"

        ' P_Vno keeps the raw list for the export file name, because the ByRef P_Invno is
        ' overwritten with the quoted form, and the caller sees that change.
        P_Vno = P_Invno

        Dim Str() As String
        ' Each entry is wrapped in quotes with embedded quotes doubled, e.g. A1,B'2 becomes
        ' 'A1','B''2', ready for an SQL IN clause.
        Str = Split(P_Vno, ",")
        For J = LBound(Str) To UBound(Str)
            If MInvno = "" Then
                MInvno = "'" & Replace(Str(J), "'", "''") & "'"
            Else
                MInvno = MInvno & ",'" & Replace(Str(J), "'", "''") & "'"
            End If
        Next J
        P_Invno = MInvno

        Dim P_SourcePath As String


        If (THead.State = 1) Then THead.Close()
        ' temp3 is a shared scratch table, so rows left from an earlier call are removed before
        ' this call's invoices are added.
        THead.Open("delete from temp3", MyCn, 3, -1)

        Dim AdjBillno As String
        Dim AdjBillDate As String
        Dim AdjBillGross As String

        Dim AdjAmt As String
        Dim AdjBalance As String
        Dim AdjBillSno As String
        Dim AdjBillSDate As String

        For J = LBound(Str) To UBound(Str)

            AdjBillno = ""
            AdjBillDate = ""
            AdjBillGross = ""

            AdjAmt = ""
            AdjBalance = ""
            AdjBillSno = ""
            AdjBillSDate = ""

            ' Fills the Adj* strings for this one invoice through ByRef arguments; they are reset
            ' above so one invoice's values never carry into the next.
            Sk_BillAdjustmentDetail(Str(J), 9, MyCn, AdjBillno, AdjBillDate, AdjBillGross, AdjAmt, AdjBalance, AdjBillSno, AdjBillSDate)

            If (THead.State = 1) Then THead.Close()
            ' Reopened for each invoice with an updatable lock type so AddNew works; UpdateBatch
            ' with adAffectCurrent then writes just the new row.
            THead.Open("select * from temp3", MyCn, 3, 2)
            THead.AddNew()
            THead.Fields("invno").Value = Str(J)

            THead.Fields("AdjBillno").Value = AdjBillno


            ' An empty date is stored as Null rather than an empty string, which keeps the date
            ' column valid.
            If AdjBillDate <> "" Then
                THead.Fields("AdjBillDate").Value = AdjBillDate
            Else
                THead.Fields("AdjBillDate").Value = System.DBNull.Value
            End If

            THead.Fields("AdjBillGross").Value = AdjBillGross
            THead.Fields("AdjAmt").Value = AdjAmt
            THead.Fields("AdjBalance").Value = AdjBalance
            THead.Fields("AdjBillSno").Value = AdjBillSno
            THead.Fields("AdjBillSDate").Value = AdjBillSDate
            THead.UpdateBatch(ADODB.AffectEnum.adAffectCurrent)

        Next J

        Rptvoucher = Nothing
        Rptvoucher = New ReportDocument

        P_SourcePath = WArea & "\" & P_RptName
        Rptvoucher.FileName = P_SourcePath

        ' Table indexes must match the order of the tables inside the .rpt file; a different order
        ' would bind recordsets to the wrong tables.
        tblV_Head = Rptvoucher.Database.Tables(0)
        tblV_Detail = Rptvoucher.Database.Tables(1)
        tblV_District = Rptvoucher.Database.Tables(2)
        tblV_Party = Rptvoucher.Database.Tables(3)
        tblV_Company = Rptvoucher.Database.Tables(4)
        tblV_Pcopy = Rptvoucher.Database.Tables(5)

        If (THead.State = 1) Then THead.Close()
        '=========================================================================================================================================

        Call RG_PrepareTaxCalProductWise(P_Invno, 7, 0, "")
        '==========================================================================================================================================

        '*************************Voucher
        Dim VoucherQry As String
        ' Left joins keep every matching voucher row even when temp3 or temp4 has no row for it;
        ' Mno is trimmed before it is compared with the quoted list.
        VoucherQry = "Select Voucher.*,temp3.AdjBillno As AdjBillno,temp3.AdjBillDate As AdjBillDate, temp3.AdjBillGross As AdjBillGross,temp3.AdjAmt As AdjAmt,temp3.AdjBalance As AdjBalance, temp3.AdjBillSno As AdjBillSno,temp3.AdjBillSDate As AdjBillSDate,temp4.string1,temp4.string2,temp4.string3,temp4.string4,temp4.string5,temp4.double1 ,temp4.string6 as HSNCODE  From (Voucher left join temp3 on Voucher.Mno=temp3.invno) left join temp4 on Voucher.mno=temp4.invno  Where Ltrim(Rtrim(Mno)) in(" & LTrim(RTrim(P_Invno)) & ")"

        THead.Open(VoucherQry, MyCn, 3, -1)

        TDetail.Open("Select * From  Voucherdetail Where Ltrim(Rtrim(Mno)) IN (" & LTrim(RTrim(P_Invno)) & ")", MyCn, 3, -1)

        TDistrict.Open("Select * From District", MyCn, 3, -1)

        TParty.Open("Select * From Party", MyCn, 3, -1)


        TCompany.Open("Select * From Company", MyCn, 3, -1)

        ' Selects one Pcopymaster row per copy number, which decides how many copies the report
        ' holds.
        TPcopy.Open("Select * From Pcopymaster Where Val(Pcopyno) In (" & NofCpy & ")", MyCn, 3, -1)

        tblV_Head.SetDataSource(THead)
        tblV_Detail.SetDataSource(TDetail)
        tblV_District.SetDataSource(TDistrict)
        tblV_Party.SetDataSource(TParty)

        tblV_Company.SetDataSource(TCompany)

        tblV_Pcopy.SetDataSource(TPcopy)

        Rptvoucher.VerifyDatabase()
        Rptvoucher.Refresh()

        ' The size code is passed straight to the report, except that 256 is replaced by 0.
        Rptvoucher.PrintOptions.PaperSize = P_Papersize
        If P_Papersize = "256" Then
            Rptvoucher.PrintOptions.PaperSize = 0
        End If

        ' Only 1 (portrait) and 2 (landscape) change the orientation; any other value keeps the
        ' setting stored in the report.
        If P_Orientation = 1 Then
            Rptvoucher.PrintOptions.PaperOrientation = PaperOrientation.Portrait
        End If
        If P_Orientation = 2 Then
            Rptvoucher.PrintOptions.PaperOrientation = PaperOrientation.Landscape
        End If

        Dim P_PageMargins As CrystalDecisions.Shared.PageMargins
        P_PageMargins = Rptvoucher.PrintOptions.PageMargins

        ' A margin is replaced only when a positive value is given; zero keeps that margin as it
        ' is in the report, converted through Sk_ConvInchtoPixel.
        If P_Top > 0 Then
            P_PageMargins.topMargin = Sk_ConvInchtoPixel(P_Top)
        End If

        If P_Bottom > 0 Then
            P_PageMargins.bottomMargin = Sk_ConvInchtoPixel(P_Bottom)
        End If

        If P_Left > 0 Then
            P_PageMargins.leftMargin = Sk_ConvInchtoPixel(P_Left)
        End If

        If P_Right > 0 Then
            P_PageMargins.rightMargin = Sk_ConvInchtoPixel(P_Right)
        End If
        Rptvoucher.PrintOptions.ApplyPageMargins(P_PageMargins)

        Rptvoucher.PrintOptions.PrinterName = PrinterNamejk
        ' P_Type 0 means preview; any other value is passed on as the export type, with a file
        ' name such as VHR-A1,B2 built from the raw list.
        If P_Type = 0 Then
            frmPrintPreview.Sk_CViewer.ReportSource = Rptvoucher
            frmPrintPreview.Sk_CViewer.Zoom(100)
            frmPrintPreview.ShowDialog()
            ' The report is closed once the modal dialog returns; the shared cleanup below closes
            ' it again and disposes it.
            Rptvoucher.Close()
            '===================================================
        Else

            VhrExportName = "VHR" & "-" & P_Vno
            Dim P_Path As String
            P_Path = Sk_ExportCrystalReport(Rptvoucher, P_Type, VhrExportName, 1)
            ' The exported file is opened only when the export returned a non-blank path; the last
            ' argument is the show-window command passed to ShellExecute.
            If LTrim(RTrim(P_Path)) <> "" Then
                ShellExecute(frmPrintPreview.Handle.ToInt32, "Open", P_Path, Nothing, Nothing, 3)
            End If

        End If


        THead.Close()
        TDetail.Close()

        TDistrict.Close()

        TParty.Close()

        TCompany.Close()

        TPcopy.Close()

        MyCn.Close()
        Rptvoucher.Close()
        Rptvoucher.Dispose()

        ' When Sk_TempReport.rpt exists, it is copied over the named report in WArea and then
        ' deleted.
        If Sk_FileExists("Sk_TempReport.rpt") Then
            Dim SFso
            SFso = CreateObject("Scripting.FilesystemObject")
            BackUpSourcePath = WArea & "\Sk_TempReport.rpt"
            BackUpTargetPath = WArea & "\" & P_RptName

            SFso.CopyFile(BackUpSourcePath, BackUpTargetPath)
            SFso.DeleteFile(BackUpSourcePath)

        End If


        ' The preview form is closed in both branches, even when it was never shown because the
        ' report was exported.
        frmPrintPreview.Close()
        frmPrintPreview = Nothing


    End Function

End Module
