' Builds Crystal Reports output for reverse-charge purchase invoices and for reverse-charge
' vouchers, either as an on-screen preview or as an exported file that is then opened. Both
' routines follow the same path: they turn a comma-separated number list into a quoted SQL list,
' call RG_PrepareTaxCalProductWise before any query that joins temp4, and open nine queries in a
' fixed order. They then bind those recordsets to the report's tables by position, apply paper,
' margin and printer settings, and close everything afterwards. The purchase routine also rebuilds
' the shared temp3 table with one tax summary row per invoice. Both routines write the quoted list
' back into the ByRef P_Invno, so the caller sees the changed value.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Partial Module asModSaleInvoicePrint
    ''' <summary>
    ''' Previews or exports the reverse-charge purchase report for one or more purchase numbers
    ''' given as a comma-separated list in P_Invno. P_RptName is a file name inside WArea. P_MTable,
    ''' P_Dtable, P_PrtSetup, P_Height, P_Width and P_ProdOrder are accepted but not read in the
    ''' body.
    ''' </summary>
    Public Function RG_Pur_ReversePreview(ByRef P_RptName As String, ByRef P_Invno As String, ByRef P_MTable As String, ByRef P_Dtable As String, Optional ByRef P_Type As Integer = 0, Optional ByRef P_PrtSetup As Integer = 0, Optional ByRef P_Papersize As Integer = 0, Optional ByRef P_Height As Integer = 0, Optional ByRef P_Width As Integer = 0, Optional ByRef P_Orientation As Integer = 0, Optional ByRef P_Top As Integer = 0, Optional ByRef P_Bottom As Integer = 0, Optional ByRef P_Left As Integer = 0, Optional ByRef P_Right As Integer = 0, Optional ByRef NoofCopies As Short = 0, Optional ByRef P_ProdOrder As Short = 0)
        ' Any runtime error moves on to the next statement, so a failed query or field access
        ' leaves earlier values in place instead of stopping the report.
        On Error Resume Next

        Dim myCurStr As String
        Dim myCurStrc As String
        Dim myFP As String
        Dim myOP As String
        Dim myArr() As String
        Dim myStr1, myStr2, myStr3, myStr4, myStr5, myStr6, myStr7, myStr8, myStr9, myStr10 As String
        Dim myPcode As Integer
        Dim myCurbal As String
        Dim i As Integer
        Dim MyObj1 As Object
        Dim RecCon As ADODB.Connection
        Dim Rs, rs1, rs2 As ADODB.Recordset
        Dim rsArr() As ADODB.Recordset
        Dim Reportpath As String
        Dim Crystalapp As CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim SalePurchase As String
        Dim i1 As Integer
        Dim invno1 As String
        Dim invno2 As String
        Dim InvNoParts() As String
        Dim iRecCnt1 As Integer
        Dim str1, str2, str3 As String
        Dim ldblTaxOnAmt, ldblTaxAmt As Double
        Dim strTaxOnAmt, strTaxAmt As String
        Dim strAccName As String
        Dim myAdjBillno, myAdjBillDate, myAdjBillGross, myAdjAmt, myAdjBalance As String

        Dim iNoofCopies As Integer
        Dim j1 As Integer
        Dim strCopy As String

        Dim Frm_Report As New Sk_FrmReport
        With Frm_Report
            ' Builds the quoted copy-number list for the Pcopymaster filter. For example,
            ' NoofCopies = 3 gives '1','2','3', and zero or a negative count gives '1'.
            iNoofCopies = NoofCopies
            strCopy = ""
            If Val(iNoofCopies) > 0 Then
                j1 = 1
                Do Until Val(j1) > Val(iNoofCopies)
                    If strCopy = "" Then
                        strCopy = "'" & j1 & "'"
                    Else
                        strCopy = (strCopy) & "," & "'" & j1 & "'"
                    End If
                    j1 = j1 + 1
                Loop
            Else
                strCopy = "'1'"
            End If
            RecCon = New ADODB.Connection
            Rs = New ADODB.Recordset
            rs1 = New ADODB.Recordset
            rs2 = New ADODB.Recordset
            RecCon.Open(ConnectionString)
            .Text = "Print Preview"

            ' Type 3 is used both in the Invtaxdetail filter below and as the type argument passed
            ' to SK_InvTaxDetail.
            SalePurchase = "3"

            invno2 = P_Invno
            ' Each part is wrapped in quotes with embedded apostrophes doubled. For example,
            ' "12,15" becomes '12','15', ready for the IN clauses below.
            InvNoParts = Split(invno2, ",")
            For i1 = LBound(InvNoParts) To UBound(InvNoParts)
                If invno1 = "" Then
                    invno1 = "'" + Replace(InvNoParts(i1), "'", "''") + "'"
                Else
                    invno1 = (invno1) + "," + "'" + Replace(InvNoParts(i1), "'", "''") + "'"
                End If
            Next
            ' The quoted list replaces the caller's argument, and later code relies on P_Invno now
            ' being in that form.
            P_Invno = invno1
            If Rs.State = 1 Then Rs.Close()
            ' temp3 is emptied first, so the report's last table holds only rows added in the loop
            ' below.
            Rs.Open("delete from temp3", RecCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            For i1 = LBound(InvNoParts) To UBound(InvNoParts)
                ' SK_InvTaxDetail runs for each unquoted invoice number before Invtaxdetail is
                ' read for that invoice.
                SK_InvTaxDetail(InvNoParts(i1), RecCon, 3, 1, "")
                ' The adjustment fields are reset for each invoice and are not filled in this
                ' routine. The empty date therefore takes the DBNull branch further down.
                myAdjBillno = ""
                myAdjBillDate = ""
                myAdjBillGross = ""
                myAdjAmt = ""
                myAdjBalance = ""

                If Rs.State = 1 Then Rs.Close()
                Rs.Open("Select * From Invtaxdetail Where Invno = '" + Replace(InvNoParts(i1), "'", "''") + "' And Val(Type) = '" & SalePurchase & "'", RecCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                iRecCnt1 = Rs.RecordCount
                strAccName = ""
                strTaxOnAmt = ""
                strTaxAmt = ""
                ldblTaxOnAmt = 0
                ldblTaxAmt = 0
                ' Each tax row adds one line to three Chr(13)-separated text columns, with a blank
                ' account shown as BLANK and a blank amount as 0.00. For example, rows 100/5 and
                ' 200/18 give "100.00" and "200.00" on separate lines, with totals 300 and 23.
                While Not Rs.EOF
                    If (Rs.Fields("Accountname").Value).ToString <> "" Then
                        str1 = Rs.Fields("Accountname").Value
                    Else
                        str1 = "BLANK"
                    End If
                    If (Rs.Fields("TaxOnAmt").Value).ToString <> "" Then
                        str2 = Format(Rs.Fields("TaxOnAmt").Value, "########0.00")
                    Else
                        str2 = "0.00"
                    End If
                    If (Rs.Fields("TaxAmt").Value).ToString <> "" Then
                        str3 = Format(Rs.Fields("TaxAmt").Value, "########0.00")
                    Else
                        str3 = "0.00"
                    End If
                    If strAccName = "" Then
                        strAccName = str1
                    Else
                        strAccName = (strAccName) + Chr(13) + (str1)
                    End If
                    If strTaxOnAmt = "" Then
                        strTaxOnAmt = str2
                    Else
                        strTaxOnAmt = (strTaxOnAmt) + Chr(13) + (str2)
                    End If
                    If strTaxAmt = "" Then
                        strTaxAmt = str3
                    Else
                        strTaxAmt = (strTaxAmt) + Chr(13) + (str3)
                    End If
                    ' The totals are summed from the formatted strings. That format has no
                    ' thousands separator, so CDbl can read the strings back.
                    ldblTaxOnAmt = Val(ldblTaxOnAmt) + CDbl(str2)
                    ldblTaxAmt = Val(ldblTaxAmt) + CDbl(str3)
                    Rs.MoveNext()
                End While
                If Rs.State = 1 Then Rs.Close()
                ' An optimistic lock is used because this recordset must accept AddNew and
                ' UpdateBatch, unlike the read-only opens elsewhere.
                Rs.Open("select * from temp3", RecCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
                Rs.AddNew()
                Rs.Fields("InvNo").Value = InvNoParts(i1)
                Rs.Fields("AccName").Value = strAccName
                Rs.Fields("AccOnAmt").Value = strTaxOnAmt
                Rs.Fields("AccTax").Value = strTaxAmt
                ' The format keeps at least two and up to four decimals, so 23 is stored as 23.00.
                Rs.Fields("TotalOnTaxAmt").Value = Format(Val(ldblTaxOnAmt), "########0.00##")
                Rs.Fields("TotalTaxAmt").Value = Format(Val(ldblTaxAmt), "########0.00##")
                Rs.Fields("pcode").Value = myPcode
                Rs.Fields("curbal").Value = myCurbal
                Rs.Fields("AdjBillno").Value = myAdjBillno
                If myAdjBillDate <> "" Then
                    Rs.Fields("AdjBillDate").Value = myAdjBillDate
                Else
                    Rs.Fields("AdjBillDate").Value = DBNull.Value
                End If
                Rs.Fields("AdjBillGross").Value = myAdjBillGross
                Rs.Fields("AdjAmt").Value = myAdjAmt
                Rs.Fields("AdjBalance").Value = myAdjBalance
                ' Only the newly added row is sent, which gives one temp3 row for each invoice
                ' number in the list.
                Rs.UpdateBatch(ADODB.AffectEnum.adAffectCurrent)
            Next
            If Rs.State = 1 Then Rs.Close()
            ' This is called with the quoted list and must come before the detail query, which
            ' joins temp4 on InvNo, double2, string4 and double3.
            RG_PrepareTaxCalProductWise(P_Invno, 2, 1, "")
            ' The order of these nine queries is the order in which they are bound to the report's
            ' tables, so adding or moving one changes which table gets which data.
            myStr1 = "Select * From purchase where sno in (" + P_Invno + ")"
            myStr2 = "Select purrevchargedetail.*,temp4.* From purrevchargedetail LEFT JOIN temp4 ON (purrevchargedetail.sno = temp4.InvNo) AND (purrevchargedetail.pno1 = temp4.double2) AND (purrevchargedetail.batchno = temp4.string4) and (purrevchargedetail.ProductPos = temp4.double3) where sno in (" + P_Invno + ")"
            myStr3 = "Select * From Party"
            myStr4 = "Select * From Product"
            myStr5 = "Select * From Stock"
            myStr6 = "Select * From Company"
            myStr7 = "Select * From Pcopymaster Where Val(Pcopyno) In (" + strCopy + ")"
            myStr8 = "Select * From Unit"
            myStr9 = "Select * From temp3"
            ' The queries are joined with "::" and split again, so no query text may contain that
            ' separator.
            myStr10 = myStr1 + "::" + myStr2 + "::" + myStr3 + "::" + myStr4 + "::" + myStr5 + "::" + myStr6 + "::" + myStr7 + "::" + myStr8 + "::" + myStr9

            myArr = Split(myStr10, "::")
            ' Nine queries give an upper bound of 8, so rsArr gets slots 0 to 8.
            iRecCnt1 = UBound(myArr)
            ReDim rsArr(iRecCnt1)
            For i = LBound(myArr) To UBound(myArr)
                rsArr(i) = New ADODB.Recordset
                rsArr(i).Open(myArr(i), RecCon, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockUnspecified)
            Next
            Crystalapp = Nothing
            Crystalapp = New CrystalDecisions.CrystalReports.Engine.ReportDocument
            Reportpath = WArea + "\" + P_RptName
            Crystalapp.FileName = Reportpath
            ' Report table n receives recordset n-1. The report's table count therefore decides
            ' how many of the nine are used.
            For i = 1 To Crystalapp.Database.Tables.Count
                Crystalapp.Database.Tables(i - 1).SetDataSource(rsArr(i - 1))
            Next
            Crystalapp.VerifyDatabase()
            Crystalapp.Refresh()
            ' A size of 256 is swapped for the printer default instead of being used as given.
            Crystalapp.PrintOptions.PaperSize = P_Papersize
            If P_Papersize = "256" Then
                Crystalapp.PrintOptions.PaperSize = PaperSize.DefaultPaperSize
            End If
            ' Only 1 (portrait) and 2 (landscape) change the orientation. Any other value keeps
            ' the orientation stored in the report.
            If P_Orientation = 1 Then Crystalapp.PrintOptions.PaperOrientation = PaperOrientation.Portrait
            If P_Orientation = 2 Then Crystalapp.PrintOptions.PaperOrientation = PaperOrientation.Landscape
            Dim lgpagemargin As CrystalDecisions.Shared.PageMargins
            ' Margins start from the report's own values, and only positive arguments override
            ' them after Sk_ConvInchtoPixel conversion. The edited values take effect only through
            ' ApplyPageMargins.
            lgpagemargin = Crystalapp.PrintOptions.PageMargins
            If P_Top > 0 Then
                lgpagemargin.topMargin = Sk_ConvInchtoPixel(P_Top)
            End If
            If P_Bottom > 0 Then
                lgpagemargin.bottomMargin = Sk_ConvInchtoPixel(P_Bottom)
            End If
            If P_Left > 0 Then
                lgpagemargin.leftMargin = Sk_ConvInchtoPixel(P_Left)
            End If
            If P_Right > 0 Then
                lgpagemargin.rightMargin = Sk_ConvInchtoPixel(P_Right)
            End If
            Crystalapp.PrintOptions.ApplyPageMargins(lgpagemargin)
            Crystalapp.PrintOptions.PrinterName = PrinterNamejk
            ' P_Type 0 shows a modal viewer at 100% zoom. Any other value is passed to
            ' Sk_ExportCrystalReport as the export mode, and a non-blank returned path is opened
            ' with ShellExecute.
            If P_Type = 0 Then
                .Sk_CViewer.ReportSource = Crystalapp
                .Sk_CViewer.Zoom(100)
                .ShowDialog()
            Else
                '   asmod001 -> New & Edit Mode : Code entered to implement seperate Export file mode in Preview (03-10-2011)
                myOP = "PUR-" + P_Invno
                myFP = Sk_ExportCrystalReport(Crystalapp, P_Type, myOP, 1)
                If LTrim(RTrim(myFP)) <> "" Then ShellExecute(Frm_Report.Handle.ToInt32, "Open", myFP, Nothing, Nothing, 3)
            End If

            ' The recordsets are closed only after the modal dialog returns or the export
            ' finishes, because the report reads them until then.
            For i = LBound(rsArr) To UBound(rsArr)
                rsArr(i).Close()
            Next
            Crystalapp.Close()
            Crystalapp.Dispose()
            ' If Sk_TempReport.rpt is found, it is copied over the report file in WArea and then
            ' deleted.
            If Sk_FileExists("Sk_TempReport.rpt") Then                                '   Asmod004 -> Code added here to Delete TempReport.rpt(NOV-16-2010)
                MyObj1 = CreateObject("Scripting.FilesystemObject")
                myCurStr = WArea & "\Sk_TempReport.rpt"
                myCurStrc = WArea & "\" & P_RptName
                MyObj1.CopyFile(myCurStr, myCurStrc)
                MyObj1.DeleteFile(myCurStr)
            End If
        End With
        ' The form and the connection opened at the start are released here.
        Frm_Report.Close()
        RecCon.Close()
    End Function
    ''' <summary>
    ''' Previews or exports the reverse-charge voucher report for a comma-separated list of voucher
    ''' numbers, following the same steps as the purchase routine without the temp3 summary. Voucher
    ''' rows are matched on trimmed Mno, voucher details only on DR rows, and reverse-charge lines
    ''' only on invtype VHR. The export name starts with "VCH-".
    ''' </summary>
    Public Function RG_Voucher_RCM(ByRef P_RptName As String, ByRef P_Invno As String, Optional ByRef P_Type As Integer = 0, Optional ByRef P_PrtSetup As Integer = 0, Optional ByRef P_Papersize As Integer = 0, Optional ByRef P_Height As Integer = 0, Optional ByRef P_Width As Integer = 0, Optional ByRef P_Orientation As Integer = 0, Optional ByRef P_Top As Integer = 0, Optional ByRef P_Bottom As Integer = 0, Optional ByRef P_Left As Integer = 0, Optional ByRef P_Right As Integer = 0, Optional ByRef NoofCopies As Short = 0, Optional ByRef P_ProdOrder As Short = 0)
        ' Any runtime error moves on to the next statement, as in the purchase routine.
        On Error Resume Next
        Dim myCurStr As String
        Dim myCurStrc As String
        Dim myFP As String
        Dim myOP As String
        Dim myArr() As String
        Dim myStr1, myStr2, myStr3, myStr4, myStr5, myStr6, myStr7, myStr8, myStr9, myStr10 As String
        Dim i As Integer
        Dim MyObj1 As Object
        Dim RecCon As ADODB.Connection
        Dim Rs, rs1, rs2 As ADODB.Recordset
        Dim rsArr() As ADODB.Recordset
        Dim Reportpath As String
        Dim Crystalapp As CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim invno1 As String
        Dim invno2 As String
        Dim InvNoParts() As String
        Dim i1 As Integer
        Dim SalePurchase As String
        Dim strCopy As String
        Dim iRecCnt1 As Integer
        Dim iNoofCopies As Integer
        Dim j1 As Integer

        Dim Frm_Report As New Sk_FrmReport
        With Frm_Report
            ' Builds the same quoted copy-number list as the purchase routine, with '1' used when
            ' no count is given.
            iNoofCopies = NoofCopies
            strCopy = ""
            If Val(iNoofCopies) > 0 Then
                j1 = 1
                Do Until Val(j1) > Val(iNoofCopies)
                    If strCopy = "" Then
                        strCopy = "'" & j1 & "'"
                    Else
                        strCopy = (strCopy) & "," & "'" & j1 & "'"
                    End If
                    j1 = j1 + 1
                Loop
            Else
                strCopy = "'1'"
            End If
            RecCon = New ADODB.Connection
            Rs = New ADODB.Recordset
            rs1 = New ADODB.Recordset
            rs2 = New ADODB.Recordset
            RecCon.Open(ConnectionString)
            .Text = "Print Preview"

            SalePurchase = "3"
            invno2 = P_Invno
            ' Produces the same quoted, apostrophe-doubled list. For example, "7,9" becomes
            ' '7','9'.
            InvNoParts = Split(invno2, ",")
            For i1 = LBound(InvNoParts) To UBound(InvNoParts)
                If invno1 = "" Then
                    invno1 = "'" + Replace(InvNoParts(i1), "'", "''") + "'"
                Else
                    invno1 = (invno1) + "," + "'" + Replace(InvNoParts(i1), "'", "''") + "'"
                End If
            Next
            P_Invno = invno1
            ' The extra clause limits the temp4 preparation to VHR lines, matching the filter on
            ' the voucherrevchargedetail query below.
            RG_PrepareTaxCalProductWise(P_Invno, 2, 2, " AND UCASE(voucherrevchargedetail.invtype)='VHR' ")
            ' The trims act on the whole quoted list, which removes only outer spaces. Spaces
            ' inside a quoted item still take part in the match against the trimmed Mno.
            myStr1 = "Select * From Voucher Where Ltrim(Rtrim(Mno)) IN (" & LTrim(RTrim(P_Invno)) & ")"
            myStr2 = "Select * From Voucherdetail Where Ltrim(Rtrim(Mno)) IN (" & LTrim(RTrim(P_Invno)) & ") AND UCASE(acctype)='DR'"
            myStr3 = "Select * From District"
            myStr4 = "Select * From Party"
            myStr5 = "Select * From Company"
            myStr6 = "Select * From Pcopymaster Where Val(Pcopyno) In (" + strCopy + ")"
            ' The LEFT JOIN keeps a reverse-charge line even when temp4 has no matching row, in
            ' which case its temp4 columns are empty.
            myStr7 = "Select voucherrevchargedetail.*,temp4.* From voucherrevchargedetail LEFT JOIN temp4 ON (voucherrevchargedetail.sno = temp4.InvNo) AND (voucherrevchargedetail.pno1 = temp4.double2) AND (voucherrevchargedetail.batchno = temp4.string4) and (voucherrevchargedetail.ProductPos = temp4.double3) where sno in (" & P_Invno & ") AND UCASE(voucherrevchargedetail.invtype)='VHR'"
            myStr8 = "Select * From ProductServe"
            myStr9 = "Select * From Product"
            ' This table order differs from the purchase report, so the voucher report must list
            ' its tables in this order.
            myStr10 = myStr1 + "::" + myStr2 + "::" + myStr3 + "::" + myStr4 + "::" + myStr5 + "::" + myStr6 + "::" + myStr7 + "::" + myStr8 + "::" + myStr9

            myArr = Split(myStr10, "::")
            iRecCnt1 = UBound(myArr)
            ReDim rsArr(iRecCnt1)
            For i = LBound(myArr) To UBound(myArr)
                rsArr(i) = New ADODB.Recordset
                rsArr(i).Open(myArr(i), RecCon, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockUnspecified)
            Next
            Crystalapp = Nothing
            Crystalapp = New CrystalDecisions.CrystalReports.Engine.ReportDocument
            Reportpath = WArea + "\" + P_RptName
            Crystalapp.FileName = Reportpath
            ' Tables are bound by position, as in the purchase routine.
            For i = 1 To Crystalapp.Database.Tables.Count
                Crystalapp.Database.Tables(i - 1).SetDataSource(rsArr(i - 1))
            Next
            Crystalapp.VerifyDatabase()
            Crystalapp.Refresh()
            Crystalapp.PrintOptions.PaperSize = P_Papersize
            ' A size of 256 is again replaced with the printer default.
            If P_Papersize = "256" Then
                Crystalapp.PrintOptions.PaperSize = PaperSize.DefaultPaperSize
            End If
            If P_Orientation = 1 Then Crystalapp.PrintOptions.PaperOrientation = PaperOrientation.Portrait
            If P_Orientation = 2 Then Crystalapp.PrintOptions.PaperOrientation = PaperOrientation.Landscape
            Dim lgpagemargin As CrystalDecisions.Shared.PageMargins
            lgpagemargin = Crystalapp.PrintOptions.PageMargins
            If P_Top > 0 Then
                lgpagemargin.topMargin = Sk_ConvInchtoPixel(P_Top)
            End If
            If P_Bottom > 0 Then
                lgpagemargin.bottomMargin = Sk_ConvInchtoPixel(P_Bottom)
            End If
            If P_Left > 0 Then
                lgpagemargin.leftMargin = Sk_ConvInchtoPixel(P_Left)
            End If
            If P_Right > 0 Then
                lgpagemargin.rightMargin = Sk_ConvInchtoPixel(P_Right)
            End If
            Crystalapp.PrintOptions.ApplyPageMargins(lgpagemargin)
            Crystalapp.PrintOptions.PrinterName = PrinterNamejk
            ' Preview or export works as in the purchase routine. The output name is VCH- followed
            ' by the quoted list.
            If P_Type = 0 Then
                .Sk_CViewer.ReportSource = Crystalapp
                .Sk_CViewer.Zoom(100)
                .ShowDialog()
            Else
                myOP = "VCH-" + P_Invno
                myFP = Sk_ExportCrystalReport(Crystalapp, P_Type, myOP, 1)
                If LTrim(RTrim(myFP)) <> "" Then ShellExecute(Frm_Report.Handle.ToInt32, "Open", myFP, Nothing, Nothing, 3)

            End If

            ' All nine recordsets are closed only after the dialog or export has finished with
            ' them.
            For i = LBound(rsArr) To UBound(rsArr)
                rsArr(i).Close()
            Next
            Crystalapp.Close()
            Crystalapp.Dispose()
            ' Any leftover Sk_TempReport.rpt is copied over the named report in WArea and then
            ' removed.
            If Sk_FileExists("Sk_TempReport.rpt") Then                                '   Asmod004 -> Code added here to Delete TempReport.rpt(NOV-16-2010)
                MyObj1 = CreateObject("Scripting.FilesystemObject")
                myCurStr = WArea + "\Sk_TempReport.rpt"
                myCurStrc = WArea + "\" + P_RptName
                MyObj1.CopyFile(myCurStr, myCurStrc)
                MyObj1.DeleteFile(myCurStr)
            End If
        End With
        ' The form and the connection are closed last, after every recordset that used the
        ' connection.
        Frm_Report.Close()
        RecCon.Close()
    End Function


End Module
