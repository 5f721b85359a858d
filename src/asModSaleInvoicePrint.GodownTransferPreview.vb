Option Strict Off
Option Explicit On
Imports ADODB
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Partial Module asModSaleInvoicePrint

    ''' <summary>
    ''' Builds the report for the transfers listed in P_Invno, reading them from the table named by
    ''' P_MTable, and either shows it or exports it. Unlike the other preview functions, it applies
    ''' the caller's paper size, orientation and margins.
    ''' </summary>
    Function SK_GodowntransfarPreview(ByRef P_RptName As String, ByRef P_Invno As String, ByRef P_MTable As String, Optional ByRef P_Type As Integer = 0, Optional ByRef P_PrtSetup As Integer = 0, Optional ByRef P_Papersize As Integer = 0, Optional ByRef P_Height As Integer = 0, Optional ByRef P_Width As Integer = 0, Optional ByRef P_Orientation As Integer = 0, Optional ByRef P_Top As Integer = 0, Optional ByRef P_Bottom As Integer = 0, Optional ByRef P_Left As Integer = 0, Optional ByRef P_Right As Integer = 0, Optional ByRef NoofCopies As Short = 0)
        ' An error in any step does not stop the later ones. A query that fails leaves its
        ' recordset closed, and the viewer and cleanup still run.
        On Error Resume Next
        Dim sk_frmreports As New Sk_FrmReport
        With sk_frmreports
            '---NO OF COPIES
            Dim CopyIdx As Integer
            Dim CopyTotal As Integer
            Dim CopyNoList As String
            CopyNoList = ""
            ' Zero copies is not raised to one here. Zero or a negative count skips the loop and
            ' falls back to "'1'", while 2 gives "'1','2'".
            CopyTotal = NoofCopies
            If Val(CopyTotal) > 0 Then
                CopyIdx = 1
                Do While Val(CopyIdx) <= Val(CopyTotal)
                    If CopyNoList = "" Then
                        CopyNoList = "'" & CopyIdx & "'"
                    Else
                        CopyNoList = CopyNoList & ",'" & CopyIdx & "'"
                    End If
                    CopyIdx = CopyIdx + 1
                Loop
            Else
                CopyNoList = "'1'"
            End If
            Dim cn As New ADODB.Connection
            Dim rsRec As New ADODB.Recordset
            Dim rsPartyRec As New ADODB.Recordset
            Dim rsProductRec As New ADODB.Recordset
            Dim rsStockRec As New ADODB.Recordset
            Dim rsCompanyRec As New ADODB.Recordset
            Dim rsCopyRec As New ADODB.Recordset

            cn.Open(ConnectionString)
            .Text = "Print Preview"

            Dim r As ReportDocument
            r = Nothing
            r = New ReportDocument
            Dim ReportFilePath As String
            'Write data from dataset to report
            ReportFilePath = WArea & "\" & P_RptName
            r.FileName = ReportFilePath
            Dim Mtable As CrystalDecisions.CrystalReports.Engine.Table
            Dim PTable As CrystalDecisions.CrystalReports.Engine.Table
            Dim PRTable As CrystalDecisions.CrystalReports.Engine.Table
            Dim STable As CrystalDecisions.CrystalReports.Engine.Table
            Dim CTable As CrystalDecisions.CrystalReports.Engine.Table
            Dim CopyTable As CrystalDecisions.CrystalReports.Engine.Table

            ' Tables are bound by fixed index, so the .rpt must hold at least six tables in this
            ' order: transfer rows, party, product, stock, company and copy master.
            Mtable = r.Database.Tables(0)
            PTable = r.Database.Tables(1)
            PRTable = r.Database.Tables(2)
            STable = r.Database.Tables(3)
            CTable = r.Database.Tables(4)
            CopyTable = r.Database.Tables(5)

            ' P_Invno is only trimmed before it goes inside IN( ), so it must already be a valid
            ' SQL list, for example "5,7" for transfers 5 and 7.
            rsRec.Open("Select * From " & P_MTable & " Where transferno IN( " & LTrim(RTrim(P_Invno)) & ")", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            rsPartyRec.Open("Select * From Party", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            rsProductRec.Open("Select * From Product", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            rsStockRec.Open("Select * From Stock", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            rsCompanyRec.Open("Select * From Company", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            rsCopyRec.Open("Select * From Pcopymaster Where Val(Pcopyno) In (" & CopyNoList & ")", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)


            Mtable.SetDataSource(rsRec)
            PTable.SetDataSource(rsPartyRec)
            PRTable.SetDataSource(rsProductRec)
            STable.SetDataSource(rsStockRec)
            CTable.SetDataSource(rsCompanyRec)
            CopyTable.SetDataSource(rsCopyRec)

            r.VerifyDatabase()
            r.Refresh()
            ' P_Papersize is used directly as the PaperSize value, and 256 switches to the
            ' printer's default size. With Option Strict Off, the comparison with "256" converts
            ' the string to a number.
            r.PrintOptions.PaperSize = P_Papersize
            If P_Papersize = "256" Then
                r.PrintOptions.PaperSize = CrystalDecisions.Shared.PaperSize.DefaultPaperSize
            End If
            ' Orientation 1 is portrait and 2 is landscape. Any other value keeps the orientation
            ' stored in the report.
            If P_Orientation = 1 Then
                r.PrintOptions.PaperOrientation = CrystalDecisions.Shared.PaperOrientation.Portrait
            End If
            If P_Orientation = 2 Then
                r.PrintOptions.PaperOrientation = CrystalDecisions.Shared.PaperOrientation.Landscape
            End If
            Dim pgMargins As CrystalDecisions.Shared.PageMargins = r.PrintOptions.PageMargins
            ' Only positive values replace a margin. Each one goes through Sk_ConvInchtoPixel, so
            ' 1 becomes 196, and a margin left at 0 keeps the report's own value.
            If P_Top > 0 Then
                pgMargins.topMargin = Sk_ConvInchtoPixel(P_Top)
            End If
            If P_Bottom > 0 Then
                pgMargins.bottomMargin = Sk_ConvInchtoPixel(P_Bottom)
            End If
            If P_Left > 0 Then
                pgMargins.leftMargin = Sk_ConvInchtoPixel(P_Left)
            End If
            If P_Right > 0 Then
                pgMargins.rightMargin = Sk_ConvInchtoPixel(P_Right)
            End If
            r.PrintOptions.ApplyPageMargins(pgMargins)
            r.PrintOptions.PrinterName = PrinterNamejk
            ' P_Type 0 shows the modal viewer. Any other value exports the report, and the
            ' returned file is opened maximized with show command 3. An empty result means nothing
            ' is opened.
            If P_Type = 0 Then
                .Sk_CViewer.ReportSource = r
                .Sk_CViewer.Zoom(100)
                .ShowDialog()
            Else
                Dim ExportFile As String
                Dim ExportPath As String
                ' With P_MTable "Transfer" and P_Invno "5,7", the name is "Transfer-5,7".
                ' Sk_ExportCrystalReport keeps the comma, strips characters Windows forbids and
                ' adds the extension.
                ExportFile = P_MTable & "-" & P_Invno
                ExportPath = Sk_ExportCrystalReport(r, P_Type, ExportFile, 1)
                If LTrim(RTrim(ExportPath)) <> "" Then
                    ShellExecute(.Handle.ToInt32, "Open", ExportPath, vbNullString, vbNullString, 3)
                End If
            End If
            ' The recordsets and the connection are closed only after the viewer is closed or the
            ' export is finished.
            rsRec.Close()
            rsPartyRec.Close()
            rsProductRec.Close()
            rsStockRec.Close()
            rsCompanyRec.Close()
            rsCopyRec.Close()
            cn.Close()
            r.Close()
            r.Dispose()
            ' As in the other preview functions, a leftover Sk_TempReport.rpt overwrites the
            ' report template in WArea and is then deleted.
            If Sk_FileExists("Sk_TempReport.rpt") = True Then
                Dim fso As Object
                Dim TempFile As String
                Dim DestFile As String
                fso = CreateObject("Scripting.FilesystemObject")
                TempFile = WArea & "\Sk_TempReport.rpt"
                DestFile = WArea & "\" & P_RptName
                fso.CopyFile(TempFile, DestFile)
                fso.DeleteFile(TempFile)
            End If
        End With
        ' The form is closed on both paths, including the export path where it was never shown.
        sk_frmreports.Close()
    End Function


End Module
