' Prints the detail lines of a purchase return, or of a TinReturnDetail credit when tblname is
' "TIN", to output file 1 as fixed-column text, laid out by one distributionparameter row. The row
' lookup joins each detail line with quantities from OutDetailVariety, pivoted into paid (UV),
' free (FUV) and R-group (RUV) columns. Output runs in this order: header padding, an optional
' text line, the column header, one line per detail row, a totals line, the footer from
' FooterDosGeneralCustom_Extra, and footer padding. The counter nl25 tracks lines on the current
' page. After each output step the same page-break block pads the page, prints a continuation note
' and calls PageBreake4444, then resets nl25 to that call's header line count. The final count is
' returned so the caller can keep placing lines.
Imports ADODB
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Data.SqlClient
Imports zxing
Imports AlneLor.ImportData
Imports zxing.common
Imports Microsoft.VisualBasic.Compatibility
Partial Module pmsModDos2
    ''' <summary>
    ''' invno is the credit number matched against creditno, and invoiceline is the number of lines
    ''' already used on the current page. nextpage is the current page number; it is ByVal, so the
    ''' increments made on page breaks stay local. The result is the line count on the current page
    ''' after the footer, or invoiceline when there are no detail rows.
    ''' </summary>
    Public Function RG_PurReturn4444Custom(ByVal invno As String, ByVal nextpage As Short, ByVal Pcode1 As Integer, ByVal invDate As Date, ByVal invoiceline As Short, ByVal RecordNamePrintdistpara As String, ByVal MyTempSale As ADODB.Recordset, ByVal tblname As String)

        ' Any runtime error moves on to the next statement. A failed read or lookup leaves its
        ' target variable unchanged and printing goes on, so a variable can still hold a value
        ' from an earlier detail row.
        On Error Resume Next
        Dim rs120 As New ADODB.Recordset
        Dim rs12 As New ADODB.Recordset
        Dim rsTaxPrint As New ADODB.Recordset
        ' Assigning to a FixedLengthString pads or cuts the text to the declared width. RSet(text,
        ' Len(x.Value)) right-aligns within that width and keeps only the leftmost characters of
        ' longer text. For example, Format(12.5, "######0.00") gives "12.50", and RSet into the
        ' 7-wide qtystr gives "  12.50".
        Dim qtystr As New VB6.FixedLengthString(7), ratestr As New VB6.FixedLengthString(10)
        Dim vsdate As New VB6.FixedLengthString(9), mrpstr As New VB6.FixedLengthString(6)
        Dim qtystr1 As New VB6.FixedLengthString(5), netratestr As New VB6.FixedLengthString(11)
        Dim amountstr As New VB6.FixedLengthString(11), tqtystr As New VB6.FixedLengthString(13)
        ' item and itemstr hold one row's (print column, text) pairs at indexes 1 to k1. arrItem
        ' and arrItemHead are filled with the header column positions by ProdColumnHeaderCustom.
        ' itrn and itran hold the totals-line pairs at indexes 1 to noi1.
        Dim arrItem(0 To 20) As Short, arrItemHead(0 To 20) As String, item(0 To 20) As Short, itemstr(0 To 20) As String, itrn(0 To 10) As Short, itran(0 To 10) As String
        Dim rsUnitName As New ADODB.Recordset
        Dim Str4 As String, strpackval1 As String
        Dim prodlength, mfglength, packlength, batchlength As Short
        Dim Myrs6 As New ADODB.Recordset
        Dim rsinvprintQu As New ADODB.Recordset
        Dim extraHead() As String, extraAmt1() As Double, extraAmt2() As Double
        ' These are late-bound Object variables. Vlm and frquantity accumulate paid and free
        ' quantity totals across rows, w30 counts the detail rows printed, and nl25 is the page
        ' line counter.
        Dim nl25, r23, v30, hdrlines, colcount, rptr44, k1, w30, noi1, footlines, i31, j1, swapstr, vba1, page2pos, SaleRatePrnSize, SaleRatePrnStyle, SaleRatePrnAlign As Object
        Dim mainrate, traderate1, vsrate, Vlm, frquantity, Str3, strstatus, strsubhead1, vz1, PCO, coun, pcodeno, compname, pn1, pn2, packstr1, companyname, batchstr1 As Object
        Dim mrp1, rte1, expdt, vz10, rv1, TaxTypeKey, TaxPrintLabel, invdt, x113, netamt23, Tqty, qtystr11, batchprintlen, invd, strval1 As Object
        i31 = 0
        ' The extra-charge arrays each get a single element at index 0 and are passed unchanged to
        ' the footer routine.
        ReDim extraHead(0 To i31), extraAmt1(0 To i31), extraAmt2(0 To i31)       'Extra
        ' Starting from invoiceline makes the page-break test account for lines the caller has
        ' already printed on this page.
        nl25 = invoiceline
        w30 = 0


        ' Quotes in the record name are doubled so it stays a valid SQL literal. The recordset is
        ' opened with a static cursor (3), so RecordCount gives the real row count.
        Myrs6.Open("select * from distributionparameter WHERE recordname ='" & Replace(RecordNamePrintdistpara, "'", "''") & "'", GlobalConnection, 3, -1)
        ' Without a matching layout row nothing is printed and the function ends without setting
        ' its result.
        If Myrs6.RecordCount > 0 Then
            Myrs6.MoveFirst()
        Else
            Myrs6.Close()
            Exit Function
        End If


        ' v30 is the TAB column for the "Pg:" continuation line; a pagebreakline of 0 falls back
        ' to column 50.
        If Myrs6.Fields("pagebreakline").Value = 0 Then
            v30 = 50
        Else
            v30 = Myrs6.Fields("pagebreakline").Value
        End If

        Dim strinna As String


        ' The subquery pivots OutDetailVariety columns [1] to [15] into three groups. Rows with
        ' QFR 'Q' or null feed UV1 to UV15, 'F' rows feed FUV, and 'R' rows feed RUV. Each UNION
        ' ALL branch fills its own group and zeros the other two, so SUM grouped by invno, pno1,
        ' batchno, productPos and ENTTYPE merges the groups into one row per key. For example, a Q
        ' row with [1]=5 and an F row with [1]=1 for the same key give UV1=5 and FUV1=1.
        strinna = "SELECT invno, pno1, batchno, productPos,ENTTYPE, SUM(A) AS UV1, SUM(A1) AS UV2, SUM(A2) AS UV3, SUM(A3) AS UV4, SUM(A4) AS UV5, SUM(A5) AS UV6, SUM(A6) AS UV7, " & _
                  "SUM(A7)AS UV8, SUM(A8) AS UV9, SUM(A9) AS UV10, SUM(A10) AS UV11, SUM(A11) AS UV12, SUM(A12) AS UV13, SUM(A13) AS UV14, SUM(A14) AS UV15, " & _
                  "SUM(B) AS FUV1,SUM(B1) AS FUV2, SUM(B2) AS FUV3, SUM(B3) AS FUV4, SUM(B4) AS FUV5, SUM(B5) AS FUV6, SUM(B6) AS FUV7, SUM(B7) AS FUV8, " & _
                  "SUM(B8) AS FUV9, SUM(B9)AS FUV10, SUM(B10) AS FUV11, SUM(B11) AS FUV12, SUM(B12) AS FUV13, SUM(B13) AS FUV14, SUM(B14) AS FUV15, " & _
                  "SUM(C) AS RUV1, SUM(C1) AS RUV2, SUM(C2)AS RUV3, SUM(C3) AS RUV4, SUM(C4) AS RUV5, SUM(C5) AS RUV6, SUM(C6) AS RUV7, SUM(C7) AS RUV8, " & _
                  "SUM(C8) AS RUV9, SUM(C9) AS RUV10, SUM(C10)AS RUV11, SUM(C11) AS RUV12, SUM(C12) AS RUV13, SUM(C13) AS RUV14, SUM(C14) AS RUV15 FROM " & _
                  "(SELECT  invno, pno1, batchno, productPos,ENTTYPE, [1] AS A, [2] AS A1, [3] AS A2, [4] AS A3, [5] AS A4, [6] AS A5, [7] AS A6, [8] AS A7, [9] AS A8, [10] AS A9, [11] AS A10," & _
                  "[12] AS A11, [13] AS A12, [14] AS A13, [15] AS A14, 0 AS B, 0 AS B1, 0 AS B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, 0 AS B7, 0 AS B8, 0 AS B9, 0 AS B10," & _
                  "0 AS B11, 0 AS B12, 0 AS B13, 0 AS B14, 0 AS C, 0 AS C1, 0 AS C2, 0 AS C3, 0 AS C4, 0 AS C5, 0 AS C6, 0 AS C7, 0 AS C8, 0 AS C9, 0 AS C10, 0 AS C11, " & _
                  "0 AS C12, 0 AS C13, 0 AS C14 From OutDetailVariety WHERE IIF(OutDetailVariety.QFR IS NULL,'Q',OutDetailVariety.QFR) = ('Q') AND (invno IN ('" & Replace(invno, "'", "''") & "'))Union All " & _
                  "SELECT invno, pno1, batchno, productPos,ENTTYPE,0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, 0 AS A6, 0 AS A7, 0 AS A8, 0 AS A9, 0 AS A10, " & _
                  "0 AS A11, 0 AS A12,0 AS A13, 0 AS A14, [1] AS B, [2] AS B1, [3] AS B2, [4] AS B3, [5] AS B4, [6] AS B5, [7] AS B6, [8] AS B7, [9] AS B8, [10] AS B9, " & _
                  "[11] AS B10, [12] AS B11, [13] AS B12, [14] AS B13, [15] AS B14, 0 AS C, 0 AS C1, 0 AS C2, 0 AS C3, 0 AS C4, 0 AS C5, 0 AS C6, 0 AS C7, 0 AS C8, " & _
                  "0 AS C9, 0 AS C10, 0 AS C11,0 AS C12, 0 AS C13, 0 AS C14 FROM OutDetailVariety OutDetailVariety_2 " & _
                  "WHERE (QFR = 'F') AND (invno IN ('" & Replace(invno, "'", "''") & "')) Union All " & _
                  "SELECT invno, pno1, batchno, productPos,ENTTYPE,0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, 0 AS A6, 0 AS A7, 0 AS A8, 0 AS A9, 0 AS A10, 0" & _
                  " AS A11, 0 AS A12,0 AS A13, 0 AS A14, 0 AS B, 0 AS B1, 0 AS B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, 0 AS B7, 0 AS B8, 0 AS B9, 0 AS B10, 0 AS B11," & _
                  " 0 AS B12, 0 AS B13,0 AS B14, [1] AS C, [2] AS C1, [3] AS C2, [4] AS C3, [5] AS C4, [6] AS C5, [7] AS C6, [8] AS C7, [9] AS C8, [10] AS C9, [11] AS C10, [12] AS C11, " & _
                  "[13] AS C12,[14] AS C13, [15] AS C14 FROM OutDetailVariety OutDetailVariety_1 WHERE (QFR = 'R') AND (invno IN ('" & Replace(invno, "'", "''") & "'))) derivedtbl_1 " & _
                  "GROUP BY invno, pno1, batchno, productPos,ENTTYPE"


        ' Detail rows come from TinReturnDetail, left-joined to the pivot on position, batch,
        ' product and credit number. The IIF substitutes 3202 when no pivot row matched, so detail
        ' rows without variety data are still printed. Rows whose pivot EntType is some other
        ' value are dropped.
        If tblname = "TIN" Then
            Dim stringss As String
            stringss = "select TinReturnDetail.*,AA.UV1 As UV1, AA.UV2 As UV2, AA.UV3 As UV3,AA.UV4 As UV4,AA.UV5 As UV5,AA.UV6 As UV6,AA.UV7 As UV7,AA.UV8 As UV8,AA.UV9 As UV9,AA.UV10 As UV10," & _
                "  AA.UV11 As UV11,AA.UV12 As UV12,AA.UV13 As UV13,AA.UV14 As UV14,AA.UV15 As UV15,AA.FUV1 As FUV1,AA.FUV2 As FUV2,AA.FUV3 As FUV3,AA.FUV4 As FUV4,AA.FUV5 As FUV5," & _
                "  AA.FUV6 As FUV6,AA.FUV7 As FUV7,AA.FUV8 As FUV8,AA.FUV9 As FUV9,AA.FUV10 As FUV10,AA.FUV11 As FUV11,AA.FUV12 As FUV12,AA.FUV13 As FUV13,AA.FUV14 As FUV14,AA.FUV15 As FUV15," & _
                "  AA.RUV1 As RUV1,AA.RUV2 As RUV2,AA.RUV3 As RUV3,AA.RUV4 As RUV4,AA.RUV5 As RUV5,AA.RUV6 As RUV6,AA.RUV7 As RUV7,AA.RUV8 As RUV8,AA.RUV9 As RUV9,AA.RUV10 As RUV10," & _
                " AA.RUV11 As RUV11,AA.RUV12 As RUV12,AA.RUV13 As RUV13,AA.RUV14 As RUV14,AA.RUV15 As RUV15 " & _
                " from (TinReturnDetail LEFT JOIN (" & strinna & ") AS AA ON (TinReturnDetail.productPos=AA.productPos)  AND (TinReturnDetail.batchno=AA.batchno) AND (TinReturnDetail.pno1=AA.pno1) AND (TinReturnDetail.Creditno=AA.INVNO))" & _
                " where TinReturnDetail.creditno ='" & Replace(LTrim(invno), "'", "''") & "' AND IIF(AA.EntType IS NOT NULL,AA.EntType,3202)=(3202)"
            rsinvprintQu.Open(stringss, GlobalConnection, 3, -1)
        Else
            Dim stringss As String
            ' This branch works the same way for PurReturnDetail. The EntType kept, and the value
            ' substituted when no pivot row matches, is 2102.
            stringss = "select PurReturnDetail.*,AA.UV1 As UV1, AA.UV2 As UV2, AA.UV3 As UV3,AA.UV4 As UV4,AA.UV5 As UV5,AA.UV6 As UV6,AA.UV7 As UV7,AA.UV8 As UV8,AA.UV9 As UV9,AA.UV10 As UV10," & _
                "  AA.UV11 As UV11,AA.UV12 As UV12,AA.UV13 As UV13,AA.UV14 As UV14,AA.UV15 As UV15,AA.FUV1 As FUV1,AA.FUV2 As FUV2,AA.FUV3 As FUV3,AA.FUV4 As FUV4,AA.FUV5 As FUV5," & _
                "  AA.FUV6 As FUV6,AA.FUV7 As FUV7,AA.FUV8 As FUV8,AA.FUV9 As FUV9,AA.FUV10 As FUV10,AA.FUV11 As FUV11,AA.FUV12 As FUV12,AA.FUV13 As FUV13,AA.FUV14 As FUV14,AA.FUV15 As FUV15," & _
                "  AA.RUV1 As RUV1,AA.RUV2 As RUV2,AA.RUV3 As RUV3,AA.RUV4 As RUV4,AA.RUV5 As RUV5,AA.RUV6 As RUV6,AA.RUV7 As RUV7,AA.RUV8 As RUV8,AA.RUV9 As RUV9,AA.RUV10 As RUV10," & _
                " AA.RUV11 As RUV11,AA.RUV12 As RUV12,AA.RUV13 As RUV13,AA.RUV14 As RUV14,AA.RUV15 As RUV15 " & _
                " from (PurReturnDetail LEFT JOIN (" & strinna & ") AS AA ON (PurReturnDetail.productPos=AA.productPos)  AND (PurReturnDetail.batchno=AA.batchno) AND (PurReturnDetail.pno1=AA.pno1) AND (PurReturnDetail.Creditno=AA.INVNO))" & _
                " where PurReturnDetail.creditno ='" & Replace(LTrim(invno), "'", "''") & "' AND IIF(AA.EntType IS NOT NULL,AA.EntType,2102)=(2102)"
            rsinvprintQu.Open(stringss, GlobalConnection, 3, -1)
        End If
        ' colcount stays 0 for an empty return. Otherwise it is the number of header columns
        ' placed into arrItem, which bounds the print loops below.
        colcount = 0
        If rsinvprintQu.RecordCount > 0 Then
            colcount = ProdColumnHeaderCustom(arrItem, arrItemHead, RecordNamePrintdistpara)
        End If
        r23 = 0

        Dim rsstock As New ADODB.Recordset

        ' All printing happens inside this block. With no detail rows, only the recordsets are
        ' closed and nl25 is returned as invoiceline.
        If rsinvprintQu.State = ADODB.ObjectStateEnum.adStateOpen AndAlso rsinvprintQu.RecordCount > 0 Then
            rsinvprintQu.MoveFirst()
            ' invdt keeps the credit number of the first row; it is later handed to the footer
            ' routine.
            invdt = rsinvprintQu.Fields("creditno").Value
            invd = 0
            ' A headersize of zero or less skips the blank header-padding lines.
            If Myrs6.Fields("headersize").Value <= 0 Then
                GoTo cho123
            End If
            ' One blank line is printed per headersize unit, and each is counted on the page
            ' before the break test runs.
            For k = 1 To Myrs6.Fields("headersize").Value
                PrintLine(1, TAB(1), Chr(18) & "  ")
                r23 = r23 + 1
                nl25 = nl25 + 1
                ' A page break happens once the lines used plus footersize plus 2 reach
                ' pagelength; a pagelength of 0 disables breaks. For example, with pagelength 66,
                ' footersize 10 and nl25 54, the test is 54+10+2=66, which is at least 66. The
                ' loop then pads 66-56=10 blank lines and the two continuation lines bring nl25 to
                ' 66. After the new page header, nl25 is reset to the header's line count.
                If (nl25 + Myrs6.Fields("footersize").Value + 2) >= Myrs6.Fields("pagelength").Value And Myrs6.Fields("pagelength").Value > 0 Then
                    For ipad = 1 To Myrs6.Fields("pagelength").Value - (nl25 + 2)
                        PrintLine(1, TAB(1), Chr(18) & " ")
                        nl25 = nl25 + 1
                    Next
                    PrintLine(1, TAB(Myrs6.Fields("pagebreakline").Value), "Pg: " & nextpage & " Cont.. on Pg: " & nextpage + 1)
                    nl25 = nl25 + 1
                    PrintLine(1, TAB(v30), "  ")
                    nl25 = nl25 + 1
                    hdrlines = 0
                    ' PageBreake4444 prints the next page's header for this credit and returns how
                    ' many lines it used.
                    hdrlines = PageBreake4444(invno, Myrs6.Fields("PageHeaderSize").Value, nextpage, Pcode1, invDate, 0, "")
                    nl25 = 0
                    nl25 = nl25 + hdrlines
                    nextpage = nextpage + 1
                End If
            Next

