Option Strict Off
Option Explicit On

Imports ADODB
Imports System.IO
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Partial Module asModSaleInvoicePrint

    ''' <summary>
    ''' Prints the sale invoices of the comma list P_Invno with the report P_RptName in WArea. It
    ''' writes one temp3 tax and adjustment row per invoice, binds eleven recordsets by position
    ''' (header, lines, Party, Product, Stock, Company, Pcopymaster, Sizedata, Unit, returns,
    ''' Doctor) to the report and to every subreport, then previews, prints or exports, or with
    ''' MailInvoice 1 only writes a PDF and returns its file name. P_Invno is left as it came.
    ''' </summary>
    Public Function SK_SaleInvoicePreview(ByRef P_RptName As String, ByRef P_Invno As String, ByRef P_Invtype As String, ByRef P_MTable As String,
                                          ByRef P_Dtable As String, Optional ByRef P_Type As Integer = 0, Optional ByRef P_PrtSetup As Integer = 0, Optional ByRef P_Papersize As Integer = 0, Optional ByRef P_Height As Integer = 0, Optional ByRef P_Width As Integer = 0, Optional ByRef P_Orientation As Integer = 0, Optional ByRef P_Top As Integer = 0, Optional ByRef P_Bottom As Integer = 0, Optional ByRef P_Left As Integer = 0, Optional ByRef P_Right As Integer = 0, Optional ByRef NoofCopies As Short = 0, Optional ByRef P_ProdOrder As Short = 0, Optional ByRef ShowCurBal As Short = 0, Optional ByRef P_CreditAdj As Boolean = False, Optional ByRef P_HLine As Boolean = False, Optional ByRef P_ExtraLines As Short = 0, Optional ByRef MailInvoice As Short = 0, Optional ByRef PdfFileName As String = "", Optional ByRef PdfFileLocation As String = "") As Object
        ' As in the other SK_…Preview functions, a failing statement is skipped and the print goes on with what
        ' the earlier steps left.
        On Error Resume Next
        Dim SalesInvCon As New ADODB.Connection
        Dim TempRs As ADODB.Recordset
        Dim ObjF As New Sk_FrmReport
        Dim RPt As New ReportDocument
        Dim BillInv() As String = Split(P_Invno, ",")
        Dim InvList As String = "", Marks As String = "", VCols As String = ""
        Dim AccName, OnAmt, TaxAmt, OneOn, OneTax, CurBal, ExpFile As String
        Dim AdjNo, AdjDate, AdjGross, AdjAmt, AdjBal As Object
        Dim TotOnAmt, TotTax, Balance As Double
        Dim Pcode As Integer
        Dim Invdate As Date
        Dim j, k, tcnt As Integer

        If Val(NoofCopies) = 0 Then NoofCopies = 1
        ' InvList is the quoted list RG_PrepareTaxCalProductWise takes ('A1','B''2'); the
        ' queries below get one ? per invoice instead (Marks) and the numbers as parameters.
        For j = 0 To UBound(BillInv)
            If j > 0 Then InvList &= "," : Marks &= ","
            InvList &= "'" & Replace(BillInv(j), "'", "''") & "'"
            Marks &= "?"
        Next

        SalesInvCon.Open(ConnectionString)
        ObjF.Text = "Print Preview"
        ShowAdj = P_CreditAdj

        SalesInvCon.Execute("delete from temp3")
        For j = 0 To UBound(BillInv)
            SK_InvTaxDetail(BillInv(j), SalesInvCon, 1, 0, "")
            AdjNo = "" : AdjDate = "" : AdjGross = "" : AdjAmt = "" : AdjBal = ""
            If ShowAdj Then Sk_BillAdjustmentDetail(BillInv(j), 1, SalesInvCon, AdjNo, AdjDate, AdjGross, AdjAmt, AdjBal, Nothing, Nothing)

            ' One vbCr-separated line per tax account in each of the three lists; the totals add
            ' the amounts as rounded to two places.
            AccName = "" : OnAmt = "" : TaxAmt = "" : TotOnAmt = 0 : TotTax = 0
            TempRs = SK_SaleOpen("Select * From Invtaxdetail Where Invno = ? And Val(Type) = 1", SalesInvCon, BillInv(j))
            While Not TempRs.EOF
                OneOn = Format(If(IsDBNull(TempRs.Fields("TaxOnAmt").Value), 0, TempRs.Fields("TaxOnAmt").Value), "########0.00")
                OneTax = Format(If(IsDBNull(TempRs.Fields("TaxAmt").Value), 0, TempRs.Fields("TaxAmt").Value), "########0.00")
                If AccName <> "" Then AccName &= vbCr : OnAmt &= vbCr : TaxAmt &= vbCr
                AccName &= If(TempRs.Fields("Accountname").Value & "" <> "", TempRs.Fields("Accountname").Value & "", "BLANK")
                OnAmt &= OneOn
                TaxAmt &= OneTax
                TotOnAmt += Val(OneOn)
                TotTax += Val(OneTax)
                TempRs.MoveNext()
            End While
            TempRs.Close()

            ' Every print counts in printcopy; the balance, when asked for, is the party's as of
            ' the day after the invoice date.
            Pcode = 0 : Balance = 0
            TempRs = SK_SaleOpen("select invdate,pcode from " & P_MTable & " where invno = ?", SalesInvCon, BillInv(j))
            If TempRs.RecordCount > 0 Then
                Pcode = TempRs.Fields("pcode").Value
                Invdate = TempRs.Fields("invdate").Value
                SK_SaleOpen("update " & P_MTable & " set printcopy=printcopy+1 where invno=?", SalesInvCon, BillInv(j))
                If Val(ShowCurBal) > 0 Then Balance = ReturnBalance(Pcode, Invdate.AddDays(1), "")
            End If
            TempRs.Close()
            If Balance < 0 Then CurBal = Format(-Balance, "######0.00") & " Cr." Else CurBal = Format(Balance, "######0.00") & " Dr."

            SK_SaleOpen("insert into temp3 (InvNo,AccName,AccOnAmt,AccTax,TotalOnTaxAmt,TotalTaxAmt,pcode,curbal,AdjBillno,AdjBillDate,AdjBillGross,AdjAmt,AdjBalance) values (?,?,?,?,?,?,?,?,?,?,?,?,?)", SalesInvCon,
                        BillInv(j), AccName, OnAmt, TaxAmt, Format(TotOnAmt, "########0.00##"), Format(TotTax, "########0.00##"), Pcode, CurBal, AdjNo, If(AdjDate & "" = "", DBNull.Value, AdjDate), AdjGross, AdjAmt, AdjBal)
        Next

        RG_PrepareTaxCalProductWise(InvList, 0, 0, "")

        For Each Pre As String In {"UV", "FUV", "RUV"}
            For k = 1 To 15 : VCols &= ",AA." & Pre & k & " As " & Pre & k : Next
        Next

        Dim Strsql As String = "SELECT " & P_MTable & ".*,temp3.Accname As Accname,temp3.AccOnAmt As AccOnAmt,temp3.AccTax As AccTax,temp3.TotalOnTaxAmt As TotalOnTaxAmt,temp3.TotalTaxAmt As TotalTaxAmt," &
            "district.districtname As districtname,area.areaname As areaname,state.statename As statename,msr.msrname As msrname,asm.asmname As asmname,rsm.rsmname As rsmname,dsm.dsmname As dsmname," &
            "temp3.AdjBillno As AdjBillno,temp3.AdjBillDate As AdjBillDate,temp3.AdjBillGross As AdjBillGross,temp3.AdjAmt As AdjAmt,temp3.AdjBalance As AdjBalance,Party_S.Pname As SalesMan,temp3.curbal As Curbal" &
            " FROM ((((((" & P_MTable & " LEFT JOIN party ON " & P_MTable & ".pcode = party.pcode) LEFT JOIN (msr LEFT JOIN (asm LEFT JOIN (rsm LEFT JOIN dsm ON rsm.dsmno = dsm.dsmno) ON asm.rsmno = rsm.rsmno) ON msr.asmno = asm.asmno) ON party.msrno = msr.msrno)" &
            " LEFT JOIN district ON party.partydistrict = district.districtno) LEFT JOIN area ON district.areano = area.areano) LEFT JOIN state ON area.stateno = state.stateno)" &
            " LEFT JOIN party AS Party_S ON " & P_MTable & ".Salespersonno = Party_S.pcode) LEFT JOIN temp3 ON " & P_MTable & ".invno = temp3.invno" &
            " WHERE " & P_MTable & ".invno IN (" & Marks & ") AND " & P_MTable & ".Type = ?"
        ' Lines: the tax plan's first component only (or none), temp4 of RG_PrepareTaxCalProductWise
        ' and the OutDetailVariety quantities of entry type 1101.
        Dim StrDet As String = "SELECT " & P_Dtable & ".*,taxplan.[percent] AS Taxpercent,taxplan.printname AS TaxPrintname,party.pname AS Taxaccountname,party_1.pname AS Postingaccountname,temp4.string1,temp4.string2,temp4.string3,temp4.double1" & VCols &
            " FROM ((((" & P_Dtable & " LEFT JOIN (" & SK_SaleVariety("OutDetailVariety", Marks, 1101) & ") AS AA ON (" & P_Dtable & ".invno = AA.invno) AND (" & P_Dtable & ".pno1 = AA.pno1) AND (" & P_Dtable & ".batchno = AA.batchno) AND (" & P_Dtable & ".productPos = AA.productPos))" &
            " LEFT JOIN taxplan ON " & P_Dtable & ".taxper = taxplan.taxname) LEFT JOIN party ON taxplan.account = party.pcode) LEFT JOIN party AS party_1 ON taxplan.taxplanaccount = party_1.pcode)" &
            " LEFT JOIN temp4 ON (" & P_Dtable & ".invno = temp4.InvNo) AND (" & P_Dtable & ".pno1 = temp4.double2) AND (" & P_Dtable & ".batchno = temp4.string4) AND (" & P_Dtable & ".RecPos = temp4.double3)" &
            " WHERE " & P_Dtable & ".invno IN (" & Marks & ") AND IIF(taxplan.orderby Is Null,1,taxplan.orderby) = 1 ORDER BY " & P_Dtable & ".invno," & P_Dtable & ".RecPos"
        ' Returns against these invoices (Creditno) with the InDetailVariety quantities of entry type 1102.
        Dim StrRet As String = "SELECT Salesreturndetail.*,taxplan.[percent] AS Taxpercent,taxplan.printname AS TaxPrintname,party.pname AS Taxaccountname,party_1.pname AS Postingaccountname" & VCols &
            " FROM (((Salesreturndetail LEFT JOIN (" & SK_SaleVariety("InDetailVariety", Marks, 1102) & ") AS AA ON (Salesreturndetail.Creditno = AA.invno) AND (Salesreturndetail.pno1 = AA.pno1) AND (Salesreturndetail.batchno = AA.batchno) AND (Salesreturndetail.productPos = AA.productPos))" &
            " LEFT JOIN taxplan ON Salesreturndetail.taxtype = taxplan.taxname) LEFT JOIN party ON taxplan.account = party.pcode) LEFT JOIN party AS party_1 ON taxplan.taxplanaccount = party_1.pcode" &
            " WHERE Salesreturndetail.Creditno IN (" & Marks & ") AND IIF(taxplan.orderby Is Null,1,taxplan.orderby) = 1"

        ' Recordset n goes to report table n, and to table n of every subreport.
        Dim SalesAdoRs() As ADODB.Recordset = {SK_SaleOpen(Strsql, SalesInvCon, BillInv, P_Invtype), SK_SaleOpen(StrDet, SalesInvCon, BillInv, BillInv, BillInv, BillInv),
            SK_SaleOpen("Select * From Party", SalesInvCon), SK_SaleOpen("Select * From Product", SalesInvCon), SK_SaleOpen("Select * From Stock", SalesInvCon), SK_SaleOpen("Select * From Company", SalesInvCon),
            SK_SaleOpen("Select * From Pcopymaster Where Val(Pcopyno) Between 1 And ?", SalesInvCon, CInt(NoofCopies)), SK_SaleOpen("Select * From Sizedata Where recordof = ?", SalesInvCon, P_Invtype),
            SK_SaleOpen("Select * From Unit", SalesInvCon), SK_SaleOpen(StrRet, SalesInvCon, BillInv, BillInv, BillInv, BillInv), SK_SaleOpen("Select * From Doctor", SalesInvCon)}

        ' A report whose first table has a PaymentQrCode field gets the header rows with a UPI
        ' payment QR image each, made before the binding reads the header recordset.
        Dim QrRs As ADODB.Recordset = Nothing
        If SaleReportFileHasPaymentQrCode(WArea & "\" & P_RptName) Then QrRs = CreateSalePaymentQrData(SalesAdoRs(0), ConnectionString)

        RPt.FileName = WArea & "\" & P_RptName
        For tcnt = 0 To RPt.Database.Tables.Count - 1
            RPt.Database.Tables(tcnt).SetDataSource(SalesAdoRs(tcnt))
        Next
        ' Where Crystal cannot take a disconnected recordset without extra configuration, the QR
        ' rows go over as a DataTable; a failed recordset binding keeps the plain sale data.
        If QrRs IsNot Nothing Then
            If CrystalSupportsConfigFreeDisconnectedData() Then
                TrySetSalePaymentQrData(RPt.Database.Tables(0), QrRs)
            Else
                Dim QrTable As DataTable = CreateEmptyCrystalTable(QrRs)
                Do Until QrRs.EOF
                    Dim QrRow As DataRow = QrTable.NewRow()
                    For k = 0 To QrRs.Fields.Count - 1
                        QrRow(k) = QrRs.Fields(k).Value
                    Next
                    QrTable.Rows.Add(QrRow)
                    QrRs.MoveNext()
                Loop
                RPt.Database.Tables(0).SetDataSource(QrTable)
            End If
        End If
        For j = 0 To RPt.Subreports.Count - 1
            For tcnt = 0 To RPt.Subreports(j).Database.Tables.Count - 1
                RPt.Subreports(j).Database.Tables(tcnt).SetDataSource(SalesAdoRs(tcnt))
            Next
            If SK_IsHsnSummarySubreport(SK_CollectSubreportContentReferences(RPt.Subreports(j)), P_RptName) Then SK_ShowHsnSummarySection(RPt, RPt.Subreports(j), P_RptName)
        Next
        RPt.VerifyDatabase()
        RPt.Refresh()

        RPt.PrintOptions.PaperSize = P_Papersize
        If P_Papersize = 256 Then RPt.PrintOptions.PaperSize = PaperSize.DefaultPaperSize
        If P_Orientation = 1 Then RPt.PrintOptions.PaperOrientation = PaperOrientation.Portrait
        If P_Orientation = 2 Then RPt.PrintOptions.PaperOrientation = PaperOrientation.Landscape
        Dim pm As PageMargins = RPt.PrintOptions.PageMargins
        If P_Top > 0 Then pm.topMargin = Sk_ConvInchtoPixel(P_Top)
        If P_Bottom > 0 Then pm.bottomMargin = Sk_ConvInchtoPixel(P_Bottom)
        If P_Left > 0 Then pm.leftMargin = Sk_ConvInchtoPixel(P_Left)
        If P_Right > 0 Then pm.rightMargin = Sk_ConvInchtoPixel(P_Right)
        RPt.PrintOptions.ApplyPageMargins(pm)
        RPt.PrintOptions.PrinterName = PrinterNamejk

        If MailInvoice = 1 Then
            ' The PDF goes to PdfFileLocation as PdfFileName when given, else to
            ' OPERATION\MAILDOC as SALE_<numbers>.pdf.
            Dim FolderPath As String = If(Trim(PdfFileLocation) <> "", PdfFileLocation, My.Application.Info.DirectoryPath & "\OPERATION\MAILDOC")
            Directory.CreateDirectory(FolderPath)
            ExpFile = If(Trim(PdfFileName) <> "", PdfFileName, "SALE_" & P_Invno & ".pdf")
            RPt.ExportToDisk(ExportFormatType.PortableDocFormat, FolderPath & "\" & ExpFile)
            SK_SaleInvoicePreview = ExpFile
        ElseIf P_Type = 0 Then
            ObjF.Sk_CViewer.ReportSource = RPt
            ObjF.Sk_CViewer.Zoom(100)
            ObjF.ShowDialog()
        Else
            ExpFile = Sk_ExportCrystalReport(RPt, P_Type, "SALE-" & P_Invno, 1)
            If LTrim(RTrim(ExpFile)) <> "" Then
                ' In one-by-one printing the caller merges, opens and deletes the PDF parts.
                If oneByOnePrint And P_Type = 5 Then
                    PdfFilesForMerge &= If(PdfFilesForMerge = "", "", ",") & Path.GetFullPath(ExpFile)
                Else
                    ShellExecute(ObjF.Handle.ToInt32, "Open", ExpFile, vbNullString, vbNullString, SW_SHOWMAXIMIZED)
                End If
            End If
        End If

        For tcnt = 0 To UBound(SalesAdoRs)
            SalesAdoRs(tcnt).Close()
        Next
        SalesInvCon.Close()
        If Sk_FileExists("Sk_TempReport.rpt") Then
            File.Copy(WArea & "\Sk_TempReport.rpt", WArea & "\" & P_RptName, True)
            File.Delete(WArea & "\Sk_TempReport.rpt")
        End If
        ReleaseReportResources(RPt, ObjF)
    End Function

    ''' <summary>
    ''' Opens Sql on Con with the values bound in order to its ? marks; a String array among the
    ''' values gives one value per item. A failing query is logged and gives a recordset that is
    ''' not open, so that its report table gets no rows.
    ''' </summary>
    Private Function SK_SaleOpen(ByVal Sql As String, ByVal Con As ADODB.Connection, ByVal ParamArray Vals() As Object) As ADODB.Recordset
        On Error GoTo ErrLog
        Dim Cmd As New ADODB.Command
        Dim Rs As New ADODB.Recordset
        Cmd.ActiveConnection = Con
        Cmd.CommandText = Sql
        For Each V As Object In Vals
            For Each Item As Object In If(TypeOf V Is String(), V, New Object() {V})
                Cmd.Parameters.Append(Cmd.CreateParameter("p", If(TypeOf Item Is Integer OrElse TypeOf Item Is Short, DataTypeEnum.adInteger, DataTypeEnum.adVarWChar), ParameterDirectionEnum.adParamInput, Math.Max(1, Len(Item & "")), Item))
            Next
        Next
        Rs.Open(Cmd, , CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        Return Rs
ErrLog:
        LogErrorjk("SK_SaleInvoicePreview", Err.Number, ErrorToString(), Erl())
        Return Rs
    End Function

    ''' <summary>
    ''' The variety quantities of VTable (OutDetailVariety or InDetailVariety) for the invoices of
    ''' Marks and entry type EntType, summed per line: columns [1] to [15] of the rows with QFR Q
    ''' (or none) as UV1 to UV15, of F as FUV1 to FUV15 and of R as RUV1 to RUV15. It takes the
    ''' invoice numbers three times.
    ''' </summary>
    Private Function SK_SaleVariety(ByVal VTable As String, ByVal Marks As String, ByVal EntType As Integer) As String
        Dim Pre() As String = {"UV", "FUV", "RUV"}
        Dim Cond() As String = {"(QFR Is Null Or QFR = '' Or QFR = 'Q')", "QFR = 'F'", "QFR = 'R'"}
        Dim Sums As String = "", Parts As String = "", Cols As String
        Dim G, k As Integer
        For G = 0 To 2
            Cols = ""
            For k = 0 To 44
                Cols &= If(k \ 15 = G, ",[" & (k Mod 15 + 1) & "]", ",0") & " AS " & Pre(k \ 15) & (k Mod 15 + 1)
                If G = 0 Then Sums &= ",SUM(" & Pre(k \ 15) & (k Mod 15 + 1) & ") AS " & Pre(k \ 15) & (k Mod 15 + 1)
            Next
            If G > 0 Then Parts &= " UNION ALL "
            Parts &= "SELECT invno,pno1,batchno,productPos" & Cols & " FROM " & VTable & " WHERE " & Cond(G) & " AND invno IN (" & Marks & ") AND EntType = " & EntType
        Next
        Return "SELECT invno,pno1,batchno,productPos" & Sums & " FROM (" & Parts & ") AS V GROUP BY invno,pno1,batchno,productPos"
    End Function

End Module
