Partial Module asModSaleInvoicePrint
    ''' <summary>
    ''' Builds tax breakdown rows in temp4 for the documents listed in invno, which the caller reads
    ''' after this returns. Form_no selects the source table. Besides the forms listed below, this
    ''' code maps 7 to voucher, 777 to Mjournal, 8 to packdetail, 9 to challandetail, 10 to
    ''' sampledetail, 11 to Orderindetail, 12 to companyorderdetail, 13 to replaceindetail, 14 to
    ''' replaceOUTdetail and 15 to Quotationdetail. Forms 6, 7 and 777 copy the stored advance-tax
    ''' amounts, one row per voucher number, and return early. The other forms recompute each
    ''' product line's taxes by walking its tax plan lines in order.
    ''' </summary>
    Public Sub RG_PrepareTaxCalProductWise_G150219(ByRef invno As Object, Optional ByRef Form_no As Object = 0, Optional ByRef reverse_Chg As Object = 0, Optional ByRef inv_tp As Object = "")

        'Form_No 0 => Sale Invoice
        'Form_No 1 => TransferFrom
        'Form_No 2 => PurchReturn
        'Form_No 3 => GstTransferIn
        'Form_no 4 => Credit Note
        'Form_No 5 => Debit Note
        'Form_No 6 => Money Receipt
        Dim SlctCmdStr As String = String.Empty
        ' With Resume Next, a statement that fails is skipped and execution carries on. For
        ' example, if reading a null field into a Double fails, the variable keeps its previous
        ' value, possibly the previous product's. A failed Open leaves the recordset closed.
        On Error Resume Next
        Dim AdvTaxInvNo As String, GSTSalesPercent4 As String, GSTSalesPercent40 As String
        Dim GSTSalesPercent1 As String, GSTSalesPercent2 As String

        Dim cn As ADODB.Connection = New ADODB.Connection
        ' This connection is private to the call and is closed on both exit paths: the early Exit
        ' Sub for the advance-tax forms and the end of the product loop.
        cn.Open(ConnectionString)
        Dim Rsst As ADODB.Recordset = New ADODB.Recordset
        Dim CurBilNo As String, TaxonNo As String, afterbefore As Integer, taxonrate As Integer, taxonfree As Boolean
        Dim CalculateOn As Integer, LessPerOnAmt As Double, DthisAmtRS As Double
        Dim otherTaxSur As Integer
        Dim tmpTaxSur As Double, OnChargeTaxAmount As Double, SurTaxPer4 As Double
        Dim otherAccTaxSur As Double
        Dim INTaxPer As String, SurchargeOnTotal As Double, SurchargeOnCrnt As Double
        Dim INTaxAmt As Double, SurchargeOnCrnt4 As Double
        Dim QtyTaxAmt As Double
        Dim tmpSurTax4 As Double

        TaxonNo = ""
        tmpTaxSur = 0
        otherAccTaxSur = 0
        SurchargeOnTotal = 0
        SurchargeOnCrnt = 0
        GSTSalesPercent1 = ""
        GSTSalesPercent2 = ""
        GSTSalesPercent4 = ""
        GSTSalesPercent40 = ""
        'delete rto2 broken sales issue###################
        cn.Execute("delete from temp4")
        ' temp4 was emptied just above, so afterwards it holds only this call's rows, and every
        ' path below only appends to it.
        Dim Sdrs As ADODB.Recordset = New ADODB.Recordset
        ' invno is pasted straight into the SQL text, so it must be one key or a comma-separated
        ' key list written as SQL literals. For sale invoices, a comma picks the IN form and
        ' anything else an equality test.
        If Form_no = 0 Then
            If InStr(invno, ",") > 0 Then
                SlctCmdStr = "select invno, amount, discount,taxper,quantity,freequantity,rate,discountper,disfornet,discountrs,orgmrp,mrp, pno1, batchno,recpos from saledetail where invno IN (" & invno & ")"
                ' Uses select *, so saledetail's own column names must match the names the product
                ' loop reads (amount, discount, taxper, quantity, freequantity, rate, discountper,
                ' disfornet, discountrs, orgmrp, mrp, pno1, batchno, invno, recpos).
                Sdrs.Open("select * from saledetail where invno IN (" & invno & ")", cn, 3, -1)
            Else
                SlctCmdStr = "select invno, amount, discount,taxper,quantity,freequantity,rate,discountper,disfornet,discountrs,orgmrp,mrp, pno1, batchno,recpos from saledetail where invno =" & invno
                Sdrs.Open(SlctCmdStr, cn, 3, -1)
            End If
        ElseIf Form_no = 1 Then
            ' Also uses select *, with the same reliance on transferoutdetail having those column
            ' names.
            Sdrs.Open("select * from transferoutdetail where invno IN (" & invno & ")", cn, 3, -1)
        ElseIf Form_no = 2 Then
            ' The reverse-charge queries append inv_tp verbatim after the IN list, so inv_tp must
            ' be empty or SQL that continues the WHERE clause. Every query aliases its table's
            ' columns to the common names (sno as invno, total as amount, taxplan or taxtype as
            ' taxper, and so on). Columns the table lacks are supplied as 0.
            If reverse_Chg = 1 Then
                SlctCmdStr = "select sno as invno,batchno,pno1,total as amount,discountamount as discount,taxplan as taxper, quantity, freequantity,purchaserate as rate, discountper,0 as disfornet ,0 as  discountrs, 0 as orgmrp,mrp, ProductPos as RecPos from purrevchargedetail where sno in (" & invno & ") " & inv_tp
            ElseIf reverse_Chg = 2 Then
                SlctCmdStr = "select sno as invno,batchno,pno1,total as amount,discountamount as discount,taxplan as taxper, quantity, freequantity,purchaserate as rate, discountper,0 as disfornet ,0 as  discountrs, 0 as orgmrp,mrp, ProductPos as RecPos from voucherrevchargedetail where sno in (" & invno & ") " & inv_tp
            Else
                ' A plain purchase ignores inv_tp.
                SlctCmdStr = "select sno as invno,batchno,pno1,total as amount,discountamount as discount,taxper,qtybilled as quantity,qtyfree as freequantity,purchaserate as rate, discountper,0 as disfornet ,0 as  discountrs, orgmrp,mrp,AutoInc as RecPos from purchasedetail where sno in (" & invno & ") "
            End If
            Sdrs.Open(SlctCmdStr, cn, 3, -1)
        ElseIf Form_no = 3 Then
            SlctCmdStr = "select sno as invno,batchno,pno1,total as amount,discountamount as discount,taxper,qtybilled as quantity,qtyfree as freequantity,purchaserate as rate, discountper,0 as disfornet ,0 as  discountrs, orgmrp,mrp,AutoInc as RecPos from transferindetail where sno in (" & invno & ") "
            Sdrs.Open(SlctCmdStr, cn, 3, -1)
        ElseIf Form_no = 4 Then
            ' Credit and debit notes take their tax plan name from taxtype and their rate from
            ' rate1.
            SlctCmdStr = "select creditno as invno,batchno,pno1, amount,discount,taxtype as taxper, quantity,quantityfree as  freequantity,rate1 as rate, discountper,0 as disfornet ,0 as  discountrs, orgmrp,mrp,AutoInc as RecPos from creditdetail where creditno in (" & invno & ") "
            Sdrs.Open(SlctCmdStr, cn, 3, -1)
        ElseIf Form_no = 5 Then
            SlctCmdStr = "select creditno as invno,batchno,pno1, amount,discount,taxtype as taxper, quantity,quantityfree as  freequantity,rate1 as rate, discountper,0 as disfornet ,0 as  discountrs, orgmrp,mrp,AutoInc as RecPos from Debitdetail where creditno in (" & invno & ") "
            Sdrs.Open(SlctCmdStr, cn, 3, -1)
        ElseIf Form_no = 6 Or Form_no = 7 Or Form_no = 777 Then
            If Form_no = 6 Then
                ' Returns one row per advancetax entry of type MRT, joined to its party, tax
                ' structure, product and state. Ordering by the parent's autoinc keeps the rows of
                ' one parent together, which the change-detection loop below needs.
                SlctCmdStr = "SELECT party.pname, advancetax.TaxPercent, advancetax.OnAmount, advancetax.TaxAmount, taxplanstructure.StructureName, product.pname AS product, product.pno1,product.prodpack as hsn, taxplanstructure.GSTTYPE,[money].mno,StateMaster.StateName FROM (([money] LEFT JOIN ((advancetax LEFT JOIN party ON advancetax.AccountNo = party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo) ON [money].mno = advancetax.mno) LEFT JOIN product ON [money].ProductCode = product.pno1 ) LEFT JOIN StateMaster ON [money].StateOfSupply = StateMaster.StateCode WHERE [money].mno in (" & invno & ") AND advancetax.invtype='MRT' order by [money].autoinc"

            End If
            If Form_no = 7 Then
                ' Voucher rows are restricted to advancetax entries of type VHR.
                SlctCmdStr = "SELECT party.pname, advancetax.TaxPercent, advancetax.OnAmount, advancetax.TaxAmount, taxplanstructure.StructureName, product.pname AS product, product.pno1,product.prodpack as hsn, taxplanstructure.GSTTYPE,[voucher].mno,StateMaster.StateName FROM (([voucher] LEFT JOIN ((advancetax LEFT JOIN party ON advancetax.AccountNo = party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo) ON [voucher].mno = advancetax.mno) LEFT JOIN product ON voucher.ProductCode = product.pno1 ) LEFT JOIN StateMaster ON voucher.StateOfSupply = StateMaster.StateCode WHERE [voucher].mno in (" & invno & ") AND advancetax.invtype='VHR' order by [voucher].autoinc"
            End If
            If Form_no = 777 Then
                ' Mjournal rows are restricted to advancetax entries of type MJRL.
                SlctCmdStr = "SELECT party.pname, advancetax.TaxPercent, advancetax.OnAmount, advancetax.TaxAmount, taxplanstructure.StructureName, product.pname AS product, product.pno1,product.prodpack as hsn, taxplanstructure.GSTTYPE,[Mjournal].mno,StateMaster.StateName FROM (([Mjournal] LEFT JOIN ((advancetax LEFT JOIN party ON advancetax.AccountNo = party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo) ON [Mjournal].mno = advancetax.mno) LEFT JOIN product ON Mjournal.ProductCode = product.pno1 ) LEFT JOIN StateMaster ON Mjournal.StateOfSupply = StateMaster.StateCode WHERE [Mjournal].mno in (" & invno & ") AND advancetax.invtype='MJRL' order by [Mjournal].autoinc"
            End If
            Sdrs.Open(SlctCmdStr, cn, 3, -1)
            ' These hold the current voucher group until a change of mno flushes it as one temp4
            ' row.
            Dim tmpSurCount As Integer, tmpSurNetAmount As Double, tmpSurTaxAmount As Double
            Dim AdvtaxMno As String, MoneyStateName As String, MoneyProdCode As Integer
            Dim TmpSurProduct As String, TmpSurProdHSN As String
            tmpSurCount = 0 : tmpSurNetAmount = 0 : tmpSurTaxAmount = 0 : TmpSurProdHSN = ""
            ' For example, if mno 5 has a CGST row and an SGST row, the group produces a single
            ' temp4 row with string2 and string3 filled.
            While Sdrs.EOF = False
                CurBilNo = Sdrs.Fields("mno").Value
                ' AdvTaxInvNo starts unassigned, so the first row normally counts as a change.
                ' tmpSurCount is still 0 at that point, so nothing is flushed.
                If CurBilNo <> AdvTaxInvNo Then
                    If tmpSurCount > 0 Then
                        ' Writes the finished group. string1 to string3 are the tax slots, string4
                        ' is the product name, string5 the state name, double1 the OnAmount of the
                        ' group's last row, double2 the product code and string6 the HSN. Quotes
                        ' are doubled so the text stays valid SQL.
                        cn.Execute("insert into temp4(InvNo,string1,string2,string3,string4,string5,double1,double2,string6) values('" & Replace(AdvtaxMno, "'", "''") & "','" & Replace(TaxonNo, "'", "''") & "','" & Replace(GSTSalesPercent1, "'", "''") & "','" & Replace(GSTSalesPercent2, "'", "''") & "','" & Replace(TmpSurProduct, "'", "''") & "','" & Replace(MoneyStateName, "'", "''") & "'," & tmpSurNetAmount & "," & MoneyProdCode & ",'" & Replace(TmpSurProdHSN, "'", "''") & "')")
                        ' The slots are cleared so the next group does not inherit a tax type it
                        ' lacks.
                        TaxonNo = "" : GSTSalesPercent1 = "" : GSTSalesPercent2 = ""
                    End If
                End If
                ' These are overwritten on every row, so the flushed row carries the values of the
                ' group's last row.
                tmpSurNetAmount = Sdrs.Fields("OnAmount").Value
                tmpSurTaxAmount = Sdrs.Fields("TaxAmount").Value
                TmpSurProduct = Sdrs.Fields("product").Value
                AdvtaxMno = Sdrs.Fields("mno").Value
                MoneyStateName = Sdrs.Fields("StateName").Value
                MoneyProdCode = Sdrs.Fields("pno1").Value
                TmpSurProdHSN = Sdrs.Fields("hsn").Value
                ' Each slot joins five values with the delimiter |PMS|: on-amount, tax amount,
                ' percent, party name and structure name. If a group has a second row of the same
                ' GSTTYPE, it replaces the first.
                If Sdrs.Fields("GSTTYPE").Value = 0 Then
                    'Vat
                    TaxonNo = tmpSurNetAmount & "|PMS|" & tmpSurTaxAmount & "|PMS|" & Sdrs.Fields("TaxPercent").Value & "|PMS|" & Sdrs.Fields("pname").Value & "|PMS|" & Sdrs.Fields("StructureName").Value
                ElseIf Sdrs.Fields("GSTTYPE").Value = 1 Then
                    'Cgst
                    GSTSalesPercent1 = tmpSurNetAmount & "|PMS|" & tmpSurTaxAmount & "|PMS|" & Sdrs.Fields("TaxPercent").Value & "|PMS|" & Sdrs.Fields("pname").Value & "|PMS|" & Sdrs.Fields("StructureName").Value
                ElseIf Sdrs.Fields("GSTTYPE").Value = 2 Then
                    'Sgst
                    GSTSalesPercent2 = tmpSurNetAmount & "|PMS|" & tmpSurTaxAmount & "|PMS|" & Sdrs.Fields("TaxPercent").Value & "|PMS|" & Sdrs.Fields("pname").Value & "|PMS|" & Sdrs.Fields("StructureName").Value
                End If
                tmpSurCount = tmpSurCount + 1
                AdvTaxInvNo = Sdrs.Fields("mno").Value
                Sdrs.MoveNext()
            End While
            ' The loop only flushes when mno changes, so the last group is written here.
            If tmpSurCount > 0 Then
                cn.Execute("insert into temp4(InvNo,string1,string2,string3,string4,string5,double1,double2,string6) values('" & Replace(AdvtaxMno, "'", "''") & "','" & Replace(TaxonNo, "'", "''") & "','" & Replace(GSTSalesPercent1, "'", "''") & "','" & Replace(GSTSalesPercent2, "'", "''") & "','" & Replace(TmpSurProduct, "'", "''") & "','" & Replace(MoneyStateName, "'", "''") & "'," & tmpSurNetAmount & "," & MoneyProdCode & ",'" & Replace(TmpSurProdHSN, "'", "''") & "')")
            End If
            cn.Close()
            ' Leaves without running the product-wise calculation below.
            Exit Sub
        ElseIf Form_no = 8 Then
            SlctCmdStr = "select invno,batchno,pno1,amount,discount,taxper, quantity,freequantity,rate, discountper,0 as disfornet ,0 as  discountrs, orgmrp,mrp,RecPos from packdetail where invno in (" & invno & ") "
            Sdrs.Open(SlctCmdStr, cn, 3, -1)
        ElseIf Form_no = 9 Then
            SlctCmdStr = "select sno as invno,batchno,pno1,total as amount,discountamount as discount,taxper,qtybilled as quantity,qtyfree as freequantity,purchaserate as rate, discountper,0 as disfornet ,0 as  discountrs, orgmrp,mrp,AutoInc as RecPos from challandetail where sno in (" & invno & ") "
            Sdrs.Open(SlctCmdStr, cn, 3, -1)
        ElseIf Form_no = 10 Then
            'New query as 10 for Sample sale bill'
            SlctCmdStr = "select invno,batchno,pno1,amount, discount,taxper, quantity, freequantity, rate, discountper,0 as disfornet ,0 as discountrs, orgmrp,mrp, RecPos from sampledetail where invno in (" & invno & ")"
            Sdrs.Open(SlctCmdStr, cn, 3, -1)
        ElseIf Form_no = 11 Then
            'Generate Order in Product Wise entry
            SlctCmdStr = "SELECT Orderindetail.sno AS invno, Orderindetail.batchno, Orderindetail.pno1, Orderindetail.amount, Orderindetail.discount, Orderindetail.taxper, Orderindetail.quantity, Orderindetail.free AS freequantity, Orderindetail.rate, Orderindetail.discountper, 0 AS disfornet, 0 as discountrs, 0 as orgmrp , Orderindetail.mrp,autoinc as RecPos FROM Orderindetail where Sno in (" & invno & ")"
            Sdrs.Open(SlctCmdStr, cn, 3, -1)
        ElseIf Form_no = 12 Then
            SlctCmdStr = "SELECT  sno AS invno, batchno,pno1, amount, discountamount as discount, taxper,quantity, free as freequantity,rate, discountper, 0 AS disfornet, 0 as orgmrp ,0 as discountrs, 0 as mrp,AutoInc as RecPos FROM companyorderdetail where Sno in (" & invno & ")"
            Sdrs.Open(SlctCmdStr, cn, 3, -1)
        ElseIf Form_no = 13 Then
            SlctCmdStr = "SELECT  Creditno AS invno, batchno,pno1, amount, discount,taxtype as taxper, quantity, quantityfree as freequantity,rate1 as rate, discountper, 0 AS disfornet,  0 as discountrs,0 as orgmrp , 0 as mrp, AutoInc as RecPos FROM replaceindetail where creditno in (" & invno & ")"
            Sdrs.Open(SlctCmdStr, cn, 3, -1)
        ElseIf Form_no = 14 Then
            SlctCmdStr = ("SELECT  invno, batchno,pno1, amount, discount,taxper, quantity, freequantity,rate, discountper, 0 AS disfornet,  0 as orgmrp , 0 as discountrs, 0 as mrp, AutoInc as RecPos FROM replaceOUTdetail  where invno in (" & invno & ")")
            Sdrs.Open(SlctCmdStr, cn, 3, -1)
        ElseIf Form_no = 15 Then
            SlctCmdStr = ("SELECT  invno, batchno,pno1, amount, discount,taxper, quantity, freequantity,rate, discountper, 0 AS disfornet,  0 as orgmrp , 0 as discountrs, 0 as mrp, AutoInc as RecPos FROM Quotationdetail   where invno in (" & invno & ")")
            Sdrs.Open(SlctCmdStr, cn, 3, -1)
        End If
        ' From here on every form except 6, 7 and 777 follows the same path: one product row at a
        ' time, with each tax plan line adding to running totals.
        Dim amount As Double, discount As Double, taxon As String, qty As Double, Rate As Double
        Dim taxable As Double, taxonRateAmt As Double, taxonamt As Double
        Dim pno1 As Integer, batchno As String, invnoi As String
        Dim DisFor As Double, discountrs As Double, mrp As Double, FreeQTy As Double
        Dim maincommamt As Double
        Dim discountper As Double, orgmrp As Double
        Dim AftTaxPer4 As Double
        Dim TmpQty As Integer, TmpQty4 As Double

        ' Produces one temp4 row per product line that has a tax plan.
        While Sdrs.EOF = False
            ' Slots and running tax totals are reset for each product, so the taxes of one product
            ' never feed into the next.
            TaxonNo = "" : GSTSalesPercent1 = "" : GSTSalesPercent2 = "" : GSTSalesPercent4 = "" : GSTSalesPercent40 = ""
            SurchargeOnTotal = 0 : SurchargeOnCrnt = 0 : tmpTaxSur = 0
            amount = Sdrs.Fields("amount").Value
            discount = Sdrs.Fields("discount").Value
            OnChargeTaxAmount = 0
            taxon = Sdrs.Fields("taxper").Value
            qty = Sdrs.Fields("quantity").Value
            FreeQTy = Sdrs.Fields("freequantity").Value
            Rate = Sdrs.Fields("rate").Value
            discountper = Sdrs.Fields("discountper").Value
            ' Net and rupee discounts are summed into one flat amount, which is added to the
            ' percent discount when tax is computed on the rate.
            discountrs = Sdrs.Fields("disfornet").Value + Sdrs.Fields("discountrs").Value
            orgmrp = 0
            orgmrp = Sdrs.Fields("orgmrp").Value
            mrp = Sdrs.Fields("mrp").Value
            ' A nonzero orgmrp overrides mrp. For example, orgmrp 120 with mrp 100 makes the MRP
            ' base use 120.
            If orgmrp = 0 Then
                mrp = Sdrs.Fields("mrp").Value
            Else
                mrp = orgmrp
            End If
            ' Rsst is reused for each product, so it is closed first if still open (State 1 means
            ' open).
            If Rsst.State = 1 Then Rsst.Close()
            ' Opening with a static cursor (3) makes RecordCount reliable for the check below.
            ' Ordering by orderby matters because each line's tax goes into totals that later
            ' lines use as their base.
            Rsst.Open("select taxplan.*,taxplanstructure.GSTTYPE from taxplan left join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where taxname ='" & Replace(taxon, "'", "''") & "' order by orderby", cn, 3, -1)
            ' A product whose plan name matches no tax plan line is skipped and gets no temp4 row.
            If Rsst.RecordCount <= 0 Then Sdrs.MoveNext() : Continue While
            If Rsst.RecordCount > 0 Then Rsst.MoveFirst()
            Do While Rsst.EOF = False
                otherTaxSur = Rsst.Fields("taxsur").Value
                afterbefore = Rsst.Fields("afterbefore").Value       'either 1 for before tax and 2 for after tax
                taxonrate = Rsst.Fields("taxonrate").Value      'taxonrate 1-Rate 2-MRP 3-Price with Percent
                taxonfree = Rsst.Fields("taxonfree").Value      'taxonfree True-With_Free False-Only_Qty
                CalculateOn = Rsst.Fields("calculateon").Value  'CalculateOn 1-Rounded 2-Fixed value for amount 3-On InclTax
                LessPerOnAmt = Rsst.Fields("LessPerOnAmt").Value
                ' The base depends on taxonrate. For example, rate 50, qty 4 and free 1 with
                ' taxonfree set gives 250; without taxonfree it gives 200.
                If taxonrate = 1 Then 'Rate
                    If taxonfree = False Then
                        taxable = Rate * qty : taxonRateAmt = Rate * qty
                    Else
                        taxable = Rate * (qty + FreeQTy) : taxonRateAmt = Rate * (qty + FreeQTy)
                    End If
                    If DisFor > 0 Then
                        discount = DisFor
                    Else
                        ' The percent discount is rounded to two decimals through Format. For
                        ' example, 250 at 10 percent gives "25.00", which is stored as 25.
                        discount = Format(taxonRateAmt * discountper / 100, "#########0.00")
                    End If
                    ' A flat discount of 5 would then make the discount 30.
                    If discountrs > 0 Then discount = discount + discountrs
                ElseIf taxonrate = 2 Then 'MRP
                    If taxonfree = False Then
                        taxable = mrp * qty
                    Else
                        taxable = mrp * (qty + FreeQTy)
                    End If
                    discount = 0
                ElseIf taxonrate = 3 Then 'Price with Percent
                    If taxonfree = False Then
                        taxable = (100 / (100 + Val(Rsst.Fields("percent").Value))) * mrp * qty
                    Else
                        taxable = (100 / (100 + Val(Rsst.Fields("percent").Value))) * mrp * (qty + FreeQTy)
                    End If
                    discount = 0
                End If
                ' CalculateOn decides which earlier tax feeds the base. Value 2 adds none, and 3
                ' with taxsur 1 adds SurchargeOnCrnt. Value 3 with taxsur 2 uses SurchargeOnCrnt
                ' alone, and anything else adds SurchargeOnTotal. For example, if a first line
                ' charges 10% on 1000, a later line with CalculateOn 1 gets a base of 1100.
                If CalculateOn = 2 Then
                    taxable = taxable
                ElseIf CalculateOn = 3 And otherTaxSur = 1 Then
                    taxable = taxable + SurchargeOnCrnt
                ElseIf CalculateOn = 3 And otherTaxSur = 2 Then        'otherTaxSur= 2-> Common only on MRP
                    taxable = SurchargeOnCrnt
                Else
                    taxable = taxable + SurchargeOnTotal
                End If

                ' A percentage cut on the base: 1100 with LessPerOnAmt 10 becomes 990.
                If LessPerOnAmt <> 0 Then
                    taxable = taxable - taxable * LessPerOnAmt / 100
                End If

                If taxonrate = 1 Then
                    If maincommamt <> 0 Then taxable = taxable + (maincommamt * qty)
                End If
                If DthisAmtRS > 0 Then discount = discount - discount * DthisAmtRS / 100
                AftTaxPer4 = 0 : SurTaxPer4 = 0
                INTaxAmt = taxable
                QtyTaxAmt = INTaxAmt  'for Sur calculate
                ' A line with a negative percent skips the calculation but still writes its slot
                ' below, using the values left from earlier lines.
                If Val(Rsst.Fields("percent").Value) >= 0 Then
                    ' taxsur 2 charges tax on earlier tax. The base becomes the first recorded
                    ' total (CalculateOn 2), the current running total (3), or the tax accumulated
                    ' so far for this product.
                    If Rsst.Fields("taxsur").Value = 2 Then
                        If CalculateOn = 2 Then
                            QtyTaxAmt = tmpTaxSur
                        ElseIf CalculateOn = 3 Then
                            QtyTaxAmt = SurchargeOnCrnt
                        Else
                            QtyTaxAmt = OnChargeTaxAmount
                        End If
                    End If
                    ' afterbefore 1 takes the discount off before tax. INTaxPer keeps the
                    ' resulting base as text for the output slot.
                    If Rsst.Fields("afterbefore").Value = 1 Then
                        INTaxPer = QtyTaxAmt - discount
                    Else
                        INTaxPer = QtyTaxAmt
                    End If
                    If Rsst.Fields("afterbefore").Value = 1 Then
                        ' taxsur 3 amounts are subtracted from INTaxAmt and kept out of
                        ' SurchargeOnTotal, so they never raise the base of later lines.
                        If Rsst.Fields("taxsur").Value = 3 Then
                            AftTaxPer4 = OnChargeTaxAmount - AftTaxPer4 + ((QtyTaxAmt - discount) * Rsst.Fields("percent").Value) / 100
                            SurchargeOnCrnt4 = SurchargeOnCrnt4 + ((QtyTaxAmt - discount) * Rsst.Fields("percent").Value) / 100
                            INTaxAmt = INTaxAmt - (((QtyTaxAmt - discount) * Rsst.Fields("percent").Value) / 100)
                        Else
                            ' AftTaxPer4 was zeroed just above, so this simply adds the line's
                            ' tax. For example, base 1000, discount 100 and 9% give 81, INTaxAmt
                            ' becomes 1081, and SurTaxPer4 holds the 81 for output.
                            OnChargeTaxAmount = OnChargeTaxAmount - AftTaxPer4 + ((QtyTaxAmt - discount) * Rsst.Fields("percent").Value) / 100
                            SurchargeOnTotal = SurchargeOnTotal + (((QtyTaxAmt - discount) * Rsst.Fields("percent").Value) / 100)
                            SurTaxPer4 = ((QtyTaxAmt - discount) * Rsst.Fields("percent").Value) / 100
                            INTaxAmt = INTaxAmt + ((QtyTaxAmt - discount) * Rsst.Fields("percent").Value) / 100
                        End If
                    Else
                        ' When tax is charged before discount, the other taxes ignore the
                        ' discount: 1000 at 9% gives 90. taxsur 3 still subtracts the discount
                        ' here.
                        If Rsst.Fields("taxsur").Value = 3 Then
                            AftTaxPer4 = OnChargeTaxAmount - AftTaxPer4 + ((QtyTaxAmt - discount) * Rsst.Fields("percent").Value) / 100
                            SurchargeOnCrnt4 = SurchargeOnCrnt4 + ((QtyTaxAmt - discount) * Rsst.Fields("percent").Value) / 100
                            INTaxAmt = INTaxAmt - (((QtyTaxAmt - discount) * Rsst.Fields("percent").Value) / 100)
                        Else
                            OnChargeTaxAmount = OnChargeTaxAmount - AftTaxPer4 + ((QtyTaxAmt) * Rsst.Fields("percent").Value) / 100
                            SurchargeOnTotal = SurchargeOnTotal + (((QtyTaxAmt) * Rsst.Fields("percent").Value) / 100)
                            SurTaxPer4 = ((QtyTaxAmt) * Rsst.Fields("percent").Value) / 100
                            INTaxAmt = INTaxAmt + ((QtyTaxAmt) * Rsst.Fields("percent").Value) / 100
                        End If
                    End If
                    TmpQty = 0
                    TmpQty4 = 0
                    ' A null TAXINQTY counts as 0. A positive value replaces the percent tax with
                    ' a per-unit amount: qty 10 × 3 gives 30. TmpQty4 then routes the line to the
                    ' quantity-based slot.
                    TmpQty = IIf(IsDBNull(Rsst.Fields("TAXINQTY").Value), 0, Val(Rsst.Fields("TAXINQTY").Value))
                    If TmpQty > 0 Then
                        SurTaxPer4 = qty * Val(Rsst.Fields("TAXINQTY").Value)
                        TmpQty4 = SurTaxPer4
                    End If
                    ' tmpTaxSur keeps the first nonzero running total for later CalculateOn 2
                    ' surcharge lines. SurchargeOnCrnt follows the total except on CalculateOn 3
                    ' lines.
                    If tmpTaxSur = 0 Then tmpTaxSur = SurchargeOnTotal
                    If CalculateOn <> 3 Then SurchargeOnCrnt = SurchargeOnTotal
                    ' After a taxsur 1 or 3 line, QtyTaxAmt becomes the tax-adjusted amount, which
                    ' is the fallback base below.
                    If Rsst.Fields("taxsur").Value = 1 Then
                        QtyTaxAmt = INTaxAmt
                    ElseIf Rsst.Fields("taxsur").Value = 3 Then
                        QtyTaxAmt = INTaxAmt
                    End If
                    If Rsst.Fields("account").Value = taxon Then otherAccTaxSur = otherAccTaxSur + SurTaxPer4
                End If
                taxonamt = 0
                ' The slot's base is INTaxPer when it has been set and otherwise QtyTaxAmt, passed
                ' through RG_DecimalUpto.
                If IsNothing(INTaxPer) Or IsDBNull(INTaxPer) Or INTaxPer = "" Then
                    taxonamt = RG_DecimalUpto(QtyTaxAmt)

                Else
                    taxonamt = RG_DecimalUpto(INTaxPer)
                End If
                tmpSurTax4 = 0
                tmpSurTax4 = RG_DecimalUpto(SurTaxPer4)
                ' GSTTYPE picks the slot, and each slot string reads base|PMS|tax|PMS|percent. A
                ' later plan line of the same type overwrites it. Type 4 goes to GSTSalesPercent4,
                ' or to GSTSalesPercent40 with TAXINQTY in place of the percent when the tax is
                ' per quantity.
                If Rsst.Fields("GSTTYPE").Value = 0 Then
                    'Vat
                    TaxonNo = taxonamt & "|PMS|" & tmpSurTax4 & "|PMS|" & Rsst.Fields("percent").Value
                ElseIf Rsst.Fields("GSTTYPE").Value = 1 Then
                    'Cgst
                    GSTSalesPercent1 = taxonamt & "|PMS|" & tmpSurTax4 & "|PMS|" & Rsst.Fields("percent").Value
                ElseIf Rsst.Fields("GSTTYPE").Value = 2 Then
                    'Sgst
                    GSTSalesPercent2 = taxonamt & "|PMS|" & tmpSurTax4 & "|PMS|" & Rsst.Fields("percent").Value
                ElseIf Rsst.Fields("GSTTYPE").Value = 4 And TmpQty4 = 0 Then
                    GSTSalesPercent4 = taxonamt & "|PMS|" & tmpSurTax4 & "|PMS|" & Rsst.Fields("percent").Value
                ElseIf Rsst.Fields("GSTTYPE").Value = 4 And TmpQty4 > 0 Then
                    'QtyBased GST
                    GSTSalesPercent40 = taxonamt & "|PMS|" & tmpSurTax4 & "|PMS|" & Rsst.Fields("TAXINQTY").Value
                End If
                Rsst.MoveNext()
            Loop
            ' double1 gets taxonamt from the last plan line processed for this product, and
            ' double3 keeps the row position for ordering on output.
            pno1 = Sdrs.Fields("pno1").Value
            batchno = Sdrs.Fields("batchno").Value
            invnoi = Sdrs.Fields("invno").Value
            cn.Execute("insert into temp4(InvNo,string1,string2,string3,string4,double1,double2,double3,string5,string6) values('" & Replace(invnoi, "'", "''") & "','" & TaxonNo & "','" & GSTSalesPercent1 & "','" & GSTSalesPercent2 & "','" & Replace(batchno, "'", "''") & "'," & taxonamt & "," & pno1 & "," & Sdrs.Fields("recpos").Value & ",'" & GSTSalesPercent4 & "','" & GSTSalesPercent40 & "')")
            Sdrs.MoveNext()
        End While
        cn.Close()
    End Sub

End Module
