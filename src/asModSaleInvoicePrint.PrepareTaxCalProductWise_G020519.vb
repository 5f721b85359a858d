Imports System.Runtime.InteropServices
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Partial Module asModSaleInvoicePrint

    ''' <summary>
    ''' Builds tax-breakdown rows in temp4 for one or more documents. invno is spliced into the
    ''' WHERE clause, so it may be one number or a comma-separated list. Form_no picks the source
    ''' detail table, and reverse_Chg picks the purchase variant when Form_no is 2. inv_tp is
    ''' appended verbatim after the reverse-charge WHERE clauses. Nothing is returned, and none of
    ''' the ByRef arguments is assigned. The rows written to temp4 are the only output.
    ''' </summary>
    Public Sub RG_PrepareTaxCalProductWise_G020519(ByRef invno, Optional ByRef Form_no = 0, Optional ByRef reverse_Chg = 0, Optional ByRef inv_tp = "")
        Dim strsql As String = String.Empty
        Dim rsdiscpmr As ADODB.Recordset
        Dim tmpClass As String
        Dim noofst As Integer
        Dim tmpst1 As String
        Dim tmpamt As Double
        Dim tcspcode As Integer
        Dim tmpBatchno As String
        Dim tinvno As String
        ' With Resume Next, a failing statement is skipped and the next one runs. A DBNull field
        ' read into a Double or Integer therefore leaves that variable holding its previous value,
        ' often one from the prior record, instead of stopping the method.
        On Error Resume Next

        ' Each call opens its own connection, and both exits close it; every read and every temp4
        ' write goes through it.
        Dim cnnclsnew As New ADODB.Connection

        cnnclsnew.Open(ConnectionString)

        Dim tmptaxamt1 As Double, tmptaxamt2 As Double, tmptaxamt3 As Double, tmptaxamt4 As Double, amt1 As Double, tmptaxamt6 As Double, tmptaxamt5 As Double
        Dim rsdisc As ADODB.Recordset, rsdisctmp As ADODB.Recordset, rstmp As ADODB.Recordset
        Dim tmpAmount As Double, tmpDiscount As Double, ttmpDiscount As Double, tmpTaxperc As String, tmpQty As Double, tmplessdisc As Double, tmpfree As Double, tmprate As Double, tmpdiscper As Double, tmpdisfnet As Double
        Dim tmpdisfrs As Double, tmpmrp As Double, tmporgmrp As Double, tmppno1 As Integer, tmpstr1 As String, tmpdbl1 As Double, tmpdbl2 As Double, tmpdbl3 As Double, tmpdbl4 As Double, tmpdbl5 As Double, tmpdbl6 As Double
        Dim tmpdbl7 As Double, tmpdbl8 As Double, tmplessper As Double, tmpdbl9 As Double
        Dim tmpstr As String, tmpInvNo As String, tmptaxper As String, tmptaxamt As String, tmptaxamt_t5 As String, tmptaxamt_t3 As String, ttmptaxamt_t3 As Double, tmptaxamt_t1 As Double, tmptaxamt_t2 As Double, totTax As Double, tmpcheck As String, tmptaxamt_t4 As String
        Dim tmpstr2 As String

        Dim oneaboveq As Double = 0, twobeloweq As Double = 0, tothsnqty As Double = 0, tblisttax As String, onetax As Double = 0, sgtaxamt As Double = 0, withheldtax As Double = 0, issameinv As Boolean = False

        Dim qtyesthsndeduct As Double = 0, taxesonestimatedqty As String = ""

        Dim rsACCOUNT As New ADODB.Recordset

        ' temp4 is emptied before any branch runs, so each call replaces the earlier results
        ' wholesale.
        cnnclsnew.Execute("delete from temp4")
        ' Number of decimal places passed to RG_DecimalUpto_NEW for every printed amount and tax.
        Dim nodecright As Short = 2
        Dim rsdiscTrans As New ADODB.Recordset
        ' Every branch except 6, 7 and 777 aliases its table's columns to one common set: invno,
        ' amount, discount, taxper, quantity, freequantity, rate, discountper, disfornet,
        ' discountrs, orgmrp, mrp, pno1, batchno and recpos. This lets the product loop below read
        ' any source by the same names. Columns a table lacks are selected as the constant 0.
        If Form_no = 0 Then
            ' A comma means invno is a list and needs IN; a single number uses equality. The list
            ' case opens select * instead of strsql, which works because the column list in strsql
            ' shows that saledetail already has the common names.
            If InStr(invno, ",") > 0 Then
                strsql = "select invno, amount, discount,taxper,quantity,freequantity,rate,discountper,disfornet,discountrs,orgmrp,mrp, pno1, batchno,recpos from saledetail where invno IN (" & invno & ")"
                rsdiscTrans.Open("select * from saledetail where invno IN (" & invno & ")", cnnclsnew, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            Else
                strsql = "select invno, amount, discount,taxper,quantity,freequantity,rate,discountper,disfornet,discountrs,orgmrp,mrp, pno1, batchno,recpos from saledetail where invno =" & invno
                rsdiscTrans.Open(strsql, cnnclsnew, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            End If

        ElseIf Form_no = 1 Then
            rsdiscTrans.Open("select * from transferoutdetail where invno IN (" & invno & ")", cnnclsnew, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ElseIf Form_no = 2 Then

            ' A value of 1 reads purrevchargedetail, 2 reads voucherrevchargedetail, and any other
            ' value reads purchasedetail. Only the first two append inv_tp after the closing
            ' parenthesis, so it must be empty or text that is valid SQL at that point.
            If (reverse_Chg = 1) Then
                strsql = "select sno as invno,batchno,pno1,total as amount,discountamount as discount," &
                    "taxplan as taxper, quantity, freequantity,purchaserate as rate, discountper,0 as disfornet ," &
                    "0 as  discountrs, 0 as orgmrp,mrp, ProductPos as RecPos from purrevchargedetail where sno in (" & invno & ") " & inv_tp
            ElseIf (reverse_Chg = 2) Then
                strsql = "select sno as invno,batchno,pno1,total as amount,discountamount as discount," &
                    "taxplan as taxper, quantity, freequantity,purchaserate as rate, discountper,0 as disfornet ," &
                    "0 as  discountrs, 0 as orgmrp,mrp, ProductPos as RecPos from voucherrevchargedetail where sno in (" & invno & ") " & inv_tp
            Else
                strsql = "select sno as invno,batchno,pno1,total as amount,discountamount as discount," &
                    "taxper,qtybilled as quantity,qtyfree as freequantity,purchaserate as rate, discountper,0 as disfornet ," &
                    "0 as  discountrs, orgmrp,mrp,AutoInc as RecPos from purchasedetail where sno in (" & invno & ") "
            End If
            rsdiscTrans.Open(strsql, cnnclsnew, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ElseIf Form_no = 3 Then
            strsql = "select sno as invno,batchno,pno1,total as amount,discountamount as discount," &
                "taxper,qtybilled as quantity,qtyfree as freequantity,purchaserate as rate, discountper,0 as disfornet ," &
                "0 as  discountrs, orgmrp,mrp,AutoInc as RecPos from transferindetail where sno in (" & invno & ") "
            rsdiscTrans.Open(strsql, cnnclsnew, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ElseIf Form_no = 4 Then
            strsql = "select creditno as invno,batchno,pno1, amount,discount,taxtype as taxper, quantity,quantityfree as  freequantity,rate1 as rate, discountper,0 as disfornet ,0 as  discountrs, orgmrp,mrp,AutoInc as RecPos from creditdetail where creditno in (" & invno & ") "
            rsdiscTrans.Open(strsql, cnnclsnew, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        ElseIf Form_no = 5 Then
            strsql = "select creditno as invno,batchno,pno1, amount,discount,taxtype as taxper, quantity,quantityfree as  freequantity,rate1 as rate, discountper,0 as disfornet ,0 as  discountrs, orgmrp,mrp,AutoInc as RecPos from Debitdetail where creditno in (" & invno & ") "
            rsdiscTrans.Open(strsql, cnnclsnew, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ElseIf Form_no = 6 Or Form_no = 7 Or Form_no = 777 Then
            ' Branches 6, 7 and 777 read tax lines already stored in advancetax, joined to money,
            ' voucher or Mjournal respectively and filtered by invtype. They do not compute tax
            ' from rates: they write one temp4 row per mno group and exit before the product loop.
            If Form_no = 6 Then
                strsql = "SELECT party.pname, advancetax.TaxPercent, advancetax.OnAmount, advancetax.TaxAmount, taxplanstructure.StructureName, product.pname AS product, product.pno1,product.prodpack as hsn, taxplanstructure.GSTTYPE,[money].mno,StateMaster.StateName FROM (([money] LEFT JOIN ((advancetax LEFT JOIN party ON advancetax.AccountNo = party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo) ON [money].mno = advancetax.mno) LEFT JOIN product ON [money].ProductCode = product.pno1 ) LEFT JOIN StateMaster ON [money].StateOfSupply = StateMaster.StateCode WHERE [money].mno in (" & invno & ") AND advancetax.invtype='MRT' order by [money].autoinc"
            End If
            If Form_no = 7 Then
                strsql = "SELECT party.pname, advancetax.TaxPercent, advancetax.OnAmount, advancetax.TaxAmount, taxplanstructure.StructureName, product.pname AS product, product.pno1,product.prodpack as hsn, taxplanstructure.GSTTYPE,[voucher].mno,StateMaster.StateName FROM (([voucher] LEFT JOIN ((advancetax LEFT JOIN party ON advancetax.AccountNo = party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo) ON [voucher].mno = advancetax.mno) LEFT JOIN product ON voucher.ProductCode = product.pno1 ) LEFT JOIN StateMaster ON voucher.StateOfSupply = StateMaster.StateCode WHERE [voucher].mno in (" & invno & ") AND advancetax.invtype='VHR' order by [voucher].autoinc"
            End If
            If Form_no = 777 Then
                strsql = "SELECT party.pname, advancetax.TaxPercent, advancetax.OnAmount, advancetax.TaxAmount, taxplanstructure.StructureName, product.pname AS product, product.pno1,product.prodpack as hsn, taxplanstructure.GSTTYPE,[Mjournal].mno,StateMaster.StateName FROM (([Mjournal] LEFT JOIN ((advancetax LEFT JOIN party ON advancetax.AccountNo = party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo) ON [Mjournal].mno = advancetax.mno) LEFT JOIN product ON Mjournal.ProductCode = product.pno1 ) LEFT JOIN StateMaster ON Mjournal.StateOfSupply = StateMaster.StateCode WHERE [Mjournal].mno in (" & invno & ") AND advancetax.invtype='MJRL' order by [Mjournal].autoinc"
            End If
            rsdiscTrans.Open(strsql, cnnclsnew, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' noofrecord only records whether any row has been read yet, so the first change of
            ' mno does not flush an empty group.
            Dim noofrecord As Integer = 0, taxable As Double = 0, tottaxamt As Double = 0, invnostr As String = "", inv As String = "", prodname As String = "", StateName As String = "", PNo1 As Integer = 0, hsn As String = ""
            tmpInvNo = ""
            ' Rows are grouped by runs of equal mno. Because the query orders by autoinc, records
            ' of one mno merge only where they are adjacent in that order, and a mno that
            ' reappears later gets a second temp4 row.
            Do While Not rsdiscTrans.EOF
                invnostr = rsdiscTrans.Fields("mno").Value
                ' When mno changes, the previous group is flushed and the three GSTTYPE strings
                ' are cleared. taxable, product, state, pno1 and hsn in the flushed row come from
                ' the group's last record, since they are overwritten on every record.
                If invnostr <> tmpInvNo Then
                    If noofrecord > 0 Then
                        cnnclsnew.Execute("insert into temp4(InvNo,string1,string2,string3,string4,string5,double1,double2,string6) values('" & Replace(inv, "'", "''") & "','" & Replace(tmpstr, "'", "''") & "','" & Replace(tmpstr1, "'", "''") & "','" & Replace(tmpstr2, "'", "''") & "','" & Replace(prodname, "'", "''") & "','" & Replace(StateName, "'", "''") & "'," & taxable & "," & PNo1 & ",'" & Replace(hsn, "'", "''") & "')")
                        tmpstr = ""
                        tmpstr1 = ""
                        tmpstr2 = ""
                    End If
                End If
                taxable = rsdiscTrans.Fields("OnAmount").Value
                tottaxamt = rsdiscTrans.Fields("TaxAmount").Value
                prodname = rsdiscTrans.Fields("product").Value
                inv = rsdiscTrans.Fields("mno").Value
                StateName = rsdiscTrans.Fields("StateName").Value
                PNo1 = rsdiscTrans.Fields("pno1").Value
                hsn = rsdiscTrans.Fields("hsn").Value

                ' Each record fills the string for its GSTTYPE as
                ' taxable|PMS|tax|PMS|percent|PMS|party|PMS|structure. A later record of the same
                ' type in the group overwrites the earlier one, and a GSTTYPE other than 0, 1 or 2
                ' fills nothing.
                If rsdiscTrans.Fields("GSTTYPE").Value = 0 Then
                    tmpstr = taxable & "|PMS|" & tottaxamt & "|PMS|" & rsdiscTrans.Fields("TaxPercent").Value & "|PMS|" & rsdiscTrans.Fields("pname").Value & "|PMS|" & rsdiscTrans.Fields("StructureName").Value
                ElseIf rsdiscTrans.Fields("GSTTYPE").Value = 1 Then
                    tmpstr1 = taxable & "|PMS|" & tottaxamt & "|PMS|" & rsdiscTrans.Fields("TaxPercent").Value & "|PMS|" & rsdiscTrans.Fields("pname").Value & "|PMS|" & rsdiscTrans.Fields("StructureName").Value
                ElseIf rsdiscTrans.Fields("GSTTYPE").Value = 2 Then
                    tmpstr2 = taxable & "|PMS|" & tottaxamt & "|PMS|" & rsdiscTrans.Fields("TaxPercent").Value & "|PMS|" & rsdiscTrans.Fields("pname").Value & "|PMS|" & rsdiscTrans.Fields("StructureName").Value
                End If
                noofrecord = noofrecord + 1
                tmpInvNo = rsdiscTrans.Fields("mno").Value
                rsdiscTrans.MoveNext()
            Loop
            ' Flushes the final group, which the change test inside the loop never reaches.
            If noofrecord > 0 Then
                cnnclsnew.Execute("insert into temp4(InvNo,string1,string2,string3,string4,string5,double1,double2,string6) values('" & Replace(inv, "'", "''") & "','" & Replace(tmpstr, "'", "''") & "','" & Replace(tmpstr1, "'", "''") & "','" & Replace(tmpstr2, "'", "''") & "','" & Replace(prodname, "'", "''") & "','" & Replace(StateName, "'", "''") & "'," & taxable & "," & PNo1 & ",'" & Replace(hsn, "'", "''") & "')")
            End If
            cnnclsnew.Close()
            Exit Sub
        ElseIf Form_no = 8 Then
            strsql = "select invno,batchno,pno1,amount,discount,taxper, quantity,freequantity,rate, discountper,0 as disfornet ,0 as  discountrs, orgmrp,mrp,RecPos from packdetail where invno in (" & invno & ") "
            rsdiscTrans.Open(strsql, cnnclsnew, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ElseIf Form_no = 9 Then
            strsql = "select sno as invno,batchno,pno1,total as amount,discountamount as discount,taxper,qtybilled as quantity,qtyfree as freequantity,purchaserate as rate, discountper,0 as disfornet ,0 as  discountrs, orgmrp,mrp,AutoInc as RecPos from challandetail where sno in (" & invno & ") "
            rsdiscTrans.Open(strsql, cnnclsnew, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ElseIf Form_no = 10 Then
            strsql = "select invno,batchno,pno1,amount, discount,taxper, quantity, freequantity, rate, discountper,0 as disfornet ,0 as discountrs, orgmrp,mrp, RecPos from sampledetail where invno in (" & invno & ")"
            rsdiscTrans.Open(strsql, cnnclsnew, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ElseIf Form_no = 11 Then ' order form
            strsql = "SELECT Orderindetail.sno AS invno, Orderindetail.batchno, Orderindetail.pno1, Orderindetail.amount, Orderindetail.discount, Orderindetail.taxper, Orderindetail.quantity, Orderindetail.free AS freequantity, Orderindetail.rate, Orderindetail.discountper, 0 AS disfornet, 0 as discountrs, 0 as orgmrp , Orderindetail.mrp,autoinc as RecPos FROM Orderindetail where Sno in (" & invno & ")"
            rsdiscTrans.Open(strsql, cnnclsnew, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ElseIf Form_no = 12 Then  ' companyorder form
            strsql = "SELECT  sno AS invno, batchno,pno1, amount, discountamount as discount, taxper,quantity, free as freequantity,rate, discountper, 0 AS disfornet, 0 as orgmrp ,0 as discountrs, 0 as mrp,AutoInc as RecPos FROM companyorderdetail where Sno in (" & invno & ")"
            rsdiscTrans.Open(strsql, cnnclsnew, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ElseIf Form_no = 13 Then  ' replaceindetail form
            strsql = "SELECT  Creditno AS invno, batchno,pno1, amount, discount,taxtype as taxper, quantity, quantityfree as freequantity,rate1 as rate, discountper, 0 AS disfornet,  0 as discountrs,0 as orgmrp , 0 as mrp, AutoInc as RecPos FROM replaceindetail where creditno in (" & invno & ")"
            rsdiscTrans.Open(strsql, cnnclsnew, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ElseIf Form_no = 14 Then  ' replaceOutdetail form
            strsql = "SELECT  invno, batchno,pno1, amount, discount,taxper, quantity, freequantity,rate, discountper, 0 AS disfornet,  0 as orgmrp , 0 as discountrs, 0 as mrp, AutoInc as RecPos FROM replaceOUTdetail  where invno in (" & invno & ")"

            rsdiscTrans.Open(strsql, cnnclsnew, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ElseIf Form_no = 15 Then  ' Quotationdetail form
            strsql = "SELECT  invno, batchno,pno1, amount, discount,taxper, quantity, freequantity,rate, discountper, 0 AS disfornet,  0 as orgmrp , 0 as discountrs, 0 as mrp, AutoInc as RecPos FROM Quotationdetail   where invno in (" & invno & ")"
            rsdiscTrans.Open(strsql, cnnclsnew, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        End If
        ' From here on, tax is computed for every detail row from the component lines of the tax
        ' plan named in its taxper column.
        Dim rdisc As Double = 0, adisc1 As Double = 0, adisc2 As Double = 0, olddisc35 As Double = 0, schdiscamt As Double = 0, othExPrcnt As Double = 0


        ' Working state for the tax-line loop. tmptaxamt_t1 holds the running tax of the current
        ' row, and tmptaxamt_t11 the running total printed as the tax amount. twobeloweq holds the
        ' first nonzero running tax, which later tax-on-tax lines with calculateon 2 use as their
        ' base.
        Dim tmpAfterBefore As Integer
        Dim tmpTaxonRate As Integer
        Dim rsstructure As New ADODB.Recordset
        Dim tmpdbl15 As Double
        Dim tmptaxamt_t11 As Double
        Dim tmpdbl14 As String, tmpstr14 As String, tmptaxtype1 As String
        Dim tmptaxsur As Integer, tmptaxonfree As Boolean, tmpcalculateon As Integer, tmplesperamt As Double
        Dim tmptaxamt_t1OnSame3 As Double, tmptaxamt_t1Same3 As Double, tmpOnMRPAddedQty As Double, tmprdiscount As Double
        Dim tmpdbl13 As Double, tmpdbl13D As Double
        Dim taxinqty As Integer, taxqty As Double
        ' Each detail row yields at most one temp4 row. The running tax, the printed tax total,
        ' twobeloweq and the output strings are reset here for every row.
        Do While Not rsdiscTrans.EOF
            tmpBatchno = ""
            tmptaxamt_t1 = 0
            twobeloweq = 0
            tmptaxamt_t3 = ""
            tmptaxamt_t4 = ""
            tmptaxamt_t5 = ""
            tmptaxamt_t11 = 0
            tinvno = ""
            tmpdbl14 = ""
            tmpdbl15 = 0
            tmpstr14 = ""
            tmpAmount = rsdiscTrans.Fields("amount").Value
            tmpDiscount = rsdiscTrans.Fields("discount").Value
            ttmpDiscount = 0
            tmpTaxperc = rsdiscTrans.Fields("taxper").Value
            tmpQty = rsdiscTrans.Fields("quantity").Value
            tmpfree = rsdiscTrans.Fields("freequantity").Value
            tmprate = rsdiscTrans.Fields("rate").Value
            tmpdiscper = rsdiscTrans.Fields("discountper").Value
            ' disfornet and discountrs are summed into one flat amount, which is added after the
            ' percentage discount.
            tmpdisfnet = rsdiscTrans.Fields("disfornet").Value + rsdiscTrans.Fields("discountrs").Value
            tmporgmrp = 0
            tmporgmrp = rsdiscTrans.Fields("orgmrp").Value
            tmpmrp = rsdiscTrans.Fields("mrp").Value

            ' A nonzero orgmrp overrides mrp for the MRP-based methods; when orgmrp is 0, the
            ' row's own mrp is used.
            If tmporgmrp <> 0 Then
                tmpmrp = tmporgmrp
            Else
                tmpmrp = rsdiscTrans.Fields("mrp").Value
            End If
            If rsACCOUNT.State = ADODB.ObjectStateEnum.adStateOpen Then rsACCOUNT.Close()
            ' Loads every component line of the tax plan whose taxname equals the row's taxper, in
            ' orderby order. The order matters because later lines can be computed on the tax of
            ' earlier ones.
            rsACCOUNT.Open("select taxplan.*,taxplanstructure.GSTTYPE from taxplan left join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where taxname ='" & Replace(tmpTaxperc, "'", "''") & "' order by orderby", cnnclsnew, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            ' A row whose tax plan has no lines is skipped entirely and gets no temp4 row.
            If rsACCOUNT.RecordCount <= 0 Then rsdiscTrans.MoveNext() : Continue Do
            If rsACCOUNT.RecordCount > 0 Then rsACCOUNT.MoveFirst()
            Do While Not rsACCOUNT.EOF

                tmptaxsur = rsACCOUNT.Fields("taxsur").Value
                tmpAfterBefore = rsACCOUNT.Fields("afterbefore").Value
                tmpTaxonRate = rsACCOUNT.Fields("taxonrate").Value
                tmptaxonfree = rsACCOUNT.Fields("taxonfree").Value
                tmpcalculateon = rsACCOUNT.Fields("calculateon").Value
                tmplesperamt = rsACCOUNT.Fields("LessPerOnAmt").Value
                ' taxonrate picks the base. A value of 1 uses rate times quantity, plus free
                ' quantity when taxonfree is set. Its discount is discountper percent, rounded to
                ' two places, plus the flat amount. For example, rate 50, qty 10, 10 percent and
                ' flat 5 give base 500 and discount 55. A value of 2 uses mrp times quantity with
                ' no discount.
                If tmpTaxonRate = 1 Then
                    If Not tmptaxonfree Then
                        tmpdbl7 = tmprate * tmpQty
                        tmpdbl8 = tmprate * tmpQty
                    Else
                        tmpdbl7 = tmprate * (tmpQty + tmpfree)
                        tmpdbl8 = tmprate * (tmpQty + tmpfree)
                    End If
                    If tmplessdisc > 0 Then
                        tmpDiscount = tmplessdisc
                    Else
                        tmpDiscount = Format(tmpdbl8 * tmpdiscper / 100, "#########0.00")
                    End If
                    If tmpdisfnet > 0 Then
                        tmpDiscount = tmpDiscount + tmpdisfnet
                    End If
                ElseIf tmpTaxonRate = 2 Then
                    If Not tmptaxonfree Then
                        tmpdbl7 = tmpmrp * tmpQty
                    Else
                        tmpdbl7 = tmpmrp * (tmpQty + tmpfree)
                    End If
                    tmpDiscount = 0
                ElseIf tmpTaxonRate = 3 Then
                    ' A value of 3 backs the tax out of an MRP that already includes it. For
                    ' example, mrp 118, qty 1 and percent 18 give 100/118*118 = 100. As with 2,
                    ' there is no discount.
                    If Not tmptaxonfree Then
                        tmpdbl7 = (100 / (100 + Val(rsACCOUNT.Fields("percent").Value))) * tmpmrp * tmpQty
                    Else
                        tmpdbl7 = (100 / (100 + Val(rsACCOUNT.Fields("percent").Value))) * tmpmrp * (tmpQty + tmpfree)
                    End If
                    tmpDiscount = 0
                End If

                ' calculateon shapes the base from earlier lines. A value of 2 leaves the base
                ' alone. A value of 3 with taxsur 1 adds tmptaxamt_t1OnSame3, and with taxsur 2
                ' replaces the base by it. Any other value adds the running tax tmptaxamt_t1, so a
                ' base of 500 after a line taxing 50 becomes 550.
                If tmpcalculateon = 2 Then
                    tmpdbl7 = tmpdbl7
                ElseIf (tmpcalculateon = 3 And tmptaxsur = 1) Then
                    tmpdbl7 = tmpdbl7 + tmptaxamt_t1OnSame3
                ElseIf (tmpcalculateon = 3 And tmptaxsur = 2) Then
                    tmpdbl7 = tmptaxamt_t1OnSame3
                Else
                    tmpdbl7 = tmpdbl7 + tmptaxamt_t1
                End If


                ' LessPerOnAmt trims the base by that percentage before the percent is applied;
                ' for example, a base of 1000 with 10 becomes 900.
                If tmplesperamt <> 0 Then
                    tmpdbl7 = tmpdbl7 - (tmpdbl7 * tmplesperamt / 100)
                End If

                If tmpTaxonRate = 1 Then
                    If Not tmpOnMRPAddedQty = 0 Then tmpdbl7 = tmpdbl7 + tmpOnMRPAddedQty * tmpQty
                End If


                If tmpdbl9 > 0 Then
                    tmpDiscount = tmpDiscount - (tmpDiscount * tmpdbl9 / 100)
                End If

                tmprdiscount = 0
                tmptaxamt = 0
                ' tmpdbl13 starts at the taxable base and moves by each line's tax. tmpdbl13D is
                ' what the percent is applied to, and it differs from the base only for taxsur 2.
                tmpdbl13 = tmpdbl7 'taxable
                tmpdbl13D = tmpdbl13

                ' A negative percent skips all computation for the line. Its printed string then
                ' still uses whatever tmpst1, tmpdbl13 and tmptaxamt_t11 already held.
                If Not Val(rsACCOUNT.Fields("percent").Value) < 0 Then

                    ' taxsur 2 is tax on tax: the percent applies to an earlier tax amount, chosen
                    ' by calculateon as twobeloweq, tmptaxamt_t1OnSame3 or tmptaxamt_t1. For
                    ' example, a 10 percent line on a running tax of 60 gives 6.
                    If rsACCOUNT.Fields("taxsur").Value = 2 Then
                        If tmpcalculateon = 2 Then
                            tmpdbl13D = twobeloweq
                        ElseIf tmpcalculateon = 3 Then
                            tmpdbl13D = tmptaxamt_t1OnSame3
                        Else 'onvat
                            tmpdbl13D = tmptaxamt_t1
                        End If
                    End If
                    ' With afterbefore 1, the printed taxable is the base minus the discount;
                    ' otherwise it is the undiscounted base.
                    If rsACCOUNT.Fields("afterbefore").Value = 1 Then
                        tmpst1 = tmpdbl13D - tmpDiscount
                    Else
                        tmpst1 = tmpdbl13D
                    End If

                    ' Example with afterbefore 1 and taxsur other than 3: base 500, discount 50
                    ' and percent 12 give a tax of 54. That 54 is added to tmptaxamt_t1 and
                    ' tmptaxamt_t11, and tmpdbl13 rises to 554.
                    If rsACCOUNT.Fields("afterbefore").Value = 1 Then
                        ' taxsur 3 lines subtract their tax from tmpdbl13 and add it to
                        ' tmptaxamt_t1Same3 instead of the running tax, so later compounding lines
                        ' do not include it. They still add to tmptaxamt_t11.
                        If rsACCOUNT.Fields("taxsur").Value = 3 Then
                            tmptaxamt_t11 = tmptaxamt_t11 + ((tmpdbl13D - tmpDiscount) * rsACCOUNT.Fields("percent").Value / 100)
                            tmptaxamt_t1Same3 = tmptaxamt_t1Same3 + ((tmpdbl13D - tmpDiscount) * rsACCOUNT.Fields("percent").Value / 100)
                            tmpdbl13 = tmpdbl13 - ((tmpdbl13D - tmpDiscount) * rsACCOUNT.Fields("percent").Value / 100)
                        Else
                            tmptaxamt_t11 = tmptaxamt_t11 + ((tmpdbl13D - tmpDiscount) * rsACCOUNT.Fields("percent").Value / 100)
                            tmptaxamt_t1 = tmptaxamt_t1 + ((tmpdbl13D - tmpDiscount) * rsACCOUNT.Fields("percent").Value / 100)
                            tmptaxamt = ((tmpdbl13D - tmpDiscount) * rsACCOUNT.Fields("percent").Value / 100)
                            tmpdbl13 = tmpdbl13 + ((tmpdbl13D - tmpDiscount) * rsACCOUNT.Fields("percent").Value / 100)
                        End If
                    Else
                        ' Without afterbefore 1, taxsur 3 lines still deduct the discount, while
                        ' all other lines tax the undiscounted amount.
                        If rsACCOUNT.Fields("taxsur").Value = 3 Then
                            tmptaxamt_t11 = tmptaxamt_t11 + ((tmpdbl13D - tmpDiscount) * rsACCOUNT.Fields("percent").Value / 100)
                            tmptaxamt_t1Same3 = tmptaxamt_t1Same3 + ((tmpdbl13D - tmpDiscount) * rsACCOUNT.Fields("percent").Value / 100)
                            tmpdbl13 = tmpdbl13 - ((tmpdbl13D - tmpDiscount) * rsACCOUNT.Fields("percent").Value / 100)
                        Else
                            tmptaxamt_t11 = tmptaxamt_t11 + ((tmpdbl13D) * rsACCOUNT.Fields("percent").Value / 100)
                            tmptaxamt_t1 = tmptaxamt_t1 + ((tmpdbl13D) * rsACCOUNT.Fields("percent").Value / 100)
                            tmptaxamt = (tmpdbl13D) * rsACCOUNT.Fields("percent").Value / 100
                            tmpdbl13 = tmpdbl13 + ((tmpdbl13D) * rsACCOUNT.Fields("percent").Value / 100)
                        End If
                    End If
                    taxinqty = 0
                    taxqty = 0

                    ' A positive TAXINQTY replaces the running printed tax with a per-unit amount;
                    ' for example, qty 10 and TAXINQTY 2 give 20. taxqty flags the line so that
                    ' GSTTYPE 4 prints TAXINQTY in place of percent.
                    taxinqty = IIf(IsDBNull(rsACCOUNT.Fields("TAXINQTY").Value), 0, Val(rsACCOUNT.Fields("TAXINQTY").Value))
                    If taxinqty > 0 Then
                        tmptaxamt_t11 = tmpQty * Val(rsACCOUNT.Fields("TAXINQTY").Value)
                        taxqty = tmptaxamt_t11
                    End If

                    ' twobeloweq latches the first nonzero running tax of the row.
                    ' tmptaxamt_t1OnSame3 follows the running tax except on calculateon 3 lines,
                    ' so those lines keep reading the value from before them.
                    If twobeloweq = 0 Then twobeloweq = tmptaxamt_t1
                    If Not (tmpcalculateon = 3) Then tmptaxamt_t1OnSame3 = tmptaxamt_t1

                    ' For taxsur 1 and 3, the printed amount becomes the base after this line's
                    ' tax is added or subtracted, such as 554 in the example above, instead of the
                    ' pre-tax figure.
                    If rsACCOUNT.Fields("taxsur").Value = 1 Then
                        tmpst1 = tmpdbl13
                    ElseIf rsACCOUNT.Fields("taxsur").Value = 3 Then
                        tmpst1 = tmpdbl13
                    End If

                    If rsACCOUNT.Fields("account").Value = tmptaxtype1 Then
                        tmptaxamt_t2 = tmptaxamt_t2 + tmptaxamt_t11
                    End If
                End If

                tmptaxamt1 = 0

                ' An empty tmpst1 means no taxable figure was set for this line, so the running
                ' tmpdbl13 is printed instead.
                If IsNothing(tmpst1) Or IsDBNull(tmpst1) Or tmpst1 = "" Then
                    tmptaxamt1 = RG_DecimalUpto_NEW(tmpdbl13, nodecright)
                Else
                    tmptaxamt1 = RG_DecimalUpto_NEW(tmpst1, nodecright)
                End If
                tmptaxamt2 = 0
                ' tmptaxamt_t11 is not reset between lines, so each line's printed tax is
                ' cumulative over the row's lines so far, unless a TAXINQTY line has replaced it.
                tmptaxamt2 = RG_DecimalUpto_NEW(tmptaxamt_t11, nodecright)

                ' Each line writes amount|PMS|tax|PMS|percent into the slot for its GSTTYPE. A
                ' later line with the same GSTTYPE overwrites the earlier one, so each slot keeps
                ' only the last. A line with a GSTTYPE outside 0, 1, 2 and 4 is not printed.
                If rsACCOUNT.Fields("GSTTYPE").Value = 0 Then
                    tmptaxamt_t3 = tmptaxamt1 & "|PMS|" & tmptaxamt2 & "|PMS|" & rsACCOUNT.Fields("percent").Value
                ElseIf rsACCOUNT.Fields("GSTTYPE").Value = 1 Then
                    tmptaxamt_t4 = tmptaxamt1 & "|PMS|" & tmptaxamt2 & "|PMS|" & rsACCOUNT.Fields("percent").Value
                ElseIf rsACCOUNT.Fields("GSTTYPE").Value = 2 Then
                    tmptaxamt_t5 = tmptaxamt1 & "|PMS|" & tmptaxamt2 & "|PMS|" & rsACCOUNT.Fields("percent").Value
                ElseIf rsACCOUNT.Fields("GSTTYPE").Value = 4 Then
                    If taxqty = 0 Then
                        tmpdbl14 = tmptaxamt1 & "|PMS|" & tmptaxamt2 & "|PMS|" & rsACCOUNT.Fields("percent").Value
                    ElseIf taxqty > 0 Then
                        tmpstr14 = tmptaxamt1 & "|PMS|" & tmptaxamt2 & "|PMS|" & rsACCOUNT.Fields("TAXINQTY").Value
                    End If

                End If


                rsACCOUNT.MoveNext()
            Loop
            tmppno1 = rsdiscTrans.Fields("pno1").Value
            tmpBatchno = rsdiscTrans.Fields("batchno").Value
            tinvno = rsdiscTrans.Fields("invno").Value
            ' One row per product: InvNo, the three GSTTYPE strings, and the batch. double1 holds
            ' the last line's printed amount, double2 the pno1 and double3 the recpos. string5 and
            ' string6 hold the two GSTTYPE 4 strings, without and with a TAXINQTY value.
            cnnclsnew.Execute("insert into temp4(InvNo,string1,string2,string3,string4,double1,double2,double3,string5,string6) values('" & Replace(tinvno, "'", "''") & "','" & tmptaxamt_t3 & "','" & tmptaxamt_t4 & "','" & tmptaxamt_t5 & "','" & Replace(tmpBatchno, "'", "''") & "'," & tmptaxamt1 & "," & tmppno1 & "," & rsdiscTrans.Fields("recpos").Value & ",'" & tmpdbl14 & "','" & tmpstr14 & "')")
            rsdiscTrans.MoveNext()
        Loop
        cnnclsnew.Close()
    End Sub

End Module
