' Prints the detail body of a credit note, either a sales return or a transfer-out return, as
' fixed-column text to file number 1, with the layout taken from a distributionparameter record
' chosen by name. One function does all the work: it loads the print settings, queries the return
' lines joined with their variety quantities, and then prints header padding, an optional text
' line, a product column header, one row per return line, a totals line, footer extras and footer
' padding. Each row is built as (column, text) cells, which are sorted by column and matched
' against the header columns from ProdColumnHeaderCustom, so a row cell prints only where a header
' column sits. A running line counter is seeded by the caller, checked after every printed block
' and returned at the end. When the page is full, the function pads the page, prints a
' continuation note and lets PageBreake4444 print the next page heading, whose line count restarts
' the counter.
Imports ADODB
Imports Microsoft.VisualBasic.Compatibility

Partial Module PmsModDos1

    ''' <summary>
    ''' Returns the line count on the page where printing stops, counted from invoiceline, which is
    ''' the number of lines the caller has already put on that page. nextpage is the current page
    ''' number; each page break raises it and passes it to PageBreake4444 along with invno, Pcode1
    ''' and invDate. Because nextpage is ByVal, those increments stay inside this function. A
    ''' tblname of "TRANSFEROUT" selects the transfer-out return tables and any other value selects
    ''' the sales return tables. MyTempSale is only passed on to the footer extras.
    ''' </summary>
    Public Function CreditDetailPrint4444Custom(ByVal invno As String, ByVal nextpage As Short, ByVal Pcode1 As Integer, ByVal invDate As Date, ByVal invoiceline As Short, ByVal RecordNamePrintdistpara As String, ByVal MyTempSale As Recordset, ByVal tblname As String)

        ' Any failing statement, such as a missing field, a failed query or a failed conversion,
        ' is skipped and execution continues with the next line. Printing therefore goes on, and a
        ' variable can keep its value from an earlier row instead of raising an error.
        On Error Resume Next
        Dim x As Object
        Dim extraline As Object
        Dim LastCol As Object
        Dim i As Object
        ' These recordsets are opened again for every row to look up the product, its unit and its
        ' tax plan.
        Dim MyUnit As New Recordset
        Dim MyProduct As New Recordset
        Dim Mytaxplan As New Recordset
        ' Fixed-length buffers: assigning to Value pads with spaces or cuts to the stated width,
        ' so these sizes fix cell widths. The widths are 7 for MRP, net rate, trade and sale rates
        ' and variety quantities; 10 for combined quantity+free text and totals; 9 for amounts; 6
        ' for discount; and 5 for split quantity and free.
        Dim quantity As New VB6.FixedLengthString(7)
        Dim quantityfree As New VB6.FixedLengthString(10)
        Dim samount As New VB6.FixedLengthString(9)
        Dim disc As New VB6.FixedLengthString(6)
        Dim rate As New VB6.FixedLengthString(5)

        ' AlignedText11 is the 11-wide buffer used for trade and sale rates only when their width
        ' selector is above 9. qtycolamt is the 13-wide buffer used for variety quantity cells
        ' when qtysize is 13.
        Dim mfg As New VB6.FixedLengthString(11)
        Dim AlignedText11 As New VB6.FixedLengthString(11)
        Dim qtycolamt As New VB6.FixedLengthString(13)
        ' HeaderColPos/Head hold the product header's columns and titles as filled by
        ' ProdColumnHeaderCustom. shortHeaderColPos/Head hold the current row's cells as column
        ' and text, and ColTypePos/Title hold the totals line. The loops here start at index 1.
        Dim HeaderColPos(20) As Short
        Dim HeaderColHead(20) As String
        Dim shortHeaderColPos(20) As Short
        Dim shortHeaderColHead(20) As String
        Dim ColTypePos(10) As Short
        Dim ColTypeTitle(10) As String

        Dim j As Object
        Dim j1 As Object
        Dim k1 As Object
        Dim j2 As Object
        Dim x1 As Object
        Dim x2 As Object
        Dim y As Object
        Dim l As Object
        Dim k As Object
        Dim TradeRateJustify As Object
        Dim l2 As Object
        Dim k2 As Object
        Dim SaleRateJustify As Object
        Dim PrevInvno As Object
        Dim ProductCode As Object
        Dim pack1 As Object
        Dim pack2 As Object
        Dim batch As Object
        Dim Q As Object
        Dim Qty As Object
        Dim Qty1 As Object
        Dim expdate As Object
        Dim Mrp As Object
        Dim QtyStr As Object
        Dim UnitNo_Renamed As Object
        Dim Pno_Renamed As Object
        Dim comp As Object
        Dim Snetamount As Object
        Dim Sales As Object
        Dim rate1 As Object
        Dim sstatus As Object
        Dim tmp As Object
        Dim tmp2 As Object
        Dim CellCount As Object
        Dim Retstr As Object
        Dim TaxPrint As Object
        Dim taxname As Object
        Dim TradeRateVal As Object
        Dim SaleRateVal As Object
        Dim MfgText As Object
        Dim SchemeText As Object
        Dim MyDate12 As Object
        Dim SPack As Object
        Dim Sqty As Object
        Dim Sqtyfree As Object
        Dim cnt As Object
        Dim CalcQty As Object
        Dim MyIndexCnt As Object
        Dim HeaderColCount As Object
        Dim halfPageHeadStartPos As Object, halfPageHeadStartLine As Object
        Dim PageBreakCol As Object
        Dim myslino As Object
        Dim LINECNT As Object
        Dim IntFeed As Object
        Dim MyUnitName1 As Object
        Dim MaxRowCount As Object
        Dim Mypack1 As New Recordset
        Dim Strpc As String
        Dim MyUnitNameSet As String
        Dim ss123() As String
        Dim Mpos As Short
        Dim MfgPrintLen As Short
        Dim MyPackNo As Short
        Dim BatchCutLen As Short
        Dim DistPrintPara As New Recordset
        Dim DistPara As New Recordset
        Dim Mycommand As New Recordset
        Dim UnitName1 As String
        Dim UnitName2 As String
        ' A MaxRowCount of 0 gives MyData, MyQty and MyFQty a single element each, index 0. They
        ' are passed unfilled to FooterDosGeneralCustom_Extra.
        MaxRowCount = 0
        Dim MyData(MaxRowCount) As String
        Dim MyQty(MaxRowCount) As Double, MyFQty(MaxRowCount) As Double
        ' LINECNT counts lines on the current page, starting from the lines the caller already
        ' printed. myslino counts printed rows and feeds both the serial column and the item-count
        ' total.
        LINECNT = invoiceline
        myslino = 0
        ' Both parameter tables are read by the same record name, with single quotes doubled so
        ' the name stays inside the SQL literal. DistPrintPara supplies the whole layout; DistPara
        ' is read only for the RplQty column.
        DistPrintPara.Open("select * from distributionparameter WHERE recordname ='" & Replace(RecordNamePrintdistpara, "'", "''") & "'", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        DistPara.Open("select * from distributionpara WHERE recordname ='" & Replace(RecordNamePrintdistpara, "'", "''") & "'", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        ' Without a print-parameter record there is no layout. The function then leaves before
        ' printing anything and without setting its return value.
        If DistPrintPara.RecordCount > 0 Then
            DistPrintPara.MoveFirst()
        Else
            Exit Function
        End If
        ' PageBreakCol is the tab column for the continuation note and the blank line after it; a
        ' stored 0 falls back to column 50.
        If DistPrintPara.Fields("pagebreakline").Value = 0 Then
            PageBreakCol = 50
        Else
            PageBreakCol = DistPrintPara.Fields("pagebreakline").Value
        End If
        Dim strQ As String
        ' For PMSW projects only, pivots InDetailVariety so each return line gets 15 quantity
        ' slots of each kind. Rows with QFR Q, or with a null QFR, fill UV1..UV15 from columns
        ' [1]..[15]; F rows fill FUV1..FUV15 and R rows fill RUV1..RUV15, with zeros in the other
        ' kinds' slots. After the GROUP BY sums, each kind therefore stays separate. For example,
        ' a Q row with [1]=2 and [2]=5 plus an F row with [1]=1 give UV1 2, UV2 5 and FUV1 1.
        If asProjectType = "PMSW" Then
            strQ = "SELECT   invno, pno1, batchno, productPos,ENTTYPE, SUM(A) AS UV1, SUM(A1) AS UV2, SUM(A2) AS UV3, " &
                                    "SUM(A3) AS UV4, SUM(A4) AS UV5, SUM(A5) AS UV6, SUM(A6) AS UV7, SUM(A7)AS UV8, SUM(A8) AS UV9, " &
                                    "SUM(A9) AS UV10, SUM(A10) AS UV11, SUM(A11) AS UV12, SUM(A12) AS UV13, SUM(A13) AS UV14, " &
                                    "SUM(A14) AS UV15, SUM(B) AS FUV1," &
                                    "SUM(B1) AS FUV2, SUM(B2) AS FUV3, SUM(B3) AS FUV4, SUM(B4) AS FUV5, SUM(B5) AS FUV6, SUM(B6) AS FUV7, " &
                                    "SUM(B7) AS FUV8, SUM(B8) AS FUV9, SUM(B9)AS FUV10, SUM(B10) AS FUV11, SUM(B11) AS FUV12, " &
                                    "SUM(B12) AS FUV13, SUM(B13) AS FUV14, SUM(B14) AS FUV15, SUM(C) AS RUV1, " &
                                    "SUM(C1) AS RUV2, SUM(C2)" &
                                    "AS RUV3, SUM(C3) AS RUV4, SUM(C4) AS RUV5, SUM(C5) AS RUV6, SUM(C6) AS RUV7, SUM(C7) AS RUV8, SUM(C8) AS RUV9, " &
                                    "SUM(C9) AS RUV10, SUM(C10)" &
                                    "AS RUV11, SUM(C11) AS RUV12, SUM(C12) AS RUV13, SUM(C13) AS RUV14, SUM(C14) AS RUV15 " &
                                    "FROM (SELECT  invno, pno1, batchno, productPos,ENTTYPE, [1] AS A, [2] AS A1, [3] AS A2, [4] AS A3, [5] AS A4, " &
                                    "[6] AS A5, [7] AS A6, [8] AS A7, [9] AS A8, [10] AS A9, [11] AS A10,[12] AS A11, [13] AS A12, [14] AS A13, " &
                                    "[15] AS A14, 0 AS B, 0 AS B1, 0 AS B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, 0 AS B7, 0 AS B8, 0 AS B9, 0 AS B10," &
                                    "0 AS B11, 0 AS B12, 0 AS B13, 0 AS B14, 0 AS C, 0 AS C1, 0 AS C2, 0 AS C3, 0 AS C4, 0 AS C5, 0 AS C6, " &
                                    "0 AS C7, 0 AS C8, 0 AS C9, 0 AS C10, 0 AS C11, 0 AS C12, 0 AS C13, 0 AS C14 From InDetailVariety " &
                                    "WHERE IIF(InDetailVariety.QFR IS NULL,'Q',InDetailVariety.QFR) = ('Q') AND (invno ='" & Replace(invno, "'", "''") & "')Union All " &
                                    "SELECT invno, pno1, batchno, productPos,ENTTYPE, 0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, " &
                                    "0 AS A6, 0 AS A7, 0 AS A8, 0 AS A9, 0 AS A10, 0 AS A11, 0 AS A12,0 AS A13, 0 AS A14, [1] AS B, [2] AS B1, " &
                                    "[3] AS B2, [4] AS B3, [5] AS B4, [6] AS B5, [7] AS B6, [8] AS B7, [9] AS B8, [10] AS B9, [11] AS B10, " &
                                    "[12] AS B11, [13] AS B12, [14] AS B13, [15] AS B14, 0 AS C, 0 AS C1, 0 AS C2, 0 AS C3, 0 AS C4, 0 AS C5, " &
                                    "0 AS C6, 0 AS C7, 0 AS C8, 0 AS C9, 0 AS C10, 0 AS C11,0 AS C12, 0 AS C13, 0 AS C14 " &
                                    "FROM InDetailVariety InDetailVariety_2 WHERE (QFR = 'F') " &
                                    "AND (invno ='" & Replace(invno, "'", "''") & "') Union All " &
                                    "SELECT invno, pno1, batchno, productPos,ENTTYPE,0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, " &
                                    "0 AS A6, 0 AS A7, 0 AS A8, 0 AS A9, 0 AS A10, 0 AS A11, 0 AS A12,0 AS A13, 0 AS A14, 0 AS B, 0 AS B1, " &
                                    "0 AS B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, 0 AS B7, 0 AS B8, 0 AS B9, 0 AS B10, 0 AS B11, 0 AS B12, " &
                                    "0 AS B13,0 AS B14, [1] AS C, [2] AS C1, [3] AS C2, [4] AS C3, [5] AS C4, [6] AS C5, [7] AS C6, [8] AS C7, " &
                                    "[9] AS C8, [10] AS C9, [11] AS C10, [12] AS C11, [13] AS C12,[14] AS C13, [15] AS C14 " &
                                    "FROM   InDetailVariety InDetailVariety_1 WHERE (QFR = 'R') AND (invno ='" & Replace(invno, "'", "''") & "')) derivedtbl_1 " &
                                    "GROUP BY invno, pno1, batchno, productPos,ENTTYPE"
        End If
        Dim strSql As String
        ' PMSR projects use a two-slot form of the same pivot. QuantityStrip/QuantityTab come from
        ' Q rows, QTYFREESTRIP/QTYFREETAB from F rows and RPLQTYSTRIP/RPLQTYTAB from R rows, each
        ' taken from variety columns [1] and [2]. Unlike the PMSW query, a null QFR is not counted
        ' as Q here.
        If asProjectType = "PMSR" Then
            ' The LEFT JOIN matches the variety totals on productPos, batchno, pno1 and credit
            ' number, and the WHERE keeps the detail rows of this credit note. The IIF turns a
            ' missing variety match into 3302. Lines with no variety data therefore pass, while
            ' matched lines pass only when their entry type is 3302.
            If tblname = "TRANSFEROUT" Then
                strSql = "select toutreturndetail.*,AA.QuantityStrip as QuantityStrip,AA.QuantityTab as QuantityTab,AA.QTYFREESTRIP as QTYFREESTRIP,AA.QTYFREETAB as QTYFREETAB, " &
                " AA.RPLQTYSTRIP as RPLQTYSTRIP,AA.RPLQTYTAB as RPLQTYTAB from (toutreturndetail LEFT JOIN (SELECT invno, pno1, batchno, productPos,ENTTYPE, " &
                "SUM(A) AS QuantityStrip, SUM(A1) AS " &
                " QuantityTab, SUM(B) AS QTYFREESTRIP, " &
                "SUM(B1) AS QTYFREETAB, SUM(C) AS RPLQTYSTRIP, SUM(C1) AS RPLQTYTAB FROM (SELECT invno, pno1, batchno, productPos,ENTTYPE, [1] AS A, [2] AS A1, " &
                "0 AS " &
                "B, 0 AS B1, 0.00 AS C, 0 AS C1 " &
                " FROM  InDetailVariety " &
                " WHERE  (QFR = 'Q') AND (invno ='" & Replace(invno, "'", "''") & "') Union All " &
                " SELECT invno, pno1, batchno, productPos,ENTTYPE, 0 AS A, 0 AS A1, [1] AS B, [2] AS B1, 0.00 AS " &
                "C, 0.00 AS C1 FROM InDetailVariety InDetailVariety_2 WHERE (QFR = 'F') AND (invno ='" & Replace(invno, "'", "''") & "') " &
                "Union All " &
                " SELECT invno, pno1, batchno, productPos,ENTTYPE, 0 AS A, 0 AS A1, 0 AS B, 0 AS B1, [1] AS C, " &
                "[2] AS C1 FROM InDetailVariety InDetailVariety_1 WHERE  (QFR = 'R') AND (invno ='" & Replace(invno, "'", "''") & "')) " &
                " AS derivedtbl_1  GROUP BY invno, pno1, batchno, productPos,ENTTYPE)  AS AA ON (toutreturndetail.productPos=AA.productPos) AND " &
                "(toutreturndetail.batchno=AA.batchno) AND (toutreturndetail.pno1=AA.pno1) AND (toutreturndetail.creditno=AA.INVNO))  where toutreturndetail.creditno ='" & Replace(LTrim(invno), "'", "''") & "' AND IIF(AA.EntType IS NOT NULL,AA.EntType,3302)=(3302)"
            Else
                ' Sales return lines use the same join on salesreturndetail. Here 1102 is both the
                ' accepted entry type and the value substituted when a line has no variety data.
                strSql = "select salesreturndetail.*,AA.QuantityStrip as QuantityStrip,AA.QuantityTab as QuantityTab,AA.QTYFREESTRIP as QTYFREESTRIP,AA.QTYFREETAB as QTYFREETAB, " &
                " AA.RPLQTYSTRIP as RPLQTYSTRIP,AA.RPLQTYTAB as RPLQTYTAB from (salesreturndetail LEFT JOIN (SELECT invno, pno1, batchno, productPos,ENTTYPE, " &
                "SUM(A) AS QuantityStrip, SUM(A1) AS " &
                " QuantityTab, SUM(B) AS QTYFREESTRIP, " &
                "SUM(B1) AS QTYFREETAB, SUM(C) AS RPLQTYSTRIP, SUM(C1) AS RPLQTYTAB FROM (SELECT invno, pno1, batchno, productPos,ENTTYPE, [1] AS A, [2] AS A1, " &
                "0 AS " &
                "B, 0 AS B1, 0.00 AS C, 0 AS C1 " &
                " FROM  InDetailVariety " &
                " WHERE  (QFR = 'Q') AND (invno ='" & Replace(invno, "'", "''") & "') Union All " &
                " SELECT invno, pno1, batchno, productPos,ENTTYPE, 0 AS A, 0 AS A1, [1] AS B, [2] AS B1, 0.00 AS " &
                "C, 0.00 AS C1 FROM InDetailVariety InDetailVariety_2 WHERE (QFR = 'F') AND (invno ='" & Replace(invno, "'", "''") & "') " &
                "Union All " &
                " SELECT invno, pno1, batchno, productPos,ENTTYPE, 0 AS A, 0 AS A1, 0 AS B, 0 AS B1, [1] AS C, " &
                "[2] AS C1 FROM InDetailVariety InDetailVariety_1 WHERE  (QFR = 'R') AND (invno ='" & Replace(invno, "'", "''") & "')) " &
                " AS derivedtbl_1  GROUP BY invno, pno1, batchno, productPos,ENTTYPE)  AS AA ON (salesreturndetail.productPos=AA.productPos) AND " &
                "(salesreturndetail.batchno=AA.batchno) AND (salesreturndetail.pno1=AA.pno1) AND (salesreturndetail.creditno=AA.INVNO))  where salesreturndetail.creditno ='" & Replace(LTrim(invno), "'", "''") & "' AND IIF(AA.EntType IS NOT NULL,AA.EntType,1102)=(1102)"
            End If
            ' A static cursor is used so that RecordCount gives the row count checked below.
            Mycommand.Open(strSql, GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        Else
            ' Other project types join the UV/FUV/RUV totals from strQ onto the detail rows and
            ' filter by entry type in the same way as above.
            If tblname = "TRANSFEROUT" Then
                strSql = "select toutreturndetail.*,AA.UV1 As UV1, AA.UV2 As UV2, AA.UV3 As UV3,AA.UV4 As UV4,AA.UV5 As UV5,AA.UV6 As UV6,AA.UV7 As UV7,AA.UV8 As UV8,AA.UV9 As UV9,AA.UV10 As UV10, " &
                            " AA.UV11 As UV11,AA.UV12 As UV12,AA.UV13 As UV13,AA.UV14 As UV14,AA.UV15 As UV15,AA.FUV1 As FUV1,AA.FUV2 As FUV2,AA.FUV3 As FUV3,AA.FUV4 As FUV4,AA.FUV5 As FUV5, " &
                            " AA.FUV6 As FUV6,AA.FUV7 As FUV7,AA.FUV8 As FUV8,AA.FUV9 As FUV9,AA.FUV10 As FUV10,AA.FUV11 As FUV11,AA.FUV12 As FUV12,AA.FUV13 As FUV13,AA.FUV14 As FUV14,AA.FUV15 As FUV15, " &
                            " AA.RUV1 As RUV1,AA.RUV2 As RUV2,AA.RUV3 As RUV3,AA.RUV4 As RUV4,AA.RUV5 As RUV5,AA.RUV6 As RUV6,AA.RUV7 As RUV7,AA.RUV8 As RUV8,AA.RUV9 As RUV9,AA.RUV10 As RUV10, AA.RUV11 As RUV11,AA.RUV12 As RUV12,AA.RUV13 As RUV13,AA.RUV14 As RUV14,AA.RUV15 As RUV15 from (toutreturndetail LEFT JOIN (" &
                            strQ & ") AS AA ON (toutreturndetail.productPos=AA.productPos)  AND (toutreturndetail.batchno=AA.batchno) AND (toutreturndetail.pno1=AA.pno1) AND (toutreturndetail.creditno=AA.INVNO)) where toutreturndetail.creditno ='" & Replace(LTrim(invno), "'", "''") & "' AND IIF(AA.EntType IS NOT NULL,AA.EntType,3302)=(3302)"
            Else
                strSql = "select salesreturndetail.*,AA.UV1 As UV1, AA.UV2 As UV2, AA.UV3 As UV3,AA.UV4 As UV4,AA.UV5 As UV5,AA.UV6 As UV6,AA.UV7 As UV7,AA.UV8 As UV8,AA.UV9 As UV9,AA.UV10 As UV10, " &
                            " AA.UV11 As UV11,AA.UV12 As UV12,AA.UV13 As UV13,AA.UV14 As UV14,AA.UV15 As UV15,AA.FUV1 As FUV1,AA.FUV2 As FUV2,AA.FUV3 As FUV3,AA.FUV4 As FUV4,AA.FUV5 As FUV5, " &
                            " AA.FUV6 As FUV6,AA.FUV7 As FUV7,AA.FUV8 As FUV8,AA.FUV9 As FUV9,AA.FUV10 As FUV10,AA.FUV11 As FUV11,AA.FUV12 As FUV12,AA.FUV13 As FUV13,AA.FUV14 As FUV14,AA.FUV15 As FUV15, " &
                            " AA.RUV1 As RUV1,AA.RUV2 As RUV2,AA.RUV3 As RUV3,AA.RUV4 As RUV4,AA.RUV5 As RUV5,AA.RUV6 As RUV6,AA.RUV7 As RUV7,AA.RUV8 As RUV8,AA.RUV9 As RUV9,AA.RUV10 As RUV10, AA.RUV11 As RUV11,AA.RUV12 As RUV12,AA.RUV13 As RUV13,AA.RUV14 As RUV14,AA.RUV15 As RUV15 from (salesreturndetail  LEFT JOIN (" &
                            strQ & ") AS AA ON (salesreturndetail.productPos=AA.productPos)  AND (salesreturndetail.batchno=AA.batchno)" &
                            " AND (salesreturndetail.pno1=AA.pno1) AND (salesreturndetail.creditno=AA.INVNO)) where salesreturndetail.creditno ='" & Replace(LTrim(invno), "'", "''") & "' AND IIF(AA.EntType IS NOT NULL,AA.EntType,1102)=(1102)"
            End If
            Mycommand.Open(strSql, GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        End If
        HeaderColCount = 0


        ' ProdColumnHeaderCustom fills HeaderColPos/Head and returns how many columns it filled.
        ' Each row later prints only at those columns, in their order.
        If Mycommand.RecordCount > 0 Then
            HeaderColCount = ProdColumnHeaderCustom(HeaderColPos, HeaderColHead, RecordNamePrintdistpara)

        End If
        halfPageHeadStartLine = 0
        Dim Mytraderate As New ADODB.Recordset
        ' These single-element arrays are passed unfilled to the footer extras together with
        ' MyData.
        Dim QtyArr(0) As Single, QtyArr1(0) As Single, RateArr(0) As Single

        ' Everything below runs only when the detail query opened and returned rows. Otherwise
        ' only the starting line count from invoiceline is returned.
        If Mycommand.State = ADODB.ObjectStateEnum.adStateOpen AndAlso Mycommand.RecordCount > 0 Then

            Mycommand.MoveFirst()

            ' PrevInvno keeps the credit number of the first row, which is the number handed to
            ' the footer extras after all rows.
            PrevInvno = Mycommand.Fields("creditno").Value
            j2 = 0

            ' headersize reserves blank lines at the top. Each one is counted in both counters,
            ' and the page-fit check runs after each line.
            If DistPrintPara.Fields("headersize").Value <= 0 Then
            Else
                For x = 1 To DistPrintPara.Fields("headersize").Value
                    ' Each padding line is the DC2 control character, Chr(18), followed by spaces.
                    PrintLine(1, TAB(1), "" & Chr(18) & "  ")
                    halfPageHeadStartLine = halfPageHeadStartLine + 1
                    LINECNT = LINECNT + 1
                    ' Page-fit rule, repeated after every printed block: break once the lines so
                    ' far plus the footer reserve plus 2 reach pagelength. For example, pagelength
                    ' 66, footersize 10 and LINECNT 54 give 54+10+2 = 66, which triggers a break.
                    ' A pagelength of 0 or less turns page breaks off.
                    If (LINECNT + DistPrintPara.Fields("footersize").Value + 2 >= DistPrintPara.Fields("pagelength").Value) And DistPrintPara.Fields("pagelength").Value > 0 Then
                        ' Pads with blank lines until LINECNT is pagelength - 2, leaving room for
                        ' the two lines below. In the example that is 66-(54+2) = 10 lines, so
                        ' LINECNT reaches 64 and then 66 after the note and the blank.
                        For IntFeed = 1 To DistPrintPara.Fields("pagelength").Value - (LINECNT + 2)
                            PrintLine(1, TAB(1), "" & Chr(18) & " ")
                            LINECNT = LINECNT + 1
                        Next IntFeed
                        ' Prints the continuation note with the current and next page numbers,
                        ' such as "Pg: 1 Cont.. on Pg: 2", followed by a blank line.
                        PrintLine(1, TAB(DistPrintPara.Fields("pagebreakline").Value), "Pg: " & nextpage & " Cont.. on Pg: " & nextpage + 1)
                        LINECNT = LINECNT + 1
                        PrintLine(1, TAB(PageBreakCol), "  ")
                        LINECNT = LINECNT + 1
                        j = 0
                        ' PageBreake4444 prints the next page's heading and returns how many lines
                        ' it used. That count replaces LINECNT, and the page number moves on by
                        ' one.
                        j = PageBreake4444(invno, DistPrintPara.Fields("PageHeaderSize").Value, nextpage, Pcode1, invDate, 0, "")

                        LINECNT = 0
                        LINECNT = LINECNT + j
                        nextpage = nextpage + 1
                    End If
                Next x


            End If
            ' line1 is an optional fixed text line, printed after the padding when it is not
            ' blank.
            If Len(LTrim(RTrim(DistPrintPara.Fields("line1").Value))) > 0 Then
                PrintLine(1, TAB(1), DistPrintPara.Fields("line1").Value)
                halfPageHeadStartLine = halfPageHeadStartLine + 1
                LINECNT = LINECNT + 1
                If (LINECNT + DistPrintPara.Fields("footersize").Value + 2 >= DistPrintPara.Fields("pagelength").Value) And DistPrintPara.Fields("pagelength").Value > 0 Then
                    For IntFeed = 1 To DistPrintPara.Fields("pagelength").Value - (LINECNT + 2)
                        PrintLine(1, TAB(1), "" & Chr(18) & " ")
                        LINECNT = LINECNT + 1
                    Next IntFeed
                    PrintLine(1, TAB(PageBreakCol), "Pg: " & nextpage & " Cont.. on Pg: " & nextpage + 1)
                    LINECNT = LINECNT + 1
                    PrintLine(1, TAB(PageBreakCol), "  ")
                    LINECNT = LINECNT + 1
                    j = 0
                    j = PageBreake4444(invno, DistPrintPara.Fields("PageHeaderSize").Value, nextpage, Pcode1, invDate, 0, "")
                    LINECNT = 0
                    LINECNT = LINECNT + j
                    nextpage = nextpage + 1
                End If
            End If
            ' With productheader off, no column header is printed. pheadertype 1 uses the text
            ' half-page header for sales returns and pheadertype 2 the graphics one. Both receive
            ' the header columns and return the number of lines they printed; other pheadertype
            ' values call neither.
            If DistPrintPara.Fields("productheader").Value = False Then
            Else
                If DistPrintPara.Fields("pheadertype").Value = 1 Then
                    halfPageHeadStartPos = CreditPrintDosGeneral4444HalfPageHead_SReturn(Mycommand.Fields("creditno").Value, HeaderColPos, HeaderColHead, DistPrintPara)
                ElseIf DistPrintPara.Fields("pheadertype").Value = 2 Then
                    halfPageHeadStartPos = pmsModDos2.HalfPageHeadGraphics(Mycommand.Fields("creditno").Value, HeaderColPos, HeaderColHead)
                End If

                ' halfPageHeadStartLine counts the same lines as LINECNT but is not reset at a
                ' page break, so it keeps counting across pages.
                halfPageHeadStartLine = halfPageHeadStartLine + halfPageHeadStartPos
                LINECNT = LINECNT + halfPageHeadStartPos
                If (LINECNT + DistPrintPara.Fields("footersize").Value + 2 >= DistPrintPara.Fields("pagelength").Value) And DistPrintPara.Fields("pagelength").Value > 0 Then
                    For IntFeed = 1 To DistPrintPara.Fields("pagelength").Value - (LINECNT + 2)
                        PrintLine(1, TAB(1), "" & Chr(18) & " ")
                        LINECNT = LINECNT + 1
                    Next IntFeed
                    PrintLine(1, TAB(PageBreakCol), "Pg: " & nextpage & " Cont.. on Pg: " & nextpage + 1)
                    LINECNT = LINECNT + 1
                    PrintLine(1, TAB(PageBreakCol), "  ")
                    LINECNT = LINECNT + 1
                    j = 0
                    j = PageBreake4444(invno, DistPrintPara.Fields("PageHeaderSize").Value, nextpage, Pcode1, invDate, 0, "")
                    LINECNT = 0
                    LINECNT = LINECNT + j
                    nextpage = nextpage + 1
                End If
            End If
            ' Prints one row per return line, in the order the query returns them.
            Do While Not Mycommand.EOF
                ' CellCount counts the cells built for this row and is reset per row.
                ' shortHeaderColPos/Head are reused rather than cleared, so only entries 1..CellCount
                ' are valid.
                CellCount = 0
                ' Maps the line's status code to a label for the status column. A code other than
                ' F, B, E or P leaves sstatus as it was.
                If Mycommand.Fields("status").Value = "F" Then
                    sstatus = "Sale Return"
                ElseIf Mycommand.Fields("status").Value = "B" Then
                    sstatus = "Breakage"
                ElseIf Mycommand.Fields("status").Value = "E" Then
                    sstatus = "Expired"
                ElseIf Mycommand.Fields("status").Value = "P" Then
                    sstatus = "Price Diff."
                End If
                Pno_Renamed = Mycommand.Fields("pno1").Value
                ' The same Recordset objects are reused for each row, and ADO will not open a
                ' recordset that is already open. Each one is therefore closed first when its
                ' State is open (1).
                If MyProduct.State = 1 Then MyProduct.Close()
                ' The product row supplies the unit number, code, company, name, mfg text and pack
                ' sizes.
                MyProduct.Open("select * from product where pno1=" & Pno_Renamed, GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                UnitNo_Renamed = MyProduct.Fields("unit").Value
                ProductCode = MyProduct.Fields("pno").Value
                comp = MyProduct.Fields("company").Value
                If MyUnit.State = 1 Then MyUnit.Close()

                ' The unit row supplies subhead1, which is used as the unit label after pack sizes
                ' and quantities. The label is empty when no unit matches.
                MyUnit.Open("select * from unit where unitno=" & UnitNo_Renamed, GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                MyUnitName1 = ""
                If MyUnit.RecordCount > 0 Then
                    MyUnitName1 = MyUnit.Fields("subhead1").Value
                End If
                ' Row cells are appended in a fixed order, each as a column taken from its *col
                ' field plus the cell text. The append order does not affect the printout, because
                ' the cells are sorted by column before printing.
                If DistPrintPara.Fields("short").Value = True Then
                    CellCount = CellCount + 1
                    shortHeaderColPos(CellCount) = DistPrintPara.Fields("shortcol").Value
                    shortHeaderColHead(CellCount) = sstatus
                End If

                If DistPrintPara.Fields("sno").Value = True Then
                    CellCount = CellCount + 1
                    shortHeaderColPos(CellCount) = DistPrintPara.Fields("snocol").Value
                    ' The serial number is the count of rows printed so far plus one, so the third
                    ' row shows "3.".
                    shortHeaderColHead(CellCount) = LTrim(Str(myslino + 1)) & "."
                End If

                ' The name is cut to productprintsize - 1 characters and then sized to
                ' productprintsize by AlignLeft; with a size of 20, at most 19 characters of the
                ' name are kept. The global Mytable328 setting decides whether ProductPrintName
                ' replaces pname, and a blank print name falls back to pname.
                Mpos = DistPrintPara.Fields("productprintsize").Value
                If DistPrintPara.Fields("product").Value = True Then
                    If Mytable328.Fields("productprintname").Value = False Then
                        CellCount = CellCount + 1
                        shortHeaderColPos(CellCount) = DistPrintPara.Fields("productcol").Value
                        shortHeaderColHead(CellCount) = pmsModDos2.AlignLeft(Mid(RTrim(MyProduct.Fields("pname").Value), 1, Mpos - 1), Mpos)
                    ElseIf Len(RTrim(LTrim(MyProduct.Fields("ProductPrintName").Value))) > 0 Then
                        CellCount = CellCount + 1
                        shortHeaderColPos(CellCount) = DistPrintPara.Fields("productcol").Value
                        shortHeaderColHead(CellCount) = pmsModDos2.AlignLeft(Mid(RTrim(MyProduct.Fields("ProductPrintName").Value), 1, Mpos - 1), Mpos)
                    Else
                        CellCount = CellCount + 1
                        shortHeaderColPos(CellCount) = DistPrintPara.Fields("productcol").Value
                        shortHeaderColHead(CellCount) = pmsModDos2.AlignLeft(Mid(RTrim(MyProduct.Fields("pname").Value), 1, Mpos - 1), Mpos)
                    End If
                End If

                expdate = Mycommand.Fields("expdate").Value
                pack1 = MyProduct.Fields("pack1").Value
                pack2 = MyProduct.Fields("pack2").Value
                rate1 = Mycommand.Fields("rate1").Value
                Mrp = Mycommand.Fields("mrp").Value
                MfgText = " "
                ' MfgText stays a single space when the product has no mfg text, so the mfg cell
                ' prints blank.
                If Len(LTrim(RTrim(MyProduct.Fields("mfg").Value))) > 0 Then
                    ' The mfg text is trimmed, cut to mfgprintsize characters and then sized to
                    ' that width by AlignLeft.
                    MfgPrintLen = DistPrintPara.Fields("mfgprintsize").Value
                    MfgText = pmsModDos2.AlignLeft(Mid(LTrim(RTrim(MyProduct.Fields("mfg").Value)), 1, MfgPrintLen), MfgPrintLen)
                End If
                If DistPrintPara.Fields("mfg").Value = True Then
                    CellCount = CellCount + 1
                    shortHeaderColPos(CellCount) = DistPrintPara.Fields("mfgcol").Value
                    shortHeaderColHead(CellCount) = MfgText
                End If

                ' Pack text: when one pack size is zero, the other size is followed by up to 5
                ' letters of the unit label. When both are set, "AxB" is followed by up to 3
                ' letters. For example, pack1 10, pack2 15 and the unit label TABLETS give
                ' "10x15TAB".
                If DistPrintPara.Fields("pack").Value = True Then
                    If pack2 = 0 Then
                        SPack = LTrim(RTrim(Str(pack1))) & Mid(MyUnitName1, 1, 5)
                    ElseIf pack1 = 0 Then
                        SPack = LTrim(RTrim(Str(pack2))) & Mid(MyUnitName1, 1, 5)
                    Else
                        SPack = LTrim(RTrim(Str(pack1))) & "x" & LTrim(RTrim(Str(pack2))) & Mid(MyUnitName1, 1, 3)
                    End If
                End If
                If DistPrintPara.Fields("pack").Value = True Then
                    CellCount = CellCount + 1
                    shortHeaderColPos(CellCount) = DistPrintPara.Fields("packcol").Value
                    ' The pack text is cut to packprintsize and then sized to the same width by
                    ' AlignLeft.
                    MyPackNo = DistPrintPara.Fields("packprintsize").Value
                    shortHeaderColHead(CellCount) = pmsModDos2.AlignLeft(Mid(SPack, 1, DistPrintPara.Fields("packprintsize").Value), MyPackNo)
                End If
                ' MRP is right-aligned in the 7-wide buffer with two decimals, so 45.5 gives "
                ' 45.50". RSet keeps only the leftmost 7 characters, so 12345.67 prints as
                ' "12345.6".
                If DistPrintPara.Fields("mrp").Value = True Then
                    quantity.Value = RSet(Format(Mrp, "######0.00"), Len(quantity.Value))
                    CellCount = CellCount + 1
                    shortHeaderColPos(CellCount) = DistPrintPara.Fields("mrpcol").Value
                    shortHeaderColHead(CellCount) = quantity.Value
                End If
                batch = " "
                Q = DistPrintPara.Fields("batchprintsize").Value
                ' With the global Multidiscount setting off, batchtoprint is shown when it is not
                ' blank and batchno otherwise. With the setting on, batchno is shown.
                If Mytable328.Fields("Multidiscount").Value = False Then
                    If Len(Trim(Mycommand.Fields("batchtoprint").Value)) = 0 Then
                        batch = Mycommand.Fields("batchno").Value
                    Else
                        batch = Mycommand.Fields("batchtoprint").Value
                    End If
                ElseIf Mytable328.Fields("Multidiscount").Value = True Then

                    batch = Mycommand.Fields("batchno").Value
                End If


                If DistPrintPara.Fields("batch").Value = True Then
                    CellCount = CellCount + 1
                    shortHeaderColPos(CellCount) = DistPrintPara.Fields("batchcol").Value
                    ' The batch text is cut to batchprintsize and then sized to that width by
                    ' AlignLeft.
                    BatchCutLen = DistPrintPara.Fields("batchprintsize").Value
                    shortHeaderColHead(CellCount) = pmsModDos2.AlignLeft(Mid(batch, 1, BatchCutLen), BatchCutLen)
                End If

                ' Loads rate with the MRP. Mode 2 below clears this buffer before reusing it for
                ' quantities.
                rate.Value = RSet(Format(Mrp, "######0.00"), Len(rate.Value))
                QtyStr = LTrim(RTrim(Str(Mycommand.Fields("quantity").Value)))
                ' Qty sums raw quantities over all rows. Sqty and Sqtyfree, the totals printed
                ' after the rows, are added to only in modes 1, 2 and 3.
                Qty = Qty + Mycommand.Fields("quantity").Value

                ' qtyfreelot picks how quantities print. Modes 1 and 3 put quantity and free goods
                ' in one 10-wide cell at qtycol, so 12 with 1 free gives "12+1", and a zero free
                ' quantity prints the quantity alone. The cell gets a column only when qty is on,
                ' and the free amount is added to Sqtyfree only when free is on.
                If DistPrintPara.Fields("qtyfreelot").Value = 1 Or DistPrintPara.Fields("qtyfreelot").Value = 3 Then

                    quantityfree.Value = RSet(LTrim(RTrim(Str(Mycommand.Fields("quantity").Value))), Len(quantityfree.Value))
                    If DistPrintPara.Fields("qty").Value = True Then
                        CellCount = CellCount + 1
                        shortHeaderColPos(CellCount) = DistPrintPara.Fields("qtycol").Value
                    End If

                    Sqty = Sqty + Mycommand.Fields("quantity").Value
                    If Mycommand.Fields("quantityfree").Value <> 0 Then
                        quantityfree.Value = RSet(LTrim(quantityfree.Value) & "+" & LTrim(RTrim(Str(Mycommand.Fields("quantityfree").Value))), Len(quantityfree.Value))
                        If DistPrintPara.Fields("free").Value = True Then
                            Sqtyfree = Sqtyfree + Mycommand.Fields("quantityfree").Value
                        End If
                    End If
                    ' Mode 3 appends the bracketed scheme to the combined text, so "12+1" with
                    ' scheme S1 becomes "12+1[S1]".
                    If DistPrintPara.Fields("qtyfreelot").Value = 3 Then
                        If Mycommand.Fields("scheme").Value <> "" Then SchemeText = "[" & LTrim(RTrim(Mycommand.Fields("scheme").Value)) & "]" Else SchemeText = " "
                        quantityfree.Value = RSet(LTrim(quantityfree.Value) & LTrim(RTrim(SchemeText)), Len(quantityfree.Value))
                    End If
                    ' qtyalign L left-aligns the text within the buffer width, C centres it, and
                    ' any other value right-aligns it.
                    If UCase(LTrim(RTrim(DistPrintPara.Fields("qtyalign").Value))) = "L" Then
                        quantityfree.Value = LSet(LTrim(RTrim(quantityfree.Value)), Len(quantityfree.Value))
                    ElseIf UCase(LTrim(RTrim(DistPrintPara.Fields("qtyalign").Value))) = "C" Then
                        quantityfree.Value = AlignCentre(LTrim(RTrim(quantityfree.Value)), Len(quantityfree.Value))
                    Else
                        quantityfree.Value = RSet(LTrim(RTrim(quantityfree.Value)), Len(quantityfree.Value))
                    End If
                    ' With qtywithpack on, the trimmed text is followed by a space and the unit
                    ' label, such as "12+1 TABLETS", and is no longer padded to 10 columns.
                    Retstr = " " + MyUnitName1

                    If DistPrintPara.Fields("qty").Value = False Then
                    ElseIf DistPrintPara.Fields("qtywithpack").Value = False Then
                        shortHeaderColHead(CellCount) = quantityfree.Value
                    Else
                        shortHeaderColHead(CellCount) = LTrim(RTrim(quantityfree.Value)) + Retstr
                    End If

                ElseIf DistPrintPara.Fields("qtyfreelot").Value = 2 Then
                    ' Mode 2 prints quantity at qtycol and free goods at freecol as separate
                    ' cells, each in the 5-wide rate buffer and aligned by qtyalign. A value wider
                    ' than 5 keeps only its first 5 characters, so 123456 prints as 12345. Sqty
                    ' grows even when the qty column is off.
                    rate.Value = ""
                    rate.Value = RSet(LTrim(RTrim(Str(Mycommand.Fields("quantity").Value))), Len(rate.Value))
                    If DistPrintPara.Fields("qty").Value = True Then
                        CellCount = CellCount + 1
                        shortHeaderColPos(CellCount) = DistPrintPara.Fields("qtycol").Value
                        If UCase(LTrim(RTrim(DistPrintPara.Fields("qtyalign").Value))) = "L" Then
                            rate.Value = LSet(LTrim(RTrim(rate.Value)), Len(rate.Value))
                        ElseIf UCase(LTrim(RTrim(DistPrintPara.Fields("qtyalign").Value))) = "C" Then
                            rate.Value = AlignCentre(LTrim(RTrim(rate.Value)), Len(rate.Value))
                        Else
                            rate.Value = RSet(LTrim(RTrim(rate.Value)), Len(rate.Value))
                        End If
                        shortHeaderColHead(CellCount) = rate.Value

                    End If
                    Sqty = Sqty + Mycommand.Fields("quantity").Value
                    If DistPrintPara.Fields("free").Value = True Then
                        CellCount = CellCount + 1
                        shortHeaderColPos(CellCount) = DistPrintPara.Fields("freecol").Value
                        rate.Value = ""
                        rate.Value = RSet(LTrim(RTrim(Str(Mycommand.Fields("quantityfree").Value))), Len(rate.Value))
                        Sqtyfree = Sqtyfree + Mycommand.Fields("quantityfree").Value
                        If UCase(LTrim(RTrim(DistPrintPara.Fields("qtyalign").Value))) = "L" Then
                            rate.Value = LSet(LTrim(RTrim(rate.Value)), Len(rate.Value))
                        ElseIf UCase(LTrim(RTrim(DistPrintPara.Fields("qtyalign").Value))) = "C" Then
                            rate.Value = AlignCentre(LTrim(RTrim(rate.Value)), Len(rate.Value))
                        Else
                            rate.Value = RSet(LTrim(RTrim(rate.Value)), Len(rate.Value))
                        End If
                        shortHeaderColHead(CellCount) = rate.Value
                    End If

                ElseIf DistPrintPara.Fields("qtyfreelot").Value = 6 Or DistPrintPara.Fields("qtyfreelot").Value = 7 Or DistPrintPara.Fields("qtyfreelot").Value = 8 Then

                    If Mypack1.State = 1 Then Mypack1.Close()
                    ' Collects the unit names linked to the product's unit, joins them with commas
                    ' and splits them again. The first name becomes UnitName1 and the second, if
                    ' present, UnitName2. With no rows, Split of an empty string yields one empty
                    ' element, so both names are empty.
                    Mypack1.Open("SELECT unitname.unitname FROM ((product LEFT JOIN Unit ON product.unit=unit.unitno) " _
                    & "LEFT JOIN unitdetail ON unit.unitno=unitdetail.unitno)" _
                    & "LEFT JOIN UnitName ON unitdetail.unitNameNo=UnitName.Sno WHERE pno1=" & Mycommand.Fields("pno1").Value, GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                    cnt = 0
                    cnt = Mypack1.RecordCount
                    Strpc = ""
                    If cnt > 0 Then
                        Do Until Mypack1.EOF
                            MyUnitNameSet = Mypack1.Fields("unitname").Value
                            If Strpc = "" Then
                                Strpc = MyUnitNameSet
                            Else
                                Strpc = Strpc & "," & MyUnitNameSet

                            End If
                            Mypack1.MoveNext()
                        Loop
                    End If
                    ss123 = Split(Strpc, ",")
                    UnitName1 = ss123(0)
                    UnitName2 = ""
                    If UBound(ss123) >= 1 Then UnitName2 = ss123(1)

                    ' With qtysize 13, the cell is built in the 13-wide qtycolamt and
                    ' right-aligned without a qtyalign step. Any other size uses the 7-wide
                    ' quantity buffer, which is then aligned by qtyalign.
                    If DistPrintPara.Fields("qtysize").Value = 13 Then
                        qtycolamt.Value = RSet(LTrim(RTrim(Str(Mycommand.Fields("UV1").Value))), Len(qtycolamt.Value))
                    Else
                        quantity.Value = RSet(LTrim(RTrim(Str(Mycommand.Fields("UV1").Value))), Len(quantity.Value))
                    End If

                    If DistPrintPara.Fields("qty").Value = True Then
                        CellCount = CellCount + 1
                        shortHeaderColPos(CellCount) = DistPrintPara.Fields("qtycol").Value
                    End If
                    ' A nonzero second slot is appended after the first: "-" in mode 6, "/" in
                    ' mode 7, and in mode 8 the unit names around a comma. With UV1 2, UV2 5 and
                    ' unit names BOX and PC, the cell reads "2-5", "2/5" or "2BOX,5PC". A zero
                    ' second slot prints just "2".
                    If Mycommand.Fields("UV2").Value <> 0 Then
                        If DistPrintPara.Fields("qtyfreelot").Value = 7 Then
                            quantity.Value = RSet(LTrim(quantity.Value) & "/" & LTrim(Str(Mycommand.Fields("UV2").Value)) & "", Len(quantity.Value))
                        ElseIf DistPrintPara.Fields("qtyfreelot").Value = 8 Then
                            quantity.Value = RSet(LTrim(quantity.Value) & UnitName1 & "," & LTrim(Str(Mycommand.Fields("UV2").Value)) & UnitName2 & "", Len(quantity.Value))
                        Else
                            quantity.Value = RSet(LTrim(quantity.Value) & "-" & LTrim(Str(Mycommand.Fields("UV2").Value)) & "", Len(quantity.Value))
                        End If
                    End If

                    If DistPrintPara.Fields("qtysize").Value = 13 Then
                        If Mycommand.Fields("UV2").Value <> 0 Then qtycolamt.Value = RSet(LTrim(qtycolamt.Value) & IIf(DistPrintPara.Fields("qtyfreelot").Value = 7, "/", IIf(DistPrintPara.Fields("qtyfreelot").Value = 8, UnitName1 & ",", "-")) & LTrim(Str(Mycommand.Fields("UV2").Value)) & IIf(DistPrintPara.Fields("qtyfreelot").Value = 8, UnitName2, ""), Len(qtycolamt.Value))
                        shortHeaderColHead(CellCount) = qtycolamt.Value
                    Else
                        If UCase(LTrim(RTrim(DistPrintPara.Fields("qtyalign").Value))) = "L" Then
                            quantity.Value = LSet(LTrim(RTrim(quantity.Value)), Len(quantity.Value))
                        ElseIf UCase(LTrim(RTrim(DistPrintPara.Fields("qtyalign").Value))) = "C" Then
                            quantity.Value = AlignCentre(LTrim(RTrim(quantity.Value)), Len(quantity.Value))
                        Else
                            quantity.Value = RSet(LTrim(RTrim(quantity.Value)), Len(quantity.Value))
                        End If
                        shortHeaderColHead(CellCount) = quantity.Value
                    End If

                    ' When free is on, the free column repeats the same build from FUV1 and FUV2
                    ' at freecol.
                    If DistPrintPara.Fields("free").Value = True Then
                        quantity.Value = ""
                        If DistPrintPara.Fields("qtysize").Value = 13 Then
                            qtycolamt.Value = RSet(LTrim(RTrim(Str(Mycommand.Fields("FUV1").Value))), Len(qtycolamt.Value))
                        Else
                            quantity.Value = RSet(LTrim(RTrim(Str(Mycommand.Fields("FUV1").Value))), Len(quantity.Value))
                        End If

                        CellCount = CellCount + 1
                        shortHeaderColPos(CellCount) = DistPrintPara.Fields("freecol").Value
                        rate.Value = ""
                        If Mycommand.Fields("FUV2").Value <> 0 Then
                            If DistPrintPara.Fields("qtyfreelot").Value = 7 Then
                                quantity.Value = RSet(LTrim(quantity.Value) & "/" & LTrim(Str(Mycommand.Fields("FUV2").Value)) & "", Len(quantity.Value))
                            ElseIf DistPrintPara.Fields("qtyfreelot").Value = 8 Then
                                quantity.Value = RSet(LTrim(quantity.Value) & UnitName1 & "," & LTrim(Str(Mycommand.Fields("FUV2").Value)) & UnitName2 & "", Len(quantity.Value))
                            Else
                                quantity.Value = RSet(LTrim(quantity.Value) & "-" & LTrim(Str(Mycommand.Fields("FUV2").Value)) & "", Len(quantity.Value))
                            End If
                        End If
                        If DistPrintPara.Fields("qtysize").Value = 13 Then
                            If Mycommand.Fields("FUV2").Value <> 0 Then qtycolamt.Value = RSet(LTrim(qtycolamt.Value) & IIf(DistPrintPara.Fields("qtyfreelot").Value = 7, "/", IIf(DistPrintPara.Fields("qtyfreelot").Value = 8, UnitName1 & ",", "-")) & LTrim(Str(Mycommand.Fields("FUV2").Value)) & IIf(DistPrintPara.Fields("qtyfreelot").Value = 8, UnitName2, ""), Len(qtycolamt.Value))
                            shortHeaderColHead(CellCount) = qtycolamt.Value
                        Else
                            If UCase(LTrim(RTrim(DistPrintPara.Fields("qtyalign").Value))) = "L" Then
                                quantity.Value = LSet(LTrim(RTrim(quantity.Value)), Len(quantity.Value))
                            ElseIf UCase(LTrim(RTrim(DistPrintPara.Fields("qtyalign").Value))) = "C" Then
                                quantity.Value = AlignCentre(LTrim(RTrim(quantity.Value)), Len(quantity.Value))
                            Else
                                quantity.Value = RSet(LTrim(RTrim(quantity.Value)), Len(quantity.Value))
                            End If
                            shortHeaderColHead(CellCount) = quantity.Value
                        End If
                    End If

                    ' DistPara's RplQty flag adds one more cell, built the same way from RUV1 and
                    ' RUV2 and placed at DistPara's RplQtyCol.
                    If DistPara.Fields("RplQty").Value = True Then
                        quantity.Value = ""
                        If DistPrintPara.Fields("qtysize").Value = 13 Then
                            qtycolamt.Value = RSet(LTrim(RTrim(Str(Mycommand.Fields("RUV1").Value))), Len(qtycolamt.Value))
                        Else
                            quantity.Value = RSet(LTrim(RTrim(Str(Mycommand.Fields("RUV1").Value))), Len(quantity.Value))
                        End If
                        CellCount = CellCount + 1
                        shortHeaderColPos(CellCount) = DistPara.Fields("RplQtyCol").Value
                        rate.Value = ""
                        If Mycommand.Fields("RUV2").Value <> 0 Then
                            If DistPrintPara.Fields("qtyfreelot").Value = 7 Then
                                quantity.Value = RSet(LTrim(quantity.Value) & "/" & LTrim(Str(Mycommand.Fields("RUV2").Value)) & "", Len(quantity.Value))
                            ElseIf DistPrintPara.Fields("qtyfreelot").Value = 8 Then
                                quantity.Value = RSet(LTrim(quantity.Value) & UnitName1 & "," & LTrim(Str(Mycommand.Fields("RUV2").Value)) & UnitName2 & "", Len(quantity.Value))
                            Else
                                quantity.Value = RSet(LTrim(quantity.Value) & "-" & LTrim(Str(Mycommand.Fields("RUV2").Value)) & "", Len(quantity.Value))
                            End If
                        End If
                        If DistPrintPara.Fields("qtysize").Value = 13 Then
                            If Mycommand.Fields("RUV2").Value <> 0 Then qtycolamt.Value = RSet(LTrim(qtycolamt.Value) & IIf(DistPrintPara.Fields("qtyfreelot").Value = 7, "/", IIf(DistPrintPara.Fields("qtyfreelot").Value = 8, UnitName1 & ",", "-")) & LTrim(Str(Mycommand.Fields("RUV2").Value)) & IIf(DistPrintPara.Fields("qtyfreelot").Value = 8, UnitName2, ""), Len(qtycolamt.Value))
                            shortHeaderColHead(CellCount) = qtycolamt.Value
                        Else
                            If UCase(LTrim(RTrim(DistPrintPara.Fields("qtyalign").Value))) = "L" Then
                                quantity.Value = LSet(LTrim(RTrim(quantity.Value)), Len(quantity.Value))
                            ElseIf UCase(LTrim(RTrim(DistPrintPara.Fields("qtyalign").Value))) = "C" Then
                                quantity.Value = AlignCentre(LTrim(RTrim(quantity.Value)), Len(quantity.Value))
                            Else
                                quantity.Value = RSet(LTrim(RTrim(quantity.Value)), Len(quantity.Value))
                            End If
                            shortHeaderColHead(CellCount) = quantity.Value
                        End If
                    End If


                End If
                '''custom
                disc.Value = ""
                ' The discount cell is added at discountratecol with no on/off flag. A nonzero
                ' percentage is right-aligned with two decimals in 6 columns, so 12.5 gives "
                ' 12.50" and -5 gives " -5.00"; zero leaves the cell blank.
                If Mycommand.Fields("discountper").Value > 0 Then
                    disc.Value = RSet(Format(Mycommand.Fields("discountper").Value, "#0.00"), Len(disc.Value))

                ElseIf Mycommand.Fields("discountper").Value < 0 Then
                    disc.Value = RSet(Format(Mycommand.Fields("discountper").Value, "#0.00"), Len(disc.Value))

                End If
                CellCount = CellCount + 1
                shortHeaderColPos(CellCount) = DistPrintPara.Fields("discountratecol").Value
                shortHeaderColHead(CellCount) = disc.Value
                taxname = LTrim(RTrim(Mycommand.Fields("taxtype").Value))


                If Mytaxplan.State = 1 Then Mytaxplan.Close()


                ' The tax label prefers the tax plan's printname and falls back to the row's
                ' taxtype, as it does when no tax plan matches.
                Mytaxplan.Open("select printname from taxplan where taxname='" & Replace(taxname, "'", "''") & "'", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                TaxPrint = taxname
                If Mytaxplan.RecordCount > 0 Then
                    If Len(LTrim(RTrim(Mytaxplan.Fields("printname").Value))) > 0 Then
                        TaxPrint = LTrim(RTrim(Mytaxplan.Fields("printname").Value))
                    Else
                        TaxPrint = LTrim(RTrim(Mycommand.Fields("taxtype").Value))
                    End If
                End If
                If DistPrintPara.Fields("taxrate").Value = True Then
                    CellCount = CellCount + 1
                    shortHeaderColPos(CellCount) = DistPrintPara.Fields("taxratecol").Value
                    ' ItemAlignSize fits the tax label into taxprintsize columns using taxalign.
                    shortHeaderColHead(CellCount) = pmsModDos2.ItemAlignSize(TaxPrint, DistPrintPara.Fields("taxprintsize").Value, DistPrintPara.Fields("taxalign").Value)

                End If


                ' The bracketed scheme text, or a single space when the line has no scheme, fills
                ' the leakage column.
                If Mycommand.Fields("scheme").Value <> "" Then
                    SchemeText = "[" & LTrim(RTrim(Mycommand.Fields("scheme").Value)) & "]"
                Else
                    SchemeText = " "
                End If

                If DistPrintPara.Fields("leakage").Value = True Then
                    CellCount = CellCount + 1
                    shortHeaderColPos(CellCount) = DistPrintPara.Fields("leakagecol").Value
                    shortHeaderColHead(CellCount) = SchemeText

                End If

                If DistPrintPara.Fields("expdate").Value = True Then
                    ' The expiry date is formatted with the stored expdateformat pattern.
                    MyDate12 = Format(expdate, RTrim(DistPrintPara.Fields("expdateformat").Value))
                    CellCount = CellCount + 1
                    shortHeaderColPos(CellCount) = DistPrintPara.Fields("expdatecol").Value
                    shortHeaderColHead(CellCount) = MyDate12

                End If

                ' The amount is right-aligned in 9 columns, so 1234.5 gives "  1234.50".
                ' Snetamount and Sales keep running totals of amount and netamount.
                samount.Value = RSet(Format(Mycommand.Fields("amount").Value, "########0.00"), Len(samount.Value))
                If DistPrintPara.Fields("amountrate").Value = True Then
                    CellCount = CellCount + 1
                    shortHeaderColPos(CellCount) = DistPrintPara.Fields("amountratecol").Value
                    shortHeaderColHead(CellCount) = samount.Value

                End If
                Snetamount = Snetamount + Mycommand.Fields("amount").Value

                quantity.Value = ""
                ' The net rate reuses the 7-wide buffer. A rate of 1234.5 fills it exactly as
                ' "1234.50", and larger rates lose their last characters.
                quantity.Value = RSet(Format(Mycommand.Fields("netrate").Value, "########0.00"), Len(quantity.Value))
                If DistPrintPara.Fields("netsalerate").Value = True Then
                    CellCount = CellCount + 1
                    shortHeaderColPos(CellCount) = DistPrintPara.Fields("netsaleratecol").Value
                    shortHeaderColHead(CellCount) = quantity.Value
                End If
                samount.Value = RSet(Format(Mycommand.Fields("netamount").Value, "########0.00"), Len(samount.Value))
                If DistPrintPara.Fields("netsaleamount").Value = True Then
                    CellCount = CellCount + 1
                    shortHeaderColPos(CellCount) = DistPrintPara.Fields("netsaleamountcol").Value
                    shortHeaderColHead(CellCount) = samount.Value
                End If
                Sales = Sales + Mycommand.Fields("netamount").Value
                If DistPrintPara.Fields("traderate").Value = True Then
                    CellCount = CellCount + 1
                    shortHeaderColPos(CellCount) = DistPrintPara.Fields("traderatecol").Value
                    If Mytraderate.State = 1 Then Mytraderate.Close()
                    ' The trade rate comes from the stock row with the same product and batch,
                    ' with the batch quoted like the other literals. With no matching stock row it
                    ' prints as 0.
                    Mytraderate.Open("select traderate from stock where pno1=" & Mycommand.Fields("pno1").Value & " and batchno='" & Replace(Mycommand.Fields("batchno").Value & "", "'", "''") & "'", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                    TradeRateVal = 0
                    If Mytraderate.RecordCount > 0 Then
                        TradeRateVal = pmsModDos2.DecimalUpto24Num(Mytraderate.Fields("traderate").Value)
                    End If

                    ' k fixes the output width: up to 5 uses rate (5 wide), 6 disc (6), 7 quantity
                    ' (7), 8 CalcQty, 9 samount (9), and larger values the 11-wide buffer aligned
                    ' by TradeRateJustify. With k = 7 the 7-wide quantity branch always runs and
                    ' TradeRateJustify has no effect.
                    l = 1
                    k = 7
                    TradeRateJustify = "R"
                    If k <= 5 Then
                        rate.Value = RSet(TradeRateVal, Len(rate.Value))
                        shortHeaderColHead(CellCount) = rate.Value
                    ElseIf k <= 6 Then
                        disc.Value = RSet(TradeRateVal, Len(disc.Value))
                        shortHeaderColHead(CellCount) = disc.Value
                    ElseIf k <= 7 Then
                        quantity.Value = RSet(TradeRateVal, Len(quantity.Value))
                        shortHeaderColHead(CellCount) = quantity.Value
                    ElseIf k <= 8 Then
                        CalcQty = RSet(TradeRateVal, Len(CalcQty))
                        shortHeaderColHead(CellCount) = CalcQty
                    ElseIf k <= 9 Then
                        samount.Value = RSet(TradeRateVal, Len(samount.Value))
                        shortHeaderColHead(CellCount) = samount.Value
                    Else
                        AlignedText11.Value = TradeRateVal
                        If UCase(TradeRateJustify) = "L" Then
                            AlignedText11.Value = LSet(LTrim(RTrim(AlignedText11.Value)), Len(AlignedText11.Value))
                        ElseIf UCase(TradeRateJustify) = "R" Then
                            AlignedText11.Value = RSet(LTrim(RTrim(AlignedText11.Value)), Len(AlignedText11.Value))
                        ElseIf UCase(TradeRateJustify) = "C" Then
                            AlignedText11.Value = AlignCentre(AlignedText11.Value, Len(AlignedText11.Value))
                        End If
                        shortHeaderColHead(CellCount) = AlignedText11.Value
                    End If

                End If
                If DistPrintPara.Fields("salerate").Value = True Then
                    CellCount = CellCount + 1
                    shortHeaderColPos(CellCount) = DistPrintPara.Fields("saleratecol").Value
                    l2 = 1
                    ' Same width rule as the trade rate: k2 = 7 selects the 7-wide quantity
                    ' buffer, so SaleRateJustify applies only when k2 is above 9.
                    k2 = 7
                    SaleRateJustify = "L"
                    ' The sale rate is this line's rate1 passed through DecimalUpto24Num.
                    SaleRateVal = pmsModDos2.DecimalUpto24Num(LTrim(RTrim(Str(Mycommand.Fields("rate1").Value))))
                    If k2 <= 5 Then
                        rate.Value = RSet(SaleRateVal, Len(rate.Value))
                        shortHeaderColHead(CellCount) = rate.Value
                    ElseIf k2 <= 6 Then
                        disc.Value = RSet(SaleRateVal, Len(disc.Value))
                        shortHeaderColHead(CellCount) = disc.Value
                    ElseIf k2 <= 7 Then
                        quantity.Value = RSet(SaleRateVal, Len(quantity.Value))
                        shortHeaderColHead(CellCount) = quantity.Value
                    ElseIf k2 <= 8 Then
                        CalcQty = RSet(SaleRateVal, Len(CalcQty))
                        shortHeaderColHead(CellCount) = CalcQty

                    ElseIf k2 <= 9 Then
                        samount.Value = RSet(SaleRateVal, Len(samount.Value))
                        shortHeaderColHead(CellCount) = samount.Value
                    Else
                        AlignedText11.Value = SaleRateVal
                        If UCase(SaleRateJustify) = "L" Then
                            AlignedText11.Value = LSet(LTrim(RTrim(AlignedText11.Value)), Len(AlignedText11.Value))
                        ElseIf UCase(SaleRateJustify) = "R" Then
                            AlignedText11.Value = RSet(LTrim(RTrim(AlignedText11.Value)), Len(AlignedText11.Value))
                        ElseIf UCase(SaleRateJustify) = "C" Then
                            AlignedText11.Value = AlignCentre(AlignedText11.Value, Len(AlignedText11.Value))
                        End If
                        shortHeaderColHead(CellCount) = AlignedText11.Value
                    End If

                End If


                ' Sorts the row's cells by column, leftmost first, swapping each cell's text along
                ' with its position. For columns 40, 5 and 20, the passes give 5, 40, 20 and then
                ' 5, 20, 40.
                For j1 = 1 To CellCount
                    For k1 = 1 To j1 - 1
                        If shortHeaderColPos(j1) < shortHeaderColPos(k1) Then
                            tmp2 = shortHeaderColPos(j1)
                            shortHeaderColPos(j1) = shortHeaderColPos(k1)
                            shortHeaderColPos(k1) = tmp2
                            tmp = shortHeaderColHead(j1)
                            shortHeaderColHead(j1) = shortHeaderColHead(k1)
                            shortHeaderColHead(k1) = tmp
                        End If
                    Next
                Next

                ' Walks the header columns in order and prints the first cell found at the same
                ' column, so a cell whose column matches no header column is dropped. Print leaves
                ' the line open. When the next output TABs to a column left of the current
                ' position, it moves to a new line, and that ends the row.
                pmsModDos2.PrintStyle()
                For j1 = 1 To HeaderColCount
                    For i = 1 To CellCount
                        If HeaderColPos(j1) = shortHeaderColPos(i) Then
                            If DistPrintPara.Fields("hline").Value = False Then
                                Print(1, TAB(HeaderColPos(j1)), shortHeaderColHead(i))
                            Else
                                Print(1, TAB(HeaderColPos(j1)), "|" & shortHeaderColHead(i))
                            End If
                            ' LastCol is one past the printed text. A 7-character cell printed
                            ' with its bar at column 10 ends at 17, so the closing bar goes to 18.
                            LastCol = HeaderColPos(j1) + Len(shortHeaderColHead(i)) + 1
                            Exit For
                        End If
                    Next
                Next

                If DistPrintPara.Fields("hline").Value = False Then
                Else
                    Print(1, TAB(LastCol), "|")
                End If
                ' page2 prints a second copy of the same cells on the same line, shifted right by
                ' page2pos columns, with its own closing bar.
                If DistPrintPara.Fields("page2").Value = True Then
                    x1 = DistPrintPara.Fields("page2pos").Value
                    For j1 = 1 To HeaderColCount
                        For i = 1 To CellCount
                            If HeaderColPos(j1) = shortHeaderColPos(i) Then
                                If DistPrintPara.Fields("hline").Value = False Then
                                    Print(1, TAB(CShort(x1 + HeaderColPos(j1))), shortHeaderColHead(i))
                                Else
                                    Print(1, TAB(CShort(x1 + HeaderColPos(j1))), "|" & shortHeaderColHead(i))
                                End If
                                LastCol = x1 + HeaderColPos(j1) + Len(shortHeaderColHead(i)) + 1
                                Exit For
                            End If
                        Next
                    Next
                    If DistPrintPara.Fields("hline").Value = False Then
                    Else
                        Print(1, TAB(LastCol), "|")
                    End If
                End If
                ' After the row, the serial count grows, the cursor moves on and the row is
                ' counted. The page-fit check then decides whether the next row starts a new page.
                myslino = myslino + 1

                Mycommand.MoveNext()
                halfPageHeadStartLine = halfPageHeadStartLine + 1
                LINECNT = LINECNT + 1

                If (LINECNT + DistPrintPara.Fields("footersize").Value + 2 >= DistPrintPara.Fields("pagelength").Value) And DistPrintPara.Fields("pagelength").Value > 0 Then
                    For IntFeed = 1 To DistPrintPara.Fields("pagelength").Value - (LINECNT + 2)
                        PrintLine(1, TAB(1), "" & Chr(18) & " ")
                        LINECNT = LINECNT + 1
                    Next IntFeed
                    PrintLine(1, TAB(PageBreakCol), "Pg: " & nextpage & " Cont.. on Pg: " & nextpage + 1)
                    LINECNT = LINECNT + 1
                    PrintLine(1, TAB(PageBreakCol), "  ")
                    LINECNT = LINECNT + 1
                    j = 0
                    j = PageBreake4444(invno, DistPrintPara.Fields("PageHeaderSize").Value, nextpage, Pcode1, invDate, 0, "")
                    LINECNT = 0
                    LINECNT = LINECNT + j
                    nextpage = nextpage + 1
                End If
            Loop
            ' The totals line collects an optional item count and a total quantity as column and
            ' text pairs, like the row cells. With noofitemprint "Items" and 5 rows, the text
            ' "Items 5" goes at noofitemcol.
            MyIndexCnt = 0
            If (Len(LTrim(RTrim(DistPrintPara.Fields("noofitemprint").Value)))) > 0 Then
                MyIndexCnt = MyIndexCnt + 1
                ColTypePos(MyIndexCnt) = DistPrintPara.Fields("noofitemcol").Value
                ColTypeTitle(MyIndexCnt) = DistPrintPara.Fields("noofitemprint").Value + " " + LTrim(Str(myslino))

            End If

            ' The total quantity goes at qtycol in the 10-wide buffer, aligned by qtyalign like
            ' the row quantities.
            If DistPrintPara.Fields("totalqty").Value = True Then
                quantityfree.Value = RSet(LTrim(RTrim(Str(Sqty))), Len(quantityfree.Value))
                MyIndexCnt = MyIndexCnt + 1
                ColTypePos(MyIndexCnt) = DistPrintPara.Fields("qtycol").Value
                If UCase(LTrim(RTrim(DistPrintPara.Fields("qtyalign").Value))) = "L" Then
                    quantityfree.Value = LSet(LTrim(RTrim(quantityfree.Value)), Len(quantityfree.Value))
                    ColTypeTitle(MyIndexCnt) = quantityfree.Value
                ElseIf UCase(LTrim(RTrim(DistPrintPara.Fields("qtyalign").Value))) = "C" Then
                    ColTypeTitle(MyIndexCnt) = AlignCentre(LTrim(RTrim(quantityfree.Value)), Len(quantityfree.Value))
                Else
                    quantityfree.Value = RSet(LTrim(RTrim(quantityfree.Value)), Len(quantityfree.Value))
                    ColTypeTitle(MyIndexCnt) = quantityfree.Value
                End If

            End If

            If DistPrintPara.Fields("totalfree").Value = True Then
                ' The free total is added numerically to the title stored last. With totalqty on,
                ' it therefore replaces the quantity total in the same slot: Sqty 120 and Sqtyfree
                ' 12 print as 132.
                Qty1 = ColTypeTitle(MyIndexCnt) + Sqtyfree
                quantityfree.Value = RSet(LTrim(RTrim(Str(Qty1))), Len(quantityfree.Value))
                If UCase(LTrim(RTrim(DistPrintPara.Fields("qtyalign").Value))) = "L" Then
                    quantityfree.Value = LSet(LTrim(RTrim(quantityfree.Value)), Len(quantityfree.Value))
                    ColTypeTitle(MyIndexCnt) = quantityfree.Value
                ElseIf UCase(LTrim(RTrim(DistPrintPara.Fields("qtyalign").Value))) = "C" Then
                    ColTypeTitle(MyIndexCnt) = AlignCentre(LTrim(RTrim(quantityfree.Value)), Len(quantityfree.Value))
                Else
                    quantityfree.Value = RSet(LTrim(RTrim(quantityfree.Value)), Len(quantityfree.Value))
                    ColTypeTitle(MyIndexCnt) = quantityfree.Value
                End If

            End If

            ' Orders the totals by column, leftmost first, swapping titles along with positions.
            For x2 = 1 To MyIndexCnt
                For y = 1 To MyIndexCnt - 1
                    If ColTypePos(y) > ColTypePos(x2) Then
                        tmp2 = ColTypePos(x2)
                        ColTypePos(x2) = ColTypePos(y)
                        ColTypePos(y) = tmp2
                        tmp = ColTypeTitle(x2)
                        ColTypeTitle(x2) = ColTypeTitle(y)
                        ColTypeTitle(y) = tmp
                    End If
                Next
            Next

            If MyIndexCnt > 0 Then
                Call pmsModDos2.PrintStyle()
            End If
            For x2 = 1 To MyIndexCnt
                Print(1, TAB(ColTypePos(x2)), ColTypeTitle(x2))
            Next

            ' The totals line counts as one line only when something was printed on it.
            If MyIndexCnt > 0 Then
                halfPageHeadStartLine = halfPageHeadStartLine + 1
                LINECNT = LINECNT + 1
            End If

            If (LINECNT + DistPrintPara.Fields("footersize").Value + 2 >= DistPrintPara.Fields("pagelength").Value) And DistPrintPara.Fields("pagelength").Value > 0 Then
                For IntFeed = 1 To DistPrintPara.Fields("pagelength").Value - (LINECNT + 2)
                    PrintLine(1, TAB(1), "" & Chr(18) & " ")
                    LINECNT = LINECNT + 1
                Next IntFeed
                PrintLine(1, TAB(PageBreakCol), "Pg: " & nextpage & " Cont.. on Pg: " & nextpage + 1)
                LINECNT = LINECNT + 1
                PrintLine(1, TAB(PageBreakCol), "  ")
                LINECNT = LINECNT + 1
                j = 0
                j = PageBreake4444(invno, DistPrintPara.Fields("PageHeaderSize").Value, nextpage, Pcode1, invDate, 0, "")
                LINECNT = 0
                LINECNT = LINECNT + j
                nextpage = nextpage + 1
            End If
            ' FooterDosGeneralCustom_Extra prints extra footer lines for the first row's credit
            ' number and returns how many it printed. That count is added to the counters and also
            ' subtracted from the footer padding below.
            extraline = pmsModDos2.FooterDosGeneralCustom_Extra(MyData, MyQty, MyFQty, PrevInvno, QtyArr, QtyArr1, RateArr, 0, 0, 0, MyTempSale, DistPrintPara)
            halfPageHeadStartLine = halfPageHeadStartLine + extraline
            LINECNT = LINECNT + extraline
            If (LINECNT + DistPrintPara.Fields("footersize").Value + 2 >= DistPrintPara.Fields("pagelength").Value) And DistPrintPara.Fields("pagelength").Value > 0 Then
                For IntFeed = 1 To DistPrintPara.Fields("pagelength").Value - (LINECNT + 2)
                    PrintLine(1, TAB(1), "" & Chr(18) & " ")
                    LINECNT = LINECNT + 1
                Next IntFeed
                PrintLine(1, TAB(DistPrintPara.Fields("pagebreakline").Value), "Pg: " & nextpage & " Cont.. on Pg: " & nextpage + 1)
                LINECNT = LINECNT + 1
                PrintLine(1, TAB(PageBreakCol), "  ")
                LINECNT = LINECNT + 1
                j = 0
                j = PageBreake4444(invno, DistPrintPara.Fields("PageHeaderSize").Value, nextpage, Pcode1, invDate, 0, "")
                LINECNT = 0
                LINECNT = LINECNT + j
                nextpage = nextpage + 1
            End If

            ' Pads the footer to footersize lines, less the extra lines. With footersize 8 and 3
            ' extra lines, 5 blank lines follow; when the extras reach footersize, none follow.
            ' The page-fit check still runs after each blank line.
            If DistPrintPara.Fields("footersize").Value <= 0 Then
            Else

                For x = 1 To DistPrintPara.Fields("footersize").Value - extraline
                    PrintLine(1, TAB(1), "" & Chr(18) & "  ")
                    halfPageHeadStartLine = halfPageHeadStartLine + 1
                    LINECNT = LINECNT + 1
                    If (LINECNT + DistPrintPara.Fields("footersize").Value + 2 >= DistPrintPara.Fields("pagelength").Value) And DistPrintPara.Fields("pagelength").Value > 0 Then
                        For IntFeed = 1 To DistPrintPara.Fields("pagelength").Value - (LINECNT + 2)
                            PrintLine(1, TAB(1), "" & Chr(18) & " ")
                            LINECNT = LINECNT + 1
                        Next IntFeed
                        PrintLine(1, TAB(DistPrintPara.Fields("pagebreakline").Value), "Pg: " & nextpage & " Cont.. on Pg: " & nextpage + 1)
                        LINECNT = LINECNT + 1
                        PrintLine(1, TAB(PageBreakCol), "  ")
                        LINECNT = LINECNT + 1
                        j = 0
                        j = PageBreake4444(invno, DistPrintPara.Fields("PageHeaderSize").Value, nextpage, Pcode1, invDate, 0, "")
                        LINECNT = 0
                        LINECNT = LINECNT + j
                        nextpage = nextpage + 1
                    End If
                Next x
            End If
        End If

        ' The line count on the current page goes back to the caller, so the caller can continue
        ' printing on the same page.
        CreditDetailPrint4444Custom = LINECNT
    End Function

End Module
