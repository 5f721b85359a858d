' Builds one SQL query that lists every document linked to a given document through the
' adjustvalue table, runs it on the caller's ADODB connection, and appends each result row to the
' ByRef output parameters as carriage-return-separated text columns. P_Type (1 to 9) selects the
' branch, which decides which table P_BillNo is looked up in, which tables it links to, which
' adjustvalue.type codes and Totype labels count, and which column serves as the total (Gross).
' Each branch joins several SELECTs with UNION. The loop then walks the rows in date order,
' keeping a running sum of PaidAmt to give a balance per line. For P_Type 8 and 9 two more outputs
' receive the Sno and Sdate columns.
Imports ADODB

Partial Module asModSaleInvoicePrint

    ''' <summary>
    ''' P_BillNo is matched against the key column the branch picks, such as Sale.Invno,
    ''' Credit.Creditno, Moneydetail.mno or Purchase.Sno. The outputs are appended to, not reset, so
    ''' callers pass them already holding an empty string or 0. P_AdjGross, P_AdjAmt and
    ''' P_AdjBalance must not be Nothing because GetType is called on them. No return value is
    ''' assigned, so all results come back through the ByRef parameters.
    ''' </summary>
    Function Sk_BillAdjustmentDetail(ByRef P_BillNo As Object, ByRef P_Type As Integer, ByRef P_Con As ADODB.Connection, ByRef P_AdjNo As Object, ByRef P_AdjDate As Object, ByRef P_AdjGross As Object, ByRef P_AdjAmt As Object, ByRef P_AdjBalance As Object, Optional ByRef P_AdjInvno As Object = Nothing, Optional ByRef P_AdjInvdate As Object = Nothing)
        On Error GoTo err_Handler
        ' In VB.NET both names take the As Double type. P_TotPayment is declared once outside the
        ' row loop, so it carries the running sum from one row to the next.
        Dim P_balance, P_TotPayment As Double
        Dim strQry, strQry1, strQry2, strQry3, strQry4, strQry5, strQry6, strQry7, strQry8, strQry9, strnadja As String
        ' All three are Doubles, so each Format result assigned to them is turned back into a
        ' number. When they are later concatenated into the outputs, the default Double-to-text
        ' conversion is used: a field value of 250 is formatted as "250.00", stored as 250, and
        ' appended as "250".
        Dim P_PaidAmt, P_Gross, P_BillInvoiceAmt As Double
        Dim P_BillInvoiceNo, P_BillInvoiceDate As String
        Dim P_Sno, P_Sdate As String
        Dim P_nadjust As Integer

        ' If P_Type is outside 1 to 9, no branch assigns strnadja, so it stays empty and the
        ' recordset Open receives only the ORDER BY clause.
        strnadja = ""
        strQry = ""
        strQry1 = ""
        strQry2 = ""
        strQry3 = ""
        strQry4 = ""
        strQry5 = ""
        strQry6 = ""
        strQry7 = ""
        strQry8 = ""
        strQry9 = ""

        ' Doubling each single quote lets the number sit inside the quoted SQL literals below. For
        ' example, AB'1 becomes AB''1. Concatenating with "" turns a Nothing P_BillNo into an
        ' empty string before Replace runs.
        Dim P_BillNoSql As String = Replace(P_BillNo & "", "'", "''")

        ' P_BillNo is a Sale.Invno here. Each part returns the same five columns in the same order
        ' (Invno, Invdate, BillAmt, PaidAmt, Gross) so UNION can stack them, and every part takes
        ' Gross from Sale.Gross. Links are searched in both directions: some parts match the sale
        ' on adjustvalue.fromno and others on adjustvalue.tono.
        If P_Type = 1 Then
            ' Credit rows linked with adjustvalue.type 1, where the sale is the fromno side and
            ' the credit is the tono side. The 'CDT-' prefix is added to the number so rows from
            ' different tables can be told apart in the combined Invno column.
            strQry = "SELECT 'CDT-' + Credit.Creditno As Invno,Credit.Creditdate As Invdate,Credit.Gross As BillAmt,adjustvalue.amount As PaidAmt,Sale.Gross As Gross" & _
            " FROM (sale INNER JOIN adjustvalue ON sale.invno = adjustvalue.fromno) INNER JOIN credit ON adjustvalue.tono = credit.creditno" & _
            " Where adjustvalue.type = (1) And Sale.Invno = '" & P_BillNoSql & "'"

            ' The reverse direction: the credit is fromno and the sale is tono, with type 3 and
            ' Totype 'Distribution'.
            strQry2 = "SELECT 'CDT-' + Credit.Creditno As Invno,Credit.Creditdate As Invdate,Credit.Gross As BillAmt,adjustvalue.amount As PaidAmt,Sale.Gross As Gross FROM (sale INNER JOIN adjustvalue ON sale.invno = adjustvalue.Tono) INNER JOIN credit ON adjustvalue.Fromno = credit.creditno Where adjustvalue.type = (3) And adjustvalue.Totype = 'Distribution' And Sale.Invno = '" & P_BillNoSql & "'"

            ' Moneydetail rows linked by type 11 with the sale as fromno. Only rows with a
            ' positive cramount are kept.
            strQry1 = "SELECT 'MRT-' + Moneydetail.Mno As Invno,Moneydetail.mdate As Invdate,Moneydetail.cramount As BillAmt,adjustvalue.amount As PaidAmt,Sale.Gross As Gross" & _
                " FROM (sale INNER JOIN adjustvalue ON sale.invno = adjustvalue.fromno) INNER JOIN Moneydetail ON adjustvalue.tono = Moneydetail.mno" & _
                " Where adjustvalue.type = (11) And Sale.Invno = '" & P_BillNoSql & "' And Moneydetail.Cramount > (0)"

            ' The reverse Moneydetail link: type 15, Totype 'Distribution', with the sale as tono.
            strQry3 = "SELECT 'MRT-' + Moneydetail.Mno As Invno,Moneydetail.mdate As Invdate,Moneydetail.cramount As BillAmt,adjustvalue.amount As PaidAmt,Sale.Gross As Gross FROM (sale INNER JOIN adjustvalue ON sale.invno = adjustvalue.Tono) INNER JOIN moneydetail ON adjustvalue.Fromno = Moneydetail.mno Where adjustvalue.type = (15) And adjustvalue.Totype = 'Distribution' And Sale.Invno = '" & P_BillNoSql & "' And Moneydetail.Cramount > (0)"

            ' Journaldetail rows with a positive cramount that point at the sale as tono through
            ' type 20 and Totype 'Distribution'.
            strQry4 = "SELECT 'JRN-' + Journaldetail.Mno As Invno,Journaldetail.mdate As Invdate,Journaldetail.cramount As BillAmt,adjustvalue.amount As PaidAmt,Sale.Gross As Gross" & _
                " FROM (sale INNER JOIN adjustvalue ON sale.invno = adjustvalue.Tono) INNER JOIN Journaldetail ON adjustvalue.Fromno = Journaldetail.mno" & _
            " Where adjustvalue.type = (20) And adjustvalue.Totype = 'Distribution' And Sale.Invno = '" & P_BillNoSql & "' And Journaldetail.Cramount > (0)"
            ' UNION without ALL drops rows that are exactly alike across or within parts. Two
            ' links with the same document, date and amounts therefore show once, and their
            ' PaidAmt is counted once in the running balance.
            strnadja = strQry & " UNION " & strQry2 & " UNION " & strQry1 & " UNION " & strQry3 & " UNION " & strQry4 & ""
        ElseIf P_Type = 2 Then
            ' Same five-part layout as P_Type 1, with Transferout in place of Sale, P_BillNo
            ' matched against Transferout.Invno, and codes 31, 3, 32, 15 and 20, using Totype
            ' 'TransferOut' where a Totype is tested.
            strQry = "SELECT 'CDT-' + Credit.Creditno As Invno,Credit.Creditdate As Invdate,Credit.Gross As BillAmt,adjustvalue.amount As PaidAmt,Transferout.Gross As Gross" & _
            " FROM (Transferout INNER JOIN adjustvalue ON Transferout.invno = adjustvalue.fromno) INNER JOIN credit ON adjustvalue.tono = credit.creditno" & _
            " Where adjustvalue.type = (31) And Transferout.Invno = '" & P_BillNoSql & "'"

            strQry2 = "SELECT 'CDT-' + Credit.Creditno As Invno,Credit.Creditdate As Invdate,Credit.Gross As BillAmt,adjustvalue.amount As PaidAmt,Transferout.Gross As Gross FROM (Transferout INNER JOIN adjustvalue ON Transferout.invno = adjustvalue.Tono) INNER JOIN credit ON adjustvalue.Fromno = credit.creditno Where adjustvalue.type = (3) And adjustvalue.Totype = 'TransferOut' And Transferout.Invno = '" & P_BillNoSql & "'"

            strQry1 = "SELECT 'MRT-' + Moneydetail.Mno As Invno,Moneydetail.mdate As Invdate,Moneydetail.cramount As BillAmt,adjustvalue.amount As PaidAmt,Transferout.Gross As Gross" & _
               " FROM (Transferout INNER JOIN adjustvalue ON Transferout.invno = adjustvalue.fromno) INNER JOIN Moneydetail ON adjustvalue.tono = Moneydetail.mno" & _
               " Where adjustvalue.type = (32) And Transferout.Invno = '" & P_BillNoSql & "' And Moneydetail.Cramount > (0)"

            strQry3 = "SELECT 'MRT-' + Moneydetail.Mno As Invno,Moneydetail.mdate As Invdate,Moneydetail.cramount As BillAmt,adjustvalue.amount As PaidAmt,Transferout.Gross As Gross FROM (Transferout INNER JOIN adjustvalue ON Transferout.invno = adjustvalue.Tono) INNER JOIN Moneydetail ON adjustvalue.Fromno = Moneydetail.mno Where adjustvalue.type = (15) And adjustvalue.Totype = 'TransferOut' And Transferout.Invno = '" & P_BillNoSql & "' And Moneydetail.Cramount > (0)"

            strQry4 = "SELECT 'JRN-' + Journaldetail.Mno As Invno,Journaldetail.mdate As Invdate,Journaldetail.cramount As BillAmt,adjustvalue.amount As PaidAmt,Transferout.Gross As Gross" & _
               " FROM (Transferout INNER JOIN adjustvalue ON Transferout.invno = adjustvalue.Tono) INNER JOIN Journaldetail ON adjustvalue.Fromno = Journaldetail.mno" & _
           " Where adjustvalue.type = (20) And adjustvalue.Totype = 'TransferOut' And Transferout.Invno = '" & P_BillNoSql & "' And Journaldetail.Cramount > (0)"
            strnadja = strQry & " UNION " & strQry2 & " UNION " & strQry1 & " UNION " & strQry3 & " UNION " & strQry4 & ""
        ElseIf P_Type = 3 Then

            ' P_BillNo is a Credit.Creditno here, and the linked rows are the Sale and Transferout
            ' documents it is tied to, plus Journaldetail entries. Gross is Credit.Gross in every
            ' part except strQry5.
            strQry = "SELECT 'SALE-' + Sale.Invno As Invno,Sale.Invdate As Invdate,Sale.Gross As BillAmt,adjustvalue.amount As PaidAmt,Credit.Gross As Gross" & _
                " FROM (Credit INNER JOIN adjustvalue ON adjustvalue.tono = credit.creditno) INNER JOIN Sale ON Sale.invno = adjustvalue.fromno" & _
                " Where adjustvalue.type = (1) And Credit.Creditno = '" & P_BillNoSql & "'"

            strQry2 = "SELECT 'SALE-' + Sale.Invno As Invno,Sale.Invdate As Invdate,Sale.Gross As BillAmt,adjustvalue.amount As PaidAmt,Credit.Gross As Gross FROM (Credit INNER JOIN adjustvalue ON adjustvalue.Fromno = credit.creditno) INNER JOIN Sale ON Sale.invno = adjustvalue.Tono" & _
                " Where adjustvalue.type = (3) And adjustvalue.Totype = 'Distribution' And Credit.Creditno = '" & P_BillNoSql & "'"

            ' Transferout rows linked by type 31 with the transfer as fromno, prefixed 'TOUT-'.
            strQry1 = "SELECT 'TOUT-' + Transferout.Invno As Invno,Transferout.Invdate As Invdate,Transferout.Gross As BillAmt,adjustvalue.amount As PaidAmt,Credit.Gross As Gross" & _
                " FROM (Credit INNER JOIN adjustvalue ON adjustvalue.tono = credit.creditno) INNER JOIN Transferout ON Transferout.invno = adjustvalue.fromno" & _
                " Where adjustvalue.type = (31) And Credit.Creditno = '" & P_BillNoSql & "'"

            strQry3 = "SELECT 'TOUT-' + Transferout.Invno As Invno,Transferout.Invdate As Invdate,Transferout.Gross As BillAmt,adjustvalue.amount As PaidAmt,Credit.Gross As Gross FROM (Credit INNER JOIN adjustvalue ON adjustvalue.Fromno = credit.creditno) INNER JOIN Transferout ON Transferout.invno = adjustvalue.Tono" & _
                " Where adjustvalue.type = (3) And adjustvalue.Totype = 'TransferOut' And Credit.Creditno = '" & P_BillNoSql & "'"

            ' Journal links accept either type 20 or 21, but only with Totype 'CreditNote', and
            ' use the journal's dramount rather than cramount as BillAmt.
            strQry4 = "SELECT 'JRN-' + Journaldetail.Mno As Invno,Journaldetail.mdate As Invdate,Journaldetail.dramount As BillAmt,adjustvalue.amount As PaidAmt,Credit.Gross As Gross" &
             " FROM (Credit INNER JOIN adjustvalue ON adjustvalue.tono = credit.creditno) INNER JOIN Journaldetail ON Journaldetail.Mno = adjustvalue.fromno" &
             " Where adjustvalue.type In (20,21) And adjustvalue.Totype = 'CreditNote' And Credit.Creditno = '" & P_BillNoSql & "' And Journaldetail.dramount > (0)"


            ' Unlike the other parts of this branch, this one filters on Moneydetail.mno and takes
            ' Gross from Moneydetail.Cramount. It returns Openingbalance rows of Type
            ' 'Distribution' with a positive dramount, linked by type 3 and Totype 'Opening'.
            strQry5 = "SELECT 'O-DIST-' + Openingbalance.no1 As Invno,Openingbalance.date As Invdate,Openingbalance.dramount As BillAmt,adjustvalue.amount As PaidAmt,Moneydetail.Cramount As Gross" & _
             " FROM (moneydetail INNER JOIN adjustvalue ON adjustvalue.Fromno = moneydetail.mno) INNER JOIN Openingbalance ON Openingbalance.no1 = adjustvalue.Tono" & _
             " Where Openingbalance.dramount > (0) And Openingbalance.Type = 'Distribution' And adjustvalue.type = (3) And adjustvalue.Totype = 'Opening' And Moneydetail.Cramount > (0) And Moneydetail.mno = '" & P_BillNoSql & "'"

            ' Six parts are combined here, one more than in the sale and transfer-out branches.
            strnadja = strQry & " UNION " & strQry2 & " UNION " & strQry1 & " UNION " & strQry3 & " UNION " & strQry4 & _
             " UNION " & strQry5 & " "

        ElseIf P_Type = 4 Then
            ' P_BillNo is a Moneydetail.mno with a positive cramount, and that cramount is the
            ' Gross of every part. The row loop replaces it with each row's BillAmt, as the
            ' comment there describes.
            strQry = "SELECT 'SALE-' + Sale.Invno As Invno,Sale.Invdate As Invdate,Sale.Gross As BillAmt,adjustvalue.amount As PaidAmt,Moneydetail.Cramount As Gross" & _
              " FROM (moneydetail INNER JOIN adjustvalue ON adjustvalue.tono = moneydetail.mno) INNER JOIN Sale ON Sale.invno = adjustvalue.fromno" & _
              " Where adjustvalue.type = (11) And Moneydetail.Cramount > (0) And Moneydetail.mno = '" & P_BillNoSql & "'"

            strQry2 = "SELECT 'SALE-' + Sale.Invno As Invno,Sale.Invdate As Invdate,Sale.Gross As BillAmt,adjustvalue.amount As PaidAmt,Moneydetail.Cramount As Gross FROM (moneydetail INNER JOIN adjustvalue ON adjustvalue.fromno = moneydetail.mno) INNER JOIN Sale ON Sale.invno = adjustvalue.Tono" & _
                " Where adjustvalue.type = (15) And adjustvalue.Totype = 'Distribution' And Moneydetail.Cramount > (0) And Moneydetail.mno = '" & P_BillNoSql & "'"

            ' Transferout rows linked by type 32 with the transfer as fromno.
            strQry1 = "SELECT 'TOUT-' + Transferout.Invno As Invno,Transferout.Invdate As Invdate,Transferout.Gross As BillAmt,adjustvalue.amount As PaidAmt,Moneydetail.Cramount As Gross" & _
                 " FROM (moneydetail INNER JOIN adjustvalue ON adjustvalue.tono = moneydetail.mno) INNER JOIN Transferout ON Transferout.invno = adjustvalue.fromno" & _
                 " Where adjustvalue.type = (32) And Moneydetail.Cramount > (0) And Moneydetail.mno = '" & P_BillNoSql & "'"

            strQry3 = "SELECT 'TOUT-' + Transferout.Invno As Invno,Transferout.Invdate As Invdate,Transferout.Gross As BillAmt,adjustvalue.amount As PaidAmt,Moneydetail.Cramount As Gross FROM (moneydetail INNER JOIN adjustvalue ON adjustvalue.fromno = moneydetail.mno) INNER JOIN Transferout ON Transferout.invno = adjustvalue.Tono" & _
                " Where adjustvalue.type = (15) And adjustvalue.Totype = 'TransferOut' And Moneydetail.Cramount > (0) And Moneydetail.mno = '" & P_BillNoSql & "'"

            ' Openingbalance rows of Type 'Distribution' reached through type 15 and Totype
            ' 'Opening', where the money entry is the fromno side.
            strQry4 = "SELECT 'O-DIST-' + Openingbalance.no1 As Invno,Openingbalance.date As Invdate,Openingbalance.dramount As BillAmt,adjustvalue.amount As PaidAmt,Moneydetail.Cramount As Gross FROM (moneydetail INNER JOIN adjustvalue ON adjustvalue.Fromno = moneydetail.mno) INNER JOIN Openingbalance ON Openingbalance.no1 = adjustvalue.Tono" &
                " Where Openingbalance.dramount > (0) And Openingbalance.Type = 'Distribution' And adjustvalue.type = (15) And adjustvalue.Totype = 'Opening' And Moneydetail.Cramount > (0) And Moneydetail.mno = '" & P_BillNoSql & "'"

            strnadja = strQry & " UNION " & strQry2 & " UNION " & strQry1 & " UNION " & strQry3 & " UNION " & strQry4 & ""
        ElseIf P_Type = 5 Then
            ' P_BillNo is a Journaldetail.mno. The first five parts require the journal's cramount
            ' to be positive and use it as Gross. The last five (strQry5 to strQry9) require
            ' dramount to be positive and use that instead, so a journal with both amounts
            ' non-zero can return rows measured against two different totals.
            strQry = "SELECT 'SALE-' + Sale.Invno As Invno,Sale.Invdate As Invdate,Sale.Gross As BillAmt,adjustvalue.amount As PaidAmt,Journaldetail.cramount As Gross" & _
                 " FROM (Journaldetail INNER JOIN adjustvalue ON adjustvalue.Fromno = Journaldetail.mno) INNER JOIN Sale ON Sale.invno = adjustvalue.Tono" & _
                 " Where Journaldetail.Cramount > (0) And adjustvalue.type = (20) And adjustvalue.Totype = 'Distribution' And Journaldetail.mno = '" & P_BillNoSql & "'"

            strQry2 = "SELECT 'TOUT-' + Transferout.Invno As Invno,Transferout.Invdate As Invdate,Transferout.Gross As BillAmt,adjustvalue.amount As PaidAmt,Journaldetail.cramount As Gross" & _
                " FROM (Journaldetail INNER JOIN adjustvalue ON adjustvalue.Fromno = Journaldetail.mno) INNER JOIN Transferout ON Transferout.invno = adjustvalue.Tono" & _
                " Where Journaldetail.Cramount > (0) And adjustvalue.type = (20) And adjustvalue.Totype = 'TransferOut' And Journaldetail.mno = '" & P_BillNoSql & "'"

            ' Credit rows reached through type 20 or 21 with Totype 'CreditNote'.
            strQry1 = "SELECT 'CDT-' + Credit.Creditno As Invno,Credit.Creditdate As Invdate,Credit.Gross As BillAmt,adjustvalue.amount As PaidAmt,Journaldetail.cramount As Gross FROM (Journaldetail INNER JOIN adjustvalue ON adjustvalue.Fromno = Journaldetail.mno) INNER JOIN Credit ON Credit.Creditno = adjustvalue.Tono" & _
                " Where Journaldetail.Cramount > (0) And ((adjustvalue.type) In (20,21)) And adjustvalue.Totype = 'CreditNote' And Journaldetail.mno = '" & P_BillNoSql & "'"

            ' Opening balance links accept Totype 'opening' or 'openingCR'. Openingbalance.Type is
            ' not tested here, unlike the opening parts of P_Type 3 and 4.
            strQry3 = "SELECT 'O-DIST-' + Openingbalance.no1 As Invno,Openingbalance.date As Invdate,Openingbalance.dramount As BillAmt,adjustvalue.amount As PaidAmt,Journaldetail.cramount As Gross FROM (Journaldetail INNER JOIN adjustvalue ON adjustvalue.Fromno = Journaldetail.mno) INNER JOIN openingbalance ON openingbalance.no1 = adjustvalue.Tono" & _
                " Where Journaldetail.Cramount > (0) And (((adjustvalue.type) In (20,21)) AND ((adjustvalue.totype) In ('opening','openingCR'))) And Journaldetail.mno = '" & P_BillNoSql & "'"

            ' Journaldetail is joined to itself. The alias Journaldetail_1 is the target entry on
            ' the tono side, and only targets with a positive dramount are kept.
            strQry4 = "SELECT 'JRN-' + Journaldetail_1.Mno As Invno,Journaldetail_1.mdate As Invdate,Journaldetail_1.dramount As BillAmt,adjustvalue.amount As PaidAmt,Journaldetail.cramount As Gross" & _
                      " FROM (Journaldetail INNER JOIN adjustvalue ON adjustvalue.Fromno = Journaldetail.mno) INNER JOIN Journaldetail As Journaldetail_1 ON Journaldetail_1.mno = adjustvalue.Tono" & _
          " Where Journaldetail.Cramount > (0) And Journaldetail_1.dramount > (0) And ((adjustvalue.type) In (20,21)) And adjustvalue.Totype = 'Journal' And Journaldetail.mno = '" & P_BillNoSql & "'"

            ' Purchase rows reached only through type 21 with Totype 'Purchase', measured against
            ' the journal's dramount.
            strQry5 = "SELECT 'PUR-' + Purchase.Sno As Invno,Purchase.Sdate As Invdate,Purchase.Gross As BillAmt,adjustvalue.amount As PaidAmt,Journaldetail.dramount As Gross" &
                      " FROM (Journaldetail INNER JOIN adjustvalue ON adjustvalue.fromno = Journaldetail.mno) INNER JOIN Purchase ON Purchase.Sno = adjustvalue.Tono" &
                      " Where adjustvalue.type = (21) And adjustvalue.Totype = 'Purchase' And Journaldetail.dramount > (0) And Journaldetail.mno = '" & P_BillNoSql & "'"

            ' Transferin rows, with the same rule as the purchase part but with Totype
            ' 'TransferIn'.
            strQry6 = "SELECT 'TIN-' + Transferin.Sno As Invno,Transferin.Sdate As Invdate,Transferin.Gross As BillAmt,adjustvalue.amount As PaidAmt,Journaldetail.dramount As Gross" &
                      " FROM (Journaldetail INNER JOIN adjustvalue ON adjustvalue.fromno = Journaldetail.mno) INNER JOIN Transferin ON Transferin.Sno = adjustvalue.Tono" &
                      " Where adjustvalue.type = (21) And adjustvalue.Totype = 'TransferIn' And Journaldetail.dramount > (0) And Journaldetail.mno = '" & P_BillNoSql & "'"

            strQry7 = "SELECT 'CDT-' + Credit.Creditno As Invno,Credit.Creditdate As Invdate,Credit.Gross As BillAmt,adjustvalue.amount As PaidAmt,Journaldetail.dramount As Gross FROM (Journaldetail INNER JOIN adjustvalue ON adjustvalue.Fromno = Journaldetail.mno) INNER JOIN Credit ON Credit.Creditno = adjustvalue.Tono" & _
                " Where Journaldetail.dramount > (0) And ((adjustvalue.type) In (20,21)) And adjustvalue.Totype = 'CreditNote' And Journaldetail.mno = '" & P_BillNoSql & "'"

            strQry8 = "SELECT 'O-DIST-' + Openingbalance.no1 As Invno,Openingbalance.date As Invdate,Openingbalance.dramount As BillAmt,adjustvalue.amount As PaidAmt,Journaldetail.dramount As Gross FROM (Journaldetail INNER JOIN adjustvalue ON adjustvalue.Fromno = Journaldetail.mno) INNER JOIN openingbalance ON openingbalance.no1 = adjustvalue.Tono" & _
                " Where Journaldetail.dramount > (0) And (((adjustvalue.type) In (20,21)) AND ((adjustvalue.totype) In ('opening','openingCR'))) And Journaldetail.mno = '" & P_BillNoSql & "'"

            ' Mirror of strQry4 on the debit side: the source needs a positive dramount and the
            ' target journal a positive cramount.
            strQry9 = "SELECT 'JRN-' + Journaldetail_1.Mno As Invno,Journaldetail_1.mdate As Invdate,Journaldetail_1.dramount As BillAmt,adjustvalue.amount As PaidAmt,Journaldetail.dramount As Gross" & _
                      " FROM (Journaldetail INNER JOIN adjustvalue ON adjustvalue.Fromno = Journaldetail.mno) INNER JOIN Journaldetail As Journaldetail_1 ON Journaldetail_1.mno = adjustvalue.Tono" & _
          " Where Journaldetail.dramount > (0) And Journaldetail_1.cramount > (0) And ((adjustvalue.type) In (20,21)) And adjustvalue.Totype = 'Journal' And Journaldetail.mno = '" & P_BillNoSql & "'"
            ' Ten parts are combined. The running balance in the loop subtracts PaidAmt from
            ' whichever Gross each row carries, so rows from the cramount and dramount halves
            ' share one running sum.
            strnadja = strQry & " UNION " & strQry2 & " UNION " & strQry1 & " UNION " & strQry3 & " UNION " & strQry4 & " UNION " & strQry5 & " UNION " & strQry6 & " UNION " & strQry7 & " UNION " & strQry8 & " UNION " & strQry9 & ""
        ElseIf P_Type = 6 Then
            ' P_BillNo is a Purchase.Sno, and Purchase.Gross is the Gross of every part. Linked
            ' documents are Debit rows, Voucherdetail rows with a positive dramount and
            ' Journaldetail rows.
            strQry = "SELECT 'DBT-' + Debit.Creditno As Invno,Debit.Creditdate As Invdate,Debit.Gross As BillAmt,adjustvalue.amount As PaidAmt,Purchase.Gross As Gross" & _
             " FROM (Purchase INNER JOIN adjustvalue ON Purchase.Sno = adjustvalue.fromno) INNER JOIN Debit ON adjustvalue.tono = Debit.creditno" & _
             " Where adjustvalue.type = (6) And Purchase.Sno = '" & P_BillNoSql & "'"

            strQry2 = "SELECT 'CDT-' + Debit.Creditno As Invno,Debit.Creditdate As Invdate,Debit.Gross As BillAmt,adjustvalue.amount As PaidAmt,Purchase.Gross As Gross FROM (Purchase INNER JOIN adjustvalue ON Purchase.Sno = adjustvalue.Tono) INNER JOIN Debit ON adjustvalue.Fromno = Debit.creditno" & _
                " Where adjustvalue.type = (11) And adjustvalue.Totype = 'Purchase' And Purchase.Sno = '" & P_BillNoSql & "'"

            ' Voucherdetail rows linked by type 7 with the purchase as fromno, prefixed 'VHR-'.
            strQry1 = "SELECT 'VHR-' + Voucherdetail.Mno As Invno,Voucherdetail.mdate As Invdate,Voucherdetail.dramount As BillAmt,adjustvalue.amount As PaidAmt,Purchase.Gross As Gross" & _
                 " FROM (Purchase INNER JOIN adjustvalue ON Purchase.Sno = adjustvalue.fromno) INNER JOIN Voucherdetail ON adjustvalue.tono = Voucherdetail.mno" & _
                 " Where adjustvalue.type = (7) And Purchase.Sno = '" & P_BillNoSql & "' And Voucherdetail.dramount > (0)"

            strQry3 = "SELECT 'VHR-' + Voucherdetail.Mno As Invno,Voucherdetail.mdate As Invdate,Voucherdetail.dramount As BillAmt,adjustvalue.amount As PaidAmt,Purchase.Gross As Gross FROM (Purchase INNER JOIN adjustvalue ON Purchase.Sno = adjustvalue.Tono) INNER JOIN Voucherdetail ON adjustvalue.Fromno = Voucherdetail.mno" & _
                " Where adjustvalue.type = (4) And adjustvalue.Totype = 'Purchase' And Purchase.Sno = '" & P_BillNoSql & "' And Voucherdetail.dramount > (0)"

            ' Journal links use type 21 and Totype 'Purchase'. The filter is on the journal's
            ' dramount while cramount is shown as BillAmt.
            strQry4 = "SELECT 'JRN-' + Journaldetail.Mno As Invno,Journaldetail.mdate As Invdate,Journaldetail.cramount As BillAmt,adjustvalue.amount As PaidAmt,Purchase.Gross As Gross" & _
                " FROM (Purchase INNER JOIN adjustvalue ON Purchase.Sno = adjustvalue.Tono) INNER JOIN Journaldetail ON adjustvalue.Fromno = Journaldetail.mno" & _
                " Where adjustvalue.type = (21) And adjustvalue.Totype = 'Purchase' And Purchase.Sno = '" & P_BillNoSql & "' And Journaldetail.dramount > (0)"
            strnadja = strQry & " UNION " & strQry2 & " UNION " & strQry1 & " UNION " & strQry3 & " UNION " & strQry4 & ""
        ElseIf P_Type = 7 Then

            ' Same layout as P_Type 6, for a Transferin.Sno, with codes 8, 11, 9, 4 and 21 and
            ' Totype 'TransferIn'.
            strQry = "SELECT 'DBT-' + Debit.Creditno As Invno,Debit.Creditdate As Invdate,Debit.Gross As BillAmt,adjustvalue.amount As PaidAmt,Transferin.Gross As Gross" & _
             " FROM (Transferin INNER JOIN adjustvalue ON Transferin.Sno = adjustvalue.fromno) INNER JOIN Debit ON adjustvalue.tono = Debit.creditno" & _
             " Where adjustvalue.type = (8) And Transferin.Sno = '" & P_BillNoSql & "'"

            strQry2 = "SELECT 'CDT-' + Debit.Creditno As Invno,Debit.Creditdate As Invdate,Debit.Gross As BillAmt,adjustvalue.amount As PaidAmt,Transferin.Gross As Gross FROM (Transferin INNER JOIN adjustvalue ON Transferin.Sno = adjustvalue.Tono) INNER JOIN Debit ON adjustvalue.Fromno = Debit.creditno" & _
                " Where adjustvalue.type = (11) And adjustvalue.Totype = 'TransferIn' And Transferin.Sno = '" & P_BillNoSql & "'"

            strQry1 = "SELECT 'VHR-' + Voucherdetail.Mno As Invno,Voucherdetail.mdate As Invdate,Voucherdetail.dramount As BillAmt,adjustvalue.amount As PaidAmt,Transferin.Gross As Gross" & _
                 " FROM (Transferin INNER JOIN adjustvalue ON Transferin.Sno = adjustvalue.fromno) INNER JOIN Voucherdetail ON adjustvalue.tono = Voucherdetail.mno" & _
                 " Where adjustvalue.type = (9) And Transferin.Sno = '" & P_BillNoSql & "' And Voucherdetail.dramount > (0)"

            strQry3 = "SELECT 'VHR-' + Voucherdetail.Mno As Invno,Voucherdetail.mdate As Invdate,Voucherdetail.dramount As BillAmt,adjustvalue.amount As PaidAmt,Transferin.Gross As Gross FROM (Transferin INNER JOIN adjustvalue ON Transferin.Sno = adjustvalue.Tono) INNER JOIN Voucherdetail ON adjustvalue.Fromno = Voucherdetail.mno" &
                " Where adjustvalue.type = (4) And adjustvalue.Totype = 'TransferIn' And Transferin.Sno = '" & P_BillNoSql & "' And Voucherdetail.dramount > (0)"

            strQry4 = "SELECT 'JRN-' + Journaldetail.Mno As Invno,Journaldetail.mdate As Invdate,Journaldetail.cramount As BillAmt,adjustvalue.amount As PaidAmt,Transferin.Gross As Gross" & _
                " FROM (Transferin INNER JOIN adjustvalue ON Transferin.Sno = adjustvalue.Tono) INNER JOIN Journaldetail ON adjustvalue.Fromno = Journaldetail.mno" & _
                " Where adjustvalue.type = (21) And adjustvalue.Totype = 'TransferIn' And Transferin.Sno = '" & P_BillNoSql & "' And Journaldetail.dramount > (0)"
            strnadja = strQry & " UNION " & strQry2 & " UNION " & strQry1 & " UNION " & strQry3 & " UNION " & strQry4 & ""
        ElseIf P_Type = 8 Then
            ' P_BillNo is a Debit.Creditno here. From this branch on, each part returns seven
            ' columns: Sno and Sdate are added ahead of Invno and Invdate, and the ordering and
            ' the P_AdjInvno and P_AdjInvdate outputs rely on them.
            strQry = "SELECT " &
                      "'PUR-' + Purchase.Sno As Sno," &
                      "Purchase.Sdate As Sdate," &
                      "Purchase.Invno As Invno," &
                      "Purchase.Invdate As Invdate," &
                      "Purchase.Gross As BillAmt," &
                      "adjustvalue.amount As PaidAmt," &
                      "Debit.Gross As Gross" &
                      " FROM (Debit INNER JOIN adjustvalue ON adjustvalue.tono = Debit.creditno) INNER JOIN Purchase ON Purchase.Sno = adjustvalue.fromno" &
                      " Where adjustvalue.type = (6) And Debit.Creditno = '" & P_BillNoSql & "'"

            strQry2 = "SELECT 'PUR-' + Purchase.Sno As Sno,Purchase.Sdate As Sdate,Purchase.Invno As Invno,Purchase.Invdate As Invdate,Purchase.Gross As BillAmt,adjustvalue.amount As PaidAmt,Debit.Gross As Gross FROM (Debit INNER JOIN adjustvalue ON adjustvalue.Fromno = Debit.creditno) INNER JOIN Purchase ON Purchase.Sno = adjustvalue.Tono" & _
                " Where adjustvalue.type = (11) And adjustvalue.Totype = 'Purchase' And Debit.Creditno = '" & P_BillNoSql & "'"

            ' Transferin rows linked by type 8 with the transfer as fromno, prefixed 'TIN-'.
            strQry1 = "SELECT 'TIN-' + Transferin.Sno As Sno,Transferin.Sdate As Sdate,Transferin.Invno As Invno,Transferin.Invdate As Invdate,Transferin.Gross As BillAmt,adjustvalue.amount As PaidAmt,Debit.Gross As Gross FROM (Debit INNER JOIN adjustvalue ON adjustvalue.tono = Debit.creditno) INNER JOIN Transferin ON Transferin.Sno = adjustvalue.fromno" &
                " Where adjustvalue.type = (8) And Debit.Creditno = '" & P_BillNoSql & "'"

            strQry3 = "SELECT 'TIN-' + Transferin.Sno As Sno,Transferin.Sdate As Sdate,Transferin.Invno As Invno,Transferin.Invdate As Invdate,Transferin.Gross As BillAmt,adjustvalue.amount As PaidAmt,Debit.Gross As Gross FROM (Debit INNER JOIN adjustvalue ON adjustvalue.Fromno = Debit.creditno) INNER JOIN Transferin ON Transferin.Sno = adjustvalue.Tono" & _
                " Where adjustvalue.type = (11) And adjustvalue.Totype = 'TransferIn' And Debit.Creditno = '" & P_BillNoSql & "'"

            ' A journal entry has no separate supplier invoice number or date, so its Mno and
            ' mdate fill both the Sno/Sdate and the Invno/Invdate pairs, keeping the seven-column
            ' shape the UNION needs.
            strQry4 = "SELECT 'JRN-' + Journaldetail.Mno As Sno,Journaldetail.mdate As Sdate," & _
                "'JRN-' + Journaldetail.Mno As Invno,Journaldetail.mdate As Invdate," &
                "Journaldetail.cramount As BillAmt," &
                "adjustvalue.amount As PaidAmt,Debit.Gross As Gross" & _
                " FROM (Debit INNER JOIN adjustvalue ON adjustvalue.tono = Debit.creditno) INNER JOIN Journaldetail ON Journaldetail.Mno = adjustvalue.fromno" & _
                " Where adjustvalue.type In (20,21) And adjustvalue.Totype = 'DebitNote' And Debit.Creditno = '" & P_BillNoSql & "' And Journaldetail.cramount > (0)"

            strnadja = strQry & " UNION " & strQry2 & " UNION " & strQry1 & " UNION " & strQry3 & " UNION " & strQry4 & ""
        ElseIf P_Type = 9 Then
            ' P_BillNo is a Voucherdetail.mno with a positive dramount, and that dramount is the
            ' Gross of every part.
            strQry = "SELECT 'PUR-' + Purchase.Sno As Sno,Purchase.Sdate As Sdate,Purchase.Invno As Invno,Purchase.Invdate As Invdate,Purchase.Gross As BillAmt,adjustvalue.amount As PaidAmt,Voucherdetail.dramount As Gross" &
                          " FROM (Voucherdetail INNER JOIN adjustvalue ON adjustvalue.tono = Voucherdetail.mno) INNER JOIN Purchase ON Purchase.Sno = adjustvalue.fromno" &
                          " Where adjustvalue.type = (7) And Voucherdetail.dramount > (0) And Voucherdetail.mno = '" & P_BillNoSql & "'"

            strQry2 = "SELECT 'PUR-' + Purchase.Sno As Sno,Purchase.Sdate As Sdate,Purchase.Invno As Invno,Purchase.Invdate As Invdate,Purchase.Gross As BillAmt,adjustvalue.amount As PaidAmt,Voucherdetail.dramount As Gross FROM (Voucherdetail INNER JOIN adjustvalue ON adjustvalue.fromno = Voucherdetail.mno) INNER JOIN Purchase ON Purchase.Sno = adjustvalue.Tono" &
                " Where adjustvalue.type = (4) And adjustvalue.Totype = 'Purchase' And Voucherdetail.dramount > (0) And Voucherdetail.mno = '" & P_BillNoSql & "'"

            strQry1 = "SELECT 'TIN-' + Transferin.Sno As Sno,Transferin.Sdate As Sdate,Transferin.Invno As Invno,Transferin.Invdate As Invdate,Transferin.Gross As BillAmt,adjustvalue.amount As PaidAmt,Voucherdetail.dramount As Gross FROM (Voucherdetail INNER JOIN adjustvalue ON adjustvalue.tono = Voucherdetail.mno) INNER JOIN Transferin ON Transferin.Sno = adjustvalue.fromno" &
                " Where adjustvalue.type = (9) And Voucherdetail.dramount > (0) And Voucherdetail.mno = '" & P_BillNoSql & "'"

            strQry3 = "SELECT 'TIN-' + Transferin.Sno As Sno,Transferin.Sdate As Sdate,Transferin.Invno As Invno,Transferin.Invdate As Invdate,Transferin.Gross As BillAmt,adjustvalue.amount As PaidAmt,Voucherdetail.dramount As Gross FROM (Voucherdetail INNER JOIN adjustvalue ON adjustvalue.fromno = Voucherdetail.mno) INNER JOIN Transferin ON Transferin.Sno = adjustvalue.Tono" &
                " Where adjustvalue.type = (4) And adjustvalue.Totype = 'TransferIn' And Voucherdetail.dramount > (0) And Voucherdetail.mno = '" & P_BillNoSql & "'"

            ' Openingbalance rows of Type 'Credit', linked by type 4 and Totype 'Opening', repeat
            ' their number and date in both column pairs so this part matches the others.
            strQry4 = "SELECT 'O-DIST-' + Openingbalance.no1 As Sno,Openingbalance.date As Sdate," &
                               "'O-DIST-' + Openingbalance.no1 As Invno,Openingbalance.date As Invdate," &
                               "Openingbalance.dramount As BillAmt,adjustvalue.amount As PaidAmt,Voucherdetail.dramount As Gross FROM (Voucherdetail INNER JOIN adjustvalue ON adjustvalue.Fromno = Voucherdetail.mno) INNER JOIN Openingbalance ON Openingbalance.no1 = adjustvalue.Tono" &
                               " Where Openingbalance.dramount > (0) And Openingbalance.Type = 'Credit' And adjustvalue.type = (4) And adjustvalue.Totype = 'Opening' And Voucherdetail.dramount > (0) And Voucherdetail.mno = '" & P_BillNoSql & "'"

            ' Journal entries that the voucher points to as tono through type 4 and Totype
            ' 'Journal', kept only when their dramount is positive.
            strQry5 = "SELECT 'JRN-' + Journaldetail.Mno As Sno,Journaldetail.mdate As Sdate," & _
                                           "'JRN-' + Journaldetail.Mno As Invno,Journaldetail.mdate As Invdate," & _
                                         "Journaldetail.cramount As BillAmt," & _
                                         "adjustvalue.amount As PaidAmt,Voucherdetail.dramount As Gross" & _
                                         " FROM (Voucherdetail INNER JOIN adjustvalue ON adjustvalue.Fromno = Voucherdetail.mno) INNER JOIN Journaldetail ON Journaldetail.Mno = adjustvalue.Tono" & _
                                         " Where adjustvalue.type = (4) And adjustvalue.Totype = 'Journal' And Voucherdetail.mno = '" & P_BillNoSql & "' And Journaldetail.dramount > (0)"

            ' Six parts are combined for this branch.
            strnadja = strQry & " UNION " & strQry2 & " UNION " & strQry1 & " UNION " & strQry3 & " UNION " & strQry4 & " UNION " & strQry5 & ""
        End If

        ' A static cursor is opened so that RecordCount returns the real number of rows. A
        ' forward-only cursor would report -1.
        Dim P_Rs As New ADODB.Recordset
        ' The ORDER BY applies to the whole UNION and uses the output column aliases. Branches 1
        ' to 7 have no Sno or Sdate column, so they sort by Invdate and then Invno. The sort order
        ' is the order the running balance is accumulated in.
        If P_Type < 8 Then
            P_Rs.Open(strnadja & " Order By Invdate,Invno", P_Con, ADODB.CursorTypeEnum.adOpenStatic)
        Else
            P_Rs.Open(strnadja & " Order By Sdate,Sno", P_Con, ADODB.CursorTypeEnum.adOpenStatic)
        End If
        ' When the query finds no rows, the loop is skipped and every output keeps the value the
        ' caller passed in.
        P_nadjust = P_Rs.RecordCount
        If P_nadjust > 0 Then
            Do Until P_Rs.EOF = True
                ' ToString on a database null gives an empty string, so null columns fall to the
                ' else branches instead of raising an error.
                If P_Rs.Fields("Invno").Value.ToString <> "" Then
                    P_BillInvoiceNo = P_Rs.Fields("Invno").Value
                Else
                    P_BillInvoiceNo = ""
                End If
                If P_Rs.Fields("Invdate").Value.ToString <> "" Then
                    ' Dates are written as day/month/two-digit year.
                    P_BillInvoiceDate = Format(P_Rs.Fields("Invdate").Value, "dd/MM/yy")
                Else
                    P_BillInvoiceDate = ""
                End If
                If P_Rs.Fields("BillAmt").Value.ToString <> "" Then
                    ' The formatted text is turned back into a Double when it is assigned. A null
                    ' BillAmt gives "0.00", which becomes 0.
                    P_BillInvoiceAmt = Format(P_Rs.Fields("BillAmt").Value, "########0.00")
                Else
                    P_BillInvoiceAmt = "0.00"
                End If

                If P_Rs.Fields("PaidAmt").Value.ToString <> "" Then
                    P_PaidAmt = Format(P_Rs.Fields("PaidAmt").Value, "########0.00")
                Else
                    P_PaidAmt = "0.00"
                End If

                ' For P_Type 4 the balance is worked from each row's BillAmt rather than from the
                ' Gross column, less that row's PaidAmt alone.
                If P_Type = 4 Then
                    P_TotPayment = 0
                    ' Reads the same BillAmt column as above, through a lower-case field name,
                    ' since ADO field lookup by name ignores case.
                    If P_Rs.Fields("billamt").Value.ToString <> "" Then
                        P_Gross = Format(P_Rs.Fields("billamt").Value, "########0.00")
                    Else
                        P_Gross = "0.00"
                    End If
                Else
                    If P_Rs.Fields("Gross").Value.ToString <> "" Then
                        P_Gross = Format(P_Rs.Fields("Gross").Value, "########0.00")
                    Else
                        P_Gross = "0.00"
                    End If
                End If

                ' The balance depends on row order. Except for P_Type 4, P_TotPayment sums PaidAmt
                ' over this row and all earlier ones, and each line shows Gross minus that sum. Example: with Gross
                ' 1000 and payments of 300 then 200, the balances read 700 then 500.
                P_TotPayment = Val(P_TotPayment) + Val(P_PaidAmt)
                P_balance = Val(P_Gross) - Val(P_TotPayment)
                ' Formatting and assigning back to a Double rounds the balance to two decimals.
                ' For example, 0.1 + 0.2 becomes 0.3 exactly.
                P_balance = Format(Val(P_balance), "########0.00")

                ' The first row sets the output, and each later row adds a carriage return and its
                ' value. The outputs therefore hold one line per row, and line n of each output
                ' belongs to the same result row.
                If P_AdjNo = "" Then
                    P_AdjNo = P_BillInvoiceNo
                Else
                    P_AdjNo = P_AdjNo & Chr(13) & P_BillInvoiceNo
                End If

                ' Built the same way as P_AdjNo, so the dates line up line by line with the
                ' numbers.
                If P_AdjDate = "" Then
                    P_AdjDate = P_BillInvoiceDate
                Else
                    P_AdjDate = P_AdjDate & Chr(13) & P_BillInvoiceDate
                End If


                ' These three outputs may arrive as either a Double or a String, and GetType needs
                ' a value that is not Nothing. As a Double, 0 counts as empty, so for P_AdjGross and
                ' P_AdjAmt a first value of 0 is replaced by the next row instead of being kept.
                ' After one row those two hold a Double and P_AdjBalance holds a String; from the
                ' second row on all three hold a String.
                If P_AdjGross.GetType.Name = "Double" Then
                    If P_AdjGross = 0 Then
                        P_AdjGross = P_BillInvoiceAmt
                    Else
                        P_AdjGross = P_AdjGross & Chr(13) & P_BillInvoiceAmt
                    End If
                Else
                    If P_AdjGross = "" Then
                        P_AdjGross = P_BillInvoiceAmt
                    Else
                        P_AdjGross = P_AdjGross & Chr(13) & P_BillInvoiceAmt
                    End If
                End If

                ' Holds the PaidAmt of each row, in the same line order as P_AdjNo.
                If P_AdjAmt.GetType.Name = "Double" Then
                    If P_AdjAmt = 0 Then
                        P_AdjAmt = P_PaidAmt
                    Else
                        P_AdjAmt = P_AdjAmt & Chr(13) & P_PaidAmt
                    End If
                Else
                    If P_AdjAmt = "" Then
                        P_AdjAmt = P_PaidAmt
                    Else
                        P_AdjAmt = P_AdjAmt & Chr(13) & P_PaidAmt
                    End If
                End If

                If P_AdjBalance.GetType.Name = "Double" Then
                    If P_AdjBalance = 0 Then
                        ' CStr of the Double balance uses default formatting, so a balance of 700
                        ' is stored as "700", not "700.00".
                        P_AdjBalance = CStr(P_balance)
                    Else
                        P_AdjBalance = P_AdjBalance & Chr(13) & P_balance
                    End If
                Else
                    If P_AdjBalance = "" Then
                        P_AdjBalance = CStr(P_balance)
                    Else
                        P_AdjBalance = P_AdjBalance & Chr(13) & P_balance
                    End If
                End If
                ' Only branches 8 and 9 return Sno and Sdate columns. For the other types, reading
                ' these fields would fail, so this block is limited to them.
                If P_Type >= 8 Then
                    If P_Rs.Fields("Sno").Value <> "" Then
                        P_Sno = P_Rs.Fields("Sno").Value
                    Else
                        P_Sno = ""
                    End If
                    If P_Rs.Fields("Sdate").Value.ToString <> "" Then
                        P_Sdate = Format(P_Rs.Fields("Sdate").Value, "dd/MM/yy")
                    Else
                        P_Sdate = ""
                    End If
                    ' These optional outputs default to Nothing and are only filled for P_Type 8
                    ' and 9. They gain one line per row, in step with P_AdjNo and P_AdjDate.
                    If P_AdjInvno = "" Then
                        P_AdjInvno = P_Sno
                    Else
                        P_AdjInvno = P_AdjInvno & Chr(13) & P_Sno
                    End If

                    If P_AdjInvdate = "" Then
                        P_AdjInvdate = P_Sdate
                    Else
                        P_AdjInvdate = P_AdjInvdate & Chr(13) & P_Sdate
                    End If
                End If
                ' Without MoveNext, EOF would never become True and the loop would not end.
                P_Rs.MoveNext()
            Loop
        End If
        ' Only the recordset is closed here. The connection belongs to the caller and stays open.
        P_Rs.Close()
        ' Leaving the function here keeps the normal path from running into the error handler
        ' below.
        Exit Function

err_Handler:
        ' Every error in the function goes to this point, and its description is shown in a
        ' message box.
        MsgBox(Err.Description, MsgBoxStyle.OkOnly)
        ' Resume Next continues with the statement after the one that raised the error, so the
        ' function does not stop after one error, and each later failing statement shows its own
        ' message.
        Resume Next
    End Function
End Module
