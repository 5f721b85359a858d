''' <summary>Windows printing (WindowsPrintingCustom) of the EMI, commitment, LR dispatch, party inventory, letter to bank, rental billing, voucher clear date and loan prints from the start's command line.</summary>
Public Class WindowsLoanRentalTests
    ''' <summary>Parties 101 and 102, copies 1 and 2 in Pcopymaster; records 1 and 2 of each kind with two lines each; sale S1 and transfer out T1 in inventory 1's transit;
    ''' a Cr and a Dr line in money 1 and in voucher 1. Each format prints a placeholder report of the tables its function binds, in ProgramDir.</summary>
    Private Shared Function Database() As String
        ' Each entry gives the format name, its style number, the report file and the tables the
        ' format binds, with repeats kept, such as party four times for W_EMI. The style number
        ' lines up with distributionparameter's remarksstyle, as the accounts tests' update for
        ' 1502 and 5202 shows.
        Dim formats = {({"W_EMI", "6502", "WlEmi.rpt", "emi,emidetail,party,company,Pcopymaster,journal,journaldetail,party,party,party"}),
                       ({"W_COMMTT", "6602", "WlCommtt.rpt", "commtt,commttdetail,party,district,msr,company,Pcopymaster,Sale,transferout,openingbalance"}),
                       ({"W_LR", "6702", "WlLr.rpt", "LR,LRdetail,party,district,company,Pcopymaster,SaleTout,transferout,openingbalance"}),
                       ({"W_INV", "6802", "WlInv.rpt", "Inventory,Inventorydetail,TransitSale,TransitTout,Party,district,Product,Company,Pcopymaster"}),
                       ({"W_BANK", "6902", "WlBank.rpt", "bankcopy,bankcopydetail,Party,PartyDetail,sale,transferout,Company,Pcopymaster"}),
                       ({"W_RENT", "7002", "WlRent.rpt", "PropertyBill,PropertyBillProductDetails,PropertyBillDetails,PropertyMaster,PropertyBlockMaster,PropertyFlatTypeMaster,Product,stock,sale,saledetail,Company,Pcopymaster,Party,Party"}),
                       ({"W_CLEAR", "7102", "WlClear.rpt", "Clear,Cleardetail,party,money,voucher,journal,moneydetail,voucherdetail,journaldetail,company,Pcopymaster"}),
                       ({"W_ALLOT", "7202", "WlAllot.rpt", "LoanAllotment,Party,district,Party,company,Pcopymaster"}),
                       ({"W_RAISE", "7302", "WlRaise.rpt", "LoanInterest,LoanInterestDetail,LoanAllotment,Party,district,journal,journaldetail,company,Pcopymaster"}),
                       ({"W_CLUB", "7402", "WlClub.rpt", "LoanInterestClub,LoanInterestClubDetail,LoanInterest,LoanInterestDetail,LoanAllotment,Party,district,Party,company,Pcopymaster"}),
                       ({"W_CLOSER", "7502", "WlCloser.rpt", "LoanAllotment,LoanCloser,Party,district,company,Pcopymaster,Party"})}
        ' False names the reports relative to ProgramDir. Most record kinds get numbers 1 and 2,
        ' two detail rows each, so a test that asks for one number can see that the other's lines
        ' stay out. Money 1 credits 101 and debits 102, while voucher 1 debits 102 and credits
        ' 101, so each side's party name differs.
        Return FormatsDatabase(formats, False,
            "insert into party(pcode, pname) values (101, 'Ravi Medicals'), (102, 'Cipla Distributors'); insert into company(name) values ('Alne Pharma');" &
            "insert into Pcopymaster(Pcopyno, printcopy) values ('1', 1), ('2', 1); insert into district(districtno, districtname) values (1, 'Pune');" &
            "insert into emi(emino) values (1), (2); insert into emidetail(emino) values (1), (1), (2), (2);" &
            "insert into commtt(CommttNo) values (1), (2); insert into commttdetail(CommttNo) values (1), (1), (2), (2);" &
            "insert into LR(sno) values ('1'), ('2'); insert into LRdetail(sno) values ('1'), ('1'), ('2'), ('2');" &
            "insert into sale(invno, pcode) values ('S1', 101), ('S2', 102); insert into transferout(invno, pcode) values ('T1', 102);" &
            "insert into Inventory(Inventoryno) values (1), (2); insert into Inventorydetail(Inventoryno) values (1), (1), (2), (2);" &
            "insert into inventorydetailtransitsale(Inventoryno, transitinvno) values (1, 'S1'), (2, 'S2'); insert into inventorydetailtransittout(Inventoryno, transitinvno) values (1, 'T1');" &
            "insert into bankcopy(sno) values ('1'), ('2'); insert into bankcopydetail(sno) values ('1'), ('1'), ('2'), ('2');" &
            "insert into PropertyBill(sno) values ('1'), ('2'); insert into PropertyBillProductDetails(sno) values ('1'), ('1'), ('2'); insert into PropertyBillDetails(sno) values ('1'), ('2'), ('2');" &
            "insert into Clear(sno) values ('1'), ('2'); insert into Cleardetail(sno) values ('1'), ('1'), ('2'), ('2');" &
            "insert into money(mno, narration) values ('1', 'Cash received'); insert into moneydetail(mno, acctype, pcode, cramount) values ('1', 'Cr', 101, 500), ('1', 'Dr', 102, 0);" &
            "insert into voucher(mno, narration) values ('1', 'Rent paid'); insert into Voucherdetail(mno, acctype, pcode, dramount) values ('1', 'Dr', 102, 300), ('1', 'Cr', 101, 0);" &
            "insert into LoanAllotment(LoanID) values (1), (2); insert into LoanCloser(CloseID) values (1), (2);" &
            "insert into LoanInterest(srno) values ('1'), ('2'); insert into LoanInterestDetail(srno) values ('1'), ('1'), ('2'), ('2');" &
            "insert into LoanInterestClub(srno) values ('1'), ('2'); insert into LoanInterestClubDetail(srno) values ('1'), ('1'), ('2'), ('2');")
    End Function



    ''' <summary>
    ''' Asks for EMI 2 alone, so emi 1's header and its two detail rows must not appear.
    ''' </summary>
    <Fact>
    Public Sub EmiTextExportListsTheEmiAndItsLines()
        ' TextExport takes the database, the format, the comma-separated numbers and the output
        ' file name, and returns that file's text.
        Dim s As String = TextExport(Database(), "W_EMI", "2", "EMI-2.txt")
        Assert.Equal({"2"}, Values(s, "emi", "emino")) : Assert.Equal({"2", "2"}, Values(s, "emidetail", "emino"))
        ' Pcopymaster holds copies 1 and 2, both marked printcopy 1, yet only copy 1 is expected
        ' in a text export.
        Assert.Equal({"1"}, Values(s, "Pcopymaster", "Pcopyno"))
    End Sub

    <Fact>
    Public Sub CommitmentTextExportListsBothCommitmentsAndTheirLines()
        ' The comma list selects both commitments, so their headers and all four detail rows come
        ' out in number order.
        Dim s As String = TextExport(Database(), "W_COMMTT", "1,2", "CommitmentInfo-1,2.txt")
        Assert.Equal({"1", "2"}, Values(s, "commtt", "CommttNo")) : Assert.Equal({"1", "1", "2", "2"}, Values(s, "commttdetail", "CommttNo"))
    End Sub

    <Fact>
    Public Sub LrDispatchOneByOneExportsEachDispatchInItsOwnFile()
        ' The second dispatch's file is deleted first, so reading it below proves this run wrote
        ' it.
        Dim second As String = Path.Combine(ProgramDir, "LrDisPatch-2.txt")
        File.Delete(second)
        ' With oneByOne set to "1", each number goes to its own file named after it. The returned
        ' text is the first file, holding dispatch 1 only.
        Dim s As String = TextExport(Database(), "W_LR", "1,2", "LrDisPatch-1.txt", oneByOne:="1")
        Assert.Equal({"1"}, Values(s, "LR", "sno")) : Assert.Equal({"1", "1"}, Values(s, "LRdetail", "sno"))
        ' SaleTout holds every sale and transfer out, S2 included, which belongs to no dispatch.
        ' EntryType names the source table, and sales come before transfers.
        Assert.Equal({"Sale/S1", "Sale/S2", "transferout/T1"}, Values(s, "SaleTout", "EntryType").Zip(Values(s, "SaleTout", "invno"), Function(t, n) t & "/" & n))
        ' Dispatch 2's two lines land in LrDisPatch-2.txt, not in the first file.
        Assert.Equal({"2", "2"}, Values(File.ReadAllText(second), "LRdetail", "sno"))
    End Sub

    <Fact>
    Public Sub PartyInventoryTextExportListsTheInventoryAndItsTransitInvoices()
        ' Inventory 1 has transit sale S1 and transfer T1; S2 belongs to inventory 2, so each
        ' transit table must hold just inventory 1's invoice.
        Dim s As String = TextExport(Database(), "W_INV", "1", "PartyInventory-1.txt")
        Assert.Equal({"1"}, Values(s, "Inventory", "Inventoryno")) : Assert.Equal({"1", "1"}, Values(s, "Inventorydetail", "Inventoryno"))
        Assert.Equal({"S1"}, Values(s, "TransitSale", "invno")) : Assert.Equal({"T1"}, Values(s, "TransitTout", "invno"))
    End Sub

    <Fact>
    Public Sub LetterToBankTextExportListsTheLetterAndItsLines()
        ' Letter 2 only: one header and its own two detail rows.
        Dim s As String = TextExport(Database(), "W_BANK", "2", "LetterToBank-2.txt")
        Assert.Equal({"2"}, Values(s, "bankcopy", "sno")) : Assert.Equal({"2", "2"}, Values(s, "bankcopydetail", "sno"))
    End Sub

    <Fact>
    Public Sub RentalBillTextExportListsTheBillAndItsLines()
        ' Bill 2 has one product line and two bill lines, the reverse of bill 1. The row counts
        ' therefore show which bill's lines were picked.
        Dim s As String = TextExport(Database(), "W_RENT", "2", "RentalBilling-2.txt")
        Assert.Equal({"2"}, Values(s, "PropertyBill", "sno")) : Assert.Equal({"2"}, Values(s, "PropertyBillProductDetails", "sno"))
        Assert.Equal({"2", "2"}, Values(s, "PropertyBillDetails", "sno"))
    End Sub

    <Fact>
    Public Sub VoucherClearDateTextExportListsTheClearingAndTheCrAndDrLinesWithTheirParties()
        ' Money 1 has a Cr line for 101 and a Dr line for 102, and voucher 1 the opposite. One
        ' pname in each detail table means the export keeps the money Cr line and the voucher Dr
        ' line.
        Dim s As String = TextExport(Database(), "W_CLEAR", "1", "VoucherClearDate-1.txt")
        Assert.Equal({"1"}, Values(s, "Clear", "sno")) : Assert.Equal({"1", "1"}, Values(s, "Cleardetail", "sno"))
        Assert.Equal({"Ravi Medicals"}, Values(s, "moneydetail", "pname")) : Assert.Equal({"Cipla Distributors"}, Values(s, "voucherdetail", "pname"))
    End Sub

    <Fact>
    Public Sub LoanAllotmentTextExportListsTheLoan()
        ' The loan allotment table alone carries the record, keyed by LoanID.
        Assert.Equal({"2"}, Values(TextExport(Database(), "W_ALLOT", "2", "LoanAllotment-2.txt"), "LoanAllotment", "LoanID"))
    End Sub

    <Fact>
    Public Sub LoanInterestRaiseTextExportListsBothRaisesAndTheirLines()
        ' Both interest raises and their four lines, in number order.
        Dim s As String = TextExport(Database(), "W_RAISE", "1,2", "LoanInterestRaise-1,2.txt")
        Assert.Equal({"1", "2"}, Values(s, "LoanInterest", "srno")) : Assert.Equal({"1", "1", "2", "2"}, Values(s, "LoanInterestDetail", "srno"))
    End Sub

    <Fact>
    Public Sub LoanInterestClubTextExportListsTheClubAndItsLines()
        ' Club 2 alone, with its two detail rows.
        Dim s As String = TextExport(Database(), "W_CLUB", "2", "LoanClub-2.txt")
        Assert.Equal({"2"}, Values(s, "LoanInterestClub", "srno")) : Assert.Equal({"2", "2"}, Values(s, "LoanInterestClubDetail", "srno"))
    End Sub

    <Fact>
    Public Sub LoanCloserTextExportListsTheLoanAndItsClosing()
        ' The closing print binds both the allotment and its closing, each filtered to number 2.
        Dim s As String = TextExport(Database(), "W_CLOSER", "2", "LoanCloser-2.txt")
        Assert.Equal({"2"}, Values(s, "LoanAllotment", "LoanID")) : Assert.Equal({"2"}, Values(s, "LoanCloser", "CloseID"))
    End Sub

    <Fact>
    Public Sub InventoryRentalAndClearDateExportsDoNotOverwriteTheLrDispatchExport()
        ' The LR file is deleted and then written by the LR print, so its content at the end comes
        ' from this run.
        Dim lr As String = Path.Combine(ProgramDir, "LrDisPatch-1.txt")
        File.Delete(lr)
        Dim db As String = Database()
        ' Printing to TXT writes LrDisPatch-1.txt under its default name.
        WindowsPrintTests.Print(db, "W_LR", "1", "TXT")
        ' Each triple is a format, its export file name and its header table. All three are asked
        ' for number 1, the same number as the LR export, and each must yield a single header row.
        For Each f In {({"W_INV", "PartyInventory-1.txt", "Inventory"}), ({"W_RENT", "RentalBilling-1.txt", "PropertyBill"}), ({"W_CLEAR", "VoucherClearDate-1.txt", "Clear"})}
            Assert.Single(WindowsPrintTests.Rows(TextExport(db, f(0), "1", f(1)), f(2)))
        Next
        ' After the three other exports, the LR file still holds dispatch 1. Each format writes to
        ' its own file name rather than to the LR one.
        Assert.Equal({"1"}, Values(File.ReadAllText(lr), "LR", "sno"))
    End Sub

    <Fact>
    Public Sub VoucherClearDateListsThePartyMaster()
        ' The party table lists both parties in the master, not only those on clearing 1's lines.
        Assert.Equal({"Ravi Medicals", "Cipla Distributors"}, Values(TextExport(Database(), "W_CLEAR", "1", "VoucherClearDate-1.txt"), "party", "pname"))
    End Sub

    <Fact>
    Public Sub LoanAndClearDatePrintsHoldOnlyTheCopiesAskedFor()
        ' Five formats, each asked for record 1 under its default file name.
        For Each f In {({"W_CLEAR", "VoucherClearDate-1.txt"}), ({"W_ALLOT", "LoanAllotment-1.txt"}), ({"W_RAISE", "LoanInterestRaise-1.txt"}), ({"W_CLUB", "LoanClub-1.txt"}), ({"W_CLOSER", "LoanCloser-1.txt"})}
            ' Only copy 1 is expected, though both copies in Pcopymaster are marked printcopy 1.
            Assert.Equal({"1"}, Values(TextExport(Database(), f(0), "1", f(1)), "Pcopymaster", "Pcopyno"))
        Next
    End Sub
End Class
