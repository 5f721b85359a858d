' Sums the taxable base amounts of one sale invoice across its line items and their tax-plan rows,
' and returns the sum as a two-decimal string. The invoice number comes from the caller's sale
' recordset, and the sale's detail rows are read in recpos order. For each detail row, the taxplan
' rows matching the row's taxper value are walked in orderby order. Each plan row picks a base
' from rate, MRP or free quantity and applies a tax percent, and later plan rows of the same line
' can build on tax accumulated by earlier ones. Option Strict Off is needed because every
' intermediate is a late-bound Object.
Option Strict Off
Option Explicit On
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports ADODB
Imports System.Math


Partial Module PmsModDos1
    Public Function SaleFreeOnAmt(ByRef MyTempSale As ADODB.Recordset) As Object
        ' Any runtime error is skipped rather than raised, so a failing query or field read still
        ' lets the function return whatever total has been accumulated so far.
        On Error Resume Next
        Dim MyTempSaleDetail As New ADODB.Recordset
        Dim MyRs As New ADODB.Recordset
        Dim MySlQty, MyRate, MyTaxPer, MySp8, MyFlatDisc As Object
        Dim MyTotel2, MyTotel4, MyTotal4, MyTotolTax2, MyTempTax, MyTotel5, MyTotel6, MySp11Tax As Object
        Dim MyTotalDis, MyAdgTotal1, MyAdnTotal2 As Object
        Dim MyCalTaxSp11, MyTaxOnRateMode As Object
        Dim MyInvoiceNo As Object
        Dim MyFreeQty, MyMrp As Object
        Dim MyCalculatedDisc As Object
        Dim MyReturnToDisc As New Microsoft.VisualBasic.Compatibility.VB6.FixedLengthString(12)
        Dim G_CalculateOnMRP As Object
        Dim MyLessPerOnAmtPct As Object
        Dim MyTaxAfterProfitFlg As Object
        Dim MyTaxOnFreeFlg As Object
        Dim MyTotalTax As Double
        Dim MyTaxSur, MySp9, MyHelpDisc, MyCrAdj, MyBillDiscAmt As Object
        MyInvoiceNo = MyTempSale.Fields("invno").Value
        ' Leading spaces are trimmed and single quotes are doubled so that the invoice number
        ' stays inside the SQL string literal. The static cursor makes RecordCount meaningful for
        ' the check below.
        MyTempSaleDetail.Open("select saledetail.* from  saledetail where invno ='" & Replace(LTrim(MyInvoiceNo), "'", "''") & "' order by recpos", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified, -1)
        Dim MyBillDisc As Object
        Dim TempAfterTaxAdj As Object
        Dim TempAfterTaxAdj2 As Object
        MyAdgTotal1 = 0
        If MyTempSaleDetail.RecordCount > 0 Then
            MyTempSaleDetail.MoveFirst()
            MyTotalDis = 0
            MyAdgTotal1 = 0
            Do While MyTempSaleDetail.EOF = False
                MyMrp = MyTempSaleDetail.Fields("mrp").Value
                MySlQty = MyTempSaleDetail.Fields("quantity").Value
                MyFreeQty = MyTempSaleDetail.Fields("freequantity").Value
                MyTaxPer = MyTempSaleDetail.Fields("taxper").Value
                MyFlatDisc = MyTempSaleDetail.Fields("discountper").Value
                MyRate = MyTempSaleDetail.Fields("rate").Value
                ' These accumulators are reset for each line item, so tax stacking across plan
                ' rows never carries over from one line item to the next.
                MySp11Tax = 0
                MyTotal4 = 0
                MyCalTaxSp11 = MySp8
                MySp11Tax = MyCalTaxSp11
                MyTotel2 = 0
                MyTotolTax2 = 0
                TempAfterTaxAdj = 0
                MyTotel6 = 0
                MyTotel5 = 0
                MyTotel4 = 0
                ' Converts the tax code to a string and trims both sides before it is used as the
                ' taxname filter.
                Dim MyTaxPerTemp As String = MyTaxPer
                ' The same recordset is reused for every line item, so the previous line's plan
                ' rows must be closed before the recordset is reopened.
                If MyRs.State = ADODB.ObjectStateEnum.adStateOpen Then
                    MyRs.Close()
                End If
                MyRs.Open("select taxplan.* from  taxplan where (taxname ='" & Replace(LTrim(RTrim(MyTaxPerTemp)), "'", "''") & "') order by orderby asc", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified, -1)
                MyTempTax = 0
                If MyRs.RecordCount > 0 Then
                    MyRs.MoveFirst()
                End If
