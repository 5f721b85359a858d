' Builds a Crystal Reports preview or export for one or more transfer-in invoices given as a
' comma-separated list. It first fills per-invoice tax and bill-adjustment summaries into temp3,
' stamps Sizedata rows with detail positions, and rebuilds product.compdetail. It then opens ten
' recordsets from a "::"-joined query string and binds them by position to the report's tables and
' to every subreport's tables. The optional arguments set paper, orientation, margins and printer;
' P_Type 0 shows the viewer form and any other value exports the report and opens the result. The
' scratch writes must come before the recordsets are opened, because the master query joins temp3.
Imports Microsoft.VisualBasic.Compatibility
Imports Microsoft.VisualBasic.PowerPacks
Partial Module asModSaleInvoicePrint
    ''' <summary>
    ''' P_Invno is ByRef and is rewritten to a quoted SQL list, so the caller's variable changes
    ''' too. Margins are applied only when positive. NoofCopies sets how many Pcopymaster rows are
    ''' fetched. P_Orientation 1 or 2 forces portrait or landscape; any other value keeps the
    ''' report's own setting.
    ''' </summary>
    Public Function SK_TransferInInvPreview(ByRef P_RptName As String, ByRef P_Invno As String, ByRef P_MTable As String, ByRef P_Dtable As String, Optional ByRef P_Type As Integer = 0, Optional ByRef P_PrtSetup As Integer = 0, Optional ByRef P_Papersize As Integer = 0, Optional ByRef P_Height As Integer = 0, Optional ByRef P_Width As Integer = 0, Optional ByRef P_Orientation As Integer = 0, Optional ByRef P_Top As Integer = 0, Optional ByRef P_Bottom As Integer = 0, Optional ByRef P_Left As Integer = 0, Optional ByRef P_Right As Integer = 0, Optional ByRef NoofCopies As Short = 0, Optional ByRef P_ProdOrder As Short = 0)
        ' Every failing statement is skipped and execution moves on, so a failed query leaves its
        ' recordset closed or empty instead of stopping the preview.
        On Error Resume Next
        Dim targetReportFile As String, tempReportFile As String, exportedFile As String, exportName As String,
        tableNo As Integer, reportFile As String, rsIndex As Integer, queryList() As String, returnCountSql As String = String.Empty,
        detailCountSql As String = String.Empty, allQueries As String = String.Empty, returnDetailSql As String = String.Empty,
        returnTable As String = String.Empty, unitSql As String = String.Empty, sizeDataSql As String = String.Empty,
        copyMasterSql As String = String.Empty, companySql As String = String.Empty, stockSql As String = String.Empty,
        productSql As String = String.Empty, partySql As String = String.Empty, detailSql As String = String.Empty,
        masterSql As String = String.Empty, detailPos As Integer, sizePos As Integer, recordOf As String, currentBalance As String, partyCode As Integer,
        taxAmtText As String, taxOnAmtText As String, taxAccountName As String, totalTax As Double, totalTaxOn As Double, taxRowCount As Integer,
        idx As Integer, taxType As String, copyNo As Integer, copyList As String, copyCount As Integer, reportRecordsets() As ADODB.Recordset, dbConn As ADODB.Connection, _
        rsTax As ADODB.Recordset, rsSize As ADODB.Recordset, rsDetail As ADODB.Recordset, invoiceNos() As String, invoiceText As String, quotedInvoices As String = String.Empty,
        accNames As String, accOnAmts As String, accTaxes As String, adjBillNo As String, adjBillDate As String, adjBillGross As String, adjAmount As String, adjBalance As String, varietySql As String, _
        rptDoc As CrystalDecisions.CrystalReports.Engine.ReportDocument, fso As Object
        Dim frmReport As New Sk_FrmReport
        With frmReport
            '*********User For No of Copies
            copyCount = NoofCopies
            copyList = ""
            If Val(copyCount) > 0 Then
                copyNo = 1
                Do Until Val(copyNo) > Val(copyCount)
                    If copyList = "" Then
                        copyList = "'" & copyNo & "'"
                    Else
                        copyList = copyList & ",'" & copyNo & "'"
                    End If
                    copyNo = copyNo + 1
                Loop
            Else
                copyList = "'1'"
            End If
            '***********
            dbConn = New ADODB.Connection : rsTax = New ADODB.Recordset : rsSize = New ADODB.Recordset
            rsDetail = New ADODB.Recordset
            ' ConnectionString is module-level state; every query, update and recordset below
            ' shares this one connection.
            dbConn.Open(ConnectionString)
            .Text = "Print Preview"
            ' The same type value "4" goes to SK_InvTaxDetail and to the Invtaxdetail filter, so
            ' both steps work on the same tax type.
            taxType = "4"
            invoiceText = P_Invno
            ' Each invoice number is quoted with its apostrophes doubled: "T1,T2" becomes
            ' "'T1','T2'". Spaces are kept, so "T1, T2" yields "' T2'".
            invoiceNos = Split(invoiceText, ",")
            For idx = LBound(invoiceNos) To UBound(invoiceNos) Step 1
                If quotedInvoices = "" Then
                    quotedInvoices = "'" & Replace(invoiceNos(idx), "'", "''") & "'"
                Else
                    quotedInvoices = quotedInvoices & ",'" & Replace(invoiceNos(idx), "'", "''") & "'"
                End If
            Next idx
            ' From here on P_Invno is only used inside IN (...) lists and in the export name, so
            ' it must stay in quoted form.
            P_Invno = quotedInvoices
            '=======================================tax detail
            If rsTax.State = 1 Then rsTax.Close()
            ' temp3 is emptied first because one row per invoice is added below, and the master
            ' query joins it on Sno = invno.
            rsTax.Open("delete from temp3", dbConn, 3)
            For idx = LBound(invoiceNos) To UBound(invoiceNos) Step 1
                ' The helpers receive the raw invoice number, not the quoted one, and run before
                ' that invoice's Invtaxdetail rows are read.
                SK_InvTaxDetail(invoiceNos(idx), dbConn, 4, 0, "")
                ' Resetting the five adjustment strings on each pass keeps one invoice's
                ' adjustment values from being carried into the next invoice's temp3 row.
                adjBillNo = "" : adjBillDate = "" : adjBillGross = "" : adjAmount = "" : adjBalance = ""
                Sk_BillAdjustmentDetail(invoiceNos(idx), 7, dbConn, adjBillNo, adjBillDate, adjBillGross, adjAmount, adjBalance, Nothing, Nothing)
                If rsTax.State = 1 Then rsTax.Close()
                rsTax.Open("Select * From Invtaxdetail Where Invno = '" & Replace(invoiceNos(idx), "'", "''") & "' And Val(Type) = '" & taxType & "'", dbConn, 3)
                taxRowCount = rsTax.RecordCount
                accNames = "" : accOnAmts = "" : accTaxes = "" : totalTaxOn = 0 : totalTax = 0
                ' Each tax row adds one Chr(13)-separated line to three text columns. For example,
                ' rows (VAT, 100, 5) and (CST, 200, 4) give "VAT⏎CST", "100.00⏎200.00",
                ' "5.00⏎4.00" and totals 300 and 9. An empty account name becomes "BLANK" and an
                ' empty amount becomes "0.00".
                Do While Not rsTax.EOF
                    If rsTax!Accountname.Value.ToString <> "" Then taxAccountName = rsTax!Accountname.Value Else taxAccountName = "BLANK"
                    If rsTax!TaxOnAmt.Value.ToString <> "" Then taxOnAmtText = Format(((rsTax!TaxOnAmt.Value)), "########0.00") Else taxOnAmtText = "0.00"
                    If rsTax!TaxAmt.Value.ToString <> "" Then taxAmtText = Format(((rsTax!TaxAmt.Value)), "########0.00") Else taxAmtText = "0.00"
                    If accNames = "" Then accNames = taxAccountName Else accNames = accNames & Chr(13) & taxAccountName
                    If accOnAmts = "" Then accOnAmts = taxOnAmtText Else accOnAmts = accOnAmts & Chr(13) & taxOnAmtText
                    If accTaxes = "" Then accTaxes = taxAmtText Else accTaxes = accTaxes & Chr(13) & taxAmtText
                    ' The totals add the two-decimal formatted text, so each row is rounded before
                    ' it is summed.
                    totalTaxOn = Val(totalTaxOn) + Val(taxOnAmtText)
                    totalTax = Val(totalTax) + Val(taxAmtText)
                    rsTax.MoveNext()
                Loop
                If rsTax.State = 1 Then rsTax.Close()
                '    temp3
                rsTax.Open("select * from temp3", dbConn, 3, 3)
                rsTax.AddNew()
                rsTax!InvNo.Value = invoiceNos(idx)
                rsTax!AccName.Value = accNames
                rsTax!AccOnAmt.Value = accOnAmts
                rsTax!AccTax.Value = accTaxes
                rsTax!TotalOnTaxAmt.Value = Format(Val(totalTaxOn), "########0.00##")
                rsTax!TotalTaxAmt.Value = Format(Val(totalTax), "########0.00##")
                rsTax!pcode.Value = partyCode
                rsTax!curbal.Value = currentBalance
                rsTax!AdjBillno.Value = adjBillNo 'Invno of the adjusted bill name
                ' An empty adjustment date is written as DBNull because an empty string cannot be
                ' stored in a date column.
                If adjBillDate <> "" Then
                    rsTax!AdjBillDate.Value = adjBillDate 'Invoicedate
                Else
                    rsTax!AdjBillDate.Value = System.DBNull.Value
                End If
                rsTax!AdjBillGross.Value = adjBillGross
                rsTax!AdjAmt.Value = adjAmount
                rsTax!AdjBalance.Value = adjBalance
                ' adAffectCurrent commits only the newly added row before the next invoice reuses
                ' rsTax.
                rsTax.UpdateBatch(ADODB.AffectEnum.adAffectCurrent)
            Next idx
            recordOf = "TIN"
            ' The Sizedata rows for these invoices are ordered by Pno1 and Batchno, as the detail
            ' rows are, so their positions can be paired below. Lock type 2 lets RecPos be
            ' written.
            rsSize.Open("Select * From Sizedata Where recordof = '" & recordOf & "' And Rno in (" & P_Invno & ") Order By Pno1,Batchno,Autono", dbConn, 3, 2)
            sizePos = 0
            ' Pairs rows by position: the Nth Sizedata row (counting from 0) gets the AutoInc of
            ' the Nth detail row. For example, sizePos 2 takes the third detail row. The detail
            ' recordset is reopened for every size row, and a size row beyond the last detail row
            ' keeps its old RecPos.
            Do While Not rsSize.EOF
                rsDetail.Open("Select * From " & P_Dtable & " Where Sno in (" & P_Invno & ") Order By Pno1,Batchno,AutoInc", dbConn, 3)
                detailPos = 0
                Do While Not rsDetail.EOF
                    If Val(detailPos) = Val(sizePos) Then
                        rsSize!RecPos.Value = rsDetail!AutoInc.Value : Exit Do
                    End If
                    detailPos = detailPos + 1 : rsDetail.MoveNext()
                Loop
                rsDetail.Close()
                sizePos = sizePos + 1
                rsSize.UpdateBatch(ADODB.AffectEnum.adAffectCurrent)
                rsSize.UpdateBatch(ADODB.AffectEnum.adAffectCurrent)
                rsSize.MoveNext()
            Loop
            rsSize.Close()
            ' Returns one row per invoice with the party's district, area, state and
            ' sales-hierarchy names plus its temp3 summary. The LEFT JOINs keep an invoice even
            ' when any of these is missing.
            masterSql = "SELECT " & P_MTable & ".*,TEMP3.Accname As Accname ,temp3.AccOnAmt As AccOnAmt, temp3.AccTax As AccTax,temp3.TotalOnTaxAmt As TotalOnTaxAmt,temp3.TotalTaxAmt As TotalTaxAmt, district.districtname As districtname, area.areaname As areaname, state.statename As statename, msr.msrname As msrname, asm.asmname As asmname, rsm.rsmname As rsmname, dsm.dsmname As dsmname,temp3.AdjBillno As AdjBillno, temp3.AdjBillDate As AdjBillDate,temp3.AdjBillGross As AdjBillGross,temp3.AdjAmt As AdjAmt, temp3.AdjBalance As AdjBalance  FROM (((((" & P_MTable & " LEFT JOIN party ON " & P_MTable & ".pcode = party.pcode) LEFT JOIN (msr LEFT JOIN (asm LEFT JOIN (rsm LEFT JOIN dsm ON rsm.dsmno = dsm.dsmno) ON asm.rsmno = rsm.rsmno) ON msr.asmno = asm.asmno) ON party.msrno = msr.msrno) LEFT JOIN district ON party.partydistrict = district.districtno) LEFT JOIN area ON district.areano = area.areano) LEFT JOIN state ON area.stateno = state.stateno) LEFT JOIN temp3 on " & P_MTable & ".Sno =temp3.invno  Where " & P_MTable & ".Sno in (" & P_Invno & ")"
            ' This runs with the quoted invoice list before the detail recordset is opened at the
            ' end of the method.
            RG_PrepareTaxCalProductWise(P_Invno, 3, 0, "")
            ' Pivots InDetailVariety columns [1]..[15] into UV1–UV15 for QFR 'Q' or null,
            ' FUV1–FUV15 for 'F', and RUV1–RUV15 for 'R'. The other groups are zero-filled and
            ' summed per key, so a Q row with [1]=5 and an F row with [1]=2 merge into UV1=5 and
            ' FUV1=2.
            varietySql = "SELECT invno, pno1, batchno, productPos,EntType, SUM(A) AS UV1, SUM(A1) AS UV2, SUM(A2) AS UV3, SUM(A3) AS UV4, SUM(A4) AS UV5, SUM(A5) AS UV6, SUM(A6) AS UV7, SUM(A7)AS UV8, SUM(A8) AS UV9, SUM(A9) AS UV10, SUM(A10) AS UV11, SUM(A11) AS UV12, SUM(A12) AS UV13, SUM(A13) AS UV14, SUM(A14) AS UV15, SUM(B) AS FUV1," _
 & "SUM(B1) AS FUV2, SUM(B2) AS FUV3, SUM(B3) AS FUV4, SUM(B4) AS FUV5, SUM(B5) AS FUV6, SUM(B6) AS FUV7, SUM(B7) AS FUV8, SUM(B8) AS FUV9, SUM(B9)AS FUV10, SUM(B10) AS FUV11, SUM(B11) AS FUV12, SUM(B12) AS FUV13, SUM(B13) AS FUV14, SUM(B14) AS FUV15, SUM(C) AS RUV1, SUM(C1) AS RUV2, SUM(C2)" _
