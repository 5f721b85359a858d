Partial Module asModSaleInvoicePrint

    ''' <summary>
    ''' Writes tax breakdown rows into temp4 for the documents in invno. It uses the same per-line
    ''' tax chain and column layout as RG_PrepareTaxCalProductWise_G150219, but has only three tax
    ''' slots (string1 to string3) and no GSTTYPE 4 or per-quantity tax. Its Form_no mapping: 0
    ''' saledetail, 1 transferoutdetail, 2 purchase or reverse charge, 3 transferindetail, 4
    ''' creditdetail, 5 Debitdetail, 6/7/777 advance tax, 8 packdetail, 9 challandetail, 10
    ''' sampledetail, 11 Orderindetail, 12 replaceindetail, 13 replaceOUTdetail, 14 Quotationdetail
    ''' and 15 companyorderdetail.
    ''' </summary>
    Public Sub RG_PrepareTaxCalProductWise_PMSR(ByRef invno, Optional ByRef Form_no = 0, Optional ByRef reverse_Chg = 0, Optional ByRef inv_tp = "")
        ''''''Form_no=2=purchase , Form_no=5=debit note'Form_no=12=replace in, Form_no=13=replace out,  Form_no = 14 =Estimate/Quotation,
        ''''''Form_no = 15 = company order
        Dim batchno As String
        Dim pno1 As Integer, invno1 As String, Srate As Double, Tamt As Double, Samt As Double
        Dim dis As Double = 0, foramt As Double
        Dim ctaxe As Double = 0, ctaxper As Double = 0
        Dim taxsur As Integer, afterbefore As Integer, taxonrate As Integer
        Dim taxonfree As Boolean, calculateon As Integer, Lessperqty As Double
        Dim taxn As Double, ocrate As Double, dfnet As Double
        Dim taxn1 As Double, rateamt As Double, lessamt As Double
        Dim actcurper As Double, lessper As Double
        Dim ctaxn2 As Double, lesstaxn As Double, accode1 As Double, act1 As String
        Dim taxper As String, qty As Double, Freeqty As Double, Rate As Double, disamt As Double
        Dim discStr As String = String.Empty
        ' With Resume Next, a failing statement is skipped. For example, if a null field cannot be
        ' read into a Double, the variable keeps its prior value.
        On Error Resume Next
        Dim taxb As Double, stb As String, gross As Double, gstAmt As Double
        Dim con As ADODB.Connection = New ADODB.Connection
        con.Open(ConnectionString)
        Dim rst2 As ADODB.Recordset = New ADODB.Recordset
        Dim tret As Double = 0, sstate As Double = 0, taxn2 As Double = 0, ctaxn As Double = 0
        Dim ssgst As String = "", CSS As String = "", ssgst2 As String = ""
        ' Clearing temp4 first means the caller sees only this call's rows.
        con.Execute("delete from temp4")
        Dim rst As ADODB.Recordset = New ADODB.Recordset
        ' invno is concatenated into the SQL as a key or a comma-separated key list. Forms 0 and 1
        ' read their tables with select *, so the tables' own column names must match those read
        ' below.
        If Form_no = 0 Then
            rst.Open("select * from saledetail where invno IN (" & invno & ")", con, 3, -1)
        ElseIf Form_no = 1 Then
            rst.Open("select * from transferoutdetail where invno IN (" & invno & ")", con, 3, -1)
        ElseIf Form_no = 2 Then

            ' The reverse-charge forms append inv_tp verbatim, so it must be empty or text that
            ' continues the WHERE clause. The plain purchase query ignores it.
            If reverse_Chg = 1 Then
                discStr = "select sno as invno,batchno,pno1,total as amount,discountamount as discount,taxplan as taxper, quantity, freequantity,purchaserate as rate, discountper,0 as disfornet ,0 as  discountrs, 0 as orgmrp,mrp, ProductPos as RecPos from purrevchargedetail where sno in (" & invno & ") " & inv_tp
            ElseIf reverse_Chg = 2 Then
                discStr = "select sno as invno,batchno,pno1,total as amount,discountamount as discount,taxplan as taxper, quantity, freequantity,purchaserate as rate, discountper,0 as disfornet ,0 as  discountrs, 0 as orgmrp,mrp, ProductPos as RecPos from voucherrevchargedetail where sno in (" & invno & ") " & inv_tp
            Else
                discStr = "select sno as invno,batchno,pno1,total as amount,discountamount as discount,taxper,qtybilled as quantity,qtyfree as freequantity,purchaserate as rate, discountper,0 as disfornet ,0 as  discountrs, orgmrp,mrp,AutoInc as RecPos from purchasedetail where sno in (" & invno & ") "
            End If
            rst.Open(discStr, con, 3, -1)
        ElseIf Form_no = 3 Then
            discStr = ("select sno as invno,batchno,pno1,total as amount,discountamount as discount,taxper,qtybilled as quantity,qtyfree as freequantity,purchaserate as rate, discountper,0 as disfornet ,0 as  discountrs,0 as orgmrp,mrp,AutoInc as RecPos from transferindetail where sno in (" & invno & ") ")
            rst.Open(discStr, con, 3, -1)
        ElseIf Form_no = 4 Then
            discStr = ("select creditno as invno,batchno,pno1, amount,discount,taxtype as taxper, quantity,quantityfree as  freequantity,rate1 as rate, discountper,0 as disfornet ,0 as  discountrs, 0 as orgmrp,mrp,AutoInc as RecPos from creditdetail where creditno in (" & invno & ") ")
            rst.Open(discStr, con, 3, -1)
        ElseIf Form_no = 5 Then
            ' Here invno is wrapped in quotes, so it is matched as one text value rather than as a
            ' list.
            discStr = ("select creditno as invno,batchno,pno1, amount,discount,taxtype as taxper, quantity,quantityfree as  freequantity,rate1 as rate, discountper,0 as disfornet ,0 as  discountrs,0 as orgmrp,mrp,AutoInc as RecPos from Debitdetail where creditno in ('" & invno & "') ")
            rst.Open(discStr, con, 3, -1)
        ElseIf Form_no = 6 Or Form_no = 7 Or Form_no = 777 Then
            If Form_no = 6 Then
                ' Takes advance-tax rows of type MRT, VHR or MJRL. Ordering by the parent autoinc
                ' keeps each parent's rows adjacent for the grouping loop. No HSN column is
                ' selected.
                discStr = "SELECT party.pname, advancetax.TaxPercent, advancetax.OnAmount, advancetax.TaxAmount, taxplanstructure.StructureName, product.pname AS product, product.pno1, taxplanstructure.GSTTYPE,[money].mno,StateMaster.StateName FROM (([money] LEFT JOIN ((advancetax LEFT JOIN party ON advancetax.AccountNo = party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo) ON [money].mno = advancetax.mno) LEFT JOIN product ON [money].ProductCode = product.pno1 ) LEFT JOIN StateMaster ON [money].StateOfSupply = StateMaster.StateCode WHERE [money].mno in (" & invno & ") AND advancetax.invtype='MRT' order by [money].autoinc"
            End If
            If Form_no = 7 Then
                discStr = "SELECT party.pname, advancetax.TaxPercent, advancetax.OnAmount, advancetax.TaxAmount, taxplanstructure.StructureName, product.pname AS product, product.pno1, taxplanstructure.GSTTYPE,[voucher].mno,StateMaster.StateName FROM (([voucher] LEFT JOIN ((advancetax LEFT JOIN party ON advancetax.AccountNo = party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo) ON [voucher].mno = advancetax.mno) LEFT JOIN product ON voucher.ProductCode = product.pno1 ) LEFT JOIN StateMaster ON voucher.StateOfSupply = StateMaster.StateCode WHERE [voucher].mno in (" & invno & ") AND advancetax.invtype='VHR' order by [voucher].autoinc"
            End If
            If Form_no = 777 Then
                discStr = "SELECT party.pname, advancetax.TaxPercent, advancetax.OnAmount, advancetax.TaxAmount, taxplanstructure.StructureName, product.pname AS product, product.pno1, taxplanstructure.GSTTYPE,[Mjournal].mno,StateMaster.StateName FROM (([Mjournal] LEFT JOIN ((advancetax LEFT JOIN party ON advancetax.AccountNo = party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo) ON [Mjournal].mno = advancetax.mno) LEFT JOIN product ON Mjournal.ProductCode = product.pno1 ) LEFT JOIN StateMaster ON Mjournal.StateOfSupply = StateMaster.StateCode WHERE [Mjournal].mno in (" & invno & ") AND advancetax.invtype='MJRL' order by [Mjournal].autoinc"
            End If
            rst.Open(discStr, con, 3, -1)
            Dim noRecds As Integer = 0, onAmt As Double = 0, taxAmt As Double = 0
            Dim prodct As String, mnorec As String, stateRec As String, pnoRec As Integer
            Dim act As String, prevmno As String
            ' Groups consecutive rows by mno into one temp4 row. The slots are cleared on every
            ' change of mno, including the first row, since prevmno starts unassigned.
            While rst.EOF = False
                act = rst.Fields("mno").Value
                If act <> prevmno Then
                    If noRecds > 0 Then
                        ' The previous group is written with its tax slots, product name, state
                        ' name, the OnAmount of its last row and its product code, with quotes
                        ' doubled.
                        con.Execute("insert into temp4(InvNo,string1,string2,string3,string4,string5,double1,double2) values(" & "'" & Replace(mnorec, "'", "''") & "','" & Replace(ssgst, "'", "''") & "','" & Replace(CSS, "'", "''") & "','" & Replace(ssgst2, "'", "''") & "','" & Replace(prodct, "'", "''") & "','" & Replace(stateRec, "'", "''") & "'," & onAmt & "," & pnoRec & ")")
                    End If
                    ssgst = "" : CSS = "" : ssgst2 = ""
                End If
                onAmt = rst.Fields("OnAmount").Value
                taxAmt = rst.Fields("TaxAmount").Value
                prodct = rst.Fields("product").Value
                mnorec = rst.Fields("mno").Value
                stateRec = rst.Fields("StateName").Value
                pnoRec = rst.Fields("pno1").Value
                ' Val of ToString makes a null GSTTYPE (a party with no structure row) count as 0,
                ' so such rows fill the first slot. Each slot joins on-amount, tax amount,
                ' percent, party and structure with |PMS|, and a repeat of a type overwrites it.
                If Val(rst.Fields("GSTTYPE").Value.ToString) = 0 Then
                    ssgst = onAmt & "|PMS|" & taxAmt & "|PMS|" & rst.Fields("TaxPercent").Value & "|PMS|" & rst.Fields("pname").Value & "|PMS|" & rst.Fields("StructureName").Value
                ElseIf Val(rst.Fields("GSTTYPE").Value.ToString) = 1 Then
                    CSS = onAmt & "|PMS|" & taxAmt & "|PMS|" & rst.Fields("TaxPercent").Value & "|PMS|" & rst.Fields("pname").Value & "|PMS|" & rst.Fields("StructureName").Value
                ElseIf Val(rst.Fields("GSTTYPE").Value.ToString) = 2 Then
                    ssgst2 = onAmt & "|PMS|" & taxAmt & "|PMS|" & rst.Fields("TaxPercent").Value & "|PMS|" & rst.Fields("pname").Value & "|PMS|" & rst.Fields("StructureName").Value
                End If
                noRecds = noRecds + 1
                prevmno = rst.Fields("mno").Value
                rst.MoveNext()
            End While
            ' The last group never sees a change of mno, so it is flushed here.
            If noRecds > 0 Then
                con.Execute("insert into temp4(InvNo,string1,string2,string3,string4,string5,double1,double2) values(" & "'" & Replace(mnorec, "'", "''") & "','" & Replace(ssgst, "'", "''") & "','" & Replace(CSS, "'", "''") & "','" & Replace(ssgst2, "'", "''") & "','" & Replace(prodct, "'", "''") & "','" & Replace(stateRec, "'", "''") & "'," & onAmt & "," & pnoRec & ")")
            End If
            rst.Close()
            con.Close()
            ' Ends without the product-wise calculation.
            Exit Sub
        ElseIf Form_no = 8 Then
            discStr = "select invno,batchno,pno1,amount,discount,taxper, quantity,freequantity,rate, discountper,0 as disfornet ,0 as  discountrs, 0 as orgmrp,mrp,RecPos from packdetail where invno in (" & invno & ") "
            rst.Open(discStr, con, 3, -1)
        ElseIf Form_no = 9 Then
            discStr = "select sno as invno,batchno,pno1,total as amount,discountamount as discount,taxper,qtybilled as quantity,qtyfree as freequantity,purchaserate as rate, discountper,0 as disfornet ,0 as  discountrs,0 as  orgmrp,mrp,AutoInc as RecPos from challandetail where sno in (" & invno & ") "
            rst.Open(discStr, con, 3, -1)
        ElseIf Form_no = 10 Then
            discStr = "select invno,batchno,pno1,amount, discount,taxper, quantity, freequantity, rate, discountper,0 as disfornet ,0 as discountrs, orgmrp,mrp, RecPos from sampledetail where invno in (" & invno & ")"
            rst.Open(discStr, con, 3, -1)
        ElseIf Form_no = 11 Then
            discStr = "SELECT Orderindetail.sno AS invno, Orderindetail.batchno, Orderindetail.pno1, Orderindetail.amount, Orderindetail.discount, Orderindetail.taxper, Orderindetail.quantity, Orderindetail.free as freequantity , Orderindetail.rate, Orderindetail.discountper, 0 AS disfornet, 0 as orgmrp , Orderindetail.mrp,autoinc as RecPos FROM Orderindetail where Sno in (" & invno & ")"
            rst.Open(discStr, con, 3, -1)
        ElseIf Form_no = 12 Then
            discStr = "SELECT  Creditno AS invno, batchno,pno1, amount, discount,taxtype as taxper, quantity, quantityfree as freequantity,rate1 as rate, discountper, 0 AS disfornet,  0 as discountrs,0 as orgmrp , 0 as mrp, AutoInc as RecPos FROM replaceindetail where creditno in (" & invno & ")"
            rst.Open(discStr, con, 3, -1)
        ElseIf Form_no = 13 Then
            discStr = "SELECT  invno, batchno,pno1, amount, discount,taxper, quantity, freequantity,rate, discountper, 0 AS disfornet,  0 as orgmrp , 0 as discountrs, 0 as mrp, AutoInc as RecPos FROM replaceOUTdetail  where invno in (" & invno & ")"
            rst.Open(discStr, con, 3, -1)
        ElseIf Form_no = 14 Then
            discStr = "SELECT  invno, batchno,pno1, amount, discount,taxper, quantity, freequantity,rate, discountper, 0 AS disfornet,  0 as orgmrp , 0 as discountrs, 0 as mrp, RecPos FROM Quotationdetail   where invno in (" & invno & ")"
            rst.Open(discStr, con, 3, -1)
        ElseIf Form_no = 15 Then
            discStr = "SELECT  sno AS invno, batchno,pno1, amount, discountamount as discount, taxper,quantity, free as freequantity,rate, discountper, 0 AS disfornet, 0 as orgmrp ,0 as discountrs, 0 as mrp,AutoInc as RecPos FROM companyorderdetail where Sno in (" & invno & ")"
            rst.Open(discStr, con, 3, -1)
        End If
        ' Handles one product row per pass. Products whose plan name matches no tax plan line are
        ' skipped without a temp4 row.
        Do While rst.EOF = False
            ssgst = "" : CSS = "" : ssgst2 = ""
            ' taxn2 (running tax total), ctaxn (current total), tret (first total) and ctaxn2 (tax
            ' accumulated for this product) restart for each product, so taxes do not carry across
            ' products.
            taxn2 = 0 : ctaxn = 0 : tret = 0
            dfnet = 0 : foramt = 0 : actcurper = 0 : Tamt = 0
            Tamt = rst.Fields("amount").Value
            Samt = rst.Fields("discount").Value
            ctaxn2 = 0
            taxper = rst.Fields("taxper").Value
            qty = rst.Fields("quantity").Value
            Freeqty = rst.Fields("freequantity").Value
            ocrate = rst.Fields("rate").Value
            lessper = rst.Fields("discountper").Value
            ' Net and rupee discounts are summed and later added to the percent discount on the
            ' rate base.
            disamt = rst.Fields("disfornet").Value + rst.Fields("discountrs").Value
            Srate = 0
            Srate = rst.Fields("orgmrp").Value
            Rate = rst.Fields("mrp").Value
            ' A nonzero orgmrp replaces mrp. Forms that select 0 as orgmrp always use mrp.
            If Srate <> 0 Then
                Rate = Srate
            Else
                Rate = rst.Fields("mrp").Value
            End If
            If rst2.State = 1 Then rst2.Close()
            ' Opening with a static cursor (3) makes RecordCount usable. Ordering by orderby
            ' matters because each line's tax goes into totals that later lines build on.
            rst2.Open("select taxplan.*,taxplanstructure.GSTTYPE from taxplan left join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where taxname ='" & Replace(taxper, "'", "''") & "' order by orderby", con, 3, -1)
            If rst2.RecordCount > 0 Then

                If rst2.RecordCount > 0 Then
                    rst2.MoveFirst()
                End If

                Do While rst2.EOF = False
                    taxsur = rst2.Fields("taxsur").Value
                    afterbefore = rst2.Fields("afterbefore").Value
                    taxonrate = rst2.Fields("taxonrate").Value
                    taxonfree = rst2.Fields("taxonfree").Value
                    calculateon = rst2.Fields("calculateon").Value
                    Lessperqty = rst2.Fields("LessPerOnAmt").Value
                    ' ocrate is the line rate and Rate is the MRP chosen above. For example,
                    ' ocrate 40, qty 5 and free 1 with taxonfree set gives 240.
                    If taxonrate = 1 Then
                        If taxonfree = False Then
                            taxn1 = ocrate * qty
                            rateamt = ocrate * qty
                        Else
                            taxn1 = ocrate * (qty + Freeqty)
                            rateamt = ocrate * (qty + Freeqty)
                        End If
                        If ctaxe > 0 Then
                            Samt = ctaxe
                        Else
                            ' Rounds the percent discount to two decimals: 240 at 5% gives
                            ' "12.00", stored as 12.
                            Samt = Format(rateamt * lessper / 100, "#########0.00")
                        End If
                        If disamt > 0 Then
                            Samt = Samt + disamt
                        End If
                    Else
                        If taxonrate = 2 Then
                            If taxonfree = False Then
                                taxn1 = Rate * qty
                            Else
                                taxn1 = Rate * (qty + Freeqty)
                            End If
                            Samt = (0)
                        Else
                            If taxonrate = 3 Then
                                If taxonfree = False Then
                                    ' The plan percent is stripped out of the MRP. For example,
                                    ' percent 5, Rate 105 and qty 2 give 200.
                                    taxn1 = ((100 / (100 + Val(rst2.Fields("percent").Value))) * Rate) * qty
                                Else
                                    taxn1 = ((100 / (100 + Val(rst2.Fields("percent").Value))) * Rate) * (qty + Freeqty)
                                End If
                                Samt = 0
                            End If
                        End If
                    End If
                    'change on 23 jan 2007
                    If calculateon = 2 Then
                        taxn1 = taxn1
                    Else
                        If calculateon = 3 And taxsur = 1 Then
                            taxn1 = taxn1 + ctaxn
                        ElseIf calculateon = 3 And taxsur = 2 Then
                            taxn1 = ctaxn
                        Else
                            taxn1 = taxn1 + taxn2
                        End If
                    End If

                    ''''''************************Clacutae TDS'
                    If Lessperqty <> 0 Then
                        ' For example, a base of 200 with LessPerOnAmt 10 becomes 180.
                        taxn1 -= taxn1 * Lessperqty / 100
                    End If

                    If taxonrate = 1 Then
                        If lessamt <> 0 Then
                            taxn1 = taxn1 + lessamt * qty
                        End If
                    End If

                    If dis > 0 Then
                        Samt = Samt - (Samt * dis) / 100
                    End If
                    lesstaxn = 0 : accode1 = 0 : stb = ""
                    taxn = taxn1
                    taxb = taxn
                    ' Zero-percent lines skip the tax calculation. stb and accode1 were just
                    ' reset, so the slot is written with the base as gross and a zero tax amount.
                    If Val(rst2.Fields("percent").Value.ToString) <> 0 Then
                        ' taxsur 2 charges tax on tax. The base becomes tret, ctaxn or ctaxn2
                        ' depending on calculateon.
                        If rst2.Fields("taxsur").Value = 2 Then
                            If calculateon = 2 Then
                                taxb = tret
                            ElseIf calculateon = 3 Then
                                taxb = ctaxn
                            Else
                                taxb = ctaxn2
                            End If
                        End If
                        ' afterbefore 1 subtracts the discount before tax and keeps that base in
                        ' stb, as text, for the output slot.
                        If rst2.Fields("afterbefore").Value = 1 Then
                            stb = taxb - Samt
                        Else
                            stb = (taxb)
                        End If
                        If rst2.Fields("afterbefore").Value = 1 Then
                            ' taxsur 3 amounts are taken off taxn and kept out of taxn2, so they
                            ' never feed later bases.
                            If rst2.Fields("taxsur").Value = 3 Then
                                lesstaxn = ctaxn2 + ((taxb - Samt) * rst2.Fields("percent").Value) / 100
                                ctaxper = ctaxper + ((taxb - Samt) * rst2.Fields("percent").Value) / 100
                                taxn = taxn - ((taxb - Samt) * rst2.Fields("percent").Value) / 100
                            Else
                                ' For example, base 2000, Samt 0 and 6% give 120. ctaxn2 and taxn2
                                ' grow by 120, accode1 holds 120 for output and taxn reaches 2120.
                                ctaxn2 = ctaxn2 + ((taxb - Samt) * rst2.Fields("percent").Value) / 100
                                taxn2 = taxn2 + ((taxb - Samt) * rst2.Fields("percent").Value) / 100

                                accode1 = ((taxb - Samt) * rst2.Fields("percent").Value) / 100

                                taxn = taxn + ((taxb - Samt) * rst2.Fields("percent").Value) / 100

                            End If
                        Else
                            If rst2.Fields("taxsur").Value = 3 Then
                                lesstaxn = ctaxn2 + ((taxb - Samt) * rst2.Fields("percent").Value) / 100
                                ctaxper = ctaxper + ((taxb - Samt) * rst2.Fields("percent").Value) / 100
                                taxn = taxn - ((taxb - Samt) * rst2.Fields("percent").Value) / 100
                            Else

                                ' When tax is charged before discount, Samt is ignored, so base
                                ' 2000 at 6% still gives 120.
                                ctaxn2 = ctaxn2 + ((taxb) * rst2.Fields("percent").Value) / 100
                                taxn2 = taxn2 + ((taxb) * rst2.Fields("percent").Value) / 100

                                accode1 = ((taxb) * rst2.Fields("percent").Value) / 100
                                taxn = taxn + ((taxb) * rst2.Fields("percent").Value) / 100

                            End If
                        End If
                        ' tret records the first nonzero running total. ctaxn follows taxn2 except
                        ' on calculateon 3 lines.
                        If tret = 0 Then
                            tret = taxn2
                        End If
                        If calculateon = 3 Then
                        Else
                            ctaxn = taxn2
                        End If

                        ' After taxsur 1 or 3, taxb becomes the tax-adjusted amount, which is the
                        ' gross fallback below.
                        If rst2.Fields("taxsur").Value = 1 Then
                            taxb = taxn
                        ElseIf rst2.Fields("taxsur").Value = 3 Then
                            taxb = taxn
                        End If

                        If rst2.Fields("account").Value = act1 Then
                            sstate = sstate + accode1
                        End If
                    End If
                    gross = 0
                    ' gross is the text base in stb when set, otherwise taxb, each passed through
                    ' RG_DecimalUpto.
                    If IsNothing(stb) Or IsDBNull(stb) Or stb = "" Then
                        gross = RG_DecimalUpto(taxb)
                    Else
                        gross = RG_DecimalUpto(stb)
                    End If
                    gstAmt = 0
                    gstAmt = RG_DecimalUpto(accode1)
                    ' Each slot reads gross|PMS|tax|PMS|percent. A later plan line with the same
                    ' GSTTYPE overwrites it, and a null GSTTYPE counts as 0.
                    If Val(rst2.Fields("GSTTYPE").Value.ToString) = 0 Then
                        ssgst = gross & "|PMS|" & gstAmt & "|PMS|" & rst2.Fields("percent").Value
                    ElseIf Val(rst2.Fields("GSTTYPE").Value.ToString) = 1 Then
                        CSS = gross & "|PMS|" & gstAmt & "|PMS|" & rst2.Fields("percent").Value
                    ElseIf Val(rst2.Fields("GSTTYPE").Value.ToString) = 2 Then
                        ssgst2 = gross & "|PMS|" & gstAmt & "|PMS|" & rst2.Fields("percent").Value
                    End If

                    rst2.MoveNext()
                Loop
            Else
                rst.MoveNext()
                Continue Do
            End If
            pno1 = rst.Fields("pno1").Value
            batchno = rst.Fields("batchno").Value
            invno1 = rst.Fields("invno").Value
            ' double1 stores the gross of the last plan line processed, and double3 keeps the row
            ' position.
            con.Execute("insert into temp4(InvNo,string1,string2,string3,string4,double1,double2,double3) values(" & "'" & Replace(invno1, "'", "''") & "','" & ssgst & "','" & CSS & "','" & ssgst2 & "','" & Replace(batchno, "'", "''") & "'," & gross & "," & pno1 & "," & rst.Fields("recpos").Value & ")")
            rst.MoveNext()
        Loop
        con.Close()
    End Sub

End Module
