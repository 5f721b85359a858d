Option Strict Off
Option Explicit On
Imports ADODB
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6
Partial Module pmsModDos2
    ''' <summary>
    ''' Prints the purchases, transfers in or challans (Mtable, keyed by sno and dated sdate) named
    ''' in Inv_No to WAreaAppPath &amp; PFile, Ncopy times over, each with its purchase-return section.
    ''' </summary>
    Public Sub PurchasePrintDosGeneral4444Half(ByVal Inv_No As String, Optional ByRef RecPrintName As String = "", Optional ByRef Ncopy As Short = 1, Optional ByVal Mtable As String = "", Optional ByVal Dtable As String = "", Optional ByRef PFile As String = "")
        ' Passes False to the shared routine, so documents are looked up by sno and sdate, the tax
        ' preparation gets the document number in quotes, and the purchase detail columns
        ' qtybilled, qtyfree, purchaserate, total and discountamount are read as quantity,
        ' freequantity, rate, amount and discount.
        DocPrintDosGeneral4444Half(Inv_No, RecPrintName, Ncopy, Mtable, Dtable, PFile, False)
    End Sub

    ''' <summary>
    ''' Prints the credit notes, debit notes or replacements in (Mtable, keyed by the number
    ''' creditno and dated creditdate) named in Inv_No to WAreaAppPath &amp; PFile, Ncopy times over.
    ''' </summary>
    Public Sub CreditPrintDosGeneral4444Half(ByVal Inv_No As String, Optional ByRef RecPrintName As String = "", Optional ByRef Ncopy As Short = 1, Optional ByVal Mtable As String = "", Optional ByVal Dtable As String = "", Optional ByRef PFile As String = "")
        ' Passes True to the shared routine, so documents are looked up by creditno and
        ' creditdate, the numbers in Inv_No are made numeric first, no purchase-return section is
        ' printed, and each line's status goes into the short column.
        DocPrintDosGeneral4444Half(Inv_No, RecPrintName, Ncopy, Mtable, Dtable, PFile, True)
    End Sub

    ''' <summary>
    ''' CreditPrintDosGeneral4444HalfPageHead for a return section: the rule length, page2 and hline
    ''' settings come from the layout row MyLayout instead of Mytable900.
    ''' </summary>
    Public Function CreditPrintDosGeneral4444HalfPageHead_SReturn(ByRef InP As Object, ByRef Tabs() As Short, ByRef tval() As String, ByVal MyLayout As ADODB.Recordset) As Short
        ' CreditPrintDosGeneral4444HalfPageHead reads its settings from the shared Mytable900, so
        ' the main layout is held here while the return layout takes its place.
        Dim MainLayout As ADODB.Recordset = Mytable900
        Mytable900 = MyLayout
        ' The header call runs with MyLayout as Mytable900, and its line count is returned
        ' unchanged.
        CreditPrintDosGeneral4444HalfPageHead_SReturn = CreditPrintDosGeneral4444HalfPageHead(InP, Tabs, tval)
        ' Putting the main layout back matters because the caller goes on printing from Mytable900
        ' after the return section.
        Mytable900 = MainLayout
    End Function

    ' The one flow of both entries above. The detail rows are read under the sale names (quantity,
    ' freequantity, rate, amount, discount, taxper) that the shared cell helpers read; these come
    ' first, so that they win over detail columns of the same name, and the stock dates come
    ' last, so that they stand in only for dates the detail row lacks.
    Private Sub DocPrintDosGeneral4444Half(ByVal Inv_No As String, ByRef RecPrintName As String, ByRef Ncopy As Short, ByVal Mtable As String, ByVal Dtable As String, ByRef PFile As String, ByVal IsCredit As Boolean)
        ' A failing statement is skipped, so a missing field leaves its cell blank.
        On Error Resume Next
        ' These are declared As Object and are late-bound. In particular t is reused as a string,
        ' a width, a number and a split array, and k is reused as a layout key and as a copy
        ' counter.
        Dim i, j, t, k, NII, Off, RDetail, UMRet, TotCol, SNo, D1, DocNo, TaxMode, PageBreakCol As Object
        Dim KeyFld, DateFld, Cols As String
        Dim PC As Short
        Dim PrnC As Short
        ' These totals are reset for each document. TotPageAmt is not reset per page, so it
        ' carries a running amount across the pages of one document.
        Dim TotQty, TotFree, TotCases, TotNet, TotPageAmt, RowAmt, QtyTotal As Double
        Dim RRate, RMRP, RQty, RFQty, Z1, Z2, ROrgRate As Double
        Dim RDis As Single
        Dim RTax As String
        ' Index 0 of these arrays is never used. RDetail counts the row's cells from 1, and UMRet
        ' counts the header columns from 1.
        Dim ProdColHeader(30) As Short
        Dim ProdItemStringHeader(30) As String
        Dim SPrintCol(30) As Short
        Dim SItemString(30) As String
        ' The totals row has at most five cells, so ten slots are enough.
        Dim SNCPrintCol(10) As Short
        Dim SNCItemString(10) As String
        ' This array stays all zero and fills three of the footer's amount arguments.
        Dim ZeroArr(20) As Double
        ' Each buffer's length is the width that RSet right-aligns into. For example, a 9-wide Amt
        ' turns "123.45" into "   123.45".
        Dim Amt As New VB6.FixedLengthString(9)
        Dim Qty As New VB6.FixedLengthString(10)
        Dim Disper As New VB6.FixedLengthString(6)
        Dim DisRs As New VB6.FixedLengthString(5)
        Dim FLStyle As New VB6.FixedLengthString(7)
        Dim MFTotal1 As New VB6.FixedLengthString(8)
        Dim rsM As New ADODB.Recordset
        Dim rsD As New ADODB.Recordset
        Dim rs As New ADODB.Recordset
        ' Each comma-separated entry is one document. An empty Inv_No still gives one empty entry.
        Dim InvArr() As String = Split(Inv_No, ",")
        ' When this returns 1, every product name cell is passed through RG_ProductStyle.
        Dim PrintItemCode As Short = RG_ProductBoldStyle()

        ' TaxMode only chooses the mode handed to RG_PrepareTaxCalProductWise. Credit notes use 4,
        ' DEBIT 5 and REPLACEIN 13; purchases use 2, TRANSFERIN 3 and CHALLAN 9.
        If IsCredit Then
            KeyFld = "creditno"
            DateFld = "creditdate"
            TaxMode = 4
            If UCase(Mtable) = "DEBIT" Then TaxMode = 5
            If UCase(Mtable) = "REPLACEIN" Then TaxMode = 13
            For i = 0 To UBound(InvArr)
                ' Each credit number is normalised: " 0012" becomes 12 through Val, then " 12"
                ' through Str, then "12" through LTrim. Non-numeric text becomes "0".
                InvArr(i) = LTrim(Str(Val(InvArr(i))))
            Next
        Else
            KeyFld = "sno"
            DateFld = "sdate"
            TaxMode = 2
            If UCase(Mtable) = "TRANSFERIN" Then TaxMode = 3
            If UCase(Mtable) = "CHALLAN" Then TaxMode = 9
        End If

        ' These module-level recordsets may still be open from an earlier print, so they are
        ' closed before being reopened.
        If Mytable1000.State = ObjectStateEnum.adStateOpen Then Mytable1000.Close()
        If Mytable328.State = ObjectStateEnum.adStateOpen Then Mytable328.Close()
        Mytable1000.Open("select * from company", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        Mytable328.Open("select * from parameter", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        ' Both layout tables are selected by RecPrintName. Mytable900 drives nearly every column
        ' and page setting below, and Mytable901 supplies the optional extras.
        OpenDosByValues(Mytable900, "select * from distributionparameter where recordname=?", RecPrintName)
        OpenDosByValues(Mytable901, "select * from distributionpara where recordname=?", RecPrintName)
        ' One ? is built per document: three entries give Space(3), which becomes ",?,?,?", and
        ' Mid from character 2 gives "?,?,?". The documents come back by date, then by number, and
        ' the left join leaves party_nm empty when the party is missing.
        OpenDosByValues(rsM, "select " & Mtable & ".*,party.pname as party_nm from " & Mtable & " left join party on " & Mtable & ".pcode=party.pcode where " & Mtable & "." & KeyFld & " in (" & Mid(Replace(Space(UBound(InvArr) + 1), " ", ",?"), 2) & ") order by " & Mtable & "." & DateFld & "," & Mtable & "." & KeyFld, InvArr)
        ' ProdColumnHeader fills the header column positions and returns their count. A row cell
        ' prints only where its column equals one of these positions.
        UMRet = ProdColumnHeader(ProdColHeader, ProdItemStringHeader, 0)

        ' The account-group parties receive each document's amounts from TaxCalPrint, as in
        ' InvoicePrintDosGeneral4444Half, and go to the footer.
        rs.Open("select party.pcode from party left join groupaccount on party.accounttype=groupaccount.groupaccno where groupaccount.groupaccno=20 or groupaccount.groupunder=20 order by party.accountorder, party.pname", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        ' A static cursor gives a usable RecordCount. The arrays are sized for indexes 1 to
        ' NoOfAccountGroup, and when there are no such parties the loops over them never run.
        Dim NoOfAccountGroup As Short = rs.RecordCount
        Dim MfgNameArr(NoOfAccountGroup) As String
        Dim MfgMrpArr(NoOfAccountGroup) As Double
        Dim MfgOrgMrpArr(NoOfAccountGroup) As Double
        For i = 1 To NoOfAccountGroup
            ' Party codes are stored as trimmed text so that TaxCalPrint can match amounts to
            ' them.
            MfgNameArr(i) = LTrim(Str(rs.Fields("pcode").Value))
            rs.MoveNext()
        Next
        ' This is the column where the "Cont.. on Pg" note is printed. It is 50 when the layout
        ' leaves it at 0.
        If Mytable900.Fields("pagebreakline").Value = 0 Then PageBreakCol = 50 Else PageBreakCol = Mytable900.Fields("pagebreakline").Value

        ' All printing below goes to file number 1, which is closed only after every copy is
        ' written.
        FileOpen(1, WAreaAppPath & PFile, OpenMode.Output)
        Call TearOff()
        ' Each copy repeats the whole set of documents, and rsM is rewound for each pass. If Ncopy
        ' is 0 the file is still created, but nothing is printed into it.
        For PrnC = 1 To Ncopy
            If rsM.RecordCount > 0 Then rsM.MoveFirst()
            Do While SafeDosHasCurrentRecord(rsM)
                ' DocNo keys the detail query, the headers, the footer and the return section for
                ' this document.
                DocNo = rsM.Fields(KeyFld).Value
                ' The document's party is loaded into the shared Mytable3 before its pages are
                ' printed.
                OpenDosByValues(Mytable3, "select * from party where pcode=?", rsM.Fields("pcode").Value)
                ' When ProductOrder is 3, the product-wise tax preparation is skipped. A purchase
                ' number has its quotes doubled and is wrapped in quotes, so O'B becomes 'O''B'. A
                ' credit number is passed as plain digits.
                If Mytable900.Fields("ProductOrder").Value <> 3 Then
                    If IsCredit Then RG_PrepareTaxCalProductWise(LTrim(Str(DocNo)), TaxMode) Else RG_PrepareTaxCalProductWise("'" & Replace(DocNo, "'", "''") & "'", TaxMode)
                End If
                ' The # in Cols stands for the detail table name and is replaced in the next
                ' statement. Credit lines have no amount or discount aliases, so those cells come
                ' from the detail table's own columns.
                If IsCredit Then Cols = "#.rate1 as rate,#.quantityfree as freequantity,#.taxtype as taxper" Else Cols = "#.qtybilled as quantity,#.qtyfree as freequantity,#.purchaserate as rate,#.total as amount,#.discountamount as discount"
                ' A temp4 row is matched on the document, the product, the batch and autoinc. The
                ' stock row is matched on the batch and the product. Ordering by autoinc prints
                ' lines in the order they were entered.
                OpenDosByValues(rsD, "select " & Replace(Cols, "#", Dtable) & "," & Dtable & ".*,product.pname as product_nm,product.ProductPrintName as prdprintname,product.pno,product.flat,product.mfg,product.groupname,product.pack1,product.pack2,product.noofcase,product.prodpack,product.weight,product.rack,product.composition,unit.unitname,unit.subhead1,unit.subhead2,party.pname as Company,stock.mfgdate,stock.expdate,stock.instrate,stock.traderate,stock.netrate,temp4.string1,temp4.string2,temp4.string3,temp4.double1,temp4.string5,temp4.string6 from ((((" & _
                    Dtable & " left join temp4 on (" & Dtable & "." & KeyFld & "=temp4.InvNo) and (" & Dtable & ".pno1=temp4.double2) and (" & Dtable & ".batchno=temp4.string4) and (" & Dtable & ".autoinc=temp4.double3)) left join stock on (" & Dtable & ".batchno=stock.batchno) and (" & Dtable & ".pno1=stock.pno1)) left join product on " & _
                    Dtable & ".pno1=product.pno1) left join unit on product.unit=unit.unitno) left join party on product.company=party.pcode where " & Dtable & "." & KeyFld & "=? order by " & Dtable & ".autoinc", DocNo)

                ' The per-party amounts are cleared for each document, so TaxCalPrint's results
                ' for one document do not carry into the next.
                For i = 1 To NoOfAccountGroup
                    MfgMrpArr(i) = 0
                    MfgOrgMrpArr(i) = 0
                Next
                ' This first pass over the detail rows only feeds TaxCalPrint. The printing pass
                ' starts again from the first row.
                Do While SafeDosHasCurrentRecord(rsD)
                    RRate = SafeDosFieldDouble(rsD, "rate")
                    ' orgmrp is used when it is set; a value of 0 falls back to mrp.
                    RMRP = SafeDosFieldDouble(rsD, "orgmrp")
                    If RMRP = 0 Then RMRP = SafeDosFieldDouble(rsD, "mrp")
                    RQty = SafeDosFieldDouble(rsD, "quantity")
                    RFQty = SafeDosFieldDouble(rsD, "freequantity")
                    RDis = SafeDosFieldDouble(rsD, "discountper")
                    RTax = SafeDosFieldString(rsD, "taxper")
                    ROrgRate = SafeDosFieldDouble(rsD, "orgrate")
                    ' Z1 and Z2 are zeroed for every row before TaxCalPrint receives them.
                    Z1 = 0
                    Z2 = 0
                    TaxCalPrint(RRate, RMRP, RQty, RFQty, RDis, RTax, NoOfAccountGroup, MfgNameArr, MfgMrpArr, MfgOrgMrpArr, Z1, Z2, ROrgRate)
                    rsD.MoveNext()
                Loop
                ' The detail rows are rewound for the printing pass. An empty detail set still
                ' prints one page, with its header and totals.
                If rsD.RecordCount > 0 Then rsD.MoveFirst()

                TotQty = 0
                TotFree = 0
                TotCases = 0
                TotNet = 0
                TotPageAmt = 0
                ' SNo counts rows across all pages of the document, so the serial numbers continue
                ' after a page break.
                SNo = 0
                PC = 0
                ' Each pass prints one page. With pagewithoutheader 0 every page has the company
                ' header and the footer; otherwise later pages start with PageBreake4444's header.
                Do
                    PC = PC + 1
                    D1 = 0
                    ' The first page always gets the company header. Later pages get it only when
                    ' pagewithoutheader is 0.
                    If PC = 1 Or Mytable900.Fields("pagewithoutheader").Value = 0 Then
                        If Mytable900.Fields("companyhead").Value = True Then
                            If Mytable900.Fields("customhead").Value = False Then D1 = CompanyHeadDosGeneral4Half() Else D1 = HeaderDosGeneralCustom(rsM, 0)
                        End If
                    Else
                        ' PageBreake4444 receives the previous page number and the running
                        ' TotPageAmt, and its line count starts D1.
                        D1 = PageBreake4444(DocNo, Mytable900.Fields("PageHeaderSize").Value, PC - 1, rsM.Fields("pcode").Value, rsM.Fields(DateFld).Value, TotPageAmt, rsM.Fields("party_nm").Value)
                    End If
                    If Mytable900.Fields("productheader").Value = True Then
                        t = 0
                        ' A pheadertype of 1 prints the text column head and 2 the graphic one.
                        ' Any other value adds no lines.
                        If Mytable900.Fields("pheadertype").Value = 1 Then
                            If IsCredit Then t = CreditPrintDosGeneral4444HalfPageHead(DocNo, ProdColHeader, ProdItemStringHeader) Else t = PurchasePrintDosGeneral4444HalfPageHead(ProdColHeader, ProdItemStringHeader)
                        ElseIf Mytable900.Fields("pheadertype").Value = 2 Then
                            t = HalfPageHeadGraphics(DocNo, ProdColHeader, ProdItemStringHeader)
                        End If
                        D1 = D1 + t
                    End If

                    Do While SafeDosHasCurrentRecord(rsD)
                        ' The cells are gathered in layout-flag order and sorted by column before
                        ' printing.
                        RDetail = 0
                        If Mytable900.Fields("product").Value = True Then
                            t = SafeDosFieldString(rsD, "product_nm")
                            If Mytable328.Fields("productprintname").Value = True And Len(SafeDosFieldString(rsD, "prdprintname")) > 0 Then t = SafeDosFieldString(rsD, "prdprintname")
                            RDetail = RDetail + 1
                            SPrintCol(RDetail) = Mytable900.Fields("productcol").Value
                            ' The name is cut to one less than productprintsize and a space is put
                            ' in front. With a size of 20, the cell is a space plus up to 19
                            ' characters, padded to 20.
                            SItemString(RDetail) = AlignLeft(" " & Mid(t, 1, Mytable900.Fields("productprintsize").Value - 1), Mytable900.Fields("productprintsize").Value)
                            If PrintItemCode = 1 Then SItemString(RDetail) = RG_ProductStyle(SItemString(RDetail))
                        End If
                        If Mytable900.Fields("sno").Value = True Then
                            RDetail = RDetail + 1
                            SPrintCol(RDetail) = Mytable900.Fields("snocol").Value
                            ' The serial shown is the row count so far plus one, for example "3.".
                            SItemString(RDetail) = LTrim(Str(SNo + 1)) & "."
                        End If
                        If Mytable900.Fields("mfg").Value = True Then
                            ' Here t holds the numeric width, used for both the cut and the
                            ' padding.
                            t = Mytable900.Fields("mfgprintsize").Value
                            RDetail = RDetail + 1
                            SPrintCol(RDetail) = Mytable900.Fields("mfgcol").Value
                            SItemString(RDetail) = AlignLeft(Mid(SafeDosFieldString(rsD, "mfg"), 1, t), t)
                        End If
                        If Mytable900.Fields("pack").Value = True Then
                            ' pack1 10 with subhead1 STRIP gives "10STRIP"; both packs give "10x2STR".
                            i = SafeDosFieldDouble(rsD, "pack1")
                            j = SafeDosFieldDouble(rsD, "pack2")
                            t = SafeDosFieldString(rsD, "subhead1")
                            ' When both packs are 0, t stays the untrimmed subhead1, which is then
                            ' cut to packprintsize. With pack1 0 and pack2 6 the sum is used,
                            ' giving "6" followed by up to five letters.
                            If i = 0 And j = 0 Then
                            ElseIf i = 0 Or j = 0 Then
                                t = LTrim(Str(i + j)) & Mid(t, 1, 5)
                            Else
                                t = LTrim(Str(i)) & "x" & LTrim(Str(j)) & Mid(t, 1, 3)
                            End If
                            RDetail = RDetail + 1
                            SPrintCol(RDetail) = Mytable900.Fields("packcol").Value
                            SItemString(RDetail) = AlignLeft(Mid(t, 1, Mytable900.Fields("packprintsize").Value), Mytable900.Fields("packprintsize").Value)
                        End If
                        If Mytable900.Fields("batch").Value = True Then
                            t = Mytable900.Fields("batchprintsize").Value
                            RDetail = RDetail + 1
                            SPrintCol(RDetail) = Mytable900.Fields("batchcol").Value
                            SItemString(RDetail) = AlignLeft(Mid(SafeDosFieldString(rsD, "batchno"), 1, t), t)
                        End If
                        ' The scheme cell is added only when the row has scheme text, and it is
                        ' shown as, for example, "[10+1]".
                        If Mytable900.Fields("leakage").Value = True And Len(SafeDosFieldString(rsD, "scheme")) > 0 Then
                            RDetail = RDetail + 1
                            SPrintCol(RDetail) = Mytable900.Fields("leakagecol").Value
                            SItemString(RDetail) = "[" & SafeDosFieldString(rsD, "scheme") & "]"
                        End If
                        ' A stored "mm/YY" is a .NET "MM/yy".
                        t = Replace(Replace(Replace(Trim(Mytable900.Fields("expdateformat").Value), "mm", "MM"), "YY", "yy"), "DD", "dd")
                        ' The expiry cell is added only when RG_ReturnExpDate gives something that
                        ' parses as a date. The same format t is used for the manufacturing date.
                        If Mytable900.Fields("expdate").Value = True And IsDate(RG_ReturnExpDate(rsD)) Then
                            RDetail = RDetail + 1
                            SPrintCol(RDetail) = Mytable900.Fields("expdatecol").Value
                            SItemString(RDetail) = Format(CDate(RG_ReturnExpDate(rsD)), t)
                        End If
                        If Mytable900.Fields("mfgdate").Value = True And IsDate(SafeDosFieldValue(rsD, "mfgdate")) Then
                            RDetail = RDetail + 1
                            SPrintCol(RDetail) = Mytable900.Fields("mfgdatecol").Value
                            SItemString(RDetail) = Format(CDate(rsD.Fields("mfgdate").Value), t)
                        End If
                        ' A credit note line shows its status in the short column, as in the return
                        ' sections.
                        For Each k In Split("CASES,MRP,QTY,traderate,salerate,short,DISCOUNTAMOUNT,PACKQTY,BATCHTOPRINT,DiscountRs,NETSALERATE", ",")
                            If Mytable900.Fields(k).Value = True Or (k = "QTY" And Mytable900.Fields("Free").Value = True) Then
                                If k = "short" And IsCredit Then
                                    ' Any status other than F, B, E or P gives a blank cell, but
                                    ' the cell is still added.
                                    Select Case SafeDosFieldString(rsD, "status")
                                        Case "F" : t = "Sale Return"
                                        Case "B" : t = "Breakage"
                                        Case "E" : t = "Expired"
                                        Case "P" : t = "Price Diff."
                                        Case Else : t = ""
                                    End Select
                                    RDetail = RDetail + 1
                                    SPrintCol(RDetail) = Mytable900.Fields("shortcol").Value
                                    SItemString(RDetail) = t
                                Else
                                    t = ""
                                    ' For CASES and MRP a value, defaulting to 0 when the field is
                                    ' missing, is handed over. For every other key t is an empty
                                    ' string.
                                    If k = "CASES" Then t = SafeDosFieldValue(rsD, "noofcase", 0)
                                    If k = "MRP" Then t = SafeDosFieldValue(rsD, "mrp", 0)
                                    Call Invoice4444ProductAdd(rsD, SPrintCol, SItemString, RDetail, k, t)
                                End If
                            End If
                        Next
                        If Mytable900.Fields("discountrate").Value = True Then
                            ' The discount percentage is right-aligned in six characters, so 12.5
                            ' prints as " 12.50".
                            Disper.Value = RSet(Format(SafeDosFieldDouble(rsD, "discountper"), "##0.00"), Len(Disper.Value))
                            RDetail = RDetail + 1
                            SPrintCol(RDetail) = Mytable900.Fields("discountratecol").Value
                            SItemString(RDetail) = Disper.Value
                        End If
                        If Mytable900.Fields("taxrate").Value = True Then
                            ' The taxplan print name stands for the tax name when it has one.
                            t = SafeDosFieldString(rsD, "taxper")
                            ' The taxplan lookup runs again for every row, reusing rs.
                            OpenDosByValues(rs, "select printname from taxplan where taxname=?", t)
                            RDetail = RDetail + 1
                            SPrintCol(RDetail) = Mytable900.Fields("taxratecol").Value
                            SItemString(RDetail) = ItemAlignSize(SafeDosFieldString(rs, "printname", t), Mytable900.Fields("taxprintsize").Value, Mytable900.Fields("taxalign").Value)
                        End If
                        ' NetAmountStyle as in InvoicePrintDosGeneral4444Half: 2 is amount + tax, 5 also
                        ' less discount, 6 netrate * quantity, any other the row's NetAmount (its
                        ' amount when it has none).
                        t = 0
                        ' When Mytable901 has no row, t stays 0 and Case Else applies.
                        If Not Mytable901.EOF Then t = Mytable901.Fields("NetAmountStyle").Value
                        Select Case t
                            Case 2 : RowAmt = SafeDosFieldDouble(rsD, "amount") + SafeDosFieldDouble(rsD, "tax")
                            Case 5 : RowAmt = SafeDosFieldDouble(rsD, "amount") + SafeDosFieldDouble(rsD, "tax") - SafeDosFieldDouble(rsD, "discount")
                            Case 6 : RowAmt = SafeDosFieldDouble(rsD, "netrate") * SafeDosFieldDouble(rsD, "quantity")
                            ' For example, with amount 100, tax 5 and discount 10, style 2 gives
                            ' 105 and style 5 gives 95. With style 6, a netrate of 9.5 and
                            ' quantity 10 give 95.
                            Case Else : RowAmt = SafeDosFieldDouble(rsD, "NetAmount", SafeDosFieldDouble(rsD, "amount"))
                        End Select
                        ' Passing the amount through the two-decimal string rounds RowAmt itself,
                        ' so TotNet adds the rounded row amounts.
                        RowAmt = Format(RowAmt, "########0.00")
                        If Mytable900.Fields("netsaleamount").Value = True Then
                            ' The net row amount is right-aligned in nine characters.
                            Amt.Value = RSet(Format(RowAmt, "########0.00"), Len(Amt.Value))
                            RDetail = RDetail + 1
                            SPrintCol(RDetail) = Mytable900.Fields("netsaleamountcol").Value
                            SItemString(RDetail) = Amt.Value
                        End If
                        If Mytable900.Fields("amountrate").Value = True Then
                            Amt.Value = RSet(Format(SafeDosFieldDouble(rsD, "amount"), "########0.00"), Len(Amt.Value))
                            RDetail = RDetail + 1
                            SPrintCol(RDetail) = Mytable900.Fields("amountratecol").Value
                            SItemString(RDetail) = Amt.Value
                        End If
                        If Mytable900.Fields("taxamount").Value = True Then
                            FLStyle.Value = RSet(Format(SafeDosFieldDouble(rsD, "tax"), "####0.00"), Len(FLStyle.Value))
                            RDetail = RDetail + 1
                            SPrintCol(RDetail) = Mytable900.Fields("taxamountcol").Value
                            SItemString(RDetail) = FLStyle.Value
                        End If
                        If Mytable900.Fields("productcode").Value = True Then
                            t = SafeDosFieldString(rsD, "pno1")
                            ' A productcodeStyle of 2 prints pno instead of pno1. This applies
                            ' only when Mytable901 has a row.
                            If Not Mytable901.EOF Then If Mytable901.Fields("productcodeStyle").Value = 2 Then t = SafeDosFieldString(rsD, "pno")
                            RDetail = RDetail + 1
                            SPrintCol(RDetail) = Mytable900.Fields("ProductCodecol").Value
                            SItemString(RDetail) = ItemAlignSize(t, Mytable900.Fields("ProductCodeprintsize").Value, Mytable900.Fields("ProductCodealign").Value)
                        End If
                        ' The extra columns of Mytable901 apply when its record name is the layout's.
                        ' Each is "flag" or "flag=key" where the cell helper's key differs.
                        If Mytable901.RecordCount > 0 Then
                            ' The extras apply only when both record names match after trimming,
                            ' ignoring case.
                            If UCase(Trim(Mytable901.Fields("recordname").Value)) = UCase(Trim(Mytable900.Fields("recordname").Value)) Then
                                For Each k In Split("DiscountRsqty,totqty,excise,TradeDisAmt,DisForNet,FreeAmt,InstRate,TRateAmount,RplQty,Godown,RACK,Weight,ProdComp,MarginAmt,dispertot=mdissum,Composition=Prdcomposition,TotMarginAmt=TotalMarginAmt,exptoprint,Prodgroup=GROUPNAME,SALESMAN,UNITNAME,PIECEQTY,SGST_TAXPER,IGST_TAXPER,CGST_TAXPER,TAXABLE_AMT,PRODUCT_HSN,SGST_TAX,IGST_TAX,CGST_TAX,CESS_TAXPER,CESS_TAX,SPECIFICCESS_PER,SPECIFICCESS_TAX,DIS3_PER,DIS4_PER,DIS3_AMT,DIS4_AMT,CASERATE", ",")
                                    ' "dispertot=mdissum" becomes
                                    ' "dispertot=mdissum=dispertot=mdissum", so t(0) is the flag
                                    ' dispertot and t(1) the key mdissum. "RACK" becomes
                                    ' "RACK=RACK", so both parts are RACK.
                                    t = Split(k & "=" & k, "=")
                                    If Mytable901.Fields(t(0)).Value = True Then Call Invoice4444ProductAdd(rsD, SPrintCol, SItemString, RDetail, t(1), "")
                                Next
                                ' MrpTotalSTYLE 2 takes the MRP total from the cell helper; otherwise it
                                ' is worked out here.
                                If Mytable901.Fields("MrpTotalSTYLE").Value = 2 Then
                                    If Mytable901.Fields("mrptotal").Value = True Then Call Invoice4444ProductAdd(rsD, SPrintCol, SItemString, RDetail, "mrptotal", "")
                                ElseIf Mytable901.Fields("MrpTotal").Value = True Then
                                    ' The MRP total from TaxCalOnAmtProduct is right-aligned in
                                    ' eight characters and placed at MrpTotalcol of Mytable901.
                                    MFTotal1.Value = RSet(Format(TaxCalOnAmtProduct(SafeDosFieldDouble(rsD, "rate"), SafeDosFieldDouble(rsD, "mrp"), SafeDosFieldDouble(rsD, "quantity"), SafeDosFieldDouble(rsD, "freequantity"), SafeDosFieldDouble(rsD, "discountper"), SafeDosFieldString(rsD, "taxper")), "#####0.00"), Len(MFTotal1.Value))
                                    RDetail = RDetail + 1
                                    SPrintCol(RDetail) = Mytable901.Fields("MrpTotalcol").Value
                                    SItemString(RDetail) = MFTotal1.Value
                                End If
                            End If
                        End If

                        ' Cells go out in column order: a TAB left of the print position starts a
                        ' new line. A cell prints only at a header column; with page2 the row is
                        ' printed again page2pos further right.
                        For i = 1 To RDetail
                            ' This sort is ascending by column, and each column moves together
                            ' with its text. For example, columns 40, 5, 20 become 5, 40, 20 at
                            ' i=2, then 5, 20, 40 at i=3. Equal columns keep their order.
                            For j = 1 To i - 1
                                If SPrintCol(i) < SPrintCol(j) Then
                                    t = SPrintCol(i)
                                    SPrintCol(i) = SPrintCol(j)
                                    SPrintCol(j) = t
                                    t = SItemString(i)
                                    SItemString(i) = SItemString(j)
                                    SItemString(j) = t
                                End If
                            Next
                        Next
                        Call PrintStyle()
                        ' With page2 set, the same row is printed a second time at an offset of
                        ' page2pos, for a side-by-side half page.
                        For k = 1 To If(Mytable900.Fields("page2").Value = True, 2, 1)
                            Off = 0
                            If k = 2 Then Off = Mytable900.Fields("page2pos").Value
                            For i = 1 To UMRet
                                For j = 1 To RDetail
                                    ' Only the first cell sitting at a header's column prints. A
                                    ' cell whose column matches no header is dropped.
                                    If ProdColHeader(i) = SPrintCol(j) Then
                                        If Mytable900.Fields("hline").Value = True Then Print(1, TAB(Off + ProdColHeader(i)), "|" & SItemString(j)) Else Print(1, TAB(Off + ProdColHeader(i)), SItemString(j))
                                        ' NII marks the end of the last cell printed, where the
                                        ' closing bar goes.
                                        NII = Off + ProdColHeader(i) + Len(SItemString(j)) + 1
                                        Exit For
                                    End If
                                Next
                            Next
                            If Mytable900.Fields("hline").Value = True Then Print(1, TAB(NII), "|")
                        Next
                        D1 = D1 + 1
                        SNo = SNo + 1
                        ' An actual-rate line is printed only when orgrate is positive. Setting 1
                        ' adds the scheme text and setting 2 leaves it out, and each adds one line
                        ' to D1.
                        If SafeDosFieldDouble(rsD, "orgrate") > 0 And Mytable900.Fields("actualratescheme").Value = 1 Then
                            Print(1, TAB(Mytable900.Fields("actualratecol").Value), "Actual Rate =" + DecimalUpto24Num(Str(rsD.Fields("orgrate").Value)) + " [Scheme=" + SafeDosFieldString(rsD, "scheme") + "]")
                            D1 = D1 + 1
                        ElseIf SafeDosFieldDouble(rsD, "orgrate") > 0 And Mytable900.Fields("actualratescheme").Value = 2 Then
                            Print(1, TAB(Mytable900.Fields("actualratecol").Value), "Actual Rate =" + DecimalUpto24Num(Str(rsD.Fields("orgrate").Value)))
                            D1 = D1 + 1
                        End If
                        ' These ESC/P codes reset the print mode and turn underlining off after
                        ' the styled row.
                        Print(1, Chr(27) & "!" & Chr(0) & Chr(27) & "-" & Chr(48))
                        If Mytable900.Fields("vline").Value = True Then
                            ' A rule is drawn after every vlinesize rows. A size of 5 draws one
                            ' after rows 5, 10 and so on.
                            If SNo Mod Mytable900.Fields("vlinesize").Value = 0 Then
                                PrintLine(1, TAB(1), New String("-"c, Mytable900.Fields("prodlinesize").Value))
                                D1 = D1 + 1
                            End If
                        End If
                        TotQty = TotQty + SafeDosFieldDouble(rsD, "quantity")
                        TotFree = TotFree + SafeDosFieldDouble(rsD, "freequantity")
                        ' Cases count paid plus free quantity over the case size. For example, 20
                        ' plus 4 with noofcase 12 gives 2. Rows with no case size add nothing.
                        If SafeDosFieldDouble(rsD, "noofcase") <> 0 Then TotCases = TotCases + (SafeDosFieldDouble(rsD, "quantity") + SafeDosFieldDouble(rsD, "freequantity")) / SafeDosFieldDouble(rsD, "noofcase")
                        TotNet = TotNet + RowAmt
                        ' Any pagetotal other than 1, 2 or 3 leaves the running page amount
                        ' unchanged.
                        Select Case Mytable900.Fields("pagetotal").Value
                            Case 1 : TotPageAmt = TotPageAmt + SafeDosFieldDouble(rsD, "amount")
                            Case 2 : TotPageAmt = TotPageAmt + RowAmt
                            Case 3 : TotPageAmt = TotPageAmt + SafeDosFieldDouble(rsD, "amount") - SafeDosFieldDouble(rsD, "discount")
                        End Select
                        rsD.MoveNext()
                        ' The page breaks when the rows, the footer and one line would fill it.
                        If Mytable900.Fields("pagelength").Value > 0 And SafeDosHasCurrentRecord(rsD) And D1 + Mytable900.Fields("footersize").Value + 1 >= Mytable900.Fields("pagelength").Value Then
                            PrintLine(1, TAB(PageBreakCol), "Pg: " & PC & " Cont.. on Pg: " & PC + 1)
                            D1 = D1 + 1
                            Exit Do
                        End If
                    Loop

                    ' Rows remaining means this page ends partway through the document.
                    If SafeDosHasCurrentRecord(rsD) Then
                        If Mytable900.Fields("pagewithoutheader").Value = 0 Then
                            ' Filler lines bring the page down to the footer. The footer gets the
                            ' account-group amounts of the whole document, which were worked out
                            ' before printing.
                            D1 = D1 + InsertSpace(Mytable900.Fields("pagelength").Value - (D1 + Mytable900.Fields("footersize").Value), ProdColHeader, SPrintCol, SItemString, UMRet, RDetail)
                            D1 = D1 + FooterDosGeneralCustom(MfgNameArr, MfgMrpArr, MfgOrgMrpArr, DocNo, ZeroArr, ZeroArr, ZeroArr, 0, 0, 0, rsM, D1, 0, UCase(Mtable))
                        End If
                        ' The page is padded with blank lines up to pagelength. Nothing is added
                        ' if D1 has already reached it.
                        For i = D1 + 1 To Mytable900.Fields("pagelength").Value
                            PrintLine(1, " ")
                        Next
                    Else
                        ' With pageend 0 the return section and the filler come before the totals,
                        ' so that the footer ends the page; otherwise the return section follows the
                        ' totals and the filler the footer.
                        If Mytable900.Fields("pageend").Value = 0 Then
                            ' PurReturnDosGeneral4444 returns the line it reached, so its result
                            ' replaces D1 rather than being added to it.
                            If IsCredit = False Then D1 = PurReturnDosGeneral4444(Mtable, DocNo, PC, rsM, rsM.Fields(DateFld).Value, D1)
                            ' One line is kept free for the totals row. With pagelength 66,
                            ' footersize 10 and D1 40, 15 filler lines are added.
                            D1 = D1 + InsertSpace(Mytable900.Fields("pagelength").Value - (D1 + Mytable900.Fields("footersize").Value + 1), ProdColHeader, SPrintCol, SItemString, UMRet, RDetail)
                            ' DC2, or Chr(18), cancels condensed printing before the totals.
                            Print(1, TAB(1), Chr(18))
                        End If

                        ' The totals row: private mark, item count, cases, quantity (with free
                        ' added in when totalfree is set) and the rounded net total.
                        TotCol = 0
                        If Mytable900.Fields("privatemark").Value = True And Len(Trim(Mytable900.Fields("privatemarkprint").Value)) > 0 Then
                            TotCol = TotCol + 1
                            SNCPrintCol(TotCol) = Mytable900.Fields("privatemarkcol").Value
                            ' The private mark cell is the layout's label text followed by the
                            ' document's own privatemark value.
                            SNCItemString(TotCol) = Mytable900.Fields("privatemarkprint").Value + SafeDosFieldString(rsM, "privatemark")
                        End If
                        If Len(Trim(Mytable900.Fields("noofitemprint").Value)) > 0 Then
                            TotCol = TotCol + 1
                            SNCPrintCol(TotCol) = Mytable900.Fields("noofitemcol").Value
                            ' The item count comes from the document's noitem field, then from
                            ' noofitem, and falls back to the number of rows printed.
                            SNCItemString(TotCol) = Mytable900.Fields("noofitemprint").Value + " " + SafeDosFieldString(rsM, "noitem", SafeDosFieldString(rsM, "noofitem", LTrim(Str(SNo))))
                        End If
                        If Mytable900.Fields("totalcases").Value = True Then
                            ' The case total is right-aligned in five characters, so 2.5 prints as
                            ' "  2.5".
                            DisRs.Value = RSet(LTrim(Str(TotCases)), Len(DisRs.Value))
                            TotCol = TotCol + 1
                            SNCPrintCol(TotCol) = Mytable900.Fields("casescol").Value
                            SNCItemString(TotCol) = DisRs.Value
                        End If
                        If Mytable900.Fields("totalqty").Value = True Or Mytable900.Fields("totalfree").Value = True Then
                            ' With only totalfree set, the cell shows the free quantity alone.
                            ' With both flags set, it shows paid plus free.
                            If Mytable900.Fields("totalqty").Value = True Then QtyTotal = TotQty Else QtyTotal = 0
                            If Mytable900.Fields("totalfree").Value = True Then QtyTotal = QtyTotal + TotFree
                            Qty.Value = RSet(LTrim(Str(QtyTotal)), Len(Qty.Value))
                            ' A qtyalign of L or C re-aligns the total. Any other value leaves it
                            ' right-aligned.
                            If UCase(Trim(Mytable900.Fields("qtyalign").Value)) = "L" Then Qty.Value = LSet(LTrim(Qty.Value), Len(Qty.Value))
                            If UCase(Trim(Mytable900.Fields("qtyalign").Value)) = "C" Then Qty.Value = AlignCentre(LTrim(Qty.Value), Len(Qty.Value))
                            TotCol = TotCol + 1
                            SNCPrintCol(TotCol) = Mytable900.Fields("qtycol").Value
                            SNCItemString(TotCol) = Qty.Value
                        End If
                        If Mytable900.Fields("nettotal").Value = True Then
                            ' The net total is rounded to whole units before formatting.
                            ' Math.Round rounds halves to even, so 1234.56 gives "1235.00" and
                            ' 1234.5 gives "1234.00".
                            Qty.Value = RSet(Format(Math.Round(TotNet, 0), "######0.00"), Len(Qty.Value))
                            TotCol = TotCol + 1
                            SNCPrintCol(TotCol) = Mytable900.Fields("netsaleamountcol").Value
                            SNCItemString(TotCol) = Qty.Value
                        End If
                        ' The totals cells are sorted by column in the same way as the row cells.
                        For i = 1 To TotCol
                            For j = 1 To i - 1
                                If SNCPrintCol(i) < SNCPrintCol(j) Then
                                    t = SNCPrintCol(i)
                                    SNCPrintCol(i) = SNCPrintCol(j)
                                    SNCPrintCol(j) = t
                                    t = SNCItemString(i)
                                    SNCItemString(i) = SNCItemString(j)
                                    SNCItemString(j) = t
                                End If
                            Next
                        Next
                        Call PrintStyle()
                        For i = 1 To TotCol
                            Print(1, TAB(SNCPrintCol(i)), SNCItemString(i))
                        Next
                        Print(1, Chr(27) & "!" & Chr(0) & Chr(27) & "-" & Chr(48))
                        Print(1, TAB(1), Chr(18))
                        D1 = D1 + 1
                        ' When pageend is not 0, the return section of a purchase or transfer in
                        ' follows the totals row and comes before the footer.
                        If Mytable900.Fields("pageend").Value <> 0 And IsCredit = False Then D1 = PurReturnDosGeneral4444(Mtable, DocNo, PC, rsM, rsM.Fields(DateFld).Value, D1)

                        D1 = D1 + FooterDosGeneralCustom(MfgNameArr, MfgMrpArr, MfgOrgMrpArr, DocNo, ZeroArr, ZeroArr, ZeroArr, 0, 0, 0, rsM, D1, 0, UCase(Mtable))
                        ' Here the filler fills the page after the footer, counting from the
                        ' current D1.
                        If Mytable900.Fields("pageend").Value <> 0 Then D1 = D1 + InsertSpace(Mytable900.Fields("pagelength").Value - D1, ProdColHeader, SPrintCol, SItemString, UMRet, RDetail)
                        For i = D1 + 1 To Mytable900.Fields("pagelength").Value
                            PrintLine(1, " ")
                        Next
                    End If
                Loop While SafeDosHasCurrentRecord(rsD)
                ' Extra blank lines separate one document from the next.
                For i = 1 To Mytable900.Fields("extralines").Value
                    PrintLine(1, " ")
                Next
                ' The next document starts on fresh pages with its own totals and page count.
                rsM.MoveNext()
            Loop
        Next
        ' TearOffPrint closes the run that TearOff opened before the file is closed.
        Call TearOffPrint()
        FileClose(1)
    End Sub

    ' The purchase-return section of a purchase or transfer in, printed from line D1 of page PC.
    ' A layout "<recordname>_return" selects the custom section. It returns the line reached.
    Private Function PurReturnDosGeneral4444(ByVal Mtable As String, ByVal DocNo As Object, ByRef PC As Short, ByVal rsM As ADODB.Recordset, ByVal DocDate As Object, ByVal D1 As Object) As Object
        On Error Resume Next
        Dim rs As New ADODB.Recordset
        Dim TblName As String = "PURCHASE"
        ' The starting line is returned unchanged when no section is printed.
        PurReturnDosGeneral4444 = D1
        ' Challans and layouts with the e&oe flag set print no return section.
        If UCase(Mtable) = "CHALLAN" Or Mytable900.Fields("e&oe").Value = True Then Exit Function
        If UCase(Mtable) = "TRANSFERIN" Then TblName = "TIN"
        ' For a layout named "PUR1", a layout named "pur1_return" or "PUR1_RETURN" is found,
        ' because the comparison ignores case.
        OpenDosByValues(rs, "select recordname from distributionparameter where ucase(recordname)=?", UCase(Trim(Mytable900.Fields("recordname").Value) & "_return"))
        If rs.RecordCount > 0 Then
            ' The custom section receives the record name exactly as stored in the found layout.
            PurReturnDosGeneral4444 = RG_PurReturn4444Custom(DocNo, PC, rsM.Fields("pcode").Value, DocDate, D1, rs.Fields("recordname").Value, rsM, TblName)
        Else
            ' Without a _return layout, the standard return detail is printed for the PURCHASE or
            ' TIN table.
            PurReturnDosGeneral4444 = RG_PurDetailPrint4444(DocNo, PC, rsM.Fields("pcode").Value, DocDate, D1, TblName)
        End If
    End Function

    ' Opens Rs (closing it first when open) with the SQL's ? marks bound to Vals in order.
    Private Sub OpenDosByValues(ByVal Rs As ADODB.Recordset, ByVal Sql As String, ByVal ParamArray Vals() As Object)
        Dim Cmd As New ADODB.Command
        Dim V As Object
        ' Closing first lets one recordset be reopened with a new query each time, as the detail,
        ' party and taxplan lookups do.
        If Rs.State = ObjectStateEnum.adStateOpen Then Rs.Close()
        Cmd.ActiveConnection = GlobalConnection
        Cmd.CommandText = Sql
        For Each V In Vals
            ' Each value is bound as text in order of the ? marks. V & "" turns Nothing into an
            ' empty string, and the size is at least 1 so that an empty value still has a valid
            ' width.
            Cmd.Parameters.Append(Cmd.CreateParameter("p", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, Math.Max(1, Len(V & "")), V & ""))
        Next
        ' A static cursor gives RecordCount and MoveFirst, which the callers rely on.
        Rs.Open(Cmd, , CursorTypeEnum.adOpenStatic)
    End Sub
End Module
