Imports CrystalDecisions.Shared
Imports System.Data.SqlClient
Imports CrystalDecisions.CrystalReports.Engine

Partial Module asModSaleInvoicePrint

    ''' <summary>
    ''' Lists the documents adjusted against one bill. P_Type chooses the bill's table: 1 sale, 2
    ''' Transferout, 3 Credit, 4 Moneydetail, 5 Journaldetail, 6 Purchase, 7 Transferin, 8 Debit, 9
    ''' Voucherdetail. Results go only into the ByRef output arguments, one line per row separated
    ''' by Chr(13). Pass those arguments in empty, because any text they already hold is appended
    ''' to.
    ''' </summary>
    Function Sk_BillAdjustmentDetail_PMSR(ByRef P_BillNo As Object, ByRef P_Type As Integer, ByRef P_Con As ADODB.Connection, ByRef P_AdjNo As Object, ByRef P_AdjDate As Object, ByRef P_AdjGross As Object, ByRef P_AdjAmt As Object, ByRef P_AdjBalance As Object, Optional ByRef P_AdjInvno As Object = Nothing, Optional ByRef P_AdjInvdate As Object = Nothing)

        ' Rs is the one recordset for whichever branch ran. It is created just before the query
        ' opens and closed after the loop, so nothing else reuses it.
        Dim Rs As ADODB.Recordset
        ' Str ends up holding the whole UNION query for the chosen P_Type. It stays empty when
        ' P_Type is outside 1 to 9, because no branch below assigns it.
        Dim Str As String = String.Empty
        ' Each part string holds one SELECT, and a branch fills only the ones it joins. Types 1,
        ' 2, 3, 4, 6, 7 and 8 use StrUnionPart1 to StrUnionPart5. Type 9 adds StrUnionPart6. Type
        ' 5 uses StrUnionPart1 to StrUnionPart6 plus the four named parts declared here.
        Dim StrUnionPart1 As String = String.Empty
        ' StrTin is filled only in the type 5 branch, for transfer-in documents adjusted against
        ' the journal's debit side.
        Dim StrTin As String = String.Empty
        ' StrUnionPart6 is filled only by types 5 and 9: purchases for a journal, journals for a
        ' voucher.
        Dim StrUnionPart6 As String = String.Empty
        ' StrCreditNote, like StrOpening and StrJournalDr below, is filled only by the type 5
        ' debit-side parts.
        Dim StrCreditNote As String = String.Empty
        Dim StrUnionPart5 As String = String.Empty
        ' StrOpening holds the type 5 debit-side opening-balance SELECT, whose rows carry the
        ' 'O-CDT-' prefix.
        Dim StrOpening As String = String.Empty
        ' StrJournalDr holds the type 5 debit-side journal-to-journal SELECT.
        Dim StrJournalDr As String = String.Empty
        Dim StrUnionPart4 As String = String.Empty
        Dim StrUnionPart2 As String = String.Empty
        Dim StrUnionPart3 As String = String.Empty
        On Error Resume Next
        ' Doubling single quotes lets the number sit inside the quoted SQL literals below.
        ' Appending "" turns Nothing into an empty string.
        Dim BillNo As String = Replace(P_BillNo & "", "'", "''")
        ' P_Type picks one branch. Each branch builds one UNION query whose rows all share the
        ' same aliased columns. A P_Type outside 1 to 9 leaves Str empty, so only the ORDER BY
        ' text is sent, the open fails, and no output argument changes.
        If P_Type = 1 Then
            ' Each branch reads adjustvalue from both sides. Some rows have the bill as fromno;
            ' others have it as tono with Totype naming the bill's kind. The text prefix on each
            ' number marks which kind of document the row came from.
            StrUnionPart1 = "SELECT 'CDT-' + Credit.Creditno As Invno,Credit.Creditdate As Invdate,Credit.Gross As BillAmt,adjustvalue.amount As PaidAmt,Sale.Gross As Gross FROM (sale INNER JOIN adjustvalue ON sale.invno = adjustvalue.fromno) INNER JOIN credit ON adjustvalue.tono = credit.creditno Where adjustvalue.type = (1) And Sale.Invno = '" & BillNo & "'"
            ' Part1 and Part2 cover the two directions a credit note can be linked to a sale.
            ' Example: an adjustvalue row with fromno 'C5', tono 'S10', type 3 and Totype
            ' 'Distribution' appears here as 'CDT-C5' when BillNo is 'S10'.
            StrUnionPart2 = "SELECT 'CDT-' + Credit.Creditno As Invno,Credit.Creditdate As Invdate,Credit.Gross As BillAmt,adjustvalue.amount As PaidAmt,Sale.Gross As Gross FROM (sale INNER JOIN adjustvalue ON sale.invno = adjustvalue.Tono) INNER JOIN credit ON adjustvalue.Fromno = credit.creditno Where adjustvalue.type = (3) And adjustvalue.Totype = 'Distribution' And Sale.Invno = '" & BillNo & "'"
            ' The Cramount > 0 test keeps only the Moneydetail rows for the matched Mno that carry
            ' a positive credit amount.
            StrUnionPart3 = "SELECT 'MRT-' + Moneydetail.Mno As Invno,Moneydetail.mdate As Invdate,Moneydetail.cramount As BillAmt,adjustvalue.amount As PaidAmt,Sale.Gross As Gross FROM (sale INNER JOIN adjustvalue ON sale.invno = adjustvalue.fromno) INNER JOIN Moneydetail ON adjustvalue.tono = Moneydetail.mno Where adjustvalue.type = (11) And Sale.Invno = '" & BillNo & "' And Moneydetail.Cramount > (0)"
            ' This is the reverse of Part3: the receipt is fromno, type 15 with Totype
            ' 'Distribution', and the sale is tono.
            StrUnionPart4 = "SELECT 'MRT-' + Moneydetail.Mno As Invno,Moneydetail.mdate As Invdate,Moneydetail.cramount As BillAmt,adjustvalue.amount As PaidAmt,Sale.Gross As Gross FROM (sale INNER JOIN adjustvalue ON sale.invno = adjustvalue.Tono) INNER JOIN moneydetail ON adjustvalue.Fromno = Moneydetail.mno Where adjustvalue.type = (15) And adjustvalue.Totype = 'Distribution' And Sale.Invno = '" & BillNo & "' And Moneydetail.Cramount > (0)"
            ' Journals are read from one direction only: the journal is fromno with type 20, and
            ' only when its credit amount is positive.
            StrUnionPart5 = "SELECT 'JRN-' + Journaldetail.Mno As Invno,Journaldetail.mdate As Invdate,Journaldetail.cramount As BillAmt,adjustvalue.amount As PaidAmt,Sale.Gross As Gross FROM (sale INNER JOIN adjustvalue ON sale.invno = adjustvalue.Tono) INNER JOIN Journaldetail ON adjustvalue.Fromno = Journaldetail.mno Where adjustvalue.type = (20) And adjustvalue.Totype = 'Distribution' And Sale.Invno = '" & BillNo & "' And Journaldetail.Cramount > (0)"
            ' UNION, not UNION ALL, drops rows that are identical in every column. Two adjustments
            ' with the same document, date and amounts print once and count once in the running
            ' balance. Every SELECT joined here must keep the same column count, order and
            ' aliases, because the ORDER BY and the loop read these aliases.
            Str = StrUnionPart1 & " UNION " & StrUnionPart2 & " UNION " & StrUnionPart3 & " UNION " & StrUnionPart4 & " UNION " & StrUnionPart5 & ""
        ElseIf P_Type = 2 Then
            ' Transferout mirrors the sale branch. Links where the bill is fromno use type codes
            ' 31 and 32 in place of 1 and 11. Links where the bill is tono keep codes 3, 15 and 20
            ' but need Totype 'TransferOut'.
            StrUnionPart1 = "SELECT 'CDT-' + Credit.Creditno As Invno,Credit.Creditdate As Invdate,Credit.Gross As BillAmt,adjustvalue.amount As PaidAmt,Transferout.Gross As Gross FROM (Transferout INNER JOIN adjustvalue ON Transferout.invno = adjustvalue.fromno) INNER JOIN credit ON adjustvalue.tono = credit.creditno Where adjustvalue.type = (31) And Transferout.Invno = '" & BillNo & "'"
            StrUnionPart2 = "SELECT 'CDT-' + Credit.Creditno As Invno,Credit.Creditdate As Invdate,Credit.Gross As BillAmt,adjustvalue.amount As PaidAmt,Transferout.Gross As Gross FROM (Transferout INNER JOIN adjustvalue ON Transferout.invno = adjustvalue.Tono) INNER JOIN credit ON adjustvalue.Fromno = credit.creditno Where adjustvalue.type = (3) And adjustvalue.Totype = 'TransferOut' And Transferout.Invno = '" & BillNo & "'"
            ' Money receipts linked with the transfer-out as fromno use type 32, and only receipt
            ' rows with a positive credit amount count.
            StrUnionPart3 = "SELECT 'MRT-' + Moneydetail.Mno As Invno,Moneydetail.mdate As Invdate,Moneydetail.cramount As BillAmt,adjustvalue.amount As PaidAmt,Transferout.Gross As Gross FROM (Transferout INNER JOIN adjustvalue ON Transferout.invno = adjustvalue.fromno) INNER JOIN Moneydetail ON adjustvalue.tono = Moneydetail.mno Where adjustvalue.type = (32) And Transferout.Invno = '" & BillNo & "' And Moneydetail.Cramount > (0)"
            StrUnionPart4 = "SELECT 'MRT-' + Moneydetail.Mno As Invno,Moneydetail.mdate As Invdate,Moneydetail.cramount As BillAmt,adjustvalue.amount As PaidAmt,Transferout.Gross As Gross FROM (Transferout INNER JOIN adjustvalue ON Transferout.invno = adjustvalue.Tono) INNER JOIN Moneydetail ON adjustvalue.Fromno = Moneydetail.mno Where adjustvalue.type = (15) And adjustvalue.Totype = 'TransferOut' And Transferout.Invno = '" & BillNo & "' And Moneydetail.Cramount > (0)"
            StrUnionPart5 = "SELECT 'JRN-' + Journaldetail.Mno As Invno,Journaldetail.mdate As Invdate,Journaldetail.cramount As BillAmt,adjustvalue.amount As PaidAmt,Transferout.Gross As Gross FROM (Transferout INNER JOIN adjustvalue ON Transferout.invno = adjustvalue.Tono) INNER JOIN Journaldetail ON adjustvalue.Fromno = Journaldetail.mno Where adjustvalue.type = (20) And adjustvalue.Totype = 'TransferOut' And Transferout.Invno = '" & BillNo & "' And Journaldetail.Cramount > (0)"
            ' This has the same five-way union shape as type 1, so the ORDER BY on Invdate and
            ' Invno works unchanged.
            Str = StrUnionPart1 & " UNION " & StrUnionPart2 & " UNION " & StrUnionPart3 & " UNION " & StrUnionPart4 & " UNION " & StrUnionPart5 & ""
        ElseIf P_Type = 3 Then
            ' Type 3 reads the same links from the credit note's side, so one adjustment appears
            ' in both reports. Example: the row with fromno 'C5', tono 'S10' and type 3 prints
            ' here as 'SALE-S10' when BillNo is 'C5'. Gross is the credit note's own Gross.
            StrUnionPart1 = "SELECT 'SALE-' + Sale.Invno As Invno,Sale.Invdate As Invdate,Sale.Gross As BillAmt,adjustvalue.amount As PaidAmt,Credit.Gross As Gross FROM (Credit INNER JOIN adjustvalue ON adjustvalue.tono = credit.creditno) INNER JOIN Sale ON Sale.invno = adjustvalue.fromno Where adjustvalue.type = (1) And Credit.Creditno = '" & BillNo & "'"
            StrUnionPart2 = "SELECT 'SALE-' + Sale.Invno As Invno,Sale.Invdate As Invdate,Sale.Gross As BillAmt,adjustvalue.amount As PaidAmt,Credit.Gross As Gross FROM (Credit INNER JOIN adjustvalue ON adjustvalue.Fromno = credit.creditno) INNER JOIN Sale ON Sale.invno = adjustvalue.Tono Where adjustvalue.type = (3) And adjustvalue.Totype = 'Distribution' And Credit.Creditno = '" & BillNo & "'"
            ' Transfer-outs linked with type 31 (transfer-out as fromno) or type 3 with Totype
            ' 'TransferOut' (credit note as fromno) are listed with the 'TOUT-' prefix.
            StrUnionPart3 = "SELECT 'TOUT-' + Transferout.Invno As Invno,Transferout.Invdate As Invdate,Transferout.Gross As BillAmt,adjustvalue.amount As PaidAmt,Credit.Gross As Gross FROM (Credit INNER JOIN adjustvalue ON adjustvalue.tono = credit.creditno) INNER JOIN Transferout ON Transferout.invno = adjustvalue.fromno Where adjustvalue.type = (31) And Credit.Creditno = '" & BillNo & "'"
            StrUnionPart4 = "SELECT 'TOUT-' + Transferout.Invno As Invno,Transferout.Invdate As Invdate,Transferout.Gross As BillAmt,adjustvalue.amount As PaidAmt,Credit.Gross As Gross FROM (Credit INNER JOIN adjustvalue ON adjustvalue.Fromno = credit.creditno) INNER JOIN Transferout ON Transferout.invno = adjustvalue.Tono Where adjustvalue.type = (3) And adjustvalue.Totype = 'TransferOut' And Credit.Creditno = '" & BillNo & "'"
            ' Journals adjusted against a credit note are matched on type 20 or 21 with Totype
            ' 'CreditNote'. They report the journal's debit amount as BillAmt, and only rows where
            ' it is positive.
            StrUnionPart5 = "SELECT 'JRN-' + Journaldetail.Mno As Invno,Journaldetail.mdate As Invdate,Journaldetail.dramount As BillAmt,adjustvalue.amount As PaidAmt,Credit.Gross As Gross FROM (Credit INNER JOIN adjustvalue ON adjustvalue.tono = credit.creditno) INNER JOIN Journaldetail ON Journaldetail.Mno = adjustvalue.fromno Where adjustvalue.type In (20,21) And adjustvalue.Totype = 'CreditNote' And Credit.Creditno = '" & BillNo & "' And Journaldetail.dramount > (0)"
            Str = StrUnionPart1 & " UNION " & StrUnionPart2 & " UNION " & StrUnionPart3 & " UNION " & StrUnionPart4 & " UNION " & StrUnionPart5 & ""
        ElseIf P_Type = 4 Then
            ' Type 4 treats a Moneydetail number as the bill and reports its Cramount as Gross.
            ' Every part requires Cramount > 0, so a number whose matched rows have no positive
            ' credit amount returns no rows.
            StrUnionPart1 = "SELECT 'SALE-' + Sale.Invno As Invno,Sale.Invdate As Invdate,Sale.Gross As BillAmt,adjustvalue.amount As PaidAmt,Moneydetail.Cramount As Gross FROM (moneydetail INNER JOIN adjustvalue ON adjustvalue.tono = moneydetail.mno) INNER JOIN Sale ON Sale.invno = adjustvalue.fromno Where adjustvalue.type = (11) And Moneydetail.Cramount > (0) And Moneydetail.mno = '" & BillNo & "'"
            StrUnionPart2 = "SELECT 'SALE-' + Sale.Invno As Invno,Sale.Invdate As Invdate,Sale.Gross As BillAmt,adjustvalue.amount As PaidAmt,Moneydetail.Cramount As Gross FROM (moneydetail INNER JOIN adjustvalue ON adjustvalue.fromno = moneydetail.mno) INNER JOIN Sale ON Sale.invno = adjustvalue.Tono Where adjustvalue.type = (15) And adjustvalue.Totype = 'Distribution' And Moneydetail.Cramount > (0) And Moneydetail.mno = '" & BillNo & "'"
            ' Transfer-outs linked with type 32 (transfer-out as fromno) or type 15 with Totype
            ' 'TransferOut' (receipt as fromno) are listed under 'TOUT-'.
            StrUnionPart3 = "SELECT 'TOUT-' + Transferout.Invno As Invno,Transferout.Invdate As Invdate,Transferout.Gross As BillAmt,adjustvalue.amount As PaidAmt,Moneydetail.Cramount As Gross FROM (moneydetail INNER JOIN adjustvalue ON adjustvalue.tono = moneydetail.mno) INNER JOIN Transferout ON Transferout.invno = adjustvalue.fromno Where adjustvalue.type = (32) And Moneydetail.Cramount > (0) And Moneydetail.mno = '" & BillNo & "'"
            StrUnionPart4 = "SELECT 'TOUT-' + Transferout.Invno As Invno,Transferout.Invdate As Invdate,Transferout.Gross As BillAmt,adjustvalue.amount As PaidAmt,Moneydetail.Cramount As Gross FROM (moneydetail INNER JOIN adjustvalue ON adjustvalue.fromno = moneydetail.mno) INNER JOIN Transferout ON Transferout.invno = adjustvalue.Tono Where adjustvalue.type = (15) And adjustvalue.Totype = 'TransferOut' And Moneydetail.Cramount > (0) And Moneydetail.mno = '" & BillNo & "'"
            ' Opening balances are matched through no1. Only Openingbalance rows of Type
            ' 'Distribution' with a positive debit amount and adjustvalue Totype 'Opening'
            ' qualify, and they print with the 'O-DIST-' prefix.
            StrUnionPart5 = "SELECT 'O-DIST-' + Openingbalance.no1 As Invno,Openingbalance.date As Invdate,Openingbalance.dramount As BillAmt,adjustvalue.amount As PaidAmt,Moneydetail.Cramount As Gross FROM (moneydetail INNER JOIN adjustvalue ON adjustvalue.Fromno = moneydetail.mno) INNER JOIN Openingbalance ON Openingbalance.no1 = adjustvalue.Tono Where Openingbalance.dramount > (0) And Openingbalance.Type = 'Distribution' And adjustvalue.type = (15) And adjustvalue.Totype = 'Opening' And Moneydetail.Cramount > (0) And Moneydetail.mno = '" & BillNo & "'"
            ' The five parts are joined with UNION. Each part's Gross is the same receipt
            ' Cramount, so the running balance in the loop is taken against that one value.
            Str = StrUnionPart1 & " UNION " & StrUnionPart2 & " UNION " & StrUnionPart3 & " UNION " & StrUnionPart4 & " UNION " & StrUnionPart5 & ""
        ElseIf P_Type = 5 Then
            ' A journal is read from both sides. The first five parts take its rows with a
            ' positive credit amount and report cramount as Gross. The last five take its rows
            ' with a positive debit amount and report dramount as Gross.
            StrUnionPart1 = "SELECT 'SALE-' + Sale.Invno As Invno,Sale.Invdate As Invdate,Sale.Gross As BillAmt,adjustvalue.amount As PaidAmt,Journaldetail.cramount As Gross FROM (Journaldetail INNER JOIN adjustvalue ON adjustvalue.Fromno = Journaldetail.mno) INNER JOIN Sale ON Sale.invno = adjustvalue.Tono Where Journaldetail.Cramount > (0) And adjustvalue.type = (20) And adjustvalue.Totype = 'Distribution' And Journaldetail.mno = '" & BillNo & "'"
            ' Credit-side journal parts (Part1 to Part5) all start from rows where the journal is
            ' fromno and has a positive Cramount. Sales and transfer-outs are linked with type 20
            ' only.
            StrUnionPart2 = "SELECT 'TOUT-' + Transferout.Invno As Invno,Transferout.Invdate As Invdate,Transferout.Gross As BillAmt,adjustvalue.amount As PaidAmt,Journaldetail.cramount As Gross FROM (Journaldetail INNER JOIN adjustvalue ON adjustvalue.Fromno = Journaldetail.mno) INNER JOIN Transferout ON Transferout.invno = adjustvalue.Tono Where Journaldetail.Cramount > (0) And adjustvalue.type = (20) And adjustvalue.Totype = 'TransferOut' And Journaldetail.mno = '" & BillNo & "'"
            ' Credit notes, opening balances and other journals accept type 20 or 21. Sales and
            ' transfer-outs above accept 20 alone.
            StrUnionPart3 = "SELECT 'CDT-' + Credit.Creditno As Invno,Credit.Creditdate As Invdate,Credit.Gross As BillAmt,adjustvalue.amount As PaidAmt,Journaldetail.cramount As Gross FROM (Journaldetail INNER JOIN adjustvalue ON adjustvalue.Fromno = Journaldetail.mno) INNER JOIN Credit ON Credit.Creditno = adjustvalue.Tono Where Journaldetail.Cramount > (0) And ((adjustvalue.type) In (20,21)) And adjustvalue.Totype = 'CreditNote' And Journaldetail.mno = '" & BillNo & "'"
            ' Opening rows match when Totype is either 'opening' or 'openingCR'. No
            ' Openingbalance.Type filter is applied here, unlike the money-receipt and voucher
            ' branches.
            StrUnionPart4 = "SELECT 'O-DIST-' + Openingbalance.no1 As Invno,Openingbalance.date As Invdate,Openingbalance.dramount As BillAmt,adjustvalue.amount As PaidAmt,Journaldetail.cramount As Gross FROM (Journaldetail INNER JOIN adjustvalue ON adjustvalue.Fromno = Journaldetail.mno) INNER JOIN openingbalance ON openingbalance.no1 = adjustvalue.Tono Where Journaldetail.Cramount > (0) And (((adjustvalue.type) In (20,21)) AND ((adjustvalue.totype) In ('opening','openingCR'))) And Journaldetail.mno = '" & BillNo & "'"
            ' Journaldetail is joined to itself as Journaldetail_1 for journal-to-journal
            ' adjustments. Here the other journal must have a positive debit amount, while the
            ' debit-side part further down requires a positive credit amount instead.
            StrUnionPart5 = "SELECT 'JRN-' + Journaldetail_1.Mno As Invno,Journaldetail_1.mdate As Invdate,Journaldetail_1.dramount As BillAmt,adjustvalue.amount As PaidAmt,Journaldetail.cramount As Gross FROM (Journaldetail INNER JOIN adjustvalue ON adjustvalue.Fromno = Journaldetail.mno) INNER JOIN Journaldetail As Journaldetail_1 ON Journaldetail_1.mno = adjustvalue.Tono Where Journaldetail.Cramount > (0) And Journaldetail_1.dramount > (0) And ((adjustvalue.type) In (20,21)) And adjustvalue.Totype = 'Journal' And Journaldetail.mno = '" & BillNo & "'"
            ' From here the debit-side parts begin. Each needs the journal's dramount > 0 and
            ' reports it as Gross. Purchases and transfer-ins are linked with type 21 only.
            StrUnionPart6 = "SELECT 'PUR-' + Purchase.Sno As Invno,Purchase.Sdate As Invdate,Purchase.Gross As BillAmt,adjustvalue.amount As PaidAmt,Journaldetail.dramount As Gross FROM (Journaldetail INNER JOIN adjustvalue ON adjustvalue.fromno = Journaldetail.mno) INNER JOIN Purchase ON Purchase.Sno = adjustvalue.Tono Where adjustvalue.type = (21) And adjustvalue.Totype = 'Purchase' And Journaldetail.dramount > (0) And Journaldetail.mno = '" & BillNo & "'"
            ' Transfer-ins are linked by Sno with Totype 'TransferIn' and print with the 'TIN-'
            ' prefix.
            StrTin = "SELECT 'TIN-' + Transferin.Sno As Invno,Transferin.Sdate As Invdate,Transferin.Gross As BillAmt,adjustvalue.amount As PaidAmt,Journaldetail.dramount As Gross FROM (Journaldetail INNER JOIN adjustvalue ON adjustvalue.fromno = Journaldetail.mno) INNER JOIN Transferin ON Transferin.Sno = adjustvalue.Tono Where adjustvalue.type = (21) And adjustvalue.Totype = 'TransferIn' And Journaldetail.dramount > (0) And Journaldetail.mno = '" & BillNo & "'"
            StrCreditNote = "SELECT 'CDT-' + Credit.Creditno As Invno,Credit.Creditdate As Invdate,Credit.Gross As BillAmt,adjustvalue.amount As PaidAmt,Journaldetail.dramount As Gross FROM (Journaldetail INNER JOIN adjustvalue ON adjustvalue.Fromno = Journaldetail.mno) INNER JOIN Credit ON Credit.Creditno = adjustvalue.Tono Where Journaldetail.dramount > (0) And ((adjustvalue.type) In (20,21)) And adjustvalue.Totype = 'CreditNote' And Journaldetail.mno = '" & BillNo & "'"
            ' Openings on the debit side print as 'O-CDT-' and report Openingbalance.cramount as
            ' BillAmt. This sets them apart from the credit-side 'O-DIST-' rows, which report
            ' dramount.
            StrOpening = "SELECT 'O-CDT-' + Openingbalance.no1 As Invno,Openingbalance.date As Invdate,Openingbalance.cramount As BillAmt,adjustvalue.amount As PaidAmt,Journaldetail.dramount As Gross FROM (Journaldetail INNER JOIN adjustvalue ON adjustvalue.Fromno = Journaldetail.mno) INNER JOIN openingbalance ON openingbalance.no1 = adjustvalue.Tono Where Journaldetail.dramount > (0) And (((adjustvalue.type) In (20,21)) AND ((adjustvalue.totype) In ('opening','openingCR'))) And Journaldetail.mno = '" & BillNo & "'"
            ' This mirrors Part5 with the sides swapped: this journal needs a positive dramount,
            ' and the other journal (Journaldetail_1) needs a positive cramount.
            StrJournalDr = "SELECT 'JRN-' + Journaldetail_1.Mno As Invno,Journaldetail_1.mdate As Invdate,Journaldetail_1.dramount As BillAmt,adjustvalue.amount As PaidAmt,Journaldetail.dramount As Gross FROM (Journaldetail INNER JOIN adjustvalue ON adjustvalue.Fromno = Journaldetail.mno) INNER JOIN Journaldetail As Journaldetail_1 ON Journaldetail_1.mno = adjustvalue.Tono Where Journaldetail.dramount > (0) And Journaldetail_1.cramount > (0) And ((adjustvalue.type) In (20,21)) And adjustvalue.Totype = 'Journal' And Journaldetail.mno = '" & BillNo & "'"
            ' Ten SELECTs make up the union. A journal that has both positive credit and debit
            ' amounts can therefore return rows from both halves, each carrying its own Gross.
            Str = StrUnionPart1 & " UNION " & StrUnionPart2 & " UNION " & StrUnionPart3 & " UNION " & StrUnionPart4 & " UNION " & StrUnionPart5 & " UNION " & StrUnionPart6 & " UNION " & StrTin & " UNION " & StrCreditNote & " UNION " & StrOpening & " UNION " & StrJournalDr & ""
        ElseIf P_Type = 6 Then
            ' Type 6 lists what was set against a purchase: debit notes linked with type 6 or type
            ' 11, vouchers with type 7 or type 4, and journals with type 21. Every row reports the
            ' purchase's own Gross.
            StrUnionPart1 = "SELECT 'DBT-' + Debit.Creditno As Invno,Debit.Creditdate As Invdate,Debit.Gross As BillAmt,adjustvalue.amount As PaidAmt,Purchase.Gross As Gross FROM (Purchase INNER JOIN adjustvalue ON Purchase.Sno = adjustvalue.fromno) INNER JOIN Debit ON adjustvalue.tono = Debit.creditno Where adjustvalue.type = (6) And Purchase.Sno = '" & BillNo & "'"
            StrUnionPart2 = "SELECT 'CDT-' + Debit.Creditno As Invno,Debit.Creditdate As Invdate,Debit.Gross As BillAmt,adjustvalue.amount As PaidAmt,Purchase.Gross As Gross FROM (Purchase INNER JOIN adjustvalue ON Purchase.Sno = adjustvalue.Tono) INNER JOIN Debit ON adjustvalue.Fromno = Debit.creditno Where adjustvalue.type = (11) And adjustvalue.Totype = 'Purchase' And Purchase.Sno = '" & BillNo & "'"
            ' Vouchers linked with type 7 (purchase as fromno) count only when the voucher's
            ' dramount is positive. That amount is reported as BillAmt.
            StrUnionPart3 = "SELECT 'VHR-' + Voucherdetail.Mno As Invno,Voucherdetail.mdate As Invdate,Voucherdetail.dramount As BillAmt,adjustvalue.amount As PaidAmt,Purchase.Gross As Gross FROM (Purchase INNER JOIN adjustvalue ON Purchase.Sno = adjustvalue.fromno) INNER JOIN Voucherdetail ON adjustvalue.tono = Voucherdetail.mno Where adjustvalue.type = (7) And Purchase.Sno = '" & BillNo & "' And Voucherdetail.dramount > (0)"
            StrUnionPart4 = "SELECT 'VHR-' + Voucherdetail.Mno As Invno,Voucherdetail.mdate As Invdate,Voucherdetail.dramount As BillAmt,adjustvalue.amount As PaidAmt,Purchase.Gross As Gross FROM (Purchase INNER JOIN adjustvalue ON Purchase.Sno = adjustvalue.Tono) INNER JOIN Voucherdetail ON adjustvalue.Fromno = Voucherdetail.mno Where adjustvalue.type = (4) And adjustvalue.Totype = 'Purchase' And Purchase.Sno = '" & BillNo & "' And Voucherdetail.dramount > (0)"
            StrUnionPart5 = "SELECT 'JRN-' + Journaldetail.Mno As Invno,Journaldetail.mdate As Invdate,Journaldetail.cramount As BillAmt,adjustvalue.amount As PaidAmt,Purchase.Gross As Gross FROM (Purchase INNER JOIN adjustvalue ON Purchase.Sno = adjustvalue.Tono) INNER JOIN Journaldetail ON adjustvalue.Fromno = Journaldetail.mno Where adjustvalue.type = (21) And adjustvalue.Totype = 'Purchase' And Purchase.Sno = '" & BillNo & "' And Journaldetail.dramount > (0)"
            ' This is the same five-part UNION shape as the sale branch, sorted later by Invdate
            ' and Invno.
            Str = StrUnionPart1 & " UNION " & StrUnionPart2 & " UNION " & StrUnionPart3 & " UNION " & StrUnionPart4 & " UNION " & StrUnionPart5 & ""
        ElseIf P_Type = 7 Then
            ' Transferin mirrors the purchase branch. Type code 8 replaces 6 and 9 replaces 7 for
            ' links where the bill is fromno, and Totype 'TransferIn' replaces 'Purchase'.
            StrUnionPart1 = "SELECT 'DBT-' + Debit.Creditno As Invno,Debit.Creditdate As Invdate,Debit.Gross As BillAmt,adjustvalue.amount As PaidAmt,Transferin.Gross As Gross FROM (Transferin INNER JOIN adjustvalue ON Transferin.Sno = adjustvalue.fromno) INNER JOIN Debit ON adjustvalue.tono = Debit.creditno Where adjustvalue.type = (8) And Transferin.Sno = '" & BillNo & "'"
            StrUnionPart2 = "SELECT 'CDT-' + Debit.Creditno As Invno,Debit.Creditdate As Invdate,Debit.Gross As BillAmt,adjustvalue.amount As PaidAmt,Transferin.Gross As Gross FROM (Transferin INNER JOIN adjustvalue ON Transferin.Sno = adjustvalue.Tono) INNER JOIN Debit ON adjustvalue.Fromno = Debit.creditno Where adjustvalue.type = (11) And adjustvalue.Totype = 'TransferIn' And Transferin.Sno = '" & BillNo & "'"
            ' Vouchers linked with the transfer-in as fromno use type 9 and need a positive
            ' voucher dramount.
            StrUnionPart3 = "SELECT 'VHR-' + Voucherdetail.Mno As Invno,Voucherdetail.mdate As Invdate,Voucherdetail.dramount As BillAmt,adjustvalue.amount As PaidAmt,Transferin.Gross As Gross FROM (Transferin INNER JOIN adjustvalue ON Transferin.Sno = adjustvalue.fromno) INNER JOIN Voucherdetail ON adjustvalue.tono = Voucherdetail.mno Where adjustvalue.type = (9) And Transferin.Sno = '" & BillNo & "' And Voucherdetail.dramount > (0)"
            StrUnionPart4 = "SELECT 'VHR-' + Voucherdetail.Mno As Invno,Voucherdetail.mdate As Invdate,Voucherdetail.dramount As BillAmt,adjustvalue.amount As PaidAmt,Transferin.Gross As Gross FROM (Transferin INNER JOIN adjustvalue ON Transferin.Sno = adjustvalue.Tono) INNER JOIN Voucherdetail ON adjustvalue.Fromno = Voucherdetail.mno Where adjustvalue.type = (4) And adjustvalue.Totype = 'TransferIn' And Transferin.Sno = '" & BillNo & "' And Voucherdetail.dramount > (0)"
            StrUnionPart5 = "SELECT 'JRN-' + Journaldetail.Mno As Invno,Journaldetail.mdate As Invdate,Journaldetail.cramount As BillAmt,adjustvalue.amount As PaidAmt,Transferin.Gross As Gross FROM (Transferin INNER JOIN adjustvalue ON Transferin.Sno = adjustvalue.Tono) INNER JOIN Journaldetail ON adjustvalue.Fromno = Journaldetail.mno Where adjustvalue.type = (21) And adjustvalue.Totype = 'TransferIn' And Transferin.Sno = '" & BillNo & "' And Journaldetail.dramount > (0)"
            ' All five parts keep the five-column layout (Invno, Invdate, BillAmt, PaidAmt, Gross)
            ' that the loop reads.
            Str = StrUnionPart1 & " UNION " & StrUnionPart2 & " UNION " & StrUnionPart3 & " UNION " & StrUnionPart4 & " UNION " & StrUnionPart5 & ""
        ElseIf P_Type = 8 Then
            ' Here Sno and Sdate carry the prefixed internal number and date, while Invno and
            ' Invdate carry the document's own invoice number and date. The loop sends Invno to
            ' P_AdjNo and Sno to P_AdjInvno.
            StrUnionPart1 = "SELECT 'PUR-' + Purchase.Sno As Sno,Purchase.Sdate As Sdate,Purchase.Invno As Invno,Purchase.Invdate As Invdate,Purchase.Gross As BillAmt,adjustvalue.amount As PaidAmt,Debit.Gross As Gross FROM (Debit INNER JOIN adjustvalue ON adjustvalue.tono = Debit.creditno) INNER JOIN Purchase ON Purchase.Sno = adjustvalue.fromno Where adjustvalue.type = (6) And Debit.Creditno = '" & BillNo & "'"
            ' This is the reverse of Part1: the debit note is fromno, type 11 with Totype
            ' 'Purchase', and the purchase is tono.
            StrUnionPart2 = "SELECT 'PUR-' + Purchase.Sno As Sno,Purchase.Sdate As Sdate,Purchase.Invno As Invno,Purchase.Invdate As Invdate,Purchase.Gross As BillAmt,adjustvalue.amount As PaidAmt,Debit.Gross As Gross FROM (Debit INNER JOIN adjustvalue ON adjustvalue.Fromno = Debit.creditno) INNER JOIN Purchase ON Purchase.Sno = adjustvalue.Tono Where adjustvalue.type = (11) And adjustvalue.Totype = 'Purchase' And Debit.Creditno = '" & BillNo & "'"
            ' Transfer-ins use type 8 when the transfer-in is fromno, and type 11 with Totype
            ' 'TransferIn' when the debit note is fromno.
            StrUnionPart3 = "SELECT 'TIN-' + Transferin.Sno As Sno,Transferin.Sdate As Sdate,Transferin.Invno As Invno,Transferin.Invdate As Invdate,Transferin.Gross As BillAmt,adjustvalue.amount As PaidAmt,Debit.Gross As Gross FROM (Debit INNER JOIN adjustvalue ON adjustvalue.tono = Debit.creditno) INNER JOIN Transferin ON Transferin.Sno = adjustvalue.fromno Where adjustvalue.type = (8) And Debit.Creditno = '" & BillNo & "'"
            StrUnionPart4 = "SELECT 'TIN-' + Transferin.Sno As Sno,Transferin.Sdate As Sdate,Transferin.Invno As Invno,Transferin.Invdate As Invdate,Transferin.Gross As BillAmt,adjustvalue.amount As PaidAmt,Debit.Gross As Gross FROM (Debit INNER JOIN adjustvalue ON adjustvalue.Fromno = Debit.creditno) INNER JOIN Transferin ON Transferin.Sno = adjustvalue.Tono Where adjustvalue.type = (11) And adjustvalue.Totype = 'TransferIn' And Debit.Creditno = '" & BillNo & "'"
            ' Journal rows repeat the same 'JRN-' number and date in both pairs so that this
            ' SELECT keeps seven columns in the same order as the others.
            StrUnionPart5 = "SELECT 'JRN-' + Journaldetail.Mno As Sno,Journaldetail.mdate As Sdate,'JRN-' + Journaldetail.Mno As Invno,Journaldetail.mdate As Invdate,Journaldetail.cramount As BillAmt,adjustvalue.amount As PaidAmt,Debit.Gross As Gross FROM (Debit INNER JOIN adjustvalue ON adjustvalue.tono = Debit.creditno) INNER JOIN Journaldetail ON Journaldetail.Mno = adjustvalue.fromno Where adjustvalue.type In (20,21) And adjustvalue.Totype = 'DebitNote' And Debit.Creditno = '" & BillNo & "' And Journaldetail.cramount > (0)"
            ' Every part here has seven columns, so the ORDER BY below must name Sdate and Sno,
            ' which the five-column branches lack.
            Str = StrUnionPart1 & " UNION " & StrUnionPart2 & " UNION " & StrUnionPart3 & " UNION " & StrUnionPart4 & " UNION " & StrUnionPart5 & ""
        ElseIf P_Type = 9 Then
            ' Type 9 treats a Voucherdetail number as the bill. Its dramount is reported as Gross
            ' and must be positive in every part. Purchases are linked with type 7 or type 4.
            StrUnionPart1 = "SELECT 'PUR-' + Purchase.Sno As Sno,Purchase.Sdate As Sdate,Purchase.Invno As Invno,Purchase.Invdate As Invdate,Purchase.Gross As BillAmt,adjustvalue.amount As PaidAmt,Voucherdetail.dramount As Gross FROM (Voucherdetail INNER JOIN adjustvalue ON adjustvalue.tono = Voucherdetail.mno) INNER JOIN Purchase ON Purchase.Sno = adjustvalue.fromno Where adjustvalue.type = (7) And Voucherdetail.dramount > (0) And Voucherdetail.mno = '" & BillNo & "'"
            StrUnionPart2 = "SELECT 'PUR-' + Purchase.Sno As Sno,Purchase.Sdate As Sdate,Purchase.Invno As Invno,Purchase.Invdate As Invdate,Purchase.Gross As BillAmt,adjustvalue.amount As PaidAmt,Voucherdetail.dramount As Gross FROM (Voucherdetail INNER JOIN adjustvalue ON adjustvalue.fromno = Voucherdetail.mno) INNER JOIN Purchase ON Purchase.Sno = adjustvalue.Tono Where adjustvalue.type = (4) And adjustvalue.Totype = 'Purchase' And Voucherdetail.dramount > (0) And Voucherdetail.mno = '" & BillNo & "'"
            ' Transfer-ins are linked with type 9 (transfer-in as fromno) or type 4 with Totype
            ' 'TransferIn' (voucher as fromno).
            StrUnionPart3 = "SELECT 'TIN-' + Transferin.Sno As Sno,Transferin.Sdate As Sdate,Transferin.Invno As Invno,Transferin.Invdate As Invdate,Transferin.Gross As BillAmt,adjustvalue.amount As PaidAmt,Voucherdetail.dramount As Gross FROM (Voucherdetail INNER JOIN adjustvalue ON adjustvalue.tono = Voucherdetail.mno) INNER JOIN Transferin ON Transferin.Sno = adjustvalue.fromno Where adjustvalue.type = (9) And Voucherdetail.dramount > (0) And Voucherdetail.mno = '" & BillNo & "'"
            StrUnionPart4 = "SELECT 'TIN-' + Transferin.Sno As Sno,Transferin.Sdate As Sdate,Transferin.Invno As Invno,Transferin.Invdate As Invdate,Transferin.Gross As BillAmt,adjustvalue.amount As PaidAmt,Voucherdetail.dramount As Gross FROM (Voucherdetail INNER JOIN adjustvalue ON adjustvalue.fromno = Voucherdetail.mno) INNER JOIN Transferin ON Transferin.Sno = adjustvalue.Tono Where adjustvalue.type = (4) And adjustvalue.Totype = 'TransferIn' And Voucherdetail.dramount > (0) And Voucherdetail.mno = '" & BillNo & "'"
            ' Opening balances here need Openingbalance.Type 'Credit' rather than the
            ' 'Distribution' used for money receipts, yet they keep the 'O-DIST-' prefix. The
            ' number and date are repeated to fill the seven-column layout.
            StrUnionPart5 = "SELECT 'O-DIST-' + Openingbalance.no1 As Sno,Openingbalance.date As Sdate,'O-DIST-' + Openingbalance.no1 As Invno,Openingbalance.date As Invdate,Openingbalance.dramount As BillAmt,adjustvalue.amount As PaidAmt,Voucherdetail.dramount As Gross FROM (Voucherdetail INNER JOIN adjustvalue ON adjustvalue.Fromno = Voucherdetail.mno) INNER JOIN Openingbalance ON Openingbalance.no1 = adjustvalue.Tono Where Openingbalance.dramount > (0) And Openingbalance.Type = 'Credit' And adjustvalue.type = (4) And adjustvalue.Totype = 'Opening' And Voucherdetail.dramount > (0) And Voucherdetail.mno = '" & BillNo & "'"
            ' Journals are linked with type 4 and Totype 'Journal', and need a positive dramount.
            ' Their cramount is reported as BillAmt.
            StrUnionPart6 = "SELECT 'JRN-' + Journaldetail.Mno As Sno,Journaldetail.mdate As Sdate,'JRN-' + Journaldetail.Mno As Invno,Journaldetail.mdate As Invdate,Journaldetail.cramount As BillAmt,adjustvalue.amount As PaidAmt,Voucherdetail.dramount As Gross FROM (Voucherdetail INNER JOIN adjustvalue ON adjustvalue.Fromno = Voucherdetail.mno) INNER JOIN Journaldetail ON Journaldetail.Mno = adjustvalue.Tono Where adjustvalue.type = (4) And adjustvalue.Totype = 'Journal' And Voucherdetail.mno = '" & BillNo & "' And Journaldetail.dramount > (0)"
            ' Six parts are combined. Like type 8, every part has seven columns and is sorted on
            ' Sdate and Sno.
            Str = StrUnionPart1 & " UNION " & StrUnionPart2 & " UNION " & StrUnionPart3 & " UNION " & StrUnionPart4 & " UNION " & StrUnionPart5 & " UNION " & StrUnionPart6 & ""
        End If
        ' A new recordset is created on every call; it is opened on the caller's connection P_Con,
        ' which is never closed here.
        Rs = New ADODB.Recordset
        ' Types 8 and 9 select extra Sno and Sdate columns and sort on them. This test and the
        ' P_Type >= 8 test in the loop must stay in step with those two branches.
        If P_Type < 8 Then
            ' A static cursor is used so RecordCount returns the real row count. A forward-only
            ' cursor can report -1 there, which would skip the loop.
            Rs.Open(Str & " Order By Invdate,Invno", P_Con, ADODB.CursorTypeEnum.adOpenStatic)
        Else
            ' ORDER BY on a UNION sorts the combined result by the first SELECT's column names.
            ' Types 8 and 9 are therefore ordered by the internal date and then by the prefixed
            ' number, so 'PUR-' rows on one date sort before 'TIN-' rows on that date.
            Rs.Open(Str & " Order By Sdate,Sno", P_Con, ADODB.CursorTypeEnum.adOpenStatic)
        End If
        Dim I As Integer
        ' With the static cursor this is the true number of rows after the UNION has removed
        ' duplicates. With no rows it is 0 and no output argument is touched.
        I = Rs.RecordCount
        Dim Lv_Date As String
        Dim Lv_BillNo As String
        Dim Lv_BillAmt As Double
        Dim Lv_PaidAmt As Double
        Dim Lv_Gross As Double
        ' Lv_Balance starts at 0 on every call, so running totals never carry over between bills.
        Dim Lv_Balance As Double = 0
        ' Lv_RowBalance is the per-row remainder that goes to P_AdjBalance; Lv_Balance is the
        ' cumulative paid amount it is taken from.
        Dim Lv_RowBalance As Double
        ' Lv_Date1 and Lv_BillNo1 are used only for types 8 and 9, to carry the Sdate and Sno
        ' columns.
        Dim Lv_Date1 As String
        Dim Lv_BillNo1 As String
        ' When nothing matched, the loop is skipped and the caller's arguments keep whatever they
        ' held.
        If I > 0 Then
            ' Rows are read in the ORDER BY sequence, and each row's values are appended at the
            ' same position in every output argument.
            Do While Not Rs.EOF
                ' A missing number still adds a blank line, so every output argument keeps one
                ' line per row.
                If Rs.Fields("Invno").Value <> "" Then
                    ' This is the prefixed number, such as 'CDT-C5' for types 1 to 7. For types 8
                    ' and 9 it is the document's own invoice number.
                    Lv_BillNo = Rs.Fields("Invno").Value
                Else
                    Lv_BillNo = ""
                End If
                ' DBNull.Value.ToString() returns an empty string, so a null date prints blank.
                ' Dates print as two-digit day, month and year separated by slashes.
                If Not Rs.Fields("Invdate").Value.ToString = "" Then
                    ' Example: a date of 7 March 2024 prints as 07/03/24.
                    Lv_Date = Format(Rs.Fields("Invdate").Value, "dd/MM/yy")
                Else
                    Lv_Date = ""
                End If
                If Not Rs.Fields("BillAmt").Value.ToString = "" Then
                    ' Formatting to two decimals and parsing back rounds the amount, so 1234.567
                    ' becomes 1234.57. A null amount counts as 0.
                    Lv_BillAmt = CDbl(Format(Rs.Fields("BillAmt").Value, "########0.00"))
                Else
                    ' A null bill amount becomes 0 but still produces a line, so the columns stay
                    ' aligned.
                    Lv_BillAmt = CDbl("0.00")
                End If

                If Not Rs.Fields("PaidAmt").Value.ToString = "" Then
                    ' Rounded the same way as BillAmt: 99.999 becomes 100. A null paid amount adds
                    ' 0 to the running total.
                    Lv_PaidAmt = CDbl(Format(Rs.Fields("PaidAmt").Value, "########0.00"))
                Else
                    Lv_PaidAmt = CDbl("0.00")
                End If
                If Not Rs.Fields("Gross").Value.ToString = "" Then
                    ' A null Gross becomes 0, so the balance is simply minus the amount paid so
                    ' far. Example: payments of 300 then 200 print balances of -300 and -500.
                    Lv_Gross = CDbl(Format(Rs.Fields("Gross").Value, "########0.00"))
                Else
                    Lv_Gross = CDbl("0.00")
                End If
                ' Lv_Balance accumulates every row read so far. Each row's balance is therefore
                ' the bill's Gross minus everything paid up to and including that row, in the
                ' query's date order. Example: Gross 5000 with payments of 2000 and then 1500
                ' prints balances of 3000 and 1500.
                Lv_Balance = Val(Lv_Balance) + Val(Lv_PaidAmt)
                ' Example: Gross 1000 with payments of 600 and then 600 gives Lv_Balance values of
                ' 600 and 1200, which print as balances of 400 and -200. Nothing stops a balance
                ' from going below zero.
                Lv_RowBalance = Val(Lv_Gross) - Val(Lv_Balance)
                ' Rounded the same way so the printed balance has at most two decimals.
                Lv_RowBalance = CDbl(Format(Val(Lv_RowBalance), "########0.00"))
                ' The first row replaces an empty value; later rows append after a carriage
                ' return. This keeps the nth line of every output belonging to the same document.
                If P_AdjNo = "" Then
                    ' In Visual Basic, Nothing compares equal to an empty string, so an argument
                    ' passed as Nothing is also replaced on the first row.
                    P_AdjNo = Lv_BillNo
                Else
                    P_AdjNo = P_AdjNo & Chr(13) & Lv_BillNo
                End If
                If P_AdjDate = "" Then
                    P_AdjDate = Lv_Date
                Else
                    P_AdjDate = P_AdjDate & Chr(13) & Lv_Date
                End If
                If P_AdjGross = "" Then
                    ' P_AdjGross receives the adjusted document's own amount (BillAmt), not the
                    ' bill's Gross.
                    P_AdjGross = Lv_BillAmt
                Else
                    ' The first row stores a Double, and later rows turn the value into text. For
                    ' example, 1200 then 800.5 becomes "1200", a carriage return, then "800.5".
                    ' Trailing zeros are not kept.
                    P_AdjGross = P_AdjGross & Chr(13) & Lv_BillAmt
                End If
                If P_AdjAmt = "" Then
                    P_AdjAmt = Lv_PaidAmt
                Else
                    P_AdjAmt = P_AdjAmt & Chr(13) & Lv_PaidAmt
                End If
                If P_AdjBalance = "" Then
                    P_AdjBalance = Lv_RowBalance
                Else
                    P_AdjBalance = P_AdjBalance & Chr(13) & Lv_RowBalance
                End If
                ' P_AdjInvno and P_AdjInvdate are filled only for types 8 and 9; for other types
                ' they are left as passed.
                If P_Type >= 8 Then
                    ' For types 8 and 9, Sno holds the prefixed internal number, such as 'PUR-'
                    ' followed by Purchase.Sno. It becomes the nth line of P_AdjInvno.
                    If Rs.Fields("Sno").Value <> "" Then
                        Lv_BillNo1 = Rs.Fields("Sno").Value
                    Else
                        Lv_BillNo1 = ""
                    End If
                    ' Sdate is printed with the same two-digit day, month and year pattern as
                    ' Invdate.
                    If Rs.Fields("Sdate").Value <> "" Then
                        Lv_Date1 = Format(Rs.Fields("Sdate").Value, "dd/MM/yy")
                    Else
                        Lv_Date1 = ""
                    End If
                    If P_AdjInvno = "" Then
                        P_AdjInvno = Lv_BillNo1
                    Else
                        P_AdjInvno = P_AdjInvno & Chr(13) & Lv_BillNo1
                    End If
                    If P_AdjInvdate = "" Then
                        P_AdjInvdate = Lv_Date1
                    Else
                        P_AdjInvdate = P_AdjInvdate & Chr(13) & Lv_Date1
                    End If
                End If
                ' Advancing here is what lets the Do While reach EOF. Each call appends exactly
                ' one line per row to every output argument it fills.
                Rs.MoveNext()
            Loop
        End If
        ' Closed here whether or not any rows were read.
        Rs.Close()
    End Function

End Module
