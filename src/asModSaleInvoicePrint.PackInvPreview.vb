' Builds a print preview or export of one or more pack invoices through Crystal Reports, taking
' the invoice numbers as one comma-separated string. For each invoice it raises the stored print
' count, works out the party balance and a tax summary, and writes one row per invoice into temp3.
' It then builds eleven SQL queries, joined with "::", that read temp3, the invoice detail, the
' master tables and the return rows. Each query is opened as its own recordset and bound to a
' report table by position. temp3 and product.compdetail are written before those recordsets open,
' because the main and detail queries read them. Finally the report is exported to PDF for
' mailing, shown in a modal viewer or exported to a file, depending on MailInvoice and P_Type.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.IO

Partial Module asModSaleInvoicePrint

    ''' <summary>
    ''' All parameters are ByRef, so the caller sees two changes made here: P_Invno comes back as
    ''' the quoted list, and NoofCopies comes back as 1 when it was 0.
    ''' </summary>
    Function SK_PackInvPreview(ByRef P_RptName As String, ByRef P_Invno As String, _
        ByRef P_MTable As String, ByRef P_Dtable As String, _
        Optional ByRef P_Type As Integer = 0, Optional ByRef P_PrtSetup As Integer = 0, Optional ByRef P_Papersize As Integer = 0, Optional ByRef P_Height As Integer = 0, Optional ByRef P_Width As Integer = 0, _
        Optional ByRef P_Orientation As Integer = 0, Optional ByRef P_Top As Integer = 0, Optional ByRef P_Bottom As Integer = 0, Optional ByRef P_Left As Integer = 0, Optional ByRef P_Right As Integer = 0, _
        Optional ByRef NoofCopies As Short = 0, Optional ByRef P_ProdOrder As Short = 0, Optional ByRef MailInvoice As Object = 0)

        ' With this in force, a statement that fails is skipped and execution goes on with the
        ' next one, so a failed query or binding does not stop the rest of the method.
        On Error Resume Next
        Dim DtlCountSql As String = String.Empty
        Dim RetCountSql As String = String.Empty
        Dim PackVarietySql As String = String.Empty
        Dim PackReturnSql As String = String.Empty
        Dim PackDoctorSql As String = String.Empty
        Dim PackUnitSql As String = String.Empty
        Dim PackReturnTable As String = String.Empty
        Dim PackPartySql As String = String.Empty
        Dim PackProductSql As String = String.Empty
        Dim PackStockSql As String = String.Empty
        Dim PackCompanySql As String = String.Empty
        Dim PackCopyMasterSql As String = String.Empty
        Dim excutequery As String = String.Empty
        Dim TaxAccNameList As String, TaxOnAmtList As String, RowTaxOnAmt As String, TaxAmt As String, TaxAccName As String, taxgroup As String, Totaltax As Double, TotalTaxOnAmt As Double, reccount As Integer, TaxInARow As String
        Dim i As Integer
        Dim querystr As String, newwhc As String, whc As String
        Dim Invdate As Date
        Dim ADOcn As ADODB.Connection
        Dim Rs As ADODB.Recordset, RsQr As ADODB.Recordset, Rs_Temp2 As ADODB.Recordset
        Dim RptName As String, RptFileName As String
        Dim Sk_Report As CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim FSO1 As Object
        Dim Pcode As Integer
        Dim curbal As String
        Dim balamt As Double
        Dim Path1 As Object
        Dim FileCreateCheck As String
        Dim ReportForm As New Sk_FrmReport
        Dim FnForm As Sk_FrmReport = ReportForm

        ' A copy count of zero is treated as one copy. Because the parameter is ByRef, the
        ' caller's value changes as well.
        If CDbl(Val(NoofCopies)) = 0 Then NoofCopies = 1
        'Copy Condition 
        Dim NoOfPrintCopies As Int32 = NoofCopies
        ' Builds a quoted list of copy numbers for the Pcopymaster filter. For example, 3 copies
        ' gives '1','2','3'. The Else branch is reached only for a negative count, since zero was
        ' already turned into 1.
        Dim strCopyNo As String = ""
        If CDbl(Val(NoOfPrintCopies)) > 0 Then
            For Co As Integer = 1 To CDbl(Val(NoOfPrintCopies))
                If strCopyNo = "" Then
                    strCopyNo = "'" & Co & "'"
                Else
                    strCopyNo = strCopyNo & "," & "'" & Co & "'"
                End If
            Next Co
        Else
            strCopyNo = "'" & 1 & "'"
        End If

        Dim originalString As String = P_Invno
        ' Splits the invoice list on commas without trimming, so "A1, B2" yields the pieces "A1"
        ' and " B2", the second keeping its leading space.
        Dim tempString() As String = Split(originalString, ",")
        Dim QuotedInvNos As String
        Dim i1 As Integer
        For i1 = LBound(tempString) To UBound(tempString)
            If QuotedInvNos = "" Then
                ' Each piece has its single quotes doubled and is wrapped in quotes. For example,
                ' A1,B2 becomes 'A1','B2', ready for the IN (...) clauses below.
                QuotedInvNos = "'" & Replace(tempString(i1), "'", "''") & "'"
            Else
                QuotedInvNos = QuotedInvNos & "," & "'" & Replace(tempString(i1), "'", "''") & "'"
            End If
        Next

        ' Every later IN (...) filter and the export file names use this quoted form. The raw
        ' pieces in tempString are still used for the per-invoice loop.
        P_Invno = QuotedInvNos
        'Copy condition End
        ADOcn = New ADODB.Connection
        Rs = New ADODB.Recordset
        RsQr = New ADODB.Recordset
        Rs_Temp2 = New ADODB.Recordset
        ADOcn.Open(ConnectionString)

        FnForm.Text = "Print Preview"

        If Rs.State = 1 Then Rs.Close()
        ' Clears temp3 so that only rows written by this run can join to the main query.
        Rs.Open("delete from temp3", ADOcn, 3, -1)
        For i1 = LBound(tempString) To UBound(tempString)
            If Rs.State = 1 Then Rs.Close()
            ' Opened with a static cursor and pessimistic locking so the print count can be
            ' written back through the same recordset.
            Rs.Open("select invdate,pcode,printcopy from pack where invno ='" & Replace(tempString(i1), "'", "''") & "'", ADOcn, 3, 2)
            ' If an invoice number is not found, Pcode and Invdate keep the values from the
            ' previous invoice, or their defaults on the first pass.
            If Rs.RecordCount > 0 Then
                Pcode = Rs.Fields("pcode").Value
                Invdate = Rs.Fields("invdate").Value
                ' Raises the stored print count by one each time the invoice goes through this
                ' method.
                Rs.Fields("printcopy").Value = Val(Rs.Fields("printcopy").Value) + 1
                Rs.UpdateBatch(ADODB.AffectEnum.adAffectCurrent)
                Rs.UpdateBatch(ADODB.AffectEnum.adAffectCurrent)
            End If
            ' Moves the date one day forward as an OLE Automation day number before it is passed
            ' to ReturnBalance.
            Invdate = Date.FromOADate(Invdate.ToOADate + 1)
            balamt = ReturnBalance(Pcode, Invdate, "")
            ' A negative balance is shown as a positive credit and any other balance as a debit.
            ' For example, -1250.5 gives "1250.50 Cr." and 300 gives "300.00 Dr.".
            If balamt < 0 Then
                curbal = (CStr(Format(balamt * -1, "######0.00")) & " Cr.")
            Else
                curbal = (CStr(Format(balamt, "#######0.00")) & " Dr.")
            End If
            'Taxwise
            taxgroup = "9"
            ' Fills Invtaxdetail for this invoice with tax group 9. The query that follows reads
            ' those rows back with the same group, so the two values must stay equal.
            SK_InvTaxDetail(tempString(i1), ADOcn, 9, 0, "")
            If Rs.State = 1 Then Rs.Close()
            Rs.Open("Select * From Invtaxdetail Where Invno = '" & Replace(tempString(i1), "'", "''") & "' And Val(Type) = '" & taxgroup & "'", ADOcn, 3, -1)
            reccount = Rs.RecordCount
            TaxAccNameList = ""
            TaxOnAmtList = ""
            TaxInARow = ""
            TotalTaxOnAmt = 0
            Totaltax = 0
            ' Builds three parallel lists separated by vbCr, one line per tax row, so that names,
            ' taxable amounts and tax amounts line up as columns in the report. A missing name
            ' becomes BLANK and a missing amount becomes 0.00. For example, rows with 100/5 and
            ' 50/2.5 give the totals 150 and 7.5.
            While Not Rs.EOF
                If Not ((Rs.Fields("Accountname").Value).ToString = "") Then TaxAccName = (Rs.Fields("Accountname").Value) Else TaxAccName = "BLANK"
                If Not ((Rs.Fields("TaxOnAmt").Value).ToString = "") Then RowTaxOnAmt = Format(Rs.Fields("TaxOnAmt").Value, "########0.00") Else RowTaxOnAmt = "0.00"
                If Not ((Rs.Fields("TaxAmt").Value).ToString = "") Then TaxAmt = Format(Rs.Fields("TaxAmt").Value, "########0.00") Else TaxAmt = "0.00"

                If TaxAccNameList = "" Then
                    TaxAccNameList = TaxAccName
                Else
                    TaxAccNameList = TaxAccNameList & vbCr & TaxAccName
                End If
                If TaxOnAmtList = "" Then
                    TaxOnAmtList = RowTaxOnAmt
                Else
                    TaxOnAmtList = TaxOnAmtList & vbCr & RowTaxOnAmt
                End If
                If TaxInARow = "" Then
                    TaxInARow = TaxAmt
                Else
                    TaxInARow = TaxInARow & vbCr & TaxAmt
                End If

                TotalTaxOnAmt = Val(TotalTaxOnAmt) + CDbl(RowTaxOnAmt)
                Totaltax = Val(Totaltax) + CDbl(TaxAmt)
                Rs.MoveNext()
            End While
            If Rs.State = 1 Then Rs.Close()
            ' Opened with optimistic locking so that one summary row per invoice can be added. The
            ' main query joins this row on InvNo.
            Rs.Open("select * from temp3", ADOcn, 3, 3)
            Rs.AddNew()
            Rs.Fields("InvNo").Value = tempString(i1)
            Rs.Fields("AccName").Value = TaxAccNameList
            Rs.Fields("AccOnAmt").Value = TaxOnAmtList
            Rs.Fields("AccTax").Value = TaxInARow
            ' The format keeps two fixed decimals and allows up to two more, so 7.5 is stored as
            ' "7.50" and 7.125 as "7.125".
            Rs.Fields("TotalOnTaxAmt").Value = Format(Val(TotalTaxOnAmt), "########0.00##")
            Rs.Fields("TotalTaxAmt").Value = Format(Val(Totaltax), "########0.00##")
            Rs.Fields("pcode").Value = Pcode
            Rs.Fields("curbal").Value = curbal
            Rs.UpdateBatch(ADODB.AffectEnum.adAffectCurrent)
        Next i1
        'End of Tax Wise Party
        RG_PrepareTaxCalProductWise(P_Invno, 8, 0, "")

        'Main Query
        querystr = "SELECT " & P_MTable & ".*,TEMP3.Accname As Accname ,temp3.AccOnAmt As AccOnAmt, temp3.AccTax As AccTax,temp3.TotalOnTaxAmt As TotalOnTaxAmt,temp3.TotalTaxAmt As TotalTaxAmt, district.districtname As districtname, area.areaname As areaname, state.statename As statename, msr.msrname As msrname, asm.asmname As asmname, rsm.rsmname As rsmname, dsm.dsmname As dsmname,temp3.curbal as CurrentBalance " & _
        "FROM (((((" & P_MTable & " LEFT JOIN party ON " & P_MTable & ".pcode = party.pcode) LEFT JOIN (msr LEFT JOIN (asm LEFT JOIN (rsm LEFT JOIN dsm ON rsm.dsmno = dsm.dsmno) ON asm.rsmno = rsm.rsmno) ON msr.asmno = asm.asmno) ON party.msrno = msr.msrno) LEFT JOIN district ON party.partydistrict = district.districtno) LEFT JOIN area ON district.areano = area.areano) LEFT JOIN state ON area.stateno = state.stateno) LEFT JOIN TEMP3 ON TEMP3.InvNo=" & P_MTable & ".InvNo Where " & P_MTable & ".invno IN( " & P_Invno & ")"

        ' Pivots the OutDetailVariety columns [1] to [15] into three groups of fifteen values.
        ' Rows with QFR 'Q', null or empty fill UV1 to UV15, rows with 'F' fill FUV1 to FUV15, and
        ' rows with 'R' fill RUV1 to RUV15. Each UNION branch sets the other two groups to zero,
        ' so the outer SUM per invoice, product, batch, position and entry type merges them into
        ' one row. Only rows with enttype 1201 are included.
        PackVarietySql = "SELECT   invno, pno1, batchno, productPos,ENTTYPE, SUM(A) AS UV1, SUM(A1) AS UV2, SUM(A2) AS UV3, SUM(A3) AS UV4, " & _
        "SUM(A4) AS UV5, SUM(A5) AS UV6, SUM(A6) AS UV7, SUM(A7)" & _
        "AS UV8, SUM(A8) AS UV9, SUM(A9) AS UV10, SUM(A10) AS UV11, SUM(A11) " & _
        "AS UV12, SUM(A12) AS UV13, SUM(A13) AS UV14, SUM(A14) AS UV15, SUM(B) " & _
        "AS FUV1,SUM(B1) AS FUV2, SUM(B2) AS FUV3, SUM(B3) AS FUV4, SUM(B4) AS FUV5, " & _
        "SUM(B5) AS FUV6, SUM(B6) AS FUV7, SUM(B7) AS FUV8, SUM(B8) AS FUV9, SUM(B9)" & _
        "AS FUV10, SUM(B10) AS FUV11, SUM(B11) AS FUV12, SUM(B12) AS FUV13, SUM(B13) " & _
        "AS FUV14, SUM(B14) AS FUV15, SUM(C) AS RUV1, SUM(C1) AS RUV2, SUM(C2)" & _
        "AS RUV3, SUM(C3) AS RUV4, SUM(C4) AS RUV5, SUM(C5) AS RUV6, SUM(C6) " & _
        "AS RUV7, SUM(C7) AS RUV8, SUM(C8) AS RUV9, SUM(C9) AS RUV10, SUM(C10)" & _
        "AS RUV11, SUM(C11) AS RUV12, SUM(C12) AS RUV13, SUM(C13) AS RUV14, " & _
        "SUM(C14) AS RUV15 FROM (SELECT  invno, pno1, batchno, " & _
        "productPos,ENTTYPE, [1] AS A, [2] AS A1, [3] AS A2, [4] AS A3, [5] AS A4, [6] AS A5, [7] AS A6, " & _
        "[8] AS A7, [9] AS A8, [10] AS A9, [11] AS A10," & _
        "[12] AS A11, [13] AS A12, [14] AS A13, [15] AS A14, " & _
        "0 AS B, 0 AS B1, 0 AS B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, 0 AS B7, 0 AS B8, " & _
        "0 AS B9, 0 AS B10," & _
        "0 AS B11, 0 AS B12, 0 AS B13, 0 AS B14, " & _
        "0 AS C, 0 AS C1, 0 AS C2, 0 AS C3, 0 AS C4, 0 AS C5, 0 AS C6, 0 AS C7, 0 AS C8, 0 AS C9, 0 AS C10, 0 AS C11, " & _
        "0 AS C12, 0 AS C13, 0 AS C14 From OutDetailVariety " & _
        "WHERE IIF(OutDetailVariety.QFR IS NULL Or OutDetailVariety.QFR = '','Q',OutDetailVariety.QFR) = ('Q') AND (invno IN (" & P_Invno & ") and enttype=1201)" & _
        "Union All " & _
        "SELECT invno, pno1, batchno, productPos,ENTTYPE, " & _
        "0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, 0 AS A6, 0 AS A7, 0 AS A8, 0 AS A9, 0 AS A10, 0 AS A11, " & _
        "0 AS A12,0 AS A13, 0 AS A14, [1] AS B, [2] AS B1, [3] AS B2, [4] AS B3, [5] AS B4, [6] AS B5, [7] AS B6, " & _
        "[8] AS B7, [9] AS B8, [10] AS B9, [11] AS B10, [12] AS B11, [13] AS B12, [14] AS B13, " & _
        "[15] AS B14, 0 AS C, 0 AS C1, 0 AS C2, 0 AS C3, 0 AS C4, 0 AS C5, 0 AS C6, 0 AS C7, 0 AS C8, 0 AS C9, 0 AS C10, 0 AS C11," & _
        "0 AS C12, 0 AS C13, 0 AS C14 FROM OutDetailVariety OutDetailVariety_2 " & _
        "WHERE (QFR = 'F') AND (invno IN (" & P_Invno & ") and enttype=1201)" & _
        " Union All " & _
        "SELECT invno, pno1, batchno, productPos,ENTTYPE, " & _
        "0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, 0 AS A6, 0 AS A7, 0 AS A8, 0 AS A9, 0 AS A10, 0 AS A11, " & _
        "0 AS A12,0 AS A13, 0 AS A14, 0 AS B, 0 AS B1, 0 AS B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, " & _
        "0 AS B7, 0 AS B8, 0 AS B9, 0 AS B10, 0 AS B11, 0 AS B12, 0 AS B13," & _
        "0 AS B14, [1] AS C, [2] AS C1, [3] AS C2, [4] AS C3, [5] AS C4, [6] AS C5, [7] AS C6, [8] AS C7, [9] AS C8, [10] AS C9, " & _
        "[11] AS C10, [12] AS C11, [13] AS C12,[14] AS C13, [15] AS C14 " & _
        "FROM   OutDetailVariety OutDetailVariety_1 WHERE (QFR = 'R')" & _
        " AND (invno IN (" & P_Invno & ") and enttype=1201)) derivedtbl_1 " & _
        "GROUP BY invno, pno1, batchno, productPos,ENTTYPE"


        'Detail Query 
        excutequery = "SELECT " & P_Dtable & ".*, taxplan.[percent] AS Taxpercent, taxplan.printname  AS TaxPrintname, party.pname AS Taxaccountname, party_1.pname AS Postingaccountname,temp4.string1, temp4.string2, temp4.string3, temp4.double1, " & _
        " AA.UV1 As UV1, AA.UV2 As UV2, AA.UV3 As UV3,AA.UV4 As UV4,AA.UV5 As UV5,AA.UV6 As UV6,AA.UV7 As UV7,AA.UV8 As UV8,AA.UV9 As UV9,AA.UV10 As UV10, " & _
        " AA.UV11 As UV11,AA.UV12 As UV12,AA.UV13 As UV13,AA.UV14 As UV14,AA.UV15 As UV15,AA.FUV1 As FUV1,AA.FUV2 As FUV2,AA.FUV3 As FUV3,AA.FUV4 As FUV4,AA.FUV5 As FUV5, " & _
        " AA.FUV6 As FUV6,AA.FUV7 As FUV7,AA.FUV8 As FUV8,AA.FUV9 As FUV9,AA.FUV10 As FUV10,AA.FUV11 As FUV11,AA.FUV12 As FUV12,AA.FUV13 As FUV13,AA.FUV14 As FUV14,AA.FUV15 As FUV15, " & _
        " AA.RUV1 As RUV1,AA.RUV2 As RUV2,AA.RUV3 As RUV3,AA.RUV4 As RUV4,AA.RUV5 As RUV5,AA.RUV6 As RUV6,AA.RUV7 As RUV7,AA.RUV8 As RUV8,AA.RUV9 As RUV9,AA.RUV10 As RUV10, " & _
        "AA.RUV11 As RUV11,AA.RUV12 As RUV12,AA.RUV13 As RUV13,AA.RUV14 As RUV14,AA.RUV15 As RUV15 " & _
        "FROM ((((" & P_Dtable & " LEFT JOIN (" & PackVarietySql & ") AS AA ON (packdetail.productPos=AA.productPos) " & _
        " AND (packdetail.batchno=AA.batchno) AND (packdetail.pno1=AA.pno1) AND (packdetail.INVNO=AA.INVNO)) LEFT JOIN taxplan ON " & P_Dtable & ".taxper = taxplan.taxname) " & _
        " LEFT JOIN party ON taxplan.account = party.pcode) LEFT JOIN party AS party_1 ON taxplan.taxplanaccount " & _
        " = party_1.pcode ) LEFT JOIN temp4 ON (packdetail.invno = temp4.InvNo) AND (packdetail.pno1 = temp4.double2) AND (packdetail.batchno = temp4.string4) " & _
        " and (packdetail.recpos = temp4.double3) Where " & P_Dtable & ".invno IN( " & P_Invno & ") And IIF(taxplan.orderby Is Not Null,taxplan.orderby,1) = (1)"

        'Master Qry
        PackPartySql = "Select * From Party"
        ' The party, product, stock, company, unit and doctor queries read whole tables without
        ' filters, leaving the report to link them to the invoice rows.
        PackProductSql = "Select * From Product"
        PackStockSql = "Select * From Stock"
        PackCompanySql = "Select * From Company"
        ' Returns only the copy-title rows for the requested number of copies. For example, 2
        ' copies matches Pcopyno 1 and 2.
        PackCopyMasterSql = "Select * From Pcopymaster Where Val(Pcopyno) In (" & strCopyNo & ")"

        whc = "Select * From Sizedata Where recordof = '" & newwhc & "'"
        PackUnitSql = "Select * From Unit"
        ' Chooses the return-detail table that matches the master table. Any other master table
        ' name leaves PackReturnTable empty.
        If LTrim(RTrim(UCase(P_MTable))) = "SALE" Then PackReturnTable = "Salesreturndetail"
        If LTrim(RTrim(UCase(P_MTable))) = "PACK" Then PackReturnTable = "Packreturndetail"
        If LTrim(RTrim(UCase(P_MTable))) = "TRANSFEROUT" Then PackReturnTable = "Toutreturndetail"
        If LTrim(RTrim(UCase(P_MTable))) = "TRANSFERIN" Then PackReturnTable = "Tinreturndetail"
        If LTrim(RTrim(UCase(P_MTable))) = "PURCHASE" Then PackReturnTable = "Purreturndetail"
        'Return Qry
        PackReturnSql = "SELECT " & PackReturnTable & ".*, taxplan.percent AS Taxpercent, taxplan.printname AS TaxPrintname, party.pname AS Taxaccountname, party_1.pname AS Postingaccountname FROM " & _
        "" & PackReturnTable & " LEFT JOIN ((taxplan LEFT JOIN party ON taxplan.account = party.pcode) LEFT JOIN party AS party_1 ON taxplan.taxplanaccount = party_1.pcode) ON " & _
        "" & PackReturnTable & ".taxtype = taxplan.taxname" & " Where " & PackReturnTable & ".Creditno IN( " & P_Invno & ")"

        'Print Footer
        PackDoctorSql = "Select * From Doctor"
        ' The order of this list must match the order of the report's tables, because the queries
        ' are bound to those tables by index. There are eleven queries, at indexes 0 to 10. No
        ' query text may contain "::", or the split would cut it in the wrong place.
        excutequery = querystr & "::" & excutequery & "::" & PackPartySql & "::" & PackProductSql & "::" & PackStockSql & "::" & PackCompanySql & "::" & PackCopyMasterSql & "::" & whc & "::" & PackUnitSql & "::" & PackReturnSql & "::" & PackDoctorSql

        ' These count subqueries refer to Product.Pno1 from the outer statement, so they only work
        ' when embedded in the product UPDATE statements below.
        DtlCountSql = "Select Count(" & P_Dtable & ".Pno1) From " & P_Dtable & " Where " & P_Dtable & ".Pno1 = Product.Pno1 And " & P_Dtable & ".invno IN (" & P_Invno & ")"
        RetCountSql = "Select Count(" & PackReturnTable & ".Pno1) From " & PackReturnTable & " Where " & PackReturnTable & ".Pno1 = Product.Pno1 And " & PackReturnTable & ".Creditno IN (" & P_Invno & ")"
        ' Clears compdetail for every product that appears in the detail or return rows of these
        ' invoices, so that the append step that follows starts from null and does not pile names
        ' onto text left by earlier previews.
        RsQr.Open("UPDATE product INNER JOIN (prodcompdetail INNER JOIN [comp] ON prodcompdetail.compno = [comp].compno) ON product.pno1 = prodcompdetail.pno SET product.compdetail = null Where iif((" & DtlCountSql & ") Is Not Null,(" & DtlCountSql & "),0) > (0) Or iif((" & RetCountSql & ") Is Not Null,(" & RetCountSql & "),0) > (0)", ADOcn, 2, 2, -1)
        ' Appends each joined comp name to the value already stored, with " + " between names.
        ' When the stored value is null, it starts from the comp name alone.
        RsQr.Open("UPDATE product INNER JOIN (prodcompdetail INNER JOIN [comp] ON prodcompdetail.compno = [comp].compno) ON product.pno1 = prodcompdetail.pno SET product.compdetail = iif(product.compdetail Is Not Null,product.compdetail + ' + ' + [comp].compname,[comp].compname) Where iif((" & DtlCountSql & ") Is Not Null,(" & DtlCountSql & "),0) > (0) Or iif((" & RetCountSql & ") Is Not Null,(" & RetCountSql & "),0) > (0)", ADOcn, 2, 2, -1)

        'Create Recordset to get data from Database.
        Dim DelStr() As String, counter2 As Integer
        Dim Rs1() As ADODB.Recordset
        ' Opens one recordset per query with a dynamic cursor. Rs1(i) holds the result of the i-th
        ' query in the "::" list.
        DelStr = Split(excutequery, "::")
        counter2 = UBound(DelStr)
        ReDim Rs1(counter2)
        For i = LBound(DelStr) To UBound(DelStr)
            Rs1(i) = New ADODB.Recordset
            Rs1(i).Open(DelStr(i), ADOcn, 2, -1)
        Next i
        ' End of Recordset 

        'To develop Report 
        Sk_Report = Nothing
        Sk_Report = New CrystalDecisions.CrystalReports.Engine.ReportDocument
        'Set Report path and call recordset
        RptFileName = WArea & "\" & P_RptName
        Sk_Report.FileName = RptFileName
        ' Main report table k (counting from zero) receives the k-th query's recordset, so the
        ' report file must define its tables in the same order as the list above.
        For i = 1 To Sk_Report.Database.Tables.Count
            Sk_Report.Database.Tables.Item(i - 1).SetDataSource(Rs1(i - 1))
        Next i

        ' Each subreport is bound from Rs1(0) again, so the k-th table of every subreport also
        ' receives the k-th query.
        If Sk_Report.Subreports.Count > 0 Then
            For i1 = 0 To Sk_Report.Subreports.Count - 1
                For i = 0 To Sk_Report.Subreports.Item(i1).Database.Tables.Count - 1
                    Sk_Report.Subreports.Item(i1).Database.Tables(i).SetDataSource(Rs1(i))
                Next i
            Next i1
        End If
        ' The data is verified and refreshed before the print options are set, and those options
        ' then apply to the loaded data.
        Sk_Report.VerifyDatabase()
        Sk_Report.Refresh()
        ' The number is used directly as a Crystal paper size. A value of 256 is replaced by the
        ' printer's default paper size.
        Sk_Report.PrintOptions.PaperSize = P_Papersize
        If P_Papersize = "256" Then
            Sk_Report.PrintOptions.PaperSize = PaperSize.DefaultPaperSize
        End If
        ' Only 1 (portrait) and 2 (landscape) change the orientation. Any other value keeps the
        ' orientation set in the report file.
        If P_Orientation = 1 Then Sk_Report.PrintOptions.PaperOrientation = PaperOrientation.Portrait
        If P_Orientation = 2 Then Sk_Report.PrintOptions.PaperOrientation = PaperOrientation.Landscape
        'Set Margin

        Dim ObjPageMargins As PageMargins = Sk_Report.PrintOptions.PageMargins
        ' A margin is changed only when a positive inch value is given, converted by
        ' Sk_ConvInchtoPixel. A value of zero keeps the report's own margin.
        If P_Top > 0 Then
            Dim top As Integer = Sk_ConvInchtoPixel(P_Top)
            ObjPageMargins.topMargin = top
        End If
        If P_Bottom > 0 Then
            Dim bottom As Integer = Sk_ConvInchtoPixel(P_Bottom)
            ObjPageMargins.bottomMargin = bottom
        End If
        If P_Left > 0 Then
            Dim left As Integer = Sk_ConvInchtoPixel(P_Left)
            ObjPageMargins.leftMargin = left
        End If
        If P_Right > 0 Then
            Dim right As Integer = Sk_ConvInchtoPixel(P_Right)
            ObjPageMargins.rightMargin = right
        End If
        ' Changes to the margins object take effect only once they are passed back through
        ' ApplyPageMargins.
        Sk_Report.PrintOptions.ApplyPageMargins(ObjPageMargins)

        Sk_Report.PrintOptions.PrinterName = PrinterNamejk
        ' In mail mode the report is written to OPERATION\MAILDOC under the application folder,
        ' and each folder is created if it is missing. The file name is PACK_ followed by the
        ' invoice list with its quotes removed, for example PACK_A1,B2.pdf.
        If MailInvoice = 1 Then
            Path1 = My.Application.Info.DirectoryPath & "\" & "OPERATION"
            If Directory.Exists(Path1) = False Then
                Directory.CreateDirectory(Path1)
            End If
            Path1 = My.Application.Info.DirectoryPath & "\" & "OPERATION" & "\" & "MAILDOC"
            If Directory.Exists(Path1) = False Then
                Directory.CreateDirectory(Path1)
            End If
            Dim FNm
            FNm = Nothing

            FNm = Path1 & "\PACK_" & Replace(P_Invno, "'", "")
            Sk_Report.ExportToDisk(ExportFormatType.PortableDocFormat, FNm & ".pdf")
        Else
            ' A P_Type of 0 shows the report in a modal viewer at 100% zoom. ShowDialog blocks
            ' until the user closes the window, and only then is the report closed.
            If P_Type = 0 Then
                FnForm.Sk_CViewer.ReportSource = Sk_Report
                FnForm.Sk_CViewer.Zoom(100)
                FnForm.ShowDialog()
                Sk_Report.Close()
            Else
                Dim FName As String
                FName = "PACK-" & P_Invno
                ' Any other P_Type is passed to Sk_ExportCrystalReport. A non-blank return value
                ' is treated as the path of the exported file, which is then opened through the
                ' shell with show style 3.
                FileCreateCheck = Sk_ExportCrystalReport(Sk_Report, P_Type, FName, 1)
                If LTrim(RTrim(FileCreateCheck)) <> "" Then
                    Call ShellExecute(ReportForm.Handle.ToInt32, "Open", FileCreateCheck, vbNullString, vbNullString, 3)
                End If
            End If
            ' Releases every recordset, the connection and the report document after viewing or
            ' exporting.
            For i = LBound(Rs1) To UBound(Rs1)
                Rs1(i).Close()
            Next
            ADOcn.Close()
            Sk_Report.Close()
            Sk_Report.Dispose()
            ' When Sk_TempReport.rpt exists, it is copied over the report file under WArea and
            ' then deleted.
            If Sk_FileExists("Sk_TempReport.rpt") Then
                FSO1 = CreateObject("Scripting.FilesystemObject")
                RptName = WArea & "\Sk_TempReport.rpt"
                RptFileName = WArea & "\" & P_RptName
                FSO1.CopyFile(RptName, RptFileName)
                FSO1.DeleteFile(RptName)
            End If
            'Hide Report Form and Show All Form
            FnForm = Nothing
        End If
        ' The report form is closed in both the mail branch and the view or export branch.
        ReportForm.Close()
        Exit Function
ERRG:
        MsgBox(Err.Description)
        Resume Next
    End Function


End Module
