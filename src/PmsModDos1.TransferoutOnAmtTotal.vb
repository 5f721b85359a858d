' Works out the total taxable value of one transfer-out invoice and returns it as text with two
' decimals. It reads the invoice number from the row passed in, loops over that invoice's detail
' lines, and for each line walks the tax-plan rows whose name matches the line's tax code, in plan
' order. Each plan row fixes the base amount, the discount deducted and how tax compounds. The
' pre-tax base of every plan row with a non-negative percent is added to one running total. The
' two recordsets are reopened per invoice and per line, and both are closed at the end.
Imports System.Data.SqlClient
Imports ADODB
Imports System.Math
Imports Microsoft.VisualBasic.Compatibility

Partial Module PmsModDos1


    Function TransferoutOnAmtTotal(ByRef MyTempSale As Recordset) As Object
        ' Any runtime error, such as a failed query or a missing field, skips to the next
        ' statement, so the function never raises and returns whatever total it has reached.
        On Error Resume Next
        Dim MyRs As New Recordset()
        Dim MyRecordSet4 As New ADODB.Recordset
        Dim l_taxon As New VB6.FixedLengthString(12)
        Dim taxsetper As String
        Dim FromStateFirstLetters, FromState, ToStateFirstLetters, ToState As String
        Dim st, tt, ress, diffrate, IsAnyHSNNot5, IsAnyHSNNot0 As String
        Dim billno, mCompanyFirstLetters, Mfirmfirstletters, o_total, r_total, Afterbefore, MyReimbursable As Object
        Dim mCalcOn, temptaxper, ttaxper, taxsur, MyCalON, MyMRP, quantity, freequantity, orgmrp, taxper, discountper, discount, rate As Object
        Dim amount, temprate, famount, discountamount, discamount, totalamount, tamount, taxonrate, taxonfree, tempstatus, LessPerOnAmt As Object
        Dim pTotDiscountAmount, ITax, surtotal, TaxAmount, tpereq, perc, Taxsurper, Sur, ITaxAftr, IAmount, IITax As Object
        Dim tempsql, tempsql1 As String
        Dim MyTempSale1 As Recordset
        Dim Gotoline As Byte
        Dim RPTax, Tax, TempTaxVal, TotTempTaxVal As Object
        Dim cessamt, ctax, cess As Object
        Dim zroampper As Object
        Dim zroamp As Object
        Dim ReimbursableAmt As Double
        Dim ReimburAmt As Object
        Dim TotalTaxBefreAmt As Object

        Dim HSnno, styleno As Object
        Dim TaxAmtDiff As Double
        billno = MyTempSale("invno").Value
        ' Single quotes in the invoice number are doubled so the value can sit inside the quoted
        ' SQL literal; leading spaces are trimmed before matching.
        MyRs.Open("select transferoutdetail.* from transferoutdetail where invno ='" & Replace(LTrim(billno), "'", "''") & "'", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        TotalTaxBefreAmt = 0
        If MyRs.RecordCount > 0 Then
            MyRs.MoveFirst()
            TotTempTaxVal = 0
            TotalTaxBefreAmt = 0
            While MyRs.EOF = False
                orgmrp = 0

                orgmrp = MyRs("orgmrp").Value
                ' A null or zero orgmrp falls back to the line's current mrp for MRP-based taxes.
                If Not IsDBNull(orgmrp) AndAlso orgmrp <> 0 Then
                    MyMRP = orgmrp
                Else
                    MyMRP = MyRs("mrp").Value
                End If
                quantity = MyRs("quantity").Value
                freequantity = MyRs("freequantity").Value
                taxper = MyRs("taxper").Value
                discountper = MyRs("discountper").Value
                rate = MyRs("rate").Value


                tamount = 0
                pTotDiscountAmount = 0
                temprate = amount
                tamount = temprate
                ' These accumulators are reset per detail line, so tax compounding never crosses
                ' from one line to the next.
                o_total = 0
                TaxAmount = 0
                RPTax = 0
                TempTaxVal = 0
                r_total = 0
                totalamount = 0
                taxsetper = CType(taxper, String)
                ' The plan recordset is reused for each line, so it must be closed (state 1 is
                ' open) before the next Open.
                If MyRecordSet4.State = 1 Then
                    MyRecordSet4.Close()
                End If
                MyRecordSet4.Open("select taxplan.* from taxplan where (taxname ='" & Replace(LTrim(RTrim(taxsetper)), "'", "''") & "') order by orderby asc", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                Tax = 0
                ' MoveFirst runs only when rows exist; with no plan rows the loop body never runs
                ' and the line adds nothing.
                If MyRecordSet4.RecordCount > 0 Then
                    MyRecordSet4.MoveFirst()
                Else
                End If
                Do Until MyRecordSet4.EOF
                    taxsur = MyRecordSet4.Fields("taxsur").Value
                    Afterbefore = MyRecordSet4.Fields("afterbefore").Value
                    taxonrate = MyRecordSet4.Fields("taxonrate").Value
                    taxonfree = MyRecordSet4.Fields("taxonfree").Value
                    mCalcOn = MyRecordSet4.Fields("calculateon").Value
                    LessPerOnAmt = MyRecordSet4.Fields("LessPerOnAmt").Value
                    ' taxonrate picks the base: 1 is rate times quantity less a discount, 2 is MRP
                    ' times quantity, 3 is MRP with this row's percent taken back out. The amount
                    ' is the same whichever way taxonfree is set.
                    If taxonrate = 1 Then
                        If taxonfree = False Then
                            amount = (rate * quantity)
                            IAmount = (rate * quantity)
                        Else
                            amount = (rate * quantity)
                            IAmount = (rate * quantity)
                        End If
                        If discount > 0 Then
                            ITax = discount
                        Else
                            ' With no fixed discount, ITax is a percentage of the amount, e.g.
                            ' rate 100, quantity 2 and discountper 10 give 20.
                            ITax = ((IAmount * discountper) / 100)
                        End If
                        If discountamount > 0 Then
                            ITax += discountamount
                        End If
                    ElseIf taxonrate = 2 Then
                        If taxonfree = False Then
                            amount = (MyMRP * quantity)
                        Else
                            amount = (MyMRP * quantity)
                        End If
                        ITax = 0
                    ElseIf taxonrate = 3 Then
                        If taxonfree = False Then
                            ' Strips the tax already inside MRP, e.g. MRP 105 at 5 percent gives
                            ' 100 / 105 × 105 = 100 per unit.
                            amount = ((100 / (100 + Val(MyRecordSet4.Fields("percent").Value))) * MyMRP) * quantity
                        Else
                            amount = ((100 / (100 + Val(MyRecordSet4.Fields("percent").Value))) * MyMRP) * quantity
                        End If
                        ITax = 0
                    End If

                    If mCalcOn = 2 Then
                        amount = amount
                    Else
                        ' Unless calculateon is 2, tax added by earlier plan rows for this line is
                        ' added to the base, so later taxes are charged on tax.
                        amount = amount + totalamount
                    End If
                    If LessPerOnAmt <> 0 Then
                        ' Reduces the base by a percentage, e.g. 1000 with LessPerOnAmt 10 becomes
                        ' 900.
                        amount = amount - ((amount * LessPerOnAmt) / 100)
                    End If
                    If discamount <> 0 Then
                        amount = amount + ((discamount) * quantity)
                    End If
                    If surtotal > 0 Then

                        ITax = ITax - ((ITax * surtotal) / 100)
                    End If
                    temprate = amount
                    tamount = temprate

                    ' Plan rows with a negative percent are skipped entirely and add nothing to
                    ' the total.
                    If Val(MyRecordSet4.Fields("percent").Value) >= 0 Then
                        ' For taxsur 2 the base is replaced by tax already raised: r_total when
                        ' calculateon is 2, otherwise o_total.
                        If MyRecordSet4.Fields("taxsur").Value = 2 Then
                            If mCalcOn = 2 Then
                                tamount = r_total
                            Else
                                tamount = o_total
                            End If
                        End If
                        If MyRecordSet4.Fields("afterbefore").Value = 1 Then
                            ' When afterbefore is 1 the discount comes off before tax, e.g.
                            ' tamount 200 and ITax 20 give a taxable 180.
                            famount = tamount - ITax
                        Else
                            famount = tamount
                        End If
                        If MyRecordSet4.Fields("afterbefore").Value = 1 Then
                            ' taxsur 3 amounts are subtracted from temprate, while the other kinds
                            ' add their tax to temprate and totalamount.
                            If MyRecordSet4.Fields("taxsur").Value = 3 Then
                                TaxAmount = (o_total - TaxAmount) + (((tamount - ITax) * MyRecordSet4.Fields("percent").Value) / 100)
                                ctax = ctax + (((tamount - ITax) * MyRecordSet4.Fields("percent").Value) / 100)
                                temprate = temprate - (((tamount - ITax) * MyRecordSet4.Fields("percent").Value) / 100)
                            Else
                                o_total = (o_total - TaxAmount) + (((tamount - ITax) * MyRecordSet4.Fields("percent").Value) / 100)
                                totalamount = totalamount + (((tamount - ITax) * MyRecordSet4.Fields("percent").Value) / 100)
                                RPTax = (((tamount - ITax) * MyRecordSet4.Fields("percent").Value) / 100)
                                temprate = temprate + (((tamount - ITax) * MyRecordSet4.Fields("percent").Value) / 100)
                            End If
                        Else
                            If MyRecordSet4.Fields("taxsur").Value = 3 Then
                                TaxAmount = (o_total - TaxAmount) + (((tamount - ITax) * MyRecordSet4.Fields("percent").Value) / 100)
                                ctax = ctax + (((tamount - ITax) * MyRecordSet4.Fields("percent").Value) / 100)
                                temprate = temprate - (((tamount - ITax) * MyRecordSet4.Fields("percent").Value) / 100)
                            Else
                                o_total = (o_total - TaxAmount) + ((tamount * MyRecordSet4.Fields("percent").Value) / 100)
                                totalamount = totalamount + ((tamount * MyRecordSet4.Fields("percent").Value) / 100)
                                RPTax = ((tamount * MyRecordSet4.Fields("percent").Value) / 100)
                                temprate = temprate + ((tamount * MyRecordSet4.Fields("percent").Value) / 100)
                            End If
                        End If
                        ' r_total keeps the first non-zero running tax of the line, which later
                        ' taxsur 2 rows with calculateon 2 use as their base.
                        If r_total = 0 Then
                            r_total = totalamount
                        End If
                        ' For taxsur 1 and 3 the next plan row starts from the adjusted temprate.
                        If MyRecordSet4.Fields("taxsur").Value = 1 Then
                            tamount = temprate

                        ElseIf MyRecordSet4.Fields("taxsur").Value = 3 Then
                            tamount = temprate
                        End If
                        ' Every qualifying plan row adds its own base, so a line matching two plan
                        ' rows with the same base adds it twice.
                        TotalTaxBefreAmt = TotalTaxBefreAmt + famount
                        ' Only plan rows flagged reimbursable add their tax to ReimbursableAmt;
                        ' that sum does not reach the returned total.
                        If MyRecordSet4.Fields("reimbursable").Value = True Then
                            ReimbursableAmt += RPTax
                        End If

                    End If
                    MyRecordSet4.MoveNext()
                    TempTaxVal = RPTax
                Loop
                MyRs.MoveNext()

            End While
        End If
        If MyRecordSet4.State = 1 Then
            MyRecordSet4.Close()
        End If
        If MyRs.State = 1 Then
            MyRs.Close()
        End If
        ' The result is a string such as "180.00"; a total of 0 formats as "0.00".
        TransferoutOnAmtTotal = Format(TotalTaxBefreAmt, "###########0.00")

    End Function

End Module
