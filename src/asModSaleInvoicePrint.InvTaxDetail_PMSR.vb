' Rebuilds the per-account tax summary in table Invtaxdetail for one document, chosen by P_Type
' from sales, transfers, purchases, credit and debit notes, samples, challans, packs, quotations,
' replacements and purchase orders. It first deletes that document's existing summary rows. It
' then reads the document's lines joined to every Taxplan component of their tax plan and computes
' a taxable base and a tax amount for each component row. Both amounts are added into the
' Invtaxdetail row for that component's ledger account, which is created on first use. A running
' tax total carried between consecutive rows of the same line and plan lets a later component be
' charged on earlier components' tax.
Imports ADODB
Partial Module asModSaleInvoicePrint

    ''' <summary>
    ''' P_Type picks the document tables, from 1 to 13, and reverse_Chg matters only when P_Type is
    ''' 3. P_Invno is matched as quoted text for most types, but as a number through Val for types
    ''' 7, 11, 12 and 13. P_Con must be an open ADO connection; the SQL uses Access functions such
    ''' as Val and Delete *.
    ''' </summary>
    Public Function SK_InvTaxDetail_PMSR(ByRef P_Invno As Object, ByRef P_Con As ADODB.Connection, Optional ByRef P_Type As Integer = 0, Optional ByRef reverse_Chg As Short = 0) As Object
        Dim rs As ADODB.Recordset
        Dim Rs1 As ADODB.Recordset
        Dim SumTaxOnAmt As Object
        Dim TotTaxAmt As Double
        Dim TaxAmt As Double

        Dim Accname As String
        Dim Accno As String
        Dim Code As String
        ' Temp is the current row's line key and Temp1 the previous row's. When the two differ, a
        ' new tax chain starts.
        Dim Temp As String
        Dim Temp1 As String

        ' Per1 and Per are the current and previous row's tax plan names. A change here also
        ' starts a new chain.
        Dim Per1 As String
        Dim Per As String
        Dim TaxPercent As Double
        Dim TaxOnAmt As Double
        ' Running sum of the tax computed so far in the current chain. The next component adds it
        ' to its base, or uses it as its whole base.
        Dim TempSur As Double
        Dim OBtax As Double
        Dim TotGross As Double
        Dim Rate As Double
        Dim Mrp As Double
        Dim Qty As Double
        Dim Free As Double
        Dim Scheme As Double
        Dim Rate1 As Double
        Dim DisPercent As Double
        Dim DisAmt As Double
        ' Abatement percent from the tax plan, taken off the base before tax is applied.
        Dim LessPerOnAmt As Double

        Dim TaxAmt1 As Double
        Dim TaxOnAmt1 As Double
        Dim BatchNum As String
        Dim sql As String = String.Empty
        Dim InvnoSql As String
        Dim TaxAmtBfrLess As Double
        Dim COLBfrLess As Double
        Dim UPDPer As Double
        ' Amount abated from the base, worked out from LessPerOnAmt.
        Dim TaxOnAmtOrg As Double

        ' Any failing statement is skipped and the next one runs. A failed delete is raised to the
        ' caller; row values are cleared at the top of the loop, so a failed read gives 0 or blank,
        ' not the previous row's value.
        On Error Resume Next

        ' Doubles single quotes so the number can sit inside the quoted SQL literals below.
        ' Example: O'1 becomes O''1.
        InvnoSql = Replace(CStr(P_Invno), "'", "''")

        ' Every query returns one row per product, batch, rate, MRP and Taxplan component, with
        ' quantity, free quantity and discount summed over the matching lines. Because the joins
        ' are inner joins, a line is dropped if its tax plan has no Taxplan rows or if a
        ' component's account has no party row. Rows are sorted by plan name and then by
        ' Taxplan.orderby.
        If P_Type = 1 Then   'sale
            sql = "SELECT Saledetail.Pno1 As Pno1,Saledetail.Batchno As Batchno,Saledetail.taxper As Taxper,Taxplan.Account As Accno, party_1.pname As Accname, " &
                  "Taxplan.orderby As Slno, Taxplan.TaxOnRate As TaxOnRate, Taxplan.TaxOnFree As TaxonFree, Sum(Saledetail.Quantity) AS Qty, Sum(Saledetail.freequantity) AS Free, " &
                  "Saledetail.rate As Rate, Saledetail.mrp As Mrp, Sum(Saledetail.discount) AS Discount, Taxplan.[percent] As [percent], " &
                  "Taxplan.afterbefore As afterbefore, Taxplan.LessPerOnAmt As LessPerOnAmt, Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable,Taxplan.taxsur As taxsur, party.bstno  " &
                  "FROM (((Sale INNER JOIN party ON Sale.pcode = party.pcode) INNER JOIN Saledetail ON Sale.Invno = Saledetail.Invno) " &
                  "INNER JOIN Taxplan ON Saledetail.taxper = Taxplan.taxname) INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode Where Sale.Invno = '" & InvnoSql & "' " &
                  "GROUP BY Saledetail.Pno1,Saledetail.Batchno,Saledetail.taxper,Taxplan.Account, party_1.pname, Taxplan.orderby, Taxplan.TaxOnRate, Taxplan.TaxOnFree, Saledetail.rate, Saledetail.mrp, Taxplan.[percent], Taxplan.afterbefore, Taxplan.CalculateOn, Taxplan.LessPerOnAmt,TaxPlan.reimbursable,Taxplan.taxsur, party.bstno " &
                  "Order By Saledetail.taxper,Taxplan.orderby"
        ElseIf P_Type = 2 Then  'transferout
            sql = "SELECT Transferoutdetail.Pno1 As Pno1,Transferoutdetail.Batchno As Batchno,Transferoutdetail.taxper As Taxper,Taxplan.Account As Accno, party_1.pname As Accname, " &
                  "Taxplan.orderby As Slno, Taxplan.TaxOnRate As TaxOnRate, Taxplan.TaxOnFree As TaxonFree, Sum(Transferoutdetail.Quantity) AS Qty, Sum(Transferoutdetail.freequantity) AS Free, " &
                  "Transferoutdetail.rate As Rate, Transferoutdetail.mrp As Mrp, Sum(Transferoutdetail.discount) AS Discount, Taxplan.[percent] As [percent], " &
                  "Taxplan.afterbefore As afterbefore, Taxplan.LessPerOnAmt As LessPerOnAmt, Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable,Taxplan.taxsur As taxsur, party.bstno  " &
                  "FROM (((Transferout INNER JOIN party ON Transferout.pcode = party.pcode) INNER JOIN Transferoutdetail ON Transferout.Invno = Transferoutdetail.Invno) " &
                  "INNER JOIN Taxplan ON Transferoutdetail.taxper = Taxplan.taxname) INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode Where Transferout.Invno = '" & InvnoSql & "' " &
                  "GROUP BY Transferoutdetail.Pno1,Transferoutdetail.Batchno,Transferoutdetail.taxper,Taxplan.Account, party_1.pname, Taxplan.orderby, Taxplan.TaxOnRate, Taxplan.TaxOnFree, Transferoutdetail.rate, Transferoutdetail.mrp, Taxplan.[percent], Taxplan.afterbefore, Taxplan.CalculateOn, Taxplan.LessPerOnAmt,TaxPlan.reimbursable,Taxplan.taxsur, party.bstno " &
                  "Order By Transferoutdetail.taxper,Taxplan.orderby"

        ElseIf P_Type = 3 Then   'purchase
            ' Reverse-charge purchase lines come from purrevchargedetail, limited to invtype
            ' 'PUR'. ProductPos is grouped and sorted first, so each line stays separate and its
            ' components arrive one after another.
            If reverse_Chg = 1 Then
                sql = "SELECT purrevchargedetail.discountper,purrevchargedetail.ProductPos As RecPos ,purrevchargedetail.Pno1 As Pno1,purrevchargedetail.Batchno As Batchno,purrevchargedetail.Taxplan As Taxper ," &
                                                  "Taxplan.Account As Accno, party_1.pname As Accname, Taxplan.orderby As Slno, Taxplan.TaxOnRate As TaxOnRate, Taxplan.TaxOnFree As TaxonFree, " &
                                                  "Sum(purrevchargedetail.quantity) AS Qty, Sum(purrevchargedetail.freequantity) AS Free, purrevchargedetail.purchaserate As Rate, purrevchargedetail.mrp As Mrp, " &
                                                  "Sum(purrevchargedetail.discountamount) AS Discount, Taxplan.[percent] As [Percent], Taxplan.afterbefore As afterbefore, Taxplan.LessPerOnAmt As LessPerOnAmt, " &
                                                  "Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable, Taxplan.taxsur As taxsur, party.bstno  " &
                                                  "FROM (((purchase INNER JOIN party ON purchase.pcode = party.pcode) INNER JOIN purrevchargedetail ON purchase.sno = purrevchargedetail.sno) " &
                                                  "INNER JOIN Taxplan ON purrevchargedetail.Taxplan = Taxplan.taxname) " &
                                                  "INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode Where Purchase.Sno = '" & InvnoSql & "' and purrevchargedetail.invtype='PUR' " &
                                                  "GROUP BY purrevchargedetail.discountper, purrevchargedetail.ProductPos, " &
                                                  "purrevchargedetail.Pno1,purrevchargedetail.Batchno,purrevchargedetail.Taxplan,Taxplan.Account, party_1.pname, " &
                                                  "Taxplan.orderby, Taxplan.TaxOnRate, Taxplan.TaxOnFree, purrevchargedetail.purchaserate, " &
                                                  "purrevchargedetail.mrp, Taxplan.percent, Taxplan.afterbefore, Taxplan.CalculateOn, Taxplan.LessPerOnAmt,TaxPlan.reimbursable,Taxplan.taxsur, party.bstno " &
                                                  "Order By purrevchargedetail.ProductPos,purrevchargedetail.taxplan,Taxplan.orderby"
            Else
                ' AutoInc in GROUP BY keeps identical purchase lines apart, and sorting on it
                ' first keeps each line's components consecutive. Grouping on Excise also splits
                ' lines that are alike except for excise.
                sql = "SELECT Purchasedetail.discountper,Purchasedetail.AutoInc As RecPos,Purchasedetail.Pno1 As Pno1,Purchasedetail.Batchno As Batchno,purchasedetail.taxper As Taxper,Taxplan.Account As Accno, party_1.pname As Accname, " &
                       "Taxplan.orderby As Slno, Taxplan.TaxOnRate As TaxOnRate, Taxplan.TaxOnFree As TaxonFree, Sum(purchasedetail.qtybilled) AS Qty, Sum(purchasedetail.qtyfree) AS Free, " &
                       "purchasedetail.purchaserate As Rate, purchasedetail.mrp As Mrp, Sum(purchasedetail.discountamount) AS Discount, Taxplan.[percent] As [Percent], Taxplan.afterbefore As afterbefore, Taxplan.LessPerOnAmt As LessPerOnAmt, " &
                       "Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable,Taxplan.taxsur As taxsur, party.bstno  " &
                       "FROM (((purchase INNER JOIN party ON purchase.pcode = party.pcode) INNER JOIN purchasedetail ON purchase.sno = purchasedetail.sno) " &
                       "INNER JOIN Taxplan ON purchasedetail.taxper = Taxplan.taxname) INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode Where Purchase.Sno = '" & InvnoSql & "' " &
                       "GROUP BY Purchasedetail.discountper, Purchasedetail.AutoInc,Purchasedetail.Pno1,Purchasedetail.Batchno,purchasedetail.taxper,Taxplan.Account, party_1.pname, " &
                       "Taxplan.orderby, Taxplan.TaxOnRate, Taxplan.TaxOnFree, purchasedetail.purchaserate, purchasedetail.Excise, purchasedetail.mrp, Taxplan.percent, Taxplan.afterbefore, Taxplan.CalculateOn, Taxplan.LessPerOnAmt,TaxPlan.reimbursable,Taxplan.taxsur, party.bstno " &
                       "Order By purchasedetail.AutoInc,purchasedetail.taxper,Taxplan.orderby"
            End If
        ElseIf P_Type = 4 Then  'transferin
            ' Transfer-in uses purchaserate as Rate and billed quantity as Qty. Excise in GROUP BY
            ' splits lines the same way as for purchases.
            sql = "SELECT Transferindetail.Pno1 As Pno1,Transferindetail.Batchno As Batchno,Transferindetail.taxper As Taxper,Taxplan.Account As Accno, party_1.pname As Accname, " &
                  "Taxplan.orderby As Slno, Taxplan.TaxOnRate As TaxOnRate, Taxplan.TaxOnFree As TaxonFree, Sum(Transferindetail.qtybilled) AS Qty, Sum(Transferindetail.qtyfree) AS Free, " &
                  "Transferindetail.purchaserate As Rate, Transferindetail.mrp As Mrp, Sum(Transferindetail.discountamount) AS Discount, Taxplan.[percent] As [percent], " &
                  "Taxplan.afterbefore As afterbefore, Taxplan.LessPerOnAmt As LessPerOnAmt, Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable,Taxplan.taxsur As taxsur, party.bstno  " &
                  "FROM (((Transferin INNER JOIN party ON Transferin.pcode = party.pcode) INNER JOIN Transferindetail ON Transferin.sno = Transferindetail.sno) " &
                  "INNER JOIN Taxplan ON Transferindetail.taxper = Taxplan.taxname) INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode Where Transferin.Sno = '" & InvnoSql & "' " &
                  "GROUP BY Transferindetail.Pno1,Transferindetail.Batchno,Transferindetail.taxper,Taxplan.Account, party_1.pname, Taxplan.orderby, Taxplan.TaxOnRate, Taxplan.TaxOnFree, Transferindetail.purchaserate, Transferindetail.Excise, Transferindetail.mrp, Taxplan.[percent], Taxplan.CalculateOn, Taxplan.afterbefore,TaxPlan.reimbursable, Taxplan.LessPerOnAmt,Taxplan.taxsur, party.bstno " &
                   "Order By Transferindetail.taxper,Taxplan.orderby"

        ElseIf P_Type = 5 Then   'credit
            ' Credit notes store the plan name in taxtype and the rate in rate1, and header and
            ' lines are keyed by Creditno.
            sql = "SELECT Creditdetail.Pno1 As Pno1,Creditdetail.Batchno As Batchno,Creditdetail.taxtype As Taxper,Taxplan.Account As Accno, party_1.pname As Accname, " &
                  "Taxplan.orderby As Slno, Taxplan.TaxOnRate As TaxOnRate, Taxplan.TaxOnFree As TaxonFree, Sum(Creditdetail.Quantity) AS Qty, Sum(Creditdetail.quantityfree) AS Free, " &
                  "Creditdetail.rate1 As Rate, Creditdetail.mrp As Mrp, Sum(Creditdetail.discount) AS Discount, Taxplan.[percent] As [percent], " &
                  "Taxplan.afterbefore As afterbefore, Taxplan.LessPerOnAmt As LessPerOnAmt, Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable,Taxplan.taxsur As taxsur, party.bstno  " &
                  "FROM (((Credit INNER JOIN party ON Credit.pcode = party.pcode) INNER JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno) " &
                  "INNER JOIN Taxplan ON Creditdetail.taxtype = Taxplan.taxname) INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode Where Credit.Creditno = '" & InvnoSql & "' " &
                  "GROUP BY Creditdetail.Pno1,Creditdetail.Batchno,Creditdetail.taxtype,Taxplan.Account, party_1.pname, " &
                  "Taxplan.orderby, Taxplan.TaxOnRate, Taxplan.TaxOnFree, Creditdetail.rate1, Creditdetail.mrp, " &
                  "Taxplan.[percent], Taxplan.afterbefore, Taxplan.CalculateOn, Taxplan.LessPerOnAmt,TaxPlan.reimbursable,Taxplan.taxsur, party.bstno " &
                  "Order By Creditdetail.taxtype,Taxplan.orderby"

        ElseIf P_Type = 6 Then   'debit
            ' Debit notes use the same column layout as credit notes, including the Creditno key
            ' on the Debit header.
            sql = "SELECT Debitdetail.Pno1 As Pno1,Debitdetail.Batchno As Batchno,Debitdetail.taxtype As Taxper,Taxplan.Account As Accno, party_1.pname As Accname, " &
                  "Taxplan.orderby As Slno, Taxplan.TaxOnRate As TaxOnRate, Taxplan.TaxOnFree As TaxonFree, Sum(Debitdetail.Quantity) AS Qty, Sum(Debitdetail.quantityfree) AS Free, " &
                  "Debitdetail.rate1 As Rate, Debitdetail.mrp As Mrp, Sum(Debitdetail.discount) AS Discount, Taxplan.[percent] As [percent], " &
                  "Taxplan.afterbefore As afterbefore, Taxplan.LessPerOnAmt As LessPerOnAmt, Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable,Taxplan.taxsur As taxsur, party.bstno  " &
                  "FROM (((Debit INNER JOIN party ON Debit.pcode = party.pcode) INNER JOIN Debitdetail ON Debit.Creditno = Debitdetail.Creditno) " &
                  "INNER JOIN Taxplan ON Debitdetail.taxtype = Taxplan.taxname) INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode Where Debit.Creditno = '" & InvnoSql & "' " &
                  "GROUP BY Debitdetail.Pno1,Debitdetail.Batchno,Debitdetail.taxtype,Taxplan.Account, party_1.pname, " &
                  "Taxplan.orderby, Taxplan.TaxOnRate, Taxplan.TaxOnFree, Debitdetail.rate1, Debitdetail.mrp, Taxplan.[percent], Taxplan.afterbefore, Taxplan.CalculateOn, Taxplan.LessPerOnAmt,TaxPlan.reimbursable,Taxplan.taxsur, party.bstno " &
                  "Order By Debitdetail.taxtype,Taxplan.orderby"

        ElseIf P_Type = 7 Then   'sample
            ' The sample header is compared with Val(P_Invno) and no quotes, so a non-numeric
            ' document number becomes 0.
            sql = "SELECT Sampledetail.Pno1 As Pno1,Sampledetail.Batchno As Batchno,Sampledetail.taxper As Taxper,Taxplan.Account As Accno, party_1.pname As Accname, " &
                  "Taxplan.orderby As Slno, Taxplan.TaxOnRate As TaxOnRate, Taxplan.TaxOnFree As TaxonFree, Sum(Sampledetail.Quantity) AS Qty, Sum(Sampledetail.freequantity) AS Free, " &
                  "Sampledetail.rate As Rate, Sampledetail.mrp As Mrp, Sum(Sampledetail.discount) AS Discount, Taxplan.[percent] As [percent], " &
                  "Taxplan.afterbefore As afterbefore, Taxplan.LessPerOnAmt As LessPerOnAmt, Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable,Taxplan.taxsur As taxsur, party.bstno  " &
                  "FROM (((Sample INNER JOIN party ON Sample.pcode = party.pcode) INNER JOIN Sampledetail ON Sample.Invno = Sampledetail.Invno) " &
                  "INNER JOIN Taxplan ON Sampledetail.taxper = Taxplan.taxname) INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode Where Sample.Invno = (" & Val(P_Invno) & ") " &
                  "GROUP BY Sampledetail.Pno1,Sampledetail.Batchno,Sampledetail.taxper,Taxplan.Account, party_1.pname, Taxplan.orderby, Taxplan.TaxOnRate, Taxplan.TaxOnFree, " &
                  "Sampledetail.rate, Sampledetail.mrp, Taxplan.[percent], Taxplan.afterbefore, Taxplan.CalculateOn, Taxplan.LessPerOnAmt,TaxPlan.reimbursable,Taxplan.taxsur, party.bstno Order By Sampledetail.taxper,Taxplan.orderby"

        ElseIf P_Type = 8 Then   'challan
            ' Challans key on sno and take Purchaserate as Rate. Excise is grouped as for
            ' purchases.
            sql = "SELECT Challandetail.Pno1 As Pno1,Challandetail.Batchno As Batchno,Challandetail.taxper As Taxper,Taxplan.Account As Accno, party_1.pname As Accname, " &
                  "Taxplan.orderby As Slno, Taxplan.TaxOnRate As TaxOnRate, Taxplan.TaxOnFree As TaxonFree, Sum(Challandetail.qtybilled) AS Qty, Sum(Challandetail.qtyfree) AS Free, " &
                  "Challandetail.Purchaserate As Rate, Challandetail.mrp As Mrp, Sum(Challandetail.discountamount) AS Discount, Taxplan.[percent] As [Percent], Taxplan.afterbefore As afterbefore, Taxplan.LessPerOnAmt As LessPerOnAmt, " &
                  "Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable,Taxplan.taxsur As taxsur, party.bstno  " &
                  "FROM (((Challan INNER JOIN party ON Challan.pcode = party.pcode) INNER JOIN Challandetail ON Challan.sno = Challandetail.sno) " &
                  "INNER JOIN Taxplan ON Challandetail.taxper = Taxplan.taxname) INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode Where Challan.Sno = '" & InvnoSql & "' " &
                  "GROUP BY Challandetail.Pno1,Challandetail.Batchno,Challandetail.taxper,Taxplan.Account, party_1.pname, " &
                  "Taxplan.orderby, Taxplan.TaxOnRate, Taxplan.TaxOnFree, Challandetail.purchaserate, Challandetail.Excise, " &
                  "Challandetail.mrp, Taxplan.percent, Taxplan.afterbefore, Taxplan.CalculateOn, Taxplan.LessPerOnAmt,TaxPlan.reimbursable,Taxplan.taxsur, party.bstno " &
                  "Order By Challandetail.taxper,Taxplan.orderby"

        ElseIf P_Type = 9 Then   'pack
            ' Packing documents use the same columns as sales.
            sql = "SELECT Packdetail.Pno1 As Pno1,Packdetail.Batchno As Batchno,Packdetail.taxper As Taxper,Taxplan.Account As Accno, party_1.pname As Accname, " &
                  "Taxplan.orderby As Slno, Taxplan.TaxOnRate As TaxOnRate, Taxplan.TaxOnFree As TaxonFree, Sum(Packdetail.Quantity) AS Qty, Sum(Packdetail.freequantity) AS Free, " &
                  "Packdetail.rate As Rate, Packdetail.mrp As Mrp, Sum(Packdetail.discount) AS Discount, Taxplan.[percent] As [percent], " &
                  "Taxplan.afterbefore As afterbefore, Taxplan.LessPerOnAmt As LessPerOnAmt, Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable,Taxplan.taxsur As taxsur, party.bstno  " &
                  "FROM (((Pack INNER JOIN party ON Pack.pcode = party.pcode) INNER JOIN Packdetail ON Pack.Invno = Packdetail.Invno) " &
                  "INNER JOIN Taxplan ON Packdetail.taxper = Taxplan.taxname) INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode Where Pack.Invno = '" & InvnoSql & "' " &
                  "GROUP BY Packdetail.Pno1,Packdetail.Batchno,Packdetail.taxper,Taxplan.Account, party_1.pname, " &
                  "Taxplan.orderby, Taxplan.TaxOnRate, Taxplan.TaxOnFree, Packdetail.rate, Packdetail.mrp, Taxplan.[percent], Taxplan.afterbefore, Taxplan.CalculateOn, Taxplan.LessPerOnAmt,TaxPlan.reimbursable,Taxplan.taxsur, party.bstno " &
                  "Order By Packdetail.taxper,Taxplan.orderby"

        ElseIf P_Type = 10 Then   'quotation
            ' Quotations use the same columns as sales.
            sql = "SELECT Quotationdetail.Pno1 As Pno1,Quotationdetail.Batchno As Batchno,Quotationdetail.taxper As Taxper,Taxplan.Account As Accno, party_1.pname As Accname, " &
                  "Taxplan.orderby As Slno, Taxplan.TaxOnRate As TaxOnRate, Taxplan.TaxOnFree As TaxonFree, Sum(Quotationdetail.Quantity) AS Qty, Sum(Quotationdetail.freequantity) AS Free, " &
                  "Quotationdetail.rate As Rate, Quotationdetail.mrp As Mrp, Sum(Quotationdetail.discount) AS Discount, Taxplan.[percent] As [percent], " &
                  "Taxplan.afterbefore As afterbefore, Taxplan.LessPerOnAmt As LessPerOnAmt, Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable,Taxplan.taxsur As taxsur, party.bstno  " &
                  "FROM (((Quotation INNER JOIN party ON Quotation.pcode = party.pcode) INNER JOIN Quotationdetail ON Quotation.Invno = Quotationdetail.Invno) " &
                  "INNER JOIN Taxplan ON Quotationdetail.taxper = Taxplan.taxname) INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode Where Quotation.Invno = '" & InvnoSql & "' " &
                  "GROUP BY Quotationdetail.Pno1,Quotationdetail.Batchno,Quotationdetail.taxper,Taxplan.Account, party_1.pname, " &
                  "Taxplan.orderby, Taxplan.TaxOnRate, Taxplan.TaxOnFree, Quotationdetail.rate, Quotationdetail.mrp, Taxplan.[percent], Taxplan.afterbefore, Taxplan.CalculateOn, Taxplan.LessPerOnAmt,TaxPlan.reimbursable,Taxplan.taxsur, party.bstno " &
                  "Order By Quotationdetail.taxper,Taxplan.orderby"
        ElseIf P_Type = 11 Then   'replacein
            ' Replacement-in is keyed numerically on creditno. autoinc is grouped and sorted
            ' first, so each line's components stay together.
            sql = "SELECT replaceindetail.autoinc As RecPos,replaceindetail.Pno1 As Pno1,replaceindetail.Batchno As Batchno,replaceindetail.taxtype As Taxper,Taxplan.Account As Accno, party_1.pname As Accname, " &
                  "Taxplan.orderby As Slno, Taxplan.TaxOnRate As TaxOnRate, Taxplan.TaxOnFree As TaxonFree, Sum(replaceindetail.Quantity) AS Qty, Sum(replaceindetail.quantityfree) AS Free, " &
                  "replaceindetail.rate1 As Rate, replaceindetail.mrp As Mrp, Sum(replaceindetail.discount) AS Discount, Taxplan.[percent] As [percent], " &
                  "Taxplan.afterbefore As afterbefore, Taxplan.LessPerOnAmt As LessPerOnAmt, Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable,Taxplan.taxsur As taxsur, party.bstno  " &
                  "FROM (((replacein INNER JOIN party ON replacein.pcode = party.pcode) INNER JOIN replaceindetail ON replacein.creditno = replaceindetail.creditno) " &
                  "INNER JOIN Taxplan ON replaceindetail.taxtype = Taxplan.taxname) INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode Where replacein.creditno = " & Val(P_Invno) &
                  " GROUP BY replaceindetail.autoinc,replaceindetail.Pno1,replaceindetail.Batchno,replaceindetail.taxtype,Taxplan.Account, party_1.pname, " &
                  "Taxplan.orderby, Taxplan.TaxOnRate, Taxplan.TaxOnFree, replaceindetail.rate1, replaceindetail.mrp, Taxplan.[percent], Taxplan.afterbefore, Taxplan.CalculateOn, Taxplan.LessPerOnAmt,TaxPlan.reimbursable,Taxplan.taxsur, party.bstno " &
                  "Order By replaceindetail.autoinc,replaceindetail.taxtype,Taxplan.orderby"

        ElseIf P_Type = 12 Then   'replaceout
            ' Replacement-out is keyed numerically on Invno and ordered by autoinc first, like
            ' replacement-in.
            sql = "SELECT replaceoutdetail.autoinc As RecPos,replaceoutdetail.Pno1 As Pno1,replaceoutdetail.Batchno As Batchno,replaceoutdetail.taxper As Taxper,Taxplan.Account As Accno, party_1.pname As Accname, " &
                  "Taxplan.orderby As Slno, Taxplan.TaxOnRate As TaxOnRate, Taxplan.TaxOnFree As TaxonFree, Sum(replaceoutdetail.Quantity) AS Qty, Sum(replaceoutdetail.freequantity) AS Free, " &
                  "replaceoutdetail.rate As Rate, replaceoutdetail.mrp As Mrp, Sum(replaceoutdetail.discount) AS Discount, Taxplan.[percent] As [percent], " &
                  "Taxplan.afterbefore As afterbefore, Taxplan.LessPerOnAmt As LessPerOnAmt, Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable,Taxplan.taxsur As taxsur, party.bstno  " &
                  "FROM (((replaceout INNER JOIN party ON replaceout.pcode = party.pcode) INNER JOIN replaceoutdetail ON replaceout.Invno = replaceoutdetail.Invno) " &
                  "INNER JOIN Taxplan ON replaceoutdetail.taxper = Taxplan.taxname) INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode Where replaceout.Invno = " & Val(P_Invno) &
                  " GROUP BY replaceoutdetail.autoinc,replaceoutdetail.Pno1,replaceoutdetail.Batchno,replaceoutdetail.taxper,Taxplan.Account, party_1.pname, " &
                  "Taxplan.orderby, Taxplan.TaxOnRate, Taxplan.TaxOnFree, replaceoutdetail.rate, replaceoutdetail.mrp, Taxplan.[percent], Taxplan.afterbefore, Taxplan.CalculateOn, Taxplan.LessPerOnAmt,TaxPlan.reimbursable,Taxplan.taxsur, party.bstno " &
                  "Order By replaceoutdetail.autoinc,replaceoutdetail.taxper,Taxplan.orderby"

        ElseIf P_Type = 13 Then   'purchase order
            ' Purchase orders return a constant 0 as Mrp, so TaxOnRate 2 and 3 give a zero base
            ' here. Only rate-based components produce tax.
            sql = "SELECT companyorderdetail.discountper, companyorderdetail.AutoInc As RecPos,companyorderdetail.Pno1 As Pno1,companyorderdetail.Batchno As Batchno,companyorderdetail.taxper As Taxper,Taxplan.Account As Accno, party_1.pname As Accname, " &
                                   "Taxplan.orderby As Slno, Taxplan.TaxOnRate As TaxOnRate, Taxplan.TaxOnFree As TaxonFree, Sum(companyorderdetail.Quantity) AS Qty, Sum(companyorderdetail.free) AS Free, " &
                                   "companyorderdetail.rate As Rate,  0  As Mrp, Sum(companyorderdetail.discountAmount) AS Discount, Taxplan.[percent] As [percent], " &
                                   "Taxplan.afterbefore As afterbefore, Taxplan.LessPerOnAmt As LessPerOnAmt, Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable,Taxplan.taxsur As taxsur, party.bstno,0 as orgrate " &
                                   "FROM (((companyorder INNER JOIN party ON companyorder.pcode = party.pcode) INNER JOIN companyorderdetail ON companyorder.sno = companyorderdetail.sno) " &
                                   "INNER JOIN Taxplan ON companyorderdetail.taxper = Taxplan.taxname) INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode Where companyorder.sno = " & Val(P_Invno) &
                                   " GROUP BY companyorderdetail.discountper, companyorderdetail.AutoInc,companyorderdetail.Pno1,companyorderdetail.Batchno,companyorderdetail.taxper,Taxplan.Account, party_1.pname, " &
                                   "Taxplan.orderby, Taxplan.TaxOnRate, Taxplan.TaxOnFree, companyorderdetail.rate,  Taxplan.[percent], Taxplan.afterbefore, Taxplan.CalculateOn, Taxplan.LessPerOnAmt,TaxPlan.reimbursable,Taxplan.taxsur, party.bstno " &
                                   "Order By companyorderdetail.AutoInc,companyorderdetail.taxper,Taxplan.orderby"
        End If

        rs = New ADODB.Recordset
        Rs1 = New ADODB.Recordset

        ' Clears any error left from building the query, so the check below sees only the delete's
        ' outcome.
        Err.Clear()
        ' The writes below add onto whatever summary row already exists for an account. Without
        ' this delete, running the function again would double every total. Type is compared
        ' through Val, so numeric and text forms of the type match alike.
        Rs1.Open("Delete * From Invtaxdetail Where Invno = '" & InvnoSql & "' And Val(Type) = '" & P_Type & "'", P_Con, ADODB.CursorTypeEnum.adOpenDynamic)
        If Err.Number <> 0 Then
            ' Resume Next is switched off and the error is rethrown. The function then stops
            ' before any totals are written on top of rows that could not be removed.
            Dim delErr As Exception = Err.GetException()
            On Error GoTo 0
            Throw delErr
        End If

        ' A static cursor is used so RecordCount reports the real row count, since a forward-only
        ' cursor reports -1. If P_Type is outside 1 to 13, sql is empty and no rows are read, but
        ' the delete above has already run for that type.
        rs.Open(sql, P_Con, ADODB.CursorTypeEnum.adOpenStatic)

        Dim Num As Integer = rs.RecordCount

        If Num > 0 Then
            Do While Not rs.EOF
                Code = 0 : BatchNum = "" : Accname = "" : Accno = ""
                Qty = 0 : Free = 0 : Rate = 0 : Mrp = 0 : TaxPercent = 0 : LessPerOnAmt = 0
                DisAmt = 0
                TaxAmt = 0
                TotGross = 0
                TaxOnAmt = 0
                TaxOnAmtOrg = 0
                TaxAmtBfrLess = 0
                COLBfrLess = 0
                Scheme = 0
                DisPercent = 0
                ' Code is a String, so a blank product number is stored as "0".
                If rs.Fields("Pno1").Value.ToString <> "" Then
                    Code = rs.Fields("Pno1").Value
                Else
                    Code = 0
                End If

                If rs.Fields("Batchno").Value <> "" Then
                    BatchNum = rs.Fields("Batchno").Value
                Else
                    BatchNum = ""
                End If

                ' Rate and MRP are read here because the line key needs them. Format rounds each
                ' to two decimals before the string is turned back into a Double, so 10.456
                ' becomes 10.46.
                If rs.Fields("Rate").Value.ToString <> "" Then
                    Rate = Format(rs.Fields("Rate").Value, "########0.00")
                Else
                    Rate = 0
                End If

                If rs.Fields("Mrp").Value.ToString <> "" Then
                    Mrp = Format(rs.Fields("Mrp").Value, "########0.00")
                Else
                    Mrp = 0
                End If


                ' Example: product 501, batch B1, rate 10.5 and MRP 12 give the key "501B110.512".
                ' Rows that share this key belong to the same line.
                Temp = Code & BatchNum & Rate & Mrp

                ' A new line key resets the running tax, so one product's taxes never feed another
                ' product's base.
                If Temp <> Temp1 Then
                    TempSur = 0
                    OBtax = 0
                End If
                Temp1 = Code & BatchNum & Rate & Mrp

                Per1 = rs.Fields("Taxper").Value


                ' The chain is also reset when the plan name changes. Tax therefore carries
                ' forward only between neighbouring rows with the same key and plan, and whether
                ' components of one line are neighbours depends on the query's ORDER BY.
                If Per1 <> Per Then
                    TempSur = 0
                    OBtax = 0
                End If

                Per = rs.Fields("Taxper").Value

                If rs.Fields("Accname").Value <> "" Then
                    Accname = rs.Fields("Accname").Value
                Else
                    Accname = ""
                End If

                If rs.Fields("Accno").Value.ToString <> "" Then
                    Accno = rs.Fields("Accno").Value
                Else
                    Accno = ""
                End If

                ' Qty is the quantity summed by the query, rounded to two decimals.
                If rs.Fields("Qty").Value.ToString <> "" Then
                    Qty = Format(rs.Fields("Qty").Value, "########0.00")
                Else
                    Qty = 0
                End If

                If rs.Fields("Free").Value.ToString <> "" Then
                    Free = Format(rs.Fields("Free").Value, "########0.00")
                Else
                    Free = 0
                End If

                ' Discount is a summed amount, not a percentage. It is used only for rate-based
                ' components that deduct discount first.
                If rs.Fields("Discount").Value.ToString <> "" Then
                    DisAmt = Format(rs.Fields("Discount").Value, "########0.00")
                Else
                    DisAmt = 0
                End If

                If rs.Fields("Rate").Value.ToString <> "" Then
                    Rate = Format(rs.Fields("Rate").Value, "########0.00")
                Else
                    Rate = 0
                End If

                If rs.Fields("Mrp").Value.ToString <> "" Then
                    Mrp = Format(rs.Fields("Mrp").Value, "########0.00")
                Else
                    Mrp = 0
                End If

                ' The tax percent is used as stored, without the two-decimal rounding applied to
                ' the other values.
                If rs.Fields("Percent").Value.ToString <> "" Then
                    TaxPercent = rs.Fields("Percent").Value
                Else
                    TaxPercent = 0
                End If

                If rs.Fields("LessPerOnAmt").Value.ToString <> "" Then
                    LessPerOnAmt = Format(rs.Fields("LessPerOnAmt").Value, "########0.00")
                Else
                    LessPerOnAmt = 0
                End If

                ' When the plan taxes free goods, free quantity joins the taxed quantity. Example:
                ' Qty 10 and Free 2 tax 12 units.
                If rs.Fields("TaxonFree").Value = True Then
                    Qty = Val(Qty) + Val(Free)
                End If
                ' A component with CalculateOn 2 and TaxSur 1 starts from a zero running tax. Its
                ' base then ignores earlier components' tax, though its own tax still adds to the
                ' chain.
                If rs.Fields("CalculateOn").Value = "2" And rs.Fields("TaxSur").Value = "1" Then
                    'CalculateOn =2['2-less tax']  taxsur=1
                    TempSur = 0

                End If
                ' TaxOnRate 1 taxes the selling or purchase value. Example: 12 units at 50 give a
                ' base of 600. A TaxOnRate value other than 1, 2 or 3 leaves the base at 0.
                If rs.Fields("TaxOnRate").Value = "1" Then
                    TaxOnAmt = Val(Qty) * Val(Rate)
                    TaxAmtBfrLess = Val(Qty) * Val(Mrp)
                    COLBfrLess = Val(Qty) * Val(Rate)
                ElseIf rs.Fields("TaxOnRate").Value = "2" Then
                    ' TaxOnRate 2 taxes the value at MRP, which is quantity times MRP.
                    TaxOnAmt = Val(Qty) * Val(Mrp)
                    TaxAmtBfrLess = Val(Qty) * Val(Mrp)
                    COLBfrLess = Val(Qty) * Val(Rate)
                ElseIf rs.Fields("TaxOnRate").Value = "3" Then
                    ' TaxOnRate 3 treats MRP as tax-inclusive and backs the tax out. Example: 10
                    ' units at MRP 112 with 12 percent give 1120 / 112 * 100 = 1000.
                    UPDPer = 100 + Val(TaxPercent)
                    Rate1 = 0
                    TaxOnAmtOrg = 0
                    TaxOnAmt = Val(Qty) * Val(Mrp)
                    ' The abatement worked out here from the full MRP value is replaced at the
                    ' next abatement step, which uses the same condition. The amount actually
                    ' subtracted is therefore taken from the backed-out base.
                    If Val(LessPerOnAmt) > 0 Then
                        TaxOnAmtOrg = Val(TaxOnAmt) * Val(LessPerOnAmt) / 100
                    End If
                    ' A zero base, or 100 plus the percent not above zero, leaves Rate1 at 0, so
                    ' this component gets a zero base.
                    If Val(TaxOnAmt) > 0 Then
                        If Val(UPDPer) > 0 Then
                            Rate1 = Val(TaxOnAmt) / Val(UPDPer) * 100
                        End If
                    End If
                    TaxOnAmt = Val(Rate1)
                    TaxAmtBfrLess = Val(Rate1)
                    COLBfrLess = Val(Qty) * Val(Rate)
                End If
                ' Abatement example: a base of 1000 with LessPerOnAmt 30 abates 300.00, leaving
                ' 700 to tax. When LessPerOnAmt is zero or less, TaxOnAmtOrg is still 0 from the
                ' row reset, so the base is unchanged.
                If Val(LessPerOnAmt) > 0 Then
                    TaxOnAmtOrg = Val(TaxOnAmt) * Val(LessPerOnAmt) / 100
                    TaxOnAmtOrg = Format(Val(TaxOnAmtOrg), "########0.00")
                End If
                TaxOnAmt = Val(TaxOnAmt) - Val(TaxOnAmtOrg)
                ' The summed discount is deducted from the base only for rate-based components
                ' whose afterbefore flag is 1.
                If rs.Fields("afterbefore").Value = 1 And rs.Fields("TaxOnRate").Value = "1" Then
                    TaxOnAmt = Val(TaxOnAmt) - Val(DisAmt)
                End If
                ' Earlier components' tax is added to the base. Example: the first component is 10
                ' percent on 1000, giving 100. A following 2 percent component in the same chain
                ' then taxes 1100 and gives 22.00.
                TaxOnAmt = Val(TaxOnAmt) + Val(TempSur)
                ' With TaxSur 2, the base is only the earlier components' tax. In the example
                ' above, a 10 percent component would tax 100 and give 10.00.
                If rs.Fields("TaxSur").Value = 2 Then
                    TaxOnAmt = TempSur
                End If
                ' Tax is base times percent over 100, rounded to two decimals. The rounded value
                ' is what goes into both the summary and the running chain.
                TaxAmt = Val(TaxOnAmt) * Val(TaxPercent) / 100
                TaxAmt = Format(Val(TaxAmt), "########0.00")
                TempSur = Val(TempSur) + Val(TaxAmt)
                ' Fetches the summary row for this invoice, type and account. Components from
                ' different products or plans that post to the same account are merged into one
                ' row. The account is compared through Val, matching the numeric value written on
                ' insert.
                Rs1.Open("Select * From Invtaxdetail Where Invno = '" & InvnoSql & "' And Val(Type) = '" & P_Type & "' And Val(Account) = '" & Val(Accno) & "'", P_Con, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockPessimistic)
                Dim rno As Integer = Rs1.RecordCount
                If rno > 0 Then
                    ' If no row exists yet, the earlier amounts count as zero, so the new row
                    ' starts from this component alone.
                    TaxOnAmt1 = Rs1.Fields("TaxOnAmt").Value
                Else
                    TaxOnAmt1 = 0
                End If
                If rno > 0 Then
                    TaxAmt1 = Rs1.Fields("TaxAmt").Value
                Else
                    TaxAmt1 = 0
                End If
                ' Accumulates the base and the tax onto the account's totals. Example: an existing
                ' 100 tax plus 22 stores 122.
                SumTaxOnAmt = Val(TaxOnAmt1) + Val(TaxOnAmt)
                TotTaxAmt = Val(TaxAmt1) + Val(TaxAmt)
                If rno = 0 Then
                    ' First component for this account: the invoice number is uppercased and the
                    ' account is stored numerically. The account name is written only when it is
                    ' not blank.
                    Rs1.AddNew()
                    Rs1.Fields("Invno").Value = UCase(P_Invno)
                    Rs1.Fields("Type").Value = P_Type
                    Rs1.Fields("Account").Value = Val(Accno)
                    If LTrim(RTrim(Accname)) <> "" Then
                        Rs1.Fields("Accountname").Value = Accname
                    End If
                End If
                Rs1.Fields("TaxOnAmt").Value = Val(SumTaxOnAmt)
                Rs1.Fields("TaxAmt").Value = Val(TotTaxAmt)
                ' A new row is saved with Update, and an existing row with UpdateBatch limited to
                ' the current record.
                If rno = 0 Then
                    Rs1.Update()
                Else
                    Rs1.UpdateBatch(ADODB.AffectEnum.adAffectCurrent)
                End If
                If rno = 0 Then
                    Rs1.Update()
                Else
                    Rs1.UpdateBatch(ADODB.AffectEnum.adAffectCurrent)
                End If
                ' Rs1 must be closed here so that opening it again for the next row does not fail.
                Rs1.Close()
                rs.MoveNext()
            Loop
        End If
        ' Releases the document-line recordset after all rows have been posted.
        rs.Close()
    End Function

End Module
