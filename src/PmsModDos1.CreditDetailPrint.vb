' Prints the credit-note detail section of an invoice (breakage, expiry, price-difference and
' sale-return lines) to the already open output file number 1 as fixed-width columns. It picks one
' of four SQL queries by asProjectType and tblname, joining return-detail rows with quantities
' summed from InDetailVariety. For each row it looks up product, unit and tax-plan records, then
' prints one or two lines. After each printed line a running line count is checked against the
' Mytable900 page settings; when the page is full, PageBreake4444 is called to start a new page.
' The caller's line count and page number come in ByRef and are carried forward.
Option Explicit On
Imports Microsoft.VisualBasic.Compatibility

Partial Module PmsModDos1
    ''' <summary>
    ''' invoiceline is the line count already used on the current page, and nextpage is the current
    ''' page number, which is raised on each page break. Pcode1, invDate and invno are passed
    ''' through to PageBreake4444. tblname "TRANSFEROUT" reads toutreturndetail; any other value
    ''' reads salesreturndetail. The function returns the line count on the current page after the
    ''' section, so the caller can keep printing from there.
    ''' </summary>
    Public Function CreditDetailPrint4444(ByRef invno As String, ByRef nextpage As Short, ByRef Pcode1 As Integer, ByRef invDate As Date, ByRef invoiceline As Short, ByVal tblname As String) As Object
        ' A failing statement is skipped and the next one runs, so errors never reach the caller.
        ' For example, a failed RS.Open leaves RS closed, the RecordCount gate below is false, and
        ' the function just returns invoiceline.
        On Error Resume Next
        Dim x As Object
        Dim page As Object
        Dim hR As Object
        Dim tq, fq As Object
        Dim qty As Object
        Dim Rate, LineMrp, pack, taxtype As Object
        Dim Expdate, thclass, st As Object
        Dim productcode As Object
        Dim productname As Object
        Dim packk As Object
        ' Fixed-length buffers give every column a set width: Tstr 7, Tquty 10, Temt 9, Packng 6,
        ' Qty_Renamed 5, ProdName 11 and Comp 11. Text assigned through RSet is right-aligned
        ' inside that width.
        Dim Tstr As New VB6.FixedLengthString(7)
        Dim Tquty As New VB6.FixedLengthString(10)
        Dim Temt As New VB6.FixedLengthString(9)
        Dim Packng As New VB6.FixedLengthString(6)
        Dim Qty_Renamed As New VB6.FixedLengthString(5)
        Dim ProdName As New VB6.FixedLengthString(11)
        Dim Comp As New VB6.FixedLengthString(11)

        Dim taxtypeprint As Object
        Dim PackShort As Object
        ' page is the running line count for the current page and is seeded from the caller's
        ' position.
        page = invoiceline
        Dim rsTaxmaster As New ADODB.Recordset
        Dim RsProduct As New ADODB.Recordset
        Dim RsUnit As New ADODB.Recordset
        Dim RS As New ADODB.Recordset

        ' Doubling single quotes keeps the credit number a single SQL string literal in every
        ' query below.
        Dim invnoSql As String = Replace(invno, "'", "''")
        Dim Qryexp As String
        ' Builds a pivot for the non-PMSR branch, which embeds it as AA. Columns [1] to [15] of
        ' rows with QFR 'Q' (or NULL, through the IIF) become UV1..UV15, 'F' rows become
        ' FUV1..FUV15, and 'R' rows become RUV1..RUV15. Zeros fill the other groups, and GROUP BY
        ' sums them. Example: Q row [1]=10 plus F row [1]=2 for the same product and batch gives
        ' UV1=10, FUV1=2.
        If asProjectType = "PMSW" Then
            Qryexp = "SELECT   invno, pno1, batchno, productPos,ENTTYPE, SUM(A) AS UV1, SUM(A1) AS UV2, SUM(A2) AS UV3, SUM(A3) AS UV4, SUM(A4) AS UV5, SUM(A5) AS UV6, SUM(A6) AS UV7, " & _
            "SUM(A7)AS UV8, SUM(A8) AS UV9, SUM(A9) AS UV10, SUM(A10) AS UV11, SUM(A11) AS UV12, SUM(A12) AS UV13, SUM(A13) AS UV14, SUM(A14) AS UV15, SUM(B) AS FUV1," & _
            "SUM(B1) AS FUV2, SUM(B2) AS FUV3, SUM(B3) AS FUV4, SUM(B4) AS FUV5, SUM(B5) AS FUV6, SUM(B6) AS FUV7, SUM(B7) AS FUV8, SUM(B8) AS FUV9, SUM(B9)AS FUV10," & _
            " SUM(B10) AS FUV11, SUM(B11) AS FUV12, SUM(B12) AS FUV13, SUM(B13) AS FUV14, SUM(B14) AS FUV15, SUM(C) AS RUV1, SUM(C1) AS RUV2, SUM(C2)AS RUV3, " & _
            "SUM(C3) AS RUV4," & _
            " SUM(C4) AS RUV5, SUM(C5) AS RUV6, SUM(C6) AS RUV7, SUM(C7) AS RUV8, SUM(C8) AS RUV9, SUM(C9) AS RUV10, SUM(C10)AS RUV11, SUM(C11) AS RUV12, SUM(C12) " & _
            "AS RUV13, SUM(C13) AS RUV14, SUM(C14) AS RUV15 FROM (SELECT  invno, pno1, batchno, productPos,ENTTYPE, [1] AS A, [2] AS A1, [3] AS A2, [4] AS A3, [5] " & _
            "AS A4, [6] AS A5, [7] AS A6, [8] AS A7, [9] AS A8, [10] AS A9, [11] AS A10,[12] AS A11, [13] AS A12, [14] AS A13, [15] AS A14, 0 AS B, 0 AS B1, 0 AS B2," & _
            " 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, 0 AS B7, 0 AS B8, 0 AS B9, 0 AS B10,0 " & _
             "AS B11, 0 AS B12, 0 AS B13, 0 AS B14, 0 AS C, 0 AS C1, 0 AS C2, 0 AS C3, 0 AS C4, 0 AS C5, 0 AS C6, 0 AS C7, 0 AS C8, 0 AS C9, 0 AS C10, 0 AS C11," & _
             " 0 AS C12, 0 AS C13, 0 AS C14 From InDetailVariety WHERE IIF(InDetailVariety.QFR IS NULL,'Q',InDetailVariety.QFR) = ('Q')" & _
             " AND (invno ='" & invnoSql & "')" & _
             "Union All SELECT invno, pno1, batchno, productPos,ENTTYPE, 0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, 0 AS A6, 0 AS A7, 0 AS A8, 0 " & _
             "AS A9, 0 AS A10, 0 AS A11, 0 AS A12,0 AS A13, 0 AS A14, [1] AS B, [2] AS B1, [3] AS B2, [4] AS B3, [5] AS B4, [6] AS B5, [7] " & _
             "AS B6, [8] AS B7, [9] AS B8, [10] AS B9, [11] AS B10, [12] AS B11, [13] AS B12, [14] AS B13, [15] AS B14, 0 AS C, 0 AS C1, 0 AS C2, 0 " & _
            "AS C3, 0 AS C4, 0 AS C5, 0 AS C6, 0 AS C7, 0 AS C8, 0 AS C9, 0 AS C10, 0 AS C11,0 AS C12, 0 AS C13, 0 AS C14 FROM InDetailVariety InDetailVariety_2 WHERE (QFR = 'F')" & _
            " AND (invno ='" & invnoSql & "') " & _
              "Union All SELECT invno, pno1, batchno, productPos,ENTTYPE,0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, 0 AS A6, 0 AS A7, 0 AS A8," & _
               " 0 AS A9, 0 AS A10, 0 AS A11, 0 AS A12,0 AS A13, 0 AS A14, 0 AS B, 0 AS B1, 0 AS B2, 0 AS B3, 0 AS B4, 0 AS B5," & _
               " 0 AS B6, 0 AS B7, 0 AS B8, 0 AS B9, 0 AS B10, 0 AS B11, 0 AS B12, 0 AS B13,0 AS B14, [1] AS C, [2] AS C1, [3] AS C2" & _
               ", [4] AS C3, [5] AS C4, [6] AS C5, [7] AS C6, [8] AS C7, [9] AS C8, [10] AS C9, [11] AS C10, [12] AS C11, [13] AS C12," & _
               "[14] AS C13, [15] AS C14 FROM   InDetailVariety InDetailVariety_1 WHERE (QFR = 'R')" & _
               " AND (invno ='" & invnoSql & "')" & _
               ") derivedtbl_1 GROUP BY invno, pno1, batchno, productPos,ENTTYPE"

        End If
        ' The non-PMSR branch concatenates Qryexp, which is filled only when asProjectType is
        ' "PMSW".
        Dim Selamt As String
        ' PMSR uses a smaller pivot of columns [1] and [2] only, giving strip and tab counts for
        ' quantity (Q), free (F) and replacement (R). Rows are matched on productPos, batchno,
        ' pno1 and creditno = invno.
        If asProjectType = "PMSR" Then
            ' Transfer-out rows keep only EntType 3302. When the LEFT JOIN finds no AA row, the
            ' IIF substitutes 3302, so detail rows without variety data still print.
            If tblname = "TRANSFEROUT" Then
                Selamt = "select toutreturndetail.*,AA.QuantityStrip as QuantityStrip,AA.QuantityTab as QuantityTab,AA.QTYFREESTRIP as QTYFREESTRIP," & _
                    "AA.QTYFREETAB as QTYFREETAB, " & _
                    " AA.RPLQTYSTRIP as RPLQTYSTRIP,AA.RPLQTYTAB as RPLQTYTAB from (toutreturndetail LEFT JOIN (SELECT invno, pno1, batchno, productPos,ENTTYPE, SUM(A) AS " & _
                    "QuantityStrip, SUM(A1) AS " & _
                    " QuantityTab, SUM(B) AS QTYFREESTRIP, SUM(B1) AS QTYFREETAB, SUM(C) AS RPLQTYSTRIP, SUM(C1) AS RPLQTYTAB" & _
                    " FROM (SELECT invno, pno1, batchno, productPos,ENTTYPE, [1] AS A, [2] AS A1, 0 AS B, 0 AS B1, 0.00 AS C, 0 AS C1 " & _
                    " FROM  InDetailVariety  WHERE  (QFR = 'Q') AND (invno ='" & invnoSql & "') Union All " & _
                    " SELECT invno, pno1, batchno, productPos,ENTTYPE, 0 AS A, 0 AS A1, [1] AS B, [2] AS B1, 0.00 AS C, " & _
                    "0.00 AS C1 FROM InDetailVariety InDetailVariety_2 WHERE (QFR = 'F') AND (invno ='" & invnoSql & "') Union All " & _
                    " SELECT invno, pno1, batchno, productPos,ENTTYPE, 0 AS A, 0 AS A1, 0 AS B, 0 AS B1, [1] AS C, [2] AS C1 " & _
                    "FROM InDetailVariety InDetailVariety_1 WHERE  (QFR = 'R') AND (invno ='" & invnoSql & "'))  AS derivedtbl_1 " & _
                    " GROUP BY invno, pno1, batchno, productPos,ENTTYPE)  AS AA ON (toutreturndetail.productPos=AA.productPos) AND (toutreturndetail.batchno=AA.batchno) " & _
                    "AND (toutreturndetail.pno1=AA.pno1) AND (toutreturndetail.creditno=AA.INVNO))  where toutreturndetail.creditno ='" & LTrim(invnoSql) & "'" & _
                    " AND IIF(AA.EntType IS NULL,3302,AA.EntType)=(3302)"
            Else
                ' Sales-return rows keep only EntType 1102. The IIF again lets unmatched detail
                ' rows through.
                Selamt = "select salesreturndetail.*,AA.QuantityStrip as QuantityStrip,AA.QuantityTab as QuantityTab,AA.QTYFREESTRIP as QTYFREESTRIP," & _
                   "AA.QTYFREETAB as QTYFREETAB, " & _
                   " AA.RPLQTYSTRIP as RPLQTYSTRIP,AA.RPLQTYTAB as RPLQTYTAB from (salesreturndetail LEFT JOIN (SELECT invno, pno1, batchno, productPos,ENTTYPE, SUM(A) AS " & _
                   "QuantityStrip, SUM(A1) AS " & _
                   " QuantityTab, SUM(B) AS QTYFREESTRIP, SUM(B1) AS QTYFREETAB, SUM(C) AS RPLQTYSTRIP, SUM(C1) AS RPLQTYTAB" & _
                   " FROM (SELECT invno, pno1, batchno, productPos,ENTTYPE, [1] AS A, [2] AS A1, 0 AS B, 0 AS B1, 0.00 AS C, 0 AS C1 " & _
                   " FROM  InDetailVariety  WHERE  (QFR = 'Q') AND (invno ='" & invnoSql & "') Union All " & _
                   " SELECT invno, pno1, batchno, productPos,ENTTYPE, 0 AS A, 0 AS A1, [1] AS B, [2] AS B1, 0.00 AS C, " & _
                   "0.00 AS C1 FROM InDetailVariety InDetailVariety_2 WHERE (QFR = 'F') AND (invno ='" & invnoSql & "') Union All " & _
                   " SELECT invno, pno1, batchno, productPos,ENTTYPE, 0 AS A, 0 AS A1, 0 AS B, 0 AS B1, [1] AS C, [2] AS C1 " & _
                   "FROM InDetailVariety InDetailVariety_1 WHERE  (QFR = 'R') AND (invno ='" & invnoSql & "'))  AS derivedtbl_1 " & _
                   " GROUP BY invno, pno1, batchno, productPos,ENTTYPE)  AS AA ON (salesreturndetail.productPos=AA.productPos) AND (salesreturndetail.batchno=AA.batchno) " & _
                   "AND (salesreturndetail.pno1=AA.pno1) AND (salesreturndetail.creditno=AA.INVNO))  where salesreturndetail.creditno ='" & LTrim(invnoSql) & "'" & _
                   " AND IIF(AA.EntType IS NOT NULL,AA.EntType,1102)=(1102)"
            End If
            ' Cursor type 3 is a static cursor, which provides the RecordCount used below. Lock
            ' type -1 is unspecified.
            RS.Open(Selamt, GlobalConnection, 3, -1)
        Else
            If tblname = "TRANSFEROUT" Then
                ' Same join as the PMSR transfer-out query, but it exposes all 45 summed
                ' UV/FUV/RUV columns from Qryexp, with 3302 as the EntType filter.
                Selamt = "select toutreturndetail.*,AA.UV1 As UV1, AA.UV2 As UV2, AA.UV3 As UV3,AA.UV4 As UV4,AA.UV5 As UV5,AA.UV6 As UV6,AA.UV7 As UV7,AA.UV8 As UV8,AA.UV9 As UV9,AA.UV10 As UV10, " & _
                     " AA.UV11 As UV11,AA.UV12 As UV12,AA.UV13 As UV13,AA.UV14 As UV14,AA.UV15 As UV15,AA.FUV1 As FUV1,AA.FUV2 As FUV2,AA.FUV3 As FUV3,AA.FUV4 As FUV4,AA.FUV5 As FUV5, " & _
                     " AA.FUV6 As FUV6,AA.FUV7 As FUV7,AA.FUV8 As FUV8,AA.FUV9 As FUV9,AA.FUV10 As FUV10,AA.FUV11 As FUV11,AA.FUV12 As FUV12,AA.FUV13 As FUV13,AA.FUV14 As FUV14,AA.FUV15 As FUV15, " & _
                     " AA.RUV1 As RUV1,AA.RUV2 As RUV2,AA.RUV3 As RUV3,AA.RUV4 As RUV4,AA.RUV5 As RUV5,AA.RUV6 As RUV6,AA.RUV7 As RUV7,AA.RUV8 As RUV8,AA.RUV9 As RUV9,AA.RUV10 As RUV10, AA.RUV11 As RUV11,AA.RUV12 As RUV12,AA.RUV13 As RUV13,AA.RUV14 As RUV14,AA.RUV15 As RUV15 from (toutreturndetail LEFT JOIN (" & Qryexp & ") AS AA " & _
                     "ON (toutreturndetail.productPos=AA.productPos)  AND (toutreturndetail.batchno=AA.batchno) AND " & _
                     "(toutreturndetail.pno1=AA.pno1) AND (toutreturndetail.creditno=AA.INVNO)) where toutreturndetail.creditno ='" & LTrim(invnoSql) & "'" & _
                     " AND IIF(AA.EntType IS NOT NULL,AA.EntType,3302)=(3302)"
            Else
                ' Sales-return form of the join above, with 1102 as the filter value for both
                ' matched and unmatched rows.
                Selamt = "select salesreturndetail.*,AA.UV1 As UV1, AA.UV2 As UV2, AA.UV3 As UV3,AA.UV4 As UV4,AA.UV5 As UV5,AA.UV6 As UV6,AA.UV7 As UV7,AA.UV8 As UV8,AA.UV9 As UV9,AA.UV10 As UV10, " & _
                    " AA.UV11 As UV11,AA.UV12 As UV12,AA.UV13 As UV13,AA.UV14 As UV14,AA.UV15 As UV15,AA.FUV1 As FUV1,AA.FUV2 As FUV2,AA.FUV3 As FUV3,AA.FUV4 As FUV4,AA.FUV5 As FUV5, " & _
                    " AA.FUV6 As FUV6,AA.FUV7 As FUV7,AA.FUV8 As FUV8,AA.FUV9 As FUV9,AA.FUV10 As FUV10,AA.FUV11 As FUV11,AA.FUV12 As FUV12,AA.FUV13 As FUV13,AA.FUV14 As FUV14,AA.FUV15 As FUV15, " & _
                    " AA.RUV1 As RUV1,AA.RUV2 As RUV2,AA.RUV3 As RUV3,AA.RUV4 As RUV4,AA.RUV5 As RUV5,AA.RUV6 As RUV6,AA.RUV7 As RUV7,AA.RUV8 As RUV8,AA.RUV9 As RUV9,AA.RUV10 As RUV10, AA.RUV11 As RUV11,AA.RUV12 As RUV12,AA.RUV13 As RUV13,AA.RUV14 As RUV14,AA.RUV15 As RUV15 from (salesreturndetail  LEFT JOIN (" & Qryexp & ") AS AA " & _
                    "ON (salesreturndetail.productPos=AA.productPos)  AND (salesreturndetail.batchno=AA.batchno) AND " & _
                    "(salesreturndetail.pno1=AA.pno1) AND (salesreturndetail.creditno=AA.INVNO)) where salesreturndetail.creditno ='" & LTrim(invnoSql) & "'" & _
                    " AND IIF(AA.EntType IS NULL,1102,AA.EntType)=(1102)"
            End If

            ' Opened with the same static cursor as the PMSR branch, so RecordCount is valid.
            RS.Open(Selamt, GlobalConnection, 3, -1)
        End If
        Dim totpage As Object
        totpage = 0
        ' With no matching rows nothing is printed at all, not even the title, and the caller's
        ' line count is returned unchanged.
        If RS.State = ADODB.ObjectStateEnum.adStateOpen AndAlso RS.RecordCount > 0 Then
            RS.MoveFirst()
            Dim gtamt As Object
            gtamt = 0

            ' Chr(18) is the printer code that cancels condensed print. This blank line separates
            ' the section from what the caller printed before.
            PrintLine(1, TAB(1), Chr(18) & "  ")
            totpage = totpage + 1
            page = page + 1
            ' Page-full check, repeated after every printed line, which pagelength 0 turns off.
            ' Example: pagelength 66, footersize 6, page 58 gives 58+6+2 = 66, which triggers it.
            ' Then 66-(58+2) = 6 blank lines bring page to 64, the "Pg:" line makes 65, and the
            ' blank line makes 66, filling the page exactly.
            If (((page + Mytable900.Fields("footersize").Value + 2) >= Mytable900.Fields("pagelength").Value) And (Mytable900.Fields("pagelength").Value > 0)) Then
                For x = 1 To Mytable900.Fields("pagelength").Value - (page + 2)
                    PrintLine(1, TAB(1), Chr(18) & " ")
                    page = page + 1
                Next x
                PrintLine(1, TAB(50), "Pg: " & nextpage & " Cont.. on Pg: " & nextpage + 1)
                page = page + 1
                PrintLine(1, TAB(60), "  ")
                page = page + 1
                hR = 0
                ' PageBreake4444's return value is taken as the number of lines it printed at the
                ' top of the new page, and it becomes the new line count.
                hR = PageBreake4444(invno, Mytable900.Fields("PageHeaderSize").Value, nextpage, Pcode1, invDate, 0, "")
                page = 0
                page = page + hR
                nextpage = nextpage + 1
            End If
            ' Chr(15) selects condensed print. ESC "-" with Chr(49) turns underlining on and
            ' Chr(48) turns it off, so only the title is underlined. Print leaves the line open;
            ' the next TAB to a lower column moves output to a new line.
            Print(1, TAB(1), Chr(15) & Chr(27) & "-" & Chr(49) & "Breakage/Expiry/Price Diff. & Returns" & Chr(27) & "-" & Chr(48))
            totpage = totpage + 1
            page = page + 1
            ' Same page-full check, now counting the title line.
            If (((page + Mytable900.Fields("footersize").Value + 2) >= Mytable900.Fields("pagelength").Value) And (Mytable900.Fields("pagelength").Value > 0)) Then
                For x = 1 To Mytable900.Fields("pagelength").Value - (page + 2)
                    PrintLine(1, TAB(1), Chr(18) & " ")
                    page = page + 1
                Next x
                PrintLine(1, TAB(50), "Pg: " & nextpage & " Cont.. on Pg: " & nextpage + 1)
                page = page + 1
                PrintLine(1, TAB(60), "  ")
                page = page + 1
                hR = 0
                hR = PageBreake4444(invno, Mytable900.Fields("PageHeaderSize").Value, nextpage, Pcode1, invDate, 0, "")
                page = 0
                page = page + hR
                nextpage = nextpage + 1
            End If

            ' The column-heading tab stops (4, 25, 35, 42, 52, 60, 66, 74, 82, 90, 100) match
            ' those used for each detail row below, so headings sit over their values.
            Print(1, TAB(4), Chr(15) & "Product Name")
            Print(1, TAB(25), "Packing")
            Qty_Renamed.Value = RSet("Qty.", Len(Qty_Renamed.Value))
            Print(1, TAB(35), Qty_Renamed.Value)
            Print(1, TAB(42), "Batch No")
            Print(1, TAB(52), "Expiry")
            Qty_Renamed.Value = RSet("RATE", Len(Qty_Renamed.Value))
            Print(1, TAB(60), Qty_Renamed.Value)
            Tstr.Value = RSet("Scheme", Len(Tstr.Value))
            Print(1, TAB(66), Tstr.Value)
            Packng.Value = RSet("Dis%", Len(Packng.Value))
            Print(1, TAB(74), Packng.Value)
            Packng.Value = RSet("Tax", Len(Packng.Value))
            Print(1, TAB(82), Packng.Value)
            Temt.Value = RSet("AMOUNT", Len(Temt.Value))
            Print(1, TAB(90), Temt.Value)
            Tstr.Value = RSet("MRP", Len(Tstr.Value))
            PrintLine(1, TAB(100), Tstr.Value)
            totpage = totpage + 1
            page = page + 1
            ' If the page breaks here, this code does not reprint the heading row on the new page.
            If (((page + Mytable900.Fields("footersize").Value + 2) >= Mytable900.Fields("pagelength").Value) And (Mytable900.Fields("pagelength").Value > 0)) Then
                For x = 1 To Mytable900.Fields("pagelength").Value - (page + 2)
                    PrintLine(1, TAB(1), Chr(18) & " ")
                    page = page + 1
                Next x
                PrintLine(1, TAB(50), "Pg: " & nextpage & " Cont.. on Pg: " & nextpage + 1)
                page = page + 1
                PrintLine(1, TAB(60), "  ")
                page = page + 1
                hR = 0
                hR = PageBreake4444(invno, Mytable900.Fields("PageHeaderSize").Value, nextpage, Pcode1, invDate, 0, "")
                page = 0
                page = page + hR
                nextpage = nextpage + 1
            End If

            While RS.EOF <> True
                ' Status letters map to the row prefix: F prints as "R:" (sale return), and B, E
                ' and P print as themselves. Any other status keeps the previous row's prefix, or
                ' none on the first row.
                If RS.Fields("status").Value = "F" Then
                    thclass = "R:"
                ElseIf RS.Fields("status").Value = "B" Then
                    thclass = "B:"
                ElseIf RS.Fields("status").Value = "E" Then
                    thclass = "E:"
                ElseIf RS.Fields("status").Value = "P" Then
                    thclass = "P:"
                End If
                productcode = RS.Fields("pno1").Value
                If RsProduct.State = 1 Then
                    RsProduct.Close()
                End If
                ' pno1 is concatenated without quotes, so this lookup expects a numeric product
                ' code. The recordset is closed first because the same object is reused for every
                ' row.
                RsProduct.Open("select * from product where pno1=" & productcode, GlobalConnection, 3, -1)
                Dim unitno As Object = RsProduct.Fields("unit").Value
                Dim prdtpno As Object = RsProduct.Fields("pno").Value
                Dim company As Object = RsProduct.Fields("company").Value
                If RsUnit.State = 1 Then
                    RsUnit.Close()
                End If
                ' st, the unit's subhead1, stays empty when no unit row is found. It supplies the
                ' unit text after the pack figures.
                RsUnit.Open("select * from unit where unitno=" & unitno, GlobalConnection, 3, -1)

                st = ""
                If RsUnit.RecordCount > 0 Then
                    st = RsUnit.Fields("subhead1").Value
                End If
                ' The product name is cut to 18 characters so it ends before the Packing column at
                ' tab 25.
                productname = Mid(RTrim(RsProduct.Fields("pname").Value), 1, 18)
                Expdate = RS.Fields("expdate").Value
                pack = RsProduct.Fields("pack1").Value
                PackShort = RsProduct.Fields("pack2").Value
                Rate = RS.Fields("rate1").Value
                LineMrp = RS.Fields("mrp").Value
                ' Packing text is rebuilt only when the Mytable900 "pack" flag is True; otherwise
                ' packk keeps its earlier value. Str puts a leading space before positive numbers,
                ' hence the trims. Example: pack1 10, pack2 0 and unit "STRIP" give "10STRIP";
                ' pack1 10, pack2 15 give "10x15STR".
                If (Mytable900.Fields("pack").Value = True) Then
                    If PackShort = 0 Then
                        packk = LTrim(RTrim(Str(pack))) & Mid(st, 1, 5)
                    ElseIf pack = 0 Then
                        packk = LTrim(RTrim(Str(PackShort))) & Mid(st, 1, 5)
                    Else
                        packk = LTrim(RTrim(Str(pack))) & "x" & LTrim(RTrim(Str(PackShort))) & Mid(st, 1, 3)
                    End If
                End If
                Qty_Renamed.Value = RSet(Format(LineMrp, "######0.00"), Len(Qty_Renamed.Value))
                ' Quantity text is the plain quantity, or "quantity+free" when quantityfree is
                ' non-zero. Example: 10 and 2 give "10+2", right-aligned in the 5-wide column.
                qty = LTrim(RTrim(Str(RS.Fields("quantity").Value)))
                tq = tq + RS.Fields("quantity").Value
                If RS.Fields("quantityfree").Value Then
                    Qty_Renamed.Value = RSet(LTrim(RTrim(Str(RS.Fields("quantityfree").Value))), Len(Qty_Renamed.Value))
                    qty = LTrim(RTrim(Str(RS.Fields("quantity").Value))) & "+" & LTrim(RTrim(Str(RS.Fields("quantityfree").Value)))
                    fq = fq + RS.Fields("quantityfree").Value
                End If

                Print(1, TAB(4), Chr(15) & thclass & productname)
                Print(1, TAB(25), packk)
                Qty_Renamed.Value = RSet(qty, Len(Qty_Renamed.Value))
                Print(1, TAB(35), Qty_Renamed.Value)
                ' The batch number is cut to 9 characters and the expiry is shown as
                ' month/two-digit year.
                Print(1, TAB(42), Mid(RS.Fields("batchno").Value, 1, 9))
                Print(1, TAB(52), Format(Expdate, "MM/yy"))
                Qty_Renamed.Value = RSet(pmsModDos2.DecimalUpto24Num(LTrim(RTrim(Str(RS.Fields("rate1").Value)))), Len(Qty_Renamed.Value))
                Print(1, TAB(60), Qty_Renamed.Value)
                Tstr.Value = RSet(LTrim(RTrim(RS.Fields("scheme").Value)), Len(Tstr.Value))
                Print(1, TAB(66), Tstr.Value)
                Packng.Value = " "
                ' The buffer is cleared before each reuse. The value is then right-aligned in 6
                ' characters at tab 74.
                Packng.Value = RSet(Format(RS.Fields("discountper").Value, "#######0.00"), Len(Packng.Value))
                Print(1, TAB(74), Packng.Value)
                Packng.Value = " "
                taxtype = LTrim(RTrim(RS.Fields("taxtype").Value))
                If rsTaxmaster.State = 1 Then
                    rsTaxmaster.Close()
                End If
                ' The tax plan's print name is used when it is non-blank; otherwise the raw tax
                ' type is used, as it is when no tax plan row is found.
                rsTaxmaster.Open("select printname from taxplan where taxname='" & Replace(taxtype, "'", "''") & "'", GlobalConnection, 3, -1)
                taxtypeprint = taxtype

                If rsTaxmaster.RecordCount > 0 Then
                    If Len(LTrim(RTrim(rsTaxmaster.Fields("printname").Value))) > 0 Then
                        taxtypeprint = LTrim(RTrim(rsTaxmaster.Fields("printname").Value))
                    Else
                        taxtypeprint = LTrim(RTrim(RS.Fields("taxtype").Value))
                    End If
                End If

                ' The tax label goes in the 7-wide Tstr buffer at tab 82, while the heading at
                ' that stop used the 6-wide Packng.
                Tstr.Value = RSet(taxtypeprint, Len(Tstr.Value))
                Print(1, TAB(82), Tstr.Value)
                Temt.Value = RSet(Format(RS.Fields("amount").Value, "#######0.00"), Len(Temt.Value))
                Print(1, TAB(90), Temt.Value)
                ' gtamt accumulates each row's amount for the total printed after the loop.
                gtamt = gtamt + RS.Fields("amount").Value
                Tstr.Value = RSet(Format(RS.Fields("mrp").Value, "####0.00"), Len(Tstr.Value))
                Print(1, TAB(100), Tstr.Value)
                ' A positive rate2 adds a second line. Because TAB(39) lies left of the open
                ' detail line's position, output moves to a new line, and the extra line is
                ' counted here.
                If (RS.Fields("rate2").Value > 0) Then
                    PrintLine(1, TAB(39), "Invoice Rate = " + pmsModDos2.DecimalUpto24Num(Str(RS.Fields("rate2").Value)))
                    totpage = totpage + 1
                    page = page + 1
                    ' This break can fall between a detail row and its next row, but never inside
                    ' a row.
                    If (((page + Mytable900.Fields("footersize").Value + 2) >= Mytable900.Fields("pagelength").Value) And (Mytable900.Fields("pagelength").Value > 0)) Then
                        For x = 1 To Mytable900.Fields("pagelength").Value - (page + 2)
                            PrintLine(1, TAB(1), Chr(18) & " ")
                            page = page + 1
                        Next x
                        PrintLine(1, TAB(50), "Pg: " & nextpage & " Cont.. on Pg: " & nextpage + 1)
                        page = page + 1
                        PrintLine(1, TAB(60), "  ")
                        page = page + 1
                        hR = 0
                        hR = PageBreake4444(invno, Mytable900.Fields("PageHeaderSize").Value, nextpage, Pcode1, invDate, 0, "")
                        page = 0
                        page = page + hR
                        nextpage = nextpage + 1
                    End If
                End If

                ' The record advances before the count and page check. The check then covers the
                ' row's own line and decides whether the next row starts a new page.
                RS.MoveNext()
                totpage = totpage + 1
                page = page + 1
                If (((page + Mytable900.Fields("footersize").Value + 2) >= Mytable900.Fields("pagelength").Value) And (Mytable900.Fields("pagelength").Value > 0)) Then
                    For x = 1 To Mytable900.Fields("pagelength").Value - (page + 2)
                        PrintLine(1, TAB(1), Chr(18) & " ")
                        page = page + 1
                    Next x
                    PrintLine(1, TAB(50), "Pg: " & nextpage & " Cont.. on Pg: " & nextpage + 1)
                    page = page + 1
                    PrintLine(1, TAB(60), "  ")
                    page = page + 1
                    hR = 0
                    hR = PageBreake4444(invno, Mytable900.Fields("PageHeaderSize").Value, nextpage, Pcode1, invDate, 0, "")
                    page = 0
                    page = page + hR
                    nextpage = nextpage + 1
                End If
            End While
            ' The section total goes in an 11-wide field at tab 86, after the status legend, and
            ' the whole total line is underlined.
            ProdName.Value = RSet(Format(gtamt, "#######0.00"), Len(ProdName.Value))
            Print(1, TAB(1), Chr(15) & Chr(27) & "-" & Chr(49) & "R:=>Sale Return  B:=>Breakage  E:=>Expired  P:=>Price Diff.   Total:=", TAB(86), ProdName.Value & Chr(27) & "-" & Chr(48))
            totpage = totpage + 1
            page = page + 1
            ' Checking after the total lets the caller's following output start on a fresh page
            ' when this one is full.
            If (((page + Mytable900.Fields("footersize").Value + 2) >= Mytable900.Fields("pagelength").Value) And (Mytable900.Fields("pagelength").Value > 0)) Then
                For x = 1 To Mytable900.Fields("pagelength").Value - (page + 2)
                    PrintLine(1, TAB(1), Chr(18) & " ")
                    page = page + 1
                Next x
                PrintLine(1, TAB(50), "Pg: " & nextpage & " Cont.. on Pg: " & nextpage + 1)
                page = page + 1
                PrintLine(1, TAB(60), "  ")
                page = page + 1
                hR = 0
                hR = PageBreake4444(invno, Mytable900.Fields("PageHeaderSize").Value, nextpage, Pcode1, invDate, 0, "")
                page = 0
                page = page + hR
                nextpage = nextpage + 1
            End If
        End If
        ' State 1 means open. Each recordset is closed only if open, including on the path where
        ' no rows were found.
        If RS.State = 1 Then
            RS.Close()
        End If
        If RsProduct.State = 1 Then
            RsProduct.Close()
        End If
        If RsUnit.State = 1 Then
            RsUnit.Close()
        End If
        If rsTaxmaster.State = 1 Then
            rsTaxmaster.Close()
        End If
        ' The line count already includes any header lines from the last page break. nextpage has
        ' already been raised for every break, so the caller continues from both.
        Return page
    End Function


End Module
