' Rebuilds the per-account tax summary for one document in the Invtaxdetail table. P_Type picks a
' detail query that joins the document's lines to their tax plans and to the party that owns each
' plan's tax account. The existing summary rows for this document and type are deleted before that
' query runs. Rows are read in item and plan order, so each item's taxes are computed in sequence
' and a later tax can be based on tax already charged on that item. Each row's taxable base and
' tax are added to a running total per tax account, one row per account is inserted at the end,
' and timestamped markers are appended to the caller's txx string along the way.
Imports ADODB

Partial Module asModSaleInvoicePrint

#Region "SK_InvTaxDetail"
    ''' <summary>
    ''' P_Type picks the source tables (1 to 15); any other value leaves taxRowsSql empty, and the
    ''' delete still runs first. reverse_Chg = 1 matters only for type 3. txx is ByRef, so the
    ''' caller gets the progress markers back. The function never assigns a return value; its output
    ''' is the Invtaxdetail rows.
    ''' </summary>
    Public Function SK_InvTaxDetail(ByRef P_Invno As Object, ByRef P_Con As ADODB.Connection,
                                    Optional ByRef P_Type As Integer = 0,
                                    Optional ByRef reverse_Chg As Short = 0,
                                    Optional ByRef txx As String = "")
        ' Any failing statement is skipped and the next one runs, with variables keeping their
        ' earlier values. A bad field or a Null conversion does not stop the method or reach the
        ' caller; a failed delete, select or insert is passed on to the caller.
        On Error Resume Next
        ' Per-row working amounts. Most are zeroed at the top of every row, while TotalTaxamt and
        ' taxOnAmt carry over between rows of the same item and are reset only when RecPos
        ' changes.
        Dim LessPer, LessAmt, TotalTaxamt, ExcisePercent, OnAmt, ExciseAmt, taxableAmt, Taxamt1, taxOnAmt As Double
        Dim SaleAmt, TaxAmt As Double
        Dim AccNoKey As String
        Dim TaxaccDetail As Object
        Dim taxper, Accname As String
        Dim mrp As Double
        Dim QTy As Double
        Dim freeQty As Double
        Dim acccno As String
        Dim Inctax As Double
        Dim taxPer1 As Double
        Dim Discount As Double
        ' CalOnamtorg is an MRP amount with tax taken out, and TaxOnRatePer is the divisor used
        ' for it (100 plus the tax percent).
        Dim CalOnamtorg, TotalCalOnAmt, TaxOnRatePer, TaxOnRate1 As Double
        Dim taxRowsSql As String = String.Empty
        Dim RecorSet1 As New ADODB.Recordset
        ' preRecPos holds the RecPos of the previous row, so the loop can tell when a new line
        ' item starts.
        Dim OnAmount, preRecPos As Double
        Dim Pno1 As Integer
        Dim BatchN As String
        Dim ratebs As Double
        ' currentPno/prePno combine product, batch, rate and MRP into one text key, and
        ' currentTax/preTax hold the tax plan name; when either key changes, the included-tax
        ' trackers are reset.
        Dim currentPno, prePno, currentTax, preTax As String
        ' SlashIndex holds the position of "+" in a scheme string, and QTyRate holds the sum of
        ' the two scheme parts.
        Dim SlashIndex, QTyRate As Short
        Dim Ary() As String
        Dim InclTax As Double
        ' Empty dictionary handed to SK_GetHasSchemeTaxPlan on every call, so whatever that
        ' function stores in it lasts for the whole run.
        Dim TaxTable As Object
        ' Keyed by account number text; each value is a three-element array {account name, summed
        ' taxable base, summed tax}.
        Dim AccTotals As Object
        Dim ItemAmt As Object
        Dim AccKey As Object
        Dim SafeInvno As String

        TaxTable = CreateObject("Scripting.Dictionary")
        AccTotals = CreateObject("Scripting.Dictionary")
        ' Progress markers 6-1-1 to 6-1-6 each record the time a stage was reached.
        txx += vbCrLf & "6-1-1: " & Format(Now(), "dd/MM/yyyy hh:mm:ss am/pm")

        ' Single quotes are doubled so the number can sit inside a quoted SQL literal. Types 11 to
        ' 15 use Val(P_Invno) instead and compare the key as a number.
        SafeInvno = Replace(P_Invno & "", "'", "''")

        'FOR TAX'
        If P_Type = 1 Then
            ' Sales lines. All queries sort by line position, then tax plan, then Taxplan.orderby;
            ' the loop depends on this, because it treats each run of rows with the same RecPos as
            ' one item and builds that item's cumulative tax in orderby sequence. Unlike the other
            ' types, this one does not join the customer party.
            taxRowsSql = "SELECT Saledetail.discountper,Saledetail.discountrs, " &
                             "Saledetail.RecPos As RecPos," &
                             "Saledetail.Pno1 As Pno1," &
                             "Saledetail.Batchno As Batchno, " &
                             "Saledetail.taxper As Taxper," &
                             "Taxplan.Account As Accno, party_1.pname As Accname, " &
                             " Taxplan.orderby As Slno, Taxplan.TaxOnRate As TaxOnRate, " &
                             " Taxplan.TaxOnFree As TaxonFree, " &
                             " Sum(Saledetail.Quantity) AS Qty, Sum(Saledetail.freequantity) AS Free, Saledetail.rate As Rate, Saledetail.mrp As Mrp, " &
                             " Sum(Saledetail.discount) AS Discount, " &
                             " Taxplan.[percent] As [percent], Taxplan.afterbefore As afterbefore, Taxplan.LessPerOnAmt As LessPerOnAmt, " &
                             " Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable,Taxplan.taxsur As taxsur, " &
                             " saledetail.orgrate as orgrate,TAXINQTY " &
                             " FROM ((Sale INNER JOIN Saledetail ON Sale.Invno = Saledetail.Invno) " &
                             " INNER JOIN Taxplan ON Saledetail.taxper = Taxplan.taxname) " &
                             " INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode " &
                             " Where Sale.Invno = '" & SafeInvno & "' " &
                             " GROUP BY Saledetail.discountper,Saledetail.discountrs,Saledetail.RecPos,Saledetail.Pno1,Saledetail.Batchno," &
                             " Saledetail.taxper,Taxplan.Account, party_1.pname, Taxplan.orderby, Taxplan.TaxOnRate, Taxplan.TaxOnFree, " &
                             " Saledetail.rate, Saledetail.mrp, Taxplan.[percent], Taxplan.afterbefore, Taxplan.CalculateOn, Taxplan.LessPerOnAmt," &
                             " TaxPlan.reimbursable,Taxplan.taxsur,saledetail.orgrate,TAXINQTY " &
                             " Order By Saledetail.RecPos,Saledetail.taxper,Taxplan.orderby "
        ElseIf P_Type = 2 Then
            ' Outward transfers. RecPos is filled from Pno1 here, so the loop's item boundary
            ' follows product number rather than line position, and consecutive lines of the same
            ' product share one running tax total.
            taxRowsSql = "SELECT TAXINQTY, " &
                            "Transferoutdetail.discountper,Transferoutdetail.discountrs," &
                            "Transferoutdetail.Pno1 As RecPos," &
                            "Transferoutdetail.Pno1 As Pno1," &
                            "Transferoutdetail.Batchno As Batchno," &
                            "Transferoutdetail.taxper As Taxper," &
                            "Taxplan.Account As Accno, " &
                            "party_1.pname As Accname, " &
                            "Taxplan.orderby As Slno, " &
                            "Taxplan.TaxOnRate As TaxOnRate, " &
                            "Taxplan.TaxOnFree As TaxonFree, " &
                            "Sum(Transferoutdetail.Quantity) AS Qty, " &
                            "Sum(Transferoutdetail.freequantity) AS Free, " &
                            "Transferoutdetail.rate As Rate, " &
                            "Transferoutdetail.mrp As Mrp, " &
                            "Sum(Transferoutdetail.discount) AS Discount, " &
                            "Taxplan.[percent] As [percent], " &
                            "Taxplan.afterbefore As afterbefore, " &
                            "Taxplan.LessPerOnAmt As LessPerOnAmt, " &
                            "Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable," &
                            "Taxplan.taxsur As taxsur, " &
                            "party.bstno,Transferoutdetail.orgrate as orgrate " &
                            " FROM (((Transferout INNER JOIN party ON Transferout.pcode = party.pcode) INNER JOIN Transferoutdetail ON Transferout.Invno = Transferoutdetail.Invno) INNER JOIN Taxplan ON Transferoutdetail.taxper = Taxplan.taxname) INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode " &
                            "Where Transferout.Invno = '" & SafeInvno & "' " &
                            "GROUP BY " &
                            " TAXINQTY, " &
                            "Transferoutdetail.discountper,Transferoutdetail.discountrs, " &
                            "Transferoutdetail.RecPos,Transferoutdetail.Pno1,Transferoutdetail.Batchno," &
                            "Transferoutdetail.taxper,Taxplan.Account, " &
                            "party_1.pname, Taxplan.orderby, Taxplan.TaxOnRate, " &
                            "Taxplan.TaxOnFree, Transferoutdetail.rate, " &
                            "Transferoutdetail.mrp, Taxplan.[percent], " &
                            "Taxplan.afterbefore, Taxplan.CalculateOn, " &
                            "Taxplan.LessPerOnAmt,TaxPlan.reimbursable," &
                            "Taxplan.taxsur, party.bstno,Transferoutdetail.orgrate Order By Transferoutdetail.RecPos,Transferoutdetail.taxper,Taxplan.orderby"

        ElseIf P_Type = 3 Then
            ' reverse_Chg = 1 reads the reverse-charge detail rows limited to invtype 'PUR',
            ' positioned by ProductPos. Otherwise the ordinary purchase lines are read.
            If reverse_Chg = 1 Then
                ' Reverse-charge purchase rows: purchaserate serves as Rate, and discountrs is
                ' fixed at 0, so only the percentage discount applies.
                taxRowsSql = "SELECT TAXINQTY,purrevchargedetail.discountper,0 AS discountrs,purrevchargedetail.ProductPos As RecPos ,purrevchargedetail.Pno1 As Pno1," &
                                    "purrevchargedetail.Batchno As Batchno,purrevchargedetail.Taxplan As Taxper ," &
                                    "Taxplan.Account As Accno, party_1.pname As Accname, " &
                                    "Taxplan.orderby As Slno, Taxplan.TaxOnRate As TaxOnRate, Taxplan.TaxOnFree As TaxonFree, Sum(purrevchargedetail.quantity) AS Qty, Sum(purrevchargedetail.freequantity) AS Free, " &
                                    "purrevchargedetail.purchaserate As Rate, purrevchargedetail.mrp As Mrp, Sum(purrevchargedetail.discountamount) AS Discount, Taxplan.[percent] As [Percent], " &
                                    "Taxplan.afterbefore As afterbefore, Taxplan.LessPerOnAmt As LessPerOnAmt, Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable, Taxplan.taxsur As taxsur, " &
                                    "party.bstno  " &
                                    "FROM (((purchase INNER JOIN party ON purchase.pcode = party.pcode) INNER JOIN purrevchargedetail ON purchase.sno = purrevchargedetail.sno) INNER JOIN Taxplan ON purrevchargedetail.Taxplan = Taxplan.taxname) INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode Where Purchase.Sno = '" & SafeInvno & "' and purrevchargedetail.invtype='PUR' GROUP BY TAXINQTY, purrevchargedetail.discountper, purrevchargedetail.ProductPos, " & _
                                    "purrevchargedetail.Pno1,purrevchargedetail.Batchno,purrevchargedetail.Taxplan,Taxplan.Account, party_1.pname, Taxplan.orderby, Taxplan.TaxOnRate, Taxplan.TaxOnFree, purrevchargedetail.purchaserate, " & _
                                    "purrevchargedetail.mrp, Taxplan.percent, Taxplan.afterbefore, Taxplan.CalculateOn, Taxplan.LessPerOnAmt,TaxPlan.reimbursable,Taxplan.taxsur, party.bstno Order By purrevchargedetail.ProductPos,purrevchargedetail.taxplan,Taxplan.orderby"
            Else
                ' Ordinary purchase lines: quantities come from qtybilled/qtyfree and the line
                ' position from AutoInc. No orgrate is selected, so the rate always comes from
                ' purchaserate.
                taxRowsSql = "SELECT TAXINQTY, Purchasedetail.discountper,0 AS discountrs,Purchasedetail.AutoInc As RecPos,Purchasedetail.Pno1 As Pno1," &
                                    "Purchasedetail.Batchno As Batchno,purchasedetail.taxper As Taxper,Taxplan.Account As Accno, party_1.pname As Accname, " &
                                    "Taxplan.orderby As Slno, Taxplan.TaxOnRate As TaxOnRate, Taxplan.TaxOnFree As TaxonFree, Sum(purchasedetail.qtybilled) AS Qty, Sum(purchasedetail.qtyfree) AS Free, " &
                                    "purchasedetail.purchaserate As Rate, purchasedetail.mrp As Mrp, Sum(purchasedetail.discountamount) AS Discount, Taxplan.[percent] As [Percent], " &
                                    "Taxplan.afterbefore As afterbefore, Taxplan.LessPerOnAmt As LessPerOnAmt, Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable,Taxplan.taxsur As taxsur, " &
                                    "party.bstno  " &
                                    "FROM (((purchase INNER JOIN party ON purchase.pcode = party.pcode) INNER JOIN purchasedetail ON purchase.sno = purchasedetail.sno) INNER JOIN Taxplan ON purchasedetail.taxper = Taxplan.taxname) INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode Where Purchase.Sno = '" & SafeInvno & "' GROUP BY TAXINQTY, Purchasedetail.discountper, Purchasedetail.AutoInc,Purchasedetail.Pno1,Purchasedetail.Batchno,purchasedetail.taxper,Taxplan.Account, party_1.pname, Taxplan.orderby, Taxplan.TaxOnRate, Taxplan.TaxOnFree, purchasedetail.purchaserate, purchasedetail.Excise, purchasedetail.mrp, Taxplan.percent, Taxplan.afterbefore, Taxplan.CalculateOn, Taxplan.LessPerOnAmt,TaxPlan.reimbursable,Taxplan.taxsur, party.bstno Order By purchasedetail.AutoInc,purchasedetail.taxper,Taxplan.orderby"
            End If

        ElseIf P_Type = 4 Then
            ' Inward transfers, with the same column mapping as purchases.
            taxRowsSql = "SELECT TAXINQTY, Transferindetail.discountper,0 AS discountrs, Transferindetail.AutoInc As RecPos,Transferindetail.Pno1 As Pno1," &
                             "Transferindetail.Batchno As Batchno,Transferindetail.taxper As Taxper,Taxplan.Account As Accno, party_1.pname As Accname, " &
                             "Taxplan.orderby As Slno, Taxplan.TaxOnRate As TaxOnRate, Taxplan.TaxOnFree As TaxonFree, Sum(Transferindetail.qtybilled) AS Qty, Sum(Transferindetail.qtyfree) AS Free, " &
                             "Transferindetail.purchaserate As Rate, Transferindetail.mrp As Mrp, " &
                             "Sum(Transferindetail.discountamount) AS Discount, Taxplan.[percent] As [percent], Taxplan.afterbefore As afterbefore, Taxplan.LessPerOnAmt As LessPerOnAmt, " &
                             "Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable,Taxplan.taxsur As taxsur, party.bstno  FROM (((Transferin INNER JOIN party ON Transferin.pcode = party.pcode) INNER JOIN Transferindetail ON Transferin.sno = Transferindetail.sno) INNER JOIN Taxplan ON Transferindetail.taxper = Taxplan.taxname) INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode Where Transferin.Sno = '" & SafeInvno & "' GROUP BY TAXINQTY, Transferindetail.discountper, Transferindetail.AutoInc,Transferindetail.Pno1,Transferindetail.Batchno,Transferindetail.taxper,Taxplan.Account, party_1.pname, Taxplan.orderby, Taxplan.TaxOnRate, Taxplan.TaxOnFree, Transferindetail.purchaserate, Transferindetail.Excise, Transferindetail.mrp, Taxplan.[percent], Taxplan.CalculateOn, Taxplan.afterbefore,TaxPlan.reimbursable, Taxplan.LessPerOnAmt,Taxplan.taxsur, party.bstno Order By Transferindetail.AutoInc,Transferindetail.taxper,Taxplan.orderby"

        ElseIf P_Type = 5 Then
            ' Credit notes (types 5 and 6 share this shape). They also return status, scheme,
            ' rate2 and OrgRate, which the rate step uses to pick or derive the rate to tax.
            taxRowsSql = "SELECT TAXINQTY,Creditdetail.discountper,0 AS discountrs,Creditdetail.AutoInc As RecPos,creditdetail.status as status,creditdetail.scheme as scheme,Creditdetail.Pno1 As Pno1,Creditdetail.Batchno As Batchno,Creditdetail.taxtype As Taxper,Taxplan.Account As Accno," & _
                         " party_1.pname As Accname, Taxplan.orderby As Slno, Taxplan.TaxOnRate As TaxOnRate, Taxplan.TaxOnFree As TaxonFree, Sum(Creditdetail.Quantity) AS Qty, Sum(Creditdetail.quantityfree) AS Free, Creditdetail.rate1 As Rate,Creditdetail.rate2 as rate2," & _
                         " Creditdetail.mrp As Mrp, Sum(Creditdetail.discount) AS Discount, Taxplan.[percent] As [percent], Taxplan.afterbefore As afterbefore, Taxplan.LessPerOnAmt As LessPerOnAmt," & _
                         " Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable,Taxplan.taxsur As taxsur, party.bstno,Creditdetail.OrgRate as OrgRate " & _
                         " FROM (((Credit INNER JOIN party ON Credit.pcode = party.pcode) INNER JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno) INNER JOIN Taxplan ON Creditdetail.taxtype = Taxplan.taxname) INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode Where Credit.Creditno = '" & SafeInvno & "' GROUP BY TAXINQTY,Creditdetail.discountper, Creditdetail.AutoInc,creditdetail.status,creditdetail.scheme,Creditdetail.Pno1,Creditdetail.Batchno,Creditdetail.taxtype,Taxplan.Account, party_1.pname, Taxplan.orderby, Taxplan.TaxOnRate, Taxplan.TaxOnFree, Creditdetail.rate1,Creditdetail.rate2, Creditdetail.mrp, Taxplan.[percent], Taxplan.afterbefore, Taxplan.CalculateOn, Taxplan.LessPerOnAmt,TaxPlan.reimbursable,Taxplan.taxsur, party.bstno,Creditdetail.OrgRate Order By Creditdetail.AutoInc,Creditdetail.taxtype,Taxplan.orderby"

        ElseIf P_Type = 6 Then
            ' Debit notes: same columns as credit notes, keyed on debit.Creditno.
            taxRowsSql = "SELECT TAXINQTY, debitdetail.discountper,0 AS discountrs, debitdetail.AutoInc As RecPos,debitdetail.status as status,debitdetail.scheme as scheme,debitdetail.Pno1 As Pno1," &
                        "debitdetail.Batchno As Batchno,debitdetail.taxtype As Taxper," &
                        "Taxplan.Account As Accno, party_1.pname As Accname, Taxplan.orderby As Slno, " &
                        "Taxplan.TaxOnRate As TaxOnRate, Taxplan.TaxOnFree As TaxonFree," &
                        " Sum(debitdetail.Quantity) AS Qty, Sum(debitdetail.quantityfree) AS Free, debitdetail.rate1 As Rate,debitdetail.rate2 as rate2, " &
                        "debitdetail.mrp As Mrp, " &
                        "Sum(debitdetail.discount) AS Discount, Taxplan.[percent] As [percent], Taxplan.afterbefore As afterbefore," &
                        " Taxplan.LessPerOnAmt As LessPerOnAmt, Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable,Taxplan.taxsur As taxsur, party.bstno,debitdetail.OrgRate as OrgRate " &
                        " FROM (((debit INNER JOIN party ON debit.pcode = party.pcode) INNER JOIN debitdetail ON debit.Creditno = debitdetail.Creditno) INNER JOIN Taxplan ON debitdetail.taxtype = Taxplan.taxname) INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode " &
                        "Where debit.Creditno = '" & SafeInvno & "' GROUP BY TAXINQTY, debitdetail.discountper, debitdetail.AutoInc,debitdetail.status ,debitdetail.scheme,debitdetail.Pno1,debitdetail.Batchno,debitdetail.taxtype,Taxplan.Account," &
                        " party_1.pname, Taxplan.orderby, Taxplan.TaxOnRate, Taxplan.TaxOnFree, debitdetail.rate1,debitdetail.rate2, debitdetail.mrp, Taxplan.[percent], Taxplan.afterbefore, Taxplan.CalculateOn, Taxplan.LessPerOnAmt,TaxPlan.reimbursable,Taxplan.taxsur, party.bstno,debitdetail.OrgRate Order By debitdetail.AutoInc,debitdetail.taxtype,Taxplan.orderby"

        ElseIf P_Type = 7 Then
            ' Sample lines keyed by Invno, positioned by RecPos; no orgrate is selected.
            taxRowsSql = "SELECT TAXINQTY, Sampledetail.discountper,0 AS discountrs, Sampledetail.RecPos As RecPos,Sampledetail.Pno1 As Pno1,Sampledetail.Batchno As Batchno,Sampledetail.taxper As Taxper,Taxplan.Account As Accno, party_1.pname As Accname, Taxplan.orderby As Slno, Taxplan.TaxOnRate As TaxOnRate, Taxplan.TaxOnFree As TaxonFree, Sum(Sampledetail.Quantity) AS Qty, Sum(Sampledetail.freequantity) AS Free, Sampledetail.rate As Rate, Sampledetail.mrp As Mrp, Sum(Sampledetail.discount) AS Discount, Taxplan.[percent] As [percent], Taxplan.afterbefore As afterbefore, Taxplan.LessPerOnAmt As LessPerOnAmt, Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable,Taxplan.taxsur As taxsur, party.bstno  FROM (((Sample INNER JOIN party ON Sample.pcode = party.pcode) INNER JOIN Sampledetail ON Sample.Invno = Sampledetail.Invno) INNER JOIN Taxplan ON Sampledetail.taxper = Taxplan.taxname) INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode Where Sample.Invno = '" & SafeInvno & "' GROUP BY TAXINQTY, Sampledetail.discountper, Sampledetail.RecPos,Sampledetail.Pno1,Sampledetail.Batchno,Sampledetail.taxper,Taxplan.Account, party_1.pname, Taxplan.orderby, Taxplan.TaxOnRate, Taxplan.TaxOnFree, Sampledetail.rate, Sampledetail.mrp, Taxplan.[percent], Taxplan.afterbefore, Taxplan.CalculateOn, Taxplan.LessPerOnAmt,TaxPlan.reimbursable,Taxplan.taxsur, party.bstno Order By Sampledetail.RecPos,Sampledetail.taxper,Taxplan.orderby"

        ElseIf P_Type = 8 Then
            ' Challan lines with purchase-style columns (qtybilled, qtyfree, Purchaserate).
            taxRowsSql = "SELECT TAXINQTY, Challandetail.discountper,0 AS discountrs, Challandetail.AutoInc As RecPos,Challandetail.Pno1 As Pno1," &
                            "Challandetail.Batchno As Batchno,Challandetail.taxper As Taxper,Taxplan.Account As Accno, " &
                            "party_1.pname As Accname, Taxplan.orderby As Slno, Taxplan.TaxOnRate As TaxOnRate, Taxplan.TaxOnFree As TaxonFree," &
                            " Sum(Challandetail.qtybilled) AS Qty, Sum(Challandetail.qtyfree) AS Free, Challandetail.Purchaserate As Rate, Challandetail.mrp As Mrp," &
                            " Sum(Challandetail.discountamount) AS Discount, Taxplan.[percent] As [Percent], Taxplan.afterbefore As afterbefore," &
                            " Taxplan.LessPerOnAmt As LessPerOnAmt, Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable,Taxplan.taxsur As taxsur, party.bstno " &
                            " FROM (((Challan INNER JOIN party ON Challan.pcode = party.pcode) INNER JOIN Challandetail ON Challan.sno = Challandetail.sno) INNER JOIN Taxplan ON Challandetail.taxper = Taxplan.taxname) INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode Where Challan.Sno = '" & SafeInvno & "' GROUP BY TAXINQTY, Challandetail.discountper,Challandetail.AutoInc,Challandetail.Pno1,Challandetail.Batchno,Challandetail.taxper,Taxplan.Account, party_1.pname, Taxplan.orderby, Taxplan.TaxOnRate, Taxplan.TaxOnFree, Challandetail.purchaserate, Challandetail.Excise, Challandetail.mrp, Taxplan.percent, Taxplan.afterbefore, Taxplan.CalculateOn, Taxplan.LessPerOnAmt,TaxPlan.reimbursable,Taxplan.taxsur, party.bstno Order By Challandetail.AutoInc,Challandetail.taxper,Taxplan.orderby"

        ElseIf P_Type = 9 Then
            ' Pack lines, including orgrate; type 9 therefore joins types 1 and 2 in the orgrate
            ' branch of the rate step.
            taxRowsSql = "SELECT TAXINQTY, Packdetail.discountper,0 AS discountrs, Packdetail.RecPos As RecPos,Packdetail.Pno1 As Pno1,Packdetail.Batchno As Batchno," &
                            "Packdetail.taxper As Taxper,Taxplan.Account As Accno, party_1.pname As Accname, Taxplan.orderby As Slno, Taxplan.TaxOnRate As TaxOnRate, Taxplan.TaxOnFree As TaxonFree," &
                            " Sum(Packdetail.Quantity) AS Qty, Sum(Packdetail.freequantity) AS Free, Packdetail.rate As Rate, Packdetail.mrp As Mrp, Sum(Packdetail.discount) AS Discount," &
                            " Taxplan.[percent] As [percent], Taxplan.afterbefore As afterbefore, Taxplan.LessPerOnAmt As LessPerOnAmt, Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable,Taxplan.taxsur As taxsur, " &
                            "party.bstno,Packdetail.orgrate as orgrate " &
                            " FROM (((Pack INNER JOIN party ON Pack.pcode = party.pcode) INNER JOIN Packdetail ON Pack.Invno = Packdetail.Invno) INNER JOIN Taxplan ON Packdetail.taxper = Taxplan.taxname) INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode Where Pack.Invno = '" & _
                            SafeInvno & "' GROUP BY TAXINQTY,Packdetail.discountper, Packdetail.RecPos,Packdetail.Pno1,Packdetail.Batchno,Packdetail.taxper,Taxplan.Account, party_1.pname, Taxplan.orderby, Taxplan.TaxOnRate, Taxplan.TaxOnFree, Packdetail.rate, Packdetail.mrp, Taxplan.[percent], Taxplan.afterbefore, Taxplan.CalculateOn, Taxplan.LessPerOnAmt,TaxPlan.reimbursable,Taxplan.taxsur, party.bstno,Packdetail.orgrate Order By Packdetail.RecPos,Packdetail.taxper,Taxplan.orderby"

        ElseIf P_Type = 10 Then
            ' Quotation lines keyed by Invno as quoted text; type 15 reads the same tables but
            ' compares Invno as a number.
            taxRowsSql = "SELECT TAXINQTY, Quotationdetail.discountper,0 AS discountrs, Quotationdetail.AutoInc As RecPos,Quotationdetail.Pno1 As Pno1," &
                            "Quotationdetail.Batchno As Batchno,Quotationdetail.taxper As Taxper,Taxplan.Account As Accno, party_1.pname As Accname," &
                            " Taxplan.orderby As Slno, Taxplan.TaxOnRate As TaxOnRate, Taxplan.TaxOnFree As TaxonFree, " &
                            "Sum(Quotationdetail.Quantity) AS Qty, Sum(Quotationdetail.freequantity) AS Free, Quotationdetail.rate As Rate, Quotationdetail.mrp As Mrp, " &
                            "Sum(Quotationdetail.discount) AS Discount, Taxplan.[percent] As [percent], Taxplan.afterbefore As afterbefore, " &
                            "Taxplan.LessPerOnAmt As LessPerOnAmt, Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable,Taxplan.taxsur As taxsur, party.bstno  FROM (((Quotation INNER JOIN party ON Quotation.pcode = party.pcode) INNER JOIN Quotationdetail ON Quotation.Invno = Quotationdetail.Invno) INNER JOIN Taxplan ON Quotationdetail.taxper = Taxplan.taxname) INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode Where Quotation.Invno = '" & SafeInvno & "' GROUP BY TAXINQTY, Quotationdetail.discountper, Quotationdetail.AutoInc,Quotationdetail.Pno1,Quotationdetail.Batchno,Quotationdetail.taxper,Taxplan.Account, party_1.pname, Taxplan.orderby, Taxplan.TaxOnRate, Taxplan.TaxOnFree, Quotationdetail.rate, Quotationdetail.mrp, Taxplan.[percent], Taxplan.afterbefore, Taxplan.CalculateOn, Taxplan.LessPerOnAmt,TaxPlan.reimbursable,Taxplan.taxsur, party.bstno Order By Quotationdetail.AutoInc,Quotationdetail.taxper,Taxplan.orderby"
        ElseIf P_Type = 11 Then
            ' Inward orders keyed numerically by sno. orgrate is returned as a constant 0.
            taxRowsSql = "SELECT TAXINQTY, orderindetail.discountper,0 AS discountrs, orderindetail.AutoInc As RecPos,orderindetail.Pno1 As Pno1," &
                            "orderindetail.Batchno As Batchno,orderindetail.taxper As Taxper,Taxplan.Account As Accno, party_1.pname As Accname," &
                            " Taxplan.orderby As Slno, Taxplan.TaxOnRate As TaxOnRate, Taxplan.TaxOnFree As TaxonFree, " &
                            "Sum(orderindetail.Quantity) AS Qty, Sum(orderindetail.free) AS Free, orderindetail.rate As Rate, orderindetail.mrp As Mrp, " &
                            "Sum(orderindetail.discount) AS Discount, Taxplan.[percent] As [percent], Taxplan.afterbefore As afterbefore, " &
                            "Taxplan.LessPerOnAmt As LessPerOnAmt, Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable,Taxplan.taxsur As taxsur, party.bstno,0 as orgrate  FROM (((orderin INNER JOIN party ON orderin.pcode = party.pcode) INNER JOIN orderindetail ON orderin.sno = orderindetail.sno) INNER JOIN Taxplan ON orderindetail.taxper = Taxplan.taxname) INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode Where orderin.sno = " & Val(P_Invno) & " GROUP BY TAXINQTY, orderindetail.discountper, orderindetail.AutoInc,orderindetail.Pno1,orderindetail.Batchno,orderindetail.taxper,Taxplan.Account, party_1.pname, Taxplan.orderby, Taxplan.TaxOnRate, Taxplan.TaxOnFree, orderindetail.rate, orderindetail.mrp, Taxplan.[percent], Taxplan.afterbefore, Taxplan.CalculateOn, Taxplan.LessPerOnAmt,TaxPlan.reimbursable,Taxplan.taxsur, party.bstno Order By orderindetail.AutoInc,orderindetail.taxper,Taxplan.orderby "

        ElseIf P_Type = 12 Then
            ' Company orders: Mrp is returned as a constant 0, so tax modes 2 and 3 give a zero
            ' base for these rows.
            taxRowsSql = "SELECT TAXINQTY,0 AS discountrs, companyorderdetail.discountper, companyorderdetail.AutoInc As RecPos,companyorderdetail.Pno1 As Pno1," &
                            "companyorderdetail.Batchno As Batchno,companyorderdetail.taxper As Taxper,Taxplan.Account As Accno, party_1.pname As Accname," &
                            " Taxplan.orderby As Slno, Taxplan.TaxOnRate As TaxOnRate, Taxplan.TaxOnFree As TaxonFree, " &
                            "Sum(companyorderdetail.Quantity) AS Qty, Sum(companyorderdetail.free) AS Free, companyorderdetail.rate As Rate,  0  As Mrp, " &
                            "Sum(companyorderdetail.discountAmount) AS Discount, Taxplan.[percent] As [percent], Taxplan.afterbefore As afterbefore, " &
                            "Taxplan.LessPerOnAmt As LessPerOnAmt, Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable,Taxplan.taxsur As taxsur, party.bstno,0 as orgrate FROM (((companyorder INNER JOIN party ON companyorder.pcode = party.pcode) INNER JOIN companyorderdetail ON companyorder.sno = companyorderdetail.sno) INNER JOIN Taxplan ON companyorderdetail.taxper = Taxplan.taxname) INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode Where companyorder.sno = " & Val(P_Invno) & " GROUP BY TAXINQTY,companyorderdetail.discountper, companyorderdetail.AutoInc,companyorderdetail.Pno1,companyorderdetail.Batchno,companyorderdetail.taxper,Taxplan.Account, party_1.pname, Taxplan.orderby, Taxplan.TaxOnRate, Taxplan.TaxOnFree, companyorderdetail.rate,  Taxplan.[percent], Taxplan.afterbefore, Taxplan.CalculateOn, Taxplan.LessPerOnAmt,TaxPlan.reimbursable,Taxplan.taxsur, party.bstno Order By companyorderdetail.AutoInc,companyorderdetail.taxper,Taxplan.orderby"

        ElseIf P_Type = 13 Then
            ' Replacement-in lines: rate1 is the rate and taxtype names the plan, as with credit
            ' notes, but without the scheme or status handling.
            taxRowsSql = "SELECT TAXINQTY,0 AS discountrs, replaceindetail.discountper, replaceindetail.AutoInc As RecPos,replaceindetail.Pno1 As Pno1," &
                            "replaceindetail.Batchno As Batchno,replaceindetail.taxtype As Taxper,Taxplan.Account As Accno, party_1.pname As Accname," &
                            " Taxplan.orderby As Slno, Taxplan.TaxOnRate As TaxOnRate, Taxplan.TaxOnFree As TaxonFree, " &
                            "Sum(replaceindetail.Quantity) AS Qty, Sum(replaceindetail.quantityfree) AS Free, replaceindetail.rate1 As Rate,  replaceindetail.Mrp, " &
                            "Sum(replaceindetail.discount) AS Discount, Taxplan.[percent] As [percent], Taxplan.afterbefore As afterbefore, " &
                            "Taxplan.LessPerOnAmt As LessPerOnAmt, Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable,Taxplan.taxsur As taxsur, party.bstno,0 as orgrate FROM (((replacein INNER JOIN party ON replacein.pcode = party.pcode) INNER JOIN replaceindetail ON replacein.creditno = replaceindetail.creditno) INNER JOIN Taxplan ON replaceindetail.taxtype = Taxplan.taxname) INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode Where replacein.creditno = " & Val(P_Invno) & " GROUP BY TAXINQTY,replaceindetail.discountper, replaceindetail.AutoInc,replaceindetail.Pno1,replaceindetail.Mrp,replaceindetail.Batchno,replaceindetail.taxtype,Taxplan.Account, party_1.pname, Taxplan.orderby, Taxplan.TaxOnRate, Taxplan.TaxOnFree, replaceindetail.rate1,  Taxplan.[percent], Taxplan.afterbefore, Taxplan.CalculateOn, Taxplan.LessPerOnAmt,TaxPlan.reimbursable,Taxplan.taxsur, party.bstno Order By replaceindetail.AutoInc,replaceindetail.taxtype,Taxplan.orderby"

        ElseIf P_Type = 14 Then
            ' Replacement-out lines keyed numerically by invno.
            taxRowsSql = "SELECT TAXINQTY,0 AS discountrs,replaceoutdetail.discountper, replaceoutdetail.AutoInc As RecPos,replaceoutdetail.Pno1 As Pno1," &
                              "replaceoutdetail.Batchno As Batchno,replaceoutdetail.taxper As Taxper,Taxplan.Account As Accno, party_1.pname As Accname," &
                              " Taxplan.orderby As Slno, Taxplan.TaxOnRate As TaxOnRate, Taxplan.TaxOnfree As Taxonfree, " &
                              "Sum(replaceoutdetail.Quantity) AS Qty, Sum(replaceoutdetail.freequantity) AS Free, replaceoutdetail.rate As Rate,  replaceoutdetail.Mrp, " &
                              "Sum(replaceoutdetail.discount) AS Discount, Taxplan.[percent] As [percent], Taxplan.afterbefore As afterbefore, " &
                              "Taxplan.LessPerOnAmt As LessPerOnAmt, Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable,Taxplan.taxsur As taxsur, party.bstno,0 as orgrate FROM (((replaceout INNER JOIN party ON replaceout.pcode = party.pcode) INNER JOIN replaceoutdetail ON replaceout.invno = replaceoutdetail.invno) INNER JOIN Taxplan ON replaceoutdetail.taxper = Taxplan.taxname) INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode Where replaceout.invno = " & Val(P_Invno) & " GROUP BY TAXINQTY,replaceoutdetail.discountper, replaceoutdetail.AutoInc,replaceoutdetail.Pno1,replaceoutdetail.Mrp,replaceoutdetail.Batchno,replaceoutdetail.taxper,Taxplan.Account, party_1.pname, Taxplan.orderby, Taxplan.TaxOnRate, Taxplan.TaxOnfree, replaceoutdetail.rate,  Taxplan.[percent], Taxplan.afterbefore, Taxplan.CalculateOn, Taxplan.LessPerOnAmt,TaxPlan.reimbursable,Taxplan.taxsur, party.bstno Order By replaceoutdetail.AutoInc,replaceoutdetail.taxper,Taxplan.orderby"
        ElseIf P_Type = 15 Then
            ' Quotation lines again, compared numerically on invno, with orgrate fixed at 0.
            taxRowsSql = "SELECT TAXINQTY,0 AS discountrs,Quotationdetail.discountper, Quotationdetail.AutoInc As RecPos,Quotationdetail.Pno1 As Pno1," &
                              "Quotationdetail.Batchno As Batchno,Quotationdetail.taxper As Taxper,Taxplan.Account As Accno, party_1.pname As Accname," &
                              " Taxplan.orderby As Slno, Taxplan.TaxOnRate As TaxOnRate, Taxplan.TaxOnfree As Taxonfree, " &
                              "Sum(Quotationdetail.Quantity) AS Qty, Sum(Quotationdetail.freequantity) AS Free, Quotationdetail.rate As Rate,  Quotationdetail.Mrp, " &
                              "Sum(Quotationdetail.discount) AS Discount, Taxplan.[percent] As [percent], Taxplan.afterbefore As afterbefore, " &
                              "Taxplan.LessPerOnAmt As LessPerOnAmt, Taxplan.CalculateOn As CalculateOn,TaxPlan.reimbursable As reimbursable,Taxplan.taxsur As taxsur, party.bstno,0 as orgrate   FROM (((Quotation INNER JOIN party ON Quotation.pcode = party.pcode) INNER JOIN Quotationdetail ON Quotation.invno = Quotationdetail.invno) INNER JOIN Taxplan ON Quotationdetail.taxper = Taxplan.taxname) INNER JOIN party AS party_1 ON Taxplan.account = party_1.pcode Where Quotation.invno = " & Val(P_Invno) & " GROUP BY TAXINQTY, Quotationdetail.discountper, Quotationdetail.AutoInc,Quotationdetail.Pno1,Quotationdetail.Mrp,Quotationdetail.Batchno,Quotationdetail.taxper,Taxplan.Account, party_1.pname, Taxplan.orderby, Taxplan.TaxOnRate, Taxplan.TaxOnfree, Quotationdetail.rate,  Taxplan.[percent], Taxplan.afterbefore, Taxplan.CalculateOn, Taxplan.LessPerOnAmt,TaxPlan.reimbursable,Taxplan.taxsur, party.bstno Order By Quotationdetail.AutoInc,Quotationdetail.taxper,Taxplan.orderby"

        End If

        Dim RecorSet As New ADODB.Recordset

        txx += vbCrLf & "6-1-2: " & Format(Now(), "dd/MM/yyyy hh:mm:ss am/pm")

        ' Clearing Err here means the check after the open reacts only to a failure in the delete
        ' or the open, not to a condition skipped earlier.
        Err.Clear()
        ' Deletes the old summary for this document and type before recomputing, so running this
        ' again replaces rows instead of adding to them.
        P_Con.Execute("Delete * From Invtaxdetail Where Invno = '" & SafeInvno & "' And Val(Type) = '" & P_Type & "'")
        txx += vbCrLf & "6-1-3: " & Format(Now(), "dd/MM/yyyy hh:mm:ss am/pm")

        ' The static cursor gives a real RecordCount and allows the MoveFirst after the pre-scan
        ' below.
        RecorSet.Open(taxRowsSql, P_Con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If Err.Number <> 0 Then
            Dim OpenErr As Exception = Err.GetException()
            ' Error trapping is switched back on before the throw; otherwise Resume Next would
            ' swallow the exception.
            On Error GoTo 0
            Throw OpenErr
        End If
        txx += vbCrLf & "6-1-4: " & Format(Now(), "dd/MM/yyyy hh:mm:ss am/pm")

        TotalCalOnAmt = 0
        taxOnAmt = 0

        ' Row count taken before any movement. When it is zero, the main loop is skipped and only
        ' the insert loop runs, over an empty dictionary.
        Dim RecordCnt As Integer = RecorSet.RecordCount
        OnAmount = 0 : TaxOnRate1 = 0 : LessAmt = 0 : ExcisePercent = 0
        Taxamt1 = 0 : OnAmt = 0 : ExciseAmt = 0 : taxableAmt = 0 : Discount = 0 : preRecPos = 0

        Dim findper As Boolean
        Dim TotalTaxPer As Double
        findper = False
        TotalTaxPer = 0
        ' Pre-scan used only when the document yields exactly two rows. It adds up the percent of
        ' every mode-3 (tax included in MRP) row, so both taxes can be taken out of the MRP
        ' together. Example: two mode-3 rows at 6% each give TotalTaxPer = 12.
        If RecorSet.RecordCount = 2 Then
            Do Until RecorSet.EOF
                If IsDBNull(RecorSet.Fields("taxonrate").Value) = False Then
                    If Val(RecorSet.Fields("taxonrate").Value) = 3 Then
                        findper = True
                        TotalTaxPer = TotalTaxPer + Val(RecorSet.Fields("percent").Value)
                    End If
                End If
                RecorSet.MoveNext()
            Loop
        End If
        ' Rewinds after the pre-scan so the main loop starts from the first row.
        RecorSet.MoveFirst()

        If RecordCnt > 0 Then
            txx += vbCrLf & "6-1-5: " & Format(Now(), "dd/MM/yyyy hh:mm:ss am/pm")

            Do Until RecorSet.EOF
                ' A new RecPos starts a new item: the running tax total and the first tax of the
                ' item are cleared, so tax-on-tax never crosses from one item into the next.
                If preRecPos <> RecorSet.Fields("RecPos").Value Then
                    taxOnAmt = 0
                    TotalTaxamt = 0
                End If
                ' Amounts that belong to a single row are cleared on every pass, so nothing from
                ' the previous row leaks into this one.
                OnAmount = 0
                TaxOnRate1 = 0
                LessAmt = 0
                ExcisePercent = 0
                Taxamt1 = 0
                OnAmt = 0
                ExciseAmt = 0
                taxableAmt = 0
                Discount = 0
                preRecPos = RecorSet.Fields("RecPos").Value
                ' A Null field's ToString gives an empty string, so a missing product number or
                ' batch becomes 0 or "".
                If RecorSet.Fields("Pno1").Value.ToString() <> "" Then
                    Pno1 = RecorSet.Fields("Pno1").Value
                Else
                    Pno1 = 0
                End If
                If RecorSet.Fields("Batchno").Value.ToString() <> "" Then
                    BatchN = RecorSet.Fields("Batchno").Value
                Else
                    BatchN = ""
                End If
                ' Types 1, 2 and 9 have an orgrate column. When orgrate is positive,
                ' SK_GetHasSchemeTaxPlan decides, per tax plan, whether the tax is computed on
                ' orgrate or on rate; otherwise Rate is used.
                If P_Type = 1 Or P_Type = 2 Or P_Type = 9 Then
                    If RecorSet.Fields("orgrate").Value > 0 Then
                        taxper = RecorSet.Fields("Taxper").Value
                        If SK_GetHasSchemeTaxPlan(taxper, TaxTable) Then
                            ratebs = RecorSet.Fields("orgrate").Value
                        Else
                            ratebs = RecorSet.Fields("rate").Value
                        End If
                    Else
                        If RecorSet.Fields("Rate").Value.ToString() <> "" Then
                            ' Format turns the value into text with at most four decimals, and
                            ' assigning that text to the Double rounds the rate to that precision.
                            ratebs = Format(RecorSet.Fields("Rate").Value, "########0.00##")
                        Else
                            ratebs = 0
                        End If
                    End If
                ElseIf P_Type = 5 Or P_Type = 6 Then
                    Dim FinalRateCredit As Double = 0

                    ' For status "P" with a positive rate2, the difference is taxed. Example:
                    ' rate2 100 and Rate 40 give 60. Any other status, or rate2 of 0 or less, uses
                    ' Rate as it is.
                    If RecorSet.Fields("status").Value = "P" Then
                        If RecorSet.Fields("rate2").Value > 0 Then
                            FinalRateCredit = RecorSet.Fields("rate2").Value - RecorSet.Fields("Rate").Value
                        Else
                            FinalRateCredit = RecorSet.Fields("Rate").Value
                        End If
                    Else
                        FinalRateCredit = RecorSet.Fields("Rate").Value
                    End If

                    If RecorSet.Fields("OrgRate").Value > 0 Then
                        taxper = RecorSet.Fields("Taxper").Value
                        If SK_GetHasSchemeTaxPlan(taxper, TaxTable) Then
                            ratebs = RecorSet.Fields("orgrate").Value
                        Else
                            ratebs = RecorSet.Fields("rate").Value
                        End If
                    Else
                        ' Without a positive OrgRate, a scheme such as "2+1" spreads the price
                        ' over paid and free units: FinalRateCredit 90 gives 90 × 2 / 3 = 60. A
                        ' scheme with no "+", an empty scheme, "0" or Null keeps FinalRateCredit
                        ' unchanged.
                        If IsDBNull(RecorSet.Fields("scheme").Value) = False Then
                            If RecorSet.Fields("scheme").Value <> "" And RecorSet.Fields("scheme").Value <> "0" Then
                                SlashIndex = InStr(RecorSet.Fields("scheme").Value, "+")

                                If SlashIndex > 0 Then
                                    QTyRate = 0
                                    Ary = Split(RecorSet.Fields("scheme").Value, "+")
                                    QTyRate = Val(Ary(0))
                                    QTyRate = QTyRate + Val(Ary(1))
                                    ratebs = FinalRateCredit * Ary(0) / QTyRate
                                Else
                                    ratebs = FinalRateCredit
                                End If
                            Else
                                ratebs = FinalRateCredit
                            End If
                        Else
                            ratebs = FinalRateCredit
                        End If
                    End If
                Else
                    ' All other types take Rate as it is, rounded to at most four decimals.
                    If RecorSet.Fields("Rate").Value.ToString() <> "" Then
                        ratebs = Format(RecorSet.Fields("Rate").Value, "########0.00##")
                    Else
                        ratebs = 0
                    End If
                End If

                ' Early MRP value used only in the product key below; it is read again further
                ' down with more decimals before being used in any amount.
                If RecorSet.Fields("Mrp").Value.ToString() <> "" Then
                    mrp = Format(RecorSet.Fields("Mrp").Value, "########0.00##")
                Else
                    mrp = 0
                End If

                ' The key changes whenever product, batch, rate or MRP changes; for example
                ' product 12, batch "B1", rate 50, MRP 60 gives "12B15060".
                currentPno = Pno1 & BatchN & ratebs & mrp
                If currentPno <> prePno Then
                    Inctax = 0
                    InclTax = 0
                End If
                prePno = Pno1 & BatchN & ratebs & mrp

                ' A change of tax plan also clears the included-tax trackers, even when the
                ' product key is the same.
                currentTax = RecorSet.Fields("Taxper").Value
                If currentTax <> preTax Then
                    Inctax = 0
                    InclTax = 0
                End If
                preTax = RecorSet.Fields("Taxper").Value

                If RecorSet.Fields("Accname").Value <> "" Then
                    Accname = RecorSet.Fields("Accname").Value
                Else
                    Accname = ""
                End If

                If RecorSet.Fields("Accno").Value.ToString <> "" Then
                    acccno = RecorSet.Fields("Accno").Value
                Else
                    acccno = ""
                End If

                ' Quantities, discount and MRP are rounded to at most six decimals through the
                ' same Format-then-Double conversion.
                If RecorSet.Fields("Qty").Value.ToString() <> "" Then
                    QTy = Format(RecorSet.Fields("Qty").Value, "########0.00####")
                Else
                    QTy = 0
                End If
                If RecorSet.Fields("Free").Value.ToString() <> "" Then
                    freeQty = Format(RecorSet.Fields("Free").Value, "########0.00####")
                Else
                    freeQty = 0
                End If

                If RecorSet.Fields("Discount").Value.ToString <> "" Then
                    Discount = Format(RecorSet.Fields("Discount").Value, "########0.00####")
                Else
                    Discount = 0
                End If

                If RecorSet.Fields("Mrp").Value.ToString() <> "" Then
                    mrp = Format(RecorSet.Fields("Mrp").Value, "########0.00####")
                Else
                    mrp = 0
                End If

                ' Percent is the rate of this Taxplan row and is applied to the base worked out
                ' below.
                If RecorSet.Fields("Percent").Value.ToString() <> "" Then
                    taxPer1 = RecorSet.Fields("Percent").Value
                Else
                    taxPer1 = 0
                End If

                ' LessPerOnAmt is a percentage taken off the base before tax (abatement).
                If RecorSet.Fields("LessPerOnAmt").Value.ToString() <> "" Then
                    LessPer = Format(RecorSet.Fields("LessPerOnAmt").Value, "########0.00####")
                Else
                    LessPer = 0
                End If
                ' For plans marked to tax free goods, free units count toward the taxed quantity:
                ' 10 billed plus 2 free gives 12.
                If RecorSet.Fields("TaxonFree").Value = True Then
                    QTy = Val(QTy) + Val(freeQty)
                End If

                ' InclTax starts at 0 for every row, so where it is added to the base below, it
                ' adds nothing.
                InclTax = 0

                ' TaxOnRate chooses the base. 1 = quantity × rate, 2 = quantity × MRP, 3 = MRP
                ' value with the tax taken out. Any other value leaves the base at 0. ExciseAmt
                ' and taxableAmt are set here but are not used later in this method.
                If RecorSet.Fields("TaxOnRate").Value = "1" Then
                    TaxOnRate1 = Val(QTy) * Val(ratebs)
                    ExciseAmt = Val(QTy) * Val(mrp)
                    taxableAmt = Val(QTy) * Val(ratebs)

                    ' afterbefore = 1 takes the discount off the base before tax. Example: 10 × 50
                    ' = 500, with 10% off (50) and a flat 5 off, gives a base of 445. Otherwise
                    ' the summed Discount from the query is not applied.
                    If RecorSet.Fields("afterbefore").Value = 1 Then
                        Discount = Val(TaxOnRate1) * Val(RecorSet.Fields("discountper").Value) / 100
                        If Val(RecorSet.Fields("discountrs").Value) > 0 Then
                            Discount = Discount + Val(RecorSet.Fields("discountrs").Value)
                        End If
                        TaxOnRate1 = Val(TaxOnRate1) - Val(Discount)
                    End If

                ElseIf RecorSet.Fields("TaxOnRate").Value = "2" Then
                    TaxOnRate1 = Val(QTy) * Val(mrp)
                    ExciseAmt = Val(QTy) * Val(mrp)
                    taxableAmt = Val(QTy) * Val(ratebs)

                ElseIf RecorSet.Fields("TaxOnRate").Value = "3" Then
                    ' Mode 3 removes tax from an MRP that already includes it. Example: 10 × 112 =
                    ' 1120 at 12% gives 1120 / 112 × 100 = 1000. When the two-row pre-scan found
                    ' mode-3 rows, their combined percent is used as the divisor instead of this
                    ' row's own percent.
                    If findper = True Then
                        TaxOnRatePer = 100 + Val(TotalTaxPer)
                    Else
                        TaxOnRatePer = 100 + Val(taxPer1)
                    End If

                    CalOnamtorg = 0
                    OnAmt = 0

                    TaxOnRate1 = Val(QTy) * Val(mrp)

                    ' This abatement is worked out on the MRP value, but it is recalculated below
                    ' on the tax-free amount and is never subtracted in mode 3.
                    If Val(LessPer) > 0 Then
                        OnAmt = Val(TaxOnRate1) * Val(LessPer) / 100
                    End If

                    ' A base or divisor of zero or less leaves CalOnamtorg at 0, which avoids
                    ' dividing by zero.
                    If Val(TaxOnRate1) > 0 Then
                        If Val(TaxOnRatePer) > 0 Then
                            CalOnamtorg = Val(TaxOnRate1) / Val(TaxOnRatePer) * 100
                        End If
                    End If

                    TaxOnRate1 = Val(CalOnamtorg)
                    ExciseAmt = Val(CalOnamtorg)
                    taxableAmt = Val(QTy) * Val(ratebs)
                    ' Taxamt1 is replaced by the tax computation further down, so this value never
                    ' reaches the totals.
                    Taxamt1 = Format(Val(CalOnamtorg), "########0.00####")

                End If

                ' Abatement on the current base. Example: a base of 445 with LessPer 20 gives
                ' OnAmt 89.
                If Val(LessPer) > 0 Then
                    OnAmt = Val(TaxOnRate1) * Val(LessPer) / 100
                    OnAmt = Format(Val(OnAmt), "########0.00####")
                End If

                ' Modes 1 and 2 subtract the abatement: 445 − 89 = 356. InclTax is still 0 at this
                ' point.
                If RecorSet.Fields("TaxOnRate").Value <> "3" Then
                    TaxOnRate1 = Val(TaxOnRate1) - Val(OnAmt) + Val(InclTax)
                End If

                ' taxsur = 2 makes the row a tax on tax: with CalculateOn 2 it uses the item's
                ' first tax, otherwise all tax so far on the item. Example: first tax 100, so a 2%
                ' surcharge is 2.
                If RecorSet.Fields("taxsur").Value = 2 Then
                    If RecorSet.Fields("CalculateOn").Value = "2" Then
                        TaxOnRate1 = Val(taxOnAmt)
                    Else
                        TaxOnRate1 = Val(TotalTaxamt)
                    End If
                Else
                    ' For ordinary taxes, CalculateOn 2 keeps the base as it is, and any other
                    ' value adds the item's earlier taxes. Example: base 1000 plus an earlier tax
                    ' of 100 gives 1100.
                    If RecorSet.Fields("CalculateOn").Value = "2" Then
                        TaxOnRate1 = Val(TaxOnRate1)
                    Else
                        TaxOnRate1 = Val(TaxOnRate1) + Val(TotalTaxamt)
                    End If
                End If

                Dim taxinqty As Double = 0

                taxinqty = RecorSet.Fields("TaxInQty").Value

                ' TaxInQty = 0 means a percentage tax on the base. Any other value is a fixed
                ' amount per unit: 12 units × 1.5 = 18.
                If taxinqty = 0 Then
                    Taxamt1 = Val(TaxOnRate1) * Val(taxPer1) / 100
                Else
                    Taxamt1 = Val(QTy) * Val(RecorSet.Fields("TaxInQty").Value)

                End If

                ' Tax is rounded to two decimals before it goes into any running total, so 10.456
                ' counts as 10.46.
                Taxamt1 = Format(Val(Taxamt1), "########0.00")

                InclTax = Val(InclTax) + Val(Taxamt1)

                ' taxOnAmt keeps the first nonzero tax of the item, which is the base for later
                ' CalculateOn 2 surcharges. A zero-tax row leaves the slot open for the next row.
                If taxOnAmt = 0 Then
                    taxOnAmt = Val(Taxamt1)
                End If

                ' The running total of the item's tax feeds the cascade for the item's later
                ' plans.
                TotalTaxamt = Val(TotalTaxamt) + Val(Taxamt1)

                ' Val turns the account code into a number, and assigning it to the String key
                ' gives its text form, so "0012" and "12" share one key and a non-numeric code
                ' becomes "0".
                AccNoKey = Val(acccno)

                If AccTotals.Exists(AccNoKey) = False Then
                    ' The first row seen for an account sets the account name kept for that key.
                    AccTotals.Add(AccNoKey, New Object() {Accname, 0.0, 0.0})
                End If

                ' The array is read, updated and written back, adding this row's base to slot 1
                ' and its tax to slot 2.
                ItemAmt = AccTotals(AccNoKey)
                ItemAmt(1) = CDbl(ItemAmt(1)) + Val(TaxOnRate1)
                ItemAmt(2) = CDbl(ItemAmt(2)) + Val(Taxamt1)
                AccTotals(AccNoKey) = ItemAmt

                RecorSet.MoveNext()

            Loop
            txx += vbCrLf & "6-1-6: " & Format(Now(), "dd/MM/yyyy hh:mm:ss am/pm")
        End If
        RecorSet.Close()
        ' Clears errors left from skipped row-level problems, so only a failed insert triggers the
        ' check inside the loop.
        Err.Clear()
        ' One Invtaxdetail row per tax account. TaxOnAmt holds the summed bases of every row for
        ' that account, including bases that were themselves tax amounts.
        For Each AccKey In AccTotals.Keys
            TaxaccDetail = AccTotals(AccKey)
            SaleAmt = TaxaccDetail(1)
            TaxAmt = TaxaccDetail(2)

            ' The account name goes through SK_EscapeSqlString and the amounts through
            ' SK_DoubleToSql before being placed in the SQL text. Invno is stored in upper case.
            P_Con.Execute("INSERT INTO Invtaxdetail" &
                          " (Invno, [Type], Account, Accountname, TaxOnAmt, " &
                          "TaxAmt) VALUES ('" & UCase(SafeInvno) & "','" & P_Type &
                          "'," & Val(AccKey) & ",'" & SK_EscapeSqlString(TaxaccDetail(0)) & "'," &
                          SK_DoubleToSql(SaleAmt) & "," & SK_DoubleToSql(TaxAmt) & ")")
            ' The first failed insert stops the loop and is thrown. This method starts no
            ' transaction, and accounts inserted before the failure are not removed here.
            If Err.Number <> 0 Then
                Dim InsertErr As Exception = Err.GetException()
                On Error GoTo 0
                Throw InsertErr
            End If
        Next
    End Function

#End Region

End Module