& "AS RUV3, SUM(C3) AS RUV4, SUM(C4) AS RUV5, SUM(C5) AS RUV6, SUM(C6) AS RUV7, SUM(C7) AS RUV8, SUM(C8) AS RUV9, SUM(C9) AS RUV10, SUM(C10)AS RUV11, SUM(C11) AS RUV12, SUM(C12) AS RUV13, SUM(C13) AS RUV14, SUM(C14) AS RUV15 FROM (SELECT  invno, pno1, batchno, productPos,EntType, [1] AS A, [2] AS A1, [3] AS A2, [4] AS A3, [5] AS A4, [6] AS A5, [7] AS A6, [8] AS A7, [9] AS A8, [10] AS A9, [11] AS A10,[12] AS A11, [13] AS A12, [14] AS A13, [15] AS A14, 0 AS B, 0 AS B1, 0 AS " _
& "B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, 0 AS B7, 0 AS B8, 0 AS B9, 0 AS B10,0 AS B11, 0 AS B12, 0 AS B13, 0 AS B14, 0 AS C, 0 AS C1, 0 AS C2, 0 AS C3, 0 AS C4, 0 AS C5, 0 AS C6, 0 AS C7, 0 AS C8, 0 AS C9, 0 AS C10, 0 AS C11, 0 AS C12, 0 AS C13, 0 AS C14 From InDetailVariety WHERE IIF(InDetailVariety.QFR IS NULL,'Q',InDetailVariety.QFR) = ('Q') AND (invno IN (" & P_Invno & "))" _
& "Union All SELECT invno, pno1, batchno, productPos,EntType, 0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, 0 AS A6, 0 AS A7, 0 AS A8, 0 AS A9, 0 AS A10, 0 AS A11, 0 AS A12,0 AS A13, 0 AS A14, [1] AS B, [2] AS B1, [3] AS B2, [4] AS B3, [5] AS B4, [6] AS B5, [7] AS B6, [8] AS B7, [9] AS B8, [10] AS B9, [11] AS B10, [12] AS B11, [13] AS B12, [14] AS B13, [15] AS B14, 0 AS C, 0 AS C1, 0 AS C2, 0 AS C3, 0 AS C4, 0 AS C5, 0 AS C6, 0 AS C7, 0 AS C8, " _
& "0 AS C9, 0 AS C10, 0 AS C11,0 AS C12, 0 AS C13, 0 AS C14 FROM InDetailVariety InDetailVariety_2 WHERE (QFR = 'F') AND (invno IN (" & P_Invno & ")) " _
& "Union All SELECT invno, pno1, batchno, productPos,EntType, 0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, 0 AS A6, 0 AS A7, 0 AS A8, 0 AS A9, 0 AS A10, 0 AS A11, 0 AS A12,0 AS A13, 0 AS A14, 0 AS B, 0 AS B1, 0 AS " _
& "B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, 0 AS B7, 0 AS B8, 0 AS B9, 0 AS B10, 0 AS B11, 0 AS B12, 0 AS B13," _
& "0 AS B14, [1] AS C, [2] AS C1, [3] AS C2, [4] AS C3, [5] AS C4, [6] AS C5, [7] AS C6, [8] AS C7, [9] AS C8, [10] AS C9, [11] AS C10, [12] AS C11, [13] AS C12,[14] AS C13, [15] AS C14 FROM InDetailVariety InDetailVariety_1 WHERE (QFR = 'R') AND (invno IN (" & P_Invno & "))) derivedtbl_1 GROUP " _
& "BY invno, pno1, batchno, productPos,EntType"
            ' The join conditions name transferindetail directly, so P_Dtable must be that table.
            ' Rows are kept only when the tax plan's orderby is 1 or absent, and when the variety
            ' EntType is 3201 or there is no variety match.
            detailSql = "SELECT " & P_Dtable & ".*, taxplan.percent AS Taxpercent, taxplan.printname AS TaxPrintname, party.pname AS Taxaccountname, party_1.pname AS Postingaccountname,temp4.string1, temp4.string2, temp4.string3, temp4.double1, AA.UV1 As UV1, AA.UV2 As UV2, AA.UV3 As UV3,AA.UV4 As UV4,AA.UV5 As UV5,AA.UV6 As UV6,AA.UV7 As UV7,AA.UV8 As UV8,AA.UV9 As UV9,AA.UV10 As UV10, " _
 & " AA.UV11 As UV11,AA.UV12 As UV12,AA.UV13 As UV13,AA.UV14 As UV14,AA.UV15 As UV15,AA.FUV1 As FUV1,AA.FUV2 As FUV2,AA.FUV3 As FUV3,AA.FUV4 As FUV4,AA.FUV5 As FUV5, " _
 & " AA.FUV6 As FUV6,AA.FUV7 As FUV7,AA.FUV8 As FUV8,AA.FUV9 As FUV9,AA.FUV10 As FUV10,AA.FUV11 As FUV11,AA.FUV12 As FUV12,AA.FUV13 As FUV13,AA.FUV14 As FUV14,AA.FUV15 As FUV15, " _
 & " AA.RUV1 As RUV1,AA.RUV2 As RUV2,AA.RUV3 As RUV3,AA.RUV4 As RUV4,AA.RUV5 As RUV5,AA.RUV6 As RUV6,AA.RUV7 As RUV7,AA.RUV8 As RUV8,AA.RUV9 As RUV9,AA.RUV10 As RUV10," _
 & " AA.RUV11 As RUV11,AA.RUV12 As RUV12,AA.RUV13 As RUV13,AA.RUV14 As RUV14,AA.RUV15 As RUV15 FROM ((((" & P_Dtable & " LEFT JOIN (" & varietySql & ") AS AA ON (transferindetail.productPos=AA.productPos)  AND (transferindetail.batchno=AA.batchno) AND (transferindetail.pno1=AA.pno1) AND (transferindetail.sno=AA.INVNO)) LEFT JOIN taxplan ON " & P_Dtable & ".taxper = taxplan.taxname) LEFT JOIN party ON taxplan.account = party.pcode) LEFT JOIN party AS party_1 ON  taxplan.taxplanaccount = party_1.pcode) LEFT JOIN temp4 ON (transferindetail.sno = temp4.InvNo) AND (transferindetail.pno1 = temp4.double2) AND (transferindetail.batchno = temp4.string4)  and (transferindetail.autoinc = temp4.double3) Where " & P_Dtable & ".Sno in (" & P_Invno & ")" _
 & " And IIF(taxplan.orderby Is Not Null,taxplan.orderby,1) = (1) AND IIF(AA.EntType IS NOT NULL,AA.EntType,3201)=(3201)"
            partySql = "Select * From Party" : productSql = "Select * From Product" : stockSql = "Select * From Stock" : companySql = "Select * From Company"
            copyMasterSql = "Select * From Pcopymaster Where Val(Pcopyno) In (" & copyList & ")"
            sizeDataSql = "Select * From Sizedata Where recordof = '" & recordOf & "'" : unitSql = "Select * From Unit"
            ' Chooses the return-detail table from the master table name, ignoring case and
            ' surrounding spaces. Any other name leaves returnTable empty.
            If LTrim(RTrim(UCase(P_MTable))) = "SALE" Then returnTable = "Salesreturndetail"
            If LTrim(RTrim(UCase(P_MTable))) = "PACK" Then returnTable = "Packreturndetail"
            If LTrim(RTrim(UCase(P_MTable))) = "TRANSFEROUT" Then returnTable = "Toutreturndetail"
            If LTrim(RTrim(UCase(P_MTable))) = "TRANSFERIN" Then returnTable = "Tinreturndetail"
            If LTrim(RTrim(UCase(P_MTable))) = "PURCHASE" Then returnTable = "Purreturndetail"
            ' Overwrites the earlier variety query, which detailSql has already embedded. This
            ' copy pivots OutDetailVariety in the same way for the return-detail query.
            varietySql = "SELECT   invno, pno1, batchno, productPos,ENTTYPE, SUM(A) AS UV1, SUM(A1) AS UV2, SUM(A2) AS UV3, SUM(A3) AS UV4, SUM(A4) AS UV5, SUM(A5) AS UV6, SUM(A6) AS UV7, SUM(A7)AS UV8, SUM(A8) AS UV9, SUM(A9) AS UV10, SUM(A10) AS UV11, SUM(A11) AS UV12, SUM(A12) AS UV13, SUM(A13) AS UV14, SUM(A14) AS UV15, SUM(B) AS FUV1," _
