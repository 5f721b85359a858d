' Builds and outputs a print of one or more credit notes through Crystal Reports. For each credit
' number it first rebuilds a tax and bill-adjustment summary row in temp3. It then stamps detail
' positions into Sizedata and refreshes product component text, and builds a master query and a
' detail query that feed nine report tables by position. The report then gets paper, orientation,
' margin and printer settings. Finally it is exported to PDF for mailing, shown in a modal viewer,
' or exported and opened. Under On Error Resume Next, any failing statement is skipped and the
' rest still runs.
Imports System.IO
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Partial Module asModSaleInvoicePrint

    ''' <summary>
    ''' P_Invno is a comma-separated list of credit numbers and is ByRef, so the caller gets back
    ''' the quoted list built below. The function returns the PDF file name only when MailInvoice is
    ''' 1 and returns Nothing otherwise.
    ''' </summary>
    Public Function SK_CreditInvoicePreview(ByRef P_RptName As String, ByRef P_Invno As String, ByRef P_MTable As String, ByRef P_Dtable As String, Optional ByRef P_Type As Integer = 0, Optional ByRef P_PrtSetup As Integer = 0, Optional ByRef P_Papersize As Integer = 0,
      Optional ByRef P_Height As Integer = 0, Optional ByRef P_Width As Integer = 0, Optional ByRef P_Orientation As Integer = 0, Optional ByRef P_Top As Integer = 0, Optional ByRef P_Bottom As Integer = 0, Optional ByRef P_Left As Integer = 0,
      Optional ByRef P_Right As Integer = 0, Optional ByRef NoofCopies As Short = 0, Optional ByRef P_ProdOrder As Short = 0, Optional ByRef MailInvoice As Integer = 0) As Object

        ' Every runtime error is ignored from here on. A failed query, a missing report table or a
        ' bad field therefore does not stop the print; later steps run on whatever state is left.
        On Error Resume Next
        Dim FsoObject As Object
        Dim DestRptName As String, SrcRptName As String
        Dim TP As Integer, QuotedInvList As String
        Dim TaxRowCnt As Integer
        Dim I As Integer
        Dim Shortpath As String
        Dim GetPos As Integer
        Dim tAccname As String
        Dim tAccOnAmt As Double, tAccTaxAmt As Double
        Dim tTaxAmt As Double, tTaxOnAmt As Double
        Dim tPcode As Integer, tCurbal As Integer
        Dim tAdjBno As String, tAdjBDate As String, TAdjGross As String
        Dim tAdjAmt As String, tAdjBalance As String

        Dim Cn As ADODB.Connection
        Dim Rs_Credit As ADODB.Recordset, RsInvDetail As ADODB.Recordset, Rs_Party As ADODB.Recordset, Rs_Product As ADODB.Recordset
        Dim Rs_Stock As ADODB.Recordset, Rs_Company As ADODB.Recordset, Rs_Temp As ADODB.Recordset, Rs_pcopyName As ADODB.Recordset, Rs_SizeData As ADODB.Recordset, Rs_owner As ADODB.Recordset
        Dim arrData() As String, RetrInvoice As String
        Dim tAccNameList As String, tAccOnAmtList As String, tAccTaxList As String
        Dim Report As CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim Tbl_Credit As CrystalDecisions.CrystalReports.Engine.Table, Tbl_InvDetail As CrystalDecisions.CrystalReports.Engine.Table, Tbl_Party As CrystalDecisions.CrystalReports.Engine.Table, Tbl_Product As CrystalDecisions.CrystalReports.Engine.Table
        Dim Tbl_Stock As CrystalDecisions.CrystalReports.Engine.Table, Tbl_Company As CrystalDecisions.CrystalReports.Engine.Table, Tbl_pcopyName As CrystalDecisions.CrystalReports.Engine.Table, Tbl_SizeData As CrystalDecisions.CrystalReports.Engine.Table, Tbl_owner As CrystalDecisions.CrystalReports.Engine.Table
        Dim MQuery As String, TmpQry As String, TempQurey As String
        Dim Myslno As Integer
        Dim TmpMasterTable As String
        Dim Query As String
        Dim FrmReport As New Sk_FrmReport
        Dim FromPath As Object
        Dim ToPath As String
        Dim currentformx As Sk_FrmReport = FrmReport
        Dim S As Integer, CopyQ As String
        ' Builds the quoted copy-number list used to filter Pcopymaster. For example, NoofCopies =
        ' 3 gives "'1','2','3'", and 0 or a negative count falls back to "'1'".
        S = NoofCopies
        CopyQ = ""
        If Val(S) > 0 Then
            I = 1
            Do Until Val(I) > Val(S)
                If CopyQ = "" Then
                    CopyQ = "'" & I & "'"
                Else
                    CopyQ = CopyQ & ",'" & I & "'"
                End If
                I = I + 1
            Loop
        Else
            CopyQ = "'1'"
        End If

        Cn = New ADODB.Connection : Rs_Credit = New ADODB.Recordset : RsInvDetail = New ADODB.Recordset : Rs_Party = New ADODB.Recordset : Rs_Product = New ADODB.Recordset
        Rs_Stock = New ADODB.Recordset : Rs_Company = New ADODB.Recordset : Rs_Temp = New ADODB.Recordset : Rs_pcopyName = New ADODB.Recordset : Rs_SizeData = New ADODB.Recordset : Rs_owner = New ADODB.Recordset
        Cn.Open(ConnectionString)
        FrmReport.Text = "Print Preview"
        ' The string "5" is converted to the integer 5. It selects Invtaxdetail rows whose Type is
        ' 5, the same type passed to SK_InvTaxDetail below.
        TP = "5"
        RetrInvoice = P_Invno
        ' Each comma-separated item is wrapped in single quotes with any embedded quote doubled,
        ' so "C1,C2" becomes "'C1','C2'". Spaces around items are not trimmed, so "C1, C2" keeps "
        ' C2" with its leading space.
        arrData = Split(RetrInvoice, ",")
        For I = LBound(arrData) To UBound(arrData)
            If QuotedInvList = "" Then
                QuotedInvList = "'" & Replace(arrData(I), "'", "''") & "'"
            Else
                QuotedInvList = QuotedInvList & "," & "'" & Replace(arrData(I), "'", "''") & "'"
            End If
        Next I
        ' From here on P_Invno holds the quoted list, and every IN (...) clause below depends on
        ' it.
        P_Invno = QuotedInvList

        If Rs_Credit.State = 1 Then Rs_Credit.Close()
        ' temp3 is emptied before the loop adds exactly one row per credit number, so rows from an
        ' earlier print cannot join into this one.
        Rs_Credit.Open("delete from temp3", Cn, 3, -1)

        For I = LBound(arrData) To UBound(arrData)
            ' Runs for each credit number before the Invtaxdetail query for that same number on
            ' the lines that follow.
            Call SK_InvTaxDetail(arrData(I), Cn, 5, 0, "")
            tAdjBno = "" : tAdjBDate = "" : TAdjGross = "" : tAdjAmt = "" : tAdjBalance = ""
            ' The adjustment fields are cleared on the line above, so a value left from the
            ' previous credit number cannot carry over if this call leaves them unchanged.
            Call Sk_BillAdjustmentDetail(arrData(I), 3, Cn, tAdjBno, tAdjBDate, TAdjGross, tAdjAmt, tAdjBalance, Nothing, Nothing)

            If Rs_Credit.State = 1 Then Rs_Credit.Close()
            Rs_Credit.Open("Select * From Invtaxdetail Where Invno = '" & Replace(arrData(I), "'", "''") & "' And Val(Type) = '" & TP & "'", Cn, 3, -1)
            TaxRowCnt = Rs_Credit.RecordCount
            tAccNameList = "" : tAccOnAmtList = "" : tAccTaxList = "" : tTaxOnAmt = 0.0 : tTaxAmt = 0.0
            ' Each tax row adds one line to three parallel vbCr-separated lists, with the account
            ' name, taxable amount and tax amount kept in step line by line. Two rows (A, 100, 18)
            ' and (B, 50.5, 6) give "A\rB", "100\r50.5" and "18\r6", with totals 150.5 and 24.
            Do While Not Rs_Credit.EOF
                ' An empty account name becomes "BLANK", which keeps the name list the same length
                ' as the amount lists.
                If Rs_Credit.Fields("Accountname").Value <> "" Then
                    tAccname = Rs_Credit.Fields("Accountname").Value
                Else
                    tAccname = "BLANK"
                End If
                If Rs_Credit.Fields("TaxOnAmt").Value.ToString <> "" Then
                    ' tAccOnAmt is a Double, so the formatted text is parsed back to a number. The
                    ' format only rounds to two decimals, and the list later holds 100 rather than
                    ' 100.00.
                    tAccOnAmt = Format(Rs_Credit.Fields("TaxOnAmt").Value, "########0.00")
                Else
                    ' An empty taxable amount counts as zero, both in the list and in the total.
                    tAccOnAmt = "0.00"
                End If
                If Rs_Credit.Fields("TaxAmt").Value.ToString <> "" Then
                    tAccTaxAmt = Format(Rs_Credit.Fields("TaxAmt").Value, "########0.00")
                Else
                    tAccTaxAmt = "0.00"
                End If
                If tAccNameList = "" Then
                    tAccNameList = tAccname
                Else
                    tAccNameList = tAccNameList & vbCr & tAccname
                End If
                If tAccOnAmtList = "" Then
                    tAccOnAmtList = tAccOnAmt
                Else
                    tAccOnAmtList = tAccOnAmtList & vbCr & tAccOnAmt
                End If
                If tAccTaxList = "" Then
                    tAccTaxList = tAccTaxAmt
                Else
                    tAccTaxList = tAccTaxList & vbCr & tAccTaxAmt
                End If
                tTaxOnAmt = Val(tTaxOnAmt) + CDbl(tAccOnAmt)
                tTaxAmt = Val(tTaxAmt) + CDbl(tAccTaxAmt)
                Rs_Credit.MoveNext()
            Loop

            If Rs_Credit.State = 1 Then Rs_Credit.Close()
            Rs_Credit.Open("select * from temp3", Cn, 3, 3)
            Rs_Credit.AddNew()
            Rs_Credit.Fields("InvNo").Value = arrData(I)
            Rs_Credit.Fields("AccName").Value = tAccNameList
            Rs_Credit.Fields("AccOnAmt").Value = tAccOnAmtList
            Rs_Credit.Fields("AccTax").Value = tAccTaxList
            ' The "########0.00##" format keeps between two and four decimals, so 150.5 is stored
            ' as "150.50" and 1.23456 as "1.2346".
            Rs_Credit.Fields("TotalOnTaxAmt").Value = Format(Val(tTaxOnAmt), "########0.00##")
            Rs_Credit.Fields("TotalTaxAmt").Value = Format(Val(tTaxAmt), "########0.00##")
            ' tPcode and tCurbal receive no value in this function, so these two columns get 0.
            Rs_Credit.Fields("pcode").Value = tPcode
            Rs_Credit.Fields("curbal").Value = tCurbal
            Rs_Credit.Fields("AdjBillno").Value = tAdjBno
            'Adj. Bill Date is stored as null when empty
            If tAdjBDate <> "" Then
                Rs_Credit.Fields("AdjBillDate").Value = tAdjBDate
            Else
                Rs_Credit.Fields("AdjBillDate").Value = DBNull.Value
            End If
            Rs_Credit.Fields("AdjBillGross").Value = TAdjGross
            Rs_Credit.Fields("AdjAmt").Value = tAdjAmt
            Rs_Credit.Fields("AdjBalance").Value = tAdjBalance
            ' Saves the new temp3 row for this credit number before the next iteration reopens the
            ' recordset.
            Rs_Credit.UpdateBatch(ADODB.AffectEnum.adAffectCurrent)
        Next I

        '******** Changed from Processing Invoice Master to Credit Master
        Report = Nothing

        Report = New CrystalDecisions.CrystalReports.Engine.ReportDocument
        ' The report layout file is loaded from the WArea folder under the name the caller passes.
        SrcRptName = WArea & "\" & P_RptName
        Report.FileName = SrcRptName

        ' Tables are taken by index 0 to 8, so the report file must declare them in this order.
        ' Each one is bound to the matching recordset through SetDataSource further down.
        Tbl_Credit = Report.Database.Tables.Item(0)
        Tbl_InvDetail = Report.Database.Tables.Item(1)
        Tbl_Party = Report.Database.Tables.Item(2)
        Tbl_Product = Report.Database.Tables.Item(3)
        Tbl_Stock = Report.Database.Tables.Item(4)
        Tbl_Company = Report.Database.Tables.Item(5)
        Tbl_pcopyName = Report.Database.Tables.Item(6)
        Tbl_SizeData = Report.Database.Tables.Item(7)
        Tbl_owner = Report.Database.Tables.Item(8)
        ' Sizedata rows are read only when recordof is "Credit", both for the position stamping
        ' here and for the report table bound later.
        TmpMasterTable = "Credit"

        ' Matches rows by ordinal position. The Nth Sizedata row for these credits, in Pno1,
        ' Batchno, Autono order, receives the AutoInc of the Nth detail row in Pno1, Batchno,
        ' AutoInc order. With Myslno = 2, the third Sizedata row gets the third detail row's
        ' AutoInc. If there are fewer detail rows than Sizedata rows, the extra Sizedata rows keep
        ' their old RecPos.
        RsInvDetail.Open("Select * From Sizedata Where recordof = '" & TmpMasterTable & "' And Rno in (" & P_Invno & ") Order By Pno1,Batchno,Autono", Cn, 3, 2)
        Myslno = 0
        Do While Not RsInvDetail.EOF
            ' The detail query is reopened for every Sizedata row, and each pass scans from the
            ' first row up to position Myslno.
            Rs_Party.Open("Select * From " & P_Dtable & " Where Creditno in (" & P_Invno & ") Order By Pno1,Batchno,AutoInc", Cn, 3, -1)
            GetPos = 0
            Do While Not Rs_Party.EOF
                If Val(GetPos) = Val(Myslno) Then
                    RsInvDetail.Fields("RecPos").Value = Rs_Party.Fields("AutoInc").Value
                    Exit Do
                End If
                GetPos = GetPos + 1
                Rs_Party.MoveNext()
            Loop
            Rs_Party.Close()
            Myslno = Myslno + 1

            ' Saves the stamped RecPos on the current Sizedata row before moving to the next one.
            RsInvDetail.UpdateBatch(ADODB.AffectEnum.adAffectCurrent)
            RsInvDetail.UpdateBatch(ADODB.AffectEnum.adAffectCurrent)
            RsInvDetail.MoveNext()
        Loop
        RsInvDetail.Close()

        ' The master query joins the credit master to its party, to the msr, asm, rsm and dsm
        ' chain, to district, area and state, and to the temp3 summary by credit number. All joins
        ' are left joins, so a credit with no party or no temp3 row still appears. Table names
        ' from the parameters are spliced into the SQL text as they are.
        TempQurey = "SELECT " & P_MTable & ".*,TEMP3.Accname As Accname ,temp3.AccOnAmt As AccOnAmt, temp3.AccTax As AccTax,temp3.TotalOnTaxAmt As TotalOnTaxAmt,temp3.TotalTaxAmt As TotalTaxAmt, " &
            "district.districtname As districtname, area.areaname As areaname, state.statename As statename, msr.msrname As msrname, asm.asmname As asmname, rsm.rsmname As rsmname, dsm.dsmname As dsmname," &
            "temp3.AdjBillno As AdjBillno, temp3.AdjBillDate As AdjBillDate,temp3.AdjBillGross As AdjBillGross,temp3.AdjAmt As AdjAmt, temp3.AdjBalance As AdjBalance  FROM (((((" & P_MTable &
            " LEFT JOIN party ON " & P_MTable & ".pcode = party.pcode) LEFT JOIN (msr LEFT JOIN (asm LEFT JOIN (rsm LEFT JOIN dsm ON rsm.dsmno = dsm.dsmno) ON asm.rsmno = rsm.rsmno) ON msr.asmno = asm.asmno) ON party.msrno = msr.msrno) " &
            "LEFT JOIN district ON party.partydistrict = district.districtno) LEFT JOIN area ON district.areano = area.areano) LEFT JOIN state ON area.stateno = state.stateno) " &
            "LEFT JOIN temp3 on temp3.invno=" & P_MTable & ".Creditno Where " & P_MTable & ".Creditno in (" & P_Invno & ")"

        ' This correlated subquery counts the detail lines of the selected credits that use the
        ' outer product. The IIF turns a null result into 0, so only products used in these
        ' credits pass the "> 0" test.
        TmpQry = "Select Count(" & P_Dtable & ".Pno1) From " & P_Dtable & " Where " & P_Dtable & ".Pno1 = Product.Pno1 And " & P_Dtable & ".Creditno in (" & P_Invno & ")"
        ' First clears compdetail for the affected products. The next statement then appends each
        ' linked component name with " + ", giving text such as "X + Y". Without this clearing,
        ' names would pile up on every print.
        RsInvDetail.Open("UPDATE product INNER JOIN (prodcompdetail INNER JOIN [comp] ON prodcompdetail.compno = [comp].compno) ON product.pno1 = prodcompdetail.pno SET product.compdetail = null Where iif((" & TmpQry & ") Is Not Null,(" & TmpQry & "),0) > (0) ", Cn, 2, 2)
        RsInvDetail.Open("UPDATE product INNER JOIN (prodcompdetail INNER JOIN [comp] ON prodcompdetail.compno = [comp].compno) ON product.pno1 = prodcompdetail.pno " &
          "SET product.compdetail = iif(product.compdetail Is Not Null,product.compdetail + ' + ' + [comp].compname,[comp].compname) " &
          "Where iif((" & TmpQry & ") Is Not Null,(" & TmpQry & "),0) > (0)", Cn, 2, 2)

        If Rs_Credit.State = 1 Then Rs_Credit.Close()
        ' Rs_Credit is reopened on the master query and becomes the data source for report table
        ' 0.
        Rs_Credit.Open(TempQurey, Cn, 3, -1)

        ' Runs before the detail query that left-joins temp4 by credit number, product, batch and
        ' AutoInc.
        Call RG_PrepareTaxCalProductWise(P_Invno, 4, 0, "")

        ' Pivots InDetailVariety columns [1] to [15] into three column sets: rows whose QFR is 'Q'
        ' or null fill UV1-UV15, 'F' rows fill FUV1-FUV15, and 'R' rows fill RUV1-RUV15. Each
        ' branch pads the other sets with zeros, and the SUM with GROUP BY merges them into one
        ' row per invno, pno1, batchno, productPos and EntType. A Q row with [1]=5 and an F row
        ' with [1]=2 thus give UV1=5 and FUV1=2.
        Query = "SELECT invno, pno1, batchno, productPos,EntType, SUM(A) AS UV1, SUM(A1) AS UV2, SUM(A2) AS UV3, SUM(A3) AS UV4, SUM(A4) AS UV5, SUM(A5) AS UV6, SUM(A6) AS UV7, " &
            "SUM(A7)AS UV8, SUM(A8) AS UV9, SUM(A9) AS UV10, SUM(A10) AS UV11, SUM(A11) AS UV12, SUM(A12) AS UV13, SUM(A13) AS UV14, SUM(A14) AS UV15, " &
            "SUM(B) AS FUV1,SUM(B1) AS FUV2, SUM(B2) AS FUV3, SUM(B3) AS FUV4, SUM(B4) AS FUV5, SUM(B5) AS FUV6, SUM(B6) AS FUV7, SUM(B7) AS FUV8, " &
            "SUM(B8) AS FUV9, SUM(B9)AS FUV10, SUM(B10) AS FUV11, SUM(B11) AS FUV12, SUM(B12) AS FUV13, SUM(B13) AS FUV14, SUM(B14) AS FUV15, " &
            "SUM(C) AS RUV1, SUM(C1) AS RUV2, SUM(C2)AS RUV3, SUM(C3) AS RUV4, SUM(C4) AS RUV5, SUM(C5) AS RUV6, SUM(C6) AS RUV7, " &
            "SUM(C7) AS RUV8, SUM(C8) AS RUV9, SUM(C9) AS RUV10, SUM(C10)AS RUV11, SUM(C11) AS RUV12, SUM(C12) AS RUV13, SUM(C13) AS RUV14, " &
            "SUM(C14) AS RUV15 FROM (SELECT  invno, pno1, batchno, productPos,EntType, [1] AS A, [2] AS A1, [3] AS A2, [4] AS A3, [5] AS A4, [6] AS A5, [7] AS A6, " &
            "[8] AS A7, [9] AS A8, [10] AS A9, [11] AS A10,[12] AS A11, [13] AS A12, [14] AS A13, [15] AS A14, 0 AS B, 0 AS B1, 0 AS B2, 0 AS B3, 0 AS B4, " &
            "0 AS B5, 0 AS B6, 0 AS B7, 0 AS B8, 0 AS B9, 0 AS B10,0 AS B11, 0 AS B12, 0 AS B13, 0 AS B14, 0 AS C, 0 AS C1, 0 AS C2, 0 AS C3, 0 AS C4, " &
            "0 AS C5, 0 AS C6, 0 AS C7, 0 AS C8, 0 AS C9, 0 AS C10, 0 AS C11, 0 AS C12, 0 AS C13, 0 AS C14 From InDetailVariety " &
            "WHERE IIF(InDetailVariety.QFR IS NULL,'Q',InDetailVariety.QFR) = ('Q') AND (invno IN (" & P_Invno & "))" &
            "Union All SELECT invno, pno1, batchno, productPos,EntType, 0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, 0 AS A6, 0 AS A7, 0 AS A8, " &
            "0 AS A9, 0 AS A10, 0 AS A11, 0 AS A12,0 AS A13, 0 AS A14, [1] AS B, [2] AS B1, [3] AS B2, [4] AS B3, [5] AS B4, [6] AS B5, [7] AS B6, [8] AS B7, " &
            "[9] AS B8, [10] AS B9, [11] AS B10, [12] AS B11, [13] AS B12, [14] AS B13, [15] AS B14, 0 AS C, 0 AS C1, 0 AS C2, 0 AS C3, 0 AS C4, 0 AS C5, " &
            "0 AS C6, 0 AS C7, 0 AS C8, 0 AS C9, 0 AS C10, 0 AS C11,0 AS C12, 0 AS C13, 0 AS C14 FROM InDetailVariety InDetailVariety_2 WHERE (QFR = 'F') " &
            "AND (invno IN (" & P_Invno & ")) " &
            "Union All SELECT invno, pno1, batchno, productPos,EntType, 0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, 0 AS A6, 0 AS A7, 0 AS A8, 0 AS A9, " &
            "0 AS A10, 0 AS A11, 0 AS A12,0 AS A13, 0 AS A14, 0 AS B, 0 AS B1, 0 AS B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, 0 AS B7, 0 AS B8, 0 AS B9, " &
            "0 AS B10, 0 AS B11, 0 AS B12, 0 AS B13,0 AS B14, [1] AS C, [2] AS C1, [3] AS C2, [4] AS C3, [5] AS C4, [6] AS C5, [7] AS C6, [8] AS C7, " &
            "[9] AS C8, [10] AS C9, [11] AS C10, [12] AS C11, [13] AS C12,[14] AS C13, [15] AS C14 FROM InDetailVariety InDetailVariety_1 " &
            "WHERE (QFR = 'R') AND (invno IN (" & P_Invno & "))) derivedtbl_1 GROUP BY invno, pno1, batchno, productPos,EntType"
        'where orderby is 1 to get only IGST Amount
        MQuery = "SELECT " & P_Dtable & ".*, taxplan.percent AS Taxpercent, taxplan.printname AS TaxPrintname, party.pname AS Taxaccountname, " &
            " party_1.pname AS Postingaccountname, temp4.string1, temp4.string2, temp4.string3, temp4.double1, " &
            " AA.UV1 As UV1, AA.UV2 As UV2, AA.UV3 As UV3,AA.UV4 As UV4,AA.UV5 As UV5,AA.UV6 As UV6,AA.UV7 As UV7,AA.UV8 As UV8,AA.UV9 As UV9,AA.UV10 As UV10, " &
            " AA.UV11 As UV11,AA.UV12 As UV12,AA.UV13 As UV13,AA.UV14 As UV14,AA.UV15 As UV15,AA.FUV1 As FUV1,AA.FUV2 As FUV2,AA.FUV3 As FUV3,AA.FUV4 As FUV4,AA.FUV5 As FUV5, " &
            " AA.FUV6 As FUV6,AA.FUV7 As FUV7,AA.FUV8 As FUV8,AA.FUV9 As FUV9,AA.FUV10 As FUV10,AA.FUV11 As FUV11,AA.FUV12 As FUV12,AA.FUV13 As FUV13,AA.FUV14 As FUV14,AA.FUV15 As FUV15, " &
            " AA.RUV1 As RUV1,AA.RUV2 As RUV2,AA.RUV3 As RUV3,AA.RUV4 As RUV4,AA.RUV5 As RUV5,AA.RUV6 As RUV6,AA.RUV7 As RUV7,AA.RUV8 As RUV8,AA.RUV9 As RUV9,AA.RUV10 As RUV10, " &
            "AA.RUV11 As RUV11,AA.RUV12 As RUV12,AA.RUV13 As RUV13,AA.RUV14 As RUV14,AA.RUV15 As RUV15 " &
            "FROM ((((" & P_Dtable & " LEFT JOIN (" & Query & ") AS AA ON (creditdetail.productPos=AA.productPos)" &
            " AND (creditdetail.batchno=AA.batchno) AND (creditdetail.pno1=AA.pno1) AND (creditdetail.Creditno=AA.INVNO)) LEFT JOIN taxplan ON " & P_Dtable & ".taxtype = taxplan.taxname) LEFT JOIN party " &
            " ON taxplan.account = party.pcode) LEFT JOIN party AS party_1 ON taxplan.taxplanaccount = party_1.pcode) "
        ' The joins and this filter name creditdetail directly, so P_Dtable must be creditdetail
        ' for them to resolve. A missing taxplan orderby counts as 1 and a missing EntType counts
        ' as 3101, so detail lines with no tax plan or no variety row are still kept.
        MQuery = MQuery & " LEFT JOIN temp4 ON (creditdetail.Creditno = temp4.InvNo) AND (creditdetail.pno1 = temp4.double2) AND (creditdetail.batchno = temp4.string4) and (creditdetail.autoinc = temp4.double3) " &
            " Where " & P_Dtable & ".Creditno in (" & P_Invno & ") And IIF(taxplan.orderby Is Not Null,taxplan.orderby,1) = (1) AND IIF(AA.EntType IS NOT NULL,AA.EntType,3101)=(3101)"

        'Adds the QR code of the e-invoice
        MQuery = "select a.*,b.QrCode from ( " & MQuery & ")as a left join creditEinvoice as b on a.Creditno=b.Creditno"

        ' RsInvDetail is reused here for the detail query and becomes report table 1.
        RsInvDetail.Open(MQuery, Cn, 3, -1)
        Rs_Party.Open("Select * From Party", Cn, 3, -1)
        Rs_Product.Open("Select * From Product", Cn, 3, -1)
        Rs_Stock.Open("Select * From Stock", Cn, 3, -1)
        Rs_Company.Open("Select * From Company", Cn, 3, -1)
        ' Only the copy-title rows listed in CopyQ are given to the report, compared by the
        ' numeric value of Pcopyno.
        Rs_pcopyName.Open("Select * From Pcopymaster Where Val(Pcopyno) In (" & CopyQ & ")", Cn, 3, -1)
        ' Unlike the position stamping above, this takes every Sizedata row recorded for credits,
        ' not only the selected ones.
        Rs_SizeData.Open("Select * From Sizedata Where recordof = '" & TmpMasterTable & "'", Cn, 3, -1)
        Rs_owner.Open("Select * From Doctor", Cn, 3, -1)
        Tbl_Credit.SetDataSource(Rs_Credit)
        Tbl_InvDetail.SetDataSource(RsInvDetail)
        Tbl_Party.SetDataSource(Rs_Party)
        Tbl_Product.SetDataSource(Rs_Product)
        Tbl_Stock.SetDataSource(Rs_Stock)
        Tbl_Company.SetDataSource(Rs_Company)
        Tbl_pcopyName.SetDataSource(Rs_pcopyName)
        Tbl_SizeData.SetDataSource(Rs_SizeData)
        Tbl_owner.SetDataSource(Rs_owner)

        ' Runs after all nine tables have their data sources, so the report is checked and
        ' refreshed against the recordsets just opened.
        Report.VerifyDatabase()
        Report.Refresh()

        ' The caller's integer is cast straight to the Crystal PaperSize enumeration, and the
        ' value 256 is replaced by the report's default paper size.
        Report.PrintOptions.PaperSize = CType(P_Papersize, CrystalDecisions.Shared.PaperSize)
        If P_Papersize = "256" Then
            Report.PrintOptions.PaperSize = CrystalDecisions.Shared.PaperSize.DefaultPaperSize
        End If
        '********** Choose Paper Orientation
        If P_Orientation = 1 Then
            Report.PrintOptions.PaperOrientation = CrystalDecisions.Shared.PaperOrientation.Portrait
        End If
        If P_Orientation = 2 Then
            Report.PrintOptions.PaperOrientation = CrystalDecisions.Shared.PaperOrientation.Landscape
        End If

        '********** Assign Page Margin Values
        Dim RMargin As CrystalDecisions.Shared.PageMargins
        ' Only margins passed as positive values are converted with Sk_ConvInchtoPixel and
        ' override the report's own. Edits to RMargin take effect only through the
        ' ApplyPageMargins call below.
        RMargin = Report.PrintOptions.PageMargins
        If P_Top > 0 Then
            RMargin.topMargin = Sk_ConvInchtoPixel(P_Top)
        End If
        If P_Bottom > 0 Then
            RMargin.bottomMargin = Sk_ConvInchtoPixel(P_Bottom)
        End If
        If P_Left > 0 Then
            RMargin.leftMargin = Sk_ConvInchtoPixel(P_Left)
        End If
        If P_Right > 0 Then
            RMargin.rightMargin = Sk_ConvInchtoPixel(P_Right)
        End If
        Report.PrintOptions.ApplyPageMargins(RMargin)

        ' The printer always comes from the shared PrinterNamejk value, whichever output path is
        ' taken.
        Report.PrintOptions.PrinterName = PrinterNamejk

        If MailInvoice = 1 Then
            '*************** Move SaleInv to Mail Folder
            Shortpath = My.Application.Info.DirectoryPath & "\OPERATION"
            ' The folders are created one level at a time, first OPERATION and then MAILDOC under
            ' the application directory.
            If Not Directory.Exists(Shortpath) Then Directory.CreateDirectory(Shortpath)

            Shortpath = My.Application.Info.DirectoryPath & "\OPERATION\MAILDOC"
            If Not Directory.Exists(Shortpath) Then Directory.CreateDirectory(Shortpath)

            FromPath = Nothing

            ' The file name is the quoted list with its quotes removed, so "'C1','C2'" gives
            ' CREDIT_C1,C2.pdf. The function returns the same name without the folder.
            ToPath = Shortpath & "\CREDIT_" & Replace(P_Invno, "'", "")
            Report.ExportToDisk(CrystalDecisions.Shared.ExportFormatType.PortableDocFormat, ToPath & ".pdf")
            SK_CreditInvoicePreview = "CREDIT_" & Replace(P_Invno, "'", "") & ".pdf"
        Else
            ' P_Type 0 shows the report in a modal viewer at 100% zoom. Any other value goes to
            ' Sk_ExportCrystalReport, and the returned path is opened through ShellExecute.
            If P_Type = 0 Then
                FrmReport.Sk_CViewer.ReportSource = Report
                FrmReport.Sk_CViewer.Zoom(100)
                FrmReport.ShowDialog()
            Else
                Dim Attachementfile As String : Dim RetrPath As String
                ' P_Invno still holds its quotes here, so one credit C1 gives the name CDT-'C1'.
                Attachementfile = "CDT-" & P_Invno
                RetrPath = Sk_ExportCrystalReport(Report, P_Type, Attachementfile, 1)
                ' The exported file is opened only when a non-blank path comes back.
                If LTrim(RTrim(RetrPath)) <> "" Then
                    ShellExecute(FrmReport.Handle.ToInt32, "Open", RetrPath, vbNullString, vbNullString, 3)
                End If
            End If
            Rs_Credit.Close()
            RsInvDetail.Close()
            Rs_Party.Close()
            Rs_Product.Close()
            Rs_Stock.Close()
            Rs_Company.Close()
            Rs_pcopyName.Close()
            Rs_SizeData.Close()
            Cn.Close()
            Report.Close()
            Report.Dispose()

            ' Runs after Report.Close and Dispose, so the report file is no longer open when it is
            ' overwritten. If Sk_TempReport.rpt exists, it is copied over the report file in WArea
            ' and then deleted.
            If Sk_FileExists("Sk_TempReport.rpt") Then
                FsoObject = CreateObject("Scripting.FilesystemObject")
                SrcRptName = WArea & "\Sk_TempReport.rpt"
                DestRptName = WArea & "\" & P_RptName
                FsoObject.CopyFile(SrcRptName, DestRptName)
                FsoObject.DeleteFile(SrcRptName)
            End If
            currentformx = Nothing
        End If
        ' Closes the report form on every path, including the mail export, which never shows it.
        FrmReport.Close()
    End Function


End Module
