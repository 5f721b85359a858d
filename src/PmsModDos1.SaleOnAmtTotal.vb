' Totals the pre-tax net amounts of one sale invoice by walking its detail lines and, for each
' line, the tax plan rows named by that line's tax percentage. Each plan row picks a taxable base
' (rate, MRP, or MRP with the plan percent backed out) and adjusts it. It then computes the tax or
' deduction it adds to the line's running state, and adds its net-before-tax amount to
' MyExtraSales. Both queries go through OpenSaleTaxRecordset, which binds one string parameter on
' GlobalConnection. The sum is returned as a two-decimal string.
Imports VB = Microsoft.VisualBasic
Imports System
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports ADODB
Imports Microsoft.VisualBasic.Compatibility
Imports AlneLor.PmsModDos
Imports AlneLor.PmsModDos1

Partial Module PmsModDos1
    ''' <summary>
    ''' MyTempSale is only read for its invno field. Under On Error Resume Next a failing statement
    ''' is skipped rather than raised to the caller, so a missing field or a failed query leaves
    ''' whatever total was built so far.
    ''' </summary>
    Public Function SaleOnAmtTotal(ByRef MyTempSale As ADODB.Recordset)
        On Error Resume Next
        Dim RsTempSaleDetail As New ADODB.Recordset
        Dim RsTaxPlan As New ADODB.Recordset
        Dim TempTaxAmt As Object
        Dim TempTaxAmtByTax As Object
        Dim TempTaxAmtByTaxInSale As Object
        Dim TempTaxAmtByTaxInTotal As Object
        Dim LocalSaleTax As Double
        Dim InvNumber As Object
        Dim Itemid As New VB6.FixedLengthString(12)
        Dim MyTempItemMrp As Object
        Dim MyTempMrp As Object
        Dim MyTempQty As Object
        Dim MyTempFree As Object
        Dim MyTaxPer As Object
        Dim TempDisPer As Object
        Dim MyTempTotalA As Object
        Dim MyTempTotalAn As Object
        Dim MyTempTotalAnSaveOnAmt As Object
        Dim MyTempAmountNetBeforeTax As Object
        Dim MyTempAmountNetAfterTax As Object
        Dim MyTempAmountLessOnAmt As Object
        Dim MyTaxPerCentage As String
        Dim MyTaxType As Object
        Dim MyTaxBeforeAfterAmt As Object
        Dim MyTaxTotalAmtNow As Object
        Dim MyLessPerOnAmt As Object
        Dim ArrMyTaxPercentage
        Dim ArrMyTaxType
        Dim ArrMyTaxBeforeAfterAmt
        Dim ArrMyTaxTotalAmtNow
        Dim ArrMyLessPerOnAmt
        Dim MySchAmtOnAmt As Object
        Dim MySchAmtOnPer As Object
        Dim MySchAmtOnBeforeAfter As Object
        Dim TempTaxTotalAmt As Object
        Dim LocalExtraRate As Object
        Dim LocalSaveOnAmtReimbu As Double
        Dim MyTaxCalculateOn As Object
        Dim MyTaxOnAmt As Object
        Dim ArrSchAmtOnAmt
        Dim ArrSchAmtOnPer
        Dim ArrSchAmtOnbBeforeAfter
        Dim ArrCalculateOn
        Dim ArrTaxOnAmt
        Dim MyTaxCalDisOnAmtBefore As Object
        Dim MyTaxCalDisOnAmtAfter As Object
        Dim MyTaxOnFree As Object
        Dim MyTaxOnFreeCase2Done As Object
        Dim MyTaxOnFreeOneTimeAdd As Object
        Dim MyTempFullTotal As Object
        Dim TempSubTotal As Object
        Dim TempTaxOnFreeDis As Object
        Dim TempTaxOnFreeDisT2 As Object
        Dim TempTaxSubTotal As Object
        Dim MyExtraSales As Object
        Dim TempInv As Object
        Dim TempOrgMrp As Object
        Dim MyTempRate As Object
        Dim TempTotalA As Object
        Dim TempTotalAn As Object
        Dim TempAmountNetBeforeTax As Object
        Dim TempLessTaxOnFreeSame As Object
        Dim TempTaxOnAmt As Object
        Dim TempBTotalAmt As Object
        Dim TempTaxOnAmtBefore As Object
        Dim TempTaxOnAmtAfter As Object
        Dim TempCheckTaxPer As Object
        Dim MyTempDis As Object
        Dim TempSchOnAnyThing As Object
        Dim TempAddOnAmt As Object
        Dim TempDisOnDisPer As Object
        Dim TempLessTaxOnFreeSameBefore As Object
        Dim TempLessTaxOnAmtAfter As Object
        Dim TempLessTaxOnAmt As Object
        Dim TempTaxOnPlan As Object
        InvNumber = MyTempSale.Fields("invno").Value
        ' Detail rows come back in recpos order. The invoice number is left-trimmed before
        ' binding, so leading spaces in invno do not stop the match.
        OpenSaleTaxRecordset(RsTempSaleDetail, "select saledetail.* from saledetail where invno = ? order by recpos", LTrim(InvNumber))
        ' MyExtraSales starts at 0, so an invoice with no detail rows still gives a two-decimal zero.
        MyExtraSales = 0
        ' An invoice with no detail rows skips the loop, closes the recordsets and returns the
        ' zero total.
        If RsTempSaleDetail.RecordCount > 0 Then
            RsTempSaleDetail.MoveFirst()
            TempInv = 0
            MyExtraSales = 0
            While RsTempSaleDetail.EOF = False
                'SCRATCH PAD
                TempOrgMrp = 0
                ' A nonzero orgmrp takes precedence over mrp. Val turns non-numeric text into 0,
                ' which falls back to mrp.
                TempOrgMrp = Val(RsTempSaleDetail.Fields("orgmrp").Value)
                If TempOrgMrp <> 0 Then
                    MyTempMrp = TempOrgMrp
                Else
                    MyTempMrp = RsTempSaleDetail.Fields("mrp").Value
                End If
                MyTempQty = RsTempSaleDetail.Fields("quantity").Value
                MyTempFree = RsTempSaleDetail.Fields("freequantity").Value
                MyTaxPer = RsTempSaleDetail.Fields("taxper").Value
                TempDisPer = RsTempSaleDetail.Fields("discountper").Value
                MyTempRate = RsTempSaleDetail.Fields("rate").Value
                TempBTotalAmt = 0
                TempTaxTotalAmt = 0
                'SCRATCH PAD  ENDS
                'MUST SEE
                TempTotalAn = TempTotalA
                TempBTotalAmt = TempTotalAn
                ' Per-line accumulators are reset so tax from one detail line does not compound
                ' into the next. TempTaxOnAmtBefore at 0 lets the first tax of this line be
                ' captured again.
                TempTaxOnAmtAfter = 0
                TempLessTaxOnAmtAfter = 0
                TempTaxOnPlan = 0
                TempLessTaxOnFreeSameBefore = 0
                TempTaxOnAmtBefore = 0
                TempTaxOnAmt = 0
                'MUST SEE ENDS
                MyTaxPerCentage = CStr(MyTaxPer)
                ' State 1 is adStateOpen. The plan recordset is reused for every detail line, so
                ' it must be closed before it is reopened.
                If RsTaxPlan.State = 1 Then
                    RsTaxPlan.Close()
                End If
                ' Plan rows are those whose taxname equals the trimmed text of taxper, applied in
                ' orderby order. The order matters because later rows build on tax from earlier
                ' ones. A line with no matching plan row adds nothing to the total.
                OpenSaleTaxRecordset(RsTaxPlan, "select taxplan.* from taxplan where (taxname = ?) order by orderby asc", LTrim(RTrim(MyTaxPerCentage)))
                TempCheckTaxPer = 0
                If RsTaxPlan.RecordCount > 0 Then
                    RsTaxPlan.MoveFirst()
                Else
                End If
                While RsTaxPlan.EOF = False
                    MyTaxType = RsTaxPlan.Fields("taxsur").Value
                    MyTaxBeforeAfterAmt = RsTaxPlan.Fields("afterbefore").Value
                    MyTaxTotalAmtNow = RsTaxPlan.Fields("taxonrate").Value
                    MyTaxOnFree = RsTaxPlan.Fields("taxonfree").Value
                    MyTaxCalculateOn = RsTaxPlan.Fields("calculateon").Value
                    MyLessPerOnAmt = RsTaxPlan.Fields("LessPerOnAmt").Value
                    ' taxonrate 1 taxes rate times quantity, with either taxonfree value. Its
                    ' discount is MyTempDis when positive, otherwise discountper percent of that
                    ' base, plus TempSchOnAnyThing when positive. Example: rate 50, quantity 2,
                    ' discountper 10 gives base 100 and discount 10.
                    If MyTaxTotalAmtNow = 1 Then
                        If MyTaxOnFree = False Then
                            TempTotalA = MyTempRate * MyTempQty
                            TempLessTaxOnFreeSame = MyTempRate * MyTempQty
                        Else
                            TempTotalA = MyTempRate * MyTempQty
                            TempLessTaxOnFreeSame = MyTempRate * MyTempQty
                        End If
                        If MyTempDis > 0 Then
                            TempTaxOnFreeDis = MyTempDis
                        Else
                            TempTaxOnFreeDis = ((TempLessTaxOnFreeSame * TempDisPer) / 100)
                        End If
                        If TempSchOnAnyThing > 0 Then
                            TempTaxOnFreeDis = TempTaxOnFreeDis + TempSchOnAnyThing
                        End If
                    ElseIf MyTaxTotalAmtNow = 2 Then
                        ' taxonrate 2 taxes MRP times quantity and carries no discount.
                        If MyTaxOnFree = False Then
                            TempTotalA = MyTempMrp * MyTempQty
                        Else
                            TempTotalA = MyTempMrp * MyTempQty
                        End If
                        TempTaxOnFreeDis = 0
                    ElseIf MyTaxTotalAmtNow = 3 Then
                        ' taxonrate 3 backs the plan percent out of a tax-inclusive MRP. For
                        ' example, percent 12.5, MRP 112.5 and quantity 2 give 100 / 112.5 × 225 =
                        ' 200.
                        If MyTaxOnFree = False Then
                            TempTotalA = (100 / (100 + Val(RsTaxPlan.Fields("percent").Value))) * MyTempMrp * MyTempQty
                        Else
                            TempTotalA = (100 / (100 + Val(RsTaxPlan.Fields("percent").Value))) * MyTempMrp * MyTempQty
                        End If
                        TempTaxOnFreeDis = 0
                    End If

                    ' calculateon 2 keeps the plain base. Any other value adds the tax already
                    ' accumulated on this line by earlier plan rows, compounding them. Example: a
                    ' first row of 10 percent on 100 leaves TempTaxOnAmt at 10, so a later 5
                    ' percent row taxes 110 and adds 5.5.
                    If MyTaxCalculateOn = 2 Then
                        TempTotalA = TempTotalA
                    Else
                        TempTotalA = TempTotalA + TempTaxOnAmt
                    End If
                    ' LessPerOnAmt cuts the base by that percent before any per-unit add-on; for
                    ' example, 20 on 100 leaves 80.
                    If MyLessPerOnAmt <> 0 Then
                        TempTotalA = TempTotalA - ((TempTotalA * MyLessPerOnAmt) / 100)
                    End If
                    If TempAddOnAmt <> 0 Then
                        TempTotalA = TempTotalA + (TempAddOnAmt * MyTempQty)
                    End If
                    ' TempDisOnDisPer shrinks the discount itself by a percent, not the base.
                    If TempDisOnDisPer > 0 Then
                        TempTaxOnFreeDis = TempTaxOnFreeDis - ((TempTaxOnFreeDis * TempDisOnDisPer) / 100)
                    End If

                    'TO CALCULATE SCHEME IF ANY

                    TempTotalAn = TempTotalA
                    TempBTotalAmt = TempTotalAn
                    'only rate added of scheme
                    If Val(RsTaxPlan.Fields("percent").Value) >= 0 Then
                        ' taxsur 2 is charged on tax rather than on goods. The base becomes the
                        ' first tax captured on this line when calculateon is 2, otherwise the
                        ' running after-tax figure.
                        If RsTaxPlan.Fields("taxsur").Value = 2 Then
                            If MyTaxCalculateOn = 2 Then
                                TempBTotalAmt = TempTaxOnAmtBefore
                            Else
                                TempBTotalAmt = TempTaxOnAmtAfter
                            End If
                        End If
                        ' afterbefore 1 takes the discount off before tax. Otherwise the net
                        ' amount keeps the full base.
                        If RsTaxPlan.Fields("afterbefore").Value = 1 Then
                            TempAmountNetBeforeTax = TempBTotalAmt - TempTaxOnFreeDis
                        Else
                            TempAmountNetBeforeTax = TempBTotalAmt
                        End If
                        If RsTaxPlan.Fields("afterbefore").Value = 1 Then
                            ' taxsur 3 is a deduction. The same percent is recorded in the
                            ' less-tax totals and subtracted from TempTotalAn instead of added.
                            If RsTaxPlan.Fields("taxsur").Value = 3 Then
                                TempLessTaxOnAmtAfter = (TempTaxOnAmtAfter - TempLessTaxOnAmtAfter) + (((TempBTotalAmt - TempTaxOnFreeDis) * RsTaxPlan.Fields("percent").Value) / 100)
                                TempLessTaxOnAmt = TempLessTaxOnAmt + (((TempBTotalAmt - TempTaxOnFreeDis) * RsTaxPlan.Fields("percent").Value) / 100)
                                TempTotalAn = TempTotalAn - (((TempBTotalAmt - TempTaxOnFreeDis) * RsTaxPlan.Fields("percent").Value) / 100)
                            Else
                                ' For other taxsur values the amount is tax. It joins the line's
                                ' running tax, is kept alone as TempTaxOnPlan and raises
                                ' TempTotalAn. Example: base 100, discount 10, percent 5 gives
                                ' 4.5.
                                TempTaxOnAmtAfter = (TempTaxOnAmtAfter - TempLessTaxOnAmtAfter) + (((TempBTotalAmt - TempTaxOnFreeDis) * RsTaxPlan.Fields("percent").Value) / 100)
                                TempTaxOnAmt = TempTaxOnAmt + (((TempBTotalAmt - TempTaxOnFreeDis) * RsTaxPlan.Fields("percent").Value) / 100)
                                TempTaxOnPlan = (((TempBTotalAmt - TempTaxOnFreeDis) * RsTaxPlan.Fields("percent").Value) / 100)
                                TempTotalAn = TempTotalAn + (((TempBTotalAmt - TempTaxOnFreeDis) * RsTaxPlan.Fields("percent").Value) / 100)
                            End If
                        Else
                            ' Without afterbefore 1, a deduction still comes off the discounted
                            ' base, while a tax uses the full base.
                            If RsTaxPlan.Fields("taxsur").Value = 3 Then
                                TempLessTaxOnAmtAfter = (TempTaxOnAmtAfter - TempLessTaxOnAmtAfter) + (((TempBTotalAmt - TempTaxOnFreeDis) * RsTaxPlan.Fields("percent").Value) / 100)
                                TempLessTaxOnAmt = TempLessTaxOnAmt + (((TempBTotalAmt - TempTaxOnFreeDis) * RsTaxPlan.Fields("percent").Value) / 100)
                                TempTotalAn = TempTotalAn - (((TempBTotalAmt - TempTaxOnFreeDis) * RsTaxPlan.Fields("percent").Value) / 100)
                            Else
                                TempTaxOnAmtAfter = (TempTaxOnAmtAfter - TempLessTaxOnAmtAfter) + ((TempBTotalAmt * RsTaxPlan.Fields("percent").Value) / 100)
                                TempTaxOnAmt = TempTaxOnAmt + ((TempBTotalAmt * RsTaxPlan.Fields("percent").Value) / 100)
                                TempTaxOnPlan = ((TempBTotalAmt * RsTaxPlan.Fields("percent").Value) / 100)
                                TempTotalAn = TempTotalAn + ((TempBTotalAmt * RsTaxPlan.Fields("percent").Value) / 100)
                            End If
                        End If
                        ' Only the first nonzero tax on the line is kept here, for later taxsur 2
                        ' rows with calculateon 2.
                        If TempTaxOnAmtBefore = 0 Then
                            TempTaxOnAmtBefore = TempTaxOnAmt
                        End If
                        If RsTaxPlan.Fields("taxsur").Value = 1 Then
                            TempBTotalAmt = TempTotalAn
                        Else
                            If RsTaxPlan.Fields("taxsur").Value = 3 Then
                                TempBTotalAmt = TempTotalAn
                            End If
                        End If
                        ' The sum grows once per plan row applied, so a line matched by two plan
                        ' rows has its net amount counted twice. Example: base 100, discount 10
                        ' and afterbefore 1 add 90 for each such row.
                        MyExtraSales = MyExtraSales + TempAmountNetBeforeTax
                        If RsTaxPlan.Fields("reimbursable").Value = True Then
                            LocalSaleTax = LocalSaleTax + TempTaxOnPlan
                        End If
                    End If
                    RsTaxPlan.MoveNext()
                    TempLessTaxOnFreeSameBefore = TempTaxOnPlan
                End While
                RsTempSaleDetail.MoveNext()
            End While
        End If
        ' Each recordset is closed only if open, since the plan recordset is never opened for an
        ' invoice without detail lines.
        If RsTaxPlan.State = 1 Then
            RsTaxPlan.Close()
        End If
        If RsTempSaleDetail.State = 1 Then
            RsTempSaleDetail.Close()
        End If
        ' Format gives two decimals with no digit grouping, so 1234.5 becomes "1234.50". With no
        ' As clause, the function returns this string as Object.
        SaleOnAmtTotal = Format(MyExtraSales, "###########0.00")
    End Function

    ''' <summary>
    ''' Binds ParamValue to the single ? placeholder and opens the caller's recordset. Rs is passed
    ''' ByVal but is a reference, so the caller's object is the one opened. The static cursor makes
    ''' RecordCount usable and allows MoveFirst.
    ''' </summary>
    Private Sub OpenSaleTaxRecordset(ByVal Rs As ADODB.Recordset, ByVal SqlText As String, ByVal ParamValue As String)
        Dim Cmd As New ADODB.Command
        Cmd.ActiveConnection = GlobalConnection
        Cmd.CommandText = SqlText
        ' The size is at least 1 so that an empty value still gets a valid parameter length.
        Cmd.Parameters.Append(Cmd.CreateParameter("p1", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, Math.Max(1, Len(ParamValue)), ParamValue))
        Rs.Open(Cmd, , CursorTypeEnum.adOpenStatic)
    End Sub


End Module
