' Works out the total tax on one sale invoice by reading each of its detail lines and running that
' line's tax plan steps, in their stored order. For each step it picks a base amount (the rate,
' the MRP, or the MRP with the step's percent taken out), adjusts it for discounts and a
' less-percent, then applies the step's percent. Running totals from earlier steps feed later
' steps, giving tax on tax and surcharge steps. Each step's tax is rounded to two decimals and
' added up, and the sum is returned as a formatted string.
Imports ADODB
Imports Microsoft.VisualBasic.Compatibility.VB6

Partial Module PmsModDos1
	Public Function SaleOnAmtTotalTax(ByRef MyTempSale As Recordset) As Object

		' With On Error Resume Next, a failed query or conversion does not stop the function;
		' execution goes on with the next statement.
		On Error Resume Next

		Dim MyTempAmt As Object
		Dim OnAmt As Object
		Dim MyTempAmtQty As Object
		Dim onQty As Object
		Dim tmpOnDisc As Object
		Dim tmpOnAmt As Object
		Dim taxOnAmt As Object
		Dim taxperlessby As Object
		Dim TaxCalOn As Object
		Dim TaxAfterBefore As Object
		Dim TmpFreeQty As Object
		Dim MyTmpOnDisc As Object
		Dim LastStepTax As Object
		Dim TmpLineOrgMrp As Object
		Dim TmpMrp As Object
		Dim MyInv As Object
		Dim mytaxper As Object
		Dim Taxamt As Object
		Dim vTotalTaxAmt As Object
		Dim tmpNetAmt As Object
		Dim onDiscPer As Object
		Dim onRate As Object
		Dim onDisc As Object
		Dim DiscAmt As Object
		Dim discOnAmt As Object
		Dim LessPerOnAmt As Object
		Dim calculateon As Object
		Dim taxonfree As Object
		Dim taxonrate As Object
		Dim afterbefore As Object
		Dim taxsur As Object
		Dim YP As Object
		Dim TotTaxHd As Object
		Dim tmpAfterBefore As Object
		Dim Tottaxsur As Object
		Dim TotTaxHdreimbursable As Double
		Dim onRs As New Recordset
		Dim msRs As New Recordset
		Dim r As New FixedLengthString(1 * 12)
		' The invoice number from the given header record selects the detail lines; single quotes
		' are doubled so the value stays inside the SQL literal.
		MyInv = MyTempSale("invno").Value
		Call onRs.Open("select saledetail.* from saledetail where invno ='" & Replace(LTrim(MyInv), "'", "''") & "' order by recpos", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
		MyTempAmt = 0
		If onRs.RecordCount > 0 Then
			Call onRs.MoveFirst()
			vTotalTaxAmt = 0
			MyTempAmt = 0
			While onRs.EOF <> True
				TmpLineOrgMrp = 0
				TmpLineOrgMrp = onRs("orgmrp").Value
				' The line's original MRP is used when it is present and nonzero; otherwise mrp is
				' used, so an orgmrp of 0 falls back to mrp.
				If Not IsDBNull(TmpLineOrgMrp) AndAlso TmpLineOrgMrp <> 0 Then
					TmpMrp = TmpLineOrgMrp
				Else
					TmpMrp = onRs("mrp").Value
				End If
				MyTempAmtQty = onRs("quantity").Value
				TmpFreeQty = onRs("freequantity").Value
				mytaxper = onRs("taxper").Value
				MyTmpOnDisc = onRs("discountper").Value
				OnAmt = onRs("rate").Value
				TaxAfterBefore = 0
				onQty = 0
				TaxCalOn = tmpOnAmt
				TaxAfterBefore = TaxCalOn
				Tottaxsur = 0
				taxperlessby = 0
				Taxamt = 0
				LastStepTax = 0
				tmpAfterBefore = 0
				TotTaxHd = 0
				' The line's taxper value is used as a tax plan name; its steps are read in
				' orderby order so later steps can build on earlier running totals.
				Dim taxName As String = mytaxper
				' msRs is reused for every line, so it is closed before each reopen; ADO will not
				' open a recordset that is already open.
				If msRs.State = ObjectStateEnum.adStateOpen Then
					Call msRs.Close()
				End If
				Call msRs.Open("select taxplan.* from taxplan where (taxname ='" & Replace(LTrim(RTrim(taxName)), "'", "''") & "') order by orderby asc", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
				YP = 0
				If msRs.RecordCount > 0 Then
					Call msRs.MoveFirst()
				Else
				End If
				Do While Not msRs.EOF
					Taxamt = 0
					taxsur = msRs("taxsur").Value
					afterbefore = msRs("afterbefore").Value
					taxonrate = msRs("taxonrate").Value
					taxonfree = msRs("taxonfree").Value
					calculateon = msRs("calculateon").Value
					LessPerOnAmt = msRs("LessPerOnAmt").Value
					' taxonrate picks the base: 1 is rate times quantity with a discount; 2 is MRP
					' times quantity with no discount; 3 takes the percent back out of the MRP,
					' e.g. MRP 112, quantity 1, percent 12 gives 100/112*112 = 100.
					If taxonrate = 1 Then
						If taxonfree = False Then
							tmpOnAmt = OnAmt * MyTempAmtQty
							discOnAmt = OnAmt * MyTempAmtQty
						Else
							tmpOnAmt = OnAmt * MyTempAmtQty
							discOnAmt = OnAmt * MyTempAmtQty
						End If
						If tmpOnDisc > 0 Then
							DiscAmt = tmpOnDisc
						Else
							' A percent discount on the base, e.g. 200 at 5 percent gives 10.
							DiscAmt = (discOnAmt * MyTmpOnDisc) / 100
						End If
						If onDisc > 0 Then
							DiscAmt = DiscAmt + onDisc
						End If
					ElseIf taxonrate = 2 Then
						If taxonfree = False Then
							tmpOnAmt = TmpMrp * MyTempAmtQty
						Else
							tmpOnAmt = TmpMrp * MyTempAmtQty
						End If
						DiscAmt = 0
					ElseIf taxonrate = 3 Then
						If taxonfree = False Then
							tmpOnAmt = (100 / (100 + Val(msRs("percent").Value))) * TmpMrp * MyTempAmtQty
						Else
							tmpOnAmt = (100 / (100 + Val(msRs("percent").Value))) * TmpMrp * MyTempAmtQty
						End If
						DiscAmt = 0
					End If

					' Unless calculateon is 2, the tax from earlier steps of this line is added to
					' the base, so this step taxes that tax too.
					If calculateon = 2 Then
						tmpOnAmt = tmpOnAmt
					Else
						tmpOnAmt = tmpOnAmt + TotTaxHd
					End If

					' Cuts the base by a percentage, e.g. 100 with LessPerOnAmt 10 gives 90.
					If LessPerOnAmt <> 0 Then
						tmpOnAmt = tmpOnAmt - (tmpOnAmt * LessPerOnAmt / 100)
					End If

					If onRate <> 0 Then
						tmpOnAmt = tmpOnAmt + (onRate * MyTempAmtQty)
					End If
					If onDiscPer > 0 Then
						DiscAmt = DiscAmt - (DiscAmt * onDiscPer / 100)
					End If

					TaxCalOn = tmpOnAmt
					TaxAfterBefore = TaxCalOn
					' A step with a negative percent adds nothing.
					If Val(msRs("percent").Value) >= 0 Then
						' A taxsur 2 step uses earlier tax as its base instead of the goods
						' amount: the first recorded tax total when calculateon is 2, otherwise
						' the running Tottaxsur.
						If msRs("taxsur").Value = 2 Then
							If calculateon = 2 Then
								TaxAfterBefore = tmpAfterBefore
							Else
								TaxAfterBefore = Tottaxsur
							End If
						End If
						' afterbefore 1 applies the percent after taking off the discount, e.g.
						' base 200, discount 10, percent 5 gives 9.5.
						If msRs("afterbefore").Value = 1 Then
							tmpNetAmt = TaxAfterBefore - DiscAmt
						Else
							tmpNetAmt = TaxAfterBefore
						End If
						If msRs("afterbefore").Value = 1 Then
							' A taxsur 3 step adds to taxperlessby and taxOnAmt and lowers
							' TaxCalOn; Taxamt stays 0, so it adds nothing to the returned total.
							If msRs("taxsur").Value = 3 Then
								taxperlessby = Tottaxsur - taxperlessby + ((TaxAfterBefore - DiscAmt) * msRs("percent").Value / 100)
								taxOnAmt = taxOnAmt + ((TaxAfterBefore - DiscAmt) * msRs("percent").Value / 100)
								TaxCalOn = TaxCalOn - ((TaxAfterBefore - DiscAmt) * msRs("percent").Value / 100)
							Else
								Tottaxsur = Tottaxsur - taxperlessby + ((TaxAfterBefore - DiscAmt) * msRs("percent").Value / 100)
								TotTaxHd = TotTaxHd + ((TaxAfterBefore - DiscAmt) * msRs("percent").Value / 100)
								Taxamt = ((TaxAfterBefore - DiscAmt) * msRs("percent").Value / 100)
								TaxCalOn = TaxCalOn + ((TaxAfterBefore - DiscAmt) * msRs("percent").Value / 100)
							End If
						Else
							If msRs("taxsur").Value = 3 Then
								taxperlessby = Tottaxsur - taxperlessby + ((TaxAfterBefore - DiscAmt) * msRs("percent").Value / 100)
								taxOnAmt = taxOnAmt + ((TaxAfterBefore - DiscAmt) * msRs("percent").Value / 100)
								TaxCalOn = TaxCalOn - ((TaxAfterBefore - DiscAmt) * msRs("percent").Value / 100)
							Else
								Tottaxsur = Tottaxsur - taxperlessby + (TaxAfterBefore * msRs("percent").Value / 100)
								TotTaxHd = TotTaxHd + (TaxAfterBefore * msRs("percent").Value / 100)
								Taxamt = (TaxAfterBefore * msRs("percent").Value / 100)
								TaxCalOn = TaxCalOn + (TaxAfterBefore * msRs("percent").Value / 100)
							End If
						End If
						' Stores the line's running tax after the first step that produced any;
						' taxsur 2 steps with calculateon 2 use it.
						If tmpAfterBefore = 0 Then tmpAfterBefore = TotTaxHd
						If msRs("taxsur").Value = 1 Then
							TaxAfterBefore = TaxCalOn
						Else
							If msRs("taxsur").Value = 3 Then
								TaxAfterBefore = TaxCalOn
							End If
						End If
						' Each step's tax is rounded to two decimals before it is added, so the
						' total is a sum of rounded amounts, e.g. 9.504 adds 9.50.
						MyTempAmt = MyTempAmt + CStr(Format(Taxamt, "########0.00"))
						' Reimbursable steps are also summed on their own; that sum does not
						' change the returned value.
						If msRs("reimbursable").Value = True Then
							TotTaxHdreimbursable = TotTaxHdreimbursable + Taxamt
						End If
					End If
					Call msRs.MoveNext()
					LastStepTax = Taxamt
				Loop
				Call onRs.MoveNext()
			End While
		End If

		If msRs.State = ObjectStateEnum.adStateOpen Then
			Call msRs.Close()
		End If
		If onRs.State = ObjectStateEnum.adStateOpen Then
			Call onRs.Close()
		End If

		' Returned as text with two decimals, e.g. 27.5 becomes "27.50"; an invoice with no detail
		' lines gives "0.00".
		SaleOnAmtTotalTax = Format(MyTempAmt, "###########0.00")

	End Function
End Module
