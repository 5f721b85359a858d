' Works out per-invoice totals for printed sale and packing-slip documents. Each function reads
' invno from the current row of the recordset it is given and reloads that invoice's detail rows
' through GlobalConnection: saledetail rows in recpos order for sales, and packdetail rows for
' packing slips. One function passes each sale line's free-quantity value through the tax plan
' named by the line's taxper and adds up the tax. The others multiply MRP or stock trade rate by
' free or total quantities. Results come back as two-decimal text, and every function uses On
' Error Resume Next, so a failing statement is skipped instead of raising to the caller.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports Microsoft.Office.Interop
Imports ADODB
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6
Partial Module PmsModDos1

    ''' <summary>
    ''' Adds up, over every sale line of the invoice, the tax that the line's tax-plan components
    ''' charge on its free quantity. Components flagged taxsur 3 are not added. The sum is returned
    ''' as text with two decimals.
    ''' </summary>
    Public Function SaleOnAmtTotalTaxFree(ByRef MyTempSale As ADODB.Recordset) '1 arguments.
        ' A failing statement is skipped and execution goes on with the next one, so a bad field
        ' or query leaves values as they were and does not stop the total.
        On Error Resume Next
        Dim Mychk As Object
        Dim myldisc As Object
        Dim MyDisca, MyRCalc, MyamtP, MDiscper As Object
        Dim mylret As Object
        Dim myrate1 As Object
        Dim mlsurtax As Object
        Dim mlAMt1, Mydisc1 As Object
        Dim mlAMtS As Object
        Dim mlamt, mlAMt2 As Object
        Dim myorgmrp, LineMrpVal, LineQty, myfree, Mytper, myDiscper As Object
        Dim MyTaxSur, MyBeforeAfter, MyTaxOnrate, MyTaxOnFree, MyCalculateOn, MyLessPerAmt As Object
        Dim MyDifTotAmt, MyNetAmt, MyLSubTotal, MyLNetAmt, MyMoveVal As Object
        Dim myreimbSum As Object
        Dim Myrec1 As New ADODB.Recordset
        Dim Myrecordset18 As New ADODB.Recordset
        Dim MyAddText As New VB6.FixedLengthString(12)
        Dim myreimb As Double
        Dim myreimbTotal As Object
        Dim myInvNo As Object
        Dim myamtTaxable As Object
        ' Only the caller's current row is read, so the caller must position MyTempSale on the
        ' invoice first.
        myInvNo = MyTempSale.Fields("invno").Value
        Dim myPer As String
        ' Cursor type 3 is a static cursor, which makes RecordCount usable. Single quotes in the
        ' invoice number are doubled so the SQL literal stays intact.
        Myrec1.Open("select saledetail.* from saledetail where invno ='" & Replace(LTrim(myInvNo), "'", "''") & "'" & " order by recpos", GlobalConnection, 3, -1)
        myreimbTotal = 0
        If Myrec1.RecordCount > 0 Then
            Myrec1.MoveFirst()
            mylret = 0
            myreimbTotal = 0
            Do While Not Myrec1.EOF

                myorgmrp = 0

                myorgmrp = Myrec1.Fields("orgmrp").Value
                ' The original MRP wins when present and nonzero: orgmrp 120 with mrp 110 uses
                ' 120, while orgmrp 0 falls back to 110.
                If Not IsDBNull(myorgmrp) AndAlso myorgmrp <> 0 Then
                    LineMrpVal = myorgmrp
                Else
                    LineMrpVal = Myrec1.Fields("mrp").Value
                End If
                LineQty = Myrec1.Fields("quantity").Value
                myfree = Myrec1.Fields("freequantity").Value
                Mytper = Myrec1.Fields("taxper").Value
                myDiscper = Myrec1.Fields("discountper").Value
                myrate1 = Myrec1.Fields("rate").Value
                Mydisc1 = 0
                mlAMtS = 0
                mlAMt1 = mlamt
                Mydisc1 = mlAMt1

                ' These per-line accumulators are reset for each sale line, so compounding between
                ' tax components stays within one line. myreimbTotal is not reset and carries
                ' across the whole invoice.
                MyDifTotAmt = 0
                MyNetAmt = 0
                myreimb = 0

                MyMoveVal = 0
                MyLSubTotal = 0
                MyLNetAmt = 0
                myPer = Mytper
                If Myrecordset18.State = 1 Then Myrecordset18.Close()
                ' The tax components named by the line's taxper are taken in orderby sequence,
                ' because later components can build on tax added by earlier ones. A name with no
                ' taxplan rows adds nothing for that line.
                Myrecordset18.Open("select taxplan.* from taxplan where (taxname ='" & Replace(LTrim(RTrim(myPer)), "'", "''") & "')" & " order by orderby asc", GlobalConnection, 3, -1)
                mlAMt2 = 0
                If Myrecordset18.RecordCount > 0 Then
                    Myrecordset18.MoveFirst()
                End If
                Do While Not Myrecordset18.EOF
                    myreimb = 0
                    MyTaxSur = Myrecordset18.Fields("taxsur").Value
                    MyBeforeAfter = Myrecordset18.Fields("afterbefore").Value
                    MyTaxOnrate = Myrecordset18.Fields("taxonrate").Value
                    MyTaxOnFree = Myrecordset18.Fields("taxonfree").Value
                    MyCalculateOn = Myrecordset18.Fields("calculateon").Value
                    MyLessPerAmt = Myrecordset18.Fields("LessPerOnAmt").Value

                    ' taxonrate picks the base value: 1 uses rate × free quantity, 2 uses MRP ×
                    ' free quantity and 3 uses MRP × free quantity with the tax removed. When
                    ' taxonfree is false the base is 0.
                    If MyTaxOnrate = 1 Then
                        If MyTaxOnFree = False Then
                            mlamt = 0
                            myamtTaxable = 0
                        Else
                            mlamt = ((myrate1 * myfree))
                            myamtTaxable = ((myrate1 * myfree))
                        End If
                        If myldisc > 0 Then
                            MyDisca = myldisc
                        Else
                            ' For example, rate 50 and free 4 give a taxable 200, and discountper
                            ' 10 then gives a discount of 200 × 10 / 100 = 20.
                            MyDisca = ((myamtTaxable * myDiscper) / 100)
                        End If
                        If Mychk > 0 Then
                            MyDisca = MyDisca + Mychk
                        End If
                    ElseIf MyTaxOnrate = 2 Then
                        If MyTaxOnFree = False Then
                            mlamt = 0
                        Else
                            mlamt = ((LineMrpVal * myfree))
                        End If
                        MyDisca = 0
                    ElseIf MyTaxOnrate = 3 Then
                        If MyTaxOnFree = False Then
                            mlamt = 0
                        Else
                            ' This removes tax already inside the MRP. For example, percent 12,
                            ' MRP 112 and free 2 give 100 / 112 × 112 × 2 = 200.
                            mlamt = ((100 / (100 + (Val(Myrecordset18.Fields("percent").Value)))) * LineMrpVal * myfree)
                        End If
                        MyDisca = 0
                    End If

                    ' calculateon 2 taxes the free value alone. Any other value adds MyLNetAmt,
                    ' the tax from this line's earlier components. A 5% component giving 10 on 200
                    ' therefore makes the next component's base 210.
                    If MyCalculateOn = 2 Then  'on free 
                        mlamt = (mlamt)

                    Else
                        mlamt = mlamt + MyLNetAmt

                    End If
                    ' Reduces the base by a percentage first: base 200 with LessPerOnAmt 10
                    ' becomes 180.
                    If MyLessPerAmt <> 0 Then
                        mlamt = mlamt - ((mlamt * MyLessPerAmt) / 100)
                    End If
                    If MyRCalc <> 0 Then
                        mlamt = mlamt + (MyRCalc * LineQty)
                    End If
                    If MDiscper > 0 Then
                        MyDisca = MyDisca - ((MyDisca * MDiscper) / 100)
                    End If
                    mlAMt1 = mlamt
                    Mydisc1 = mlAMt1
                    ' Components with a negative percent are skipped entirely and contribute
                    ' nothing to any total.
                    If Val(Myrecordset18.Fields("percent").Value) >= 0 Then

                        ' taxsur 2 taxes accumulated tax rather than the goods value. Its base is
                        ' the first recorded line tax (MyLSubTotal) under calculateon 2, and
                        ' MyDifTotAmt otherwise.
                        If Myrecordset18.Fields("taxsur").Value = 2 Then
                            If MyCalculateOn = 2 Then
                                Mydisc1 = MyLSubTotal
                            Else
                                Mydisc1 = MyDifTotAmt
                            End If

                        End If
                        ' afterbefore 1 applies the tax after the discount. With base 200,
                        ' discount 20 and 5%, the tax is (200 − 20) × 5 / 100 = 9.
                        If Myrecordset18.Fields("afterbefore").Value = 1 Then
                            MyamtP = Mydisc1 - MyDisca
                        Else
                            MyamtP = Mydisc1
                        End If

                        'calculate sales tax on tax and add into the total sale

                        If Myrecordset18.Fields("afterbefore").Value = 1 Then
                            ' A taxsur 3 component is treated as a deduction: it is collected in
                            ' mlsurtax and taken off mlAMt1. myreimb stays 0, so it never reaches
                            ' the returned total.
                            If Myrecordset18.Fields("taxsur").Value = 3 Then
                                MyNetAmt = MyDifTotAmt - MyNetAmt + ((Mydisc1 - MyDisca) * (Myrecordset18.Fields("percent").Value)) / 100
                                mlsurtax = mlsurtax + ((Mydisc1 - MyDisca) * (Myrecordset18.Fields("percent").Value)) / 100
                                mlAMt1 = mlAMt1 - (((Mydisc1 - MyDisca) * (Myrecordset18.Fields("percent").Value)) / 100)
                            Else
                                ' An ordinary component's tax goes into MyLNetAmt, which feeds the
                                ' bases of later components, and into myreimb, which feeds the
                                ' result.
                                MyDifTotAmt = MyDifTotAmt - MyNetAmt + ((Mydisc1 - MyDisca) * (Myrecordset18.Fields("percent").Value)) / 100
                                MyLNetAmt = MyLNetAmt + ((Mydisc1 - MyDisca) * (Myrecordset18.Fields("percent").Value)) / 100
                                myreimb = ((Mydisc1 - MyDisca) * (Myrecordset18.Fields("percent").Value)) / 100
                                mlAMt1 = mlAMt1 + ((Mydisc1 - MyDisca) * (Myrecordset18.Fields("percent").Value)) / 100
                            End If
                        Else
                            If Myrecordset18.Fields("taxsur").Value = 3 Then
                                MyNetAmt = MyDifTotAmt - MyNetAmt + ((Mydisc1 - MyDisca) * (Myrecordset18.Fields("percent").Value)) / 100
                                mlsurtax = mlsurtax + ((Mydisc1 - MyDisca) * (Myrecordset18.Fields("percent").Value)) / 100
                                mlAMt1 = mlAMt1 - (((Mydisc1 - MyDisca) * (Myrecordset18.Fields("percent").Value)) / 100)
                            Else
                                ' Without afterbefore 1 the discount is ignored: base 200 at 5%
                                ' gives 10.
                                MyDifTotAmt = MyDifTotAmt - MyNetAmt + ((Mydisc1 * (Myrecordset18.Fields("percent").Value)) / 100)
                                MyLNetAmt = MyLNetAmt + ((Mydisc1 * (Myrecordset18.Fields("percent").Value)) / 100)
                                myreimb = ((Mydisc1 * (Myrecordset18.Fields("percent").Value)) / 100)
                                mlAMt1 = mlAMt1 + ((Mydisc1 * (Myrecordset18.Fields("percent").Value)) / 100)
                            End If
                        End If
                        ' Keeps the first nonzero line tax, which later taxsur 2 components use as
                        ' their base under calculateon 2.
                        If MyLSubTotal = 0 Then MyLSubTotal = MyLNetAmt
                        If Myrecordset18.Fields("taxsur").Value = 1 Then
                            Mydisc1 = mlAMt1
                        ElseIf Myrecordset18.Fields("taxsur").Value = 3 Then
                            Mydisc1 = mlAMt1
                        End If
                        ' Each component's tax is rounded to two decimals before it is added. Two
                        ' components of 0.004 each therefore add 0.00, not 0.01.
                        myreimbTotal = myreimbTotal + Format(myreimb, "########0.00")
                        ' Reimbursable components are also summed separately into myreimbSum.
                        If Myrecordset18.Fields("reimbursable").Value = True Then
                            myreimbSum = myreimbSum + myreimb
                        End If
                    End If

                    Myrecordset18.MoveNext()
                    MyMoveVal = myreimb
                Loop
                Myrec1.MoveNext()

            Loop

        End If
        If Myrecordset18.State = 1 Then Myrecordset18.Close()
        If Myrec1.State = 1 Then Myrec1.Close()
        ' The invoice total is formatted with two decimals and at least one integer digit, with no
        ' padding.
        SaleOnAmtTotalTaxFree = Format(myreimbTotal, "###########0.00")
    End Function

    ''' <summary>
    ''' Sums MRP × free quantity over the invoice's sale lines, using mrp even where orgmrp is set.
    ''' For example, lines (10 × 2) and (25 × 1) return "45.00".
    ''' </summary>
    Public Function SaleMrpTotalFree(ByRef MyTempSale As ADODB.Recordset) '1 arguments.
        On Error Resume Next
        Dim mlmrp As Object
        Dim myInvNo As Object
        Dim mlAMt3 As Double
        Dim Myrec1 As New ADODB.Recordset
        myInvNo = MyTempSale.Fields("invno").Value
        ' The static cursor makes RecordCount valid. An invoice with no lines leaves the sum at 0
        ' and returns "0.00".
        Myrec1.Open("select saledetail.* from saledetail where invno ='" & Replace(LTrim(myInvNo), "'", "''") & "'" & " order by recpos", GlobalConnection, 3, -1)
        mlAMt3 = 0
        If Myrec1.RecordCount > 0 Then
            Myrec1.MoveFirst()
            Do While Not Myrec1.EOF
                mlAMt3 = mlAMt3 + ((Myrec1.Fields("mrp").Value * Myrec1.Fields("freequantity").Value))

                Myrec1.MoveNext()
            Loop

        End If
        ' The result is plain two-decimal text, not padded to a fixed width.
        mlmrp = Format((mlAMt3), "######0.00")

        SaleMrpTotalFree = mlmrp
    End Function
    ''' <summary>
    ''' Sums MRP over paid plus free units. For example, mrp 10, quantity 5 and free 1 give 10 × 6 =
    ''' 60, returned as "60.00".
    ''' </summary>
    Public Function SaleMrpTotalWithFree(ByRef MyTempSale As ADODB.Recordset) '1 arguments.
        On Error Resume Next
        Dim mlmrp As Object
        Dim myInvNo As Object
        Dim mlAMt4 As Double
        Dim Myrec1 As New ADODB.Recordset
        myInvNo = MyTempSale.Fields("invno").Value
        Myrec1.Open("select saledetail.* from saledetail where invno ='" & Replace(LTrim(myInvNo), "'", "''") & "'" & " order by recpos", GlobalConnection, 3, -1)
        mlAMt4 = 0
        If Myrec1.RecordCount > 0 Then
            Myrec1.MoveFirst()
            Do While Not Myrec1.EOF
                mlAMt4 = mlAMt4 + ((Myrec1.Fields("mrp").Value * (Myrec1.Fields("quantity").Value + Myrec1.Fields("freequantity").Value)))

                Myrec1.MoveNext()
            Loop

        End If
        mlmrp = Format((mlAMt4), "######0.00")

        SaleMrpTotalWithFree = mlmrp
    End Function
    ''' <summary>
    ''' Sums stock trade rate × free quantity over the invoice's sale lines and returns it
    ''' right-aligned in a 10-character field for printing.
    ''' </summary>
    Public Function SalePrintTRateTotalFree(ByRef MyTempSale As ADODB.Recordset) '1 arguments.
        On Error Resume Next
        Dim MLAMt6 As Double
        Dim Myrec1 As New ADODB.Recordset
        Dim MyTemp As New ADODB.Recordset
        Dim MyAddText As New VB6.FixedLengthString(10)
        Dim myInvNo As Object
        myInvNo = MyTempSale.Fields("invno").Value
        Myrec1.Open("select saledetail.* from saledetail where invno ='" & Replace(LTrim(myInvNo), "'", "''") & "'" & " order by recpos", GlobalConnection, 3, -1)
        MLAMt6 = 0
        If Myrec1.RecordCount > 0 Then
            Myrec1.MoveFirst()
            Do While Not Myrec1.EOF
                'get traderate for this stock
                If MyTemp.State = 1 Then MyTemp.Close()
                ' Str puts a leading space before positive numbers, which LTrim removes. Appending
                ' "" turns a null batch number into an empty string before the quotes are doubled.
                ' If several stock rows match, only the first one is read.
                MyTemp.Open("select stock.traderate from stock where pno1=" & LTrim(Str(Myrec1.Fields("pno1").Value)) & " and batchno ='" + Replace(Myrec1.Fields("batchno").Value & "", "'", "''") + "'", GlobalConnection, 3, -1)
                ' A line with no matching product and batch in stock adds nothing to the total.
                If MyTemp.RecordCount > 0 Then
                    MLAMt6 = MLAMt6 + (MyTemp.Fields("traderate").Value * Myrec1.Fields("freequantity").Value)
                End If
                Myrec1.MoveNext()
            Loop
        End If
        If MyTemp.State = 1 Then MyTemp.Close()
        If Myrec1.State = 1 Then Myrec1.Close()
        ' The amount is padded on the left to 10 characters so printed columns line up: 123.4
        ' becomes "    123.40".
        MyAddText.Value = RSet(Format((MLAMt6), "######0.00"), Len(MyAddText.Value))
        SalePrintTRateTotalFree = MyAddText.Value
    End Function
    ''' <summary>
    ''' Sums stock trade rate × quantity, excluding free quantity, over the invoice's packdetail
    ''' rows. No ordering is requested, and the sum does not depend on row order.
    ''' </summary>
    Public Function PackingSlipPrintTRateTotal(ByRef MyTempSale As ADODB.Recordset) '1 arguments.
        On Error Resume Next
        Dim Myrec1 As New ADODB.Recordset
        Dim MyTemp As New ADODB.Recordset
        Dim MyAddText As New VB6.FixedLengthString(10)
        Dim myinvno As Object
        Dim MyTRatetot As Double
        MyTRatetot = 0
        myinvno = MyTempSale.Fields("invno").Value
        Myrec1.Open("select packdetail.* from packdetail where invno ='" & Replace(LTrim(myinvno), "'", "''") & "'", GlobalConnection, 3, -1)
        If Myrec1.RecordCount > 0 Then
            Myrec1.MoveFirst()
            MyTRatetot = 0
            Do While Not Myrec1.EOF
                'get traderate for this stock
                If MyTemp.State = 1 Then MyTemp.Close()
                ' Same product-and-batch trade-rate lookup as for sales: the first matching stock
                ' row is used, and a row with no match adds nothing.
                MyTemp.Open("select stock.traderate from stock where pno1=" & LTrim(Str(Myrec1.Fields("pno1").Value)) & " and batchno ='" + Replace(Myrec1.Fields("batchno").Value & "", "'", "''") + "'", GlobalConnection, 3, -1)
                If MyTemp.RecordCount > 0 Then
                    MyTRatetot = MyTRatetot + (MyTemp.Fields("traderate").Value * Myrec1.Fields("quantity").Value)

                End If
                Myrec1.MoveNext()
            Loop

        End If
        If MyTemp.State = 1 Then MyTemp.Close()
        If Myrec1.State = 1 Then Myrec1.Close()
        MyAddText.Value = RSet(Format((MyTRatetot), "######0.00"), Len(MyAddText.Value))
        PackingSlipPrintTRateTotal = MyAddText.Value
    End Function
    ''' <summary>
    ''' Same as the packing-slip total above, but multiplies the trade rate by freequantity, so it
    ''' values only the free goods on the slip.
    ''' </summary>
    Public Function PackingSlipPrintTRateTotalFree(ByRef MyTempSale As ADODB.Recordset) '1 arguments.
        On Error Resume Next
        Dim Myrec1 As New ADODB.Recordset
        Dim MyTemp As New ADODB.Recordset
        Dim MyAddText As New VB6.FixedLengthString(10)
        Dim myinvno As Object
        Dim MyTRatetot As Double
        MyTRatetot = 0
        myinvno = MyTempSale.Fields("invno").Value
        Myrec1.Open("select packdetail.* from packdetail where invno ='" & Replace(LTrim(myinvno), "'", "''") & "' ", GlobalConnection, 3, -1)

        If Myrec1.RecordCount > 0 Then
            Myrec1.MoveFirst()
            MyTRatetot = 0
            Do While Not Myrec1.EOF
                'get traderate for this stock
                If MyTemp.State = 1 Then MyTemp.Close()
                MyTemp.Open("select stock.traderate from stock where pno1=" & LTrim(Str(Myrec1.Fields("pno1").Value)) & " and batchno ='" + Replace(Myrec1.Fields("batchno").Value & "", "'", "''") + "'", GlobalConnection, 3, -1)
                If MyTemp.RecordCount > 0 Then
                    MyTRatetot = MyTRatetot + (MyTemp.Fields("traderate").Value * Myrec1.Fields("freequantity").Value)

                End If
                Myrec1.MoveNext()
            Loop

        End If
        ' Padded to 10 characters like the other printed trade-rate totals: a slip with no
        ' matching rows gives "      0.00".
        MyAddText.Value = RSet(Format((MyTRatetot), "######0.00"), Len(MyAddText.Value))
        PackingSlipPrintTRateTotalFree = MyAddText.Value
    End Function

End Module
