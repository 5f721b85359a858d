' Builds a Crystal Reports preview or export of one or more purchase invoices from a
' comma-separated invoice list. The raw list is split and re-quoted into an SQL IN list, then
' temp3 is rebuilt with one summary row per invoice (tax lines plus bill-adjustment figures) and
' the Sizedata rows are stamped with detail-row positions. Ten SQL statements are then joined with
' "::", opened in that order on one ADODB connection, and bound by position to the report's tables
' and to each subreport's tables. Print options come from the optional arguments, and P_Type
' chooses between a modal viewer and an export that is opened afterwards.
Imports ADODB
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Partial Module asModSaleInvoicePrint
    ''' <summary>
    ''' Always returns Nothing. Because the arguments are ByRef, the caller sees P_Invno rewritten
    ''' as a quoted IN list and any positive margin replaced by its Sk_ConvInchtoPixel value. P_Type
    ''' 0 shows the viewer and any other value exports.
    ''' </summary>
    Function SK_PurchaseInvPreview(ByRef P_RptName As String, ByRef P_Invno As String, ByRef P_MTable As String, _
    ByRef P_Dtable As String, Optional ByRef P_Type As Integer = 0, Optional ByRef P_PrtSetup As Integer = 0, _
    Optional ByRef P_Papersize As Integer = 0, Optional ByRef P_Height As Integer = 0, Optional ByRef P_Width As Integer = 0, _
    Optional ByRef P_Orientation As Integer = 0, Optional ByRef P_Top As Integer = 0, Optional ByRef P_Bottom As Integer = 0, _
    Optional ByRef P_Left As Integer = 0, Optional ByRef P_Right As Integer = 0, Optional ByRef NoofCopies As Short = 0, Optional ByRef P_ProdOrder As Short = 0)

        ' On any failing statement the handler shows the message and resumes at the next
        ' statement, so the rest of the function still runs.
        On Error GoTo Errhandler
        Dim W_RetCountSql As String = String.Empty, W_DtlCountSql As String = String.Empty, W_AllSql As String = String.Empty
        Dim RG_OtherDetail As String = String.Empty, W_tbl As String = String.Empty, W_UnitSql As String = String.Empty
        Dim W_Sizedetail As String = String.Empty, W_Pcopymaster As String = String.Empty, W_CompanyDetail As String = String.Empty
        Dim W_Stockdetail As String = String.Empty, W_ProductDetail As String = String.Empty, W_Partyddetail As String = String.Empty
        Dim W_OtherDetail As String = String.Empty, W_MainSql As String = String.Empty, W_TempRpt As String = String.Empty
        Dim W_pcode As Integer, W_CurBal As String
        Dim TblRptconn As Connection, TblRptRecordset As Recordset, TblRptRecordset2 As Recordset, TblRptRecordset4 As Recordset
        Dim vopt As String, W_Invnolist As String, Vinvno As String
        Dim W_AccNameList As String, W_TaxOnAmtList As String, W_TaxAmtList As String
        Dim strforminv As String, strInvFolder As String
        Dim loopvar As Integer, no_var As Integer
        Dim Rptfilt As String, Vauth As String
        Dim i As Integer, j As Integer
        Dim RepTbl() As Recordset
        Dim W_Temp As Integer, W_Counter As Integer
        Dim W_CopyNo As Integer
        Dim TmpArr() As String, Tmpstr1() As String
        Dim Ind As Integer
        Dim W_RptFile As String
        Dim W_BillAdjNo As String, W_BillAdjDate As String, W_BillAdjGross As String, W_AdjAmount As String, W_AdjOSAmount As String
        Dim W_TaxAccName As String, W_TaxOnAmt As String, W_RowTaxAmt As String
        Dim W_TotTaxOnAmt As Double, W_TaxAmt As Double
        Dim RG_TaxCalSP_Variety As String
        Dim W_objFile As Object

        ' Builds the copy list used by the Pcopymaster filter: NoofCopies 3 gives "'1','2','3'",
        ' and 0 or a negative count gives "'1'".
        Dim W_CopyList As String = String.Empty
        SK_PurchaseInvPreview = Nothing
        Dim OBJFRMREPORT As New Sk_FrmReport()
        Dim FRMREPORT As Sk_FrmReport = OBJFRMREPORT
        If Val(NoofCopies) > 0 Then
            For W_CopyNo = 1 To Val(NoofCopies)
                If W_CopyList = "" Then
                    W_CopyList = "'" & W_CopyNo & "'"
                Else
                    W_CopyList = W_CopyList & ",'" & W_CopyNo & "'"
                End If
            Next
        Else
            W_CopyList = "'1'"
        End If

        TblRptconn = New ADODB.Connection
        TblRptRecordset = New ADODB.Recordset
        TblRptRecordset2 = New ADODB.Recordset
        TblRptRecordset4 = New ADODB.Recordset
        ' This one connection serves every query below and is also passed to the tax and
        ' adjustment helpers.
        TblRptconn.Open(ConnectionString)
        FRMREPORT.Text = "Print Preview"
        vopt = "3"
        W_Invnolist = P_Invno
        Vinvno = ""
        ' Each invoice number is quoted and its apostrophes doubled, so "A1,B'2" becomes
        ' "'A1','B''2'". Items are not trimmed, so "A1, B2" yields "' B2'" with the space kept.
        TmpArr = Split(W_Invnolist, ",")
        For Ind = LBound(TmpArr) To UBound(TmpArr)
            If Vinvno = "" Then
                Vinvno = "'" & Replace(TmpArr(Ind), "'", "''") & "'"
            Else
                Vinvno = Vinvno & ",'" & Replace(TmpArr(Ind), "'", "''") & "'"
            End If
        Next
        ' From here on P_Invno is the quoted list that every IN clause uses, while TmpArr keeps
        ' the raw numbers for the per-invoice steps.
        P_Invno = Vinvno

        If TblRptRecordset2.State = 1 Then TblRptRecordset2.Close()
        ' temp3 is emptied first so only the invoices in this call get summary rows for the main
        ' query's join.
        TblRptRecordset2.Open("delete from temp3", TblRptconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        For Ind = LBound(TmpArr) To UBound(TmpArr)
            ' Runs for each invoice before Invtaxdetail is read, with the same type 3 that vopt
            ' carries into the filter below.
            Call SK_InvTaxDetail((TmpArr(Ind)), (TblRptconn), 3, 0, "")
            ' The adjustment outputs are cleared on every pass so one invoice never keeps the
            ' previous invoice's values if the helper leaves them untouched.
            W_BillAdjNo = ""
            W_BillAdjDate = ""
            W_BillAdjGross = ""
            W_AdjAmount = ""
            W_AdjOSAmount = ""
            Call Sk_BillAdjustmentDetail(TmpArr(Ind), 6, TblRptconn, W_BillAdjNo, W_BillAdjDate, W_BillAdjGross, W_AdjAmount, W_AdjOSAmount, Nothing, Nothing)
            
            If TblRptRecordset2.State = 1 Then TblRptRecordset2.Close()
            ' Reads this invoice's tax lines whose Type evaluates to the vopt value.
            TblRptRecordset2.Open("Select * From Invtaxdetail Where Invno = '" & Replace(TmpArr(Ind), "'", "''") & "' And Val(Type) = '" & vopt & "'", TblRptconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            loopvar = TblRptRecordset2.RecordCount
            W_AccNameList = ""
            W_TaxOnAmtList = ""
            W_TaxAmtList = ""
            W_TotTaxOnAmt = 0
            W_TaxAmt = 0
            ' Builds three parallel vbCr-separated lists, one line per tax row, so the report can
            ' print aligned multi-line columns. A blank account becomes "BLANK" and an empty
            ' amount becomes "0.00".
            While Not TblRptRecordset2.EOF
                If TblRptRecordset2.Fields("Accountname").Value <> "" Then
                    W_TaxAccName = TblRptRecordset2.Fields("Accountname").Value
                Else
                    W_TaxAccName = "BLANK"
                End If
                If TblRptRecordset2.Fields("TaxOnAmt").Value.ToString <> "" Then
                    ' "########0.00" gives two decimals without grouping, so 1234.5 becomes
                    ' "1234.50".
                    W_TaxOnAmt = Format(TblRptRecordset2.Fields("TaxOnAmt").Value, "########0.00")
                Else
                    W_TaxOnAmt = "0.00"
                End If
                If TblRptRecordset2.Fields("TaxAmt").Value.ToString <> "" Then
                    W_RowTaxAmt = Format(TblRptRecordset2.Fields("TaxAmt").Value, "########0.00")
                Else
                    W_RowTaxAmt = "0.00"
                End If
                If W_AccNameList = "" Then
                    W_AccNameList = W_TaxAccName
                Else
                    W_AccNameList = W_AccNameList & vbCr & W_TaxAccName
                End If
                If W_TaxOnAmtList = "" Then
                    W_TaxOnAmtList = W_TaxOnAmt
                Else
                    W_TaxOnAmtList = W_TaxOnAmtList & vbCr & W_TaxOnAmt
                End If
                If W_TaxAmtList = "" Then
                    W_TaxAmtList = W_RowTaxAmt
                Else
                    W_TaxAmtList = W_TaxAmtList & vbCr & W_RowTaxAmt
                End If

                ' Totals add the already formatted strings, so they sum two-decimal values. For
                ' example, rows of 100 and 50.5 give "100.00" and "50.50" in the lists and 150.5
                ' as the total.
                W_TotTaxOnAmt = Val(W_TotTaxOnAmt) + CDbl(W_TaxOnAmt)
                W_TaxAmt = Val(W_TaxAmt) + CDbl(W_RowTaxAmt)

                TblRptRecordset2.MoveNext()
            End While
            'multi rec
            If TblRptRecordset2.State = 1 Then TblRptRecordset2.Close()
            TblRptRecordset2.Open("select * from temp3", TblRptconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic)
            ' Appends exactly one temp3 row per invoice, keyed by the raw invoice number that the
            ' main query joins on.
            TblRptRecordset2.AddNew()
            TblRptRecordset2.Fields("InvNo").Value = TmpArr(Ind)
            TblRptRecordset2.Fields("AccName").Value = W_AccNameList
            TblRptRecordset2.Fields("AccOnAmt").Value = W_TaxOnAmtList
            TblRptRecordset2.Fields("AccTax").Value = W_TaxAmtList
            ' "########0.00##" keeps between two and four decimals, so 150.5 is written as
            ' "150.50" and 1.23456 as "1.2346".
            TblRptRecordset2.Fields("TotalOnTaxAmt").Value = Format(Val(W_TotTaxOnAmt), "########0.00##")
            TblRptRecordset2.Fields("TotalTaxAmt").Value = Format(Val(W_TaxAmt), "########0.00##")
            TblRptRecordset2.Fields("pcode").Value = W_pcode
            TblRptRecordset2.Fields("curbal").Value = W_CurBal

            TblRptRecordset2.Fields("AdjBillno").Value = W_BillAdjNo
            ' An empty adjustment date is stored as a database null rather than an empty string.
            If W_BillAdjDate <> "" Then : TblRptRecordset2.Fields("AdjBillDate").Value = W_BillAdjDate
            Else : TblRptRecordset2.Fields("AdjBillDate").Value = System.DBNull.Value
            End If
            TblRptRecordset2.Fields("AdjBillGross").Value = W_BillAdjGross
            TblRptRecordset2.Fields("AdjAmt").Value = W_AdjAmount
            TblRptRecordset2.Fields("AdjBalance").Value = W_AdjOSAmount
            ' Commits only the row just added.
            TblRptRecordset2.UpdateBatch(AffectEnum.adAffectCurrent)
        Next

        If TblRptRecordset2.State = 1 Then TblRptRecordset2.Close()

        Vauth = "PUR"

        ' Sizedata rows for these invoices are sorted by Pno1 and Batchno, like the detail query
        ' below, so the nth Sizedata row lines up with the nth detail row.
        TblRptRecordset.Open("Select * From Sizedata Where recordof = '" & Vauth & "' And Rno IN (" & P_Invno & ")  Order By Pno1,Batchno,Autono", TblRptconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockPessimistic)
        W_Counter = 0

        While Not TblRptRecordset.EOF

            ' The detail recordset is reopened for every Sizedata row and walked from the start
            ' until it reaches the row whose index equals W_Counter.
            TblRptRecordset4.Open("Select * From " & P_Dtable & " Where Sno IN (" & P_Invno & ") Order By Pno1,Batchno,AutoInc", TblRptconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            W_Temp = 0
            While Not TblRptRecordset4.EOF

                ' Copies the matching detail row's AutoInc into RecPos, so the third Sizedata row
                ' (counter 2) gets the third detail row's AutoInc. If there are fewer detail rows,
                ' RecPos keeps its old value.
                If Val(W_Temp) = Val(W_Counter) Then
                    TblRptRecordset.Fields("RecPos").Value = TblRptRecordset4.Fields("AutoInc").Value
                    Exit While
                End If
                W_Temp = W_Temp + 1
                TblRptRecordset4.MoveNext()
            End While
            TblRptRecordset4.Close()

            W_Counter = W_Counter + 1


            ' Writes the RecPos change for the current Sizedata row before moving on.
            TblRptRecordset.UpdateBatch(AffectEnum.adAffectCurrent)

            TblRptRecordset.UpdateBatch(AffectEnum.adAffectCurrent)

            TblRptRecordset.MoveNext()
        End While
        TblRptRecordset.Close()


        ' The header query keeps every P_MTable row through LEFT JOINs to party, the msr, asm,
        ' rsm, dsm chain and the district, area, state chain. temp3 is joined on invoice number to
        ' add the tax and adjustment summary.
        W_MainSql = "SELECT " & P_MTable & ".*,TEMP3.Accname As Accname ,TEMP3.AccOnAmt As AccOnAmt,TEMP3.AccTax As AccTax," & _
                        "TEMP3.TotalOnTaxAmt As TotalOnTaxAmt,TEMP3.TotalTaxAmt As TotalTaxAmt, district.districtname As districtname, area.areaname As areaname, state.statename As statename, msr.msrname As msrname, asm.asmname As asmname, rsm.rsmname As rsmname, dsm.dsmname As dsmname," & _
                        "TEMP3.AdjBillno As AdjBillno, TEMP3.AdjBillDate As AdjBillDate," & _
                         "TEMP3.AdjBillGross As AdjBillGross,TEMP3.AdjAmt As AdjAmt, TEMP3.AdjBalance As AdjBalance  FROM (((((" & P_MTable & " LEFT JOIN party ON " & P_MTable & ".pcode = " & _
                        "party.pcode) LEFT JOIN (msr LEFT JOIN (asm LEFT JOIN (rsm LEFT JOIN dsm ON rsm.dsmno = " & _
                        "dsm.dsmno) ON asm.rsmno = rsm.rsmno) ON msr.asmno = asm.asmno) ON party.msrno = " & _
                        "msr.msrno) LEFT JOIN district ON party.partydistrict = district.districtno) LEFT JOIN area ON district.areano = area.areano) LEFT JOIN state ON area.stateno = state.stateno) LEFT JOIN temp3 ON PURCHASE.sno = temp3.invno Where " & P_MTable & ".Sno IN( " & P_Invno & ")"

        ' Runs before the detail query is built; that query reads temp4 and purchaseDetailVariety.
        Call RG_PrepareTaxCalProductWise(P_Invno, 2, 0, "")

        ' Pivots purchaseDetailVariety columns [1] to [15] into three sets. QFR 'Q' or null feeds
        ' UV1-UV15, 'F' feeds FUV1-FUV15 and 'R' feeds RUV1-RUV15, each UNION ALL branch putting
        ' zeros in the other sets. SUM per invoice, pno1, batchno and productPos then merges them,
        ' so a Q row with [1]=5 and an F row with [1]=2 give UV1=5 and FUV1=2.
        RG_TaxCalSP_Variety = "SELECT invno, pno1, batchno, productPos, SUM(A) AS UV1, SUM(A1) AS UV2, SUM(A2) AS UV3, SUM(A3) AS UV4, SUM(A4) AS UV5, " & _
       "SUM(A5) AS UV6, SUM(A6) AS UV7, SUM(A7)AS UV8, SUM(A8) AS UV9, SUM(A9) AS UV10, SUM(A10) AS UV11, " & _
       "SUM(A11) AS UV12, SUM(A12) AS UV13, SUM(A13) AS UV14, SUM(A14) AS UV15, SUM(B) AS FUV1,SUM(B1) AS FUV2, " & _
       "SUM(B2) AS FUV3, SUM(B3) AS FUV4, SUM(B4) AS FUV5, SUM(B5) AS FUV6, SUM(B6) AS FUV7, SUM(B7) AS FUV8, SUM(B8) AS FUV9, SUM(B9)AS FUV10, SUM(B10) AS FUV11, SUM(B11) AS FUV12, " & _
       "SUM(B12) AS FUV13, SUM(B13) AS FUV14, SUM(B14) AS FUV15, SUM(C) AS RUV1, SUM(C1) AS RUV2, SUM(C2)AS RUV3, SUM(C3) AS RUV4, SUM(C4) AS RUV5, " & _
       "SUM(C5) AS RUV6, SUM(C6) AS RUV7, SUM(C7) AS RUV8, SUM(C8) AS RUV9, SUM(C9) AS RUV10, SUM(C10)AS RUV11, " & _
       "SUM(C11) AS RUV12, SUM(C12) AS RUV13, SUM(C13) AS RUV14, SUM(C14) AS RUV15" & _
       " FROM (SELECT  invno, pno1, batchno, productPos, [1] AS A, [2] AS A1, [3] AS A2, [4] AS A3, [5] AS A4, " & _
       "[6] AS A5, [7] AS A6, [8] AS A7, [9] AS A8, [10] AS A9, [11] AS A10,[12] AS A11, [13] AS A12, [14] AS A13, [15] AS A14, 0 AS B, 0 AS B1, 0 AS B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, 0 AS B7, 0 AS B8, 0 AS B9, 0 AS B10," & _
       "0 AS B11, 0 AS B12, 0 AS B13, 0 AS B14, 0 AS C, 0 AS C1, 0 AS C2, 0 AS C3, 0 AS C4, 0 AS C5, 0 AS C6, 0 AS C7, 0 AS C8, 0 AS C9, 0 AS C10, " & _
       "0 AS C11, 0 AS C12, 0 AS C13, 0 AS C14" & _
       " From purchaseDetailVariety WHERE IIF(purchaseDetailVariety.QFR IS NULL,'Q',purchaseDetailVariety.QFR) = ('Q') AND (invno IN (" & P_Invno & "))" & _
       "Union All SELECT invno, pno1, batchno, productPos, 0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, 0 AS A6, 0 AS A7, 0 AS A8, 0 AS A9, 0 AS A10, 0 AS A11, 0 AS A12,0 AS A13, 0 AS A14, [1] AS B, [2] AS B1, [3] AS B2, " & _
       "[4] AS B3, [5] AS B4, [6] AS B5, [7] AS B6, [8] AS B7, [9] AS B8, [10] AS B9, [11] AS B10, [12] AS B11, [13] AS B12, [14] AS B13, [15] AS B14, 0 AS C, 0 AS C1, 0 AS C2, 0 AS C3, " & _
       "0 AS C4, 0 AS C5, 0 AS C6, 0 AS C7, 0 AS C8, 0 AS C9, 0 AS C10, 0 AS C11,0 AS C12, 0 AS C13, 0 AS C14" & _
       " FROM purchaseDetailVariety purchaseDetailVariety_2 WHERE (QFR = 'F') AND (invno IN (" & P_Invno & "))" & _
       " Union All SELECT invno, pno1, batchno, productPos, 0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, 0 AS A6, 0 AS A7, 0 AS A8, 0 AS A9, 0 AS A10, 0 AS A11, 0 AS A12,0 AS A13, 0 AS A14, " & _
       "0 AS B, 0 AS B1, 0 AS B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, 0 AS B7, 0 AS B8, 0 AS B9, 0 AS B10, 0 AS B11, 0 AS B12, 0 AS B13,0 AS B14, [1] AS C, [2] AS C1, [3] AS C2, [4] AS C3, " & _
       "[5] AS C4, [6] AS C5, [7] AS C6, [8] AS C7, [9] AS C8, [10] AS C9, [11] AS C10, [12] AS C11, [13] AS C12,[14] AS C13, [15] AS C14" & _
       " FROM purchaseDetailVariety purchaseDetailVariety_1 WHERE (QFR = 'R') AND (invno IN (" & P_Invno & "))) derivedtbl_1" & _
       " GROUP BY invno, pno1, batchno, productPos"

        ' Detail lines are joined to the variety pivot on the line key, to taxplan by tax name, to
        ' party twice for the tax account and the posting account names, and to temp4 per line.
        ' The orderby filter keeps taxplan order 1 and also lines that have no taxplan match,
        ' because null counts as 1.
        W_OtherDetail = "SELECT " & P_Dtable & ".*, taxplan.percent AS Taxpercent, taxplan.printname AS TaxPrintname, " & _
        "party.pname AS Taxaccountname, party_1.pname AS Postingaccountname, temp4.string1, temp4.string2, temp4.string3, temp4.double1, " & _
        " AA.UV1 As UV1, AA.UV2 As UV2, AA.UV3 As UV3,AA.UV4 As UV4,AA.UV5 As UV5,AA.UV6 As UV6,AA.UV7 As UV7,AA.UV8 As UV8,AA.UV9 As UV9,AA.UV10 As UV10, " & _
        " AA.UV11 As UV11,AA.UV12 As UV12,AA.UV13 As UV13,AA.UV14 As UV14,AA.UV15 As UV15,AA.FUV1 As FUV1,AA.FUV2 As FUV2,AA.FUV3 As FUV3,AA.FUV4 As FUV4,AA.FUV5 As FUV5, " & _
        " AA.FUV6 As FUV6,AA.FUV7 As FUV7,AA.FUV8 As FUV8,AA.FUV9 As FUV9,AA.FUV10 As FUV10,AA.FUV11 As FUV11,AA.FUV12 As FUV12,AA.FUV13 As FUV13,AA.FUV14 As FUV14,AA.FUV15 As FUV15, " & _
        " AA.RUV1 As RUV1,AA.RUV2 As RUV2,AA.RUV3 As RUV3,AA.RUV4 As RUV4,AA.RUV5 As RUV5,AA.RUV6 As RUV6,AA.RUV7 As RUV7,AA.RUV8 As RUV8,AA.RUV9 As RUV9,AA.RUV10 As RUV10, AA.RUV11 As RUV11,AA.RUV12 As RUV12,AA.RUV13 As RUV13,AA.RUV14 As RUV14,AA.RUV15 As RUV15" & _
        " FROM ((((" & P_Dtable & " LEFT JOIN (" & RG_TaxCalSP_Variety & ") AS AA ON (Purchasedetail.productPos=AA.productPos)  AND (Purchasedetail.batchno=AA.batchno) AND (Purchasedetail.pno1=AA.pno1) AND (Purchasedetail.sno=AA.INVNO)) LEFT JOIN taxplan ON " & P_Dtable & ".taxper = taxplan.taxname) " & _
        " LEFT JOIN party ON taxplan.account = party.pcode) LEFT JOIN party AS party_1 ON taxplan.taxplanaccount = party_1.pcode ) " & _
         " LEFT JOIN temp4 ON (Purchasedetail.sno = temp4.InvNo) AND (Purchasedetail.pno1 = temp4.double2) AND (Purchasedetail.batchno = temp4.string4) and (Purchasedetail.autoinc = temp4.double3) " & _
        " Where " & P_Dtable & ".Sno IN (" & P_Invno & ") And IIF(taxplan.orderby Is Not Null,taxplan.orderby,1) = (1)"

        W_Partyddetail = "Select * From Party"
        W_ProductDetail = "Select * From Product"
        W_Stockdetail = "Select * From Stock"
        W_CompanyDetail = "Select * From Company"
        ' Only the copy rows listed in W_CopyList are returned, so the report gets one Pcopymaster
        ' row per requested copy.
        W_Pcopymaster = "Select * From Pcopymaster Where Val(Pcopyno) In (" & W_CopyList & ")"
        W_Sizedetail = "Select * From Sizedata Where recordof = '" & Vauth & "'"
        W_UnitSql = "Select * From Unit"

        ' The return-detail table is chosen from the trimmed, upper-cased P_MTable, so " purchase"
        ' picks Purreturndetail. Any other value leaves W_tbl empty.
        If LTrim(RTrim(UCase(P_MTable))) = "SALE" Then
            W_tbl = "Salesreturndetail"
        End If
        If LTrim(RTrim(UCase(P_MTable))) = "PACK" Then
            W_tbl = "Packreturndetail"
        End If
        If LTrim(RTrim(UCase(P_MTable))) = "TRANSFEROUT" Then
            W_tbl = "Toutreturndetail"
        End If
        If LTrim(RTrim(UCase(P_MTable))) = "TRANSFERIN" Then
            W_tbl = "Tinreturndetail"
        End If
        If LTrim(RTrim(UCase(P_MTable))) = "PURCHASE" Then
            W_tbl = "Purreturndetail"
        End If
        ' The same three-way pivot over OutDetailVariety, with ENTTYPE also selected and grouped
        ' so rows of different entry types stay separate.
        RG_TaxCalSP_Variety = "SELECT   invno, pno1, batchno, productPos,ENTTYPE, SUM(A) AS UV1, SUM(A1) AS UV2, SUM(A2) AS UV3, SUM(A3) AS UV4, SUM(A4) AS UV5, " & _
       "SUM(A5) AS UV6, SUM(A6) AS UV7, SUM(A7)AS UV8, SUM(A8) AS UV9, SUM(A9) AS UV10, SUM(A10) AS UV11, " & _
       "SUM(A11) AS UV12, SUM(A12) AS UV13, SUM(A13) AS UV14, SUM(A14) AS UV15, SUM(B) AS FUV1,SUM(B1) AS FUV2, " & _
       "SUM(B2) AS FUV3, SUM(B3) AS FUV4, SUM(B4) AS FUV5, SUM(B5) AS FUV6, SUM(B6) AS FUV7, SUM(B7) AS FUV8, SUM(B8) AS FUV9, SUM(B9)AS FUV10, SUM(B10) AS FUV11, SUM(B11) AS FUV12, " & _
       "SUM(B12) AS FUV13, SUM(B13) AS FUV14, SUM(B14) AS FUV15, SUM(C) AS RUV1, SUM(C1) AS RUV2, SUM(C2)AS RUV3, SUM(C3) AS RUV4, SUM(C4) AS RUV5, " & _
       "SUM(C5) AS RUV6, SUM(C6) AS RUV7, SUM(C7) AS RUV8, SUM(C8) AS RUV9, SUM(C9) AS RUV10, SUM(C10)AS RUV11, " & _
       "SUM(C11) AS RUV12, SUM(C12) AS RUV13, SUM(C13) AS RUV14, SUM(C14) AS RUV15" & _
       " FROM (SELECT  invno, pno1, batchno, productPos,ENTTYPE, [1] AS A, [2] AS A1, [3] AS A2, [4] AS A3, [5] AS A4, " & _
       "[6] AS A5, [7] AS A6, [8] AS A7, [9] AS A8, [10] AS A9, [11] AS A10,[12] AS A11, [13] AS A12, [14] AS A13, [15] AS A14, 0 AS B, 0 AS B1, 0 AS B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, 0 AS B7, 0 AS B8, 0 AS B9, 0 AS B10," & _
       "0 AS B11, 0 AS B12, 0 AS B13, 0 AS B14, 0 AS C, 0 AS C1, 0 AS C2, 0 AS C3, 0 AS C4, 0 AS C5, 0 AS C6, 0 AS C7, 0 AS C8, 0 AS C9, 0 AS C10, " & _
       "0 AS C11, 0 AS C12, 0 AS C13, 0 AS C14" & _
       " From OutDetailVariety WHERE IIF(OutDetailVariety.QFR IS NULL,'Q',OutDetailVariety.QFR) = ('Q') AND (invno IN (" & P_Invno & "))" & _
       "Union All SELECT invno, pno1, batchno, productPos,ENTTYPE,0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, 0 AS A6, 0 AS A7, 0 AS A8, 0 AS A9, 0 AS A10, 0 AS A11, 0 AS A12,0 AS A13, 0 AS A14, [1] AS B, [2] AS B1, [3] AS B2, " & _
       "[4] AS B3, [5] AS B4, [6] AS B5, [7] AS B6, [8] AS B7, [9] AS B8, [10] AS B9, [11] AS B10, [12] AS B11, [13] AS B12, [14] AS B13, [15] AS B14, 0 AS C, 0 AS C1, 0 AS C2, 0 AS C3, " & _
       "0 AS C4, 0 AS C5, 0 AS C6, 0 AS C7, 0 AS C8, 0 AS C9, 0 AS C10, 0 AS C11,0 AS C12, 0 AS C13, 0 AS C14" & _
       " FROM OutDetailVariety OutDetailVariety_2 WHERE (QFR = 'F') AND (invno IN (" & P_Invno & "))" & _
       " Union All SELECT invno, pno1, batchno, productPos,ENTTYPE,0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, 0 AS A6, 0 AS A7, 0 AS A8, 0 AS A9, 0 AS A10, 0 AS A11, 0 AS A12,0 AS A13, 0 AS A14, " & _
       "0 AS B, 0 AS B1, 0 AS B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, 0 AS B7, 0 AS B8, 0 AS B9, 0 AS B10, 0 AS B11, 0 AS B12, 0 AS B13,0 AS B14, [1] AS C, [2] AS C1, [3] AS C2, [4] AS C3, " & _
       "[5] AS C4, [6] AS C5, [7] AS C6, [8] AS C7, [9] AS C8, [10] AS C9, [11] AS C10, [12] AS C11, [13] AS C12,[14] AS C13, [15] AS C14" & _
       " FROM OutDetailVariety OutDetailVariety_1 WHERE (QFR = 'R') AND (invno IN (" & P_Invno & "))) derivedtbl_1" & _
       " GROUP BY invno, pno1, batchno, productPos,ENTTYPE"

        ' Return lines are matched to the invoices through Creditno. Pivot rows count only when
        ' their EntType is 2102 or when no pivot row matched, because null is treated as 2102.
        RG_OtherDetail = "SELECT " & W_tbl & ".*, taxplan.percent AS Taxpercent, taxplan.printname AS TaxPrintname, party.pname AS Taxaccountname, " & _
        " party_1.pname AS Postingaccountname,AA.UV1 As UV1, AA.UV2 As UV2, AA.UV3 As UV3,AA.UV4 As UV4,AA.UV5 As UV5,AA.UV6 As UV6,AA.UV7 As UV7,AA.UV8 As UV8,AA.UV9 As UV9,AA.UV10 As UV10,  AA.UV11 As UV11,AA.UV12 As UV12,AA.UV13 As UV13,AA.UV14 As UV14,AA.UV15 As UV15,AA.FUV1 As FUV1,AA.FUV2 As FUV2,AA.FUV3 As FUV3,AA.FUV4 As FUV4,AA.FUV5 As FUV5, " & _
        " AA.FUV6 As FUV6,AA.FUV7 As FUV7,AA.FUV8 As FUV8,AA.FUV9 As FUV9,AA.FUV10 As FUV10,AA.FUV11 As FUV11,AA.FUV12 As FUV12,AA.FUV13 As FUV13,AA.FUV14 As FUV14,AA.FUV15 As FUV15, " & _
        " AA.RUV1 As RUV1,AA.RUV2 As RUV2,AA.RUV3 As RUV3,AA.RUV4 As RUV4,AA.RUV5 As RUV5,AA.RUV6 As RUV6,AA.RUV7 As RUV7,AA.RUV8 As RUV8,AA.RUV9 As RUV9,AA.RUV10 As RUV10, AA.RUV11 As RUV11,AA.RUV12 As RUV12,AA.RUV13 As RUV13,AA.RUV14 As RUV14,AA.RUV15 As RUV15 " & _
        " FROM (" & W_tbl & " LEFT JOIN (" & RG_TaxCalSP_Variety & ") AS AA ON (" & W_tbl & ".productPos=AA.productPos)  AND (" & W_tbl & ".batchno=AA.batchno) AND (" & W_tbl & ".pno1=AA.pno1) AND (" & W_tbl & ".Creditno=AA.INVNO)) LEFT JOIN ((taxplan LEFT JOIN party ON taxplan.account = party.pcode) " & _
        " LEFT JOIN party AS party_1 ON taxplan.taxplanaccount = party_1.pcode) ON " & W_tbl & ".taxtype = taxplan.taxname  " & _
        " Where " & W_tbl & ".Creditno IN (" & P_Invno & ") And IIF(taxplan.orderby Is Not Null,taxplan.orderby,1) = (1) AND IIF(AA.EntType IS NOT NULL,AA.EntType,2102)=(2102)"



        ' The ten statements are joined in a fixed order that must match the report's table order,
        ' since binding below is purely by position. A new query belongs at its table's position,
        ' and no statement may contain "::".
        W_AllSql = W_MainSql & "::" & W_OtherDetail & "::" & W_Partyddetail & "::" & W_ProductDetail & "::" & W_Stockdetail & "::" & W_CompanyDetail & "::" & W_Pcopymaster & "::" & W_Sizedetail & "::" & W_UnitSql & "::" & RG_OtherDetail

        'unit
        W_DtlCountSql = "Select Count(" & P_Dtable & ".Pno1) From " & P_Dtable & " Where " & P_Dtable & ".Pno1 = Product.Pno1 And " & P_Dtable & ".Sno IN (" & P_Invno & ")"

        W_RetCountSql = "Select Count(" & W_tbl & ".Pno1) From " & W_tbl & " Where " & W_tbl & ".Pno1 = Product.Pno1 And " & W_tbl & ".Creditno IN (" & P_Invno & ")"

        ' Clears compdetail for the selected products before the append below. Without this step,
        ' a second preview would add the comp names again.
        TblRptRecordset.Open("UPDATE product INNER JOIN (prodcompdetail INNER JOIN [comp] ON prodcompdetail.compno = [comp].compno) " & _
                                            "ON product.pno1 = prodcompdetail.pno SET product.compdetail = null Where iif((" & W_DtlCountSql & ") Is Not Null,(" & W_DtlCountSql & "),0) > (0) Or iif((" & W_RetCountSql & ") Is Not Null,(" & W_RetCountSql & "),0) > (0)", TblRptconn, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic)

        ' Appends each linked comp name, joining names with " + " when a value is already present,
        ' so a product linked to comps X and Y can read "X + Y".
        TblRptRecordset.Open("UPDATE product INNER JOIN (prodcompdetail INNER JOIN [comp] ON prodcompdetail.compno = [comp].compno) " & _
                                              "ON product.pno1 = prodcompdetail.pno SET product.compdetail = iif(product.compdetail Is Not Null,product.compdetail + ' + ' + [comp].compname,[comp].compname) Where iif((" & W_DtlCountSql & ") Is Not Null,(" & W_DtlCountSql & "),0) > (0) Or iif((" & W_RetCountSql & ") Is Not Null,(" & W_RetCountSql & "),0) > (0)", TblRptconn, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic)

        ' Splits the statements back out and opens one recordset per statement, with RepTbl index
        ' k holding statement k.
        Tmpstr1 = Split(W_AllSql, "::")
        no_var = UBound(Tmpstr1)
        ReDim RepTbl(no_var)
        For loopvar = LBound(Tmpstr1) To UBound(Tmpstr1)
            RepTbl(loopvar) = New ADODB.Recordset
            RepTbl(loopvar).Open(Tmpstr1(loopvar), TblRptconn, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockUnspecified)
        Next
        Dim cryRpt As New ReportDocument
        ' The report file is loaded from the WArea folder.
        Rptfilt = WArea & "\" & P_RptName
        cryRpt.FileName = Rptfilt
        ' Report tables are bound in order, so table k gets RepTbl(k). A report with more tables
        ' than statements raises an index error, which the handler reports before continuing.
        For i = 1 To cryRpt.Database.Tables.Count
            cryRpt.Database.Tables(i - 1).SetDataSource(RepTbl(i - 1))
        Next
        If cryRpt.Subreports.Count > 0 Then
            ' Each subreport's tables are bound from the start of RepTbl, so subreport table j
            ' gets statement j whatever its name.
            For i = 0 To cryRpt.Subreports.Count - 1
                For j = 0 To cryRpt.Subreports.Item(i).Database.Tables.Count - 1
                    cryRpt.Subreports.Item(i).Database.Tables(j).SetDataSource(RepTbl(j))
                Next
            Next
        End If
        ' Verification and refresh run after every data source is set and before print options are
        ' applied.
        cryRpt.VerifyDatabase()
        cryRpt.Refresh()
        ' P_Papersize is passed to the report as a PaperSize value, and 256 is replaced with the
        ' default size.
        cryRpt.PrintOptions.PaperSize = P_Papersize
        If P_Papersize = "256" Then
            cryRpt.PrintOptions.PaperSize = PaperSize.DefaultPaperSize
        End If
        ' Orientation 1 gives portrait and 2 gives landscape; any other value keeps the report's
        ' own setting.
        If P_Orientation = 1 Then
            cryRpt.PrintOptions.PaperOrientation = PaperOrientation.Portrait
        End If
        If P_Orientation = 2 Then
            cryRpt.PrintOptions.PaperOrientation = PaperOrientation.Landscape
        End If
        Dim objPageMargins As PageMargins = cryRpt.PrintOptions.PageMargins
        ' Only positive margins are converted and applied, so 0 keeps the report's margin. The
        ' converted value is also written back to the ByRef argument.
        If P_Top > 0 Then
            P_Top = Sk_ConvInchtoPixel(P_Top)
            objPageMargins.topMargin = P_Top
        End If
        If P_Bottom > 0 Then
            P_Bottom = Sk_ConvInchtoPixel(P_Bottom)
            objPageMargins.bottomMargin = P_Bottom
        End If
        If P_Left > 0 Then
            P_Left = Sk_ConvInchtoPixel(P_Left)
            objPageMargins.leftMargin = P_Left
        End If
        If P_Right > 0 Then
            P_Right = Sk_ConvInchtoPixel(P_Right)
            objPageMargins.rightMargin = P_Right
        End If
        cryRpt.PrintOptions.ApplyPageMargins(objPageMargins)
        cryRpt.PrintOptions.PrinterName = PrinterNamejk
        ' P_Type 0 shows a modal viewer at 100% zoom. Otherwise the report is exported under a
        ' name built from the quoted list, such as "PUR-'A1','B2'", and the returned path is
        ' opened when it is not blank.
        If P_Type = 0 Then
            FRMREPORT.Sk_CViewer.ReportSource = cryRpt
            FRMREPORT.Sk_CViewer.Zoom(100)
            FRMREPORT.ShowDialog()
            cryRpt.Close()
        Else
            strforminv = "PUR" & "-" & P_Invno
            strInvFolder = Sk_ExportCrystalReport(cryRpt, P_Type, strforminv, 1)
            If LTrim(RTrim(strInvFolder)) <> "" Then : Call ShellExecute(FRMREPORT.Handle.ToInt32, "Open", strInvFolder, Nothing, Nothing, 3)
            End If
        End If
        ' Every recordset is closed before the report is disposed; the connection stays open until
        ' the end.
        For i = LBound(RepTbl) To UBound(RepTbl)
            RepTbl(i).Close()
        Next
        cryRpt.Close()
        cryRpt.Dispose()
        W_TempRpt = "Sk_TempReport.rpt"
        ' When Sk_TempReport.rpt is found, the copy in WArea is copied over the report file and
        ' then deleted.
        If Sk_FileExists(W_TempRpt) Then
            W_objFile = CreateObject("Scripting.FilesystemObject")
            W_TempRpt = WArea & "\Sk_TempReport.rpt"
            W_RptFile = WArea & "\" & P_RptName
            W_objFile.CopyFile(W_TempRpt, W_RptFile)
            W_objFile.DeleteFile(W_TempRpt)
        End If

        FRMREPORT = Nothing
        OBJFRMREPORT.Close()
        ' The connection is closed last because every recordset and both action queries used it.
        TblRptconn.Close()
        Exit Function
' After the message, execution goes back to the statement following the failure, not to this
' label's end.
Errhandler:
        MsgBox(Err.Description)
        Resume Next
    End Function
   
End Module
