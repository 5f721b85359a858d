' Prints an invoice footer to file number 1 from a layout kept in the footerline field of the
' shared Mytable900 record, and returns how many lines the footer took. The layout is cut into
' lines at vbCr, and each line into fields ending in "~" that give a parameter, a column, a style,
' and a width with alignment. A field either prints one value (from ParaMeterValue, a caller
' argument or a helper) or runs a section that prints its own lines of tax, GST, HSN or discount
' detail. Footer adjustment rows for the invoice come from footerdetail through two recordsets,
' and a layout line using them is printed once per row. When SubTotalTax is set, a running
' subtotal is kept in IntimationPrintName of distributionparameter; it is cleared first and then
' carried from section to section in layout order, and the final count is padded with blank lines
' up to FOOTERSIZE.
Imports ADODB
Partial Module PmsModDos1
    ''' <summary>
    ''' Arr, Arr2 and Arr3 are read in step from index 1 up to UBound(Arr2): Arr(k) is a party code
    ''' looked up in party, Arr2(k) is the amount the tax is on and Arr3(k) is the tax, and a slot
    ''' prints only when Arr2(k) is above zero. DisArr, DisArr2 and DisArr3 give the rate, the
    ''' amount it is on and the discount amount for discounts 1 to Dispop. MyTempSale must hold the
    ''' invoice row, since its invno and total fields are read. The result is an Object: the string
    ''' " " when no layout is set, otherwise a line count.
    ''' </summary>
    Function FooterDosGeneralCustom(ByRef Arr() As String, ByRef Arr2() As Double, ByRef Arr3() As Double, _
                               ByVal invno As String, ByRef DisArr() As Double, ByRef DisArr2() As Double, ByRef DisArr3() As Double, _
                               ByRef Dispop As Double, ByRef SchDisc As Double, ByRef TradeDisc As Double, _
                               Optional ByRef MyTempSale As ADODB.Recordset = Nothing, Optional ByRef InvLineSpace As Short = Nothing, Optional ByRef fmtp As Short = Nothing, _
                               Optional ByRef EntryFrm As String = "SALE")
        ' With this in force a failing statement is skipped and the next line runs, so a variable
        ' it should have set keeps its earlier value and the function still reaches its count and
        ' returns.
        On Error Resume Next

        ' These untyped locals are Variants that start Empty, which acts as 0 in the first
        ' addition, so counters such as DiscountCount need no explicit start value.
        Dim TaxVariable, SubTotalFlag, SpaceLine, MidHpg, QQ, tottaxtotalamount, mnl, DiscountCount, ToutOtherAdCount, OtherAdCount
        Dim DstItem, CF, [OF], DSTF, SPCT, bpcode, PartChk, MidExtraLine, MTotalLine, TempDis, TotTaxtotalcol, tx
        Dim tpos, pv1, M1, ManyLine, TaxStr, J1, Pname, GstPart, GstLine, ICnt, Rsl
        Dim rcgt2, CgstTaxTotal, rcgt3, SgstTaxTotal, rcgt1, IgstTaxTotal, CgstSgstOnAmt
        Dim AlignStr, CT, StartPos, ReadStr, X, j, TempStr, Lenid, FindNewLine, FooterLine, FunLoop
        Dim RateCnt, SchDisrateCnt, TDiscountCount, TSchDisrateCnt, DiscountCnt, OtherAdjAcno
        Dim CommanS, tstyle
        Dim TextLen As Short
        Dim FL As Short
        Dim PrintStr As String
        ' Holds one layout line per entry, filled from index 1 by the split loop below; index 0 is
        ' never used.
        Dim FunArr(100) As String
        Dim PTempStr As String
        Dim i As Short
        Dim k As Short
        Dim ExtraLineCount As Short
        Dim TaxSectionCount As Short
        ' RsAdj and RsAdjP walk the SALE and TOUT rows of footerdetail, RsAcNa looks up adjustment
        ' party names, and RsGstTa is reused for every temp4 and party query; all four are closed
        ' at the end.
        Dim RsAdj As New ADODB.Recordset
        Dim RsAcNa As New ADODB.Recordset
        Dim RsGstTa As New ADODB.Recordset
        Dim IgstOnAmt As Double
        Dim ParaStr As String
        Dim RsAdjP As ADODB.Recordset
        Dim ArrTempGST() As String
        Dim ArrTempCGST() As String
        Dim tmt As String

        ' IntimationPrintName carries the running subtotal from one footer section to the next, so
        ' when SubTotalTax is on it is blanked for this record, together with
        ' InterestDiscountBillPrintName, before any section adds to it. Apostrophes in recordname
        ' are doubled before it goes into the query.
        If Mytable900.Fields("SubTotalTax").Value = True Then
            GlobalConnection.Execute("update distributionparameter set InterestDiscountBillPrintName='',IntimationPrintName='' where recordname='" & Replace(Mytable900.Fields("recordname").Value & "", "'", "''") & "' ")
        End If

        ' Starting at -1 means the first adjustment row or discount brings the counter to 0. Only
        ' rows after the first add to the final count, because the first one prints on the layout
        ' line that is already counted.
        OtherAdjAcno = -1
        DiscountCnt = -1
        RateCnt = 0
        SchDisrateCnt = 0

        ' RsAdjP is created for every entry form, but both footerdetail queries run only for the
        ' SALE form.
        RsAdjP = New ADODB.Recordset
        If EntryFrm = "SALE" Then
            ' A static cursor makes RecordCount known and allows MoveFirst. The invoice number is
            ' trimmed and its apostrophes are doubled before it is put into the query.
            RsAdj.Open("select footerdetail.* from footerdetail where mno ='" & Replace(LTrim(RTrim(MyTempSale.Fields("invno").Value)), "'", "''") & "' and type = 'SALE' ", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic)
            SchDisrateCnt = RsAdj.RecordCount
            If SchDisrateCnt > 0 Then
                RsAdj.MoveFirst()
                RateCnt = 1
            End If

            TDiscountCount = 0
            ' Transfer-out rows for the same invoice number; TDiscountCount keeps how many there
            ' are.
            RsAdjP.Open("select footerdetail.* from footerdetail where mno ='" & Replace(LTrim(RTrim(MyTempSale.Fields("invno").Value)), "'", "''") & "' and type = 'TOUT' ", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic)
            TSchDisrateCnt = 1
            TDiscountCount = RsAdjP.RecordCount

            If TDiscountCount > 0 Then
                RsAdjP.MoveFirst()
                TSchDisrateCnt = 1
            End If

        End If

        ' FunLoop ends as the stored line count plus one: it starts at 1 and is raised after each
        ' stored line, so three lines leave it at 4.
        FunLoop = 1
        TaxSectionCount = 0
        ' The layout is the footerline field of Mytable900, trimmed at both ends.
        FooterLine = LTrim(RTrim(SafeDosFieldString(Mytable900, "footerline", "")))
        ' An empty layout prints nothing and returns the string " " instead of a number, so
        ' callers get a string in this case.
        If Len(FooterLine) = 0 Then
            FooterDosGeneralCustom = " "
            If RsAdj.State = ADODB.ObjectStateEnum.adStateOpen Then RsAdj.Close()
            If RsAdjP.State = ADODB.ObjectStateEnum.adStateOpen Then RsAdjP.Close()
            Exit Function
        End If

        If Mytable900.Fields("SubTotalTax").Value = True Then
            ExtraLineCount = 0
        Else
            ExtraLineCount = 0
        End If

        'split the footer layout into its lines
        Lenid = 1
        ' Each piece runs from Lenid for FindNewLine - (Lenid + 1) characters, and the next piece
        ' starts just after the vbCr. For example, with "AB~X" and then a vbCr at position 5, the
        ' piece from position 1 is 3 characters long, "AB~". Text after the last vbCr is not
        ' stored, and the loop stops once Lenid passes the second-to-last character.
        Do While Lenid <= Len(FooterLine) - 1
            FindNewLine = InStr(Lenid, FooterLine, vbCr, vbBinaryCompare)

            If FindNewLine > 0 Then
                If Lenid = 1 Then
                    FunArr(FunLoop) = Mid(LTrim(RTrim(FooterLine)), Lenid, FindNewLine - (Lenid + 1))
                Else
                    FunArr(FunLoop) = Mid(LTrim(RTrim(FooterLine)), Lenid, FindNewLine - (Lenid + 1))
                End If
                Lenid = FindNewLine + 1
                FunLoop = FunLoop + 1
            Else
                Exit Do
            End If
        Loop

        'each field ends with tilde (~) and its parts are separated by comma (,)
        For i = 1 To FunLoop
            ' FunArr(FunLoop) is never filled, so the last pass of this loop gets an empty line
            ' and prints nothing. That extra pass is why the count at the end subtracts 2 from i.
            TempStr = FunArr(i)
            Lenid = Len(TempStr)
            Do
                j = 1
                ' Both counters are cleared once per pass over the line. So the counts
                ' gathered over the whole line decide at the end whether the line is
                ' repeated.
                OtherAdCount = 0
                ToutOtherAdCount = 0
                ' Fields are taken from j up to the next "~". When no "~" is left, j steps one
                ' character at a time until it reaches Lenid, so trailing text without a "~" is
                ' not read.
                Do While j < Lenid
                    X = InStr(j, TempStr, "~", vbBinaryCompare)
                    If X > 0 Then
                        ReadStr = Mid(TempStr, j, X - j)
                        j = X + 1

                        ' Each field has the form parameter,column,style,widthAlign, and the parse
                        ' relies on three commas being present. For example, "NETAMT,40,NL,12R"
                        ' gives ParaStr "NETAMT", TextLen 40, tstyle "NL", FL 12 and AlignStr "R".
                        CommanS = InStr(1, ReadStr, ",", vbBinaryCompare)
                        ParaStr = Mid(ReadStr, 1, CommanS - 1)

                        StartPos = CommanS + 1

                        CommanS = InStr(StartPos, ReadStr, ",", vbBinaryCompare)

                        ' TextLen is the column passed to TAB; the text is converted to Short when
                        ' it is assigned.
                        TextLen = Mid(ReadStr, StartPos, CommanS - StartPos)
                        StartPos = CommanS + 1

                        CommanS = InStr(StartPos, ReadStr, ",", vbBinaryCompare)
                        tstyle = Mid(ReadStr, StartPos, CommanS - StartPos)

                        StartPos = CommanS + 1
                        ' Len(ReadStr) - CommanS is exactly the length of the last piece. Val
                        ' reads only its leading digits, so FL ignores the alignment letter, and
                        ' AlignStr takes the last character. "12R" gives FL 12 and AlignStr "R";
                        ' "12" gives AlignStr "2", which is treated as left alignment.
                        FL = Val(Mid(ReadStr, StartPos, Len(ReadStr) - CommanS))
                        CT = Mid(ReadStr, StartPos, Len(ReadStr) - CommanS)
                        AlignStr = Right(CT, 1)
                        StartPos = CommanS + 1
                        PTempStr = ""
                        ' With fmtp equal to 1, ParaMeterValue is not called, so plain parameters
                        ' keep an empty value and the DSTCAL step below is also skipped. fmtp is 0
                        ' when the caller leaves it out.
                        If fmtp = 1 Then
                        Else
                            PTempStr = pmsModDos2.ParaMeterValue(ParaStr, FL, MyTempSale)
                        End If

                        ' These dash and line parameters keep the value from ParaMeterValue
                        ' unchanged. Naming them here keeps them out of the final Else, so they
                        ' are not searched for DSTCAL, RSINWORDS or AMTINWORDS and are not cut to
                        ' FL there; TextStyle still receives FL when they are printed.
                        If UCase(ParaStr) = "DASH" Then
                            PTempStr = PTempStr
                        ElseIf UCase(ParaStr) = "DDASH" Then
                            PTempStr = PTempStr
                        ElseIf UCase(ParaStr) = "GDASH" Then
                            PTempStr = PTempStr
                        ElseIf UCase(ParaStr) = "GDDASH" Then
                            PTempStr = PTempStr
                        ElseIf UCase(ParaStr) = "SLINE" Then
                            PTempStr = PTempStr
                        ElseIf UCase(ParaStr) = "SLINE1" Then
                            PTempStr = PTempStr
                        ElseIf UCase(ParaStr) = "SDASH" Then
                            PTempStr = PTempStr
                        ElseIf UCase(ParaStr) = "SDDASH" Then
                            PTempStr = PTempStr

                        ElseIf UCase(ParaStr) = "SCHEMEDISCOUNTTOTAL" Then
                            ' The scheme and trade discount totals come from the caller's
                            ' arguments rather than the database, and print with two decimals.
                            PTempStr = Format(SchDisc, "########0.00")

                        ElseIf UCase(ParaStr) = "TRADEDISCOUNTTOTAL" Then
                            PTempStr = Format(TradeDisc, "########0.00")

                        ElseIf UCase(ParaStr) = "GSTTAXSTRUCTUREHEADWITHON&TAX" Then
                            ' TaxSectionCount only records that a tax section ran. It changes the
                            ' final count only through the check that also tests ExtraLineCount.
                            TaxSectionCount = TaxSectionCount + 1
                            If RsGstTa.State = ADODB.ObjectStateEnum.adStateOpen Then RsGstTa.Close()
                            ' The temp4 rows for this invoice are summed. Amounts from string3
                            ' are printed as CGST tax, string1 as SGST tax and string2 as IGST
                            ' tax. The first "|PMS|" piece of string3 is summed into CgstSgstOnAmt, the
                            ' CGST and SGST taxable amount, and of string2 into IgstOnAmt, the
                            ' IGST taxable amount.
                            RsGstTa.Open("select string3, string1, string2 from temp4 where invno='" & Replace(MyTempSale.Fields("invno").Value & "", "'", "''") & "'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic)
                            rcgt2 = 0
                            CgstTaxTotal = 0
                            rcgt3 = 0
                            SgstTaxTotal = 0
                            rcgt1 = 0
                            IgstTaxTotal = 0
                            CgstSgstOnAmt = 0
                            IgstOnAmt = 0.0#
                            ' The totals are Variants summed through Val, so a non-numeric or
                            ' empty result from RG_ReturnGstTaxAmt adds 0.
                            Do Until RsGstTa.EOF

                                rcgt2 = pmsModDos2.RG_ReturnGstTaxAmt(RsGstTa.Fields("string3").Value)
                                rcgt3 = pmsModDos2.RG_ReturnGstTaxAmt(RsGstTa.Fields("string1").Value)
                                rcgt1 = pmsModDos2.RG_ReturnGstTaxAmt(RsGstTa.Fields("string2").Value)

                                CgstTaxTotal = Val(CgstTaxTotal) + Val(rcgt2)
                                SgstTaxTotal = Val(SgstTaxTotal) + Val(rcgt3)
                                IgstTaxTotal = Val(IgstTaxTotal) + Val(rcgt1)

                                ' Empty fields are skipped, so a row with no IGST part adds
                                ' nothing to IgstOnAmt and a row with no CGST part adds nothing to
                                ' CgstSgstOnAmt.
                                If RsGstTa.Fields("string2").Value <> "" Then
                                    ArrTempGST = Split(RsGstTa.Fields("string2").Value, "|PMS|")
                                    IgstOnAmt = IgstOnAmt + Val(ArrTempGST(0))
                                End If
                                If RsGstTa.Fields("string3").Value <> "" Then
                                    ArrTempCGST = Split(RsGstTa.Fields("string3").Value, "|PMS|")
                                    CgstSgstOnAmt = CgstSgstOnAmt + Val(ArrTempCGST(0))
                                End If
                                RsGstTa.MoveNext()
                            Loop

                            Pname = ""
                            GstPart = ""

                            ' Style "CL" allows a 120-column line and any other style allows 80.
                            ' Both GST branches size their text against this width.
                            If UCase(tstyle) = "CL" Then
                                Rsl = 120
                            Else
                                Rsl = 80
                            End If
                            ICnt = 0
                            ' The CGST and SGST lines both depend on the summed CGST tax being
                            ' above zero; IGST is tested on its own below.
                            If Val(CgstTaxTotal) > 0 Then
                                GstLine = "CGST ON " & Format(Val(CgstSgstOnAmt), "########0.00") & " TAX " & Format(Val(CgstTaxTotal), "########0.00")
                                GstLine = GstLine & ", SGST ON " & Format(Val(CgstSgstOnAmt), "########0.00") & " TAX " & Format(Val(SgstTaxTotal), "########0.00")

                                ' CGST and SGST share one line only if it fits between TextLen
                                ' and Rsl. For example, TextLen 10 and a 75-character line
                                ' give 85, which is over 80, so two lines are printed. Both
                                ' use CgstSgstOnAmt as the amount the tax is on.
                                If Len(GstLine) + TextLen <= Rsl Then
                                    ' On this single-line path the width given to TextStyle is
                                    ' what is left of Rsl after the text, while the two-line path
                                    ' below passes Rsl - TextLen. Each printed GST line adds one
                                    ' to ExtraLineCount.
                                    PrintStr = pmsModDos2.TextStyle(CStr(GstLine), tstyle, CShort(Rsl - Len(GstLine)))
                                    Print(1, TAB(TextLen), PrintStr)
                                    ExtraLineCount = ExtraLineCount + 1
                                Else
                                    Pname = "CGST ON " & Format(CgstSgstOnAmt, "########0.00") & " TAX " & Format(Val(CgstTaxTotal), "########0.00")
                                    ICnt = Rsl - TextLen
                                    PrintStr = pmsModDos2.TextStyle(CStr(Pname), tstyle, CShort(ICnt))
                                    Print(1, TAB(TextLen), PrintStr)
                                    ExtraLineCount = ExtraLineCount + 1
                                    ICnt = 0
                                    Pname = "SGST ON " & Format(CgstSgstOnAmt, "########0.00") & " TAX " & Format(Val(SgstTaxTotal), "########0.00")
                                    ICnt = Rsl - TextLen
                                    PrintStr = pmsModDos2.TextStyle(CStr(Pname), tstyle, CShort(ICnt))
                                    Print(1, TAB(TextLen), PrintStr)
                                    ExtraLineCount = ExtraLineCount + 1
                                End If
                            End If
                            If IgstTaxTotal > 0 Then
                                ' IGST is printed on its own line with the IgstOnAmt total as the
                                ' amount it is on.
                                Pname = "IGST ON " & Format(IgstOnAmt, "########0.00") & " TAX " & Format(Val(IgstTaxTotal), "########0.00")
                                ICnt = Rsl - TextLen
                                PrintStr = pmsModDos2.TextStyle(CStr(Pname), tstyle, CShort(ICnt))
                                Print(1, TAB(TextLen), PrintStr)
                                ExtraLineCount = ExtraLineCount + 1
                            End If

                        ElseIf UCase(ParaStr) = "GSTTAXHEADWITHON&TAX" Then
                            TaxSectionCount = TaxSectionCount + 1
                            TaxStr = ""

                            ' Slots run from 1 to UBound(Arr2), so slot 0 never prints. Each slot
                            ' with a positive Arr2 value adds "name On amount Tax tax" to one
                            ' comma-separated string. For example, party "ABC" with 1000 and 50
                            ' gives "ABC On 1000.00 Tax 50.00" when IntimationType is 1 or less,
                            ' and "ADD ABC ON AMOUNT 1000.00 Tax 50.00" when it is above 1.
                            J1 = UBound(Arr2)
                            For k = 1 To J1
                                If Arr2(k) > 0 Then
                                    DiscountCount = DiscountCount + 1
                                    If RsGstTa.State = ADODB.ObjectStateEnum.adStateOpen Then RsGstTa.Close()
                                    ' One party query runs per slot, and the name is cut to its
                                    ' first 10 characters. The pcode is built with Val, so a
                                    ' non-numeric code becomes 0.
                                    RsGstTa.Open("select pname from party where pcode=" & Val(Arr(k)), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic)
                                    If Mytable900.Fields("IntimationType").Value > 1 Then
                                        Pname = "ADD " & Mid(RsGstTa.Fields("pname").Value, 1, 10)
                                    Else
                                        Pname = Mid(RsGstTa.Fields("pname").Value, 1, 10)
                                    End If
                                    If Mytable900.Fields("IntimationType").Value > 1 Then
                                        PTempStr = Pname + " ON AMOUNT " + Format(Val(Arr2(k)), "########0.00")
                                    Else
                                        PTempStr = Pname + " On " + Format(Val(Arr2(k)), "########0.00")
                                    End If
                                    If TaxStr = "" Then
                                        TaxStr = PTempStr & " Tax " & Format(Arr3(k), "#########0.00")
                                    Else
                                        TaxStr = TaxStr & ", " & PTempStr & " Tax " & Format(Arr3(k), "#########0.00")
                                    End If

                                End If
                            Next

                            ManyLine = 0
                            ' ManyLine is the number of FL-wide lines needed. It is rounded up by
                            ' cutting its text at the decimal point and adding 1. A 95-character
                            ' string with FL 40 gives 2.375, which becomes 3; exactly 80
                            ' characters gives 2, which has no point and stays 2. An empty TaxStr
                            ' gives 0 and prints nothing.
                            ManyLine = Len(TaxStr) / FL

                            M1 = 0
                            pv1 = ""
                            M1 = InStr(CStr(ManyLine), ".", vbBinaryCompare)
                            If M1 > 0 Then
                                pv1 = Mid(CStr(ManyLine), 1, M1 - 1)
                                ManyLine = Val(pv1) + 1
                            End If

                            tpos = 1
                            For mnl = 1 To ManyLine
                                ExtraLineCount = ExtraLineCount + 1
                                ' Each line prints the next FL characters at the same column, so a
                                ' name or number can be split across two lines.
                                tmt = Mid(TaxStr, tpos, FL)
                                PrintStr = pmsModDos2.TextStyle(tmt, tstyle, FL)
                                tpos = tpos + FL
                                Print(1, TAB(TextLen), PrintStr)
                            Next mnl

                        ElseIf UCase(ParaStr) = "HSNSUMMARY" Then
                            TaxSectionCount = TaxSectionCount + 1
                            Dim TotHsnUsed As Short
                            ' The HSN summary prints its own lines, and its return value is added
                            ' as the number of lines it used. Here tstyle is passed as a number,
                            ' not as a style name.
                            TotHsnUsed = RG_Invoice_HSNSummary(CStr(MyTempSale.Fields("invno").Value), CStr(Mytable900.Fields("recordname").Value), CShort(Val(tstyle)))
                            ExtraLineCount = ExtraLineCount + TotHsnUsed

                        ElseIf UCase(ParaStr) = "TAXDETAILHEADWITHON&TOT" Then
                            TaxSectionCount = TaxSectionCount + 1
                            ' This is the only section that resets tottaxtotalamount and
                            ' DiscountCount.
                            tottaxtotalamount = 0
                            DiscountCount = 0
                            J1 = UBound(Arr2)
                            For k = 1 To J1

                                If Arr2(k) > 0 Then
                                    DiscountCount = DiscountCount + 1
                                    If RsGstTa.State = ADODB.ObjectStateEnum.adStateOpen Then RsGstTa.Close()
                                    RsGstTa.Open("select pname from party where pcode=" & Val(Arr(k)), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic)
                                    If Mytable900.Fields("IntimationType").Value > 1 Then
                                        Pname = "ADD " & Mid(RsGstTa.Fields("pname").Value, 1, 10)
                                    Else
                                        Pname = Mid(RsGstTa.Fields("pname").Value, 1, 10)
                                    End If
                                    If Mytable900.Fields("IntimationType").Value > 1 Then
                                        PTempStr = Pname + " ON AMOUNT " + Format(Val(Arr2(k)), "########0.00")
                                    Else
                                        PTempStr = Pname + " On " + Format(Val(Arr2(k)), "########0.00")
                                    End If
                                    ' The label is cut to FL and printed at TextLen. The tax
                                    ' amount follows on the same printed line at the taxtotalcol
                                    ' column of Mytable900, and each slot counts as one extra
                                    ' line.
                                    PTempStr = Mid(PTempStr, 1, FL)
                                    PrintStr = pmsModDos2.TextStyle(PTempStr, tstyle, FL)
                                    Print(1, TAB(TextLen), PrintStr)

                                    PTempStr = Format(Arr3(k), "#########0.00")
                                    PTempStr = Mid(PTempStr, 1, FL)
                                    ' Tax amounts are styled "NR" in 12 columns whatever the
                                    ' field's own style is, so every tax detail section lines up
                                    ' in the same column.
                                    PrintStr = pmsModDos2.TextStyle(PTempStr, "NR", 12)
                                    TotTaxtotalcol = Mytable900.Fields("taxtotalcol").Value
                                    Print(1, TAB(TotTaxtotalcol), PrintStr)
                                    ExtraLineCount = ExtraLineCount + 1

                                    If Mytable900.Fields("SubTotalTax").Value = True Then
                                        ' DiscountCount is reset at the start of this section.
                                        ' Only the first tax printed in this section seeds
                                        ' the running total, either from
                                        ' IntimationPrintName when it is non-zero or from the
                                        ' invoice total.
                                        If DiscountCount = 1 Then
                                            If Val(Mytable900.Fields("IntimationPrintName").Value) <> 0 Then
                                                tottaxtotalamount = Val(Mytable900.Fields("IntimationPrintName").Value)
                                            Else
                                                tottaxtotalamount = MyTempSale.Fields("total").Value
                                            End If
                                        End If

                                        ' Adding the formatted tax string depends on Variant
                                        ' conversion to a number. For example, a seed of 1000 with
                                        ' taxes of 50 and 30 prints 1050.00 and then 1080.00, each
                                        ' under a 12-dash rule.
                                        tottaxtotalamount = tottaxtotalamount + Format(Arr3(k), "#########0.00")
                                        ' The dash rule and the subtotal each count as one more
                                        ' line in ExtraLineCount.
                                        PTempStr = New String("-"c, 12)
                                        PrintStr = pmsModDos2.TextStyle(PTempStr, "NR", 12)
                                        TotTaxtotalcol = Mytable900.Fields("taxtotalcol").Value
                                        tx = pmsModDos2.TextStyle(" ", "NL", 1)
                                        Print(1, TAB(1), tx, TAB(TotTaxtotalcol), PrintStr)
                                        ExtraLineCount = ExtraLineCount + 1

                                        PTempStr = Format(tottaxtotalamount, "#########0.00")
                                        PrintStr = pmsModDos2.TextStyle(PTempStr, "NR", 12)
                                        tx = pmsModDos2.TextStyle(" ", "NL", 1)
                                        TotTaxtotalcol = Mytable900.Fields("taxtotalcol").Value
                                        Print(1, TAB(1), tx, TAB(TotTaxtotalcol), PrintStr)
                                        ExtraLineCount = ExtraLineCount + 1
                                    End If
                                End If
                            Next
                            ' After the loop PTempStr holds the last subtotal printed, and it is
                            ' stored in IntimationPrintName so that a later section can continue
                            ' from it.
                            If Mytable900.Fields("SubTotalTax").Value = True Then
                                GlobalConnection.Execute("update distributionparameter set IntimationPrintName='" & Replace(PTempStr, "'", "''") & "' where recordname='" & Replace(Mytable900.Fields("recordname").Value & "", "'", "''") & "' ")
                            End If
                            ' The section has printed its own lines, so the shared printing step
                            ' and the subtotal step after the Else chain are skipped.
                            GoTo NextPara

                        ElseIf UCase(ParaStr) = "TAXDETAILHEAD&TOT" Then
                            TaxSectionCount = TaxSectionCount + 1
                            ' Works like the section above but without the on-amount text and
                            ' without subtotals: each slot from 1 to UBound(Arr2) prints the party
                            ' name and its tax.
                            J1 = UBound(Arr2)
                            For k = 1 To J1
                                If Arr2(k) > 0 Then
                                    DiscountCount = DiscountCount + 1
                                    If RsGstTa.State = ADODB.ObjectStateEnum.adStateOpen Then RsGstTa.Close()
                                    RsGstTa.Open("select pname from party where pcode=" & Val(Arr(k)), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic)
                                    Pname = Mid(RsGstTa.Fields("pname").Value, 1, 10)

                                    PTempStr = Pname
                                    PTempStr = Mid(PTempStr, 1, FL)
                                    PrintStr = pmsModDos2.TextStyle(PTempStr, tstyle, FL)
                                    Print(1, TAB(TextLen), PrintStr)

                                    PTempStr = Format(Arr3(k), "#########0.00")
                                    PTempStr = Mid(PTempStr, 1, FL)
                                    PrintStr = pmsModDos2.TextStyle(PTempStr, "NR", 12)
                                    TotTaxtotalcol = Mytable900.Fields("taxtotalcol").Value
                                    Print(1, TAB(TotTaxtotalcol), PrintStr)
                                    ExtraLineCount = ExtraLineCount + 1

                                End If
                            Next
                            GoTo NextPara

                        ElseIf UCase(ParaStr) = "TAXDETAILHEADWITHON" Then
                            TaxSectionCount = TaxSectionCount + 1
                            J1 = UBound(Arr2)
                            ' This section and TAXDETAILHEAD stop at UBound(Arr2) - 1. The last
                            ' slot is printed only by the TOTTAXDETAIL sections, which handle that
                            ' slot alone.
                            For k = 1 To J1 - 1
                                If Arr2(k) > 0 Then
                                    DiscountCount = DiscountCount + 1
                                    If RsGstTa.State = ADODB.ObjectStateEnum.adStateOpen Then RsGstTa.Close()
                                    RsGstTa.Open("select pname from party where pcode=" & Val(Arr(k)), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic)
                                    Pname = Mid(RsGstTa.Fields("pname").Value, 1, 10)
                                    PTempStr = Pname + " On " + Format(Val(Arr2(k)), "########0.00")
                                    PTempStr = Mid(PTempStr, 1, FL)
                                    PrintStr = pmsModDos2.TextStyle(PTempStr, tstyle, FL)
                                    Print(1, TAB(TextLen), PrintStr)

                                    PTempStr = Format(Arr3(k), "#########0.00")
                                    PTempStr = Mid(PTempStr, 1, FL)
                                    PrintStr = pmsModDos2.TextStyle(PTempStr, "NR", 12)
                                    TotTaxtotalcol = Mytable900.Fields("taxtotalcol").Value
                                    Print(1, TAB(TotTaxtotalcol), PrintStr)
                                    ExtraLineCount = ExtraLineCount + 1

                                End If
                            Next
                            GoTo NextPara

                        ElseIf UCase(ParaStr) = "TOTTAXDETAILHEADWITHON" Then
                            TaxSectionCount = TaxSectionCount + 1
                            J1 = UBound(Arr2)
                            ' Only the last slot, UBound(Arr2), is printed, with its on amount;
                            ' nothing prints when its Arr2 value is zero or less.
                            k = J1
                            If Arr2(k) > 0 Then
                                DiscountCount = DiscountCount + 1
                                If RsGstTa.State = ADODB.ObjectStateEnum.adStateOpen Then RsGstTa.Close()
                                RsGstTa.Open("select pname from party where pcode=" & Val(Arr(k)), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic)
                                Pname = Mid(RsGstTa.Fields("pname").Value, 1, 10)
                                PTempStr = Pname + " On " + Format(Val(Arr2(k)), "########0.00")
                                PTempStr = Mid(PTempStr, 1, FL)
                                PrintStr = pmsModDos2.TextStyle(PTempStr, tstyle, FL)
                                Print(1, TAB(TextLen), PrintStr)

                                PTempStr = Format(Arr3(k), "#########0.00")
                                PTempStr = Mid(PTempStr, 1, FL)
                                PrintStr = pmsModDos2.TextStyle(PTempStr, "NR", 12)
                                TotTaxtotalcol = Mytable900.Fields("taxtotalcol").Value
                                Print(1, TAB(TotTaxtotalcol), PrintStr)
                                ExtraLineCount = ExtraLineCount + 1

                            End If
                            GoTo NextPara

                        ElseIf UCase(ParaStr) = "TAXDETAILHEAD" Then
                            TaxSectionCount = TaxSectionCount + 1
                            J1 = UBound(Arr2)
                            ' Prints names only, for slots 1 to UBound(Arr2) - 1.
                            For k = 1 To J1 - 1
                                If Arr2(k) > 0 Then
                                    DiscountCount = DiscountCount + 1
                                    If RsGstTa.State = ADODB.ObjectStateEnum.adStateOpen Then RsGstTa.Close()
                                    RsGstTa.Open("select pname from party where pcode=" & Val(Arr(k)), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic)
                                    Pname = Mid(RsGstTa.Fields("pname").Value, 1, 10)
                                    PTempStr = Pname
                                    PTempStr = Mid(PTempStr, 1, FL)
                                    PrintStr = pmsModDos2.TextStyle(PTempStr, tstyle, FL)
                                    Print(1, TAB(TextLen), PrintStr)

                                    PTempStr = Format(Arr3(k), "#########0.00")
                                    PTempStr = Mid(PTempStr, 1, FL)
                                    PrintStr = pmsModDos2.TextStyle(PTempStr, "NR", 12)
                                    TotTaxtotalcol = Mytable900.Fields("taxtotalcol").Value
                                    Print(1, TAB(TotTaxtotalcol), PrintStr)
                                    ExtraLineCount = ExtraLineCount + 1

                                End If
                            Next
                            GoTo NextPara

                        ElseIf UCase(ParaStr) = "TOTTAXDETAILHEAD" Then
                            TaxSectionCount = TaxSectionCount + 1
                            J1 = UBound(Arr2)
                            ' Prints the last slot only, with the name but without the on amount.
                            k = J1
                            If Arr2(k) > 0 Then
                                DiscountCount = DiscountCount + 1
                                If RsGstTa.State = ADODB.ObjectStateEnum.adStateOpen Then RsGstTa.Close()
                                RsGstTa.Open("select pname from party where pcode=" & Val(Arr(k)), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic)
                                Pname = Mid(RsGstTa.Fields("pname").Value, 1, 10)
                                PTempStr = Pname
                                PTempStr = Mid(PTempStr, 1, FL)
                                PrintStr = pmsModDos2.TextStyle(PTempStr, tstyle, FL)
                                Print(1, TAB(TextLen), PrintStr)

                                PTempStr = Format(Arr3(k), "#########0.00")
                                PTempStr = Mid(PTempStr, 1, FL)
                                PrintStr = pmsModDos2.TextStyle(PTempStr, "NR", 12)
                                TotTaxtotalcol = Mytable900.Fields("taxtotalcol").Value
                                Print(1, TAB(TotTaxtotalcol), PrintStr)
                                ExtraLineCount = ExtraLineCount + 1

                            End If
                            GoTo NextPara

                        ElseIf UCase(ParaStr) = "THREEDISCOUNT" Then

                            ' Runs once per discount up to Dispop. With Dispop at 0 nothing
                            ' prints, and the subtotal store after the loop is skipped.
                            For QQ = 1 To Dispop
                                ' Builds the name of the Mytable900 column that holds each
                                ' discount's label; for example, QQ = 2 gives "discount2print".
                                ' LTrim removes the space that Str puts before a positive number.
                                TempDis = "discount" & LTrim(Str(QQ)) & "print"

                                If Mytable900.Fields("IntimationType").Value > 1 Then
                                    Pname = "LESS " & LTrim(RTrim(Mytable900.Fields(TempDis).Value))
                                Else
                                    Pname = LTrim(RTrim(Mytable900.Fields(TempDis).Value))
                                End If
                                ' The discount1printon and discount1printper flags decide the text
                                ' for every QQ: "on" adds the amount the discount is on, and "per"
                                ' adds the rate. For example, a rate of 5 on 1000 with both flags
                                ' set gives "CASH 5% On 1000.00", or "LESS CASH 5% ON AMOUNT
                                ' 1000.00" when IntimationType is above 1.
                                If Mytable900.Fields("discount1printon").Value = True Then
                                    If Mytable900.Fields("discount1printper").Value = True Then
                                        If Mytable900.Fields("IntimationType").Value > 1 Then
                                            PTempStr = Pname + " " + LTrim(RTrim(Str(DisArr(QQ)))) + "% ON AMOUNT " + Format(LTrim(Str(DisArr2(QQ))), "#######0.00")
                                        Else
                                            PTempStr = Pname + " " + LTrim(RTrim(Str(DisArr(QQ)))) + "% On " + Format(LTrim(Str(DisArr2(QQ))), "#######0.00")
                                        End If
                                    Else
                                        PTempStr = Pname + " On " + Format(LTrim(Str(DisArr2(QQ))), "#######0.00")
                                    End If
                                Else
                                    If Mytable900.Fields("discount1printper").Value = True Then
                                        PTempStr = Pname + " " + LTrim(RTrim(Str(DisArr(QQ)))) + "% "
                                    Else
                                        PTempStr = Pname
                                    End If
                                End If
                                ' Each discount line beyond the first adds one line through
                                ' DiscountCnt, not through ExtraLineCount.
                                DiscountCnt = DiscountCnt + 1

                                PTempStr = Mid(PTempStr, 1, FL)
                                PrintStr = pmsModDos2.TextStyle(PTempStr, tstyle, FL)
                                Print(1, TAB(TextLen), PrintStr)

                                'added for single case display.
                                PTempStr = Format(DisArr3(QQ), "##########0.00")
                                PTempStr = Mid(PTempStr, 1, FL)
                                PrintStr = pmsModDos2.TextStyle(PTempStr, "NR", 12)
                                ' The discount amount goes on the same printed line at
                                ' taxtotalcol, right-aligned in 12 columns.
                                TotTaxtotalcol = Mytable900.Fields("taxtotalcol").Value
                                Print(1, TAB(TotTaxtotalcol), PrintStr)

                                ' With SubTotalProdDiscount on, a dash rule and a running total
                                ' follow each discount, and each adds two to ExtraLineCount. The
                                ' first discount starts from IntimationPrintName when that is
                                ' non-zero, otherwise from the invoice total, and each discount is
                                ' subtracted: a total of 1000 with discounts of 50 and 20 prints
                                ' 950.00 and then 930.00.
                                If Mytable900.Fields("SubTotalProdDiscount").Value = True Then
                                    PTempStr = New String("-"c, 12)
                                    PrintStr = pmsModDos2.TextStyle(PTempStr, "NR", 12)
                                    TotTaxtotalcol = Mytable900.Fields("taxtotalcol").Value
                                    tx = pmsModDos2.TextStyle(" ", "NL", 1)
                                    Print(1, TAB(1), tx, TAB(TotTaxtotalcol), PrintStr)
                                    ExtraLineCount = ExtraLineCount + 1
                                    ' The running total is seeded by checking QQ = 1, so the first
                                    ' discount of the loop always restarts it.
                                    If QQ = 1 Then
                                        If Val(Mytable900.Fields("IntimationPrintName").Value) <> 0 Then
                                            tottaxtotalamount = Format(Val(Mytable900.Fields("IntimationPrintName").Value) - DisArr3(QQ), "#########0.00")
                                        Else
                                            tottaxtotalamount = Format(MyTempSale.Fields("total").Value - DisArr3(QQ), "#########0.00")
                                        End If
                                        PTempStr = tottaxtotalamount
                                    Else
                                        tottaxtotalamount = Format(tottaxtotalamount - DisArr3(QQ), "#######0.00")
                                        PTempStr = tottaxtotalamount
                                    End If
                                    PrintStr = pmsModDos2.TextStyle(PTempStr, "NR", 12)
                                    TotTaxtotalcol = Mytable900.Fields("taxtotalcol").Value
                                    Print(1, TAB(1), tx, TAB(TotTaxtotalcol), PrintStr)
                                    ExtraLineCount = ExtraLineCount + 1
                                End If
                            Next QQ
                            ' When SubTotalTax is on and at least one discount ran, the last
                            ' PTempStr value is stored in IntimationPrintName for the sections
                            ' that follow.
                            If Mytable900.Fields("SubTotalTax").Value = True Then
                                If Dispop > 0 Then
                                    GlobalConnection.Execute("update distributionparameter set IntimationPrintName='" & Replace(PTempStr, "'", "''") & "' where recordname='" & Replace(Mytable900.Fields("recordname").Value & "", "'", "''") & "' ")
                                End If
                            End If
                            GoTo NextPara

                        ElseIf UCase(ParaStr) = "SALEPRINTCOMPAMT" Then
                            ' Each of these parameters gets its value from a helper that is passed
                            ' the invoice row. The value then goes through the shared printing
                            ' step with the field's column, style and width.
                            PTempStr = SalePrintCompAmt(MyTempSale)
                        ElseIf UCase(ParaStr) = "SALEPRINTGROUPAMT" Then
                            PTempStr = SalePrintGroupAmt(MyTempSale)

                        ElseIf UCase(ParaStr) = "SALEPRINTCOMPAMTWTAX" Then
                            PTempStr = SalePrintCompAmtWTax(MyTempSale)

                        ElseIf UCase(ParaStr) = "SALEPRINTGROUPAMTWTAX" Then
                            PTempStr = SalePrintGroupAmtWTax(MyTempSale)

                        ElseIf UCase(ParaStr) = "SALEPRINTMRPTOTAL" Then
                            PTempStr = SalePrintMrpTotal(MyTempSale)

                        ElseIf UCase(ParaStr) = "SALEPRINTMRPTOTALWITHFREE" Then
                            PTempStr = SalePrintMrpTotalWithFree(MyTempSale)

                        ElseIf UCase(ParaStr) = "TOUTPRINTMRPTOTAL" Then
                            PTempStr = ToutPrintMrpTotal(MyTempSale)

                        ElseIf UCase(ParaStr) = "TOUTPRINTMRPTOTALWITHFREE" Then
                            PTempStr = ToutPrintMrpTotalWithFree(MyTempSale)

                        ElseIf UCase(ParaStr) = "SALEPRINTDISCOUNTTOTAL" Then
                            PTempStr = SalePrintDiscountTotal(MyTempSale)

                        ElseIf UCase(ParaStr) = "SALEPRINTDISFORNETTOTAL" Then
                            PTempStr = SalePrintDisForNetTotal(MyTempSale)

                        ElseIf UCase(ParaStr) = "SALEPRINTDISCOUNTRSTOTAL" Then
                            PTempStr = SalePrintDiscountRsTotal(MyTempSale)

                        ElseIf UCase(ParaStr) = "SALEPRINTMRPTOTALFREE" Then
                            PTempStr = SalePrintMrpTotalFree(MyTempSale)

                        ElseIf UCase(ParaStr) = "SALEPRINTSALETOTALFREE" Then
                            PTempStr = SalePrintSaleTotalFree(MyTempSale)

                        ElseIf UCase(ParaStr) = "TOUTPRINTMRPTOTALFREE" Then
                            PTempStr = ToutPrintMrpTotalFree(MyTempSale)

                        ElseIf UCase(ParaStr) = "TOUTPRINTSALETOTALFREE" Then
                            PTempStr = ToutPrintSaleTotalFree(MyTempSale)

                        ElseIf UCase(ParaStr) = "REPLACEINPRINTMRPTOTAL" Then
                            PTempStr = ReplaceInPrintMrpTotal(MyTempSale)

                        ElseIf UCase(ParaStr) = "REPLACEINPRINTMRPTOTALWITHFREE" Then
                            PTempStr = ReplaceInPrintMrpTotalWithFree(MyTempSale)

                        ElseIf UCase(ParaStr) = "REPLACEINPRINTMRPTOTALFREE" Then
                            PTempStr = ReplaceInPrintMrpTotalFree(MyTempSale)

                        ElseIf UCase(ParaStr) = "REPLACEOUTPRINTMRPTOTAL" Then
                            PTempStr = ReplaceOutPrintMrpTotal(MyTempSale)

                        ElseIf UCase(ParaStr) = "REPLACEOUTPRINTMRPTOTALWITHFREE" Then
                            PTempStr = ReplaceOutPrintMrpTotalWithFree(MyTempSale)

                        ElseIf UCase(ParaStr) = "REPLACEOUTPRINTMRPTOTALFREE" Then
                            PTempStr = ReplaceOutPrintMrpTotalFree(MyTempSale)

                        ElseIf UCase(ParaStr) = "SALEPRINTCASESTOTAL" Then
                            PTempStr = SalePrintCasesTotal(MyTempSale)

                        ElseIf UCase(ParaStr) = "TOUTPRINTCASESTOTAL" Then
                            PTempStr = ToutPrintCasesTotal(MyTempSale)

                        ElseIf UCase(ParaStr) = "SALEADJUSTMENTPRINT" Then
                            PTempStr = SaleAdjustmentPrint(MyTempSale)
                        ElseIf UCase(ParaStr) = "TOUTADJUSTMENTPRINT" Then
                            PTempStr = ToutAdjustmentPrint(MyTempSale)

                        ElseIf UCase(ParaStr) = "CREDITADJUSTMENTPRINT" Then
                            PTempStr = CreditAdjustmentPrint(MyTempSale)

                        ElseIf UCase(ParaStr) = "SALEEXTRAADJ" Then
                            PTempStr = SaleExtraAdj(MyTempSale)
                        ElseIf UCase(ParaStr) = "TOUTEXTRAADJ" Then
                            PTempStr = ToutExtraAdj(MyTempSale)

                        ElseIf UCase(ParaStr) = "SALEPRINTTRATETOTAL" Then
                            PTempStr = SalePrintTRateTotal(MyTempSale)

                        ElseIf UCase(ParaStr) = "SALEPRINTTRATETOTALFREE" Then
                            PTempStr = SalePrintTRateTotalFree(MyTempSale)

                        ElseIf UCase(ParaStr) = "SALEPRINTTRATETOTALWITHFREE" Then
                            PTempStr = SalePrintTRateTotalWithFree(MyTempSale)

                        ElseIf UCase(ParaStr) = "PACKINGSLIPPRINTTRATETOTAL" Then
                            PTempStr = PackingSlipPrintTRateTotal(MyTempSale)

                        ElseIf UCase(ParaStr) = "PACKINGSLIPPRINTTRATETOTALFREE" Then
                            PTempStr = PackingSlipPrintTRateTotalFree(MyTempSale)

                        ElseIf UCase(ParaStr) = "PACKINGSLIPPRINTTRATETOTALWITHFREE" Then
                            PTempStr = PackingSlipPrintTRateTotalWithFree(MyTempSale)

                        ElseIf UCase(ParaStr) = "PACKINGSLIPPRINTMRPTOTAL" Then
                            PTempStr = PackingSlipPrintMrpTotal(MyTempSale)

                        ElseIf UCase(ParaStr) = "PACKINGSLIPPRINTMRPTOTALWITHFREE" Then
                            PTempStr = PackingSlipPrintMrpTotalWithFree(MyTempSale)

                        ElseIf UCase(ParaStr) = "PACKINGSLIPPRINTMRPTOTALFREE" Then
                            PTempStr = PackingSlipPrintMrpTotalFree(MyTempSale)

                        ElseIf UCase(ParaStr) = "SALEMRPTOTAL" Then
                            PTempStr = SaleMrpTotal(MyTempSale)
                        ElseIf UCase(ParaStr) = "SALEMRPTOTALFREE" Then
                            PTempStr = SaleMrpTotalFree(MyTempSale)
                        ElseIf UCase(ParaStr) = "SALEMRPTOTALWITHFREE" Then
                            PTempStr = SaleMrpTotalWithFree(MyTempSale)

                        ElseIf UCase(ParaStr) = "PACKINGSLIPMRPTOTAL" Then
                            PTempStr = PackingSlipMrpTotal(MyTempSale)

                        ElseIf UCase(ParaStr) = "PACKINGSLIPMRPTOTALFREE" Then
                            PTempStr = PackingSlipMrpTotalFree(MyTempSale)

                        ElseIf UCase(ParaStr) = "PACKINGSLIPMRPTOTALWITHFREE" Then
                            PTempStr = PackingSlipMrpTotalWithFree(MyTempSale)

                        ElseIf UCase(ParaStr) = "TRANSFEROUTMRPTOTAL" Then
                            PTempStr = TransferOutMrpTotal(MyTempSale)

                        ElseIf UCase(ParaStr) = "TRANSFEROUTMRPTOTALFREE" Then
                            PTempStr = TransferOutMrpTotalFree(MyTempSale)

                        ElseIf UCase(ParaStr) = "TRANSFEROUTMRPTOTALWITHFREE" Then
                            PTempStr = TransferOutMrpTotalWithFree(MyTempSale)

                        ElseIf UCase(ParaStr) = "SALEONAMTTOTAL" Then
                            PTempStr = SaleOnAmtTotal(MyTempSale)

                        ElseIf UCase(ParaStr) = "SALEONAMTTOTALFREE" Then
                            PTempStr = SaleOnAmtTotalFree(MyTempSale)

                        ElseIf UCase(ParaStr) = "SALEONAMTTOTALTAX" Then
                            PTempStr = SaleOnAmtTotalTax(MyTempSale)

                        ElseIf UCase(ParaStr) = "SALEONAMTTOTALTAXFREE" Then
                            PTempStr = SaleOnAmtTotalTaxFree(MyTempSale)

                        ElseIf UCase(ParaStr) = "TRANSFEROUTONAMTTOTAL" Then
                            PTempStr = TransferoutOnAmtTotal(MyTempSale)

                        ElseIf UCase(ParaStr) = "TRANSFEROUTONAMTTOTALFREE" Then
                            PTempStr = TransferoutOnAmtTotalFree(MyTempSale)

                        ElseIf UCase(ParaStr) = "TRANSFEROUTONAMTTOTALTAX" Then
                            PTempStr = TransferoutOnAmtTotalTax(MyTempSale)
                        ElseIf UCase(ParaStr) = "TRANSFEROUTONAMTTOTALTAXFREE" Then
                            PTempStr = TransferoutOnAmtTotalTaxFree(MyTempSale)

                        ElseIf UCase(ParaStr) = "SALEDISTOTALFREE" Then
                            PTempStr = SaleDisTotalFree(MyTempSale)

                        ElseIf UCase(ParaStr) = "SALEFREEONAMT" Then
                            PTempStr = SaleFreeOnAmt(MyTempSale)

                        ElseIf UCase(ParaStr) = "TRANSFEROUTFREEONAMT" Then
                            PTempStr = TransferoutFreeOnAmt(MyTempSale)

                        ElseIf UCase(ParaStr) = "SALERPLTOTAL" Then
                            PTempStr = SaleRplTotal(MyTempSale)
                        ElseIf UCase(ParaStr) = "SALERPLTOTALMRP" Then
                            PTempStr = SaleRplTotalMrp(MyTempSale)
                        ElseIf UCase(ParaStr) = "SALEPRINTGODOWNQTY" Then
                            ' SalePrintGodownQty is given the column, the numeric style, the width
                            ' and the invoice number, and does its own printing. The shared
                            ' printing step is skipped, and nothing is added to ExtraLineCount
                            ' here.
                            SalePrintGodownQty(TextLen, CShort(Val(tstyle)), FL, CStr(MyTempSale.Fields("invno").Value))
                            GoTo NextPara

                        ElseIf UCase(ParaStr) = "ADJUSTMIDSPACE" Then
                            ' MidHpg is PAGELENGTH minus the body lines in InvLineSpace and
                            ' FOOTERSIZE. With a page length of 72, 40 body lines and a footer
                            ' size of 20 it is 12, and MidHpg + 1, that is 13, blank lines are
                            ' written with PrintLine. MidHpg itself is added to the returned count
                            ' at the end.
                            MidHpg = 0
                            MTotalLine = 0
                            MidExtraLine = 0
                            MTotalLine = FunLoop - 2

                            If OtherAdjAcno > 0 Then
                                MTotalLine = MTotalLine + OtherAdjAcno
                            End If
                            If DiscountCnt > 0 Then
                                MTotalLine = MTotalLine + DiscountCnt
                            End If

                            If TaxSectionCount > 0 And ExtraLineCount <= 0 Then
                                MidExtraLine = MTotalLine + (ExtraLineCount - 1)
                            ElseIf ExtraLineCount > 0 Then
                                MidExtraLine = MTotalLine + (ExtraLineCount - 1)
                            Else
                                MidExtraLine = MTotalLine
                            End If
                            ' InvLineSpace is 0 when the caller leaves it out, so the gap is then
                            ' the page length minus the footer size.
                            MidHpg = Mytable900.Fields("PAGELENGTH").Value - (Val(InvLineSpace) + Mytable900.Fields("FOOTERSIZE").Value)
                            For SpaceLine = 1 To MidHpg + 1
                                PrintLine(1, TAB(1), " ")
                            Next SpaceLine
                            GoTo NextPara

                        ElseIf UCase(ParaStr) = "SALEOTHERADJACCOUNT" Then
                            ' Each SALEOTHERADJ parameter reads the current RsAdj row. When a row
                            ' is there, it raises OtherAdCount so that the line is printed again
                            ' for the next row; once RsAdj is at EOF, a single space prints
                            ' instead.
                            If Not RsAdj.EOF Then
                                PartChk = ""
                                bpcode = 0
                                bpcode = RsAdj.Fields("pcode").Value
                                If RsAcNa.State = ADODB.ObjectStateEnum.adStateOpen Then RsAcNa.Close()
                                ' The party name is looked up by pcode; with no match, PartChk
                                ' stays empty.
                                RsAcNa.Open("select party.pname from party where pcode=" & LTrim(Str(bpcode)), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic)

                                If RsAcNa.RecordCount > 0 Then
                                    PartChk = RsAcNa.Fields("pname").Value
                                End If

                                ' When IntimationType is above 1 the name gets one leading space,
                                ' whatever the sign of onamountper.
                                If Mytable900.Fields("IntimationType").Value > 1 Then
                                    If RsAdj.Fields("onamountper").Value >= 0 Then
                                        PTempStr = " " & PartChk
                                    Else
                                        PTempStr = " " & PartChk
                                    End If
                                Else
                                    PTempStr = PartChk
                                End If

                                OtherAdCount = OtherAdCount + 1
                            Else
                                PTempStr = " "
                            End If
                        ElseIf UCase(ParaStr) = "SALEOTHERADJONAMOUNT" Then
                            If Not RsAdj.EOF Then
                                ' A zero on amount prints blank, but the row is still counted.
                                If RsAdj.Fields("onamount").Value <> 0 Then
                                    PTempStr = Format(RsAdj.Fields("onamount").Value, "#########0.00")
                                Else
                                    PTempStr = " "
                                End If
                                OtherAdCount = OtherAdCount + 1
                            Else
                                PTempStr = " "

                            End If
                        ElseIf UCase(ParaStr) = "SALEOTHERADJONAMOUNTPER" Then
                            If Not RsAdj.EOF Then
                                If RsAdj.Fields("onamountper").Value <> 0 Then
                                    SPCT = ""

                                    ' When IntimationType is above 0, a negative percent is shown
                                    ' without its sign and formatted "#0.0#", so -2.5 prints
                                    ' "2.5%" and -2 prints "2.0%". Positive values print as Str
                                    ' gives them, for example "2%".
                                    If Mytable900.Fields("IntimationType").Value > 0 Then
                                        If RsAdj.Fields("onamountper").Value < 0 Then
                                            PTempStr = Format(LTrim(Str(RsAdj.Fields("onamountper").Value * (-1))), "#0.0#") & "%"
                                        Else
                                            PTempStr = LTrim(Str(RsAdj.Fields("onamountper").Value)) & "%"
                                        End If
                                    Else
                                        PTempStr = LTrim(Str(RsAdj.Fields("onamountper").Value)) & "%"
                                    End If

                                Else
                                    PTempStr = " "

                                End If
                                OtherAdCount = OtherAdCount + 1
                            Else
                                PTempStr = " "

                            End If
                        ElseIf UCase(ParaStr) = "SALEOTHERADJAMOUNT" Then
                            If Not RsAdj.EOF Then
                                ' OtherAdjAcno counts amount rows. Because it starts at -1, three
                                ' rows leave it at 2, which is the number of lines printed beyond
                                ' the first.
                                OtherAdjAcno = OtherAdjAcno + 1

                                ' Sale amounts are shown signed: a debit prints as negative,
                                ' otherwise the credit prints as it is. A debit of 50 prints
                                ' "-50.00".
                                If RsAdj.Fields("dramount").Value > 0 Then
                                    PTempStr = Format(RsAdj.Fields("dramount").Value * -1, "#########0.00")
                                Else
                                    PTempStr = Format(RsAdj.Fields("cramount").Value, "#########0.00")
                                End If

                                OtherAdCount = OtherAdCount + 1

                                ' SubTotalFlag and TaxVariable pass the subtotal to the step after
                                ' printing, and that step acts only when SubTotalTax is on.
                                SubTotalFlag = 1
                                TaxVariable = 0

                                ' The signed amount is added to the stored subtotal and written
                                ' back before printing. PTempStr is then replaced by the unsigned
                                ' amount, so the row shows 50.00 while the subtotal goes down. For
                                ' example, a stored 1080 and a debit of 50 store 1030, print
                                ' 50.00, and then print a rule and 1030.00.
                                If Mytable900.Fields("SubTotalTax").Value = True Then
                                    If Val(Mytable900.Fields("IntimationPrintName").Value) <> 0 Then
                                        tottaxtotalamount = Val(Mytable900.Fields("IntimationPrintName").Value) + Val(PTempStr)
                                    Else
                                        tottaxtotalamount = Val(PTempStr)
                                    End If
                                    TaxVariable = tottaxtotalamount
                                    GlobalConnection.Execute("update distributionparameter set IntimationPrintName='" & Val(tottaxtotalamount) & "' where recordname='" & Replace(Mytable900.Fields("recordname").Value & "", "'", "''") & "' ")
                                    If Mytable900.Fields("SubTotalTax").Value = True Then
                                        If RsAdj.Fields("dramount").Value > 0 Then
                                            PTempStr = Format(RsAdj.Fields("dramount").Value, "#########0.00")
                                        Else
                                            PTempStr = Format(RsAdj.Fields("cramount").Value, "#########0.00")
                                        End If
                                    End If
                                End If
                            Else
                                PTempStr = " "

                            End If

                        ElseIf UCase(ParaStr) = "SALEOTHERADJREMARKS" Then
                            If Not RsAdj.EOF Then
                                ' Only trailing spaces are removed from the remark.
                                PTempStr = RTrim(RsAdj.Fields("REMARKS").Value)
                                OtherAdCount = OtherAdCount + 1
                            Else
                                PTempStr = " "
                            End If
                        ElseIf UCase(ParaStr) = "TRANSFEROUTOTHERADJACCOUNT" Then
                            ' The TRANSFEROUT parameters follow the sale ones, but they read
                            ' RsAdjP and raise ToutOtherAdCount.
                            If Not RsAdjP.EOF Then

                                PartChk = ""

                                If RsAcNa.State = ADODB.ObjectStateEnum.adStateOpen Then RsAcNa.Close()
                                RsAcNa.Open("select party.pname from party where pcode=" & LTrim(Str(RsAdjP.Fields("pcode").Value)), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic)

                                If RsAcNa.RecordCount > 0 Then
                                    PartChk = RsAcNa.Fields("pname").Value
                                End If

                                If Mytable900.Fields("IntimationType").Value > 1 Then
                                    ' When IntimationType is above 1, the name gets "ADD " for a
                                    ' positive percent and "LESS " for zero or a negative one.
                                    If RsAdjP.Fields("onamountper").Value > 0 Then
                                        PTempStr = "ADD " & PartChk
                                    Else
                                        PTempStr = "LESS " & PartChk
                                    End If
                                Else
                                    PTempStr = PartChk
                                End If
                                ToutOtherAdCount = ToutOtherAdCount + 1
                            Else
                                PTempStr = " "

                            End If
                        ElseIf UCase(ParaStr) = "TRANSFEROUTOTHERADJONAMOUNT" Then
                            If Not RsAdjP.EOF Then
                                If RsAdjP.Fields("onamount").Value <> 0 Then
                                    PTempStr = Format(RsAdjP.Fields("onamount").Value, "#########0.00")
                                Else
                                    PTempStr = " "
                                End If
                                ToutOtherAdCount = ToutOtherAdCount + 1
                            Else
                                PTempStr = " "

                            End If
                        ElseIf UCase(ParaStr) = "TRANSFEROUTOTHERADJONAMOUNTPER" Then
                            If Not RsAdjP.EOF Then
                                If RsAdjP.Fields("onamountper").Value <> 0 Then
                                    SPCT = ""
                                    ' When IntimationType is above 0, the percent goes into SPCT
                                    ' without its sign; otherwise it goes straight into PTempStr.
                                    ' SPCT replaces PTempStr only when it has been set.
                                    If Mytable900.Fields("IntimationType").Value > 0 Then
                                        If RsAdjP.Fields("onamountper").Value < 0 Then
                                            SPCT = RsAdjP.Fields("onamountper").Value * (-1) & "%"
                                        Else
                                            SPCT = RsAdjP.Fields("onamountper").Value & "%"
                                        End If
                                    Else
                                        PTempStr = RsAdjP.Fields("onamountper").Value & "%"
                                    End If
                                    If SPCT <> "" Then PTempStr = SPCT
                                Else
                                    PTempStr = " "
                                End If
                                ToutOtherAdCount = ToutOtherAdCount + 1

                            Else
                                PTempStr = " "

                            End If
                        ElseIf UCase(ParaStr) = "TRANSFEROUTOTHERADJAMOUNT" Then
                            If Not RsAdjP.EOF Then
                                ' Transfer-out amounts use the opposite sign from sale amounts: a
                                ' debit prints as positive and a credit as negative. There is no
                                ' running subtotal for these rows.
                                If RsAdjP.Fields("dramount").Value > 0 Then
                                    PTempStr = Format(RsAdjP.Fields("dramount").Value, "#########0.00")
                                Else
                                    PTempStr = Format(RsAdjP.Fields("cramount").Value * (-1), "#########0.00")
                                End If
                                ToutOtherAdCount = ToutOtherAdCount + 1
                            Else
                                PTempStr = " "
                            End If
                        ElseIf UCase(ParaStr) = "TRANSFEROUTOTHERADJREMARKS" Then
                            If Not RsAdjP.EOF Then
                                PTempStr = RTrim(RsAdjP.Fields("REMARKS").Value)
                                ToutOtherAdCount = ToutOtherAdCount + 1
                            Else
                                PTempStr = " "
                            End If
                        ElseIf UCase(ParaStr) = "SALE->SLEGRUPAMT" Then
                            ' The value is re-wrapped as a comma list, with vbCrLf put before
                            ' an item once the running count would reach 100. Style "NUL" and
                            ' the full length keep it from being cut. After a break the count
                            ' restarts with the item placed. For example, items of 60 and 50 characters give
                            ' 60, then 110, so a break comes before the second item.
                            tstyle = "NUL"
                            FL = Len(PTempStr)

                            Dim charCount As Double = 0
                            Dim PTempLine() As String
                            Dim ItemLen As Double = 0
                            Dim NewStr As String = ""
                            PTempLine = PTempStr.Split(",")
                            For Each item In PTempLine
                                ItemLen = item.Length
                                If charCount + ItemLen < 100 Then
                                    If NewStr.Length = 0 Then
                                        NewStr = item
                                        charCount = charCount + ItemLen
                                    Else
                                        NewStr = NewStr & "," & item
                                        charCount = charCount + 1 + ItemLen
                                    End If
                                Else
                                    ' A break puts vbCrLf before the comma, so the comma starts
                                    ' the new line and is counted in charCount.
                                    NewStr = NewStr & vbCrLf & "," & item
                                    charCount = 1 + ItemLen
                                End If
                            Next

                            PTempStr = NewStr
                            ' FL is set to the new length, so the Mid that follows keeps the whole
                            ' string, line breaks included.
                            FL = Len(PTempStr)
                            PTempStr = Mid(PTempStr, 1, FL)
                        Else
                            ' Other values are checked for DSTCAL, RSINWORDS and AMTINWORDS in
                            ' that order, ignoring case, and only the first keyword found is
                            ' handled. The text passed on starts just after "(" and runs for CF -
                            ' OF characters, which includes the ")": "DSTCAL(NET)" passes "NET)".
                            DSTF = InStr(UCase(PTempStr), "DSTCAL", vbBinaryCompare)
                            If DSTF > 0 Then
                                [OF] = InStr(DSTF, PTempStr, "(", vbBinaryCompare)
                                If [OF] > 0 Then
                                    CF = InStr([OF], PTempStr, ")", vbBinaryCompare)
                                    If [OF] > 0 Then
                                        DstItem = Mid(PTempStr, [OF] + 1, CF - [OF])
                                        ' With fmtp equal to 1, DstCal is not called.
                                        If fmtp = 1 Then
                                        Else
                                            PTempStr = DstCal(DstItem, MyTempSale, 0)
                                        End If
                                    End If
                                End If
                            Else
                                DSTF = InStr(UCase(PTempStr), "RSINWORDS", vbBinaryCompare)
                                If DSTF > 0 Then
                                    [OF] = InStr(DSTF, PTempStr, "(", vbBinaryCompare)
                                    If [OF] > 0 Then
                                        CF = InStr([OF], PTempStr, ")", vbBinaryCompare)
                                        If [OF] > 0 Then
                                            DstItem = Mid(PTempStr, [OF] + 1, CF - [OF])
                                            PTempStr = RSINWORDS(DstItem, MyTempSale)
                                        End If
                                    End If
                                Else
                                    DSTF = InStr(UCase(PTempStr), "AMTINWORDS", vbBinaryCompare)
                                    If DSTF > 0 Then
                                        [OF] = InStr(DSTF, PTempStr, "(", vbBinaryCompare)
                                        If [OF] > 0 Then
                                            CF = InStr([OF], PTempStr, ")", vbBinaryCompare)
                                            If [OF] > 0 Then
                                                DstItem = Mid(PTempStr, [OF] + 1, CF - [OF])
                                                PTempStr = AMTINWORDS(DstItem, MyTempSale)
                                            End If
                                        End If
                                    Else
                                        ' Plain values are cut to FL: a right-aligned field keeps
                                        ' the last FL characters and any other keeps the first FL.
                                        ' "123456.00" with FL 6 gives "456.00" for "R" and
                                        ' "123456" otherwise.
                                        If UCase(AlignStr) = "R" Then
                                            PTempStr = Right(PTempStr, FL)
                                        Else
                                            PTempStr = Mid(PTempStr, 1, FL)
                                        End If
                                    End If
                                End If
                            End If

                        End If
                        PrintStr = ""
                        ' The GST, GST-head and HSN sections have already printed their own lines,
                        ' so they skip this step, as do the sections that jump to NextPara. Every
                        ' other field is styled to width FL by TextStyle.
                        If UCase(ParaStr) <> "GSTTAXSTRUCTUREHEADWITHON&TAX" And UCase(ParaStr) <> "GSTTAXHEADWITHON&TAX" And UCase(ParaStr) <> "HSNSUMMARY" Then
                            PrintStr = pmsModDos2.TextStyle(PTempStr, tstyle, FL)
                            If TextLen > 0 Then
                                ' Print adds no line end, so the fields of one layout line share a
                                ' printed line. A TAB to a column left of the current position
                                ' moves the output to the next line, and a TextLen of 0 or less
                                ' prints at the current position.
                                Print(1, TAB(TextLen), PrintStr)
                            Else
                                Print(1, PrintStr)
                            End If
                        End If

                        ' The flag is set only by SALEOTHERADJAMOUNT. It prints a 12-dash rule and
                        ' the running subtotal at taxtotalcol, then clears the flag so the next
                        ' field does not repeat them.
                        If SubTotalFlag = 1 Then
                            If Mytable900.Fields("SubTotalTax").Value = True Then
                                PTempStr = New String("-"c, 12)
                                PrintStr = pmsModDos2.TextStyle(PTempStr, "NR", 12)
                                TotTaxtotalcol = Mytable900.Fields("taxtotalcol").Value
                                tx = pmsModDos2.TextStyle(" ", "NL", 1)
                                Print(1, TAB(1), tx, TAB(TotTaxtotalcol), PrintStr)
                                ExtraLineCount = ExtraLineCount + 1

                                PTempStr = Format(TaxVariable, "#########0.00")
                                PrintStr = pmsModDos2.TextStyle(PTempStr, "NR", 12)
                                tx = pmsModDos2.TextStyle(" ", "NL", 1)
                                TotTaxtotalcol = Mytable900.Fields("taxtotalcol").Value
                                Print(1, TAB(1), tx, TAB(TotTaxtotalcol), PrintStr)
                                ExtraLineCount = ExtraLineCount + 1
                                SubTotalFlag = 0
                            End If
                        End If
NextPara:
                    Else
                        j = j + 1
                    End If
                Loop
                ' After a pass, a line that used sale adjustment fields moves RsAdj on and is
                ' printed again while rows remain, and TOUT fields do the same with RsAdjP. When a
                ' line has both kinds, the sale check comes first and repeats the line without
                ' moving RsAdjP, so RsAdjP advances only once RsAdj is at its end.
                If OtherAdCount > 0 Then
                    RsAdj.MoveNext()
                    If Not RsAdj.EOF Then
                        Continue Do
                    End If
                End If
                If ToutOtherAdCount > 0 Then
                    RsAdjP.MoveNext()
                    If Not RsAdjP.EOF Then
                        Continue Do
                    End If
                End If
                ' Either the line had no adjustment fields or no rows are left, so processing
                ' moves to the next layout line.
                Exit Do
            Loop
        Next i
        ' After the For loop, i is FunLoop + 1, and FunLoop is the stored line count plus one, so
        ' i - 2 is the number of layout lines: 5 lines give FunLoop 6, i 7, and 5.
        i = i - 2
        ' Extra adjustment and discount lines are added only when positive, so the -1 starting
        ' values never lower the count.
        If OtherAdjAcno > 0 Then
            ExtraLineCount = ExtraLineCount + OtherAdjAcno
        End If
        If DiscountCnt > 0 Then
            ExtraLineCount = ExtraLineCount + DiscountCnt
        End If

        ' Both non-final branches give the same result: layout lines plus ExtraLineCount - 1.
        ' For example, 5 layout lines, 3 tax lines and 2 sale adjustment rows (OtherAdjAcno =
        ' 1) give ExtraLineCount = 4 and a result of 5 + 3 = 8.
        If TaxSectionCount > 0 And ExtraLineCount <= 0 Then
            ' A tax section that printed no extra line leaves ExtraLineCount at 0, so the result
            ' is one less than the layout lines; for example, 5 lines give 4.
            FooterDosGeneralCustom = i + (ExtraLineCount - 1)
        ElseIf ExtraLineCount > 0 Then
            FooterDosGeneralCustom = i + (ExtraLineCount - 1)
        Else
            ' This branch is reached only when no extra lines were printed and no tax section ran,
            ' so the result is just the layout line count.
            FooterDosGeneralCustom = i
        End If

        ' The ADJUSTMIDSPACE gap is added here. MidHpg stays Empty when that parameter is not in
        ' the layout, and then adds nothing.
        If MidHpg > 0 Then
            FooterDosGeneralCustom = FooterDosGeneralCustom + MidHpg
        End If
        ' When the footer used fewer lines than FOOTERSIZE, one blank entry is printed and counted
        ' for each missing line, so the result is at least FOOTERSIZE. A count of 8 with a footer
        ' size of 12 prints 4 blanks and returns 12.
        If Mytable900.Fields("footersize").Value > FooterDosGeneralCustom Then
            For SpaceLine = 1 To Mytable900.Fields("footersize").Value - FooterDosGeneralCustom
                Print(1, TAB(1), " ")
                FooterDosGeneralCustom = FooterDosGeneralCustom + 1
            Next SpaceLine
        End If
        ' Each recordset is closed only if it is open; RsGstTa and RsAcNa are opened only by the
        ' sections that use them.
        If RsAdj.State = ADODB.ObjectStateEnum.adStateOpen Then RsAdj.Close()
        If RsAdjP.State = ADODB.ObjectStateEnum.adStateOpen Then RsAdjP.Close()
        If RsGstTa.State = ADODB.ObjectStateEnum.adStateOpen Then RsGstTa.Close()
        If RsAcNa.State = ADODB.ObjectStateEnum.adStateOpen Then RsAcNa.Close()
    End Function
End Module
