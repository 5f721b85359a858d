Imports System.Diagnostics
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Windows.Forms
Imports AlneLor

''' <summary>Windows printing (WindowsPrintingCustom) of the credit note, purchase, money receipt and journal: from the start's command line and from the menu window.</summary>
Public Class WindowsPrintTests
    ''' <summary>Customer 101, supplier 102, cash 301, GST12 = CGST 6% (account 201) + SGST 6% (202), products 11 and 12; credit note 3 (2 x 100 of 11, 1 x 100 of 12, with their size rows),
    ''' purchase 1 (3 x 80 of 11, 4+1 x 80 of 12), money receipt 1 and journal 1 (a Cr and a Dr line each); each format prints a placeholder report of its tables in ProgramDir.
    ''' In the test process WArea is the folder of the runner (My.Application's), so <paramref name="inProcess"/> names the reports relative to it.</summary>
    Private Shared Function Database(Optional inProcess As Boolean = False) As String
        Dim formats = {({"G_CREDIT_WIN_V7", "3102", "WpCredit.rpt", "Credit,creditdetail,Party,Product,Stock,Company,Pcopymaster,Sizedata,Doctor"}),
                       ({"G_PUR1_WIN_V7", "2102", "WpPurchase.rpt", "Purchase,Purchasedetail,Party,Product,Stock,Company,Pcopymaster,Sizedata,Unit,Purreturndetail"}),
                       ({"G_MONEY2_WIN_V7", "1502", "WpMoney.rpt", "Money,Moneydetail,District,Party,Company,Pcopymaster"}),
                       ({"G_JOURNAL1_WIN_V7", "5202", "WpJournal.rpt", "Journal,Journaldetail,District,Party,Company,Pcopymaster"})}
        Return FormatsDatabase(formats, inProcess,
            "insert into party(pcode, pname) values (101, 'Ravi Medicals'), (102, 'Cipla Distributors'), (201, 'CGST Output 6'), (202, 'SGST Output 6'), (301, 'Cash');" &
            "insert into taxplan(taxname, account, taxplanaccount, percent, orderby, TaxOnRate, TaxOnFree, afterbefore, CalculateOn, LessPerOnAmt, taxsur, TaxInQty, schemewisetaxplan, printname) values ('GST12', 201, 201, 6, 1, 1, '0', 0, '2', 0, 0, 0, 0, 'CGST 6%'), ('GST12', 202, 201, 6, 2, 1, '0', 0, '2', 0, 0, 0, 0, 'SGST 6%');" &
            "insert into product(pno1, pname) values (11, 'Paracip 500'), (12, 'Azee 250'); insert into comp(compno, compname) values (1, 'Paracetamol IP'); insert into prodcompdetail(pno, compno) values ('11', 1); insert into company(name) values ('Alne Pharma');" &
            "insert into Credit(creditno, pcode, Creditdate, Gross) values ('3', 101, '2026-04-10', 336);" &
            "insert into creditdetail(creditno, AutoInc, pno1, batchno, quantity, quantityfree, rate, rate1, rate2, mrp, amount, taxtype, status, scheme, discount, discountper, orgrate) values " &
            "('3', 1, 11, 'B11', 2, 0, 100, 100, 0, 150, 200, 'GST12', 'R', '', 0, 0, 0), ('3', 2, 12, 'B12', 1, 0, 100, 100, 0, 140, 100, 'GST12', 'R', '', 0, 0, 0);" &
            "insert into Sizedata(recordof, Rno, pno1, batchno, Autono, RecPos) values ('Credit', '3', 11, 'B11', 1, 0), ('Credit', '3', 12, 'B12', 2, 0);" &
            "insert into Purchase(sno, invno, pcode, Invdate, Gross) values ('1', 'CD-77', 102, '2026-04-02', 560);" &
            "insert into purchasedetail(sno, AutoInc, pno1, batchno, qtybilled, qtyfree, purchaserate, mrp, total, taxper, discountamount, discountper, orgmrp, orgrate) values " &
            "('1', 1, 11, 'B11', 3, 0, 80, 150, 240, 'GST12', 0, 0, 0, 0), ('1', 2, 12, 'B12', 4, 1, 80, 140, 320, 'GST12', 0, 0, 0, 0);" &
            "insert into money(mno, mdate, narration) values ('1', '2026-04-05', 'Cash received');" &
            "insert into moneydetail(mno, mdate, acctype, pcode, cramount, dramount) values ('1', '2026-04-05', 'Cr', 101, 500, 0), ('1', '2026-04-05', 'Dr', 301, 0, 500);" &
            "insert into journal(mno, mdate, narration) values ('1', '2026-04-06', 'Rate difference');" &
            "insert into Journaldetail(mno, mdate, acctype, pcode, cramount, dramount) values ('1', '2026-04-06', 'Cr', 101, 75, 0), ('1', '2026-04-06', 'Dr', 102, 0, 75);")
    End Function

    ''' <summary>The start's command line printing record(s) <paramref name="recno"/> of format <paramref name="format"/> to <paramref name="device"/>; what the program wrote to its output.</summary>
    Friend Shared Function Print(dbFile As String, format As String, recno As String, device As String, Optional copies As String = "1") As String
        Return RunProgram(String.Join("|PMS|", format, format, recno, "0", "0", copies, device, "", "x", "admin", ConnectionFor(dbFile), "/tmp", "PRN"))
    End Function

    ''' <summary>Clicks the menu window's item (its line names D:\…\pms12.accdb, found through PMS_DATA_DIR); the listing of the viewer it opens, which is closed. No other window may open,
    ''' unless <paramref name="others"/> is given to take the titles of the other windows, which are closed too.</summary>
    Friend Shared Function Menu(dbFile As String, item As Func(Of MDIParent1, ToolStripMenuItem), Optional others As List(Of String) = Nothing) As String
        Dim listing As String = Nothing, noOthers As Boolean = others Is Nothing
        If noOthers Then others = New List(Of String)
        Environment.SetEnvironmentVariable("PMS_DATA_DIR", Path.GetDirectoryName(dbFile))
        Dim t As New Thread(Sub()
                                Dim tm As New System.Windows.Forms.Timer With {.Interval = 200}
                                AddHandler tm.Tick, Sub()
                                                        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                                            If TypeOf f Is Sk_FrmReport Then listing = CType(f, Sk_FrmReport).Sk_CViewer.Controls(0).Text Else If Not TypeOf f Is MDIParent1 Then others.Add(f.Text)
                                                            If Not TypeOf f Is MDIParent1 Then f.Close()
                                                        Next
                                                    End Sub
                                tm.Start()
                                Using m As New MDIParent1
                                    item(m).PerformClick()
                                End Using
                                tm.Dispose()
                            End Sub) With {.IsBackground = True}
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        Try
            Assert.True(t.Join(60000), "the viewer did not close")
        Finally
            Environment.SetEnvironmentVariable("PMS_DATA_DIR", Nothing)
        End Try
        If Not noOthers Then Return listing
        Assert.Empty(others)
        Assert.NotNull(listing)
        Return listing
    End Function

    ''' <summary>The rows of table <paramref name="table"/> in a listing, each as "column = value" texts.</summary>
    Friend Shared Function Rows(listing As String, table As String) As List(Of String())
        Dim m As Match = Regex.Match(listing, "^Table " & table & " \(\d+ rows\)\r?\n((?:  \d+: .*\r?\n?)*)", RegexOptions.Multiline)
        Assert.True(m.Success, "no table " & table)
        Return m.Groups(1).Value.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(l) l.Substring(l.IndexOf(": ") + 2).Split({"; "}, StringSplitOptions.None)).ToList()
    End Function

    <Fact>
    Public Sub CreditNoteFromTheCommandLineIsAPdfOfItsTaxLinesAndSizes()
        Dim dbFile As String = Database()
        Dim pdf As String = Path.Combine(ProgramDir, "CDT-'3'.pdf")
        File.Delete(pdf)
        Print(dbFile, "G_CREDIT_WIN_V7", "3", "PDF")
        Dim text As String
        Using p As Process = Process.Start(New ProcessStartInfo("pdftotext", """" & pdf & """ -") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            text = Regex.Replace(p.StandardOutput.ReadToEnd(), "\s", "")
        End Using
        ' The note with its tax accounts' totals: 6% + 6% on 2 x 100 and 1 x 100; each line once, with the plan's first part.
        Assert.Matches("TableCredit\(1rows\)1:.*creditno=3;.*Accname=CGSTOutput6SGSTOutput6;AccOnAmt=300300;AccTax=1818;TotalOnTaxAmt=600;TotalTaxAmt=36;", text)
        Assert.Matches("Tablecreditdetail\(2rows\)1:.*?AutoInc=1;.*?pno1=11;.*?Taxpercent=6;TaxPrintname=CGST6%;.*?string1=200\|PMS\|12\|PMS\|6;.*?2:.*?AutoInc=2;.*?pno1=12;.*?string1=100\|PMS\|6\|PMS\|6;", text)
        ' Each size row is paired with its detail line.
        Assert.Matches("TableSizedata\(2rows\)1:.*?Autono=1;.*?RecPos=1;.*?2:.*?Autono=2;.*?RecPos=2;", text)
        Assert.Contains("compdetail=ParacetamolIP", text)
    End Sub

    <Fact>
    Public Sub EachCopyOfACreditNoteToThePrinterHoldsTheNote()
        Dim out As String = Print(Database(), "G_CREDIT_WIN_V7", "3", "PRINTER", "2")
        Assert.Equal(2, Regex.Matches(out, "=== report to printer PRN ===").Count)
        Assert.Equal(2, Regex.Matches(out, "Table Credit \(1 rows\)\r?\n  1: .*creditno = 3;").Count)
        Assert.Equal(2, Regex.Matches(out, "Table creditdetail \(2 rows\)").Count)
    End Sub

    <Fact>
    Public Sub PurchaseEntryMenuItemPreviewsThePurchaseWithItsTaxes()
        Dim s As String = Menu(Database(True), Function(m) m.PurchaseEntryToolStripMenuItem)
        Dim purchase As String() = Rows(s, "Purchase").Single()
        ' 6% + 6% on 3 x 80 and 4 x 80; the free unit is not taxed.
        Assert.Contains("invno = CD-77", purchase)
        Assert.Contains("AccOnAmt = 560.00" & vbCr & "560.00", purchase) : Assert.Contains("AccTax = 33.60" & vbCr & "33.60", purchase) : Assert.Contains("TotalTaxAmt = 67.2", purchase)
        Assert.Equal({"pno1 = 11", "pno1 = 12"}, Rows(s, "Purchasedetail").Select(Function(r) r.Single(Function(c) c.StartsWith("pno1 = "))))
        Assert.Contains("compdetail = Paracetamol IP", Rows(s, "Product").First())
    End Sub

    ''' <summary>A format whose report file is missing: the item says so, and the menu window stays open for another.</summary>
    <Fact>
    Public Sub MenuItemOfAFormatWithoutItsReportFileSaysSo()
        Dim others As New List(Of String)
        Assert.Null(Menu(NewDatabase("insert into distributionparameter(recordname, remarksstyle, headline10) values ('G_PUR1_WIN_V7', 2102, 'Missing.rpt');"), Function(m) m.PurchaseEntryToolStripMenuItem, others))
        Assert.Equal({"Report Format"}, others)
    End Sub

    <Fact>
    Public Sub MoneyRecieptMenuItemPreviewsTheReceiptAndItsLines()
        Dim s As String = Menu(Database(True), Function(m) m.MoneyRecieptToolStripMenuItem)
        Dim money As String() = Rows(s, "Money").Single()
        Assert.Contains("mno = 1", money) : Assert.Contains("narration = Cash received", money) : Assert.Contains("CurBal = 0.00 Dr.", money)
        Assert.Equal({"acctype = Cr/pcode = 101", "acctype = Dr/pcode = 301"}, Rows(s, "Moneydetail").Select(Function(r) String.Join("/", r.Where(Function(c) c.StartsWith("acctype = ") OrElse c.StartsWith("pcode = ")))))
    End Sub

    <Fact>
    Public Sub JournalTextExportIsNamedAfterTheJournalAndHasBothPartiesBalances()
        Dim export As String = Path.Combine(ProgramDir, "JRN-1.txt")
        File.Delete(export)
        Print(Database(), "G_JOURNAL1_WIN_V7", "1", "TXT")
        Dim s As String = File.ReadAllText(export)
        Dim journal As String() = Rows(s, "Journal").Single()
        Assert.Contains("narration = Rate difference", journal) : Assert.Contains("CurBal = 0.00 Dr.", journal) : Assert.Contains("DrCurBal = 0.00 Dr.", journal)
        Assert.Equal(2, Rows(s, "Journaldetail").Count)
    End Sub
End Class
