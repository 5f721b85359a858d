' Opens Crystal Reports files from the working area, binds each report table to an ADODB recordset
' built from SQL text, shows the result in an Sk_FrmReport viewer dialog, then closes and disposes
' the report. Query lists are split on "::" so that query N feeds report table N by index. After
' the dialog closes, each routine looks for Sk_TempReport.rpt and, if found, copies it over the
' report file it opened and deletes it. Every routine depends on the module-level ConnectionString
' and WArea, which Main_g090318 fills from the command line before handing off to
' WindowsPrintingCustom.
Option Strict Off
Option Explicit On

Imports ADODB
Imports CrystalDecisions.CrystalReports.Engine
Imports VB = Microsoft.VisualBasic
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6

Partial Module asModSaleInvoicePrint
    ''' <summary>
    ''' Each main report table gets the recordset for its query, in order, while every subreport
    ''' table shares one recordset read from temp1; any error is logged through LogErrorjk and
    ''' execution resumes at the following statement.
    ''' </summary>
    Public Sub RG_DayBookPrint(ByRef P_RptName As String, ByRef R_Query As String)
        On Error GoTo L0
        Dim Report As CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim RptLocation As String
        Dim RSPara As ADODB.Recordset
        Dim I As Integer
        Dim I1, I2 As Integer
        Dim StrArr() As String
        Dim Connection As New ADODB.Connection
        Connection.Open(ConnectionString)
        ' Example: "select * from a::select * from b" gives two recordsets; report table 0 is
        ' bound to the first and table 1 to the second, so the report must not have more tables
        ' than queries.
        StrArr = Split(R_Query, "::")
        Dim RSet() As Recordset
        I2 = UBound(StrArr)
        ReDim RSet(I2)
        For I1 = LBound(StrArr) To UBound(StrArr)
            RSet(I1) = New ADODB.Recordset
            ' These recordsets use a dynamic cursor, unlike the static cursors opened by the other
            ' routines here.
            RSet(I1).Open(StrArr(I1), Connection, ADODB.CursorTypeEnum.adOpenDynamic)
        Next
        Report = New CrystalDecisions.CrystalReports.Engine.ReportDocument
        RptLocation = WArea & "\Report_Rpt\" & P_RptName
        Report.FileName = RptLocation
        For I = 0 To Report.Database.Tables.Count - 1
            Report.Database.Tables(I).SetDataSource(RSet(I))
        Next
        RSPara = New ADODB.Recordset
        ' The same temp1 recordset is bound to every table of every subreport, so those subreports
        ' all read one data set.
        RSPara.Open("select * from temp1", Connection, ADODB.CursorTypeEnum.adOpenStatic)
        If Report.Subreports.Count > 0 Then
            Dim I4, I5 As Integer
            For I4 = 0 To Report.Subreports.Count - 1
                For I5 = 0 To Report.Subreports.Item(I4).Database.Tables.Count - 1
                    Report.Subreports.Item(I4).Database.Tables.Item(I5).SetDataSource(RSPara)
                Next
            Next
        End If
        Report.VerifyDatabase()
        Report.Refresh()

        Dim F As New Sk_FrmReport
        With F
            ' The title is set after the first refresh, so the report is verified and refreshed
            ' again before being handed to the viewer.
            Report.SummaryInfo.ReportTitle = "Day Book From : " & ReportFromDate & " To " & ReportToDate
            Report.VerifyDatabase()
            Report.Refresh()
            .Sk_CViewer.ReportSource = Report
            .Sk_CViewer.Zoom(100)
            .ShowDialog()
            Dim FileSource As String
            Dim FileDestination As String
            Dim FSO As Object
            ' If a temporary report file exists once the dialog closes, it replaces the report
            ' under Report_Rpt and is then removed.
            If Sk_FileExists("Sk_TempReport.rpt") = True Then
                FSO = CreateObject("Scripting.FilesystemObject")
                FileSource = WArea & "\Sk_TempReport.rpt"
                FileDestination = WArea & "\Report_Rpt\" & P_RptName
                FSO.CopyFile(FileSource, FileDestination)
                FSO.DeleteFile(FileSource)
            End If
        End With
        Report.Close()
        Report.Dispose()
        Exit Sub
L0:
        ' Resume Next continues with the statement after the failing one, so later steps still run
        ' when an earlier step fails.
        LogErrorjk("RG_DayBookPrint", Err().Number, ErrorToString(), Erl())
        Resume Next
    End Sub

    ''' <summary>
    ''' Works like the day-book routine but opens static cursors, takes its title from Rtitle when
    ''' non-empty, and closes the connection after the dialog.
    ''' </summary>
    Public Sub RG_ShowCustomPreview(ByRef P_RptName As String, ByRef R_Query As String, ByRef Rtitle As String)
        On Error GoTo L0
        Dim Report As CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim RptLocation As String
        Dim I As Integer
        Dim StrArr() As String
        Dim F As Sk_FrmReport
        Dim Connection As New ADODB.Connection
        Connection.Open(ConnectionString)
        StrArr = Split(R_Query, "::")
        ' The array has one slot per "::"-separated query, indexed from 0 to match report table
        ' order.
        Dim RSet(UBound(StrArr)) As Recordset

        For I = 0 To UBound(StrArr)
            RSet(I) = New ADODB.Recordset
            RSet(I).Open(StrArr(I), Connection, ADODB.CursorTypeEnum.adOpenStatic)
        Next
        Report = New CrystalDecisions.CrystalReports.Engine.ReportDocument
        RptLocation = WArea & "\Report_Rpt\" & P_RptName
        Report.FileName = RptLocation
        For I = 0 To Report.Database.Tables.Count - 1
            Report.Database.Tables(I).SetDataSource(RSet(I))
        Next
        ' Example: an empty Rtitle with ReportFromDate "01/04" and ReportToDate "31/03" gives the
        ' title "01/04 To 31/03".
        If Not Rtitle = "" Then
            Report.SummaryInfo.ReportTitle = Rtitle
        Else
            Report.SummaryInfo.ReportTitle = ReportFromDate & " To " & ReportToDate
        End If
        F = New Sk_FrmReport
        With F
            .Text = "Print Preview"
            ' OutstandingParty.rpt, matched case-insensitively, is shown without verifying or
            ' refreshing its data; all other reports are verified and refreshed first.
            If Not String.Equals(P_RptName, "OutstandingParty.rpt", StringComparison.OrdinalIgnoreCase) Then
                Report.VerifyDatabase()
                Report.Refresh()
            End If
            .Sk_CViewer.ReportSource = Report
            .Sk_CViewer.Zoom(100)
            .ShowDialog()
            Connection.Close()
            Report.Close()
            Report.Dispose()
            Dim FileSource As String
            Dim FileDestination As String
            Dim FSO As Object
            If Sk_FileExists("Sk_TempReport.rpt") = True Then
                FSO = CreateObject("Scripting.FilesystemObject")
                FileSource = WArea & "\Sk_TempReport.rpt"
                FileDestination = WArea & "\Report_Rpt\" & P_RptName
                FSO.CopyFile(FileSource, FileDestination)
                FSO.DeleteFile(FileSource)
            End If
        End With
        Exit Sub
L0:
        LogErrorjk("RG_ShowCustomPreview", Err().Number, ErrorToString(), Erl())
        Resume Next
    End Sub

    ''' <summary>
    ''' Prints barcode labels from fixed queries, temp333 for table 0 and company for table 1,
    ''' reading the report from the root of WArea rather than Report_Rpt; errors are silently
    ''' skipped through Resume Next.
    ''' </summary>
    Sub RG_BarCodeprint(ByRef P_RptName As String, ByRef BarCodeName As String)
        On Error Resume Next
        Dim RSet() As Recordset
        Dim Report As New CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim RptLocation As String
        Dim PageM As CrystalDecisions.Shared.PageMargins
        Dim ReportName As String
        Dim I As Integer
        Dim RSPara As ADODB.Recordset
        Dim FileSource As String
        Dim FileDestination As String
        Dim FSO As Object
        Dim ReportObj As CrystalDecisions.CrystalReports.Engine.ReportObject
        Dim F As Sk_FrmReport
        Dim supResult As String
        Dim strselect, StrSql, StrSql1 As String
        ReportName = String.Empty
        strselect = String.Empty
        StrSql = String.Empty
        StrSql1 = String.Empty
        Dim Connection As New ADODB.Connection
        Connection.Open(ConnectionString)
        StrSql = "SELECT * FROM temp333"
        StrSql1 = "SELECT * FROM company"
        strselect = StrSql & "::" & StrSql1
        Dim stRarr() As String
        stRarr = Split(strselect, "::")
        ReDim RSet(UBound(stRarr))
        Dim A1 As Integer
        For A1 = LBound(stRarr) To UBound(stRarr)
            RSet(A1) = New ADODB.Recordset
            RSet(A1).Open(stRarr(A1), Connection, ADODB.CursorTypeEnum.adOpenStatic)
        Next
        Report = Nothing


        Report = New CrystalDecisions.CrystalReports.Engine.ReportDocument
        ' A non-empty BarCodeName selects that report file; otherwise P_RptName is used.
        If (Not IsDBNull(BarCodeName)) And (BarCodeName <> "") Then
            RptLocation = WArea & "\" & BarCodeName
        Else
            RptLocation = WArea & "\" & P_RptName
        End If
        Report.FileName = RptLocation
        For I = 0 To Report.Database.Tables.Count - 1
            Report.Database.Tables(I).SetDataSource(RSet(I))
        Next
        Report.VerifyDatabase()
        Report.Refresh()
        Report.PrintOptions.PaperSize = CrystalDecisions.Shared.PaperSize.PaperA4
        PageM = Report.PrintOptions.PageMargins
        ' Copying the left margin onto the right centres the label layout horizontally on the A4
        ' page.
        PageM.rightMargin = PageM.leftMargin
        Report.PrintOptions.ApplyPageMargins(PageM)
        Report.PrintOptions.PrinterName = PrinterNamejk
        RSPara = New ADODB.Recordset
        ' The optional BARCODELEVELHEIGHT parameter sets the height of the object named SUPRESS in
        ' section index 3; with no matching row supResult stays "0" and the height is left
        ' unchanged.
        RSPara.Open("select FieldValue1 from parameter2 where Ucase(FieldName1)='BARCODELEVELHEIGHT'", Connection, ADODB.CursorTypeEnum.adOpenStatic)
        supResult = "0"
        If RSPara.RecordCount > 0 Then
            supResult = Val(RSPara.Fields("FieldValue1").Value.ToString())
        End If
        RSPara.Close()
        ' Example: a FieldValue1 of "240" makes Val return 240, so the SUPRESS object height
        ' becomes 240.
        If (Val(supResult) <> 0 And Not IsDBNull(supResult)) Then
            ReportObj = Report.ReportDefinition.Sections(3).ReportObjects("SUPRESS")
            ReportObj.Height = Val(supResult)
        End If
        F = New Sk_FrmReport
        With F
            .Sk_CViewer.Refresh()
            .Sk_CViewer.ReportSource = Report
            .Sk_CViewer.Zoom(100)
            .ShowDialog()
            ' Recordsets are closed only after the viewer dialog returns, because the report reads
            ' from them while on screen.
            For I = LBound(stRarr) To UBound(stRarr)
                RSet(I).Close()
            Next I
            Report.Close()
            Report.Dispose()
            If Sk_FileExists("Sk_TempReport.rpt") = True Then
                FSO = CreateObject("Scripting.FilesystemObject")
                FileSource = WArea & "\Sk_TempReport.rpt"
                ' The temporary file is copied back to the same WArea root location the report was
                ' loaded from.
                FileDestination = WArea & "\" & P_RptName
                FSO.CopyFile(FileSource, FileDestination)
                FSO.DeleteFile(FileSource)
            End If
        End With
        F.Close()
    End Sub

    ''' <summary>
    ''' Binds report table 0 to GridData and table 1 to Company, resizes the header and detail text
    ''' objects, then either previews or prints depending on mPaperType.
    ''' </summary>
    Public Sub RG_GridPreview(ByRef P_RptName As Object, ByRef P_ReportTitle As Object)
        On Error Resume Next
        Dim Connection As New ADODB.Connection
        Dim rd As New ADODB.Recordset
        Dim RDCO As New ADODB.Recordset
        Dim Report As New CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim Report_Name As String
        Dim GrdDataTable As CrystalDecisions.CrystalReports.Engine.Table
        Dim CompanyTable As CrystalDecisions.CrystalReports.Engine.Table
        Dim FSO As Object
        Dim F1 As String
        Dim F2 As String
        Dim mPaperType As Integer
        Dim m_PageHeight As Object
        Dim ObjText As CrystalDecisions.CrystalReports.Engine.FieldObject
        Dim mParaValue As Object

        Connection.Open(ConnectionString)
        Report_Name = WArea & "\" & P_RptName
        Report.FileName = Report_Name

        GrdDataTable = Report.Database.Tables(0)
        CompanyTable = Report.Database.Tables(1)

        rd.Open("Select * From GridData", Connection, ADODB.CursorTypeEnum.adOpenStatic)
        RDCO.Open("Select * From  Company", Connection, ADODB.CursorTypeEnum.adOpenStatic)
        GrdDataTable.SetDataSource(rd)
        CompanyTable.SetDataSource(RDCO)

        Report.VerifyDatabase()
        Report.Refresh()

        ' Orientation value 1 is written back as Portrait and 2 as Landscape; any other value
        ' leaves the orientation as loaded.
        Select Case CInt(Report.PrintOptions.PaperOrientation)
            Case 1
                Report.PrintOptions.PaperOrientation = CrystalDecisions.Shared.PaperOrientation.Portrait
            Case 2
                Report.PrintOptions.PaperOrientation = CrystalDecisions.Shared.PaperOrientation.Landscape
        End Select

        m_PageHeight = Report.ReportDefinition.Sections.Item("PHd").Height

        ' Header1 in section PHd and Griddata1 in section D both get their width from the PHd
        ' section height and their font size from mParaValue.
        ObjText = Report.ReportDefinition.Sections.Item("PHd").ReportObjects.Item("Header1")
        ObjText.ApplyFont(VB6.FontChangeSize(ObjText.Font, CDec(mParaValue)))
        ObjText.Width = Report.ReportDefinition.Sections.Item("PHd").Height

        ObjText = Report.ReportDefinition.Sections.Item("D").ReportObjects.Item("Griddata1")
        ObjText.Width = Report.ReportDefinition.Sections.Item("PHd").Height
        ObjText.ApplyFont(VB6.FontChangeSize(ObjText.Font, CDec(mParaValue)))

        Dim F1_1 As Sk_FrmReport
        F1_1 = New Sk_FrmReport

        With F1_1
            If mPaperType = 0 Then
                .Sk_CViewer.ReportSource = Report
                .Sk_CViewer.Zoom(100)
                .ShowDialog()
                .Close()
            Else
                ' Prints one copy, not collated, with page range 0 to 0, which Crystal treats as
                ' all pages.
                Report.PrintToPrinter(1, False, 0, 0)
            End If
        End With
        rd.Close()
        RDCO.Close()
        Report.Close()
        Report.Dispose()

        If Sk_FileExists("Sk_TempReport.rpt") = True Then
            FSO = CreateObject("Scripting.FilesystemObject")
            F1 = WArea & "\Sk_TempReport.rpt"
            F2 = WArea & "\" & P_RptName
            FSO.CopyFile(F1, F2)
            FSO.DeleteFile(F1)
        End If
        F1_1.Close()
    End Sub

    ''' <summary>
    ''' Splits the command line on "|PMS|"; fields 0 to 7 go to WindowsPrintingCustom, field 8 names
    ''' the database and field 9 the operator, so at least ten fields are required.
    ''' </summary>
    Public Sub Main_g090318()
        Dim path As String
        Dim Pass As Object
        Dim StrArr() As String
        Dim strin As String
        strin = VB.Command()
        StrArr = Split(strin, "|PMS|")
        ' Example: field 8 "data" gives the application directory followed by "\data", to which
        ' ".accdb" is appended in the connection string.
        path = My.Application.Info.DirectoryPath & "\" & StrArr(8)
        LoginOperator = StrArr(9)
        File_Flg = 0
        ConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & path & ".accdb;Persist Security Info=False;Jet OLEDB:Database Password=" & Pass
        ' WArea is set to the application directory, which every preview routine uses as the base
        ' for report paths.
        WArea = My.Application.Info.DirectoryPath
        WindowsPrintingCustom(StrArr(0), StrArr(1), StrArr(2), Val(StrArr(3)), StrArr(4), StrArr(5), StrArr(6), StrArr(7), 0, "", "")
    End Sub
End Module
