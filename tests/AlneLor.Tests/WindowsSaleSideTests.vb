Imports System.Diagnostics
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports AlneLor

''' <summary>Windows printing (WindowsPrintingCustom) of the pack, sale order, sample, quotation, hold, release, transfer out and replacements in and out: from the start's command line and from the menu window.</summary>
Public Class WindowsSaleSideTests
    ''' <summary>Customer 101 (MSR One, Pune), salesman 102, tax account 201 of GST12 (12%) posting to 301, GST5 (CGST 2.5% to 203 + SGST 2.5% to 204), products 11 and 12; two documents of each kind (quotations A1 and A2, the rest 1 and 2, the sale orders for 102; pack and transfer 3 on GST5, sale order 3 with a first line on NIL, a tax name with no plan),
    ''' each with its item lines (sizes of pack 2 and transfer 1: 2 of size 1 with an empty QFR, 1 free of size 2); each format prints a placeholder report of its tables in ProgramDir (named relative to the runner's folder when <paramref name="inProcess"/>).</summary>
    Private Shared Function Database(Optional inProcess As Boolean = False) As String
        ' Each entry gives a format name, its number, the report file and the tables that the
        ' report prints. The tests below pick those tables out of the output by the names listed
        ' here.
        Dim formats = {({"G_PACK_FGWOL_WN_V7", "1202", "WsPack.rpt", "pack,packdetail,Party,Product,Stock,Company,Pcopymaster,Sizedata,Unit,Packreturndetail,Doctor"}),
                       ({"G_SALEORDER_WIN_V7", "1302", "WsOrder.rpt", "orderin,orderindetail,Party,Product,Stock,Company,Pcopymaster"}),
                       ({"G_SAMPLE_WIN_V7", "1402", "WsSample.rpt", "Sample,sampledetail,Party,Product,Stock,Company,Pcopymaster,Msr,District"}),
                       ({"G_quotation1_WIN_V7", "31002", "WsQuot.rpt", "Quotation,Quotationdetail,Party,Product,Stock,Company,Pcopymaster,Doctor"}),
                       ({"G_HOLD_WIN_V7", "31102", "WsHold.rpt", "hold,holddetail,Party,Product,Stock,Company,Pcopymaster"}),
                       ({"G_release_WIN_V7", "31202", "WsRelease.rpt", "release,releasedetail,Party,Product,Stock,Company,Pcopymaster"}),
                       ({"G_TOUT_FGWOL_WN_V7", "3302", "WsTout.rpt", "Transferout,transferoutdetail,Party,Product,Stock,Company,Pcopymaster,Sizedata,Unit,Toutreturndetail,Doctor"}),
                       ({"G_Replacein_WIN_V7", "3402", "WsRin.rpt", "replacein,replaceindetail,Party,Product,Stock,Company,Pcopymaster"}),
                       ({"G_ReplaceOut_WIN_V7", "3502", "WsRout.rpt", "replaceout,replaceoutdetail,Party,Product,Stock,Company,Pcopymaster"})}
        ' An item line: document, position, product, batch, quantity, free, rate 100, mrp, amount, GST12 (GST5 for document 3).
        Dim lines = Function(cols As String, rows As String()) " (" & cols & ", rate, taxper) values " & String.Join(",", rows.Select(Function(r) "(" & r & ", 100, " & If(r.StartsWith("'3'"), "'GST5'", "'GST12'") & ")")) & ";"
        ' The lines helper adds rate 100 and a tax name to each row. Rows beginning with '3' get
        ' GST5, which is why pack 3 and transfer 3 fall under the two-part plan. Sale order 3 is
        ' inserted by hand so that it keeps NIL and GST12 instead of GST5. The replacein lines use
        ' the rate1 and taxtype columns, so they are also written out in full. Totals follow from
        ' the amounts; for example, pack 1 has 200 + 100 = 300 taxed at 12%, which gives 36.
        Return FormatsDatabase(formats, inProcess,
            "insert into party(pcode, pname, msrno, partydistrict) values (101, 'Ravi Medicals', 1, 1), (102, 'Cipla Distributors', 0, 0), (201, 'GST Output 12', 0, 0), (301, 'Sales GST 12', 0, 0), (203, 'CGST Out', 0, 0), (204, 'SGST Out', 0, 0);" &
            "insert into msr(msrno, msrname, asmno) values (1, 'MSR One', 1); insert into district(districtno, districtname, areano) values (1, 'Pune', 1);" &
            "insert into taxplan(taxname, account, taxplanaccount, percent, orderby, TaxOnRate, TaxOnFree, afterbefore, CalculateOn, LessPerOnAmt, taxsur, TaxInQty, schemewisetaxplan, printname) values ('GST12', 201, 301, 12, 1, 1, '0', 0, '2', 0, 0, 0, 0, 'GST 12%')," &
            "('GST5', 203, 301, 2.5, 1, 1, '0', 0, '2', 0, 0, 0, 0, 'CGST 2.5%'), ('GST5', 204, 301, 2.5, 2, 1, '0', 0, '2', 0, 0, 0, 0, 'SGST 2.5%');" &
            "insert into product(pno1, pname) values (11, 'Paracip 500'), (12, 'Azee 250'); insert into comp(compno, compname) values (1, 'Paracetamol IP'); insert into prodcompdetail(pno, compno) values ('11', 1); insert into Stock(pno1, batchno, mrp) values (11, 'B11', 150), (12, 'B12', 140);" &
            "insert into company(name) values ('Alne Pharma'); insert into Pcopymaster(Pcopyno) values ('1'), ('2');" &
            "insert into pack(invno, pcode, Invdate, Gross, printcopy) values ('1', 101, '2026-04-10', 336, 0), ('2', 101, '2026-04-11', 224, 0), ('3', 101, '2026-04-12', 210, 0);" &
            "insert into packdetail" & lines("invno, RecPos, productPos, pno1, batchno, quantity, freequantity, mrp, amount", {"'1', 1, 1, 11, 'B11', 2, 0, 150, 200", "'1', 2, 2, 12, 'B12', 1, 1, 140, 100", "'2', 1, 1, 11, 'B11', 1, 0, 150, 100", "'2', 2, 2, 12, 'B12', 1, 0, 140, 100", "'3', 1, 1, 11, 'B11', 1, 0, 150, 100", "'3', 2, 2, 12, 'B12', 1, 0, 140, 100"}) &
            "insert into orderin(sno, invno, pcode, date, salespersonno, printcopy) values ('1', 'SO-1', 102, '2026-04-12', 102, 0), ('2', 'SO-2', 102, '2026-04-13', 102, 0);" &
            "insert into Orderindetail" & lines("sno, AutoInc, pno1, batchno, quantity, free, mrp, amount", {"'1', 1, 11, 'B11', 3, 0, 150, 300", "'1', 2, 12, 'B12', 2, 0, 140, 200", "'2', 1, 11, 'B11', 5, 0, 150, 500", "'2', 2, 12, 'B12', 1, 0, 140, 100"}) &
            "insert into orderin(sno, invno, pcode, date, salespersonno, printcopy) values ('3', 'SO-3', 102, '2026-04-14', 102, 0);" &
            "insert into Orderindetail(sno, AutoInc, pno1, batchno, quantity, free, mrp, amount, rate, taxper) values ('3', 1, 12, 'B12', 1, 0, 140, 100, 100, 'NIL'), ('3', 2, 11, 'B11', 2, 0, 150, 200, 100, 'GST12');" &
            "insert into Sample(invno, pcode, Invdate, headqtr, printcopy) values ('1', 101, '2026-04-14', '1', 0), ('2', 101, '2026-04-15', '1', 0);" &
            "insert into sampledetail" & lines("invno, RecPos, pno1, batchno, quantity, freequantity, mrp, amount", {"'1', 1, 11, 'B11', 4, 0, 150, 400", "'1', 2, 12, 'B12', 2, 0, 140, 200", "'2', 1, 11, 'B11', 6, 0, 150, 600", "'2', 2, 12, 'B12', 3, 0, 140, 300"}) &
            "insert into Quotation(invno, pcode, Invdate, Gross) values ('A1', 101, '2026-04-16', 784), ('A2', 101, '2026-04-17', 112);" &
            "insert into Quotationdetail" & lines("invno, AutoInc, pno1, batchno, quantity, freequantity, mrp, amount", {"'A1', 1, 11, 'B11', 5, 0, 150, 500", "'A1', 2, 12, 'B12', 2, 0, 140, 200", "'A2', 1, 11, 'B11', 1, 0, 150, 100"}) &
            "insert into hold(invno, pcode, Invdate, Gross) values ('1', 101, '2026-04-18', 700), ('2', 101, '2026-04-19', 300);" &
            "insert into holddetail" & lines("invno, productPos, pno1, batchno, quantity, freequantity, mrp, amount", {"'1', 1, 11, 'B11', 4, 0, 150, 400", "'1', 2, 12, 'B12', 3, 0, 140, 300", "'2', 1, 11, 'B11', 3, 0, 150, 300"}) &
            "insert into release(invno, pcode, Invdate, Gross) values ('1', 101, '2026-04-20', 500), ('2', 101, '2026-04-21', 200);" &
            "insert into releasedetail" & lines("invno, productPos, pno1, batchno, quantity, freequantity, mrp, amount", {"'1', 1, 11, 'B11', 2, 0, 150, 200", "'1', 2, 12, 'B12', 3, 0, 140, 300", "'2', 1, 12, 'B12', 2, 0, 140, 200"}) &
            "insert into Transferout(invno, pcode, Invdate, Gross, printcopy, type, salespersonno) values ('1', 101, '2026-04-22', 448, 0, 'TOUT', 102), ('2', 101, '2026-04-23', 112, 0, 'TOUT', 102), ('3', 101, '2026-04-24', 210, 0, 'TOUT', 102);" &
            "insert into transferoutdetail" & lines("invno, RecPos, productPos, pno1, batchno, quantity, freequantity, mrp, amount", {"'1', 1, 1, 11, 'B11', 2, 0, 150, 200", "'1', 2, 2, 12, 'B12', 2, 0, 140, 200", "'2', 1, 1, 12, 'B12', 1, 0, 140, 100", "'3', 1, 1, 11, 'B11', 1, 0, 150, 100", "'3', 2, 2, 12, 'B12', 1, 0, 140, 100"}) &
            "insert into OutDetailVariety(invno, pno1, batchno, productPos, EntType, QFR, [1], [2]) values ('2', 11, 'B11', 1, 1201, '', 2, 0), ('2', 12, 'B12', 2, 1201, 'F', 0, 1), ('1', 11, 'B11', 1, 3301, '', 2, 0);" &
            "insert into replacein(creditno, pcode, Creditdate, Gross) values ('1', 101, '2026-04-24', 336), ('2', 101, '2026-04-25', 112);" &
            "insert into replaceindetail(rate1, taxtype, creditno, AutoInc, pno1, batchno, quantity, quantityfree, mrp, amount) values (100, 'GST12', 1, 1, 11, 'B11', 2, 0, 150, 200), (100, 'GST12', 1, 2, 12, 'B12', 1, 0, 140, 100), (100, 'GST12', 2, 1, 12, 'B12', 1, 0, 140, 100);" &
            "insert into replaceout(invno, pcode, Invdate, Gross) values (1, 101, '2026-04-26', 560), (2, 101, '2026-04-27', 224);" &
            "insert into replaceoutdetail" & lines("invno, AutoInc, pno1, batchno, quantity, freequantity, mrp, amount", {"1, 1, 11, 'B11', 3, 0, 150, 300", "1, 2, 12, 'B12', 2, 0, 140, 200", "2, 1, 11, 'B11', 2, 0, 150, 200"}))
    End Function


    ''' <summary>The value of column <paramref name="column"/> in a row.</summary>
    Private Shared Function Cell(row As String(), column As String) As String
        ' Each row is a list of "column = value" strings, so the value starts after the column
        ' name and the three characters " = ". For example, column "invno" in "invno = 1" gives
        ' Substring(8), which is "1". Single throws when the column is missing from the row or
        ' appears twice.
        Return row.Single(Function(c) c.StartsWith(column & " = ")).Substring(column.Length + 3)
    End Function

    ''' <summary>The value of column <paramref name="column"/> in each row.</summary>
    Private Shared Function Col(rows As List(Of String()), column As String) As String()
        ' The values keep the row order of the listing, so the assertions below also check the
        ' order in which documents and lines are printed.
        Return rows.Select(Function(r) Cell(r, column)).ToArray()
    End Function

    ''' <summary>The viewer's listing of a line (field 2: <paramref name="recno"/>) passed to Main_menu as a menu item would.</summary>
    Private Shared Function MenuLine(format As String, recno As String) As String
        ' The record list is the third of thirteen |PMS|-separated fields, after the format name
        ' given twice. The "PREVIEW" field and the printer name "PRN" come later in the same line.
        Dim line As String = String.Join("|PMS|", format, format, recno, "0", "0", "1", "PREVIEW", "", "PMS1", "Programmer", ConnectionFor("D:\Work\pms12.accdb"), "", "PRN")
        ' The menu window handed in is ignored: a new item is built whose click passes the
        ' assembled line to Main_menu. Main_menu then reads the line exactly as it comes from
        ' outside.
        Return WindowsPrintTests.Menu(Database(True), Function(m) New ToolStripMenuItem("", Nothing, Sub() asModSaleInvoicePrint.Main_menu(line)))
    End Function

    ''' <summary>
    ''' Exports packs 1 and 2 to text and checks their header totals, names, item lines and product
    ''' composition.
    ''' </summary>
    <Fact>
    Public Sub PackTextExportHasBothPacksWithTheirTaxTotalsAndItemLines()
        ' The quoted numbers in the file name match the list "1,2".
        Dim s As String = TextExport(Database(), "G_PACK_FGWOL_WN_V7", "1,2", "PACK-'1','2'.txt")
        Dim pack = WindowsPrintTests.Rows(s, "pack")
        ' 12% on 2 x 100 and 1 x 100 (the free unit untaxed); on 1 x 100 and 1 x 100.
        Assert.Equal({"1", "2"}, Col(pack, "invno"))
        Assert.Equal({"300.00", "200.00"}, Col(pack, "AccOnAmt")) : Assert.Equal({"36.00", "24.00"}, Col(pack, "AccTax"))
        ' Accname is the name of the tax plan's account, 201. The district name comes from party
        ' 101's district, 1.
        Assert.Equal({"GST Output 12", "GST Output 12"}, Col(pack, "Accname")) : Assert.Equal({"Pune", "Pune"}, Col(pack, "districtname"))
        Dim items = WindowsPrintTests.Rows(s, "packdetail")
        ' Item lines come pack by pack and, within a pack, by position, written as
        ' document/product/quantity.
        Assert.Equal({"1/11/2", "1/12/1", "2/11/1", "2/12/1"}, items.Select(Function(r) Cell(r, "invno") & "/" & Cell(r, "pno1") & "/" & Cell(r, "quantity")))
        ' string1 joins a line's amount, tax and percent with |PMS|; for example, 200 at 12% gives
        ' 200|PMS|24|PMS|12.
        Assert.Equal({"200|PMS|24|PMS|12", "100|PMS|12|PMS|12", "100|PMS|12|PMS|12", "100|PMS|12|PMS|12"}, Col(items, "string1"))
        ' Only product 11 has a composition row, so this value can only come from it.
        Assert.Contains("Paracetamol IP", Values(s, "Product", "compdetail"))
    End Sub

    ''' <summary>
    ''' Prints two copies of packs 1 and 2 to the printer and checks how the reports are split up.
    ''' </summary>
    <Fact>
    Public Sub TwoCopiesOfTwoPacksToThePrinterArePrintedPackByPackEachWithItsLines()
        Dim out As String = WindowsPrintTests.Print(Database(), "G_PACK_FGWOL_WN_V7", "1,2", "PRINTER", "2")
        ' Each printed report starts with this marker, so Skip(1) drops whatever comes before the
        ' first one.
        Dim reports = Regex.Split(out, "=== report to printer PRN ===").Skip(1).ToList()
        ' Two packs at two copies each make four reports.
        Assert.Equal(4, reports.Count)
        ' The order 1, 1, 2, 2 shows that both copies of a pack are printed before the next pack.
        Assert.Equal({"1", "1", "2", "2"}, reports.Select(Function(r) Col(WindowsPrintTests.Rows(r, "pack"), "invno").Single()))
        ' Each report carries only its own pack's two lines, not the lines of both packs.
        Assert.All(reports, Sub(r) Assert.Equal(2, WindowsPrintTests.Rows(r, "packdetail").Count))
    End Sub

    <Fact>
    Public Sub PackAndTransferOutCountASizeRowWithAnEmptyQfrAsQuantity()
        ' Pack 2's first line has a size row with an empty QFR and 2 in column [1]. That 2 must
        ' land in UV1 as quantity, with nothing in the free column FUV1.
        Dim pack As String() = WindowsPrintTests.Rows(TextExport(Database(), "G_PACK_FGWOL_WN_V7", "2", "PACK-'2'.txt"), "packdetail")(0)
        Assert.Equal("2/0", Cell(pack, "UV1") & "/" & Cell(pack, "FUV1"))
        ' Transfer 1's first line has the same kind of size row, under its own entry type, and
        ' must give the same split.
        Dim tout As String() = WindowsPrintTests.Rows(TextExport(Database(), "G_TOUT_FGWOL_WN_V7", "1", "TOUT-'1'.txt"), "transferoutdetail")(0)
        Assert.Equal("2/0", Cell(tout, "UV1") & "/" & Cell(tout, "FUV1"))
    End Sub

    <Fact>
    Public Sub PackAndTransferOutListEachItemOnceUnderATwoPartTaxPlan()
        ' GST5 has two plan rows, CGST and SGST. Each item must still appear once, named by the
        ' plan row with orderby 1, instead of once per plan row.
        Dim pack = WindowsPrintTests.Rows(TextExport(Database(), "G_PACK_FGWOL_WN_V7", "3", "PACK-'3'.txt"), "packdetail")
        Assert.Equal({"11/CGST 2.5%", "12/CGST 2.5%"}, pack.Select(Function(r) Cell(r, "pno1") & "/" & Cell(r, "TaxPrintname")))
        Dim tout = WindowsPrintTests.Rows(TextExport(Database(), "G_TOUT_FGWOL_WN_V7", "3", "TOUT-'3'.txt"), "transferoutdetail")
        Assert.Equal({"11/CGST 2.5%", "12/CGST 2.5%"}, tout.Select(Function(r) Cell(r, "pno1") & "/" & Cell(r, "TaxPrintname")))
    End Sub

    <Fact>
    Public Sub SaleOrderTextExportHasBothOrdersAndAllTheirLinesEachCountingItsOwnPrint()
        ' The database file is kept so that its tables can be queried after the export.
        Dim dbFile As String = Database()
        Dim s As String = TextExport(dbFile, "G_SALEORDER_WIN_V7", "1,2", "SORDER-1,2.txt")
        Dim order = WindowsPrintTests.Rows(s, "orderin")
        ' printcopy goes from 0 to 1, so one export counts as one print of each order.
        Assert.Equal({"SO-1", "SO-2"}, Col(order, "invno")) : Assert.Equal({"1", "1"}, Col(order, "printcopy"))
        ' The orders' own party (102) in temp3, not that of the packs of the same numbers (101), whose print count is left alone.
        Assert.Equal({"1/102", "2/102"}, DatabaseTests.Query(dbFile, "select caseqty, pcode from temp3"))
        Assert.Equal({"0", "0"}, DatabaseTests.Query(dbFile, "select printcopy from pack where invno in ('1', '2')"))
        ' Order 1 has 300 + 200 = 500, taxed at 12% to 60. Order 2 has 500 + 100 = 600, taxed to
        ' 72.
        Assert.Equal({"500.00", "600.00"}, Col(order, "AccOnAmt")) : Assert.Equal({"60.00", "72.00"}, Col(order, "AccTax"))
        ' The salesman's name comes from salespersonno 102 looked up among the parties.
        Assert.Equal({"Cipla Distributors", "Cipla Distributors"}, Col(order, "SalesPerson"))
        Dim items = WindowsPrintTests.Rows(s, "orderindetail")
        ' Lines are grouped by order, with sno 1's two lines before sno 2's.
        Assert.Equal({"1", "1", "2", "2"}, Col(items, "sno")) : Assert.Equal({"3", "2", "5", "1"}, Col(items, "quantity"))
    End Sub

    ''' <summary>An order whose first line's tax name has no tax plan still has the tax of its next line.</summary>
    <Fact>
    Public Sub SaleOrderLineWithNoTaxPlanLeavesTheNextLineItsTax()
        Dim items = WindowsPrintTests.Rows(TextExport(Database(), "G_SALEORDER_WIN_V7", "3", "SORDER-3.txt"), "orderindetail")
        ' The NIL line, product 12, gets an empty string1. The GST12 line still shows 200 taxed at
        ' 12% to 24.
        Assert.Equal({"12/", "11/200|PMS|24|PMS|12"}, items.Select(Function(r) Cell(r, "pno1") & "/" & Cell(r, "string1")))
    End Sub

    <Fact>
    Public Sub SampleTextExportHasBothSamplesEachCountingItsOwnPrint()
        Dim s As String = TextExport(Database(), "G_SAMPLE_WIN_V7", "1,2", "SAMP-'1','2'.txt")
        Dim sample = WindowsPrintTests.Rows(s, "Sample")
        Assert.Equal({"1", "2"}, Col(sample, "invno"))
        ' Each sample's print count goes from 0 to 1 after a single export.
        Assert.Equal({"1", "1"}, Col(sample, "printcopy"))
        ' Sample 1 has 400 + 200 = 600, taxed to 72. Sample 2 has 600 + 300 = 900, taxed to 108.
        Assert.Equal({"600.00", "900.00"}, Col(sample, "AccOnAmt")) : Assert.Equal({"72.00", "108.00"}, Col(sample, "AccTax"))
        Assert.Equal({"4", "2", "6", "3"}, Col(WindowsPrintTests.Rows(s, "sampledetail"), "quantity"))
        ' A single MSR row comes from party 101's msrno, 1, even though two samples are printed.
        Assert.Equal("MSR One", Col(WindowsPrintTests.Rows(s, "Msr"), "msrname").Single())
        Assert.Contains("Paracetamol IP", Values(s, "Product", "compdetail"))
    End Sub

    <Fact>
    Public Sub QuotationPdfHasBothQuotationsAndTheirLines()
        Dim pdf As String = Path.Combine(ProgramDir, "QUOT-'A1','A2'.pdf")
        ' Deleting the file first means a PDF left by an earlier run cannot satisfy the check.
        File.Delete(pdf)
        WindowsPrintTests.Print(Database(), "G_quotation1_WIN_V7", "A1,A2", "PDF")
        Dim text As String
        ' The "-" argument makes pdftotext write the text to standard output, which is redirected
        ' and read here.
        Using p As Process = Process.Start(New ProcessStartInfo("pdftotext", """" & pdf & """ -") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            ' All whitespace is removed, so the patterns below do not depend on layout. This is
            ' why they are written without spaces, for example "GSTOutput12".
            text = Regex.Replace(p.StandardOutput.ReadToEnd(), "\s", "")
        End Using
        ' A1 has 500 + 200 = 700, taxed at 12% to 84. A2 has 100, taxed to 12.
        Assert.Matches("TableQuotation\(2rows\)1:.*?invno=A1;.*?Accname=GSTOutput12;AccOnAmt=700.00;AccTax=84.00;.*?2:.*?invno=A2;.*?AccOnAmt=100.00;AccTax=12.00;", text)
        ' Ending the pattern at TableParty keeps all three matched lines inside the
        ' Quotationdetail table.
        Assert.Matches("TableQuotationdetail\(3rows\)1:.*?invno=A1;.*?;quantity=5;.*?2:.*?invno=A1;.*?;quantity=2;.*?3:.*?invno=A2;.*?;quantity=1;.*?TableParty", text)
        Assert.Contains("compdetail=ParacetamolIP", text)
    End Sub

    <Fact>
    Public Sub HoldTextExportHasTheHoldAndItsLines()
        Dim s As String = TextExport(Database(), "G_HOLD_WIN_V7", "1", "HOLD-1.txt")
        ' Gross is printed as stored, 700, without the two decimals used for the computed totals.
        Assert.Contains("Gross = 700", WindowsPrintTests.Rows(s, "hold").Single())
        Assert.Equal({"4", "3"}, Col(WindowsPrintTests.Rows(s, "holddetail"), "quantity"))
        Assert.Contains("Paracetamol IP", Values(s, "Product", "compdetail"))
    End Sub

    <Fact>
    Public Sub ReleaseTextExportHasBothReleasesAndAllTheirLines()
        Dim s As String = TextExport(Database(), "G_release_WIN_V7", "1,2", "REL-1,2.txt")
        Assert.Equal({"500", "200"}, Col(WindowsPrintTests.Rows(s, "release"), "Gross"))
        ' Written as document/quantity: release 1 has two lines and release 2 has one.
        Assert.Equal({"1/2", "1/3", "2/2"}, WindowsPrintTests.Rows(s, "releasedetail").Select(Function(r) Cell(r, "invno") & "/" & Cell(r, "quantity")))
        Assert.Contains("Paracetamol IP", Values(s, "Product", "compdetail"))
    End Sub

    <Fact>
    Public Sub TransferOutTextExportHasBothTransfersTheirSalesmanTotalsAndLines()
        ' Exports transfers 1 and 2 to text and checks their totals, salesman, balance and lines.
        Dim s As String = TextExport(Database(), "G_TOUT_FGWOL_WN_V7", "1,2", "TOUT-'1','2'.txt")
        Dim tout = WindowsPrintTests.Rows(s, "Transferout")
        Assert.Equal({"1", "2"}, Col(tout, "invno"))
        ' Transfer 1 has 200 + 200 = 400, taxed at 12% to 48. Transfer 2 has a single 100 line,
        ' taxed to 12.
        Assert.Equal({"400.00", "100.00"}, Col(tout, "AccOnAmt")) : Assert.Equal({"48.00", "12.00"}, Col(tout, "AccTax"))
        ' The balance is printed as an amount followed by Dr.; here it is 0.00 for both transfers.
        Assert.Equal({"Cipla Distributors", "Cipla Distributors"}, Col(tout, "SalesMan")) : Assert.Equal({"0.00 Dr.", "0.00 Dr."}, Col(tout, "Curbal"))
        Assert.Equal({"200|PMS|24|PMS|12", "200|PMS|24|PMS|12", "100|PMS|12|PMS|12"}, Col(WindowsPrintTests.Rows(s, "transferoutdetail"), "string1"))
        Assert.Contains("Paracetamol IP", Values(s, "Product", "compdetail"))
    End Sub

    <Fact>
    Public Sub SaleChallanMenuItemPreviewsPackOne()
        ' The sale challan item previews a single pack, pack 1, with the same tax of 36 as its
        ' text export.
        Dim s As String = WindowsPrintTests.Menu(Database(True), Function(m) m.SaleChallanToolStripMenuItem)
        Dim pack As String() = WindowsPrintTests.Rows(s, "pack").Single()
        ' The MSR name is carried on the pack row itself, not only in a separate table.
        Assert.Contains("invno = 1", pack) : Assert.Contains("AccTax = 36.00", pack) : Assert.Contains("msrname = MSR One", pack)
        Assert.Equal({"11", "12"}, Col(WindowsPrintTests.Rows(s, "packdetail"), "pno1"))
    End Sub

    <Fact>
    Public Sub ReplaceInAndOutMenuItemsPreviewTheirDocumentAndLines()
        ' Replace in 1 has 200 + 100 = 300, taxed at 12% to 36.
        Dim rin As String = WindowsPrintTests.Menu(Database(True), Function(m) m.ReplaceInToolStripMenuItem)
        Dim head As String() = WindowsPrintTests.Rows(rin, "replacein").Single()
        Assert.Contains("creditno = 1", head) : Assert.Contains("AccOnAmt = 300.00", head) : Assert.Contains("AccTax = 36.00", head)
        Assert.Equal({"11", "12"}, Col(WindowsPrintTests.Rows(rin, "replaceindetail"), "pno1"))
        Dim rout As String = WindowsPrintTests.Menu(Database(True), Function(m) m.ReplaceOutToolStripMenuItem)
        Dim outHead As String() = WindowsPrintTests.Rows(rout, "replaceout").Single()
        ' Gross 560 is the stored value. The computed base is 300 + 200 = 500, taxed to 60.
        Assert.Contains("Gross = 560", outHead) : Assert.Contains("AccOnAmt = 500.00", outHead) : Assert.Contains("AccTax = 60.00", outHead)
        Assert.Equal({"11", "12"}, Col(WindowsPrintTests.Rows(rout, "replaceoutdetail"), "pno1"))
        ' Where the decimal mark is a comma, the totals keep the fractions of the amounts: 3 x 100.10 and 2 x 100.10.
        Dim db As String = Database(True)
        ' Only replace out 1's lines get the fractional rate, so the new totals come from its two
        ' lines alone.
        Execute(db, "update replaceoutdetail set rate = 100.1 where invno = 1;")
        ' Setting DefaultThreadCurrentCulture gives new threads a comma as the decimal mark. The
        ' Finally block clears it so that later tests run under the usual culture.
        CultureInfo.DefaultThreadCurrentCulture = New CultureInfo("de-DE")
        Try
            outHead = WindowsPrintTests.Rows(WindowsPrintTests.Menu(db, Function(m) m.ReplaceOutToolStripMenuItem), "replaceout").Single()
        Finally
            CultureInfo.DefaultThreadCurrentCulture = Nothing
        End Try
        ' The fractions must survive: 3 x 100.1 + 2 x 100.1 = 500.5 is printed as 500,5, and 12%
        ' of it, 60.06, as 60,06.
        Assert.Contains("TotalOnTaxAmt = 500,5", outHead) : Assert.Contains("TotalTaxAmt = 60,06", outHead)
    End Sub

    <Fact>
    Public Sub TwoReplacementsInOneLineShowBothWithAllTheirLines()
        ' With "1,2" in one line, replace in 1's two lines and replace in 2's one line are all
        ' listed.
        Assert.Equal({"1", "1", "2"}, Col(WindowsPrintTests.Rows(MenuLine("G_Replacein_WIN_V7", "1,2"), "replaceindetail"), "creditno"))
        ' The same holds for replace out: both documents and all three of their lines come
        ' through.
        Assert.Equal({"1", "1", "2"}, Col(WindowsPrintTests.Rows(MenuLine("G_ReplaceOut_WIN_V7", "1,2"), "replaceoutdetail"), "invno"))
    End Sub
End Class
