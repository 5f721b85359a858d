Imports System.Threading
Imports System.Windows.Forms
Imports CrystalDecisions.CrystalReports.Engine
Imports Mono.Data.Sqlite
Imports AlneLor

''' <summary>Sub Main's preview modes: CUST_PREVIEW (DAYBOOK, REPORT, PASSBOOK, VANLOAD, VANLOADQ), BARC_PREVIEW, GRID_PREVIEW.</summary>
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

    ''' <summary>Sales S-1, S-2 (April) and S-3 (May), receipt 1 (April), a day total in temp1; quotations Q-1, Q-2 (April) and Q-3 (May) of products 11 and 12;
    ''' two labels in temp333 with their barcode images (a column of the caller's temp333, which the program reads with SELECT *).</summary>
    Private Const Rows As String =
        "insert into sale(invno, Invdate, amount) values ('S-1', '2026-04-05', 1250), ('S-2', '2026-04-09', 480), ('S-3', '2026-05-02', 99);" &
        "insert into money(mno, mdate, narration) values ('1', '2026-04-07', 'Cash received'); insert into temp1(dstring, dstring1) values ('Sale', '1730');" &
        "insert into product(pno1, pname) values (11, 'Paracip 500'), (12, 'Azee 250');" &
        "insert into Quotation(invno, Invdate) values ('Q-1', '2026-04-05'), ('Q-2', '2026-04-06'), ('Q-3', '2026-05-03');" &
        "insert into Quotationdetail(invno, pno1, quantity) values ('Q-1', 11, 5), ('Q-1', 12, 3), ('Q-2', 11, 2), ('Q-3', 12, 9);" &
        "alter table temp333 add column barcode BLOB; insert into temp333(sno, barcode) values (1, X'89504E4701'), (2, X'89504E4702');"

    ''' <summary>Runs a preview line (its "@" fields) through Main_menu, Sub Main's twin that takes the line as a string, on a new database of <see cref="Rows"/>;
    ''' the listing of the viewer it opens. <paramref name="reportFiles"/>: name, tables (comma-separated) of each placeholder report in the program's folder (WArea).</summary>
    Private Shared Function Dispatch(fields As String, ParamArray reportFiles As String()) As String
        Dim wArea As String = AlneLor.My.MyProject.Application.Info.DirectoryPath
        For i = 0 To reportFiles.Length - 1 Step 2
            Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(wArea, reportFiles(i))))
            File.WriteAllText(Path.Combine(wArea, reportFiles(i)), reportFiles(i + 1).Replace(",", vbLf))
        Next
        Dim sep As String = "|PMS|"
        Dim line As String = fields & "@" & sep & String.Join(sep, "", "", "", "", "", "", "", "x", "admin", ConnectionFor(NewDatabase(Rows)), "/tmp", "PRN")
        Return Viewer(Sub() asModSaleInvoicePrint.Main_menu(line))
    End Function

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
        Dim sep As String = "|PMS|"
        RunProgram("CUST_PREVIEW@PASSBOOK@30#0#0@7@2026-04-01@2027-03-31@@" & sep & String.Join(sep, "x", "x", "x", "x", "x", "x", "x", "x", "admin", ConnectionFor(dbFile), "/tmp", "PRN"))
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

    <Fact>
    Public Sub DayBookLineShowsTheEntriesOfItsDateRangeUnderItsTitle()
        Dim s As String = Dispatch("CUST_PREVIEW@DAYBOOK@select invno, amount from sale where Invdate between #4/1/2026# and #4/30/2026# order by invno::" &
            "select mno, narration from money where mdate between #4/1/2026# and #4/30/2026#@PmDay.rpt@2026-04-01@2026-04-30@", Path.Combine("Report_Rpt", "PmDay.rpt"), "sale,money,subreport Totals,temp1")
        Assert.Contains("Title: Day Book From : " & #4/1/2026# & " To " & #4/30/2026#, s)
        Assert.Contains("Table sale (2 rows)" & vbCrLf & "  1: invno = S-1; amount = 1250" & vbCrLf & "  2: invno = S-2; amount = 480" & vbCrLf &
            "Table money (1 rows)" & vbCrLf & "  1: mno = 1; narration = Cash received", s)
        Assert.Matches("  Table temp1 \(1 rows\)\r\n    1: [^\r]*\bdstring = Sale; dstring1 = 1730;", s)
    End Sub

    <Fact>
    Public Sub VanLoadByQuotationLineGivesTheQuotationsProductsToTheReportAndItsSubreport()
        Dim s As String = Dispatch("CUST_PREVIEW@VANLOADQ@select p.pname, sum(d.quantity) as qty from Quotationdetail d, Quotation q, product p where d.invno=q.invno and d.pno1=p.pno1 " &
            "and q.Invdate between #4/1/2026# and #4/30/2026# group by p.pname order by p.pname@PmVanQ.rpt@2026-04-01@2026-04-30@", "PmVanQ.rpt", "Quotationdetail,subreport Items,Quotationdetail")
        Assert.Contains("Title: Van Loading Report From " & Format(#4/1/2026#, "dd/MM/yy") & " To " & Format(#4/30/2026#, "dd/MM/yy"), s)
        Assert.Contains("Table Quotationdetail (2 rows)" & vbCrLf & "  1: pname = Azee 250; qty = 3" & vbCrLf & "  2: pname = Paracip 500; qty = 7", s)
        Assert.Contains("  Table Quotationdetail (2 rows)" & vbCrLf & "    1: pname = Azee 250; qty = 3" & vbCrLf & "    2: pname = Paracip 500; qty = 7", s)
    End Sub

    <Fact>
    Public Sub BarCodeLineGivesOneLabelRowPerTemp333RowWithItsImage()
        Dim s As String = Dispatch("BARC_PREVIEW@PmLabels.rpt@", "PmLabels.rpt", "temp333")
        Assert.Contains("Report PmLabels.rpt" & vbCrLf & "Table temp333 (2 rows)" & vbCrLf & "  1: sno = 1; barcode = " & Convert.ToBase64String({&H89, &H50, &H4E, &H47, 1}) & vbCrLf &
            "  2: sno = 2; barcode = " & Convert.ToBase64String({&H89, &H50, &H4E, &H47, 2}), s)
    End Sub
End Class
