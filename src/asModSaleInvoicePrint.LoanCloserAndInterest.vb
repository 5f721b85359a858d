' Builds and shows three loan reports with Crystal Reports. Each public function runs the same
' steps: it opens an ADO connection from the shared ConnectionString and runs a fixed list of
' SELECT statements. It binds the resulting recordsets by position to the tables of a .rpt file
' found in the WArea folder. Then it either shows the report in a modal Sk_FrmReport viewer or
' exports it through Sk_ExportCrystalReport and opens the exported file. ToNumericIdList reduces a
' comma-separated id string to numbers before it is placed in an IN clause. After each run, a
' leftover Sk_TempReport.rpt is copied over the named report file and then deleted.
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine

Partial Module asModSaleInvoicePrint

    ''' <summary>
    ''' Returns the same list with each element replaced by its numeric value, so only digits, signs
    ''' and decimal points reach the SQL text.
    ''' </summary>
    Private Function ToNumericIdList(ByVal P_List As String) As String
        Dim Ids() As String = Split(P_List, ",")
        For idx As Integer = 0 To UBound(Ids)
            ' Val reads the leading number and gives 0 when there is none. Str puts a leading
            ' space before non-negative numbers, which Trim removes. For example, "5, 7,x" becomes
            ' the parts "5", "7" and "0".
            Ids(idx) = Str(Val(Ids(idx))).Trim()
        Next
        ' The element count never changes, so an empty input becomes the single id "0" and never
        ' an empty IN list.
        Return Join(Ids, ",")
    End Function

    ''' <summary>
    ''' Shows or exports the loan closure report for one record id. The row is picked from both
    ''' LoanAllotment and LoanCloser by that id. P_Type 0 previews the report, and any other value
    ''' is passed through as the export type. NoofCopies decides which Pcopymaster rows are fed to
    ''' the report.
    ''' </summary>
    Public Function pmsLoanCloserPreview(ByVal P_RptName As String, _
                                        ByVal P_Invno As String, Optional ByVal P_Type As Integer = 0, Optional ByVal P_PrtSetup As Integer = 0, _
                                        Optional ByVal P_Papersize As Integer = 0, Optional ByVal P_Height As Integer = 0, Optional ByVal P_Width As Integer = 0, _
                                        Optional ByVal P_Orientation As Integer = 0, Optional ByVal P_Top As Integer = 0, Optional ByVal P_Bottom As Integer = 0, Optional ByVal P_Left As Integer = 0, _
                                        Optional ByVal P_Right As Integer = 0, Optional ByVal NoofCopies As Integer = 0, Optional ByVal P_ProdOrder As Integer = 0)

        ' With this in effect, a failing step such as a bad query or a table index with no
        ' recordset is skipped and the next line runs, so no error reaches the caller. The
        ' function also sets no return value.
        On Error Resume Next
        Dim i As Integer
        Dim Sk_Query As String = String.Empty
        Dim Sk_Query1 As String = String.Empty
        Dim Sk_Query3 As String = String.Empty
        Dim Sk_Query4 As String = String.Empty
        Dim Sk_Query5 As String = String.Empty
        Dim Sk_Query6 As String = String.Empty
        Dim Sk_Query7 As String = String.Empty
        Dim Sk_Query8 As String = String.Empty
        Dim Sk_Query9 As String = String.Empty
        Dim Sk_Query10 As String = String.Empty
        Dim Sk_Query11 As String = String.Empty
        Dim Sk_Query12 As String = String.Empty
        Dim Sk_Query13 As String = String.Empty
        Dim Sk_Query14 As String = String.Empty
        Dim Sk_Query15 As String = String.Empty
        Dim CopyNosList As String
        Dim NoofPrints As Integer
        Dim cnt As Integer

        Dim adoConnection As New ADODB.Connection
        Dim adoRecordset As New ADODB.Recordset
        Dim Sk_SlctArr() As String
        Dim Sk_Report As String
        Dim CRReport As New CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim Sk_AdoRs() As ADODB.Recordset
        Dim ObjFSO As Object
        Dim TempRptFile As String
        Dim Destination As String
        Dim Sk_PgmFrm As New Sk_FrmReport
        Dim frm As Sk_FrmReport = Sk_PgmFrm


        ' Zero copies is treated as one copy. A negative count is left as it is and is handled by
        ' the Else branch below.
        If Val(NoofCopies) = 0 Then NoofCopies = 1

        NoofPrints = NoofCopies
        CopyNosList = ""

        ' Builds a quoted list of copy numbers for the Pcopymaster filter. For example, NoofCopies
        ' = 3 gives "'1','2','3'", and a negative count falls back to "'1'".
        If Val(NoofPrints) > 0 Then
            For cnt = 1 To Val(NoofPrints)
                If CopyNosList = "" Then
                    CopyNosList = "'" & cnt & "'"
                Else
                    CopyNosList = CopyNosList & ",'" & cnt & "'"
                End If
            Next cnt
        Else
            CopyNosList = "'1'"
        End If

        ' The connection must be open before the loop below opens recordsets on it. It is closed
        ' only after the report has been viewed or exported.
        adoConnection.Open(ConnectionString)

        ' Val keeps only the leading number of P_Invno, so "12,13" selects id 12 alone. The same
        ' value filters LoanAllotment.LoanID and LoanCloser.CloseID.
        Sk_Query14 = "SELECT * FROM LoanAllotment Where LoanID = (" & Val(P_Invno) & ")"
        Sk_Query15 = "SELECT * FROM LoanCloser Where CloseID = (" & Val(P_Invno) & ")"

        Sk_Query6 = "Select * From Party"
        Sk_Query5 = "Select * From district"
        Sk_Query10 = "SELECT * FROM company"
        ' Only the copy rows whose numeric Pcopyno is in the list built above are returned, one
        ' per requested copy.
        Sk_Query4 = "SELECT * FROM Pcopymaster where val(Pcopyno) in (" & CopyNosList & ")"
        Sk_Query13 = "Select * From Party"


        ' The "::" join is split again below, so the position of each query sets the report table
        ' it feeds: LoanAllotment, LoanCloser, Party, district, company, Pcopymaster, then Party
        ' again. The tables in the .rpt file must follow this order.
        Sk_Query = Sk_Query14 & "::" & Sk_Query15 & "::" & Sk_Query6 & "::" & Sk_Query5 & "::" & Sk_Query10 & "::" & Sk_Query4 & "::" & Sk_Query13

        Sk_SlctArr = Split(Sk_Query, "::")
        ReDim Sk_AdoRs(UBound(Sk_SlctArr))

        ' Static cursors give the report a fixed snapshot of each result that it can read freely
        ' after binding.
        For i = LBound(Sk_SlctArr) To UBound(Sk_SlctArr)
            Sk_AdoRs(i) = New ADODB.Recordset
            Sk_AdoRs(i).Open(Sk_SlctArr(i), adoConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        Next i

        ' The first ReportDocument is disposed and replaced before FileName is set, so the file
        ' loads into a new instance.
        CRReport.Dispose()
        CRReport = Nothing
        CRReport = New CrystalDecisions.CrystalReports.Engine.ReportDocument

        ' P_RptName is relative to the shared WArea folder. The same path is the target of the
        ' temp-file copy at the end.
        Sk_Report = WArea & "\" & P_RptName

        CRReport.FileName = Sk_Report


        ' The report table at index i gets recordset i. A report with more tables than queries
        ' reaches an index with no recordset, and that step is skipped.
        For i = 0 To CRReport.Database.Tables.Count - 1
            CRReport.Database.Tables.Item(i).SetDataSource(Sk_AdoRs(i))
        Next i

        Dim Ctr1 As Integer
        Dim Ctr2 As Integer

        If CRReport.Subreports.Count > 0 Then
            ' Each subreport's tables are bound starting again from recordset 0. A subreport's
            ' first table therefore gets the LoanAllotment result, whichever subreport it is.
            For Ctr1 = 0 To CRReport.Subreports.Count - 1
                For Ctr2 = 0 To CRReport.Subreports.Item(Ctr1).Database.Tables.Count - 1
                    CRReport.Subreports.Item(Ctr1).Database.Tables.Item(Ctr2).SetDataSource(Sk_AdoRs(Ctr2))
                Next
            Next
        End If

        ' VerifyDatabase and Refresh run only after every data source is set, so the report reads
        ' the bound recordsets.
        CRReport.VerifyDatabase()
        CRReport.Refresh()
        CRReport.PrintOptions.PaperSize = PaperSize.PaperA4
        Dim margins As PageMargins
        margins = CRReport.PrintOptions.PageMargins
        ' The right margin is made equal to the left one, and the top and bottom margins are kept.
        ' The edited value takes effect only when passed to ApplyPageMargins.
        margins.rightMargin = margins.leftMargin

        CRReport.PrintOptions.ApplyPageMargins(margins)

        ' The printer comes from the shared PrinterNamejk setting, so printing from the viewer
        ' goes to that printer.
        CRReport.PrintOptions.PrinterName = PrinterNamejk

        ' ShowDialog blocks until the viewer is closed, so the report and connection stay open
        ' while the user reads it.
        If P_Type = 0 Then
            frm.Sk_CViewer.ReportSource = CRReport
            frm.Sk_CViewer.Zoom(100)
            frm.ShowDialog()
            frm.Close()
        Else
            Dim Path As String
            Dim RptName As String
            RptName = "LoanCloser-" & P_Invno
            ' The export file name is "LoanCloser-" followed by P_Invno as given, not its numeric
            ' form.
            Path = Sk_ExportCrystalReport(CRReport, P_Type, RptName, 1)
            If LTrim(RTrim(Path)) <> "" Then
                ' A blank returned path means nothing was exported and nothing is opened.
                ' Otherwise the file opens in its associated program, with the form's handle as
                ' owner.
                Call ShellExecute(frm.Handle.ToInt32, "Open", Path, vbNullString, vbNullString, 3)
            End If
        End If

        ' Cleanup runs in the same order for preview and export: the report is closed and
        ' disposed, then the connection is closed.
        CRReport.Close()
        CRReport.Dispose()
        adoConnection.Close()

        ' If a temporary report file is present, it replaces the report file named by P_RptName in
        ' WArea and is then removed, so the next run loads the updated layout.
        If Sk_FileExists("Sk_TempReport.rpt") = True Then
            ObjFSO = CreateObject("Scripting.FilesystemObject")
            TempRptFile = WArea & "\Sk_TempReport.rpt"
            Destination = WArea & "\" & P_RptName

            Call ObjFSO.CopyFile(TempRptFile, Destination)
            Call ObjFSO.DeleteFile(TempRptFile)
        End If
        ' frm and Sk_PgmFrm refer to the same form instance, so this closes the viewer that was
        ' created at the start.
        frm = Nothing
        Sk_PgmFrm.Close()
    End Function

    ''' <summary>
    ''' Shows or exports the loan interest club report. It follows the same steps as
    ''' pmsLoanCloserPreview, but P_Invno may be a comma-separated list of srno values.
    ''' </summary>
    Public Function pmsLoanInterestClubPreview(ByVal P_RptName As String, _
                                        ByVal P_Invno As String, Optional ByVal P_Type As Integer = 0, Optional ByVal P_PrtSetup As Integer = 0, _
                                        Optional ByVal P_Papersize As Integer = 0, Optional ByVal P_Height As Integer = 0, Optional ByVal P_Width As Integer = 0, _
                                        Optional ByVal P_Orientation As Integer = 0, Optional ByVal P_Top As Integer = 0, Optional ByVal P_Bottom As Integer = 0, Optional ByVal P_Left As Integer = 0, _
                                        Optional ByVal P_Right As Integer = 0, Optional ByVal NoofCopies As Integer = 0, Optional ByVal P_ProdOrder As Integer = 0)

        On Error Resume Next
        Dim i As Integer
        Dim Sk_Query As String = String.Empty
        Dim Sk_Query1 As String = String.Empty
        Dim Sk_Query3 As String = String.Empty
        Dim Sk_Query4 As String = String.Empty
        Dim Sk_Query5 As String = String.Empty
        Dim Sk_Query6 As String = String.Empty
        Dim Sk_Query7 As String = String.Empty
        Dim Sk_Query8 As String = String.Empty
        Dim Sk_Query9 As String = String.Empty
        Dim Sk_Query10 As String = String.Empty
        Dim Sk_Query11 As String = String.Empty
        Dim Sk_Query12 As String = String.Empty
        Dim Sk_Query13 As String = String.Empty
        Dim Sk_Query14 As String = String.Empty
        Dim Sk_Query15 As String = String.Empty
        Dim CopyNosList As String
        Dim NoofPrints As Integer
        Dim cnt As Integer

        Dim adoConnection As New ADODB.Connection
        Dim adoRecordset As New ADODB.Recordset
        Dim Sk_SlctArr() As String
        Dim Sk_Report As String
        Dim CRReport As New CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim Sk_AdoRs() As ADODB.Recordset
        Dim ObjFSO As Object
        Dim TempRptFile As String
        Dim Destination As String
        Dim Sk_PgmFrm As New Sk_FrmReport
        Dim frm As Sk_FrmReport = Sk_PgmFrm


        ' The copy count and the copy-number list follow the same rules as in
        ' pmsLoanCloserPreview. For example, 2 copies give "'1','2'".
        If Val(NoofCopies) = 0 Then NoofCopies = 1

        NoofPrints = NoofCopies
        CopyNosList = ""

        If Val(NoofPrints) > 0 Then
            For cnt = 1 To Val(NoofPrints)
                If CopyNosList = "" Then
                    CopyNosList = "'" & cnt & "'"
                Else
                    CopyNosList = CopyNosList & ",'" & cnt & "'"
                End If
            Next cnt
        Else
            CopyNosList = "'1'"
        End If

        adoConnection.Open(ConnectionString)

        ' ToNumericIdList lets several ids reach the IN clause, so "4,9" selects both club rows
        ' and their detail rows. Text that is not a number becomes 0.
        Sk_Query14 = "SELECT * FROM LoanInterestClub Where srno In (" & ToNumericIdList(P_Invno) & ")"
        Sk_Query15 = "SELECT * FROM LoanInterestClubDetail Where srno in (" & ToNumericIdList(P_Invno) & ")"
        Sk_Query7 = "SELECT * FROM LoanInterest"
        Sk_Query1 = "SELECT * FROM LoanInterestDetail"
        Sk_Query9 = "SELECT * FROM LoanAllotment"
        Sk_Query13 = "Select * From Party"
        Sk_Query5 = "Select * From district"
        Sk_Query10 = "Select * From Party"
        Sk_Query4 = "SELECT * FROM company"
        Sk_Query3 = "SELECT * FROM Pcopymaster where val(Pcopyno) in (" & CopyNosList & ")"
        ' Ten recordsets are made, in this order: LoanInterestClub, LoanInterestClubDetail,
        ' LoanInterest, LoanInterestDetail, LoanAllotment, Party, district, Party, company,
        ' Pcopymaster. The report's tables must follow this order.
        Sk_Query = Sk_Query14 & "::" & Sk_Query15 & "::" & Sk_Query7 & "::" & Sk_Query1 & "::" & Sk_Query9 & "::" & Sk_Query13 & "::" & Sk_Query5 & "::" & Sk_Query10 & "::" & Sk_Query4 & "::" & Sk_Query3

        Sk_SlctArr = Split(Sk_Query, "::")
        ReDim Sk_AdoRs(UBound(Sk_SlctArr))

        For i = LBound(Sk_SlctArr) To UBound(Sk_SlctArr)
            Sk_AdoRs(i) = New ADODB.Recordset
            Sk_AdoRs(i).Open(Sk_SlctArr(i), adoConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        Next i

        CRReport.Dispose()
        CRReport = Nothing
        CRReport = New CrystalDecisions.CrystalReports.Engine.ReportDocument

        Sk_Report = WArea & "\" & P_RptName

        CRReport.FileName = Sk_Report


        ' The tables are bound by index in the order of the join above, so table 8 of the report
        ' gets the company result.
        For i = 0 To CRReport.Database.Tables.Count - 1
            CRReport.Database.Tables.Item(i).SetDataSource(Sk_AdoRs(i))
        Next i

        Dim Ctr1 As Integer
        Dim Ctr2 As Integer

        If CRReport.Subreports.Count > 0 Then
            For Ctr1 = 0 To CRReport.Subreports.Count - 1
                For Ctr2 = 0 To CRReport.Subreports.Item(Ctr1).Database.Tables.Count - 1
                    ' As in the other functions, each subreport's tables are bound from recordset
                    ' 0 onward, starting with the filtered LoanInterestClub result.
                    CRReport.Subreports.Item(Ctr1).Database.Tables.Item(Ctr2).SetDataSource(Sk_AdoRs(Ctr2))
                Next
            Next
        End If

        CRReport.VerifyDatabase()
        CRReport.Refresh()
        CRReport.PrintOptions.PaperSize = PaperSize.PaperA4
        Dim margins As PageMargins
        margins = CRReport.PrintOptions.PageMargins
        margins.rightMargin = margins.leftMargin

        CRReport.PrintOptions.ApplyPageMargins(margins)

        CRReport.PrintOptions.PrinterName = PrinterNamejk

        If P_Type = 0 Then
            frm.Sk_CViewer.ReportSource = CRReport
            frm.Sk_CViewer.Zoom(100)
            frm.ShowDialog()
            frm.Close()
        Else
            Dim Path As String
            Dim RptName As String
            ' The exported file is named with the raw P_Invno text, so a list input such as "4,9"
            ' appears in the name unchanged.
            RptName = "LoanClub-" & P_Invno
            Path = Sk_ExportCrystalReport(CRReport, P_Type, RptName, 1)
            If LTrim(RTrim(Path)) <> "" Then
                Call ShellExecute(frm.Handle.ToInt32, "Open", Path, vbNullString, vbNullString, 3)
            End If
        End If

        CRReport.Close()
        CRReport.Dispose()
        adoConnection.Close()

        ' The temporary report file is handled the same way as in pmsLoanCloserPreview: it is
        ' copied over P_RptName and then deleted.
        If Sk_FileExists("Sk_TempReport.rpt") = True Then
            ObjFSO = CreateObject("Scripting.FilesystemObject")
            TempRptFile = WArea & "\Sk_TempReport.rpt"
            Destination = WArea & "\" & P_RptName

            Call ObjFSO.CopyFile(TempRptFile, Destination)
            Call ObjFSO.DeleteFile(TempRptFile)
        End If
        frm = Nothing
        Sk_PgmFrm.Close()
    End Function

    ''' <summary>
    ''' Shows or exports the loan interest raise report for one or more LoanInterest srno values. It
    ''' also passes journal data, company data and copy rows to the report.
    ''' </summary>
    Public Function pmsLoanInterestRaisePreview(ByVal P_RptName As String, _
                                        ByVal P_Invno As String, Optional ByVal P_Type As Integer = 0, Optional ByVal P_PrtSetup As Integer = 0, _
                                        Optional ByVal P_Papersize As Integer = 0, Optional ByVal P_Height As Integer = 0, Optional ByVal P_Width As Integer = 0, _
                                        Optional ByVal P_Orientation As Integer = 0, Optional ByVal P_Top As Integer = 0, Optional ByVal P_Bottom As Integer = 0, Optional ByVal P_Left As Integer = 0, _
                                        Optional ByVal P_Right As Integer = 0, Optional ByVal NoofCopies As Integer = 0, Optional ByVal P_ProdOrder As Integer = 0)

        On Error Resume Next
        Dim i As Integer
        Dim Sk_Query As String = String.Empty
        Dim Sk_Query1 As String = String.Empty
        Dim Sk_Query3 As String = String.Empty
        Dim Sk_Query4 As String = String.Empty
        Dim Sk_Query5 As String = String.Empty
        Dim Sk_Query6 As String = String.Empty
        Dim Sk_Query7 As String = String.Empty
        Dim Sk_Query8 As String = String.Empty
        Dim Sk_Query9 As String = String.Empty
        Dim Sk_Query10 As String = String.Empty
        Dim Sk_Query11 As String = String.Empty
        Dim Sk_Query12 As String = String.Empty
        Dim Sk_Query13 As String = String.Empty
        Dim Sk_Query14 As String = String.Empty
        Dim Sk_Query15 As String = String.Empty
        Dim CopyNosList As String
        Dim NoofPrints As Integer
        Dim cnt As Integer

        Dim adoConnection As New ADODB.Connection
        Dim adoRecordset As New ADODB.Recordset
        Dim Sk_SlctArr() As String
        Dim Sk_Report As String
        Dim CRReport As New CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim Sk_AdoRs() As ADODB.Recordset
        Dim ObjFSO As Object
        Dim TempRptFile As String
        Dim Destination As String
        Dim Sk_PgmFrm As New Sk_FrmReport
        Dim frm As Sk_FrmReport = Sk_PgmFrm


        If Val(NoofCopies) = 0 Then NoofCopies = 1

        NoofPrints = NoofCopies
        CopyNosList = ""

        If Val(NoofPrints) > 0 Then
            For cnt = 1 To Val(NoofPrints)
                If CopyNosList = "" Then
                    CopyNosList = "'" & cnt & "'"
                Else
                    CopyNosList = CopyNosList & ",'" & cnt & "'"
                End If
            Next cnt
        Else
            CopyNosList = "'1'"
        End If

        adoConnection.Open(ConnectionString)

        ' Both the header query and the detail query are filtered by the same cleaned id list, so
        ' the report gets matching header and detail rows.
        Sk_Query14 = "SELECT * FROM LoanInterest Where srno in (" & ToNumericIdList(P_Invno) & ")"
        Sk_Query15 = "SELECT * FROM LoanInterestDetail Where srno in (" & ToNumericIdList(P_Invno) & ")"
        Sk_Query8 = "Select * From LoanAllotment"
        Sk_Query6 = "Select * From Party"
        Sk_Query5 = "Select * From district"
        Sk_Query12 = "SELECT * FROM journal"
        Sk_Query11 = "SELECT * FROM journaldetail"
        Sk_Query10 = "SELECT * FROM company"
        Sk_Query4 = "SELECT * FROM Pcopymaster where val(Pcopyno) in (" & CopyNosList & ")"
        ' Nine recordsets are made, in this order: LoanInterest, LoanInterestDetail,
        ' LoanAllotment, Party, district, journal, journaldetail, company, Pcopymaster. Only the
        ' first two and the last are filtered.
        Sk_Query = Sk_Query14 & "::" & Sk_Query15 & "::" & Sk_Query8 & "::" & Sk_Query6 & "::" & Sk_Query5 & "::" & _
                   Sk_Query12 & "::" & Sk_Query11 & "::" & Sk_Query10 & "::" & Sk_Query4

        Sk_SlctArr = Split(Sk_Query, "::")
        ReDim Sk_AdoRs(UBound(Sk_SlctArr))

        For i = LBound(Sk_SlctArr) To UBound(Sk_SlctArr)
            Sk_AdoRs(i) = New ADODB.Recordset
            Sk_AdoRs(i).Open(Sk_SlctArr(i), adoConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        Next i

        CRReport.Dispose()
        CRReport = Nothing
        CRReport = New CrystalDecisions.CrystalReports.Engine.ReportDocument

        Sk_Report = WArea & "\" & P_RptName

        CRReport.FileName = Sk_Report


        For i = 0 To CRReport.Database.Tables.Count - 1
            CRReport.Database.Tables.Item(i).SetDataSource(Sk_AdoRs(i))
        Next i

        Dim Ctr1 As Integer
        Dim Ctr2 As Integer

        If CRReport.Subreports.Count > 0 Then
            For Ctr1 = 0 To CRReport.Subreports.Count - 1
                For Ctr2 = 0 To CRReport.Subreports.Item(Ctr1).Database.Tables.Count - 1
                    ' The subreports are bound by table index as in the other two functions, so a
                    ' subreport's first table gets the filtered LoanInterest rows.
                    CRReport.Subreports.Item(Ctr1).Database.Tables.Item(Ctr2).SetDataSource(Sk_AdoRs(Ctr2))
                Next
            Next
        End If

        CRReport.VerifyDatabase()
        CRReport.Refresh()
        CRReport.PrintOptions.PaperSize = PaperSize.PaperA4
        Dim margins As PageMargins
        margins = CRReport.PrintOptions.PageMargins
        margins.rightMargin = margins.leftMargin

        CRReport.PrintOptions.ApplyPageMargins(margins)

        CRReport.PrintOptions.PrinterName = PrinterNamejk

        If P_Type = 0 Then
            frm.Sk_CViewer.ReportSource = CRReport
            frm.Sk_CViewer.Zoom(100)
            frm.ShowDialog()
            frm.Close()
        Else
            Dim Path As String
            Dim RptName As String
            ' The export file name is "LoanInterestRaise-" followed by P_Invno unchanged.
            RptName = "LoanInterestRaise-" & P_Invno
            Path = Sk_ExportCrystalReport(CRReport, P_Type, RptName, 1)
            If LTrim(RTrim(Path)) <> "" Then
                Call ShellExecute(frm.Handle.ToInt32, "Open", Path, vbNullString, vbNullString, 3)
            End If
        End If

        CRReport.Close()
        CRReport.Dispose()
        adoConnection.Close()

        ' Cleanup matches the other functions: a leftover Sk_TempReport.rpt overwrites P_RptName
        ' in WArea and is then deleted.
        If Sk_FileExists("Sk_TempReport.rpt") = True Then
            ObjFSO = CreateObject("Scripting.FilesystemObject")
            TempRptFile = WArea & "\Sk_TempReport.rpt"
            Destination = WArea & "\" & P_RptName

            Call ObjFSO.CopyFile(TempRptFile, Destination)
            Call ObjFSO.DeleteFile(TempRptFile)
        End If
        frm = Nothing
        Sk_PgmFrm.Close()
    End Function

End Module
