' Builds a Crystal Reports print of one or more orders, passed as a comma-separated number list,
' and either previews it or exports it. For each order it first calls SK_InvTaxDetail, then folds
' that order's Invtaxdetail rows into one temp3 row of carriage-return-joined account names and
' amounts. It then calls RG_PrepareTaxCalProductWise and opens seven ADODB recordsets: master
' joined to temp3, detail with pivoted quantity columns, party, product, stock, company and copy
' master. These are bound by position to the report's seven tables. Page setup comes from the
' optional arguments, and if Sk_TempReport.rpt exists afterwards it is copied over the report file
' and deleted.
Imports AlneLor.asModCommon
Imports ADODB
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Runtime.InteropServices
Partial Module asModSaleInvoicePrint

    ''' <summary>
    ''' P_Invno is ByRef and is overwritten with the normalized number list, so the caller's
    ''' variable changes. P_Papersize, P_Orientation and the four margins only override the report's
    ''' own settings when given, and P_Type chooses preview or export.
    ''' </summary>
    Public Function SK_PurchaseOrderInvPreview(ByRef P_RptName As String, ByRef P_Invno As String, ByRef P_Invtype As String, ByRef P_MTable As String, ByRef P_Dtable As String, Optional ByRef P_Type As Integer = 0, Optional ByRef P_PrtSetup As Integer = 0, Optional ByRef P_Papersize As Integer = 0, Optional ByRef P_Height As Integer = 0, Optional ByRef P_Width As Integer = 0, Optional ByRef P_Orientation As Integer = 0, Optional ByRef P_Top As Integer = 0, Optional ByRef P_Bottom As Integer = 0, Optional ByRef P_Left As Integer = 0, Optional ByRef P_Right As Integer = 0, Optional ByRef NoofCopies As Short = 0, Optional ByRef P_ProdOrder As Short = 0)
        ' Any statement that raises an error is skipped and the next one runs. A failed open
        ' leaves its recordset closed, and the later binding and display steps still run.
        On Error Resume Next
        Dim pCn As Connection
        Dim pRs As Recordset
        Dim pStrConn As String 'String Variable tO Make a DataBaseConnection
        Dim RsDup As Recordset     'For Declaration Of RecordSet for CrystalReports
        Dim pPartyRs As Recordset, pPrdRs As Recordset, pstockRS As Recordset, pCmpRs1 As Recordset, pcopyRs As Recordset
        Dim strSQL As String, strSQL2 As String
        Dim pRow, pExcCount As Integer      'Integer variable
        Dim ExportFilePath As String
        'Crystal Reports Variable Declaration
        Dim XCRpt As CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim FsoRpt As Object
        Dim kPrintStr As String, NPrintStr As String
        Dim RepF As New Sk_FrmReport
        Dim tstr As String, tStrr As String
        Dim tempr As Integer, tempstr As String
        Dim Invno As String
        Dim MST() As String
        Dim SAccname As String, SAmt As String, Stax As String

        Dim tableC As CrystalDecisions.CrystalReports.Engine.Table

        'Main Variable for displaying Tax Details
        Dim tableSC As CrystalDecisions.CrystalReports.Engine.Table

        Dim PartyName As CrystalDecisions.CrystalReports.Engine.Table
        Dim ProductTable As CrystalDecisions.CrystalReports.Engine.Table
        Dim StockTable As CrystalDecisions.CrystalReports.Engine.Table
        Dim Company As CrystalDecisions.CrystalReports.Engine.Table         'Company Object Table
        Dim pcopy As CrystalDecisions.CrystalReports.Engine.Table 'Copy Object Table to take print

        ' Builds a quoted list of copy numbers for the Pcopymaster query. NoofCopies 3 gives
        ' '1','2','3', and zero or less gives '1', so at least one copy row is always selected.
        tstr = ""
        If Val(NoofCopies) > 0 Then
            For tempr = 1 To Val(NoofCopies)
                If tstr = "" Then
                    tstr = "'" & tempr & "'"
                Else
                    tstr = tstr & "," & "'" & tempr & "'"
                End If
            Next
        Else
            tstr = "'1'"
        End If

        pStrConn = ConnectionString
        pCn = New Connection
        pRs = New Recordset
        RsDup = New Recordset
        pPartyRs = New Recordset
        pPrdRs = New Recordset
        pstockRS = New Recordset
        pCmpRs1 = New Recordset
        pcopyRs = New Recordset
        ' Every query and temp3 write below uses this one connection, and SK_InvTaxDetail is
        ' handed the same connection.
        pCn.Open(pStrConn)
        RepF.Text = "Print Preview"

        Invno = P_Invno
        ' MST keeps the raw entries, which are used for the Invtaxdetail lookup and for
        ' temp3.caseqty. tempstr gets the numeric forms.
        MST = Split(Invno, ",")
        For pRow = LBound(MST) To UBound(MST)
            If tempstr = "" Then
                ' Str puts a leading space before positive numbers and LTrim removes it. Val turns
                ' a non-numeric entry into 0, so " 012, 7" becomes "12,7".
                tempstr = LTrim(Str(Val(MST(pRow))))
            Else
                tempstr = tempstr & "," & LTrim(Str(Val(MST(pRow))))
            End If
        Next
        ' The normalized list is placed unquoted inside the IN clauses of the master, detail,
        ' pivot and helper queries.
        P_Invno = tempstr
        If pRs.State = 1 Then pRs.Close()


        ' temp3 is emptied first, so the master query's join on temp3.caseqty only finds rows
        ' written by this call.
        pRs.Open("delete from temp3", pCn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        For pRow = LBound(MST) To UBound(MST)

            If pRs.State = 1 Then pRs.Close()

            ' Regenerates the tax detail rows for this order before they are read back at the next
            ' query.
            Call SK_InvTaxDetail(MST(pRow), pCn, 12, 0, "")

            If pRs.State = 1 Then pRs.Close()
            ' Doubling apostrophes keeps an order value that contains a quote from ending the SQL
            ' string early.
            pRs.Open("Select * From Invtaxdetail Where Invno = '" & Replace(MST(pRow), "'", "''") & "'" & " And Val(Type) = '12'", pCn, 3, -1)
            pExcCount = pRs.RecordCount
            Dim PAccName As String = ""
            Dim PAmt As String = ""
            Dim pTax As String = ""

            Dim TAmt = 0.0
            Dim TTax = 0.0


            Do While pRs.EOF = False
                ' Blank values become "BLANK" or "0.00" so that the three joined lists always have
                ' the same number of lines and stay aligned row for row in the report.
                If pRs.Fields("Accountname").Value.ToString <> "" Then
                    SAccname = pRs.Fields("Accountname").Value
                Else
                    SAccname = "BLANK"
                End If

                If pRs.Fields("TaxOnAmt").Value.ToString <> "" Then
                    ' For example, 1234.5 formats as "1234.50".
                    SAmt = Format(pRs.Fields("TaxOnAmt").Value, "########0.00")
                Else
                    SAmt = "0.00"
                End If
                If pRs.Fields("TaxAmt").Value.ToString <> "" Then
                    Stax = Format(pRs.Fields("TaxAmt").Value, "########0.00")
                Else
                    Stax = "0.00"
                End If

                ' Each list gains one line per tax row, joined with vbCr. Two rows named A and B
                ' give "A" & vbCr & "B".
                If PAccName = "" Then
                    PAccName = SAccname
                Else
                    PAccName = PAccName & vbCr & SAccname
                End If

                If PAmt = "" Then
                    PAmt = SAmt
                Else
                    PAmt = PAmt & vbCr & SAmt
                End If

                If pTax = "" Then
                    pTax = Stax
                Else
                    pTax = pTax & vbCr & Stax
                End If

                ' Totals are summed from the already formatted strings, so each amount is rounded
                ' to two decimals first. For example, 100.456 and 50.1 add up as 100.46 + 50.10 =
                ' 150.56.
                TAmt = Val(TAmt) + CDbl(SAmt)
                TTax = Val(TTax) + CDbl(Stax)
                pRs.MoveNext()
            Loop
            If pRs.State = 1 Then pRs.Close()

            ' Exactly one temp3 row is added per entry in the list, even when no tax rows were
            ' found. In that case the lists are empty and both totals are "0.00".
            pRs.Open("select * from temp3", pCn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic)
            pRs.AddNew()
            pRs.Fields("caseqty").Value = MST(pRow)
            pRs.Fields("AccName").Value = PAccName
            pRs.Fields("AccOnAmt").Value = PAmt
            pRs.Fields("AccTax").Value = pTax
            pRs.Fields("TotalOnTaxAmt").Value = Format(Val(TAmt), "########0.00##")
            ' The pattern keeps between two and four decimals, so a total of 150.56 is stored as
            ' "150.56".
            pRs.Fields("TotalTaxAmt").Value = Format(Val(TTax), "########0.00##")
            pRs.UpdateBatch(AffectEnum.adAffectCurrent)

        Next


        XCRpt = Nothing
        XCRpt = New CrystalDecisions.CrystalReports.Engine.ReportDocument

        ' The report file is loaded from the WArea folder by its plain name.
        kPrintStr = WArea & "\" & P_RptName
        XCRpt.FileName = kPrintStr

        ' Tables are taken by index. The order here must match the report's own table order and
        ' the SetDataSource calls further down.
        tableC = XCRpt.Database.Tables(0)
        tableSC = XCRpt.Database.Tables(1)
        PartyName = XCRpt.Database.Tables(2)
        ProductTable = XCRpt.Database.Tables(3)
        StockTable = XCRpt.Database.Tables(4)
        Company = XCRpt.Database.Tables(5)
        pcopy = XCRpt.Database.Tables(6)

        'k If any Change in Query So Change in Table Variables Below
        strSQL = "SELECT " & P_MTable & ".*,TEMP3.Accname As Accname ,temp3.AccOnAmt As AccOnAmt, temp3.AccTax As AccTax,temp3.TotalOnTaxAmt As TotalOnTaxAmt,temp3.TotalTaxAmt As TotalTaxAmt, district.districtname As districtname, area.areaname As areaname, state.statename As statename, msr.msrname As msrname, asm.asmname As asmname, rsm.rsmname As rsmname, dsm.dsmname As dsmname,Party_2.Pname as SalesPerson FROM ((((((" & P_MTable & " LEFT JOIN party ON " & P_MTable & ".pcode = party.pcode) LEFT JOIN (msr LEFT JOIN (asm LEFT JOIN (rsm LEFT JOIN dsm ON rsm.dsmno = dsm.dsmno) ON asm.rsmno = rsm.rsmno) ON msr.asmno = asm.asmno) ON party.msrno = msr.msrno) LEFT JOIN district ON party.partydistrict = district.districtno) LEFT JOIN area ON district.areano = area.areano) LEFT JOIN state ON area.stateno = state.stateno) Left Join Party as Party_2 on " & P_MTable & ".salespersonno = Party_2.Pcode) LEFT JOIN temp3 on temp3.caseqty=" & P_MTable & ".sno Where " & P_MTable & ".Sno in (" & P_Invno & ") "


        ' Receives the normalized list and runs before the detail query is opened.
        RG_PrepareTaxCalProductWise(P_Invno, 12, 0, "")
        ' Pivots InDetailVariety columns [1] to [15] into three sets of fifteen columns. Rows with
        ' QFR 'Q' or null fill UV, 'F' fills FUV and 'R' fills RUV, and each branch puts zeros in
        ' the other two sets. The GROUP BY sum then merges them into one row per invno, pno1,
        ' batchno, productPos and EntType. For example, a Q row with [1]=5 and an F row with [1]=2
        ' give UV1=5, FUV1=2 and RUV1=0.
        tStrr = "SELECT invno, pno1, batchno, productPos,EntType, SUM(A) AS UV1, SUM(A1) AS UV2, SUM(A2) AS UV3, SUM(A3) AS UV4, " & _
           "SUM(A4) AS UV5, SUM(A5) AS UV6, SUM(A6) AS UV7, SUM(A7)AS UV8, SUM(A8) AS UV9, SUM(A9) AS UV10, SUM(A10) AS UV11, SUM(A11) AS UV12, SUM(A12) AS UV13, SUM(A13) AS UV14, SUM(A14) AS UV15, " & _
           "SUM(B) AS FUV1,SUM(B1) AS FUV2, SUM(B2) AS FUV3, SUM(B3) AS FUV4, SUM(B4) AS FUV5, SUM(B5) AS FUV6, SUM(B6) AS FUV7, SUM(B7) AS FUV8, SUM(B8) AS FUV9, SUM(B9)AS FUV10, SUM(B10) AS FUV11, SUM(B11) AS FUV12, SUM(B12) AS FUV13, " & _
           "SUM(B13) AS FUV14, SUM(B14) AS FUV15, SUM(C) AS RUV1, SUM(C1) AS RUV2, SUM(C2)AS RUV3, SUM(C3) AS RUV4, SUM(C4) AS RUV5, SUM(C5) AS RUV6, SUM(C6) AS RUV7, " & _
           "SUM(C7) AS RUV8, SUM(C8) AS RUV9, SUM(C9) AS RUV10, SUM(C10)AS RUV11, SUM(C11) AS RUV12, SUM(C12) AS RUV13, SUM(C13) AS RUV14, SUM(C14) AS RUV15 " & _
           "FROM (SELECT  invno, pno1, batchno, productPos,EntType, [1] AS A, [2] AS A1, [3] AS A2, [4] AS A3, [5] AS A4, [6] AS A5, [7] AS A6, [8] AS A7, [9] AS A8, [10] AS A9, [11] AS A10,[12] AS A11, [13] AS A12, [14] AS A13, [15] AS A14, " & _
           "0 AS B, 0 AS B1, 0 AS B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, 0 AS B7, 0 AS B8, 0 AS B9, 0 AS B10,0 AS B11, 0 AS B12, 0 AS B13, 0 AS B14, " & _
           "0 AS C, 0 AS C1, 0 AS C2, 0 AS C3, 0 AS C4, 0 AS C5, 0 AS C6, 0 AS C7, 0 AS C8, 0 AS C9, 0 AS C10, 0 AS C11, 0 AS C12, 0 AS C13, 0 AS C14 " & _
           "From InDetailVariety WHERE IIF(InDetailVariety.QFR IS NULL,'Q',InDetailVariety.QFR) = ('Q') AND (Val(invno) IN (" & P_Invno & "))" & _
           "Union All " & _
           "SELECT invno, pno1, batchno, productPos,EntType, 0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, 0 AS A6, 0 AS A7, 0 AS A8, 0 AS A9, 0 AS A10, 0 AS A11, 0 AS A12,0 AS A13, 0 AS A14, " & _
           "[1] AS B, [2] AS B1, [3] AS B2, [4] AS B3, [5] AS B4, [6] AS B5, [7] AS B6, [8] AS B7, [9] AS B8, [10] AS B9, [11] AS B10, [12] AS B11, [13] AS B12, [14] AS B13, [15] AS B14, " & _
           "0 AS C, 0 AS C1, 0 AS C2, 0 AS C3, 0 AS C4, 0 AS C5, 0 AS C6, 0 AS C7, 0 AS C8, 0 AS C9, 0 AS C10, 0 AS C11,0 AS C12, 0 AS C13, 0 AS C14 " & _
           "FROM InDetailVariety InDetailVariety_2 WHERE (QFR = 'F') AND (Val(invno) IN (" & P_Invno & ")) " & _
           "Union All " & _
           "SELECT invno, pno1, batchno, productPos,EntType, 0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, 0 AS A6, 0 AS A7, 0 AS A8, 0 AS A9, 0 AS A10, 0 AS A11, 0 AS A12,0 AS A13, 0 AS A14, " & _
           "0 AS B, 0 AS B1, 0 AS B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, 0 AS B7, 0 AS B8, 0 AS B9, 0 AS B10, 0 AS B11, 0 AS B12, 0 AS B13,0 AS B14, " & _
           "[1] AS C, [2] AS C1, [3] AS C2, [4] AS C3, [5] AS C4, [6] AS C5, [7] AS C6, [8] AS C7, [9] AS C8, [10] AS C9, [11] AS C10, [12] AS C11, [13] AS C12,[14] AS C13, [15] AS C14 " & _
           "FROM InDetailVariety InDetailVariety_1 WHERE (QFR = 'R') AND (Val(invno) IN (" & P_Invno & "))) " & _
           "derivedtbl_1 GROUP BY invno, pno1, batchno, productPos,EntType"

        ' Every order in the list gets its detail rows. The temp4 join names CompanyOrderdetail directly, so
        ' P_Dtable must be that table for the query to resolve.
        strSQL2 = "SELECT " & P_Dtable & ".*, taxplan.percent AS Taxpercent, taxplan.printname AS TaxPrintname, party.pname AS Taxaccountname, " & _
           " party_1.pname AS Postingaccountname ,temp4.string1, temp4.string2, temp4.string3, temp4.double1,temp4.string5 ,temp4.string6, " & _
           " AA.UV1 As UV1,AA.UV2 As UV2, AA.UV3 As UV3,AA.UV4 As UV4,AA.UV5 As UV5,AA.UV6 As UV6,AA.UV7 As UV7,AA.UV8 As UV8,AA.UV9 As UV9,AA.UV10 As UV10, " & _
           " AA.UV11 As UV11,AA.UV12 As UV12,AA.UV13 As UV13,AA.UV14 As UV14,AA.UV15 As UV15,AA.FUV1 As FUV1,AA.FUV2 As FUV2,AA.FUV3 As FUV3,AA.FUV4 As FUV4,AA.FUV5 As FUV5, " & _
           " AA.FUV6 As FUV6,AA.FUV7 As FUV7,AA.FUV8 As FUV8,AA.FUV9 As FUV9,AA.FUV10 As FUV10,AA.FUV11 As FUV11,AA.FUV12 As FUV12,AA.FUV13 As FUV13,AA.FUV14 As FUV14,AA.FUV15 As FUV15, " & _
           " AA.RUV1 As RUV1,AA.RUV2 As RUV2,AA.RUV3 As RUV3,AA.RUV4 As RUV4,AA.RUV5 As RUV5,AA.RUV6 As RUV6,AA.RUV7 As RUV7,AA.RUV8 As RUV8,AA.RUV9 As RUV9,AA.RUV10 As RUV10, AA.RUV11 As RUV11,AA.RUV12 As RUV12,AA.RUV13 As RUV13,AA.RUV14 As RUV14,AA.RUV15 As RUV15 " & _
           "FROM ((((" & P_Dtable & " LEFT JOIN (" & tStrr & ") AS AA ON (" & P_Dtable & ".productPos=AA.productPos)  AND (" & P_Dtable & ".batchno=AA.batchno) AND (" & P_Dtable & ".pno1=AA.pno1) AND (" & P_Dtable & ".Sno=Val(AA.INVNO))) LEFT JOIN taxplan ON " & P_Dtable & ".taxper = taxplan.taxname) LEFT JOIN party ON taxplan.account = party.pcode) " & _
           " LEFT JOIN party AS party_1 ON taxplan.taxplanaccount = party_1.pcode) LEFT JOIN temp4 ON (CompanyOrderdetail.sno = val(temp4.InvNo))  AND (CompanyOrderdetail.pno1 = temp4.double2) " & _
           " and (CompanyOrderdetail.autoinc = temp4.double3) " & _
           " Where " & P_Dtable & ".Sno IN (" & P_Invno & ")" & _
           " And IIF(taxplan.orderby Is Not Null,taxplan.orderby,1) = (1) AND IIF(AA.EntType IS NOT NULL,AA.EntType,2401)=(2401)"

        If pRs.State = 1 Then pRs.Close()

        'k If any Change in Query So Change in Table Variables Below
        pRs.Open(strSQL, pCn, 3, -1)

        ' Detail rows are kept only where the tax plan's orderby is 1 or absent, and the pivot's
        ' EntType is 2401 or no pivot row matched. Unmatched detail lines therefore still print,
        ' with null quantity columns.
        RsDup.Open(strSQL2, pCn, 3, -1)

        'k If any Change in Query So Change in Table Variables Below
        pPartyRs.Open("Select * From Party", pCn, 3, -1)


        'k If any Change in Query So Change in Table Variables Below
        pPrdRs.Open("Select * From Product", pCn, 3, -1)


        'k If any Change in Query So Change in Table Variables Below
        pstockRS.Open("Select * From Stock", pCn, 3, -1)


        'k If any Change in Query So Change in Table Variables Below
        pCmpRs1.Open("Select * From Company", pCn, 3, -1)

        ' Selects one Pcopymaster row per number in the copy list built at the start, which drives
        ' how many copies the report repeats.
        pcopyRs.Open("Select * From Pcopymaster Where Val(Pcopyno) In (" & tstr & ")", pCn, 3, -1)

        ' Each recordset is bound to the table variable taken at the matching index above.
        tableC.SetDataSource(pRs)
        tableSC.SetDataSource(RsDup)
        PartyName.SetDataSource(pPartyRs)
        ProductTable.SetDataSource(pPrdRs)
        StockTable.SetDataSource(pstockRS)
        Company.SetDataSource(pCmpRs1)
        pcopy.SetDataSource(pcopyRs)

        ' The integer is assigned straight to the paper size. The value 256 is then replaced by
        ' the default paper size.
        XCRpt.PrintOptions.PaperSize = P_Papersize

        If P_Papersize = "256" Then
            XCRpt.PrintOptions.PaperSize = PaperSize.DefaultPaperSize
        End If
        ' Only 1 and 2 change the orientation. Any other value keeps the orientation saved in the
        ' report.
        If P_Orientation = 1 Then
            XCRpt.PrintOptions.PaperOrientation = PaperOrientation.Portrait
        End If

        If P_Orientation = 2 Then
            XCRpt.PrintOptions.PaperOrientation = PaperOrientation.Landscape
        End If

        ' Only margins greater than zero are converted with Sk_ConvInchtoPixel and replaced, so a
        ' zero argument keeps the report's own margin. The edited copy takes effect only through
        ' ApplyPageMargins.
        Dim PageMargins As CrystalDecisions.Shared.PageMargins
        PageMargins = XCRpt.PrintOptions.PageMargins
        If P_Top > 0 Then
            PageMargins.topMargin = Sk_ConvInchtoPixel(P_Top)
        End If
        If P_Bottom > 0 Then
            PageMargins.bottomMargin = Sk_ConvInchtoPixel(P_Bottom)
        End If
        If P_Left > 0 Then
            PageMargins.leftMargin = Sk_ConvInchtoPixel(P_Left)
        End If
        If P_Right > 0 Then
            PageMargins.rightMargin = Sk_ConvInchtoPixel(P_Right)
        End If
        XCRpt.PrintOptions.ApplyPageMargins(PageMargins)

        ' The printer comes from PrinterNamejk, not from an argument.
        XCRpt.PrintOptions.PrinterName = PrinterNamejk

        ' P_Type 0 shows the preview. Any other value is passed on as the export type, and the
        ' file is named from the normalized list, for example PORDER-12,7.
        If P_Type = 0 Then
            RepF.Sk_CViewer.ReportSource = XCRpt
            RepF.Sk_CViewer.Zoom(100)
            ' ShowDialog is modal, so the recordsets and connection below are not closed until the
            ' preview window is shut.
            RepF.ShowDialog()

        Else
            kPrintStr = P_Invtype & "-" & P_Invno
            ' Sk_ExportCrystalReport returns the exported file's path. The file is opened with
            ' ShellExecute only when that path is non-blank.
            ExportFilePath = Sk_ExportCrystalReport(XCRpt, P_Type, kPrintStr, 1)
            If LTrim(RTrim(ExportFilePath)) <> "" Then
                ShellExecute(RepF.Handle.ToInt32, "Open", ExportFilePath, Nothing, Nothing, 3)
            End If
        End If

        ' Closing happens after display or export, because the report reads its bound recordsets
        ' until then.
        pRs.Close()
        RsDup.Close()
        pPartyRs.Close()
        pPrdRs.Close()
        pstockRS.Close()
        pCmpRs1.Close()
        pCn.Close()
        XCRpt.Close()
        XCRpt.Dispose()

        ' When Sk_TempReport.rpt exists, it is copied over the report file in WArea and then
        ' deleted, so the next call loads that copy.
        If Sk_FileExists("Sk_TempReport.rpt") Then
            FsoRpt = CreateObject("Scripting.FilesystemObject")
            kPrintStr = WArea & "\" & "Sk_TempReport.rpt"

            NPrintStr = WArea & "\" & P_RptName
            With FsoRpt
                .CopyFile(kPrintStr, NPrintStr)
                .DeleteFile(kPrintStr)
            End With
        End If
        ' Closes and releases the preview form in both branches, including the export branch where
        ' it was never shown.
        RepF.Close()
        RepF = Nothing
    End Function

End Module
