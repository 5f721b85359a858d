' Builds printable totals for one invoice whose number comes from the invno field of the passed
' record. Each total function opens that invoice's packdetail or saledetail rows through
' asModSaleInvoicePrint.GlobalConnection, walks them once and returns the sum as a formatted
' string. Trade-rate totals look up stock.traderate for each line by pno1 and batchno, and case
' totals look up product.noofcase for each line. The two footer functions instead write adjustment
' lines straight to file number 1, which the caller must already have open. Every function runs
' under On Error Resume Next, so a failed query or a missing field gives a partial or zero result
' rather than an exception.
#Disable Warning IDE1006 ' Naming Styles
Partial Module PmsModDos1
    ''' <summary>
    ''' Sums stock trade rate times (quantity + freequantity) over the invoice's packdetail lines.
    ''' The result is right-aligned in ten characters, so 1234.5 becomes three spaces followed by
    ''' 1234.50.
    ''' </summary>
    Public Function PackingSlipPrintTRateTotalWithFree(ByRef MyTempSale As ADODB.Recordset)
        On Error Resume Next
        Dim MyTable1 As New ADODB.Recordset
        Dim MyTrate As New ADODB.Recordset
        Dim TRateTot As New Compatibility.VB6.FixedLengthString(10)
        Dim StockTRate As Double
        Dim Invno As Object
        ' Leading spaces are stripped and single quotes are doubled below so the invoice number
        ' can sit inside the quoted SQL literal.
        Invno = MyTempSale.Fields("invno").Value
        MyTable1.Open("select packdetail.* from packdetail where invno ='" & Replace(LTrim(Invno), "'", "''") & "'", asModSaleInvoicePrint.GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If MyTable1.RecordCount > 0 Then
            MyTable1.MoveFirst()
            StockTRate = 0
            Do While MyTable1.EOF = False
                ' An ADO recordset cannot be opened again while it is open. With errors ignored,
                ' skipping this close would make the next Open fail silently and reuse the
                ' previous line's rate.
                If MyTrate.State = 1 Then MyTrate.Close()
                ' Str puts a leading space before positive numbers, which LTrim removes. A line
                ' with no matching stock row adds nothing, and when several rows match, the first
                ' row's trade rate is used.
                MyTrate.Open("select stock.traderate from stock where pno1=" & LTrim(Str(MyTable1.Fields("pno1").Value)) & " and batchno ='" + Replace(MyTable1.Fields("batchno").Value & "", "'", "''") + "'", asModSaleInvoicePrint.GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If MyTrate.RecordCount > 0 Then
                    StockTRate = StockTRate + (MyTrate.Fields("traderate").Value * (MyTable1.Fields("quantity").Value + MyTable1.Fields("freequantity").Value))
                End If
                MyTable1.MoveNext()
            Loop
        End If
        If MyTrate.State = 1 Then MyTrate.Close()
        If MyTable1.State = 1 Then MyTable1.Close()
        ' With no lines StockTRate stays 0, which gives six spaces followed by 0.00.
        TRateTot.Value = RSet(Format(StockTRate, "######0.00"), Len(TRateTot.Value))
        PackingSlipPrintTRateTotalWithFree = TRateTot.Value
    End Function
    ''' <summary>
    ''' Adds the value TaxCalOnAmtProduct returns for each packdetail line, passing rate, mrp,
    ''' quantity, freequantity, discountper and taxper in that order. The sum gets two decimals but,
    ''' unlike the trade-rate totals, is not padded to a fixed width.
    ''' </summary>
    Public Function PackingSlipPrintMrpTotal(ByRef MyTempSale As ADODB.Recordset)
        On Error Resume Next
        Dim MyTable1 As New ADODB.Recordset
        Dim TempVar As Object
        Dim Invno As Object
        Invno = MyTempSale.Fields("invno").Value
        MyTable1.Open("select packdetail.* from packdetail where invno ='" & Replace(LTrim(Invno), "'", "''") & "' ", asModSaleInvoicePrint.GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        Dim MrpTotal As Double
        If MyTable1.RecordCount > 0 Then
            MyTable1.MoveFirst()
            MrpTotal = 0
            Do While MyTable1.EOF = False
                MrpTotal = MrpTotal + TaxCalOnAmtProduct((MyTable1.Fields("rate").Value), (MyTable1.Fields("mrp").Value), (MyTable1.Fields("quantity").Value), (MyTable1.Fields("freequantity").Value), (MyTable1.Fields("discountper").Value), (MyTable1.Fields("taxper").Value))
                MyTable1.MoveNext()
            Loop
        End If
        ' MrpTotal is only reset inside the row branch, but as a Double it starts at 0, so an
        ' invoice with no lines returns 0.00.
        TempVar = Format(MrpTotal, "######0.00")
        PackingSlipPrintMrpTotal = TempVar
    End Function
    ''' <summary>
    ''' Runs the same per-line TaxCalOnAmtProduct summation over packdetail as
    ''' PackingSlipPrintMrpTotal, with the same arguments and formatting.
    ''' </summary>
    Public Function PackingSlipPrintMrpTotalWithFree(ByRef MyTempSale As ADODB.Recordset)
        On Error Resume Next
        Dim MyTable1 As New ADODB.Recordset
        Dim TempVar As Object
        Dim Invno As Object
        Invno = MyTempSale.Fields("invno").Value
        MyTable1.Open("select packdetail.* from packdetail where invno ='" & Replace(LTrim(Invno), "'", "''") & "' ", asModSaleInvoicePrint.GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        Dim MrpTotal As Double
        If MyTable1.RecordCount > 0 Then
            MyTable1.MoveFirst()
            MrpTotal = 0
            Do While MyTable1.EOF = False
                MrpTotal = MrpTotal + TaxCalOnAmtProduct((MyTable1.Fields("rate").Value), (MyTable1.Fields("mrp").Value), (MyTable1.Fields("quantity").Value), (MyTable1.Fields("freequantity").Value), (MyTable1.Fields("discountper").Value), (MyTable1.Fields("taxper").Value))
                MyTable1.MoveNext()
            Loop
        End If
        TempVar = Format(MrpTotal, "######0.00")
        PackingSlipPrintMrpTotalWithFree = TempVar
    End Function
    ''' <summary>
    ''' Totals mrp times freequantity only, so paid quantity contributes nothing: a line with mrp 20
    ''' and 3 free units adds 60.00.
    ''' </summary>
    Public Function PackingSlipPrintMrpTotalFree(ByRef MyTempSale As ADODB.Recordset)
        On Error Resume Next
        Dim MyTable1 As New ADODB.Recordset
        Dim TempVar As Object
        Dim Invno As Object
        Dim MrpTotal As Double
        MrpTotal = 0
        Invno = MyTempSale.Fields("invno").Value
        MyTable1.Open("select packdetail.* from packdetail where invno ='" & Replace(LTrim(Invno), "'", "''") & "'", asModSaleInvoicePrint.GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If MyTable1.RecordCount > 0 Then
            MyTable1.MoveFirst()
            MrpTotal = 0
            Do While MyTable1.EOF = False
                MrpTotal = MrpTotal + (MyTable1.Fields("mrp").Value * MyTable1.Fields("freequantity").Value)
                MyTable1.MoveNext()
            Loop
        End If
        TempVar = Format(MrpTotal, "######0.00")
        PackingSlipPrintMrpTotalFree = TempVar
    End Function
    ''' <summary>
    ''' Totals mrp times quantity over saledetail lines and leaves free quantity out; the recpos
    ''' ordering does not change the sum.
    ''' </summary>
    Public Function SaleMrpTotal(ByRef MyTempSale As ADODB.Recordset)
        On Error Resume Next
        Dim MyTable1 As New ADODB.Recordset
        Dim TempVar, Invno As Object
        Invno = MyTempSale.Fields("invno").Value
        MyTable1.Open("select saledetail.* from saledetail where invno ='" & Replace(LTrim(Invno), "'", "''") & "' order by recpos", asModSaleInvoicePrint.GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        Dim MrpTotal As Double
        If MyTable1.RecordCount > 0 Then
            MyTable1.MoveFirst()
            MrpTotal = 0
            Do While MyTable1.EOF = False
                MrpTotal = MrpTotal + (MyTable1.Fields("mrp").Value * MyTable1.Fields("quantity").Value)
                MyTable1.MoveNext()
            Loop
        End If
        TempVar = Format(MrpTotal, "######0.00")
        SaleMrpTotal = TempVar
    End Function
    ''' <summary>
    ''' When otheradj is nonzero, writes one line per SALE footerdetail row of this invoice to file
    ''' number 1. When otheradj is zero, nothing is queried or written.
    ''' </summary>
    Public Function SaleExtraAdj(ByRef MyTempSale As ADODB.Recordset) As Object
        On Error Resume Next
        Dim Mytable4 As New ADODB.Recordset
        Dim ExtraAdj As Object
        If MyTempSale.Fields("otheradj").Value <> 0 Then
            ' The left join keeps footer rows whose pcode has no matching party, so such rows are
            ' still printed.
            Mytable4.Open("select footerdetail.*,party.pname from footerdetail left join party on footerdetail.pcode=party.pcode where mno ='" + Replace(MyTempSale.Fields("invno").Value & "", "'", "''") + "' and type = 'SALE' ", asModSaleInvoicePrint.GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            If Mytable4.RecordCount > 0 Then
                Mytable4.MoveFirst()
                Do While (Mytable4.EOF = False)
                    Print(1, TAB(1), Chr(15))
                    ExtraAdj += 1
                    ' A positive dramount is printed as it is. Otherwise the credit amount is
                    ' shown negated, so cramount 50 prints as Amount :-50.00.
                    If Mytable4.Fields("dramount").Value > 0 Then
                        PrintLine(1, TAB(1), "[#]A/c:" & Mytable4.Fields("pname").Value & " Amount :" & Format(Mytable4.Fields("dramount").Value, "#######0.00"))
                    Else
                        PrintLine(1, TAB(1), "[#]A/c:" & Mytable4.Fields("pname").Value & " Amount :" & Format(Mytable4.Fields("cramount").Value * -1, "#######0.00"))
                    End If
                    Mytable4.MoveNext()
                Loop
            End If
        End If
        ' The return value is always a single space, however many lines were written, so callers
        ' get their output only through file number 1.
        Return " "
    End Function
    ''' <summary>
    ''' Works like SaleExtraAdj but selects the footerdetail rows of type TOUT for this invoice.
    ''' </summary>
    Public Function ToutExtraAdj(ByRef MyTempSale As ADODB.Recordset) As Object
        On Error Resume Next
        Dim Mytable4 As New ADODB.Recordset
        Dim ExtraAdj As Object
        If MyTempSale.Fields("otheradj").Value <> 0 Then
            Mytable4.Open("select footerdetail.*,party.pname from footerdetail left join party on footerdetail.pcode=party.pcode where mno ='" + Replace(MyTempSale.Fields("invno").Value & "", "'", "''") + "' and type = 'TOUT' ", asModSaleInvoicePrint.GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            If Mytable4.RecordCount > 0 Then
                Mytable4.MoveFirst()
                Do While (Mytable4.EOF = False)
                    Print(1, TAB(1), Chr(15))
                    ExtraAdj += 1
                    If Mytable4.Fields("dramount").Value > 0 Then
                        PrintLine(1, TAB(1), "[#]A/c:" & Mytable4.Fields("pname").Value & " Amount :" & Format(Mytable4.Fields("dramount").Value, "#######0.00"))
                    Else
                        PrintLine(1, TAB(1), "[#]A/c:" & Mytable4.Fields("pname").Value & " Amount :" & Format(Mytable4.Fields("cramount").Value * -1, "#######0.00"))
                    End If
                    Mytable4.MoveNext()
                Loop
            End If
        End If
        Return " "
    End Function
    ''' <summary>
    ''' Sums stock trade rate times quantity alone over saledetail lines, right-aligned to ten
    ''' characters. Free units are excluded, so 10 sold plus 2 free at rate 5 gives 50.00.
    ''' </summary>
    Public Function SalePrintTRateTotal(ByRef MyTempSale As ADODB.Recordset)
        On Error Resume Next
        Dim MyTable1 As New ADODB.Recordset
        Dim MyTrate As New ADODB.Recordset
        Dim TRateTot As New Compatibility.VB6.FixedLengthString(10)
        Dim StockTRate As Double
        Dim Invno As Object
        Invno = MyTempSale.Fields("invno").Value
        MyTable1.Open("select saledetail.* from saledetail where invno ='" & Replace(LTrim(Invno), "'", "''") & "' order by recpos", asModSaleInvoicePrint.GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If MyTable1.RecordCount > 0 Then
            MyTable1.MoveFirst()
            Do While MyTable1.EOF = False
                ' Closing before each Open matters here for the same reason as in the packing-slip
                ' version: otherwise the reopen fails silently and a stale rate is added.
                If MyTrate.State = 1 Then MyTrate.Close()
                MyTrate.Open("select stock.traderate from stock where pno1=" & LTrim(Str(MyTable1.Fields("pno1").Value)) & " and batchno ='" + Replace(MyTable1.Fields("batchno").Value & "", "'", "''") + "'", asModSaleInvoicePrint.GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If MyTrate.RecordCount > 0 Then
                    StockTRate = StockTRate + (MyTrate.Fields("traderate").Value * MyTable1.Fields("quantity").Value)
                End If
                MyTable1.MoveNext()
            Loop
        End If

        TRateTot.Value = RSet(Format(StockTRate, "######0.00"), Len(TRateTot.Value))
        SalePrintTRateTotal = TRateTot.Value
    End Function
    ''' <summary>
    ''' Sale-side counterpart of the packing-slip trade-rate total. It counts quantity plus
    ''' freequantity, so 10 sold plus 2 free at rate 5 gives 60.00.
    ''' </summary>
    Public Function SalePrintTRateTotalWithFree(ByRef MyTempSale As ADODB.Recordset)
        On Error Resume Next
        Dim MyTable1 As New ADODB.Recordset
        Dim MyTrate As New ADODB.Recordset
        Dim TRateTot As New Compatibility.VB6.FixedLengthString(10)
        Dim StockTRate As Double
        Dim Invno As Object
        Invno = MyTempSale.Fields("invno").Value
        MyTable1.Open("select saledetail.* from saledetail where invno ='" & Replace(LTrim(Invno), "'", "''") & "' order by recpos", asModSaleInvoicePrint.GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If MyTable1.RecordCount > 0 Then
            MyTable1.MoveFirst()
            StockTRate = 0
            Do While MyTable1.EOF = False
                If MyTrate.State = 1 Then MyTrate.Close()
                MyTrate.Open("select stock.traderate from stock where pno1=" & LTrim(Str(MyTable1.Fields("pno1").Value)) & " and batchno ='" + Replace(MyTable1.Fields("batchno").Value & "", "'", "''") + "'", asModSaleInvoicePrint.GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If MyTrate.RecordCount > 0 Then
                    StockTRate = StockTRate + (MyTrate.Fields("traderate").Value * (MyTable1.Fields("quantity").Value + MyTable1.Fields("freequantity").Value))
                End If
                MyTable1.MoveNext()
            Loop
        End If

        TRateTot.Value = RSet(Format(StockTRate, "######0.00"), Len(TRateTot.Value))
        SalePrintTRateTotalWithFree = TRateTot.Value
    End Function
    ''' <summary>
    ''' Counts cases over saledetail lines using product.noofcase as units per case, with quantity,
    ''' freequantity and repqty all counted. The total is returned as a trimmed string.
    ''' </summary>
    Public Function SalePrintCasesTotal(ByRef MyTempSale As ADODB.Recordset)
        On Error Resume Next
        Dim MyTable1, Mytable2 As New ADODB.Recordset
        Dim CasesTot As Object
        Dim NOC, tNoc As Object
        Dim LinePno1, ActCaseNo As Object
        CasesTot = 0
        Dim Invno As Object
        Invno = MyTempSale.Fields("invno").Value
        MyTable1.Open("select saledetail.* from saledetail where invno ='" & Replace(LTrim(Invno), "'", "''") & "' order by recpos", asModSaleInvoicePrint.GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If MyTable1.RecordCount > 0 Then
            MyTable1.MoveFirst()
            tNoc = 0
            Do While MyTable1.EOF = False
                LinePno1 = MyTable1.Fields("pno1").Value
                If Mytable2.State = 1 Then Mytable2.Close()
                Mytable2.Open("select noofcase from product where pno1 =" & LTrim(RTrim(Str(LinePno1))), asModSaleInvoicePrint.GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                ' NOC is zeroed first so that, if the product row is missing and reading noofcase
                ' fails, the else branch below multiplies by 0 and the line adds 0.00.
                NOC = 0
                NOC = Mytable2.Fields("noofcase").Value
                If NOC > 0 Then
                    ' An exact multiple counts its cases, so 24 units at 12 per case gives 2.
                    ' Otherwise the leftover units are dropped, so 25 units also gives 2.
                    If ((MyTable1.Fields("quantity").Value + MyTable1.Fields("freequantity").Value + MyTable1.Fields("repqty").Value) / NOC) = Int((MyTable1.Fields("quantity").Value + MyTable1.Fields("freequantity").Value + MyTable1.Fields("repqty").Value) / NOC) Then
                        tNoc = Format((MyTable1.Fields("quantity").Value + MyTable1.Fields("freequantity").Value + MyTable1.Fields("repqty").Value) / NOC, "########0")
                    Else
                        ActCaseNo = Int((MyTable1.Fields("quantity").Value + MyTable1.Fields("freequantity").Value + MyTable1.Fields("repqty").Value) / NOC)
                        Dim remainder As Object = (MyTable1.Fields("quantity").Value + MyTable1.Fields("freequantity").Value + MyTable1.Fields("repqty").Value) Mod NOC
                        tNoc = ActCaseNo
                    End If
                Else
                    ' When noofcase is zero or below, the unit total is multiplied by the negated
                    ' noofcase; for example, noofcase -2 with 5 units adds 10.00.
                    tNoc = Format((MyTable1.Fields("quantity").Value + MyTable1.Fields("freequantity").Value + MyTable1.Fields("repqty").Value) * (NOC * -1), "########0.00")
                End If
                ' tNoc may hold a string produced by Format. The late-bound + converts it to a
                ' number here, so the total stays numeric.
                CasesTot = CasesTot + tNoc
                MyTable1.MoveNext()
            Loop
        End If
        ' Str adds a leading space before non-negative values, which LTrim removes.
        SalePrintCasesTotal = LTrim(Str(CasesTot))
    End Function
End Module
