' Computes printable per-document totals by reading an invoice or credit number from the current
' row of a header recordset, querying the matching detail rows on GlobalConnection, and summing a
' per-row expression. Every function follows the same path: read the key from MyTempSale, open a
' static recordset, walk it to EOF while accumulating, then format the result as text. Most totals
' multiply a rate or MRP by one or more quantity columns. The case total instead looks up each
' product's noofcase and converts units to cases. Results come back either as plain "######0.00"
' text or right-aligned in a ten-character field, and an empty detail set yields zero.
Option Strict Off
Option Explicit On
Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports Microsoft.VisualBasic.Compatibility
Partial Module PmsModDos1
	''' <summary>
	''' Adds up case counts across the transfer-out lines of the current document and returns the
	''' total as trimmed text. Each product's noofcase turns quantity, free quantity and replacement
	''' quantity into cases.
	''' </summary>
	Function ToutPrintCasesTotal(ByRef MyTempSale As ADODB.Recordset) As Object
		' With errors resumed, a failed query or field read skips only that statement, so callers
		' get a partial or zero total rather than an exception.
		On Error Resume Next
		Dim X As Object
		Dim y As Object
		Dim LineCases As Object
		Dim CaseCount As Object
		Dim Remainder As Object
		Dim InvNo As Object
		Dim MyRecordSet5 As New ADODB.Recordset
		Dim MyRecordSet6 As New ADODB.Recordset
		Dim MyTotal As Object
		MyTotal = 0
		InvNo = MyTempSale.Fields("invno").Value
		' Doubling single quotes lets an invoice number containing an apostrophe sit inside the
		' quoted SQL literal, and LTrim drops leading spaces from the key.
		MyRecordSet5.Open("select transferoutdetail.* from transferoutdetail where invno ='" & LTrim(Replace(InvNo, "'", "''")) & "' order by recpos", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

		If MyRecordSet5.RecordCount > 0 Then
			MyRecordSet5.MoveFirst()
			LineCases = 0
			While MyRecordSet5.EOF = False
				X = MyRecordSet5.Fields("pno1").Value
				' MyRecordSet6 is reused for every line, so it is closed before the next Open,
				' which would otherwise run against an already open recordset.
				If MyRecordSet6.State = 1 Then
					MyRecordSet6.Close()
				End If
				' Str gives a leading space for non-negative numbers, and the trims remove it
				' before the product number goes into the numeric comparison.
				MyRecordSet6.Open("select noofcase from product where pno1 =" & LTrim(RTrim(Str(X))), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
				' Resetting y first means that if the lookup fails, y stays 0 instead of carrying
				' the previous product's pack size into this line.
				y = 0
				y = MyRecordSet6.Fields("noofcase").Value
				If y > 0 Then
					' A line counts as whole cases only when the unit total divides evenly by y.
					' For example, 24 units with noofcase 12 gives exactly 2, formatted "2".
					If (MyRecordSet5.Fields("quantity").Value + MyRecordSet5.Fields("freequantity").Value + MyRecordSet5.Fields("repqty").Value) / y = Int((MyRecordSet5.Fields("quantity").Value + MyRecordSet5.Fields("freequantity").Value + MyRecordSet5.Fields("repqty").Value) / y) Then
						LineCases = Format((MyRecordSet5.Fields("quantity").Value + MyRecordSet5.Fields("freequantity").Value + MyRecordSet5.Fields("repqty").Value) / y, "########0")
					Else
						' Partial cases are dropped: 30 units with noofcase 12 gives Int(2.5) = 2
						' cases, and the 30 Mod 12 = 6 loose units do not reach LineCases.
						CaseCount = Int((MyRecordSet5.Fields("quantity").Value + MyRecordSet5.Fields("freequantity").Value + MyRecordSet5.Fields("repqty").Value) / y)
						Remainder = (MyRecordSet5.Fields("quantity").Value + MyRecordSet5.Fields("freequantity").Value + MyRecordSet5.Fields("repqty").Value) Mod y
						LineCases = CaseCount
					End If
				Else
					' For y of zero or less, the unit total is multiplied by -y. So noofcase -5
					' with 3 units gives "15.00", while y of 0 (including a failed lookup)
					' contributes "0.00".
					LineCases = Format((MyRecordSet5.Fields("quantity").Value + MyRecordSet5.Fields("freequantity").Value + MyRecordSet5.Fields("repqty").Value) * (y * -1), "########0.00")
				End If
				' LineCases may hold formatted text, and with late binding the numeric string is
				' added as a number to the running total.
				MyTotal = MyTotal + LineCases
				MyRecordSet5.MoveNext()
			End While
		End If
		If MyRecordSet6.State = 1 Then
			MyRecordSet6.Close()
		End If
		If MyRecordSet5.State = 1 Then
			MyRecordSet5.Close()
		End If
		' Str formats with a period as decimal separator and a leading space for non-negative
		' values, which LTrim strips, so 7 returns "7".
		ToutPrintCasesTotal = LTrim(Str(MyTotal))
	End Function
	''' <summary>
	''' Totals MRP times replacement quantity over the sale lines of the current invoice and returns
	''' it as text with two decimals.
	''' </summary>
	Function SaleRplTotalMrp(ByRef MyTempSale As ADODB.Recordset) As Object
		On Error Resume Next
		Dim W As Object
		Dim Y As Object
		Dim InvNo As Object
		Dim Myrecordset3 As New ADODB.Recordset
		InvNo = MyTempSale.Fields("invno").Value
		Myrecordset3.Open("select saledetail.* from saledetail where invno ='" & LTrim(Replace(InvNo, "'", "''")) & "' order by recpos", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
		Dim MyTotal As Double
		MyTotal = 0
		If Myrecordset3.RecordCount > 0 Then
			Myrecordset3.MoveFirst()
			MyTotal = 0
			While Not Myrecordset3.EOF
				MyTotal = MyTotal + (Myrecordset3.Fields("mrp").Value * Myrecordset3.Fields("repqty").Value)
				Myrecordset3.MoveNext()
			End While
		End If
		' Format gives at least one integer digit and exactly two decimals, so 0 becomes "0.00"
		' and 1234.5 becomes "1234.50".
		Y = Format(MyTotal, "######0.00")
		W = Y
		SaleRplTotalMrp = W
	End Function
	''' <summary>
	''' Totals MRP times charged quantity over the packing-slip lines of the invoice. Free quantity
	''' is left out here and covered by the two functions that follow.
	''' </summary>
	Function PackingSlipMrpTotal(ByRef MyTempSale As ADODB.Recordset) As Object
		On Error Resume Next
		Dim X As Object
		Dim Y As Object
		Dim InvNo As Object
		Dim MyRecordSet14 As New ADODB.Recordset
		InvNo = MyTempSale.Fields("invno").Value
		' No ORDER BY is needed because only a sum is taken from the rows.
		MyRecordSet14.Open("select packdetail.* from packdetail where invno ='" & LTrim(Replace(InvNo, "'", "''")) & "' ", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
		Dim MyTotal As Double
		MyTotal = 0
		If MyRecordSet14.RecordCount > 0 Then
			MyRecordSet14.MoveFirst()
			MyTotal = 0
			While Not MyRecordSet14.EOF
				MyTotal = MyTotal + (MyRecordSet14.Fields("mrp").Value * MyRecordSet14.Fields("quantity").Value)
				MyRecordSet14.MoveNext()
			End While
		End If
		Y = Format(MyTotal, "######0.00")
		X = Y
		PackingSlipMrpTotal = X

	End Function
	''' <summary>
	''' Follows the same walk as PackingSlipMrpTotal but values only the free quantity at MRP. Per
	''' line, the two together make up what PackingSlipMrpTotalWithFree counts.
	''' </summary>
	Function PackingSlipMrpTotalFree(ByRef MyTempSale As ADODB.Recordset) As Object
		On Error Resume Next
		Dim X As Object
		Dim Y As Object
		Dim InvNo As Object
		Dim MyRecordSet14 As New ADODB.Recordset
		InvNo = MyTempSale.Fields("invno").Value
		MyRecordSet14.Open("select packdetail.* from packdetail where invno ='" & LTrim(Replace(InvNo, "'", "''")) & "' ", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
		Dim MyTotal As Double
		MyTotal = 0
		If MyRecordSet14.RecordCount > 0 Then
			MyRecordSet14.MoveFirst()
			MyTotal = 0
			While Not MyRecordSet14.EOF
				MyTotal = MyTotal + (MyRecordSet14.Fields("mrp").Value * MyRecordSet14.Fields("freequantity").Value)
				MyRecordSet14.MoveNext()
			End While
		End If
		Y = Format(MyTotal, "######0.00")
		X = Y
		PackingSlipMrpTotalFree = X
	End Function
	''' <summary>
	''' Values charged plus free quantity at MRP per packing-slip line. A line with mrp 10, quantity
	''' 3 and freequantity 1 adds 40.
	''' </summary>
	Function PackingSlipMrpTotalWithFree(ByRef MyTempSale As ADODB.Recordset) As Object
		On Error Resume Next
		Dim X, Y As Object
		Dim InvNo As Object
		Dim MyRecordSet14 As New ADODB.Recordset
		InvNo = MyTempSale.Fields("invno").Value
		MyRecordSet14.Open("select packdetail.* from packdetail where invno ='" & LTrim(Replace(InvNo, "'", "''")) & "' ", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
		Dim MyTotal As Double
		MyTotal = 0
		If MyRecordSet14.RecordCount > 0 Then
			MyRecordSet14.MoveFirst()
			MyTotal = 0
			While Not MyRecordSet14.EOF
				MyTotal = MyTotal + (MyRecordSet14.Fields("mrp").Value * (MyRecordSet14.Fields("quantity").Value + MyRecordSet14.Fields("freequantity").Value))
				MyRecordSet14.MoveNext()
			End While
		End If
		Y = Format(MyTotal, "######0.00")
		X = Y
		PackingSlipMrpTotalWithFree = X
	End Function
	''' <summary>
	''' Values the free quantity of each transfer-out line at its rate and returns the sum
	''' right-aligned in a ten-character string for column printing.
	''' </summary>
	Function ToutPrintSaleTotalFree(ByRef MyTempSale As ADODB.Recordset) As Object
		On Error Resume Next
		Dim InvNo As Object
		Dim MyRecordSet5 As New ADODB.Recordset
		Dim MyTotal As Compatibility.VB6.FixedLengthString
		MyTotal = New Compatibility.VB6.FixedLengthString(10)
		InvNo = MyTempSale.Fields("invno").Value
		MyRecordSet5.Open("select transferoutdetail.* from transferoutdetail where invno ='" & LTrim(Replace(InvNo, "'", "''")) & "' order by recpos", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
		Dim B As Double
		B = 0
		If MyRecordSet5.RecordCount > 0 Then
			MyRecordSet5.MoveFirst()
			B = 0
			While MyRecordSet5.EOF = False
				B = B + (MyRecordSet5.Fields("rate").Value * MyRecordSet5.Fields("freequantity").Value)
				MyRecordSet5.MoveNext()
			End While
		End If
		' RSet pads on the left to the fixed length, so 1234.5 formats to "1234.50" and is
		' returned as three spaces followed by "1234.50".
		MyTotal.Value = VB.RSet(Format(B, "######0.00"), Len(MyTotal.Value))
		ToutPrintSaleTotalFree = MyTotal.Value
	End Function
	''' <summary>
	''' Sums, per sale line, the discount less discountrs and disfornet, the two columns that the
	''' next two functions total on their own.
	''' </summary>
	Function SalePrintDiscountTotal(ByRef MyTempSale As ADODB.Recordset) As Object
		On Error Resume Next
		Dim InvNo As Object
		Dim MyRecordSet5 As New ADODB.Recordset
		Dim MyTotal As Compatibility.VB6.FixedLengthString
		MyTotal = New Compatibility.VB6.FixedLengthString(10)
		InvNo = MyTempSale.Fields("invno").Value
		MyRecordSet5.Open("select saledetail.* from saledetail where invno ='" & LTrim(Replace(InvNo, "'", "''")) & "' order by recpos", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
		Dim B As Double
		B = 0
		If MyRecordSet5.RecordCount > 0 Then
			MyRecordSet5.MoveFirst()
			B = 0
			While MyRecordSet5.EOF = False
				' For example, discount 50, discountrs 10 and disfornet 5 add 35 to the total.
				B = B + (MyRecordSet5.Fields("discount").Value - MyRecordSet5.Fields("discountrs").Value - MyRecordSet5.Fields("disfornet").Value)
				MyRecordSet5.MoveNext()
			End While
		End If
		MyTotal.Value = VB.RSet(Format(B, "######0.00"), Len(MyTotal.Value))
		SalePrintDiscountTotal = MyTotal.Value
	End Function
	''' <summary>
	''' Sums only the disfornet column of the invoice's sale lines, the amount
	''' SalePrintDiscountTotal subtracts per line.
	''' </summary>
	Function SalePrintDisForNetTotal(ByRef MyTempSale As ADODB.Recordset) As Object
		On Error Resume Next
		Dim InvNo As Object
		Dim MyRecordSet5 As New ADODB.Recordset
		Dim MyTotal As Compatibility.VB6.FixedLengthString
		MyTotal = New Compatibility.VB6.FixedLengthString(10)
		Dim Total As Double
		Total = 0
		InvNo = MyTempSale.Fields("invno").Value
		MyRecordSet5.Open("select saledetail.* from saledetail where invno ='" & LTrim(Replace(InvNo, "'", "''")) & "' order by recpos", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
		If MyRecordSet5.RecordCount > 0 Then
			MyRecordSet5.MoveFirst()
			Total = 0
			While MyRecordSet5.EOF = False
				Total = Total + MyRecordSet5.Fields("disfornet").Value
				MyRecordSet5.MoveNext()
			End While
		End If
		MyTotal.Value = VB.RSet(Format(Total, "######0.00"), Len(MyTotal.Value))
		SalePrintDisForNetTotal = MyTotal.Value
	End Function
	''' <summary>
	''' Sums only the discountrs column of the invoice's sale lines, the other amount removed per
	''' line in SalePrintDiscountTotal.
	''' </summary>
	Function SalePrintDiscountRsTotal(ByRef MyTempSale As ADODB.Recordset) As Object
		On Error Resume Next
		Dim InvNo As Object
		Dim MyRecordSet5 As New ADODB.Recordset
		Dim MyTotal As Compatibility.VB6.FixedLengthString
		MyTotal = New Compatibility.VB6.FixedLengthString(10)
		Dim Total As Double
		Total = 0
		InvNo = MyTempSale.Fields("invno").Value
		MyRecordSet5.Open("select saledetail.* from saledetail where invno ='" & LTrim(Replace(InvNo, "'", "''")) & "' order by recpos", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
		If MyRecordSet5.RecordCount > 0 Then
			MyRecordSet5.MoveFirst()
			Total = 0
			While MyRecordSet5.EOF = False
				Total = Total + MyRecordSet5.Fields("discountrs").Value
				MyRecordSet5.MoveNext()
			End While
		End If
		MyTotal.Value = VB.RSet(Format(Total, "######0.00"), Len(MyTotal.Value))
		SalePrintDiscountRsTotal = MyTotal.Value
	End Function
	''' <summary>
	''' Values the charged quantity of each replace-in line at MRP for the credit note in the
	''' current header row.
	''' </summary>
	Function ReplaceInPrintMrpTotal(ByRef MyTempSale As ADODB.Recordset) As Object
		On Error Resume Next
		Dim MyRecordSet5 As New ADODB.Recordset
		Dim MyTotal As Compatibility.VB6.FixedLengthString
		MyTotal = New Compatibility.VB6.FixedLengthString(10)
		Dim Total As Double
		Total = 0
		Dim CreditNo As Object
		CreditNo = MyTempSale.Fields("creditno").Value
		' creditno is compared as a number, so it goes in unquoted after Str and LTrim remove the
		' leading sign space.
		MyRecordSet5.Open("select replaceindetail.* from replaceindetail where creditno =" & LTrim(Str(CreditNo)) & " order by autoinc", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
		If MyRecordSet5.RecordCount > 0 Then
			MyRecordSet5.MoveFirst()
			Total = 0
			While MyRecordSet5.EOF = False
				Total = Total + (MyRecordSet5.Fields("mrp").Value * MyRecordSet5.Fields("quantity").Value)
				MyRecordSet5.MoveNext()
			End While
		End If
		MyTotal.Value = VB.RSet(Format(Total, "######0.00"), Len(MyTotal.Value))
		ReplaceInPrintMrpTotal = MyTotal.Value
	End Function
	''' <summary>
	''' Values charged plus free quantity at MRP on the replace-in lines. The free column in this
	''' table is named quantityfree, not freequantity.
	''' </summary>
	Function ReplaceInPrintMrpTotalWithFree(ByRef MyTempSale As ADODB.Recordset) As Object
		On Error Resume Next
		Dim MyRecordSet5 As New ADODB.Recordset
		Dim MyTotal As Compatibility.VB6.FixedLengthString
		MyTotal = New Compatibility.VB6.FixedLengthString(10)
		Dim CreditNo As Object
		CreditNo = MyTempSale.Fields("creditno").Value
		MyRecordSet5.Open("select replaceindetail.* from replaceindetail where creditno =" & LTrim(Str(CreditNo)) & " order by autoinc", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
		Dim Total As Double
		Total = 0
		If MyRecordSet5.RecordCount > 0 Then
			MyRecordSet5.MoveFirst()
			Total = 0
			While MyRecordSet5.EOF = False
				Total = Total + (MyRecordSet5.Fields("mrp").Value * (MyRecordSet5.Fields("quantity").Value + MyRecordSet5.Fields("quantityfree").Value))
				MyRecordSet5.MoveNext()
			End While
		End If
		MyTotal.Value = VB.RSet(Format(Total, "######0.00"), Len(MyTotal.Value))
		ReplaceInPrintMrpTotalWithFree = MyTotal.Value
	End Function
	''' <summary>
	''' Values only the free quantity at MRP on the replace-in lines. Per line, this and
	''' ReplaceInPrintMrpTotal make up the with-free total.
	''' </summary>
	Function ReplaceInPrintMrpTotalFree(ByRef MyTempSale As ADODB.Recordset) As Object
		On Error Resume Next
		Dim MyRecordSet5 As New ADODB.Recordset
		Dim MyTotal As Compatibility.VB6.FixedLengthString
		MyTotal = New Compatibility.VB6.FixedLengthString(10)
		Dim Total As Double
		Total = 0
		Dim CreditNo As Object
		CreditNo = MyTempSale.Fields("creditno").Value
		MyRecordSet5.Open("select replaceindetail.* from replaceindetail where creditno =" & LTrim(Str(CreditNo)) & " order by autoinc", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
		' Total was already set to 0 above, so it is not reset again here before the loop.
		If MyRecordSet5.RecordCount > 0 Then
			MyRecordSet5.MoveFirst()
			While MyRecordSet5.EOF = False
				Total = Total + (MyRecordSet5.Fields("mrp").Value * MyRecordSet5.Fields("quantityfree").Value)
				MyRecordSet5.MoveNext()
			End While
		End If
		MyTotal.Value = VB.RSet(Format(Total, "######0.00"), Len(MyTotal.Value))
		ReplaceInPrintMrpTotalFree = MyTotal.Value
	End Function
	''' <summary>
	''' Values charged quantity at MRP on the replace-out lines, keyed by the header's invno, which
	''' is held in a variable named CreditNo.
	''' </summary>
	Function ReplaceOutPrintMrpTotal(ByRef MyTempSale As ADODB.Recordset) As Object
		On Error Resume Next
		Dim MyRecordSet5 As New ADODB.Recordset
		Dim MyTotal As Compatibility.VB6.FixedLengthString
		MyTotal = New Compatibility.VB6.FixedLengthString(10)
		Dim Total As Double
		Total = 0
		Dim CreditNo As Object
		CreditNo = MyTempSale.Fields("invno").Value
		' Unlike the sale and transfer-out queries, invno is compared here as a number and goes in
		' unquoted.
		MyRecordSet5.Open("select replaceoutdetail.* from replaceoutdetail where invno =" & LTrim(Str(CreditNo)) & " order by autoinc", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
		If MyRecordSet5.RecordCount > 0 Then
			MyRecordSet5.MoveFirst()
			While MyRecordSet5.EOF = False
				Total = Total + (MyRecordSet5.Fields("mrp").Value * MyRecordSet5.Fields("quantity").Value)
				MyRecordSet5.MoveNext()
			End While
		End If
		MyTotal.Value = VB.RSet(Format(Total, "######0.00"), Len(MyTotal.Value))
		ReplaceOutPrintMrpTotal = MyTotal.Value
	End Function
	''' <summary>
	''' Values charged plus free quantity at MRP on the replace-out lines, where the free column is
	''' freequantity.
	''' </summary>
	Function ReplaceOutPrintMrpTotalWithFree(ByRef MyTempSale As ADODB.Recordset) As Object
		On Error Resume Next
		Dim MyRecordSet5 As New ADODB.Recordset
		Dim MyTotal As Compatibility.VB6.FixedLengthString
		MyTotal = New Compatibility.VB6.FixedLengthString(10)
		Dim Total As Double
		Total = 0
		Dim CreditNo As Object
		CreditNo = MyTempSale.Fields("invno").Value
		MyRecordSet5.Open("select replaceoutdetail.* from replaceoutdetail where invno =" & LTrim(Str(CreditNo)) & " order by autoinc", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
		If MyRecordSet5.RecordCount > 0 Then
			MyRecordSet5.MoveFirst()
			While MyRecordSet5.EOF = False
				Total = Total + (MyRecordSet5.Fields("mrp").Value * (MyRecordSet5.Fields("quantity").Value + MyRecordSet5.Fields("freequantity").Value))
				MyRecordSet5.MoveNext()
			End While
		End If
		MyTotal.Value = VB.RSet(Format(Total, "######0.00"), Len(MyTotal.Value))
		ReplaceOutPrintMrpTotalWithFree = MyTotal.Value
	End Function
End Module
