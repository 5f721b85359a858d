' Builds and shows or exports a Crystal Reports debit note for one or more invoice numbers. It
' first writes one summary row per invoice into temp3, holding the tax-account lines and the
' bill-adjustment figures. It then stamps Sizedata rows with detail positions and rebuilds product
' component names. Next it opens ADO recordsets for the master and detail queries and the lookup
' tables, and binds them by position to the report's eight tables. Print options are applied
' before the report is previewed in Sk_FrmReport or exported and opened. temp3, Sizedata and
' product.compdetail are shared database state that the report queries read back.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports CI = ADODB

Partial Module asModSaleInvoicePrint

    ''' <summary>
    ''' P_Invno is a comma-separated list of invoice numbers; ByRef matters because it is rewritten
    ''' into a quoted SQL list that the caller sees afterwards. P_Type 0 previews, any other value
    ''' is passed to Sk_ExportCrystalReport.
    ''' </summary>
    Public Function SK_DebitInvoicePreview(ByRef P_RptName As String, ByRef P_Invno As String, ByRef P_MTable As String, ByRef P_Dtable As String, Optional ByRef P_Type As Integer = 0, Optional ByRef P_PrtSetup As Integer = 0, Optional ByRef P_Papersize As Integer = 0, Optional ByRef P_Height As Integer = 0, Optional ByRef P_Width As Integer = 0, Optional ByRef P_Orientation As Integer = 0, Optional ByRef P_Top As Integer = 0, Optional ByRef P_Bottom As Integer = 0, Optional ByRef P_Left As Integer = 0, Optional ByRef P_Right As Integer = 0, Optional ByRef NoofCopies As Short = 0)
        ' Every failing statement is skipped and execution continues with the next one, so this
        ' function never raises to its caller and later steps may run against recordsets that
        ' never opened.
        On Error Resume Next
        Dim FsoObj As Object
        Dim FileName1, FileName2 As String
        Dim Rs, Rs3, Rs4, Rs5, Rs6, Rs7, Rs8, Rs9, Rs1 As CI.Recordset
        Dim sqlstr1, sqlstr2 As String
        Dim MyRpt As CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim T1, T2, T3, T4, T5, T6, T7, T8 As CrystalDecisions.CrystalReports.Engine.Table
        Dim J, m As Integer
        Dim Rptpath, R1, R2, R3 As String
        Dim PrintAccname, PrintOnAmt, PrintTaxAmt As String
        Dim TotTaxOnAmt, TotTaxAmt As Double
        Dim TaxRowCnt As Integer
        Dim LTaxType As String
        Dim PrtStr As String
        Dim NoofCopiesVal As Integer
        Dim ArrCopys As String
        Dim ICopy As Integer
        Dim ReportForm As New Sk_FrmReport
        Dim FrmPreview As Sk_FrmReport = ReportForm
        NoofCopiesVal = NoofCopies

        ' Builds the quoted copy-number list for the Pcopymaster filter, e.g. NoofCopies 3 gives
        ' '1','2','3'; zero or less falls back to '1'.
        ArrCopys = ""
        If Val(NoofCopiesVal) > 0 Then
            ICopy = 1
            Do Until (Val(ICopy) > Val(NoofCopiesVal))
                If ArrCopys = "" Then
                    ArrCopys = "'" & ICopy & "'"
                Else
                    ArrCopys = ArrCopys & "," & "'" & ICopy & "'"
                End If
                ICopy = ICopy + 1
            Loop
        Else
            ArrCopys = "'" & "1" & "'"
        End If


        Dim cn As CI.Connection = New CI.Connection
        Rs = New CI.Recordset
        Rs3 = New CI.Recordset
        Rs4 = New CI.Recordset
        Rs5 = New CI.Recordset
        Rs6 = New CI.Recordset
        Rs7 = New CI.Recordset
        Rs8 = New CI.Recordset
        Rs9 = New CI.Recordset
        Rs1 = New CI.Recordset
        ' A single connection serves every recordset and action query below and is closed only at
        ' the end.
        cn.Open((ConnectionString))

        FrmPreview.Text = "Print Preview"
        ' Only Invtaxdetail rows whose Val(Type) matches this value are gathered into temp3.
        LTaxType = "6"


        Dim ArrInvno As String = P_Invno
        Dim arrItems() As String = Split(ArrInvno, ",")
        Dim arrStr As String
        Dim k As Integer
        ' Quotes each invoice number and doubles embedded apostrophes, e.g. D1,D'2 becomes
        ' 'D1','D''2', so the result can go straight into IN (...) clauses.
        For k = LBound(arrItems) To UBound(arrItems)
            If arrStr = "" Then
                arrStr = "'" & Replace(arrItems(k), "'", "''") & "'"
            Else
                arrStr = arrStr & "," & "'" & Replace(arrItems(k), "'", "''") & "'"
            End If
        Next

        P_Invno = arrStr

        If Rs.State = 1 Then Rs.Close()
        ' temp3 is emptied once before the loop, so it ends up with exactly one row per listed
        ' invoice from this call.
        Rs.Open("delete from temp3", cn, 3, -1)
        For k = LBound(arrItems) To UBound(arrItems)
            ' Called per invoice before Invtaxdetail is read below, so the tax rows it prepares
            ' are in place for the query that follows.
            SK_InvTaxDetail(arrItems(k), cn, 6, 0, "")
            Dim BillAdjno, BillAdjDate, BillGross, AdjAmt, BilAdjbal, AdjBillSno As String
            Dim AdjBillSDate As String
            BillAdjno = "" : BillAdjDate = "" : BillGross = "" : AdjAmt = "" : BilAdjbal = "" : AdjBillSno = "" : AdjBillSDate = ""
            ' The adjustment values come back through the ByRef string arguments, which were reset
            ' just above so that one invoice's values never carry into the next.
            Sk_BillAdjustmentDetail(arrItems(k), 8, cn, BillAdjno, BillAdjDate, BillGross, AdjAmt, BilAdjbal, AdjBillSno, AdjBillSDate)
            If Rs.State = 1 Then Rs.Close()
            ' Static cursor (3) so RecordCount and forward iteration work; arrItems(k) is
            ' re-escaped here because the raw, unquoted value is used.
            Rs.Open("Select * From Invtaxdetail Where Invno = '" & Replace(arrItems(k), "'", "''") & "' And Val(Type) = '" & LTaxType & "'", cn, 3, -1)
            TaxRowCnt = Rs.RecordCount
            PrintAccname = ""
            PrintOnAmt = ""
            PrintTaxAmt = ""
            TotTaxOnAmt = 0 : TotTaxAmt = 0
            Do While Rs.EOF = False
                ' A Null field's ToString yields an empty string, so missing names print as BLANK
                ' and missing amounts as 0.00.
                If Rs.Fields("Accountname").Value.ToString <> "" Then
                    R1 = Rs.Fields("Accountname").Value
                Else
                    R1 = "BLANK"
                End If
                If Rs.Fields("TaxOnAmt").Value.ToString <> "" Then
                    R2 = Format(Rs.Fields("TaxOnAmt").Value, "########0.00")
                Else
                    R2 = "0.00"
                End If
                If Rs.Fields("TaxAmt").Value.ToString <> "" Then
                    R3 = Format(Rs.Fields("TaxAmt").Value, "########0.00")
                Else
                    R3 = "0.00"
                End If
                ' Rows are joined with carriage returns so the three strings print as aligned
                ' multi-line columns, one line per tax account.
                If PrintAccname = "" Then
                    PrintAccname = R1
                Else
                    PrintAccname = PrintAccname & Chr(13) & R1
                End If
                If PrintOnAmt = "" Then
                    PrintOnAmt = R2
                Else
                    PrintOnAmt = PrintOnAmt & Chr(13) & R2
                End If
                If PrintTaxAmt = "" Then
                    PrintTaxAmt = R3
                Else
                    PrintTaxAmt = PrintTaxAmt & Chr(13) & R3
                End If
                ' Sums the already formatted values, e.g. TaxOnAmt 100 and 50.5 give PrintOnAmt
                ' "100.00" CR "50.50" and TotTaxOnAmt 150.5.
                TotTaxOnAmt = Val(TotTaxOnAmt) + CDbl(R2)
                TotTaxAmt = Val(TotTaxAmt) + CDbl(R3)
                Rs.MoveNext()
            Loop

            If Rs.State = 1 Then Rs.Close()
            ' Optimistic lock (3) is needed here because this recordset is written with AddNew and
            ' UpdateBatch.
            Rs.Open("select * from temp3", cn, 3, 3)
            Rs.AddNew()
            Rs.Fields("InvNo").Value = arrItems(k)
            Rs.Fields("AccName").Value = PrintAccname
            Rs.Fields("AccOnAmt").Value = PrintOnAmt
            Rs.Fields("AccTax").Value = PrintTaxAmt
            ' The format keeps at least two and at most four decimals, so 150.5 is stored as
            ' 150.50.
            Rs.Fields("TotalOnTaxAmt").Value = Format(Val(TotTaxOnAmt), "########0.00##")
            Rs.Fields("TotalTaxAmt").Value = Format(Val(TotTaxAmt), "########0.00##")
            Rs.Fields("AdjBillno").Value = BillAdjno
            ' An empty adjustment date is stored as Null rather than an empty string.
            If BillAdjDate <> "" Then Rs.Fields("AdjBillDate").Value = BillAdjDate Else Rs.Fields("AdjBillDate").Value = System.DBNull.Value
            Rs.Fields("AdjBillGross").Value = BillGross
            Rs.Fields("AdjAmt").Value = AdjAmt
            Rs.Fields("AdjBalance").Value = BilAdjbal
            Rs.Fields("AdjBillSno").Value = AdjBillSno
            Rs.Fields("AdjBillSDate").Value = AdjBillSDate
            Rs.UpdateBatch()
        Next

        If Rs.State = 1 Then Rs.Close()
        MyRpt = Nothing
        MyRpt = New CrystalDecisions.CrystalReports.Engine.ReportDocument
        ' The report template is loaded from the working area folder by the name the caller
        ' passes.
        Rptpath = WArea & "\" & P_RptName
        MyRpt.FileName = Rptpath

        ' The tables are taken by index, so the report's table order must match the bindings
        ' further down: master, detail, party, product, stock, company, copies, sizes.
        T1 = MyRpt.Database.Tables(0)
        T2 = MyRpt.Database.Tables(1)
        T3 = MyRpt.Database.Tables(2)
        T4 = MyRpt.Database.Tables(3)
        T5 = MyRpt.Database.Tables(4)
        T6 = MyRpt.Database.Tables(5)
        T7 = MyRpt.Database.Tables(6)
        T8 = MyRpt.Database.Tables(7)
        Dim InvType1 As String
        InvType1 = "Debit"
        ' Pairs Sizedata rows with detail rows by position: both sides are sorted by Pno1 and
        ' Batchno, so the third Sizedata row (m = 2) gets the AutoInc of the third detail row.
        Rs6.Open("Select * From Sizedata Where recordof = '" & InvType1 & "' And Rno in( " & P_Invno & ") Order By Pno1,Batchno,Autono", cn, 3, 2)
        m = 0
        Do While Rs6.EOF = False
            ' The detail query is reopened for every Sizedata row and scanned from the top to
            ' index m; if Sizedata has more rows than the detail table, the extra rows keep their
            ' old RecPos.
            Rs4.Open("Select * From " & P_Dtable & " Where Creditno in (" & P_Invno & ") Order By Pno1,Batchno,AutoInc", cn, 3, -1)
            J = 0
            Do While Rs4.EOF = False
                If Val(J) = Val(m) Then
                    Rs6.Fields("RecPos").Value = Rs4.Fields("AutoInc").Value
                    Exit Do
                End If
                J = J + 1
                Rs4.MoveNext()
            Loop
            Rs4.Close()
            m = m + 1
            Rs6.UpdateBatch()
            Rs6.UpdateBatch()
            Rs6.MoveNext()
        Loop
        Rs6.Close()

        ' Master query: the invoice header plus party geography (district, area, state), the
        ' msr/asm/rsm/dsm chain and the temp3 summary written above, all left-joined so a missing
        ' link keeps the header row.
        sqlstr1 = "SELECT " & P_MTable & ".*," &
            "temp3.Accname As Accname ," &
            "temp3.AccOnAmt As AccOnAmt," &
            "temp3.AccTax As AccTax," &
            "temp3.TotalOnTaxAmt As TotalOnTaxAmt," &
            "temp3.TotalTaxAmt As TotalTaxAmt, " &
            "district.districtname As districtname, " &
            "area.areaname As areaname, " &
            "state.statename As statename, " &
            "msr.msrname As msrname, " &
            "asm.asmname As asmname, " &
            "rsm.rsmname As rsmname, " &
            "dsm.dsmname As dsmname," &
            "temp3.AdjBillno As AdjBillno, " &
            "temp3.AdjBillDate As AdjBillDate," &
            "temp3.AdjBillGross As AdjBillGross," &
            "temp3.AdjAmt As AdjAmt," &
            "temp3.AdjBalance As AdjBalance," &
            "temp3.AdjBillSno As AdjBillSno," &
            "temp3.AdjBillSDate As AdjBillSDate " &
            " FROM (((((" & P_MTable & " LEFT JOIN party ON " & P_MTable & ".pcode = party.pcode)" &
            " LEFT JOIN (msr LEFT JOIN (asm LEFT JOIN (rsm LEFT JOIN dsm ON rsm.dsmno = dsm.dsmno) ON asm.rsmno = rsm.rsmno) ON msr.asmno = asm.asmno)" &
            " ON party.msrno = msr.msrno) LEFT JOIN district ON party.partydistrict = district.districtno) LEFT JOIN area ON district.areano = area.areano) LEFT JOIN state ON area.stateno = state.stateno)" &
            "left join temp3 on temp3.invno=debit.Creditno" &
            " Where " & P_MTable & ".Creditno in(" & P_Invno & ")"

        ' Correlated subquery counting this call's detail rows for the outer product, used to
        ' limit the updates below to products on these invoices.
        sqlstr2 = "Select Count(" & P_Dtable & ".Pno1) From " & P_Dtable & " Where " & P_Dtable & ".Pno1 = Product.Pno1 And " & P_Dtable & ".Creditno in (" & P_Invno & ")"

        ' Clears compdetail first so the append step below starts fresh instead of adding to names
        ' left by an earlier run.
        Rs6.Open("UPDATE product INNER JOIN (prodcompdetail INNER JOIN [comp] ON prodcompdetail.compno = [comp].compno) ON product.pno1 = prodcompdetail.pno SET product.compdetail = null Where iif((" & sqlstr2 & ") Is Not Null,(" & sqlstr2 & "),0) > (0)", cn, 2, 2)
        ' Appends each linked component name separated by ' + ', so a product with components X
        ' and Y becomes "X + Y".
        Rs6.Open("UPDATE product INNER JOIN (prodcompdetail INNER JOIN [comp] ON prodcompdetail.compno = [comp].compno) ON product.pno1 = prodcompdetail.pno SET product.compdetail = iif(product.compdetail Is Not Null,product.compdetail + ' + ' + [comp].compname,[comp].compname) Where iif((" & sqlstr2 & ") Is Not Null,(" & sqlstr2 & "),0) > (0)", cn, 2, 2)

        Rs.Open(sqlstr1, cn, 3, -1)
        ' Runs after the master recordset is open and before the detail query that joins temp4 is
        ' opened.
        RG_PrepareTaxCalProductWise(P_Invno, 5, 0, "")

        Dim UvStr As String


        ' Pivots OutDetailVariety columns [1]..[15] into three groups by QFR: Q or Null go to UV,
        ' F to FUV, R to RUV, with zeros elsewhere, then sums per invoice, product, batch,
        ' position and EntType. For example, a Q row with [1]=4 and an F row with [1]=2 for one
        ' key give UV1 4, FUV1 2 and RUV1 0.
        UvStr = "SELECT invno, pno1, batchno, productPos,EntType, SUM(A) AS UV1, SUM(A1) AS UV2, SUM(A2) AS UV3, SUM(A3) AS UV4, SUM(A4) AS UV5, " &
                        "SUM(A5) AS UV6, SUM(A6) AS UV7, " &
                        "SUM(A7)AS UV8, SUM(A8) AS UV9, SUM(A9) AS UV10, SUM(A10) AS UV11, " &
                        "SUM(A11) AS UV12, SUM(A12) AS UV13, SUM(A13) AS UV14, SUM(A14) AS UV15, " &
                        "SUM(B) AS FUV1,SUM(B1) AS FUV2, " &
                        "SUM(B2) AS FUV3, SUM(B3) AS FUV4, SUM(B4) AS FUV5, SUM(B5) AS FUV6, " &
                        "SUM(B6) AS FUV7, SUM(B7) AS FUV8, SUM(B8) AS FUV9, SUM(B9)AS FUV10, " &
                        "SUM(B10) AS FUV11, SUM(B11) AS FUV12, SUM(B12) AS FUV13, SUM(B13) AS FUV14, " &
                        "SUM(B14) AS FUV15, SUM(C) AS RUV1, SUM(C1) AS RUV2, SUM(C2)AS RUV3, " &
                        "SUM(C3) AS RUV4, SUM(C4) AS RUV5, SUM(C5) AS RUV6, SUM(C6) AS RUV7, " &
                        "SUM(C7) AS RUV8, SUM(C8) AS RUV9, SUM(C9) AS RUV10, SUM(C10)AS RUV11, " &
                        "SUM(C11) AS RUV12, SUM(C12) AS RUV13, SUM(C13) AS RUV14, SUM(C14) AS RUV15 " &
                        "FROM (SELECT  invno, pno1, batchno, productPos,EntType, [1] AS A, [2] AS A1, [3] AS A2, [4] AS A3, [5] AS A4, [6] AS A5, [7] AS A6, [8] AS A7, [9] AS A8, [10] AS A9, [11] AS A10," &
                            "[12] AS A11, [13] AS A12, [14] AS A13, [15] AS A14," &
                            " 0 AS B, 0 AS B1, 0 AS B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, 0 AS B7, 0 AS B8, 0 AS B9, 0 AS B10," &
                            "0 AS B11, 0 AS B12, 0 AS B13, 0 AS B14, 0 AS C, 0 AS C1, 0 AS C2, 0 AS C3, 0 AS C4, 0 AS C5, 0 AS C6, " &
                            "0 AS C7, 0 AS C8, 0 AS C9, 0 AS C10, 0 AS C11, 0 AS C12, 0 AS C13, 0 AS C14 " &
                            "From OutDetailVariety WHERE " &
                            "IIF(OutDetailVariety.QFR IS NULL,'Q',OutDetailVariety.QFR) = ('Q') AND (invno IN (" & P_Invno & "))" &
                            "Union All " &
                            "SELECT invno, pno1, batchno, productPos,EntType, 0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, 0 AS A6, 0 AS A7, 0 AS A8, 0 AS A9, 0 AS A10, " &
                            "0 AS A11, 0 AS A12,0 AS A13, 0 AS A14, " &
                            "[1] AS B, [2] AS B1, [3] AS B2, [4] AS B3, [5] AS B4, [6] AS B5, [7] AS B6, [8] AS B7, [9] AS B8, [10] AS B9, [11] AS B10, [12] AS B11, [13] AS B12, [14] AS B13, [15] AS B14, " &
                            "0 AS C, 0 AS C1, 0 AS C2, 0 AS C3, 0 AS C4, 0 AS C5, 0 AS C6, 0 AS C7, 0 AS C8, 0 AS C9, 0 AS C10, 0 AS C11," &
                            "0 AS C12, 0 AS C13, 0 AS C14 " &
                            "FROM OutDetailVariety OutDetailVariety_2 WHERE (QFR = 'F') AND (invno IN (" & P_Invno & ")) " &
                            "Union All " &
                            "SELECT invno, pno1, batchno, productPos,EntType, 0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, 0 AS A6, 0 AS A7, 0 AS A8, 0 AS A9, 0 AS A10, " &
                            "0 AS A11, 0 AS A12,0 AS A13, 0 AS A14, " &
                            "0 AS B, 0 AS B1, 0 AS B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, 0 AS B7, 0 AS B8, 0 AS B9, 0 AS B10, 0 AS B11, 0 AS B12, 0 AS B13,0 AS B14, " &
                            "[1] AS C, [2] AS C1, [3] AS C2, [4] AS C3, [5] AS C4, [6] AS C5, [7] AS C6, [8] AS C7, [9] AS C8, [10] AS C9, [11] AS C10, [12] AS C11, " &
                            "[13] AS C12,[14] AS C13, [15] AS C14 " &
                            "FROM OutDetailVariety OutDetailVariety_1 WHERE (QFR = 'R') AND (invno IN (" & P_Invno & "))" &
                            ") derivedtbl_1 GROUP BY invno, pno1, batchno, productPos,EntType"

        ' Detail query: each detail line with its variety totals, tax plan, tax and posting
        ' account names and temp4 values. The IIF filters keep rows with no matching tax plan or
        ' variety row, because the left joins leave those columns Null.
        sqlstr1 = "SELECT " & P_Dtable & ".*, " &
            "taxplan.percent AS Taxpercent, " &
            "taxplan.printname AS TaxPrintname, " &
            " party.pname AS Taxaccountname, party_1.pname AS Postingaccountname," &
            "temp4.string1, temp4.string2, temp4.string3, temp4.double1, " &
            "AA.UV1 As UV1, AA.UV2 As UV2, AA.UV3 As UV3,AA.UV4 As UV4,AA.UV5 As UV5,AA.UV6 As UV6,AA.UV7 As UV7,AA.UV8 As UV8,AA.UV9 As UV9,AA.UV10 As UV10,  " &
            "AA.UV11 As UV11,AA.UV12 As UV12,AA.UV13 As UV13,AA.UV14 As UV14,AA.UV15 As UV15,AA.FUV1 As FUV1,AA.FUV2 As FUV2,AA.FUV3 As FUV3,AA.FUV4 As FUV4,AA.FUV5 As FUV5,  " &
            "AA.FUV6 As FUV6,AA.FUV7 As FUV7,AA.FUV8 As FUV8,AA.FUV9 As FUV9,AA.FUV10 As FUV10,AA.FUV11 As FUV11,AA.FUV12 As FUV12,AA.FUV13 As FUV13,AA.FUV14 As FUV14,AA.FUV15 As FUV15,  " &
            "AA.RUV1 As RUV1,AA.RUV2 As RUV2,AA.RUV3 As RUV3,AA.RUV4 As RUV4,AA.RUV5 As RUV5,AA.RUV6 As RUV6,AA.RUV7 As RUV7,AA.RUV8 As RUV8,AA.RUV9 As RUV9,AA.RUV10 As RUV10, " &
            "AA.RUV11 As RUV11,AA.RUV12 As RUV12,AA.RUV13 As RUV13,AA.RUV14 As RUV14,AA.RUV15 As RUV15 " &
            "FROM ((((" & P_Dtable & " LEFT JOIN (" & UvStr & ") AS AA ON (debitdetail.productPos=AA.productPos) " &
            " AND (debitdetail.batchno=AA.batchno) AND (debitdetail.pno1=AA.pno1) AND (debitdetail.Creditno=AA.INVNO))" &
            " LEFT JOIN taxplan ON " & P_Dtable & ".taxtype = taxplan.taxname)" &
            " LEFT JOIN party ON taxplan.account = party.pcode) " &
            " LEFT JOIN party AS party_1 ON taxplan.taxplanaccount = party_1.pcode)" &
            " LEFT JOIN temp4 ON (debitdetail.Creditno = temp4.InvNo) AND (debitdetail.pno1 = temp4.double2) AND (debitdetail.batchno = temp4.string4) and (debitdetail.autoinc = temp4.double3) " &
            " Where " & P_Dtable & ".Creditno in (" & P_Invno & ")" &
            " And IIF(taxplan.orderby Is Not Null,taxplan.orderby,1) = (1)" &
            " AND IIF(AA.EntType IS NOT NULL,AA.EntType,31301)=(31301)"

        Rs6.Open(sqlstr1, cn, 3, -1)
        ' Party, Product, Stock and Company are loaded whole; the report is left to link them to
        ' the master and detail rows.
        Rs4.Open("Select * From Party", cn, 3, -1)
        Rs5.Open("Select * From Product", cn, 3, -1)
        Rs7.Open("Select * From Stock", cn, 3, -1)
        Rs3.Open("Select * From Company", cn, 3, -1)
        ' One Pcopymaster row per requested copy number, using the list built at the top.
        Rs8.Open("Select * From Pcopymaster Where Val(Pcopyno) In (" & ArrCopys & ")", cn, 3, -1)
        ' All Debit size rows are loaded, not only those for these invoices.
        Rs9.Open("Select * From Sizedata Where recordof = '" & InvType1 & "'", cn, 3, -1)


        ' Each recordset is bound to the report table at the same index taken earlier.
        T1.SetDataSource(Rs)
        T2.SetDataSource(Rs6)
        T3.SetDataSource(Rs4)
        T4.SetDataSource(Rs5)
        T5.SetDataSource(Rs7)
        T6.SetDataSource(Rs3)
        T7.SetDataSource(Rs8)
        T8.SetDataSource(Rs9)


        ' Checks the bound data against the report's table definitions and refreshes the report
        ' before the print options are set.
        MyRpt.VerifyDatabase()
        MyRpt.Refresh()
        MyRpt.PrintOptions.PaperSize = P_Papersize
        ' A paper size of 256 is replaced by 0 after the first assignment.
        If P_Papersize = "256" Then
            MyRpt.PrintOptions.PaperSize = 0
        End If
        ' Orientation changes only for 1 (portrait) or 2 (landscape); any other value keeps the
        ' template's setting.
        If P_Orientation = 1 Then
            MyRpt.PrintOptions.PaperOrientation = CrystalDecisions.Shared.PaperOrientation.Portrait
        End If
        If P_Orientation = 2 Then
            MyRpt.PrintOptions.PaperOrientation = CrystalDecisions.Shared.PaperOrientation.Landscape
        End If
        Dim MyPageMargins As PageMargins
        MyPageMargins = MyRpt.PrintOptions.PageMargins
        ' Only positive margins are converted and replaced; zero keeps the template's margin.
        If P_Top > 0 Then
            MyPageMargins.topMargin = Sk_ConvInchtoPixel(P_Top)
        End If
        If P_Bottom > 0 Then
            MyPageMargins.bottomMargin = Sk_ConvInchtoPixel(P_Bottom)
        End If
        If P_Left > 0 Then
            MyPageMargins.leftMargin = Sk_ConvInchtoPixel(P_Left)
        End If
        If P_Right > 0 Then
            MyPageMargins.rightMargin = Sk_ConvInchtoPixel(P_Right)
        End If
        MyRpt.PrintOptions.ApplyPageMargins(MyPageMargins)
        MyRpt.PrintOptions.PrinterName = PrinterNamejk
        ' Preview is modal, so the cleanup below runs only after the user closes the viewer.
        If P_Type = 0 Then
            FrmPreview.Sk_CViewer.ReportSource = MyRpt
            FrmPreview.Sk_CViewer.Zoom(100)
            FrmPreview.ShowDialog()

        Else
            ' P_Invno is by now the quoted list, so the base name looks like DBT-'D1','D2'.
            FileName1 = "DBT" & "-" & P_Invno
            PrtStr = Sk_ExportCrystalReport(MyRpt, P_Type, FileName1, 1)
            If Trim(PrtStr) <> "" Then
                Dim h1 As Integer
                h1 = ReportForm.Handle.ToInt32
                ' Opens the exported file with its associated program; show command 3 starts that
                ' window maximized.
                ShellExecute(h1, "Open", PrtStr, vbNullString, vbNullString, 3)
            End If
        End If

        ' Every recordset, the connection and the report document are released once the preview is
        ' closed or the export is done.
        Rs.Close()
        Rs6.Close()
        Rs4.Close()
        Rs5.Close()
        Rs7.Close()
        Rs3.Close()
        Rs8.Close()
        Rs9.Close()
        cn.Close()
        MyRpt.Close()
        MyRpt.Dispose()
        ' If a temporary report file is present, it is copied over the template in the working
        ' area and then deleted.
        If Sk_FileExists("Sk_TempReport.rpt") = True Then
            FsoObj = CreateObject("Scripting.FilesystemObject")
            FileName1 = WArea & "\" & "Sk_TempReport.rpt"
            FileName2 = WArea & "\" & P_RptName
            FsoObj.CopyFile(FileName1, FileName2)
            FsoObj.DeleteFile(FileName1)
        End If


        FrmPreview = Nothing
        ' Closes the form that hosted the preview or owned the window handle used for
        ' ShellExecute.
        ReportForm.Close()
    End Function

End Module
