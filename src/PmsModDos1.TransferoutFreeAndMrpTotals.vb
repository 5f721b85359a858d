Imports ADODB

Partial Module PmsModDos1
    Function TransferoutOnAmtTotalFree(ByRef MyTempSale As ADODB.Recordset)
        ' Any failing statement is skipped and execution continues with the next one. A failed
        ' query or field read therefore never stops the function, and it still returns a formatted
        ' total.
        On Error Resume Next
        Dim MyTempSale1 As New ADODB.Recordset
        Dim TaxPlanRs As New ADODB.Recordset
        Dim InvoiceNumber As New Microsoft.VisualBasic.Compatibility.VB6.FixedLengthString(12)
        Dim invnumber
        invnumber = MyTempSale.Fields("invno").Value

        ' CursorType 3 (adOpenStatic) lets RecordCount report the real row count, which the test
        ' below relies on. Replace doubles single quotes so the invoice number stays inside the
        ' SQL literal. Only leading spaces are trimmed.
        MyTempSale1.Open("select transferoutdetail.* from transferoutdetail where invno ='" & Replace(LTrim(invnumber), "'", "''") & "'", GlobalConnection, 3, -1)
        Dim DisAmt, ExtraTax, AddOnRate, PresetTax, TaxAmt, GrandTotal, TaxAmtWithreb
        With MyTempSale1
            Dim ReimbursableAmt As Double
            GrandTotal = 0
            If .RecordCount > 0 Then
                .MoveFirst()
                TaxAmtWithreb = 0
                GrandTotal = 0

                Do While Not .EOF
                    Dim realmrp, mrpp
                    mrpp = 0
                    ' Val turns a non-numeric orgmrp into 0, so the line falls back to mrp.
                    mrpp = Val(.Fields("orgmrp").Value)
                    If mrpp <> 0 Then
                        realmrp = mrpp
                    Else
                        realmrp = .Fields("mrp").Value
                    End If

                    Dim Qty, Free, Taxr, DisP, Rate
                    Qty = .Fields("quantity").Value
                    Free = .Fields("freequantity").Value
                    Taxr = .Fields("taxper").Value
                    DisP = .Fields("discountper").Value
                    Rate = .Fields("rate").Value


                    Dim TotalTax, TotalAMount, TotalTaxWithreb, TotalTaxfree, TotalTaxOnFree, TaxOnfreeAMt
                    Dim TAxSUR, afterbefore, Tax, TaxOnfree, Taxcalon, LessPer, TaxOnAmt
                    Dim ABMAmt, CalcAmount, TotalRebate, forcalculationpurpose, PrevTaxOnAmt, NetAmount

                    ' Variables declared inside a VB.NET loop keep their value between iterations,
                    ' so the per-line accumulators are reset here for each detail line.
                    CalcAmount = 0
                    TotalTaxOnFree = 0
                    ABMAmt = TotalAMount
                    CalcAmount = ABMAmt
                    TotalTaxWithreb = 0
                    TotalRebate = 0
                    forcalculationpurpose = 0
                    PrevTaxOnAmt = 0
                    TotalTaxfree = 0
                    TaxOnAmt = 0
                    Dim TaxPlanName As String
                    TaxPlanName = Taxr
                    ' TaxPlanRs is reused for every detail line. Opening an already open recordset
                    ' fails, and that error would be skipped, leaving the previous line's plan
                    ' rows in place.
                    If TaxPlanRs.State = ObjectStateEnum.adStateOpen Then TaxPlanRs.Close()
                    ' Plan steps are read in orderby order because each step adds onto TaxOnAmt
                    ' built up by the earlier steps (see the calculateon check below).
                    TaxPlanRs.Open("select taxplan.* from taxplan where (taxname ='" & Replace(LTrim(RTrim(TaxPlanName)), "'", "''") & "') order by orderby asc", GlobalConnection, 3, -1)
                    Dim loopno
                    loopno = 0
                    With TaxPlanRs
                        If .RecordCount > 0 Then
                            .MoveFirst()
                        Else

                        End If
                        ' With no plan rows EOF is already true, so this detail line adds nothing
                        ' to GrandTotal.
                        Do While Not .EOF
                            TAxSUR = .Fields("taxsur").Value
                            afterbefore = .Fields("afterbefore").Value
                            Tax = .Fields("taxonrate").Value
                            TaxOnfree = .Fields("taxonfree").Value
                            Taxcalon = .Fields("calculateon").Value
                            LessPer = .Fields("LessPerOnAmt").Value


                            'is tax on rate only
                            If Tax = 1 Then
                                'applies when tax on rate and on quantity and free qty not tax or net eligible
                                If TaxOnfree = False Then
                                    ' For taxonrate 1 the base is rate times quantity, or rate
                                    ' times free quantity when taxonfree is set.
                                    TotalAMount = Rate * Qty
                                    TaxOnfreeAMt = 0
                                Else
                                    'applies when tax on rate and on quantity and free qty  tax or net eligible
                                    TotalAMount = Rate * Free
                                    TaxOnfreeAMt = 0
                                    'on free amt
                                End If

                                If PresetTax > 0 Then
                                    TotalTax = PresetTax
                                Else
                                    TotalTax = (TaxOnfreeAMt * DisP) / 100
                                End If

                                If ExtraTax > 0 Then
                                    TotalTax = TotalTax + ExtraTax
                                End If
                                ' end of applied to all case above
                            Else
                                If Tax = 2 Then
                                    'APPPLIES WHEN TAX ON MRP AND NOT ON QUANTITY AND FREE QTY NOT TAXED OR NET ELIGIBLE 
                                    If TaxOnfree = False Then
                                        TotalAMount = 0
                                    Else
                                        'APPPLIES WHEN TAX ON MRP AND NOT ON QUANTITY AND FREE QTY  TAXED OR NET ELIGIBLE 
                                        TotalAMount = realmrp * Free
                                    End If
                                    TotalTax = 0
                                Else
                                    If Tax = 3 Then
                                        'applies when taxonmrp applied and notonqty and free qty notaxedor net eligible
                                        If TaxOnfree = False Then
                                            TotalAMount = 0
                                        Else
                                            'on free amt
                                            TotalAMount = (100 / (100 + Val(.Fields("percent").Value))) * realmrp * Free
                                        End If
                                        TotalTax = 0
                                    End If
                                End If
                            End If
                            'for dis cal on
                            If Taxcalon = 2 Then
                                ' calculateon 2 keeps the base without earlier steps' tax. Any
                                ' other value adds the TaxOnAmt accumulated so far.
                                TotalAMount = TotalAMount
                            Else
                                TotalAMount = TotalAMount + TaxOnAmt
                            End If
                            If LessPer <> 0 Then
                                ' LessPerOnAmt lowers the base by a percent. For example, 200 with
                                ' 10 becomes 180.
                                TotalAMount = TotalAMount - ((TotalAMount * LessPer) / 100)
                            End If
                            'if tax on amt on grand total pur ratefurther add
                            '=-rate or mrp for tax on mrp when bath added only on disc reb 
                            If AddOnRate <> 0 Then
                                TotalAMount = TotalAMount + (AddOnRate * Qty)
                            End If
                            'if tax on amt later thn discamt befor tax
                            If DisAmt > 0 Then
                                TotalTax = TotalTax - ((TotalTax * DisAmt) / 100)
                            End If
                            ' for case 1 of tax on rate only
                            ABMAmt = TotalAMount
                            CalcAmount = ABMAmt
                            'for case 2 of tax on mrp only
                            If Val(.Fields("percent").Value) >= 0 Then
                                'on amt surcharage 
                                'for not geting tax amt of surcharg case of tax on mrp
                                If .Fields("taxsur").Value = 2 Then
                                    If Taxcalon = 2 Then 'add after tax 
                                        CalcAmount = TotalTaxfree
                                    Else
                                        'befor tax 
                                        CalcAmount = TotalTaxWithreb
                                    End If
                                End If
                                ' With afterbefore 1, TotalTax is taken off the amount before it
                                ' is added to GrandTotal.
                                If .Fields("afterbefore").Value = 1 Then
                                    'on tax applied false or applied rate or applied mrp and beforetx case
                                    NetAmount = CalcAmount - TotalTax
                                Else
                                    'on tax applied false or applied rate,or mrp before tax case false
                                    NetAmount = CalcAmount
                                End If

                                ' now if disable cal on  tax applied on amount true 
                                'and tax on true and 
                                'and on tax apllied  not for mrp and rate case
                                'note only applied for mrp rate case
                                'and on tax applied  on tax amount
                                ' that tax on amount add
                                'for calculation purpose

                                'for calculation purpose need to add tax aplied on amount if exist and tax is exist ferther that
                                'result differ only  if disable cal on tax applied on amt true and tax on true case
                                If .Fields("afterbefore").Value = 1 Then
                                    If .Fields("taxsur").Value = 3 Then
                                        'for discount reb before tax
                                        'if disable calculation on tax applied on am is true then lessamt is equal to rebper on sursrate 
                                        'otherwise that is equal to rebamtper on item mrp or rate
                                        TotalRebate = (TotalTaxWithreb - TotalRebate) + (((CalcAmount - TotalTax) * .Fields("percent").Value) / 100)
                                        ' taxsur 3 acts as a rebate: the percent amount is
                                        ' collected in TaxAmt and taken off ABMAmt instead of
                                        ' added.
                                        TaxAmt = TaxAmt + (((CalcAmount - TotalTax) * .Fields("percent").Value) / 100)
                                        ABMAmt = ABMAmt - (((CalcAmount - TotalTax) * .Fields("percent").Value) / 100)
                                    Else
                                        TotalTaxWithreb = (TotalTaxWithreb - TotalRebate) + (((CalcAmount - TotalTax) * .Fields("percent").Value) / 100)
                                        ' Other taxsur values add the percent amount. For example,
                                        ' CalcAmount 180, TotalTax 0 and percent 12 add 21.6 to
                                        ' TaxOnAmt and ABMAmt.
                                        TaxOnAmt = TaxOnAmt + (((CalcAmount - TotalTax) * .Fields("percent").Value) / 100)
                                        'for calculation purpose reb
                                        forcalculationpurpose = ((CalcAmount - TotalTax) * .Fields("percent").Value) / 100
                                        ABMAmt = ABMAmt + (((CalcAmount - TotalTax) * .Fields("percent").Value) / 100)
                                    End If
                                Else
                                    'when tax applied after
                                    If .Fields("taxsur").Value = 3 Then
                                        TotalRebate = (TotalTaxWithreb - TotalRebate) + (((CalcAmount - TotalTax) * .Fields("percent").Value) / 100)
                                        TaxAmt = TaxAmt + (((CalcAmount - TotalTax) * .Fields("percent").Value) / 100)
                                        ABMAmt = ABMAmt - (((CalcAmount - TotalTax) * .Fields("percent").Value) / 100)
                                    Else
                                        TotalTaxWithreb = (TotalTaxWithreb - TotalRebate) + ((CalcAmount * .Fields("percent").Value) / 100)
                                        TaxOnAmt = TaxOnAmt + ((CalcAmount * .Fields("percent").Value) / 100)
                                        forcalculationpurpose = (CalcAmount * .Fields("percent").Value) / 100
                                        ABMAmt = ABMAmt + ((CalcAmount * .Fields("percent").Value) / 100)
                                    End If
                                End If
                                'end of taxapplied after in all case
                                ' for free tax 
                                If TotalTaxfree = 0 Then
                                    ' TotalTaxfree keeps the first nonzero TaxOnAmt of this line.
                                    ' Later steps do not overwrite it.
                                    TotalTaxfree = TaxOnAmt
                                End If
                                ' end of for free tax 
                                'value update on disabled cal on tax applied on 
                                'amt for disabled cal on tax applied on amt seperatly husband all cases
                                'conversion of all cases with the sign if tax on mrp apply on amt
                                If (.Fields("taxsur").Value = 1) Then
                                    ' For taxsur 1 and 3 the adjusted ABMAmt becomes the base
                                    ' carried to the next step.
                                    CalcAmount = ABMAmt
                                ElseIf .Fields("taxsur").Value = 3 Then
                                    CalcAmount = ABMAmt
                                End If

                                ' GrandTotal sums NetAmount of every qualifying plan step across
                                ' every detail line. It is the value this function returns.
                                GrandTotal = GrandTotal + NetAmount

                                If .Fields("reimbursable").Value = True Then
                                    ' Only the percent amount of the current step is counted for
                                    ' reimbursable steps.
                                    ReimbursableAmt = ReimbursableAmt + forcalculationpurpose
                                End If
                            End If
                            ' This advances TaxPlanRs, the inner With target.
                            .MoveNext()
                            PrevTaxOnAmt = forcalculationpurpose
                        Loop
                    End With
                    ' The inner With has ended, so this advances the detail recordset MyTempSale1.
                    .MoveNext()
                Loop
            End If
        End With
        ' The result is a string with at least one integer digit and two decimals, for example
        ' 1234.5 gives "1234.50".
        If TaxPlanRs.State = ObjectStateEnum.adStateOpen Then TaxPlanRs.Close()
        If MyTempSale1.State = ObjectStateEnum.adStateOpen Then MyTempSale1.Close()
        TransferoutOnAmtTotalFree = Format(GrandTotal, "###########0.00")
    End Function

    Function TransferOutMrpTotal(ByRef MyTempSale As ADODB.Recordset)
        On Error Resume Next
        Dim invnumberf
        Dim rs As New ADODB.Recordset
        invnumberf = MyTempSale.Fields("invno").Value
        ' This uses the same invoice lookup and quoting as the free-quantity tax total.
        rs.Open("select transferoutdetail.* from transferoutdetail where invno ='" & Replace(LTrim(invnumberf), "'", "''") & "' ", GlobalConnection, 3, -1)
        Dim tmpAmt As Double
        ' tmpAmt starts at 0, so an invoice without detail lines returns "0.00".
        tmpAmt = 0
        With rs
            If .RecordCount > 0 Then
                .MoveFirst()
                Do While Not .EOF
                    ' A line whose multiplication raises an error is skipped and adds nothing to
                    ' the total.
                    tmpAmt = tmpAmt + (.Fields("mrp").Value * .Fields("quantity").Value)
                    .MoveNext()
                Loop
            Else
            End If
        End With
        Dim returntmpAmt
        ' For example, 56.456 gives "56.46".
        If rs.State = ObjectStateEnum.adStateOpen Then rs.Close()
        returntmpAmt = Format(tmpAmt, "######0.00")
        TransferOutMrpTotal = returntmpAmt
        Exit Function
    End Function

    Function TransferOutMrpTotalFree(ByRef MyTempSale As ADODB.Recordset)
        On Error Resume Next
        Dim invnumberf
        Dim rs As New ADODB.Recordset
        invnumberf = MyTempSale.Fields("invno").Value
        rs.Open("select transferoutdetail.* from transferoutdetail where invno ='" & Replace(LTrim(invnumberf), "'", "''") & "' ", GlobalConnection, 3, -1)
        ' tmpAmt is a Double and starts at 0, so an empty invoice also gives "0.00" here.
        Dim tmpAmt As Double
        With rs
            If .RecordCount > 0 Then
                .MoveFirst()
                tmpAmt = 0
                Do While Not .EOF
                    ' Only free quantity is valued at MRP. For example, MRP 10 and free 3 add 30.
                    tmpAmt = tmpAmt + (.Fields("mrp").Value * .Fields("freequantity").Value)
                    .MoveNext()
                Loop
            Else
            End If
        End With
        Dim returntmpAmt
        If rs.State = ObjectStateEnum.adStateOpen Then rs.Close()
        returntmpAmt = Format(tmpAmt, "######0.00")
        TransferOutMrpTotalFree = returntmpAmt
        Exit Function
    End Function

    Function TransferOutMrpTotalWithFree(ByRef MyTempSale As ADODB.Recordset)
        On Error Resume Next
        Dim invnumberf
        Dim rs As New ADODB.Recordset
        invnumberf = MyTempSale.Fields("invno").Value
        rs.Open("select transferoutdetail.* from transferoutdetail where invno ='" & Replace(LTrim(invnumberf), "'", "''") & "' ", GlobalConnection, 3, -1)
        Dim tmpAmt As Double
        With rs
            If .RecordCount > 0 Then
                .MoveFirst()
                tmpAmt = 0
                Do While Not .EOF
                    ' Paid and free quantity are valued together. For example, MRP 10, quantity 5
                    ' and free 1 add 60.
                    tmpAmt = tmpAmt + (.Fields("mrp").Value * (.Fields("quantity").Value + .Fields("freequantity").Value))
                    .MoveNext()
                Loop
            Else
            End If
        End With
        Dim returntmpAmt
        If rs.State = ObjectStateEnum.adStateOpen Then rs.Close()
        returntmpAmt = Format(tmpAmt, "######0.00")
        TransferOutMrpTotalWithFree = returntmpAmt
        Exit Function
    End Function


End Module
