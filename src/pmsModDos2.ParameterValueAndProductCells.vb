Option Strict Off
Option Explicit On
Imports ADODB
Imports Microsoft.VisualBasic.Compatibility.VB6
Partial Module pmsModDos2
    ''' <summary>
    ''' Head of the token chain: the rule names give a line d4 wide, any other name goes on to
    ''' ParameterValueNext with the same three arguments.
    ''' </summary>
    Public Function ParaMeterValue(ByVal d1 As String, ByVal d4 As Short, Optional ByRef MyTempSale As ADODB.Recordset = Nothing) As Object
        On Error Resume Next
        Select Case UCase(d1)
            Case "DASH"
                ParaMeterValue = New String("-"c, d4)
            Case "DDASH"
                ParaMeterValue = New String("="c, d4)
            Case "GDASH"
                ParaMeterValue = StrDup(d4, Chr(196))
            Case "GDDASH"
                ParaMeterValue = StrDup(d4, Chr(205))
            Case "SDASH"
                ParaMeterValue = Left(Replace(Space(d4), " ", "- "), d4)
            Case "SDDASH"
                ParaMeterValue = Left(Replace(Space(d4), " ", "= "), d4)
            Case "SLINE"
                ' ESC - 1 underlines d4 spaces and ESC - 0 ends it.
                ParaMeterValue = Chr(27) & "-" & Chr(1) & Space(d4) & Chr(27) & "-" & Chr(0)
            Case "SLINE1"
                ParaMeterValue = New String("_"c, d4)
            Case Else
                ParaMeterValue = ParameterValueNext(d1, d4, MyTempSale)
        End Select
    End Function

    ''' <summary>
    ''' Between ParameterValueNextSecond and ParameterValueNextFour. A "X->NAME" token that Four
    ''' returns unchanged is read by name: COMPANY-> from Mytable1000, PARTY-> and X->PARTYNAME from
    ''' Mytable3, any other X from the document row MyTempSale. INWORDS(X->NAME) gives the value in
    ''' words.
    ''' </summary>
    Function ParameterValueNextThird(ByRef d1 As String, ByRef d4 As Short, Optional ByRef MyTempSale As ADODB.Recordset = Nothing) As Object
        On Error Resume Next
        Dim aa, v, q4 As Object
        Dim kk As Double
        Dim rs As ADODB.Recordset = MyTempSale
        Dim K As String = UCase(d1)
        Dim P As Integer = InStr(K, "->")
        Dim F As String = Mid(d1, P + 2)
        aa = ParameterValueNextFour(d1, d4, MyTempSale)
        If P > 0 And (aa & "") = d1 Then
            If Left(K, 8) = "INWORDS(" Then
                kk = Val(ParaMeterValue(Mid(d1, 9, Len(d1) - 9), d4, MyTempSale))
                RupeesInWords(Int(kk), q4)
                aa = "Rupees " & q4
                If Format(kk - Int(kk), "0.00") <> "0.00" Then
                    RupeesInWords(CLng(CDbl(Format(kk - Int(kk), "0.00")) * 100), q4)
                    aa = aa & " and Paise " & q4
                End If
                ParameterValueNextThird = aa & " Only."
                Exit Function
            End If
            If Left(K, P - 1) = "COMPANY" Then
                rs = Mytable1000
            ElseIf Left(K, P - 1) = "PARTY" Or UCase(Left(F, 5)) = "PARTY" Then
                rs = Mytable3
                If UCase(Left(F, 5)) = "PARTY" Then F = Mid(F, 6)
                If UCase(F) = "NAME" Then F = "pname"
                If UCase(F) = "BANK" Then F = "bname"
                If UCase(F) = "REFBY" Then F = "prefby"
            End If
            Err.Clear()
            v = rs.Fields(F).Value
            If Err.Number = 0 Then
                If IsDBNull(v) Then
                    aa = ""
                ElseIf TypeOf v Is Double Or TypeOf v Is Decimal Or TypeOf v Is Single Then
                    aa = Format(v, "########0.00")
                Else
                    aa = LTrim(RTrim(v))
                End If
            End If
        End If
        ParameterValueNextThird = aa
    End Function

    ''' <summary>
    ''' A rate as text with two to four decimals: 12.5 gives "12.50", 12.3456 gives "12.3456". Takes
    ''' a number or a Str() text.
    ''' </summary>
    Public Function DecimalUpto24Num(ByVal value_Fld As Object) As Object
        On Error Resume Next
        DecimalUpto24Num = Format(Val(value_Fld & ""), "########0.00##")
    End Function

    ''' <summary>
    ''' Writes the ESC/P mode of printmidstyle (1 bold, 2 emphasized, 3 normal, 4 to 6 the same with
    ''' underline) where the print position is. It does not end the line: the next row's first TAB
    ''' does, as the reset codes at the end of each row show.
    ''' </summary>
    Public Sub PrintStyle()
        On Error Resume Next
        Select Case Mytable900.Fields("printmidstyle").Value
            Case 1
                Print(1, Chr(27) & "!" & Chr(1))
            Case 2
                Print(1, Chr(27) & "!" & Chr(4))
            Case 3
                Print(1, Chr(27) & "!" & Chr(0))
            Case 4
                Print(1, Chr(27) & "!" & Chr(1) & Chr(27) & "-" & Chr(49))
            Case 5
                Print(1, Chr(27) & "!" & Chr(4) & Chr(27) & "-" & Chr(49))
            Case 6
                Print(1, Chr(27) & "!" & Chr(0) & Chr(27) & "-" & Chr(49))
        End Select
    End Sub

    ' Column field of a distributionpara key: GST style keys (with "_") use KEY_COL, KEY_PRINTNAME,
    ' KEY_PRINTSIZE, the others keycol, keyprint, keyprintsize.
    Function Para901Name(ByVal Stem As String, ByVal Part As String) As String
        If InStr(Stem, "_") > 0 Then
            Para901Name = Stem & "_" & UCase(IIf(Part = "print", "printname", Part))
        Else
            Para901Name = Stem & Part
        End If
    End Function

    ' Adds a cell at Col: text padded to W (5 at least), "L" left, "C" centred, otherwise right.
    Sub AddProductCell(ByRef Tab2() As Short, ByRef Tval2() As String, ByRef pt2 As Object, ByVal Col As Object, ByVal T As Object, ByVal W As Object, Optional ByVal Al As Object = "R")
        On Error Resume Next
        W = Val(W & "")
        If W < 5 Then W = 5
        T = LTrim(RTrim(T & ""))
        If UCase(Al & "") = "L" Then
            T = LSet(T, W)
        ElseIf UCase(Al & "") = "C" Then
            T = AlignCentre(T, W)
        Else
            T = RSet(T, W)
        End If
        pt2 = pt2 + 1
        Tab2(pt2) = Col
        Tval2(pt2) = T
    End Sub

    ''' <summary>
    ''' Adds the cell(s) of key FldName for the row of TempSaledetail to Tab2/Tval2 at the layout's
    ''' column; the caller has tested the key's flag. FLD1 carries the value for CASES (units per
    ''' case) and MRP. It always returns 0.
    ''' </summary>
    Public Function Invoice4444ProductAdd(ByRef TempSaledetail As Object, ByRef Tab2() As Short, ByRef Tval2() As String, ByRef pt2 As Object, ByRef FldName As Object, Optional ByRef FLD1 As Object = "") As Object
        On Error Resume Next
        Dim rs As ADODB.Recordset = TempSaledetail
        Dim T, W, Al, St, Stem, Md, S1, S2, Rp As Object
        Dim Q As Double = SafeDosFieldDouble(rs, "quantity")
        Dim F As Double = SafeDosFieldDouble(rs, "freequantity")
        Dim R As Double = SafeDosFieldDouble(rs, "rate")
        Dim Dp As Double = SafeDosFieldDouble(rs, "discountper")
        Dim SameLayout As Boolean = Mytable901.RecordCount > 0 AndAlso UCase(LTrim(RTrim(Mytable900.Fields("recordname").Value))) = UCase(LTrim(RTrim(Mytable901.Fields("recordname").Value)))
        Rp = SafeDosFieldDouble(rs, "repqty")
        Stem = ""
        Al = "R"
        Select Case UCase(FldName)
            Case "CASES"
                ' Quantity, free and replaced goods over units per case: 25 with 10 a case is 2.5.
                AddProductCell(Tab2, Tval2, pt2, Mytable900.Fields("casescol").Value, LTrim(Str(CDbl(Format((Q + F + Rp) / FLD1, "########0.00")))), 5)
            Case "MRP"
                AddProductCell(Tab2, Tval2, pt2, Mytable900.Fields("mrpcol").Value, Format(Val(FLD1 & ""), "###0.00"), 7)
            Case "QTY"
                ' qtyfreelot 1 and 3 give "10+2+1R" in one cell (3 adds the scheme, qtywithpack the
                ' pack), 2 gives separate qty and free cells, 6 to 8 the first two unit counts.
                Md = Mytable900.Fields("qtyfreelot").Value
                Al = Mytable900.Fields("qtyalign").Value
                If Md = 1 Or Md = 3 Then
                    T = LTrim(Str(Q))
                    If F <> 0 Then T = T & "+" & LTrim(Str(F))
                    If Rp <> 0 Then T = T & "+" & LTrim(Str(Rp)) & "R"
                    If Md = 3 Then T = T & LTrim(RTrim(SafeDosFieldString(rs, "scheme")))
                    W = 10
                    If Mytable900.Fields("qtywithpack").Value = True Then
                        S1 = SafeDosFieldDouble(rs, "pack1")
                        S2 = SafeDosFieldDouble(rs, "pack2")
                        If S1 <> 0 And S2 <> 0 Then
                            S1 = S1 & "x" & S2 & Mid(SafeDosFieldString(rs, "subhead1"), 1, 3)
                        ElseIf S1 <> 0 Or S2 <> 0 Then
                            S1 = (S1 + S2) & Mid(SafeDosFieldString(rs, "subhead1"), 1, 5)
                        Else
                            S1 = SafeDosFieldString(rs, "subhead1")
                        End If
                        T = T & " x" & AlignLeft(Mid(S1, 1, Mytable900.Fields("packprintsize").Value), Mytable900.Fields("packprintsize").Value)
                        W = Len(T)
                    End If
                    If Mytable900.Fields("qty").Value = True Then AddProductCell(Tab2, Tval2, pt2, Mytable900.Fields("qtycol").Value, T, W, Al)
                ElseIf Md = 2 Then
                    If Mytable900.Fields("qty").Value = True Then AddProductCell(Tab2, Tval2, pt2, Mytable900.Fields("qtycol").Value, Str(Q), 5, Al)
                    T = LTrim(Str(F))
                    If Rp <> 0 Then T = T & "+" & LTrim(Str(Rp)) & "R"
                    If Mytable900.Fields("free").Value = True Then AddProductCell(Tab2, Tval2, pt2, Mytable900.Fields("freecol").Value, T, 5, Al)
                ElseIf Md = 6 Or Md = 7 Or Md = 8 Then
                    S1 = "-"
                    S2 = ""
                    If Md = 7 Then S1 = "/"
                    If Md = 8 Then
                        Dim Un As New ADODB.Recordset
                        Dim Cmd As New ADODB.Command
                        Cmd.ActiveConnection = GlobalConnection
                        Cmd.CommandText = "SELECT unitname.unitname FROM ((product LEFT JOIN Unit ON product.unit=unit.unitno) LEFT JOIN unitdetail ON unit.unitno=unitdetail.unitno) LEFT JOIN UnitName ON unitdetail.unitNameNo=UnitName.Sno WHERE pno1=?"
                        Cmd.Parameters.Append(Cmd.CreateParameter("p1", DataTypeEnum.adDouble, ParameterDirectionEnum.adParamInput, 8, SafeDosFieldDouble(rs, "pno1")))
                        Un.Open(Cmd, , CursorTypeEnum.adOpenStatic)
                        S2 = Un.Fields("unitname").Value & ""
                        Un.MoveNext()
                        S1 = S2 & ","
                        S2 = Un.Fields("unitname").Value & ""
                    End If
                    W = IIf(Mytable900.Fields("qtysize").Value = 13, 13, 7)
                    T = LTrim(Str(SafeDosFieldDouble(rs, "UV1")))
                    If SafeDosFieldDouble(rs, "UV2") <> 0 Then T = T & S1 & LTrim(Str(SafeDosFieldDouble(rs, "UV2"))) & S2
                    If Mytable900.Fields("qty").Value = True Then AddProductCell(Tab2, Tval2, pt2, Mytable900.Fields("qtycol").Value, T, W, Al)
                    T = LTrim(Str(SafeDosFieldDouble(rs, "FUV1")))
                    If SafeDosFieldDouble(rs, "FUV2") <> 0 Then T = T & S1 & LTrim(Str(SafeDosFieldDouble(rs, "FUV2"))) & S2
                    If Mytable900.Fields("free").Value = True Then AddProductCell(Tab2, Tval2, pt2, Mytable900.Fields("freecol").Value, T, W, Al)
                End If
            Case "TRADERATE"
                ' traderatestyle 2 takes the discount off, 3 adds the tax per unit.
                T = SafeDosFieldDouble(rs, "traderate")
                W = 7
                If SameLayout Then
                    St = Mytable901.Fields("traderatestyle").Value
                    W = Mytable901.Fields("tradeRateprintsize").Value
                    Al = Mytable901.Fields("tradeRatealign").Value
                    If St = 2 Then T = T - ((T / 100) * Dp)
                    If St = 3 Then T = T + (TaxCalFirst(R, SafeDosFieldDouble(rs, "mrp"), Q, F, Dp, SafeDosFieldString(rs, "taxper"), 0, 0, 0) / Q)
                End If
                AddProductCell(Tab2, Tval2, pt2, Mytable900.Fields("traderatecol").Value, DecimalUpto24Num(T), W, Al)
            Case "SALERATE"
                ' The stored rate when actualratescheme is set or there is no orgrate; saleratestyle
                ' 2 takes the discount off.
                T = R
                If Mytable900.Fields("actualratescheme").Value <= 0 And SafeDosFieldDouble(rs, "orgrate") <> 0 Then T = SafeDosFieldDouble(rs, "orgrate")
                W = 7
                If SameLayout Then
                    W = Mytable901.Fields("SaleRateprintsize").Value
                    Al = Mytable901.Fields("SaleRatealign").Value
                    If Mytable901.Fields("saleratestyle").Value = 2 Then T = T - ((R / 100) * Dp)
                End If
                AddProductCell(Tab2, Tval2, pt2, Mytable900.Fields("saleratecol").Value, DecimalUpto24Num(T), W, Al)
            Case "SHORT"
                AddProductCell(Tab2, Tval2, pt2, Mytable900.Fields("shortcol").Value, Format(SafeDosFieldDouble(rs, "amount") - SafeDosFieldDouble(rs, "discount"), "########0.00"), 9)
            Case "DISCOUNTAMOUNT"
                AddProductCell(Tab2, Tval2, pt2, Mytable900.Fields("discountamountcol").Value, Format(SafeDosFieldDouble(rs, "discount"), "####0.00"), 7)
            Case "PACKQTY"
                ' Quantity in packs of pack1.
                If SafeDosFieldDouble(rs, "pack1") <> 0 Then T = Format(Q / SafeDosFieldDouble(rs, "pack1"), "####0.00")
                AddProductCell(Tab2, Tval2, pt2, Mytable900.Fields("PackQtycol").Value, T, Mytable900.Fields("PackQtyprintsize").Value, Mytable900.Fields("PackQtyalign").Value)
            Case "BATCHTOPRINT"
                ' Alignment "U" prints a rule of BatchToPrintNameSize dashes instead.
                W = Mytable900.Fields("BatchToPrintNameSize").Value
                T = Mid(SafeDosFieldString(rs, "batchtoprint"), 1, W)
                If UCase(Mytable900.Fields("BatchToPrintalign").Value) = "U" Then T = New String("-"c, W)
                AddProductCell(Tab2, Tval2, pt2, Mytable900.Fields("batchtoprintcol").Value, T, W, "L")
            Case "DISCOUNTRS"
                AddProductCell(Tab2, Tval2, pt2, Mytable900.Fields("DiscountRscol").Value, Format(SafeDosFieldDouble(rs, "discountrs"), "####0.00"), Mytable900.Fields("DiscountRsprintsize").Value)
            Case "NETSALERATE"
                AddProductCell(Tab2, Tval2, pt2, Mytable900.Fields("netsaleratecol").Value, DecimalUpto24Num(SafeDosFieldDouble(rs, "netrate")), 7)
            Case "DISCOUNTRSQTY"
                Stem = "DiscountRsqty" : T = Format(SafeDosFieldDouble(rs, "discountrs") * Q, "#####0.00")
            Case "TOTQTY"
                Stem = "Totqty" : T = LTrim(Str(Q + F + Rp))
            Case "MRPTOTAL"
                ' MRP times quantity, with free goods when MrpTotalwithFree is set.
                If Mytable901.Fields("MrpTotalwithFree").Value = True Then Q = Q + F
                Stem = "MrpTotal" : T = Format(SafeDosFieldDouble(rs, "mrp") * Q, "#####0.00")
            Case "EXCISE"
                Stem = "excise" : T = Format(SafeDosFieldDouble(rs, "excise"), "#####0.00")
            Case "TRADEDISAMT"
                Stem = "tradedisamt" : T = Format(SafeDosFieldDouble(rs, "discount2Amt"), "#####0.00")
            Case "DISFORNET"
                Stem = "DisForNet" : T = Format(SafeDosFieldDouble(rs, "disfornet"), "#####0.00")
            Case "FREEAMT"
                Stem = "FreeAmt" : T = Format(R * F, "#####0.00")
            Case "INSTRATE"
                Stem = "instrate" : T = Format(SafeDosFieldDouble(rs, "instrate"), "#####0.00")
            Case "TRATEAMOUNT"
                Stem = "trateamount" : T = Format(SafeDosFieldDouble(rs, "traderate") * Q, "#####0.00")
            Case "RPLQTY"
                Stem = "rplqty" : T = LTrim(Str(Rp))
            Case "GODOWN"
                Stem = "Godown" : T = SafeDosFieldString(rs, "godownname") : Al = "L"
            Case "RACK"
                Stem = "Rack" : T = SafeDosFieldString(rs, "rack") : Al = "L"
            Case "WEIGHT"
                Stem = "Weight" : T = SafeDosFieldString(rs, "weight")
            Case "PRODCOMP"
                Stem = "ProdComp" : T = SafeDosFieldString(rs, "company") : Al = "L"
            Case "MARGINAMT"
                ' Margin per unit is MRP less rate; the total is that times quantity.
                Stem = "MarginAmt" : T = Format(SafeDosFieldDouble(rs, "mrp") - R, "#####0.00")
            Case "TOTALMARGINAMT"
                Stem = "TotMarginAmt" : T = Format((SafeDosFieldDouble(rs, "mrp") - R) * Q, "#####0.00")
            Case "MDISSUM"
                Stem = "dispertot" : T = Format(SafeDosFieldDouble(rs, "discount1") + SafeDosFieldDouble(rs, "discount2"), "##0.00")
            Case "PRDCOMPOSITION"
                Stem = "Composition" : T = SafeDosFieldString(rs, "composition") : Al = "L"
            Case "EXPTOPRINT"
                T = RG_ReturnExpDate(rs)
                If IsDate(T) Then T = Format(CDate(T), Replace(Replace(Replace(Trim(Mytable900.Fields("expdateformat").Value), "mm", "MM"), "YY", "yy"), "DD", "dd"))
                Stem = "exptoprint" : Al = "L"
            Case "GROUPNAME"
                Stem = "Prodgroup" : T = SafeDosFieldString(rs, "groupname") : Al = "L"
            Case "SALESMAN"
                Stem = "SALESMAN" : T = SafeDosFieldString(rs, "salesman") : Al = "L"
            Case "UNITNAME"
                Stem = "UnitName" : T = SafeDosFieldString(rs, "unitname") : Al = "L"
            Case "PIECEQTY"
                ' Quantity in pieces: packs times pack1.
                Stem = "PieceQty" : T = LTrim(Str(Q * IIf(SafeDosFieldDouble(rs, "pack1") = 0, 1, SafeDosFieldDouble(rs, "pack1"))))
            Case "PRODUCT_HSN"
                Stem = "PRODUCT_HSN" : T = SafeDosFieldString(rs, "prodpack") : Al = "L"
            Case "TAXABLE_AMT"
                Stem = "TAXABLE_AMT" : T = Format(SafeDosFieldDouble(rs, "double1"), "#####0.00")
            Case "CGST_TAXPER", "CGST_TAX", "SGST_TAXPER", "SGST_TAX", "IGST_TAXPER", "IGST_TAX", "CESS_TAXPER", "CESS_TAX", "SPECIFICCESS_PER", "SPECIFICCESS_TAX"
                ' temp4 holds "taxable|PMS|tax|PMS|percent" per GST type: string1 cess, string2 CGST,
                ' string3 SGST, string5 IGST, string6 specific cess.
                Stem = UCase(FldName)
                S1 = "string6"
                If Left(Stem, 4) = "CESS" Then S1 = "string1"
                If Left(Stem, 4) = "CGST" Then S1 = "string2"
                If Left(Stem, 4) = "SGST" Then S1 = "string3"
                If Left(Stem, 4) = "IGST" Then S1 = "string5"
                S1 = Split(SafeDosFieldString(rs, S1) & "|PMS|0|PMS|0", "|PMS|")
                T = Format(Val(S1(IIf(Right(Stem, 4) = "_TAX", 1, 2))), "####0.00")
            Case "DIS3_PER", "DIS4_PER"
                Stem = UCase(FldName) : T = Format(SafeDosFieldDouble(rs, "discount" & Mid(Stem, 4, 1)), "##0.00")
            Case "DIS3_AMT", "DIS4_AMT"
                Stem = UCase(FldName) : T = Format(SafeDosFieldDouble(rs, "discount" & Mid(Stem, 4, 1) & "Amt"), "####0.00")
            Case "CASERATE"
                Stem = "CaseRate" : T = Format(R * SafeDosFieldDouble(rs, "noofcase"), "#####0.00")
        End Select
        If Stem <> "" Then
            W = Mytable901.Fields(Para901Name(Stem, "printsize")).Value
            If UCase(Stem) = "GODOWN" Or UCase(Stem) = "RACK" Then T = Mid(T, 1, W)
            AddProductCell(Tab2, Tval2, pt2, Mytable901.Fields(Para901Name(Stem, "col")).Value, T, W, Al)
        End If
        Invoice4444ProductAdd = 0
    End Function

    ''' <summary>
    ''' The value the tax plan is charged on for one product line: TaxCalOnAmount with no extra
    ''' charge, account or flat discount.
    ''' </summary>
    Function TaxCalOnAmtProduct(ByVal Rate1 As Double, ByVal Mrp1 As Double, ByVal Qty1 As Double, ByVal Free1 As Double, ByVal Dis1 As Single, ByVal TaxPlan1 As String)
        TaxCalOnAmtProduct = TaxCalOnAmount(Rate1, Mrp1, Qty1, Free1, Dis1, TaxPlan1, 0, 0, 0)
    End Function

    ''' <summary>
    ''' Prints the interest line of a bill when the party has an interest rate: the rate and the due
    ''' date (bill date plus creditdays). Returns the lines printed, Nothing when none.
    ''' </summary>
    Public Function InterestDiscountPrint4444(ByVal pcode As Integer, ByVal invno As String, ByVal invdate As Date, ByVal invamount As Double) As Object
        On Error Resume Next
        Dim Rs As New ADODB.Recordset
        Dim Cmd As New ADODB.Command
        Cmd.ActiveConnection = GlobalConnection
        Cmd.CommandText = "select interestrate, creditdays from party where pcode=?"
        Cmd.Parameters.Append(Cmd.CreateParameter("p1", DataTypeEnum.adInteger, ParameterDirectionEnum.adParamInput, 4, pcode))
        Rs.Open(Cmd, , CursorTypeEnum.adOpenStatic)
        If Val(Rs.Fields("interestrate").Value & "") > 0 Then
            PrintLine(1, TAB(1), "Bill " & LTrim(RTrim(invno)) & " of Rs." & Format(invamount, "########0.00") & ": interest @ " & Format(Val(Rs.Fields("interestrate").Value & ""), "#0.00") & "% p.a. after " & Format(DateAdd(DateInterval.Day, Val(Rs.Fields("creditdays").Value & ""), invdate), "dd/MM/yyyy"))
            InterestDiscountPrint4444 = 1
        End If
    End Function
End Module
