Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Partial Module asModSaleInvoicePrint
    ''' <summary>
    ''' Prints one or more sale orders whose numbers arrive as a comma-separated list in P_Invno.
    ''' For each order it bumps the stored print counter and writes a tax-summary row into temp3. It
    ''' then binds seven recordsets to the Crystal report named by P_RptName and applies the paper,
    ''' orientation and margin settings. Finally it exports a PDF for mailing, shows a preview, or
    ''' exports and opens the file. No return value is ever assigned, so callers rely only on these
    ''' side effects.
    ''' </summary>
    Function SK_SaleOrderInvPreview(ByRef P_RptName As String, ByRef P_Invno As String, ByRef P_Invtype As String, ByRef P_MTable As String, ByRef P_Dtable As String, Optional ByRef P_Type As Integer = 0, Optional ByRef P_PrtSetup As Integer = 0, Optional ByRef P_Papersize As Integer = 0, Optional ByRef P_Height As Integer = 0, Optional ByRef P_Width As Integer = 0, Optional ByRef P_Orientation As Integer = 0, Optional ByRef P_Top As Integer = 0, Optional ByRef P_Bottom As Integer = 0, Optional ByRef P_Left As Integer = 0, Optional ByRef P_Right As Integer = 0, Optional ByRef NoofCopies As Short = 0, Optional ByRef P_ProdOrder As Short = 0, Optional ByRef MailInvoice As Integer = 0)
        ' Any failing statement is skipped and execution carries on with the next one. A missing
        ' order, a failed query or a report table that does not exist therefore does not stop the
        ' remaining steps.
        On Error Resume Next
        Dim FName As String
        Dim strsql As String = String.Empty
        Dim CurBal As String
        Dim OnTaxAmt As String : Dim TaxAmt As String : Dim TotalTaxAmt As Double
        Dim TotalOnTaxAmt As Double : Dim Party As Integer
        Dim Invdate As Date : Dim i, Ncopy As Integer : Dim VCopy As String
        Dim Invno() As String : Dim TotString As String : Dim UsedStringQuotes As String
        Dim AccNameRow As String : Dim VTable1 As ADODB.Connection : Dim VTable2 As ADODB.Recordset
        Dim VTable8 As ADODB.Recordset : Dim VTable9 As ADODB.Recordset
        Dim StrGCode As String = String.Empty
        Dim CrTables As CrystalDecisions.CrystalReports.Engine.Table
        Dim Str11 As String, Str2 As String, ExportInvFile As Object
        Dim FilePath As String, WithOutExtFileName As Object
        Dim Str As String
        Dim FileSys As Object
        Dim VTable5 As New ADODB.Recordset
        Dim VTable6 As New ADODB.Recordset() : Dim VTable7 As New ADODB.Recordset
        Dim VTablePrintCopy As New ADODB.Recordset()
        Dim RsSupp As New ADODB.Recordset()
        Dim crReportDocument As ReportDocument
        Dim RptOrderDetail As CrystalDecisions.CrystalReports.Engine.Table
        Dim Rptproducts As CrystalDecisions.CrystalReports.Engine.Table
        Dim Rptstock As CrystalDecisions.CrystalReports.Engine.Table
        Dim Rptcompany As CrystalDecisions.CrystalReports.Engine.Table
        Dim RptPrintCopy As CrystalDecisions.CrystalReports.Engine.Table
        Dim RptParty As CrystalDecisions.CrystalReports.Engine.Table
        Dim vstartinvno As Integer
        Dim VarietyQry As String
        Dim Billprev As New Sk_FrmReport
        ' ReportPreview and Billprev refer to the same form instance, so setting the viewer
        ' through one and closing through the other act on one window.
        Dim ReportPreview As Sk_FrmReport = Billprev : Dim SuppSt As String
        ' Builds a quoted list of copy numbers for the Pcopymaster filter near the end; for
        ' NoofCopies = 3 the loop yields '1','2','3', while zero or a negative count falls back to
        ' '1' alone.
        Ncopy = NoofCopies
        VCopy = ""
        If (Val(Ncopy) > 0) Then
            For i = 1 To Val(Ncopy)
                If VCopy = "" Then
                    VCopy = "'" & CStr(i) & "'"
                Else
                    VCopy = VCopy & ",'" & CStr(i) & "'"
                End If
            Next
        Else
            VCopy = "'1'"
        End If
        Dim FinalIn As String
        UsedStringQuotes = P_Invno
        ' Splits the order list into single numbers for the per-order loop; the pieces are then
        ' rejoined with commas, and because P_Invno is ByRef the caller sees the rebuilt list.
        Invno = Split(UsedStringQuotes, ",")
        For vstartinvno = LBound(Invno) To UBound(Invno)
            If FinalIn = "" Then
                FinalIn = Invno(vstartinvno)
            Else
                FinalIn = FinalIn & "," & Invno(vstartinvno)
            End If
        Next
        P_Invno = FinalIn
        VTable1 = New ADODB.Connection()
        VTable2 = New ADODB.Recordset()
        VTable8 = New ADODB.Recordset()
        VTable9 = New ADODB.Recordset()
        VTable1.Open(ConnectionString, "", "", -1)
        ReportPreview.Text = "Print Preview"
        'deleting the records from temp3 file
        If VTable2.State = 1 Then
            VTable2.Close()
        End If
        ' Empties temp3 so that the LEFT JOIN in the main report query only finds the rows written
        ' during this call.
        VTable2.Open("delete from temp3", VTable1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        For vstartinvno = LBound(Invno) To UBound(Invno)
            If VTable2.State = 1 Then
                VTable2.Close()
            End If
            ' The order number is compared as a quoted string here, while later queries use the
            ' list unquoted in IN clauses, so the values are expected to be plain numbers.
            VTable2.Open("select [date] as invdate,pcode,printcopy from " & P_MTable & " where sno ='" & Invno(vstartinvno) & "'", VTable1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockPessimistic)
            ' When no master row is found, Party keeps the value from the previous order in the
            ' list, or 0 for the first order.
            If VTable2.RecordCount > 0 Then
                Party = VTable2.Fields("pcode").Value
                Invdate = VTable2.Fields("invdate").Value
                ' Val turns a null or empty print counter into 0, so the first print stores 1 and
                ' each later print adds one.
                VTable2.Fields("printcopy").Value = Val(VTable2.Fields("printcopy").Value) + 1
                VTable2.UpdateBatch(ADODB.AffectEnum.adAffectCurrent)
                VTable2.UpdateBatch(ADODB.AffectEnum.adAffectCurrent)

            End If
            Invdate = Date.FromOADate(Invdate.ToOADate + 1)

            ' The tax type "11" matches the type code passed to SK_InvTaxDetail below, so only
            ' that kind of tax line is summarised.
            TotString = "11"

            SuppSt = " "
            If RsSupp.State = 1 Then RsSupp.Close()

            ' Picks the name of the first supplier reached through the order's detail lines, their
            ' factory and that factory's supplier party. A single space is stored instead when
            ' nothing matches.
            strsql = "SELECT top 1 party.pname as supp FROM (OrderIndetail INNER JOIN Factorymaster ON OrderIndetail.FactoryNo = Factorymaster.Sno) INNER JOIN party ON Factorymaster.Suppliercode = Party.pcode WHERE OrderIndetail.sno= " & Invno(vstartinvno)
            RsSupp.Open(strsql, VTable1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            If RsSupp.RecordCount > 0 Then
                SuppSt = RsSupp.Fields("supp").Value
            Else
                SuppSt = " "
            End If

            ' Runs for the same order and type 11 right before Invtaxdetail is queried with those
            ' values, so this order of calls must be kept.
            Call SK_InvTaxDetail(Invno(vstartinvno), VTable1, 11, 0, "")

            If VTable2.State = 1 Then
                VTable2.Close()
            End If
            VTable2.Open("Select * From Invtaxdetail Where Invno = '" & Invno(vstartinvno) & "' And Val(Type) = '" & TotString & "'", VTable1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            Dim rno As Integer = VTable2.RecordCount
            Dim AccName As String = ""
            Dim AccTax As String = ""
            Dim AccOnAmt As String = ""
            TotalOnTaxAmt = 0
            TotalTaxAmt = 0

            ' Builds three parallel columns separated by vbCr, one line per tax row, so the report
            ' can print names and amounts side by side. Example: rows (VAT, 100, 5) and (blank,
            ' 50, 2.5) give AccName "VAT" / "BLANK", AccOnAmt "100.00" / "50.00" and AccTax "5.00"
            ' / "2.50".
            Do While VTable2.EOF = False
                If Not VTable2.Fields("Accountname").Value.ToString = "" Then
                    AccNameRow = VTable2.Fields("Accountname").Value
                Else
                    AccNameRow = "BLANK"
                End If

                ' A null or empty amount becomes "0.00", so the running totals below never receive
                ' an empty string.
                If Not VTable2.Fields("TaxOnAmt").Value.ToString = "" Then
                    OnTaxAmt = Format(VTable2.Fields("TaxOnAmt").Value, "########0.00")
                Else
                    OnTaxAmt = "0.00"
                End If

                If Not VTable2.Fields("TaxAmt").Value.ToString = "" Then
                    TaxAmt = Format(VTable2.Fields("TaxAmt").Value, "########0.00")
                Else
                    TaxAmt = "0.00"
                End If

                If AccName = "" Then
                    AccName = AccNameRow
                Else
                    AccName = AccName & vbCr & AccNameRow
                End If

                If AccOnAmt = "" Then
                    AccOnAmt = OnTaxAmt
                Else
                    AccOnAmt = AccOnAmt & vbCr & OnTaxAmt
                End If

                If AccTax = "" Then
                    AccTax = TaxAmt
                Else
                    AccTax = AccTax & vbCr & TaxAmt
                End If

                ' The totals are summed from the already formatted two-decimal strings, so each
                ' amount is rounded before it is added; with the example rows the totals are 150
                ' and 7.5.
                TotalOnTaxAmt = Val(TotalOnTaxAmt) + CDbl(OnTaxAmt)
                TotalTaxAmt = Val(TotalTaxAmt) + CDbl(TaxAmt)

                VTable2.MoveNext()
            Loop

            If VTable2.State = 1 Then
                VTable2.Close()
            End If
            ' Adds one temp3 row per order with caseqty holding the order number, which is the key
            ' the main query joins on (TEMP3.caseqty = sno).
            VTable2.Open("select * from temp3", VTable1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
            VTable2.AddNew()
            VTable2.Fields("caseqty").Value = Invno(vstartinvno)
            VTable2.Fields("AccName").Value = AccName
            VTable2.Fields("AccOnAmt").Value = AccOnAmt
            VTable2.Fields("AccTax").Value = AccTax
            ' The format "########0.00##" keeps at least two and at most four decimals, so 7.5 is
            ' stored as "7.50".
            VTable2.Fields("TotalOnTaxAmt").Value = Format(Val(TotalOnTaxAmt), "########0.00##")
            VTable2.Fields("TotalTaxAmt").Value = Format(Val(TotalTaxAmt), "########0.00##")
            VTable2.Fields("pcode").Value = Party
            VTable2.Fields("curbal").Value = CurBal
            VTable2.Fields("string1").Value = SuppSt
            VTable2.UpdateBatch(ADODB.AffectEnum.adAffectCurrent)

        Next

        crReportDocument = Nothing
        crReportDocument = New CrystalDecisions.CrystalReports.Engine.ReportDocument()
        ' The report file is loaded from the WArea folder.
        FName = (WArea & "\" & P_RptName)
        crReportDocument.FileName = FName
        ' The table indexes must follow the table order saved in the report file: 0 master, 1
        ' order detail, 2 party, 3 product, 4 stock, 5 company and 6 print copy. The SetDataSource
        ' calls below rely on exactly this mapping.
        CrTables = crReportDocument.Database.Tables(0)
        RptOrderDetail = crReportDocument.Database.Tables(1)
        RptParty = crReportDocument.Database.Tables(2)
        Rptproducts = crReportDocument.Database.Tables(3)
        Rptstock = crReportDocument.Database.Tables(4)
        Rptcompany = crReportDocument.Database.Tables(5)
        RptPrintCopy = crReportDocument.Database.Tables(6)

        ' Main data for table 0 is the master rows for every listed order. It is enriched with the
        ' party's msr, asm, rsm and dsm chain, its district, area and state, and the salesperson
        ' (a second alias of party). It also carries the temp3 tax summary and supplier name. The
        ' nested parentheses follow the Access/Jet syntax, which needs them when a query has more
        ' than one join.
        strsql = "SELECT " & P_MTable & ".*,TEMP3.Accname As Accname ,temp3.AccOnAmt As AccOnAmt, temp3.AccTax As AccTax," & _
               "temp3.TotalOnTaxAmt As TotalOnTaxAmt,temp3.TotalTaxAmt As TotalTaxAmt, " & _
               "district.districtname As districtname, area.areaname As areaname, " & _
               "state.statename As statename, msr.msrname As msrname, asm.asmname As asmname, rsm.rsmname As rsmname, dsm.dsmname As dsmname," & _
               "Party_2.Pname as SalesPerson,temp3.string1  as Supplier" & _
               " FROM ((((((" & P_MTable & " LEFT JOIN party ON " & P_MTable & ".pcode = party.pcode) " & _
               "LEFT JOIN (msr LEFT JOIN (asm LEFT JOIN (rsm LEFT JOIN dsm ON rsm.dsmno = dsm.dsmno) ON asm.rsmno = rsm.rsmno) " & _
                "ON msr.asmno = asm.asmno) ON party.msrno = msr.msrno) LEFT JOIN district ON party.partydistrict = district.districtno) " & _
                "LEFT JOIN area ON district.areano = area.areano) LEFT JOIN state ON area.stateno = state.stateno) " & _
                "Left Join Party as Party_2 on " & P_MTable & ".salespersonno = Party_2.Pcode) " & _
                "LEFT JOIN TEMP3 ON TEMP3.caseqty=" & P_MTable & ".sno Where " & P_MTable & ".sno IN( " & P_Invno & ")"

        ' Called with the whole order list before the detail query, which reads temp4, is opened.
        Call RG_PrepareTaxCalProductWise(P_Invno, 11, 0, "")

        ' Pivots OutDetailVariety columns [1] to [15] into three groups: A for QFR 'Q' or null, B
        ' for 'F' and C for 'R'. Each UNION ALL branch fills one group and zeros the other two,
        ' and the outer SUM per invno, pno1, batchno, productPos and EntType collapses them into
        ' one row of UV, FUV and RUV values. Example: a Q row with [1]=10 and an F row with [1]=2
        ' for the same key give UV1=10, FUV1=2 and RUV1=0.
        VarietyQry = "SELECT invno, pno1, batchno, productPos,EntType, SUM(A) AS UV1, SUM(A1) AS UV2, SUM(A2) AS UV3, SUM(A3) AS UV4, SUM(A4) AS UV5, SUM(A5) AS UV6, SUM(A6) AS UV7, " & _
            "SUM(A7)AS UV8, SUM(A8) AS UV9, SUM(A9) AS UV10, SUM(A10) AS UV11, SUM(A11) AS UV12, SUM(A12) AS UV13, SUM(A13) AS UV14, SUM(A14) AS UV15, " & _
            "SUM(B) AS FUV1," & _
            "SUM(B1) AS FUV2, SUM(B2) AS FUV3, SUM(B3) AS FUV4, SUM(B4) AS FUV5, SUM(B5) AS FUV6, SUM(B6) AS FUV7, SUM(B7) AS FUV8, SUM(B8) AS FUV9, SUM(B9)AS FUV10, " & _
            "SUM(B10) AS FUV11, SUM(B11) AS FUV12, SUM(B12) AS FUV13, " & _
            "SUM(B13) AS FUV14, SUM(B14) AS FUV15, SUM(C) AS RUV1, SUM(C1) AS RUV2, SUM(C2)AS RUV3, SUM(C3) AS RUV4, SUM(C4) AS RUV5, SUM(C5) AS RUV6, SUM(C6) AS RUV7, SUM(C7) AS RUV8, " & _
            "SUM(C8) AS RUV9, SUM(C9) AS RUV10, SUM(C10)AS RUV11, SUM(C11) AS RUV12, SUM(C12) AS RUV13, SUM(C13) AS RUV14, " & _
            "SUM(C14) AS RUV15 FROM (SELECT  invno, pno1, batchno, productPos,EntType, [1] AS A, [2] AS A1, [3] AS A2, [4] AS A3, [5] AS A4, [6] AS A5, [7] AS A6, [8] AS A7, [9] AS A8, [10] AS A9, [11] AS A10," & _
            "[12] AS A11, [13] AS A12, [14] AS A13, [15] AS A14, " & _
            "0 AS B, 0 AS B1, 0 AS B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, 0 AS B7, 0 AS B8, 0 AS B9, 0 AS B10," & _
            "0 AS B11, 0 AS B12, 0 AS B13, 0 AS B14, 0 AS " & _
            "C, 0 AS C1, 0 AS C2, 0 AS C3, 0 AS C4, 0 AS C5, 0 AS C6, 0 AS C7, 0 AS C8, 0 AS C9, 0 AS C10, 0 AS C11, 0 AS C12, 0 AS C13, 0 AS C14 " & _
            "From OutDetailVariety WHERE IIF(OutDetailVariety.QFR IS NULL,'Q',OutDetailVariety.QFR) = ('Q') AND (Val(invno) IN (" & P_Invno & "))" & _
            "Union All " & _
            "SELECT invno, pno1, batchno, productPos,EntType, 0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, 0 AS A6, 0 AS A7, 0 AS A8, 0 AS A9, 0 AS A10, " & _
            "0 AS A11, 0 AS A12," & _
            "0 AS A13, 0 AS A14, [1] AS B, [2] AS B1, [3] AS B2, [4] AS B3, [5] AS B4, [6] AS B5, [7] AS B6, [8] AS B7, [9] AS B8, [10] AS B9, [11] AS B10, [12] AS B11, [13] AS B12, [14] AS B13, " & _
            "[15] AS B14, 0 AS C, 0 AS C1, 0 AS C2, 0 AS C3, 0 AS C4, 0 AS C5, 0 AS C6, 0 AS C7, 0 AS C8, 0 AS C9, 0 AS C10, 0 AS C11,0 AS C12, 0 AS C13, 0 AS C14 " & _
            "FROM OutDetailVariety OutDetailVariety_2 WHERE (QFR = 'F') AND (Val(invno) IN (" & P_Invno & ")) " & _
            "Union All " & _
            "SELECT invno, pno1, batchno, productPos,EntType, 0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, 0 AS A6, 0 AS A7, 0 AS A8, 0 AS A9, 0 AS A10, " & _
            "0 AS A11, 0 AS A12,0 AS A13, 0 AS A14, 0 AS B, 0 AS B1, 0 AS B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, 0 AS B7, 0 AS B8, 0 AS B9, 0 AS B10, 0 AS B11, 0 AS B12, 0 AS B13,0 AS B14, " & _
            "[1] AS C, [2] AS C1, [3] AS C2, [4] AS C3, [5] AS C4, [6] AS C5, [7] AS C6, [8] AS C7, [9] AS C8, [10] AS C9, [11] AS C10, [12] AS C11, [13] AS C12,[14] AS C13, [15] AS C14 " & _
            "FROM OutDetailVariety OutDetailVariety_1 WHERE (QFR = 'R') AND (Val(invno) IN (" & P_Invno & "))) derivedtbl_1 GROUP BY invno, pno1, batchno, productPos,EntType"

        ' Detail lines for the listed orders are joined to the pivot on four keys and to product
        ' and unit. They are also joined to temp4 on order number, product, batch and autoinc. The
        ' final IIF keeps lines that have no variety data, as well as lines whose EntType is 1301,
        ' and drops lines with any other EntType.
        StrGCode = "SELECT orderindetail.*, unit.subhead1, unit.subhead2, temp4.string1, temp4.string2, temp4.string3, temp4.double1, " & _
              " AA.UV1 As UV1,AA.UV2 As UV2, AA.UV3 As UV3,AA.UV4 As UV4,AA.UV5 As UV5,AA.UV6 As UV6,AA.UV7 As UV7,AA.UV8 As UV8,AA.UV9 As UV9," & _
              "AA.UV10 As UV10,  AA.UV11 As UV11,AA.UV12 As UV12,AA.UV13 As UV13,AA.UV14 As UV14,AA.UV15 As UV15,AA.FUV1 As FUV1,AA.FUV2 As FUV2,AA.FUV3 As FUV3,AA.FUV4 As FUV4,AA.FUV5 As FUV5, " & _
              " AA.FUV6 As FUV6,AA.FUV7 As FUV7,AA.FUV8 As FUV8,AA.FUV9 As FUV9,AA.FUV10 As FUV10,AA.FUV11 As FUV11,AA.FUV12 As FUV12,AA.FUV13 As FUV13,AA.FUV14 As FUV14,AA.FUV15 As FUV15, " & _
              " AA.RUV1 As RUV1,AA.RUV2 As RUV2,AA.RUV3 As RUV3,AA.RUV4 As RUV4,AA.RUV5 As RUV5,AA.RUV6 As RUV6,AA.RUV7 As RUV7,AA.RUV8 As RUV8,AA.RUV9 As RUV9,AA.RUV10 As RUV10, " & _
              "AA.RUV11 As RUV11,AA.RUV12 As RUV12,AA.RUV13 As RUV13,AA.RUV14 As RUV14,AA.RUV15 As RUV15" & _
              " FROM (((orderindetail LEFT JOIN (" & VarietyQry & ") AS AA ON (orderindetail.productPos=AA.productPos)  AND (orderindetail.batchno=AA.batchno) AND (orderindetail.pno1=AA.pno1)" & _
              " AND (orderindetail.sno=Val(AA.INVNO))) LEFT JOIN product ON orderindetail.pno1 = product.pno1) LEFT JOIN unit ON product.unit = unit.unitno) LEFT JOIN temp4 ON" & _
              " (orderindetail.sno = Val(temp4.InvNo)) AND (orderindetail.pno1 = temp4.double2)" & _
              " AND (orderindetail.batchno = temp4.string4) and (orderindetail.autoinc = temp4.double3)" & _
              " Where Ltrim(Rtrim(orderindetail.sno)) in (" & LTrim(RTrim(P_Invno)) & ") AND IIF(AA.EntType IS NOT NULL,AA.EntType,1301)=(1301)"

        If VTable2.State = 1 Then VTable2.Close()
        VTable2.Open(strsql, VTable1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        VTable8.Open(StrGCode, VTable1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ' Party, Product, Stock and Company are loaded whole, and the report links them to the
        ' filtered tables itself.
        VTable9.Open("Select * From Party", VTable1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        VTable5.Open("Select * From Product", VTable1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        VTable6.Open("Select * From Stock", VTable1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        VTable7.Open("Select * From Company", VTable1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ' Only the print-copy rows whose number appears in the list built at the top are passed
        ' in, so the report repeats once per copy found there.
        VTablePrintCopy.Open("Select * From Pcopymaster Where Val(Pcopyno) In (" & VCopy & ")", VTable1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        ' Each recordset is bound to the report table at the index fetched above. Verifying and
        ' refreshing must come after all bindings so the report uses this data and not the data
        ' saved in the file.
        CrTables.SetDataSource(VTable2)
        RptOrderDetail.SetDataSource(VTable8)
        RptParty.SetDataSource(VTable9)
        Rptproducts.SetDataSource(VTable5)
        Rptstock.SetDataSource(VTable6)
        Rptcompany.SetDataSource(VTable7)
        RptPrintCopy.SetDataSource(VTablePrintCopy)
        crReportDocument.VerifyDatabase()
        crReportDocument.Refresh()

        ' The integer is assigned straight to the paper-size setting. A value of 256 is then
        ' replaced by the printer's default paper size.
        crReportDocument.PrintOptions.PaperSize = P_Papersize
        If P_Papersize = "256" Then
            crReportDocument.PrintOptions.PaperSize = CrystalDecisions.Shared.PaperSize.DefaultPaperSize
        End If
        ' Orientation 1 forces portrait and 2 forces landscape; any other value keeps the
        ' orientation saved in the report.
        If P_Orientation = 1 Then
            crReportDocument.PrintOptions.PaperOrientation = CrystalDecisions.Shared.PaperOrientation.Portrait
        End If
        If P_Orientation = 2 Then
            crReportDocument.PrintOptions.PaperOrientation = CrystalDecisions.Shared.PaperOrientation.Landscape
        End If

        ' Starts from the report's current margins and overrides only the sides given as positive
        ' inches, converted by Sk_ConvInchtoPixel. A zero or negative value leaves that side
        ' unchanged, and the four sides are then applied together.
        Dim GMargin As CrystalDecisions.Shared.PageMargins
        GMargin = crReportDocument.PrintOptions.PageMargins
        If P_Top > 0 Then
            GMargin.topMargin = Sk_ConvInchtoPixel(P_Top)
        End If
        If P_Bottom > 0 Then
            GMargin.bottomMargin = Sk_ConvInchtoPixel(P_Bottom)
        End If
        If P_Left > 0 Then
            GMargin.leftMargin = Sk_ConvInchtoPixel(P_Left)
        End If
        If P_Right > 0 Then
            GMargin.rightMargin = Sk_ConvInchtoPixel(P_Right)
        End If
        crReportDocument.PrintOptions.ApplyPageMargins(GMargin)
        crReportDocument.PrintOptions.PrinterName = PrinterNamejk

        ' Mail mode creates OPERATION and then OPERATION\MAILDOC under the application folder as
        ' needed, in that order because the inner folder sits inside the outer one. It exports a
        ' PDF named after the order list with single quotes removed; for example "12,15" becomes
        ' SALEORDER_12,15.pdf.
        If MailInvoice = 1 Then
            ExportInvFile = My.Application.Info.DirectoryPath & "\OPERATION" : If (Not System.IO.Directory.Exists(ExportInvFile)) Then System.IO.Directory.CreateDirectory(ExportInvFile)
            ExportInvFile = My.Application.Info.DirectoryPath & "\OPERATION\MAILDOC" : If (Not System.IO.Directory.Exists(ExportInvFile)) Then System.IO.Directory.CreateDirectory(ExportInvFile)
            Dim ExportBoth1 : ExportBoth1 = Nothing : WithOutExtFileName = (ExportInvFile & "\SALEORDER_" & Replace(P_Invno, "'", "")) : crReportDocument.ExportToDisk(ExportFormatType.PortableDocFormat, WithOutExtFileName & ".pdf")
        Else
            ' P_Type 0 shows a modal preview at 100% zoom. Any other value is handed to
            ' Sk_ExportCrystalReport together with the name "SORDER-" plus the order list. A
            ' non-blank returned path is opened with ShellExecute, where show command 3 opens it
            ' maximized.
            If P_Type = 0 Then
                ReportPreview.Sk_CViewer.ReportSource = crReportDocument : ReportPreview.Sk_CViewer.Zoom(100) : ReportPreview.ShowDialog()
            Else
                Str = "SORDER-" & P_Invno
                FilePath = Sk_ExportCrystalReport(crReportDocument, P_Type, Str, 1) : If Not LTrim(RTrim(FilePath)) = "" Then ShellExecute(Billprev.Handle.ToInt32(), "Open", FilePath, Nothing, Nothing, 3)
            End If
            ' The recordsets, the connection and the report document are closed only after the
            ' preview dialog returns or the export has finished, because the viewer still reads
            ' from them until then.
            VTable2.Close() : VTable8.Close() : VTable9.Close() : VTable5.Close() : VTable6.Close() : VTable7.Close() : VTablePrintCopy.Close() : VTable1.Close()
            crReportDocument.Close()
            crReportDocument.Dispose()
            '***** Delete Temp Report file
            If Sk_FileExists("Sk_TempReport.rpt") = True Then
                FileSys = CreateObject("Scripting.FilesystemObject")
                Str11 = WArea & "\Sk_TempReport.rpt" : Str2 = WArea & "\" & P_RptName : FileSys.CopyFile(Str11, Str2) : FileSys.DeleteFile(Str11)
            End If : ReportPreview = Nothing
        End If
        ' Closes the preview form in every branch, including mail mode, where the form was never
        ' shown.
        Billprev.Close()
    End Function
End Module