cho123:
            ' line1 is a free text line from the layout, printed once above the product column
            ' header when it is not blank.
            If Len(LTrim(RTrim(Myrs6.Fields("line1").Value))) > 0 Then
                PrintLine(1, TAB(1), Myrs6.Fields("line1").Value)
                r23 = r23 + 1
                nl25 = nl25 + 1
                If (nl25 + Myrs6.Fields("footersize").Value + 2) >= Myrs6.Fields("pagelength").Value And Myrs6.Fields("pagelength").Value > 0 Then
                    For ipad = 1 To Myrs6.Fields("pagelength").Value - (nl25 + 2)
                        PrintLine(1, TAB(1), Chr(18) & " ")
                        nl25 = nl25 + 1
                    Next
                    PrintLine(1, TAB(v30), "Pg: " & nextpage & " Cont.. on Pg: " & nextpage + 1)
                    nl25 = nl25 + 1
                    PrintLine(1, TAB(v30), "  ")
                    nl25 = nl25 + 1
                    hdrlines = 0
                    hdrlines = PageBreake4444(invno, Myrs6.Fields("PageHeaderSize").Value, nextpage, Pcode1, invDate, 0, "")
                    nl25 = 0
                    nl25 = nl25 + hdrlines
                    nextpage = nextpage + 1
                End If
            End If

            ' A false productheader flag skips straight to the detail rows without a column
            ' header.
            If Myrs6.Fields("productheader").Value = False Then
                GoTo abc
            End If
            ' pheadertype 1 prints the text-mode column header and pheadertype 2 the graphics
            ' variant. Both return their line count, which is added to the page counters. Any
            ' other value prints no header here.
            If Myrs6.Fields("pheadertype").Value = 1 Then
                rptr44 = CreditPrintDosGeneral4444HalfPageHead_SReturn(rsinvprintQu.Fields("creditno").Value, arrItem, arrItemHead, Myrs6)
            ElseIf Myrs6.Fields("pheadertype").Value = 2 Then
                rptr44 = HalfPageHeadGraphics(rsinvprintQu.Fields("creditno").Value, arrItem, arrItemHead)
            End If
            r23 = r23 + rptr44
            nl25 = nl25 + rptr44
            If (nl25 + Myrs6.Fields("footersize").Value + 2) >= Myrs6.Fields("pagelength").Value And Myrs6.Fields("pagelength").Value > 0 Then
                For ipad = 1 To Myrs6.Fields("pagelength").Value - (nl25 + 2)
                    PrintLine(1, TAB(1), Chr(18) & " ")
                    nl25 = nl25 + 1
                Next

                PrintLine(1, TAB(v30), "Pg: " & nextpage & " Cont.. on Pg: " & nextpage + 1)
                nl25 = nl25 + 1
                PrintLine(1, TAB(v30), "  ")
                nl25 = nl25 + 1
                hdrlines = 0
                hdrlines = PageBreake4444(invno, Myrs6.Fields("PageHeaderSize").Value, nextpage, Pcode1, invDate, 0, "")
                nl25 = 0
                nl25 = nl25 + hdrlines
                nextpage = nextpage + 1
            End If

