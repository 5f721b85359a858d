' Builds the excise column entry for a printed cash-memo header and computes per-item taxes from a
' named tax plan. TaxCalPrint loads the plan's rows from the taxplan table in orderby sequence.
' When an original rate is passed, it first asks RG_GetSaleRate whether to use that rate. It then
' works through the rows, deriving a base amount, applying a percent or per-unit tax, and adding
' the results into caller-owned arrays matched by account. Running totals in locals carry from one
' row to the next, so the orderby sequence decides what surcharge and taxable-on rows are computed
' on.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6
Imports ADODB
Partial Module PmsModDos1
    ''' <summary>
    ''' Adds at most one column: PT is the caller's count of columns filled so far, and the returned
    ''' value is the new count, ready to be passed to the next header builder.
    ''' </summary>
    Public Function rKProdColumnHeader(ByRef Tabs() As Short, ByRef tval() As String, Optional ByVal PT As Short = 0) As Object

        ' Any runtime error, such as a missing field or an index past the end of Tabs or tval,
        ' skips that statement and carries on, so a failure can leave PT raised with Tabs or tval
        ' not filled.
        On Error Resume Next

        Dim exlab As New VB6.FixedLengthString(7)
        Dim exlab1 As New VB6.FixedLengthString(10)
        Dim exlab2 As New VB6.FixedLengthString(9)
        Dim exlab3 As New VB6.FixedLengthString(8)
        Dim exlab4 As New VB6.FixedLengthString(6)
        Dim exlab5 As New VB6.FixedLengthString(5)
        Dim valueof As New VB6.FixedLengthString(11)
        Dim Expval As New VB6.FixedLengthString(11)
        Dim Expvalund As New VB6.FixedLengthString(13)
        Dim Expvalmrp, Expvalconv, Expvalbarcode, Expvaltotconv, Expvaldisc, ExpvaldiscAmount, ExpvaldiscUnderline As Object
        Expvalmrp = 0 : Expvalconv = 0 : Expvalbarcode = 0 : Expvaltotconv = 0 : Expvaldisc = 0 : ExpvaldiscAmount = 0 : ExpvaldiscUnderline = 0
        'Mytable901 is holding all the column information
        'print cashmemo Based upon flag ON/OFF the column will printed
        With Mytable901
            ' Mytable901 must already be positioned on the settings row. When the excise flag is
            ' off, neither array is touched and PT comes back unchanged.
            If .Fields("excise").Value = True Then

                PT = PT + 1
                Tabs(PT) = .Fields("excisecol").Value
                If Len(LTrim(RTrim(Mytable901.Fields("exciseprint").Value))) > 0 Then
                    ' The configured print size picks the label width: 5 or less gives 5, 6 gives
                    ' 6, 7 gives 7, and anything larger gives 9. For example, label "Excise" with
                    ' size 8 becomes "   Excise".
                    If Mytable901.Fields("exciseprintsize").Value <= 5 Then
                        ' RSet right-aligns the trimmed label within the width, padding on the
                        ' left. A label longer than the width keeps only its leftmost characters.
                        exlab5.Value = RSet(LTrim(RTrim(Mytable901.Fields("exciseprint").Value)), Len(exlab5.Value))
                        tval(PT) = exlab5.Value
                    ElseIf Mytable901.Fields("exciseprintsize").Value = 6 Then
                        exlab4.Value = RSet(LTrim(RTrim(Mytable901.Fields("exciseprint").Value)), Len(exlab4.Value))
                        tval(PT) = exlab4.Value
                    ElseIf Mytable901.Fields("exciseprintsize").Value = 7 Then
                        exlab.Value = RSet(LTrim(RTrim(Mytable901.Fields("exciseprint").Value)), Len(exlab.Value))
                        tval(PT) = exlab.Value
                    Else
                        exlab2.Value = RSet(LTrim(RTrim(Mytable901.Fields("exciseprint").Value)), Len(exlab2.Value))
                        tval(PT) = exlab2.Value
                    End If
                Else
                    ' A blank label still keeps the column slot, filled with a single space.
                    tval(PT) = " "
                End If
            End If
        End With
        rKProdColumnHeader = PT
    End Function

    ''' <summary>
    ''' Rate1 is ByRef and may be overwritten with OrgRate. Arr, Arr2 and Arr3 are used from index 1
    ''' to Cta, and Arr2 and Arr3 are only added to, so the caller must clear them beforehand. The
    ''' return value is the sum of reimbursable row taxes.
    ''' </summary>
    Function TaxCalPrint(ByRef Rate1 As Double, ByRef Mrp1 As Double, ByRef Qty1 As Double, ByRef Free1 As Double, ByRef Dis1 As Single, ByRef TaxPlan1 As String, ByRef Cta As Short, ByRef Arr() As String, ByRef Arr2() As Double, ByRef Arr3() As Double, ByRef ddd As Double _
          , ByRef RsDis As Double, Optional ByRef OrgRate As Double = 0) As Object
        Dim Bb As Object
        Dim CC As Object
        Dim I As Object
        Dim cal As Object
        Dim Rbag As Object
        Dim Disc, Pediscafteramt As Object
        Dim taxonrate As Object
        Dim taxonfree As Object
        Dim Calculateon As Object
        Dim AfterBeforeFlag As Object
        Dim mtax As Object
        Dim ftax As Object
        Dim Ttax As Object
        Dim TPercentTin As Object
        Dim TPercentvat As Object
        Dim PTPercentvat As Object
        Dim vatarray As String
        Dim TaxRs As New ADODB.Recordset
        Dim FQt As Object
        Dim addtax As Object
        Dim surchargevat As Object
        Dim pTaxable As Object
        Dim A2, I2 As Object
        Dim TaxAmount As Object
        Dim TaxInQty As Object
        Dim TaxNetAmt As Object
        Dim calu As Object

        cal = 0
        FQt = 0
        mtax = TaxAmount
        cal = mtax
        TPercentvat = 0
        TPercentTin = 0
        Ttax = 0
        TaxNetAmt = 0
        surchargevat = 0
        PTPercentvat = 0
        pTaxable = 0

        vatarray = TaxPlan1
        ' Single quotes in the plan name are doubled so the name stays inside the SQL string
        ' literal. A plan with no rows skips the loop and returns without adding anything.
        TaxRs.Open("select taxplan.* from taxplan where (taxname ='" & Replace(LTrim(RTrim(vatarray)), "'", "''") & "') order by orderby asc", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        I2 = 0
        If TaxRs.RecordCount > 0 Then
            TaxRs.MoveFirst()
        Else
        End If
        ' RG_GetSaleRate reads the recordset forward and leaves the cursor moved, which is why the
        ' cursor is rewound again before the tax loop.
        If OrgRate > 0 Then
            Rate1 = RG_GetSaleRate(OrgRate, Rate1, TaxRs)
        End If
        If TaxRs.RecordCount > 0 Then TaxRs.MoveFirst()
        Do While Not TaxRs.EOF
            calu = TaxRs.Fields("taxsur").Value
            AfterBeforeFlag = TaxRs.Fields("afterbefore").Value
            taxonrate = TaxRs.Fields("taxonrate").Value
            taxonfree = TaxRs.Fields("taxonfree").Value
            Calculateon = TaxRs.Fields("calculateon").Value
            Pediscafteramt = TaxRs.Fields("LessPerOnAmt").Value
            ' taxonrate picks the base. 1 is sale rate times quantity, with the discount applied.
            ' 2 is MRP times quantity, with no discount. 3 is MRP with this row's percent taken
            ' back out, for example MRP 112 at 12% gives 100 per unit. Any other value keeps the
            ' previous row's base and discount. Free quantity is added only when taxonfree is set.
            If taxonrate = 1 Then
                If taxonfree = False Then
                    TaxAmount = Rate1 * Qty1
                    Bb = Rate1 * Qty1
                Else
                    TaxAmount = Rate1 * (Qty1 + Free1)
                    Bb = Rate1 * (Qty1 + Free1)
                End If
                ' A caller-supplied discount amount (ddd) overrides the percent discount. RsDis is
                ' added on top either way.
                If ddd > 0 Then
                    Disc = ddd
                Else
                    ' The percent discount is rounded to two decimals, for example 100 × 10 / 100
                    ' gives 10.00.
                    Disc = Format((Bb * Dis1) / 100, "##########0.00")
                End If
                If RsDis > 0 Then
                    Disc = Disc + RsDis
                End If
            ElseIf taxonrate = 2 Then
                If taxonfree = False Then
                    TaxAmount = Mrp1 * Qty1
                Else
                    TaxAmount = Mrp1 * (Qty1 + Free1)
                End If
                Disc = 0
            ElseIf taxonrate = 3 Then
                If taxonfree = False Then
                    TaxAmount = (100 / (100 + Val(TaxRs.Fields("percent").Value))) * Mrp1 * Qty1
                Else
                    TaxAmount = (100 / (100 + Val(TaxRs.Fields("percent").Value))) * Mrp1 * (Qty1 + Free1)
                End If
                Disc = 0
            End If
            ' calculateon 2 keeps the plain base. calculateon 3 adds pTaxable to the base for
            ' taxsur 1 and replaces the base with it for taxsur 2. Every other case adds the tax
            ' accumulated by earlier rows (PTPercentvat), so the row taxes tax-inclusive value.
            If Calculateon = 2 Then
                TaxAmount = TaxAmount
            ElseIf (Calculateon = 3) And (calu = 1) Then
                TaxAmount = TaxAmount + pTaxable
            ElseIf (Calculateon = 3) And (calu = 2) Then
                TaxAmount = pTaxable
            Else
                TaxAmount = TaxAmount + PTPercentvat
            End If
            ' LessPerOnAmt is a percent taken off the base, for example 5 turns 200 into 190.
            If Pediscafteramt <> 0 Then
                TaxAmount = TaxAmount - (TaxAmount * Pediscafteramt / 100)
            End If
            If addtax <> 0 Then
                TaxAmount = TaxAmount + (addtax * Qty1)
            End If
            If ftax > 0 Then
                Disc = Disc - (Disc * ftax / 100)
            End If
            mtax = TaxAmount
            cal = mtax
            ' Rows with a negative percent skip all accumulation and posting, although their base
            ' was still computed.
            If Val(TaxRs.Fields("percent").Value) >= 0 Then
                ' A surcharge row (taxsur 2) taxes an earlier tax rather than the item value: the
                ' first nonzero tax total for calculateon 2, pTaxable for calculateon 3, and the
                ' running TPercentvat otherwise.
                If TaxRs.Fields("taxsur").Value = 2 Then
                    If Calculateon = 2 Then
                        cal = surchargevat 'Applied on  Tax Amount
                    ElseIf Calculateon = 3 Then
                        cal = pTaxable 'Applied on  Tax Amount on field Taxable On Percent Tax  
                    Else
                        cal = TPercentvat
                    End If
                End If
                ' CC is the taxable value posted to Arr2. The discount is subtracted only when
                ' afterbefore is 1.
                If TaxRs.Fields("afterbefore").Value = 1 Then
                    CC = cal - Disc
                Else
                    CC = cal
                End If
                If TaxRs.Fields("afterbefore").Value = 1 Then
                    ' A taxsur 3 row is a deduction: its amount reduces mtax and adds to A2. It is
                    ' computed on cal minus the discount under both afterbefore settings.
                    If TaxRs.Fields("taxsur").Value = 3 Then
                        TPercentTin = (TPercentvat - TPercentTin) + ((cal - Disc) * TaxRs.Fields("percent").Value / 100)
                        A2 = A2 + ((cal - Disc) * TaxRs.Fields("percent").Value / 100)
                        mtax = mtax - ((cal - Disc) * TaxRs.Fields("percent").Value / 100)
                        Ttax = ((cal - Disc) * TaxRs.Fields("percent").Value / 100)
                    Else
                        TPercentvat = (TPercentvat - TPercentTin) + ((cal - Disc) * TaxRs.Fields("percent").Value / 100)
                        PTPercentvat = PTPercentvat + ((cal - Disc) * TaxRs.Fields("percent").Value / 100)
                        Ttax = ((cal - Disc) * TaxRs.Fields("percent").Value / 100)
                        mtax = mtax + ((cal - Disc) * TaxRs.Fields("percent").Value / 100)
                    End If
                Else
                    If TaxRs.Fields("taxsur").Value = 3 Then
                        TPercentTin = (TPercentvat - TPercentTin) + ((cal - Disc) * TaxRs.Fields("percent").Value / 100)
                        A2 = A2 + ((cal - Disc) * TaxRs.Fields("percent").Value / 100)
                        mtax = mtax - ((cal - Disc) * TaxRs.Fields("percent").Value / 100)
                        Ttax = ((cal - Disc) * TaxRs.Fields("percent").Value / 100)
                    Else
                        ' Worked example: base 100, discount 10, first row 5% with afterbefore 1
                        ' gives tax 4.5. A following 10% surcharge row with afterbefore 0 taxes
                        ' TPercentvat 4.5, giving 0.45.
                        TPercentvat = (TPercentvat - TPercentTin) + ((cal * TaxRs.Fields("percent").Value / 100))
                        PTPercentvat = PTPercentvat + ((cal * TaxRs.Fields("percent").Value / 100))
                        Ttax = ((cal * TaxRs.Fields("percent").Value / 100))
                        mtax = mtax + ((cal * TaxRs.Fields("percent").Value / 100))
                    End If
                End If
                ' surchargevat latches the first nonzero running tax total. Later rows do not
                ' change it once it is set.
                If surchargevat = 0 Then surchargevat = PTPercentvat
                ' pTaxable follows the running tax total, except on calculateon 3 rows, so those
                ' rows keep the value they were computed from.
                If Calculateon <> 3 Then
                    pTaxable = PTPercentvat
                End If
                If TaxRs.Fields("taxsur").Value = 1 Then
                    cal = mtax
                ElseIf TaxRs.Fields("taxsur").Value = 3 Then
                    cal = mtax
                End If
                TaxInQty = 0
                ' A nonzero per-unit amount replaces the percent tax for posting. For example, 2
                ' units at 3.5 gives Ttax 7, while CC is still the percent-based taxable value.
                TaxInQty = IIf(IsDBNull(TaxRs.Fields("TAXINQTY").Value), 0, TaxRs.Fields("TAXINQTY").Value)
                If TaxInQty > 0 Then
                    Ttax = Qty1 * TaxRs.Fields("TAXINQTY").Value
                End If
                ' Every account slot equal to the row's account receives the posting, so duplicate
                ' account names in Arr are each credited.
                For I = 1 To Cta
                    If Arr(I) = TaxRs.Fields("account").Value Then
                        If TaxRs.Fields("taxsur").Value = 1 Then
                            Arr2(I) = Arr2(I) + CC
                        Else
                            Arr2(I) = Arr2(I) + CC
                        End If
                        Arr3(I) = Arr3(I) + Format(Val(Ttax), "#########0.00")
                        ' Only reimbursable rows count toward the function's return value.
                        If TaxRs.Fields("reimbursable").Value = True Then
                            Rbag = Rbag + Ttax
                        End If
                    End If
                Next I
            End If
            TaxRs.MoveNext()
            TaxNetAmt = Ttax
        Loop
        TaxRs.Close()
        TaxCalPrint = Rbag
    End Function

    ''' <summary>
    ''' Returns OrgRate when it is positive and any tax-plan row has schemewisetaxplan above zero.
    ''' Otherwise it returns salerate unchanged.
    ''' </summary>
    Public Function RG_GetSaleRate(ByVal OrgRate As Double, ByVal salerate As Double, ByVal RS As Recordset) As Double
        'IF PRODUCT HAS ANY SCHEME ON TAXPLAN THEN SALE RATE WILL BE ORIGINAL RATE OTHERWISE DO NOT CHNAGE SALE RATE THAT IS EXCISE RATE
        Dim Result As Double = 0, scheme As Boolean = False
        If OrgRate > 0 Then
            With RS
                ' The scan starts from the recordset's current position and stops at the first
                ' scheme row, leaving the cursor there or at EOF.
                Do While Not .EOF
                    If .Fields("schemewisetaxplan").Value > 0 Then
                        scheme = True : Exit Do
                    End If
                    .MoveNext()
                Loop
                If scheme = True Then
                    Result = OrgRate
                End If
            End With
        End If
        If Result > 0 Then
            RG_GetSaleRate = Result
        Else
            RG_GetSaleRate = salerate
        End If
    End Function

End Module
