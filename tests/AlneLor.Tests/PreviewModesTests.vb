Imports System.Threading
Imports System.Windows.Forms
Imports CrystalDecisions.CrystalReports.Engine
Imports Mono.Data.Sqlite
Imports AlneLor

''' <summary>Sub Main's preview modes: CUST_PREVIEW (DAYBOOK, REPORT, PASSBOOK, VANLOAD), BARC_PREVIEW, GRID_PREVIEW.</summary>
Public Class PreviewModesTests
    ''' <summary>A new database with <paramref name="rows"/>; the program's connection and work area (WArea) point at its folder.</summary>
    Private Shared Function Prepare(rows As String) As String
        Dim dbFile As String = NewDatabase(rows)
        asModSaleInvoicePrint.ConnectionString = ConnectionFor(dbFile)
        asModSaleInvoicePrint.WArea = Path.GetDirectoryName(dbFile)
        asModSaleInvoicePrint.WAreaAppPath = asModSaleInvoicePrint.WArea
        Directory.CreateDirectory(Path.Combine(asModSaleInvoicePrint.WArea, "Report_Rpt"))
        Return asModSaleInvoicePrint.WArea
    End Function

    ''' <summary>Runs a job on a thread of its own; the first report viewer it opens is read (its listing, its report) and closed.</summary>
    Private Shared Function Viewer(job As Action, Optional ByRef report As ReportDocument = Nothing) As String
        Dim listing As String = Nothing, shown As ReportDocument = Nothing
        Dim t As New Thread(Sub()
                                Dim tm As New System.Windows.Forms.Timer With {.Interval = 200}
                                AddHandler tm.Tick, Sub()
                                                        For Each f In Application.OpenForms.OfType(Of Sk_FrmReport)().ToList()
                                                            listing = f.Sk_CViewer.Controls(0).Text : shown = f.Sk_CViewer.ReportSource : f.Close()
                                                        Next
                                                    End Sub
                                tm.Start()
                                job()
                                tm.Dispose()
                            End Sub) With {.IsBackground = True}
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        Assert.True(t.Join(60000), "the viewer did not close")
        Assert.NotNull(listing)
        report = shown
        Return listing
    End Function

    <Fact>
    Public Sub DayBookBindsEachQueryToItsTableAndTemp1ToTheSubreport()
        Dim dir As String = Prepare("insert into company(name, city) values ('Alpha', 'Pune');" &
            "insert into parameter2(FieldName1) values ('P2'), ('P1');" &
            "insert into temp1(dstring) values ('day-total');")
        File.WriteAllText(Path.Combine(dir, "Report_Rpt", "Day.rpt"), "company" & vbLf & "parameter2" & vbLf & "subreport Totals" & vbLf & "temp1")
        asModSaleInvoicePrint.ReportFromDate = #4/1/2026# : asModSaleInvoicePrint.ReportToDate = #4/30/2026#
        Dim s As String = Viewer(Sub() asModSaleInvoicePrint.RG_DayBookPrint("Day.rpt", "select name, city from company::select FieldName1 from parameter2 order by FieldName1"))
        Assert.Contains("Title: Day Book From : " & #4/1/2026# & " To " & #4/30/2026#, s)
        Assert.Contains("Table company (1 rows)" & vbCrLf & "  1: name = Alpha; city = Pune", s)
        Assert.Contains("Table parameter2 (2 rows)" & vbCrLf & "  1: FieldName1 = P1" & vbCrLf & "  2: FieldName1 = P2", s)
        Assert.Matches("  Table temp1 \(1 rows\)\r\n    1: [^\r]*\bdstring = day-total;", s)
    End Sub

    <Fact>
    Public Sub CustomReportShowsTheCallersQueryUnderItsTitle()
        Dim dir As String = Prepare("insert into company(name, city) values ('Alpha', 'Pune'), ('Beta', 'Goa');")
        File.WriteAllText(Path.Combine(dir, "Report_Rpt", "Companies.rpt"), "company")
        Dim s As String = Viewer(Sub() asModSaleInvoicePrint.RG_ShowCustomPreview("Companies.rpt", "select name from company where city = 'Goa'", "Companies"))
        Assert.Contains("Title: Companies", s)
        Assert.Contains("Table company (1 rows)" & vbCrLf & "  1: name = Beta" & vbCrLf, s)
    End Sub

    <Fact>
    Public Sub PassBookWritesTheLedgerToPrintTxtAndStoresTheStopLine()
        Dim dbFile As String = NewDatabase("insert into distributionparameter(recordname, pagelength, HeaderSize, ProductCode) values ('PARTYPASSBOOK', 60, 2, 0);" &
            "insert into temp3(curbal, AdjBillDate, string5, string1, AdjAmt, AdjBillGross, AdjBalance) values " &
            "(1000, '2026-04-05', 'B/1', 'Sale', 250, 0, 1250), (1000, '2026-04-09', 'R/2', 'Receipt', null, 100, 1150);")
        Dim printTxt As String = Path.Combine(ProgramDir, "print.txt")
        File.Delete(printTxt)
        Dim T As String = "|PMS|"
        RunProgram("CUST_PREVIEW@PASSBOOK@30#0#0@7@2026-04-01@2027-03-31@@" & T & String.Join(T, "x", "x", "x", "x", "x", "x", "x", "x", "admin", ConnectionFor(dbFile), "/tmp", "PRN"))
        Dim s As String = File.ReadAllText(printTxt)
        Assert.Matches("Op\.Balance +1000", s)
        Assert.Matches("B/1 +Sale +250 +0 +1250", s)
        Assert.Matches("R/2 +Receipt +0\.00 +100 +1150", s)
        Using con As New SqliteConnection("Data Source=" & dbFile)
            con.Open()
            Assert.Equal(5L, New SqliteCommand("select Linenumber from passbookLine where pcode = 7", con).ExecuteScalar())
        End Using
    End Sub

    <Fact>
    Public Sub VanLoadBindsTheQueriesToTheReportAndItsSubreport()
        Dim dir As String = Prepare("insert into company(name, city) values ('Alpha', 'Pune'), ('Beta', 'Goa');")
        File.WriteAllText(Path.Combine(dir, "Van.rpt"), "company" & vbLf & "subreport Items" & vbLf & "company")
        asModSaleInvoicePrint.ReportFromDate = #3/1/2026# : asModSaleInvoicePrint.ReportToDate = #3/31/2026#
        Dim s As String = Viewer(Sub() asModSaleInvoicePrint.RG_VanLoad("Van.rpt", "select name from company order by name desc"))
        Assert.Contains("Title: Van Loading Report From " & Format(#3/1/2026#, "dd/MM/yy") & " To " & Format(#3/31/2026#, "dd/MM/yy"), s)
        Assert.Contains("Table company (2 rows)" & vbCrLf & "  1: name = Beta" & vbCrLf & "  2: name = Alpha", s)
        Assert.Contains("  Table company (2 rows)" & vbCrLf & "    1: name = Beta", s)
    End Sub

    <Fact>
    Public Sub BarCodeLabelsGetTemp333AndCompanyAndTheLabelHeight()
        Dim dir As String = Prepare("insert into temp333(sno) values (11), (12);" &
            "insert into company(name) values ('Alpha');" &
            "insert into parameter2(FieldName1, FieldValue1) values ('barcodelevelheight', '120');")
        File.WriteAllText(Path.Combine(dir, "Labels.rpt"), "temp333" & vbLf & "company")
        Dim report As ReportDocument = Nothing
        Dim s As String = Viewer(Sub() asModSaleInvoicePrint.RG_BarCodeprint("Labels.rpt", ""), report)
        Assert.Contains("Table temp333 (2 rows)" & vbCrLf & "  1: sno = 11" & vbCrLf & "  2: sno = 12", s)
        Assert.Matches("Table company \(1 rows\)\r\n  1: [^\r]*\bname = Alpha;", s)
        Assert.Equal(120, report.ReportDefinition.Sections(3).ReportObjects("SUPRESS").Height)
    End Sub

    <Fact>
    Public Sub GridPreviewBindsGridDataAndCompanyToTheirTables()
        Dim dir As String = Prepare("insert into GridData(sno, GridData) values ('1', 'first'), ('2', 'second');" &
            "insert into company(name) values ('Alpha');")
        File.WriteAllText(Path.Combine(dir, "Grid.rpt"), "GridData" & vbLf & "Company")
        Dim s As String = Viewer(Sub() asModSaleInvoicePrint.RG_GridPreview("Grid.rpt", "Title"))
        Assert.Matches("Table GridData \(2 rows\)\r\n  1: [^\r]*\bGridData = first;[^\r]*\r\n  2: [^\r]*\bGridData = second;", s)
        Assert.Matches("Table Company \(1 rows\)\r\n  1: [^\r]*\bname = Alpha;", s)
    End Sub
End Class
