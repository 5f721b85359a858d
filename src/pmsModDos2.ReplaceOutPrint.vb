' Writes one or more replacement-out invoices into a plain-text print file as DOS-style printer
' output, for a comma-separated set of invoice numbers, repeated Ncopy times. The layout comes
' from the distributionparameter and distributionpara records named by RecPrintName, which choose
' the columns, their widths and their print positions. For each invoice, every REPLACEOUTdetail
' row first goes through TaxCalPrint to fill per-party totals. The code then loads the invoice
' rows joined with pivoted variety quantities, temp4, stock, product and unit data, and prints a
' header, the product rows, filler lines, a totals line and a footer, going back to the header
' whenever a page fills. Each product row is collected as column and text pairs in BOSAV and BSAV,
' sorted by column, and matched against the header positions in BPOS before it is written to file
' number 1.
Option Strict Off
Option Explicit On
Imports ADODB
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6
Partial Module pmsModDos2
    ''' <summary>
    ''' Inv_No is a comma-separated list of invoice numbers and is passed by value, so the
    ''' normalized list built below stays inside this method. RecPrintName selects both layout
    ''' records. Ncopy repeats the whole set of invoices. Mtable and Dtable name the invoice table
    ''' and the detail table used in the SQL. PFile is the output file name, placed under
    ''' WAreaAppPath.
    ''' </summary>
    Public Sub ReplaceOutPrintDosGeneral4444Half(ByVal Inv_No As String, Optional ByRef RecPrintName As String = "", Optional ByRef Ncopy As Short = 1, Optional ByVal Mtable As String = "", Optional ByVal Dtable As String = "", Optional ByRef PFile As String = "")
        ' From here on, any runtime error is discarded and the next statement runs, so a failed
        ' query or a missing field never reaches the caller. Later statements carry on with
        ' whatever state the failure left behind, which a maintainer has to keep in mind when
        ' adding code.
        On Error Resume Next

        ' Most working values are declared As Object. Under Option Strict Off they are late bound,
        ' so arithmetic, comparisons and string joins on them convert types at run time instead of
        ' at compile time.
        Dim InvCounter, GroupTotal, p_j, PartyIdx, KK, K, FillLine, EndPos, S3, SortIdx As Object
        Dim BatchDashSize, TaxLabel, RowCellCount, p_bz, CountNoInv, J, p_cb, RowCount, PartyShort, incComp As Object
        Dim TotalRow, NoMoreline, TaxLineCount, Nettotal_int, TotFreeQty, NoOfBSAINCRS, GTRNo1, ActualRateCol, Page2Pos, TempStr As Object
        Dim DISC, SchemeA, GRAMT, TradeA, MrpTotal, SizeField, Cnt, SizeW, sMcol, ProdCode As Object
        Dim ntrate, Rssa, TaxKey, TradeRate, DiscRate, BatchLen, PlusPos, BatchStr, sd, PackStr As Object
        Dim Mfgs, ExpDates, dtfor, Scheme, Prod34, ItemMrp, Flatrate_Int, Rate, Prsize, NoOfCases As Object
        Dim Pack2, Pack1, MfgDate, ExpDate, SubHead, TempStar, MfgStr, flat, PNo, PNO2 As Object
        Dim PNo1, W, Z, Y, X, PageDisc, RowNo, p_ca, TradePer, DiscPer As Object
        Dim Length, pos, BatchNo_In As Object
        Dim Discount_Int, PrevPageTotal_Int, AdditionalDisc_value, GrossInt, Tax_Int, D_Int, Lastline As Object
        Dim NetAmountInt, Amount_Int, TotQty_InT, Dics_InT, Rate_int As Object
        Dim Cases, Free_int, Qty_int, TaxValue, AmountTotal, TotPage, CInvNo, TaxResult, CurInvNo, TempS, NoOfCol As Object
        Dim SumQty, SumFree, SumAmount, SumDisc, SumTax, SumNet, SumGross, SumCases, SumMrp, SumTrade, SumScheme, SumReturn, SumExtra As Object
        Dim GrpAcc As Double
        Dim Batch_In, TempUCh As String

        Dim rst7 As New ADODB.Recordset
        Dim tx As New ADODB.Recordset
        Dim InvNoText As String
        ' These fixed-length buffers serve as padded print cells. Assigning to .Value pads with
        ' trailing spaces or cuts to the declared width (7, 13, 10, 8, 9, 6 or 5), and the code
        ' picks a buffer by the width a column needs.
        Dim T_In As New VB6.FixedLengthString(7)
        Dim D_In As New VB6.FixedLengthString(13)
        Dim Rate_In As New VB6.FixedLengthString(10)
        Dim Amt_In As New VB6.FixedLengthString(8)
        Dim NetAmount As New VB6.FixedLengthString(9)
        Dim Tax_In As New VB6.FixedLengthString(6)
        Dim Disc_In As New VB6.FixedLengthString(5)
        Dim Qty As New VB6.FixedLengthString(11)
        Dim Free As New VB6.FixedLengthString(11)
        Dim rs3 As New ADODB.Recordset
        Dim ColIdx As Short
        Dim BatchP As New VB6.FixedLengthString(15)
        Dim LineCount As Short
        Dim PP As New VB6.FixedLengthString(80)
        Dim BP As New VB6.FixedLengthString(21)
        ' BPOS receives the header column positions from ProdColumnHeader. BOSAV and BSAV hold the
        ' column and text of each cell in the current product row, and Str5 and Str6 hold up to
        ' ten cells of the totals line. All four of these cell arrays are filled from index 1.
        Dim BPOS(20) As Short
        Dim HeadCaptions(20) As String
        Dim X1, X2, x3, x4 As Short
        Dim BOSAV(20) As Short
        Dim BSAV(20) As String
        Dim Str5(10) As Short
        Dim Str6(10) As String
        Dim NetSaleTotal, DiscAmtTotal, TradeAmtTotal, RowTradeAmt, RowDiscAmt As Double
        Dim rs1 As New ADODB.Recordset
        Dim rs41 As New ADODB.Recordset
        Dim Prsll As New ADODB.Recordset
        Dim rs12 As New ADODB.Recordset
        Dim NoOfParty As Short
        Dim rst9 As New ADODB.Recordset
        Dim rs301 As New ADODB.Recordset
        Dim R_In, TempCh As String
        Dim TempArr2() As String

        Dim RemArrayString() As String
        Dim CountString As Short
        ' The incoming list is split and rebuilt with each entry passed through Val and Str. For
        ' example, " 12, 0034,abc" becomes "12,34,0": non-numeric text turns into 0 instead of
        ' reaching the SQL IN list, and an empty list becomes "0".
        RemArrayString = Split(Inv_No, ",")
        CountString = 0

        Inv_No = ""
        Dim PartyRs As ADODB.Recordset
        Dim PartyArr() As String
        Dim OnAccArr() As Double
        Dim NetAmountArr() As Double
        Dim RstTemp As ADODB.Recordset
        Dim tempDis As String
        Dim Unit1, unit2 As String

        For CountString = 0 To UBound(RemArrayString)
            If Inv_No = "" Then
                Inv_No = LTrim(Str(Val(RemArrayString(CountString))))
            Else
                Inv_No = Inv_No & "," & LTrim(Str(Val(RemArrayString(CountString))))
            End If
        Next

        ' Any brackets are removed from each table name after trimming and the name is wrapped
        ' again. So "Sale", "[Sale]" and " [Sale] " all become "[Sale]" before they are placed in
        ' the SQL text.
        Mtable = "[" & Replace(Replace(Trim(Mtable), "[", ""), "]", "") & "]"
        Dtable = "[" & Replace(Replace(Trim(Dtable), "[", ""), "]", "") & "]"

        ' These recordsets live at module level and can still be open from an earlier print, where
        ' State 1 means open. ADO refuses to open a recordset that is already open, so each one is
        ' closed first.
        If Mytable1000.State = 1 Then Mytable1000.Close()
        If Mytable328.State = 1 Then Mytable328.Close()
        If Mytable900.State = 1 Then Mytable900.Close()
        If Mytable901.State = 1 Then Mytable901.Close()

        ' Cursor type 3 is a static cursor, which lets this method rely on RecordCount, MoveFirst
        ' and MoveLast for these recordsets.
        Mytable1000.Open("select  * from company", GlobalConnection, 3, -1)
        Mytable328.Open("select  * from parameter", GlobalConnection, 3, -1)
        ' rs1 drives the outer loop with one row per requested invoice. Invoices print in date
        ' order and then by number, not in the order the numbers were passed.
        rs1.Open("select  " & Mtable & ".* from " & Mtable & " where invno in (" & Inv_No & ") order by invdate,invno", GlobalConnection, 3, -1)
        ' Single quotes in the layout name are doubled so that the name stays one SQL string
        ' literal. Both layout tables are looked up by the same record name, and later code
        ' compares their recordname fields again before using distributionpara settings.
        Mytable900.Open("select  * from distributionparameter where recordname='" & Replace(RecPrintName, "'", "''") & "'", GlobalConnection, 3, -1)
        Mytable901.Open("select  * from distributionpara where recordname='" & Replace(RecPrintName, "'", "''") & "'", GlobalConnection, 3, -1)

        SumExtra = 0
        SumReturn = 0
        SumScheme = 0
        SumTrade = 0
        SumMrp = 0
        SumCases = 0
        SumGross = 0
        SumNet = 0
        SumTax = 0
        SumDisc = 0
        SumAmount = 0
        SumFree = 0
        SumQty = 0
        NoOfCol = 0

        ' NoOfCol is the number of header columns placed in BPOS and HeadCaptions. The print loops
        ' walk BPOS(1) through BPOS(NoOfCol), and a cell prints only when its column equals one of
        ' these positions.
        NoOfCol = ProdColumnHeader(BPOS, HeadCaptions, 0)

        PartyRs = New ADODB.Recordset
        ' Parties whose accounttype is group 20, or a group whose groupunder is 20, form a fixed
        ' list in accountorder and then name order. The per-invoice party totals are indexed by
        ' position in this list.
        PartyRs.Open("select  party.* from party where accounttype in (select groupaccount.groupaccno from groupaccount where groupaccno = 20 or groupunder = 20) order by accountorder,pname", GlobalConnection, 3, -1)

        ' The parties are counted first so that the three arrays can be sized. Each array then has
        ' room for indexes 0 to NoOfParty, and entries are used from 1: with three parties,
        ' PartyArr(1) to PartyArr(3) receive the pcodes and index 0 stays empty.
        NoOfParty = 0
        If PartyRs.RecordCount > 0 Then
            PartyRs.MoveFirst()
            Do While PartyRs.EOF = False
                NoOfParty = NoOfParty + 1
                PartyRs.MoveNext()
            Loop
        End If

        ReDim PartyArr(NoOfParty)
        ReDim OnAccArr(NoOfParty)
        ReDim NetAmountArr(NoOfParty)

        TempS = 0
        If PartyRs.RecordCount > 0 Then
            PartyRs.MoveFirst()
            Do While PartyRs.EOF = False
                TempS = TempS + 1
                ' Str puts a leading space before a positive number, and LTrim removes it so only
                ' the digits are stored. The code is turned back into a number with Val when the
                ' party name is looked up for the summary.
                PartyArr(TempS) = LTrim(Str(PartyRs.Fields("pcode").Value))
                PartyRs.MoveNext()
            Loop
        End If

        RstTemp = New ADODB.Recordset

        ' OpenMode.Output creates the file or replaces an existing one. File number 1 is used by
        ' every Print and PrintLine in this method, and FileOpen fails if that number is already
        ' open.
        FileOpen(1, WAreaAppPath & PFile, OpenMode.Output)
        TearOff()

        Dim TaxNameArr(20) As Double
        Dim TaxRateArr(20) As Double
        Dim AmountArr(20) As Double
        Dim RowSnoText As New VB6.FixedLengthString(6)

        ' The whole invoice set is printed Ncopy times into the same file, with rs1 rewound at the
        ' start of each copy. An Ncopy of 0 or less skips the loop, so no invoice is printed.
        For J = 1 To Ncopy
            If rs1.RecordCount > 0 Then rs1.MoveFirst()
            Do While rs1.EOF = False
                If Mytable3.State = 1 Then Mytable3.Close()

                ' Mytable3 is reopened for each invoice so that it describes the party on the
                ' current rs1 row while that invoice prints.
                Mytable3.Open("select  * from party where pcode=" & rs1.Fields("pcode").Value, GlobalConnection, 3, -1) '***** For Party Detail

                InvNoText = rs1.Fields("invno").Value
                ' The per-party totals are cleared for each invoice, so when the summary reads
                ' them after the product rows they hold only this invoice's figures.
                For CountNoInv = 1 To NoOfParty
                    OnAccArr(CountNoInv) = 0
                    NetAmountArr(CountNoInv) = 0
                Next

                ' Str adds a leading space here, which is why CurInvNo is LTrimmed when it goes
                ' into the query that follows.
                CurInvNo = Str(rs1.Fields("invno").Value)

                If RstTemp.State = 1 Then RstTemp.Close()
                RstTemp.Open("select  REPLACEOUTdetail.* from REPLACEOUTdetail where invno =" & LTrim(CurInvNo) & " ", GlobalConnection, 3, -1)

                ' Each detail row of the invoice is passed to TaxCalPrint along with the party
                ' list and the two total arrays that were just cleared. The summary after the
                ' product rows counts the parties whose OnAccArr entry is above zero at that
                ' point.
                Do While RstTemp.EOF <> True
                    Dim RateTemp As Double
                    Dim MrpTemp As Double
                    Dim QtyTemp As Double
                    Dim FreeTemp As Double

                    Dim DiscountPTemp As Single
                    Dim TAXPTemp As String

                    Dim gDiscTemp As Double
                    Dim taxTemp As Double
                    Dim netAmountTemp As Double

                    RateTemp = RstTemp.Fields("rate").Value
                    MrpTemp = RstTemp.Fields("mrp").Value
                    QtyTemp = RstTemp.Fields("quantity").Value
                    FreeTemp = RstTemp.Fields("freequantity").Value
                    DiscountPTemp = RstTemp.Fields("discountper").Value
                    TAXPTemp = RstTemp.Fields("taxper").Value

                    ' A variable declared with Dim inside a VB loop keeps its value from one pass
                    ' to the next unless it is assigned. The three outputs are therefore reset
                    ' explicitly before each TaxCalPrint call.
                    gDiscTemp = 0
                    taxTemp = 0
                    netAmountTemp = 0

                    TaxResult = TaxCalPrint(RateTemp, MrpTemp, QtyTemp, FreeTemp, DiscountPTemp, TAXPTemp, NoOfParty, PartyArr, OnAccArr, NetAmountArr, gDiscTemp, taxTemp, netAmountTemp)

                    RstTemp.MoveNext()
                Loop

                ' CurInvNo now holds the raw field value, without the leading space that Str
                ' added, and is placed directly into the queries below.
                CurInvNo = rs1.Fields("invno").Value

                CInvNo = CurInvNo

                RG_PrepareTaxCalProductWise(CInvNo, 14)

                ' The query built next turns OutDetailVariety into one row per invno, pno1,
                ' batchno, productPos and EntType. Columns [1] to [15] go to UV1..UV15 when QFR is
                ' 'Q' or null, to FUV1..FUV15 when it is 'F', and to RUV1..RUV15 when it is 'R';
                ' the other groups get zeros, so SUM after UNION ALL keeps the three kinds apart.
                ' For example, a Q row with [1]=10 and [2]=2 plus an F row with [1]=1 give UV1=10,
                ' UV2=2 and FUV1=1.
                If rs41.State = 1 Then rs41.Close()

                '/\\  Manage Cases .....

                tempDis = "SELECT invno, pno1, batchno, productPos,EntType, SUM(A) AS UV1, SUM(A1) AS UV2, SUM(A2) AS UV3, SUM(A3) AS UV4, SUM(A4) AS UV5, SUM(A5) AS UV6, SUM(A6) AS UV7, " & _
                          "SUM(A7)AS UV8, SUM(A8) AS UV9, SUM(A9) AS UV10, SUM(A10) AS UV11, SUM(A11) AS UV12, SUM(A12) AS UV13, SUM(A13) AS UV14, SUM(A14) AS UV15, SUM(B) AS FUV1," & _
                          "SUM(B1) AS FUV2, SUM(B2) AS FUV3, SUM(B3) AS FUV4, SUM(B4) AS FUV5, SUM(B5) AS FUV6, SUM(B6) AS FUV7, SUM(B7) AS FUV8, SUM(B8) AS FUV9, SUM(B9)" & _
                          "AS FUV10, SUM(B10) AS FUV11, SUM(B11) AS FUV12, SUM(B12) AS FUV13, SUM(B13) AS FUV14, SUM(B14) AS FUV15, SUM(C) AS RUV1, SUM(C1) AS RUV2, SUM(C2)" & _
                          "AS RUV3, SUM(C3) AS RUV4, SUM(C4) AS RUV5, SUM(C5) AS RUV6, SUM(C6) AS RUV7, SUM(C7) AS RUV8, SUM(C8) AS RUV9, SUM(C9) AS RUV10, SUM(C10)" & _
                          "AS RUV11, SUM(C11) AS RUV12, SUM(C12) AS RUV13, SUM(C13) AS RUV14, SUM(C14) AS RUV15 " & _
                          "FROM (SELECT  invno, pno1, batchno, productPos,EntType, [1] AS A, [2] AS A1, [3] AS A2, [4] AS A3, [5] AS A4, [6] AS A5, [7] AS A6, [8] AS A7, [9] AS A8, [10] AS A9, [11] AS A10," & _
                          "[12] AS A11, [13] AS A12, [14] AS A13, [15] AS A14, 0 AS B, 0 AS B1, 0 AS B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, 0 AS B7, 0 AS B8, 0 AS B9, 0 AS B10," & _
                          "0 AS B11, 0 AS B12, 0 AS B13, 0 AS B14, 0 AS C, 0 AS C1, 0 AS C2, 0 AS C3, 0 AS C4, 0 AS C5, 0 AS C6, 0 AS C7, 0 AS C8, 0 AS C9, 0 AS C10, 0 AS C11, " & _
                          "0 AS C12, 0 AS C13, 0 AS C14 From OutDetailVariety WHERE IIF(OutDetailVariety.QFR IS NULL,'Q',OutDetailVariety.QFR) = ('Q') AND " & _
                          "(invno IN (Val(" & CurInvNo & ")))" & "Union All " & _
                          "SELECT invno, pno1, batchno, productPos,EntType, 0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, 0 AS A6, 0 AS A7, 0 AS A8, 0 AS A9, 0 AS A10, 0 AS A11, 0 AS A12," & _
                          "0 AS A13, 0 AS A14, [1] AS B, [2] AS B1, [3] AS B2, [4] AS B3, [5] AS B4, [6] AS B5, [7] AS B6, [8] AS B7, [9] AS B8, [10] AS B9, [11] AS B10, [12] AS B11, " & _
                          "[13] AS B12, [14] AS B13, [15] AS B14, 0 AS C, 0 AS C1, 0 AS C2, 0 AS C3, 0 AS C4, 0 AS C5, 0 AS C6, 0 AS C7, 0 AS C8, 0 AS C9, 0 AS C10, 0 AS C11," & _
                          "0 AS C12, 0 AS C13, 0 AS C14 FROM OutDetailVariety OutDetailVariety_2 WHERE (QFR = 'F') AND (invno IN (Val(" & CurInvNo & "))) " & _
                          "Union All " & _
                          "SELECT invno, pno1, batchno, productPos,EntType, 0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, 0 AS A6, 0 AS A7, 0 AS A8, 0 AS A9, 0 AS A10, 0 AS A11, 0 AS A12," & _
                          "0 AS A13, 0 AS A14, 0 AS B, 0 AS B1, 0 AS B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, 0 AS B7, 0 AS B8, 0 AS B9, 0 AS B10, 0 AS B11, 0 AS B12, 0 AS B13," & _
                          "0 AS B14, [1] AS C, [2] AS C1, [3] AS C2, [4] AS C3, [5] AS C4, [6] AS C5, [7] AS C6, [8] AS C7, [9] AS C8, [10] AS C9, [11] AS C10, [12] AS C11, [13] AS C12," & _
                          "[14] AS C13, [15] AS C14 FROM OutDetailVariety OutDetailVariety_1 WHERE (QFR = 'R') AND (invno IN (Val(" & CurInvNo & ")))) derivedtbl_1" & _
                          " GROUP BY invno, pno1, batchno, productPos,EntType"

                ' The detail rows are left-joined to the pivoted quantities, temp4, stock,
                ' product, unit and the party linked through product.company, and are kept in
                ' entry order by autoinc. Because every join is outer, a detail row with no
                ' matching data still appears, with nulls in those fields. The EntType test keeps
                ' rows whose pivot match has EntType 3501 and rows with no pivot match at all.
                R_In = "SELECT " & Dtable & ".*, temp4.string1, temp4.string2, temp4.string3, temp4.double1, temp4.string5,  temp4.string6,product.ProductPrintName as prdprintname,product.pname as product_nm,pno,flat,mfg,subhead1,subhead2,  pack1,pack2,noofcase,party.pname as Company,product.groupname, stock.mfgdate,product.prodpack,stock.instrate as instrate,  unit.unitname,stock.traderate as traderate,stock.purchaserate,stock.netrate as ntrate,  product.weight,product.rack,product.packing,product.dpack,unit.subhead3,unit.subhead4,unit.subhead5,stock.expdate as expdate1, AA.UV1 As UV1, AA.UV2 As UV2, AA.UV3 As UV3,AA.UV4 As UV4,AA.UV5 As UV5,AA.UV6 As UV6,AA.UV7 As UV7,AA.UV8 As UV8,AA.UV9 As UV9,AA.UV10 As UV10,  AA.UV11 As UV11,AA.UV12 As UV12,AA.UV13 As UV13,AA.UV14 As UV14,AA.UV15 As UV15,AA.FUV1 As FUV1,AA.FUV2 As FUV2,AA.FUV3 As FUV3,AA.FUV4 As FUV4,AA.FUV5 As FUV5,  AA.FUV6 As FUV6,AA.FUV7 As FUV7,AA.FUV8 As FUV8,AA.FUV9 As FUV9,AA.FUV10 As FUV10,AA.FUV11 As FUV11,AA.FUV12 As FUV12,AA.FUV13 As FUV13,AA.FUV14 As FUV14,AA.FUV15 As FUV15,  AA.RUV1 As RUV1,AA.RUV2 As RUV2,AA.RUV3 As RUV3,AA.RUV4 As RUV4,AA.RUV5 As RUV5,AA.RUV6 As RUV6,AA.RUV7 As RUV7,AA.RUV8 As RUV8,AA.RUV9 As RUV9,AA.RUV10 As RUV10, AA.RUV11 As RUV11,AA.RUV12 As RUV12,AA.RUV13 As RUV13,AA.RUV14 As RUV14,AA.RUV15 As RUV15 FROM (((((" & _
                    Dtable & " LEFT JOIN (" & tempDis & ") AS AA ON (" & Dtable & ".productPos=AA.productPos)  AND (" & Dtable & ".batchno=AA.batchno) AND (" & Dtable & ".pno1=AA.pno1) AND (" & Dtable & ".invno=Val(AA.INVNO))) LEFT JOIN temp4 ON (" & _
                    Dtable & ".invno = val(temp4.InvNo)) AND (" & Dtable & ".batchno = temp4.string4) AND (" & Dtable & ".pno1 = temp4.double2) AND (" & Dtable & ".autoinc = temp4.double3))  LEFT JOIN stock ON (" & _
                    Dtable & ".batchno = stock.batchno) AND (" & Dtable & ".pno1 = stock.pno1))  LEFT JOIN product ON " & Dtable & ".pno1 = product.pno1) LEFT JOIN unit ON product.unit = unit.unitno) LEFT JOIN party ON product.company = party.pcode   where " & _
                    Dtable & ".invno =" & CurInvNo & "  AND IIF(AA.EntType IS NOT NULL,AA.EntType,3501)=(3501) ORDER BY " & Dtable & ".autoinc"

                rs41.Open(R_In, GlobalConnection, 3, -1)

                If rs41.RecordCount > 0 Then rs41.MoveFirst()

                If rs12.State = 1 Then rs12.Close()
                ' rs12 moves forward one record for each product row while the layout records
                ' match, and a size row prints only when its pno1 equals the current product's.
                ' Size rows therefore line up only if they come back in the same order as rs41.
                rs12.Open("select  * from SizeData where rno='" & LTrim(CurInvNo) & "' and recordof = 'RPOUT'", GlobalConnection, 3, -1)

                If rs12.RecordCount > 0 Then rs12.MoveFirst()

                ' TotPage is the page length in lines. A value of zero turns off the mid-invoice
                ' page break further down.
                TotPage = Mytable900.Fields("pagelength").Value

                ' All per-invoice figures restart here. Qty_int, Free_int, Cases and NetSaleTotal
                ' feed the totals line, while DiscAmtTotal and TradeAmtTotal are passed to the
                ' footer.
                AmountTotal = 0
                NetSaleTotal = 0
                TaxValue = 0
                Qty_int = 0
                Free_int = 0
                Cases = 0
                Rate_int = 0
                Tax_InT = 0
                Dics_InT = 0
                TotQty_InT = 0
                Amount_Int = 0
                NetAmountInt = 0
                Lastline = 0
                D_Int = 0
                Tax_Int = 0
                GrossInt = 0
                AdditionalDisc_value = 0
                PrevPageTotal_Int = 0
                Discount_Int = 0
                DiscAmtTotal = 0
                TradeAmtTotal = 0

                ' In Multidiscount mode, batchtoprint holds two percentages as "disc+trade"
                ' rather than a batch label. With amount 1000 and "10+5", RowDiscAmt is 100 and
                ' RowTradeAmt is (1000-100)*5/100 = 45. A non-blank value without "+" adds
                ' nothing here. A blank value adds the row's stored discount to DiscAmtTotal.
                If Mytable328.Fields("Multidiscount").Value = True Then
                    If Prsll.State = 1 Then Prsll.Close()

                    ' This reads REPLACEOUTdetail directly instead of rs41, so the discount and
                    ' trade totals do not depend on Dtable or on the EntType filter applied to the
                    ' printed rows.
                    Prsll.Open("select  REPLACEOUTdetail.* from REPLACEOUTdetail where invno =" & LTrim(rs1.Fields("invno").Value) & "", GlobalConnection, 3, -1)
                    If Prsll.RecordCount > 0 Then
                        Prsll.MoveFirst()

                        Do While Prsll.EOF <> True
                            If Len(Trim(Prsll.Fields("batchtoprint").Value)) > 0 Then
                                BatchNo_In = Prsll.Fields("batchtoprint").Value
                                pos = InStr(BatchNo_In, "+")

                                If pos > 0 Then
                                    Length = Len(LTrim(RTrim(BatchNo_In)))
                                    DiscPer = Val(Mid(BatchNo_In, 1, pos - 1))
                                    TradePer = Val(Mid(BatchNo_In, pos + 1, Length))
                                    RowDiscAmt = Prsll.Fields("amount").Value * DiscPer / 100
                                    RowTradeAmt = (Prsll.Fields("amount").Value - RowDiscAmt) * TradePer / 100

                                    ' Each row's two amounts are rounded to two decimals by Format
                                    ' before they are added, so the totals are sums of rounded
                                    ' values. The late-bound addition turns the string from Format
                                    ' back into a number.
                                    DiscAmtTotal = DiscAmtTotal + Format(RowDiscAmt, "########0.00")
                                    TradeAmtTotal = TradeAmtTotal + Format(RowTradeAmt, "########0.00")
                                End If

                            Else
                                DiscAmtTotal = DiscAmtTotal + Prsll.Fields("discount").Value
                            End If
                            Prsll.MoveNext()
                        Loop
                    End If
                End If
' Line1 starts a page. Control returns here from the end of the page loop when rows remain and
' pagewithoutheader is 0. LineCount counts the lines written on the current page and drives the
' page-break, filler and padding arithmetic.
Line1:
                LineCount = 0

                ' The company header is either the built-in routine or the custom one, depending
                ' on customhead. Each returns the number of lines it used, and that count is added
                ' to LineCount.
                If Mytable900.Fields("companyhead").Value = True Then
                    If Mytable900.Fields("customhead").Value = False Then
                        p_ca = CompanyHeadDosGeneral4Half()
                    Else
                        p_ca = HeaderDosGeneralCustom(rs1, 0)
                    End If
                    LineCount = LineCount + p_ca
                End If

                ' Each pass of this loop prints one page of product rows. The loop exits when rs41
                ' runs out, or it is left through LINE2 and Line1 after a footer.
                Do
                    '**** This is company header and gen header

                    If Mytable900.Fields("productheader").Value = False Then

                    Else

                        ' pheadertype chooses between two column-header routines, and both are
                        ' given BPOS and HeadCaptions. The number of lines the chosen routine
                        ' returns is added to the page's LineCount.
                        If Mytable900.Fields("pheadertype").Value = 1 Then
                            p_bz = CreditPrintDosGeneral4444HalfPageHead(rs1.Fields("invno").Value, BPOS, HeadCaptions)
                        ElseIf Mytable900.Fields("pheadertype").Value = 2 Then
                            p_bz = HalfPageHeadGraphics(rs1.Fields("invno").Value, BPOS, HeadCaptions)
                        End If

                        LineCount = LineCount + p_bz
                    End If
                    ' RowNo restarts on every page, so the sno column numbers rows from 1 again
                    ' after a page break and the vline spacing counts from the top of each page.
                    RowNo = 0
                    PageDisc = 0
                    Do While rs41.EOF = False
                        X = 0
                        Y = 0
                        Z = 0
                        W = 0

                        PNo1 = rs41.Fields("pno1").Value
                        PNO2 = rs41.Fields("pno2").Value
                        PNo = rs41.Fields("pno").Value
                        flat = rs41.Fields("flat").Value

                        ' A non-blank maker name is cut to mfgprintsize characters before
                        ' AlignLeft gets it with that same width. A blank name becomes a single
                        ' space.
                        If Len(LTrim(RTrim(rs41.Fields("mfg").Value))) > 0 Then
                            X1 = Mytable900.Fields("mfgprintsize").Value

                            MfgStr = AlignLeft(Mid(LTrim(RTrim(rs41.Fields("mfg").Value)), 1, X1), X1)
                        Else

                            MfgStr = " "
                        End If

                        If Len(PNo) > 0 Then
                            PNo = Mid(LTrim(RTrim(PNo)), 1, 4)
                        Else
                            PNo = ""
                        End If

                        ' With multimrp on, a product with more than one distinct MRP among its
                        ' stock rows that have quantity above 0 gets '#' in front of its name. One
                        ' MRP or none gives a blank marker, so the name column keeps the same
                        ' width either way.
                        If Mytable900.Fields("multimrp").Value = True Then
                            If rs3.State = 1 Then rs3.Close()
                            rs3.Open("select  distinct stock.mrp from stock where pno1 = " & LTrim(Str(rs41.Fields("pno1").Value)) & " and quantity > 0 ", GlobalConnection, 3, -1)
                            If rs3.RecordCount > 1 Then
                                TempStar = "#"
                            Else
                                TempStar = " "
                            End If
                        Else
                            TempStar = " "
                        End If

                        SubHead = rs41.Fields("subhead1").Value

                        RowSnoText.Value = RSet(LTrim(Str(RowNo + 1)), Len(RowSnoText.Value))

                        ' RowCellCount counts the cells of the current row. BOSAV(n) holds a cell's
                        ' column and BSAV(n) its text, and both arrays have room for 20 cells.
                        RowCellCount = 0

                        If Mytable900.Fields("sno").Value = True Then
                            RowCellCount = RowCellCount + 1
                            BOSAV(RowCellCount) = Mytable900.Fields("snocol").Value
                            ' The serial cell is the row number on this page followed by a dot,
                            ' for example "3.".
                            BSAV(RowCellCount) = LTrim(Str(RowNo + 1)) & "."
                        End If

                        X2 = Mytable900.Fields("productprintsize").Value

                        If Mytable900.Fields("product").Value = True Then
                            RowCellCount = RowCellCount + 1
                            BOSAV(RowCellCount) = Mytable900.Fields("productcol").Value
                            ' The name is cut to productprintsize minus one characters so that the
                            ' marker and the name fit the column together: with a size of 20, the
                            ' cell holds the marker and 19 name characters. When productprintname
                            ' is on, a blank print name falls back to the product name.
                            If Mytable328.Fields("productprintname").Value = False Then
                                BSAV(RowCellCount) = AlignLeft(TempStar + Mid(RTrim(rs41.Fields("product_nm").Value), 1, X2 - 1), X2)
                            Else

                                If Len(RTrim(LTrim(rs41.Fields("ProductPrintName").Value))) > 0 Then
                                    BSAV(RowCellCount) = AlignLeft(TempStar + Mid(RTrim(rs41.Fields("ProductPrintName").Value), 1, X2 - 1), X2)
                                Else
                                    BSAV(RowCellCount) = AlignLeft(TempStar + Mid(RTrim(rs41.Fields("product_nm").Value), 1, X2 - 1), X2)
                                End If

                            End If
                        End If

                        ExpDate = rs41.Fields("expdate1").Value
                        MfgDate = rs41.Fields("mfgdate").Value

                        Pack1 = rs41.Fields("pack1").Value
                        Pack2 = rs41.Fields("pack2").Value
                        NoOfCases = rs41.Fields("noofcase").Value

                        Prsize = Mytable900.Fields("batchprintsize").Value

                        ' In Multidiscount mode, batchtoprint holds the discount pair, so the
                        ' batch cell always uses batchno. Otherwise, a non-blank batchtoprint
                        ' replaces batchno in the batch cell.
                        If Mytable328.Fields("Multidiscount").Value = False Then

                            If Len(Trim(rs41.Fields("batchtoprint").Value)) > 0 Then
                                Batch_In = rs41.Fields("batchtoprint").Value
                            Else
                                Batch_In = rs41.Fields("batchno").Value
                            End If

                        ElseIf Mytable328.Fields("Multidiscount").Value = True Then

                            Batch_In = rs41.Fields("batchno").Value

                        End If

                        Rate = rs41.Fields("rate").Value
                        Flatrate_Int = 0
                        ItemMrp = rs41.Fields("mrp").Value

                        If Mytable900.Fields("mfg").Value = True Then
                            RowCellCount = RowCellCount + 1
                            BOSAV(RowCellCount) = Mytable900.Fields("mfgcol").Value
                            BSAV(RowCellCount) = MfgStr
                        End If
                        ' Prod34 is the pack text: the pack numbers followed by the start of
                        ' subhead1. Pack1 10, Pack2 0 and subhead "TABLETS" give "10TABLE"; Pack1
                        ' 10 and Pack2 3 give "10x3TAB"; both packs at 0 give the whole subhead.
                        If Pack1 = 0 And Pack2 = 0 Then
                            Prod34 = Mid(SubHead, 1)
                        ElseIf Pack2 = 0 Then
                            Prod34 = LTrim(RTrim(Str(Pack1))) & Mid(SubHead, 1, 5)
                        ElseIf Pack1 = 0 Then
                            Prod34 = LTrim(RTrim(Str(Pack2))) & Mid(SubHead, 1, 5)
                        Else
                            Prod34 = LTrim(RTrim(Str(Pack1))) & "x" & LTrim(RTrim(Str(Pack2))) & Mid(SubHead, 1, 3)
                        End If

                        If Mytable900.Fields("pack").Value = True Then
                            RowCellCount = RowCellCount + 1
                            BOSAV(RowCellCount) = Mytable900.Fields("packcol").Value
                            x3 = Mytable900.Fields("packprintsize").Value
                            BSAV(RowCellCount) = AlignLeft(Mid(Prod34, 1, Mytable900.Fields("packprintsize").Value), x3)
                        End If

                        If Mytable900.Fields("cases").Value = True Then
                            RowCellCount = RowCellCount + 1
                            BOSAV(RowCellCount) = Mytable900.Fields("casescol").Value
                            ' The cases cell is total units (quantity plus free plus replaced)
                            ' divided by noofcase, shown with up to two decimals. Cases adds the
                            ' unrounded value, so 30 units at 12 per case print as "2.5" and add
                            ' 2.5.
                            BSAV(RowCellCount) = LTrim(RTrim(Str(CDbl(Format((rs41.Fields("quantity").Value + rs41.Fields("freequantity").Value + rs41.Fields("repqty").Value) / NoOfCases, "########0.00")))))
                            Cases = Cases + (rs41.Fields("quantity").Value + rs41.Fields("freequantity").Value + rs41.Fields("repqty").Value) / NoOfCases

                        End If

                        If Mytable900.Fields("batch").Value = True Then
                            RowCellCount = RowCellCount + 1
                            BOSAV(RowCellCount) = Mytable900.Fields("batchcol").Value
                            x4 = Mytable900.Fields("batchprintsize").Value

                            ' The batch text is cut to batchprintsize and aligned in a cell of
                            ' that width, so a long batch number does not push later columns out
                            ' of place.
                            BSAV(RowCellCount) = AlignLeft(Mid(Batch_In, 1, x4), x4)
                        End If

                        ' A non-empty scheme is shown in square brackets, so "5+1" becomes
                        ' "[5+1]". This text is used by the leakage cell and by qtyfreelot mode 3.
                        If rs41.Fields("scheme").Value <> "" Then
                            Scheme = "[" & LTrim(RTrim(rs41.Fields("scheme").Value)) & "]"
                        Else
                            Scheme = " "
                        End If

                        If Mytable900.Fields("leakage").Value = True Then
                            RowCellCount = RowCellCount + 1
                            BOSAV(RowCellCount) = Mytable900.Fields("leakagecol").Value
                            BSAV(RowCellCount) = Scheme
                        End If

                        ' The stored date pattern is adjusted for .NET formatting, where "mm"
                        ' means minutes and "MM" means months. For example, "dd/mm/YY" becomes
                        ' "dd/MM/yy", and the same pattern is used for both expiry and manufacture
                        ' dates.
                        dtfor = Trim(Mytable900.Fields("expdateformat").Value)
                        dtfor = Replace(dtfor, "mm", "MM")
                        dtfor = Replace(dtfor, "YY", "yy")
                        dtfor = Replace(dtfor, "DD", "dd")

                        If Mytable900.Fields("expdate").Value = True Then
                            ExpDates = Format(ExpDate, dtfor)

                            RowCellCount = RowCellCount + 1
                            BOSAV(RowCellCount) = Mytable900.Fields("expdatecol").Value

                            BSAV(RowCellCount) = ExpDates

                        End If

                        If Mytable900.Fields("mfgdate").Value = True Then

                            Mfgs = Format(MfgDate, dtfor)

                            RowCellCount = RowCellCount + 1
                            BOSAV(RowCellCount) = Mytable900.Fields("mfgdatecol").Value

                            BSAV(RowCellCount) = Mfgs

                        End If

                        If Mytable900.Fields("mrp").Value = True Then

                            ' The MRP is right-aligned with two decimals in the 7-character
                            ' buffer, so 12.5 becomes "  12.50".
                            T_In.Value = RSet(Format(Val(ItemMrp), "######0.00"), Len(T_In.Value))

                            RowCellCount = RowCellCount + 1

                            BOSAV(RowCellCount) = Mytable900.Fields("mrpcol").Value
                            BSAV(RowCellCount) = T_In.Value

                        End If

                        If Mytable900.Fields("traderate").Value = True Then

                            T_In.Value = RSet(DecimalUpto24Num(rs41.Fields("traderate").Value), Len(T_In.Value))
                            RowCellCount = RowCellCount + 1
                            BOSAV(RowCellCount) = Mytable900.Fields("traderatecol").Value
                            BSAV(RowCellCount) = T_In.Value

                        End If

                        ' Modes 1 and 3 put quantity, free and replaced quantities into one
                        ' 10-character cell: 10 sold, 2 free and 1 replaced read "10+2+1R". Mode 3
                        ' also appends the bracketed scheme, and anything beyond 10 characters is
                        ' cut off. Qty_int adds the quantity even when the qty column is off.
                        If Mytable900.Fields("qtyfreelot").Value = 1 Or Mytable900.Fields("qtyfreelot").Value = 3 Then

                            Rate_In.Value = RSet(LTrim(RTrim(Str(rs41.Fields("quantity").Value))), Len(Rate_In.Value))

                            If Mytable900.Fields("qty").Value = True Then
                                RowCellCount = RowCellCount + 1
                                BOSAV(RowCellCount) = Mytable900.Fields("qtycol").Value
                            End If
                            Qty_int = Qty_int + rs41.Fields("quantity").Value

                            If rs41.Fields("freequantity").Value <> 0 Then
                                Rate_In.Value = RSet(LTrim(Rate_In.Value) & "+" & LTrim(RTrim(Str(rs41.Fields("freequantity").Value))), Len(Rate_In.Value))

                                If Mytable900.Fields("free").Value = True Then

                                    Free_int = Free_int + rs41.Fields("freequantity").Value

                                End If
                            End If

                            ' Replaced quantity always goes into Free_int, while free quantity
                            ' goes in only when the free column is on. The totals line therefore
                            ' always includes replaced units.
                            If rs41.Fields("repqty").Value <> 0 Then
                                Rate_In.Value = RSet(LTrim(Rate_In.Value) & "+" & rs41.Fields("repqty").Value & "R", Len(Rate_In.Value))
                                Free_int = Free_int + rs41.Fields("repqty").Value
                            End If

                            If Mytable900.Fields("qtyfreelot").Value = 3 Then
                                Rate_In.Value = RSet(LTrim(Rate_In.Value) & LTrim(RTrim(Scheme)), Len(Rate_In.Value))
                            End If

                            ' qtyalign takes L for left and C for centre; any other value
                            ' right-aligns the cell.
                            If UCase(LTrim(RTrim(Mytable900.Fields("qtyalign").Value))) = "L" Then
                                Rate_In.Value = LSet(LTrim(RTrim(Rate_In.Value)), Len(Rate_In.Value))
                            ElseIf UCase(LTrim(RTrim(Mytable900.Fields("qtyalign").Value))) = "C" Then
                                Rate_In.Value = AlignCentre(LTrim(RTrim(Rate_In.Value)), Len(Rate_In.Value))
                            Else
                                Rate_In.Value = RSet(LTrim(RTrim(Rate_In.Value)), Len(Rate_In.Value))

                            End If

                            Dim Str23 As String = " x"

                            ' With qtywithpack on, the pack text follows the trimmed quantity
                            ' after " x", so "10+2" and pack "10TABLE" print "10+2 x10TABLE" with
                            ' the pack padded to packprintsize.
                            PackStr = Str23 + AlignLeft(Mid(Prod34, 1, Mytable900.Fields("packprintsize").Value), Mytable900.Fields("packprintsize").Value)

                            If Mytable900.Fields("qty").Value = False Then
                            ElseIf Mytable900.Fields("qtywithpack").Value = False Then
                                BSAV(RowCellCount) = Rate_In.Value
                            Else
                                BSAV(RowCellCount) = LTrim(RTrim(Rate_In.Value)) + PackStr
                            End If
                        ElseIf Mytable900.Fields("qtyfreelot").Value = 2 Then
                            ' Mode 2 gives quantity and free their own 5-character cells at qtycol
                            ' and freecol. The free cell carries replaced quantity as a suffix, so
                            ' 2 free and 1 replaced read "2+1R". Both go into Free_int only while
                            ' the free column is on.
                            Disc_In.Value = ""

                            Disc_In.Value = RSet(LTrim(RTrim(Str(rs41.Fields("quantity").Value))), Len(Disc_In.Value))

                            If Mytable900.Fields("qty").Value = True Then
                                RowCellCount = RowCellCount + 1
                                BOSAV(RowCellCount) = Mytable900.Fields("qtycol").Value

                                If UCase(LTrim(RTrim(Mytable900.Fields("qtyalign").Value))) = "L" Then
                                    Disc_In.Value = LSet(LTrim(RTrim(Str(rs41.Fields("quantity").Value))), Len(Disc_In.Value))
                                ElseIf UCase(LTrim(RTrim(Mytable900.Fields("qtyalign").Value))) = "C" Then
                                    Disc_In.Value = AlignCentre(LTrim(RTrim(Disc_In.Value)), Len(Disc_In.Value))
                                Else
                                    Disc_In.Value = RSet(LTrim(RTrim(Str(rs41.Fields("quantity").Value))), Len(Disc_In.Value))
                                End If

                                BSAV(RowCellCount) = Disc_In.Value
                            End If
                            Qty_int = Qty_int + rs41.Fields("quantity").Value

                            If Mytable900.Fields("free").Value = True Then
                                RowCellCount = RowCellCount + 1
                                BOSAV(RowCellCount) = Mytable900.Fields("freecol").Value

                                Disc_In.Value = ""
                                Disc_In.Value = RSet(LTrim(RTrim(Str(rs41.Fields("freequantity").Value))), Len(Disc_In.Value))

                                Free_int = Free_int + rs41.Fields("freequantity").Value

                                If rs41.Fields("repqty").Value <> 0 Then
                                    Disc_In.Value = RSet(LTrim(Disc_In.Value) & "+" & LTrim(Str(rs41.Fields("repqty").Value)) & "R", Len(Disc_In.Value))
                                    Free_int = Free_int + rs41.Fields("repqty").Value
                                End If

                                If UCase(LTrim(RTrim(Mytable900.Fields("qtyalign").Value))) = "L" Then
                                    Disc_In.Value = LSet(LTrim(RTrim(Disc_In.Value)), Len(Disc_In.Value))
                                ElseIf UCase(LTrim(RTrim(Mytable900.Fields("qtyalign").Value))) = "C" Then
                                    Disc_In.Value = AlignCentre(LTrim(RTrim(Disc_In.Value)), Len(Disc_In.Value))
                                Else
                                    Disc_In.Value = RSet(LTrim(RTrim(Disc_In.Value)), Len(Disc_In.Value))
                                End If
                                BSAV(RowCellCount) = Disc_In.Value

                            End If

                        ElseIf (Mytable900.Fields("qtyfreelot").Value = 6 Or Mytable900.Fields("qtyfreelot").Value = 7 Or Mytable900.Fields("qtyfreelot").Value = 8) Then

                            If rs301.State = 1 Then rs301.Close()
                            TempUCh = ""
                            ' Modes 6, 7 and 8 print the variety split from the pivot, with UV1
                            ' and UV2 for quantity and FUV1 and FUV2 for free. The product's unit
                            ' names are collected in query order into a comma list.
                            rs301.Open("SELECT unitname.unitname FROM ((product LEFT JOIN Unit ON product.unit=unit.unitno) LEFT JOIN unitdetail ON unit.unitno=unitdetail.unitno)LEFT JOIN UnitName ON unitdetail.unitNameNo=UnitName.Sno WHERE pno1=" & rs41.Fields("pno1").Value, GlobalConnection, 3, -1)

                            sd = 0

                            sd = rs301.RecordCount

                            If sd > 0 Then

                                Do While rs301.EOF = False
                                    TempCh = rs301.Fields("unitname").Value

                                    If TempUCh = "" Then
                                        TempUCh = TempCh
                                    Else
                                        TempUCh = TempUCh & "," & TempCh
                                    End If

                                    rs301.MoveNext()
                                Loop
                            End If

                            ' Splitting the joined list gives Unit1 as the first unit name and
                            ' unit2 as the second, or blank when there is none. An empty list
                            ' splits into one empty entry, so both names are blank when the
                            ' product has no unit rows.
                            TempArr2 = Split(TempUCh, ",")

                            Unit1 = TempArr2(0)

                            unit2 = ""
                            If UBound(TempArr2) >= 1 Then unit2 = TempArr2(1)

                            If Mytable900.Fields("qtysize").Value = 13 Then
                                D_In.Value = RSet(LTrim(RTrim(Str(rs41.Fields("UV1").Value))), Len(D_In.Value))
                            Else
                                T_In.Value = RSet(LTrim(RTrim(Str(rs41.Fields("UV1").Value))), Len(T_In.Value))
                            End If

                            If Mytable900.Fields("qty").Value = True Then
                                RowCellCount = RowCellCount + 1
                                BOSAV(RowCellCount) = Mytable900.Fields("qtycol").Value
                            End If

                            ' UV2 is attached to UV1 only when it is non-zero. With UV1 5 and UV2
                            ' 3, mode 7 prints "5/3", mode 8 prints "5", Unit1, ",3" and unit2,
                            ' and mode 6 prints "5-3".
                            If rs41.Fields("UV2").Value <> 0 Then

                                If Mytable900.Fields("qtyfreelot").Value = 7 Then
                                    T_In.Value = RSet(LTrim(T_In.Value) & "/" & LTrim(Str(rs41.Fields("UV2").Value)), Len(T_In.Value))
                                ElseIf Mytable900.Fields("qtyfreelot").Value = 8 Then
                                    T_In.Value = RSet(LTrim(T_In.Value) & Unit1 & "," & LTrim(Str(rs41.Fields("UV2").Value)) & unit2, Len(T_In.Value))
                                Else
                                    T_In.Value = RSet(LTrim(T_In.Value) & "-" & LTrim(Str(rs41.Fields("UV2").Value)), Len(T_In.Value))
                                End If
                            End If

                            ' qtysize 13 builds the cell in the 13-character D_In buffer and skips
                            ' the qtyalign step. Any other size uses the 7-character T_In buffer
                            ' and then applies L, C or right alignment.
                            If Mytable900.Fields("qtysize").Value = 13 Then
                                If rs41.Fields("UV2").Value <> 0 Then D_In.Value = RSet(LTrim(D_In.Value) & IIf(Mytable900.Fields("qtyfreelot").Value = 7, "/", IIf(Mytable900.Fields("qtyfreelot").Value = 8, Unit1 & ",", "-")) & LTrim(Str(rs41.Fields("UV2").Value)) & IIf(Mytable900.Fields("qtyfreelot").Value = 8, unit2, ""), Len(D_In.Value))
                                BSAV(RowCellCount) = D_In.Value
                            Else

                                If UCase(LTrim(RTrim(Mytable900.Fields("qtyalign").Value))) = "L" Then
                                    T_In.Value = LSet(LTrim(RTrim(T_In.Value)), Len(T_In.Value))
                                ElseIf UCase(LTrim(RTrim(Mytable900.Fields("qtyalign").Value))) = "C" Then
                                    T_In.Value = AlignCentre(LTrim(RTrim(T_In.Value)), Len(T_In.Value))
                                Else
                                    T_In.Value = RSet(LTrim(RTrim(T_In.Value)), Len(T_In.Value))

                                End If

                                BSAV(RowCellCount) = T_In.Value
                            End If

                            ' The free cell applies the same joining to FUV1 and FUV2 and is
                            ' placed at freecol. This mode does not add to Qty_int or Free_int.
                            If Mytable900.Fields("free").Value = True Then
                                '*** Free Strings

                                T_In.Value = ""
                                If Mytable900.Fields("qtysize").Value = 13 Then
                                    D_In.Value = RSet(LTrim(RTrim(Str(rs41.Fields("FUV1").Value))), Len(D_In.Value))
                                Else
                                    T_In.Value = RSet(LTrim(RTrim(Str(rs41.Fields("FUV1").Value))), Len(T_In.Value))
                                End If

                                RowCellCount = RowCellCount + 1
                                BOSAV(RowCellCount) = Mytable900.Fields("freecol").Value

                                Disc_In.Value = ""

                                If rs41.Fields("FUV2").Value <> 0 Then

                                    If Mytable900.Fields("qtyfreelot").Value = 7 Then
                                        T_In.Value = RSet(LTrim(T_In.Value) & "/" & LTrim(Str(rs41.Fields("FUV2").Value)), Len(T_In.Value))
                                    ElseIf Mytable900.Fields("qtyfreelot").Value = 8 Then
                                        T_In.Value = RSet(LTrim(T_In.Value) & Unit1 & "," & LTrim(Str(rs41.Fields("FUV2").Value)) & unit2, Len(T_In.Value))
                                    Else
                                        T_In.Value = RSet(LTrim(T_In.Value) & "-" & LTrim(Str(rs41.Fields("FUV2").Value)), Len(T_In.Value))
                                    End If

                                End If

                                If Mytable900.Fields("qtysize").Value = 13 Then
                                    If rs41.Fields("FUV2").Value <> 0 Then D_In.Value = RSet(LTrim(D_In.Value) & IIf(Mytable900.Fields("qtyfreelot").Value = 7, "/", IIf(Mytable900.Fields("qtyfreelot").Value = 8, Unit1 & ",", "-")) & LTrim(Str(rs41.Fields("FUV2").Value)) & IIf(Mytable900.Fields("qtyfreelot").Value = 8, unit2, ""), Len(D_In.Value))
                                    BSAV(RowCellCount) = D_In.Value
                                Else

                                    If UCase(LTrim(RTrim(Mytable900.Fields("qtyalign").Value))) = "L" Then
                                        T_In.Value = LSet(LTrim(RTrim(T_In.Value)), Len(T_In.Value))
                                    ElseIf UCase(LTrim(RTrim(Mytable900.Fields("qtyalign").Value))) = "C" Then
                                        T_In.Value = AlignCentre(LTrim(RTrim(T_In.Value)), Len(T_In.Value))
                                    Else
                                        T_In.Value = RSet(LTrim(RTrim(T_In.Value)), Len(T_In.Value))
                                    End If

                                    BSAV(RowCellCount) = T_In.Value
                                End If
                            End If

                        End If

                        ' With Multidiscount on and a non-blank batchtoprint, the discount and
                        ' trade percentages get separate 5-character cells at discountratecol and
                        ' tradediscountcol: "10+5" prints "10.00" and " 5.00". A value without "+"
                        ' is formatted as a single number in the discount cell.
                        If Mytable900.Fields("discountrate").Value = True Then

                            If Mytable328.Fields("Multidiscount").Value = True AndAlso Len(Trim(rs41.Fields("batchtoprint").Value)) > 0 Then

                                BatchStr = rs41.Fields("batchtoprint").Value
                                PlusPos = InStr(BatchStr, "+")

                                If PlusPos > 0 Then
                                    BatchLen = Len(LTrim(RTrim(BatchStr)))
                                    DiscRate = Val(Mid(BatchStr, 1, PlusPos - 1))
                                    TradeRate = Val(Mid(BatchStr, PlusPos + 1, BatchLen))

                                    Disc_In.Value = RSet(Format(Val(DiscRate), "#####0.00"), Len(Disc_In.Value))
                                    RowCellCount = RowCellCount + 1
                                    BOSAV(RowCellCount) = Mytable900.Fields("discountratecol").Value
                                    BSAV(RowCellCount) = Disc_In.Value

                                    Disc_In.Value = RSet(Format(Val(TradeRate), "#####0.00"), Len(Disc_In.Value))
                                    RowCellCount = RowCellCount + 1
                                    BOSAV(RowCellCount) = Mytable900.Fields("tradediscountcol").Value
                                    BSAV(RowCellCount) = Disc_In.Value

                                Else

                                    Disc_In.Value = RSet(Format(rs41.Fields("batchtoprint").Value, "####0.00"), Len(Disc_In.Value))
                                    RowCellCount = RowCellCount + 1
                                    BOSAV(RowCellCount) = Mytable900.Fields("discountratecol").Value
                                    BSAV(RowCellCount) = Disc_In.Value

                                End If

                            Else

                                ' Otherwise a non-zero discountper prints as a two-decimal number.
                                ' A zero discount shows the layout's netdiscvalue text, or its
                                ' flatrateprint text on the flat-rate paths, when that text is
                                ' set, and the formatted zero when it is blank.
                                If Mytable900.Fields("disalprint").Value = False Then

                                    If rs41.Fields("discountper").Value <> 0 Then

                                        Tax_In.Value = RSet(Format(rs41.Fields("discountper").Value, "##0.00"), Len(Tax_In.Value))
                                    Else

                                        If Mytable900.Fields("flatrate").Value = True Then
                                            If Flatrate_Int = 1 Then

                                                If Len(LTrim(RTrim(Mytable900.Fields("flatrateprint").Value))) > 0 Then
                                                    Tax_In.Value = RSet(RTrim(Mytable900.Fields("flatrateprint").Value), Len(Tax_In.Value))
                                                Else
                                                    Tax_In.Value = RSet(Format(rs41.Fields("discountper").Value, "##0.00"), Len(Tax_In.Value))
                                                End If

                                            ElseIf Flatrate_Int = 2 Then

                                                If Len(LTrim(RTrim(Mytable900.Fields("netdiscvalue").Value))) > 0 Then
                                                    Tax_In.Value = RSet(RTrim(Mytable900.Fields("netdiscvalue").Value), Len(Tax_In.Value))
                                                Else
                                                    Tax_In.Value = RSet(Format(rs41.Fields("discountper").Value, "##0.00"), Len(Tax_In.Value))
                                                End If

                                            Else

                                                If Len(LTrim(RTrim(Mytable900.Fields("netdiscvalue").Value))) > 0 Then
                                                    Tax_In.Value = RSet(RTrim(Mytable900.Fields("netdiscvalue").Value), Len(Tax_In.Value))
                                                Else
                                                    Tax_In.Value = RSet(Format(rs41.Fields("discountper").Value, "##0.00"), Len(Tax_In.Value))
                                                End If

                                            End If
                                        Else
                                            If Len(LTrim(RTrim(Mytable900.Fields("netdiscvalue").Value))) > 0 Then
                                                Tax_In.Value = RSet(RTrim(Mytable900.Fields("netdiscvalue").Value), Len(Tax_In.Value))
                                            Else
                                                Tax_In.Value = RSet(Format(rs41.Fields("discountper").Value, "##0.00"), Len(Tax_In.Value))
                                            End If

                                        End If

                                    End If

                                Else

                                    ' With disalprint on, the sign characters in these patterns
                                    ' are literal text placed before the digits, so a 10 percent
                                    ' discount prints as "-10.00".
                                    If rs41.Fields("discountper").Value > 0 Then

                                        Tax_In.Value = RSet(Format(rs41.Fields("discountper").Value, "-#0.00"), Len(Tax_In.Value))

                                    ElseIf rs41.Fields("discountper").Value < 0 Then

                                        Tax_In.Value = RSet(Format(rs41.Fields("discountper").Value, "+#0.00"), Len(Tax_In.Value))

                                    Else

                                        If Mytable900.Fields("flatrate").Value = True Then
                                            If Flatrate_Int = 1 Then

                                                If Len(LTrim(RTrim(Mytable900.Fields("flatrateprint").Value))) > 0 Then
                                                    Tax_In.Value = RSet(RTrim(Mytable900.Fields("flatrateprint").Value), Len(Tax_In.Value))
                                                Else
                                                    Tax_In.Value = RSet(Format(rs41.Fields("discountper").Value, "##0.00"), Len(Tax_In.Value))
                                                End If

                                            ElseIf Flatrate_Int = 2 Then

                                                If Len(LTrim(RTrim(Mytable900.Fields("netdiscvalue").Value))) > 0 Then
                                                    Tax_In.Value = RSet(RTrim(Mytable900.Fields("netdiscvalue").Value), Len(Tax_In.Value))
                                                Else
                                                    Tax_In.Value = RSet(Format(rs41.Fields("discountper").Value, "##0.00"), Len(Tax_In.Value))
                                                End If

                                            Else

                                                ' On this path the row's own flat flag chooses
                                                ' between the layout's flatrateprint and
                                                ' netdiscvalue texts.
                                                If flat = True Then

                                                    If Len(LTrim(RTrim(Mytable900.Fields("flatrateprint").Value))) > 0 Then
                                                        Tax_In.Value = RSet(RTrim(Mytable900.Fields("flatrateprint").Value), Len(Tax_In.Value))
                                                    Else
                                                        Tax_In.Value = RSet(Format(rs41.Fields("discountper").Value, "##0.00"), Len(Tax_In.Value))
                                                    End If
                                                Else
                                                    If Len(LTrim(RTrim(Mytable900.Fields("netdiscvalue").Value))) > 0 Then
                                                        Tax_In.Value = RSet(RTrim(Mytable900.Fields("netdiscvalue").Value), Len(Tax_In.Value))
                                                    Else
                                                        Tax_In.Value = RSet(Format(rs41.Fields("discountper").Value, "##0.00"), Len(Tax_In.Value))
                                                    End If

                                                End If
                                            End If

                                        Else
                                            If Len(LTrim(RTrim(Mytable900.Fields("netdiscvalue").Value))) > 0 Then
                                                Tax_In.Value = RSet(RTrim(Mytable900.Fields("netdiscvalue").Value), Len(Tax_In.Value))
                                            Else
                                                Tax_In.Value = RSet(Format(rs41.Fields("discountper").Value, "##0.00"), Len(Tax_In.Value))
                                            End If

                                        End If

                                    End If

                                End If

                                RowCellCount = RowCellCount + 1
                                BOSAV(RowCellCount) = Mytable900.Fields("discountratecol").Value
                                BSAV(RowCellCount) = Tax_In.Value
                            End If

                        End If

                        ' The tax cell shows taxplan's printname for the row's taxper when such a
                        ' row exists and its printname is neither null nor blank. Otherwise it
                        ' shows taxper itself, which is also the result when no taxplan row
                        ' matches.
                        TaxKey = LTrim(RTrim(rs41.Fields("taxper").Value))

                        If rst9.State = 1 Then rst9.Close()
                        rst9.Open("select  printname from taxplan where taxname='" & Replace(TaxKey, "'", "''") & "'", GlobalConnection, 3, -1)
                        TaxLabel = TaxKey

                        If rst9.RecordCount > 0 Then

                            If IsDBNull(rst9.Fields("printname").Value) = False AndAlso rst9.Fields("printname").Value <> "" Then
                                TaxLabel = LTrim(RTrim(rst9.Fields("printname").Value))
                            Else
                                TaxLabel = LTrim(RTrim(rs41.Fields("taxper").Value))
                            End If
                        End If

                        If Mytable900.Fields("taxrate").Value = True Then

                            RowCellCount = RowCellCount + 1
                            BOSAV(RowCellCount) = Mytable900.Fields("taxratecol").Value

                            ' taxprintsize picks the buffer: 5 or less uses 5 characters, 6 and 7
                            ' use those widths, and anything larger uses the 9-character buffer,
                            ' with longer labels cut to fit. taxalign L, R or C sets the
                            ' alignment; any other value leaves the label left-aligned with
                            ' trailing spaces.
                            If Mytable900.Fields("taxprintsize").Value <= 5 Then
                                Disc_In.Value = LTrim(RTrim(TaxLabel))

                                If UCase(Mytable900.Fields("taxalign").Value) = "L" Then
                                    Disc_In.Value = LSet(LTrim(RTrim(Disc_In.Value)), Len(Disc_In.Value))
                                ElseIf UCase(Mytable900.Fields("taxalign").Value) = "R" Then
                                    Disc_In.Value = RSet(LTrim(RTrim(Disc_In.Value)), Len(Disc_In.Value))
                                ElseIf UCase(Mytable900.Fields("taxalign").Value) = "C" Then
                                    Disc_In.Value = AlignCentre(Disc_In.Value, Len(Disc_In.Value))
                                End If

                                BSAV(RowCellCount) = Disc_In.Value

                            ElseIf Mytable900.Fields("taxprintsize").Value = 6 Then

                                Tax_In.Value = TaxLabel

                                If UCase(Mytable900.Fields("taxalign").Value) = "L" Then
                                    Tax_In.Value = LSet(LTrim(RTrim(Tax_In.Value)), Len(Tax_In.Value))
                                ElseIf UCase(Mytable900.Fields("taxalign").Value) = "R" Then
                                    Tax_In.Value = RSet(LTrim(RTrim(Tax_In.Value)), Len(Tax_In.Value))
                                ElseIf UCase(Mytable900.Fields("taxalign").Value) = "C" Then
                                    Tax_In.Value = AlignCentre(Tax_In.Value, Len(Tax_In.Value))
                                End If

                                BSAV(RowCellCount) = Tax_In.Value

                            ElseIf Mytable900.Fields("taxprintsize").Value = 7 Then

                                T_In.Value = TaxLabel

                                If UCase(Mytable900.Fields("taxalign").Value) = "L" Then
                                    T_In.Value = LSet(LTrim(RTrim(T_In.Value)), Len(T_In.Value))
                                ElseIf UCase(Mytable900.Fields("taxalign").Value) = "R" Then
                                    T_In.Value = RSet(LTrim(RTrim(T_In.Value)), Len(T_In.Value))
                                ElseIf UCase(Mytable900.Fields("taxalign").Value) = "C" Then
                                    T_In.Value = AlignCentre(T_In.Value, Len(T_In.Value))
                                End If

                                BSAV(RowCellCount) = LTrim(RTrim(T_In.Value))
                            Else
                                NetAmount.Value = TaxLabel

                                If UCase(Mytable900.Fields("taxalign").Value) = "L" Then
                                    NetAmount.Value = LSet(LTrim(RTrim(NetAmount.Value)), Len(NetAmount.Value))
                                ElseIf UCase(Mytable900.Fields("taxalign").Value) = "R" Then
                                    NetAmount.Value = RSet(LTrim(RTrim(NetAmount.Value)), Len(NetAmount.Value))
                                ElseIf UCase(Mytable900.Fields("taxalign").Value) = "C" Then
                                    NetAmount.Value = AlignCentre(NetAmount.Value, Len(NetAmount.Value))
                                End If

                                BSAV(RowCellCount) = LTrim(RTrim(NetAmount.Value))
                            End If

                        End If

                        '=======================================

                        If Mytable900.Fields("salerate").Value = True Then
                            RowCellCount = RowCellCount + 1

                            BOSAV(RowCellCount) = Mytable900.Fields("saleratecol").Value

                            ' When the distributionpara record exists with the same record name,
                            ' saleratestyle 2 prints the rate less its discount, and any other
                            ' style prints the plain rate. In both cases a positive
                            ' actualratescheme forces rate; otherwise a non-zero orgrate replaces
                            ' it. Rate 200 at 10 percent gives 180, while orgrate 250 gives 250 -
                            ' 20 = 230 because the discount is still taken from rate.
                            If Mytable901.RecordCount > 0 Then
                                If UCase(LTrim(RTrim(Mytable900.Fields("recordname").Value))) = UCase(LTrim(RTrim(Mytable901.Fields("recordname").Value))) Then

                                    If Mytable901.Fields("saleratestyle").Value = 1 Then
                                        'ACTUAL RATE PRINT
                                        If Mytable900.Fields("actualratescheme").Value > 0 Then
                                            Rssa = DecimalUpto24Num(LTrim(RTrim(Str(rs41.Fields("rate").Value))))
                                        ElseIf rs41.Fields("orgrate").Value <> 0 Then
                                            Rssa = DecimalUpto24Num(LTrim(RTrim(Str(rs41.Fields("orgrate").Value))))
                                        Else
                                            Rssa = DecimalUpto24Num(LTrim(RTrim(Str(rs41.Fields("rate").Value))))
                                        End If

                                    ElseIf Mytable901.Fields("saleratestyle").Value = 2 Then
                                        'AFTER DISCOUNT RATE PRINT
                                        If Mytable900.Fields("actualratescheme").Value > 0 Then
                                            Rssa = DecimalUpto24Num(LTrim(RTrim(Str(rs41.Fields("rate").Value - ((rs41.Fields("rate").Value / 100) * rs41.Fields("discountper").Value)))))
                                        ElseIf rs41.Fields("orgrate").Value <> 0 Then
                                            Rssa = DecimalUpto24Num(LTrim(RTrim(Str(rs41.Fields("orgrate").Value - ((rs41.Fields("rate").Value / 100) * rs41.Fields("discountper").Value)))))
                                        Else
                                            Rssa = DecimalUpto24Num(LTrim(RTrim(Str(rs41.Fields("rate").Value - ((rs41.Fields("rate").Value / 100) * rs41.Fields("discountper").Value)))))
                                        End If
                                    Else
                                        'ACTUAL RATE PRINT
                                        If Mytable900.Fields("actualratescheme").Value > 0 Then
                                            Rssa = DecimalUpto24Num(LTrim(RTrim(Str(rs41.Fields("rate").Value))))
                                        ElseIf rs41.Fields("orgrate").Value <> 0 Then
                                            Rssa = DecimalUpto24Num(LTrim(RTrim(Str(rs41.Fields("orgrate").Value))))
                                        Else
                                            Rssa = DecimalUpto24Num(LTrim(RTrim(Str(rs41.Fields("rate").Value))))
                                        End If
                                    End If

                                    ' SaleRateprintsize picks a right-aligned buffer of 5, 6, 7, 8
                                    ' or 9 characters, with 5 covering every smaller size. Any
                                    ' size above 9 stores the text with no padding.
                                    If Mytable901.Fields("SaleRateprintsize").Value <= 5 Then
                                        Disc_In.Value = RSet(Rssa, Len(Disc_In.Value))
                                        BSAV(RowCellCount) = Disc_In.Value
                                    ElseIf Mytable901.Fields("SaleRateprintsize").Value = 6 Then
                                        Tax_In.Value = RSet(Rssa, Len(Tax_In.Value))
                                        BSAV(RowCellCount) = Tax_In.Value
                                    ElseIf Mytable901.Fields("SaleRateprintsize").Value = 7 Then
                                        T_In.Value = RSet(Rssa, Len(T_In.Value))
                                        BSAV(RowCellCount) = T_In.Value
                                    ElseIf Mytable901.Fields("SaleRateprintsize").Value = 8 Then
                                        Amt_In.Value = RSet(Rssa, Len(Amt_In.Value))
                                        BSAV(RowCellCount) = Amt_In.Value
                                    ElseIf Mytable901.Fields("SaleRateprintsize").Value = 9 Then
                                        NetAmount.Value = RSet(Rssa, Len(NetAmount.Value))
                                        BSAV(RowCellCount) = NetAmount.Value
                                    Else
                                        BSAV(RowCellCount) = Rssa
                                    End If
                                End If

                            Else
                                ' When distributionpara has no record, the same rate choice prints
                                ' right-aligned in the 7-character buffer.
                                If Mytable900.Fields("actualratescheme").Value > 0 Then
                                    T_In.Value = RSet(DecimalUpto24Num(rs41.Fields("rate").Value), Len(T_In.Value))
                                ElseIf rs41.Fields("orgrate").Value <> 0 Then
                                    T_In.Value = RSet(DecimalUpto24Num(rs41.Fields("orgrate").Value), Len(T_In.Value))
                                Else
                                    T_In.Value = RSet(DecimalUpto24Num(LTrim(RTrim(Str(rs41.Fields("rate").Value)))), Len(T_In.Value))
                                End If
                                BSAV(RowCellCount) = T_In.Value
                            End If

                        End If

                        If Mytable900.Fields("netsalerate").Value = True Then
                            ' The net rate comes from the row's netrate field, passed through Val,
                            ' so a null or non-numeric value prints as zero.
                            ntrate = rs41.Fields("netrate").Value

                            T_In.Value = RSet(DecimalUpto24Num(Val(ntrate)), Len(T_In.Value))
                            RowCellCount = RowCellCount + 1
                            BOSAV(RowCellCount) = Mytable900.Fields("netsaleratecol").Value
                            BSAV(RowCellCount) = T_In.Value

                        End If

                        ' ntrate is cleared so that NetSaleTotal grows only when the netsaleamount
                        ' column is on. A row with NetAmount 118.4 adds 118.40 in that case and 0
                        ' otherwise.
                        ntrate = 0

                        If Mytable900.Fields("netsaleamount").Value = True Then

                            ntrate = rs41.Fields("NetAmount").Value
                            NetAmount.Value = RSet(Format(Val(ntrate), "########0.00"), Len(NetAmount.Value))
                            RowCellCount = RowCellCount + 1
                            BOSAV(RowCellCount) = Mytable900.Fields("netsaleamountcol").Value
                            BSAV(RowCellCount) = NetAmount.Value

                        End If

                        NetSaleTotal = NetSaleTotal + Val(Format(ntrate, "########0.00"))

                        ' The amount cell is prepared whether or not it prints, and AmountTotal
                        ' adds every row's amount.
                        NetAmount.Value = RSet(Format(rs41.Fields("amount").Value, "########0.00"), Len(NetAmount.Value))

                        If Mytable900.Fields("amountrate").Value = True Then
                            RowCellCount = RowCellCount + 1
                            BOSAV(RowCellCount) = Mytable900.Fields("amountratecol").Value
                            BSAV(RowCellCount) = NetAmount.Value
                        End If
                        AmountTotal = AmountTotal + rs41.Fields("amount").Value

                        If Mytable900.Fields("short").Value = True Then

                            ' The short column shows amount less discount in the 9-character
                            ' buffer, so 1000 and 100 print "   900.00".
                            NetAmount.Value = RSet(Format(rs41.Fields("amount").Value - rs41.Fields("discount").Value, "########0.00"), Len(NetAmount.Value))
                            RowCellCount = RowCellCount + 1
                            BOSAV(RowCellCount) = Mytable900.Fields("shortcol").Value
                            BSAV(RowCellCount) = NetAmount.Value
                        End If

                        If Mytable900.Fields("discountamount").Value = True Then

                            T_In.Value = RSet(Format(rs41.Fields("discount").Value, "####0.00"), Len(T_In.Value))
                            RowCellCount = RowCellCount + 1
                            BOSAV(RowCellCount) = Mytable900.Fields("discountamountcol").Value
                            BSAV(RowCellCount) = T_In.Value
                        End If

                        If Mytable900.Fields("taxamount").Value = True Then

                            T_In.Value = RSet(Format(rs41.Fields("tax").Value, "####0.00"), Len(T_In.Value))
                            RowCellCount = RowCellCount + 1
                            BOSAV(RowCellCount) = Mytable900.Fields("taxamountcol").Value
                            BSAV(RowCellCount) = T_In.Value
                        End If

                        If Mytable900.Fields("batchtoprint").Value = True Then
                            RowCellCount = RowCellCount + 1
                            BOSAV(RowCellCount) = Mytable900.Fields("batchtoprintcol").Value

                            ' Alignment "U" prints a dash line of BatchToPrintNameSize characters
                            ' in place of the text, so a size of 8 gives "--------". Otherwise the
                            ' batchtoprint text is cut to that size, and a blank value prints a
                            ' single space.
                            If UCase(Mytable900.Fields("BatchToPrintalign").Value) = "U" Then

                                BatchDashSize = Mytable900.Fields("BatchToPrintNameSize").Value
                                BSAV(RowCellCount) = New String("-"c, BatchDashSize)

                            ElseIf Len(LTrim(RTrim(rs41.Fields("batchtoprint").Value))) > 0 Then

                                BSAV(RowCellCount) = Mid(LTrim(RTrim(rs41.Fields("batchtoprint").Value)), 1, Mytable900.Fields("BatchToPrintNameSize").Value)
                            Else
                                BSAV(RowCellCount) = " "
                            End If

                        End If

                        ' The product code is pno1 written as digits. ProductCodeprintsize and
                        ' ProductCodealign choose the buffer and alignment in the same way as the
                        ' tax cell.
                        ProdCode = LTrim(RTrim(Str(rs41.Fields("pno1").Value)))

                        If Mytable900.Fields("productcode").Value = True Then

                            RowCellCount = RowCellCount + 1
                            BOSAV(RowCellCount) = Mytable900.Fields("ProductCodecol").Value

                            If Mytable900.Fields("ProductCodeprintsize").Value <= 5 Then
                                Disc_In.Value = LTrim(RTrim(ProdCode))

                                If UCase(Mytable900.Fields("ProductCodealign").Value) = "L" Then
                                    Disc_In.Value = LSet(LTrim(RTrim(Disc_In.Value)), Len(Disc_In.Value))
                                ElseIf UCase(Mytable900.Fields("ProductCodealign").Value) = "R" Then
                                    Disc_In.Value = RSet(LTrim(RTrim(Disc_In.Value)), Len(Disc_In.Value))
                                ElseIf UCase(Mytable900.Fields("ProductCodealign").Value) = "C" Then
                                    Disc_In.Value = AlignCentre(Disc_In.Value, Len(Disc_In.Value))
                                End If

                                BSAV(RowCellCount) = Disc_In.Value

                            ElseIf Mytable900.Fields("ProductCodeprintsize").Value = 6 Then

                                Tax_In.Value = ProdCode

                                If UCase(Mytable900.Fields("ProductCodealign").Value) = "L" Then
                                    Tax_In.Value = LSet(LTrim(RTrim(Tax_In.Value)), Len(Tax_In.Value))
                                ElseIf UCase(Mytable900.Fields("ProductCodealign").Value) = "R" Then
                                    Tax_In.Value = RSet(LTrim(RTrim(Tax_In.Value)), Len(Tax_In.Value))
                                ElseIf UCase(Mytable900.Fields("ProductCodealign").Value) = "C" Then
                                    Tax_In.Value = AlignCentre(Tax_In.Value, Len(Tax_In.Value))
                                End If

                                BSAV(RowCellCount) = Tax_In.Value

                            ElseIf Mytable900.Fields("ProductCodeprintsize").Value = 7 Then

                                T_In.Value = ProdCode

                                If UCase(Mytable900.Fields("ProductCodealign").Value) = "L" Then
                                    T_In.Value = LSet(LTrim(RTrim(T_In.Value)), Len(T_In.Value))
                                ElseIf UCase(Mytable900.Fields("ProductCodealign").Value) = "R" Then
                                    T_In.Value = RSet(LTrim(RTrim(T_In.Value)), Len(T_In.Value))
                                ElseIf UCase(Mytable900.Fields("ProductCodealign").Value) = "C" Then
                                    T_In.Value = AlignCentre(T_In.Value, Len(T_In.Value))
                                End If

                                BSAV(RowCellCount) = LTrim(RTrim(T_In.Value))
                            Else
                                NetAmount.Value = ProdCode

                                If UCase(Mytable900.Fields("ProductCodealign").Value) = "L" Then
                                    NetAmount.Value = LSet(LTrim(RTrim(NetAmount.Value)), Len(NetAmount.Value))
                                ElseIf UCase(Mytable900.Fields("ProductCodealign").Value) = "R" Then
                                    NetAmount.Value = RSet(LTrim(RTrim(NetAmount.Value)), Len(NetAmount.Value))
                                ElseIf UCase(Mytable900.Fields("ProductCodealign").Value) = "C" Then
                                    NetAmount.Value = AlignCentre(NetAmount.Value, Len(NetAmount.Value))
                                End If

                                BSAV(RowCellCount) = LTrim(RTrim(NetAmount.Value))
                            End If
                        End If

                        If Mytable900.Fields("packinv").Value = True Then
                            RowCellCount = RowCellCount + 1
                            BOSAV(RowCellCount) = Mytable900.Fields("packinvcol").Value
                            BSAV(RowCellCount) = LTrim(RTrim(rs41.Fields("packno").Value))

                        End If

                        ' Size cells are added only when the distributionpara record matches the
                        ' layout name and the current size row belongs to this product. One cell
                        ' is made per SizeMaster row, reading SizeData fields s1, s2 and so on,
                        ' with columns stepping by DSizeprintsize, or by 3 when that is 0.
                        ' DSizecol 40, a width of 4 and three sizes give columns 40, 44 and 48.
                        If Mytable901.RecordCount > 0 Then
                            If UCase(LTrim(RTrim(Mytable900.Fields("recordname").Value))) = UCase(LTrim(RTrim(Mytable901.Fields("recordname").Value))) Then

                                If rs12.Fields("pno1").Value = PNo1 Then

                                    If Mytable901.Fields("Dsize").Value = True Then

                                        If rst7.State = 1 Then rst7.Close()
                                        rst7.Open("select  SizeMaster.* from SizeMaster", GlobalConnection, 3, -1)

                                        If rst7.RecordCount > 0 Then
                                            rst7.MoveLast()
                                        End If
                                        rst7.MoveFirst()

                                        sMcol = Mytable901.Fields("DSizecol").Value
                                        SizeW = Mytable901.Fields("DSizeprintsize").Value

                                        If SizeW = 0 Then
                                            SizeW = 3
                                        End If
                                        Cnt = 1
                                        Do While rst7.EOF = False
                                            RowCellCount = RowCellCount + 1
                                            BOSAV(RowCellCount) = sMcol
                                            SizeField = "s" & LTrim(Str(Cnt))
                                            BSAV(RowCellCount) = rs12.Fields(SizeField).Value
                                            Cnt = Cnt + 1
                                            sMcol = sMcol + SizeW
                                            rst7.MoveNext()
                                        Loop
                                    End If
                                End If
                                ' rs12 moves on once for every product row that reaches this
                                ' point, whether or not its sizes were printed.
                                rs12.MoveNext()

                                If Mytable901.Fields("totqty").Value = True Then
                                    ' The total-quantity cell adds sold, free and replaced units,
                                    ' so 10, 2 and 1 print as 13.
                                    T_In.Value = RSet(rs41.Fields("quantity").Value + rs41.Fields("freequantity").Value + rs41.Fields("repqty").Value, Len(T_In.Value))
                                    RowCellCount = RowCellCount + 1
                                    BOSAV(RowCellCount) = Mytable901.Fields("totqtycol").Value
                                    BSAV(RowCellCount) = T_In.Value
                                End If

                                ' MrpTotal is MRP times quantity, or MRP times quantity plus free
                                ' when MrpTotalwithFree is on. MRP 12.50 with 10 sold and 2 free
                                ' gives 125.00 or 150.00.
                                MrpTotal = 0
                                If Mytable901.Fields("MrpTotalwithFree").Value = False Then
                                    MrpTotal = rs41.Fields("mrp").Value * rs41.Fields("quantity").Value
                                Else
                                    MrpTotal = rs41.Fields("mrp").Value * (rs41.Fields("quantity").Value + rs41.Fields("freequantity").Value)
                                End If

                                Amt_In.Value = " "

                                If Mytable901.Fields("MrpTotal").Value = True Then
                                    Amt_In.Value = " "
                                    RowCellCount = RowCellCount + 1
                                    BOSAV(RowCellCount) = Mytable901.Fields("MrpTotalcol").Value

                                    Amt_In.Value = RSet(Format(Val(MrpTotal), "#####0.00"), Len(Amt_In.Value))
                                    BSAV(RowCellCount) = Amt_In.Value

                                End If
                            End If
                        End If

                        TradeA = 0
                        GRAMT = 0
                        SchemeA = 0
                        DISC = 0

                        ' Cells are sorted by column in ascending order, so [30, 5, 15] becomes
                        ' [5, 15, 30] with their texts moved along. This matters because a TAB to
                        ' a column left of the current print position moves to the next line, so
                        ' unsorted cells would split the row.
                        For ColIdx = 1 To RowCellCount
                            For SortIdx = 1 To ColIdx - 1
                                If BOSAV(ColIdx) < BOSAV(SortIdx) Then
                                    TempS = BOSAV(ColIdx)
                                    BOSAV(ColIdx) = BOSAV(SortIdx)
                                    BOSAV(SortIdx) = TempS
                                    TempStr = BSAV(ColIdx)
                                    BSAV(ColIdx) = BSAV(SortIdx)
                                    BSAV(SortIdx) = TempStr
                                End If
                            Next
                        Next

                        Call PrintStyle()

                        ' For each header column in order, the first cell at that column is
                        ' printed there, and cells at columns not in BPOS never print. With hline
                        ' on, each cell gets a leading "|", and EndPos marks one past the last
                        ' printed cell for the closing bar: a cell at column 70 with 6 characters
                        ' gives 77.
                        For ColIdx = 1 To NoOfCol
                            For S3 = 1 To RowCellCount
                                If BPOS(ColIdx) = BOSAV(S3) Then

                                    If Mytable900.Fields("hline").Value = False Then
                                        Print(1, TAB(BPOS(ColIdx)), BSAV(S3))
                                    Else
                                        Print(1, TAB(BPOS(ColIdx)), "|" & BSAV(S3))
                                    End If

                                    EndPos = BPOS(ColIdx) + Len(BSAV(S3)) + 1
                                    Exit For
                                End If
                            Next S3
                        Next ColIdx
                        If Mytable900.Fields("hline").Value = False Then

                        Else
                            Print(1, TAB(EndPos), "|")
                        End If

                        ' With page2 on, the same cells are printed again page2pos columns further
                        ' right on the same line, giving a second copy of the row beside the
                        ' first.
                        If Mytable900.Fields("page2").Value = True Then
                            Page2Pos = Mytable900.Fields("page2pos").Value

                            For ColIdx = 1 To NoOfCol
                                For S3 = 1 To RowCellCount
                                    If BPOS(ColIdx) = BOSAV(S3) Then
                                        If Mytable900.Fields("hline").Value = False Then
                                            Print(1, TAB(Page2Pos + BPOS(ColIdx)), BSAV(S3))
                                        Else
                                            Print(1, TAB(Page2Pos + BPOS(ColIdx)), "|" & BSAV(S3))
                                        End If

                                        EndPos = Page2Pos + BPOS(ColIdx) + Len(BSAV(S3)) + 1
                                        Exit For
                                    End If
                                Next S3
                            Next ColIdx
                            If Mytable900.Fields("hline").Value = False Then

                            Else
                                Print(1, TAB(EndPos), "|")
                            End If

                        End If

                        RowNo = RowNo + 1
                        LineCount = LineCount + 1

                        ' A positive orgrate adds a line at actualratecol below the row.
                        ' actualratescheme 1 shows the rate with the scheme, 2 shows the rate
                        ' only, and any other value adds nothing. LineCount grows by one for each
                        ' line added.
                        If IsDBNull(rs41.Fields("orgrate").Value) = False Then
                            If rs41.Fields("orgrate").Value > 0 Then

                                ActualRateCol = Mytable900.Fields("actualratecol").Value

                                If Mytable900.Fields("actualratescheme").Value = 1 Then

                                    Print(1, TAB(ActualRateCol), "Actual Rate =" + DecimalUpto24Num(Str(rs41.Fields("orgrate").Value)) + " [Scheme=" + LTrim(RTrim(rs41.Fields("scheme").Value)) + "]")

                                    LineCount = LineCount + 1

                                ElseIf Mytable900.Fields("actualratescheme").Value = 2 Then

                                    Print(1, TAB(ActualRateCol), "Actual Rate =" + DecimalUpto24Num(Str(rs41.Fields("orgrate").Value)))
                                    LineCount = LineCount + 1

                                End If

                            End If

                        End If

                        ' ESC ! 0 and ESC - 0 are ESC/P codes that reset the print mode and turn
                        ' underline off after every row.
                        Print(1, Chr(27) & "!" & Chr(0) & Chr(27) & "-0")
                        ' With vline on, a dash line of prodlinesize characters follows every
                        ' vlinesize-th row on the page; with vlinesize 5 it comes after rows 5, 10
                        ' and so on, and each one counts toward LineCount.
                        If Mytable900.Fields("vline").Value = True Then
                            If RowNo Mod Mytable900.Fields("vlinesize").Value = 0 Then
                                PrintLine(1, TAB(1), New String("-"c, Mytable900.Fields("prodlinesize").Value))
                                LineCount = LineCount + 1
                            End If
                        End If
                        ' The record moves on before the page check. That way, after a page break,
                        ' the EOF test at the end of the page loop knows whether another page is
                        ' needed.
                        rs41.MoveNext()

                        ' The page is full when LineCount plus the footer size plus one reaches a
                        ' multiple of the page length; with pagelength 36 and footersize 10, that
                        ' happens at LineCount 25. The jump to LINE2 skips the filler and totals
                        ' and goes straight to the footer.
                        If TotPage > 0 AndAlso (LineCount + Mytable900.Fields("footersize").Value + 1) Mod TotPage = 0 Then
                            PrintLine(1, TAB(60), "Cont.. on Next Page")
                            GoTo LINE2
                        End If
                        '**** Go to the End
                        If rs41.EOF = True Then
                            Exit Do
                        End If
                    Loop

                    GTRNo1 = 0
                    LineCount = LineCount + GTRNo1

                    ' Filler lines bring the page down to the footer position: pagelength 36,
                    ' LineCount 20 and footersize 10 give 36 - 31 = 5 lines, and none when the
                    ' result is zero or negative. With hlinestyle 1, each filler line repeats the
                    ' vertical bars at the cell columns of the last printed row.
                    For FillLine = 1 To Mytable900.Fields("pagelength").Value - (LineCount + Mytable900.Fields("footersize").Value + 1)
                        Call PrintStyle()

                        If Mytable900.Fields("hline").Value = False Then

                            PrintLine(1, " ")

                        Else

                            If Mytable900.Fields("hlinestyle").Value = 1 Then

                                For ColIdx = 1 To NoOfCol
                                    For S3 = 1 To RowCellCount

                                        If BPOS(ColIdx) = BOSAV(S3) Then
                                            Print(1, TAB(BPOS(ColIdx)), "|")
                                            EndPos = BPOS(ColIdx) + Len(BSAV(S3)) + 1
                                            Exit For
                                        End If
                                    Next S3
                                Next ColIdx
                            End If
                        End If

                        If Mytable900.Fields("hline").Value = False Then
                        Else
                            If Mytable900.Fields("hlinestyle").Value = 1 Then
                                Print(1, TAB(EndPos), "|")
                            End If
                        End If

                        If Mytable900.Fields("page2").Value = True Then

                            Page2Pos = Mytable900.Fields("page2pos").Value

                            If Mytable900.Fields("hline").Value = False Then

                                Print(1, " ")

                            Else

                                If Mytable900.Fields("hlinestyle").Value = 1 Then
                                    For ColIdx = 1 To NoOfCol

                                        For S3 = 1 To RowCellCount

                                            If BPOS(ColIdx) = BOSAV(S3) Then
                                                Print(1, TAB(Page2Pos + BPOS(ColIdx)), "|")
                                                EndPos = Page2Pos + BPOS(ColIdx) + Len(BSAV(S3)) + 1
                                                Exit For
                                            End If
                                        Next S3
                                    Next ColIdx
                                End If
                            End If

                            If Mytable900.Fields("hline").Value = False Then
                            Else
                                If Mytable900.Fields("hlinestyle").Value = 1 Then
                                    Print(1, TAB(EndPos), "|")
                                End If
                            End If

                        End If

                        LineCount = LineCount + 1
                        Print(1, Chr(27) & "!" & Chr(0) & Chr(27) & "-0")

                    Next

                    ' Chr(18) is the DC2 control code, which cancels condensed printing on ESC/P
                    ' printers before the totals line.
                    Print(1, TAB(1), Chr(18))

                    ' The totals line is built as column and text pairs in Str5 and Str6, in the
                    ' same way as a product row, with room for ten entries. NoOfBSAINCRS counts
                    ' the entries that are filled.
                    NoOfBSAINCRS = 0
                    If Mytable900.Fields("privatemark").Value = True Then

                        If Len(LTrim(RTrim(Mytable900.Fields("privatemarkprint").Value))) > 0 Then
                            NoOfBSAINCRS = NoOfBSAINCRS + 1
                            Str5(NoOfBSAINCRS) = Mytable900.Fields("privatemarkcol").Value
                            Str6(NoOfBSAINCRS) = Mytable900.Fields("privatemarkprint").Value
                        End If

                    End If

                    If Len(LTrim(RTrim(Mytable900.Fields("noofitemprint").Value))) > 0 Then
                        NoOfBSAINCRS = NoOfBSAINCRS + 1
                        Str5(NoOfBSAINCRS) = Mytable900.Fields("noofitemcol").Value
                        ' The item-count text is the layout's caption, a space and rs1's noitem
                        ' value, so a caption "Items" and 12 items give "Items 12".
                        Str6(NoOfBSAINCRS) = Mytable900.Fields("noofitemprint").Value + " " + LTrim(Str(rs1.Fields("noitem").Value))
                    End If

                    If Mytable900.Fields("totalcases").Value = True Then

                        ' Cases is the unrounded sum from the rows, so a total of 2.5 cases prints
                        ' as "2.5".
                        Disc_In.Value = RSet(LTrim(RTrim(Str(Cases))), Len(Disc_In.Value))

                        NoOfBSAINCRS = NoOfBSAINCRS + 1
                        Str5(NoOfBSAINCRS) = Mytable900.Fields("casescol").Value
                        Str6(NoOfBSAINCRS) = Disc_In.Value

                    End If

                    If Mytable900.Fields("totalqty").Value = True Then

                        Rate_In.Value = RSet(LTrim(RTrim(Str(Qty_int))), Len(Rate_In.Value))
                        NoOfBSAINCRS = NoOfBSAINCRS + 1
                        Str5(NoOfBSAINCRS) = Mytable900.Fields("qtycol").Value
                        If UCase(LTrim(RTrim(Mytable900.Fields("qtyalign").Value))) = "L" Then
                            Rate_In.Value = LSet(LTrim(RTrim(Rate_In.Value)), Len(Rate_In.Value))
                            Str6(NoOfBSAINCRS) = Rate_In.Value
                        ElseIf UCase(LTrim(RTrim(Mytable900.Fields("qtyalign").Value))) = "C" Then
                            Str6(NoOfBSAINCRS) = AlignCentre(LTrim(RTrim(Rate_In.Value)), Len(Rate_In.Value))
                        Else
                            Rate_In.Value = RSet(LTrim(RTrim(Rate_In.Value)), Len(Rate_In.Value))
                            Str6(NoOfBSAINCRS) = Rate_In.Value
                        End If
                    End If

                    If Mytable900.Fields("totalfree").Value = True Then

                        ' Under Option Strict Off, String + Double converts the text to a
                        ' number and adds. With totalqty on, the free and replaced total is
                        ' added to the quantity total, so 100 plus 12 free prints as 112; with
                        ' it off, the free total gets its own cell at the qty column.
                        If Mytable900.Fields("totalqty").Value = False Then
                            NoOfBSAINCRS = NoOfBSAINCRS + 1
                            Str5(NoOfBSAINCRS) = Mytable900.Fields("qtycol").Value
                            Str6(NoOfBSAINCRS) = "0"
                        End If
                        TotFreeQty = Str6(NoOfBSAINCRS) + Free_int

                        Rate_In.Value = RSet(LTrim(RTrim(Str(TotFreeQty))), Len(Rate_In.Value))
                        If UCase(LTrim(RTrim(Mytable900.Fields("qtyalign").Value))) = "L" Then
                            Rate_In.Value = LSet(LTrim(RTrim(Rate_In.Value)), Len(Rate_In.Value))
                            Str6(NoOfBSAINCRS) = Rate_In.Value
                        ElseIf UCase(LTrim(RTrim(Mytable900.Fields("qtyalign").Value))) = "C" Then
                            Str6(NoOfBSAINCRS) = AlignCentre(LTrim(RTrim(Rate_In.Value)), Len(Rate_In.Value))
                        Else
                            Rate_In.Value = RSet(LTrim(RTrim(Rate_In.Value)), Len(Rate_In.Value))
                            Str6(NoOfBSAINCRS) = Rate_In.Value
                        End If

                    End If

                    If Mytable900.Fields("nettotal").Value = True Then
                        Nettotal_int = 0
                        ' The net total is rounded to whole units by Math.Round, which rounds
                        ' halves to even, and is then shown with two decimals. So 1234.56 prints
                        ' "1235.00" and 1234.5 prints "1234.00".
                        Nettotal_int = Math.Round(Val(CStr(NetSaleTotal)), 0)

                        Rate_In.Value = RSet(Format(Val(Nettotal_int), "######0.00"), Len(Rate_In.Value))
                        NoOfBSAINCRS = NoOfBSAINCRS + 1
                        Str5(NoOfBSAINCRS) = Mytable900.Fields("netsaleamountcol").Value

                        Rate_In.Value = RSet(LTrim(RTrim(Rate_In.Value)), Len(Rate_In.Value))
                        Str6(NoOfBSAINCRS) = Rate_In.Value

                    End If

                    ' The totals cells are put in ascending column order, for the same TAB reason
                    ' as the row cells: [30, 10, 20] becomes [10, 20, 30].
                    For K = 1 To NoOfBSAINCRS
                        For KK = 1 To NoOfBSAINCRS - 1
                            If (Str5(KK) > Str5(K)) Then
                                TempS = Str5(K)
                                Str5(K) = Str5(KK)
                                Str5(KK) = TempS

                                TempStr = Str6(K)
                                Str6(K) = Str6(KK)
                                Str6(KK) = TempStr
                            End If
                        Next KK
                    Next K
                    Call PrintStyle()

                    For K = 1 To NoOfBSAINCRS
                        Print(1, TAB(Str5(K)), Str6(K))
                    Next K

                    Print(1, Chr(27) & "!" & Chr(0) & Chr(27) & "-0")
                    'For a complete report....

                    Print(1, TAB(1), Chr(18))
                    LineCount = LineCount + 1

                    ' Each party whose OnAccArr total for this invoice is above zero gets one
                    ' summary entry, made from the first ten characters of its name. With
                    ' amountontax on, the name is followed by " On " and that total, and GrpAcc
                    ' adds the party's NetAmountArr value.
                    TaxLineCount = 0
                    For PartyIdx = 1 To NoOfParty
                        If OnAccArr(PartyIdx) > 0 Then
                            TaxLineCount = TaxLineCount + 1
                        End If
                    Next

                    ' The three arrays are sized to the count of such parties plus 16, and entries
                    ' are filled from index 1.
                    Dim TaxName(TaxLineCount + 16) As String
                    Dim TaxRate(TaxLineCount + 16) As Double
                    Dim Amount(TaxLineCount + 16) As String

                    NoMoreline = 0
                    TotalRow = TaxLineCount
                    incComp = 0
                    TaxLineCount = 0
                    If Mytable900.Fields("amountontax").Value = True Then
                        For PartyIdx = 1 To NoOfParty
                            If OnAccArr(PartyIdx) > 0 Then
                                TaxLineCount = TaxLineCount + 1

                                If tx.State = 1 Then tx.Close()

                                tx.Open("select  pname from party where pcode=" & Val(PartyArr(PartyIdx)), GlobalConnection, 3, -1)

                                PartyShort = Mid(tx.Fields("pname").Value, 1, 10)
                                TaxName(TaxLineCount) = PartyShort + " On " + Format(LTrim(Str(OnAccArr(PartyIdx))), "########0.00")
                                TaxRate(TaxLineCount) = NetAmountArr(PartyIdx)

                                GrpAcc = GrpAcc + NetAmountArr(PartyIdx)

                            End If
                        Next
                    Else

                        For PartyIdx = 1 To NoOfParty
                            If OnAccArr(PartyIdx) > 0 Then
                                TaxLineCount = TaxLineCount + 1

                                If tx.State = 1 Then tx.Close()
                                tx.Open("select  pname from party where pcode=" & Val(PartyArr(PartyIdx)), GlobalConnection, 3, -1)

                                PartyShort = Mid(tx.Fields("pname").Value, 1, 10)
                                TaxName(TaxLineCount) = PartyShort
                                TaxRate(TaxLineCount) = NetAmountArr(PartyIdx)

                                GrpAcc = GrpAcc + NetAmountArr(PartyIdx)
                            End If
                        Next
                    End If
                    Print(1, Chr(18))
' LINE2 is reached after the summary or straight from a page break. The custom footer receives the
' party arrays, the discount and trade totals, rs1 and the invoice number, and the line count it
' returns is added to LineCount.
LINE2:
                    'End Use For Group Account========

                    If Mytable900.Fields("pagewithoutheader").Value = 0 Then

                        p_ca = FooterDosGeneralCustom(PartyArr, OnAccArr, NetAmountArr, InvNoText, TaxNameArr, TaxRateArr, AmountArr, Val(PageDisc), DiscAmtTotal, TradeAmtTotal, rs1, 0, 0, "RPLOUT")

                        LineCount = LineCount + p_ca
                    End If

                    ' When rows remain and pagewithoutheader is 0, the next page restarts at Line1
                    ' with the company header. With any other value, the page loop repeats,
                    ' printing only the product header and no footer between pages.
                    If rs41.EOF = False Then
                        RowCount = 1
                        If Mytable900.Fields("pagewithoutheader").Value = 0 Then
                            GoTo Line1
                        End If
                    Else
                        Exit Do
                    End If
                Loop

                ' The outstanding and interest sections print after the last page of the invoice.
                ' When the routine returns a positive count, lastlinesapace line feeds follow it.
                If Mytable900.Fields("printoutstanding").Value = True Then

                    p_cb = SaleOutstandingPartyPrint4444(rs1.Fields("pcode").Value)

                    If p_cb > 0 Then

                        For p_j = 1 To Mytable900.Fields("lastlinesapace").Value
                            Print(1, Chr(10))
                        Next

                    End If

                End If

                If Mytable900.Fields("interestdiscountbillprint").Value = True Then

                    p_cb = InterestDiscountPrint4444(rs1.Fields("pcode").Value, rs1.Fields("invno").Value, rs1.Fields("invdate").Value, rs1.Fields("gross").Value)

                    If p_cb > 0 Then

                        For p_j = 1 To Mytable900.Fields("lastlinesapace").Value
                            Print(1, Chr(10))
                        Next

                    End If

                End If

                ' The remainder of LineCount against the page length sets how many single spaces
                ' are written: pagelength 36 and LineCount 50 leave 14, so 22 are written. An
                ' exact multiple writes none, and a page length of 0 skips this step.
                If Mytable900.Fields("pagelength").Value > 0 Then

                    If (LineCount Mod Mytable900.Fields("pagelength").Value) = 0 Then

                    Else

                        ColIdx = LineCount Mod Mytable900.Fields("pagelength").Value

                        For p_j = 1 To Mytable900.Fields("pagelength").Value - ColIdx
                            Print(1, " ")
                        Next
                    End If

                End If

                ' extralines adds that many further single-space writes after each invoice; a
                ' value of zero or less adds none.
                If Mytable900.Fields("extralines").Value <= 0 Then

                Else

                    For GroupTotal = 1 To Mytable900.Fields("extralines").Value
                        Print(1, " ")
                    Next
                End If

                InvCounter = InvCounter + 1
                rs1.MoveNext()
            Loop
        Next
        ' After all copies are done, TearOffPrint runs before the file is closed, pairing with the
        ' TearOff call made right after the file was opened.
        Call TearOffPrint()
        ' Close file.
        FileClose(1)
    End Sub
End Module
