' Builds a sale invoice from ADO recordsets and either previews it in a dialog or exports it and
' opens the exported file. The invoice list is turned into quoted SQL literals and the temp3 table
' is emptied. For each invoice, SK_InvTaxDetail_PMSR runs, Sk_BillAdjustmentDetail_PMSR runs when
' ShowAdj is set, and one temp3 row is written with carriage-return-joined tax and adjustment
' columns. RG_PrepareTaxCalProductWise_PMSR then runs before ten queries are opened in a fixed
' order and bound by position to the report's tables and to each subreport's tables. Print options
' are applied, and at the end the recordsets, the connection, the report and the form are closed.
Imports ADODB
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Partial Module asModSaleInvoicePrint
    ''' <summary>
    ''' P_Invno is a comma-separated list of invoice numbers and is rewritten in place, so the
    ''' caller gets back the quoted form. P_Type 0 means preview, and any other value is handed to
    ''' the exporter. P_Papersize, P_Orientation and the four margins change print options only when
    ''' they are set. NoofCopies decides which Pcopymaster rows are read.
    ''' </summary>
    Public Function SK_SaleInvoicePreview_PMSR(ByRef P_RptName As Object, ByRef P_Invno As Object, ByRef P_Invtype As Object, ByRef P_MTable As Object, ByRef P_Dtable As Object, Optional ByRef P_Type As Integer = 0, Optional ByRef P_PrtSetup As Integer = 0, Optional ByRef P_Papersize As Integer = 0, Optional ByRef P_Height As Integer = 0, Optional ByRef P_Width As Integer = 0, Optional ByRef P_Orientation As Integer = 0, Optional ByRef P_Top As Integer = 0, Optional ByRef P_Bottom As Integer = 0, Optional ByRef P_Left As Integer = 0, Optional ByRef P_Right As Integer = 0, Optional ByRef NoofCopies As Short = 0, Optional ByRef P_ProdOrder As Short = 0)
        Dim SK_ExportPath As String = String.Empty
        Dim SK_RptPath As String = String.Empty
        Dim SK_TransQueries As String = String.Empty
        Dim Sk_MainT As String = String.Empty
        Dim Sk_DetT As String = String.Empty
        Dim Sk_DoctorT As String = String.Empty
        Dim Sk_PcopyT As String = String.Empty
        Dim Sk_StockT As String = String.Empty
        Dim Sk_ProductT As String = String.Empty
        Dim sk_partyt As String = String.Empty
        Dim Sk_UnitT As String = String.Empty
        Dim sk_xcom As String = String.Empty
        Dim sk_taxT As String = String.Empty
        Dim sk_Tax1T As String = String.Empty
        Dim SK_QueryString As String = String.Empty
        ' Resume Next in the handler means a failing statement is logged and the function carries
        ' on with the next one, using whatever state was left behind.
        On Error GoTo ErrHandler
        ' Sk_PreviewForm and Sk_ClsReport point to the same form instance, so the preview dialog,
        ' the ShellExecute owner handle and the final Close all act on one form.
        Dim Sk_ClsReport As New Sk_FrmReport
        Dim Sk_PreviewForm As Sk_FrmReport
        Sk_PreviewForm = Sk_ClsReport
        Dim Sk_Report As CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim I As Integer
        Dim Sk_ArrTrans() As String
        Dim Sk_Check As String
        Dim Sk_FNo As Integer
        Dim Sk_TransDb, Sk_ServerDb As ADODB.Recordset
        Dim Sk_ObjectRs() As ADODB.Recordset
        Dim Sk_Recno As Integer
        Dim Sk_TCnt As Integer
        Dim Sk_RptName As String
        Dim Sk_ArrWork() As String
        Dim Sk_MTables As String
        Dim Sk_MFields As String
        Dim Sk_DTables As String
        Dim Sk_DFields As String
        Dim Sk_MDFields As String
        Dim Sk_TObject As Object
        Dim Sk_TempRptFile As String
        Dim Sk_Invno As String
        Dim Sk_ArrInvno() As String
        Dim Sk_Type As String
        Dim Sk_TempRPath As String
        Dim Sk_NewRPath As String
        Dim Sk_Bsrno As String
        Dim Sk_Bdate As String
        Dim Sk_Bgross As String
        Dim Sk_Badj As String
        Dim Sk_Bnet As String
        Dim Sk_Chk As String
        Dim Sk_Taxacc As String
        Dim Sk_TaxOnamt As String
        Dim Sk_Taxamt As String
        Dim Sk_TaxOnamtTot As Double
        Dim Sk_Taxamttot As Double
        Dim Sk_rec As Integer
        Dim Sk_UpdateString As String
        Dim Sk_TPAccName As String


        Dim Sk_Char As String
        Dim Sk_ArrChar() As String
        Dim sk_J As Integer
        Dim sk_Objon As String
        Dim sk_Objdt As String
        Dim sk_Objvn As String
        Dim Sk_ObjMargin As CrystalDecisions.Shared.PageMargins
        Dim Sk_crparaNMSGV As CrystalDecisions.Shared.ParameterField
        Dim Sk_crparaNMSGs As CrystalDecisions.Shared.ParameterFields
        Dim Sk_paperSize As CrystalDecisions.Shared.PaperSize
        Dim Sk_Byte As String
        Dim Sk_Rbyte As String
        Dim Sk_Count1 As Integer
        Dim Sk_StrCount As Integer
        Dim Sk_Totword As Integer
        Dim Sk_OldDesc As String
        Dim Sk_NewDesc As String
        Dim Sk_Filename As String
        Dim Sk_Txtstring As String
        Dim Sk_Old As String
        Dim Sk_ObjName As String
        Dim Sk_objValue As String
        Dim Sk_Int As String
        Dim Sk_Report1 As CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim Sk_CopyNoList As String = ""
        Dim sk_Str As String
        Dim sk_Ctr As Integer
        Dim sk_ArrQueries() As String
        Dim sk_filvo As String
        Dim sk_filva As String
        Dim TempString As String = ""
        Dim sk_filvb As String
        Dim sk_filvc As String
        Dim sk_filvd As String
        Dim sk_filve As String
        Dim sk_filvf As String
        Dim sk_filvg As String
        Dim sk_filvh As String
        Dim sk_filvi As String
        Dim sk_filvj As String
        Dim Adodbcon As ADODB.Connection
        Dim Sk_FQry As String
        Dim Sk_Objs As Object
        Dim Sk_Binno As String
        Dim Sk_Flag As Boolean
        Dim Sk_Ptype As String
        Dim Sk_Tid As String
        Dim Sk_ObjExp As String
        Dim Sk_ExpName As String
        Dim Sk_SSubT As Object
        Dim Sk_SubRptOb As CrystalDecisions.Shared.ReportObjects
        Dim Sk_Srptob As CrystalDecisions.CrystalReports.Engine.ReportObject
        Dim Sk_SRpt As CrystalDecisions.CrystalReports.Engine.ReportObjects
        Dim Sk_CriSRpt As CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim Sk_CriSRptObjs As CrystalDecisions.CrystalReports.Engine.ReportObjects
        Dim Sk_cri2Srpt As CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim Sk_Spath As CrystalDecisions.CrystalReports.Engine.ReportObject
        Dim Sk_SubTables As String
        Dim Sk_SubFormula As String
        Dim Sk_Strs As String
        Dim Sk_ArrObjs() As Object
        Dim Sk_DetQry As String
        Dim SK_TransRs As ADODB.Recordset
        Dim Sk_ArrSrpts() As CrystalDecisions.CrystalReports.Engine.ReportObject
        Dim Sk_SubRpt As CrystalDecisions.CrystalReports.Engine.ReportObject
        Dim Sk_SubrptDoc As CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim Sk_SubrptDoc1 As CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim Sk_RecordSelectionFormula As String
        Dim SK_RR As ADODB.Recordset
        Dim SK_MR As ADODB.Recordset
        Dim SK_CM As ADODB.Recordset
        Dim TABLE_FIELDS As String
        Dim SK_Temp As Object
        Dim SK_Passed As Boolean
        Dim SkSession2 As String
        Dim SkStkDt1 As String
        Dim SkStkDt2 As String
        Dim SK_PurchaseTaxRpt As Boolean = False
        Dim SK_SaleTaxRpt As Boolean = False
        Dim SK_PurReturnTaxRpt As Boolean = False
        Dim SK_SalReturnTaxRpt As Boolean = False
        Dim Sk_Party As String = ""
        Dim SK_Taxrate As String
        Dim SK_TaxOnAmount As String
        Dim SK_Actaxable As String
        Dim SK_AccName As String
        Dim SK_AccOnamt As String
        Dim SK_Acctx As String
        Dim SK_Badjno As String
        Dim SK_Bsignedgross As String
        Dim SK_Badjamt As String
        Dim SK_Bindate As String
        Dim AddStringbalance As String = ""
        Dim SK_Pcode As Object
        Dim SK_CurBal As Object
        Dim SK_NEW_LOGIC_FLAG As Boolean
        Dim Sk_ExtraAdjRemarks1 As String
        Dim Sk_ExtraAdjAccName As String
        Dim Sk_ExtraAdjAmount As String
        Dim Sk_ExtraAdjOnAperc As String
        Dim Sk_ExtraAdjOnAmount As String
        Dim Sk_ExtraAdjAccName1 As String

        Dim SK_CopyCnt As Integer
        ' The count is captured before a zero is raised to 1, so the copy list below still sees
        ' the original value.
        SK_CopyCnt = NoofCopies
        If (Val(NoofCopies) = 0) Then NoofCopies = 1

        Sk_CopyNoList = ""
        ' One quoted number is built per copy so it can go into the Pcopymaster IN filter. Three
        ' copies give '1','2','3', and zero or fewer gives '1'.
        If Val(SK_CopyCnt) > 0 Then
            I = 1
            While Val(I) <= Val(SK_CopyCnt)
                If Sk_CopyNoList = "" Then
                    Sk_CopyNoList = "'" & I & "'"
                Else
                    Sk_CopyNoList = Sk_CopyNoList & "," & "'" & I & "'"
                End If
                I = I + 1
            End While
        Else
            Sk_CopyNoList = "'1'"
        End If

        Dim SK_TInvNo As String = ""
        ' Each element has its single quotes doubled and is wrapped in quotes. "A1,B'2" becomes
        ' 'A1','B''2'. The raw array is kept for the per-invoice lookups further down.
        Dim SK_TInvnoArr() As String = Split(CStr(P_Invno), ",")
        Dim SK_CI As Integer
        For SK_CI = LBound(SK_TInvnoArr) To UBound(SK_TInvnoArr)
            If SK_TInvNo = "" Then
                SK_TInvNo = "'" + Replace(SK_TInvnoArr(SK_CI), "'", "''") + "'"
            Else
                SK_TInvNo = SK_TInvNo + "," + "'" + Replace(SK_TInvnoArr(SK_CI), "'", "''") + "'"
            End If
        Next
        ' Every IN clause below uses the quoted list. Because the parameter is ByRef, the caller's
        ' variable changes as well.
        P_Invno = SK_TInvNo

        Adodbcon = New ADODB.ConnectionClass
        SK_TransRs = New ADODB.RecordsetClass
        SK_RR = New ADODB.RecordsetClass
        SK_MR = New ADODB.RecordsetClass
        Adodbcon.Open(ConnectionString)
        Sk_PreviewForm.Text = "Print Preview"
        ' Invtaxdetail rows are filtered on this type value, and the same value 1 is passed to
        ' SK_InvTaxDetail_PMSR.
        Sk_Type = "1"                 '------------------Sales

        ' temp3 is cleared once before the loop, so afterwards it holds one row per processed
        ' invoice for the LEFT JOIN in the master query.
        SK_TransRs.Open("delete from temp3", Adodbcon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        For I = LBound(SK_TInvnoArr) To UBound(SK_TInvnoArr)
            ' This runs before Invtaxdetail is read for the same invoice, over the same
            ' connection, so anything it writes is visible to the Select below.
            Call SK_InvTaxDetail_PMSR(SK_TInvnoArr(I), Adodbcon, 1, 0)
            ' The adjustment outputs are reset on each pass, so an invoice with no adjustments, or
            ' a run with ShowAdj off, does not carry over the previous invoice's values.
            SK_Badjno = ""
            SK_Bindate = ""
            SK_Bsignedgross = ""
            SK_Badjamt = ""
            AddStringbalance = ""
            ' The ByRef arguments receive the adjusted bill numbers, dates, gross amounts,
            ' adjusted amounts and balance strings that are written into temp3.
            If ShowAdj = True Then Call Sk_BillAdjustmentDetail_PMSR(SK_TInvnoArr(I), 1, Adodbcon, SK_Badjno, SK_Bindate, SK_Bsignedgross, SK_Badjamt, AddStringbalance, Nothing, Nothing)

            ' The same Recordset object is reused for different queries, so it must be closed
            ' before it is opened again.
            If SK_TransRs.State = ADODB.ObjectStateEnum.adStateOpen Then SK_TransRs.Close()
            SK_TransRs.Open("Select * From Invtaxdetail Where Invno ='" & Replace(SK_TInvnoArr(I), "'", "''") & "' And Val(Type) = '" & Sk_Type & "'", Adodbcon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            Sk_Recno = SK_TransRs.RecordCount
            SK_AccName = ""
            SK_AccOnamt = ""
            SK_Acctx = ""
            Sk_Taxamttot = 0
            Sk_TaxOnamtTot = 0
            ' Three parallel strings are built, with one CR-separated line per tax row, so the
            ' report can print them as aligned multi-line columns. Rows (VAT,100,5) and
            ' (CST,200,4) give "VAT\rCST", "100.00\r200.00" and "5.00\r4.00", with totals 300 and
            ' 9.
            While SK_TransRs.EOF <> True
                If SK_TransRs.Fields("Accountname").Value <> "" Then
                    ' An empty account name becomes BLANK, so each of the three strings keeps the
                    ' same number of lines.
                    Sk_Taxacc = SK_TransRs.Fields("Accountname").Value
                Else
                    Sk_Taxacc = "BLANK"
                End If
                If SK_TransRs.Fields("TaxOnAmt").Value <> "" Then
                    ' The format gives two decimals with no grouping, so 1234.5 becomes "1234.50".
                    ' An empty value becomes "0.00".
                    Sk_TaxOnamt = Format(SK_TransRs.Fields("TaxOnAmt").Value, "########0.00")
                Else
                    Sk_TaxOnamt = "0.00"
                End If

                If SK_TransRs.Fields("TaxAmt").Value <> "" Then
                    Sk_Taxamt = Format(SK_TransRs.Fields("TaxAmt").Value, "########0.00")
                Else
                    Sk_Taxamt = "0.00"
                End If

                If SK_AccName = "" Then
                    SK_AccName = Sk_Taxacc
                Else
                    SK_AccName = SK_AccName + Chr(13) + Sk_Taxacc
                End If

                If SK_AccOnamt = "" Then
                    SK_AccOnamt = Sk_TaxOnamt
                Else
                    SK_AccOnamt = SK_AccOnamt + Chr(13) + Sk_TaxOnamt
                End If

                If SK_Acctx = "" Then
                    SK_Acctx = Sk_Taxamt
                Else
                    SK_Acctx = SK_Acctx + Chr(13) + Sk_Taxamt
                End If
                ' The totals add the already formatted strings through Val, so each amount is
                ' rounded to two decimals before it is summed.
                Sk_TaxOnamtTot = Val(Sk_TaxOnamtTot) + Val(Sk_TaxOnamt)
                Sk_Taxamttot = Val(Sk_Taxamttot) + Val(Sk_Taxamt)
                SK_TransRs.MoveNext()
            End While
            If SK_TransRs.State = ADODB.ObjectStateEnum.adStateOpen Then SK_TransRs.Close()

            ' The table is reopened with optimistic locking because the earlier unspecified lock
            ' is not used for adding rows.
            SK_TransRs.Open("select * from temp3", Adodbcon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic)

            SK_TransRs.AddNew()
            SK_TransRs.Fields("InvNo").Value = SK_TInvnoArr(I)
            SK_TransRs.Fields("AccName").Value = SK_AccName
            SK_TransRs.Fields("AccOnAmt").Value = SK_AccOnamt
            SK_TransRs.Fields("AccTax").Value = SK_Acctx
            SK_TransRs.Fields("TotalOnTaxAmt").Value = Sk_TaxOnamtTot
            SK_TransRs.Fields("TotalTaxAmt").Value = Sk_Taxamttot
            ' SK_Pcode, SK_CurBal and the Sk_ExtraAdj values are not assigned anywhere in this
            ' function, so whatever they hold at this point is written.
            SK_TransRs.Fields("pcode").Value = SK_Pcode
            SK_TransRs.Fields("curbal").Value = SK_CurBal
            SK_TransRs.Fields("AdjBillno").Value = SK_Badjno
            ' An empty adjustment date is stored as Null rather than an empty string, so the date
            ' field stays empty.
            If SK_Bindate <> "" Then
                SK_TransRs.Fields("AdjBillDate").Value = SK_Bindate
            Else
                SK_TransRs.Fields("AdjBillDate").Value = DBNull.Value
            End If
            SK_TransRs.Fields("AdjBillGross").Value = SK_Bsignedgross
            SK_TransRs.Fields("AdjAmt").Value = SK_Badjamt
            SK_TransRs.Fields("AdjBalance").Value = AddStringbalance
            SK_TransRs.Fields("ExtraAdjAccount").Value = Sk_ExtraAdjAccName
            SK_TransRs.Fields("ExtraAdjOnAmount").Value = Sk_ExtraAdjOnAmount
            SK_TransRs.Fields("ExtraAdjOnAmountPer").Value = Sk_ExtraAdjOnAperc
            SK_TransRs.Fields("ExtraAdjAmount").Value = Sk_ExtraAdjAmount
            ' When there is no extra adjustment amount, the remarks field gets a single space
            ' instead of the remarks text.
            If Sk_ExtraAdjAmount <> "" Then
                SK_TransRs.Fields("ExtraAdjRemarks").Value = Sk_ExtraAdjRemarks1
            Else
                SK_TransRs.Fields("ExtraAdjRemarks").Value = " "
            End If
            ' Only the row just added is written.
            SK_TransRs.UpdateBatch(AffectEnum.adAffectCurrent)
        Next
        '-------------Using Temp Table Invtaxdetail
        SK_TransRs.Close()

        ' The master query takes the P_MTable row plus the temp3 tax and adjustment columns, the
        ' party's district, area and state names, the msr, asm, rsm and dsm chain, and the
        ' salesperson through Party_1. The Party_1 and TEMP3 joins name Sale directly. The type
        ' filter doubles any quote in P_Invtype.
        Sk_FQry = "SELECT " & P_MTable & ".*,TEMP3.Accname As Accname ,temp3.AccOnAmt As AccOnAmt, temp3.AccTax As AccTax," & _
        "temp3.TotalOnTaxAmt As TotalOnTaxAmt,temp3.TotalTaxAmt As TotalTaxAmt, " & _
           "district.districtname As districtname, area.areaname As areaname," & _
           " state.statename As statename, msr.msrname As msrname, asm.asmname As asmname, " & _
           "rsm.rsmname As rsmname, dsm.dsmname As dsmname," & _
           "temp3.AdjBillno As AdjBillno, temp3.AdjBillDate As AdjBillDate," & _
           "temp3.AdjBillGross As AdjBillGross,temp3.AdjAmt As AdjAmt, temp3.AdjBalance As AdjBalance,party_1.pname As Salespersonname " & _
           " FROM ((((((" & P_MTable & " LEFT JOIN party ON " & P_MTable & ".pcode = party.pcode)" & _
           " LEFT JOIN (msr LEFT JOIN (asm LEFT JOIN (rsm LEFT JOIN dsm ON rsm.dsmno = dsm.dsmno)" & _
           " ON asm.rsmno = rsm.rsmno) ON msr.asmno = asm.asmno) ON party.msrno = msr.msrno) LEFT JOIN district" & _
           " ON party.partydistrict = district.districtno) LEFT JOIN area ON district.areano = area.areano)" & _
           " LEFT JOIN state ON area.stateno = state.stateno) Left Join Party As Party_1 On Sale.Salespersonno = Party_1.Pcode)" & _
           " LEFT JOIN TEMP3 ON TEMP3.InvNo=SALE.InvNo " & _
              " Where " & P_MTable & ".invno in ( " & P_Invno & ") And Type = '" & Replace(P_Invtype & "", "'", "''") & "'"

        ' This is given the quoted invoice list and runs before the detail query, which joins
        ' temp4 on invno, pno1 = double2, batchno = string4 and RecPos = double3.
        Call RG_PrepareTaxCalProductWise_PMSR(P_Invno, 0, 0, "")

        ' Derived table AA pivots saleDetailVariety by QFR, sending Q to QuantityStrip and
        ' QuantityTab, F to the free quantities and R to the replacement quantities. Each group
        ' sums columns [1] and [2] per invno, pno1, batchno and productPos. Q rows [1]=2, [2]=5
        ' plus an F row [1]=1 give 2, 5 and QTYFREESTRIP 1. The IIF keeps lines with no tax plan
        ' or with orderby 1, and lines come out in recpos order.
        Sk_DetQry = "SELECT " & P_Dtable & ".*,taxplan.percent AS Taxpercent, taxplan.printname AS TaxPrintname,party.pname AS Taxaccountname," & _
                     " party_1.pname AS Postingaccountname,pack.invdate as Challandate,  temp4.string1, temp4.string2, temp4.string3, temp4.double1, " & _
                     " AA.QuantityStrip as QuantityStrip,AA.QuantityTab as QuantityTab,AA.QTYFREESTRIP as QTYFREESTRIP,AA.QTYFREETAB as QTYFREETAB, " & _
                     " AA.RPLQTYSTRIP as RPLQTYSTRIP,AA.RPLQTYTAB as RPLQTYTAB" & _
                     " FROM (((((" & P_Dtable & " LEFT JOIN " & _
                     "(SELECT invno, pno1, batchno, productPos, SUM(A) AS QuantityStrip, SUM(A1) AS  QuantityTab, SUM(B) AS QTYFREESTRIP, SUM(B1) AS QTYFREETAB, SUM(C) AS RPLQTYSTRIP, SUM(C1) AS RPLQTYTAB" & _
                     " FROM (SELECT invno, pno1, batchno, productPos, [1] AS A, [2] AS A1, 0 AS B, 0 AS B1, 0.00 AS C, 0 AS C1  FROM " & _
                     " saleDetailVariety  WHERE  (QFR = 'Q') AND (invno In(" & P_Invno & ")) Union All " & _
                     " SELECT invno, pno1, batchno, productPos, 0 AS A, 0 AS A1, [1] AS B, [2] AS B1, 0.00 AS C, 0.00 AS C1 FROM saleDetailVariety" & _
                     " saleDetailVariety_2 WHERE (QFR = 'F') AND (invno In(" & P_Invno & ")) Union All " & _
                     " SELECT invno, pno1, batchno, productPos, 0 AS A, 0 AS A1, 0 AS B, 0 AS B1, [1] AS C, [2] AS C1 FROM saleDetailVariety" & _
                     " saleDetailVariety_1 WHERE  (QFR = 'R') AND (invno In(" & P_Invno & "))))  AS derivedtbl_1 " & _
                     " GROUP BY invno, pno1, batchno, productPos)  AS AA ON (SALEDETAIL.productPos=AA.productPos) AND (SALEDETAIL.batchno=AA.batchno) AND (SALEDETAIL.pno1=AA.pno1) AND (SALEDETAIL.INVNO=AA.INVNO)) " & _
                                     " LEFT JOIN taxplan ON saledetail.taxper = taxplan.taxname)  LEFT JOIN party ON taxplan.account = party.pcode) LEFT JOIN party AS party_1 ON taxplan.taxplanaccount = party_1.pcode) " & _
                                      " left join pack on saledetail.packno=pack.invno )" & _
                                     " LEFT JOIN temp4 ON (saledetail.invno = temp4.InvNo) AND (saledetail.pno1 = temp4.double2)  AND (saledetail.batchno = temp4.string4) " & _
                                      " and (saledetail.RecPos = temp4.double3)" & _
                     " WHERE " & P_Dtable & ".INVNO IN(" & P_Invno & ") And IIF(taxplan.orderby IS NOT NULL,taxplan.orderby,1) = (1) order by recpos"
        ' These lookup tables are read whole, and the report does its own linking.
        sk_partyt = "Select * From Party"
        Sk_ProductT = "Select * From Product"
        Sk_StockT = "Select * From Stock"
        sk_xcom = "Select * From Company"
        ' Val(Pcopyno) is matched against the copy list, so three copies return the rows whose
        ' Pcopyno values are 1, 2 and 3.
        Sk_PcopyT = "Select * From Pcopymaster Where Val(Pcopyno) In (" & Sk_CopyNoList & ")"
        Sk_DoctorT = "Select * From Doctor"
        Sk_UnitT = "Select * From Unit"

        ' The master table name is trimmed and upper-cased before it is mapped to its
        ' return-detail table. A name that does not match leaves Sk_DetT empty.
        If LTrim(RTrim(UCase(P_MTable))) = "SALE" Then
            Sk_DetT = "Salesreturndetail"
        End If
        If LTrim(RTrim(UCase(P_MTable))) = "PACK" Then
            Sk_DetT = "Packreturndetail"
        End If
        If LTrim(RTrim(UCase(P_MTable))) = "TRANSFEROUT" Then
            Sk_DetT = "Toutreturndetail"
        End If
        If LTrim(RTrim(UCase(P_MTable))) = "TRANSFERIN" Then
            Sk_DetT = "Tinreturndetail"
        End If
        If LTrim(RTrim(UCase(P_MTable))) = "PURCHASE" Then
            Sk_DetT = "Purreturndetail"
        End If
        ' This uses the same Q, F and R pivot as the detail query, but over InDetailVariety and
        ' keyed by Creditno. Only pivot rows with EntType 1102, or lines with no pivot row, are
        ' kept. The join to AA names Salesreturndetail directly.
        SK_TransQueries = "SELECT " & Sk_DetT & ".*,taxplan.percent AS Taxpercent, taxplan.printname AS TaxPrintname, party.pname AS Taxaccountname, " & _
        " party_1.pname AS Postingaccountname,AA.QuantityStrip as QuantityStrip,AA.QuantityTab as QuantityTab,AA.QTYFREESTRIP as QTYFREESTRIP,AA.QTYFREETAB as QTYFREETAB, " & _
                     " AA.RPLQTYSTRIP as RPLQTYSTRIP,AA.RPLQTYTAB as RPLQTYTAB" & _
                     " FROM ((" & Sk_DetT & " LEFT JOIN (SELECT invno, pno1, batchno, productPos,ENTTYPE, SUM(A) AS QuantityStrip, SUM(A1) AS  QuantityTab, SUM(B) AS QTYFREESTRIP, SUM(B1) AS QTYFREETAB, SUM(C) AS RPLQTYSTRIP, SUM(C1) AS RPLQTYTAB" & _
                     " FROM (SELECT invno, pno1, batchno, productPos,ENTTYPE, [1] AS A, [2] AS A1, 0 AS B, 0 AS B1, 0.00 AS C, 0 AS C1  FROM " & _
                     " InDetailVariety  WHERE  (QFR = 'Q') AND (invno In(" & P_Invno & ")) Union All " & _
                     " SELECT invno, pno1, batchno, productPos,ENTTYPE, 0 AS A, 0 AS A1, [1] AS B, [2] AS B1, 0.00 AS C, 0.00 AS C1 FROM InDetailVariety" & _
                     " InDetailVariety_2 WHERE (QFR = 'F') AND (invno In(" & P_Invno & ")) Union All " & _
                     " SELECT invno, pno1, batchno, productPos,ENTTYPE, 0 AS A, 0 AS A1, 0 AS B, 0 AS B1, [1] AS C, [2] AS C1 FROM InDetailVariety" & _
                     " InDetailVariety_1 WHERE  (QFR = 'R') AND (invno In(" & P_Invno & "))))  AS derivedtbl_1 " & _
                     " GROUP BY invno, pno1, batchno, productPos,ENTTYPE)  AS AA ON (Salesreturndetail.productPos=AA.productPos) AND (Salesreturndetail.batchno=AA.batchno) AND (Salesreturndetail.pno1=AA.pno1) AND (Salesreturndetail.Creditno=AA.INVNO)) " & _
                                     " LEFT JOIN((taxplan LEFT JOIN party ON taxplan.account = party.pcode)" & _
                                     " LEFT JOIN party AS party_1 ON taxplan.taxplanaccount = party_1.pcode) ON " & Sk_DetT & ".taxtype = taxplan.taxname)" & _
                                     " WHERE " & Sk_DetT & ".Creditno IN(" & P_Invno & ")" & _
                                      " And IIF(taxplan.orderby IS NOT NULL,taxplan.orderby,1) = (1)" & _
                                      " AND IIF(AA.EntType IS NOT NULL,AA.EntType,1102)=(1102)"

        ' The ten queries are joined with "::" and then split again. The resulting order is:
        ' master, detail, party, product, stock, company, pcopy, doctor, unit, return detail.
        ' Index k feeds report table k, so the table order in the .rpt must follow this list.
        SK_QueryString = Sk_FQry + "::" + Sk_DetQry + "::" + sk_partyt + "::" + Sk_ProductT + "::" + Sk_StockT + "::" _
        + sk_xcom + "::" + Sk_PcopyT + "::" + Sk_DoctorT + "::" + Sk_UnitT + "::" + SK_TransQueries
        sk_ArrQueries = Split(SK_QueryString, "::")
        I = UBound(sk_ArrQueries)
        ReDim Sk_ObjectRs(I)
        For sk_Ctr = LBound(sk_ArrQueries) To UBound(sk_ArrQueries)
            Sk_ObjectRs(sk_Ctr) = New ADODB.RecordsetClass
            ' Each query gets its own dynamic-cursor recordset on the shared connection, and each
            ' stays open until after printing.
            Sk_ObjectRs(sk_Ctr).Open(sk_ArrQueries(sk_Ctr), Adodbcon, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockUnspecified)
        Next

        Sk_Report = New CrystalDecisions.CrystalReports.Engine.ReportDocument
        ' The report file is loaded from the WArea folder by the name the caller passes in.
        Sk_Filename = WArea & "\" & P_RptName
        Sk_Report.FileName = Sk_Filename

        ' Report table k (zero-based) is bound to recordset k. A report with more than ten tables
        ' goes past the array, and the error handler logs that and carries on.
        For Sk_Recno = 1 To Sk_Report.Database.Tables.Count
            Sk_Report.Database.Tables(Sk_Recno - 1).SetDataSource(Sk_ObjectRs(Sk_Recno - 1))
        Next
        Dim sk_Objsrp As CrystalDecisions.CrystalReports.Engine.ReportObjects
        Dim sk_ARrobjsrp() As CrystalDecisions.CrystalReports.Engine.ReportObject
        Dim Sk_ORep As CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim SK_Count As Integer
        If Sk_Report.Subreports.Count > 0 Then
            For sk_Ctr = 0 To Sk_Report.Subreports.Count - 1
                For Sk_Recno = 0 To Sk_Report.Subreports(sk_Ctr).Database.Tables.Count - 1
                    ' Each subreport's tables are also bound from index 0, so a subreport's first
                    ' table receives the master query. Subreport table order must follow the same
                    ' list.
                    Sk_Report.Subreports(sk_Ctr).Database.Tables(Sk_Recno).SetDataSource(Sk_ObjectRs(Sk_Recno))
                Next
            Next
        End If

        ' The database is verified and the data refreshed after binding, before any print options
        ' are set.
        Sk_Report.VerifyDatabase()
        Sk_Report.Refresh()

        ' The integer is cast to the Crystal PaperSize enum. A value of 256 then replaces it with
        ' the printer driver's default size.
        Sk_Report.PrintOptions.PaperSize = P_Papersize
        If P_Papersize = "256" Then
            'CustomSize Option From Page SetUp Option
            Sk_Report.PrintOptions.PaperSize = CrystalDecisions.Shared.PaperSize.DefaultPaperSize
        End If

        ' Only 1 and 2 change the orientation, and any other value keeps the one stored in the
        ' report.
        If P_Orientation = 1 Then Sk_Report.PrintOptions.PaperOrientation = PaperOrientation.Portrait
        If P_Orientation = 2 Then Sk_Report.PrintOptions.PaperOrientation = PaperOrientation.Landscape

        ' Margins are edited on a local copy and only take effect through ApplyPageMargins. A
        ' margin of zero or less keeps the report's stored value, and positive values go through
        ' Sk_ConvInchtoPixel.
        Sk_ObjMargin = Sk_Report.PrintOptions.PageMargins
        If P_Top > 0 Then
            Sk_ObjMargin.topMargin = Sk_ConvInchtoPixel(P_Top)
        End If
        If P_Bottom > 0 Then
            Sk_ObjMargin.bottomMargin = Sk_ConvInchtoPixel(P_Bottom)
        End If
        If P_Left > 0 Then
            Sk_ObjMargin.leftMargin = Sk_ConvInchtoPixel(P_Left)
        End If
        If P_Right > 0 Then
            Sk_ObjMargin.rightMargin = Sk_ConvInchtoPixel(P_Right)
        End If
        Sk_Report.PrintOptions.ApplyPageMargins(Sk_ObjMargin)
        ' The printer comes from the global PrinterNamejk for both preview and export.
        Sk_Report.PrintOptions.PrinterName = PrinterNamejk

        ' The preview is modal, so the report is closed only after the user dismisses the dialog.
        If P_Type = 0 Then   ' Preview
            Sk_PreviewForm.Sk_CViewer.ReportSource = Sk_Report
            Sk_PreviewForm.Sk_CViewer.Zoom(100)
            Sk_PreviewForm.ShowDialog()
            Sk_Report.Close()
        Else
            ' SK_Temp gathers timestamped progress lines that are appended to crtesttime.txt in
            ' the application folder once the export finishes.
            SK_Temp = SK_Temp & vbNewLine & "27. Qprint Export Start: " & Format(Now, "dd/MM/yy hh:mm:ss am/pm")
            ' The export name uses the quoted list, so invoices A1 and B2 give SALE-'A1','B2'.
            Sk_ExpName = "SALE" & "-" & P_Invno
            ' The exporter gets P_Type and returns a path. A non-blank path is opened with its
            ' default program, and a blank one skips opening.
            SK_ExportPath = Sk_ExportCrystalReport(Sk_Report, P_Type, Sk_ExpName, 1)
            SK_Temp = SK_Temp & vbNewLine & "27. Qprint Export End: " & Format(Now, "dd/MM/yy hh:mm:ss am/pm")

            If LTrim(RTrim(SK_ExportPath)) <> "" Then
                Call ShellExecute(Sk_ClsReport.Handle.ToInt32, "Open", SK_ExportPath, Nothing, Nothing, AppWinStyle.MaximizedFocus)
            End If
            SK_Temp = SK_Temp & vbNewLine & "28. Qprint Ptinted: " & Format(Now, "dd/MM/yy hh:mm:ss am/pm")
            Dim fName As String = System.IO.Path.Combine(My.Application.Info.DirectoryPath, "crtesttime.txt")
            Using writer As New System.IO.StreamWriter(fName, True)
                writer.WriteLine(SK_Temp)
            End Using
            Sk_Report.Close()
        End If
        ' The recordsets are closed before the connection because they all use it. The report is
        ' disposed last.
        For Sk_Recno = LBound(Sk_ObjectRs) To UBound(Sk_ObjectRs)
            Sk_ObjectRs(Sk_Recno).Close()
        Next
        Adodbcon.Close()
        Sk_Report.Dispose()
        ' If Sk_TempReport.rpt is present in WArea, it is copied over the report file named by
        ' P_RptName and then deleted.
        If Sk_FileExists("Sk_TempReport.rpt") Then
            Sk_TObject = CreateObject("Scripting.FilesystemObject")
            Sk_TempRptFile = WArea & "\" & "Sk_TempReport.rpt"
            Sk_NewRPath = WArea & "\" & P_RptName
            Sk_TObject.CopyFile(Sk_TempRptFile, Sk_NewRPath)
            Sk_TObject.DeleteFile(Sk_TempRptFile)
        End If
        ' The shared form is released and closed here for both preview and export.
        Sk_PreviewForm = Nothing
        Sk_ClsReport.Close()

        Exit Function
ErrHandler:
        ' The error is logged with the routine name, the error number, the text and Erl, and
        ' Resume Next then returns control to the statement after the one that failed.
        Call LogErrorjk("SK_SaleInvoicePreview_PMSR", Err.Number, ErrorToString(), Erl())
        Resume Next
    End Function

End Module
