' Works out the total tax added on the free quantity of one transfer-out invoice, taking the
' invoice number from the current row of the passed recordset. Each detail line of that invoice is
' matched to the tax plan steps whose tax name equals the line's tax percentage, and those steps
' are applied in their stored order. Each step builds on the base and the tax that earlier steps
' of the same line produced. The added tax of every step, rounded to two decimals, is summed over
' all lines and returned as a formatted string.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Module PmsModDos1

    Public Function TransferoutOnAmtTotalTaxFree(ByRef MyTempSale As Recordset) As Object
        ' Any runtime error skips that statement and execution carries on, so a failed query or
        ' missing field does not reach the caller.
        On Error Resume Next

        Dim mydiscamt As Object
        Dim rs1 As New ADODB.Recordset
        Dim rs3 As New ADODB.Recordset
        Dim myroundoff As New Microsoft.VisualBasic.Compatibility.VB6.FixedLengthString(12)
        Dim myplantaxonfree As Object
        Dim myinvno As Object
        Dim myplantaxsur As Object
        Dim myplanafterbefore As Object
        Dim mymrp As Object
        Dim myorgmrp As Object
        Dim myqty As Object
        Dim myfreeqty As Object
        Dim mytaxper As Object
        Dim mydisc As Object
        Dim myrate As Object
        Dim myamt As Object
        Dim mytaxperamount As Object
        Dim myrateamt As Object
        Dim myaddamt As Object
        Dim mylessamt As Object
        Dim mynetamt As Object
        Dim myplantaxonrate As Object
        Dim mycalculateon As Object
        Dim myperc As Double
        Dim mynoitem As Object
        Dim strtaxName As String
        Dim myplanlessper As Object

        Dim ntaxamount, pnetamount As Object
        Dim mypnetamt As Object
        Dim mytaxamount As Object
        Dim amtTaxAmt As Object
        Dim AmtNetAmt As Object
        Dim amtAddAmt As Object
        Dim myfirstaddamt As Object
        Dim myprevaddamt As Object
        Dim myprevtaxamt As Object

        Dim spAmtTaxAmt As Object
        Dim taxamount As Object
        Dim spAmtAddAmt As Object
        myinvno = MyTempSale.Fields("invno").Value
        ' The invoice number is left-trimmed and single quotes are doubled before it goes into the
        ' query text.
        rs1.Open("select transferoutdetail.* from transferoutdetail where invno ='" & Replace(LTrim(myinvno), "'", "''") & "'", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        mynetamt = 0
        ' A static cursor makes RecordCount usable here; an invoice with no detail rows skips the
        ' loop and returns "0.00".
        If rs1.RecordCount > 0 Then
            rs1.MoveFirst()
            myprevtaxamt = 0
            mynetamt = 0
            Do Until rs1.EOF
                myorgmrp = 0
                ' A nonzero original MRP takes precedence over the current MRP for this line.
                myorgmrp = Val(rs1.Fields("orgmrp").Value)
                If myorgmrp <> 0 Then
                    mymrp = myorgmrp
                Else
                    mymrp = rs1.Fields("mrp").Value
                End If

                myqty = rs1.Fields("quantity").Value
                myfreeqty = rs1.Fields("freequantity").Value

                mytaxper = rs1.Fields("taxper").Value
                mydisc = rs1.Fields("discountper").Value

                myrate = rs1.Fields("rate").Value
                ' Per-line accumulators are reset here so one line's steps never feed the next
                ' line, while mynetamt, mydiscamt and myperc keep accumulating across all lines.
                pnetamount = 0
                myamt = 0
                taxamount = mytaxperamount
                pnetamount = taxamount
                amtTaxAmt = 0
                spAmtTaxAmt = 0
                spAmtAddAmt = 0
                myprevaddamt = 0
                myfirstaddamt = 0
                amtAddAmt = 0

                ' The plan key is the line's tax percentage as text, so a taxper of 5 looks up
                ' plan rows named "5".
                strtaxName = CStr(mytaxper)


                ' rs3 is reused for every detail line and must be closed before it is reopened.
                If rs3.State = ObjectStateEnum.adStateOpen Then
                    rs3.Close()
                End If

                rs3.Open("select taxplan.* from taxplan where (taxname ='" & Replace(LTrim(RTrim(strtaxName)), "'", "''") & "') order by orderby asc", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                mynoitem = 0
                If rs3.RecordCount > 0 Then
                    rs3.MoveFirst()
                Else
                End If

                Do Until rs3.EOF
                    spAmtAddAmt = 0
                    myplantaxsur = rs3.Fields("taxsur").Value
                    myplanafterbefore = rs3.Fields("afterbefore").Value
                    myplantaxonrate = rs3.Fields("taxonrate").Value
                    myplantaxonfree = rs3.Fields("taxonfree").Value
                    mycalculateon = rs3.Fields("calculateon").Value
                    myplanlessper = rs3.Fields("LessPerOnAmt").Value


                    ' Taxonrate selects the base: 1 uses rate times free quantity, 2 uses MRP
                    ' times free quantity, 3 uses MRP with this step's percent taken out. When
                    ' taxonfree is false the base is zero, so the step adds nothing.
                    If myplantaxonrate = 1 Then    'dis per
                        If myplantaxonfree = False Then
                            mytaxperamount = 0
                            myrateamt = 0
                        Else
                            mytaxperamount = myrate * myfreeqty
                            myrateamt = 0
                        End If

                        If mytaxamount > 0 Then
                            ntaxamount = mytaxamount
                        Else
                            ntaxamount = (myrateamt * mydisc) / 100
                        End If
                        If mypnetamt > 0 Then
                            ntaxamount = ntaxamount + mypnetamt
                        End If

                    Else
                        If myplantaxonrate = 2 Then
                            If myplantaxonfree = False Then
                                mytaxperamount = 0
                            Else
                                mytaxperamount = mymrp * myfreeqty
                            End If
                            ntaxamount = 0
                        Else
                            If myplantaxonrate = 3 Then
                                If myplantaxonfree = False Then
                                    mytaxperamount = 0
                                Else
                                    ' Example: percent 5, MRP 105, free quantity 2 gives 100/105 ×
                                    ' 105 × 2 = 200.
                                    mytaxperamount = (100 / (100 + Val(rs3.Fields("percent").Value))) * mymrp * myfreeqty
                                End If
                                ntaxamount = 0
                            End If
                        End If
                    End If

                    ' With calculateon 2 the step taxes only the base; otherwise tax already added
                    ' by earlier steps of this line is added to the base, so the steps compound.
                    If mycalculateon = 2 Then
                        mytaxperamount = mytaxperamount
                    Else
                        mytaxperamount = mytaxperamount + amtAddAmt
                    End If

                    If myplanlessper <> 0 Then
                        mytaxperamount = mytaxperamount - ((mytaxperamount * myplanlessper) / 100)
                    End If

                    If myaddamt <> 0 Then
                        mytaxperamount = mytaxperamount + (myaddamt * myqty)
                    End If

                    If mylessamt > 0 Then
                        ntaxamount = ntaxamount - ((ntaxamount * mylessamt) / 100)
                    End If

                    taxamount = mytaxperamount
                    pnetamount = taxamount
                    ' Steps with a negative percent are skipped entirely and add nothing to the
                    ' total.
                    If Val(rs3.Fields("percent").Value) < 0 Then

                    Else

                        ' For taxsur 2 the base is replaced by earlier tax: the first step's added
                        ' tax when calculateon is 2, otherwise the running tax amount.
                        If rs3.Fields("taxsur").Value = 2 Then
                            If mycalculateon = 2 Then
                                pnetamount = myfirstaddamt
                            Else
                                pnetamount = amtTaxAmt
                            End If
                        End If

                        ' Afterbefore 1 takes ntaxamount off the base before the percent is
                        ' applied; otherwise the full base is used.
                        If rs3.Fields("afterbefore").Value = 1 Then
                            AmtNetAmt = pnetamount - ntaxamount
                        Else
                            AmtNetAmt = pnetamount
                        End If


                        If rs3.Fields("afterbefore").Value = 1 Then
                            ' Taxsur 3 steps reduce the amount and go into mydiscamt. Because
                            ' spAmtAddAmt stays at the zero set at the start of the step, they add
                            ' nothing to the returned total.
                            If rs3.Fields("taxsur").Value = 3 Then
                                spAmtTaxAmt = amtTaxAmt - spAmtTaxAmt + (((pnetamount - ntaxamount) * rs3.Fields("percent").Value) / 100)
                                mydiscamt = mydiscamt + (((pnetamount - ntaxamount) * rs3.Fields("percent").Value) / 100)
                                taxamount = taxamount - (((pnetamount - ntaxamount) * rs3.Fields("percent").Value) / 100)
                            Else
                                amtTaxAmt = amtTaxAmt - spAmtTaxAmt + (((pnetamount - ntaxamount) * rs3.Fields("percent").Value) / 100)
                                amtAddAmt = amtAddAmt + (((pnetamount - ntaxamount) * rs3.Fields("percent").Value) / 100)
                                spAmtAddAmt = ((pnetamount - ntaxamount) * rs3.Fields("percent").Value) / 100
                                taxamount = taxamount + (((pnetamount - ntaxamount) * rs3.Fields("percent").Value) / 100)
                            End If
                        Else
                            If rs3.Fields("taxsur").Value = 3 Then
                                spAmtTaxAmt = amtTaxAmt - spAmtTaxAmt + (((pnetamount - ntaxamount) * rs3.Fields("percent").Value) / 100)
                                mydiscamt = mydiscamt + (((pnetamount - ntaxamount) * rs3.Fields("percent").Value) / 100)
                                taxamount = taxamount - (((pnetamount - ntaxamount) * rs3.Fields("percent").Value) / 100)
                            Else
                                ' Example: base 200 at 5% gives spAmtAddAmt 10, amtAddAmt 10 and
                                ' taxamount 210.
                                amtTaxAmt = amtTaxAmt - spAmtTaxAmt + (((pnetamount) * rs3.Fields("percent").Value) / 100)
                                amtAddAmt = amtAddAmt + (((pnetamount) * rs3.Fields("percent").Value) / 100)
                                spAmtAddAmt = ((pnetamount) * rs3.Fields("percent").Value) / 100
                                taxamount = taxamount + (((pnetamount) * rs3.Fields("percent").Value) / 100)
                            End If
                        End If

                        ' This records the cumulative added tax once it first becomes nonzero on
                        ' this line, for later taxsur 2 steps with calculateon 2.
                        If myfirstaddamt = 0 Then
                            myfirstaddamt = amtAddAmt
                        End If
                        ' After taxsur 1 or 3 steps the base moves to the updated tax amount;
                        ' taxsur 2 leaves it unchanged.
                        If rs3.Fields("taxsur").Value = 1 Then
                            pnetamount = taxamount
                        Else
                            If rs3.Fields("taxsur").Value = 3 Then
                                pnetamount = taxamount
                            End If
                        End If

                        ' Each step is rounded to two decimals before it is summed, so 10.004
                        ' contributes 10.00. The total can therefore differ from rounding the
                        ' unrounded sum. With Option Strict Off the formatted text is converted
                        ' back to a number for the addition.
                        mynetamt = mynetamt + Format(spAmtAddAmt, "########0.00")
                        ' Reimbursable steps are also summed into myperc, which is not part of the
                        ' returned value.
                        If rs3.Fields("reimbursable").Value = True Then
                            myperc = myperc + spAmtAddAmt
                        End If


                    End If
                    rs3.MoveNext()
                    myprevaddamt = spAmtAddAmt

                Loop

                rs1.MoveNext()
            Loop
        End If

        ' Both recordsets are closed only if still open, which covers the empty-invoice path where
        ' rs3 was never opened.
        If rs3.State = ObjectStateEnum.adStateOpen Then
            rs3.Close()
        End If
        If rs1.State = ObjectStateEnum.adStateOpen Then
            rs1.Close()
        End If


        ' The result is text with at least one integer digit and two decimals, for example
        ' "10.00".
        TransferoutOnAmtTotalTaxFree = Format(mynetamt, "###########0.00")

    End Function

End Module
