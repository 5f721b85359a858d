' Builds Crystal Reports previews for journal vouchers and for product-conversion (processing)
' records, feeding each report table from an ADODB recordset. The journal path first rebuilds the
' scratch table temp3 with one row per voucher holding bill-adjustment fields and formatted party
' balances. It then joins temp3 to Journal, binds six recordsets to the report tables by position,
' applies paper and margin settings, and either shows the viewer or exports and opens the file.
' The conversion path quotes its sno list through RG_SqlInList, binds the main report and its "in"
' and "out" subreports, and shows the viewer. Both routines run under On Error Resume Next, so a
' failing step is skipped and the steps after it still run.
Imports CrystalDecisions.CrystalReports.Engine
Imports ADODB
Imports CrystalDecisions.Shared

Partial Module asModSaleInvoicePrint

   ''' <summary>
   ''' Prints one or more journal vouchers given as a comma-separated list in P_Invno. Because
   ''' P_Invno is ByRef, the caller's variable comes back rewritten as the quoted SQL list built
   ''' below. P_Type 0 previews on screen, and any other value is passed to Sk_ExportCrystalReport
   ''' as an export format. Margins are in inches and only override the report's own margins when
   ''' greater than zero.
   ''' </summary>
   Public Function SK_JournalPrintPreview(ByRef P_RptName As String, ByRef P_Invno As String, _
                                   Optional ByRef P_Type As Integer = 0, Optional ByRef P_PrtSetup As Integer = 0, _
                                   Optional ByRef P_Papersize As Integer = 0, _
                                   Optional ByRef P_Height As Integer = 0, Optional ByRef P_Width As Integer = 0, _
                                   Optional ByRef P_Orientation As Integer = 0, _
                Optional ByRef P_Top As Integer = 0, Optional ByRef P_Bottom As Integer = 0, _
                Optional ByRef P_Left As Integer = 0, Optional ByRef P_Right As Integer = 0, _
                 Optional ByRef NoofCopies As Short = 0, Optional ByRef ShowCurBal As Short = 0)
        '************* VARIABLE DEFINITIONS ************
        On Error Resume Next
        ' Tbl_Rs1 is reused several times: first to clear temp3, then for the balance lookups,
        ' then to append to temp3, and finally for the Journal query bound to report table 0.
        Dim Tbl_Cn As ADODB.Connection, Tbl_Rs1 As ADODB.Recordset, Tbl_Rs2 As ADODB.Recordset, Tbl_Rs3 As ADODB.Recordset, Tbl_Rs4 As ADODB.Recordset, Tbl_Rs5 As ADODB.Recordset, Tbl_Rs6 As ADODB.Recordset
        Dim CrUse_Exportfile As String, CrUse_exportformat As String, Rptfile As String
        Dim Report As Sk_FrmReport
        Dim tf, tf1
        Dim CrUse As CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim CrUse_xlUse_Table1 As Table, CrUse_xlUse_Table2 As Table
        Dim CrUse_xlUse_Table3 As Table, CrUse_xlUse_Table4 As Table
        Dim CrUse_xlUse_Table5 As Table, CrUse_xlUse_Table6 As Table
        Dim i As Integer
        Dim Ind1 As Integer
        Dim Vno As String, Tdate, VnoLJ As String, Ind2 As Integer, Msg As String, RecLastNo As Integer
        Dim fso, f As Object
        Dim fserr As String
        Dim SQm As String
        Dim TmD As DateTime
        Dim y1 As String, y2 As String, y3 As String, y4 As String, y5 As String, y6 As String
        Dim ay1 As String, ay2 As String, ay3 As String, ay4 As String, ay5 As String, y7 As String, ay6 As String
        Dim VnoL As String, VnoB As String
        Dim BQty As Single
        Dim Arrvardec() As String
        Dim Rsvarln As String, varlno As String
        Dim Vari As Integer
        Dim PrntString As String
        Dim PrintStr As String
        Dim BillPart As Integer
        Dim BillPno, BillDate, time1, ME_Date
        Dim Mopt As Short
        Dim mPrintString As String
        Dim TDate1
        Dim OPos As Integer
        Dim pExport As Boolean
        '***************
        Dim TcN_CreditBalance As Double
        Dim tpcode As Integer, tmdate As Date
        Dim tmno As String
        Dim DrPartyBalancePrint As String
        Dim debitbalance As Double
        Dim tempdebitbalance As Double
        Dim tempcreditbalance
        Dim debitbalanceprint As String
        '******************
        Dim Vrec As Integer

        Dim TmpInvno As String

        Report = New Sk_FrmReport
        With Report
            '************ INITIALISE VARIABLES ************
            mPrintString = ""

            ' Builds a quoted list of copy numbers for the Pcopymaster filter, so the report
            ' repeats once per copy label. For example, NoofCopies = 3 gives '1','2','3', while
            ' zero or a negative count falls back to '1'.
            Dim NoC, CopyI
            NoC = Val(NoofCopies)
            If Val(NoC) > 0 Then
                CopyI = 1
                Do While Val(CopyI) <= Val(NoC)
                    If mPrintString = "" Then
                        mPrintString = "'" & CopyI & "'"
                    Else
                        mPrintString = mPrintString & "," & "'" & CopyI & "'"
                    End If
                    CopyI = CopyI + 1
                Loop
            Else
                mPrintString = "'1'"
            End If

            Tbl_Cn = New ADODB.Connection
            Tbl_Rs1 = New ADODB.Recordset
            Tbl_Rs3 = New ADODB.Recordset
            Tbl_Rs2 = New ADODB.Recordset
            Tbl_Rs6 = New ADODB.Recordset
            Tbl_Rs4 = New ADODB.Recordset
            Tbl_Rs5 = New ADODB.Recordset

            ' One connection serves every query and the temp3 writes, so all of them see the same
            ' data.
            Tbl_Cn.Open(ConnectionString)
            .Text = "Print Preview"

            '***** PREPARING STRING FOR APPENDING IN SELECT STATEMENT
            Dim MArr() As String
            ' TmpInvno keeps the raw list for the export file name, because P_Invno is overwritten
            ' with the quoted form.
            TmpInvno = P_Invno
            MArr = Split(TmpInvno, ",")
            Dim M As String
            ' Each voucher number is wrapped in quotes with embedded quotes doubled, so A1,B'2
            ' becomes 'A1','B''2' and can go straight into an IN clause.
            For I = LBound(MArr) To UBound(MArr)
                If M = "" Then
                    M = "'" & Replace(MArr(I), "'", "''") & "'"
                Else
                    M = M & "," & "'" & Replace(MArr(I), "'", "''") & "'"
                End If
            Next I
            P_Invno = M
            '**********************************************
            If Tbl_Rs1.State = 1 Then Tbl_Rs1.Close()
            ' temp3 is emptied on every call, so afterwards it only holds rows for the vouchers in
            ' the current list.
            Tbl_Rs1.Open("delete from temp3", Tbl_Cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            For I = LBound(MArr) To UBound(MArr)
                Dim Adjbillno, Adjbilldate, Adjbillgross, Adjamt, Adjbalance As String
                Adjbillno = ""
                Adjbilldate = ""
                Adjbillgross = ""
                Adjamt = ""
                Adjbalance = ""
                ' The five Adj strings are reset for each voucher before this call, so one
                ' voucher's values never carry into the next row. Whatever the strings hold
                ' afterwards is written to temp3.
                Sk_BillAdjustmentDetail(MArr(I), 5, Tbl_Cn, Adjbillno, Adjbilldate, Adjbillgross, Adjamt, Adjbalance, Nothing, Nothing)
                Dim TcN_Party_CurrentBalance As Double = 0
                If Tbl_Rs1.State = 1 Then Tbl_Rs1.Close()
                ' Takes the first credit-side line of the voucher and asks ReturnBalance for that
                ' party's balance one day after the voucher date. For example, a voucher dated 10
                ' March queries 11 March. With ShowCurBal zero, or with no Cr line, the balance
                ' stays 0.
                Tbl_Rs1.Open("select top 1  mdate,pcode from Journaldetail where mno = '" & Replace(MArr(I), "'", "''") & "' and acctype='Cr'", Tbl_Cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockPessimistic)
                If Tbl_Rs1.RecordCount > 0 Then
                    tpcode = Tbl_Rs1.Fields("pcode").Value
                    tmdate = Tbl_Rs1.Fields("mdate").Value
                    tmdate = Date.FromOADate(tmdate.ToOADate + 1)
                    If Val(ShowCurBal) > 0 Then
                        TcN_Party_CurrentBalance = ReturnBalance(tpcode, tmdate, "")
                    Else
                        TcN_Party_CurrentBalance = 0
                    End If
                End If
                ' A negative balance is printed as its absolute value marked Cr., so -1250.5
                ' becomes "1250.50 Cr.". Zero and positive values are marked Dr., so no credit
                ' line prints as "0.00 Dr.".
                If TcN_Party_CurrentBalance < 0 Then
                    tempcreditbalance = Format(TcN_Party_CurrentBalance * -1, "######0.00") & " Cr."
                Else
                    tempcreditbalance = Format(TcN_Party_CurrentBalance, "#######0.00") & " Dr."
                End If
                ' Resetting here stops the credit party's figure being reused as the debit party's
                ' balance when the voucher has no Dr line.
                TcN_Party_CurrentBalance = 0
                If Tbl_Rs1.State = 1 Then Tbl_Rs1.Close()
                Tbl_Rs1.Open("select top 1  mdate,pcode from Journaldetail where mno = '" & Replace(MArr(I), "'", "''") & "' and acctype='Dr'", Tbl_Cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockPessimistic)
                If Tbl_Rs1.RecordCount > 0 Then
                    tpcode = Tbl_Rs1.Fields("pcode").Value
                    tmdate = Tbl_Rs1.Fields("mdate").Value
                    tmdate = Date.FromOADate(tmdate.ToOADate + 1)
                    If Val(ShowCurBal) > 0 Then
                        TcN_Party_CurrentBalance = ReturnBalance(tpcode, tmdate, "")
                    Else
                        TcN_Party_CurrentBalance = 0
                    End If
                End If
                If TcN_Party_CurrentBalance < 0 Then
                    DrPartyBalancePrint = Format(TcN_Party_CurrentBalance * -1, "######0.00") & " Cr."
                Else
                    DrPartyBalancePrint = Format(TcN_Party_CurrentBalance, "#######0.00") & " Dr."
                End If
                If Tbl_Rs1.State = 1 Then Tbl_Rs1.Close()
                ' Appends the voucher's temp3 row. curbal holds the credit party's balance, and
                ' AdjBillSno carries the debit party's balance text, which the Journal query
                ' exposes as DrCurBal.
                Tbl_Rs1.Open("select * from temp3", Tbl_Cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockPessimistic)
                Tbl_Rs1.AddNew()
                Tbl_Rs1.Fields("invno").Value = MArr(I)
                Tbl_Rs1.Fields("AdjBillno").Value = Adjbillno
                ' An empty adjustment date is stored as null rather than as an empty string.
                If Adjbilldate <> "" Then
                    Tbl_Rs1.Fields("AdjBillDate").Value = Adjbilldate
                Else
                    Tbl_Rs1.Fields("AdjBillDate").Value = DBNull.Value
                End If
                Tbl_Rs1.Fields("AdjBillGross").Value = Adjbillgross
                Tbl_Rs1.Fields("AdjAmt").Value = Adjamt
                Tbl_Rs1.Fields("AdjBalance").Value = Adjbalance
                Tbl_Rs1.Fields("curbal").Value = tempcreditbalance
                Tbl_Rs1.Fields("AdjBillSno").Value = DrPartyBalancePrint
                Tbl_Rs1.UpdateBatch(ADODB.AffectEnum.adAffectCurrent)
            Next I
            '**********************************************
            CrUse = Nothing
            CrUse = New CrystalDecisions.CrystalReports.Engine.ReportDocument

            ' The report file is loaded from the WArea folder. Its first six tables are then bound
            ' in order to the recordsets opened below, so the query order must match the report's
            ' table order.
            Rptfile = WArea & "\" & P_RptName
            CrUse.FileName = Rptfile
            CrUse_xlUse_Table1 = CrUse.Database.Tables(0)
            CrUse_xlUse_Table2 = CrUse.Database.Tables(1)
            CrUse_xlUse_Table3 = CrUse.Database.Tables(2)
            CrUse_xlUse_Table4 = CrUse.Database.Tables(3)
            CrUse_xlUse_Table5 = CrUse.Database.Tables(4)
            CrUse_xlUse_Table6 = CrUse.Database.Tables(5)
            If Tbl_Rs1.State = 1 Then Tbl_Rs1.Close()
            ' The left join keeps vouchers that have no temp3 row. Mno is trimmed before it is
            ' compared with the quoted list, so padded voucher numbers still match.
            Tbl_Rs1.Open("Select Journal.*,temp3.AdjBillno As AdjBillno,temp3.AdjBillDate As AdjBillDate,temp3.AdjBillGross As AdjBillGross,temp3.AdjAmt As AdjAmt,temp3.AdjBalance As AdjBalance,temp3.curbal As CurBal,temp3.AdjBillSno as DrCurBal From Journal left join temp3 on Journal.Mno=temp3.invno Where Ltrim(Rtrim(Mno)) in(" & LTrim(RTrim(P_Invno)) & ")", Tbl_Cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            Tbl_Rs2.Open("Select * From  Journaldetail Where Ltrim(Rtrim(Mno)) IN (" & LTrim(RTrim(P_Invno)) & ")", Tbl_Cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            Tbl_Rs3.Open("Select * From District", Tbl_Cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            Tbl_Rs4.Open("Select * From Party", Tbl_Cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            Tbl_Rs5.Open("Select * From Company", Tbl_Cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' Only copy-label rows whose numeric Pcopyno appears in mPrintString are returned, one
            ' for each requested copy.
            Tbl_Rs6.Open("Select * From Pcopymaster Where Val(Pcopyno) In (" & mPrintString & ")", Tbl_Cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            CrUse_xlUse_Table1.SetDataSource(Tbl_Rs1)
            CrUse_xlUse_Table2.SetDataSource(Tbl_Rs2)
            CrUse_xlUse_Table3.SetDataSource(Tbl_Rs3)
            CrUse_xlUse_Table4.SetDataSource(Tbl_Rs4)
            CrUse_xlUse_Table5.SetDataSource(Tbl_Rs5)
            CrUse_xlUse_Table6.SetDataSource(Tbl_Rs6)
            ' VerifyDatabase and Refresh run after all six data sources are set, so the report
            ' picks up the new recordsets before it is shown or exported.
            CrUse.VerifyDatabase()
            CrUse.Refresh()
            CrUse.PrintOptions.PaperSize = P_Papersize
            ' A paper size of 256 replaces the value just assigned with the printer's default
            ' size.
            If P_Papersize = "256" Then CrUse.PrintOptions.PaperSize = PaperSize.DefaultPaperSize
            ' Orientation 1 is portrait and 2 is landscape. Any other value leaves the report's
            ' saved orientation unchanged.
            If P_Orientation = 1 Then CrUse.PrintOptions.PaperOrientation = PaperOrientation.Portrait
            If P_Orientation = 2 Then CrUse.PrintOptions.PaperOrientation = PaperOrientation.Landscape
            Dim tmpm As PageMargins
            ' tmpm starts from the report's own margins, so a side passed as zero keeps its saved
            ' margin. Only positive inch values are converted through Sk_ConvInchtoPixel.
            tmpm = CrUse.PrintOptions.PageMargins
            If P_Top > 0 Then
                tf = P_Top
                tmpm.topMargin = Sk_ConvInchtoPixel(tf)
                P_Top = tf
            End If
            If P_Bottom > 0 Then
                tf = P_Bottom
                tmpm.bottomMargin = Sk_ConvInchtoPixel(tf)
                P_Bottom = tf
            End If
            If P_Left > 0 Then
                tf = P_Left
                tmpm.leftMargin = Sk_ConvInchtoPixel(tf)
                P_Left = tf
            End If
            If P_Right > 0 Then
                tf = P_Right
                tmpm.rightMargin = Sk_ConvInchtoPixel(tf)
                P_Right = tf
            End If
            CrUse.PrintOptions.ApplyPageMargins(tmpm)
            CrUse.PrintOptions.PrinterName = PrinterNamejk


            ' Case 0 shows the report in a modal viewer. Any other P_Type exports under the name
            ' JRN- followed by the raw list, for example JRN-A1,B2, and a non-blank returned path
            ' is opened maximized through ShellExecute.
            Select Case P_Type
                Case 0
                    .Sk_CViewer.ReportSource = CrUse
                    .Sk_CViewer.Zoom(100)
                    .ShowDialog()
                Case Else
                    PrntString = "JRN-" & TmpInvno
                    PrintStr = Sk_ExportCrystalReport(CrUse, P_Type, PrntString, 1)
                    If LTrim(RTrim(PrintStr)) <> "" Then
                        ShellExecute(Report.Handle.ToInt32, "Open", PrintStr, vbNullString, vbNullString, SW_SHOWMAXIMIZED)
                    End If
            End Select
            ' Everything is closed only after ShowDialog returns or the export completes, because
            ' the viewer still reads the recordsets while it is open.
            Tbl_Rs1.Close()
            Tbl_Rs2.Close()
            Tbl_Rs3.Close()
            Tbl_Rs4.Close()
            Tbl_Rs5.Close()
            Tbl_Rs6.Close()
            Tbl_Cn.Close()
            CrUse.Close()
            CrUse.Dispose()

            ' When Sk_FileExists reports Sk_TempReport.rpt, that file is copied over the report
            ' file in WArea and then deleted.
            If Sk_FileExists("Sk_TempReport.rpt") = True Then
                fso = CreateObject("Scripting.FilesystemObject")
                tf1 = WArea & "\Sk_TempReport.rpt"
                tf = WArea & "\" & P_RptName
                fso.CopyFile(tf1, tf)
                fso.DeleteFile(tf1)
            End If

        End With
        Report.Close()
        Report.Dispose()
    End Function

    ''' <summary>
    ''' Previews the conversion records whose sno values appear in sno, which may be a single value
    ''' or a comma-separated list. The main report gets processing, company, processor parties
    ''' (accounttype 30) and products, in that order.
    ''' </summary>
    Public Sub RG_ProductConversionPreview(ByRef sno As Object)
        On Error Resume Next
        Dim rptname As String, tf As Object, tf1 As String, cntrul As Integer
        Dim tf2 As String
        Dim rptfile As String
        Dim cn As New ADODB.Connection
        Dim reply As DialogResult
        Dim sqm As String
        Dim tstring As String
        Dim temparr(), i As Object
        Dim partySelect As Object
        Dim companySelect As Object
        Dim productSelect As Object
        cn.Open(ConnectionString)
        ' sno goes through RG_SqlInList, so numbers stay unquoted and text values are quoted and
        ' escaped.
        sqm = "SELECT * FROM processing WHERE sno in (" & RG_SqlInList(Convert.ToString(sno)) & ")"
        companySelect = "SELECT * FROM company"
        partySelect = "select * from party where accounttype=30" 'TO GET THE PROCESSOR
        productSelect = "SELECT * FROM product"
        ' The four queries are joined with "::" and split again, so temparr(0) to temparr(3)
        ' follow this order. That order becomes the rst index used when the tables are bound.
        tstring = sqm & "::" & companySelect & "::" & partySelect & "::" & productSelect
        temparr = Split(tstring, "::")
        '''''''''''''''''''''''''''''''''''''''''''

        Dim rst(UBound(temparr)) As ADODB.Recordset
        Dim ocrux2 As CrystalDecisions.CrystalReports.Engine.ReportDocument
        ' Each query is opened as a static recordset on the shared connection, one recordset per
        ' entry in temparr.
        For cntrul = 0 To UBound(temparr)
            rst(cntrul) = New ADODB.Recordset
            rst(cntrul).Open(temparr(cntrul), cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        Next

        ocrux2 = New CrystalDecisions.CrystalReports.Engine.ReportDocument
        rptname = "prodconversion.rpt"
        rptfile = WArea & "\prodconversion.rpt"

        ocrux2 = New CrystalDecisions.CrystalReports.Engine.ReportDocument
        ocrux2.FileName = rptfile

        Dim rsProcessing As ADODB.Recordset, rsProduct As ADODB.Recordset
        rsProcessing = New ADODB.Recordset
        rsProduct = New ADODB.Recordset
        'MANUPULATION
        rsProcessing.Open("SELECT * FROM processingindetail", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        rsProduct.Open("SELECT * FROM product", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        Dim ocrux2subin As CrystalDecisions.CrystalReports.Engine.ReportDocument
        ocrux2subin = New CrystalDecisions.CrystalReports.Engine.ReportDocument
        ocrux2subin = ocrux2.OpenSubreport("in")
        ' Only tables 1 and 2 of the "in" subreport are bound here. Its table 0 keeps whatever
        ' source the report file defines.
        ocrux2subin.Database.Tables(1).SetDataSource(rsProcessing)
        ocrux2subin.Database.Tables(2).SetDataSource(rsProduct)
        '***********************************************************
        If rsProcessing.State = 1 Then rsProcessing.Close()
        ' The same two recordset variables are closed and reopened, with output detail and
        ' products, for the "out" subreport.
        rsProcessing.Open("SELECT * FROM processingoutdetail", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If rsProduct.State = 1 Then rsProduct.Close()
        rsProduct.Open("SELECT * FROM product", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        Dim ocrux2subout As CrystalDecisions.CrystalReports.Engine.ReportDocument
        ocrux2subout = New CrystalDecisions.CrystalReports.Engine.ReportDocument
        ocrux2subout = ocrux2.OpenSubreport("out")
        ocrux2subout.Database.Tables(1).SetDataSource(rsProcessing)
        ocrux2subout.Database.Tables(2).SetDataSource(rsProduct)

        ' Report table cntrul gets recordset cntrul, the query order built above.
        For cntrul = 0 To ocrux2.Database.Tables.Count - 1
            ocrux2.Database.Tables(cntrul).SetDataSource(rst(cntrul))
        Next cntrul

        Dim mfrm As Sk_FrmReport
        mfrm = New Sk_FrmReport
        With mfrm
            .Text = "Print Preview"
            ' The report is verified and refreshed after all of its sources are set, then handed
            ' to both the designer control and the viewer before the modal dialog opens.
            ocrux2.VerifyDatabase()
            ocrux2.Refresh()
            .CRDesignerCtrl1.ReportObject = ocrux2
            .Sk_CViewer.ReportSource = ocrux2
            .Sk_CViewer.Zoom(100)
            .ShowDialog()
            ' The report and connection are closed only after the dialog returns.
            ocrux2.Close()
            cn.Close()
            mfrm.Close()
            ocrux2.Dispose()
            ' The temporary report is copied back over prodconversion.rpt when Sk_FileExists
            ' reports it, and is then deleted.
            If Sk_FileExists("Sk_TempReport.rpt") = True Then
                tf = CreateObject("Scripting.FilesystemObject")
                tf1 = WArea & "\Sk_TempReport.rpt"
                tf2 = WArea & "\" & rptname
                tf.CopyFile(tf1, tf2)
                tf.DeleteFile(tf1)
            End If
        End With

    End Sub

    ''' <summary>
    ''' Turns a comma-separated string into SQL IN-list items. Each part is trimmed, and a part that
    ''' parses as an invariant-culture decimal is written back unquoted in canonical form. For
    ''' example, "12, 007,abc" becomes 12,7,'abc'.
    ''' </summary>
    Private Function RG_SqlInList(ByVal values As String) As String
        Dim result As String = ""
        For Each part As String In Split(values, ",")
            Dim item As String = Trim(part)
            Dim num As Decimal
            ' NumberStyles.Number accepts a sign and a decimal point. Decimal keeps its scale, so
            ' 12.50 stays 12.50 while leading zeros are dropped.
            If Decimal.TryParse(item, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, num) Then
                item = num.ToString(Globalization.CultureInfo.InvariantCulture)
            Else
                ' One outer pair of quotes is removed and doubled quotes are undone first, so an
                ' already quoted 'O''Brien' is not escaped twice. It comes out again as
                ' 'O''Brien'.
                If item.Length >= 2 AndAlso item.StartsWith("'") AndAlso item.EndsWith("'") Then
                    item = Replace(item.Substring(1, item.Length - 2), "''", "'")
                End If
                item = "'" & Replace(item, "'", "''") & "'"
            End If
            ' An empty part still becomes an item, '' (an empty quoted string), so an empty input
            ' yields '' rather than an empty list.
            If result = "" Then
                result = item
            Else
                result = result & "," & item
            End If
        Next
        Return result
    End Function

End Module
