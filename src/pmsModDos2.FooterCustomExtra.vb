' Prints the footer of a sale invoice to file number 1. It walks a layout template held in
' MyTemp900's footerline field and fills each field token from the sale record, the tax and
' discount arrays, and footerdetail adjustment rows. The template is split into lines, and each
' line is scanned for tokens ending in "~"; every token names a field plus its start column, style
' code and width. Most fields are resolved by ParaMeterValue and then overridden by a named
' branch, while tax, discount and godown fields print their own rows. The result is the number of
' template lines, plus the tax rows printed when there were more than one.
Imports System.Data.SqlClient
Imports Microsoft.Office.Interop
Imports ADODB

Partial Module pmsModDos2

    ''' <summary>
    ''' Arr holds party codes for tax account names, Arr2 the base amounts and Arr3 the tax amounts,
    ''' all read at indexes 1 to UBound(Arr2). DisArr, DisArr2 and DisArr3 hold the percent, base
    ''' and amount for discount options 1 to Dispop. File number 1 must be open for output before
    ''' the call, since every field is written with Print(1, ...). The footerdetail lookups take the
    ''' invoice number from MyTempSale's invno field; the invno argument is only passed on to
    ''' SalePrintGodownQty.
    ''' </summary>
    Public Function FooterDosGeneralCustom_Extra(ByRef Arr() As String, ByRef Arr2() As Double, ByRef Arr3() As Double, ByVal invno As String, ByRef DisArr() As Single, ByRef DisArr2() As Single, ByRef DisArr3() As Single, ByVal Dispop As Double, ByVal SchDisc As Double, ByVal TradeDisc As Double, ByRef MyTempSale As ADODB.Recordset, ByVal MyTemp900 As ADODB.Recordset)
        ' A failing statement is skipped and execution resumes at the next one, so a malformed
        ' token or a missing field does not stop the footer, and any variable the failed statement
        ' would have set keeps the value it already held.
        On Error Resume Next
        Dim j, h, g1, f, k, n As Object
        Dim w, x As Object
        ' Holds one template line per slot from 1 upward, so the template can have at most 100
        ' lines that land in the array.
        Dim Arrprint(100) As Object
        Dim C As String
        Dim G As String
        Dim SN As Short
        Dim En, ii, jj As Object
        Dim A1, t As Object
        Dim loc As Short
        Dim CountX As Short
        Dim M1 As Object
        Dim tMyTempS As Object
        Dim DisFld As Object
        Dim pf3 As Object
        Dim prtStr2 As Object
        ' rs serves every party-name lookup in the loops below; it is closed before each reuse
        ' because an open ADO recordset cannot be opened again, and it is closed once more at the
        ' end.
        Dim MyTempa As New ADODB.Recordset
        Dim rs As New ADODB.Recordset
        ' Loads the SALE adjustment rows of this invoice with a static cursor, so RecordCount is
        ' known. The invoice number has its single quotes doubled because it sits inside a quoted
        ' SQL literal. The cursor is only ever moved forward by the repeat step after a line scan,
        ' so once its rows are used on one line, later lines see it at EOF.
        MyTempa.Open("select footerdetail.* from footerdetail where mno ='" + Replace(MyTempSale.Fields("invno").Value & "", "'", "''") + "' and type = 'SALE' ", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic)
        If MyTempa.RecordCount > 0 Then MyTempa.MoveFirst()
        Dim MyTempa1 As New ADODB.Recordset
        ' Loads the same kind of rows for type TOUT; they are consumed by the TRANSFEROUTOTHERADJ
        ' fields and the counter w.
        MyTempa1.Open("select footerdetail.* from footerdetail where mno ='" + Replace(MyTempSale.Fields("invno").Value & "", "'", "''") + "' and type = 'TOUT' ", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic)
        If MyTempa1.RecordCount > 0 Then MyTempa1.MoveFirst()
        ' Counts tax rows printed by every TAXDETAIL token on every line; it adds to the return
        ' value only when it ends above 1.
        Dim taxprest As Short = 0
        ' Index of the next free Arrprint slot; after the split it is one past the last stored
        ' line.
        ii = 1
        Dim footerline
        ' Template lines are split at each vbCr, and text after the last vbCr is never stored.
        ' Slot 0 of Arrprint stays unused. The template is trimmed once, so InStr and Mid read the
        ' same text.
        footerline = LTrim(RTrim(MyTemp900.Fields("footerline").Value))
        Dim A
        jj = 1
        ' Each pass finds the next vbCr from jj and stores A - jj - 1 characters starting at jj,
        ' so a piece stops two positions before that vbCr; scanning then resumes just after it.
        Do While jj <= Len(footerline) - 1
            A = InStr(jj, footerline, vbCr)
            If A > 0 Then
                If jj = 1 Then
                    Arrprint(ii) = Mid(LTrim(RTrim(footerline)), jj, A - (jj + 1))
                Else
                    Arrprint(ii) = Mid(LTrim(RTrim(footerline)), jj, A - (jj + 1))
                End If
                jj = A + 1
                ii = ii + 1
            Else
                Exit Do
            End If
        Loop
        ' The loop runs up to ii, one past the last stored line, so its final pass reads an empty
        ' slot whose length is 0, and that pass prints nothing.
        For SN = 1 To ii
            prtStr2 = Arrprint(SN)
            ' En bounds the token scan below; jj only moves forward, so each pass through the scan
            ' ends.
            En = Len(prtStr2)
