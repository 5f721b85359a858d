Imports System.Diagnostics
Imports System.Text.RegularExpressions
Imports AlneLor

''' <summary>Windows printing (WindowsPrintingCustom) of the purchase-side and stock documents: reverse-charge purchase, challan, company order, transfer in,
''' shortage, surplus, breakage, godown transfer and debit note, from the start's command line and from the menu window.</summary>
Public Class WindowsPurchaseSideTests
    ''' <summary>Customer 101, supplier 102, GST12 = CGST 6% (account 201) + SGST 6% (203) posted to 202, products 11 and 12, copies 1 and 2; two documents of each kind, each with a line of
    ''' product 11 and one of 12 (reverse-charge purchases 42 and 43, the others 1 and 2); each format prints a placeholder report of its tables in ProgramDir.
    ''' In the test process WArea is the folder of the runner (My.Application's), so <paramref name="inProcess"/> names the reports relative to it.</summary>
    Private Shared Function Database(Optional inProcess As Boolean = False) As String
        ' Each entry is a format name, its remarksstyle, its report file and that report's tables.
        ' FormatsDatabase turns each entry into a distributionparameter row and writes the report
        ' file. When inProcess is set it also overwrites the third element with a relative path,
        ' so the array is built anew on each call.
        Dim formats = {({"G_PUR_RCM_V7", "22202", "WpsPurRcm.rpt", "purchase,purrevchargedetail,Party,Product,Stock,Company,Pcopymaster,Unit,temp3"}),
                       ({"G_CHALLAN_WIN_V7", "2202", "WpsChallan.rpt", "challan,challandetail,Party,Product,Stock,Company,Pcopymaster"}),
                       ({"G_Purorder_WIN_V7", "2402", "WpsPorder.rpt", "companyOrder,CompanyOrderdetail,Party,Product,Stock,Company,Pcopymaster"}),
                       ({"G_TIN_WIN_V7", "3202", "WpsTin.rpt", "Transferin,Transferindetail,Party,Product,Stock,Company,Pcopymaster,Sizedata,Unit,Tinreturndetail"}),
                       ({"G_SHORTAGE_WIN_V7", "3602", "WpsShortage.rpt", "Shortage,Shortagedetail,Party,Product,Stock,Company,Pcopymaster"}),
                       ({"G_SURPLUS_WIN_V7", "3702", "WpsSurplus.rpt", "Surplus,Surplusdetail,Party,Product,Stock,Company,Pcopymaster"}),
                       ({"G_BREAKAGE_WIN_V7", "3802", "WpsBreakage.rpt", "Breakage,Breakagedetail,Party,Product,Stock,Company,Pcopymaster"}),
                       ({"G_GODOWNTRF_WIN_V7", "3902", "WpsGodown.rpt", "StockTransfer,Party,Product,Stock,Company,Pcopymaster"}),
                       ({"G_DEBIT4_WIN_V7", "31302", "WpsDebit.rpt", "Debit,Debitdetail,Party,Product,Stock,Company,Pcopymaster,Sizedata"})}
        ' Shortage, surplus and breakage: 1 x 30 of 11 and 2 x 20 of 12, then 1 x 30 and 1 x 20.
        Dim stock As String = String.Concat({"shortage", "surplus", "breakage"}.Select(Function(t) "insert into " & t & "(invno, pcode, Invdate, Gross) values ('1', 101, '2026-04-13', 70), ('2', 101, '2026-04-14', 50);" &
            "insert into " & t & "detail(invno, productPos, pno1, batchno, quantity, rate, amount) values ('1', 1, 11, 'B11', 1, 30, 30), ('1', 2, 12, 'B12', 2, 20, 40), ('2', 1, 11, 'B11', 1, 30, 30), ('2', 2, 12, 'B12', 1, 20, 20);"))
        ' Party 202 is the taxplanaccount of both GST12 parts, while 201 and 203 are their
        ' accounts. Parties 101 and 102 point at msr 1 and district 1, which is where the
        ' challan's districtname Pune comes from. The shortage, surplus and breakage rows from
        ' stock are spliced in before StockTransfer.
        Return FormatsDatabase(formats, inProcess,
            "insert into party(pcode, pname, msrno, partydistrict) values (101, 'Ravi Medicals', 1, 1), (102, 'Cipla Distributors', 1, 1), (201, 'CGST Input 6', 0, 0), (202, 'Purchase GST 12', 0, 0), (203, 'SGST Input 6', 0, 0);" &
            "insert into msr(msrno, msrname, asmno) values (1, 'MSR One', 1); insert into district(districtno, districtname, areano) values (1, 'Pune', 1);" &
            "insert into taxplan(taxname, account, taxplanaccount, percent, orderby, TaxOnRate, TaxOnFree, afterbefore, CalculateOn, LessPerOnAmt, taxsur, TaxInQty, schemewisetaxplan, printname) values ('GST12', 201, 202, 6, 1, 1, '0', 0, '2', 0, 0, 0, 0, 'CGST 6%'), ('GST12', 203, 202, 6, 2, 1, '0', 0, '2', 0, 0, 0, 0, 'SGST 6%');" &
            "insert into product(pno1, pname) values (11, 'Paracip 500'), (12, 'Azee 250'); insert into comp(compno, compname) values (1, 'Paracetamol IP'); insert into prodcompdetail(pno, compno) values ('11', 1); insert into company(name) values ('Alne Pharma'); insert into Pcopymaster(Pcopyno) values ('1'), ('2');" &
            "insert into Purchase(sno, invno, pcode, Invdate, Gross) values ('42', 'RC-42', 102, '2026-04-07', 500), ('43', 'RC-43', 102, '2026-04-08', 300);" &
            "insert into purrevchargedetail(sno, invtype, productPos, pno1, batchno, quantity, freequantity, purchaserate, mrp, total, Taxplan, discountamount, discountper) values " &
            "('42', 'PUR', 1, 11, 'B11', 2, 0, 100, 150, 200, 'GST12', 0, 0), ('42', 'PUR', 2, 12, 'B12', 3, 0, 100, 140, 300, 'GST12', 0, 0), ('43', 'PUR', 1, 11, 'B11', 1, 0, 100, 150, 100, 'GST12', 0, 0), ('43', 'PUR', 2, 12, 'B12', 2, 0, 100, 140, 200, 'GST12', 0, 0);" &
            "insert into Challan(sno, pcode, Sdate) values ('1', 102, '2026-04-03'), ('2', 102, '2026-04-04');" &
            "insert into challandetail(sno, AutoInc, productPos, pno1, batchno, qtybilled, qtyfree, purchaserate, mrp, total, taxper, discountamount, discountper, orgmrp, orgrate) values " &
            "('1', 1, 1, 11, 'B11', 3, 0, 80, 150, 240, 'GST12', 0, 0, 0, 0), ('1', 2, 2, 12, 'B12', 4, 1, 80, 140, 320, 'GST12', 0, 0, 0, 0), ('2', 1, 1, 11, 'B11', 5, 0, 80, 150, 400, 'GST12', 0, 0, 0, 0), ('2', 2, 2, 12, 'B12', 3, 0, 80, 140, 240, 'GST12', 0, 0, 0, 0);" &
            "insert into companyorder(sno, invno, pcode, date, Gross, salespersonno) values ('1', 'PO-1', 102, '2026-04-09', 450, 101), ('2', 'PO-2', 102, '2026-04-10', 250, 101);" &
            "insert into companyorderdetail(sno, AutoInc, productPos, pno1, batchno, quantity, free, rate, amount, taxper, discountamount, discountper) values " &
            "('1', 1, 1, 11, 'B11', 10, 0, 20, 200, 'GST12', 0, 0), ('1', 2, 2, 12, 'B12', 5, 1, 50, 250, 'GST12', 0, 0), ('2', 1, 1, 11, 'B11', 5, 0, 20, 100, 'GST12', 0, 0), ('2', 2, 2, 12, 'B12', 3, 0, 50, 150, 'GST12', 0, 0);" &
            "insert into Transferin(sno, invno, pcode, Invdate, Gross) values ('1', 'TI-1', 102, '2026-04-11', 700), ('2', 'TI-2', 102, '2026-04-12', 380);" &
            "insert into transferindetail(sno, AutoInc, productPos, pno1, batchno, qtybilled, qtyfree, purchaserate, mrp, total, taxper, discountamount, discountper, orgmrp, orgrate) values " &
            "('1', 1, 1, 11, 'B11', 4, 0, 100, 150, 400, 'GST12', 0, 0, 0, 0), ('1', 2, 2, 12, 'B12', 3, 1, 100, 140, 300, 'GST12', 0, 0, 0, 0), ('2', 1, 1, 11, 'B11', 2, 0, 90, 150, 180, 'GST12', 0, 0, 0, 0), ('2', 2, 2, 12, 'B12', 2, 0, 100, 140, 200, 'GST12', 0, 0, 0, 0);" &
            "insert into Sizedata(recordof, Rno, pno1, batchno, Autono, RecPos) values ('TIN', '1', 11, 'B11', 1, 0), ('TIN', '1', 12, 'B12', 2, 0);" & stock &
            "insert into StockTransfer(TransferNo, Invdate, fromgno, togno, productPos, pno1, batchno, quantity, rate, amount) values " &
            "('1', '2026-04-19', 1, 2, 1, 11, 'B11', 6, 10, 60), ('1', '2026-04-19', 1, 2, 2, 12, 'B12', 2, 20, 40), ('2', '2026-04-20', 2, 1, 1, 11, 'B11', 1, 10, 10), ('2', '2026-04-20', 2, 1, 2, 12, 'B12', 2, 20, 40);" &
            "insert into Debit(creditno, pcode, Creditdate, Gross) values ('1', 102, '2026-04-21', 250), ('2', 102, '2026-04-22', 120);" &
            "insert into Debitdetail(creditno, AutoInc, productPos, pno1, batchno, quantity, quantityfree, rate1, rate2, mrp, amount, taxtype, status, scheme, discount, discountper, orgmrp, orgrate) values " &
            "('1', 1, 1, 11, 'B11', 1, 0, 100, 0, 150, 100, 'GST12', 'R', '', 0, 0, 0, 0), ('1', 2, 2, 12, 'B12', 3, 0, 50, 0, 140, 150, 'GST12', 'R', '', 0, 0, 0, 0), ('2', 1, 1, 11, 'B11', 1, 0, 100, 0, 150, 100, 'GST12', 'R', '', 0, 0, 0, 0), ('2', 2, 2, 12, 'B12', 1, 0, 20, 0, 140, 20, 'GST12', 'R', '', 0, 0, 0, 0);")
    End Function



    <Fact>
    Public Sub ReverseChargePurchaseTextExportHasBothInvoicesTheirLinesAndTaxes()
        ' The record list "42,43" reaches the program unquoted, but the export file name it is
        ' expected to write carries each number in quotes. TextExport deletes that file first, so
        ' a leftover export cannot satisfy the test.
        Dim s As String = TextExport(Database(), "G_PUR_RCM_V7", "42,43", "PUR-'42','43'.txt")
        ' Values gives one string per row in listing order, so both invoices must appear, 42
        ' before 43.
        Assert.Equal({"RC-42", "RC-43"}, Values(s, "purchase", "invno"))
        ' Values are sno/pno1/quantity, so each invoice keeps its own two lines in productPos
        ' order.
        Assert.Equal({"42/11/2", "42/12/3", "43/11/1", "43/12/2"}, Values(s, "purrevchargedetail", "sno", "pno1", "quantity"))
        ' Each line's first 6% from temp4, each invoice's tax account totals in temp3.
        Assert.Equal({"200|PMS|12|PMS|6", "300|PMS|18|PMS|6", "100|PMS|6|PMS|6", "200|PMS|12|PMS|6"}, Values(s, "purrevchargedetail", "string1"))
        ' Worked numbers for invoice 42: 200 + 300 = 500 on each of the two tax accounts gives
        ' 1000, and 6% of 500 = 30 twice gives 60. For invoice 43: 100 + 200 = 300, doubled to
        ' 600, and 18 twice gives 36. Accname holds both account names joined by a carriage
        ' return.
        Assert.Equal({"42/CGST Input 6" & vbCr & "SGST Input 6/1000/60", "43/CGST Input 6" & vbCr & "SGST Input 6/600/36"}, Values(s, "temp3", "invno", "Accname", "TotalOnTaxAmt", "TotalTaxAmt"))
    End Sub

    <Fact>
    Public Sub ChallanTextExportHasBothChallansWithPartyLinesAndTaxTotals()
        ' Challans 1 and 2 are printed together to device TXT, and the export name quotes each
        ' number.
        Dim s As String = TextExport(Database(), "G_CHALLAN_WIN_V7", "1,2", "CHL-'1','2'.txt")
        ' Challan 1 has 3 x 80 = 240 and 4 x 80 = 320, since the free unit is not charged. That is
        ' 560 per tax account, 1120 in all, and 33.6 x 2 = 67.2. Challan 2 has 400 + 240 = 640,
        ' giving 1280 and 76.8.
        Assert.Equal({"1/102/Pune/1120/67.2", "2/102/Pune/1280/76.8"}, Values(s, "challan", "sno", "pcode", "districtname", "TotalOnTaxAmt", "TotalTaxAmt"))
        Assert.Equal({"1/11/3", "1/12/4", "2/11/5", "2/12/3"}, Values(s, "challandetail", "sno", "pno1", "qtybilled"))
        ' Each line's amount is taxed at 6%, for example 240 gives 14.4 and 320 gives 19.2.
        Assert.Equal({"240|PMS|14.4|PMS|6", "320|PMS|19.2|PMS|6", "400|PMS|24|PMS|6", "240|PMS|14.4|PMS|6"}, Values(s, "challandetail", "string1"))
        ' Contains rather than Equal, as the Party table may list more than the challans'
        ' supplier.
        Assert.Contains("Cipla Distributors", Values(s, "Party", "pname"))
        ' Product 11 is linked to component 1 through prodcompdetail, so its compdetail names that
        ' component.
        Assert.Contains("Paracetamol IP", Values(s, "Product", "compdetail"))
    End Sub

    <Fact>
    Public Sub TransferInPdfHasBothTransfersWithTheirLinesAndTaxTotals()
        ' The transfer PDF is named like the text exports, with each number quoted, and is deleted
        ' so only this run's output is read.
        Dim pdf As String = Path.Combine(ProgramDir, "TIN-'1','2'.pdf")
        File.Delete(pdf)
        ' Device PDF writes a file instead of the listing, so the program's console output is
        ' ignored here.
        WindowsPrintTests.Print(Database(), "G_TIN_WIN_V7", "1,2", "PDF")
        Dim text As String
        ' With "-" as its output, pdftotext writes to standard output. Stripping all whitespace is
        ' why the patterns read "TableTransferin(2rows)" and why carriage-return-joined pairs
        ' appear as "700.00700.00".
        Using p As Process = Process.Start(New ProcessStartInfo("pdftotext", """" & pdf & """ -") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            text = Regex.Replace(p.StandardOutput.ReadToEnd(), "\s", "")
        End Using
        ' TI-1 has 400 + 300 = 700 per account with 42.00 tax. TI-2 has 2 x 90 + 2 x 100 = 380
        ' with 22.80 tax.
        Assert.Matches("TableTransferin\(2rows\)1:.*?invno=TI-1;.*?Accname=CGSTInput6SGSTInput6;AccOnAmt=700.00700.00;AccTax=42.0042.00;.*?2:.*?invno=TI-2;.*?AccOnAmt=380.00380.00;AccTax=22.8022.80;", text)
        ' The detail rows run transfer by transfer, then product by product. The first line's 400
        ' at 6% is 24, and the last line's 200 gives 12.
        Assert.Matches("TableTransferindetail\(4rows\)1:.*?pno1=11;.*?sno=1;.*?string1=400\|PMS\|24\|PMS\|6;.*?2:.*?pno1=12;.*?sno=1;.*?3:.*?pno1=11;.*?sno=2;.*?4:.*?pno1=12;.*?sno=2;.*?string1=200\|PMS\|12\|PMS\|6;", text)
        Assert.Contains("compdetail=ParacetamolIP", text)
    End Sub

    <Fact>
    Public Sub EachCopyOfAChallanCompanyOrderOrTransferInToThePrinterHoldsItsOwnDocument()
        Dim dbFile As String = Database()
        ' Each tuple holds a format, then its master and detail table names spelled as the listing
        ' prints them, because the patterns match them case-sensitively.
        For Each f In {({"G_CHALLAN_WIN_V7", "challan", "challandetail"}), ({"G_Purorder_WIN_V7", "companyOrder", "CompanyOrderdetail"}), ({"G_TIN_WIN_V7", "Transferin", "Transferindetail"})}
            ' Two copies of records "1,2" go to the printer, so every report is written into the
            ' program's output.
            Dim out As String = WindowsPrintTests.Print(dbFile, f(0), "1,2", "PRINTER", "2")
            ' Two copies of document 1, then two of document 2, each with its own two lines.
            Assert.Equal({"1", "1", "2", "2"}, Regex.Matches(out, "Table " & f(1) & " \(1 rows\)\r?\n  1: .*?\bsno = (\d+);").Cast(Of Match)().Select(Function(m) m.Groups(1).Value))
            ' Four printed reports, each with exactly its own document's two lines and not all
            ' four lines.
            Assert.Equal(4, Regex.Matches(out, "Table " & f(2) & " \(2 rows\)").Count)
        Next
    End Sub

    <Fact>
    Public Sub GodownTransferTextExportHasBothTransfersLines()
        ' Unlike the other exports, the godown transfer's file name carries the numbers without
        ' quotes.
        Dim s As String = TextExport(Database(), "G_GODOWNTRF_WIN_V7", "1,2", "StockTransfer-1,2.txt")
        ' StockTransfer has no detail table, so each of its rows is one line. Transfer 2 goes from
        ' godown 2 back to 1.
        Assert.Equal({"1/11/6/1/2", "1/12/2/1/2", "2/11/1/2/1", "2/12/2/2/1"}, Values(s, "StockTransfer", "TransferNo", "pno1", "quantity", "fromgno", "togno"))
        ' Product rows follow the transfers' products, 11 before 12.
        Assert.Equal({"Paracip 500", "Azee 250"}, Values(s, "Product", "pname"))
    End Sub

    <Fact>
    Public Sub DebitNoteTextExportHasBothNotesWithTheirLinesAndTaxTotals()
        ' Debit notes are keyed by creditno, the same column name that credit notes use.
        Dim s As String = TextExport(Database(), "G_DEBIT4_WIN_V7", "1,2", "DBT-'1','2'.txt")
        ' Note 1 has 100 + 150 = 250 per account, giving 500 and 15 x 2 = 30. Note 2 has 1 x 100 +
        ' 1 x 20 = 120, giving 240 and 7.2 x 2 = 14.4.
        Assert.Equal({"1/102/500/30", "2/102/240/14.4"}, Values(s, "Debit", "creditno", "pcode", "TotalOnTaxAmt", "TotalTaxAmt"))
        ' The line tax at 6% is 150 giving 9 and 20 giving 1.2.
        Assert.Equal({"1/11/100|PMS|6|PMS|6", "1/12/150|PMS|9|PMS|6", "2/11/100|PMS|6|PMS|6", "2/12/20|PMS|1.2|PMS|6"}, Values(s, "Debitdetail", "creditno", "pno1", "string1"))
        Assert.Contains("Paracetamol IP", Values(s, "Product", "compdetail"))
    End Sub

    <Fact>
    Public Sub PuchaseRcmMenuItemPreviewsReverseChargePurchase42()
        ' Database(True) writes the report paths relative to the runner's folder, which is what
        ' the in-process menu window resolves them against.
        Dim s As String = WindowsPrintTests.Menu(Database(True), Function(m) m.PuchaseRcmToolStripMenuItem)
        ' The menu preview shows only purchase 42, not 43.
        Assert.Equal({"RC-42/500"}, Values(s, "purchase", "invno", "Gross"))
        Assert.Equal({"11/200", "12/300"}, Values(s, "purrevchargedetail", "pno1", "total"))
        ' AccOnAmt and AccTax each hold one value per tax account, joined by a carriage return:
        ' 500.00 with 30.00 twice.
        Assert.Equal({"42/500.00" & vbCr & "500.00/30.00" & vbCr & "30.00"}, Values(s, "temp3", "invno", "AccOnAmt", "AccTax"))
    End Sub

    <Fact>
    Public Sub CompanyOrderTextExportHasBothOrdersWithTheirLines()
        ' The company order export name is unquoted, like the godown transfer's.
        Dim s As String = TextExport(Database(), "G_Purorder_WIN_V7", "1,2", "PORDER-1,2.txt")
        ' SalesPerson shows party 101's name, the salespersonno of both orders. Order 1 has 200 +
        ' 250 = 450, giving 900 and 27 x 2 = 54. Order 2 has 250, giving 500 and 30.
        Assert.Equal({"PO-1/Ravi Medicals/900/54", "PO-2/Ravi Medicals/500/30"}, Values(s, "companyOrder", "invno", "SalesPerson", "TotalOnTaxAmt", "TotalTaxAmt"))
        ' The lines of both orders, not only the first order's (a list of numbers went whole into Val()).
        Assert.Equal({"1/11/10/200|PMS|12|PMS|6", "1/12/5/250|PMS|15|PMS|6", "2/11/5/100|PMS|6|PMS|6", "2/12/3/150|PMS|9|PMS|6"}, Values(s, "CompanyOrderdetail", "sno", "pno1", "quantity", "string1"))
    End Sub

    <Fact>
    Public Sub ShortageTextExportHasBothShortagesWithTheirLines()
        ' The extra rows are added with Execute after Database returns, so the other tests' data
        ' stays as described.
        Dim db As String = Database()
        ' Product 13, of the same component, is on the second shortage only.
        Execute(db, "insert into product(pno1, pname) values (13, 'Dolo 650'); insert into prodcompdetail(pno, compno) values ('13', 1);" &
            "insert into shortagedetail(invno, productPos, pno1, batchno, quantity, rate, amount) values ('2', 3, 13, 'B13', 1, 10, 10);")
        ' The shortage export name is also unquoted.
        Dim s As String = TextExport(db, "G_SHORTAGE_WIN_V7", "1,2", "SHRT-1,2.txt")
        ' Gross is printed as stored, 70 and 50, and is not summed from the lines.
        Assert.Equal({"1/101/70", "2/101/50"}, Values(s, "Shortage", "invno", "pcode", "Gross"))
        ' The variety subquery put the whole list into Val(), which failed the detail query.
        Assert.Equal({"1/11/1/30", "1/12/2/40", "2/11/1/30", "2/12/1/20", "2/13/1/10"}, Values(s, "Shortagedetail", "invno", "pno1", "quantity", "amount"))
        ' Both products sharing component 1 must carry it, and product 13 reaches Product only
        ' through the second shortage.
        Assert.Contains("11/Paracetamol IP", Values(s, "Product", "pno1", "compdetail"))
        Assert.Contains("13/Paracetamol IP", Values(s, "Product", "pno1", "compdetail"))
    End Sub

    <Fact>
    Public Sub SurplusTextExportHasBothSurplusesWithTheirLines()
        ' The surplus rows mirror the shortage ones, built by the same stock template.
        Dim s As String = TextExport(Database(), "G_SURPLUS_WIN_V7", "1,2", "SUR-1,2.txt")
        ' Not only the first number of the list.
        Assert.Equal({"1/101/70", "2/101/50"}, Values(s, "Surplus", "invno", "pcode", "Gross"))
        ' Values are invno/pno1/quantity/amount, and both surpluses keep their own lines.
        Assert.Equal({"1/11/1/30", "1/12/2/40", "2/11/1/30", "2/12/1/20"}, Values(s, "Surplusdetail", "invno", "pno1", "quantity", "amount"))
        ' Contains, because Product lists product 12 too, which has no component.
        Assert.Contains("Paracetamol IP", Values(s, "Product", "compdetail"))
    End Sub

    <Fact>
    Public Sub BreakageTextExportHasBothBreakagesWithTheirLines()
        ' The breakage export name is also unquoted.
        Dim s As String = TextExport(Database(), "G_BREAKAGE_WIN_V7", "1,2", "BRK-1,2.txt")
        ' The gross values come straight from the stock template, 70 and 50.
        Assert.Equal({"1/101/70", "2/101/50"}, Values(s, "Breakage", "invno", "pcode", "Gross"))
        ' The variety subquery put the whole list into Val(), which failed the detail query.
        Assert.Equal({"1/11/1/30", "1/12/2/40", "2/11/1/30", "2/12/1/20"}, Values(s, "Breakagedetail", "invno", "pno1", "quantity", "amount"))
        ' Product 11's component reaches the breakage listing through the same prodcompdetail
        ' link.
        Assert.Contains("Paracetamol IP", Values(s, "Product", "compdetail"))
    End Sub
End Class
