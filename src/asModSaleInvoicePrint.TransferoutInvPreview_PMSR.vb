' Prints, previews, exports or mails a transfer-out invoice report for one or more invoice
' numbers, driven by a Crystal report file in WArea. For each invoice it fills the temp3 table
' with one summary row: tax lines, totals, bill adjustment and party balance. Along the way it
' raises the invoice's printcopy counter. It then sets Sizedata.RecPos, refreshes
' product.compdetail, and builds ten SQL queries in a fixed order. These are opened as recordsets
' on one connection and bound to the report's tables by position. temp3 must be filled and
' RG_PrepareTaxCalProductWise called before those recordsets open, because the master and detail
' queries join temp3 and temp4.
Imports System.IO
Imports ADODB
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Partial Module asModSaleInvoicePrint
    ''' <summary>
    ''' Returns only the PDF file name when MailInvoice is 1; on the other paths the result is never
    ''' assigned, so it is Nothing. P_Invno and NoofCopies are ByRef and are rewritten for the
    ''' caller: "T5,T6" becomes "'T5','T6'" and, on the non-mail path, ends as "T5,T6".
    ''' </summary>
    Public Function SK_TransferoutInvPreview_PMSR(ByRef P_RptName As Object, ByRef P_Invno As Object, ByRef P_Invtype As Object, ByRef P_MTable As Object, ByRef P_Dtable As Object, Optional ByRef P_Type As Integer = 0, Optional ByRef P_PrtSetup As Integer = 0, Optional ByRef P_Papersize As Integer = 0, Optional ByRef P_Height As Integer = 0, Optional ByRef P_Width As Integer = 0, Optional ByRef P_Orientation As Integer = 0, Optional ByRef P_Top As Integer = 0, Optional ByRef P_Bottom As Integer = 0, Optional ByRef P_Left As Integer = 0, Optional ByRef P_Right As Integer = 0, Optional ByRef NoofCopies As Short = 0, Optional ByRef P_ProdOrder As Short = 0, Optional ByRef ShowCurBal As Short = 0, Optional ByRef PackInfo As String = "", Optional ByRef MailInvoice As Object = 0, Optional ByRef DOCTOR As Object = 0) As Object
        Dim KMSG As Object
        Dim UserFile As String
        Dim SourceFile As String
        Dim strPrintName As String
        Dim ReturnCountQry As String = String.Empty
        Dim DetailCountQry As String = String.Empty
        Dim Query As String = String.Empty
        Dim PrintTaxInvPurQuery As String = String.Empty
        Dim ReturnDetailTable As String = String.Empty
        Dim UnitQry As String = String.Empty
        Dim SizeDataQuery As String = String.Empty
        Dim PCopyQuery As String = String.Empty
        Dim CompanyQuery As String = String.Empty
        Dim StockQuery As String = String.Empty
        Dim ProductQuery As String = String.Empty
        Dim PartyQry As String = String.Empty
        Dim PrintTaxInvQuery As String = String.Empty
        Dim TransferOutMasterQry As String = String.Empty

        ' From here on every failing statement is skipped and execution goes on with the next one,
        ' so a failed query or field write does not stop the report.
        On Error Resume Next
        Dim RowCntr As Integer
        Dim SizeRowNo As Integer
        Dim RecordOfType As String
        Dim Tcntr As Integer
        Dim AccTax_Renamed As String
        Dim AccOnamt_Renamed As String
        Dim accname_Renamed As String
        Dim TotalTax As Double
        Dim TotaltonTax As Double
        Dim AccCount As Integer
        Dim cntr As Integer
        Dim InvTaxType As String
        Dim PrintCopyNo As Integer
        Dim PCopyWhere As String
        Dim CopyCntr As Integer
        Dim Och As ADODB.Connection
        Dim RS() As Recordset
        Dim rsAcctax As Recordset
        Dim rsdetail As Recordset
        Dim rsPharmaInvoice As Recordset
        Dim Pdate As Date
        Dim PCode As Integer
        Dim curbal1 As String
        Dim curbal As Double
        Dim FilterInvnos() As String
        Dim FilteredInvno As String
        Dim AccName As String
        Dim AccOnamt As String
        Dim AccTax As String
        Dim AdjBillno As String
        Dim AdjBillDate As String
        Dim AdjBillGross As String
        Dim AdjAmt As String
        Dim AdjBalance As String
        Dim Rpt1 As CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim QueryArr() As String
        Dim LastQueryIdx As Integer
        Dim Loopcntr As Integer
        Dim TblCntr As Integer
        Dim SubCntr As Integer
        Dim SKMargins As PageMargins
        Dim FileSys As Object

        Dim ReportForm As New Sk_FrmReport
        Dim Sk_FrmRpt As Sk_FrmReport = ReportForm

        ' A copy count of 0 becomes 1, and the caller's variable changes with it.
        If Val(NoofCopies) = 0 Then NoofCopies = 1
        CopyCntr = NoofCopies
        PCopyWhere = ""
        ' Builds the quoted copy-number list for the Pcopymaster filter. NoofCopies 3 gives
        ' "'1','2','3'", one Pcopymaster row per copy. A negative count takes the Else branch and
        ' gives only copy 1.
        If Val(CopyCntr) > 0 Then
            PrintCopyNo = 1
            Do Until Val(PrintCopyNo) > Val(CopyCntr)
                If PCopyWhere = "" Then
                    PCopyWhere = "'" & PrintCopyNo & "'"
                Else
                    PCopyWhere = PCopyWhere & ",'" & PrintCopyNo & "'"
                End If
                PrintCopyNo = PrintCopyNo + 1
            Loop
        Else
            PCopyWhere = "'1'"
        End If

        Och = New ADODB.Connection
        rsAcctax = New Recordset
        rsdetail = New Recordset
        rsPharmaInvoice = New Recordset
        Och.Open(ConnectionString, "", "", -1)

        Sk_FrmRpt.Text = "Print Preview"
        ' Tax type 2 selects which Invtaxdetail rows are summed for each invoice below.
        InvTaxType = "2"

        ' Each comma-separated number is quoted and its single quotes doubled for SQL. "T5,T6"
        ' gives "'T5','T6'". Spaces are kept, so "T5, T6" gives "'T5',' T6'".
        FilterInvnos = Split(P_Invno, ",")
        For cntr = LBound(FilterInvnos) To UBound(FilterInvnos)
            If FilteredInvno = "" Then
                FilteredInvno = "'" & Replace(FilterInvnos(cntr), "'", "''") & "'"
            Else
                FilteredInvno = FilteredInvno & ",'" & Replace(FilterInvnos(cntr), "'", "''") & "'"
            End If
        Next

        P_Invno = FilteredInvno

        If rsAcctax.State = 1 Then rsAcctax.Close()
        ' temp3 is emptied so that it holds exactly one row per invoice of this run, and the
        ' master query's LEFT JOIN then matches only these.
        rsAcctax.Open("delete from temp3", Och, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        ' FilterInvnos still holds the raw, unquoted numbers, so each query here quotes and
        ' escapes them again.
        For cntr = LBound(FilterInvnos) To UBound(FilterInvnos)
            ' This call runs before the Invtaxdetail query below, which reads the same invoice
            ' with Type 2 (InvTaxType).
            SK_InvTaxDetail(FilterInvnos(cntr), Och, 2, 0, "")
            ' Cleared for every invoice so that a value found for one invoice does not carry into
            ' the next row of temp3.
            AdjBillno = ""
            AdjBillDate = ""
            AdjBillGross = ""
            AdjAmt = ""
            AdjBalance = ""

            Call Sk_BillAdjustmentDetail(FilterInvnos(cntr), 2, Och, AdjBillno, AdjBillDate, AdjBillGross, AdjAmt, AdjBalance, Nothing, Nothing)

            If rsAcctax.State = 1 Then rsAcctax.Close()
            rsAcctax.Open("Select * From Invtaxdetail Where Invno = '" & Replace(FilterInvnos(cntr), "'", "''") & "' And Val(Type) = '" & InvTaxType & "'", Och, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            AccCount = rsAcctax.RecordCount
            AccName = ""
            AccOnamt = ""
            AccTax = ""
            TotaltonTax = 0
            TotalTax = 0

            ' Each tax account becomes one line of three vbCr-joined columns. Rows (100, 5) and
            ' (200, 12) give AccOnamt "100.00\r200.00" and AccTax "5.00\r12.00", with totals 300
            ' and 17. An empty account name prints as "BLANK".
            While rsAcctax.EOF = False
                If rsAcctax.Fields("Accountname").Value <> "" Then
                    accname_Renamed = rsAcctax.Fields("Accountname").Value
                Else
                    accname_Renamed = "BLANK"
                End If
                If rsAcctax.Fields("TaxOnAmt").Value <> "" Then
                    AccOnamt_Renamed = Format(rsAcctax.Fields("TaxOnAmt").Value, "########0.00")
                Else
                    AccOnamt_Renamed = "0.00"
                End If
                If rsAcctax.Fields("TaxAmt").Value <> "" Then
                    AccTax_Renamed = Format(rsAcctax.Fields("TaxAmt").Value, "########0.00")
                Else
                    AccTax_Renamed = "0.00"
                End If

                If AccName = "" Then
                    AccName = accname_Renamed
                Else
                    AccName = AccName & vbCr & accname_Renamed
                End If

                If AccOnamt = "" Then
                    AccOnamt = AccOnamt_Renamed
                Else
                    AccOnamt = AccOnamt & vbCr & AccOnamt_Renamed
                End If

                If AccTax = "" Then
                    AccTax = AccTax_Renamed
                Else
                    AccTax = AccTax & vbCr & AccTax_Renamed
                End If

                TotaltonTax = Val(TotaltonTax) + CDbl(AccOnamt_Renamed)
                TotalTax = Val(TotalTax) + CDbl(AccTax_Renamed)
                rsAcctax.MoveNext()
            End While
            If rsAcctax.State = 1 Then rsAcctax.Close()
            ' Opened with a pessimistic lock so that printcopy can be written back. Each run adds
            ' 1 to it, and PCode and Pdate come from the last row read.
            rsAcctax.Open("select invdate,pcode,printcopy from transferout where Invno = '" & Replace(FilterInvnos(cntr), "'", "''") & "'", Och, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockPessimistic)
            If rsAcctax.RecordCount > 0 Then
                Tcntr = 1
                While rsAcctax.EOF = False
                    PCode = rsAcctax.Fields("pcode").Value
                    Pdate = rsAcctax.Fields("invdate").Value
                    rsAcctax.Fields("printcopy").Value = Val(rsAcctax.Fields("printcopy").Value) + 1
                    rsAcctax.UpdateBatch(AffectEnum.adAffectCurrent)

                    rsAcctax.UpdateBatch(AffectEnum.adAffectCurrent)
                    ' The balance is requested for the day after the invoice date, e.g. an invoice
                    ' of the 10th asks for the balance on the 11th.
                    Pdate = System.DateTime.FromOADate(Pdate.ToOADate + 1)
                    ' With ShowCurBal at 0, no balance is looked up and the row shows "0.00 Dr.".
                    If Val(ShowCurBal) > 0 Then
                        curbal = ReturnBalance(PCode, Pdate, "")
                    Else
                        curbal = 0
                    End If
                    rsAcctax.MoveNext()
                End While
            End If
            ' The sign picks the suffix: -1500.5 gives "1500.50 Cr." and 230 gives "230.00 Dr.".
            If curbal < 0 Then
                curbal1 = Format(curbal * -1, "######0.00") & " Cr."
            Else
                curbal1 = Format(curbal, "#######0.00") & " Dr."
            End If
            If rsAcctax.State = 1 Then rsAcctax.Close()
            ' Appends this invoice's summary row to temp3. The master query joins it on invno.
            rsAcctax.Open("select * from temp3", Och, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic)
            rsAcctax.AddNew()
            rsAcctax.Fields("InvNo").Value = FilterInvnos(cntr)
            rsAcctax.Fields("AccName").Value = AccName
            rsAcctax.Fields("AccOnAmt").Value = AccOnamt
            rsAcctax.Fields("AccTax").Value = AccTax
            ' The trailing ## keeps up to four decimals beyond the two fixed ones: 17 gives
            ' "17.00", 17.125 gives "17.125".
            rsAcctax.Fields("TotalOnTaxAmt").Value = Format(Val(TotaltonTax), "########0.00##")
            rsAcctax.Fields("TotalTaxAmt").Value = Format(Val(TotalTax), "########0.00##")
            rsAcctax.Fields("pcode").Value = PCode
            rsAcctax.Fields("curbal").Value = curbal1
            rsAcctax.Fields("AdjBillno").Value = AdjBillno
            ' An empty adjustment date is stored as Null rather than as an empty string.
            If AdjBillDate <> "" Then
                rsAcctax.Fields("AdjBillDate").Value = AdjBillDate
            Else
                rsAcctax.Fields("AdjBillDate").Value = DBNull.Value
            End If
            rsAcctax.Fields("AdjBillGross").Value = AdjBillGross
            rsAcctax.Fields("AdjAmt").Value = AdjAmt
            rsAcctax.Fields("AdjBalance").Value = AdjBalance
            rsAcctax.UpdateBatch(AffectEnum.adAffectCurrent)
        Next
        RecordOfType = "TOUT"
        ' Sizedata rows and detail rows are both ordered by Pno1 and Batchno. The Nth size row
        ' therefore takes the RecPos of the Nth detail row. For example, SizeRowNo 2 walks detail
        ' rows 0, 1 and 2 and copies the third one's Recpos. If there are more size rows than
        ' detail rows, the extra size rows keep their RecPos. The detail recordset is reopened for
        ' every size row.
        rsdetail.Open("Select * From Sizedata Where recordof = '" & RecordOfType & "' And Rno in (" & P_Invno & ") Order By Pno1,Batchno,Autono", Och, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockPessimistic)
        SizeRowNo = 0
        While rsdetail.EOF = False
            rsPharmaInvoice.Open("Select * From " & P_Dtable & " Where Invno in (" & P_Invno & ") Order By Pno1,Batchno,Recpos", Och, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            RowCntr = 0
            While rsPharmaInvoice.EOF = False
                If Val(RowCntr) = Val(SizeRowNo) Then
                    rsdetail.Fields("RecPos").Value = rsPharmaInvoice.Fields("Recpos").Value
                    Exit While
                End If
                RowCntr = RowCntr + 1
                rsPharmaInvoice.MoveNext()
            End While
            rsPharmaInvoice.Close()
            SizeRowNo = SizeRowNo + 1
            rsdetail.UpdateBatch(AffectEnum.adAffectCurrent)
            rsdetail.UpdateBatch(AffectEnum.adAffectCurrent)
            rsdetail.MoveNext()
        End While
        rsdetail.Close()
        ' The master row is P_MTable joined to its party and to the chain msr, asm, rsm, dsm. It
        ' also joins district, area and state, the salesperson party as SalesMan, and the temp3
        ' summary. PackInfo is added as a constant column, with its quotes doubled. Rows are
        ' limited to the invoice list and to the type P_Invtype.
        TransferOutMasterQry = "SELECT " & P_MTable & ".*,TEMP3.Accname As Accname ," & "temp3.AccOnAmt As AccOnAmt, temp3.AccTax As AccTax," & "temp3.TotalOnTaxAmt As TotalOnTaxAmt,temp3.TotalTaxAmt As TotalTaxAmt, " & "district.districtname As districtname, area.areaname As areaname, state.statename As statename, " & "msr.msrname As msrname, asm.asmname As asmname, rsm.rsmname As rsmname, " & "dsm.dsmname As dsmname,temp3.AdjBillno As AdjBillno, temp3.AdjBillDate As AdjBillDate," & "temp3.AdjBillGross As AdjBillGross,temp3.AdjAmt As AdjAmt, temp3.AdjBalance As AdjBalance, " & "Party_S.Pname as SalesMan,TEMP3.curbal As Curbal,'" & Replace(PackInfo, "'", "''") & "' as PackInfo " & " FROM ((((((" & P_MTable & " LEFT JOIN party ON " & P_MTable & ".pcode = party.pcode) " & "LEFT JOIN (msr LEFT JOIN (asm LEFT JOIN (rsm LEFT JOIN dsm ON rsm.dsmno = dsm.dsmno)" & " ON asm.rsmno = rsm.rsmno) ON msr.asmno = asm.asmno) ON party.msrno = msr.msrno) " & "LEFT JOIN district ON party.partydistrict = district.districtno) LEFT JOIN area ON district.areano = area.areano) " & "LEFT JOIN state ON area.stateno = state.stateno) Left Join Party as Party_S on " & P_MTable & ".SalesPersonno = Party_S.Pcode) LEFT JOIN temp3 on  " & P_MTable & ".invno =temp3.invno " & " Where " & P_MTable & ".invno in (" & P_Invno & ") And " & P_MTable & ".Type = '" & Replace(P_Invtype, "'", "''") & "'"

        ' Called before the detail query is opened, because that query joins temp4 by invno, pno1
        ' (double2), batchno (string4) and RecPos (double3).
        RG_PrepareTaxCalProductWise(P_Invno, 1, 0, "")

        ' AA pivots OutDetailVariety by QFR. Q rows feed QuantityStrip and QuantityTab from
        ' columns [1] and [2], F rows feed the free quantities, and R rows feed the replacement
        ' quantities. All are summed per invoice, product, batch, position and EntType. A Q row
        ' (10, 5) with an F row (2, 0) gives 10, 5, 2, 0. Only EntType 3301 is kept, with Null
        ' counted as 3301, and taxplan.orderby must be 1, with Null counted as 1. The AA and temp4
        ' joins name transferoutdetail, so the query resolves only when P_Dtable is that table.
        PrintTaxInvQuery = "SELECT " & P_Dtable & ".*,taxplan.percent AS Taxpercent, taxplan.printname AS TaxPrintname, " & " party.pname AS Taxaccountname, party_1.pname AS Postingaccountname, temp4.string1, temp4.string2,temp4.string3, temp4.double1, " & " AA.QuantityStrip as QuantityStrip,AA.QuantityTab as QuantityTab,AA.QTYFREESTRIP as QTYFREESTRIP,AA.QTYFREETAB as QTYFREETAB, " & " AA.RPLQTYSTRIP as RPLQTYSTRIP,AA.RPLQTYTAB as RPLQTYTAB FROM " & "(((((" & P_Dtable & " LEFT JOIN " & "(SELECT invno, pno1, batchno, productPos,ENTTYPE, SUM(A) AS QuantityStrip, SUM(A1) AS  QuantityTab, SUM(B) AS QTYFREESTRIP, SUM(B1) AS QTYFREETAB, SUM(C) AS RPLQTYSTRIP, SUM(C1) AS RPLQTYTAB" & " FROM (SELECT invno, pno1, batchno, productPos,ENTTYPE, [1] AS A, [2] AS A1, 0 AS B, 0 AS B1, 0.00 AS C, 0 AS C1 " & " FROM  OutDetailVariety  WHERE  (QFR = 'Q')  AND IIF(EntType IS NOT NULL,EntType,3301) = (3301) AND (invno In(" & P_Invno & "))" & " Union All " & " SELECT invno, pno1, batchno, productPos,ENTTYPE, 0 AS A, 0 AS A1, [1] AS B, [2] AS B1, 0.00 AS C, 0.00 AS C1 " & "FROM OutDetailVariety OutDetailVariety_2 WHERE (QFR = 'F')  AND IIF(EntType IS NOT NULL,EntType,3301) = (3301) AND (invno In(" & P_Invno & "))" & " Union All " & " SELECT invno, pno1, batchno, productPos,ENTTYPE, 0 AS A, 0 AS A1, 0 AS B, 0 AS B1, [1] AS C, [2] AS C1 " & "FROM OutDetailVariety OutDetailVariety_1 WHERE  (QFR = 'R') AND IIF(EntType IS NOT NULL,EntType,3301) = (3301) AND (invno In(" & P_Invno & ")))  AS derivedtbl_1 " & " GROUP BY invno, pno1, batchno, productPos,ENTTYPE)  AS AA ON (transferoutdetail.productPos=AA.productPos) AND (transferoutdetail.batchno=AA.batchno) AND (transferoutdetail.pno1=AA.pno1) AND (transferoutdetail.INVNO=AA.INVNO)) " & " LEFT JOIN taxplan ON " & P_Dtable & ".taxper = taxplan.taxname) LEFT JOIN party ON taxplan.account = party.pcode) " & " LEFT JOIN party AS party_1 ON taxplan.taxplanaccount = party_1.pcode)  LEFT JOIN temp4 ON " & " (transferoutdetail.invno = temp4.InvNo) AND (transferoutdetail.pno1 = temp4.double2) AND " & " (transferoutdetail.batchno = temp4.string4) and (transferoutdetail.RecPos = temp4.double3)) " & " Where " & P_Dtable & ".invno in (" & P_Invno & ") And IIF(taxplan.orderby Is Not Null,taxplan.orderby,1) = (1)" & " AND IIF(AA.EntType IS NOT NULL,AA.EntType,3301)=(3301)"

        ' DOCTOR = 1 changes only the eighth query, which reads the Doctor table instead of the
        ' TOUT Sizedata rows. That slot is then bound to the same report table as before.
        If DOCTOR = 1 Then
            PartyQry = "Select * From Party"
            ProductQuery = "Select * From Product"
            StockQuery = "Select * From Stock"
            CompanyQuery = "Select * From Company"
            PCopyQuery = "Select * From Pcopymaster Where Val(Pcopyno) In (" & PCopyWhere & ")"
            SizeDataQuery = "Select * From Doctor"
            UnitQry = "Select * From Unit"
        Else
            PartyQry = "Select * From Party"
            ProductQuery = "Select * From Product"
            StockQuery = "Select * From Stock"
            CompanyQuery = "Select * From Company"
            PCopyQuery = "Select * From Pcopymaster Where Val(Pcopyno) In (" & PCopyWhere & ")"
            SizeDataQuery = "Select * From Sizedata Where recordof = '" & RecordOfType & "'"
            UnitQry = "Select * From Unit"
        End If
        ' Any other P_MTable leaves ReturnDetailTable empty, and the return query then has
        ' no table. Its join conditions name Toutreturndetail, so only TRANSFEROUT gives a
        ' query that resolves. A Null EntType counts as 3302 here.
        If LTrim(RTrim(UCase(P_MTable))) = "SALE" Then
            ReturnDetailTable = "Salesreturndetail"
        End If
        If LTrim(RTrim(UCase(P_MTable))) = "PACK" Then
            ReturnDetailTable = "Packreturndetail"
        End If
        If LTrim(RTrim(UCase(P_MTable))) = "TRANSFEROUT" Then
            ReturnDetailTable = "Toutreturndetail"
        End If
        If LTrim(RTrim(UCase(P_MTable))) = "TRANSFERIN" Then
            ReturnDetailTable = "Tinreturndetail"
        End If

        If LTrim(RTrim(UCase(P_MTable))) = "PURCHASE" Then
            ReturnDetailTable = "Purreturndetail"
        End If
        ' Return lines come from ReturnDetailTable, matched to the invoices through Creditno.
        ' Their quantities are pivoted from InDetailVariety in the same way as the detail query.
        PrintTaxInvPurQuery = "SELECT " & ReturnDetailTable & ".*, taxplan.percent AS Taxpercent, taxplan.printname AS TaxPrintname, party.pname AS Taxaccountname, " & " party_1.pname AS Postingaccountname,AA.QuantityStrip as QuantityStrip,AA.QuantityTab as QuantityTab," & "AA.QTYFREESTRIP as QTYFREESTRIP,AA.QTYFREETAB as QTYFREETAB, " & " AA.RPLQTYSTRIP as RPLQTYSTRIP,AA.RPLQTYTAB as RPLQTYTAB" & " FROM ((" & ReturnDetailTable & " LEFT JOIN (SELECT invno, pno1, batchno, productPos,ENTTYPE, SUM(A) AS QuantityStrip, SUM(A1) AS  QuantityTab, SUM(B) AS QTYFREESTRIP, SUM(B1) AS QTYFREETAB, SUM(C) AS RPLQTYSTRIP, SUM(C1) AS RPLQTYTAB" & " FROM (SELECT invno, pno1, batchno, productPos,ENTTYPE, [1] AS A, [2] AS A1, 0 AS B, 0 AS B1, 0.00 AS C, 0 AS C1 " & " FROM  InDetailVariety  WHERE  (QFR = 'Q') AND (invno In(" & P_Invno & "))" & " Union All " & " SELECT invno, pno1, batchno, productPos,ENTTYPE, 0 AS A, 0 AS A1, [1] AS B, [2] AS B1, 0.00 AS C, 0.00 AS C1 " & "FROM InDetailVariety InDetailVariety_2 WHERE (QFR = 'F') AND (invno In(" & P_Invno & "))" & " Union All " & " SELECT invno, pno1, batchno, productPos,ENTTYPE, 0 AS A, 0 AS A1, 0 AS B, 0 AS B1, [1] AS C, [2] AS C1 " & "FROM InDetailVariety InDetailVariety_1 WHERE  (QFR = 'R') AND (invno In(" & P_Invno & ")))  AS derivedtbl_1 " & " GROUP BY invno, pno1, batchno, productPos,ENTTYPE)  AS AA ON (Toutreturndetail.productPos=AA.productPos)" & " AND (Toutreturndetail.batchno=AA.batchno) AND (Toutreturndetail.pno1=AA.pno1) AND" & " (Toutreturndetail.Creditno=AA.INVNO)) " & " LEFT JOIN((taxplan LEFT JOIN party ON taxplan.account = party.pcode)" & " LEFT JOIN party AS party_1 ON taxplan.taxplanaccount = party_1.pcode) ON " & ReturnDetailTable & ".taxtype = taxplan.taxname)" & " WHERE " & ReturnDetailTable & ".Creditno IN(" & P_Invno & ") And IIF(taxplan.orderby Is Not Null,taxplan.orderby,1)" & " = (1) AND IIF(AA.EntType IS NOT NULL,AA.EntType,3302)=(3302)"

        ' The order of the queries is the binding order: index 0 is the master, 1 the detail, 2 to
        ' 8 the lookups, and 9 the returns. The report's tables must be laid out in that order.
        ' Because the queries are joined and later split on "::", that text must not appear in any
        ' of them, including inside PackInfo.
        Query = TransferOutMasterQry & "::" & PrintTaxInvQuery & "::" & PartyQry & "::" & ProductQuery & "::" & StockQuery & "::" & CompanyQuery & "::" & PCopyQuery & "::" & SizeDataQuery & "::" & UnitQry & "::" & PrintTaxInvPurQuery

        ' DetailCountQry and ReturnCountQry are correlated subqueries on Product.Pno1. They
        ' pick the products that appear on these invoices or on their return details.
        DetailCountQry = "Select Count(" & P_Dtable & ".Pno1) From " & P_Dtable & " Where " & P_Dtable & ".Pno1 = Product.Pno1 And " & P_Dtable & ".Invno in (" & P_Invno & ")"

        ' With an empty ReturnDetailTable this subquery has no table, so the Or branch of both
        ' updates below cannot match return lines.
        ReturnCountQry = "Select Count(" & ReturnDetailTable & ".Pno1) From " & ReturnDetailTable & " Where " & ReturnDetailTable & ".Pno1 = Product.Pno1 And " & ReturnDetailTable & ".Creditno in (" & P_Invno & ")"

        ' compdetail is first cleared for every product that has composition rows and appears on
        ' these invoices or returns. The next update then appends each comp name with " + "
        ' between them. A product with comps X and Y ends as the two names joined by " + ".
        ' Without the clearing step, each print would keep appending to the previous text.
        rsdetail.Open("UPDATE product INNER JOIN (prodcompdetail INNER JOIN [comp] ON prodcompdetail.compno = [comp].compno) ON product.pno1 = prodcompdetail.pno " & "SET product.compdetail = null Where iif((" & DetailCountQry & ") Is Not Null,(" & DetailCountQry & "),0) > (0) Or iif((" & ReturnCountQry & ") Is Not Null,(" & ReturnCountQry & "),0) > (0)", Och, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic)

        rsdetail.Open("UPDATE product INNER JOIN (prodcompdetail INNER JOIN [comp] ON prodcompdetail.compno = [comp].compno) ON product.pno1 = prodcompdetail.pno " & "SET product.compdetail = iif(product.compdetail Is Not Null,product.compdetail + ' + ' + [comp].compname,[comp].compname) Where iif((" & DetailCountQry & ") Is Not Null,(" & DetailCountQry & "),0) > (0) Or iif((" & ReturnCountQry & ") Is Not Null,(" & ReturnCountQry & "),0) > (0)", Och, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic)

        ' The split yields ten entries, indexes 0 to 9, and RS is sized to match.
        QueryArr = Split(Query, "::")

        LastQueryIdx = UBound(QueryArr)

        ReDim RS(0 To LastQueryIdx)

        For Loopcntr = LBound(QueryArr) To UBound(QueryArr)
            RS(Loopcntr) = New Recordset

            ' All recordsets share Och and are opened in query order, so RS(i) holds query i.
            RS(Loopcntr).Open(QueryArr(Loopcntr), Och, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockUnspecified)
        Next

        Rpt1 = New CrystalDecisions.CrystalReports.Engine.ReportDocument

        ' The report file is loaded from the WArea folder by the name the caller passes.
        UserFile = WArea & "\" & P_RptName

        Rpt1.FileName = UserFile

        ' Main report tables are bound by position: table 0 gets RS(0), table 1 gets RS(1), and so
        ' on.
        For TblCntr = 1 To Rpt1.Database.Tables.Count
            Rpt1.Database.Tables(TblCntr - 1).SetDataSource(RS(TblCntr - 1))
        Next TblCntr
        ' Each subreport's tables are also bound from RS(0) upward, so a subreport's first table
        ' receives the master query and its second the detail query.
        If Rpt1.Subreports.Count > 0 Then
            For SubCntr = 0 To Rpt1.Subreports.Count - 1
                For cntr = 0 To Rpt1.Subreports(SubCntr).Database.Tables.Count - 1
                    Rpt1.Subreports(SubCntr).Database.Tables(cntr).SetDataSource(RS(cntr))
                Next cntr
            Next SubCntr
        End If
        Rpt1.VerifyDatabase()
        Rpt1.Refresh()
        ' The caller's number is applied as the paper size, except that 256 is replaced by the
        ' report's default paper size.
        Rpt1.PrintOptions.PaperSize = P_Papersize
        If P_Papersize = "256" Then
            Rpt1.PrintOptions.PaperSize = PaperSize.DefaultPaperSize
        End If
        ' Orientation 1 sets portrait and 2 sets landscape. Any other value leaves the orientation
        ' saved in the report.
        If P_Orientation = 1 Then
            Rpt1.PrintOptions.PaperOrientation = PaperOrientation.Portrait
        End If
        If P_Orientation = 2 Then
            Rpt1.PrintOptions.PaperOrientation = PaperOrientation.Landscape
        End If
        ' Only positive margins are converted with Sk_ConvInchtoPixel and replaced. A margin of 0
        ' keeps the report's own value.
        SKMargins = Rpt1.PrintOptions.PageMargins

        If P_Top > 0 Then
            SKMargins.topMargin = Sk_ConvInchtoPixel(P_Top)
        End If
        If P_Bottom > 0 Then
            SKMargins.bottomMargin = Sk_ConvInchtoPixel(P_Bottom)
        End If
        If P_Left > 0 Then
            SKMargins.leftMargin = Sk_ConvInchtoPixel(P_Left)
        End If
        If P_Right > 0 Then
            SKMargins.rightMargin = Sk_ConvInchtoPixel(P_Right)
        End If
        Rpt1.PrintOptions.ApplyPageMargins(SKMargins)
        ' The printer comes from the shared PrinterNamejk value.
        Rpt1.PrintOptions.PrinterName = PrinterNamejk

        ' The mail path creates OPERATION and then OPERATION\MAILDOC under the application folder
        ' if they are missing. It then exports the report as PDF, named from the quote-stripped
        ' invoice list, e.g. "'T5','T6'" gives "TOUT_T5,T6.pdf".
        If MailInvoice = 1 Then
            Dim MailDoc As String
            MailDoc = My.Application.Info.DirectoryPath & "\OPERATION"
            If Directory.Exists(MailDoc) = False Then
                Directory.CreateDirectory(MailDoc)
            End If
            MailDoc = My.Application.Info.DirectoryPath & "\OPERATION\MAILDOC"
            If Directory.Exists(MailDoc) = False Then
                Directory.CreateDirectory(MailDoc)
            End If

            KMSG = Nothing

            UserFile = MailDoc & "\TOUT_" & Replace(P_Invno, "'", "")
            Rpt1.ExportToDisk(ExportFormatType.PortableDocFormat, UserFile & ".pdf")
            For Loopcntr = LBound(RS) To UBound(RS)
                RS(Loopcntr).Close()
            Next
            Och.Close()
            Rpt1.Close()

            ' Only the file name is returned. The folder is always OPERATION\MAILDOC under the
            ' application directory. This path closes the recordsets, the connection and
            ' Rpt1, and P_Invno stays in quoted form.
            SK_TransferoutInvPreview_PMSR = "TOUT_" & Replace(P_Invno, "'", "") & ".pdf"

        Else
            ' P_Type 0 shows the report in a modal viewer at 100% zoom, and the code below runs
            ' only after the viewer is closed. Any other P_Type exports through
            ' Sk_ExportCrystalReport with the source name "TOUT-" plus the still-quoted list. A
            ' non-blank returned file name is then opened with ShellExecute.
            If P_Type = 0 Then
                Sk_FrmRpt.Sk_CViewer.ReportSource = Rpt1
                Sk_FrmRpt.Sk_CViewer.Zoom(100)
                Sk_FrmRpt.ShowDialog()
                Rpt1.Close()
            Else
                SourceFile = "TOUT-" & P_Invno
                strPrintName = Sk_ExportCrystalReport(Rpt1, P_Type, SourceFile, 1)
                If LTrim(RTrim(strPrintName)) <> "" Then
                    ShellExecute(ReportForm.Handle.ToInt32, "Open", strPrintName, Nothing, Nothing, 3)
                End If
                Rpt1.Close()
            End If
            ' The recordsets and the connection are closed only after the viewer or export has
            ' finished with Rpt1.
            For Loopcntr = LBound(RS) To UBound(RS)
                RS(Loopcntr).Close()
            Next

            Och.Close()
            Rpt1.Dispose()

            ' If Sk_TempReport.rpt exists, it is copied from WArea over the report file named by
            ' P_RptName and then deleted.
            If Sk_FileExists("Sk_TempReport.rpt") Then
                FileSys = CreateObject("Scripting.FilesystemObject")

                SourceFile = WArea & "\Sk_TempReport.rpt"
                UserFile = WArea & "\" & P_RptName

                FileSys.CopyFile(SourceFile, UserFile)
                FileSys.DeleteFile(SourceFile)

            End If

            Sk_FrmRpt = Nothing
            ' Strips the quotes so the caller gets the plain list back, e.g. "'T5','T6'" becomes
            ' "T5,T6".
            P_Invno = Replace(P_Invno, "'", "")
        End If
        ' Runs on both the mail and the non-mail paths.
        ReportForm.Close()
    End Function

End Module