& "SUM(B1) AS FUV2, SUM(B2) AS FUV3, SUM(B3) AS FUV4, SUM(B4) AS FUV5, SUM(B5) AS FUV6, SUM(B6) AS FUV7, SUM(B7) AS FUV8, SUM(B8) AS FUV9, SUM(B9)AS FUV10, SUM(B10) AS FUV11, SUM(B11) AS FUV12, SUM(B12) AS FUV13, SUM(B13) AS FUV14, SUM(B14) AS FUV15, SUM(C) AS RUV1, SUM(C1) AS RUV2, SUM(C2)" _
& "AS RUV3, SUM(C3) AS RUV4, SUM(C4) AS RUV5, SUM(C5) AS RUV6, SUM(C6) AS RUV7, SUM(C7) AS RUV8, SUM(C8) AS RUV9, SUM(C9) AS RUV10, SUM(C10)AS RUV11, SUM(C11) AS RUV12, SUM(C12) AS RUV13, SUM(C13) AS RUV14, SUM(C14) AS RUV15 FROM (SELECT  invno, pno1, batchno, productPos,ENTTYPE, [1] AS A, [2] AS A1, [3] AS A2, [4] AS A3, [5] AS A4, [6] AS A5, [7] AS A6, [8] AS A7, [9] AS A8, [10] AS A9, [11] AS A10,[12] AS A11, [13] AS A12, [14] AS A13, [15] AS A14, 0 AS B, 0 AS B1, 0 AS " _
& "B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, 0 AS B7, 0 AS B8, 0 AS B9, 0 AS B10,0 AS B11, 0 AS B12, 0 AS B13, 0 AS B14, 0 AS C, 0 AS C1, 0 AS C2, 0 AS C3, 0 AS C4, 0 AS C5, 0 AS C6, 0 AS C7, 0 AS C8, 0 AS C9, 0 AS C10, 0 AS C11, 0 AS C12, 0 AS C13, 0 AS C14 From OutDetailVariety WHERE IIF(OutDetailVariety.QFR IS NULL,'Q',OutDetailVariety.QFR) = ('Q') AND (invno IN (" & P_Invno & "))" _
& "Union All SELECT invno, pno1, batchno, productPos,ENTTYPE,0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, 0 AS A6, 0 AS A7, 0 AS A8, 0 AS A9, 0 AS A10, 0 AS A11, 0 AS A12,0 AS A13, 0 AS A14, [1] AS B, [2] AS B1, [3] AS B2, [4] AS B3, [5] AS B4, [6] AS B5, [7] AS B6, [8] AS B7, [9] AS B8, [10] AS B9, [11] AS B10, [12] AS B11, [13] AS B12, [14] AS B13, [15] AS B14, 0 AS C, 0 AS C1, 0 AS C2, 0 AS C3, 0 AS C4, 0 AS C5, 0 AS C6, 0 AS C7, 0 AS C8, " _
& "0 AS C9, 0 AS C10, 0 AS C11,0 AS C12, 0 AS C13, 0 AS C14 FROM OutDetailVariety OutDetailVariety_2 WHERE (QFR = 'F') AND (invno IN (" & P_Invno & ")) " _
& "Union All SELECT invno, pno1, batchno, productPos,ENTTYPE,0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, 0 AS A6, 0 AS A7, 0 AS A8, 0 AS A9, 0 AS A10, 0 AS A11, 0 AS A12,0 AS A13, 0 AS A14, 0 AS B, 0 AS B1, 0 AS " _
& "B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, 0 AS B7, 0 AS B8, 0 AS B9, 0 AS B10, 0 AS B11, 0 AS B12, 0 AS B13," _
& "0 AS B14, [1] AS C, [2] AS C1, [3] AS C2, [4] AS C3, [5] AS C4, [6] AS C5, [7] AS C6, [8] AS C7, [9] AS C8, [10] AS C9, [11] AS C10, [12] AS C11, [13] AS C12,[14] AS C13, [15] AS C14 FROM OutDetailVariety OutDetailVariety_1 WHERE (QFR = 'R') AND (invno IN (" & P_Invno & "))) derivedtbl_1 GROUP " _
& "BY invno, pno1, batchno, productPos,ENTTYPE"
            ' Return lines are matched on Creditno rather than Sno. They are kept only when the
            ' variety EntType is 3202 or there is no variety match, with the same tax-plan orderby
            ' rule as the detail query.
            returnDetailSql = "SELECT " & returnTable & ".*, taxplan.percent AS Taxpercent, taxplan.printname AS TaxPrintname, party.pname AS Taxaccountname,  party_1.pname AS Postingaccountname,AA.UV1 As UV1, AA.UV2 As UV2, AA.UV3 As UV3,AA.UV4 As UV4,AA.UV5 As UV5,AA.UV6 As UV6,AA.UV7 As UV7,AA.UV8 As UV8,AA.UV9 As UV9,AA.UV10 As UV10, " _
