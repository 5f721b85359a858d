' Builds and outputs a printed challan for one or more invoice numbers, using a Crystal Reports
' layout fed by ADO recordsets. The work runs in this order. First, a per-invoice tax summary is
' written into temp3. Next, product composition text is refreshed and the party and detail queries
' are run. Then seven recordsets are bound to the report's tables by position. Finally, paper and
' margins are set, and the report is exported to PDF for mailing, shown in a modal viewer, or
' exported and opened.
Imports CrystalDecisions.Shared

Partial Module asModSaleInvoicePrint

    ''' <summary>
    ''' P_Invno is a comma-separated list of invoice numbers, and because it is ByRef the caller
    ''' gets it back rewritten as a quoted SQL list. P_Type selects viewer or export, MailInvoice =
    ''' 1 selects PDF export, and NoofCopies chooses how many Pcopymaster rows the report repeats
    ''' over.
    ''' </summary>
    Function SK_ChallanInvPreview(ByRef P_RptName As String, ByRef P_Invno As String, ByRef P_MTable As String, ByRef P_Dtable As String, Optional ByRef P_Type As Integer = 0, Optional ByRef P_PrtSetup As Integer = 0, Optional ByRef P_Papersize As Integer = 0, Optional ByRef P_Height As Integer = 0, Optional ByRef P_Width As Integer = 0, Optional ByRef P_Orientation As Integer = 0, Optional ByRef P_Top As Integer = 0, Optional ByRef P_Bottom As Integer = 0, Optional ByRef P_Left As Integer = 0, Optional ByRef P_Right As Integer = 0, Optional ByRef NoofCopies As Short = 0, Optional ByRef P_ProdOrder As Short = 0, Optional ByRef MailInvoice As Integer = 0)
        ' From here on a failing statement is skipped and execution continues with the next one,
        ' so a failed query leaves its recordset in whatever state it had while later steps still
        ' run.
        On Error Resume Next

        Dim I As Integer
        Dim X As Integer
        Dim STR As String
        Dim cn As ADODB.Connection
        Dim rs As ADODB.Recordset
        Dim Rsdetail As ADODB.Recordset
        Dim rsParty As ADODB.Recordset
        Dim RsProduct As ADODB.Recordset
        Dim rsstock As ADODB.Recordset
        Dim rsProductMain As ADODB.Recordset
        Dim rscompany As ADODB.Recordset
        Dim rsPrintCopy As ADODB.Recordset
        Dim rsWPriceTable As ADODB.Recordset

        Dim dFSO As Object
        Dim TempRptFile As String, LayoutFile As String
        Dim Fstr As String = String.Empty
        Dim PartyStr As String = String.Empty
        Dim DetailStr As String = String.Empty

        Dim frm As Sk_FrmReport
        Dim CRInstance As Sk_FrmReport

        Dim rptReport As CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim PartyTab As CrystalDecisions.CrystalReports.Engine.Table
        Dim DetailTab As CrystalDecisions.CrystalReports.Engine.Table
        Dim PprodTab As CrystalDecisions.CrystalReports.Engine.Table
        Dim RProdTab As CrystalDecisions.CrystalReports.Engine.Table
        Dim StockTab As CrystalDecisions.CrystalReports.Engine.Table
        Dim CompTab As CrystalDecisions.CrystalReports.Engine.Table
        Dim CopyTab As CrystalDecisions.CrystalReports.Engine.Table
        Dim marginInfos As CrystalDecisions.Shared.PageMargins
        Dim PrintPath As String
        Dim TStr As String, TStr1 As String, TStr2 As String
        Dim AicAccnt As String, AicOnAmt As String, AicTax As String, Acc2Tax As Double, Acc2OnAmt As Double
        Dim Aic As String
        Dim PCODE As Integer
        Dim CBAL As String

        ' CRInstance and frm refer to the same form instance; the viewer uses frm, and the form is
        ' closed through CRInstance at the very end.
        CRInstance = New Sk_FrmReport
        frm = CRInstance
        ''''''Multiple Copy Printing
        Dim MulCopies As Integer
        Dim CpCount As Integer
        ' Builds the quoted list used to pick Pcopymaster rows. For example, NoofCopies = 3 gives
        ' '1','2','3', while 0 or a negative count falls back to '1' so that one copy is always
        ' requested.
        MulCopies = NoofCopies
        Dim CopyStr As String
        CopyStr = ""
        If Val(MulCopies) > 0 Then
            CpCount = 1
            Do While Not (Val(CpCount) > Val(MulCopies))
                If CopyStr = "" Then
                    CopyStr = "'" & CpCount & "'"
                Else
                    CopyStr = CopyStr & "," & "'" & CpCount & "'"
                End If
                CpCount = CpCount + 1
            Loop
        Else
            CopyStr = "'1'"
        End If
        cn = New ADODB.Connection
        rs = New ADODB.Recordset
        Rsdetail = New ADODB.Recordset
        rsParty = New ADODB.Recordset
        RsProduct = New ADODB.Recordset
        rsstock = New ADODB.Recordset
        rscompany = New ADODB.Recordset
        rsProductMain = New ADODB.Recordset
        rsPrintCopy = New ADODB.Recordset
        rsWPriceTable = New ADODB.Recordset

        cn.Open(ConnectionString)
        frm.Text = "Print Preview"

        ' This value is passed to SK_InvTaxDetail as its type and is also matched against
        ' Val(Type) in the Invtaxdetail query, so the two must stay equal.
        Aic = "8"

        Dim aryInvno() As String
        Dim StrAInvno As String
        StrAInvno = P_Invno
        ' Each invoice number is wrapped in single quotes with embedded quotes doubled. For
        ' example, A1,B'2 becomes 'A1','B''2'. aryInvno keeps the raw values for the per-invoice
        ' steps below.
        aryInvno = Split(StrAInvno, ",")
        For I = LBound(aryInvno) To UBound(aryInvno)
            If Fstr = "" Then
                Fstr = "'" & Replace(aryInvno(I), "'", "''") & "'"
            Else
                Fstr = Fstr & "," & "'" & Replace(aryInvno(I), "'", "''") & "'"
            End If
        Next
        P_Invno = Fstr

        If rs.State = 1 Then rs.Close()
        ' Empties temp3 so that it ends up holding exactly one summary row per invoice in this
        ' call.
        rs.Open("delete from temp3", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        For X = LBound(aryInvno) To UBound(aryInvno)

            ' Runs for each invoice before that invoice's Invtaxdetail rows are read.
            SK_InvTaxDetail(aryInvno(X), cn, 8, 0, "")

            If rs.State = 1 Then rs.Close()
            rs.Open("Select * From Invtaxdetail Where Invno = '" & Replace(aryInvno(X), "'", "''") & "' And Val(Type) = '" & Aic & "'", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            I = rs.RecordCount
            AicAccnt = ""
            AicOnAmt = ""
            AicTax = ""
            Acc2OnAmt = 0
            Acc2Tax = 0
            ' Joins the tax lines with vbCr so that each line appears on its own row inside a
            ' single report field, and sums the amounts. For example, rows (X, 100, 5) and (empty
            ' name, 50, 2.5) give names X and BLANK, amounts 100.00 and 50.00, and totals 150 and
            ' 7.5.
            Do While Not rs.EOF
                If rs.Fields("Accountname").Value.ToString <> "" Then
                    TStr = rs.Fields("Accountname").Value
                Else
                    TStr = "BLANK"
                End If
                If rs.Fields("TaxOnAmt").Value.ToString <> "" Then
                    TStr1 = Format(rs.Fields("TaxOnAmt").Value, "########0.00")
                Else
                    TStr1 = "0.00"
                End If
                If rs.Fields("TaxAmt").Value.ToString <> "" Then
                    TStr2 = Format(rs.Fields("TaxAmt").Value, "########0.00")
                Else
                    TStr2 = "0.00"
                End If
                If AicAccnt = "" Then
                    AicAccnt = TStr
                Else
                    AicAccnt = AicAccnt & vbCr & TStr
                End If
                If AicOnAmt = "" Then
                    AicOnAmt = TStr1
                Else
                    AicOnAmt = AicOnAmt & vbCr & TStr1
                End If
                If AicTax = "" Then
                    AicTax = TStr2
                Else
                    AicTax = AicTax & vbCr & TStr2
                End If
                Acc2OnAmt = Val(Acc2OnAmt) + CDbl(TStr1)
                Acc2Tax = Val(Acc2Tax) + CDbl(TStr2)
                rs.MoveNext()
            Loop
            If rs.State = 1 Then rs.Close()
            ' Opened with optimistic locking so that AddNew is allowed; UpdateBatch with
            ' adAffectCurrent then writes only the new row.
            rs.Open("select * from temp3", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
            rs.AddNew()
            rs.Fields("InvNo").Value = aryInvno(X)
            rs.Fields("AccName").Value = AicAccnt
            rs.Fields("AccOnAmt").Value = AicOnAmt
            rs.Fields("AccTax").Value = AicTax
            rs.Fields("TotalOnTaxAmt").Value = Format(Val(Acc2OnAmt), "########0.00##")
            rs.Fields("TotalTaxAmt").Value = Format(Val(Acc2Tax), "########0.00##")
            rs.Fields("pcode").Value = PCODE
            rs.Fields("curbal").Value = CBAL
            rs.UpdateBatch(ADODB.AffectEnum.adAffectCurrent)
        Next
        If rs.State = 1 Then rs.Close()

        rptReport = Nothing
        rptReport = New CrystalDecisions.CrystalReports.Engine.ReportDocument
        ' The layout file is loaded from the WArea folder under the name given by the caller.
        STR = WArea & "\" & P_RptName
        rptReport.FileName = STR

        ' Tables are taken by index, so the seven recordsets bound below must stay in the same
        ' order as the tables in the layout.
        PartyTab = rptReport.Database.Tables(0)
        DetailTab = rptReport.Database.Tables(1)
        PprodTab = rptReport.Database.Tables(2)
        RProdTab = rptReport.Database.Tables(3)
        StockTab = rptReport.Database.Tables(4)
        CompTab = rptReport.Database.Tables(5)
        CopyTab = rptReport.Database.Tables(6)

        ' Uses Access SQL nested LEFT JOINs so that every selected invoice row is kept even when
        ' its party, sales hierarchy, district, area, state or temp3 summary is missing. The temp3
        ' row is matched on sno.
        PartyStr = "SELECT " & P_MTable & ".*,TEMP3.Accname As Accname ,temp3.AccOnAmt As AccOnAmt, temp3.AccTax As AccTax,temp3.TotalOnTaxAmt As TotalOnTaxAmt,temp3.TotalTaxAmt As TotalTaxAmt, district.districtname As districtname, area.areaname As areaname, state.statename As statename, msr.msrname As msrname, asm.asmname As asmname, rsm.rsmname As rsmname, dsm.dsmname As dsmname " '''''''For Printing Party Address
        PartyStr = PartyStr & "FROM (((((" & P_MTable & " LEFT JOIN party ON " & P_MTable & ".pcode = party.pcode) LEFT JOIN (msr LEFT JOIN (asm LEFT JOIN (rsm LEFT JOIN dsm ON rsm.dsmno = dsm.dsmno) ON asm.rsmno = rsm.rsmno) ON msr.asmno = asm.asmno) ON party.msrno = msr.msrno) LEFT JOIN district ON party.partydistrict = district.districtno) LEFT JOIN area ON district.areano = area.areano) LEFT JOIN state ON area.stateno = state.stateno) LEFT JOIN TEMP3 ON TEMP3.InvNo=" & P_MTable & ".sno " ''''''''For Printing Party Address
        PartyStr = PartyStr & "Where " & P_MTable & ".sno IN( " & P_Invno & ")"

        'Part Code for COMPANY = Rename for Composite
        Fstr = "Select Count(" & P_Dtable & ".Pno1) From " & P_Dtable & " Where " & P_Dtable & ".Pno1 = Product.Pno1" & " And " & P_Dtable & ".Sno IN (" & P_Invno & ")"
        ' Clears compdetail for every product that appears on these invoices. This must run before
        ' the next update, which appends to any value already present.
        Rsdetail.Open("UPDATE product INNER JOIN (prodcompdetail INNER JOIN [comp] ON prodcompdetail.compno = [comp].compno) ON product.pno1 = prodcompdetail.pno SET product.compdetail = null Where iif((" & Fstr & ") Is Not Null,(" & Fstr & "),0) > (0)", cn, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockPessimistic)
        ' Rebuilds compdetail from the linked comp names, separated by ' + '. A product with no
        ' existing text starts from the first comp name.
        Rsdetail.Open("UPDATE product INNER JOIN (prodcompdetail INNER JOIN [comp] ON prodcompdetail.compno = [comp].compno) ON product.pno1 = prodcompdetail.pno SET product.compdetail = iif(product.compdetail Is Not Null,product.compdetail + ' + ' + [comp].compname,[comp].compname) Where iif((" & Fstr & ") Is Not Null,(" & Fstr & "),0) > (0)", cn, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockPessimistic)
        'Part Code for COMPANY = Rename for Composite

        rs.Open(PartyStr, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        ' Runs before the detail query, which reads temp4 matched on invoice, product, batch and
        ' AutoInc.
        Call RG_PrepareTaxCalProductWise(P_Invno, 9, 0, "")

        ''''''''change on 03 October 13
        Dim strQ As String
        Dim strF As String
        Dim strR As String

        ' Together with strF and strR, this forms a derived table that pivots InDetailVariety
        ' columns [1] to [15] into three groups. QFR 'Q' (or null) goes into UV, 'F' into FUV, and
        ' 'R' into RUV. Each Union All branch fills its own group with values and zeros the other
        ' two, and GROUP BY sums the branches. For example, a Q row with [1]=4 and an F row with
        ' [1]=2 give UV1=4, FUV1=2 and RUV1=0.
        strQ = " SELECT invno, pno1, batchno, productPos,EntType, SUM(A) AS UV1, SUM(A1) AS UV2, SUM(A2) AS UV3, SUM(A3) AS UV4, SUM(A4) AS UV5, SUM(A5) AS UV6, SUM(A6) AS UV7,SUM(A7)" _
             & " AS UV8, SUM(A8) AS UV9, SUM(A9) AS UV10, SUM(A10) AS UV11, SUM(A11) AS UV12, SUM(A12) AS UV13, SUM(A13) AS UV14, SUM(A14) AS UV15,SUM(B) AS FUV1," _
             & "SUM(B1) AS FUV2, SUM(B2) AS FUV3, SUM(B3) AS FUV4, SUM(B4) AS FUV5, SUM(B5) AS FUV6, SUM(B6) AS FUV7, SUM(B7) AS FUV8, SUM(B8) AS FUV9, SUM(B9)AS FUV10," _
             & "SUM(B10) AS FUV11, SUM(B11) AS FUV12, SUM(B12) AS FUV13, SUM(B13) AS FUV14, SUM(B14) AS FUV15, SUM(C) AS RUV1, SUM(C1) AS RUV2, SUM(C2)AS RUV3, SUM(C3)" _
             & " AS RUV4, SUM(C4) AS RUV5, SUM(C5) AS RUV6, SUM(C6) AS RUV7, SUM(C7) AS RUV8, SUM(C8) AS RUV9, SUM(C9) AS RUV10, SUM(C10)AS RUV11, SUM(C11) AS RUV12," _
             & "SUM(C12) AS RUV13, SUM(C13) AS RUV14, SUM(C14) AS RUV15 FROM (SELECT  invno, pno1, batchno, productPos,EntType, [1] AS A, [2] AS A1, [3] AS A2, [4] AS A3, [5] AS A4, [6] " _
             & "AS A5, [7] AS A6, [8] AS A7, [9] AS A8, [10] AS A9, [11] AS A10,[12] AS A11, [13] AS A12, [14] AS A13, [15] AS A14, "

        ' The zeroed F columns of the Q branch. strQ ends with a trailing comma, so this text has
        ' to follow it directly.
        strF = "0 AS B, 0 AS B1, 0 AS B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, 0 AS B7, 0 AS B8, 0 AS B9, 0 AS B10,0 AS B11, 0 AS B12, 0 AS B13, 0 AS B14, "

        strR = "0 AS C, 0 AS C1, 0 AS C2, 0 AS C3, 0 AS C4, 0 AS C5, 0 AS C6, 0 AS C7, 0 AS C8, 0 AS C9, 0 AS C10, 0 AS C11, 0 AS C12, 0 AS C13, 0 AS C14 " _
             & "From InDetailVariety WHERE IIF(InDetailVariety.QFR IS NULL,'Q',InDetailVariety.QFR) = ('Q') AND (invno IN (" & P_Invno & "))" _
             & "Union All SELECT invno, pno1, batchno, productPos,EntType, 0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, 0 AS A6, 0 AS A7, 0 AS A8," _
             & " 0 AS A9, 0 AS A10, 0 AS A11, 0 AS A12,0 AS A13, 0 AS A14, [1] AS B, [2] AS B1, [3] AS B2, [4] AS B3, [5] AS B4, [6] AS B5, [7] AS B6, [8] AS B7," _
             & " [9] AS B8, [10] AS B9, [11] AS B10, [12] AS B11, [13] AS B12, [14] AS B13, [15] AS B14, 0 AS C, 0 AS C1, 0 AS C2, 0 AS C3, 0 AS C4, 0 AS C5, 0 AS C6," _
             & " 0 AS C7, 0 AS C8, 0 AS C9, 0 AS C10, 0 AS C11,0 AS C12, 0 AS C13, 0 AS C14 FROM InDetailVariety InDetailVariety_2 WHERE (QFR = 'F') AND " _
             & "(invno IN (" & P_Invno & ")) Union All SELECT invno, pno1, batchno, productPos,EntType, 0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, 0 AS A6, 0 AS A7," _
             & " 0 AS A8, 0 AS A9, 0 AS A10, 0 AS A11, 0 AS A12,0 AS A13, 0 AS A14, 0 AS B, 0 AS B1, 0 AS B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, 0 AS B7, 0 AS B8," _
             & " 0 AS B9, 0 AS B10, 0 AS B11, 0 AS B12, 0 AS B13,0 AS B14, [1] AS C, [2] AS C1, [3] AS C2, [4] AS C3, [5] AS C4, [6] AS C5, [7] AS C6, [8] AS C7, [9] AS C8," _
             & "[10] AS C9, [11] AS C10, [12] AS C11, [13] AS C12,[14] AS C13, [15] AS C14 FROM InDetailVariety InDetailVariety_1 WHERE (QFR = 'R') AND (invno IN " _
             & "(" & P_Invno & "))) derivedtbl_1 GROUP BY invno, pno1, batchno, productPos,EntType"

        ' The ON clauses name challandetail directly, so the query resolves only when P_Dtable is
        ' that table. Rows are kept when their tax plan has orderby 1 or there is no tax plan, and
        ' when the variety entry type is 2201 or there is no variety row.
        DetailStr = "SELECT " & P_Dtable & ".*, taxplan.percent AS Taxpercent, taxplan.printname AS TaxPrintname,  party.pname AS Taxaccountname, party_1.pname AS Postingaccountname , temp4.string1, temp4.string2, temp4.string3, temp4.double1,  AA.UV1 As UV1, AA.UV2 As UV2, AA.UV3 As UV3,AA.UV4 As UV4,AA.UV5 As UV5,AA.UV6 As UV6,AA.UV7 As UV7,AA.UV8 As UV8,AA.UV9 As UV9,AA.UV10 As UV10,  AA.UV11 As UV11,AA.UV12 As UV12,AA.UV13 As UV13,AA.UV14 As UV14,AA.UV15 As UV15,AA.FUV1 As FUV1,AA.FUV2 As FUV2,AA.FUV3 As FUV3,AA.FUV4 As FUV4,AA.FUV5 As FUV5,  AA.FUV6 As FUV6,AA.FUV7 As FUV7,AA.FUV8 As FUV8,AA.FUV9 As FUV9,AA.FUV10 As FUV10,AA.FUV11 As FUV11,AA.FUV12 As FUV12,AA.FUV13 As FUV13,AA.FUV14 As FUV14,AA.FUV15 As FUV15,  AA.RUV1 As RUV1,AA.RUV2 As RUV2,AA.RUV3 As RUV3,AA.RUV4 As RUV4,AA.RUV5 As RUV5,AA.RUV6 As RUV6,AA.RUV7 As RUV7,AA.RUV8 As RUV8,AA.RUV9 As RUV9,AA.RUV10 As RUV10, AA.RUV11 As RUV11,AA.RUV12 As RUV12,AA.RUV13 As RUV13,AA.RUV14 As RUV14,AA.RUV15 As RUV15 FROM ((((" & P_Dtable & " LEFT JOIN (" & strQ + strF + strR & ") AS AA ON (challandetail.productPos=AA.productPos)  AND (challandetail.batchno=AA.batchno) AND (challandetail.pno1=AA.pno1) AND (challandetail.sno=AA.INVNO)) LEFT JOIN taxplan ON " & P_Dtable & ".taxper = taxplan.taxname) LEFT JOIN party ON taxplan.account = party.pcode) LEFT JOIN party  AS party_1 ON taxplan.taxplanaccount = party_1.pcode ) LEFT JOIN temp4 ON (challandetail.sno = temp4.InvNo) AND  (challandetail.pno1 = temp4.double2) AND (challandetail.batchno = temp4.string4) and (challandetail.AutoInc = temp4.double3)  Where " & P_Dtable & ".Sno IN (" & P_Invno & ") And IIF(taxplan.orderby Is Not Null,taxplan.orderby,1) = (1) AND IIF(AA.EntType IS NOT NULL,AA.EntType,2201)=(2201)"

        Rsdetail.Open(DetailStr, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        ' Party, Product, Stock and Company are passed to the report in full, unfiltered; only the
        ' copy table is restricted, using CopyStr.
        rsParty.Open("Select * From Party", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        RsProduct.Open("Select * From Product", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        rsstock.Open("Select * From Stock", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        rscompany.Open("Select * From Company", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        rsPrintCopy.Open("Select * From Pcopymaster Where Val(Pcopyno) In (" & CopyStr & ")", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        ' Binding order matches the table indices taken above: party and invoice first, then
        ' detail, party, product, stock, company and copies.
        PartyTab.SetDataSource(rs)
        DetailTab.SetDataSource(Rsdetail)
        PprodTab.SetDataSource(rsParty)
        RProdTab.SetDataSource(RsProduct)
        StockTab.SetDataSource(rsstock)
        CompTab.SetDataSource(rscompany)
        CopyTab.SetDataSource(rsPrintCopy)

        ' Checks the bound sources against the layout and then refreshes the data before any print
        ' options are set.
        rptReport.VerifyDatabase()
        rptReport.Refresh()

        ' The caller's number is used directly as the paper size, except that 256 is replaced by
        ' the default paper size.
        rptReport.PrintOptions.PaperSize = P_Papersize
        If P_Papersize = "256" Then
            rptReport.PrintOptions.PaperSize = CrystalDecisions.Shared.PaperSize.DefaultPaperSize
        End If

        ' A value of 1 sets portrait and 2 sets landscape; any other value keeps the orientation
        ' saved in the layout.
        If P_Orientation = 1 Then
            rptReport.PrintOptions.PaperOrientation = CrystalDecisions.Shared.PaperOrientation.Portrait
        End If

        If P_Orientation = 2 Then
            rptReport.PrintOptions.PaperOrientation = CrystalDecisions.Shared.PaperOrientation.Landscape
        End If
        ' Starts from the layout's current margins. Only positive arguments are converted with
        ' Sk_ConvInchtoPixel and override them, so 0 keeps the saved margin.
        marginInfos = rptReport.PrintOptions.PageMargins

        If P_Top > 0 Then
            marginInfos.topMargin = Sk_ConvInchtoPixel(P_Top)
        End If

        If P_Bottom > 0 Then
            marginInfos.bottomMargin = Sk_ConvInchtoPixel(P_Bottom)
        End If

        If P_Left > 0 Then
            marginInfos.leftMargin = Sk_ConvInchtoPixel(P_Left)
        End If

        If P_Right > 0 Then
            marginInfos.rightMargin = Sk_ConvInchtoPixel(P_Right)
        End If

        rptReport.PrintOptions.ApplyPageMargins(marginInfos)
        ' The report always targets the printer named in PrinterNamejk, whichever output path
        ' follows.
        rptReport.PrintOptions.PrinterName = PrinterNamejk

        ' For mailing, the OPERATION and OPERATION\MAILDOC folders are created if needed. The file
        ' name removes the quotes from P_Invno, so 'A1','A2' becomes SALECHALLAN_A1,A2.pdf.
        If MailInvoice = 1 Then
            Dim PDFFileName As Object
            Dim path As Object
            path = My.Application.Info.DirectoryPath & "\OPERATION"
            If (Not System.IO.Directory.Exists(path)) Then
                System.IO.Directory.CreateDirectory(path)
            End If
            path = My.Application.Info.DirectoryPath & "\OPERATION\MAILDOC"
            If (Not System.IO.Directory.Exists(path)) Then
                System.IO.Directory.CreateDirectory(path)
            End If
            PDFFileName = Nothing
            PDFFileName = path & "\SALECHALLAN_" & Replace(P_Invno, "'", "")
            rptReport.ExportToDisk(ExportFormatType.PortableDocFormat, PDFFileName & ".pdf")
        Else
            ' P_Type 0 shows the report modally at 100% zoom, and this call blocks until the
            ' viewer closes. Any other value exports the report through Sk_ExportCrystalReport
            ' using P_Type and a name built from the still-quoted invoice list.
            If P_Type = 0 Then
                frm.Sk_CViewer.ReportSource = rptReport
                frm.Sk_CViewer.Zoom(100)
                frm.ShowDialog()
            Else
                Dim PdfStr As String
                PdfStr = "CHL-" & P_Invno
                PrintPath = Sk_ExportCrystalReport(rptReport, P_Type, PdfStr, 1)
                ' The exported file is opened only when the export returned a non-blank path; the
                ' show command 3 opens it maximized.
                If LTrim(RTrim(PrintPath)) <> "" Then
                    ShellExecute(frm.Handle.ToInt32, "Open", PrintPath, vbNullString, vbNullString, 3)
                End If
            End If
            ' Runs only after the viewer dialog has closed or the export is finished, so the
            ' report no longer needs its data sources.
            rs.Close()
            Rsdetail.Close()
            rsParty.Close()
            RsProduct.Close()
            rsstock.Close()
            rscompany.Close()
            rsPrintCopy.Close()
            cn.Close()
            rptReport.Close()
            rptReport.Dispose()
            ' When Sk_TempReport.rpt exists, it is copied over the layout file in WArea and then
            ' deleted.
            If Sk_FileExists("Sk_TempReport.rpt") = True Then
                dFSO = CreateObject("Scripting.FilesystemObject")
                TempRptFile = WArea & "\Sk_TempReport.rpt"
                LayoutFile = WArea & "\" & P_RptName
                dFSO.CopyFile(TempRptFile, LayoutFile)
                dFSO.DeleteFile(TempRptFile)
            End If
            frm = Nothing
        End If
        ' Closes the report form on every output path, including the mailing branch.
        CRInstance.Close()
    End Function

End Module
