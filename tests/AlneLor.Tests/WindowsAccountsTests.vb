Imports System.Windows.Forms
Imports AlneLor

''' <summary>Windows printing (WindowsPrintingCustom) of the voucher, reverse-charge voucher, multi journal, bill collection, commission, claim, barcode labels, prescription and purchase scheme circular:
''' from the start's command line and from the menu window.</summary>
Public Class WindowsAccountsTests
    ''' <summary>Cipla 102 paid in cash 301; CGST 201, SGST 202 (2.5% each in plan GST5), IGST 203; vouchers 1 (600 with 6% CGST and SGST, settling purchase 7) and 2 (112 with 12% IGST), two lines each;
    ''' reverse-charge vouchers 35 (2 x 300 freight, 1 x 400 loading) and 36 (250 and 150); multi journals M-1 (224 Dr with 12% IGST, two Cr lines) and M-2; bill collections, commissions and claims 1 and 2 (two lines each) and 3;
    ''' barcode labels 11 and 12; prescription P1 (two diagnoses, two medicines, fee paid by money receipt 9) and P2; scheme circulars 1 and 2 (two products each) and 3;
    ''' Kumar Chemists 104 (opening 1500 Dr); money receipts R1 (from 104) and R2 (no Cr line), journals J1 (Cr 101, Dr 104) and J2 (a Dr line only), their formats showing current balances.
    ''' Each format prints a placeholder report of its tables in ProgramDir; <paramref name="inProcess"/> names the reports relative to the runner's folder (WArea in the test process).</summary>
    Private Shared Function Database(Optional inProcess As Boolean = False) As String
        Dim formats = {({"G_VOUCHER_WIN_V7", "5102", "WaVoucher.rpt", "Voucher,Voucherdetail,District,Party,Company,Pcopymaster"}),
                       ({"G_Voucher_RCM_V7", "5502", "WaVoucherRcm.rpt", "Voucher,Voucherdetail,District,Party,Company,Pcopymaster,voucherrevchargedetail,ProductServe,Product"}),
                       ({"G_MJOURNAL_WIN_V7", "5302", "WaMJournal.rpt", "Mjournal,Mjournaldetail,Vchtype,Party,Company,Pcopymaster"}),
                       ({"G_BILLCOLL", "1802", "WaBillColl.rpt", "BillAdjustment,Party,Salesman,Party17,Party16,Party11,Company,District,Collector,Money"}),
                       ({"G_COMMISSION", "6102", "WaCommission.rpt", "Commission,Commissiondetail,Group,Party,Product,Company,Pcopymaster,Party2,Party3,Party4,Doctor"}),
                       ({"G_CLAIM", "6202", "WaClaim.rpt", "Claim,Claimdetail,Purchase,Purchasedetail,Party,Product,Company,Pcopymaster,Transferin,Transferindetail"}),
                       ({"G_BARCODE", "9002", "WaBarcode.rpt", "temp333,Company"}),
                       ({"G_PRESCRIPTION", "6302", "WaPrescription.rpt", "doctorprescription,Doctor,Patient,Company,Temp4,medicineRecommended,Product,Dosage"}),
                       ({"G_SCHEMECIRCULAR", "6402", "WaScheme.rpt", "companyscheme,companyschemedetail,Party,Product,Company,Pcopymaster"}),
                       ({"G_MONEY2_WIN_V7", "1502", "WaMoney.rpt", "Money,Moneydetail,District,Party,Company,Pcopymaster"}),
                       ({"G_JOURNAL1_WIN_V7", "5202", "WaJournal.rpt", "Journal,Journaldetail,District,Party,Company,Pcopymaster"})}
        Return FormatsDatabase(formats, inProcess,
            "insert into party(pcode, pname, accounttype) values (101, 'Ravi Medicals', 1), (102, 'Cipla Distributors', 1), (103, 'Sun Agencies', 1), (201, 'CGST Account', 5), (202, 'SGST Account', 5), (203, 'IGST Account', 5), (301, 'Cash', 2)," &
            "(401, 'Ramesh Salesman', 17), (402, 'Suresh Collector', 16), (403, 'State Bank', 11);" &
            "insert into taxplanstructure(AccountNo, gsttype, StructureName) values ('201', 1, 'CGST'), ('202', 2, 'SGST'), ('203', 0, 'IGST');" &
            "insert into taxplan(taxname, account, taxplanaccount, percent, orderby, TaxOnRate, TaxOnFree, afterbefore, CalculateOn, LessPerOnAmt, taxsur, TaxInQty, schemewisetaxplan, printname) values " &
            "('GST5', 201, 201, 2.5, 1, 1, '0', 0, '2', 0, 0, 0, 0, 'CGST 2.5%'), ('GST5', 202, 202, 2.5, 2, 1, '0', 0, '2', 0, 0, 0, 0, 'SGST 2.5%');" &
            "insert into product(pno1, pname, prodpack) values (21, 'Freight', '9965'), (22, 'Loading', '9967'); insert into StateMaster(StateCode, StateName) values ('27', 'Maharashtra');" &
            "insert into company(name) values ('Alne Pharma'); insert into Pcopymaster(Pcopyno) values ('1'), ('2'); insert into Vchtype(sno) values (1); insert into ProductServe(sno) values (1);" &
            "insert into voucher(mno, mdate, narration, AutoInc, ProductCode, StateOfSupply) values ('1', '2026-04-07', 'Paid to Cipla', 1, '21', '27'), ('2', '2026-04-08', 'Freight paid', 2, '21', '27')," &
            "('35', '2026-04-07', 'Freight on purchases', 3, '', ''), ('36', '2026-04-09', 'Loading charges', 4, '', '');" &
            "insert into Voucherdetail(mno, mdate, acctype, pcode, cramount, dramount) values ('1', '2026-04-07', 'Dr', 102, 0, 600), ('1', '2026-04-07', 'Cr', 301, 600, 0), ('2', '2026-04-08', 'Dr', 102, 0, 112), ('2', '2026-04-08', 'Cr', 301, 112, 0)," &
            "('35', '2026-04-07', 'Dr', 102, 0, 1050), ('35', '2026-04-07', 'Cr', 301, 1050, 0), ('36', '2026-04-09', 'Dr', 102, 0, 420), ('36', '2026-04-09', 'Cr', 301, 420, 0);" &
            "insert into advancetax(mno, invtype, AccountNo, OnAmount, TaxAmount, TaxPercent) values ('1', 'VHR', '201', 500, 30, 6), ('1', 'VHR', '202', 500, 30, 6), ('2', 'VHR', '203', 100, 12, 12)," &
            "('M-1', 'MJRL', '203', 200, 24, 12), ('M-2', 'MJRL', '201', 40, 2.4, 6), ('M-2', 'MJRL', '202', 40, 2.4, 6);" &
            "insert into Purchase(sno, Sdate, invno, Invdate, pcode, Gross) values ('7', '2026-04-02', 'CD-77', '2026-04-01', 102, 1000); insert into adjustvalue(fromno, tono, type, amount, Totype) values ('7', '1', 7, 600, '');" &
            "insert into voucherrevchargedetail(sno, invtype, pno1, batchno, productPos, quantity, freequantity, purchaserate, total, Taxplan, discountamount, discountper, mrp) values " &
            "('35', 'VHR', 21, 'F1', 1, 2, 0, 300, 600, 'GST5', 0, 0, 0), ('35', 'VHR', 22, 'L1', 2, 1, 0, 400, 400, 'GST5', 0, 0, 0), ('36', 'VHR', 21, 'F2', 1, 1, 0, 250, 250, 'GST5', 0, 0, 0)," &
            "('36', 'VHR', 22, 'L2', 2, 1, 0, 150, 150, 'GST5', 0, 0, 0), ('35', 'PUR', 21, 'F9', 3, 9, 0, 9, 81, 'GST5', 0, 0, 0);" &
            "insert into Mjournal(mno, mdate, narration, AutoInc, ProductCode, StateOfSupply) values ('M-1', '2026-04-10', 'Rate difference April', 1, '22', '27'), ('M-2', '2026-04-11', 'Discount settled', 2, '22', '27');" &
            "insert into Mjournaldetail(mno, acctype, pcode, cramount, dramount) values ('M-1', 'Dr', 101, 0, 224), ('M-1', 'Cr', 102, 124, 0), ('M-1', 'Cr', 103, 100, 0), ('M-2', 'Dr', 102, 0, 50), ('M-2', 'Cr', 101, 50, 0);" &
            "insert into BillAdjustment(sno, pcode, salespersonno, Collectedby) values ('1', 101, 401, 402), ('1', 102, 401, 402), ('2', 103, 401, 402), ('2', 101, 401, 402), ('3', 102, 401, 402);" &
            "insert into district(districtno, districtname) values (1, 'Pune'); insert into [group](groupname) values ('Tablets'); insert into Doctor(sno) values (1); insert into patient(sno) values (1); insert into Dosage(sno) values (1);" &
            "insert into Commission(sno) values ('1'), ('2'), ('3'); insert into Commissiondetail(sno) values ('1'), ('1'), ('2'), ('2'), ('3');" &
            "insert into Claim(Claimno) values (1), (2), (3); insert into Claimdetail(Claimno) values (1), (1), (2), (2), (3); insert into temp333(sno) values (11), (12);" &
            "insert into doctorprescription(sno) values ('P1'), ('P2'); insert into medicineRecommended(sno) values ('P1'), ('P1'), ('P2');" &
            "insert into prescriptionDiagnosisDetail(sno, diagnosisName, diagnosisValue) values ('P1', 'Temperature', 101), ('P1', 'Pulse', 88), ('P2', 'Sugar', 140);" &
            "insert into money(mno, mdate, narration) values ('9', '2026-04-14', 'Consultation fee'); insert into adjustvalue(fromno, tono, type, amount, Totype) values ('9', 'P1', 0, 300, 'Prescription');" &
            "insert into companyscheme(sno, date, pcode, header) values ('1', '2026-04-01', 102, 'April scheme'), ('2', '2026-05-01', 102, 'May scheme'), ('3', '2026-06-01', 102, 'June scheme');" &
            "insert into companyschemedetail(sno, pno1, quantity, free) values ('1', 21, 10, 1), ('1', 22, 20, 3), ('2', 21, 5, 1), ('2', 22, 50, 10), ('3', 21, 1, 1);" &
            "update distributionparameter set InWordsPosition = '2' where remarksstyle in (1502, 5202); insert into party(pcode, pname, accounttype, dropening, cropening) values (104, 'Kumar Chemists', 1, 1500, 0);" &
            "insert into money(mno, mdate, narration) values ('R1', '2026-04-15', 'Cash received'), ('R2', '2026-04-16', 'Cash deposited');" &
            "insert into moneydetail(mno, mdate, acctype, pcode, cramount, dramount) values ('R1', '2026-04-15', 'Cr', 104, 500, 0), ('R1', '2026-04-15', 'Dr', 301, 0, 500), ('R2', '2026-04-16', 'Dr', 301, 0, 200);" &
            "insert into journal(mno, mdate, narration) values ('J1', '2026-04-17', 'Rate difference'), ('J2', '2026-04-18', 'Discount allowed');" &
            "insert into Journaldetail(mno, mdate, acctype, pcode, cramount, dramount) values ('J1', '2026-04-17', 'Cr', 101, 75, 0), ('J1', '2026-04-17', 'Dr', 104, 0, 75), ('J2', '2026-04-18', 'Dr', 102, 0, 40);")
    End Function



    <Fact>
    Public Sub VouchersTextExportGivesEachVoucherItsOwnAdjustmentAndAdvanceTax()
        Dim s As String = TextExport(Database(), "G_VOUCHER_WIN_V7", "1,2", "VHR-1,2.txt")
        Assert.Equal({"1", "2"}, Values(s, "Voucher", "mno"))
        Assert.Equal({"CD-77", ""}, Values(s, "Voucher", "AdjBillno"))
        Assert.Equal({"600", ""}, Values(s, "Voucher", "AdjAmt"))
        Assert.Equal({"0", ""}, Values(s, "Voucher", "AdjBalance"))
        ' Each voucher's own tax lines: the first voucher's were once given to the second (which came out twice), and then kept on the second beside its IGST.
        Assert.Equal({"", "100|PMS|12|PMS|12|PMS|IGST Account|PMS|IGST"}, Values(s, "Voucher", "string1"))
        Assert.Equal({"500|PMS|30|PMS|6|PMS|CGST Account|PMS|CGST", ""}, Values(s, "Voucher", "string2"))
        Assert.Equal({"500|PMS|30|PMS|6|PMS|SGST Account|PMS|SGST", ""}, Values(s, "Voucher", "string3"))
        Assert.Equal({"600", "0", "112", "0"}, Values(s, "Voucherdetail", "dramount"))
        Assert.Equal({"1"}, Values(s, "Pcopymaster", "Pcopyno"))
    End Sub

    <Fact>
    Public Sub ReverseChargeVouchersTextExportHasTheirDebitLinesAndTaxPerService()
        Dim s As String = TextExport(Database(), "G_Voucher_RCM_V7", "35,36", "VCH-'35','36'.txt")
        Assert.Equal({"35", "36"}, Values(s, "Voucher", "mno"))
        Assert.Equal({"35/Dr/1050", "36/Dr/420"}, Values(s, "Voucherdetail", "mno").Zip(Values(s, "Voucherdetail", "acctype"), Function(a, b) a & "/" & b).Zip(Values(s, "Voucherdetail", "dramount"), Function(a, b) a & "/" & b))
        ' 2.5% CGST and 2.5% SGST on each service line of the two vouchers; the purchase line of voucher 35 is left out.
        Assert.Equal({"F1", "L1", "F2", "L2"}, Values(s, "voucherrevchargedetail", "batchno"))
        Assert.Equal({"600|PMS|15|PMS|2.5", "400|PMS|10|PMS|2.5", "250|PMS|6.25|PMS|2.5", "150|PMS|3.75|PMS|2.5"}, Values(s, "voucherrevchargedetail", "string2"))
        Assert.Equal(Values(s, "voucherrevchargedetail", "string2"), Values(s, "voucherrevchargedetail", "string3"))
    End Sub

    <Fact>
    Public Sub MultiJournalTextExportHasItsLinesAndItsOneAdvanceTaxLine()
        Dim s As String = TextExport(Database(), "G_MJOURNAL_WIN_V7", "M-1", "MJRL-M-1.txt")
        Dim journal As String() = WindowsPrintTests.Rows(s, "Mjournal").Single()
        Assert.Contains("mno = M-1", journal) : Assert.Contains("string4 = Loading", journal) : Assert.Contains("HSNCODE = 9967", journal)
        ' A journal with a single advance tax line once got no tax row at all.
        Assert.Contains("string1 = 200|PMS|24|PMS|12|PMS|IGST Account|PMS|IGST", journal) : Assert.Contains("string2 = ", journal)
        Assert.Equal({"101/0/224", "102/124/0", "103/100/0"}, WindowsPrintTests.Rows(s, "Mjournaldetail").Select(Function(r) String.Join("/", {"pcode", "cramount", "dramount"}.Select(Function(c) r.Single(Function(x) x.StartsWith(c & " = ")).Substring(c.Length + 3)))))
    End Sub

    <Fact>
    Public Sub VoucherRcmAndMjournalMenuItemsPreviewTheirRecords()
        Dim dbFile As String = Database(True)
        Dim s As String = WindowsPrintTests.Menu(dbFile, Function(m) m.VoucherEntryToolStripMenuItem)
        Assert.Equal({"1"}, Values(s, "Voucher", "mno")) : Assert.Equal({"CD-77"}, Values(s, "Voucher", "AdjBillno"))
        s = WindowsPrintTests.Menu(dbFile, Function(m) m.VourcherRcmToolStripMenuItem)
        Assert.Equal({"35"}, Values(s, "Voucher", "mno")) : Assert.Equal({"600|PMS|15|PMS|2.5", "400|PMS|10|PMS|2.5"}, Values(s, "voucherrevchargedetail", "string2"))
        s = WindowsPrintTests.Menu(dbFile, Function(m) m.MjournalEntryToolStripMenuItem)
        Assert.Equal({"M-1"}, Values(s, "Mjournal", "mno")) : Assert.Equal(3, WindowsPrintTests.Rows(s, "Mjournaldetail").Count)
    End Sub

    ''' <summary>Two receipts printed together: the second, with no Cr line, shows no balance rather than the first receipt's party's.</summary>
    <Fact>
    Public Sub MoneyReceiptsTextExportGiveAReceiptWithNoCreditLineNoBalance()
        Dim s As String = TextExport(Database(), "G_MONEY2_WIN_V7", "R1,R2", "MRT-R1,R2.txt")
        Dim bal As String() = Values(s, "Money", "CurBal")
        Assert.Equal({"R1", "R2"}, Values(s, "Money", "mno"))
        ' R1's party 104 has a balance; R2 has no Cr line, so it has none (it once showed R1's).
        Assert.NotEqual("0.00 Dr.", bal(0)) : Assert.Equal("0.00 Dr.", bal(1))
    End Sub

    ''' <summary>Two copies of a receipt to the printer: one report a copy, each with one copy label.</summary>
    <Fact>
    Public Sub TwoCopiesOfAReceiptToThePrinterPrintEachCopyOnce()
        Dim out As String = WindowsPrintTests.Print(Database(), "G_MONEY2_WIN_V7", "R1", "PRINTER", "2")
        Dim reports = out.Split({"=== report to printer PRN ==="}, StringSplitOptions.None).Skip(1).ToList()
        Assert.Equal(2, reports.Count)
        Assert.All(reports, Sub(r) Assert.Single(WindowsPrintTests.Rows(r, "Pcopymaster")))
    End Sub

    ''' <summary>Two journals printed together: the second, with no Cr line, shows no credit balance rather than the first journal's debit party's.</summary>
    <Fact>
    Public Sub JournalsTextExportGiveAJournalWithNoCreditLineNoCreditBalance()
        Dim s As String = TextExport(Database(), "G_JOURNAL1_WIN_V7", "J1,J2", "JRN-J1,J2.txt")
        Assert.Equal({"J1", "J2"}, Values(s, "Journal", "mno"))
        ' J1's Dr party 104 has a balance; J2 has no Cr line, so its credit balance is none (it once showed J1's debit party's).
        Assert.NotEqual("0.00 Dr.", Values(s, "Journal", "DrCurBal")(0)) : Assert.Equal("0.00 Dr.", Values(s, "Journal", "CurBal")(1))
    End Sub

    <Fact>
    Public Sub BillCollectionsTextExportHasTheirLinesPartiesSalesmanAndCollector()
        Dim s As String = TextExport(Database(), "G_BILLCOLL", "1,2", "BILLCOLLECTION-1,2.txt")
        Assert.Equal({"1/101", "1/102", "2/103", "2/101"}, Values(s, "BillAdjustment", "sno").Zip(Values(s, "BillAdjustment", "pcode"), Function(a, b) a & "/" & b))
        Assert.Equal({"Ravi Medicals", "Cipla Distributors", "Sun Agencies"}, Values(s, "Party", "pname"))
        Assert.Equal({"Ramesh Salesman"}, Values(s, "Salesman", "pname")) : Assert.Equal({"Suresh Collector"}, Values(s, "Collector", "pname"))
        Assert.Equal({"Ramesh Salesman"}, Values(s, "Party17", "pname")) : Assert.Equal({"Suresh Collector"}, Values(s, "Party16", "pname")) : Assert.Equal({"State Bank"}, Values(s, "Party11", "pname"))
    End Sub

    <Fact>
    Public Sub CommissionsTextExportHasTheirLines()
        Dim s As String = TextExport(Database(), "G_COMMISSION", "1,2", "COMMISSION-1,2.txt")
        Assert.Equal({"1", "2"}, Values(s, "Commission", "sno"))
        Assert.Equal({"1", "1", "2", "2"}, Values(s, "Commissiondetail", "sno"))
        Assert.Equal({"Tablets"}, Values(s, "Group", "groupname")) : Assert.Equal({"1"}, Values(s, "Pcopymaster", "Pcopyno"))
    End Sub

    <Fact>
    Public Sub ClaimsTextExportHasTheirLines()
        Dim s As String = TextExport(Database(), "G_CLAIM", "1,2", "CLAIM-1,2.txt")
        Assert.Equal({"1", "2"}, Values(s, "Claim", "Claimno"))
        Assert.Equal({"1", "1", "2", "2"}, Values(s, "Claimdetail", "Claimno"))
        Assert.Equal({"1"}, Values(s, "Pcopymaster", "Pcopyno"))
    End Sub

    <Fact>
    Public Sub SchemeCircularsTextExportHasTheirProducts()
        Dim s As String = TextExport(Database(), "G_SCHEMECIRCULAR", "1,2", "SCHEMECIRCULAR-1,2.txt")
        Assert.Equal({"April scheme", "May scheme"}, Values(s, "companyscheme", "header"))
        Assert.Equal({"1/21/10/1", "1/22/20/3", "2/21/5/1", "2/22/50/10"}, WindowsPrintTests.Rows(s, "companyschemedetail").Select(Function(r) String.Join("/", {"sno", "pno1", "quantity", "free"}.Select(Function(c) r.Single(Function(x) x.StartsWith(c & " = ")).Substring(c.Length + 3)))))
    End Sub

    <Fact>
    Public Sub PrescriptionTextExportHasItsDiagnosesMedicinesAndFee()
        Dim s As String = TextExport(Database(), "G_PRESCRIPTION", "P1", "Pres-P1.txt")
        Dim p As String() = WindowsPrintTests.Rows(s, "doctorprescription").Single()
        Assert.Contains("sno = P1", p) : Assert.Contains("MNo = 9", p) : Assert.Contains("MAmt = 300", p)
        ' The diagnoses one a line, in the one row written to Temp4.
        Dim t As String() = WindowsPrintTests.Rows(s, "Temp4").Single()
        Assert.Contains("TempField = Temperature" & vbCr & "Pulse", t) : Assert.Contains("TempField1 = 101" & vbCr & "88", t)
        Assert.Equal({"P1", "P1"}, Values(s, "medicineRecommended", "sno"))
    End Sub

    <Fact>
    Public Sub BarcodeFormatPreviewsTheLabelsWhateverTheDevice()
        ' The labels are only ever previewed, so the line goes through the menu window's Main_menu, whose viewer is read and closed.
        Dim dbFile As String = Database(True)
        Dim s As String = WindowsPrintTests.Menu(dbFile, Function(m)
                                                             Dim item As New ToolStripMenuItem
                                                             AddHandler item.Click, Sub() asModSaleInvoicePrint.Main_menu(String.Join("|PMS|", "G_BARCODE", "G_BARCODE", "1", "0", "0", "1", "TXT", "", "x", "admin", ConnectionFor(dbFile), "/tmp", "PRN"))
                                                             Return item
                                                         End Function)
        Assert.Equal({"11", "12"}, Values(s, "temp333", "sno"))
        Assert.Equal({"Alne Pharma"}, Values(s, "Company", "name"))
    End Sub
End Class