& " AA.UV11 As UV11,AA.UV12 As UV12,AA.UV13 As UV13,AA.UV14 As UV14,AA.UV15 As UV15,AA.FUV1 As FUV1,AA.FUV2 As FUV2,AA.FUV3 As FUV3,AA.FUV4 As FUV4,AA.FUV5 As FUV5, " _
& " AA.FUV6 As FUV6,AA.FUV7 As FUV7,AA.FUV8 As FUV8,AA.FUV9 As FUV9,AA.FUV10 As FUV10,AA.FUV11 As FUV11,AA.FUV12 As FUV12,AA.FUV13 As FUV13,AA.FUV14 As FUV14,AA.FUV15 As FUV15, " _
& " AA.RUV1 As RUV1,AA.RUV2 As RUV2,AA.RUV3 As RUV3,AA.RUV4 As RUV4,AA.RUV5 As RUV5,AA.RUV6 As RUV6,AA.RUV7 As RUV7,AA.RUV8 As RUV8,AA.RUV9 As RUV9,AA.RUV10 As RUV10, AA.RUV11 As RUV11,AA.RUV12 As RUV12,AA.RUV13 As RUV13,AA.RUV14 As RUV14,AA.RUV15 As RUV15 " _
& " FROM (" & returnTable & " LEFT JOIN (" & varietySql & ") AS AA ON (" & returnTable & ".productPos=AA.productPos)  AND (" & returnTable & ".batchno=AA.batchno) AND (" & returnTable & ".pno1=AA.pno1) AND (" & returnTable & ".Creditno=AA.INVNO)) LEFT JOIN ((taxplan LEFT JOIN party ON taxplan.account = party.pcode) " _
& " LEFT JOIN party AS party_1 ON taxplan.taxplanaccount = party_1.pcode) ON " & returnTable & ".taxtype = taxplan.taxname " _
& " Where " & returnTable & ".Creditno in (" & P_Invno & ") And IIF(taxplan.orderby Is Not Null,taxplan.orderby,1) = (1) AND IIF(AA.EntType IS NOT NULL,AA.EntType,3202)=(3202)"
            ' The order of this list sets each recordset's index, and the indexes are bound to
            ' report tables by position. Master is 0, detail 1, party 2, product 3, stock 4,
            ' company 5, copies 6, sizedata 7, unit 8 and return detail 9, so the report's tables
            ' must follow this order.
            allQueries = masterSql & "::" & detailSql & "::" & partySql & "::" & productSql & "::" & stockSql & "::" & companySql & "::" & copyMasterSql & "::" & sizeDataSql & "::" & unitSql & "::" & returnDetailSql
            ' These counts are correlated with the outer UPDATE through Product.Pno1. A product
            ' qualifies when it appears on a detail or return line of these invoices.
            detailCountSql = "Select Count(" & P_Dtable & ".Pno1) From " & P_Dtable & " Where " & P_Dtable & ".Pno1 = Product.Pno1 And " & P_Dtable & ".Sno in (" & P_Invno & ")"
            returnCountSql = "Select Count(" & returnTable & ".Pno1) From " & returnTable & " Where " & returnTable & ".Pno1 = Product.Pno1 And " & returnTable & ".Creditno in (" & P_Invno & ")"
            ' First clears compdetail for the qualifying products so that the append step below
            ' starts empty. Without this, names would pile up across repeated previews.
            rsSize.Open("UPDATE product INNER JOIN (prodcompdetail INNER JOIN [comp] ON prodcompdetail.compno = [comp].compno) ON product.pno1 = prodcompdetail.pno" _
           & " SET product.compdetail = null Where iif((" & detailCountSql & ") Is Not Null,(" & detailCountSql & "),0) > (0) Or iif((" & returnCountSql & ") Is Not Null,(" & returnCountSql & "),0) > (0)", dbConn, 2, 2)
            ' The join yields one row per product component, and each row appends its name, so a
            ' product with components A and B ends as "A + B".
            rsSize.Open("UPDATE product INNER JOIN (prodcompdetail INNER JOIN [comp] ON prodcompdetail.compno = [comp].compno) ON product.pno1 = prodcompdetail.pno" _
           & " SET product.compdetail = iif(product.compdetail Is Not Null,product.compdetail + ' + ' + [comp].compname,[comp].compname) Where iif((" & detailCountSql & ") Is Not Null,(" & detailCountSql & "),0) > (0) Or iif((" & returnCountSql & ") Is Not Null,(" & returnCountSql & "),0) > (0)", dbConn, 2, 2)
            ' copyNo is reused here as the upper bound: ten queries give UBound 9, so the array
            ' holds indexes 0 to 9.
            queryList = Split(allQueries, "::") : copyNo = UBound(queryList)
            ReDim reportRecordsets(copyNo)
            For rsIndex = LBound(queryList) To UBound(queryList) Step 1
                reportRecordsets(rsIndex) = New ADODB.Recordset
                reportRecordsets(rsIndex).Open(queryList(rsIndex), dbConn, 2)
            Next rsIndex
            rptDoc = Nothing : rptDoc = New CrystalDecisions.CrystalReports.Engine.ReportDocument
            reportFile = WArea & "\" & P_RptName
            rptDoc.FileName = reportFile
            ' Report tables are counted from 1 but recordsets from 0, so report table 1 gets
            ' recordset 0 (the master query).
            For tableNo = 1 To rptDoc.Database.Tables.Count Step 1
                rptDoc.Database.Tables(tableNo - 1).SetDataSource(reportRecordsets(tableNo - 1))
            Next tableNo
            If rptDoc.Subreports.Count > 0 Then
                For subIndex As Integer = 0 To rptDoc.Subreports.Count - 1 Step 1
                    For idx = 0 To rptDoc.Subreports.Item(subIndex).Database.Tables.Count - 1 Step 1
                        ' Each subreport's tables are also bound from recordset 0 upward, so
                        ' subreport table k receives query k whatever that table is named.
                        rptDoc.Subreports.Item(subIndex).Database.Tables(idx).SetDataSource(reportRecordsets(idx))
                    Next idx
                Next subIndex
            End If
            ' Verification and refresh run only after every table and subreport table has its data
            ' source.
            rptDoc.VerifyDatabase()
            rptDoc.Refresh()
            ' The integer is applied as a paper size, and the value 256 is replaced with the
            ' printer's default paper size.
            rptDoc.PrintOptions.PaperSize = P_Papersize
            If P_Papersize = "256" Then rptDoc.PrintOptions.PaperSize = CrystalDecisions.Shared.PaperSize.DefaultPaperSize
            If P_Orientation = 1 Then rptDoc.PrintOptions.PaperOrientation = CrystalDecisions.Shared.PaperOrientation.Portrait
            If P_Orientation = 2 Then rptDoc.PrintOptions.PaperOrientation = CrystalDecisions.Shared.PaperOrientation.Landscape
            ' PageMargins is a structure, so the changes to this copy take effect only through
            ' ApplyPageMargins.
            Dim margins As CrystalDecisions.Shared.PageMargins = rptDoc.PrintOptions.PageMargins
            If P_Top > 0 Then margins.topMargin = Sk_ConvInchtoPixel(P_Top)
            If P_Bottom > 0 Then margins.bottomMargin = Sk_ConvInchtoPixel(P_Bottom)
            If P_Left > 0 Then margins.leftMargin = Sk_ConvInchtoPixel(P_Left)
            If P_Right > 0 Then margins.rightMargin = Sk_ConvInchtoPixel(P_Right)
            rptDoc.PrintOptions.ApplyPageMargins(margins)

            ' PrinterNamejk is module-level state, and it is applied in both the preview and the
            ' export paths.
            rptDoc.PrintOptions.PrinterName = PrinterNamejk
            ' ShowDialog is modal, so the cleanup below runs only after the user closes the
            ' viewer.
            If P_Type = 0 Then
                .Sk_CViewer.ReportSource = rptDoc
                .Sk_CViewer.Zoom(100)
                .ShowDialog()
            Else
                ' The export name uses the quoted list, so two invoices give "TIN-'T1','T2'".
                exportName = "TIN-" & P_Invno
                exportedFile = Sk_ExportCrystalReport(rptDoc, P_Type, exportName, 1)
                ' The exported file is opened only when the helper returns a non-blank path. Show
                ' command 3 asks Windows to open it maximized with its default application.
                If Not LTrim(RTrim(exportedFile)) = "" Then 'Open For Excel Export
                    ShellExecute(frmReport.Handle.ToInt32, "Open", exportedFile, Nothing, Nothing, 3)
                End If
            End If
            ' Cleanup runs after either viewing or exporting. The recordsets are closed before the
            ' shared connection, and the report document is closed and disposed after that.
            For rsIndex = LBound(reportRecordsets) To UBound(reportRecordsets) Step 1
                reportRecordsets(rsIndex).Close()
            Next rsIndex
            dbConn.Close()
            rptDoc.Close()
            rptDoc.Dispose()
            ' When Sk_TempReport.rpt exists, it is copied over the report file in WArea and then
            ' deleted.
            If Sk_FileExists("Sk_TempReport.rpt") Then
                fso = CreateObject("Scripting.FilesystemObject")
                tempReportFile = WArea & "\Sk_TempReport.rpt"
                targetReportFile = WArea & "\" & P_RptName
                fso.CopyFile(tempReportFile, targetReportFile)
                fso.DeleteFile(tempReportFile)
            End If
        End With
        ' The form is closed in both paths, after the viewer dialog has returned or the export has
        ' finished.
        frmReport.Close()
    End Function
End Module
