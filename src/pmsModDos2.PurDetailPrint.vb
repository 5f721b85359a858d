' Prints a returns annex for one credit number to print file 1: a spacer line, a heading, a column
' header row, one row per return detail line, and a closing line with a status legend and a total.
' Detail rows come from TinReturnDetail or PurReturnDetail, depending on the table name passed in.
' They are left-joined to per-batch sums built from OutDetailVariety, and each row then looks up
' product, unit and tax plan data with separate queries. A line counter, seeded from the caller's
' invoiceline, is checked after each counted line against the page settings in Mytable900; when
' the footer would be reached, it pads the page, prints a continuation marker, calls
' PageBreake4444 for a new header and restarts the count. The final counter is returned and
' nextpage is updated through ByRef, so the caller can continue from the same position.
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6

Partial Module pmsModDos2
    ''' <summary>
    ''' Expects file number 1 to be open for output and Mytable900 to be on a row holding
    ''' footersize, pagelength, PageHeaderSize and pack. invno is the credit number used in every
    ''' query. A tblname of "TIN" selects the TinReturnDetail branch, and any other value selects
    ''' PurReturnDetail. nextpage is changed in place on each page break.
    ''' </summary>
    Public Function RG_PurDetailPrint4444(ByRef invno As String, ByRef nextpage As Short, ByRef Pcode1 As Integer, ByRef invDate As Date, ByRef invoiceline As Short, ByRef tblname As String) As Object
        Dim strSql As String
        ' With On Error Resume Next, a failed query or field read does not stop printing;
        ' execution continues with the next statement.
        On Error Resume Next
        Dim Rate1 As Object
        Dim FreeTotal As Object
        Dim unittypeselect As Object
        Dim PCode As Object
        Dim Company As Object
        Dim Pname As Object
        Dim Expdate As Object
        Dim Pack1 As Object
        Dim Pack2 As Object
        Dim multipack As Object
        Dim MRP As Object
        Dim Total As Object
        ' Fixed-length buffers set printed widths: assigning through RSet or LSet pads or cuts
        ' text to the buffer's length, so each value ends at a fixed column.
        Dim Spaceinfo As New VB6.FixedLengthString(7)
        Dim Breakstore As New VB6.FixedLengthString(10)
        Dim confPrinted As New VB6.FixedLengthString(9)
        Dim TAX As New VB6.FixedLengthString(6)
        Dim Qty As New VB6.FixedLengthString(5)
        Dim Grandtotal As New VB6.FixedLengthString(11)
        Dim Network4 As New VB6.FixedLengthString(11)
        Dim quantity As Object
        Dim ctrcnter As Object
        ' ctrcnter counts lines used on the current page, starting from the caller's invoiceline
        ' so the annex continues the page already partly filled.
        ctrcnter = invoiceline
        Dim mytable99 As New ADODB.Recordset
        Dim Mytable999 As New ADODB.Recordset
        Dim mytable9998 As New ADODB.Recordset
        Dim mytable99991 As New ADODB.Recordset
        Dim stqrySQL As String
        ' Pivots OutDetailVariety rows for this invno into three blocks of fifteen sums: columns
        ' [1] to [15] go to UV1-UV15 when QFR is null or 'Q', to FUV1-FUV15 when QFR is 'F', and
        ' to RUV1-RUV15 when QFR is 'R'. Each UNION ALL branch zeros the other two blocks, so
        ' after grouping on invno, pno1, batchno, productPos and ENTTYPE one row carries all
        ' three. Quotes in invno are doubled before being placed in the literal.
        stqrySQL = "SELECT invno, pno1, batchno, productPos,ENTTYPE, SUM(A) AS UV1, " &
                   "SUM(A1) AS UV2, SUM(A2) AS UV3, SUM(A3) AS UV4, SUM(A4) AS UV5, " &
                   "SUM(A5) AS UV6, SUM(A6) AS UV7, SUM(A7)AS UV8, SUM(A8) AS UV9, " &
                   "SUM(A9) AS UV10, SUM(A10) AS UV11, SUM(A11) AS UV12, SUM(A12) AS UV13, " &
                   "SUM(A13) AS UV14, SUM(A14) AS UV15, SUM(B) AS FUV1,SUM(B1) AS FUV2, " &
                   "SUM(B2) AS FUV3, SUM(B3) AS FUV4, SUM(B4) AS FUV5, SUM(B5) AS FUV6, " &
                   "SUM(B6) AS FUV7, SUM(B7) AS FUV8, SUM(B8) AS FUV9, SUM(B9)AS FUV10, " &
                   "SUM(B10) AS FUV11, SUM(B11) AS FUV12, SUM(B12) AS FUV13, SUM(B13) AS FUV14, " &
                   "SUM(B14) AS FUV15, SUM(C) AS RUV1, SUM(C1) AS RUV2, SUM(C2)AS RUV3, SUM(C3) AS RUV4, " &
                   "SUM(C4) AS RUV5, SUM(C5) AS RUV6, SUM(C6) AS RUV7, SUM(C7) AS RUV8, SUM(C8) AS RUV9, " &
                   "SUM(C9) AS RUV10, SUM(C10)AS RUV11, SUM(C11) AS RUV12, SUM(C12) AS RUV13, SUM(C13) " &
                   "AS RUV14, SUM(C14) AS RUV15 " &
                   "FROM (SELECT  invno, pno1, batchno, productPos,ENTTYPE, [1] AS A, [2] AS A1, [3] AS A2, " &
                   "[4] AS A3, [5] AS A4, [6] AS A5, [7] AS A6, [8] AS A7, [9] AS A8, [10] AS A9, [11] AS A10,[12] AS A11, " &
                   "[13] AS A12, [14] AS A13, [15] AS A14, 0 AS B, 0 AS B1, 0 AS B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, " &
                   "0 AS B7, 0 AS B8, 0 AS B9, 0 AS B10,0 AS B11, 0 AS B12, 0 AS B13, 0 AS B14, 0 AS C, 0 AS C1, 0 AS C2, " &
                   "0 AS C3, 0 AS C4, 0 AS C5, 0 AS C6, 0 AS C7, 0 AS C8, 0 AS C9, 0 AS C10, 0 AS C11, 0 AS C12, 0 AS C13, " &
                   "0 AS C14 From OutDetailVariety WHERE IIF(OutDetailVariety.QFR IS NULL,'Q',OutDetailVariety.QFR) = ('Q') " &
                   "AND (invno IN ('" & Replace(invno, "'", "''") & "'))" &
                   "Union All " &
                   "SELECT invno, pno1, batchno, productPos,ENTTYPE,0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, " &
                   "0 AS A6, 0 AS A7, 0 AS A8, 0 AS A9, 0 AS A10, 0 AS A11, 0 AS A12,0 AS A13, 0 AS A14, " &
                   "[1] AS B, [2] AS B1, [3] AS B2, [4] AS B3, [5] AS B4, [6] AS B5, [7] AS B6, [8] AS B7, " &
                   "[9] AS B8, [10] AS B9, [11] AS B10, [12] AS B11, [13] AS B12, [14] AS B13, [15] AS B14, " &
                   "0 AS C, 0 AS C1, 0 AS C2, 0 AS C3, 0 AS C4, 0 AS C5, 0 AS C6, 0 AS C7, 0 AS C8, 0 AS C9, " &
                   "0 AS C10, 0 AS C11,0 AS C12, 0 AS C13, 0 AS C14 FROM OutDetailVariety OutDetailVariety_2 " &
                   "WHERE (QFR = 'F') AND (invno IN ('" & Replace(invno, "'", "''") & "')) " &
                   "Union All " &
                   "SELECT invno, pno1, batchno, productPos,ENTTYPE,0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, " &
                   "0 AS A6, 0 AS A7, 0 AS A8, 0 AS A9, 0 AS A10, 0 AS A11, 0 AS A12,0 AS A13, 0 AS A14, " &
                   "0 AS B, 0 AS B1, 0 AS B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, 0 AS B7, 0 AS B8, 0 AS B9, " &
                   "0 AS B10, 0 AS B11, 0 AS B12, 0 AS B13,0 AS B14, " &
                   "[1] AS C, [2] AS C1, [3] AS C2, [4] AS C3, [5] AS C4, [6] AS C5, [7] AS C6, [8] AS C7, " &
                   "[9] AS C8, [10] AS C9, [11] AS C10, [12] AS C11, [13] AS C12,[14] AS C13, [15] AS C14 " &
                   "FROM OutDetailVariety OutDetailVariety_1 WHERE (QFR = 'R') AND (invno IN ('" & Replace(invno, "'", "''") & "'))) derivedtbl_1 " &
                   "GROUP BY invno, pno1, batchno, productPos,ENTTYPE"
        ' Both branches join the sums on productPos, batchno, pno1 and credit number. The ENTTYPE
        ' test keeps matches with 3202 for TIN or 2102 otherwise, and the IIF also keeps detail
        ' rows with no match, because a null AA.EntType is replaced by the wanted code.
        If tblname = "TIN" Then
            strSql = "select TinReturnDetail.*,AA.UV1 As UV1, AA.UV2 As UV2, AA.UV3 As UV3,AA.UV4 As UV4," &
                      "AA.UV5 As UV5,AA.UV6 As UV6,AA.UV7 As UV7,AA.UV8 As UV8,AA.UV9 As UV9,AA.UV10 As UV10, " &
                      " AA.UV11 As UV11,AA.UV12 As UV12,AA.UV13 As UV13,AA.UV14 As UV14,AA.UV15 As UV15," &
                      "AA.FUV1 As FUV1,AA.FUV2 As FUV2,AA.FUV3 As FUV3,AA.FUV4 As FUV4,AA.FUV5 As FUV5, " &
                      " AA.FUV6 As FUV6,AA.FUV7 As FUV7,AA.FUV8 As FUV8,AA.FUV9 As FUV9,AA.FUV10 As FUV10," &
                      "AA.FUV11 As FUV11,AA.FUV12 As FUV12,AA.FUV13 As FUV13,AA.FUV14 As FUV14,AA.FUV15 As FUV15, " &
                      " AA.RUV1 As RUV1,AA.RUV2 As RUV2,AA.RUV3 As RUV3,AA.RUV4 As RUV4,AA.RUV5 As RUV5," &
                      "AA.RUV6 As RUV6,AA.RUV7 As RUV7,AA.RUV8 As RUV8,AA.RUV9 As RUV9,AA.RUV10 As RUV10, " &
                      "AA.RUV11 As RUV11,AA.RUV12 As RUV12,AA.RUV13 As RUV13,AA.RUV14 As RUV14,AA.RUV15 As RUV15 " &
                      " from (TinReturnDetail LEFT JOIN (" & stqrySQL & ") AS AA ON (TinReturnDetail.productPos=AA.productPos)  AND " &
                      "(TinReturnDetail.batchno=AA.batchno) AND (TinReturnDetail.pno1=AA.pno1) AND (TinReturnDetail.Creditno=AA.INVNO)) " &
                      "where TinReturnDetail.creditno ='" & Replace(LTrim(invno), "'", "''") & "' AND IIF(AA.EntType IS NOT NULL,AA.EntType,3202)=(3202)"
            ' A static cursor gives a real RecordCount, which the row check below depends on.
            mytable99.Open(strSql, GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        Else
            strSql = "select PurReturnDetail.*,AA.UV1 As UV1, AA.UV2 As UV2, AA.UV3 As UV3,AA.UV4 As UV4," &
                      "AA.UV5 As UV5,AA.UV6 As UV6,AA.UV7 As UV7,AA.UV8 As UV8,AA.UV9 As UV9,AA.UV10 As UV10, " &
                      " AA.UV11 As UV11,AA.UV12 As UV12,AA.UV13 As UV13,AA.UV14 As UV14,AA.UV15 As UV15," &
                      "AA.FUV1 As FUV1,AA.FUV2 As FUV2,AA.FUV3 As FUV3,AA.FUV4 As FUV4,AA.FUV5 As FUV5, " &
                      " AA.FUV6 As FUV6,AA.FUV7 As FUV7,AA.FUV8 As FUV8,AA.FUV9 As FUV9,AA.FUV10 As FUV10," &
                      "AA.FUV11 As FUV11,AA.FUV12 As FUV12,AA.FUV13 As FUV13,AA.FUV14 As FUV14,AA.FUV15 As FUV15, " &
                      " AA.RUV1 As RUV1,AA.RUV2 As RUV2,AA.RUV3 As RUV3,AA.RUV4 As RUV4,AA.RUV5 As RUV5," &
                      "AA.RUV6 As RUV6,AA.RUV7 As RUV7,AA.RUV8 As RUV8,AA.RUV9 As RUV9,AA.RUV10 As RUV10, " &
                      "AA.RUV11 As RUV11,AA.RUV12 As RUV12,AA.RUV13 As RUV13,AA.RUV14 As RUV14,AA.RUV15 As RUV15 " &
                      " from (PurReturnDetail LEFT JOIN (" & stqrySQL & ") AS AA ON (PurReturnDetail.productPos=AA.productPos)  AND " &
                      "(PurReturnDetail.batchno=AA.batchno) AND (PurReturnDetail.pno1=AA.pno1) AND (PurReturnDetail.Creditno=AA.INVNO)) " &
                      "where PurReturnDetail.creditno ='" & Replace(LTrim(invno), "'", "''") & "' AND IIF(AA.EntType IS NOT NULL,AA.EntType,2102)=(2102)"
            mytable99.Open(strSql, GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        End If
        Dim retpno1 As Object
        Dim unittype As Object
        Dim tempstring As Object
        Dim taxname As Object
        Dim annexlinecount As Object
        Dim annexamttotal As Object
        Dim totalheaderlines As Object
        Dim statusn As Object
        annexlinecount = 0
        Dim i As Object
        ' The whole annex, heading included, prints only when the query opened and returned rows;
        ' otherwise nothing is printed and invoiceline comes back unchanged.
        If mytable99.State = ADODB.ObjectStateEnum.adStateOpen AndAlso mytable99.RecordCount > 0 Then
            mytable99.MoveFirst()
            annexamttotal = 0
            ' Blank spacer line before the annex, counted in both annexlinecount and ctrcnter like
            ' every line below.
            PrintLine(1, TAB(1), Chr(18) & "  ")
            annexlinecount = annexlinecount + 1
            ctrcnter = ctrcnter + 1
            ' This page-break check is repeated after each counted line. A break happens when the
            ' lines used, plus footersize, plus the two continuation lines reach pagelength, and a
            ' pagelength of 0 or less turns paging off. Example: with pagelength 66, footersize 6
            ' and ctrcnter 58, 58 + 6 + 2 = 66, so a break is taken.
            If ctrcnter + Mytable900.Fields("footersize").Value + 2 >= Mytable900.Fields("pagelength").Value And Mytable900.Fields("pagelength").Value > 0 Then
                ' Pads with blank lines up to pagelength minus 2. In the example, 66 - (58 + 2) =
                ' 6 lines bring ctrcnter to 64, and the two lines below reach 66 exactly. If
                ' ctrcnter is already past that point, the loop runs zero times.
                For i = 1 To Mytable900.Fields("pagelength").Value - (ctrcnter + 2)
                    PrintLine(1, TAB(1), Chr(18) & " ")
                    ctrcnter = ctrcnter + 1
                Next
                ' Continuation marker, e.g. "Pg: 1 Cont.. on Pg: 2" when nextpage is 1.
                PrintLine(1, TAB(50), "Pg: " & nextpage & " Cont.. on Pg: " & nextpage + 1)
                ctrcnter = ctrcnter + 1
                PrintLine(1, TAB(60), "  ")
                ctrcnter = ctrcnter + 1
                totalheaderlines = 0
                ' PageBreake4444 prints the next page's header. Its return value is taken as the
                ' number of lines that header used, and the counter restarts from it.
                totalheaderlines = PageBreake4444(invno, Mytable900.Fields("PageHeaderSize").Value, nextpage, Pcode1, invDate, 0, "")
                ctrcnter = 0
                ctrcnter = ctrcnter + totalheaderlines
                nextpage = nextpage + 1
            End If
            ' The heading sits inside an escape sequence opened with "-1" and closed with "-0" on
            ' the same line, so the mode does not carry into later text. Print leaves the line
            ' open; the next Print at TAB(4) moves to a new line because the print position is
            ' already past column 4.
            Print(1, TAB(1), Chr(15) & Chr(27) & "-1" & "Breakage/Expiry/Price Diff. & Returns" & Chr(27) & "-0")
            annexlinecount = annexlinecount + 1
            ctrcnter = ctrcnter + 1
            If ctrcnter + Mytable900.Fields("footersize").Value + 2 >= Mytable900.Fields("pagelength").Value And Mytable900.Fields("pagelength").Value > 0 Then
                For i = 1 To Mytable900.Fields("pagelength").Value - (ctrcnter + 2)
                    PrintLine(1, TAB(1), Chr(18) & " ")
                    ctrcnter = ctrcnter + 1
                Next
                PrintLine(1, TAB(50), "Pg: " & nextpage & " Cont.. on Pg: " & nextpage + 1)
                ctrcnter = ctrcnter + 1
                PrintLine(1, TAB(60), "  ")
                ctrcnter = ctrcnter + 1
                totalheaderlines = 0
                totalheaderlines = PageBreake4444(invno, Mytable900.Fields("PageHeaderSize").Value, nextpage, Pcode1, invDate, 0, "")
                ctrcnter = 0
                ctrcnter = ctrcnter + totalheaderlines
                nextpage = nextpage + 1
            End If
            ' Tab stops here (4, 25, 35, 42, 52, 60, 66, 74, 82, 90, 100) are the ones the detail
            ' rows use, so each heading sits over its values.
            Print(1, TAB(4), Chr(15) & "Product Name")
            Print(1, TAB(25), "Packing")
            ' Qty is reused as a scratch buffer: here it right-aligns heading text, and later it
            ' holds quantities and rates for the same columns.
            Qty.Value = RSet("Qty.", Len(Qty.Value))
            Print(1, TAB(35), Qty.Value)
            Print(1, TAB(42), "Batch No")
            Print(1, TAB(52), "Expiry")
            Qty.Value = RSet("RATE", Len(Qty.Value))
            Print(1, TAB(60), Qty.Value)
            Spaceinfo.Value = RSet("Scheme", Len(Spaceinfo.Value))
            Print(1, TAB(66), Spaceinfo.Value)
            TAX.Value = RSet("Dis%", Len(TAX.Value))
            Print(1, TAB(74), TAX.Value)
            TAX.Value = RSet("Tax", Len(TAX.Value))
            Print(1, TAB(82), TAX.Value)
            confPrinted.Value = RSet("AMOUNT", Len(confPrinted.Value))
            Print(1, TAB(90), confPrinted.Value)
            Spaceinfo.Value = RSet("MRP", Len(Spaceinfo.Value))
            PrintLine(1, TAB(100), Spaceinfo.Value)
            annexlinecount = annexlinecount + 1
            ctrcnter = ctrcnter + 1
            If ctrcnter + Mytable900.Fields("footersize").Value + 2 >= Mytable900.Fields("pagelength").Value And Mytable900.Fields("pagelength").Value > 0 Then
                For i = 1 To Mytable900.Fields("pagelength").Value - (ctrcnter + 2)
                    PrintLine(1, TAB(1), Chr(18) & " ")
                    ctrcnter = ctrcnter + 1
                Next
                PrintLine(1, TAB(50), "Pg: " & nextpage & " Cont.. on Pg: " & nextpage + 1)
                ctrcnter = ctrcnter + 1
                PrintLine(1, TAB(60), "  ")
                ctrcnter = ctrcnter + 1
                totalheaderlines = 0
                totalheaderlines = PageBreake4444(invno, Mytable900.Fields("PageHeaderSize").Value, nextpage, Pcode1, invDate, 0, "")
                ctrcnter = 0
                ctrcnter = ctrcnter + totalheaderlines
                nextpage = nextpage + 1
            End If
            ' One printed row per return line; the product, unit and tax plan recordsets are
            ' closed and reopened for each row.
            Do While mytable99.EOF = False
                ' The status code becomes a two-character prefix matching the legend printed after
                ' the loop, with F shown as R:. Any other code leaves statusn as it was for the
                ' previous row.
                If mytable99.Fields("status").Value = "F" Then
                    statusn = "R:"
                ElseIf mytable99.Fields("status").Value = "B" Then
                    statusn = "B:"
                ElseIf mytable99.Fields("status").Value = "E" Then
                    statusn = "E:"
                ElseIf mytable99.Fields("status").Value = "P" Then
                    statusn = "P:"
                End If
                retpno1 = mytable99.Fields("pno1").Value
                If Mytable999.State = ADODB.ObjectStateEnum.adStateOpen Then Mytable999.Close()
                ' pno1 is concatenated unquoted, as a numeric key; unit, pno and company are read
                ' from the first matching product row.
                Mytable999.Open("select * from product where pno1=" & retpno1, GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                unittype = Mytable999.Fields("unit").Value
                PCode = Mytable999.Fields("pno").Value
                Company = Mytable999.Fields("company").Value
                If mytable9998.State = ADODB.ObjectStateEnum.adStateOpen Then mytable9998.Close()
                ' unittypeselect stays empty when no unit row matches, so the pack text then has
                ' no unit suffix.
                mytable9998.Open("select * from unit where unitno=" & unittype, GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                unittypeselect = ""
                If mytable9998.RecordCount > 0 Then unittypeselect = mytable9998.Fields("subhead1").Value
                ' The name is cut to 18 characters so that, with the 2-character status prefix
                ' starting at column 4, it ends before the packing column at 25.
                Pname = Mid(RTrim(Mytable999.Fields("pname").Value), 1, 18)
                Expdate = mytable99.Fields("expdate").Value
                Pack1 = Mytable999.Fields("pack1").Value
                Pack2 = Mytable999.Fields("pack2").Value
                Rate1 = mytable99.Fields("rate1").Value
                MRP = mytable99.Fields("mrp").Value
                ' Pack text is built only when the pack setting is on; otherwise multipack keeps
                ' its earlier value. Example: pack1 10, pack2 0 and unit heading "Strips" give
                ' "10Strip"; pack1 10 and pack2 15 give "10x15Str", keeping only three unit
                ' characters to leave room for both sizes.
                If Mytable900.Fields("pack").Value = True Then
                    If Pack2 = 0 Then
                        multipack = LTrim(RTrim(Str(Pack1))) & Mid(unittypeselect, 1, 5)
                    ElseIf Pack1 = 0 Then
                        multipack = LTrim(RTrim(Str(Pack2))) & Mid(unittypeselect, 1, 5)
                    Else
                        multipack = LTrim(RTrim(Str(Pack1))) & "x" & LTrim(RTrim(Str(Pack2))) & Mid(unittypeselect, 1, 3)
                    End If
                End If
                Qty.Value = RSet(Format(MRP, "######0.00"), Len(Qty.Value))
                ' Str puts a leading space before positive numbers, hence the trims around each
                ' converted value.
                quantity = LTrim(RTrim(Str(mytable99.Fields("quantity").Value)))
                Total = Total + mytable99.Fields("quantity").Value
                ' A non-zero free quantity counts as True and is shown after the paid one, e.g. 10
                ' and 2 give "10+2". RSet into the 5-character Qty buffer keeps the leftmost
                ' characters, so 100 and 20 print as "100+2".
                If mytable99.Fields("quantityfree").Value Then
                    Qty.Value = RSet(LTrim(RTrim(Str(mytable99.Fields("quantityfree").Value))), Len(Qty.Value))
                    quantity = LTrim(RTrim(Str(mytable99.Fields("quantity").Value))) & "+" & LTrim(RTrim(Str(mytable99.Fields("quantityfree").Value)))
                    FreeTotal = FreeTotal + mytable99.Fields("quantityfree").Value
                End If
                Print(1, TAB(4), Chr(15) & statusn & Pname)
                Print(1, TAB(25), multipack)
                Qty.Value = RSet(quantity, Len(Qty.Value))
                Print(1, TAB(35), Qty.Value)
                ' The batch is cut to 9 characters to fit before the expiry column at 52; expiry
                ' prints as month and two-digit year.
                Print(1, TAB(42), Mid(mytable99.Fields("batchno").Value, 1, 9))
                Print(1, TAB(52), Format(Expdate, "MM/yy"))
                ' The rate text from DecimalUpto24Num is right-aligned in the 5-character Qty
                ' buffer, so longer text loses its rightmost characters.
                Qty.Value = RSet(DecimalUpto24Num(mytable99.Fields("rate1").Value), Len(Qty.Value))
                Print(1, TAB(60), Qty.Value)
                Spaceinfo.Value = RSet(LTrim(RTrim(mytable99.Fields("scheme").Value)), Len(Spaceinfo.Value))
                Print(1, TAB(66), Spaceinfo.Value)
                TAX.Value = " "
                TAX.Value = RSet(Format(mytable99.Fields("discountper").Value, "#######0.00"), Len(TAX.Value))
                Print(1, TAB(74), TAX.Value)
                TAX.Value = " "
                taxname = LTrim(RTrim(mytable99.Fields("taxtype").Value))
                If mytable99991.State = ADODB.ObjectStateEnum.adStateOpen Then mytable99991.Close()
                ' The tax column prefers the tax plan's printname. It falls back to the trimmed
                ' taxtype when that printname is blank, and to taxname when no plan row exists.
                ' Quotes in the name are doubled for the literal.
                mytable99991.Open("select printname from taxplan where taxname='" & Replace(taxname, "'", "''") & "'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                tempstring = taxname
                If mytable99991.RecordCount > 0 Then
                    If Len(LTrim(RTrim(mytable99991.Fields("printname").Value))) > 0 Then
                        tempstring = LTrim(RTrim(mytable99991.Fields("printname").Value))
                    Else
                        tempstring = LTrim(RTrim(mytable99.Fields("taxtype").Value))
                    End If
                End If
                ' The tax text is left-aligned and padded or cut to the 7-character Spaceinfo
                ' buffer, not the 6-character TAX buffer used for the heading.
                Spaceinfo.Value = LSet(tempstring, Len(Spaceinfo.Value))
                Print(1, TAB(82), Spaceinfo.Value)
                confPrinted.Value = RSet(Format(mytable99.Fields("amount").Value, "#######0.00"), Len(confPrinted.Value))
                Print(1, TAB(90), confPrinted.Value)
                ' annexamttotal holds the running sum of line amounts, printed as the section
                ' total.
                annexamttotal = annexamttotal + mytable99.Fields("amount").Value
                Spaceinfo.Value = RSet(Format(mytable99.Fields("mrp").Value, "####0.00"), Len(Spaceinfo.Value))
                Print(1, TAB(100), Spaceinfo.Value)
                ' A positive rate2 adds a second line. The row is still open and the print
                ' position is past column 39, so TAB(39) starts a new line and PrintLine ends it.
                ' That extra line is counted and can trigger its own page break.
                If mytable99.Fields("rate2").Value > 0 Then
                    PrintLine(1, TAB(39), "Invoice Rate = " + DecimalUpto24Num(Str(mytable99.Fields("rate2").Value)))
                    annexlinecount = annexlinecount + 1
                    ctrcnter = ctrcnter + 1
                    If ctrcnter + Mytable900.Fields("footersize").Value + 2 >= Mytable900.Fields("pagelength").Value And Mytable900.Fields("pagelength").Value > 0 Then
                        For i = 1 To Mytable900.Fields("pagelength").Value - (ctrcnter + 2)
                            PrintLine(1, TAB(1), Chr(18) & " ")
                            ctrcnter = ctrcnter + 1
                        Next
                        PrintLine(1, TAB(50), "Pg: " & nextpage & " Cont.. on Pg: " & nextpage + 1)
                        ctrcnter = ctrcnter + 1
                        PrintLine(1, TAB(60), "  ")
                        ctrcnter = ctrcnter + 1
                        totalheaderlines = 0
                        totalheaderlines = PageBreake4444(invno, Mytable900.Fields("PageHeaderSize").Value, nextpage, Pcode1, invDate, 0, "")
                        ctrcnter = 0
                        ctrcnter = ctrcnter + totalheaderlines
                        nextpage = nextpage + 1
                    End If
                End If
                ' The row line is counted after moving to the next record, even though that line
                ' is ended only by the next Print at TAB(4) or by the rate line.
                mytable99.MoveNext()
                annexlinecount = annexlinecount + 1
                ctrcnter = ctrcnter + 1
                If ctrcnter + Mytable900.Fields("footersize").Value + 2 >= Mytable900.Fields("pagelength").Value And Mytable900.Fields("pagelength").Value > 0 Then
                    For i = 1 To Mytable900.Fields("pagelength").Value - (ctrcnter + 2)
                        PrintLine(1, TAB(1), Chr(18) & " ")
                        ctrcnter = ctrcnter + 1
                    Next
                    PrintLine(1, TAB(50), "Pg: " & nextpage & " Cont.. on Pg: " & nextpage + 1)
                    ctrcnter = ctrcnter + 1
                    PrintLine(1, TAB(60), "  ")
                    ctrcnter = ctrcnter + 1
                    totalheaderlines = 0
                    totalheaderlines = PageBreake4444(invno, Mytable900.Fields("PageHeaderSize").Value, nextpage, Pcode1, invDate, 0, "")
                    ctrcnter = 0
                    ctrcnter = ctrcnter + totalheaderlines
                    nextpage = nextpage + 1
                End If
            Loop
            ' Section total from annexamttotal, right-aligned in 11 characters for column 86.
            Grandtotal.Value = RSet(Format(annexamttotal, "#######0.00"), Len(Grandtotal.Value))
            ' The legend and total share one line inside the same "-1"/"-0" escape pair as the
            ' heading; the prefixes listed match the status codes mapped in the loop.
            Print(1, TAB(1), Chr(15) & Chr(27) & "-1" & "R:=>Sale Return  B:=>Breakage  E:=>Expired  P:=>Price Diff.   Total:=", TAB(86), Grandtotal.Value & Chr(27) & "-0")
            annexlinecount = annexlinecount + 1
            ctrcnter = ctrcnter + 1
            If ctrcnter + Mytable900.Fields("footersize").Value + 2 >= Mytable900.Fields("pagelength").Value And Mytable900.Fields("pagelength").Value > 0 Then
                For i = 1 To Mytable900.Fields("pagelength").Value - (ctrcnter + 2)
                    PrintLine(1, TAB(1), Chr(18) & " ")
                    ctrcnter = ctrcnter + 1
                Next
                PrintLine(1, TAB(50), "Pg: " & nextpage & " Cont.. on Pg: " & nextpage + 1)
                ctrcnter = ctrcnter + 1
                PrintLine(1, TAB(60), "  ")
                ctrcnter = ctrcnter + 1
                totalheaderlines = 0
                totalheaderlines = PageBreake4444(invno, Mytable900.Fields("PageHeaderSize").Value, nextpage, Pcode1, invDate, 0, "")
                ctrcnter = 0
                ctrcnter = ctrcnter + totalheaderlines
                nextpage = nextpage + 1
            End If
        End If
        ' All four recordsets are closed whether or not the annex printed; the State checks skip
        ' any that never opened.
        If mytable99.State = ADODB.ObjectStateEnum.adStateOpen Then mytable99.Close()
        If Mytable999.State = ADODB.ObjectStateEnum.adStateOpen Then Mytable999.Close()
        If mytable9998.State = ADODB.ObjectStateEnum.adStateOpen Then mytable9998.Close()
        If mytable99991.State = ADODB.ObjectStateEnum.adStateOpen Then mytable99991.Close()
        ' Returns the line count for the current page; after a break it counts from the new
        ' header's lines.
        RG_PurDetailPrint4444 = ctrcnter
    End Function
End Module