' Jumping back here rescans the same template line for the next adjustment row without advancing
' SN.
here:
            jj = 1
            ' x and w are reset each time the line is scanned. They stay above zero after the scan
            ' when any field on the line is an adjustment field, and then the line is repeated for
            ' the next adjustment row.
            x = 0
            w = 0
            ' A token is everything from jj up to the next "~", so a line must be a run of tokens
            ' each closed by "~"; any text after the last "~" is never printed.
            Do While jj < En
                A1 = InStr(jj, prtStr2, "~")
                If A1 > 0 Then
                    ' t leaves out the "~", and jj moves past it so the next InStr starts at the
                    ' following token.
                    t = Mid(prtStr2, jj, A1 - jj)
                    jj = A1 + 1
                    ' A token has the form name,start,style,widthAlign. For "NETAMT,40,NR,12R", C1
                    ' is "NETAMT", SttPos is "40", Length is "NR", Length2 is Val("12R") = 12 and
                    ' FmtStr is "R".
                    loc = InStr(1, t, ",")
                    Dim C1 As String = Mid(t, 1, loc - 1)
                    Dim TextPos As Object = loc + 1
                    loc = InStr(TextPos, t, ",")
                    Dim SttPos As Object = Mid(t, TextPos, loc - TextPos)
                    TextPos = loc + 1
                    loc = InStr(TextPos, t, ",")
                    Dim Length As Object = Mid(t, TextPos, loc - TextPos)
                    TextPos = loc + 1
                    ' Val reads only the leading digits, so a trailing alignment letter does not
                    ' disturb the width; the same tail is kept whole in WidthAlignText so its last
                    ' character can be taken.
                    Dim Length2 As Short = Val(Mid(t, TextPos, Len(t) - loc))
                    Dim WidthAlignText As Object = Mid(t, TextPos, Len(t) - loc)
                    Dim FmtStr As Object = Right(WidthAlignText, 1)
                    TextPos = loc + 1
                    C = ""

                    ' Every token is first resolved by ParaMeterValue; the branches below either
                    ' keep that text or replace it.
                    C = ParaMeterValue(C1, Length2, MyTempSale)

                    ' The DASH and SLINE family keep the ParaMeterValue text as it is, and unlike
                    ' unnamed fields it is not cut to Length2 before TextStyle.
                    If UCase(C1) = "DASH" Then
                        C = C
                    ElseIf UCase(C1) = "DDASH" Then
                        C = C
                    ElseIf UCase(C1) = "GDASH" Then
                        C = C
                    ElseIf UCase(C1) = "GDDASH" Then
                        C = C
                    ElseIf UCase(C1) = "SLINE" Then
                        C = C
                    ElseIf UCase(C1) = "SLINE1" Then
                        C = C
                    ElseIf UCase(C1) = "SDASH" Then
                        C = C
                    ElseIf UCase(C1) = "SDDASH" Then
                        C = C
                    ElseIf UCase(C1) = "SCHEMEDISCOUNTTOTAL" Then
                        ' Totals passed in by the caller, printed with two decimals and no
                        ' grouping separators.
                        C = Format(SchDisc, "########0.00")
                    ElseIf UCase(C1) = "TRADEDISCOUNTTOTAL" Then
                        C = Format(TradeDisc, "########0.00")
                    ElseIf UCase(C1) = "TAXDETAILHEADWITHON&TOT" Then
                        ' Prints one row for each tax slot from 1 to UBound(Arr2) inclusive whose
                        ' base in Arr2 is positive. The label is the first 10 characters of the
                        ' party name for code Arr(i), then " On " and the base, placed at SttPos;
                        ' the tax amount Arr3(i) goes at the template's taxtotalcol column in
                        ' style "NR", 12 wide. The jump to SkipPrint then bypasses the generic
                        ' print, since the rows are already written.
                        M1 = UBound(Arr2)
                        For CountX = 1 To M1
                            If Arr2(CountX) > 0 Then
                                n = n + 1
                                If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
                                ' Val turns the stored code into a number, so the query compares
                                ' pcode numerically.
                                rs.Open("select pname from party where pcode=" & Val(Arr(CountX)), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic)
                                tMyTempS = Mid(rs.Fields("pname").Value, 1, 10)
                                C = tMyTempS + " On " + Format(LTrim(Str(Arr2(CountX))), "########0.00")
                                C = Mid(C, 1, Length2)
                                G = TextStyle(C, Length, Length2)
                                Print(1, TAB(SttPos), G)
                                C = Format(Arr3(CountX), "#########0.00")
                                C = Mid(C, 1, Length2)
                                G = TextStyle(C, "NR", 12)
                                pf3 = MyTemp900.Fields("taxtotalcol").Value
                                Print(1, TAB(pf3), G)
                                ' Each printed tax row is counted, so the return value can allow
                                ' for the extra footer rows.
                                taxprest = taxprest + 1
                            End If
                        Next
                        GoTo SkipPrint
                    ElseIf UCase(C1) = "TAXDETAILHEAD&TOT" Then
                        ' Same as TAXDETAILHEADWITHON&TOT over every slot, but the label is the
                        ' party name alone, without the base amount.
                        M1 = UBound(Arr2)
                        For CountX = 1 To M1
                            If Arr2(CountX) > 0 Then
                                n = n + 1
                                If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
                                rs.Open("select pname from party where pcode=" & Val(Arr(CountX)), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic)
                                tMyTempS = Mid(rs.Fields("pname").Value, 1, 10)
                                C = tMyTempS
                                C = Mid(C, 1, Length2)
                                G = TextStyle(C, Length, Length2)
                                Print(1, TAB(SttPos), G)
                                C = Format(Arr3(CountX), "#########0.00")
                                C = Mid(C, 1, Length2)
                                G = TextStyle(C, "NR", 12)
                                pf3 = MyTemp900.Fields("taxtotalcol").Value
                                Print(1, TAB(pf3), G)
                                taxprest = taxprest + 1
                            End If
                        Next
                        GoTo SkipPrint
                    ElseIf UCase(C1) = "TAXDETAILHEADWITHON" Then
                        M1 = UBound(Arr2)
                        ' These plain variants stop at UBound(Arr2) - 1, and the TOT variants
                        ' below print only the last slot. With UBound 4, slots 1 to 3 print here
                        ' and slot 4 only under TOTTAXDETAILHEADWITHON.
                        For CountX = 1 To M1 - 1
                            If Arr2(CountX) > 0 Then
                                n = n + 1
                                If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
                                rs.Open("select pname from party where pcode=" & Val(Arr(CountX)), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic)
                                tMyTempS = Mid(rs.Fields("pname").Value, 1, 10)
                                C = tMyTempS + " On " + Format(LTrim(Str(Arr2(CountX))), "########0.00")
                                C = Mid(C, 1, Length2)
                                G = TextStyle(C, Length, Length2)
                                Print(1, TAB(SttPos), G)
                                C = Format(Arr3(CountX), "#########0.00")
                                C = Mid(C, 1, Length2)
                                G = TextStyle(C, "NR", 12)
                                pf3 = MyTemp900.Fields("taxtotalcol").Value
                                Print(1, TAB(pf3), G)
                                taxprest = taxprest + 1
                            End If
                        Next
                        GoTo SkipPrint
                    ElseIf UCase(C1) = "TOTTAXDETAILHEADWITHON" Then
                        M1 = UBound(Arr2)
                        ' Only the last slot is considered, and it prints only if its base amount
                        ' is positive.
                        CountX = M1
                        If Arr2(CountX) > 0 Then
                            n = n + 1
                            If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
                            rs.Open("select pname from party where pcode=" & Val(Arr(CountX)), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic)
                            tMyTempS = Mid(rs.Fields("pname").Value, 1, 10)
                            C = tMyTempS + " On " + Format(LTrim(Str(Arr2(CountX))), "########0.00")
                            C = Mid(C, 1, Length2)
                            G = TextStyle(C, Length, Length2)
                            Print(1, TAB(SttPos), G)
                            C = Format(Arr3(CountX), "#########0.00")
                            C = Mid(C, 1, Length2)
                            G = TextStyle(C, "NR", 12)
                            pf3 = MyTemp900.Fields("taxtotalcol").Value
                            Print(1, TAB(pf3), G)
                            taxprest = taxprest + 1
                        End If
                        GoTo SkipPrint
                    ElseIf UCase(C1) = "TAXDETAILHEAD" Then
                        ' Name-only label over slots 1 to UBound(Arr2) - 1.
                        M1 = UBound(Arr2)
                        For CountX = 1 To M1 - 1
                            If Arr2(CountX) > 0 Then
                                n = n + 1
                                If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
                                rs.Open("select pname from party where pcode=" & Val(Arr(CountX)), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic)
                                tMyTempS = Mid(rs.Fields("pname").Value, 1, 10)
                                C = tMyTempS
                                C = Mid(C, 1, Length2)
                                G = TextStyle(C, Length, Length2)
                                Print(1, TAB(SttPos), G)
                                C = Format(Arr3(CountX), "#########0.00")
                                C = Mid(C, 1, Length2)
                                G = TextStyle(C, "NR", 12)
                                pf3 = MyTemp900.Fields("taxtotalcol").Value
                                Print(1, TAB(pf3), G)
                                taxprest = taxprest + 1
                            End If
                        Next
                        GoTo SkipPrint
                    ElseIf UCase(C1) = "TOTTAXDETAILHEAD" Then
                        M1 = UBound(Arr2)
                        ' Name-only counterpart of TOTTAXDETAILHEADWITHON, for the last slot.
                        CountX = M1
                        If Arr2(CountX) > 0 Then
                            n = n + 1
                            If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
                            rs.Open("select pname from party where pcode=" & Val(Arr(CountX)), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic)
                            tMyTempS = Mid(rs.Fields("pname").Value, 1, 10)
                            C = tMyTempS
                            C = Mid(C, 1, Length2)
                            G = TextStyle(C, Length, Length2)
                            Print(1, TAB(SttPos), G)
                            C = Format(Arr3(CountX), "#########0.00")
                            C = Mid(C, 1, Length2)
                            G = TextStyle(C, "NR", 12)
                            pf3 = MyTemp900.Fields("taxtotalcol").Value
                            Print(1, TAB(pf3), G)
                            taxprest = taxprest + 1
                        End If
                        GoTo SkipPrint
                    ElseIf UCase(C1) = "THREEDISCOUNT" Then
                        ' Prints one row per discount option from 1 to Dispop. The label comes
                        ' from column discount{k}print, for example discount2print when k is 2,
                        ' but the "on" and percent switches are read from the discount1printon and
                        ' discount1printper columns for every k. With label "Cash", DisArr(1) = 2
                        ' and both switches set, the text is "Cash 2% On " followed by the
                        ' formatted base from DisArr2(1). Discount rows are not added to the
                        ' returned count.
                        For k = 1 To Dispop 'Here Dispop is DiscountOption
                            DisFld = "discount" + LTrim(Str(k)) + "print"
                            tMyTempS = LTrim(RTrim(MyTemp900.Fields(DisFld).Value))
                            If MyTemp900.Fields("discount1printon").Value = True Then
                                'discount1printper
                                If MyTemp900.Fields("discount1printper").Value = True Then
                                    C = tMyTempS + " " + LTrim(RTrim(Str(DisArr(k)))) + "% On " + Format(LTrim(Str(DisArr2(k))), "#######0.00")
                                Else
                                    C = tMyTempS + " On " + Format(LTrim(Str(DisArr2(k))), "#######0.00")
                                End If
                            Else
                                'discount1printper
                                If MyTemp900.Fields("discount1printper").Value = True Then
                                    C = tMyTempS + " " + LTrim(RTrim(Str(DisArr(k)))) + "% "
                                Else
                                    C = tMyTempS
                                End If
                            End If
                            C = Mid(C, 1, Length2)
                            G = TextStyle(C, Length, Length2)
                            Print(1, TAB(SttPos), G)
                            ' The discount amount is written at taxtotalcol in the same "NR" style
                            ' and 12 width as the tax amounts, so both sections share one amount
                            ' column.
                            C = Format(DisArr3(k), "##########0.00")
                            C = Mid(C, 1, Length2)
                            G = TextStyle(C, "NR", 12)
                            pf3 = MyTemp900.Fields("taxtotalcol").Value
                            Print(1, TAB(pf3), G)
                        Next k
                        GoTo SkipPrint

                    ElseIf UCase(C1) = "SALEPRINTCOMPAMT" Then
                        ' Each of these totals functions takes the sale record and returns the
                        ' text to print; that text goes straight to TextStyle without the Length2
                        ' cut that unnamed fields get.
                        C = SalePrintCompAmt(MyTempSale)
                    ElseIf UCase(C1) = "SALEPRINTGROUPAMT" Then
                        C = SalePrintGroupAmt(MyTempSale)
                    ElseIf UCase(C1) = "SALEPRINTCOMPAMTWTAX" Then
                        C = SalePrintCompAmtWTax(MyTempSale)
                    ElseIf UCase(C1) = "SALEPRINTGROUPAMTWTAX" Then
                        C = SalePrintGroupAmtWTax(MyTempSale)
                    ElseIf UCase(C1) = "SALEPRINTMRPTOTAL" Then
                        C = SalePrintMrpTotal(MyTempSale)
                    ElseIf UCase(C1) = "SALEPRINTMRPTOTALWITHFREE" Then
                        C = SalePrintMrpTotalWithFree(MyTempSale)
                    ElseIf UCase(C1) = "TOUTPRINTMRPTOTAL" Then
                        C = ToutPrintMrpTotal(MyTempSale)
                    ElseIf UCase(C1) = "TOUTPRINTMRPTOTALWITHFREE" Then
                        C = ToutPrintMrpTotalWithFree(MyTempSale)
                    ElseIf UCase(C1) = "SALEPRINTDISCOUNTTOTAL" Then
                        C = SalePrintDiscountTotal(MyTempSale)
                    ElseIf UCase(C1) = "SALEPRINTDISFORNETTOTAL" Then
                        C = SalePrintDisForNetTotal(MyTempSale)
                    ElseIf UCase(C1) = "SALEPRINTDISCOUNTRSTOTAL" Then
                        C = SalePrintDiscountRsTotal(MyTempSale)
                    ElseIf UCase(C1) = "SALEPRINTMRPTOTALFREE" Then
                        C = SalePrintMrpTotalFree(MyTempSale)
                    ElseIf UCase(C1) = "SALEPRINTSALETOTALFREE" Then
                        C = SalePrintSaleTotalFree(MyTempSale)
                    ElseIf UCase(C1) = "TOUTPRINTMRPTOTALFREE" Then
                        C = ToutPrintMrpTotalFree(MyTempSale)
                    ElseIf UCase(C1) = "TOUTPRINTSALETOTALFREE" Then
                        C = ToutPrintSaleTotalFree(MyTempSale)
                    ElseIf UCase(C1) = "REPLACEINPRINTMRPTOTAL" Then
                        C = ReplaceInPrintMrpTotal(MyTempSale)
                    ElseIf UCase(C1) = "REPLACEINPRINTMRPTOTALWITHFREE" Then
                        C = ReplaceInPrintMrpTotalWithFree(MyTempSale)
                    ElseIf UCase(C1) = "REPLACEINPRINTMRPTOTALFREE" Then
                        C = ReplaceInPrintMrpTotalFree(MyTempSale)

                    ElseIf UCase(C1) = "REPLACEOUTPRINTMRPTOTAL" Then
                        C = ReplaceOutPrintMrpTotal(MyTempSale)
                    ElseIf UCase(C1) = "REPLACEOUTPRINTMRPTOTALWITHFREE" Then
                        C = ReplaceOutPrintMrpTotalWithFree(MyTempSale)
                    ElseIf UCase(C1) = "REPLACEOUTPRINTMRPTOTALFREE" Then
                        C = ReplaceOutPrintMrpTotalFree(MyTempSale)

                    ElseIf UCase(C1) = "SALEPRINTCASESTOTAL" Then
                        C = SalePrintCasesTotal(MyTempSale)
                    ElseIf UCase(C1) = "TOUTPRINTCASESTOTAL" Then
                        C = ToutPrintCasesTotal(MyTempSale)
                    ElseIf UCase(C1) = "SALEADJUSTMENTPRINT" Then
                        C = SaleAdjustmentPrint(MyTempSale)
                    ElseIf UCase(C1) = "TOUTADJUSTMENTPRINT" Then
                        C = ToutAdjustmentPrint(MyTempSale)
                    ElseIf UCase(C1) = "CREDITADJUSTMENTPRINT" Then
                        C = CreditAdjustmentPrint(MyTempSale)

                    ElseIf UCase(C1) = "SALEEXTRAADJ" Then
                        C = SaleExtraAdj(MyTempSale)
                    ElseIf UCase(C1) = "TOUTEXTRAADJ" Then
                        C = ToutExtraAdj(MyTempSale)

                    ElseIf UCase(C1) = "SALEPRINTTRATETOTAL" Then
                        C = SalePrintTRateTotal(MyTempSale)
                    ElseIf UCase(C1) = "SALEPRINTTRATETOTALFREE" Then
                        C = SalePrintTRateTotalFree(MyTempSale)
                    ElseIf UCase(C1) = "SALEPRINTTRATETOTALWITHFREE" Then
                        C = SalePrintTRateTotalWithFree(MyTempSale)

                    ElseIf UCase(C1) = "PACKINGSLIPPRINTTRATETOTAL" Then
                        C = PackingSlipPrintTRateTotal(MyTempSale)
                    ElseIf UCase(C1) = "PACKINGSLIPPRINTTRATETOTALFREE" Then
                        C = PackingSlipPrintTRateTotalFree(MyTempSale)
                    ElseIf UCase(C1) = "PACKINGSLIPPRINTTRATETOTALWITHFREE" Then
                        C = PackingSlipPrintTRateTotalWithFree(MyTempSale)

                    ElseIf UCase(C1) = "PACKINGSLIPPRINTMRPTOTAL" Then
                        C = PackingSlipPrintMrpTotal(MyTempSale)
                    ElseIf UCase(C1) = "PACKINGSLIPPRINTMRPTOTALWITHFREE" Then
                        C = PackingSlipPrintMrpTotalWithFree(MyTempSale)
                    ElseIf UCase(C1) = "PACKINGSLIPPRINTMRPTOTALFREE" Then
                        C = PackingSlipPrintMrpTotalFree(MyTempSale)

                    ElseIf UCase(C1) = "SALEMRPTOTAL" Then
                        C = SaleMrpTotal(MyTempSale)
                    ElseIf UCase(C1) = "SALEMRPTOTALFREE" Then
                        C = SaleMrpTotalFree(MyTempSale)
                    ElseIf UCase(C1) = "SALEMRPTOTALWITHFREE" Then
                        C = SaleMrpTotalWithFree(MyTempSale)
                    ElseIf UCase(C1) = "PACKINGSLIPMRPTOTAL" Then
                        C = PackingSlipMrpTotal(MyTempSale)
                    ElseIf UCase(C1) = "PACKINGSLIPMRPTOTALFREE" Then
                        C = PackingSlipMrpTotalFree(MyTempSale)
                    ElseIf UCase(C1) = "PACKINGSLIPMRPTOTALWITHFREE" Then
                        C = PackingSlipMrpTotalWithFree(MyTempSale)
                    ElseIf UCase(C1) = "TRANSFEROUTMRPTOTAL" Then
                        C = TransferOutMrpTotal(MyTempSale)
                    ElseIf UCase(C1) = "TRANSFEROUTMRPTOTALFREE" Then
                        C = TransferOutMrpTotalFree(MyTempSale)
                    ElseIf UCase(C1) = "TRANSFEROUTMRPTOTALWITHFREE" Then
                        C = TransferOutMrpTotalWithFree(MyTempSale)

                    ElseIf UCase(C1) = "SALEONAMTTOTAL" Then
                        C = SaleOnAmtTotal(MyTempSale)
                    ElseIf UCase(C1) = "SALEONAMTTOTALFREE" Then
                        C = SaleOnAmtTotalFree(MyTempSale)
                    ElseIf UCase(C1) = "SALEONAMTTOTALTAX" Then
                        C = SaleOnAmtTotalTax(MyTempSale)
                    ElseIf UCase(C1) = "SALEONAMTTOTALTAXFREE" Then
                        C = SaleOnAmtTotalTaxFree(MyTempSale)

                    ElseIf UCase(C1) = "TRANSFEROUTONAMTTOTAL" Then
                        C = TransferoutOnAmtTotal(MyTempSale)
                    ElseIf UCase(C1) = "TRANSFEROUTONAMTTOTALFREE" Then
                        C = TransferoutOnAmtTotalFree(MyTempSale)
                    ElseIf UCase(C1) = "TRANSFEROUTONAMTTOTALTAX" Then
                        C = TransferoutOnAmtTotalTax(MyTempSale)
                    ElseIf UCase(C1) = "TRANSFEROUTONAMTTOTALTAXFREE" Then
                        C = TransferoutOnAmtTotalTaxFree(MyTempSale)

                    ElseIf UCase(C1) = "SALEDISTOTALFREE" Then
                        C = SaleDisTotalFree(MyTempSale)
                    ElseIf UCase(C1) = "SALEFREEONAMT" Then
                        C = SaleFreeOnAmt(MyTempSale)
                    ElseIf UCase(C1) = "TRANSFEROUTFREEONAMT" Then
                        C = TransferoutFreeOnAmt(MyTempSale)
                    ElseIf UCase(C1) = "SALEPRINTGODOWNQTY" Then
                        ' SalePrintGodownQty writes its own output from the numeric start column,
                        ' style and width, so the generic print is skipped.
                        SalePrintGodownQty(Val(SttPos), Val(Length), Length2, invno)
                        GoTo SkipPrint
                    ElseIf UCase(C1) = "SALEOTHERADJACCOUNT" Then
                        ' SALEOTHERADJ fields read the current SALE footerdetail row; each one
                        ' that finds a row raises x, which makes the whole line repeat for the
                        ' next row. Once the rows are used up, these fields print a single space.
                        If MyTempa.EOF = False Then
                            If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
                            rs.Open("select party.pname from party where pcode=" & LTrim(Str(MyTempa.Fields("pcode").Value)), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic)
                            ' If no party matches, C keeps the ParaMeterValue text for this token.
                            If rs.RecordCount > 0 Then C = rs.Fields("pname").Value
                            x = x + 1
                        Else
                            C = " "
                        End If
                    ElseIf UCase(C1) = "SALEOTHERADJONAMOUNT" Then
                        If MyTempa.EOF = False Then
                            ' A zero amount prints as a blank rather than 0.00.
                            If MyTempa.Fields("onamount").Value <> 0 Then
                                C = Format(MyTempa.Fields("onamount").Value, "#########0.00")
                            Else
                                C = " "
                            End If
                            x = x + 1
                        Else
                            C = " "
                        End If
                    ElseIf UCase(C1) = "SALEOTHERADJONAMOUNTPER" Then
                        If MyTempa.EOF = False Then
                            If MyTempa.Fields("onamountper").Value <> 0 Then
                                ' Printed as the raw value with a percent sign, so 5 gives "5%";
                                ' zero prints as a blank.
                                C = MyTempa.Fields("onamountper").Value & "%"
                            Else
                                C = " "
                            End If
                            x = x + 1
                        Else
                            C = " "
                        End If
                    ElseIf UCase(C1) = "SALEOTHERADJAMOUNT" Then
                        If MyTempa.EOF = False Then
                            ' A debit above zero is printed as it is; otherwise the credit is
                            ' printed negated, so a credit of 50 shows as -50.00.
                            If MyTempa.Fields("dramount").Value > 0 Then
                                C = Format(MyTempa.Fields("dramount").Value, "#########0.00")
                            Else
                                C = Format(MyTempa.Fields("cramount").Value * -1, "#########0.00")
                            End If
                            x = x + 1
                        Else
                            C = " "
                        End If
                    ElseIf UCase(C1) = "SALEOTHERADJREMARKS" Then
                        If MyTempa.EOF = False Then
                            ' RTrim drops the trailing padding of the remarks.
                            C = RTrim(MyTempa.Fields("REMARKS").Value)
                            x = x + 1
                        Else
                            C = " "
                        End If

                    ElseIf UCase(C1) = "TRANSFEROUTOTHERADJACCOUNT" Then
                        ' TOUT counterparts of the fields above, working on MyTempa1 and the
                        ' counter w.
                        If MyTempa1.EOF = False Then
                            If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
                            rs.Open("select party.pname from party where pcode=" & LTrim(Str(MyTempa1.Fields("pcode").Value)), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic)
                            If rs.RecordCount > 0 Then C = rs.Fields("pname").Value
                            w = w + 1
                        Else
                            C = " "
                        End If
                    ElseIf UCase(C1) = "TRANSFEROUTOTHERADJONAMOUNT" Then
                        If MyTempa1.EOF = False Then
                            If MyTempa1.Fields("onamount").Value <> 0 Then
                                C = Format(MyTempa1.Fields("onamount").Value, "#########0.00")
                            Else
                                C = " "
                            End If
                            w = w + 1
                        Else
                            C = " "
                        End If
                    ElseIf UCase(C1) = "TRANSFEROUTOTHERADJONAMOUNTPER" Then
                        If MyTempa1.EOF = False Then
                            If MyTempa1.Fields("onamountper").Value <> 0 Then
                                C = MyTempa1.Fields("onamountper").Value & "%"
                            Else
                                C = " "
                            End If
                            w = w + 1
                        Else
                            C = " "
                        End If
                    ElseIf UCase(C1) = "TRANSFEROUTOTHERADJAMOUNT" Then
                        If MyTempa1.EOF = False Then
                            If MyTempa1.Fields("dramount").Value > 0 Then
                                C = Format(MyTempa1.Fields("dramount").Value, "#########0.00")
                            Else
                                C = Format(MyTempa1.Fields("cramount").Value * -1, "#########0.00")
                            End If
                            w = w + 1
                        Else
                            C = " "
                        End If
                    ElseIf UCase(C1) = "TRANSFEROUTOTHERADJREMARKS" Then
                        If MyTempa1.EOF = False Then
                            C = RTrim(MyTempa1.Fields("REMARKS").Value)
                            w = w + 1
                        Else
                            C = " "
                        End If
                    Else
                        'this is for the DSCal @ rsinwords
                        j = InStr(UCase(C), "DSTCAL")
                        ' For a name with no branch of its own, the ParaMeterValue text is checked
                        ' for DSTCAL(...) or RSINWORDS(...). f runs from just after "(" through
                        ' the ")": for "DSTCAL(A+B)", h is 7, g1 is 11 and f is "A+B)".
                        If j > 0 Then
                            h = InStr(j, C, "(")
                            If h > 0 Then
                                g1 = InStr(h, C, ")")
                                If h > 0 Then
                                    f = Mid(C, h + 1, g1 - h)
                                    C = DstCal(f, MyTempSale, 0)
                                End If
                            End If
                        Else
                            j = InStr(UCase(C), "RSINWORDS")
                            If j > 0 Then
                                h = InStr(j, C, "(")
                                If h > 0 Then
                                    g1 = InStr(h, C, ")")
                                    If h > 0 Then
                                        f = Mid(C, h + 1, g1 - h)
                                        C = RSINWORDS(f, MyTempSale)
                                    End If
                                End If
                            Else
                                ' Plain text is cut to Length2: "R" keeps the rightmost characters
                                ' and any other letter keeps the leftmost. For "123456.78" with
                                ' width 5, "R" gives "56.78" and otherwise "12345".
                                If UCase(FmtStr) = "R" Then
                                    C = Right(C, Length2)
                                Else
                                    C = Mid(C, 1, Length2)
                                End If
                            End If
                        End If
                    End If
                    G = ""
                    ' TextStyle applies the token's style code and width to the final text.
                    G = TextStyle(C, Length, Length2)
                    ' A start column of 0 prints at the current position instead of tabbing to a
                    ' column.
                    If SttPos > 0 Then
                        Print(1, TAB(SttPos), G)
                    Else
                        Print(1, G)
                    End If
