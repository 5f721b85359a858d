Imports ADODB
Partial Module asModSaleInvoicePrint

    ''' <summary>
    ''' invno is spliced straight into the SQL, usually inside an IN list, so it may hold one number
    ''' or a comma-separated list. Form_no picks the source table. reverse_Chg picks the
    ''' reverse-charge table when Form_no is 2. inv_tp is appended raw after the IN clause, so it
    ''' must be empty or a valid SQL continuation.
    ''' </summary>
    Public Sub RG_PrepareTaxCalProductWise(ByRef invno As Object, Optional ByRef Form_no As Object = 0, Optional ByRef reverse_Chg As Object = 0, Optional ByRef inv_tp As Object = "") '******************
        ' Any runtime error jumps to PROC_ERR, which logs it and resumes at the next statement. A
        ' failed field read therefore leaves its variable holding the previous value rather than
        ' stopping the routine.
        On Error GoTo PROC_ERR
        Dim i As Integer, Quan As Double, FQuan As Double, rate As Double, DISRS As Double, DISPER As Double
        Dim MRP As Double, TaxName As String, TOTTaxOnAmo As Double, TOTSELTAX As Double, Taxinqty As Double
        Dim Taxable As Double, TaxAmount As Double, Exciseinc As Integer, TaxBefAft As Integer
        Dim PSaletaxrs As Double
        Dim SURCAL As Double, PSaletax As Double, exicisaccount As Integer, SALERATE As Double
        Dim iscalcli As Double, TCALCULATE As Double
        Dim invnop As String, advMno As String
        Dim flagsno As String, s As String = String.Empty, CALINFREE As Boolean
        Dim pno1 As Integer, batchno As String, Amountt As Double, Taxonrate As Integer
        Dim advProdName As String, surNON As Double, salertastkalc As Double, camnttax As Double
        Dim CADISRS As Double
        '********************
        Dim douTaxAMT, douTaxPercent, douAmount As Double
        Dim orgmrp As Double, advStateName As String
        Dim advPno1 As Integer
        Dim stvat, stcgst, stsgst, stigst, stslicingcharg As String
        Dim sthsn, stprodtaxaption As String
        Dim dotxrs, dounittaxamt, douothchrg, douHSNDis, dopacking As Double
        Dim TaxOnRateRS, douTaxOnRate As Double
        Dim strgsttype As String
        Dim intcessTaxOn As Integer
        Dim douDiscount As Double
        Dim CessTotal As Double

        Dim conn As New ADODB.Connection
        conn.Open(ConnectionString)
        Dim clsRs As New ADODB.Recordset
        TOTTaxOnAmo = 0
        dotxrs = 0
        TOTSELTAX = 0
        CessTotal = 0
        stvat = ""
        stcgst = ""
        stsgst = ""
        stigst = ""
        stslicingcharg = ""

        ' temp4 is cleared first so that it holds only the rows written by this call; readers of
        ' temp4 see just this document's breakdown.
        conn.Execute("delete from temp4")
        ' All printed bases and amounts are rounded to this many decimals through
        ' RG_DecimalUpto_NEW.
        Dim intDecimal As Short = 2
        Dim RS_temp4 As New ADODB.Recordset
        ' Each branch aliases its table's columns to the same names (invno, amount, discount,
        ' taxper, quantity, freequantity, rate, discountper, disfornet, discountrs, orgmrp, mrp,
        ' pno1, batchno, recpos). Constants stand in for columns a table lacks, so the shared loop
        ' below reads every source the same way.
        If Form_no = 0 Then
            ' A comma in invno means several sales invoices and uses IN; a single number uses
            ' equality.
            If InStr(invno, ",") > 0 Then
                s = "select invno, amount, discount,taxper,quantity,freequantity,rate,discountper,disfornet,discountrs,orgmrp,mrp, pno1, batchno,recpos from saledetail where invno IN (" & invno & ")"
                RS_temp4.Open("select * from saledetail where invno IN (" & invno & ")", conn, 3, -1)
            Else
                s = "select invno, amount, discount,taxper,quantity,freequantity,rate,discountper,disfornet,discountrs,orgmrp,mrp, pno1, batchno,recpos from saledetail where invno =" & invno
                RS_temp4.Open(s, conn, 3, -1)
            End If
        ElseIf Form_no = 1 Then
            RS_temp4.Open("select * from transferoutdetail where invno IN (" & invno & ")", conn, 3, -1)
        ElseIf Form_no = 2 Then
            ' Values 1 and 2 read the reverse-charge purchase and voucher tables, which take
            ' taxplan as the tax name; any other value reads ordinary purchase detail.
            If reverse_Chg = 1 Then
                s = "select sno as invno,batchno,pno1,total as amount,discountamount as discount,taxplan as taxper, quantity, freequantity,purchaserate as rate, discountper,0 as disfornet ,0 as  discountrs, 0 as orgmrp,mrp, ProductPos as RecPos from purrevchargedetail where sno in (" & invno & ") " & inv_tp
            ElseIf reverse_Chg = 2 Then
                s = "select sno as invno,batchno,pno1,total as amount,discountamount as discount,taxplan as taxper, quantity, freequantity,purchaserate as rate, discountper,0 as disfornet ,0 as  discountrs, 0 as orgmrp,mrp, ProductPos as RecPos from voucherrevchargedetail where sno in (" & invno & ") " & inv_tp
            Else
                s = "select sno as invno,batchno,pno1,total as amount,discountamount as discount,taxper,qtybilled as quantity,qtyfree as freequantity,purchaserate as rate, discountper,0 as disfornet ,0 as  discountrs, orgmrp,mrp,AutoInc as RecPos from purchasedetail where sno in (" & invno & ") "
            End If
            RS_temp4.Open(s, conn, 3, -1)
        ElseIf Form_no = 3 Then
            s = "select sno as invno,batchno,pno1,total as amount,discountamount as discount,taxper,qtybilled as quantity,qtyfree as freequantity,purchaserate as rate, discountper,0 as disfornet ,0 as  discountrs, orgmrp,mrp,AutoInc as RecPos from transferindetail where sno in (" & invno & ") "
            RS_temp4.Open(s, conn, 3, -1)
        ElseIf Form_no = 4 Then   ' Credit note
            s = "select creditno as invno,batchno,pno1, amount,discount,taxtype as taxper, quantity,quantityfree as  freequantity,rate1 as rate, discountper,0 as disfornet ,0 as  discountrs, orgmrp,mrp,AutoInc as RecPos from creditdetail where creditno in (" & invno & ") "
            RS_temp4.Open(s, conn, 3, -1)
        ElseIf Form_no = 5 Then     '  debit note
            s = "select creditno as invno,batchno,pno1, amount,discount,taxtype as taxper, quantity,quantityfree as  freequantity,rate1 as rate, discountper,0 as disfornet ,0 as  discountrs, orgmrp,mrp,AutoInc as RecPos from Debitdetail where creditno in (" & invno & ") "
            RS_temp4.Open(s, conn, 3, -1)
        ElseIf Form_no = 6 Or Form_no = 7 Or Form_no = 777 Then
            If Form_no = 6 Then
                s = "SELECT party.pname, advancetax.TaxPercent, advancetax.OnAmount, advancetax.TaxAmount, taxplanstructure.StructureName, product.pname AS product, product.pno1,product.prodpack as hsn, taxplanstructure.GSTTYPE,[money].mno,StateMaster.StateName FROM (([money] LEFT JOIN ((advancetax LEFT JOIN party ON advancetax.AccountNo = party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo) ON [money].mno = advancetax.mno) LEFT JOIN product ON [money].ProductCode = product.pno1 ) LEFT JOIN StateMaster ON [money].StateOfSupply = StateMaster.StateCode WHERE [money].mno in (" & invno & ") AND advancetax.invtype='MRT' order by [money].autoinc"
            End If
            If Form_no = 7 Then
                s = "SELECT party.pname, advancetax.TaxPercent, advancetax.OnAmount, advancetax.TaxAmount, taxplanstructure.StructureName, product.pname AS product, product.pno1,product.prodpack as hsn, taxplanstructure.GSTTYPE,[voucher].mno,StateMaster.StateName FROM (([voucher] LEFT JOIN ((advancetax LEFT JOIN party ON advancetax.AccountNo = party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo) ON [voucher].mno = advancetax.mno) LEFT JOIN product ON voucher.ProductCode = product.pno1 ) LEFT JOIN StateMaster ON voucher.StateOfSupply = StateMaster.StateCode WHERE [voucher].mno in (" & invno & ") AND advancetax.invtype='VHR' order by [voucher].autoinc"
            End If
            If Form_no = 777 Then
                s = "SELECT party.pname, advancetax.TaxPercent, advancetax.OnAmount, advancetax.TaxAmount, taxplanstructure.StructureName, product.pname AS product, product.pno1,product.prodpack as hsn, taxplanstructure.GSTTYPE,[Mjournal].mno,StateMaster.StateName FROM (([Mjournal] LEFT JOIN ((advancetax LEFT JOIN party ON advancetax.AccountNo = party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo) ON [Mjournal].mno = advancetax.mno) LEFT JOIN product ON Mjournal.ProductCode = product.pno1 ) LEFT JOIN StateMaster ON Mjournal.StateOfSupply = StateMaster.StateCode WHERE [Mjournal].mno in (" & invno & ") AND advancetax.invtype='MJRL' order by [Mjournal].autoinc"
            End If

            RS_temp4.Open(s, conn, 3, -1)
            Dim cnt As Integer, Tax As Double, tax1 As Double, TaxD As String, Mno As String
            cnt = 0
            tax1 = 0
            Tax = 0
            TaxD = ""
            ' Consecutive rows with the same mno form one group. Each row fills the VAT, CGST or
            ' SGST slot by its GSTTYPE, and a later row of the same type overwrites the earlier
            ' one. The on-amount, product, state, pno1 and hsn kept are those of the group's last
            ' row.
            While RS_temp4.EOF = False
                cnt = cnt + 1
                Mno = RS_temp4.Fields("mno").Value
                ' When the mno changes, the finished group is written before the new row is read.
                ' On the very first row cnt is 1, so nothing is written yet.
                If Mno <> flagsno Then

                    If cnt > 1 Then
                        ' Writes a group: mno as InvNo, string1 to string3 as VAT/CGST/SGST,
                        ' string4 product, string5 state, double1 the last OnAmount, double2 pno1,
                        ' string6 hsn. Quotes are doubled so names with apostrophes stay valid
                        ' SQL.
                        conn.Execute("insert into temp4(InvNo,string1,string2,string3,string4,string5,double1,double2,string6) values('" & Replace(advMno, "'", "''") & "','" & Replace(stvat, "'", "''") & "','" & Replace(stcgst, "'", "''") & "','" & Replace(stsgst, "'", "''") & "','" & Replace(advProdName, "'", "''") & "','" & Replace(advStateName, "'", "''") & "'," & tax1 & "," & advPno1 & ",'" & Replace(sthsn, "'", "''") & "')")
                        ' Only the three tax slots are reset; the next group's rows set the other
                        ' fields anew.
                        stvat = "" : stcgst = "" : stsgst = ""
                    End If
                End If
                tax1 = RS_temp4.Fields("OnAmount").Value
                Tax = RS_temp4.Fields("TaxAmount").Value
                advProdName = RS_temp4.Fields("product").Value
                advMno = RS_temp4.Fields("mno").Value
                advStateName = RS_temp4.Fields("StateName").Value
                advPno1 = RS_temp4.Fields("pno1").Value
                sthsn = RS_temp4.Fields("hsn").Value
                If RS_temp4.Fields("GSTTYPE").Value = 0 Then
                    ' Joins on-amount, tax amount, percent, party name and structure name with the
                    ' "|PMS|" separator. For example, 1000, 90 and 9 give "1000|PMS|90|PMS|9|PMS|"
                    ' followed by the names.
                    stvat = tax1 & "|PMS|" & Tax & "|PMS|" & RS_temp4.Fields("TaxPercent").Value & "|PMS|" & RS_temp4.Fields("pname").Value & "|PMS|" & RS_temp4.Fields("StructureName").Value
                ElseIf RS_temp4.Fields("GSTTYPE").Value = 1 Then
                    stcgst = tax1 & "|PMS|" & Tax & "|PMS|" & RS_temp4.Fields("TaxPercent").Value & "|PMS|" & RS_temp4.Fields("pname").Value & "|PMS|" & RS_temp4.Fields("StructureName").Value
                ElseIf RS_temp4.Fields("GSTTYPE").Value = 2 Then
                    stsgst = tax1 & "|PMS|" & Tax & "|PMS|" & RS_temp4.Fields("TaxPercent").Value & "|PMS|" & RS_temp4.Fields("pname").Value & "|PMS|" & RS_temp4.Fields("StructureName").Value
                End If


                flagsno = RS_temp4.Fields("mno").Value
                RS_temp4.MoveNext()

            End While

            ' The last group is written here because the change check only fires when a following
            ' row arrives. The routine then closes and exits, skipping the per-line tax path.
            If cnt > 0 Then
                conn.Execute("insert into temp4(InvNo,string1,string2,string3,string4,string5,double1,double2,string6) values('" & Replace(advMno, "'", "''") & "','" & Replace(stvat, "'", "''") & "','" & Replace(stcgst, "'", "''") & "','" & Replace(stsgst, "'", "''") & "','" & Replace(advProdName, "'", "''") & "','" & Replace(advStateName, "'", "''") & "'," & tax1 & "," & advPno1 & ",'" & Replace(sthsn, "'", "''") & "')")
            End If
            conn.Close()
            Exit Sub
        ElseIf Form_no = 8 Then
            s = "select invno,batchno,pno1,amount,discount,taxper, quantity,freequantity,rate, discountper,0 as disfornet ,0 as  discountrs, orgmrp,mrp,RecPos from packdetail where invno in (" & invno & ") "
            RS_temp4.Open(s, conn, 3, -1)
        ElseIf Form_no = 9 Then
            s = "select sno as invno,batchno,pno1,total as amount,discountamount as discount,taxper,qtybilled as quantity,qtyfree as freequantity,purchaserate as rate, discountper,0 as disfornet ,0 as  discountrs, orgmrp,mrp,AutoInc as RecPos from challandetail where sno in (" & invno & ") "
            RS_temp4.Open(s, conn, 3, -1)
        ElseIf Form_no = 10 Then
            s = "select invno,batchno,pno1,amount, discount,taxper, quantity, freequantity, rate, discountper,0 as disfornet ,0 as discountrs, orgmrp,mrp, RecPos from sampledetail where invno in (" & invno & ")"
            RS_temp4.Open(s, conn, 3, -1)
        ElseIf Form_no = 11 Then
            s = "SELECT Orderindetail.sno AS invno, Orderindetail.batchno, Orderindetail.pno1, Orderindetail.amount, Orderindetail.discount, Orderindetail.taxper, Orderindetail.quantity, Orderindetail.free AS freequantity, Orderindetail.rate, Orderindetail.discountper, 0 AS disfornet, 0 as discountrs, 0 as orgmrp , Orderindetail.mrp,autoinc as RecPos FROM Orderindetail where Sno in (" & invno & ")"
            RS_temp4.Open(s, conn, 3, -1)
        ElseIf Form_no = 12 Then
            s = "SELECT  sno AS invno, batchno,pno1, amount, discountamount as discount, taxper,quantity, free as freequantity,rate, discountper, 0 AS disfornet, 0 as orgmrp ,0 as discountrs, 0 as mrp,AutoInc as RecPos FROM companyorderdetail where Sno in (" & invno & ")"
            RS_temp4.Open(s, conn, 3, -1)
        ElseIf Form_no = 13 Then '  credit note repacement against replace In
            s = "SELECT  Creditno AS invno, batchno,pno1, amount, discount,taxtype as taxper, quantity, quantityfree as freequantity,rate1 as rate, discountper, 0 AS disfornet,  0 as discountrs,0 as orgmrp , 0 as mrp, AutoInc as RecPos FROM replaceindetail where creditno in (" & invno & ")"
            RS_temp4.Open(s, conn, 3, -1)
        ElseIf Form_no = 14 Then
            s = "SELECT  invno, batchno,pno1, amount, discount,taxper, quantity, freequantity,rate, discountper, 0 AS disfornet,  0 as orgmrp , 0 as discountrs, 0 as mrp, AutoInc as RecPos FROM replaceOUTdetail  where invno in (" & invno & ")"
            RS_temp4.Open(s, conn, 3, -1)
        ElseIf Form_no = 15 Then
            s = "SELECT  invno, batchno,pno1, amount, discount,taxper, quantity, freequantity,rate, discountper, 0 AS disfornet,  0 as orgmrp , 0 as discountrs, 0 as mrp, AutoInc as RecPos FROM Quotationdetail   where invno in (" & invno & ")"
            RS_temp4.Open(s, conn, 3, -1)

        End If
        If clsRs.State = 1 Then clsRs.Close()
        clsRs = New ADODB.Recordset
        ' A client-side cursor lets Filter, Sort and RecordCount work on this one loaded copy of
        ' every tax plan for each detail row, without requerying.
        clsRs.CursorLocation = CursorLocationEnum.adUseClient
        ' The left join supplies each plan row's GSTTYPE, which picks its output slot. A missing
        ' structure gives a null value that Val turns into 0, the VAT slot.
        clsRs.Open("select taxplan.*,taxplanstructure.GSTTYPE  from taxplan left join taxplanstructure on taxplan.account=taxplanstructure.AccountNo  order by orderby", conn, 3, 1) '************************

        ' Every accumulator is reset per detail row, so each row's tax chain starts from zero and
        ' rows do not affect each other.
        While RS_temp4.EOF = False
            TOTTaxOnAmo = 0
            TOTSELTAX = 0
            CessTotal = 0
            stvat = ""
            stcgst = ""
            stsgst = ""
            stigst = ""
            stslicingcharg = ""
            Taxinqty = 0
            douHSNDis = 0
            douothchrg = 0
            dopacking = 0
            dounittaxamt = 0
            strgsttype = ""
            douTaxPercent = 0
            douAmount = 0
            stprodtaxaption = ""
            douAmount = RS_temp4.Fields("amount").Value
            douDiscount = RS_temp4.Fields("discount").Value
            Taxable = 0
            TaxName = RS_temp4.Fields("taxper").Value
            Quan = RS_temp4.Fields("quantity").Value
            FQuan = RS_temp4.Fields("freequantity").Value
            rate = RS_temp4.Fields("rate").Value
            DISPER = RS_temp4.Fields("discountper").Value
            ' The flat discount is the sum of disfornet and discountrs. Sources that alias both to
            ' 0 get no flat discount.
            DISRS = RS_temp4.Fields("disfornet").Value + RS_temp4.Fields("discountrs").Value
            orgmrp = 0
            If IsDBNull(RS_temp4.Fields("orgmrp").Value) Then
                orgmrp = 0
            Else
                orgmrp = RS_temp4.Fields("orgmrp").Value
            End If
            MRP = RS_temp4.Fields("mrp").Value
            ' A non-null, non-zero orgmrp replaces mrp as the MRP used for MRP-based components.
            If orgmrp = 0 Then
                MRP = RS_temp4.Fields("mrp").Value
            Else
                MRP = orgmrp
            End If

            ' Narrows the plan rows to this line's tax name. Sorting by orderby fixes the order in
            ' which components chain onto each other.
            clsRs.Filter = "taxname ='" & TaxName & "'"
            clsRs.Sort = "orderby"
            Dim chksurcharg As Boolean, chanrat As Double
            chksurcharg = False
            chanrat = 0
            ' Only when the plan has exactly two rows are the percents of those with taxonrate 3
            ' summed into chanrat, so MRP-inclusive tax is divided out at the combined rate.
            ' Example: 6% and 6% give chanrat 12.
            If clsRs.RecordCount = 2 Then

                While clsRs.EOF = False
                    If IsDBNull(clsRs.Fields("taxonrate").Value) = False Then
                        If Val(clsRs.Fields("taxonrate").Value) = 3 Then
                            chksurcharg = True
                            chanrat = chanrat + Val(clsRs.Fields("percent").Value)
                        End If
                    End If
                    clsRs.MoveNext()
                End While
            End If

            ' A line whose tax name matches no plan row is skipped further down, and nothing is
            ' written to temp4 for it.
            If clsRs.RecordCount > 0 Then
                If clsRs.RecordCount > 0 Then clsRs.MoveFirst()


                While clsRs.EOF = False
                    ' By use: taxsur 2 takes an earlier total as base, and 3 marks a deducted
                    ' component. afterbefore 1 subtracts the discount. taxonrate picks a rate, MRP
                    ' or MRP-inclusive base. taxonfree adds free quantity. calculateon picks how
                    ' earlier tax is chained. LessPerOnAmt cuts the base by a percent.
                    intcessTaxOn = clsRs.Fields("taxsur").Value : TaxBefAft = clsRs.Fields("afterbefore").Value : Taxonrate = clsRs.Fields("taxonrate").Value : CALINFREE = clsRs.Fields("taxonfree").Value : exicisaccount = clsRs.Fields("calculateon").Value : PSaletax = clsRs.Fields("LessPerOnAmt").Value 'Psaletax for less%
                    '******************calculateouton varible decide that taxontype 1 is on rate 2 on mrp and 3 is on purchase
                    If Taxonrate = 1 Then
                        ' Rate-based component: the base is rate times billed quantity, plus free
                        ' quantity when taxonfree is set. The discount is then derived from
                        ' discountper, rounded to 2 places, plus the flat discount. Example: rate
                        ' 30, quantity 10, 5% gives base 300 and discount 15.00.
                        If CALINFREE = False Then
                            salertastkalc = (rate) * (Quan)  '(secound) salertastkalc=salerate*quantity (30*10)
                            surNON = (rate) * (Quan)    'surNON is nonfreeamount without discount
                        Else
                            salertastkalc = (rate) * (Quan + FQuan)
                            surNON = (rate) * (Quan + FQuan)
                        End If
                        If CADISRS > 0 Then 'For Discount in Saling Patty  
                            douDiscount = CADISRS
                        Else
                            douDiscount = Format(surNON * (DISPER) / 100, "#########0.00")
                        End If
                        If DISRS > 0 Then
                            douDiscount = douDiscount + DISRS
                        End If
                    ElseIf Taxonrate = 2 Then

                        ' MRP-based component: the discount is zeroed, so afterbefore makes no
                        ' difference here.
                        If CALINFREE = False Then       '(30*10)
                            salertastkalc = (MRP) * (Quan)
                        Else
                            salertastkalc = (MRP) * (Quan + FQuan)
                        End If
                        douDiscount = 0
                    ElseIf Taxonrate = 3 Then
                        ' Tax included in MRP: the MRP total is scaled by 100/(100+percent), using
                        ' chanrat when set and otherwise this row's percent. Example: percent 12,
                        ' MRP 112, quantity 10 gives 100/112 × 1120 = 1000.
                        If chksurcharg = True Then
                            If CALINFREE = False Then
                                salertastkalc = ((100 / (100 + Val(chanrat))) * MRP * Quan)   '(30*10)
                            Else
                                salertastkalc = ((100 / (100 + Val(chanrat))) * MRP * (Quan + FQuan))
                            End If
                        Else
                            If CALINFREE = False Then
                                salertastkalc = (100 / (100 + Val(clsRs.Fields("percent").Value))) * MRP * Quan
                            Else
                                salertastkalc = (100 / (100 + Val(clsRs.Fields("percent").Value))) * MRP * (Quan + FQuan)
                            End If
                        End If

                        douDiscount = 0
                    End If '1

                    ' calculateon 2 keeps the bare base. calculateon 3 adds CessTotal (taxsur 1)
                    ' or uses CessTotal alone (taxsur 2). Any other value adds TOTSELTAX, the tax
                    ' of earlier components on this line. Example: 5% on 1000 first gives
                    ' TOTSELTAX 50, so a later component's base is 1050.
                    If exicisaccount = 2 Then 'tax calculate by account plan (if calculate account equal to mrp(2))(save mrp value in sel tax )
                        salertastkalc = salertastkalc
                    ElseIf exicisaccount = 3 And intcessTaxOn = 1 Then
                        salertastkalc += CessTotal
                    ElseIf exicisaccount = 3 And intcessTaxOn = 2 Then
                        salertastkalc = CessTotal
                    Else
                        salertastkalc += TOTSELTAX
                    End If
                    ' LessPerOnAmt reduces the base by its percent; for example, 1000 with 10
                    ' becomes 900.
                    If PSaletax <> 0 Then 'less%
                        salertastkalc = salertastkalc - ((salertastkalc * PSaletax) / 100)
                    End If

                    If Taxonrate = 1 Then
                        If PSaletaxrs <> 0 Then
                            salertastkalc = salertastkalc + (Quan * PSaletaxrs)
                        End If  'less-
                    End If

                    If SURCAL > 0 Then
                        douDiscount = douDiscount - ((douDiscount * SURCAL) / 100)
                    End If

                    ' TaxAmount is reset for every component, so one that computes nothing prints
                    ' an amount of 0.
                    TCALCULATE = 0 : TaxAmount = 0
                    SALERATE = salertastkalc
                    iscalcli = SALERATE

                    ' A negative percent skips the calculation, but the component is still encoded
                    ' below with amount 0.
                    If Val(clsRs.Fields("percent").Value) >= 0 Then


                        ' For taxsur 2 the base becomes an earlier total: TOTTaxOnAmo under
                        ' calculateon 2, CessTotal under 3, otherwise the running Taxable.
                        If clsRs.Fields("taxsur").Value = 2 Then
                            If exicisaccount = 2 Then
                                iscalcli = TOTTaxOnAmo
                            Else
                                If exicisaccount = 3 Then   'tax calculate by factory plan (if calculate account equal to factory(3))
                                    iscalcli = CessTotal
                                Else
                                    iscalcli = Taxable
                                End If
                            End If

                        End If

                        ' douTaxOnRate is the base shown on the print: the base less discount when
                        ' afterbefore is 1, otherwise the base itself.
                        If clsRs.Fields("afterbefore").Value = 1 Then
                            douTaxOnRate = iscalcli - douDiscount
                        Else
                            douTaxOnRate = iscalcli
                        End If
                        ' A taxsur 3 component is collected in camnttax and subtracted from
                        ' SALERATE. It never reaches TOTSELTAX or TaxAmount, so it does not feed
                        ' later bases and prints a zero amount. Other components add percent ×
                        ' base to Taxable, TOTSELTAX and SALERATE. Example: base 1000, discount
                        ' 50, 5% gives 47.5.
                        If clsRs.Fields("afterbefore").Value = 1 Then
                            If clsRs.Fields("taxsur").Value = 3 Then
                                TCALCULATE = Taxable - TCALCULATE + (((iscalcli - douDiscount) * clsRs.Fields("percent").Value) / 100)
                                camnttax = camnttax + (((iscalcli - douDiscount) * clsRs.Fields("percent").Value) / 100) ' chak
                                SALERATE = SALERATE - (((iscalcli - douDiscount) * clsRs.Fields("percent").Value) / 100)
                            Else
                                Taxable = Taxable - TCALCULATE + (((iscalcli - douDiscount) * clsRs.Fields("percent").Value) / 100)
                                TOTSELTAX = TOTSELTAX + (((iscalcli - douDiscount) * clsRs.Fields("percent").Value) / 100)
                                TaxAmount = (((iscalcli - douDiscount) * clsRs.Fields("percent").Value) / 100)
                                SALERATE = SALERATE + (((iscalcli - douDiscount) * clsRs.Fields("percent").Value) / 100)
                            End If
                        Else ' without disper
                            If clsRs.Fields("taxsur").Value = 3 Then
                                TCALCULATE = Taxable - TCALCULATE + (((iscalcli - douDiscount) * clsRs.Fields("percent").Value) / 100)
                                camnttax = camnttax + (((iscalcli - douDiscount) * clsRs.Fields("percent").Value) / 100) ' chak
                                SALERATE = SALERATE - (((iscalcli - douDiscount) * clsRs.Fields("percent").Value) / 100)
                            Else
                                Taxable = Taxable - TCALCULATE + (((iscalcli) * clsRs.Fields("percent").Value) / 100)
                                TOTSELTAX = TOTSELTAX + (((iscalcli) * clsRs.Fields("percent").Value) / 100)
                                TaxAmount = (((iscalcli) * clsRs.Fields("percent").Value) / 100)
                                SALERATE = SALERATE + (((iscalcli) * clsRs.Fields("percent").Value) / 100)
                            End If
                        End If

                        i = 0
                        Amountt = 0
                        ' A positive TAXINQTY turns the amount into a per-unit charge, quantity
                        ' times TAXINQTY, replacing the percent result. Example: 10 × 2 = 20.
                        ' TOTSELTAX is not changed by this.
                        i = IIf(IsDBNull(clsRs.Fields("TAXINQTY").Value) = True, 0, Val(clsRs.Fields("TAXINQTY").Value))
                        If i > 0 Then
                            TaxAmount = Quan * Val(clsRs.Fields("TAXINQTY").Value)
                            Amountt = TaxAmount
                        End If
                        ' TOTTaxOnAmo keeps the first non-zero running tax total of the line;
                        ' later calculateon 2 components with taxsur 2 use it as their base.
                        If TOTTaxOnAmo = 0 Then TOTTaxOnAmo = TOTSELTAX 'less change
                        ' CessTotal follows TOTSELTAX except under calculateon 3. Factory-plan
                        ' components therefore keep seeing the total as of the last other
                        ' component.
                        If exicisaccount <> 3 Then
                            CessTotal = TOTSELTAX 'chak for addtax problem
                        End If
                        If clsRs.Fields("taxsur").Value = 1 Then
                            iscalcli = SALERATE
                        Else
                            If clsRs.Fields("taxsur").Value = 3 Then
                                iscalcli = SALERATE
                            End If
                        End If
                        If clsRs.Fields("account").Value = Exciseinc Then
                            dotxrs = dotxrs + TaxAmount
                        End If

                    End If '2
                    ' The printed base is rounded to intDecimal places; the fallback to iscalcli
                    ' applies only when douTaxOnRate has no usable value.
                    TaxOnRateRS = 0
                    If IsNothing(douTaxOnRate) Or IsDBNull(douTaxOnRate) Or douTaxOnRate.ToString = "" Then
                        TaxOnRateRS = RG_DecimalUpto_NEW(iscalcli, intDecimal)
                    Else
                        TaxOnRateRS = RG_DecimalUpto_NEW(douTaxOnRate, intDecimal)
                    End If
                    douTaxAMT = 0
                    douTaxAMT = RG_DecimalUpto_NEW(TaxAmount, intDecimal)
                    ' Slot by GSTTYPE: 0 VAT, 1 CGST, 2 SGST, 4 IGST, each
                    ' "base|PMS|amount|PMS|percent". Type 3 is a per-quantity charge that stores
                    ' TAXINQTY instead of the percent. A later component of the same type
                    ' overwrites the slot. Example: "1000|PMS|90|PMS|9".
                    If Val(clsRs.Fields("GSTTYPE").Value.ToString) = 0 Then
                        stvat = TaxOnRateRS & "|PMS|" & douTaxAMT & "|PMS|" & clsRs.Fields("percent").Value
                    ElseIf Val(clsRs.Fields("GSTTYPE").Value.ToString) = 1 Then
                        stcgst = TaxOnRateRS & "|PMS|" & douTaxAMT & "|PMS|" & clsRs.Fields("percent").Value
                    ElseIf Val(clsRs.Fields("GSTTYPE").Value.ToString) = 2 Then
                        stsgst = TaxOnRateRS & "|PMS|" & douTaxAMT & "|PMS|" & clsRs.Fields("percent").Value
                    ElseIf Val(clsRs.Fields("GSTTYPE").Value.ToString) = 4 Then
                        stigst = TaxOnRateRS & "|PMS|" & douTaxAMT & "|PMS|" & clsRs.Fields("percent").Value
                    ElseIf Val(clsRs.Fields("GSTTYPE").Value.ToString) = 3 Then
                        stslicingcharg = TaxOnRateRS & "|PMS|" & douTaxAMT & "|PMS|" & clsRs.Fields("TAXINQTY").Value
                    End If

                    clsRs.MoveNext()

                End While
            Else
                ' With no plan rows the cursor advances and the loop restarts, so no temp4 row is
                ' written for this line.
                RS_temp4.MoveNext() : Continue While
            End If
            pno1 = RS_temp4.Fields("pno1").Value
            batchno = RS_temp4.Fields("batchno").Value
            invnop = RS_temp4.Fields("invno").Value
            ' One row per detail line: InvNo, string1 to string3 VAT/CGST/SGST, string4 batchno,
            ' double1 the printed base of the last component processed, double2 pno1, double3
            ' recpos, string5 IGST, string6 the per-quantity charge. Quotes are doubled before
            ' splicing.
            conn.Execute("insert into temp4(InvNo,string1,string2,string3,string4,double1,double2,double3,string5,string6) values('" & Replace(invnop, "'", "''") & "','" & Replace(stvat, "'", "''") & "','" & Replace(stcgst, "'", "''") & "','" & Replace(stsgst, "'", "''") & "','" & Replace(batchno, "'", "''") & "'," & TaxOnRateRS & "," & pno1 & "," & RS_temp4.Fields("recpos").Value & ",'" & Replace(stigst, "'", "''") & "','" & Replace(stslicingcharg, "'", "''") & "')")
            RS_temp4.MoveNext()
        End While
        ' The connection is closed on both normal exits; the recordsets are not closed explicitly.
        conn.Close()
        Exit Sub
PROC_ERR:
        Dim strProcName As String, strErr_Description As String
        Dim strErr_Number As String, strErr_Line As String
        strProcName = "RG_PrepareTaxCalProductWise"
        ' Records the routine name, error number, description and Erl for LogErrorjk. Resume Next
        ' then continues after the failing statement instead of leaving the routine.
        strErr_Number = Err.Number : strErr_Description = ErrorToString() : strErr_Line = Erl()
        LogErrorjk(strProcName, strErr_Number, strErr_Description, strErr_Line)
        Resume Next
    End Sub
End Module
