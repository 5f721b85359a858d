' Builds Crystal Reports documents for three kinds of printout from ADO recordsets, then either
' shows each in a viewer dialog or exports it and opens the exported file. Each public function
' assembles an ordered list of SELECT statements joined with "::", splits it, and opens one static
' recordset per statement on a single shared connection. It then binds recordset i to report table
' i purely by position, so the statement order must match the table order inside the .rpt file. A
' copy-number list built from NoofCopies picks the PCopymaster rows. After output, a leftover
' Sk_TempReport.rpt in WArea is copied over the report file and deleted.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports ADODB

Partial Module asModSaleInvoicePrint


#Region "Direct dispatch Function For Preview Of Reports  "


    ''' <summary>
    ''' Prints the LR dispatch report for one or more LR serial numbers, given in P_Invno as a
    ''' comma-separated list.
    ''' </summary>
    Public Function rKLrDisPatchPreview(ByVal P_RptName As String, ByVal P_Invno As String, _
                                   Optional ByVal P_Type As Integer = 0, Optional ByVal P_PrtSetup As Integer = 0, _
                                   Optional ByVal P_Papersize As Integer = 0, Optional ByVal P_Height As Integer = 0, _
                                   Optional ByVal P_Width As Integer = 0, Optional ByVal P_Orientation As Integer = 0, _
                                   Optional ByVal P_Top As Integer = 0, Optional ByVal P_Bottom As Integer = 0, _
                                   Optional ByVal P_Left As Integer = 0, Optional ByVal P_Right As Integer = 0, _
                                   Optional ByVal NoofCopies As Integer = 0, _
                                   Optional ByVal P_ProdOrder As Integer = 0)
        ' With On Error Resume Next, any failing step is skipped and execution continues with the
        ' next line. This covers a query error, a missing .rpt file or a binding mismatch, so the
        ' function can finish without output and without raising.
        On Error Resume Next
        Dim CriReportname As String
        Dim RSOrg As String
        Dim RSTemp As String
        Dim i As Integer
        Dim StrSql As String = String.Empty
        Dim StrSql1 As String = String.Empty
        Dim StrSql2 As String = String.Empty
        Dim StrSql3 As String = String.Empty
        Dim StrSql4 As String = String.Empty
        Dim StrSql5 As String = String.Empty
        Dim StrSql6 As String = String.Empty
        Dim StrSql7 As String = String.Empty
        Dim StrSql8 As String = String.Empty
        Dim StrSql9 As String = String.Empty
        Dim StrSql10 As String = String.Empty
        Dim CopyNo As Integer
        Dim CopyNos As String
        Dim TotalCopies As Integer
        Dim rptConn As New ADODB.Connection
        Dim rstemp1 As New ADODB.Recordset
        Dim reportstr() As String
        Dim P_ReportPath As String
        Dim ReportCD As New ReportDocument
        Dim DispFso As Object
        Dim rsTables() As Recordset
        Dim frmReport As New Sk_FrmReport
        Dim frmreport1 As Sk_FrmReport = frmReport

        ' An omitted or zero copy count becomes 1, so at least one PCopymaster row is requested.
        If Val(CStr(NoofCopies)) = 0 Then NoofCopies = 1
        TotalCopies = NoofCopies
        CopyNos = ""
        ' Builds a quoted list of copy numbers 1..N. For example, NoofCopies = 3 gives
        ' "'1','2','3'". The Else branch is reached only for a negative count.
        If Val(TotalCopies) > 0 Then
            CopyNo = 1
            Do Until Val(CopyNo) > Val(TotalCopies)
                If CopyNos = "" Then
                    CopyNos = "'" & CopyNo & "'"
                Else
                    CopyNos = CopyNos & ",'" & CopyNo & "'"
                End If
                CopyNo = CopyNo + 1
            Loop
        Else
            CopyNos = "'1'"
        End If
        ' One connection serves every recordset below; it must be open before the Open calls in
        ' the loop and is closed only after output.
        rptConn.Open(ConnectionString)

        ' SqlInList lets P_Invno carry several keys. For example, "5, 7" becomes "sno in (5,7)",
        ' so LR and LRdetail rows for all listed entries are loaded.
        StrSql10 = "SELECT * from LR WHERE sno in (" & SqlInList(P_Invno) & ") "
        StrSql8 = "SELECT * from LRdetail WHERE sno in (" & SqlInList(P_Invno) & ")"
        StrSql7 = "SELECT * from party"
        StrSql6 = "SELECT * from district"
        StrSql5 = "SELECT * FROM company"
        ' Pcopyno is passed through the database's val function and compared with the quoted copy
        ' numbers built above.
        StrSql4 = "SELECT * from PCopymaster where val(Pcopyno) in (" & CopyNos & ")"
        ' The UNION ALL tags each row with a literal EntryType ('Sale' or 'transferout') so the
        ' report can tell the two sources apart. Both branches must list the same columns in the
        ' same order. No WHERE clause is applied, so every row of both tables is read.
        StrSql3 = "SELECT * FROM (Select 'Sale' as EntryType ,address1,address2,ADDRESSOFDELIVERY,ADDRESSOFSUPPLY,adjustment,amount,AutoInc,bank,billingon,bstno,camount,cashdiscount,cashdiscounton,cashdiscountper,cgross,challandate,challanno,CMrpRpl,cnoofitem,consgdate,consgno,COtherAdj,couriername,cproddiscount,cprodtax,croundedoff,CSNO,CSrPostinginAccount,DELIVERYPARTYCODE,DELIVERYPARTYGSTIN,DELIVERYSTATE,DIGITALSIGNATURE,Doctorno,dstring1,dstring2,duedate,ExciseValue,extratot,extratotper,frieght,gross,GSTINTYPE,GSTRESPONSE,GSTUPLOADED,HName,Intactcase,IntimationDate,invdate,INVMODE,INVNATURE,invno,invoicetype,InvTime,invtype,lrdate,lrdispatch,lrno,masterdis,mastertax,msrno,nofcases,noitem,NonIntactcase,numberd,OpenLoc,orderdate,orderno,orderShift,OtherAdj,packno,padjustment,paid,PartyDistanceInKM,partypincode,pcode,PDetail,phone1,PLACEOFDELIVERY,PLACEOFSUPPLY,poldariamt,postinginaccount,postinginreport,PrintCopy,privatemark,prodwisediscount,prodwisetax,quotationno,rdpermit,RefbyName,RefundAmt,remarks,Remarks2,RmDate,RmTime,roundedoff,salesperson,salespersonno,saletax,saletaxper,SeriesName,SOrderBy,SPlan,STATECODE,STATECODESUPPLY,SubSupplyNo,SUPDELIVERYISSAME,taxes,taxno,TEMPLATENAME,tot,total,totaltax,totper,TransID,TransModeNo,transport,type,VehicleNo,Ward from sale union all select  'transferout' as EntryType ,address1,address2,ADDRESSOFDELIVERY,ADDRESSOFSUPPLY,adjustment,amount,AutoInc,bank,billingon,bstno,camount,cashdiscount,cashdiscounton,cashdiscountper,cgross,challandate,challanno,CMrpRpl,cnoofitem,consgdate,consgno,COtherAdj,couriername,cproddiscount,cprodtax,croundedoff,CSNO,CSrPostinginAccount,DELIVERYPARTYCODE,DELIVERYPARTYGSTIN,DELIVERYSTATE,DIGITALSIGNATURE,DoctorNo,dstring1,dstring2,duedate,ExciseValue,extratot,extratotper,frieght,gross,GSTINTYPE,GSTRESPONSE,GSTUPLOADED,HName,Intactcase,IntimationDate,invdate,INVMODE,INVNATURE,invno,invoicetype,InvTime,invtype,lrdate,lrdispatch,lrno,masterdis,mastertax,msrno,nofcases,noitem,NonIntactcase,numberd,OpenLoc,orderdate,orderno,orderShift,OtherAdj,packno,padjustment,paid,PartyDistanceInKM,partypincode,pcode,PDetail,phone1,PLACEOFDELIVERY,PLACEOFSUPPLY,poldariamt,postinginaccount,postinginreport,PrintCopy,privatemark,prodwisediscount,prodwisetax,quotationno,rdpermit,Refbyname,RefundAmt,remarks,remarks2,RmDate,RmTime,roundedoff,salesperson,salespersonno,saletax,saletaxper,SeriesName,SOrderby,SPlan,STATECODE,STATECODESUPPLY,SubSupplyNo,SUPDELIVERYISSAME,taxes,taxno,TEMPLATENAME,tot,total,totaltax,totper,TransID,TransModeNo,transport,type,VehicleNo,Ward from transferout)"
        StrSql2 = "SELECT * FROM transferout"
        StrSql1 = "SELECT * FROM openingbalance"

        ' The position of each statement in this string is the index of the report table it feeds:
        ' LR is table 0, LRdetail is table 1, and so on through openingbalance at index 8.
        ' Reordering these breaks the report's data.
        StrSql = StrSql10 & "::" & StrSql8 & "::" & StrSql7 & "::" & StrSql6 & "::" & StrSql5 & "::" & StrSql4 & "::" & StrSql3 & "::" & StrSql2 & "::" & StrSql1
        ' "::" is the separator, so no statement may itself contain "::" or it would be split into
        ' two broken queries.
        reportstr = Split(StrSql, "::")
        ' The array is sized to the number of statements, for example nine statements give indices
        ' 0 to 8.
        ReDim rsTables(UBound(reportstr))
        For i = LBound(reportstr) To UBound(reportstr)
            rsTables(i) = New Recordset
            rsTables(i).Open(reportstr(i), rptConn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        Next


        ' Replaces the document created at declaration with a fresh one before loading the report
        ' file.
        ReportCD = Nothing
        ReportCD = New ReportDocument
        P_ReportPath = WArea & "\" & P_RptName
        ReportCD.FileName = P_ReportPath
        ' Report table i receives recordset i. A report with more tables than statements leaves
        ' the extra tables unbound, because the error from the out-of-range index is skipped.
        For i = 0 To ReportCD.Database.Tables.Count - 1
            ReportCD.Database.Tables(i).SetDataSource(rsTables(i))
        Next

        ' VerifyDatabase and Refresh run only after every table has its data source, so the report
        ' reads the recordsets just bound.
        ReportCD.VerifyDatabase()
        ReportCD.Refresh()
        ' Paper size is fixed to A4 here, whatever the size-related arguments hold.
        ReportCD.PrintOptions.PaperSize = PaperSize.PaperA4
        ' Copies the left margin into the right one and keeps top and bottom. For example, left
        ' 200 and right 500 become 200 and 200.
        Dim Mypagemargin As PageMargins = ReportCD.PrintOptions.PageMargins
        Mypagemargin.rightMargin = Mypagemargin.leftMargin
        ReportCD.PrintOptions.ApplyPageMargins(Mypagemargin)
        ReportCD.PrintOptions.PrinterName = PrinterNamejk

        ' P_Type 0 shows the modal viewer at 100% zoom. Any other value is passed to
        ' Sk_ExportCrystalReport as the export kind.
        If P_Type = 0 Then
            frmreport1.Sk_CViewer.ReportSource = ReportCD
            frmreport1.Sk_CViewer.Zoom(100)
            frmreport1.ShowDialog()
            frmreport1.Close()
        Else
            ' The export name joins a fixed prefix and the raw key text. For example, P_Invno "12"
            ' gives "LrDisPatch-12", and "5,7" gives "LrDisPatch-5,7".
            CriReportname = "LrDisPatch" & "-" & P_Invno
            RSTemp = Sk_ExportCrystalReport(ReportCD, P_Type, CriReportname, 1)
            ' A blank path from the export means nothing was produced, so nothing is opened.
            ' Otherwise the Windows shell opens the file with show command 3, maximized.
            If LTrim(RTrim(RSTemp)) <> "" Then
                ShellExecute(frmReport.Handle.ToInt32, "Open", RSTemp, Nothing, Nothing, 3)
            End If
        End If
        ' The connection and the report document are released only after viewing or exporting has
        ' finished, since both still read the recordsets until then.
        rptConn.Close()
        ReportCD.Close()
        ReportCD.Dispose()
        ' If Sk_FileExists reports Sk_TempReport.rpt, the file WArea\Sk_TempReport.rpt is copied
        ' over WArea\P_RptName and then deleted.
        If Sk_FileExists("Sk_TempReport.rpt") Then
            DispFso = CreateObject("Scripting.FilesystemObject")
            RSTemp = WArea & "\Sk_TempReport.rpt"
            RSOrg = WArea & "\" & P_RptName
            Call DispFso.CopyFile(RSTemp, RSOrg)
            Call DispFso.DeleteFile(RSTemp)
        End If
        frmreport1 = Nothing
        frmReport.Close()
    End Function
    ''' <summary>
    ''' Prints one party inventory document together with its transit sale and transfer-out rows.
    ''' </summary>
    Public Function rKPartyInventoryPreview(ByVal P_RptName As String, ByVal P_Invno As String, _
                                   Optional ByVal P_Type As Integer = 0, Optional ByVal P_PrtSetup As Integer = 0, _
                                   Optional ByVal P_Papersize As Integer = 0, Optional ByVal P_Height As Integer = 0, _
                                   Optional ByVal P_Width As Integer = 0, Optional ByVal P_Orientation As Integer = 0, _
                                   Optional ByVal P_Top As Integer = 0, Optional ByVal P_Bottom As Integer = 0, _
                                   Optional ByVal P_Left As Integer = 0, Optional ByVal P_Right As Integer = 0, _
                                   Optional ByVal NoofCopies As Integer = 0, _
                                   Optional ByVal P_ProdOrder As Integer = 0)
        On Error Resume Next
        Dim CriReportname As String
        Dim RSOrg As String
        Dim RSTemp As String
        Dim i As Integer
        Dim StrSql As String = String.Empty
        Dim StrSql1 As String = String.Empty
        Dim StrSql2 As String = String.Empty
        Dim StrSql3 As String = String.Empty
        Dim StrSql4 As String = String.Empty
        Dim StrSql5 As String = String.Empty
        Dim StrSql6 As String = String.Empty
        Dim StrSql7 As String = String.Empty
        Dim StrSql8 As String = String.Empty
        Dim StrSql9 As String = String.Empty
        Dim StrSql10 As String = String.Empty
        Dim CopyNo As Integer
        Dim CopyNos As String
        Dim TotalCopies As Integer
        Dim rptConn As New ADODB.Connection
        Dim rstemp1 As New ADODB.Recordset
        Dim reportstr() As String
        Dim P_ReportPath As String
        Dim ReportCD As New ReportDocument
        Dim DispFso As Object
        Dim rsTables() As Recordset
        Dim frmReport As New Sk_FrmReport
        Dim frmreport1 As Sk_FrmReport = frmReport

        ' Same copy-number expansion as in rKLrDisPatchPreview, for example 2 copies give
        ' "'1','2'".
        If Val(CStr(NoofCopies)) = 0 Then NoofCopies = 1
        TotalCopies = NoofCopies
        CopyNos = ""
        If Val(TotalCopies) > 0 Then
            CopyNo = 1
            Do Until Val(CopyNo) > Val(TotalCopies)
                If CopyNos = "" Then
                    CopyNos = "'" & CopyNo & "'"
                Else
                    CopyNos = CopyNos & ",'" & CopyNo & "'"
                End If
                CopyNo = CopyNo + 1
            Loop
        Else
            CopyNos = "'1'"
        End If
        rptConn.Open(ConnectionString)

        ' Val reads only the leading number of P_Invno. For example, "12abc" becomes 12, and
        ' non-numeric text becomes 0, which matches no inventory.
        StrSql10 = "Select * From Inventory Where Inventoryno = " & "(" & Val(P_Invno) & ")"
        StrSql8 = "Select * From Inventorydetail Where Inventoryno = " & "(" & Val(P_Invno) & ")"
        ' Joins each transit row to its sale by transitinvno = Invno and returns the columns of
        ' both tables. A transit row with no matching sale is dropped by the INNER JOIN.
        StrSql7 = "Select inventorydetailtransitsale.*,Sale.* From inventorydetailtransitsale INNER JOIN Sale On inventorydetailtransitsale.transitinvno = Sale.Invno Where inventorydetailtransitsale.Inventoryno = " & "(" & Val(P_Invno) & ")"
        ' Same join as above, but against Transferout for transit rows that point to transfer-out
        ' entries.
        StrSql6 = "Select inventorydetailtransittout.*,Transferout.* From inventorydetailtransittout INNER JOIN Transferout On inventorydetailtransittout.transitinvno = Transferout.Invno Where inventorydetailtransittout.Inventoryno = " & "(" & Val(P_Invno) & ")"
        StrSql5 = "Select * From Party"
        StrSql4 = "Select * From district"
        StrSql3 = "Select * From Product"
        StrSql2 = "Select * From Company"
        ' PCopymaster comes last here, at index 8, whereas the dispatch report puts it at index 5.
        ' Each .rpt has its own table order, and the statement order follows it.
        StrSql1 = "SELECT * from PCopymaster where val(Pcopyno) in (" & CopyNos & ")"


        ' Table order for this report: Inventory 0, Inventorydetail 1, sale transits 2,
        ' transfer-out transits 3, Party 4, district 5, Product 6, Company 7, PCopymaster 8.
        StrSql = StrSql10 & "::" & StrSql8 & "::" & StrSql7 & "::" & StrSql6 & "::" & StrSql5 & "::" & StrSql4 & "::" & StrSql3 & "::" & StrSql2 & "::" & StrSql1
        reportstr = Split(StrSql, "::")
        ReDim rsTables(UBound(reportstr))
        For i = LBound(reportstr) To UBound(reportstr)
            rsTables(i) = New Recordset
            rsTables(i).Open(reportstr(i), rptConn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        Next

        Dim frmcnt As Integer

        ReportCD = Nothing
        ReportCD = New ReportDocument
        P_ReportPath = WArea & "\" & P_RptName
        ReportCD.FileName = P_ReportPath
        For i = 0 To ReportCD.Database.Tables.Count - 1
            ReportCD.Database.Tables(i).SetDataSource(rsTables(i))
        Next
        ' Each subreport's table i is also bound to rsTables(i), restarting from index 0. A
        ' subreport's tables must therefore follow the same leading order as the main statement
        ' list to get the intended data.
        If ReportCD.Subreports.Count > 0 Then
            For frmcnt = 0 To ReportCD.Subreports.Count - 1
                For i = 0 To ReportCD.Subreports(frmcnt).Database.Tables.Count - 1
                    ReportCD.Subreports(frmcnt).Database.Tables(i).SetDataSource(rsTables(i))
                Next
            Next
        End If
        ReportCD.VerifyDatabase()
        ReportCD.Refresh()
        ReportCD.PrintOptions.PaperSize = PaperSize.PaperA4
        Dim Mypagemargin As PageMargins = ReportCD.PrintOptions.PageMargins
        Mypagemargin.rightMargin = Mypagemargin.leftMargin
        ReportCD.PrintOptions.ApplyPageMargins(Mypagemargin)
        ReportCD.PrintOptions.PrinterName = PrinterNamejk

        If P_Type = 0 Then
            frmreport1.Sk_CViewer.ReportSource = ReportCD
            frmreport1.Sk_CViewer.Zoom(100)
            frmreport1.ShowDialog()
            frmreport1.Close()
        Else
            ' Export name is "PartyInventory-" plus the raw P_Invno text.
            CriReportname = "PartyInventory" & "-" & P_Invno
            RSTemp = Sk_ExportCrystalReport(ReportCD, P_Type, CriReportname, 1)
            If LTrim(RTrim(RSTemp)) <> "" Then
                ShellExecute(frmReport.Handle.ToInt32, "Open", RSTemp, Nothing, Nothing, 3)
            End If
        End If
        rptConn.Close()
        ReportCD.Close()
        ReportCD.Dispose()
        If Sk_FileExists("Sk_TempReport.rpt") Then
            DispFso = CreateObject("Scripting.FilesystemObject")
            RSTemp = WArea & "\Sk_TempReport.rpt"
            RSOrg = WArea & "\" & P_RptName
            Call DispFso.CopyFile(RSTemp, RSOrg)
            Call DispFso.DeleteFile(RSTemp)
        End If
        frmreport1 = Nothing
        frmReport.Close()
    End Function
    ''' <summary>
    ''' Prints a rental (property) bill, selected by its sno, with its property, product, stock,
    ''' sale and company data.
    ''' </summary>
    Public Function pmsRentalBillingPreview(ByVal P_RptName As String, ByVal P_Invno As String, _
                                   Optional ByVal P_Type As Integer = 0, Optional ByVal P_PrtSetup As Integer = 0, _
                                   Optional ByVal P_Papersize As Integer = 0, Optional ByVal P_Height As Integer = 0, _
                                   Optional ByVal P_Width As Integer = 0, Optional ByVal P_Orientation As Integer = 0, _
                                   Optional ByVal P_Top As Integer = 0, Optional ByVal P_Bottom As Integer = 0, _
                                   Optional ByVal P_Left As Integer = 0, Optional ByVal P_Right As Integer = 0, _
                                   Optional ByVal NoofCopies As Integer = 0, _
                                   Optional ByVal P_ProdOrder As Integer = 0)
        On Error Resume Next
        Dim CriReportname As String
        Dim RSOrg As String
        Dim RSTemp As String
        Dim i As Integer
        Dim StrSql As String = String.Empty
        Dim StrSql1 As String = String.Empty
        Dim StrSql2 As String = String.Empty
        Dim StrSql3 As String = String.Empty
        Dim StrSql4 As String = String.Empty
        Dim StrSql5 As String = String.Empty
        Dim StrSql6 As String = String.Empty
        Dim StrSql7 As String = String.Empty
        Dim StrSql8 As String = String.Empty
        Dim StrSql9 As String = String.Empty
        Dim StrSql10 As String = String.Empty
        Dim StrSql11 As String = String.Empty
        Dim StrSql12 As String = String.Empty
        Dim StrSql13 As String = String.Empty
        Dim StrSql14 As String = String.Empty
        Dim CopyNo As Integer
        Dim CopyNos As String
        Dim TotalCopies As Integer
        Dim rptConn As New ADODB.Connection
        Dim rstemp1 As New ADODB.Recordset
        Dim reportstr() As String
        Dim P_ReportPath As String
        Dim ReportCD As New ReportDocument
        Dim DispFso As Object
        Dim rsTables() As Recordset
        Dim frmReport As New Sk_FrmReport
        Dim frmreport1 As Sk_FrmReport = frmReport

        ' Same copy-number expansion as the other two functions.
        If Val(CStr(NoofCopies)) = 0 Then NoofCopies = 1
        TotalCopies = NoofCopies
        CopyNos = ""
        If Val(TotalCopies) > 0 Then
            CopyNo = 1
            Do Until Val(CopyNo) > Val(TotalCopies)
                If CopyNos = "" Then
                    CopyNos = "'" & CopyNo & "'"
                Else
                    CopyNos = CopyNos & ",'" & CopyNo & "'"
                End If
                CopyNo = CopyNo + 1
            Loop
        Else
            CopyNos = "'1'"
        End If
        rptConn.Open(ConnectionString)

        ' Val reduces P_Invno to a single number. For example, "8" selects the bill with sno 8,
        ' and non-numeric text selects sno 0.
        StrSql14 = "Select * From PropertyBill Where sno = " & "(" & Val(P_Invno) & ")"

        StrSql13 = "Select * From PropertyBillProductDetails Where sno = " & "(" & Val(P_Invno) & ")"

        StrSql12 = "Select * From PropertyBillDetails Where sno = " & "(" & Val(P_Invno) & ")"


        StrSql11 = "SELECT * FROM PropertyMaster"

        StrSql10 = "Select * From PropertyBlockMaster"

        StrSql9 = "Select * From PropertyFlatTypeMaster"


        StrSql8 = "Select * From Product"

        StrSql7 = "Select * From stock"

        StrSql6 = "Select * From sale"

        StrSql5 = "Select * From saledetail"

        StrSql4 = "Select * From Company"


        ' PCopymaster sits at index 11 for this report.
        StrSql3 = "Select * from PCopymaster where val(Pcopyno) In (" & CopyNos & ")"

        ' Party is queried twice, giving two separate recordsets, so the report tables at indices
        ' 12 and 13 each get their own copy of the same rows.
        StrSql2 = "SELECT * FROM Party"

        StrSql1 = "SELECT * FROM Party"

        ' Fourteen statements give recordsets 0 to 13, with PropertyBill at 0 and
        ' PropertyBillProductDetails at 1. Only PropertyBill, PropertyBillProductDetails and
        ' PropertyBillDetails are filtered by sno; all the others are read whole.
        StrSql = StrSql14 & "::" & StrSql13 & "::" & StrSql12 & "::" & StrSql11 & "::" & StrSql10 & "::" & StrSql9 & "::" & StrSql8 & "::" & StrSql7 & "::" & StrSql6 & "::" & StrSql5 & "::" & StrSql4 & "::" & StrSql3 & "::" & StrSql2 & "::" & StrSql1


        reportstr = Split(StrSql, "::")
        ReDim rsTables(UBound(reportstr))
        For i = LBound(reportstr) To UBound(reportstr)
            rsTables(i) = New Recordset
            rsTables(i).Open(reportstr(i), rptConn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        Next

        Dim frmcnt As Integer

        ReportCD = Nothing
        ReportCD = New ReportDocument
        P_ReportPath = WArea & "\" & P_RptName
        ReportCD.FileName = P_ReportPath
        For i = 0 To ReportCD.Database.Tables.Count - 1
            ReportCD.Database.Tables(i).SetDataSource(rsTables(i))
        Next
        ' Subreports are bound the same way as in rKPartyInventoryPreview, with table i taking
        ' rsTables(i) from index 0.
        If ReportCD.Subreports.Count > 0 Then
            For frmcnt = 0 To ReportCD.Subreports.Count - 1
                For i = 0 To ReportCD.Subreports(frmcnt).Database.Tables.Count - 1
                    ReportCD.Subreports(frmcnt).Database.Tables(i).SetDataSource(rsTables(i))
                Next
            Next
        End If
        ReportCD.VerifyDatabase()
        ReportCD.Refresh()
        ReportCD.PrintOptions.PaperSize = PaperSize.PaperA4
        Dim Mypagemargin As PageMargins = ReportCD.PrintOptions.PageMargins
        Mypagemargin.rightMargin = Mypagemargin.leftMargin
        ReportCD.PrintOptions.ApplyPageMargins(Mypagemargin)
        ReportCD.PrintOptions.PrinterName = PrinterNamejk

        If P_Type = 0 Then
            frmreport1.Sk_CViewer.ReportSource = ReportCD
            frmreport1.Sk_CViewer.Zoom(100)
            frmreport1.ShowDialog()
            frmreport1.Close()
        Else
            ' Export name is "RentalBilling-" plus the raw P_Invno text.
            CriReportname = "RentalBilling" & "-" & P_Invno
            RSTemp = Sk_ExportCrystalReport(ReportCD, P_Type, CriReportname, 1)
            If LTrim(RTrim(RSTemp)) <> "" Then
                ShellExecute(frmReport.Handle.ToInt32, "Open", RSTemp, Nothing, Nothing, 3)
            End If
        End If
        rptConn.Close()
        ReportCD.Close()
        ReportCD.Dispose()
        If Sk_FileExists("Sk_TempReport.rpt") Then
            DispFso = CreateObject("Scripting.FilesystemObject")
            RSTemp = WArea & "\Sk_TempReport.rpt"
            RSOrg = WArea & "\" & P_RptName
            Call DispFso.CopyFile(RSTemp, RSOrg)
            Call DispFso.DeleteFile(RSTemp)
        End If
        frmreport1 = Nothing
        frmReport.Close()
    End Function

    ''' <summary>
    ''' Turns a comma-separated key list into SQL IN-list text. Quoted items stay quoted with inner
    ''' quotes doubled, and every other item becomes a number via Val. For example, "12, 'A'B', x"
    ''' gives "12,'A''B',0". Commas always split items, even inside quotes.
    ''' </summary>
    Private Function SqlInList(ByVal P_List As String) As String
        Dim Result As String = ""
        Dim Item As String
        ' Appending "" turns a Nothing argument into an empty string. An empty list still yields
        ' one empty item, which Val turns into "0".
        For Each Part As String In Split(P_List & "", ",")
            Item = Trim(Part)
            ' The length check keeps a lone "'" from counting as quoted; it falls to Val and
            ' becomes 0. Mid strips the outer quotes before Replace doubles any remaining ones.
            If Len(Item) >= 2 AndAlso Item.StartsWith("'") AndAlso Item.EndsWith("'") Then
                Item = "'" & Replace(Mid(Item, 2, Len(Item) - 2), "'", "''") & "'"
            Else
                Item = CStr(Val(Item))
            End If
            ' The first item starts the result and later items are prefixed with a comma, so the
            ' result has no leading or trailing comma.
            If Result = "" Then
                Result = Item
            Else
                Result = Result & "," & Item
            End If
        Next
        Return Result
    End Function

#End Region

End Module
