' Computes, for one transfer-out invoice, a total of the amounts its tax plans are applied to,
' returned as text with two decimals. The invoice number comes from the current row of the passed
' sale recordset, and its detail lines are loaded. For each line, the tax plan named in the line's
' taxper field is read rule by rule. Each rule picks a base from rate, MRP or free quantity and
' adjusts it; when its percent is positive it adds that base to the running total. Its tax builds
' per-line accumulators that later rules reuse, and errors are suppressed, so a failing query just
' leaves the total where it was.
Option Strict Off
Option Explicit On

Imports ADODB

Partial Module PmsModDos1
    ''' <summary>
    ''' The passed recordset must be positioned on a row with an invno field, and only that field is
    ''' read; the result is a formatted string held in an Object, "0.00" when no detail row matches.
    ''' </summary>
    Function TransferoutFreeOnAmt(ByRef MyTempSale As ADODB.Recordset) As Object
        ' With errors resumed, a failed Open leaves its recordset closed, which is why State = 1
        ' is tested before any rows are read.
        On Error Resume Next
        Dim MyTransferoutTemp As ADODB.Recordset = New Recordset
        Dim MyTaxTemp As ADODB.Recordset = New Recordset
        Dim InvoiceNoText As New Microsoft.VisualBasic.Compatibility.VB6.FixedLengthString(12)
        Dim TempInvoiceNo As Object
        Dim Cqty As Object, LineTaxTotal, SecondTemptemp, FirstTaxTotal As Object, Discount As Object
        Dim Mrp, Rate, CessA, OtherTaxes, Decper As Object
        Dim Tax As Object, Amount As Object, tempTax As Object
        Dim TaxCalOn As Object, TaxOnA As Object, ReimbursableTaxAmount As Double
        Dim TaxOnfree As Object, LessFromMrp As Object, TaxSur As Object, AfterBefore As Object
        Dim TaxOn As Object, TaxCalFirst As Object, TaxCalAfter As Object, Grossamt As Object
        Dim TaxCalOnDefault As Object, TaxCalOnDefaulttemp As Object, TaxCalOnDefaultReversal As Object
        Dim TaxDiff As Object, NETTAX As Object, FreeQty As Object
        Dim TaxPlanName As String
        Dim LineTotal As Object, GrossTotal As Object, bcessv As Object, totfreeqty As Object
        TempInvoiceNo = MyTempSale.Fields("invno").Value
        ' The invoice number is left-trimmed and its single quotes doubled so it fits inside the
        ' SQL literal; the static cursor makes RecordCount usable below.
        MyTransferoutTemp.Open("select transferoutdetail.* from transferoutdetail where invno ='" & Replace(LTrim(TempInvoiceNo), "'", "''") & "'", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        GrossTotal = 0
        If MyTransferoutTemp.State = 1 AndAlso MyTransferoutTemp.RecordCount > 0 Then
            MyTransferoutTemp.MoveFirst()
            totfreeqty = 0
            GrossTotal = 0
            Do While Not MyTransferoutTemp.EOF
                Mrp = MyTransferoutTemp.Fields("mrp").Value
                Cqty = MyTransferoutTemp.Fields("quantity").Value
                FreeQty = MyTransferoutTemp.Fields("freequantity").Value
                Tax = MyTransferoutTemp.Fields("taxper").Value
                Decper = MyTransferoutTemp.Fields("discountper").Value
                Rate = MyTransferoutTemp.Fields("rate").Value
                ' Per-line accumulators are reset here so one line's taxes never feed the next
                ' line's rules, while GrossTotal keeps summing across all lines.
                Grossamt = 0
                TaxCalOnDefaulttemp = 0
                SecondTemptemp = tempTax
                Grossamt = SecondTemptemp
                TaxOnA = 0
                NETTAX = 0
                bcessv = 0
                CessA = 0
                FirstTaxTotal = 0
                LineTaxTotal = 0
                ' The taxper field is used as the name of a tax plan rather than a rate, and it is
                ' trimmed on both sides in the query.
                TaxPlanName = Tax
                ' The same Recordset object is reused for every detail line, so it must be closed
                ' before it is opened again.
                If MyTaxTemp.State = 1 Then
                    MyTaxTemp.Close()
                End If
                ' Rules run in orderby order because later rules build on the tax amounts that
                ' earlier ones accumulate in LineTaxTotal and TaxOnA.
                MyTaxTemp.Open("select taxplan.* from taxplan where (taxname ='" & Replace(LTrim(RTrim(TaxPlanName)), "'", "''") & "') order by orderby asc", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                TaxCalOnDefaultReversal = 0
                If MyTaxTemp.RecordCount > 0 Then
                    MyTaxTemp.MoveFirst()
                Else
                End If
                ' The State test ends the loop when the plan query failed; an unknown plan name
                ' returns no rows and that line adds nothing to the total.
                Do While MyTaxTemp.State = 1 AndAlso Not MyTaxTemp.EOF
                    TaxSur = MyTaxTemp.Fields("taxsur").Value
                    AfterBefore = MyTaxTemp.Fields("afterbefore").Value
                    TaxOn = MyTaxTemp.Fields("taxonrate").Value
                    TaxOnfree = MyTaxTemp.Fields("taxonfree").Value
                    TaxCalOn = MyTaxTemp.Fields("calculateon").Value
                    LessFromMrp = MyTaxTemp.Fields("LessPerOnAmt").Value
                    ' taxonrate picks the base: 1 is rate times sold or free quantity, 2 is MRP
                    ' times free quantity, and 3 is MRP with this rule's percent taken out, times
                    ' free quantity. With 2 or 3 the non-free case gives zero, and any other value
                    ' keeps the previous rule's base.
                    If TaxOn = 1 Then
                        If TaxOnfree = False Then
                            tempTax = Rate * Cqty
                            LineTotal = 0
                        Else
                            tempTax = Rate * FreeQty
                            LineTotal = 0
                        End If
                        ' LineTotal is zero at this point, so the else branch yields zero and a
                        ' deduction only comes from TaxCalFirst or TaxCalAfter when positive.
                        If TaxCalFirst > 0 Then
                            TaxCalOnDefault = TaxCalFirst
                        Else
                            TaxCalOnDefault = (LineTotal * Decper) / 100
                        End If
                        If TaxCalAfter > 0 Then
                            TaxCalOnDefault = TaxCalOnDefault + TaxCalAfter
                        End If
                    Else
                        If TaxOn = 2 Then
                            If TaxOnfree = False Then
                                tempTax = 0
                            Else
                                tempTax = Mrp * FreeQty
                            End If
                            TaxCalOnDefault = 0
                        Else
                            If TaxOn = 3 Then
                                If TaxOnfree = False Then
                                    tempTax = 0
                                Else
                                    ' Example: MRP 112, percent 12 and free quantity 2 give (100 /
                                    ' 112) * 112 * 2 = 200.
                                    tempTax = ((100 / (100 + Val(MyTaxTemp.Fields("percent").Value))) * Mrp) * FreeQty
                                End If
                                TaxCalOnDefault = 0
                            End If
                        End If
                    End If
                    ' calculateon 2 taxes the bare base; any other value adds the tax already
                    ' accumulated by earlier rules of this line, so this rule is charged on top of
                    ' them.
                    If TaxCalOn = 2 Then
                        tempTax = tempTax
                    Else
                        tempTax = tempTax + LineTaxTotal
                    End If
                    ' LessPerOnAmt trims the base by a percentage; for example, 200 with 10
                    ' becomes 180.
                    If LessFromMrp <> 0 Then
                        tempTax = tempTax - ((tempTax * LessFromMrp) / 100)
                    End If
                    If OtherTaxes <> 0 Then
                        tempTax = tempTax + (OtherTaxes * Cqty)
                    End If
                    If Discount > 0 Then
                        TaxCalOnDefault = TaxCalOnDefault - ((TaxCalOnDefault * Discount) / 100)
                    End If
                    SecondTemptemp = tempTax
                    Grossamt = SecondTemptemp
                    ' Val turns a blank or non-numeric percent into 0, so such rules add nothing
                    ' to GrossTotal or to any tax accumulator.
                    If Val(MyTaxTemp.Fields("percent").Value) > 0 Then
                        ' taxsur 2 is a tax on tax. Its base becomes the line's first accumulated
                        ' tax when calculateon is 2, otherwise TaxOnA.
                        If MyTaxTemp.Fields("taxsur").Value = 2 Then
                            If TaxCalOn = 2 Then
                                Grossamt = FirstTaxTotal
                            Else
                                Grossamt = TaxOnA
                            End If
                        End If
                        ' With afterbefore 1 the default deduction is taken from the base before
                        ' the percent applies, and this Amount is what GrossTotal receives.
                        If MyTaxTemp.Fields("afterbefore").Value = 1 Then
                            Amount = Grossamt - TaxCalOnDefault
                        Else
                            Amount = Grossamt
                        End If
                        If MyTaxTemp.Fields("afterbefore").Value = 1 Then
                            ' taxsur 3 is a deduction. It lowers the running amount and goes to
                            ' NETTAX and TaxDiff rather than LineTaxTotal.
                            If MyTaxTemp.Fields("taxsur").Value = 3 Then
                                NETTAX = TaxOnA - NETTAX + (((Grossamt - TaxCalOnDefault) * MyTaxTemp.Fields("percent").Value) / 100)
                                TaxDiff = TaxDiff + (((Grossamt - TaxCalOnDefault) * MyTaxTemp.Fields("percent").Value) / 100)
                                SecondTemptemp = SecondTemptemp - (((Grossamt - TaxCalOnDefault) * MyTaxTemp.Fields("percent").Value) / 100)
                            Else
                                TaxOnA = TaxOnA - NETTAX + ((Grossamt - TaxCalOnDefault) * MyTaxTemp.Fields("percent").Value) / 100
                                LineTaxTotal = LineTaxTotal + (((Grossamt - TaxCalOnDefault) * MyTaxTemp.Fields("percent").Value) / 100)
                                bcessv = ((Grossamt - TaxCalOnDefault) * MyTaxTemp.Fields("percent").Value) / 100
                                SecondTemptemp = SecondTemptemp + (((Grossamt - TaxCalOnDefault) * MyTaxTemp.Fields("percent").Value) / 100)
                            End If
                        Else
                            If MyTaxTemp.Fields("taxsur").Value = 3 Then
                                NETTAX = TaxOnA - NETTAX + (((Grossamt - TaxCalOnDefault) * MyTaxTemp.Fields("percent").Value) / 100)
                                TaxDiff = TaxDiff + (((Grossamt - TaxCalOnDefault) * MyTaxTemp.Fields("percent").Value) / 100)
                                SecondTemptemp = SecondTemptemp - (((Grossamt - TaxCalOnDefault) * MyTaxTemp.Fields("percent").Value) / 100)
                            Else
                                ' Example: Grossamt 50 at 12 percent adds 6 to TaxOnA and
                                ' LineTaxTotal and raises SecondTemptemp to 56, while bcessv holds
                                ' the 6.
                                TaxOnA = TaxOnA - NETTAX + ((Grossamt * MyTaxTemp.Fields("percent").Value) / 100)
                                LineTaxTotal = LineTaxTotal + ((Grossamt * MyTaxTemp.Fields("percent").Value) / 100)
                                bcessv = ((Grossamt * MyTaxTemp.Fields("percent").Value) / 100)
                                SecondTemptemp = SecondTemptemp + ((Grossamt * MyTaxTemp.Fields("percent").Value) / 100)
                            End If
                        End If
                        ' FirstTaxTotal keeps the first non-zero accumulated tax for this line and
                        ' is not changed by later rules.
                        If FirstTaxTotal = 0 Then
                            FirstTaxTotal = LineTaxTotal
                        End If
                        ' For taxsur 1 and 3 the base moves to the running amount after this
                        ' rule's tax, while taxsur 2 keeps its tax-on-tax base.
                        If MyTaxTemp.Fields("taxsur").Value = 1 Then
                            Grossamt = SecondTemptemp
                        Else
                            If MyTaxTemp.Fields("taxsur").Value = 3 Then
                                Grossamt = SecondTemptemp
                            End If
                        End If
                        ' Trace: a rule with rate 10, free quantity 5, taxonfree true, calculateon
                        ' 2, 12 percent and taxsur 1 adds 50. A following taxsur 2 rule with
                        ' calculateon 2 takes FirstTaxTotal 6 as its base and adds 6, giving 56.
                        GrossTotal = GrossTotal + Amount
                        ' bcessv is set only by non-deduction rules, so for a taxsur 3 rule it
                        ' still holds the previous rule's tax or zero.
                        If MyTaxTemp.Fields("reimbursable").Value = True Then
                            ReimbursableTaxAmount = ReimbursableTaxAmount + bcessv
                        End If
                    End If
                    ' The rule recordset advances before CessA is copied, and CessA takes this
                    ' rule's bcessv.
                    MyTaxTemp.MoveNext()
                    CessA = bcessv
                Loop
                MyTransferoutTemp.MoveNext()
            Loop
        End If
        ' The tax recordset stays open after the last detail line, so it is closed here along with
        ' the detail recordset.
        If MyTaxTemp.State = 1 Then
            MyTaxTemp.Close()
        End If
        If MyTransferoutTemp.State = 1 Then
            MyTransferoutTemp.Close()
        End If
        ' The pattern gives at least one integer digit and exactly two decimals without grouping,
        ' so 56 becomes "56.00" and an empty invoice gives "0.00".
        TransferoutFreeOnAmt = Format(GrossTotal, "###########0.00")
    End Function
End Module
