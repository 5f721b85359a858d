' Builds a Crystal Reports printout for one or more transfer-out invoices, given as a
' comma-separated list, and shows it, exports it, or saves it as a PDF. First it fills temp3 with
' one row per invoice: the tax lines joined by carriage returns, the tax totals, the party balance
' and the bill-adjustment details. It also copies RecPos from the detail table onto the Sizedata
' rows and rebuilds product.compdetail. It then opens eleven recordsets from a '::'-joined list of
' queries and binds them by position to the report's tables, so that list's order must match the
' table order inside the .rpt file. SqlLiteralText doubles single quotes wherever invoice numbers
' or pack text are placed inside SQL.
Option Strict Off
Option Explicit On

Imports ADODB
Imports System.IO
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Runtime.InteropServices
Partial Module asModSaleInvoicePrint

    ''' <summary>
    ''' Several ByRef arguments are changed for the caller. P_Invno becomes a quoted list, e.g.
    ''' "T1,T2" becomes "'T1','T2'", and only the non-mail branch strips the quotes again. A zero
    ''' NoofCopies is set to 1. A result is assigned only when MailInvoice is 1; it is then the PDF
    ''' file name.
    ''' </summary>
    Public Function SK_TransferoutInvPreview(ByRef P_RptName As String, ByRef P_Invno As String, ByRef P_Invtype As String, ByRef P_MTable As String,
                                             ByRef P_Dtable As String, Optional ByRef P_Type As Integer = Nothing, Optional ByRef P_PrtSetup As Integer = Nothing, Optional ByRef P_Papersize As Integer = Nothing, Optional ByRef P_Height As Integer = Nothing, Optional ByRef P_Width As Integer = Nothing, Optional ByRef P_Orientation As Integer = Nothing, Optional ByRef P_Top As Integer = Nothing, Optional ByRef P_Bottom As Integer = Nothing, Optional ByRef P_Left As Integer = Nothing, Optional ByRef P_Right As Integer = Nothing, Optional ByRef NoofCopies As Short = Nothing, Optional ByRef P_ProdOrder As Short = Nothing, Optional ByRef ShowCurBal As Short = Nothing, Optional ByRef PackInfo As String = "", Optional ByRef MailInvoice As Object = 0) As Object
        ' With this in force, a statement that fails is skipped and the next one runs, so a query
        ' that fails to open leaves its recordset closed and the later steps still execute.
        On Error Resume Next
        Dim SqlStr As String
        Dim SalesInvCon As ADODB.Connection
        Dim SalesAdoRs() As ADODB.Recordset
        Dim tempAdoRs As ADODB.Recordset
        Dim SqlStr1 As String
        Dim i As Integer
        Dim RptLocation As String
        Dim RPt As CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim AdoBt As ADODB.Recordset
        Dim AdoDoc As ADODB.Recordset
        Dim Strsql As String
        Dim strsql1, Strsql2 As String
        Dim strsql3, strsql4, strsql5, strsql6, strsql7, strsql8 As String
        Dim strsql9 As String
        Dim StrSql10 As String
        Dim StrSql11 As String
        Dim StrSql12 As String
        Dim StrSql13 As String
        Dim STR_VOU As String
        Dim ExportedFilePath As String
        Dim Pcopyno As String
        Dim Copies As Integer
        Dim TotalCopies As Integer
        Dim ExportFileName As String
        Dim ObjFSo As Object
        Dim DestFile As String
        Dim SourceFile As String
        Dim StrAtchFile As Object
        Dim strTaxaccount As String
        Dim NetTaxOnAmt As Double
        Dim NetTaxAmt As Double
        Dim StrTaxOnAmtDetail, StrTaxAmtDetail As String
        Dim m As Integer
        Dim StrTaxAmt As String
        Dim PrintCopies As Integer
        Dim Pcode As Integer
        Dim Invdate As Date
        Dim ShowCurrentBal As String
        Dim Balance As Double
        Dim StrAccNameDetail, OnAmtAccountDetail As String
        Dim StrAdjBillno, StrAdjBilldate, StrAdjGross, StrAdjAdjamt, StrAdjBalance, StrInvNo As String
        Dim Temp1 As Integer
        Dim InvTaxType As String
        Dim j As Integer
        Dim SqlList() As String
        Dim rcnt As Integer
        Dim tcnt As Integer
        Dim scnt As Integer

        SqlStr1 = "" : Strsql = "" : strsql1 = "" : Strsql2 = "" : SqlStr = ""
        strsql4 = "" : strsql5 = "" : strsql6 = "" : strsql7 = "" : strsql8 = "" : strsql9 = ""
        StrSql10 = "" : StrSql11 = "" : StrSql12 = "" : StrSql13 = ""

        ' ObjF and MyF point to the same form. MyF is cleared near the end, but ObjF still
        ' supplies the window handle for ShellExecute and is closed last.
        Dim ObjF As New Sk_FrmReport : Dim MyF As Sk_FrmReport = ObjF

        ' Pcopyno becomes a quoted list of copy numbers for the Pcopymaster filter. With
        ' NoofCopies = 3 the loop yields "'1','2','3'".
        If Val(NoofCopies) = 0 Then NoofCopies = 1
        TotalCopies = NoofCopies
        Pcopyno = ""
        If Val(TotalCopies) > 0 Then
            Copies = 1
            Do Until Val(Copies) > Val(TotalCopies)
                If Pcopyno = "" Then
                    Pcopyno = "'" & Copies & "'"
                Else
                    Pcopyno = Pcopyno & ",'" & Copies & "'"
                End If
                Copies = Copies + 1
            Loop
        Else
            ' This branch runs only when NoofCopies is negative, because zero was already turned
            ' into 1 above.
            Pcopyno = "'1'"
        End If

        SalesInvCon = New ADODB.Connection
        tempAdoRs = New ADODB.Recordset
        AdoBt = New ADODB.Recordset
        AdoDoc = New ADODB.Recordset
        SalesInvCon.Open(ConnectionString)
        MyF.Text = "Print Preview"

        ' Invtaxdetail rows are read back with Type 2, the same type passed to SK_InvTaxDetail
        ' below.
        InvTaxType = "2"

        Dim BillInv() As String

        StrInvNo = P_Invno
        BillInv = Split(StrInvNo, ",")

        Dim QuotedInvList As String
        Dim pm As CrystalDecisions.Shared.PageMargins

        ' Each invoice number is escaped and wrapped in quotes for the IN (...) clauses.
        ' QuotedInvList starts as Nothing, which compares equal to "", so the first item gets no
        ' leading comma.
        For j = LBound(BillInv) To UBound(BillInv)
            If QuotedInvList = "" Then
                QuotedInvList = "'" & SqlLiteralText(BillInv(j)) & "'"
            Else
                QuotedInvList = QuotedInvList & ",'" & SqlLiteralText(BillInv(j)) & "'"
            End If
        Next

        ' From here on, P_Invno holds the SQL-ready list used by every IN clause below.
        P_Invno = QuotedInvList

        If tempAdoRs.State = 1 Then tempAdoRs.Close()
        ' temp3 is emptied once before the loop, so it holds only the rows for the invoices in
        ' this call. Opening a DELETE through Recordset.Open simply runs the statement.
        tempAdoRs.Open("delete from temp3", SalesInvCon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        For j = LBound(BillInv) To UBound(BillInv)
            ' SK_InvTaxDetail runs for this invoice with type 2 before Invtaxdetail is queried
            ' with that same type.
            SK_InvTaxDetail(BillInv(j), SalesInvCon, 2, 0, "")

            ' The adjustment strings are cleared for each invoice, so values from the previous
            ' invoice never reach this invoice's temp3 row.
            StrAdjBillno = "" : StrAdjBilldate = "" : StrAdjGross = "" : StrAdjAdjamt = "" : StrAdjBalance = ""

            Sk_BillAdjustmentDetail(BillInv(j), 2, SalesInvCon, StrAdjBillno, StrAdjBilldate, StrAdjGross, StrAdjAdjamt, StrAdjBalance, Nothing, Nothing)

            If tempAdoRs.State = 1 Then tempAdoRs.Close()
            tempAdoRs.Open("Select * From Invtaxdetail Where Invno = '" & SqlLiteralText(BillInv(j)) & "' And Val(Type) = '" & InvTaxType & "'", SalesInvCon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            m = tempAdoRs.RecordCount
            StrAccNameDetail = "" : OnAmtAccountDetail = "" : StrTaxAmtDetail = ""

            ' NetTaxOnAmt sums the TaxOnAmt values.
            NetTaxOnAmt = 0 : NetTaxAmt = 0

            ' The loop builds three parallel columns separated by vbCr, one line per tax row. For
            ' example, rows (VAT, 100, 5) and (empty name, 200, 10) give "VAT⏎BLANK",
            ' "100.00⏎200.00" and "5.00⏎10.00", with totals of 300 and 15. An empty or null name
            ' prints as BLANK, and an empty amount counts as 0.00.
            While tempAdoRs.EOF = False
                If tempAdoRs.Fields("Accountname").Value.ToString <> "" Then strTaxaccount = tempAdoRs.Fields("Accountname").Value Else strTaxaccount = "BLANK"
                If tempAdoRs.Fields("TaxOnAmt").Value.ToString <> "" Then StrTaxOnAmtDetail = Format(tempAdoRs.Fields("TaxOnAmt").Value, "########0.00") Else StrTaxOnAmtDetail = "0.00"
                If tempAdoRs.Fields("TaxAmt").Value.ToString <> "" Then StrTaxAmt = Format(tempAdoRs.Fields("TaxAmt").Value, "########0.00") Else StrTaxAmt = "0.00"

                If StrAccNameDetail = "" Then StrAccNameDetail = strTaxaccount Else StrAccNameDetail = StrAccNameDetail & vbCr & strTaxaccount
                If OnAmtAccountDetail = "" Then OnAmtAccountDetail = StrTaxOnAmtDetail Else OnAmtAccountDetail = OnAmtAccountDetail & vbCr & StrTaxOnAmtDetail
                If StrTaxAmtDetail = "" Then StrTaxAmtDetail = StrTaxAmt Else StrTaxAmtDetail = StrTaxAmtDetail & vbCr & StrTaxAmt

                ' The amounts are summed from the formatted strings. The format has no thousands
                ' separator, so CDbl reads them back as plain numbers.
                NetTaxOnAmt = Val(NetTaxOnAmt) + CDbl(StrTaxOnAmtDetail)
                NetTaxAmt = Val(NetTaxAmt) + CDbl(StrTaxAmt)
                tempAdoRs.MoveNext()
            End While
            If tempAdoRs.State = 1 Then tempAdoRs.Close()
            ' A pessimistic lock is used because printcopy is written back on this recordset.
            tempAdoRs.Open("select invdate,pcode,printcopy from transferout where Invno = '" & SqlLiteralText(BillInv(j)) & "'", SalesInvCon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockPessimistic)

            ' For each matching transferout row, printcopy is raised by one, so every preview or
            ' export counts as a print. ReturnBalance receives the day after the invoice date,
            ' e.g. 10 Mar becomes 11 Mar through OADate + 1. It is called only when ShowCurBal is
            ' above zero; otherwise the balance is 0.
            If tempAdoRs.RecordCount > 0 Then
                PrintCopies = 1
                While tempAdoRs.EOF = False
                    Pcode = tempAdoRs.Fields("pcode").Value
                    Invdate = tempAdoRs.Fields("invdate").Value
                    tempAdoRs.Fields("printcopy").Value = Val(tempAdoRs.Fields("printcopy").Value) + 1
                    tempAdoRs.UpdateBatch(1)
                    tempAdoRs.UpdateBatch(1)
                    Invdate = Date.FromOADate(Invdate.ToOADate() + 1)
                    If Val(ShowCurBal) > 0 Then
                        Balance = ReturnBalance(Pcode, Invdate, "")
                    Else
                        Balance = 0
                    End If
                    tempAdoRs.MoveNext()
                End While
            End If

            ' The sign becomes a suffix. A balance of -250.5 gives "250.50 Cr.", and 0 or any
            ' positive value gives a "Dr." string.
            If Balance < 0 Then
                ShowCurrentBal = Format((Balance * -1), "######0.00") & " Cr."
            Else
                ShowCurrentBal = Format(Balance, "#######0.00") & " Dr."
            End If

            If tempAdoRs.State = 1 Then tempAdoRs.Close()
            ' One temp3 row is added per invoice, keyed by InvNo. The master query later joins
            ' temp3 on invno to pick up these columns.
            tempAdoRs.Open("select * from temp3", SalesInvCon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic)
            tempAdoRs.AddNew()
            tempAdoRs.Fields("InvNo").Value = BillInv(j)
            tempAdoRs.Fields("AccName").Value = StrAccNameDetail
            tempAdoRs.Fields("AccOnAmt").Value = OnAmtAccountDetail
            tempAdoRs.Fields("AccTax").Value = StrTaxAmtDetail
            ' The format "########0.00##" keeps at least two and at most four decimals, e.g.
            ' 15.125 stays "15.125" and 15 becomes "15.00".
            tempAdoRs.Fields("TotalOnTaxAmt").Value = Format(Val(NetTaxOnAmt), "########0.00##")
            tempAdoRs.Fields("TotalTaxAmt").Value = Format(Val(NetTaxAmt), "########0.00##")
            tempAdoRs.Fields("pcode").Value = Pcode
            tempAdoRs.Fields("curbal").Value = ShowCurrentBal
            tempAdoRs.Fields("AdjBillno").Value = StrAdjBillno
            ' An empty adjustment date is stored as Null rather than as an empty string.
            If StrAdjBilldate <> "" Then tempAdoRs.Fields("AdjBillDate").Value = StrAdjBilldate Else tempAdoRs.Fields("AdjBillDate").Value = DBNull.Value
            tempAdoRs.Fields("AdjBillGross").Value = StrAdjGross
            tempAdoRs.Fields("AdjAmt").Value = StrAdjAdjamt
            tempAdoRs.Fields("AdjBalance").Value = StrAdjBalance
            tempAdoRs.UpdateBatch(1)
        Next

        ' STR_VOU limits Sizedata to rows whose recordof is TOUT, both here and in the Sizedata
        ' report query.
        STR_VOU = "TOUT"

        ' Rows are paired by position across all listed invoices. The i-th Sizedata row, ordered
        ' by Pno1, Batchno and Autono, takes the Recpos of the i-th detail row, ordered by Pno1,
        ' Batchno and Recpos. For example, the third Sizedata row (i = 2) gets the third detail
        ' row's Recpos.
        AdoBt.Open("Select * From Sizedata Where recordof = '" & STR_VOU & "' And Rno in (" & P_Invno & ") Order By Pno1,Batchno,Autono", SalesInvCon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockPessimistic)

        i = 0

        While AdoBt.EOF = False
            ' The detail recordset is reopened for every Sizedata row and walked from the top to
            ' index i. If there are fewer detail rows than Sizedata rows, the extra Sizedata rows
            ' keep their RecPos.
            AdoDoc.Open("Select * From " & P_Dtable & " Where Invno in (" & P_Invno & ") Order By Pno1,Batchno,Recpos", SalesInvCon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            Temp1 = 0
            While AdoDoc.EOF = False
                If Val(Temp1) = Val(i) Then
                    AdoBt.Fields("RecPos").Value = AdoDoc.Fields("Recpos").Value
                    Exit While
                End If
                Temp1 = Temp1 + 1
                AdoDoc.MoveNext()
            End While
            AdoDoc.Close()
            i = i + 1
            AdoBt.UpdateBatch(1)

            AdoBt.UpdateBatch(1)

            AdoBt.MoveNext()
        End While
        AdoBt.Close()

        ' The master query is recordset 0 and feeds report table 0. It joins the party, the
        ' msr→asm→rsm→dsm chain and district/area/state, takes the salesman from a second Party
        ' alias on SalesPersonno, adds the temp3 columns and returns PackInfo as a constant
        ' column. It keeps only rows of type P_Invtype.
        Strsql = "SELECT " & P_MTable & ".*,TEMP3.Accname As Accname ,temp3.AccOnAmt As AccOnAmt, temp3.AccTax As AccTax,temp3.TotalOnTaxAmt As TotalOnTaxAmt,temp3.TotalTaxAmt As TotalTaxAmt, district.districtname As districtname, area.areaname As areaname, state.statename As statename, msr.msrname As msrname, asm.asmname As asmname, rsm.rsmname As rsmname, dsm.dsmname As dsmname,temp3.AdjBillno As AdjBillno, temp3.AdjBillDate As AdjBillDate,temp3.AdjBillGross As AdjBillGross,temp3.AdjAmt As AdjAmt, temp3.AdjBalance As AdjBalance, Party_S.Pname as SalesMan,TEMP3.curbal As Curbal,'" & SqlLiteralText(PackInfo) & "' as PackInfo  FROM ((((((" & P_MTable & " LEFT JOIN party ON " & P_MTable & ".pcode = party.pcode) LEFT JOIN (msr LEFT JOIN (asm LEFT JOIN (rsm LEFT JOIN dsm ON rsm.dsmno = dsm.dsmno) ON asm.rsmno = rsm.rsmno) ON msr.asmno = asm.asmno) ON party.msrno = msr.msrno) LEFT JOIN district ON party.partydistrict = district.districtno) LEFT JOIN area ON district.areano = area.areano) LEFT JOIN state ON area.stateno = state.stateno) Left Join Party as Party_S on " & P_MTable & ".SalesPersonno = Party_S.Pcode) LEFT JOIN temp3 on  " & P_MTable & ".invno =temp3.invno  Where " & P_MTable & ".invno in (" & P_Invno & ") And " & P_MTable & ".Type = '" & SqlLiteralText(P_Invtype) & "'"

        ' This runs with the quoted list before the detail queries are opened; those queries read
        ' temp4.
        RG_PrepareTaxCalProductWise(P_Invno, 1, 0, "")

        ' OutDetailVariety is pivoted by QFR. Columns [1]–[15] of Q rows (a null or empty QFR
        ' counts as Q) go to A, F rows go to B and R rows go to C. The sums per
        ' invno/pno1/batchno/productPos/ENTTYPE become UV, FUV and RUV. For example, a Q row with
        ' [1]=5 and an F row with [1]=2 give UV1=5, FUV1=2 and RUV1=0.
        strsql3 = "SELECT   invno, pno1, batchno, productPos,ENTTYPE, SUM(A) AS UV1, SUM(A1) AS UV2, SUM(A2) AS UV3, SUM(A3) AS UV4, SUM(A4) AS UV5, SUM(A5) AS UV6, SUM(A6) AS UV7, " & _
                "SUM(A7)AS UV8, SUM(A8) AS UV9, SUM(A9) AS UV10, SUM(A10) AS UV11, SUM(A11) AS UV12, SUM(A12) AS UV13, SUM(A13) AS UV14, SUM(A14) AS UV15, SUM(B) AS FUV1,SUM(B1) AS FUV2, SUM(B2) AS FUV3, " & _
                "SUM(B3) AS FUV4, SUM(B4) AS FUV5, SUM(B5) AS FUV6, SUM(B6) AS FUV7, SUM(B7) AS FUV8, SUM(B8) AS FUV9, SUM(B9)AS FUV10, SUM(B10) AS FUV11, SUM(B11) AS FUV12, SUM(B12) AS FUV13, SUM(B13) AS FUV14, " & _
                "SUM(B14) AS FUV15, SUM(C) AS RUV1, SUM(C1) AS RUV2, SUM(C2)AS RUV3, SUM(C3) AS RUV4, SUM(C4) AS RUV5, SUM(C5) AS RUV6, SUM(C6) AS RUV7, SUM(C7) AS RUV8, SUM(C8) AS RUV9, SUM(C9) AS RUV10, SUM(C10)AS RUV11" & _
                ", SUM(C11) AS RUV12, SUM(C12) AS RUV13, SUM(C13) AS RUV14, SUM(C14) AS RUV15 FROM " & _
                "(SELECT  invno, pno1, batchno, productPos,ENTTYPE, " & _
                "[1] AS A, [2] AS A1, [3] AS A2, [4] AS A3, [5] AS A4, [6] AS A5, [7] AS A6, [8] AS A7, [9] AS A8, [10] AS A9, [11] AS A10,[12] AS A11, [13] AS A12, [14] AS A13, [15] AS A14, " & _
                "0 AS B, 0 AS B1, 0 AS B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, 0 AS B7, 0 AS B8, 0 AS B9, 0 AS B10,0 AS B11, 0 AS B12, 0 AS B13, 0 AS B14, " & _
                "0 AS C, 0 AS C1, 0 AS C2, 0 AS C3, 0 AS C4, 0 AS C5, 0 AS C6, 0 AS C7, 0 AS C8, 0 AS C9, 0 AS C10, 0 AS C11, 0 AS C12, 0 AS C13, 0 AS C14 " & _
                "From OutDetailVariety WHERE IIF(OutDetailVariety.QFR IS NULL Or OutDetailVariety.QFR = '','Q',OutDetailVariety.QFR) = ('Q') AND (invno IN (" & P_Invno & "))Union All " & _
                "SELECT invno, pno1, batchno, productPos,ENTTYPE, " & _
                "0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, 0 AS A6, 0 AS A7, 0 AS A8, 0 AS A9, 0 AS A10, 0 AS A11, 0 AS A12,0 AS A13, 0 AS A14, " & _
                "[1] AS B, [2] AS B1, [3] AS B2, [4] AS B3, [5] AS B4, [6] AS B5, [7] AS B6, [8] AS B7, [9] AS B8, [10] AS B9, [11] AS B10, [12] AS B11, [13] AS B12, [14] AS B13, [15] AS B14, " & _
                "0 AS C, 0 AS C1, 0 AS C2, 0 AS C3, 0 AS C4, 0 AS C5, 0 AS C6, 0 AS C7, 0 AS C8, 0 AS C9, 0 AS C10, 0 AS C11,0 AS C12, 0 AS C13, 0 AS C14 " & _
                "FROM OutDetailVariety OutDetailVariety_2 WHERE (QFR = 'F') AND (invno IN (" & P_Invno & ")) Union All " & _
                "SELECT invno, pno1, batchno, productPos,ENTTYPE, " & _
                "0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, 0 AS A6, 0 AS A7, 0 AS A8, 0 AS A9, 0 AS A10, 0 AS A11, 0 AS A12,0 AS A13, 0 AS A14, " & _
                "0 AS B, 0 AS B1, 0 AS B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, 0 AS B7, 0 AS B8, 0 AS B9, 0 AS B10, 0 AS B11, 0 AS B12, 0 AS B13,0 AS B14, " & _
                "[1] AS C, [2] AS C1, [3] AS C2, [4] AS C3, [5] AS C4, [6] AS C5, [7] AS C6, [8] AS C7, [9] AS C8, [10] AS C9, [11] AS C10, [12] AS C11, [13] AS C12,[14] AS C13, [15] AS C14 " & _
                "FROM   OutDetailVariety OutDetailVariety_1 WHERE (QFR = 'R') AND (invno IN (" & P_Invno & "))) derivedtbl_1 GROUP BY invno, pno1, batchno, productPos,ENTTYPE"


        ' The detail query is recordset 1. It adds the tax plan percent and print name, the tax
        ' and posting account names, and the temp4 columns matched on invno, pno1, batchno and
        ' RecPos. It keeps lines whose taxplan.orderby is 1 or missing, and whose variety totals
        ' have EntType 3301 or are absent.
        strsql4 = "SELECT " & P_Dtable & ".*, taxplan.percent AS Taxpercent, taxplan.printname AS TaxPrintname, " & _
                  " party.pname AS Taxaccountname, party_1.pname AS Postingaccountname, temp4.string1, temp4.string2, temp4.string3, temp4.double1, AA.UV1 As UV1, AA.UV2 As UV2, AA.UV3 As UV3,AA.UV4 As UV4,AA.UV5 As UV5,AA.UV6 As UV6,AA.UV7 As UV7,AA.UV8 As UV8,AA.UV9 As UV9,AA.UV10 As UV10, " & _
                  " AA.UV11 As UV11,AA.UV12 As UV12,AA.UV13 As UV13,AA.UV14 As UV14,AA.UV15 As UV15,AA.FUV1 As FUV1,AA.FUV2 As FUV2,AA.FUV3 As FUV3,AA.FUV4 As FUV4,AA.FUV5 As FUV5, " & _
                  " AA.FUV6 As FUV6,AA.FUV7 As FUV7,AA.FUV8 As FUV8,AA.FUV9 As FUV9,AA.FUV10 As FUV10,AA.FUV11 As FUV11,AA.FUV12 As FUV12,AA.FUV13 As FUV13,AA.FUV14 As FUV14,AA.FUV15 As FUV15, " & _
                  " AA.RUV1 As RUV1,AA.RUV2 As RUV2,AA.RUV3 As RUV3,AA.RUV4 As RUV4,AA.RUV5 As RUV5,AA.RUV6 As RUV6,AA.RUV7 As RUV7,AA.RUV8 As RUV8,AA.RUV9 As RUV9,AA.RUV10 As RUV10," & _
                  " AA.RUV11 As RUV11,AA.RUV12 As RUV12,AA.RUV13 As RUV13,AA.RUV14 As RUV14,AA.RUV15 As RUV15" & _
                  " FROM (((((" & P_Dtable & " LEFT JOIN (" & strsql3 & ") AS AA ON (transferoutdetail.productPos=AA.productPos) " & _
                  " AND (transferoutdetail.batchno=AA.batchno) AND (transferoutdetail.pno1=AA.pno1) AND (transferoutdetail.INVNO=AA.INVNO)) LEFT JOIN taxplan ON " & P_Dtable & ".taxper = taxplan.taxname) LEFT JOIN party ON taxplan.account = party.pcode) " & _
                  " LEFT JOIN party AS party_1 ON taxplan.taxplanaccount = party_1.pcode) " & _
                  " LEFT JOIN temp4 ON (transferoutdetail.invno = temp4.InvNo) AND " & _
                  " (transferoutdetail.pno1 = temp4.double2) AND (transferoutdetail.batchno = temp4.string4) and (transferoutdetail.RecPos = temp4.double3)) " & _
                  " Where " & P_Dtable & ".invno in (" & P_Invno & ") And IIF(taxplan.orderby Is Not Null,taxplan.orderby,1) = (1)  AND IIF(AA.EntType IS NOT NULL,AA.EntType,3301)=(3301)"
        ' These lookup tables are loaded whole.
        Strsql2 = "Select * From Party"
        SqlStr = "Select * From Product"
        strsql9 = "Select * From Stock"
        StrSql10 = "Select * From Company"
        ' The copy master is limited to the copy numbers built above. With NoofCopies = 2 the
        ' filter reads In ('1','2').
        StrSql11 = "Select * From Pcopymaster Where Val(Pcopyno) In (" & Pcopyno & ")"
        StrSql12 = "Select * From Sizedata Where recordof = '" & STR_VOU & "'"
        StrSql13 = "Select * From Unit"
        ' The returns-detail table follows the trimmed, upper-cased P_MTable. For any other value
        ' SqlStr1 stays empty, so the returns query and count have no table name.
        If LTrim(RTrim(UCase(P_MTable))) = "SALE" Then SqlStr1 = "Salesreturndetail"
        If LTrim(RTrim(UCase(P_MTable))) = "PACK" Then SqlStr1 = "Packreturndetail"
        If LTrim(RTrim(UCase(P_MTable))) = "TRANSFEROUT" Then SqlStr1 = "Toutreturndetail"
        If LTrim(RTrim(UCase(P_MTable))) = "TRANSFERIN" Then SqlStr1 = "Tinreturndetail"
        If LTrim(RTrim(UCase(P_MTable))) = "PURCHASE" Then SqlStr1 = "Purreturndetail"
        ' strsql3 is rebuilt from InDetailVariety for the returns query. Here only a null QFR
        ' counts as Q, not an empty one.
        strsql3 = "SELECT   invno, pno1, batchno, productPos,ENTTYPE, SUM(A) AS UV1, SUM(A1) AS UV2, SUM(A2) AS UV3, SUM(A3) AS UV4, SUM(A4) AS UV5, SUM(A5) AS UV6, SUM(A6) AS UV7, " & _
                "SUM(A7)AS UV8, SUM(A8) AS UV9, SUM(A9) AS UV10, SUM(A10) AS UV11, SUM(A11) AS UV12, SUM(A12) AS UV13, SUM(A13) AS UV14, SUM(A14) AS UV15, SUM(B) AS FUV1,SUM(B1) AS FUV2, SUM(B2) AS FUV3, " & _
                "SUM(B3) AS FUV4, SUM(B4) AS FUV5, SUM(B5) AS FUV6, SUM(B6) AS FUV7, SUM(B7) AS FUV8, SUM(B8) AS FUV9, SUM(B9)AS FUV10, SUM(B10) AS FUV11, SUM(B11) AS FUV12, SUM(B12) AS FUV13, SUM(B13) AS FUV14, " & _
                "SUM(B14) AS FUV15, SUM(C) AS RUV1, SUM(C1) AS RUV2, SUM(C2)AS RUV3, SUM(C3) AS RUV4, SUM(C4) AS RUV5, SUM(C5) AS RUV6, SUM(C6) AS RUV7, SUM(C7) AS RUV8, SUM(C8) AS RUV9, SUM(C9) AS RUV10, SUM(C10)AS RUV11" & _
                ", SUM(C11) AS RUV12, SUM(C12) AS RUV13, SUM(C13) AS RUV14, SUM(C14) AS RUV15 FROM " & _
                "(SELECT  invno, pno1, batchno, productPos,ENTTYPE, " & _
                "[1] AS A, [2] AS A1, [3] AS A2, [4] AS A3, [5] AS A4, [6] AS A5, [7] AS A6, [8] AS A7, [9] AS A8, [10] AS A9, [11] AS A10,[12] AS A11, [13] AS A12, [14] AS A13, [15] AS A14, " & _
                "0 AS B, 0 AS B1, 0 AS B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, 0 AS B7, 0 AS B8, 0 AS B9, 0 AS B10,0 AS B11, 0 AS B12, 0 AS B13, 0 AS B14, " & _
                "0 AS C, 0 AS C1, 0 AS C2, 0 AS C3, 0 AS C4, 0 AS C5, 0 AS C6, 0 AS C7, 0 AS C8, 0 AS C9, 0 AS C10, 0 AS C11, 0 AS C12, 0 AS C13, 0 AS C14 " & _
                "From InDetailVariety WHERE IIF(InDetailVariety.QFR IS NULL,'Q',InDetailVariety.QFR) = ('Q') AND (invno IN (" & P_Invno & "))Union All " & _
                "SELECT invno, pno1, batchno, productPos,ENTTYPE,0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, 0 AS A6, 0 AS A7, 0 AS A8, 0 AS A9, 0 AS A10, 0 AS A11, 0 AS A12,0 AS A13, 0 AS A14, " & _
                "[1] AS B, [2] AS B1, [3] AS B2, [4] AS B3, [5] AS B4, [6] AS B5, [7] AS B6, [8] AS B7, [9] AS B8, [10] AS B9, [11] AS B10, [12] AS B11, [13] AS B12, [14] AS B13, [15] AS B14, " & _
                "0 AS C, 0 AS C1, 0 AS C2, 0 AS C3, 0 AS C4, 0 AS C5, 0 AS C6, 0 AS C7, 0 AS C8, 0 AS C9, 0 AS C10, 0 AS C11,0 AS C12, 0 AS C13, 0 AS C14 " & _
                "FROM InDetailVariety InDetailVariety_2 WHERE (QFR = 'F') AND (invno IN (" & P_Invno & ")) Union All " & _
                "SELECT invno, pno1, batchno, productPos,ENTTYPE,0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, 0 AS A6, 0 AS A7, 0 AS A8, 0 AS A9, 0 AS A10, 0 AS A11, 0 AS A12,0 AS A13, 0 AS A14, " & _
                "0 AS B, 0 AS B1, 0 AS B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, 0 AS B7, 0 AS B8, 0 AS B9, 0 AS B10, 0 AS B11, 0 AS B12, 0 AS B13,0 AS B14, " & _
                "[1] AS C, [2] AS C1, [3] AS C2, [4] AS C3, [5] AS C4, [6] AS C5, [7] AS C6, [8] AS C7, [9] AS C8, [10] AS C9, [11] AS C10, [12] AS C11, [13] AS C12,[14] AS C13, [15] AS C14 " & _
                "FROM InDetailVariety InDetailVariety_1 WHERE (QFR = 'R') AND (invno IN (" & P_Invno & "))) derivedtbl_1 GROUP BY invno, pno1, batchno, productPos,ENTTYPE"

        ' The returns query is recordset 9. It matches returns rows to the invoice list through
        ' Creditno and keeps variety totals with EntType 3302 or none.
        strsql5 = "SELECT " & SqlStr1 & ".*, taxplan.percent AS Taxpercent, taxplan.printname AS TaxPrintname, party.pname AS Taxaccountname, party_1.pname AS Postingaccountname, " & _
                  " AA.UV1 As UV1, AA.UV2 As UV2, AA.UV3 As UV3,AA.UV4 As UV4,AA.UV5 As UV5,AA.UV6 As UV6,AA.UV7 As UV7,AA.UV8 As UV8,AA.UV9 As UV9,AA.UV10 As UV10, " & _
                  " AA.UV11 As UV11,AA.UV12 As UV12,AA.UV13 As UV13,AA.UV14 As UV14,AA.UV15 As UV15,AA.FUV1 As FUV1,AA.FUV2 As FUV2,AA.FUV3 As FUV3,AA.FUV4 As FUV4,AA.FUV5 As FUV5, " & _
                  " AA.FUV6 As FUV6,AA.FUV7 As FUV7,AA.FUV8 As FUV8,AA.FUV9 As FUV9,AA.FUV10 As FUV10,AA.FUV11 As FUV11,AA.FUV12 As FUV12,AA.FUV13 As FUV13,AA.FUV14 As FUV14,AA.FUV15 As FUV15, " & _
                  " AA.RUV1 As RUV1,AA.RUV2 As RUV2,AA.RUV3 As RUV3,AA.RUV4 As RUV4,AA.RUV5 As RUV5,AA.RUV6 As RUV6,AA.RUV7 As RUV7,AA.RUV8 As RUV8,AA.RUV9 As RUV9,AA.RUV10 As RUV10," & _
                  " AA.RUV11 As RUV11,AA.RUV12 As RUV12,AA.RUV13 As RUV13,AA.RUV14 As RUV14,AA.RUV15 As RUV15 " & _
                  " FROM ((" & SqlStr1 & " LEFT JOIN (" & strsql3 & ") AS AA ON (" & SqlStr1 & ".productPos=AA.productPos) " & _
                  " AND (" & SqlStr1 & ".batchno=AA.batchno) AND (" & SqlStr1 & ".pno1=AA.pno1) AND (" & SqlStr1 & ".Creditno=AA.INVNO)) LEFT JOIN ((taxplan LEFT JOIN party ON taxplan.account = party.pcode) " & _
                  " LEFT JOIN party AS party_1 ON taxplan.taxplanaccount = party_1.pcode) ON " & SqlStr1 & ".taxtype = taxplan.taxname) Where " & SqlStr1 & ".Creditno in (" & P_Invno & ") And IIF(taxplan.orderby Is Not Null,taxplan.orderby,1) = (1) AND IIF(AA.EntType IS NOT NULL,AA.EntType,3302)=(3302)"
        strsql6 = "Select * From Doctor"

        ' The order of the list is the index of each recordset and report table: 0 master, 1
        ' detail, 2 Party, 3 Product, 4 Stock, 5 Company, 6 Pcopymaster, 7 Sizedata, 8 Unit, 9
        ' returns, 10 Doctor. The list is split on "::", so a PackInfo containing "::" would cut
        ' the master query in two.
        strsql7 = Strsql & "::" & strsql4 & "::" & Strsql2 & "::" & SqlStr & "::" & strsql9 & "::" & StrSql10 & "::" & StrSql11 & "::" & StrSql12 & "::" & StrSql13 & "::" & strsql5 & "::" & strsql6

        ' These correlated counts refer to the outer Product.Pno1. They make the updates below
        ' touch only products that appear on these invoices or on their returns.
        strsql8 = "Select Count(" & P_Dtable & ".Pno1) From " & P_Dtable & " Where " & P_Dtable & ".Pno1 = Product.Pno1 And " & P_Dtable & ".Invno in (" & P_Invno & ")"
        strsql1 = "Select Count(" & SqlStr1 & ".Pno1) From " & SqlStr1 & " Where " & SqlStr1 & ".Pno1 = Product.Pno1 And " & SqlStr1 & ".Creditno in (" & P_Invno & ")"

        ' compdetail is rebuilt in two passes, and the first pass clears it. The join visits one
        ' row per prodcompdetail entry, so a product with components A and B ends up as "A + B".
        ' Without the clearing pass, names would keep piling up on every print.
        AdoBt.Open("UPDATE product INNER JOIN (prodcompdetail INNER JOIN [comp] ON prodcompdetail.compno = [comp].compno) ON product.pno1 = prodcompdetail.pno SET product.compdetail = null Where iif((" & strsql8 & ") Is Not Null,(" & strsql8 & "),0) > (0) Or iif((" & strsql1 & ") Is Not Null,(" & strsql1 & "),0) > (0)", _
                    SalesInvCon, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic)

        AdoBt.Open("UPDATE product INNER JOIN (prodcompdetail INNER JOIN [comp] ON prodcompdetail.compno = [comp].compno) ON product.pno1 = prodcompdetail.pno " & _
                    "SET product.compdetail = iif(product.compdetail Is Not Null,product.compdetail + ' + ' + [comp].compname,[comp].compname) Where iif((" & strsql8 & ") Is Not Null,(" & strsql8 & "),0) > (0) Or iif((" & strsql1 & ") Is Not Null,(" & strsql1 & "),0) > (0)", _
                    SalesInvCon, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic)

        ' After the split, Copies holds the highest index, 10, so SalesAdoRs is sized for eleven
        ' recordsets.
        SqlList = Split(strsql7, "::")

        Copies = UBound(SqlList)
        ReDim SalesAdoRs(Copies)
        For rcnt = LBound(SqlList) To UBound(SqlList)
            SalesAdoRs(rcnt) = New ADODB.Recordset
            SalesAdoRs(rcnt).Open(SqlList(rcnt), SalesInvCon, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockUnspecified)
        Next

        RPt = Nothing
        RPt = New CrystalDecisions.CrystalReports.Engine.ReportDocument
        ' The report file is read from the WArea folder.
        RptLocation = WArea & "\" & P_RptName
        RPt.FileName = RptLocation

        ' Report table k (counted from zero) receives SalesAdoRs(k), so the table order inside the
        ' .rpt decides which query feeds which table.
        For tcnt = 1 To RPt.Database.Tables.Count
            RPt.Database.Tables(tcnt - 1).SetDataSource(SalesAdoRs(tcnt - 1))
        Next


        ' Each subreport is bound with the same scheme: its table j receives SalesAdoRs(j),
        ' starting again from recordset 0.
        If RPt.Subreports.Count > 0 Then
            For scnt = 0 To RPt.Subreports.Count - 1
                For j = 0 To RPt.Subreports(scnt).Database.Tables.Count - 1
                    RPt.Subreports(scnt).Database.Tables(j).SetDataSource(SalesAdoRs(j))
                Next
            Next
        End If

        ' P_Papersize is applied as given, except that the value 256 is replaced by 0.
        RPt.PrintOptions.PaperSize = P_Papersize
        If P_Papersize = "256" Then
            RPt.PrintOptions.PaperSize = 0
        End If

        ' Orientation 1 gives portrait and 2 gives landscape; any other value keeps the report's
        ' own setting. Only margins greater than zero replace the report's margins, after
        ' conversion by Sk_ConvInchtoPixel.
        If P_Orientation = 1 Then RPt.PrintOptions.PaperOrientation = PaperOrientation.Portrait
        If P_Orientation = 2 Then RPt.PrintOptions.PaperOrientation = PaperOrientation.Landscape
        pm = RPt.PrintOptions.PageMargins
        If P_Top > 0 Then
            pm.topMargin = Sk_ConvInchtoPixel(P_Top)
        End If
        If P_Bottom > 0 Then
            pm.bottomMargin = Sk_ConvInchtoPixel(P_Bottom)
        End If
        If P_Left > 0 Then
            pm.leftMargin = Sk_ConvInchtoPixel(P_Left)
        End If
        If P_Right > 0 Then
            pm.rightMargin = Sk_ConvInchtoPixel(P_Right)
        End If
        ' The edited margins take effect only through ApplyPageMargins.
        RPt.PrintOptions.ApplyPageMargins(pm)

        RPt.PrintOptions.PrinterName = PrinterNamejk

        ' In the mail branch a PDF is written to OPERATION\MAILDOC under the application folder,
        ' and both folders are created if they are missing. With P_Invno "'T1','T2'" the file is
        ' TOUT_T1,T2.pdf, and only that name, without the folder, is returned. P_Invno stays
        ' quoted in this branch.
        If MailInvoice = 1 Then
            Dim FolderPath As String
            FolderPath = My.Application.Info.DirectoryPath + "\OPERATION"
            If Not Directory.Exists(FolderPath) Then
                Directory.CreateDirectory(FolderPath)
            End If
            FolderPath = My.Application.Info.DirectoryPath + "\OPERATION\MAILDOC"
            If Not Directory.Exists(FolderPath) Then
                Directory.CreateDirectory(FolderPath)
            End If
            StrAtchFile = Nothing

            Dim FileName As String
            FileName = FolderPath & "\" & "TOUT" & "_" & Replace(P_Invno, "'", "")
            RPt.ExportToDisk(ExportFormatType.PortableDocFormat, FileName & ".pdf")
            SK_TransferoutInvPreview = "TOUT" & "_" & Replace(P_Invno, "'", "") & ".pdf"


        Else
            ' P_Type 0 shows a modal preview at 100% zoom. Any other value is passed to
            ' Sk_ExportCrystalReport as the export choice, with a file name built from the quoted
            ' list, e.g. TOUT-'T1'. A non-empty result path is opened through ShellExecute with
            ' show command 3.
            If P_Type = 0 Then
                MyF.Sk_CViewer.ReportSource = RPt
                MyF.Sk_CViewer.Zoom(100)
                MyF.ShowDialog()
            Else
                ExportFileName = "TOUT-" & P_Invno
                ExportedFilePath = Sk_ExportCrystalReport(RPt, P_Type, ExportFileName, 1)
                If LTrim(RTrim(ExportedFilePath)) <> "" Then
                    ShellExecute(ObjF.Handle.ToInt32, "Open", ExportedFilePath, vbNullString, vbNullString, 3)
                End If
            End If

            ' ShowDialog blocks, so these recordsets, the connection and the report are released
            ' only after the viewer window closes or the export finishes.
            For rcnt = LBound(SalesAdoRs) To UBound(SalesAdoRs)
                SalesAdoRs(rcnt).Close()
            Next
            SalesInvCon.Close()
            RPt.Close()
            RPt.Dispose()
            ' If Sk_TempReport.rpt exists, it is copied over the report file in WArea and then
            ' deleted.
            If Sk_FileExists("Sk_TempReport.rpt") = True Then
                ObjFSo = CreateObject("Scripting.FilesystemObject")
                SourceFile = WArea & "\Sk_TempReport.rpt"
                DestFile = WArea & "\" & P_RptName
                ObjFSo.CopyFile(SourceFile, DestFile)
                ObjFSo.DeleteFile(SourceFile)
            End If
            MyF = Nothing
            ' The quotes are removed so the caller gets back a plain list, e.g. "T1,T2".
            P_Invno = Replace(P_Invno, "'", "")
        End If


        ' The form is closed in both the mail and the non-mail branch.
        ObjF.Close()
    End Function

    ''' <summary>
    ''' Each single quote is doubled, so A'B becomes A''B. Callers add the surrounding quotes
    ''' themselves.
    ''' </summary>
    Private Function SqlLiteralText(ByVal Value As String) As String
        Return Replace(Value, "'", "''")
    End Function


End Module
