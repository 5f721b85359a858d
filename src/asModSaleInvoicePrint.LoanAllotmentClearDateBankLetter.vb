' Produces three printable documents, a loan allotment, a voucher clear-date statement and a
' letter to a bank, each from a Crystal Reports file in WArea fed with ADODB recordsets. Every
' function builds a fixed list of SQL queries, opens each one on a single connection and binds the
' results to the report's tables by position. It then sets A4 paper, equal side margins and the
' printer from PrinterNamejk. Finally it either shows the report modally in Sk_FrmReport or
' exports it through Sk_ExportCrystalReport and opens the exported file. When Sk_TempReport.rpt
' exists, it is copied over the report file and then deleted.
Imports ADODB
Imports CrystalDecisions.Shared
Partial Module asModSaleInvoicePrint
    ''' <summary>
    ''' Previews or exports the loan allotment for the loan whose number is in P_Invno. P_Type 0
    ''' shows the viewer and any other value is passed to Sk_ExportCrystalReport. NoofCopies
    ''' controls how many Pcopymaster rows the report receives.
    ''' </summary>
    Public Function pmsLoanAllotmentPreview(ByVal P_RptName As String, ByVal P_Invno As String, Optional ByVal P_Type As Integer = 0, Optional ByVal P_PrtSetup As Integer = 0, Optional ByVal P_Papersize As Integer = 0, Optional ByVal P_Height As Integer = 0, Optional ByVal P_Width As Integer = 0, Optional ByVal P_Orientation As Integer = 0, Optional ByVal P_Top As Integer = 0, Optional ByVal P_Bottom As Integer = 0, Optional ByVal P_Left As Integer = 0, Optional ByVal P_Right As Integer = 0, Optional ByVal NoofCopies As Integer = 0, Optional ByVal P_ProdOrder As Integer = 0)
        ' With this in effect, any statement that raises an error is skipped and execution carries
        ' on with the next one. A failed query or a missing report file therefore does not stop
        ' the rest of the steps.
        On Error Resume Next
        Dim DM As String
        Dim D As String
        Dim D1 As String
        Dim D2 As String
        Dim D3 As String
        Dim D6 As String
        Dim Sql As String = String.Empty
        Dim ExportFilePath As String = String.Empty
        Dim ExportDocName As String = String.Empty
        Dim Cnt As Integer
        Dim seqstr As String
        Dim Copies As Integer
        Dim Cndb As New ADODB.Connection
        Dim Cnrs As New ADODB.Recordset
        Dim arrsp() As String
        Dim CR As New CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim fs As Object
        Dim fso_from As String
        Dim fso_to As String
        Dim gsI As Integer
        Dim Crp As Sk_FrmReport
        Dim Recordsets() As ADODB.Recordset
        Dim margin As CrystalDecisions.Shared.PageMargins
        Crp = New Sk_FrmReport
        With Crp
            ' A count of 0 is treated as one copy, so the Pcopymaster filter is never built from
            ' an empty list.
            If Val(NoofCopies) = 0 Then
                NoofCopies = 1
            End If
            Copies = NoofCopies
            seqstr = ""
            ' Builds a quoted, comma-separated list of copy numbers for the IN clause. For
            ' example, 3 copies gives '1','2','3'. A negative count skips the loop and falls back
            ' to '1'.
            If Val(Copies) > 0 Then
                For gsI = 1 To Val(Copies)
                    If seqstr = "" Then
                        seqstr = "'" & gsI & "'"
                    Else
                        seqstr = seqstr & "," & "'" & gsI & "'"
                    End If
                Next gsI
            Else
                seqstr = "'1'"
            End If

            ' One connection serves every recordset below and stays open until after the report
            ' has been shown or exported.
            Cndb.Open(ConnectionString)

            ' Val turns P_Invno into a number before it is placed in the SQL. For example, "12A"
            ' becomes 12, and a non-numeric value becomes 0.
            DM = "SELECT * FROM LoanAllotment Where LoanID = (" & Val(P_Invno) & ")"
            D = "Select * From Party"
            D1 = "Select * From district"
            D2 = "Select * From Party"
            D3 = "SELECT * FROM company"
            ' Pcopymaster is filtered on the numeric value of Pcopyno against the copy list, so
            ' the report gets one row per copy number found.
            D6 = "SELECT * FROM Pcopymaster where val(Pcopyno) in (" & seqstr & ")"

            ' The order of this list sets the index of each recordset, and that index decides
            ' which report table it feeds. Party is queried twice, at positions 1 and 3, so two
            ' table positions each get their own recordset. No query text may contain "::",
            ' because the string is split on that separator.
            Sql = DM & "::" & D & "::" & D1 & "::" & D2 & "::" & D3 & "::" & D6

            ' Recordsets is sized to match the split. Six queries give indexes 0 through 5.
            arrsp = Split(Sql, "::")
            ReDim Recordsets(UBound(arrsp))
            For Cnt = LBound(arrsp) To UBound(arrsp)
                Recordsets(Cnt) = New ADODB.Recordset
                ' Cursor type 3 is adOpenStatic and lock type -1 is adLockUnspecified. Static
                ' recordsets can be read more than once while the report is being built.
                Recordsets(Cnt).Open(arrsp(Cnt), Cndb, 3, -1)
            Next Cnt

            'Changes for Settings and Printer setup
            CR = Nothing
            CR = New CrystalDecisions.CrystalReports.Engine.ReportDocument
            Dim ReportName As String
            ReportName = WArea & "\" & P_RptName
            CR.FileName = ReportName
            ' Binding is purely positional: main report table n receives Recordsets(n). If the
            ' report has more tables than there are queries, the out-of-range index raises an
            ' error, which is then skipped.
            For Cnt = 0 To CR.Database.Tables.Count - 1
                CR.Database.Tables(Cnt).SetDataSource(Recordsets((Cnt)))
            Next Cnt
            Dim I As Integer
            If CR.Subreports.Count > 0 Then
                For Cnt = 0 To CR.Subreports.Count - 1
                    For I = 0 To CR.Subreports(Cnt).Database.Tables.Count - 1
                        ' Each subreport's tables are also numbered from 0, so a subreport's first
                        ' table gets the same recordset as the main report's first table, and so
                        ' on.
                        CR.Subreports(Cnt).Database.Tables(I).SetDataSource(Recordsets(I))
                    Next I
                Next Cnt
            End If
            ''''''Changes for Report Altered in VB
            CR.VerifyDatabase()
            ' VerifyDatabase and Refresh run after every table is bound, so the report uses the
            ' new recordsets instead of any data saved in the file.
            CR.Refresh()
            CR.PrintOptions.PaperSize = PaperSize.PaperA4
            margin = CR.PrintOptions.PageMargins
            ' The right margin is copied from the left. For example, a left margin of 500 and a
            ' right margin of 300 both become 500. ApplyPageMargins is needed because changing the
            ' retrieved margin object alone does not update the report.
            margin.rightMargin = margin.leftMargin
            CR.PrintOptions.ApplyPageMargins(margin)

            CR.PrintOptions.PrinterName = PrinterNamejk
            ' ShowDialog blocks until the viewer is closed. Only after that does the code close
            ' the connection and the report.
            If P_Type = 0 Then
                Crp.Sk_CViewer.ReportSource = CR
                Crp.Sk_CViewer.Zoom(100)
                Crp.ShowDialog()
                Crp.Close()
            Else
                ExportDocName = "LoanAllotment" & "-" & P_Invno
                ' The document name is the fixed prefix plus the raw P_Invno text, not the Val
                ' result. For example, P_Invno 17 gives LoanAllotment-17. A blank path returned
                ' here means nothing is opened.
                ExportFilePath = Sk_ExportCrystalReport(CR, P_Type, ExportDocName, 1)
                If LTrim(RTrim(ExportFilePath)) <> "" Then
                    ' Opens the exported file with the program Windows associates with it, using
                    ' show command 3 (maximized) and the form's window handle as owner.
                    ShellExecute(Crp.Handle.ToInt32, "Open", ExportFilePath, vbNullString, vbNullString, 3)
                End If
            End If
            Cndb.Close()
            CR.Close()
            CR.Dispose()

            ' Runs after the report document is closed and disposed, so the report file in WArea
            ' can be overwritten with the temporary copy, which is then removed.
            If Sk_FileExists("Sk_TempReport.rpt") Then
                fs = CreateObject("Scripting.FilesystemObject")
                fso_from = WArea & "\Sk_TempReport.rpt"
                fso_to = WArea & "\" & P_RptName
                fs.CopyFile(fso_from, fso_to)
                fs.DeleteFile(fso_from)
            End If
        End With
        ' Crp is closed here as well as in the preview branch, so the export path also closes the
        ' form it created.
        Crp.Close()
    End Function
    ''' <summary>
    ''' Builds the clear-date report for a Clear entry selected by the sno in P_Invno. It follows
    ''' the same copy-list, positional binding, margin and output steps as pmsLoanAllotmentPreview,
    ''' but with eleven queries, giving indexes 0 through 10.
    ''' </summary>
    Public Function pmsVoucherClearDatePreview(ByVal P_RptName As String, ByVal P_Invno As String, Optional ByVal P_Type As Integer = 0, Optional ByVal P_PrtSetup As Integer = 0, Optional ByVal P_Papersize As Integer = 0, Optional ByVal P_Height As Integer = 0, Optional ByVal P_Width As Integer = 0, Optional ByVal P_Orientation As Integer = 0, Optional ByVal P_Top As Integer = 0, Optional ByVal P_Bottom As Integer = 0, Optional ByVal P_Left As Integer = 0, Optional ByVal P_Right As Integer = 0, Optional ByVal NoofCopies As Integer = 0, Optional ByVal P_ProdOrder As Integer = 0)
        On Error Resume Next
        Dim DM As String
        Dim D As String
        Dim D1 As String
        Dim D2 As String
        Dim D3 As String
        Dim D4 As String
        Dim D5 As String
        Dim D6 As String
        Dim D7 As String
        Dim D8 As String
        Dim D9 As String
        Dim Sql As String = String.Empty
        Dim ExportFilePath As String = String.Empty
        Dim ExportDocName As String = String.Empty
        Dim Cnt As Integer
        Dim seqstr As String
        Dim Copies As Integer
        Dim Cndb As New ADODB.Connection
        Dim Cnrs As New ADODB.Recordset
        Dim arrsp() As String
        Dim CR As New CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim fs As Object
        Dim fso_from As String
        Dim fso_to As String
        Dim gsI As Integer
        Dim Crp As Sk_FrmReport
        Dim Recordsets() As ADODB.Recordset
        Dim margin As CrystalDecisions.Shared.PageMargins
        Crp = New Sk_FrmReport
        With Crp
            If Val(NoofCopies) = 0 Then
                NoofCopies = 1
            End If
            Copies = NoofCopies
            seqstr = ""
            If Val(Copies) > 0 Then
                For gsI = 1 To Val(Copies)
                    If seqstr = "" Then
                        seqstr = "'" & gsI & "'"
                    Else
                        seqstr = seqstr & "," & "'" & gsI & "'"
                    End If
                Next gsI
            Else
                seqstr = "'1'"
            End If

            Cndb.Open(ConnectionString)

            ' Clear and Cleardetail are filtered on the same sno taken from P_Invno.
            DM = "SELECT * FROM Clear Where sno = (" & Val(P_Invno) & ")"
            ' Apart from the two queries filtered on sno, every query returns its whole table. Any
            ' narrowing to the selected entry is left to the report's own links and selection.
            D = "SELECT * FROM Cleardetail Where sno = (" & Val(P_Invno) & ")"
            D1 = "SELECT * FROM party"
            D2 = "SELECT * FROM money"
            D3 = "SELECT * FROM voucher"
            D4 = "SELECT * FROM journal"
            ' The left join keeps moneydetail rows with no matching party; pname is null for those
            ' rows. Only credit lines ('Cr') are included.
            D5 = "select moneydetail.*, party.pname from moneydetail left join party on moneydetail.pcode=party.pcode where moneydetail.acctype='Cr'"
            ' This mirrors the moneydetail query but returns only debit lines ('Dr') from
            ' voucherdetail, each with its party name attached.
            D6 = "select voucherdetail.*, party.pname from voucherdetail left join party on voucherdetail.pcode=party.pcode where voucherdetail.acctype='Dr'"
            D7 = "SELECT * FROM journaldetail"
            D8 = "SELECT * FROM company"
            D9 = "SELECT * FROM Pcopymaster where val(Pcopyno) in (" & seqstr & ")"

            ' The report's tables must be in this order: Clear, Cleardetail, party, money,
            ' voucher, journal, the credit lines, the debit lines, journaldetail, company,
            ' Pcopymaster.
            Sql = DM & "::" & D & "::" & D1 & "::" & D2 & "::" & D3 & "::" & D4 & "::" & D5 & "::" & D6 & "::" & D7 & "::" & D8 & "::" & D9

            arrsp = Split(Sql, "::")
            ReDim Recordsets(UBound(arrsp))
            For Cnt = LBound(arrsp) To UBound(arrsp)
                Recordsets(Cnt) = New ADODB.Recordset
                Recordsets(Cnt).Open(arrsp(Cnt), Cndb, 3, -1)
            Next Cnt

            'Changes for Settings and Printer setup
            CR = Nothing
            CR = New CrystalDecisions.CrystalReports.Engine.ReportDocument
            Dim ReportName As String
            ReportName = WArea & "\" & P_RptName
            CR.FileName = ReportName
            For Cnt = 0 To CR.Database.Tables.Count - 1
                CR.Database.Tables(Cnt).SetDataSource(Recordsets((Cnt)))
            Next Cnt
            Dim I As Integer
            If CR.Subreports.Count > 0 Then
                For Cnt = 0 To CR.Subreports.Count - 1
                    For I = 0 To CR.Subreports(Cnt).Database.Tables.Count - 1
                        CR.Subreports(Cnt).Database.Tables(I).SetDataSource(Recordsets(I))
                    Next I
                Next Cnt
            End If
            ''''''Changes for Report Altered in VB
            CR.VerifyDatabase()
            CR.Refresh()
            CR.PrintOptions.PaperSize = PaperSize.PaperA4
            margin = CR.PrintOptions.PageMargins
            margin.rightMargin = margin.leftMargin
            CR.PrintOptions.ApplyPageMargins(margin)

            CR.PrintOptions.PrinterName = PrinterNamejk
            ' The output choice works as in the loan allotment function. A P_Type of 0 previews
            ' the report, and any other value exports it as VoucherClearDate-P_Invno.
            If P_Type = 0 Then
                Crp.Sk_CViewer.ReportSource = CR
                Crp.Sk_CViewer.Zoom(100)
                Crp.ShowDialog()
                Crp.Close()
            Else
                ExportDocName = "VoucherClearDate" & "-" & P_Invno
                ExportFilePath = Sk_ExportCrystalReport(CR, P_Type, ExportDocName, 1)
                If LTrim(RTrim(ExportFilePath)) <> "" Then
                    ShellExecute(Crp.Handle.ToInt32, "Open", ExportFilePath, vbNullString, vbNullString, 3)
                End If
            End If
            Cndb.Close()
            CR.Close()
            CR.Dispose()

            If Sk_FileExists("Sk_TempReport.rpt") Then
                fs = CreateObject("Scripting.FilesystemObject")
                fso_from = WArea & "\Sk_TempReport.rpt"
                fso_to = WArea & "\" & P_RptName
                fs.CopyFile(fso_from, fso_to)
                fs.DeleteFile(fso_from)
            End If
        End With
        Crp.Close()
    End Function
    ''' <summary>
    ''' Builds the letter to the bank for the bankcopy record whose sno comes from P_Invno. The
    ''' steps are the same as the other two functions, with eight queries.
    ''' </summary>
    Public Function arLetterToBankPreview(ByVal P_RptName As String, ByVal P_Invno As String, Optional ByVal P_Type As Integer = 0, Optional ByVal P_PrtSetup As Integer = 0, Optional ByVal P_Papersize As Integer = 0, Optional ByVal P_Height As Integer = 0, Optional ByVal P_Width As Integer = 0, Optional ByVal P_Orientation As Integer = 0, Optional ByVal P_Top As Integer = 0, Optional ByVal P_Bottom As Integer = 0, Optional ByVal P_Left As Integer = 0, Optional ByVal P_Right As Integer = 0, Optional ByVal NoofCopies As Integer = 0, Optional ByVal P_ProdOrder As Integer = 0)
        On Error Resume Next
        Dim D As String
        Dim D1 As String
        Dim D2 As String
        Dim D3 As String
        Dim D4 As String
        Dim D5 As String
        Dim D6 As String
        Dim D7 As String
        Dim Sql As String = String.Empty
        Dim ExportFilePath As String = String.Empty
        Dim ExportDocName As String = String.Empty
        Dim Cnt As Integer
        Dim seqstr As String
        Dim Copies As Integer
        Dim Cndb As New ADODB.Connection
        Dim Cnrs As New ADODB.Recordset
        Dim arrsp() As String
        Dim CR As New CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim fs As Object
        Dim fso_from As String
        Dim fso_to As String
        Dim gsI As Integer
        Dim Crp As Sk_FrmReport
        Dim Recordsets() As ADODB.Recordset
        Dim margin As CrystalDecisions.Shared.PageMargins
        Crp = New Sk_FrmReport
        With Crp
            If Val(NoofCopies) = 0 Then
                NoofCopies = 1
            End If
            Copies = NoofCopies
            seqstr = ""
            If Val(Copies) > 0 Then
                For gsI = 1 To Val(Copies)
                    If seqstr = "" Then
                        seqstr = "'" & gsI & "'"
                    Else
                        seqstr = seqstr & "," & "'" & gsI & "'"
                    End If
                Next gsI
            Else
                seqstr = "'1'"
            End If

            Cndb.Open(ConnectionString)
            ' The query variables are not in name order. D5 and D6 are placed first in the joined
            ' list below, so bankcopy is recordset 0 and bankcopydetail is recordset 1.
            D5 = "Select * From bankcopy Where sno = (" & Val(P_Invno) & ")"
            D6 = "Select * From bankcopydetail Where sno = (" & Val(P_Invno) & ")"
            D = "Select * From Party"
            D1 = "Select * from PartyDetail"
            D2 = "Select * from sale"
            D3 = "Select * from transferout"
            D4 = "Select * From Company"
            ' This is the last query, so with eight queries in all Pcopymaster becomes recordset
            ' 7.
            D7 = "SELECT * from PCopymaster where val(Pcopyno) in (" & seqstr & ")"

            ' The resulting indexes are: 0 bankcopy, 1 bankcopydetail, 2 Party, 3 PartyDetail, 4
            ' sale, 5 transferout, 6 Company, 7 PCopymaster. The report's tables must follow this
            ' order.
            Sql = D5 & "::" & D6 & "::" & D & "::" & D1 & "::" & D2 & "::" & D3 & "::" & D4 & "::" & D7

            arrsp = Split(Sql, "::")
            ReDim Recordsets(UBound(arrsp))
            For Cnt = LBound(arrsp) To UBound(arrsp)
                Recordsets(Cnt) = New ADODB.Recordset
                Recordsets(Cnt).Open(arrsp(Cnt), Cndb, 3, -1)
            Next Cnt

            'Changes for Settings and Printer setup
            CR = Nothing
            CR = New CrystalDecisions.CrystalReports.Engine.ReportDocument
            Dim ReportName As String
            ReportName = WArea & "\" & P_RptName
            CR.FileName = ReportName
            For Cnt = 0 To CR.Database.Tables.Count - 1
                CR.Database.Tables(Cnt).SetDataSource(Recordsets((Cnt)))
            Next Cnt
            Dim I As Integer
            If CR.Subreports.Count > 0 Then
                For Cnt = 0 To CR.Subreports.Count - 1
                    For I = 0 To CR.Subreports(Cnt).Database.Tables.Count - 1
                        ' As above, subreport tables start again at recordset 0 regardless of
                        ' which subreport they belong to.
                        CR.Subreports(Cnt).Database.Tables(I).SetDataSource(Recordsets(I))
                    Next I
                Next Cnt
            End If
            ''''''Changes for Report Altered in VB
            CR.VerifyDatabase()
            CR.Refresh()
            CR.PrintOptions.PaperSize = PaperSize.PaperA4
            margin = CR.PrintOptions.PageMargins
            margin.rightMargin = margin.leftMargin
            CR.PrintOptions.ApplyPageMargins(margin)

            CR.PrintOptions.PrinterName = PrinterNamejk
            If P_Type = 0 Then
                Crp.Sk_CViewer.ReportSource = CR
                Crp.Sk_CViewer.Zoom(100)
                Crp.ShowDialog()
                Crp.Close()
            Else
                ' The export name uses the LetterToBank prefix, so for example P_Invno 5 gives
                ' LetterToBank-5.
                ExportDocName = "LetterToBank" & "-" & P_Invno
                ExportFilePath = Sk_ExportCrystalReport(CR, P_Type, ExportDocName, 1)
                If LTrim(RTrim(ExportFilePath)) <> "" Then
                    ShellExecute(Crp.Handle.ToInt32, "Open", ExportFilePath, vbNullString, vbNullString, 3)
                End If
            End If
            Cndb.Close()
            CR.Close()
            CR.Dispose()

            ' The temporary report check and copy-back work the same way as in the two functions
            ' above, using this call's P_RptName as the target.
            If Sk_FileExists("Sk_TempReport.rpt") Then
                fs = CreateObject("Scripting.FilesystemObject")
                fso_from = WArea & "\Sk_TempReport.rpt"
                fso_to = WArea & "\" & P_RptName
                fs.CopyFile(fso_from, fso_to)
                fs.DeleteFile(fso_from)
            End If
        End With
        Crp.Close()
    End Function
End Module
