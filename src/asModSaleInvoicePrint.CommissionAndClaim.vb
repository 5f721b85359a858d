Option Strict Off
Option Explicit On
Imports System.Data.SqlClient
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions
Imports ADODB
Partial Module asModSaleInvoicePrint
    ''' <summary>
    ''' Shows or exports the commission report for the sno values in P_Invno. It loads eleven
    ''' recordsets, binds them to the report's tables by position, sets A4 paper and equal side
    ''' margins, and then either previews or exports the report.
    ''' </summary>
    Public Function RG_CommissionPreview(ByVal P_RptName As String, ByVal P_Invno As String, Optional ByRef P_Type As Integer = Nothing, Optional ByRef P_PrtSetup As Integer = Nothing, Optional ByRef P_Papersize As Integer = Nothing, Optional ByRef P_Height As Integer = Nothing, Optional ByRef P_Width As Integer = Nothing, Optional ByRef P_Orientation As Integer = Nothing, Optional ByRef P_Top As Integer = Nothing, Optional ByRef P_Bottom As Integer = Nothing, Optional ByRef P_Left As Integer = Nothing, Optional ByRef P_Right As Integer = Nothing, Optional ByRef NoofCopies As Short = Nothing, Optional ByRef P_ProdOrder As Short = Nothing)
        '' Convert CommandQuery string to variable and use it as query instead ot pass for spprinting
        On Error Resume Next
        Dim CommandQuery As String = String.Empty, CommandQuery1 As String = String.Empty, CommandQuery2 As String = String.Empty
        Dim CommandQuery3 As String = String.Empty, CommandQuery4 As String = String.Empty, CommandQuery5 As String = String.Empty
        Dim CommandQuery6 As String = String.Empty, CommandQuery7 As String = String.Empty, CommandQuery8 As String = String.Empty
        Dim CommandQuery9 As String = String.Empty, CommandQuery10 As String = String.Empty, CommandQuery11 As String = String.Empty
        Dim i As Integer, k As Object, DestinationFilename As String, SourceFileName As String, ExportDocName As String, tmppath As String
        Dim cn As New ADODB.Connection
        Dim Rs As New ADODB.Recordset
        Dim str() As String, ReportPath As String
        Dim rptDoc As New CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim D() As ADODB.Recordset
        Dim Frm4 As New Sk_FrmReport, ff As Sk_FrmReport
        ff = Frm4
        Dim x As Integer, t As Integer, y As String
        ' A copy count of zero is treated as one. NoofCopies is ByRef, so the caller's variable is
        ' also set to 1.
        If Val(CStr(NoofCopies)) = 0 Then NoofCopies = 1
        x = NoofCopies
        y = ""
        ' Builds the quoted copy numbers for the Pcopymaster filter, for example NoofCopies = 3
        ' gives "'1','2','3'". A negative count skips the loop and falls back to "'1'".
        If Val(x) > 0 Then
            For t = 1 To Val(x)
                If y = "" Then
                    y = "'" & t & "'"
                Else
                    y = y & ",'" & t & "'"
                End If
            Next t
        Else
            y = "'1'"
        End If
        cn.Open(ConnectionString)

        ' P_Invno is placed into the IN list unchanged, so it must already be a list the database
        ' accepts, for example 12,15.
        CommandQuery11 = "SELECT * from Commission WHERE sno in (" & P_Invno & ") "
        CommandQuery10 = "SELECT * from Commissiondetail WHERE sno in (" & P_Invno & ") "
        CommandQuery9 = "SELECT * from [group]"
        CommandQuery8 = "SELECT * from party"
        CommandQuery7 = "SELECT * from product"
        CommandQuery6 = "SELECT * from company"

        ' Val lets a text Pcopyno match the quoted numbers, so only copy names 1 to NoofCopies are
        ' loaded.
        CommandQuery5 = "SELECT * from PCopymaster where val(Pcopyno) in (" & y & ")"
        CommandQuery4 = "SELECT * from party"
        CommandQuery3 = "SELECT * from party"
        CommandQuery2 = "SELECT * from party"

        CommandQuery1 = "Select * From Doctor"
        ' The queries are joined with "::" and split again, so str(0) is the Commission query and
        ' str(10) the Doctor query. Recordsets are bound to the report's tables in this same
        ' order.
        CommandQuery = CommandQuery11 & "::" & CommandQuery10 & "::" & CommandQuery9 & "::" & CommandQuery8 & "::" & CommandQuery7 & "::" & CommandQuery6 & "::" & CommandQuery5 & "::" & CommandQuery4 & "::" & CommandQuery3 & "::" & CommandQuery2 & "::" & CommandQuery1
        str = Split(CommandQuery, "::")
        ' D gets one slot for each query, eleven here.
        ReDim D(UBound(str))
        Dim margins As CrystalDecisions.Shared.PageMargins
        For i = LBound(str) To UBound(str)
            D(i) = New ADODB.Recordset
            ' With On Error Resume Next, a query that fails leaves its recordset closed and the
            ' loop carries on with the next one.
            D(i).Open(str(i), cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        Next i
        ' A fresh ReportDocument is created before the report file is assigned.
        rptDoc = Nothing : rptDoc = New CrystalDecisions.CrystalReports.Engine.ReportDocument
        ReportPath = WArea & "\" & P_RptName
        rptDoc.FileName = ReportPath
        ' Report table i receives D(i), so the tables in the .rpt file must follow the query order
        ' above. If the report has more than eleven tables, the extra indexes raise errors, and
        ' those errors are skipped.
        For i = 0 To rptDoc.Database.Tables.Count - 1
            rptDoc.Database.Tables(i).SetDataSource(D(i))
        Next i
        ' Runs only after every table has its data source, so verification and refresh see the
        ' bound recordsets.
        rptDoc.VerifyDatabase()
        rptDoc.Refresh()
        ' The paper size is always A4 here, whatever the caller passes.
        rptDoc.PrintOptions.PaperSize = CrystalDecisions.Shared.PaperSize.PaperA4
        margins = rptDoc.PrintOptions.PageMargins
        With margins
            ' The right margin is copied from the left, so both side margins are equal; the top
            ' and bottom margins stay as the report defines them.
            .rightMargin = .leftMargin
            rptDoc.PrintOptions.ApplyPageMargins(margins)
        End With
        rptDoc.PrintOptions.PrinterName = PrinterNamejk
        ' P_Type 0 shows a modal preview. Any other value is passed to Sk_ExportCrystalReport as
        ' the export type.
        If P_Type = 0 Then
            ff.Sk_CViewer.ReportSource = rptDoc
            ff.Sk_CViewer.Zoom(100)
            ff.ShowDialog()
            rptDoc.Close()
        Else
            ' P_Invno is used unchanged in the name, so invoices 12,15 give COMMISSION-12,15.
            ExportDocName = "COMMISSION" & "-" & P_Invno
            tmppath = Sk_ExportCrystalReport(rptDoc, P_Type, ExportDocName, 1)
            If LTrim(RTrim(tmppath)) <> "" Then
                ' The exported file is opened only when a non-blank path comes back. Show command
                ' 3 opens its window maximized.
                ShellExecute(Frm4.Handle.ToInt32, "Open", tmppath, vbNullString, vbNullString, 3)
            End If
        End If
        cn.Close()
        rptDoc.Close()
        rptDoc.Dispose()

        ' A leftover Sk_TempReport.rpt replaces the report file named by P_RptName and is then
        ' removed.
        If Sk_FileExists("Sk_TempReport.rpt") Then
            k = CreateObject("Scripting.FilesystemObject")
            SourceFileName = WArea & "\" & "Sk_TempReport.rpt"
            DestinationFilename = WArea & "\" & P_RptName
            k.CopyFile(SourceFileName, DestinationFilename)
            k.DeleteFile(SourceFileName)
        End If
        ff = Nothing
        Frm4.Dispose()
    End Function
    ''' <summary>
    ''' Shows or exports the claim report for the Claimno values in P_Invno, following the same
    ''' steps as RG_CommissionPreview. It loads ten recordsets instead, including purchase and
    ''' transferin data.
    ''' </summary>
    Public Function RG_ClaimPreview(ByVal P_RptName As String, ByVal P_Invno As String, Optional ByRef P_Type As Integer = Nothing, Optional ByRef P_PrtSetup As Integer = Nothing, Optional ByRef P_Papersize As Integer = Nothing, Optional ByRef P_Height As Integer = Nothing, Optional ByRef P_Width As Integer = Nothing, Optional ByRef P_Orientation As Integer = Nothing, Optional ByRef P_Top As Integer = Nothing, Optional ByRef P_Bottom As Integer = Nothing, Optional ByRef P_Left As Integer = Nothing, Optional ByRef P_Right As Integer = Nothing, Optional ByRef NoofCopies As Short = Nothing, Optional ByRef P_ProdOrder As Short = Nothing)
        '' Convert CommandQuery string to variable and use it as query instead ot pass for spprinting
        On Error Resume Next
        Dim CommandQuery As String = String.Empty, CommandQuery1 As String = String.Empty, CommandQuery2 As String = String.Empty
        Dim CommandQuery3 As String = String.Empty, CommandQuery4 As String = String.Empty, CommandQuery5 As String = String.Empty
        Dim CommandQuery6 As String = String.Empty, CommandQuery7 As String = String.Empty, CommandQuery8 As String = String.Empty
        Dim CommandQuery9 As String = String.Empty, CommandQuery10 As String = String.Empty
        Dim i As Integer, k As Object, DestinationFilename As String, SourceFileName As String, ExportDocName As String, tmppath As String
        Dim cn As New ADODB.Connection
        Dim Rs As New ADODB.Recordset
        Dim str() As String, ReportPath As String
        Dim rptDoc As New CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim D() As ADODB.Recordset
        Dim Frm4 As New Sk_FrmReport, ff As Sk_FrmReport
        ff = Frm4
        Dim x As Integer, t As Integer, y As String
        ' As in the commission routine, a copy count of zero becomes one, and the change reaches
        ' the caller through ByRef.
        If Val(CStr(NoofCopies)) = 0 Then NoofCopies = 1
        x = NoofCopies
        y = ""
        If Val(x) > 0 Then
            For t = 1 To Val(x)
                If y = "" Then
                    y = "'" & t & "'"
                Else
                    y = y & ",'" & t & "'"
                End If
            Next t
        Else
            y = "'1'"
        End If
        cn.Open(ConnectionString)

        ' P_Invno again goes into the IN lists unchanged, so Claim and Claimdetail rows are read
        ' for the same claim numbers.
        CommandQuery10 = "SELECT * from Claim WHERE Claimno in (" & P_Invno & ") "
        CommandQuery9 = "SELECT * from Claimdetail WHERE Claimno in (" & P_Invno & ") "
        CommandQuery8 = "SELECT * from purchase"
        CommandQuery7 = "SELECT * from purchasedetail"
        CommandQuery6 = "SELECT * from party"
        CommandQuery5 = "SELECT * from product"
        CommandQuery4 = "SELECT * from company"

        CommandQuery3 = "SELECT * from PCopymaster where val(Pcopyno) in (" & y & ")"
        CommandQuery2 = "SELECT * from transferin"
        CommandQuery1 = "SELECT * from transferindetail"
        ' With ten queries, str runs from 0 to 9. Report table 0 gets Claim, table 7 gets
        ' PCopymaster and table 9 gets transferindetail.
        CommandQuery = CommandQuery10 & "::" & CommandQuery9 & "::" & CommandQuery8 & "::" & CommandQuery7 & "::" & CommandQuery6 & "::" & CommandQuery5 & "::" & CommandQuery4 & "::" & CommandQuery3 & "::" & CommandQuery2 & "::" & CommandQuery1
        str = Split(CommandQuery, "::")
        ReDim D(UBound(str))
        Dim margins As CrystalDecisions.Shared.PageMargins
        For i = LBound(str) To UBound(str)
            D(i) = New ADODB.Recordset
            D(i).Open(str(i), cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        Next i
        rptDoc = Nothing : rptDoc = New CrystalDecisions.CrystalReports.Engine.ReportDocument
        ReportPath = WArea & "\" & P_RptName
        rptDoc.FileName = ReportPath
        ' The report's table order must match these ten queries, or recordsets land in the wrong
        ' tables.
        For i = 0 To rptDoc.Database.Tables.Count - 1
            rptDoc.Database.Tables(i).SetDataSource(D(i))
        Next i
        rptDoc.VerifyDatabase()
        rptDoc.Refresh()
        ' The paper size is fixed to A4, and the margins below are forced equal, just as for
        ' commissions.
        rptDoc.PrintOptions.PaperSize = CrystalDecisions.Shared.PaperSize.PaperA4
        margins = rptDoc.PrintOptions.PageMargins
        With margins
            .rightMargin = .leftMargin
            rptDoc.PrintOptions.ApplyPageMargins(margins)
        End With
        rptDoc.PrintOptions.PrinterName = PrinterNamejk
        If P_Type = 0 Then
            ff.Sk_CViewer.ReportSource = rptDoc
            ff.Sk_CViewer.Zoom(100)
            ff.ShowDialog()
            rptDoc.Close()
        Else
            ' The export name is CLAIM- followed by P_Invno, for example CLAIM-7.
            ExportDocName = "CLAIM" & "-" & P_Invno
            tmppath = Sk_ExportCrystalReport(rptDoc, P_Type, ExportDocName, 1)
            If LTrim(RTrim(tmppath)) <> "" Then
                ShellExecute(Frm4.Handle.ToInt32, "Open", tmppath, vbNullString, vbNullString, 3)
            End If
        End If
        cn.Close()
        rptDoc.Close()
        rptDoc.Dispose()

        ' Same temporary report handling as the commission routine: the copy overwrites P_RptName
        ' in WArea before the temporary file is deleted.
        If Sk_FileExists("Sk_TempReport.rpt") Then
            k = CreateObject("Scripting.FilesystemObject")
            SourceFileName = WArea & "\" & "Sk_TempReport.rpt"
            DestinationFilename = WArea & "\" & P_RptName
            k.CopyFile(SourceFileName, DestinationFilename)
            k.DeleteFile(SourceFileName)
        End If
        ff = Nothing
        ' Here the form is closed before it is disposed; the commission routine only disposes it.
        Frm4.Close()
        Frm4.Dispose()
    End Function
End Module
