' Builds and shows a print preview for one or more sale invoices passed as a comma-separated list.
' It normalizes the invoice numbers and rebuilds the temp3 table with one tax-summary row per
' invoice. It then composes seven SQL queries: master joined to temp3, detail joined to pivoted
' variety quantities and temp4, party, product, stock, company and copy master. The result of each
' query is bound by position to the report's tables. After the modal preview closes, an
' Sk_TempReport.rpt file, if one exists, is copied over the named report and deleted.
Imports ADODB

Partial Module asModSaleInvoicePrint
    ''' <summary>
    ''' P_Invno is ByRef and is overwritten with the normalized list, so the caller's variable
    ''' changes. A single connection, mcn, serves every query and is closed only after the preview
    ''' closes.
    ''' </summary>
    Public Function SK_RplOutInvPreview(ByRef P_RptName As String, ByRef P_Invno As String, ByRef P_MTable As String, ByRef P_Dtable As String, Optional ByRef NoofCopies As Short = 0)
        ' On Error Resume Next
        Dim mCSq As String = String.Empty
        Dim mCSq1 As String = String.Empty
        Dim mCSq2 As String = String.Empty
        Dim mCSq3 As String = String.Empty
        Dim mCSq4 As String = String.Empty
        Dim mCSq5 As String = String.Empty
        Dim mRs As New ADODB.Recordset
        Dim mCSq8 As String = String.Empty
        Dim mCSq9 As String = String.Empty
        Dim accOnTaxMT, AccNameMT, TaxAmtMT As String, TaxAmt1, AccOnAmt1 As Double, ni, j As Integer
        Dim mcn As New ADODB.Connection
        Dim RsMTax1 As New ADODB.Recordset
        Dim rs12 As ADODB.Recordset()
        Dim AccNameMTmain, accOnTaxMTmain, TaxAmtMTmain As String
        Dim a, b As String()
        Dim GetInvNumbers As String
        Dim inv0 As String

        Dim report As CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim FsoObj As Object
        Dim ReportFrm As New Sk_FrmReport
        Dim PreviewFrm As Sk_FrmReport = ReportFrm
        Dim NoofCopiesjk As Integer
        NoofCopiesjk = NoofCopies
        Dim PCNo As String = "", NoCopies As Integer

        ' Builds a quoted list of copy numbers for the Pcopymaster filter. For example, NoofCopies
        ' = 3 gives "'1','2','3'", and 0 or less gives "'1'".
        If Val(NoofCopiesjk) > 0 Then
            NoCopies = 1
            Do While Val(NoCopies) <= Val(NoofCopiesjk)
                If PCNo = "" Then
                    PCNo = "'" & NoCopies & "'"
                Else
                    PCNo = PCNo & "," & "'" & NoCopies & "'"
                End If
                NoCopies = NoCopies + 1
            Loop
        Else
            PCNo = "'1'"

        End If
        mcn.Open(ConnectionString)

        PreviewFrm.Text = "Print Preview"
        GetInvNumbers = P_Invno
        ' Val strips leading zeros and stops at the first non-numeric character, so "0012,15"
        ' becomes "12,15" and a non-numeric entry becomes 0. The invariant culture keeps the
        ' decimal point independent of locale, because this list is pasted unquoted into the
        ' numeric IN (...) clauses below.
        a = Split(GetInvNumbers, ",")
        For ni = LBound(a) To UBound(a)
            If inv0 = "" Then
                inv0 = Val(a(ni)).ToString(System.Globalization.CultureInfo.InvariantCulture)
            Else
                inv0 = inv0 & "," & Val(a(ni)).ToString(System.Globalization.CultureInfo.InvariantCulture)
            End If
        Next
        P_Invno = inv0

        If RsMTax1.State = 1 Then RsMTax1.Close()
        ' Opening a DELETE statement executes it, so temp3 is emptied before each invoice's
        ' summary row is added.
        RsMTax1.Open("delete from temp3", mcn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        For ni = LBound(a) To UBound(a)
            ' Called for each raw invoice entry before that invoice's type 14 rows are read from
            ' Invtaxdetail.
            SK_InvTaxDetail(a(ni), mcn, 14, 0, "")
            If RsMTax1.State = 1 Then RsMTax1.Close()
            ' Single quotes are doubled so the invoice text stays inside the string literal.
            RsMTax1.Open("Select * From Invtaxdetail Where Invno = '" & Replace(a(ni), "'", "''") & "' And Val(Type) = '14'", mcn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            j = RsMTax1.RecordCount
            AccNameMTmain = ""
            accOnTaxMTmain = ""
            TaxAmtMTmain = ""
            AccOnAmt1 = 0
            TaxAmt1 = 0
            ' Each tax row adds one line to three Chr(13)-separated strings, so the report can
            ' stack name, taxable amount and tax in single fields. An empty name becomes "BLANK"
            ' and empty amounts become "0.00". For example, rows with TaxOnAmt 100 and 50.5 give
            ' "100.00" CR "50.50", and AccOnAmt1 = 150.5.
            Do While Not RsMTax1.EOF
                If RsMTax1("Accountname").Value.ToString <> "" Then
                    AccNameMT = RsMTax1("Accountname").Value
                Else
                    AccNameMT = "BLANK"
                End If
                If RsMTax1("TaxOnAmt").Value.ToString <> "" Then
                    accOnTaxMT = Format(RsMTax1("TaxOnAmt").Value, "########0.00")
                Else
                    accOnTaxMT = "0.00"
                End If
                If RsMTax1("TaxAmt").Value.ToString <> "" Then
                    TaxAmtMT = Format(RsMTax1("TaxAmt").Value, "########0.00")
                Else
                    TaxAmtMT = "0.00"
                End If
                If AccNameMTmain = "" Then
                    AccNameMTmain = AccNameMT
                Else
                    AccNameMTmain = AccNameMTmain & Chr(13) & AccNameMT
                End If
                If accOnTaxMTmain = "" Then
                    accOnTaxMTmain = accOnTaxMT
                Else
                    accOnTaxMTmain = accOnTaxMTmain & Chr(13) & accOnTaxMT
                End If
                If TaxAmtMTmain = "" Then
                    TaxAmtMTmain = TaxAmtMT
                Else
                    TaxAmtMTmain = TaxAmtMTmain & Chr(13) & TaxAmtMT
                End If
                ' The totals are summed from the formatted strings, so each addend is already
                ' rounded to two decimals.
                AccOnAmt1 = Val(AccOnAmt1) + CDbl(accOnTaxMT)
                TaxAmt1 = Val(TaxAmt1) + CDbl(TaxAmtMT)
                RsMTax1.MoveNext()
            Loop
            If RsMTax1.State = 1 Then RsMTax1.Close()
            ' temp3 is reopened with optimistic locking so a row can be added. One row is written
            ' per invoice even when it has no tax rows, and then its fields are empty strings and
            ' zero totals.
            RsMTax1.Open("select * from temp3", mcn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic)
            RsMTax1.AddNew()
            ' caseqty holds the raw, unnormalized invoice entry and serves as the join key to
            ' P_MTable.invno in the master query.
            RsMTax1("caseqty").Value = a(ni)
            RsMTax1("AccName").Value = AccNameMTmain
            RsMTax1("AccOnAmt").Value = accOnTaxMTmain
            RsMTax1("AccTax").Value = TaxAmtMTmain
            ' The format keeps at least two and at most four decimals. For example, 150.5 is
            ' stored as "150.50".
            RsMTax1("TotalOnTaxAmt").Value = Format(Val(AccOnAmt1), "########0.00##")
            RsMTax1("TotalTaxAmt").Value = Format(Val(TaxAmt1), "########0.00##")
            RsMTax1.UpdateBatch(AffectEnum.adAffectCurrent)
        Next

        ' A left join keeps invoices that have no temp3 match. The WHERE clause uses the
        ' normalized numeric list.
        mCSq = "SELECT " & P_MTable & ".*,TEMP3.Accname As Accname ,temp3.AccOnAmt As AccOnAmt, temp3.AccTax As AccTax,temp3.TotalOnTaxAmt As TotalOnTaxAmt,temp3.TotalTaxAmt As TotalTaxAmt FROM " & P_MTable & " left join temp3 on " & P_MTable & ".invno=temp3.caseqty WHERE " & P_MTable & ".invno in (" & P_Invno & ")"
        ' Called with the normalized list before the detail query, which joins temp4, is built.
        RG_PrepareTaxCalProductWise(P_Invno, 14, 0, "")

        ' Pivots the OutDetailVariety quantity columns [1] to [15] into three groups by QFR. Q or
        ' NULL goes to A, F goes to B and R goes to C, and the other groups are zero-filled so the
        ' Union All branches line up. The sums per invoice, pno1, batchno, productPos and EntType
        ' then give UV1-15, FUV1-15 and RUV1-15 on one row. For example, an F row with [2] = 4
        ' adds 4 to FUV2.
        mCSq1 = "SELECT invno, pno1, batchno, productPos,EntType, SUM(A) AS UV1, SUM(A1) AS UV2, SUM(A2) AS UV3, SUM(A3) AS UV4, SUM(A4) AS UV5, SUM(A5) AS UV6, SUM(A6) AS UV7, " & _
            "SUM(A7)AS UV8, SUM(A8) AS UV9, SUM(A9) AS UV10, SUM(A10) AS UV11, SUM(A11) AS UV12, SUM(A12) AS UV13, SUM(A13) AS UV14, SUM(A14) AS UV15, SUM(B) AS FUV1,SUM(B1) AS FUV2, " & _
            "SUM(B2) AS FUV3, SUM(B3) AS FUV4, SUM(B4) AS FUV5, SUM(B5) AS FUV6, SUM(B6) AS FUV7, SUM(B7) AS FUV8, SUM(B8) AS FUV9, SUM(B9)AS FUV10, SUM(B10) AS FUV11, SUM(B11) AS FUV12, " & _
            "SUM(B12) AS FUV13, SUM(B13) AS FUV14, SUM(B14) AS FUV15, SUM(C) AS RUV1, SUM(C1) AS RUV2, SUM(C2)AS RUV3, SUM(C3) AS RUV4, SUM(C4) AS RUV5, SUM(C5) AS RUV6, " & _
            "SUM(C6) AS RUV7, SUM(C7) AS RUV8, SUM(C8) AS RUV9, SUM(C9) AS RUV10, SUM(C10)AS RUV11, SUM(C11) AS RUV12, SUM(C12) AS RUV13, SUM(C13) AS RUV14, SUM(C14) AS RUV15 " & _
            "FROM (SELECT  invno, pno1, batchno, productPos,EntType, [1] AS A, [2] AS A1, [3] AS A2, [4] AS A3, [5] AS A4, [6] AS A5, [7] AS A6, [8] AS A7, [9] AS A8, [10] AS A9, [11] AS A10," & _
            "[12] AS A11, [13] AS A12, [14] AS A13, [15] AS A14, 0 AS B, 0 AS B1, 0 AS B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, 0 AS B7, 0 AS B8, 0 AS B9, 0 AS B10,0 AS B11, 0 AS B12, 0 AS B13, 0 AS B14, 0 AS C, " & _
            "0 AS C1, 0 AS C2, 0 AS C3, 0 AS C4, 0 AS C5, 0 AS C6, 0 AS C7, 0 AS C8, 0 AS C9, 0 AS C10, 0 AS C11, 0 AS C12, 0 AS C13, 0 AS C14 From OutDetailVariety " & _
            "WHERE IIF(OutDetailVariety.QFR IS NULL,'Q',OutDetailVariety.QFR) = ('Q') AND (Val(invno) IN (" & P_Invno & "))Union All " & _
            "SELECT invno, pno1, batchno, productPos,EntType, 0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, 0 AS A6, 0 AS A7, 0 AS A8, 0 AS A9, 0 AS A10, 0 AS A11, 0 AS A12," & _
            "0 AS A13, 0 AS A14, [1] AS B, [2] AS B1, [3] AS B2, [4] AS B3, [5] AS B4, [6] AS B5, [7] AS B6, [8] AS B7, [9] AS B8, [10] AS B9, [11] AS B10, [12] AS B11, [13] AS B12, [14] AS B13, " & _
            "[15] AS B14, 0 AS C, 0 AS C1, 0 AS C2, 0 AS C3, 0 AS C4, 0 AS C5, 0 AS C6, 0 AS C7, 0 AS C8, 0 AS C9, 0 AS C10, 0 AS C11,0 AS C12, 0 AS C13, 0 AS C14 FROM OutDetailVariety " & _
            "OutDetailVariety_2 WHERE (QFR = 'F') AND (Val(invno) IN (" & P_Invno & ")) Union All SELECT invno, pno1, batchno, productPos,EntType, 0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, " & _
            "0 AS A4, 0 AS A5, 0 AS A6, 0 AS A7, 0 AS A8, 0 AS A9, 0 AS A10, 0 AS A11, 0 AS A12,0 AS A13, 0 AS A14, 0 AS B, 0 AS B1, 0 AS B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, 0 AS B7, " & _
            "0 AS B8, 0 AS B9, 0 AS B10, 0 AS B11, 0 AS B12, 0 AS B13,0 AS B14, [1] AS C, [2] AS C1, [3] AS C2, [4] AS C3, [5] AS C4, [6] AS C5, [7] AS C6, [8] AS C7, [9] AS C8, [10] AS C9, " & _
            "[11] AS C10, [12] AS C11, [13] AS C12,[14] AS C13, [15] AS C14 " & _
            "FROM OutDetailVariety OutDetailVariety_1 WHERE (QFR = 'R') AND (Val(invno) IN (" & P_Invno & "))) " & _
            "derivedtbl_1 GROUP BY invno, pno1, batchno, productPos,EntType"

        ' Detail rows from replaceoutdetail are matched to the pivot on product position, batch,
        ' pno1 and numeric invoice, and to temp4 on AutoInc, batch, pno1 and invoice. The IIF
        ' treats a missing pivot match as EntType 3501, so unmatched detail rows are kept and only
        ' matched rows of another EntType are dropped.
        mCSq8 = "SELECT replaceoutdetail.*,temp4.string1,temp4.string2,temp4.string3,temp4.string4,temp4.string5," & _
            "temp4.double1,temp4.string6,  AA.UV1 As UV1, AA.UV2 As UV2, AA.UV3 As UV3,AA.UV4 As UV4,AA.UV5 As UV5,AA.UV6 As UV6," & _
            "AA.UV7 As UV7,AA.UV8 As UV8,AA.UV9 As UV9,AA.UV10 As UV10,  AA.UV11 As UV11,AA.UV12 As UV12,AA.UV13 As UV13,AA.UV14 As UV14,AA.UV15 As UV15," & _
            "AA.FUV1 As FUV1,AA.FUV2 As FUV2,AA.FUV3 As FUV3,AA.FUV4 As FUV4,AA.FUV5 As FUV5,  AA.FUV6 As FUV6,AA.FUV7 As FUV7," & _
            "AA.FUV8 As FUV8,AA.FUV9 As FUV9,AA.FUV10 As FUV10,AA.FUV11 As FUV11,AA.FUV12 As FUV12,AA.FUV13 As FUV13,AA.FUV14 As FUV14,AA.FUV15 As FUV15," & _
            "  AA.RUV1 As RUV1,AA.RUV2 As RUV2,AA.RUV3 As RUV3,AA.RUV4 As RUV4,AA.RUV5 As RUV5,AA.RUV6 As RUV6,AA.RUV7 As RUV7,AA.RUV8 As RUV8,AA.RUV9 As RUV9," & _
            "AA.RUV10 As RUV10, AA.RUV11 As RUV11,AA.RUV12 As RUV12,AA.RUV13 As RUV13,AA.RUV14 As RUV14,AA.RUV15 As RUV15 from (replaceoutdetail" & _
            " LEFT JOIN (" & mCSq1 & ") AS AA ON (replaceoutdetail.productPos=AA.productPos)  AND (replaceoutdetail.batchno=AA.batchno)" & _
            " AND (replaceoutdetail.pno1=AA.pno1) AND (replaceoutdetail.invno=Val(AA.INVNO))) LEFT JOIN temp4 ON (replaceoutdetail.AutoInc = temp4.double3) AND (replaceoutdetail.batchno = temp4.string4) AND (replaceoutdetail.pno1 = temp4.double2) and " & _
            " (replaceoutdetail.invno = val( temp4.invno)) " & _
            "Where Ltrim(Rtrim(replaceoutdetail.invno)) in (" & LTrim(RTrim(P_Invno)) & ") AND IIF(AA.EntType IS NOT NULL,AA.EntType,3501)=(3501)"
        mRs.Open(mCSq8, mcn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        mCSq9 = "Select * From Party"
        mCSq5 = "Select * From Product"
        mCSq4 = "Select * From Stock"
        mCSq3 = "Select * From Company"
        ' Selects the copy-master rows whose numbers appear in PCNo, from 1 up to the requested
        ' copy count.
        mCSq2 = "Select * From Pcopymaster Where Val(Pcopyno) In (" & PCNo & ")"

        ' The order of this chain fixes which recordset feeds which report table: master, detail,
        ' party, product, stock, company, copy master. The split relies on no query containing
        ' "::".
        mCSq = mCSq & "::" & mCSq8 & "::" & mCSq9 & "::" & mCSq5 & "::" & mCSq4 & "::" & mCSq3 & "::" & mCSq2

        b = Split(mCSq, "::")
        ' Gives one recordset slot per query, seven in all.
        ReDim rs12(UBound(b))

        For ni = 0 To UBound(b)
            rs12(ni) = New ADODB.Recordset
            rs12(ni).Open(b(ni), mcn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        Next
        report = Nothing
        report = New CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim str As String = WArea & "\" & P_RptName
        report.FileName = str

        ' Binding is by index, so the report file must list its tables in the query order above
        ' and have no more than seven.
        For ni = 1 To report.Database.Tables.Count
            report.Database.Tables(ni - 1).SetDataSource(rs12(ni - 1))
        Next
        report.VerifyDatabase()
        report.Refresh()
        report.PrintOptions.PaperSize = CrystalDecisions.Shared.PaperSize.PaperA4
        Dim margins As CrystalDecisions.Shared.PageMargins = report.PrintOptions.PageMargins
        ' Setting the right margin to the left margin makes the horizontal margins symmetric on
        ' A4.
        margins.rightMargin = margins.leftMargin
        report.PrintOptions.ApplyPageMargins(margins)
        report.PrintOptions.PrinterName = PrinterNamejk

        PreviewFrm.Sk_CViewer.ReportSource = report
        PreviewFrm.Sk_CViewer.Zoom(100)
        ' ShowDialog blocks until the viewer closes, so the report and connection are released
        ' only after the user finishes the preview.
        PreviewFrm.ShowDialog()
        report.Close()
        mcn.Close()
        report.Dispose()

        Dim TempRptName As String
        TempRptName = "Sk_TempReport.rpt"
        ' When a temporary report file exists, it replaces the named report in WArea and is then
        ' deleted.
        If Sk_FileExists(TempRptName) = True Then
            FsoObj = CreateObject("Scripting.FilesystemObject")
            Dim deleteReportFilePath As String
            Dim DestReportFilePath As String
            deleteReportFilePath = WArea & "\Sk_TempReport.rpt"
            DestReportFilePath = WArea & "\" & P_RptName
            FsoObj.CopyFile(deleteReportFilePath, DestReportFilePath)
            FsoObj.DeleteFile(deleteReportFilePath)
        End If
        ' The viewer form is closed last, after the report it displayed has been disposed.
        PreviewFrm = Nothing
        ReportFrm.Close()

    End Function
End Module