' A label-and-GoTo loop over the plan rows. It ends when the recordset is exhausted, or
' immediately if the open failed and the recordset stayed closed.
NextPlanRow:
                If MyRs.State = ADODB.ObjectStateEnum.adStateOpen AndAlso MyRs.EOF = False Then
                    MyTaxSur = MyRs.Fields("taxsur").Value
                    MyTaxAfterProfitFlg = MyRs.Fields("afterbefore").Value
                    MyTaxOnRateMode = MyRs.Fields("taxonrate").Value
                    MyTaxOnFreeFlg = MyRs.Fields("taxonfree").Value
                    G_CalculateOnMRP = MyRs.Fields("calculateon").Value
                    MyLessPerOnAmtPct = MyRs.Fields("LessPerOnAmt").Value
                    ' The taxonrate field selects the base. Mode 1 uses rate times the sold
                    ' quantity, or rate times the free quantity when taxonfree is set. Modes 2 and
                    ' 3 tax only free goods and use MRP.
                    If MyTaxOnRateMode = 1 Then
                        If MyTaxOnFreeFlg = False Then
                            MySp8 = MyRate * MySlQty
                            MyAdnTotal2 = 0
                        Else
                            MySp8 = MyRate * MyFreeQty
                            MyAdnTotal2 = 0
                        End If
                        If MyCalculatedDisc > 0 Then
                            MyHelpDisc = MyCalculatedDisc
                        Else
                            MyHelpDisc = (MyAdnTotal2 * MyFlatDisc) / 100
                        End If
                        If MyBillDisc > 0 Then
                            MyHelpDisc = MyHelpDisc + MyBillDisc
                        End If
                    ElseIf MyTaxOnRateMode = 2 Then
                        If MyTaxOnFreeFlg = False Then
                            MySp8 = 0
                        Else
                            MySp8 = MyMrp * MyFreeQty
                        End If
                        MyHelpDisc = 0
                    ElseIf MyTaxOnRateMode = 3 Then
                        If MyTaxOnFreeFlg = False Then
                            MySp8 = 0
                        Else
                            ' This backs the plan's percent out of the MRP before multiplying by
                            ' the free quantity. For example, with percent 5, MRP 105 and 2 free
                            ' units, the base is 100/105*105*2 = 200.
                            MySp8 = ((100 / (100 + Val(MyRs.Fields("Percent").Value))) * MyMrp) * MyFreeQty
                        End If
                        MyHelpDisc = 0
                    End If
                    ' When calculateon is not 2, the tax already computed by earlier plan rows of
                    ' this line is added to the base, which taxes tax. For example, a 5% row on 50
                    ' yields 2.5, so a following 2% row uses a base of 52.5.
                    If G_CalculateOnMRP = 2 Then
                        MySp8 = MySp8
                    Else
                        MySp8 = MySp8 + MyTotel4
                    End If
                    ' LessPerOnAmt lowers the base by a percentage. For example, 10 on a base of
                    ' 200 leaves 180.
                    If MyLessPerOnAmtPct <> 0 Then
                        MySp8 = MySp8 - ((MySp8 * MyLessPerOnAmtPct) / 100)
                    End If
                    If MyBillDiscAmt <> 0 Then
                        MySp8 = MySp8 + (MyBillDiscAmt * MySlQty)
                    End If
                    If MyCrAdj > 0 Then
                        MyHelpDisc = MyHelpDisc - ((MyHelpDisc * MyCrAdj) / 100)
                    End If
                    MyCalTaxSp11 = MySp8
                    MySp11Tax = MyCalTaxSp11
                    ' Plan rows whose percent is zero or blank contribute nothing, either to the
                    ' tax figures or to the returned total.
                    If Val(MyRs.Fields("percent").Value) > 0 Then
                        ' For a taxsur value of 2, the base is replaced by earlier tax: either the
                        ' first tax amount of the line (MyTotel5) or the running MyTotel2.
                        If MyRs.Fields("taxsur").Value = 2 Then ' means only sur chargec calculate
                            If G_CalculateOnMRP = 2 Then
                                MySp11Tax = MyTotel5
                            Else
                                MySp11Tax = MyTotel2
                            End If
                        End If
                        ' When afterbefore is 1, the discount is subtracted from the base before
                        ' the base is counted. Otherwise the base is counted whole.
                        If MyRs.Fields("afterbefore").Value = 1 Then           'if true than actual profit come
                            MySp9 = MySp11Tax - MyHelpDisc
                        Else
                            MySp9 = MySp11Tax
                        End If
                        If MyRs.Fields("afterbefore").Value = 1 Then
                            ' A taxsur value of 3 treats the percent as a deduction. It is
                            ' accumulated separately and subtracted from MyCalTaxSp11, and it is
                            ' not added to MyTotel4.
                            If MyRs.Fields("taxsur").Value = 3 Then '' if surdhara plan after tax 
                                MyTotolTax2 = (MyTotel2 - MyTotolTax2) + (((MySp11Tax - MyHelpDisc) * MyRs.Fields("percent").Value) / 100)
                                TempAfterTaxAdj2 = TempAfterTaxAdj2 + (((MySp11Tax - MyHelpDisc) * MyRs.Fields("percent").Value) / 100)
                                MyCalTaxSp11 = MyCalTaxSp11 - (((MySp11Tax - MyHelpDisc) * MyRs.Fields("percent").Value) / 100)
                            Else
                                ' MyTotel4 collects this line's tax for the base stacking above,
                                ' and TempAfterTaxAdj holds only this plan row's tax amount.
                                MyTotel2 = (MyTotel2 - MyTotolTax2) + (((MySp11Tax - MyHelpDisc) * MyRs.Fields("percent").Value) / 100)
                                MyTotel4 = MyTotel4 + (((MySp11Tax - MyHelpDisc) * MyRs.Fields("percent").Value) / 100)
                                TempAfterTaxAdj = (((MySp11Tax - MyHelpDisc) * MyRs.Fields("percent").Value) / 100)
                                MyCalTaxSp11 = MyCalTaxSp11 + (((MySp11Tax - MyHelpDisc) * MyRs.Fields("percent").Value) / 100)
                            End If
                        Else
                            If MyRs.Fields("taxsur").Value = 3 Then
                                MyTotolTax2 = (MyTotel2 - MyTotolTax2) + (((MySp11Tax - MyHelpDisc) * MyRs.Fields("percent").Value) / 100)
                                TempAfterTaxAdj2 = TempAfterTaxAdj2 + (((MySp11Tax - MyHelpDisc) * MyRs.Fields("percent").Value) / 100)
                                MyCalTaxSp11 = MyCalTaxSp11 - (((MySp11Tax - MyHelpDisc) * MyRs.Fields("percent").Value) / 100)
                            Else
                                MyTotel2 = (MyTotel2 - MyTotolTax2) + ((MySp11Tax * MyRs.Fields("percent").Value) / 100)
                                MyTotel4 = MyTotel4 + ((MySp11Tax * MyRs.Fields("percent").Value) / 100)
                                TempAfterTaxAdj = ((MySp11Tax * MyRs.Fields("percent").Value) / 100)
                                MyCalTaxSp11 = MyCalTaxSp11 + ((MySp11Tax * MyRs.Fields("percent").Value) / 100)
                            End If
                        End If
                        ' This captures the first nonzero accumulated tax of the line, which
                        ' surcharge rows with calculateon 2 then use as their base.
                        If MyTotel5 = 0 Then
                            MyTotel5 = MyTotel4
                        End If
                        If MyRs.Fields("taxsur").Value = 1 Then 'means only tax calculate 
                            MySp11Tax = MyCalTaxSp11
                        ElseIf MyRs.Fields("taxsur").Value = 3 Then 'means tax calculate 
                            MySp11Tax = MyCalTaxSp11
                        End If
                        ' The returned figure is the sum of these bases. With rate 10, quantity 5
                        ' and the two rows from the stacking example, the total is 50 + 52.5 =
                        ' 102.50.
                        MyAdgTotal1 = MyAdgTotal1 + MySp9
                        ' Only plan rows flagged reimbursable add their tax amount to MyTotalTax.
                        If MyRs.Fields("reimbursable").Value = True Then
                            MyTotalTax = MyTotalTax + TempAfterTaxAdj
                        End If
                    End If
                    MyRs.MoveNext()
                    MyTotel6 = TempAfterTaxAdj
                    GoTo NextPlanRow
                End If
                MyTempSaleDetail.MoveNext()
            Loop
        End If
        ' Both recordsets are closed whether or not any detail rows were found.
        If MyRs.State = ADODB.ObjectStateEnum.adStateOpen Then
            MyRs.Close()
        End If
        If MyTempSaleDetail.State = ADODB.ObjectStateEnum.adStateOpen Then
            MyTempSaleDetail.Close()
        End If
        ' The result is a string with at least one integer digit and exactly two decimals, and it
        ' is 0.00 when the invoice has no detail rows.
        SaleFreeOnAmt = Format(MyAdgTotal1, "###########0.00")
    End Function

End Module
