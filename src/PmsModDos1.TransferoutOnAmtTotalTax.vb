' Computes the total input-tax amount for one transfer-out invoice and returns it as a two-decimal
' string. It reads the invoice number from the passed record, loads that invoice's detail lines,
' and for each line walks the tax plan rows whose name matches the line's tax value, in orderby
' order. Each plan row picks a taxable base from the purchase rate or the MRP, applies its
' percentage, and may compound on tax already computed earlier in the same line. Only
' surcharge-type rows other than type 3 add to the total.
Option Strict Off
Option Explicit On
Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Partial Module PmsModDos1
	
    Public Function TransferoutOnAmtTotalTax(ByRef MyTempSale As Recordset) As Object
        ' With Resume Next, a failed query or field read does not stop the function. The State = 1
        ' checks below then skip loops over recordsets that never opened.
        On Error Resume Next
        Dim invno As Object
        Dim MyGross As Object
        Dim rsTransferoutDetail As New Recordset
        Dim rsTax As New Recordset
        Dim Mydate As New VB6.FixedLengthString(12)
        Dim AfterDis, AfterDisOnTax, Gross, TaxOnAmount As Object
        Dim GrossTaxable, TaxOnFree As Object
        Dim OnAmountGross, OnAmountTax As Object
        Dim CessOnAmount, mrp As Object
        Dim TaxRate, Dis As Object
        Dim CessVal As Object
        Dim TaxOnPlusParaVal As Object
        Dim TaxOnGross, TaxOnTax As Object
        Dim ReimbursableAmount As Double
        Dim LessPer, TaxAfterBeforeFlag, taxsur, TaxOnRateMode As Object
        Dim freeqty, quantity As Object
        Dim CalcOnMode As Object
        Dim TaxPlanId As Object
        Dim Prate As Object
        Dim TotalITCValue As Object
        Dim PartyValueOnAmount As Object
        Dim taxamount, TotalFreeTaxOnValue As Object
        Dim TotalFreeTax As Object
        Dim LastTaxAmount As Object
        Dim GrossTotal As Object
        Dim LineOrgMrp As Object

        invno = MyTempSale.Fields("invno").Value
        ' Single quotes in the invoice number are doubled so it stays one SQL literal. A static
        ' cursor is opened so RecordCount is reliable.
        rsTransferoutDetail.Open("select transferoutdetail.* from transferoutdetail where invno ='" & Replace(LTrim(invno), "'", "''") & "'", GlobalConnection, CursorTypeEnum.adOpenStatic)

        TotalITCValue = 0
        If rsTransferoutDetail.RecordCount > 0 Then

            rsTransferoutDetail.MoveFirst()

            GrossTotal = 0
            TotalITCValue = 0
            Do While rsTransferoutDetail.State = 1 AndAlso rsTransferoutDetail.EOF = False

                LineOrgMrp = 0
                ' A nonzero original MRP takes priority over the line's current MRP for MRP-based
                ' tax modes.
                LineOrgMrp = Val(rsTransferoutDetail.Fields("orgmrp").Value)

                If LineOrgMrp <> 0 Then
                    mrp = LineOrgMrp
                Else
                    mrp = rsTransferoutDetail.Fields("mrp").Value
                End If
                quantity = rsTransferoutDetail.Fields("quantity").Value
                freeqty = rsTransferoutDetail.Fields("freequantity").Value
                TaxRate = rsTransferoutDetail.Fields("taxper").Value
                Dis = rsTransferoutDetail.Fields("discountper").Value
                Prate = rsTransferoutDetail.Fields("rate").Value
                ' These accumulators are reset per detail line, so compounding tax never leaks
                ' from one line into the next.
                AfterDisOnTax = 0
                CessOnAmount = 0
                AfterDis = MyGross
                AfterDisOnTax = AfterDis
                TaxOnTax = 0
                TotalFreeTaxOnValue = 0
                taxamount = 0
                LastTaxAmount = 0
                TaxOnGross = 0
                OnAmountTax = 0

                Dim taxtype As String
                ' The line's taxper value is used as the tax plan name, so one line can expand
                ' into several plan rows, such as a base tax plus a surcharge.
                taxtype = TaxRate

                If rsTax.State = 1 Then rsTax.Close()
                rsTax.Open("select taxplan.* from taxplan where (taxname ='" & Replace(LTrim(RTrim(taxtype)), "'", "''") & "') order by orderby asc", GlobalConnection, CursorTypeEnum.adOpenStatic)
                TaxPlanId = 0
                If rsTax.RecordCount > 0 Then
                    rsTax.MoveFirst()
                End If

                Do While rsTax.State = 1 AndAlso rsTax.EOF = False
                    ' Reset per plan row so that rows which add nothing to the total (taxsur 3, or
                    ' a negative percent) leave taxamount at zero.
                    taxamount = 0

                    taxsur = rsTax.Fields("taxsur").Value
                    TaxAfterBeforeFlag = rsTax.Fields("afterbefore").Value
                    TaxOnRateMode = rsTax.Fields("taxonrate").Value  '//tax on Rate or MRP
                    TaxOnFree = rsTax.Fields("taxonfree").Value
                    CalcOnMode = rsTax.Fields("calculateon").Value
                    LessPer = rsTax.Fields("LessPerOnAmt").Value


                    ' Mode 1 taxes rate × quantity, with Gross as the discount amount deducted
                    ' later. Mode 2 taxes MRP × quantity. Mode 3 backs the row's percent out of
                    ' MRP, e.g. MRP 105 at 5% on quantity 1 gives a base of 100.
                    If TaxOnRateMode = 1 Then
                        If TaxOnFree = False Then
                            MyGross = Prate * quantity
                            GrossTaxable = Prate * quantity
                        Else
                            MyGross = (Prate) * quantity
                            GrossTaxable = (Prate) * quantity
                        End If
                        If PartyValueOnAmount > 0 Then
                            Gross = PartyValueOnAmount
                        Else
                            Gross = GrossTaxable * Dis / 100
                        End If
                        If OnAmountGross > 0 Then Gross = Gross + OnAmountGross
                    ElseIf TaxOnRateMode = 2 Then
                        If TaxOnFree = False Then
                            MyGross = (mrp) * quantity
                        Else
                            MyGross = (mrp) * quantity
                        End If
                        Gross = 0
                    ElseIf TaxOnRateMode = 3 Then
                        If TaxOnFree = False Then
                            MyGross = (100 / (100 + Val(rsTax.Fields("percent").Value))) * mrp * quantity
                        Else
                            MyGross = (100 / (100 + Val(rsTax.Fields("percent").Value))) * mrp * quantity
                        End If
                        Gross = 0
                    End If

                    If CalcOnMode = 2 Then
                        MyGross = MyGross 'Net Amount Atfer Discount
                    Else
                        ' Unless calculateon is 2, tax from earlier plan rows of this line is
                        ' added to the base. For example, a 5% row giving 9 on 180 makes the next
                        ' row's base 200 + 9 before its own discount.
                        MyGross = MyGross + OnAmountTax
                    End If

                    ' LessPerOnAmt trims the base by a percentage, e.g. 200 with 10 becomes 180.
                    If LessPer <> 0 Then MyGross = MyGross - (MyGross * LessPer / 100)

                    If TaxOnPlusParaVal <> 0 Then MyGross = MyGross + (TaxOnPlusParaVal * quantity)
                    If CessVal > 0 Then Gross = Gross - (Gross * CessVal / 100)

                    AfterDis = MyGross
                    AfterDisOnTax = AfterDis

                    ' Rows with a negative percent are skipped entirely and contribute nothing.
                    If Val(rsTax.Fields("percent").Value) >= 0 Then
                        ' For taxsur 2 the base is the tax itself (tax on tax). With calculateon 2
                        ' the first captured tax total is used; otherwise the running TaxOnTax is
                        ' used.
                        If rsTax.Fields("taxsur").Value = 2 Then
                            If CalcOnMode = 2 Then
                                AfterDisOnTax = TaxOnGross
                            Else
                                AfterDisOnTax = TaxOnTax
                            End If
                        End If
                        ' With afterbefore 1 the discount amount Gross is removed first. Example:
                        ' rate 100, quantity 2, discount 10% and tax 5% give (200 − 20) × 5 / 100
                        ' = 9.
                        If rsTax.Fields("afterbefore").Value = 1 Then
                            TaxOnAmount = AfterDisOnTax - Gross
                        Else
                            TaxOnAmount = AfterDisOnTax
                        End If
                        If rsTax.Fields("afterbefore").Value = 1 Then
                            ' Rows with taxsur 3 reduce AfterDis and are tallied separately, but
                            ' never set taxamount, so they add nothing to the returned total.
                            If rsTax.Fields("taxsur").Value = 3 Then
                                TotalFreeTaxOnValue = (TaxOnTax - TotalFreeTaxOnValue) + ((AfterDisOnTax - Gross) * rsTax.Fields("percent").Value / 100)
                                TotalFreeTax = TotalFreeTax + ((AfterDisOnTax - Gross) * rsTax.Fields("percent").Value / 100)
                                AfterDis = AfterDis - ((AfterDisOnTax - Gross) * rsTax.Fields("percent").Value / 100)
                            Else
                                TaxOnTax = (TaxOnTax - TotalFreeTaxOnValue) + ((AfterDisOnTax - Gross) * rsTax.Fields("percent").Value / 100)
                                OnAmountTax = OnAmountTax + ((AfterDisOnTax - Gross) * rsTax.Fields("percent").Value / 100)
                                taxamount = ((AfterDisOnTax - Gross) * rsTax.Fields("percent").Value / 100)
                                AfterDis = AfterDis + ((AfterDisOnTax - Gross) * rsTax.Fields("percent").Value / 100)
                            End If
                        Else
                            If rsTax.Fields("taxsur").Value = 3 Then
                                TotalFreeTaxOnValue = (TaxOnTax - TotalFreeTaxOnValue) + ((AfterDisOnTax - Gross) * rsTax.Fields("percent").Value / 100)
                                TotalFreeTax = TotalFreeTax + ((AfterDisOnTax - Gross) * rsTax.Fields("percent").Value / 100)
                                AfterDis = AfterDis - ((AfterDisOnTax - Gross) * rsTax.Fields("percent").Value / 100)
                            Else
                                TaxOnTax = (TaxOnTax - TotalFreeTaxOnValue) + (AfterDisOnTax * rsTax.Fields("percent").Value / 100)
                                OnAmountTax = OnAmountTax + ((AfterDisOnTax * rsTax.Fields("percent").Value / 100))
                                taxamount = (AfterDisOnTax * rsTax.Fields("percent").Value / 100)
                                AfterDis = AfterDis + ((AfterDisOnTax * rsTax.Fields("percent").Value / 100))
                            End If
                        End If

                        ' TaxOnGross keeps the first nonzero cumulative tax of the line, which
                        ' calculateon 2 surcharge rows later use as their base.
                        If TaxOnGross = 0 Then TaxOnGross = OnAmountTax

                        ' For taxsur 1 and 3, the next row's tax base becomes the amount after
                        ' this row's tax. For taxsur 2 the base is left as it was.
                        If rsTax.Fields("taxsur").Value = 1 Then
                            AfterDisOnTax = AfterDis
                        ElseIf rsTax.Fields("taxsur").Value = 3 Then
                            AfterDisOnTax = AfterDis
                        End If

                        ' Each row's tax is rounded to two decimals before it is summed, so the
                        ' total is a sum of rounded amounts rather than a rounded sum.
                        TotalITCValue = TotalITCValue + Format(taxamount, "########0.00")

                        If rsTax.Fields("reimbursable").Value = True Then
                            ReimbursableAmount = ReimbursableAmount + taxamount
                        End If
                    End If
                    rsTax.MoveNext()
                    ' The row's tax is stored after MoveNext, so it holds the amount from the plan
                    ' row just processed.
                    LastTaxAmount = taxamount
                Loop
                rsTransferoutDetail.MoveNext()

            Loop
        End If

        ' Both recordsets are closed only if they opened. rsTax stays open across detail lines and
        ' is closed before each reopen inside the loop.
        If rsTax.State = 1 Then rsTax.Close()
        If rsTransferoutDetail.State = 1 Then rsTransferoutDetail.Close()

        ' When the invoice has no detail lines, the result is "0.00".
        TransferoutOnAmtTotalTax = Format(TotalITCValue, "###########0.00")

    End Function

End Module
