' Prints an invoice's HSN-wise tax summary as fixed-column text to file number 1, between two
' 80-dash rules. The one function reads label settings from Mytable901 and prints a header row. It
' then queries the invoice's sale lines joined to temp4 and product, and groups consecutive lines
' into one printed row per pack code and GST rate. Each group's totals build up and are printed
' when the group changes, and the last group is printed after the loop. The returned count starts
' at 3 and grows by one for each printed group row.
Imports System.Data.SqlClient
Imports Microsoft.Office.Interop
Imports System.Drawing.Printing
Imports System.Windows.Forms
Imports System.Drawing.Drawing2D
Imports System.Math
Imports Microsoft.VisualBasic.Compatibility.VB6

Partial Module PmsModDos1

    Function RG_Invoice_HSNSummary(ByRef invno_ As String, ByRef recnm_ As String, ByRef d3 As Short)
        ' Under On Error Resume Next, a failing field read, query or print is passed over and the
        ' function carries on with the values it already has.
        On Error Resume Next
        Dim strVat_str, strTaxableAmt_str, strCgstAmt_Str, strsgstAmt_str, strigstAmt_str
        Dim strBottomLine
        Dim HsnRowsAdded

        strVat_str = "HSN"
        strTaxableAmt_str = "TAXABLE AMT"
        strCgstAmt_Str = "CGST"
        strsgstAmt_str = "SGST"
        strigstAmt_str = "IGST"

        ' Each header label keeps its default unless its flag in Mytable901 is True, in which case
        ' the matching PRINTNAME field supplies the text.
        If Mytable901.Fields("PRODUCT_HSN").Value = True Then
            strVat_str = Mytable901.Fields("PRODUCT_HSN_PRINTNAME").Value
        End If

        If Mytable901.Fields("TAXABLE_AMT").Value = True Then
            strTaxableAmt_str = Mytable901.Fields("TAXABLE_AMT_PRINTNAME").Value
        End If

        If Mytable901.Fields("CGST_TAX").Value = True Then
            strCgstAmt_Str = Mytable901.Fields("CGST_TAX_PRINTNAME").Value
        End If

        If Mytable901.Fields("SGST_TAX").Value = True Then
            strsgstAmt_str = Mytable901.Fields("SGST_TAX_PRINTNAME").Value
        End If

        If Mytable901.Fields("IGST_TAX").Value = True Then
            strigstAmt_str = Mytable901.Fields("IGST_TAX_PRINTNAME").Value
        End If

        Dim field_page_width As Object

        ' HSN codes are cut to this many characters. The default of 4 is replaced only by a print
        ' size that is not null, not empty and numerically above zero, so "0" or "abc" keep 4.
        field_page_width = 4
        If (Not IsDBNull(Mytable901.Fields("PRODUCT_HSN_PRINTSIZE").Value) AndAlso Mytable901.Fields("PRODUCT_HSN_PRINTSIZE").Value <> "") Then
            If Val(Mytable901.Fields("PRODUCT_HSN_PRINTSIZE").Value) > 0 Then
                field_page_width = Mytable901.Fields("PRODUCT_HSN_PRINTSIZE").Value
            End If
        End If
        Dim field_page_collen As Object
        Dim str2

        ' ESC ! with a zero argument resets the printer's print mode before and after the rule, so
        ' the 80 dashes print in normal width.
        strBottomLine = Chr(27) & "!" & Chr(0) & New String("-"c, 80) & Chr(27) & "!" & Chr(0)
        ' Print does not end the line. A TAB to a column left of the current position moves to the
        ' next line, which is how each row here starts on a fresh line.
        Print(1, TAB(0), strBottomLine)

        ' The header and every data row share one layout: HSN at 2, QTY at 12 (5 wide), taxable at
        ' 18 (11 wide), rate at 29 (5 wide), then CGST at 35, SGST at 46, IGST at 57 and total tax
        ' at 68, each tax cell 10 wide, so a row ends at column 78 inside the 80-dash rule.
        field_page_collen = 2
        Dim strTaxAmtCell As New FixedLengthString(10)
        Dim strQtyRateCell As New FixedLengthString(5)
        Dim strTaxableCell As New FixedLengthString(11)
        strBottomLine = Chr(27) & "!" & Chr(0) + strVat_str

        Print(1, TAB(field_page_collen), strBottomLine)
        field_page_collen = field_page_collen + 10

        ' RSet right-aligns text in the cell width and cuts longer text, so a print name longer
        ' than 10 characters loses its tail in a tax column.
        strQtyRateCell.Value = RSet("QTY", Len(strQtyRateCell.Value))
        Print(1, TAB(field_page_collen), strQtyRateCell.Value)
        strTaxableCell.Value = RSet(strTaxableAmt_str, Len(strTaxableCell.Value))

        field_page_collen = field_page_collen + 6
        Print(1, TAB(field_page_collen), strTaxableCell.Value)
        strQtyRateCell.Value = RSet("RATE", Len(strQtyRateCell.Value))

        field_page_collen = field_page_collen + 11
        Print(1, TAB(field_page_collen), strQtyRateCell.Value)

        strTaxAmtCell.Value = ""
        strTaxAmtCell.Value = RSet(strCgstAmt_Str, Len(strTaxAmtCell.Value))
        field_page_collen = field_page_collen + 6
        Print(1, TAB(field_page_collen), strTaxAmtCell.Value)
        strTaxAmtCell.Value = ""
        strTaxAmtCell.Value = RSet(strsgstAmt_str, Len(strTaxAmtCell.Value))
        field_page_collen = field_page_collen + 11

        Print(1, TAB(field_page_collen), strTaxAmtCell.Value)
        strTaxAmtCell.Value = ""
        strTaxAmtCell.Value = RSet(strigstAmt_str, Len(strTaxAmtCell.Value))
        field_page_collen = field_page_collen + 11

        Print(1, TAB(field_page_collen), strTaxAmtCell.Value)
        strTaxAmtCell.Value = ""
        strTaxAmtCell.Value = RSet("TOTAL TAX", Len(strTaxAmtCell.Value))
        ' The ESC ! 0 after the last cell leaves the printer in normal mode at the end of the row.
        strBottomLine = strTaxAmtCell.Value & Chr(27) & "!" & Chr(0)
        field_page_collen = field_page_collen + 11
        Print(1, TAB(field_page_collen), strBottomLine)

        strBottomLine = Chr(27) & "!" & Chr(0) & New String("-"c, 80) & Chr(27) & "!" & Chr(0)
        Print(1, TAB(0), strBottomLine)
        Dim InvNoLiteral

        ' Doubling any embedded quote keeps the invoice number a single SQL string literal.
        InvNoLiteral = "'" & Replace(invno_, "'", "''") & "'"

        Dim field_serial_no As Object
        field_serial_no = 3
        Dim rs_rate As New ADODB.Recordset
        ' Each sale line of the invoice is matched to its temp4 row by line position, batch,
        ' product and invoice, and to product for the pack code printed in the HSN column.
        ' Ordering by pack code puts lines with the same code next to each other, which the
        ' grouping below relies on.
        str2 = "SELECT temp4.string1, temp4.string2, temp4.string3, temp4.double1, product.ProdPack,saledetail.quantity " &
        " FROM (saledetail LEFT JOIN temp4 ON (saledetail.RecPos = temp4.double3) AND (saledetail.batchno = temp4.string4) AND (saledetail.pno1 = temp4.double2) AND (saledetail.invno = temp4.InvNo)) LEFT JOIN product ON saledetail.pno1 = product.pno1 WHERE saledetail.invno= " & InvNoLiteral & " order by product.prodpack"

        Dim p_ProdPack
        Dim c_ProdPack
        Dim dblTaxableAmt
        Dim dblCompareGstPer
        Dim dblTaxGstPer
        Dim CIgst1
        Dim CSgst1
        Dim CCgst1
        Dim dblQty1

        rs_rate.Open(str2, GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified, -1)
        p_ProdPack = ""
        c_ProdPack = ""
        dblTaxableAmt = 0
        CCgst1 = 0
        CSgst1 = 0
        CIgst1 = 0
        dblTaxGstPer = 0
        dblCompareGstPer = 0
        dblQty1 = 0

        ' A group is a run of consecutive rows that share pack code and GST rate, and its totals
        ' are printed when the next row differs. Example: rows A@12, A@12, A@18, B@5 print three
        ' rows: A@12 with summed quantities, then A@18, then B@5, the last one after the loop.
        Do While Not rs_rate.EOF
            p_ProdPack = rs_rate.Fields("prodpack").Value
            field_page_collen = 2
            dblTaxGstPer = RG_ReturnGstTaxPer(rs_rate.Fields("string1").Value)
            dblTaxGstPer = RG_ReturnGstTaxPer(rs_rate.Fields("string3").Value)
            ' A non-empty IGST string sets the rate; otherwise the CGST string does.
            If rs_rate.Fields("string2").Value <> "" Then
                dblTaxGstPer = RG_ReturnGstTaxPer(rs_rate.Fields("string2").Value)
            End If
            If p_ProdPack <> c_ProdPack Or dblTaxGstPer <> dblCompareGstPer Then
                ' HsnRowsAdded starts empty and counts rows read, so the change detected on the
                ' very first row prints nothing.
                If HsnRowsAdded > 0 Then
                    ' c_ProdPack and dblCompareGstPer still hold the previous row's values here,
                    ' so the printed row shows the group that just ended.
                    strBottomLine = Chr(27) & "!" & Chr(0) & Left(c_ProdPack, field_page_width)
                    Print(1, TAB(field_page_collen), strBottomLine)
                    field_page_collen = field_page_collen + 10
                    strQtyRateCell.Value = RSet(dblQty1, Len(strQtyRateCell.Value))
                    Print(1, TAB(field_page_collen), strQtyRateCell.Value)
                    ' Format gives two decimals after a leading space, so 1234.5 becomes "
                    ' 1234.50", which is then right-aligned in the 11-wide cell.
                    strTaxableCell.Value = RSet(Format(Val(dblTaxableAmt), " ########0.00"), Len(strTaxableCell.Value))
                    field_page_collen = field_page_collen + 6
                    Print(1, TAB(field_page_collen), strTaxableCell.Value)

                    strQtyRateCell.Value = RSet(dblCompareGstPer, Len(strQtyRateCell.Value))
                    field_page_collen = field_page_collen + 11
                    Print(1, TAB(field_page_collen), strQtyRateCell.Value)
                    strTaxAmtCell.Value = ""

                    strTaxAmtCell.Value = RSet(Format(Val(CCgst1), " ########0.00"), Len(strTaxAmtCell.Value))
                    field_page_collen = field_page_collen + 6
                    Print(1, TAB(field_page_collen), strTaxAmtCell.Value)
                    strTaxAmtCell.Value = ""
                    strTaxAmtCell.Value = RSet(Format(Val(CSgst1), " ########0.00"), Len(strTaxAmtCell.Value))
                    field_page_collen = field_page_collen + 11

                    Print(1, TAB(field_page_collen), strTaxAmtCell.Value)
                    strTaxAmtCell.Value = ""
                    strTaxAmtCell.Value = RSet(Format(Val(CIgst1), " ########0.00"), Len(strTaxAmtCell.Value))
                    field_page_collen = field_page_collen + 11

                    Print(1, TAB(field_page_collen), strTaxAmtCell.Value)
                    strTaxAmtCell.Value = ""
                    ' Total tax is the sum of the three group sums, each read back through Val.
                    ' Example: CGST 9 + SGST 9 + IGST 0 prints as "     18.00".
                    strTaxAmtCell.Value = RSet(Format(Val(CSgst1) + Val(CCgst1) + Val(CIgst1), " ########0.00"), Len(strTaxAmtCell.Value))
                    strBottomLine = strTaxAmtCell.Value & Chr(27) & "!" & Chr(0)
                    field_page_collen = field_page_collen + 11
                    Print(1, TAB(field_page_collen), strBottomLine)
                    field_serial_no = field_serial_no + 1
                End If
                ' The sums reset on the first row too, which changes nothing because they are
                ' already zero.
                dblTaxableAmt = 0
                CCgst1 = 0
                CSgst1 = 0
                CIgst1 = 0
                dblQty1 = 0

            End If
            ' The current row is added after any printing, so it opens the new group instead of
            ' closing the old one.
            dblQty1 = dblQty1 + rs_rate.Fields("quantity").Value
            ' Kept as the rate the next row is compared with, using the same IGST-over-CGST
            ' precedence as above.
            dblCompareGstPer = RG_ReturnGstTaxPer(rs_rate.Fields("string1").Value)
            dblCompareGstPer = RG_ReturnGstTaxPer(rs_rate.Fields("string3").Value)
            If rs_rate.Fields("string2").Value <> "" Then
                dblCompareGstPer = RG_ReturnGstTaxPer(rs_rate.Fields("string2").Value)
            End If

            dblTaxableAmt = dblTaxableAmt + rs_rate.Fields("double1").Value

            HsnRowsAdded = HsnRowsAdded + 1

            ' The value RG_ReturnGstTaxAmt gives for string1 is added to the SGST sum, for string2
            ' to IGST and for string3 to CGST.
            CSgst1 = CSgst1 + RG_ReturnGstTaxAmt(rs_rate.Fields("string1").Value)
            CIgst1 = CIgst1 + RG_ReturnGstTaxAmt(rs_rate.Fields("string2").Value)
            CCgst1 = CCgst1 + RG_ReturnGstTaxAmt(rs_rate.Fields("string3").Value)
            c_ProdPack = rs_rate.Fields("prodpack").Value
            rs_rate.MoveNext()
        Loop
        rs_rate.Close()

        ' Prints the last open group in the same layout. It runs even when the query returned no
        ' rows, printing an empty code with zero amounts.
        field_page_collen = 2
        strBottomLine = Chr(27) & "!" & Chr(0) & Left(c_ProdPack, field_page_width)
        Print(1, TAB(field_page_collen), strBottomLine)
        field_page_collen = field_page_collen + 10
        strQtyRateCell.Value = RSet(dblQty1, Len(strQtyRateCell.Value))
        Print(1, TAB(field_page_collen), strQtyRateCell.Value)
        strTaxableCell.Value = RSet(Format(Val(dblTaxableAmt), " ########0.00"), Len(strTaxableCell.Value))
        field_page_collen = field_page_collen + 6
        Print(1, TAB(field_page_collen), strTaxableCell.Value)

        strQtyRateCell.Value = RSet(dblCompareGstPer, Len(strQtyRateCell.Value))
        field_page_collen = field_page_collen + 11
        Print(1, TAB(field_page_collen), strQtyRateCell.Value)
        strTaxAmtCell.Value = ""

        strTaxAmtCell.Value = RSet(Format(Val(CCgst1), " ########0.00"), Len(strTaxAmtCell.Value))
        field_page_collen = field_page_collen + 6
        Print(1, TAB(field_page_collen), strTaxAmtCell.Value)
        strTaxAmtCell.Value = ""
        strTaxAmtCell.Value = RSet(Format(Val(CSgst1), " ########0.00"), Len(strTaxAmtCell.Value))
        field_page_collen = field_page_collen + 11

        Print(1, TAB(field_page_collen), strTaxAmtCell.Value)
        strTaxAmtCell.Value = ""
        strTaxAmtCell.Value = RSet(Format(Val(CIgst1), " ########0.00"), Len(strTaxAmtCell.Value))
        field_page_collen = field_page_collen + 11

        Print(1, TAB(field_page_collen), strTaxAmtCell.Value)
        strTaxAmtCell.Value = ""
        strTaxAmtCell.Value = RSet(Format(Val(CSgst1) + Val(CCgst1) + Val(CIgst1), " ########0.00"), Len(strTaxAmtCell.Value))
        strBottomLine = strTaxAmtCell.Value & Chr(27) & "!" & Chr(0)
        field_page_collen = field_page_collen + 11
        Print(1, TAB(field_page_collen), strBottomLine)
        field_serial_no = field_serial_no + 1

        ' The result is 3 plus every group row printed, the final one included.
        Return field_serial_no
    End Function

End Module
