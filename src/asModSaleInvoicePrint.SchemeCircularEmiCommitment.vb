Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports VBCompatibility = Microsoft.VisualBasic.Compatibility
Imports VBPowerPacks = Microsoft.VisualBasic.PowerPacks
Imports System

Imports CrystalDecisions
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.CrystalReports
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Partial Module asModSaleInvoicePrint

    ''' <summary>
    ''' Three routines print a Crystal report for records picked by a list of numbers: scheme
    ''' entries, EMI entries and commitments. Each turns the copy count into a quoted list of copy
    ''' numbers, opens one static recordset per SQL statement on a new connection, and binds the
    ''' recordsets to the report's tables by position. It then fixes A4 paper, sets equal side
    ''' margins and the selected printer, and either shows a modal viewer (P_Type 0) or exports the
    ''' report and opens the file. After output, a leftover Sk_TempReport.rpt in WArea replaces the
    ''' report file named by P_RptName, and any failing step is skipped so the next one runs.
    ''' </summary>
    Public Function rKPurchaseSchemeCirCular(ByVal P_RptName As String, ByVal P_Invno As String, Optional ByVal P_Type As Integer = 0, Optional ByVal P_PrtSetup As Integer = 0, Optional ByVal P_Papersize As Integer = 0, Optional ByVal P_Height As Integer = 0, Optional ByVal P_Width As Integer = 0, Optional ByVal P_Orientation As Integer = 0, Optional ByVal P_Top As Integer = 0, Optional ByVal P_Bottom As Integer = 0, Optional ByVal P_Left As Integer = 0, Optional ByVal P_Right As Integer = 0, Optional ByVal NoofCopies As Integer = 0, Optional ByVal P_ProdOrder As Integer = 0) As Object
        On Error Resume Next
        Dim ExportFilePath As String
        Dim FromFile As String
        Dim ToFile As String

        Dim I As Integer

        Dim SqlPrints As String = String.Empty
        Dim SqlPrints1 As String = String.Empty
        Dim CompField1 As String = String.Empty
        Dim SCompany As String = String.Empty
        Dim ArFlds As String = String.Empty
        Dim SCopyMaster As String = String.Empty
        Dim cmpTitleField As String = String.Empty
        Dim SSName As String = String.Empty
        Dim SPName As String = String.Empty
        Dim SInvmain As String = String.Empty
        Dim SInvdet As String = String.Empty

        Dim Lac As Integer
        Dim Str As String
        Dim sp2 As Integer
        Dim ConAdoTemp As New ADODB.Connection
        Dim rsTemp As New ADODB.Recordset
        Dim Arr() As String
        Dim RptFileName As String
        Dim Rpt As New CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim FsO As Object
        Dim ExportDocName As String

        Dim TmpRecordset() As ADODB.Recordset
        Dim frmRepView As New Sk_FrmReport
        With frmRepView
            ' A copy count of zero, including the omitted default, is raised to 1. So the Else
            ' branch below runs only for a negative count, which also gives '1'.
            If Val(CStr(NoofCopies)) = 0 Then
                NoofCopies = 1
            End If
            sp2 = NoofCopies
            Str = ""

            If Val(sp2) > 0 Then
                Lac = 1
                ' This builds the quoted copy numbers one by one, e.g. 3 gives '1','2','3'. That
                ' list selects one Pcopymaster row per requested copy.
                Do While Not Val(Lac) > Val(sp2)
                    If Str = "" Then
                        Str = "'" & Lac & "'"
                    Else
                        Str = Str & ",'" & Lac & "'"
                    End If
                    Lac = Lac + 1
                Loop
            Else
                Str = "'1'"
            End If
            ConAdoTemp.Open(ConnectionString)
            ' P_Invno is placed in both IN clauses unchanged, so the caller must pass a list the
            ' IN clause already accepts.
            SInvmain = "SELECT * from companyscheme WHERE sno in (" & P_Invno & ") "
            SInvdet = "SELECT * from companyschemedetail WHERE sno in (" & P_Invno & ") "

            SSName = "SELECT * from party"
            SPName = "Select * from Product"
            SCompany = "SELECT * FROM company"
            SCopyMaster = "SELECT * from PCopymaster where val(Pcopyno) in (" & Str & ")"
            ' "::" joins six statements that are split apart again below. Their order is the
            ' report's table order: scheme, scheme detail, party, product, company, copy types.
            SqlPrints = SInvmain & "::" & SInvdet & "::" & SSName & "::" & SPName & "::" & SCompany & "::" & SCopyMaster


            Arr = Split(SqlPrints, "::")
            ' The array gets one slot per statement, 0 to 5 here, so each index lines up with its
            ' statement.
            ReDim TmpRecordset(UBound(Arr))
            For I = LBound(Arr) To UBound(Arr)
                TmpRecordset(I) = New ADODB.Recordset
                ' Every recordset shares ConAdoTemp, which stays open until the report has been
                ' shown or exported.
                TmpRecordset(I).Open(Arr(I), ConAdoTemp, ADODB.CursorTypeEnum.adOpenStatic)
            Next
            Rpt = Nothing
            Rpt = New CrystalDecisions.CrystalReports.Engine.ReportDocument
            RptFileName = WArea & "\" & P_RptName
            Rpt.FileName = RptFileName
            For I = 0 To Rpt.Database.Tables.Count - 1

                Rpt.Database.Tables(I).SetDataSource(TmpRecordset(I))

            Next
            Rpt.VerifyDatabase()
            Rpt.Refresh()
            ' Paper size is fixed at A4 here, whatever size the caller passes.
            Rpt.PrintOptions.PaperSize = PaperSize.PaperA4
            Dim marginse2 As PageMargins = Rpt.PrintOptions.PageMargins
            ' The right margin is copied from the report's own left margin, so both side margins
            ' end up equal. The top and bottom margins stay as the report saved them.
            marginse2.rightMargin = marginse2.leftMargin
            Rpt.PrintOptions.ApplyPageMargins(marginse2)
            ' The printer is set before preview or export, so pagination in either follows that
            ' printer.
            Rpt.PrintOptions.PrinterName = PrinterNamejk

            ' P_Type 0 opens the viewer modally and closes the form once the user dismisses it.
            ' Any other value is passed to Sk_ExportCrystalReport as the export type.
            If P_Type = 0 Then
                .Sk_CViewer.ReportSource = Rpt
                .Sk_CViewer.Zoom(100)
                .ShowDialog()
                .Close()

            Else
                ' The name contains P_Invno exactly as passed, e.g. 5,7 gives SCHEMECIRCULAR-5,7.
                ExportDocName = "SCHEMECIRCULAR" & "-" & P_Invno

                ExportFilePath = Sk_ExportCrystalReport(Rpt, P_Type, ExportDocName, 1)

                ' A blank path from the export means there is nothing to open. Otherwise
                ' ShellExecute opens the file with its associated program, maximized.
                If LTrim(RTrim(ExportFilePath)) <> "" Then
                    Dim arg As String
                    arg = "Open"
                    ShellExecute(frmRepView.Handle.ToInt32, arg, ExportFilePath, vbNullString, vbNullString, vbMaximizedFocus)
                End If
            End If
            ' Because the viewer is modal, the connection and its recordsets stay usable until the
            ' preview window is closed.
            ConAdoTemp.Close()
            Rpt.Close()
            Rpt.Dispose()
            ' This runs in both branches, after Rpt is closed and disposed. A leftover
            ' Sk_TempReport.rpt is copied over the report file and then deleted.
            If Sk_FileExists("Sk_TempReport.rpt") = True Then
                FsO = CreateObject("Scripting.FilesystemObject")
                FromFile = WArea & "\Sk_TempReport.rpt"
                ToFile = WArea & "\" & P_RptName
                FsO.CopyFile(FromFile, ToFile)
                FsO.DeleteFile(FromFile)
            End If
        End With

        ' In the export branch the form was never shown and only lent its window handle to
        ' ShellExecute. It is closed here all the same.
        frmRepView.Close()
    End Function
    ''' <summary>
    ''' This follows the same flow as the scheme circular routine, for EMI records matched on EMINO.
    ''' </summary>
    Public Function rkEMIPreview(ByVal P_RptName As String, ByVal P_Invno As String, Optional ByVal P_Type As Integer = 0, Optional ByVal P_PrtSetup As Integer = 0, Optional ByVal P_Papersize As Integer = 0, Optional ByVal P_Height As Integer = 0, Optional ByVal P_Width As Integer = 0, Optional ByVal P_Orientation As Integer = 0, Optional ByVal P_Top As Integer = 0, Optional ByVal P_Bottom As Integer = 0, Optional ByVal P_Left As Integer = 0, Optional ByVal P_Right As Integer = 0, Optional ByVal NoofCopies As Integer = 0, Optional ByVal P_ProdOrder As Integer = 0) As Object
        On Error Resume Next
        Dim ExportFilePath As String
        Dim FromFile As String
        Dim ToFile As String

        Dim I As Integer

        Dim SqlPrints As String = String.Empty
        Dim SqlPrints1 As String = String.Empty
        Dim SCompany As String = String.Empty
        Dim SCopyMaster As String = String.Empty
        Dim SJournalDet As String = String.Empty
        Dim PartyCity As String = String.Empty
        Dim SJournal As String = String.Empty
        Dim SSName As String = String.Empty
        Dim SPName As String = String.Empty
        Dim SInvmain As String = String.Empty
        Dim SInvdet As String = String.Empty

        Dim Lac As Integer
        Dim Str As String
        Dim sp2 As Integer
        Dim ConAdoTemp As New ADODB.Connection
        Dim rsTemp As New ADODB.Recordset
        Dim Arr() As String
        Dim RptFileName As String
        Dim Rpt As New CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim FsO As Object
        Dim ExportDocName As String

        Dim TmpRecordset() As ADODB.Recordset
        Dim frmRepView As New Sk_FrmReport
        With frmRepView
            ' As above, zero copies becomes one, so the copy list is at least '1'.
            If Val(CStr(NoofCopies)) = 0 Then
                NoofCopies = 1
            End If
            sp2 = NoofCopies
            Str = ""

            If Val(sp2) > 0 Then
                Lac = 1
                Do While Not Val(Lac) > Val(sp2)
                    If Str = "" Then
                        Str = "'" & Lac & "'"
                    Else
                        Str = Str & ",'" & Lac & "'"
                    End If
                    Lac = Lac + 1
                Loop
            Else
                Str = "'1'"
            End If
            ConAdoTemp.Open(ConnectionString)
            ' Only the EMI master and detail are filtered by P_Invno. Every other statement reads
            ' its whole table.
            SInvmain = "SELECT * from EMI WHERE EMINO in (" & P_Invno & ") "
            SInvdet = "SELECT * from EMIDETAIL WHERE EMINO in (" & P_Invno & ") "

            SSName = "SELECT * from party"
            SCompany = "SELECT * FROM company"
            SCopyMaster = "SELECT * from PCopymaster where val(Pcopyno) in (" & Str & ")"
            SJournal = "SELECT * FROM journal"
            SJournalDet = "SELECT * FROM journaldetail"
            PartyCity = "SELECT * from party"
            SqlPrints = "SELECT * from party"

            SqlPrints1 = "SELECT * from party"
            ' Ten statements are joined in report-table order: EMI, EMI detail, party, company,
            ' copy types, journal, journal detail, then party three more times. Report tables 8 to
            ' 10 each get their own full party recordset.
            SPName = SInvmain & "::" & SInvdet & "::" & SSName & "::" & SCompany & "::" & SCopyMaster & "::" & SJournal & "::" & SJournalDet & "::" & PartyCity & "::" & SqlPrints & "::" & SqlPrints1


            Arr = Split(SPName, "::")
            ReDim TmpRecordset(UBound(Arr))
            For I = LBound(Arr) To UBound(Arr)
                TmpRecordset(I) = New ADODB.Recordset
                TmpRecordset(I).Open(CStr(Arr(I)), ConAdoTemp, ADODB.CursorTypeEnum.adOpenStatic)
            Next
            Rpt = Nothing
            Rpt = New CrystalDecisions.CrystalReports.Engine.ReportDocument
            RptFileName = WArea & "\" & P_RptName
            Rpt.FileName = RptFileName
            For I = 0 To Rpt.Database.Tables.Count - 1

                ' A report holding more than ten tables would outrun the recordset array. Under On
                ' Error Resume Next, those extra tables are left without a source.
                Rpt.Database.Tables(I).SetDataSource(TmpRecordset(I))

            Next
            Rpt.VerifyDatabase()
            Rpt.Refresh()
            Rpt.PrintOptions.PaperSize = PaperSize.PaperA4
            Dim marginse2 As PageMargins = Rpt.PrintOptions.PageMargins
            ' As in the other routines, the right margin takes the left margin's value.
            marginse2.rightMargin = marginse2.leftMargin
            Rpt.PrintOptions.ApplyPageMargins(marginse2)
            Rpt.PrintOptions.PrinterName = PrinterNamejk

            If P_Type = 0 Then
                .Sk_CViewer.ReportSource = Rpt
                .Sk_CViewer.Zoom(100)
                .ShowDialog()
                .Close()

            Else
                ' The export name is EMI- followed by P_Invno as passed.
                ExportDocName = "EMI" & "-" & P_Invno

                ExportFilePath = Sk_ExportCrystalReport(Rpt, P_Type, ExportDocName, 1)

                If LTrim(RTrim(ExportFilePath)) <> "" Then
                    Dim arg As String
                    arg = "Open"
                    ShellExecute(frmRepView.Handle.ToInt32, arg, ExportFilePath, vbNullString, vbNullString, vbMaximizedFocus)
                End If
            End If
            ConAdoTemp.Close()
            Rpt.Close()
            Rpt.Dispose()
            If Sk_FileExists("Sk_TempReport.rpt") = True Then
                FsO = CreateObject("Scripting.FilesystemObject")
                FromFile = WArea & "\Sk_TempReport.rpt"
                ToFile = WArea & "\" & P_RptName
                FsO.CopyFile(FromFile, ToFile)
                FsO.DeleteFile(FromFile)
            End If
        End With

        frmRepView.Close()
    End Function

    ''' <summary>
    ''' This follows the same flow again, for commitment records matched on CommttNo.
    ''' </summary>
    Public Function rKCommittMentInfo(ByVal P_RptName As String, ByVal P_Invno As String, Optional ByVal P_Type As Integer = 0, Optional ByVal P_PrtSetup As Integer = 0, Optional ByVal P_Papersize As Integer = 0, Optional ByVal P_Height As Integer = 0, Optional ByVal P_Width As Integer = 0, Optional ByVal P_Orientation As Integer = 0, Optional ByVal P_Top As Integer = 0, Optional ByVal P_Bottom As Integer = 0, Optional ByVal P_Left As Integer = 0, Optional ByVal P_Right As Integer = 0, Optional ByVal NoofCopies As Integer = 0, Optional ByVal P_ProdOrder As Integer = 0) As Object
        On Error Resume Next
        Dim ExportFilePath As String
        Dim FromFile As String
        Dim ToFile As String

        Dim I As Integer

        Dim SqlPrints As String = String.Empty
        Dim SqlPrints1 As String = String.Empty
        Dim SDistrict As String = String.Empty
        Dim SMsr As String = String.Empty
        Dim SCopyMaster As String = String.Empty
        Dim SSale As String = String.Empty
        Dim SCompany As String = String.Empty
        Dim SSName As String = String.Empty
        Dim SPName As String = String.Empty
        Dim SInvmain As String = String.Empty
        Dim SInvdet As String = String.Empty

        Dim Lac As Integer
        Dim Str As String
        Dim sp2 As Integer
        Dim ConAdoTemp As New ADODB.Connection
        Dim rsTemp As New ADODB.Recordset
        Dim Arr() As String
        Dim RptFileName As String
        Dim Rpt As New CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim FsO As Object
        Dim ExportDocName As String

        Dim TmpRecordset() As ADODB.Recordset
        Dim frmRepView As New Sk_FrmReport
        With frmRepView
            ' A zero copy count becomes one here too, before the copy list is built.
            If Val(CStr(NoofCopies)) = 0 Then
                NoofCopies = 1
            End If
            sp2 = NoofCopies
            Str = ""

            If Val(sp2) > 0 Then
                Lac = 1
                Do While Not Val(Lac) > Val(sp2)
                    If Str = "" Then
                        Str = "'" & Lac & "'"
                    Else
                        Str = Str & ",'" & Lac & "'"
                    End If
                    Lac = Lac + 1
                Loop
            Else
                Str = "'1'"
            End If
            ConAdoTemp.Open(ConnectionString)
            ' P_Invno is inserted unchanged into both IN clauses, so it must already be a valid
            ' list.
            SInvmain = "SELECT * from commtt WHERE CommttNo in (" & P_Invno & ") "
            SInvdet = "SELECT * from commttdetail WHERE commttno in (" & P_Invno & ") "

            SSName = "SELECT * from party"
            SDistrict = "SELECT * from district"
            SMsr = "SELECT * from msr"
            SCompany = "SELECT * FROM company"
            SCopyMaster = "SELECT * from PCopymaster where val(Pcopyno) in (" & Str & ")"
            SSale = "SELECT * FROM Sale"
            SqlPrints = "SELECT * FROM transferout"
            SqlPrints1 = "SELECT * FROM openingbalance"



            ' Ten statements, in report-table order: commitment, commitment detail, party,
            ' district, MSR, company, copy types, Sale, transferout, openingbalance. The last
            ' three read whole tables without a filter.
            SPName = SInvmain & "::" & SInvdet & "::" & SSName & "::" & SDistrict & "::" & SMsr & "::" & SCompany & "::" & SCopyMaster & "::" & SSale & "::" & SqlPrints & "::" & SqlPrints1

            Arr = Split(SPName, "::")

            ReDim TmpRecordset(UBound(Arr))
            For I = LBound(Arr) To UBound(Arr)
                TmpRecordset(I) = New ADODB.Recordset
                TmpRecordset(I).Open(Arr(I), ConAdoTemp, ADODB.CursorTypeEnum.adOpenStatic)
            Next
            Rpt = Nothing
            Rpt = New CrystalDecisions.CrystalReports.Engine.ReportDocument
            RptFileName = WArea & "\" & P_RptName
            Rpt.FileName = RptFileName
            For I = 0 To Rpt.Database.Tables.Count - 1

                ' The binding is positional, so reordering the statements above would feed the
                ' wrong data to each report table.
                Rpt.Database.Tables(I).SetDataSource(TmpRecordset(I))

            Next
            Rpt.VerifyDatabase()
            Rpt.Refresh()
            ' A4 is fixed here as well, whatever the caller passes.
            Rpt.PrintOptions.PaperSize = PaperSize.PaperA4
            Dim marginse2 As PageMargins = Rpt.PrintOptions.PageMargins
            marginse2.rightMargin = marginse2.leftMargin
            Rpt.PrintOptions.ApplyPageMargins(marginse2)
            Rpt.PrintOptions.PrinterName = PrinterNamejk

            If P_Type = 0 Then
                .Sk_CViewer.ReportSource = Rpt
                .Sk_CViewer.Zoom(100)
                .ShowDialog()
                .Close()

            Else
                ' The export name is CommitmentInfo- followed by P_Invno as passed.
                ExportDocName = "CommitmentInfo" & "-" & P_Invno

                ExportFilePath = Sk_ExportCrystalReport(Rpt, P_Type, ExportDocName, 1)

                If LTrim(RTrim(ExportFilePath)) <> "" Then
                    Dim arg As String
                    arg = "Open"
                    ShellExecute(frmRepView.Handle.ToInt32, arg, ExportFilePath, vbNullString, vbNullString, vbMaximizedFocus)
                End If
            End If
            ConAdoTemp.Close()
            Rpt.Close()
            Rpt.Dispose()
            ' The temporary report copy is handled only after Rpt has been closed, the same as in
            ' the other two routines.
            If Sk_FileExists("Sk_TempReport.rpt") = True Then
                FsO = CreateObject("Scripting.FilesystemObject")
                FromFile = WArea & "\Sk_TempReport.rpt"
                ToFile = WArea & "\" & P_RptName
                FsO.CopyFile(FromFile, ToFile)
                FsO.DeleteFile(FromFile)
            End If
        End With

        ' The form is closed after the With block in both branches, including after a preview that
        ' has already closed it.
        frmRepView.Close()
    End Function

End Module
