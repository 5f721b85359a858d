' Holds two helpers for invoice printing. LogErrorjk appends a five-line error block to an
' assembly-named log under Operation\ErrorLog. ReleaseReportResources tears down a report viewer
' form and a report document, then forces garbage collection. Both rely on On Error, so failures
' end silently.
Option Explicit On
Imports System.Windows.Forms
Imports System.IO.File
Imports CrystalDecisions.CrystalReports.Engine
Imports AlneLor.asModSaleInvoicePrint
Imports ZXing
Partial Module asModSaleInvoicePrint

    Public Sub LogErrorjk(ByRef ProcName As String, ByRef ErrNum As String, ByRef ErrorMsg As String, ByRef ERL_Renamed As String)
        ' Any error, such as a missing ErrorLog folder, jumps to L0 and the routine exits without
        ' writing.
        On Error GoTo L0
        Dim str As String
        Dim Fnum As Short
        Fnum = FreeFile()
        Dim dt As String = My.Application.Info.DirectoryPath
        str = dt & "\Operation\ErrorLog\" & My.Application.Info.AssemblyName & ".log"
        FileOpen(Fnum, str, OpenMode.Append)
        PrintLine(Fnum, "Error On line " & ERL_Renamed)
        PrintLine(Fnum, "Error In " & ProcName)
        PrintLine(Fnum, " ErrNum =" & ErrNum & ", ErrorMsg = " & ErrorMsg)
        PrintLine(Fnum, " " & Format(Now, ""))
        PrintLine(Fnum, "----------------------------")
        FileClose(Fnum)
L0:
        Exit Sub
    End Sub

    Private Sub ReleaseReportResources(ByRef reportDoc As ReportDocument, Optional ByRef viewerForm As Sk_FrmReport = Nothing)
        ' Lets every teardown step run even when an earlier one throws, for example on a viewer
        ' that is already disposed.
        On Error Resume Next
        If viewerForm IsNot Nothing Then
            ' The report source is detached before the viewer is disposed and the document closed.
            viewerForm.SK_Report = Nothing
            If viewerForm.Sk_CViewer IsNot Nothing Then
                viewerForm.Sk_CViewer.ReportSource = Nothing
                viewerForm.Sk_CViewer.ActiveViewIndex = -1
                viewerForm.Sk_CViewer.Refresh()
                viewerForm.Sk_CViewer.Dispose()
            End If
            viewerForm.Close()
            viewerForm.Dispose()
        End If
        If reportDoc IsNot Nothing Then
            reportDoc.Close()
            reportDoc.Dispose()
            ' ByRef clears the caller's variable as well.
            reportDoc = Nothing
        End If
        ' The second collection reclaims objects that become unreachable only after their
        ' finalizers have run.
        System.GC.Collect()
        System.GC.WaitForPendingFinalizers()
        System.GC.Collect()
    End Sub

End Module