abc:

            ' Each pass builds the (column, text) pairs for one detail row, prints them on one
            ' line, then checks for a page break.
            Do While rsinvprintQu.EOF = False

                ' k1 restarts at 0, so leftover entries from the previous row above the new k1 are
                ' ignored by the loops bounded by k1.
                k1 = 0
                ' The status code is turned into a label for the short column. Any code other than
                ' F, B, E or P leaves strstatus as it was.
                If rsinvprintQu.Fields("status").Value = "F" Then
                    strstatus = "Sale Return"
                ElseIf rsinvprintQu.Fields("status").Value = "B" Then
                    strstatus = "Breakage"
                ElseIf rsinvprintQu.Fields("status").Value = "E" Then
                    strstatus = "Expired"
                ElseIf rsinvprintQu.Fields("status").Value = "P" Then
                    strstatus = "Price Diff."
                End If

                PCO = rsinvprintQu.Fields("pno1").Value
                If rs12.State = 1 Then
                    rs12.Close()
                End If
                ' The product row supplies the unit number, name, print name, manufacturer and
                ' pack sizes used below.
                rs12.Open("select * from product where pno1=" & PCO, GlobalConnection, 3, -1)
                coun = rs12.Fields("unit").Value
                pcodeno = rs12.Fields("pno").Value
                compname = rs12.Fields("company").Value
                If rs120.State = 1 Then
                    rs120.Close()
                End If
                ' The unit's subhead1 text is appended to the pack size and, optionally, to the
                ' quantity; it is empty when the unit is not found.
                rs120.Open("select * from unit where unitno=" & coun, GlobalConnection, 3, -1)
                If rs120.RecordCount > 0 Then
                    strsubhead1 = rs120.Fields("subhead1").Value
                Else
                    strsubhead1 = ""
                End If


                ' Each enabled column appends a pair with its layout position. The order in which
                ' pairs are added does not matter because they are sorted by position before
                ' printing.
                If Myrs6.Fields("short").Value = True Then

                    k1 = k1 + 1
                    item(k1) = Myrs6.Fields("shortcol").Value
                    itemstr(k1) = strstatus
                End If
                If Myrs6.Fields("sno").Value = True Then

                    k1 = k1 + 1
                    item(k1) = Myrs6.Fields("snocol").Value
                    ' The serial number is the count of rows printed so far plus one, for example
                    ' "3." on the third row.
                    itemstr(k1) = LTrim(Str(w30 + 1)) & "."
                End If

                prodlength = Myrs6.Fields("productprintsize").Value

                If Myrs6.Fields("product").Value = True Then
                    ' When the global productprintname flag is set, ProductPrintName is used
                    ' unless it is blank, in which case the product name is printed instead.
                    If Mytable328.Fields("productprintname").Value = False Then

                        k1 = k1 + 1
                        item(k1) = Myrs6.Fields("productcol").Value
                        ' The name is cut to prodlength-1 characters and padded to prodlength,
                        ' leaving at least one blank. For example, with prodlength 20, 19
                        ' characters are kept plus a space.
                        strval1 = Mid(RTrim(rs12.Fields("pname").Value), 1, prodlength - 1)
                        itemstr(k1) = AlignLeft(strval1, prodlength)
                    Else
                        If Len(RTrim(LTrim(rs12.Fields("ProductPrintName").Value))) > 0 Then

                            k1 = k1 + 1
                            item(k1) = Myrs6.Fields("productcol").Value
                            strval1 = Mid(RTrim(rs12.Fields("ProductPrintName").Value), 1, prodlength - 1)
                            itemstr(k1) = AlignLeft(strval1, prodlength)
                        Else

                            k1 = k1 + 1
                            item(k1) = Myrs6.Fields("productcol").Value
                            strval1 = Mid(RTrim(rs12.Fields("pname").Value), 1, prodlength - 1)
                            itemstr(k1) = AlignLeft(strval1, prodlength)
                        End If
                    End If
                End If


                expdt = rsinvprintQu.Fields("expdate").Value
                pn1 = rs12.Fields("pack1").Value
                pn2 = rs12.Fields("pack2").Value
                rte1 = rsinvprintQu.Fields("rate1").Value
                mrp1 = rsinvprintQu.Fields("mrp").Value
                companyname = " "

                ' The manufacturer text is cut and padded to mfgprintsize. When it is blank,
                ' companyname stays a single space.
                If Len(LTrim(RTrim(rs12.Fields("mfg").Value))) > 0 Then

                    mfglength = Myrs6.Fields("mfgprintsize").Value
                    strval1 = Mid(LTrim(RTrim(rs12.Fields("mfg").Value)), 1, mfglength)
                    companyname = AlignLeft(strval1, mfglength)
                End If

                If Myrs6.Fields("mfg").Value = True Then

                    k1 = k1 + 1
                    item(k1) = Myrs6.Fields("mfgcol").Value
                    itemstr(k1) = companyname

                End If
                ' The pack text depends on the two pack sizes. If pack2 is 0 it is pack1 plus up
                ' to 5 subhead characters, and if pack1 is 0 it is pack2 plus up to 5. If both are
                ' set it is "pack1xpack2" plus up to 3. For example, 10 and 15 with subhead "TAB"
                ' give "10x15TAB". Str adds a leading space for positive numbers, which the trims
                ' remove.
                If Myrs6.Fields("pack").Value = True Then
                    If pn2 = 0 Then
                        packstr1 = LTrim(RTrim(Str(pn1))) + Mid(strsubhead1, 1, 5)
                    Else
                        If pn1 = 0 Then
                            packstr1 = LTrim(RTrim(Str(pn2))) & Mid(strsubhead1, 1, 5)
                        Else
                            packstr1 = LTrim(RTrim(Str(pn1))) + "x" + LTrim(RTrim(Str(pn2))) & Mid(strsubhead1, 1, 3)
                        End If
                    End If
                End If
                If Myrs6.Fields("pack").Value = True Then

                    k1 = k1 + 1
                    item(k1) = Myrs6.Fields("packcol").Value
                    packlength = Myrs6.Fields("packprintsize").Value
                    strval1 = Mid(packstr1, 1, Myrs6.Fields("packprintsize").Value)
                    itemstr(k1) = AlignLeft(strval1, packlength)
                End If
                ' MRP goes into the 7-wide qtystr, right-aligned with two decimals.
                If Myrs6.Fields("mrp").Value = True Then
                    qtystr.Value = RSet(Format(mrp1, "######0.00"), Len(qtystr.Value))

                    k1 = k1 + 1
                    item(k1) = Myrs6.Fields("mrpcol").Value
                    itemstr(k1) = qtystr.Value
                End If

                ' When Multidiscount is off, batchtoprint is printed unless it is blank, in which
                ' case batchno is used; when it is on, batchno is always printed. The result is
                ' cut and padded to batchprintsize.
                batchstr1 = " "
                batchprintlen = Myrs6.Fields("batchprintsize").Value
                If Mytable328.Fields("Multidiscount").Value = False Then
                    If Len(Trim(rsinvprintQu.Fields("batchtoprint").Value)) = 0 Then
                        batchstr1 = rsinvprintQu.Fields("batchno").Value
                    Else
                        batchstr1 = rsinvprintQu.Fields("batchtoprint").Value
                    End If
                ElseIf Mytable328.Fields("Multidiscount").Value = True Then
                    batchstr1 = rsinvprintQu.Fields("batchno").Value
                End If

                If Myrs6.Fields("batch").Value = True Then

                    k1 = k1 + 1
                    item(k1) = Myrs6.Fields("batchcol").Value
                    batchlength = Myrs6.Fields("batchprintsize").Value
                    strval1 = Mid(batchstr1, 1, batchlength)

                    itemstr(k1) = AlignLeft(strval1, batchlength)
                End If

                qtystr1.Value = RSet(Format(mrp1, "######0.00"), Len(qtystr1.Value))

                qtystr11 = LTrim(RTrim(Str(rsinvprintQu.Fields("quantity").Value)))
                Tqty = Tqty + rsinvprintQu.Fields("quantity").Value

                ' The qtyfreelot value chooses the quantity layout. Modes 1 and 3 print "qty+free"
                ' in one column, and mode 3 adds the scheme. Mode 2 prints separate quantity and
                ' free columns. Modes 6, 7 and 8 print the pivoted variety quantities.
                If Myrs6.Fields("qtyfreelot").Value = 1 Or Myrs6.Fields("qtyfreelot").Value = 3 Then

                    ' ratestr is 10 wide. For example, quantity 12 and free 2 give "12+2", and in
                    ' mode 3 a scheme "10+1" makes it "12+2[10+1]", exactly 10 characters.
                    ratestr.Value = RSet(LTrim(RTrim(Str(rsinvprintQu.Fields("quantity").Value))), Len(ratestr.Value))
                    If Myrs6.Fields("qty").Value = True Then

                        k1 = k1 + 1
                        ' The qty slot is reserved here, but its text is set after the free and
                        ' scheme parts are joined. When qty is off, the empty branch below keeps
                        ' the earlier column's text from being overwritten.
                        item(k1) = Myrs6.Fields("qtycol").Value
                    End If

                    ' Only modes 1, 2 and 3 add to Vlm, the total printed on the totals line;
                    ' modes 6 to 8 leave it unchanged.
                    Vlm = Vlm + rsinvprintQu.Fields("quantity").Value

                    If rsinvprintQu.Fields("quantityfree").Value <> 0 Then
                        ratestr.Value = RSet(LTrim(ratestr.Value) & "+" & LTrim(RTrim(Str(rsinvprintQu.Fields("quantityfree").Value))), Len(ratestr.Value))
                        ' In modes 1 and 3, free quantity counts toward frquantity only when it is
                        ' non-zero and the free flag is set.
                        If Myrs6.Fields("free").Value = True Then
                            frquantity = frquantity + rsinvprintQu.Fields("quantityfree").Value
                        End If
                    End If
                    If Myrs6.Fields("qtyfreelot").Value = 3 Then
                        If rsinvprintQu.Fields("scheme").Value <> "" Then rv1 = "[" & LTrim(RTrim(rsinvprintQu.Fields("scheme").Value)) & "]" Else rv1 = " "
                        ratestr.Value = RSet(LTrim(ratestr.Value) & LTrim(RTrim(rv1)), Len(ratestr.Value))
                    End If
                    ' The qtyalign setting is L for left, C for centre, and anything else for
                    ' right, applied within the field width.
                    If UCase(LTrim(RTrim(Myrs6.Fields("qtyalign").Value))) = "L" Then
                        ratestr.Value = LSet(LTrim(RTrim(ratestr.Value)), Len(ratestr.Value))
                    ElseIf UCase(LTrim(RTrim(Myrs6.Fields("qtyalign").Value))) = "C" Then
                        ratestr.Value = AlignCentre(LTrim(RTrim(ratestr.Value)), Len(ratestr.Value))
                    Else
                        ratestr.Value = RSet(LTrim(RTrim(ratestr.Value)), Len(ratestr.Value))
                    End If
                    vz1 = " " + strsubhead1
                    If Myrs6.Fields("qty").Value = False Then
                    ElseIf Myrs6.Fields("qtywithpack").Value = False Then
                        itemstr(k1) = ratestr.Value
                    Else
                        ' With qtywithpack set, the trimmed quantity is followed by a space and
                        ' the unit subhead.
                        itemstr(k1) = LTrim(RTrim(ratestr.Value)) + vz1
                    End If
                Else
                    ' Mode 2 uses the 5-wide qtystr1 for both the quantity and the free columns,
                    ' so longer numbers keep only their leftmost characters.
                    If Myrs6.Fields("qtyfreelot").Value = 2 Then
                        qtystr1.Value = ""
                        qtystr1.Value = RSet(LTrim(RTrim(Str(rsinvprintQu.Fields("quantity").Value))), Len(qtystr1.Value))
                        If Myrs6.Fields("qty").Value = True Then

                            k1 = k1 + 1
                            item(k1) = Myrs6.Fields("qtycol").Value

                            If UCase(LTrim(RTrim(Myrs6.Fields("qtyalign").Value))) = "L" Then
                                qtystr1.Value = LSet(LTrim(RTrim(qtystr1.Value)), Len(qtystr1.Value))
                            ElseIf UCase(LTrim(RTrim(Myrs6.Fields("qtyalign").Value))) = "C" Then
                                qtystr1.Value = AlignCentre(LTrim(RTrim(qtystr1.Value)), Len(qtystr1.Value))
                            Else
                                qtystr1.Value = RSet(LTrim(RTrim(qtystr1.Value)), Len(qtystr1.Value))
                            End If
                            itemstr(k1) = qtystr1.Value
                        End If
                        Vlm = Vlm + rsinvprintQu.Fields("quantity").Value
                        If Myrs6.Fields("free").Value = True Then

                            k1 = k1 + 1
                            item(k1) = Myrs6.Fields("freecol").Value
                            qtystr1.Value = ""
                            qtystr1.Value = LTrim(RTrim(Str(rsinvprintQu.Fields("quantityfree").Value)))

                            ' Free quantity is added to frquantity whenever the free column is on,
                            ' including when it is zero.
                            frquantity = frquantity + rsinvprintQu.Fields("quantityfree").Value
                            If UCase(LTrim(RTrim(Myrs6.Fields("qtyalign").Value))) = "L" Then
                                qtystr1.Value = LSet(LTrim(RTrim(qtystr1.Value)), Len(qtystr1.Value))
                            ElseIf UCase(LTrim(RTrim(Myrs6.Fields("qtyalign").Value))) = "C" Then
                                qtystr1.Value = AlignCentre(LTrim(RTrim(qtystr1.Value)), Len(qtystr1.Value))
                            Else
                                qtystr1.Value = RSet(LTrim(RTrim(qtystr1.Value)), Len(qtystr1.Value))
                            End If
                            itemstr(k1) = qtystr1.Value
                        End If
                    Else
                        If Myrs6.Fields("qtyfreelot").Value = 6 Or Myrs6.Fields("qtyfreelot").Value = 7 Or Myrs6.Fields("qtyfreelot").Value = 8 Then
                            If rsUnitName.State = 1 Then
                                rsUnitName.Close()
                            End If
                            ' The unit names come from the product's unit through unitdetail. They
                            ' are joined with commas in the order the query returns them, and the
                            ' first two are used as unit labels in mode 8.
                            rsUnitName.Open("SELECT unitname.unitname FROM ((product LEFT JOIN Unit ON product.unit=unit.unitno) LEFT JOIN unitdetail ON unit.unitno=unitdetail.unitno)" & _
                                          "LEFT JOIN UnitName ON unitdetail.unitNameNo=UnitName.Sno WHERE pno1=" & rsinvprintQu.Fields("pno1").Value, GlobalConnection, 3, -1)
                            Str4 = ""
                            Dim Counts As Integer = 0
                            Counts = rsUnitName.RecordCount

                            If Counts > 0 Then
                                Do While rsUnitName.EOF = False
                                    strpackval1 = rsUnitName.Fields("unitname").Value

                                    If Str4 = "" Then
                                        Str4 = strpackval1
                                    Else
                                        Str4 = Str4 & "," & strpackval1
                                    End If
                                    rsUnitName.MoveNext()
                                Loop
                            End If

                            ' When no unit names are found, Str4 is empty and Split returns one
                            ' empty element, so both unit labels are empty.
                            Dim strsplit4 As String() = Split(Str4, ",") 'pass the sentence and a delimiter

                            Dim strunit1 As String = strsplit4(0)
                            Dim strunit2 As String = ""
                            If UBound(strsplit4) >= 1 Then strunit2 = strsplit4(1)

                            ' A qtysize of 13 puts the variety quantity into the 13-wide tqtystr;
                            ' any other size uses the 7-wide qtystr.
                            If Myrs6.Fields("qtysize").Value = 13 Then
                                tqtystr.Value = RSet(LTrim(RTrim(Str(rsinvprintQu.Fields("UV1").Value))), Len(tqtystr.Value))
                            Else
                                qtystr.Value = RSet(LTrim(RTrim(Str(rsinvprintQu.Fields("UV1").Value))), Len(qtystr.Value))
                            End If

                            If Myrs6.Fields("qty").Value = True Then

                                k1 = k1 + 1
                                item(k1) = Myrs6.Fields("qtycol").Value
                            End If
                            ' A second unit quantity is appended only when UV2 is non-zero. For
                            ' example, with UV1=5 and UV2=3, mode 7 gives "5/3", mode 8 with units
                            ' BOX and PCS gives "5BOX,3PCS", and mode 6 gives "5-3". When UV2 is
                            ' zero the result is just "5".
                            If rsinvprintQu.Fields("UV2").Value <> 0 Then
                                If Myrs6.Fields("qtyfreelot").Value = 7 Then
                                    qtystr.Value = RSet(LTrim(qtystr.Value) & "/" & LTrim(Str(rsinvprintQu.Fields("UV2").Value)) & "", Len(qtystr.Value))
                                ElseIf Myrs6.Fields("qtyfreelot").Value = 8 Then

                                    qtystr.Value = RSet(LTrim(qtystr.Value) & strunit1 & "," & LTrim(Str(rsinvprintQu.Fields("UV2").Value)) & strunit2 & "", Len(qtystr.Value))
                                Else
                                    qtystr.Value = RSet(LTrim(qtystr.Value) & "-" & LTrim(Str(rsinvprintQu.Fields("UV2").Value)) & "", Len(qtystr.Value))
                                End If
                            End If
                            If Myrs6.Fields("qtysize").Value = 13 Then
                                ' The 13-wide field applies the same separator rules to tqtystr in
                                ' one expression and is printed without the qtyalign step.
                                If rsinvprintQu.Fields("UV2").Value <> 0 Then tqtystr.Value = RSet(LTrim(tqtystr.Value) & IIf(Myrs6.Fields("qtyfreelot").Value = 7, "/", IIf(Myrs6.Fields("qtyfreelot").Value = 8, strunit1 & ",", "-")) & LTrim(Str(rsinvprintQu.Fields("UV2").Value)) & IIf(Myrs6.Fields("qtyfreelot").Value = 8, strunit2, ""), Len(tqtystr.Value))
                                itemstr(k1) = tqtystr.Value
                            Else
                                If UCase(LTrim(RTrim(Myrs6.Fields("qtyalign").Value))) = "L" Then
                                    qtystr.Value = LSet(LTrim(RTrim(qtystr.Value)), Len(qtystr.Value))
                                ElseIf UCase(LTrim(RTrim(Myrs6.Fields("qtyalign").Value))) = "C" Then
                                    qtystr.Value = AlignCentre(LTrim(RTrim(qtystr.Value)), Len(qtystr.Value))
                                Else
                                    qtystr.Value = RSet(LTrim(RTrim(qtystr.Value)), Len(qtystr.Value))
                                End If
                                itemstr(k1) = qtystr.Value
                            End If
                            ' The free column is built from FUV1 and FUV2 with the same separator
                            ' and width rules as the quantity column.
                            If Myrs6.Fields("free").Value = True Then
                                qtystr.Value = ""
                                If Myrs6.Fields("qtysize").Value = 13 Then
                                    tqtystr.Value = RSet(LTrim(RTrim(Str(rsinvprintQu.Fields("FUV1").Value))), Len(tqtystr.Value))
                                Else
                                    qtystr.Value = RSet(LTrim(RTrim(Str(rsinvprintQu.Fields("FUV1").Value))), Len(qtystr.Value))
                                End If

                                k1 = k1 + 1
                                item(k1) = Myrs6.Fields("freecol").Value
                                qtystr1.Value = ""

                                If rsinvprintQu.Fields("FUV2").Value <> 0 Then
                                    If Myrs6.Fields("qtyfreelot").Value = 7 Then
                                        qtystr.Value = RSet(LTrim(qtystr.Value) & "/" & LTrim(Str(rsinvprintQu.Fields("FUV2").Value)) & "", Len(qtystr.Value))
                                    ElseIf Myrs6.Fields("qtyfreelot").Value = 8 Then
                                        qtystr.Value = RSet(LTrim(qtystr.Value) & strunit1 & "," & LTrim(Str(rsinvprintQu.Fields("FUV2").Value)) & strunit2 & "", Len(qtystr.Value))
                                    Else
                                        qtystr.Value = RSet(LTrim(qtystr.Value) & "-" & LTrim(Str(rsinvprintQu.Fields("FUV2").Value)) & "", Len(qtystr.Value))
                                    End If
                                End If
                                If Myrs6.Fields("qtysize").Value = 13 Then
                                    If rsinvprintQu.Fields("FUV2").Value <> 0 Then tqtystr.Value = RSet(LTrim(tqtystr.Value) & IIf(Myrs6.Fields("qtyfreelot").Value = 7, "/", IIf(Myrs6.Fields("qtyfreelot").Value = 8, strunit1 & ",", "-")) & LTrim(Str(rsinvprintQu.Fields("FUV2").Value)) & IIf(Myrs6.Fields("qtyfreelot").Value = 8, strunit2, ""), Len(tqtystr.Value))
                                    itemstr(k1) = tqtystr.Value
                                Else
                                    If UCase(LTrim(RTrim(Myrs6.Fields("qtyalign").Value))) = "L" Then
                                        qtystr.Value = LSet(LTrim(RTrim(qtystr.Value)), Len(qtystr.Value))
                                    ElseIf UCase(LTrim(RTrim(Myrs6.Fields("qtyalign").Value))) = "C" Then
                                        qtystr.Value = AlignCentre(LTrim(RTrim(qtystr.Value)), Len(qtystr.Value))
                                    Else
                                        qtystr.Value = RSet(LTrim(RTrim(qtystr.Value)), Len(qtystr.Value))
                                    End If
                                    itemstr(k1) = qtystr.Value
                                End If
                            End If
                        End If

                    End If

                End If
                ' The discount column is always added at discountratecol, with no enable flag, as
                ' a 6-wide right-aligned "#0.00" value.
                mrpstr.Value = RSet(Format(rsinvprintQu.Fields("discountper").Value, "#0.00"), Len(mrpstr.Value))
                k1 = k1 + 1
                item(k1) = Myrs6.Fields("discountratecol").Value
                itemstr(k1) = mrpstr.Value

                TaxTypeKey = LTrim(RTrim(rsinvprintQu.Fields("taxtype").Value))
                If rsTaxPrint.State = 1 Then
                    rsTaxPrint.Close()
                End If
                ' The tax text is the taxplan print name when it is not blank, otherwise the row's
                ' taxtype, as it is when no taxplan row matches.
                rsTaxPrint.Open("select printname from taxplan where taxname='" & Replace(TaxTypeKey, "'", "''") & "'", GlobalConnection, 3, -1)
                TaxPrintLabel = TaxTypeKey
                If rsTaxPrint.RecordCount > 0 Then
                    If Len(LTrim(RTrim(rsTaxPrint.Fields("printname").Value))) > 0 Then
                        TaxPrintLabel = LTrim(RTrim(rsTaxPrint.Fields("printname").Value))
                    Else
                        TaxPrintLabel = LTrim(RTrim(rsinvprintQu.Fields("taxtype").Value))
                    End If
                End If

                If Myrs6.Fields("taxrate").Value = True Then

                    k1 = k1 + 1
                    item(k1) = Myrs6.Fields("taxratecol").Value
                    ' The tax label is fitted to taxprintsize and aligned by taxalign through
                    ' ItemAlignSize.
                    itemstr(k1) = ItemAlignSize(TaxPrintLabel, Myrs6.Fields("taxprintsize").Value, Myrs6.Fields("taxalign").Value)
                End If

                ' A non-blank scheme is shown in square brackets in the leakage column; otherwise
                ' a single space is shown.
                If rsinvprintQu.Fields("scheme").Value <> "" Then

                    rv1 = "[" & LTrim(RTrim(rsinvprintQu.Fields("scheme").Value)) & "]"
                Else
                    rv1 = " "
                End If

                If Myrs6.Fields("leakage").Value = True Then

                    k1 = k1 + 1
                    item(k1) = Myrs6.Fields("leakagecol").Value
                    itemstr(k1) = rv1
                End If
                If Myrs6.Fields("expdate").Value = True Then
                    ' The expiry date is formatted with the layout's own format string, with
                    ' trailing blanks removed.
                    vz10 = Format(expdt, RTrim(Myrs6.Fields("expdateformat").Value))

                    k1 = k1 + 1
                    item(k1) = Myrs6.Fields("expdatecol").Value
                    itemstr(k1) = vz10
                End If

                ' The amount goes into the 9-wide vsdate, so "1234.50" becomes "  1234.50". A
                ' longer value keeps only its leftmost 9 characters.
                vsdate.Value = RSet(Format(rsinvprintQu.Fields("amount").Value, "########0.00"), Len(vsdate.Value))

                If Myrs6.Fields("amountrate").Value = True Then

                    k1 = k1 + 1
                    item(k1) = Myrs6.Fields("amountratecol").Value
                    itemstr(k1) = vsdate.Value
                End If

                ' x113 and netamt23 accumulate the gross and net amounts across all rows.
                x113 = x113 + rsinvprintQu.Fields("amount").Value

                qtystr.Value = ""
                qtystr.Value = RSet(Format(rsinvprintQu.Fields("netrate").Value, "########0.00"), Len(qtystr.Value))
                If Myrs6.Fields("netsalerate").Value = True Then

                    k1 = k1 + 1
                    item(k1) = Myrs6.Fields("netsaleratecol").Value
                    itemstr(k1) = qtystr.Value
                End If

                vsdate.Value = RSet(Format(rsinvprintQu.Fields("netamount").Value, "########0.00"), Len(vsdate.Value))
                If Myrs6.Fields("netsaleamount").Value = True Then

                    k1 = k1 + 1
                    item(k1) = Myrs6.Fields("netsaleamountcol").Value
                    itemstr(k1) = vsdate.Value
                End If

                netamt23 = netamt23 + rsinvprintQu.Fields("netamount").Value
                ' The trade rate is read from stock for this product and batch; it is 0 when no
                ' stock row matches.
                If Myrs6.Fields("traderate").Value = True Then

                    k1 = k1 + 1
                    item(k1) = Myrs6.Fields("traderatecol").Value
                    If rsstock.State = 1 Then
                        rsstock.Close()
                    End If
                    rsstock.Open("select traderate from stock where pno1=" & rsinvprintQu.Fields("pno1").Value & " and batchno='" & Replace(rsinvprintQu.Fields("batchno").Value & "", "'", "''") & "'", GlobalConnection, 3, -1)
                    traderate1 = 0
                    If rsstock.RecordCount > 0 Then
                        traderate1 = DecimalUpto24Num(rsstock.Fields("traderate").Value)
                    End If

                    qtystr.Value = RSet(traderate1, Len(qtystr.Value))
                    itemstr(k1) = qtystr.Value
                End If

                If Myrs6.Fields("salerate").Value = True Then


                    k1 = k1 + 1
                    item(k1) = Myrs6.Fields("saleratecol").Value
                    ' SaleRatePrnSize is fixed at 7, so the sale rate goes into the 7-character qtystr,
                    ' right-aligned.
                    SaleRatePrnStyle = 1
                    SaleRatePrnSize = 7
                    SaleRatePrnAlign = "L"
                    ' The sale rate comes from the row's rate1, trimmed after Str, and is passed
                    ' through DecimalUpto24Num before being right-aligned.
                    mainrate = DecimalUpto24Num(LTrim(RTrim(Str(rsinvprintQu.Fields("rate1").Value))))

                    If SaleRatePrnSize <= 5 Then
                        qtystr1.Value = RSet(mainrate, Len(qtystr1.Value))
                        itemstr(k1) = qtystr1.Value
                    ElseIf SaleRatePrnSize <= 6 Then
                        mrpstr.Value = RSet(mainrate, Len(mrpstr.Value))
                        itemstr(k1) = mrpstr.Value
                    ElseIf SaleRatePrnSize <= 7 Then
                        qtystr.Value = RSet(mainrate, Len(qtystr.Value))
                        itemstr(k1) = qtystr.Value
                    ElseIf SaleRatePrnSize <= 8 Then
                        vsrate = RSet(mainrate, Len(vsrate))
                        itemstr(k1) = vsrate
                    ElseIf SaleRatePrnSize <= 9 Then
                        vsdate.Value = RSet(mainrate, Len(vsdate.Value))
                        itemstr(k1) = vsdate.Value
                    Else
                        amountstr.Value = mainrate
                        If UCase(SaleRatePrnAlign) = "L" Then
                            amountstr.Value = LSet(amountstr.Value, Len(amountstr.Value))
                        ElseIf UCase(SaleRatePrnAlign) = "R" Then
                            amountstr.Value = RSet(amountstr.Value, Len(amountstr.Value))
                        ElseIf UCase(SaleRatePrnAlign) = "C" Then
                            amountstr.Value = AlignCentre(amountstr.Value, Len(amountstr.Value))
                        End If
                        itemstr(k1) = amountstr.Value
                    End If
                End If
                ' This sorts the pairs by column, comparing each entry with every earlier one and
                ' swapping when the later column is smaller. For example, columns 40, 5, 20 become
                ' 5, 40, 20 at i=2, then 5, 20, 40 at i=3. Print's TAB then moves left to right
                ' across the line.
                For i = 1 To k1
                    For j = 1 To (i - 1)
                        If item(i) < item(j) Then
                            j1 = item(i)
                            item(i) = item(j)
                            item(j) = j1

                            swapstr = itemstr(i)
                            itemstr(i) = itemstr(j)
                            itemstr(j) = swapstr
                        End If
                    Next j
                Next i
                ' PrintStyle is called before each detail line and before the totals line.
                Call PrintStyle()
                ' Only pairs whose column appears among the colcount header positions are printed,
                ' in header order, and the first matching pair wins. vba1 records where the last
                ' printed text ends.
                For i = 1 To colcount
                    For jcol = 1 To k1
                        If arrItem(i) = item(jcol) Then
                            If Myrs6.Fields("hline").Value = False Then
                                ' Print writes no line end. The next row's first TAB to a column
                                ' left of the current position starts a new output line.
                                Print(1, TAB(arrItem(i)), itemstr(jcol))
                            Else
                                Print(1, TAB(arrItem(i)), "|" & itemstr(jcol))
                            End If
                            vba1 = arrItem(i) + Len(itemstr(jcol)) + 1
                            Exit For
                        End If
                    Next jcol
                Next i
                ' With hline set, a closing bar is printed just after the last column's text.
                If Myrs6.Fields("hline").Value = False Then
                Else
                    Print(1, TAB(vba1), "|")
                End If
                ' With page2 set, the same row is printed again on the same line, shifted right by
                ' page2pos.
                If Myrs6.Fields("page2").Value = True Then
                    page2pos = Myrs6.Fields("page2pos").Value
                    For i = 1 To colcount
                        For jcol = 1 To k1
                            If arrItem(i) = item(jcol) Then
                                If Myrs6.Fields("hline").Value = False Then
                                    Print(1, TAB(page2pos + arrItem(i)), itemstr(jcol))
                                Else
                                    Print(1, TAB(page2pos + arrItem(i)), "|" & itemstr(jcol))
                                End If
                                vba1 = page2pos + arrItem(i) + Len(itemstr(jcol)) + 1
                                Exit For
                            End If
                        Next jcol
                    Next i
                    If Myrs6.Fields("hline").Value = False Then
                    Else
                        Print(1, TAB(vba1), "|")
                    End If
                End If
                ' w30 is advanced before the move, so the next row's serial number and the final
                ' item count both come from it.
                w30 = w30 + 1
                rsinvprintQu.MoveNext()

                ' Each detail row counts as one line on the page and is followed by the usual
                ' page-break test.
                r23 = r23 + 1
                nl25 = nl25 + 1
                If (nl25 + Myrs6.Fields("footersize").Value + 2) >= Myrs6.Fields("pagelength").Value And Myrs6.Fields("pagelength").Value > 0 Then
                    For ipad = 1 To Myrs6.Fields("pagelength").Value - (nl25 + 2)
                        PrintLine(1, TAB(1), Chr(18) & " ")
                        nl25 = nl25 + 1
                    Next
                    PrintLine(1, TAB(v30), "Pg: " & nextpage & " Cont.. on Pg: " & nextpage + 1)
                    nl25 = nl25 + 1
                    PrintLine(1, TAB(v30), "  ")
                    nl25 = nl25 + 1
                    hdrlines = 0
                    hdrlines = PageBreake4444(invno, Myrs6.Fields("PageHeaderSize").Value, nextpage, Pcode1, invDate, 0, "")
                    nl25 = 0
                    nl25 = nl25 + hdrlines
                    nextpage = nextpage + 1
                End If

            Loop


            ' Totals line: item-count label with the row count and total quantity in the qty column.
            ' The free total is added to the quantity total, or takes the qty column when that is off.
            noi1 = 0
            ' The item-count label is followed by the number of rows printed. For example,
            ' "Items:" with 12 rows gives "Items: 12".
            If Len(LTrim(RTrim(Myrs6.Fields("noofitemprint").Value))) > 0 Then
                noi1 = noi1 + 1
                itrn(noi1) = Myrs6.Fields("noofitemcol").Value
                itran(noi1) = Myrs6.Fields("noofitemprint").Value + " " + LTrim(Str(w30))

            End If
            If Myrs6.Fields("totalqty").Value = True Then
                ' Str(Vlm) keeps a leading space for positive totals before alignment in the
                ' 10-wide ratestr.
                ratestr.Value = RSet(Str(Vlm), Len(ratestr.Value))
                noi1 = noi1 + 1
                itrn(noi1) = Myrs6.Fields("qtycol").Value
                If UCase(LTrim(RTrim(Myrs6.Fields("qtyalign").Value))) = "L" Then
                    ratestr.Value = LSet(Str(Vlm), Len(ratestr.Value))
                    itran(noi1) = ratestr.Value
                ElseIf UCase(LTrim(RTrim(Myrs6.Fields("qtyalign").Value))) = "C" Then

                    itran(noi1) = AlignCentre(LTrim(RTrim(ratestr.Value)), Len(ratestr.Value))
                Else
                    itran(noi1) = ratestr.Value
                End If
            End If
            If Myrs6.Fields("totalfree").Value = True Then
                If Myrs6.Fields("totalqty").Value = True Then
                    ' When totalqty is on, noi1 is not advanced, so the combined figure replaces
                    ' the quantity-only text in the same slot. For example, Vlm 120 and frquantity
                    ' 10 print 130.
                    Str3 = Vlm + frquantity
                Else
                    noi1 = noi1 + 1
                    itrn(noi1) = Myrs6.Fields("qtycol").Value
                    Str3 = frquantity
                End If


                ratestr.Value = RSet(Str(Str3), Len(ratestr.Value))
                If UCase(LTrim(RTrim(Myrs6.Fields("qtyalign").Value))) = "L" Then
                    ratestr.Value = LSet(Str(Str3), Len(ratestr.Value))
                    itran(noi1) = ratestr.Value
                ElseIf UCase(LTrim(RTrim(Myrs6.Fields("qtyalign").Value))) = "C" Then

                    itran(noi1) = AlignCentre(LTrim(RTrim(ratestr.Value)), Len(ratestr.Value))
                Else
                    ratestr.Value = RSet(Str(Str3), Len(ratestr.Value))
                    itran(noi1) = ratestr.Value
                End If
            End If

            ' Orders the totals entries by column so TAB moves rightward. At most two entries are
            ' added above, and for two the ti=2 pass swaps them when the first column is greater.
            For ti = 1 To noi1
                For tj = 1 To (noi1 - 1)
                    If itrn(tj) > itrn(ti) Then
                        j1 = itrn(ti)
                        itrn(ti) = itrn(tj)
                        itrn(tj) = j1

                        swapstr = itran(ti)
                        itran(ti) = itran(tj)
                        itran(tj) = swapstr
                    End If
                Next tj
            Next ti
            If noi1 > 0 Then
                Call PrintStyle()
            End If
            ' All totals entries are printed on one line at their own columns.
            For ti = 1 To noi1
                Print(1, TAB(itrn(ti)), itran(ti))
            Next ti

            ' The totals line is counted on the page only when at least one entry was printed.
            If noi1 > 0 Then
                r23 = r23 + 1
                nl25 = nl25 + 1
            End If

            If (nl25 + Myrs6.Fields("footersize").Value + 2) >= Myrs6.Fields("pagelength").Value And Myrs6.Fields("pagelength").Value > 0 Then
                For ipad = 1 To Myrs6.Fields("pagelength").Value - (nl25 + 2)
                    PrintLine(1, TAB(1), Chr(18) & " ")
                    nl25 = nl25 + 1
                Next
                PrintLine(1, TAB(v30), "Pg: " & nextpage & " Cont.. on Pg: " & nextpage + 1)
                nl25 = nl25 + 1
                PrintLine(1, TAB(v30), "  ")
                nl25 = nl25 + 1
                hdrlines = 0
                hdrlines = PageBreake4444(invno, Myrs6.Fields("PageHeaderSize").Value, nextpage, Pcode1, invDate, 0, "")
                nl25 = 0
                nl25 = nl25 + hdrlines
                nextpage = nextpage + 1
            End If

            Dim GrossAmt() As Single
            Dim TaxAmt1() As Single
            Dim NetAmt() As Single

            ReDim GrossAmt(0 To 0)
            ReDim TaxAmt1(0 To 0)
            ReDim NetAmt(0 To 0)


            ' The footer routine gets single-element zero arrays, zero amounts, the credit number,
            ' MyTempSale and the layout row. It returns the number of lines it printed.
            footlines = FooterDosGeneralCustom_Extra(extraHead, extraAmt1, extraAmt2, invdt, GrossAmt, TaxAmt1, NetAmt, 0, 0, 0, MyTempSale, Myrs6)

            r23 = r23 + footlines
            nl25 = nl25 + footlines

            ' Adding the footer's lines may fill the page, so the page-break test runs again here.
            If (nl25 + Myrs6.Fields("footersize").Value + 2) >= Myrs6.Fields("pagelength").Value And Myrs6.Fields("pagelength").Value > 0 Then
                For ipad = 1 To Myrs6.Fields("pagelength").Value - (nl25 + 2)
                    PrintLine(1, TAB(1), Chr(18) & " ")
                    nl25 = nl25 + 1
                Next
                PrintLine(1, TAB(Myrs6.Fields("pagebreakline").Value), "Pg: " & nextpage & " Cont.. on Pg: " & nextpage + 1)
                nl25 = nl25 + 1
                PrintLine(1, TAB(v30), "  ")
                nl25 = nl25 + 1
                hdrlines = 0
                hdrlines = PageBreake4444(invno, Myrs6.Fields("PageHeaderSize").Value, nextpage, Pcode1, invDate, 0, "")
                nl25 = 0
                nl25 = nl25 + hdrlines
                nextpage = nextpage + 1
            End If

            ' A footersize of zero or less skips padding the footer area.
            If Myrs6.Fields("footersize").Value <= 0 Then
                GoTo FooterPadEnd
            End If
            ' The footer area is padded to footersize with blank lines. For example, footersize 8
            ' with 5 footer lines adds 3, and a footer longer than footersize adds none.
            For k = 1 To Myrs6.Fields("footersize").Value - footlines
                PrintLine(1, TAB(1), Chr(18) & "  ")
                r23 = r23 + 1
                nl25 = nl25 + 1
                If (nl25 + Myrs6.Fields("footersize").Value + 2) >= Myrs6.Fields("pagelength").Value And Myrs6.Fields("pagelength").Value > 0 Then
                    For ipad = 1 To Myrs6.Fields("pagelength").Value - (nl25 + 2)
                        PrintLine(1, TAB(1), Chr(18) & " ")
                        nl25 = nl25 + 1
                    Next
                    PrintLine(1, TAB(Myrs6.Fields("pagebreakline").Value), "Pg: " & nextpage & " Cont.. on Pg: " & nextpage + 1)
                    nl25 = nl25 + 1
                    PrintLine(1, TAB(v30), "  ")
                    nl25 = nl25 + 1
                    hdrlines = 0
                    hdrlines = PageBreake4444(invno, Myrs6.Fields("PageHeaderSize").Value, nextpage, Pcode1, invDate, 0, "")
                    nl25 = 0
                    nl25 = nl25 + hdrlines
                    nextpage = nextpage + 1
                End If
            Next
FooterPadEnd:
        End If
        ' All recordsets are closed whether or not detail rows were printed; the per-row lookups
        ' are closed only if they were opened.
        Myrs6.Close()
        rsinvprintQu.Close()
        If rs12.State = 1 Then rs12.Close()
        If rs120.State = 1 Then rs120.Close()
        If rsTaxPrint.State = 1 Then rsTaxPrint.Close()
        If rsUnitName.State = 1 Then rsUnitName.Close()
        If rsstock.State = 1 Then rsstock.Close()
        ' The caller receives the line count on the current page, which it can pass back as
        ' invoiceline for further output.
        RG_PurReturn4444Custom = nl25
    End Function
End Module
