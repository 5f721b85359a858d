' Invoice totals for goods given free are computed from the invoice's saledetail lines and the
' taxplan rows named by each line's taxper, both read over the shared GlobalConnection. Each
' function opens the invoice's detail lines in recpos order. For every line it reopens the tax
' plan, ordered by orderby, and reads per-line values and plan flags (taxonrate, taxonfree,
' afterbefore, taxsur, calculateon). SaleOnAmtTotalFree walks every plan row and sums the base
' amount each step is applied to. SaleDisTotalFree reads only the first plan row and sums the
' discount on free quantity. Both return a two-decimal formatted total, and errors are passed over
' by On Error Resume Next.
Option Strict Off
Option Explicit On
Imports ADODB
Imports Microsoft.VisualBasic.Compatibility.VB6
Partial Module PmsModDos1

	''' <summary>
	''' Returns the sum of AmtTaxOnRate over every plan row of every detail line, formatted to two
	''' decimals; if the invoice has no detail rows, TotCltr stays 0 and the result is "0.00".
	''' </summary>
	Public Function SaleOnAmtTotalFree(ByRef MyTempSale As Recordset) As Object
		On Error Resume Next
		Dim MySaleDetail, MyTaxPlanRows As New Recordset
		Dim InvNo As Object
		Dim MRP As Object
		Dim ORGMRP As Object
		Dim Quantity As Object
		Dim FreeQuantity As Object
		Dim TaxPer As Object
		Dim DisPer As Object
		Dim Rate As Object
		Dim NoTaxNet As Object
		Dim TaxNet As Object
		Dim NoTaxableAmt As Object
		Dim TaxableAmt As Object
		Dim TempDisPer As Object
		Dim LessPer As Object
		Dim FreePer As Object
		Dim DiscountAmt As Object
		Dim CalculateOn As Object
		Dim LessPerOnAmt As Object
		Dim TotalFreeRate As Object
		Dim Taxsur, AfterBefore, TaxOnRate, TaxOnFree As Object
		Dim AmtTaxOnRate, AmtTaxOnFree As Object
		Dim TaxSCt, NoTaxableSCt, TaxableSCt As Object
		Dim TotCltr As Object
		Dim TMPTotalAmt As Object
		Dim TempTax As Object
		Dim PCltr As Object
		Dim ITCltr As Object
		Dim SaleBonusAmt As Object
		Dim aDbl As Double
		Dim GrandTotal As Object
		Dim TaxName As String
		Dim InvoiceNo As New FixedLengthString(12)

		InvNo = MyTempSale.Fields("invno").Value
		' Quotes are doubled so an apostrophe in the invoice number stays inside the SQL literal;
		' the static cursor gives a usable RecordCount and allows MoveFirst.
		MySaleDetail.Open("select saledetail.* from saledetail where invno ='" & LTrim(Replace(InvNo, "'", "''")) & "' order by recpos", asModSaleInvoicePrint.GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
		TotCltr = 0
		If MySaleDetail.RecordCount > 0 Then
			MySaleDetail.MoveFirst()
			LessPer = 0
			TotCltr = 0
			Do While Not MySaleDetail.EOF
				ORGMRP = 0
				' Val turns a null or non-numeric orgmrp into 0, which makes the line fall back to
				' the mrp column.
				ORGMRP = Val(MySaleDetail.Fields("orgmrp").Value)
				If ORGMRP <> 0 Then
					MRP = ORGMRP
				Else
					MRP = MySaleDetail.Fields("mrp").Value
				End If
				Quantity = MySaleDetail.Fields("quantity").Value
				FreeQuantity = MySaleDetail.Fields("freequantity").Value
				TaxPer = MySaleDetail.Fields("taxper").Value
				DisPer = MySaleDetail.Fields("discountper").Value
				Rate = MySaleDetail.Fields("rate").Value
				TaxNet = 0
				GrandTotal = 0
				' NoTaxNet is not reset here, so the line starts from whatever value the previous
				' line's plan loop left.
				TempDisPer = NoTaxNet
				TaxNet = TempDisPer
				NoTaxableAmt = 0
				TaxableAmt = 0
				TempTax = 0
				TMPTotalAmt = 0
				TaxableSCt = 0
				' TotalFreeRate, NoTaxableAmt and TaxableSCt are running totals for this line
				' only; later plan steps read what earlier steps added.
				TotalFreeRate = 0

				TaxName = TaxPer
				' The plan is reopened for each line because lines can name different plans; an
				' open recordset must be closed before Open is called again.
				If MyTaxPlanRows.State = 1 Then MyTaxPlanRows.Close()
				MyTaxPlanRows.Open("select taxplan.* from taxplan where (taxname ='" & LTrim(RTrim(Replace(TaxName, "'", "''"))) & "') order by orderby asc", asModSaleInvoicePrint.GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
				TaxSCt = 0
				If MyTaxPlanRows.RecordCount > 0 Then
					MyTaxPlanRows.MoveFirst()
				Else
				End If
				Do While Not MyTaxPlanRows.EOF
					Taxsur = MyTaxPlanRows.Fields("taxsur").Value
					AfterBefore = MyTaxPlanRows.Fields("afterbefore").Value
					TaxOnRate = MyTaxPlanRows.Fields("taxonrate").Value
					TaxOnFree = MyTaxPlanRows.Fields("taxonfree").Value
					CalculateOn = MyTaxPlanRows.Fields("calculateon").Value
					LessPerOnAmt = MyTaxPlanRows.Fields("LessPerOnAmt").Value
					' taxonrate picks the base for free goods. A value of 1 uses rate × free
					' quantity. A value of 2 uses MRP × free quantity, and 3 uses MRP with the
					' plan percent taken out, × free quantity; for 2 and 3 the base is 0 unless
					' taxonfree is set. Example for 3: percent 5, MRP 105, free 2 gives
					' (100/105)×105×2 = 200.
					If TaxOnRate = 1 Then
						If TaxOnFree = False Then
							NoTaxNet = Rate * FreeQuantity
							AmtTaxOnFree = 0
						Else
							NoTaxNet = Rate * FreeQuantity
							AmtTaxOnFree = 0
						End If

						If SaleBonusAmt > 0 Then
							DiscountAmt = SaleBonusAmt
						Else
							DiscountAmt = (AmtTaxOnFree * DisPer) / 100
						End If
						If PCltr > 0 Then
							DiscountAmt = DiscountAmt + PCltr
						End If
					Else
						If TaxOnRate = 2 Then
							If TaxOnFree = False Then
								NoTaxNet = 0
							Else
								NoTaxNet = MRP * FreeQuantity
							End If

							DiscountAmt = 0
						Else
							If TaxOnRate = 3 Then
								If TaxOnFree = False Then
									NoTaxNet = 0
								Else
									NoTaxNet = ((100 / (100 + Val(MyTaxPlanRows.Fields("percent").Value))) * MRP) * FreeQuantity
								End If

								DiscountAmt = 0
							End If
						End If
					End If
					' Any calculateon other than 2 adds the tax already produced by earlier steps
					' of this line to the base, so the steps compound.
					If CalculateOn = 2 Then
						NoTaxNet = NoTaxNet
					Else
						NoTaxNet = NoTaxNet + TotalFreeRate
					End If
					' Reduces the base by a percentage: a base of 200 with LessPerOnAmt 10 becomes
					' 180.
					If LessPerOnAmt <> 0 Then
						NoTaxNet = NoTaxNet - ((NoTaxNet * LessPerOnAmt) / 100)
					End If
					If ITCltr <> 0 Then
						NoTaxNet = NoTaxNet + (ITCltr * Quantity)
					End If
					If FreePer > 0 Then
						DiscountAmt = DiscountAmt - ((DiscountAmt * FreePer) / 100)
					End If
					TempDisPer = NoTaxNet
					TaxNet = TempDisPer
					' A row with a negative percent is skipped entirely and adds nothing to
					' TotCltr.
					If (Val(MyTaxPlanRows.Fields("percent").Value) >= 0) Then
						' Rows with taxsur 2 tax an earlier tax instead of the goods value:
						' TaxableSCt when calculateon is 2, otherwise NoTaxableAmt.
						If MyTaxPlanRows.Fields("taxsur").Value = 2 Then
							If CalculateOn = 2 Then
								TaxNet = TaxableSCt
							Else
								TaxNet = NoTaxableAmt
							End If
						End If

						' afterbefore 1 takes DiscountAmt off the base before the percent is
						' applied; any other value taxes the full base.
						If MyTaxPlanRows.Fields("afterbefore").Value = 1 Then
							AmtTaxOnRate = TaxNet - DiscountAmt
						Else
							AmtTaxOnRate = TaxNet
						End If

						' taxsur 3 subtracts its amount from the running TempDisPer, and the other
						' kinds add to it. Example: TaxNet 200, no discount, percent 5 gives 10,
						' so TempDisPer becomes 210.
						If MyTaxPlanRows.Fields("afterbefore").Value = 1 Then
							If MyTaxPlanRows.Fields("taxsur").Value = 3 Then
								TaxableAmt = (NoTaxableAmt - TaxableAmt) + ((TaxNet - DiscountAmt) * MyTaxPlanRows.Fields("percent").Value) / 100
								NoTaxableSCt = NoTaxableSCt + ((TaxNet - DiscountAmt) * MyTaxPlanRows.Fields("percent").Value) / 100
								TempDisPer = TempDisPer - ((TaxNet - DiscountAmt) * MyTaxPlanRows.Fields("percent").Value) / 100
							Else
								NoTaxableAmt = (NoTaxableAmt - TaxableAmt) + ((TaxNet - DiscountAmt) * MyTaxPlanRows.Fields("percent").Value) / 100
								TotalFreeRate = TotalFreeRate + ((TaxNet - DiscountAmt) * MyTaxPlanRows.Fields("percent").Value) / 100
								TempTax = ((TaxNet - DiscountAmt) * MyTaxPlanRows.Fields("percent").Value) / 100
								TempDisPer = TempDisPer + ((TaxNet - DiscountAmt) * MyTaxPlanRows.Fields("percent").Value) / 100
							End If
						Else
							If MyTaxPlanRows.Fields("taxsur").Value = 3 Then
								TaxableAmt = (NoTaxableAmt - TaxableAmt) + ((TaxNet - DiscountAmt) * MyTaxPlanRows.Fields("percent").Value) / 100
								NoTaxableSCt = NoTaxableSCt + ((TaxNet - DiscountAmt) * MyTaxPlanRows.Fields("percent").Value) / 100
								TempDisPer = TempDisPer - ((TaxNet - DiscountAmt) * MyTaxPlanRows.Fields("percent").Value) / 100
							Else
								NoTaxableAmt = (NoTaxableAmt - TaxableAmt) + (TaxNet * MyTaxPlanRows.Fields("percent").Value) / 100
								TotalFreeRate = TotalFreeRate + (TaxNet * MyTaxPlanRows.Fields("percent").Value) / 100
								TempTax = (TaxNet * MyTaxPlanRows.Fields("percent").Value) / 100
								TempDisPer = TempDisPer + (TaxNet * MyTaxPlanRows.Fields("percent").Value) / 100
							End If
						End If
						' TaxableSCt holds the first nonzero TotalFreeRate of the line, so later
						' taxsur 2 rows with calculateon 2 tax that first amount.
						If TaxableSCt = 0 Then TaxableSCt = TotalFreeRate
						If MyTaxPlanRows.Fields("taxsur").Value = 1 Then
							TaxNet = TempDisPer
						Else
							If MyTaxPlanRows.Fields("taxsur").Value = 3 Then
								TaxNet = TempDisPer
							End If
						End If
						' The total collects the base each step was applied to, not the tax it
						' produced.
						TotCltr = TotCltr + AmtTaxOnRate
						' Reimbursable tax is tallied in aDbl, which does not reach the return
						' value.
						If MyTaxPlanRows.Fields("reimbursable").Value = True Then
							aDbl = aDbl + TempTax
						End If
					End If
					MyTaxPlanRows.MoveNext()
					TMPTotalAmt = TempTax
				Loop
				MySaleDetail.MoveNext()
			Loop
		End If
		' Closes whichever recordsets are still open; State 1 means open.
		If MyTaxPlanRows.State = 1 Then MyTaxPlanRows.Close()
		If MySaleDetail.State = 1 Then MySaleDetail.Close()
		' The pattern always gives at least one integer digit and two decimals, e.g. 1234.5
		' becomes "1234.50".
		SaleOnAmtTotalFree = Format(TotCltr, "###########0.00")
	End Function


	''' <summary>
	''' Returns the summed discount on free quantity for the invoice, formatted to two decimals,
	''' with only each line's first plan row deciding whether that line counts.
	''' </summary>
	Public Function SaleDisTotalFree(ByRef MyTempSale As Recordset) As Object
		On Error Resume Next
		Dim MySaleDetail, MyTaxPlanRows As New Recordset
		Dim InvNo As Object
		Dim MRP As Object
		Dim ORGMRP As Object
		Dim Quantity As Object
		Dim FreeQuantity As Object
		Dim TaxPer As Object
		Dim DisPer As Object
		Dim Rate As Object
		Dim TaxNet As Object
		Dim CalculateOn As Object
		Dim LessPerOnAmt As Object
		Dim TotalFreeRate As Object
		Dim Taxsur, AfterBefore, TaxOnRate, TaxOnFree As Object
		Dim AmtTaxOnFree As Object
		Dim TempTax As Object
		Dim aDbl As Double
		Dim TaxName As String
		Dim InvoiceNo As New FixedLengthString(12)

		InvNo = MyTempSale.Fields("invno").Value
		MySaleDetail.Open("select saledetail.* from saledetail where invno ='" & LTrim(Replace(InvNo, "'", "''")) & "' order by recpos", asModSaleInvoicePrint.GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
		SaleDisTotalFree = 0
		If MySaleDetail.RecordCount > 0 Then
			MySaleDetail.MoveFirst()
			TotalFreeRate = 0
			SaleDisTotalFree = 0
			Do While Not MySaleDetail.EOF
				ORGMRP = 0
				ORGMRP = MySaleDetail.Fields("orgmrp").Value
				' The null check lets a null orgmrp fall back to mrp without failing the
				' comparison.
				If Not IsDBNull(ORGMRP) AndAlso ORGMRP <> 0 Then
					MRP = ORGMRP
				Else
					MRP = MySaleDetail.Fields("mrp").Value
				End If
				Quantity = MySaleDetail.Fields("quantity").Value
				FreeQuantity = MySaleDetail.Fields("freequantity").Value
				TaxPer = MySaleDetail.Fields("taxper").Value
				DisPer = MySaleDetail.Fields("discountper").Value
				Rate = MySaleDetail.Fields("rate").Value
				aDbl = 0
				TempTax = TaxNet

				TaxName = TaxPer
				' The plan is reopened per line, as in SaleOnAmtTotalFree, closing first because
				' Open fails on an open recordset.
				If MyTaxPlanRows.State = 1 Then MyTaxPlanRows.Close()
				MyTaxPlanRows.Open("select taxplan.* from taxplan where (taxname ='" & LTrim(RTrim(Replace(TaxName, "'", "''"))) & "') order by orderby asc", asModSaleInvoicePrint.GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
				AmtTaxOnFree = 0
				If MyTaxPlanRows.RecordCount > 0 Then
					MyTaxPlanRows.MoveFirst()
				Else
				End If

				' Only the current row is read, which is the plan's lowest orderby row after
				' MoveFirst; the rest of the plan is ignored.
				Taxsur = MyTaxPlanRows.Fields("taxsur").Value
				AfterBefore = MyTaxPlanRows.Fields("afterbefore").Value
				TaxOnRate = MyTaxPlanRows.Fields("taxonrate").Value
				TaxOnFree = MyTaxPlanRows.Fields("taxonfree").Value
				CalculateOn = MyTaxPlanRows.Fields("calculateon").Value
				LessPerOnAmt = MyTaxPlanRows.Fields("LessPerOnAmt").Value
				' A line contributes only when taxonrate is 1, taxonfree is true and afterbefore
				' is 1.
				If TaxOnRate = 1 Then
					If TaxOnFree = False Then
					Else
						If MyTaxPlanRows.Fields("afterbefore").Value = 1 Then
							FreeQuantity = MySaleDetail.Fields("freequantity").Value
							DisPer = MySaleDetail.Fields("discountper").Value
							Rate = MySaleDetail.Fields("rate").Value
							' Discount on free goods is rate × free quantity × discount percent /
							' 100; for example rate 50, free 4, discount 10 gives (200/100)×10 =
							' 20.
							aDbl = ((MySaleDetail.Fields("rate").Value * MySaleDetail.Fields("freequantity").Value) / 100) * MySaleDetail.Fields("discountper").Value
							SaleDisTotalFree = SaleDisTotalFree + aDbl
						End If
					End If
				End If
				MySaleDetail.MoveNext()
			Loop
		End If
		If MyTaxPlanRows.State = 1 Then MyTaxPlanRows.Close()
		If MySaleDetail.State = 1 Then MySaleDetail.Close()
		' Formats with the same two-decimal pattern as SaleOnAmtTotalFree; with no detail rows the
		' result is "0.00".
		SaleDisTotalFree = Format(SaleDisTotalFree, "###########0.00")
	End Function

End Module