' Tokens that wrote their own rows jump here past the generic print, and scanning carries on with
' the next token.
SkipPrint:
                Else
                    ' With no "~" from jj onward, jj steps one character at a time until it
                    ' reaches En, which ends the scan of this line.
                    jj = jj + 1
                End If
            Loop
            ' After a scan in which any SALE adjustment field found a row, the cursor moves to the
            ' next SALE row and the same line is scanned again, so three SALE rows print the line
            ' three times. On a line holding both kinds, SALE rows are stepped through first, and
            ' MyTempa1 advances only once MyTempa reaches its end. Repeats do not change SN, so
            ' they are not counted in the return value.
            If x > 0 Then
                MyTempa.MoveNext()
                If MyTempa.EOF = False Then GoTo here
            End If
            If w > 0 Then
                MyTempa1.MoveNext()
                If MyTempa1.EOF = False Then GoTo here
            End If
        Next
        ' After the For loop SN is ii + 1, so SN - 2 equals ii - 1, the number of stored template
        ' lines; with 5 stored lines ii is 6, SN ends at 7 and the count is 5.
        SN = SN - 2
        If MyTempa.State = ADODB.ObjectStateEnum.adStateOpen Then MyTempa.Close()
        If MyTempa1.State = ADODB.ObjectStateEnum.adStateOpen Then MyTempa1.Close()
        If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
        ' Tax rows add to the line count only when more than one was printed: 5 template lines
        ' with 3 tax rows return 8, while 5 lines with 1 tax row return 5.
        If taxprest > 1 Then
            FooterDosGeneralCustom_Extra = SN + taxprest
        Else
            FooterDosGeneralCustom_Extra = SN
        End If
    End Function


End Module
