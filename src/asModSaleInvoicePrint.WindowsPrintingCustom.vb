' Prints, previews or exports a stored document through a custom report layout chosen by format
' name. The device name becomes a numeric output code, and the layout row for the format is read
' from distributionparameter. After a check that the report file exists under WArea, the row's
' remarksstyle code picks a preview routine, which receives the report file, the record numbers,
' the layout values and the copy count. For printer output a shared setting from parameter2 is
' also read. Together with the copy count, that setting decides whether a comma-separated list of
' record numbers is sent one record and one copy per call. Any runtime error is logged and
' execution resumes at the next statement.
Imports System.Data.SqlTypes
Imports System.Data.OleDb
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic.Compatibility.VB6
Imports System.Drawing.Printing
Imports Microsoft.Office.Interop
Imports System.NumberToWord
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Math
Imports Microsoft.Office.Interop.Access.Dao

Partial Module asModSaleInvoicePrint


    ''' <summary>
    ''' RecNm is the format name looked up in distributionparameter, and recno is a single record
    ''' number or a comma-separated list of them. PrintToDevice selects the output, and N_Copies is
    ''' the number of copies. forMail, PdfFileName, PdfFileLocation and ExtraInfo are only passed
    ''' through to the preview routines that accept them. recno is ByRef and is overwritten with
    ''' individual entries in the per-record loops, so the caller may get back the last entry
    ''' processed rather than the list it passed in.
    ''' </summary>
    Function WindowsPrintingCustom(ByRef Txfile As Object, Optional ByRef RecNm As Object = Nothing, Optional ByRef recno As Object = Nothing, Optional ByRef StPg As Short = 0, Optional ByRef EnPg As Object = Nothing, Optional ByRef N_Copies As Object = Nothing, Optional ByRef PrintToDevice As Object = Nothing, Optional ByRef ExtraInfo As String = "", Optional ByRef forMail As Short = 0, Optional ByRef PdfFileName As String = "", Optional ByRef PdfFileLocation As String = "") As Object
        ' Every runtime error in the body jumps to L1, which logs it and resumes at the statement
        ' after the failing one, so a failure partway through still lets the later steps run.
        On Error GoTo L1

        Dim pData As String = String.Empty
        Dim DocName As String = String.Empty


        ' One connection, opened from the module's ConnectionString, serves both the format lookup
        ' and the printer-setting lookup.
        Dim RsPrint As New ADODB.Connection
        RsPrint.Open(ConnectionString)

        Dim rs As New ADODB.Recordset

        Dim RecType, Hpos, printSetRows As Integer
        Dim SaveRecType As Integer
        Dim EndPage As Integer
        Dim N_Bodies, FirstPage, LastPage As Short
        Dim ItBt, InWordAt, ExtraLines As Short
        Dim BtmLnstyle, line10, line11, line12, line13, line14, line15, RHTyp As Integer
        Dim Ln, prcRqd, creditChg As Boolean
        Dim noprint, MergePdfName As Object

        Dim SQLstGl As String = String.Empty
        Dim i, j As Integer

        Dim frmTxt As String = String.Empty

        Dim defaultPrinterset As Integer = 0

        ' Output codes are PREVIEW 0, PRINTER 1, MS-EXCEL 2, MS-WORD 3, TXT 4 and PDF 5. Any other
        ' value, including Nothing, falls back to 0, the same as preview.
        Select Case PrintToDevice
            Case "PREVIEW"
                SaveRecType = 0
            Case "PRINTER"
                SaveRecType = 1
            Case "MS-EXCEL"
                SaveRecType = 2
            Case "MS-WORD"
                SaveRecType = 3
            Case "TXT"
                SaveRecType = 4
            Case "PDF"
                SaveRecType = 5
            Case Else
                SaveRecType = 0
        End Select

        ' DocName is used as the recordname key in the format query and in the missing-file
        ' message.
        DocName = RecNm

        recno = recno

        ' Val turns the start page into a number; FirstPage is not passed to any of the routines
        ' called below.
        FirstPage = Val(StPg)
        LastPage = Val(EndPage)

        ' Val of Nothing or of non-numeric text gives 0, which the next line raises to 1, so at
        ' least one copy is always requested.
        N_Bodies = Val(N_Copies)

        If N_Bodies = 0 Then N_Bodies = 1 'so that each time the 2nd Copy will be another Voucher

        ' The recordset is replaced with a fresh instance before the format query is opened on it.
        rs = Nothing
        rs = New ADODB.Recordset

        'now we will use the Customized function to Print Invoice
        'check wethere the Customized is a choose or not.
        rs.Open("select headline10,remarksstyle,ProductOrder,customfooter,productheader,pheadertype,bottomlinestyle, line10,line11,line12,line13,line14,line15,InWordsPosition,printcreditadj,Hlinestyle,ExtraLines " & _
               " from distributionparameter where recordname='" & Replace(DocName, "'", "''") & "'", RsPrint, 3, -1)

        ' pSet is opened only on the printer path, to read the defaultprintset parameter.
        Dim pSet As New ADODB.Recordset

        ' The format query doubles any single quote in DocName so the name stays one SQL literal,
        ' and it uses a static cursor (3) so RecordCount gives the real row count. When no row
        ' matches, nothing is printed and control reaches the final Exit Function.
        If rs.RecordCount > 0 Then

            ' The record numbers and the remarksstyle code are handed to WA_UpdateShareContext
            ' before any output routine runs.
            WA_UpdateShareContext(recno, Val(rs.Fields("remarksstyle").Value))

            RecType = SaveRecType

            ' headline10 holds the report file name, which is combined with the WArea folder for
            ' the existence check and passed on to every routine below.
            pData = rs.Fields("headline10").Value

            ' A missing report file shows a message, closes the connection and returns, so that
            ' the menu window stays open for another format instead of the program ending.
            If System.IO.File.Exists(WArea & "\" & pData) = False Then
                MsgBox("Printing Report File: " & pData & " For Format: " & DocName & " At Location: " & WArea & " Is Not Found!" & Chr(13) & "Please Choose Other Format!", MsgBoxStyle.Information, "Report Format")
                RsPrint.Close()
                noprint = Nothing
                Exit Function
            End If

            ' ItBt carries the ProductOrder setting to the routines that take it.
            ItBt = Val(rs.Fields("ProductOrder").Value)

            ' The header and footer layout fields are read only when customfooter is true.
            ' Otherwise Hpos, RHTyp, BtmLnstyle and line10 to line15 keep their initial 0 and are
            ' passed to the routines as zeros.
            If rs.Fields("customfooter").Value = True Then
                Hpos = rs.Fields("productheader").Value
                RHTyp = rs.Fields("pheadertype").Value
                BtmLnstyle = rs.Fields("bottomlinestyle").Value

                line10 = Val(rs.Fields("line10").Value)
                line11 = Val(rs.Fields("line11").Value)
                line12 = Val(rs.Fields("line12").Value)
                line13 = Val(rs.Fields("line13").Value)
                line14 = Val(rs.Fields("line14").Value)
                line15 = Val(rs.Fields("line15").Value)

            End If

            InWordAt = 0

            ' InWordAt starts from the InWordsPosition column; the remapping further down shifts
            ' its first two values.
            InWordAt = Val(rs.Fields("InWordsPosition").Value)

            ' creditChg is true for any printcreditadj value other than 0, so for example 1 or -1
            ' both enable it.
            creditChg = True

            If rs.Fields("printcreditadj").Value = 0 Then
                creditChg = False
            End If

            Ln = True

            ' Ln follows the same rule for Hlinestyle: only 0 turns it off.
            If rs.Fields("Hlinestyle").Value = 0 Then
                Ln = False
            End If

            ' The stored position is shifted down for the two lowest values: 1 becomes 0 and 2
            ' becomes 1. Other values, such as 0 or 3, pass through unchanged. The order of the
            ' two lines matters, because a stored 2 becomes 1 only after the test for 1 has
            ' already run.
            If InWordAt = 1 Then InWordAt = 0
            If InWordAt = 2 Then InWordAt = 1

            defaultPrinterset = 0

            printSetRows = 0
            ' The defaultprintset parameter is read only for printer output. printSetRows holds
            ' the number of rows that query returned.
            If PrintToDevice = "PRINTER" Then
                'First Part
                'to check wether user want to set printer at Printing time
                SQLstGl = "SELECT FiledValue2 FROM parameter2 WHERE FieldName1='defaultprintset'"
                ' A static cursor (3) is used here too, so RecordCount reflects the rows found.
                pSet.Open(SQLstGl, RsPrint, 3, -1)

                printSetRows = pSet.RecordCount

                If printSetRows > 0 Then
                    ' The value is copied only when the field is non-empty and not DBNull, so
                    ' defaultPrinterset stays 0 unless the parameter holds a value. Only the value
                    ' 2 changes behaviour below.
                    If pSet.Fields("FiledValue2").Value <> "" And Not IsDBNull(pSet.Fields("FiledValue2").Value) = True Then
                        defaultPrinterset = pSet.Fields("FiledValue2").Value
                    End If
                End If

            End If

            ExtraLines = 0
            ' ExtraLines is taken straight from the column without Val and is used only by the
            ' sales invoice routine.
            ExtraLines = rs.Fields("ExtraLines").Value

            ' Each numeric layout code selects one preview routine and the table names it reads
            ' from. The same layout values are passed to every routine, and only some routines
            ' also take ItBt, InWordAt, creditChg, Ln, ExtraLines or forMail.
            Select Case rs.Fields("remarksstyle").Value


                Case 1102 'Sales Invoice

                    prcRqd = False

                    ' Per-record sending is needed for printer output when the print setting is 2
                    ' or more than one copy is requested. For preview, export or mail, the whole
                    ' list and the copy count go to the routine in one call.
                    If (defaultPrinterset = 2 And PrintToDevice = "PRINTER") Or (PrintToDevice = "PRINTER" And N_Bodies > 1) Then prcRqd = True

                    If prcRqd = True Then

                        ' The list is split on commas without trimming. For example, recno "10,11"
                        ' with N_Bodies 2 gives four calls in the order 10, 10, 11, 11, each
                        ' asking for one copy.
                        Dim arrTmp As String() = Split(recno, ",")

                        For j = 0 To UBound(arrTmp)

                            recno = arrTmp(j)

                            For i = 1 To N_Bodies
                                ' The copies argument here is 1, because the inner loop already
                                ' repeats the call N_Bodies times.
                                SK_SaleInvoicePreview(pData, recno, "SALE", "sale", "saledetail", RecType, Hpos, BtmLnstyle, line10, line11, RHTyp, line12, line13, line14, line15, 1, ItBt, InWordAt, creditChg, Ln, ExtraLines, forMail, PdfFileName, PdfFileLocation)
                            Next

                        Next

                    Else
                        ' When oneByOnePrint is set, each record gets its own call carrying the
                        ' full copy count. The PDF files listed afterwards in PdfFilesForMerge are
                        ' merged into one document.
                        If oneByOnePrint = True Then
                            Dim datetime1 As System.DateTime = System.DateTime.Now
                            Dim recnoArr As String = String.Empty
                            recnoArr = recno
                            Dim arrTmp As String() = Split(recnoArr, ",")

                            ' Entries are trimmed and empty ones are skipped, so "10, ,11"
                            ' produces calls for 10 and 11 only.
                            For Each r As String In arrTmp
                                recno = Trim(r)
                                If recno = "" Then Continue For
                                SK_SaleInvoicePreview(pData, recno, "SALE", "sale", "saledetail", RecType, Hpos, BtmLnstyle, line10, line11, RHTyp, line12, line13, line14, line15, N_Bodies, ItBt, InWordAt, creditChg, Ln, ExtraLines, forMail, PdfFileName, PdfFileLocation)
                            Next

                            ' PdfFilesForMerge is a comma-separated list of file names in the
                            ' startup folder, filled outside this function. The merge step runs
                            ' only when that list is non-empty.
                            If PdfFilesForMerge.Length > 0 Then
                                ' The time parts are joined as text without separators or zero
                                ' padding, and the result is then stored as an Int64. The time is
                                ' taken before the loop, so every file in one run shares the same
                                ' stamp.
                                Dim buildFileName As Int64 = datetime1.Day & datetime1.Month & datetime1.Year & datetime1.Hour & datetime1.Minute & datetime1.Second
                                ' The count comes from the untrimmed list, so empty entries are
                                ' counted too; for recno "10,11,12" the name is "SALE-3-Invoice-"
                                ' followed by the time number.
                                MergePdfName = "SALE-" & recnoArr.Split(New Char() {","c}).Length & "-Invoice-" & buildFileName
                                cmdFileLocation = System.Windows.Forms.Application.StartupPath
                                Dim pdfPath As String = Path.Combine(cmdFileLocation, MergePdfName & ".pdf")

                                Dim combinePdf As New importExportpms.Models.CombinePdf(ConnectionString)
                                ' The merged PDF is written to the application startup folder
                                ' under the name built above and is then opened through
                                ' ShellExecute.
                                combinePdf.MergePdfFiles(PdfFilesForMerge, pdfPath, cmdFileLocation)
                                If LTrim(RTrim(pdfPath)) <> "" Then
                                    Call ShellExecute(1, "Open", pdfPath, vbNullString, vbNullString, 3)
                                End If
                                ' After the merge, each listed source file that exists in the
                                ' startup folder is deleted, and only the merged document is kept.
                                Dim files As String() = Split(PdfFilesForMerge, ",")
                                For Each file As String In files
                                    If System.IO.File.Exists(Path.Combine(cmdFileLocation, file)) Then
                                        System.IO.File.Delete(Path.Combine(cmdFileLocation, file))
                                    End If
                                Next
                            End If
                        Else
                            ' Without oneByOnePrint, the whole recno string and the copy count go
                            ' to the routine in one call.
                            SK_SaleInvoicePreview(pData, recno, "SALE", "sale", "saledetail", RecType, Hpos, BtmLnstyle, line10, line11, RHTyp, line12, line13, line14, line15, N_Bodies, ItBt, InWordAt, creditChg, Ln, ExtraLines, forMail, PdfFileName, PdfFileLocation)

                        End If

                    End If ' If prcRqd = True Then

                Case 1202 'Pack
                    ' This branch applies the same printer test as the other cases before
                    ' splitting the list into one call per record and copy.
                    If (defaultPrinterset = 2 And PrintToDevice = "PRINTER") Or (PrintToDevice = "PRINTER" And N_Bodies > 1) Then prcRqd = True
                    If prcRqd = True Then

                        Dim arrTmp As String() = Split(recno, ",")

                        For j = 0 To UBound(arrTmp)

                            recno = arrTmp(j)

                            For i = 1 To N_Bodies

                                ' Because the argument is wrapped in parentheses, it is passed as
                                ' a temporary value, so a ByRef parameter in the called routine
                                ' cannot write back into arrTmp.
                                SK_PackInvPreview(pData, (arrTmp(j)), "PACK", "packdetail", RecType, Hpos, BtmLnstyle, line10, line11, RHTyp, line12, line13, line14, line15, 1, ItBt, forMail)

                            Next
                        Next
                    Else

                        SK_PackInvPreview(pData, recno, "PACK", "packdetail", RecType, Hpos, BtmLnstyle, line10, line11, RHTyp, line12, line13, line14, line15, N_Bodies, ItBt, forMail)

                    End If
                Case 1302 'Sales Order

                    prcRqd = False

                    If (defaultPrinterset = 2 And PrintToDevice = "PRINTER") Or (PrintToDevice = "PRINTER" And N_Bodies > 1) Then prcRqd = True

                    If prcRqd = True Then

                        Dim arrTmp As String() = Split(recno, ",")

                        For j = 0 To UBound(arrTmp)
                            recno = arrTmp(j)

                            For i = 1 To N_Bodies

                                SK_SaleOrderInvPreview(pData, recno, "SORDER", "orderin", "orderindetail", RecType, Hpos, BtmLnstyle, line10, line11, RHTyp, line12, line13, line14, line15, 1, ItBt, forMail)
                            Next
                        Next

                    Else
                        SK_SaleOrderInvPreview(pData, recno, "SORDER", "orderin", "orderindetail", RecType, Hpos, BtmLnstyle, line10, line11, RHTyp, line12, line13, line14, line15, N_Bodies, ItBt, forMail)

                    End If

                Case 1402 'Sample Invoice
                    prcRqd = False

                    If (defaultPrinterset = 2 And PrintToDevice = "PRINTER") Or (PrintToDevice = "PRINTER" And N_Bodies > 1) Then prcRqd = True

                    If prcRqd = True Then

                        Dim arrTmp As String() = Split(recno, ",")

                        For j = 0 To UBound(arrTmp)

                            recno = arrTmp(j)

                            For i = 1 To N_Bodies
                                SK_SampleInvoicePreview(pData, (arrTmp(j)), "Sample", "Sampledetail", RecType, Hpos, BtmLnstyle, line10, line11, RHTyp, line12, line13, line14, line15, 1, ItBt, forMail)

                            Next

                        Next

                    Else

                        SK_SampleInvoicePreview(pData, recno, "Sample", "Sampledetail", RecType, Hpos, BtmLnstyle, line10, line11, RHTyp, line12, line13, line14, line15, N_Bodies, ItBt, forMail)

                    End If

                Case 1502 'Money Receipt (SO_Moneyprint.rpt)

                    prcRqd = False

                    If (defaultPrinterset = 2 And PrintToDevice = "PRINTER") Or (PrintToDevice = "PRINTER" And N_Bodies > 1) Then prcRqd = True

                    If prcRqd = True Then

                        Dim arrTmp As String() = Split(recno, ",")

                        For j = 0 To UBound(arrTmp)

                            recno = arrTmp(j)

                            For i = 1 To N_Bodies

                                SK_MoneyPrintPreview(pData, recno, RecType, Hpos, BtmLnstyle, line10, line11, RHTyp, line12, line13, line14, line15, 1, ItBt, InWordAt, forMail)

                            Next

                        Next

                    Else

                        SK_MoneyPrintPreview(pData, recno, RecType, Hpos, BtmLnstyle, line10, line11, RHTyp, line12, line13, line14, line15, N_Bodies, ItBt, InWordAt, forMail)

                    End If

                Case 2102 'Purchase Invoice

                    prcRqd = False

                    If (defaultPrinterset = 2 And PrintToDevice = "PRINTER") Or (PrintToDevice = "PRINTER" And N_Bodies > 1) Then prcRqd = True

                    If prcRqd = True Then

                        Dim arrTmp As String() = Split(recno, ",")

                        For j = 0 To UBound(arrTmp)

                            recno = arrTmp(j)

                            For i = 1 To N_Bodies
                                SK_PurchaseInvPreview(pData, (arrTmp(j)), "Purchase", "Purchasedetail", RecType, Hpos, BtmLnstyle, line10, line11, RHTyp, line12, line13, line14, line15, 1, ItBt)

                            Next

                        Next

                    Else

                        SK_PurchaseInvPreview(pData, recno, "Purchase", "Purchasedetail", RecType, Hpos, BtmLnstyle, line10, line11, RHTyp, line12, line13, line14, line15, N_Bodies, ItBt)

                    End If

                ' The purchase reverse layout is always sent in a single call with the full list
                ' and copy count, whatever the printer setting.
                Case 22202 'Purchase Reverse  RGPURREV.rpt

                    RG_Pur_ReversePreview(pData, recno, "Purchase", "Purchasedetail", RecType, Hpos, BtmLnstyle, line10, line11, RHTyp, line12, line13, line14, line15, N_Bodies, ItBt)

                Case 2202 'challan

                    prcRqd = False

                    If (defaultPrinterset = 2 And PrintToDevice = "PRINTER") Or (PrintToDevice = "PRINTER" And N_Bodies > 1) Then prcRqd = True

                    If prcRqd = True Then

                        Dim arrTmp As String() = Split(recno, ",")

                        For j = 0 To UBound(arrTmp)

                            recno = arrTmp(j)

                            For i = 1 To N_Bodies

                                SK_ChallanInvPreview(pData, (arrTmp(j)), "challan", "challandetail", RecType, Hpos, BtmLnstyle, line10, line11, RHTyp, line12, line13, line14, line15, 1, ItBt, forMail)

                            Next

                        Next

                    Else

                        SK_ChallanInvPreview(pData, recno, "challan", "challandetail", RecType, Hpos, BtmLnstyle, line10, line11, RHTyp, line12, line13, line14, line15, N_Bodies, ItBt, forMail)

                    End If

                ' For this code the function returns at once without producing any output.
                Case 2302 'challan
                    Exit Function


                Case 2402 'Company Order

                    prcRqd = False

                    If (defaultPrinterset = 2 And PrintToDevice = "PRINTER") Or (PrintToDevice = "PRINTER" And N_Bodies > 1) Then prcRqd = True

                    If prcRqd = True Then
                        Dim arrTmp As String() = Split(recno, ",")
                        For j = 0 To UBound(arrTmp)
                            recno = arrTmp(j)

                            For i = 1 To N_Bodies

                                SK_PurchaseOrderInvPreview(pData, recno, "PORDER", "companyOrder", "CompanyOrderdetail", RecType, Hpos, BtmLnstyle, line10, line11, RHTyp, line12, line13, line14, line15, 1, ItBt)

                            Next
                        Next
                    Else
                        SK_PurchaseOrderInvPreview(pData, recno, "PORDER", "companyOrder", "CompanyOrderdetail", RecType, Hpos, BtmLnstyle, line10, line11, RHTyp, line12, line13, line14, line15, N_Bodies, ItBt)
                    End If
                Case 3102 'Credit

                    prcRqd = False

                    If (defaultPrinterset = 2 And PrintToDevice = "PRINTER") Or (PrintToDevice = "PRINTER" And N_Bodies > 1) Then prcRqd = True

                    If prcRqd = True Then
                        Dim arrTmp As String() = Split(recno, ",")

                        For j = 0 To UBound(arrTmp)
                            recno = arrTmp(j)

                            For i = 1 To N_Bodies

                                SK_CreditInvoicePreview(pData, (arrTmp(j)), "Credit", "Creditdetail", RecType, Hpos, BtmLnstyle, line10, line11, RHTyp, line12, line13, line14, line15, 1, ItBt, forMail)
                            Next
                        Next
                    Else

                        SK_CreditInvoicePreview(pData, recno, "Credit", "Creditdetail", RecType, Hpos, BtmLnstyle, line10, line11, RHTyp, line12, line13, line14, line15, N_Bodies, ItBt, forMail)

                    End If

                Case 3202 'Transfer In

                    prcRqd = False

                    If (defaultPrinterset = 2 And PrintToDevice = "PRINTER") Or (PrintToDevice = "PRINTER" And N_Bodies > 1) Then prcRqd = True

                    If prcRqd = True Then

                        Dim arrTmp As String() = Split(recno, ",")

                        For j = 0 To UBound(arrTmp)
                            recno = arrTmp(j)

                            For i = 1 To N_Bodies

                                SK_TransferInInvPreview(pData, (arrTmp(j)), "Transferin", "Transferindetail", RecType, Hpos, BtmLnstyle, line10, line11, RHTyp, line12, line13, line14, line15, 1, ItBt)

                            Next
                        Next
                    Else

                        SK_TransferInInvPreview(pData, recno, "Transferin", "Transferindetail", RecType, Hpos, BtmLnstyle, line10, line11, RHTyp, line12, line13, line14, line15, N_Bodies, ItBt)
                    End If

                Case 3302 'Transfer out
                    ' Only the print setting is tested here, not the copy count. The loop sends
                    ' the whole recno string, unsplit, N_Bodies times with one copy each.
                    If defaultPrinterset = 2 And PrintToDevice = "PRINTER" Then

                        For i = 1 To N_Bodies

                            SK_TransferoutInvPreview(pData, recno, "TOUT", "Transferout", "Transferoutdetail", RecType, Hpos, BtmLnstyle, line10, line11, RHTyp, line12, line13, line14, line15, 1, ItBt, InWordAt, ExtraInfo, forMail)

                        Next

                    Else

                        SK_TransferoutInvPreview(pData, recno, "TOUT", "Transferout", "Transferoutdetail", RecType, Hpos, BtmLnstyle, line10, line11, RHTyp, line12, line13, line14, line15, N_Bodies, ItBt, InWordAt, ExtraInfo, forMail)

                    End If

                ' This code and the codes below it, down to the voucher and journal layouts,
                ' always make a single call with the full recno string and N_Bodies. They have no
                ' per-record printer path.
                Case 3402 'Replacement In
                    SK_RplInInvPreview(pData, recno, "replacein", "replaceindetail", N_Bodies)

                Case 3502 'Replacement out
                    SK_RplOutInvPreview(pData, recno, "replaceout", "replaceoutdetail", N_Bodies)

                Case 3602 'Shortage
                    SK_ShortageInvoicePreview(pData, recno, "Shortage", "Shortagedetail", RecType, Hpos, BtmLnstyle, line10, line11, RHTyp, line12, line13, line14, line15, N_Bodies)

                Case 3702 'Surplus
                    SK_SurplusInvoicePreview(pData, recno, "Surplus", "Surplusdetail", RecType, Hpos, BtmLnstyle, line10, line11, RHTyp, line12, line13, line14, line15, N_Bodies)

                Case 3802 'Breakage
                    SK_BreakageInvoicePreview(pData, recno, "Breakage", "Breakagedetail", RecType, Hpos, BtmLnstyle, line10, line11, RHTyp, line12, line13, line14, line15, N_Bodies)

                Case 3902 'Godown Transfer
                    SK_GodowntransfarPreview(pData, recno, "StockTransfer", RecType, Hpos, BtmLnstyle, line10, line11, RHTyp, line12, line13, line14, line15, N_Bodies)

                    '31 series
                Case 31002 'Quotation
                    SK_QuotationInvPreview(pData, recno, "Quotation", "Quotationdetail", RecType, Hpos, BtmLnstyle, line10, line11, RHTyp, line12, line13, line14, line15, N_Bodies, ItBt, forMail)

                Case 31102 'Hold

                    SK_HoldInvoicePreview(pData, recno, "Hold", "Holddetail", RecType, Hpos, BtmLnstyle, line10, line11, RHTyp, line12, line13, line14, line15, N_Bodies)

                Case 31202 'Release

                    SK_ReleaseInvoicePreview(pData, recno, "Release", "Releasedetail", RecType, Hpos, BtmLnstyle, line10, line11, RHTyp, line12, line13, line14, line15, N_Bodies)

                Case 31302 'Debit

                    SK_DebitInvoicePreview(pData, recno, "Debit", "Debitdetail", RecType, Hpos, BtmLnstyle, line10, line11, RHTyp, line12, line13, line14, line15, N_Bodies)


                Case 5102 'voucher

                    SK_VoucherPrintPreview(pData, recno, RecType, Hpos, BtmLnstyle, line10, line11, RHTyp, line12, line13, line14, line15, N_Bodies)

                Case 5502 'VOUCHER Receive Paid

                    RG_Voucher_RCM(pData, recno, RecType, Hpos, BtmLnstyle, line10, line11, RHTyp, line12, line13, line14, line15, N_Bodies, 0)


                Case 5202 'journal

                    SK_JournalPrintPreview(pData, recno, RecType, Hpos, BtmLnstyle, line10, line11, RHTyp, line12, line13, line14, line15, N_Bodies, InWordAt)


                Case 5302 'Multi journal

                    SK_MJournalMnoPreview(pData, recno, RecType, Hpos, BtmLnstyle, line10, line11, RHTyp, line12, line13, line14, line15, N_Bodies, InWordAt)

                Case 1802 'Bill Collection

                    RG_BillCollPreview(pData, recno, RecType, Hpos, BtmLnstyle, line10, line11, RHTyp, line12, line13, line14, line15, N_Bodies, 0)

                Case 6102

                    RG_CommissionPreview(pData, recno, RecType, Hpos, BtmLnstyle, line10, line11, RHTyp, line12, line13, line14, line15, N_Bodies, 0)

                Case 6202 'Claim  RGCRRAW.rpt

                    RG_ClaimPreview(pData, recno, RecType, Hpos, BtmLnstyle, line10, line11, RHTyp, line12, line13, line14, line15, N_Bodies, 0)

                Case 9002 'Barcodeprint

                    frmTxt = pData
                    ' The report file name is passed as both arguments, and no record number or
                    ' layout value is used for this layout.
                    RG_BarCodeprint(frmTxt, frmTxt)

                Case 6302
                    'RKPRESC.rpt

                    rkPrescriptionReport(pData, recno, RecType, Hpos, BtmLnstyle, line10, line11, RHTyp, line12, line13, line14, line15, N_Bodies, ItBt)

                    'RKPRESD.rpt

                Case 6402

                    ' CStr hands the routine recno as text, whatever type the caller passed in.
                    rKPurchaseSchemeCirCular(pData, CStr(recno), RecType, Hpos, BtmLnstyle, line10, line11, RHTyp, line12, line13, line14, line15, N_Bodies, 0)

                Case 6502

                    rkEMIPreview(pData, CStr(recno), RecType, Hpos, BtmLnstyle, line10, line11, RHTyp, line12, line13, line14, line15, N_Bodies, 0)

                Case 6602

                    rKCommittMentInfo(pData, CStr(recno), RecType, Hpos, BtmLnstyle, line10, line11, RHTyp, line12, line13, line14, line15, N_Bodies, 0)

                Case 6702 'LrDisPatch

                    ' With oneByOnePrint set, the list is split on commas without trimming or
                    ' skipping empty entries. Each entry then gets its own call with the full copy
                    ' count.
                    If oneByOnePrint = True Then
                        Dim recnoAr As String() = Split(recno, ",")
                        For Each recnoNo As String In recnoAr
                            rKLrDisPatchPreview(pData, recnoNo, RecType, Hpos, BtmLnstyle, line10, line11, RHTyp, line12, line13, line14, line15, N_Bodies, 0)
                        Next
                    Else
                        rKLrDisPatchPreview(pData, CStr(recno), RecType, Hpos, BtmLnstyle, line10, line11, RHTyp, line12, line13, line14, line15, N_Bodies, 0)
                    End If


                Case 6802 'Party Inventory
                    'RKPARINV.rpt
                    rKPartyInventoryPreview(pData, CStr(recno), RecType, Hpos, BtmLnstyle, line10, line11, RHTyp, line12, line13, line14, line15, N_Bodies, 0)

                Case 6902 'Letter To Bank
                    arLetterToBankPreview(pData, CStr(recno), RecType, Hpos, BtmLnstyle, line10, line11, RHTyp, line12, line13, line14, line15, N_Bodies, 0)

                Case 7002 'For Rental Billing
                    'PmsRentalBilling
                    pmsRentalBillingPreview(pData, CStr(recno), RecType, Hpos, BtmLnstyle, line10, line11, RHTyp, line12, line13, line14, line15, N_Bodies, 0)

                Case 7102 'For Voucher Clear Date
                    'PmsVoucherClearDate
                    pmsVoucherClearDatePreview(pData, CStr(recno), RecType, Hpos, BtmLnstyle, line10, line11, RHTyp, line12, line13, line14, line15, N_Bodies, 0)

                Case 7202 'For Loan Alloment
                    'PmsLoanAllotment
                    pmsLoanAllotmentPreview(pData, CStr(recno), RecType, Hpos, BtmLnstyle, line10, line11, RHTyp, line12, line13, line14, line15, N_Bodies, 0)

                Case 7302 'For Loan Interest Raise
                    'PmsLoanInterestRaise
                    pmsLoanInterestRaisePreview(pData, CStr(recno), RecType, Hpos, BtmLnstyle, line10, line11, RHTyp, line12, line13, line14, line15, N_Bodies, 0)

                Case 7402 'For Loan Interest Club
                    'PmsLoanInterestClub
                    pmsLoanInterestClubPreview(pData, CStr(recno), RecType, Hpos, BtmLnstyle, line10, line11, RHTyp, line12, line13, line14, line15, N_Bodies, 0)

                Case 7502 'For Loan Closer Deletion
                    'PmsLoanCloser
                    pmsLoanCloserPreview(pData, CStr(recno), RecType, Hpos, BtmLnstyle, line10, line11, RHTyp, line12, line13, line14, line15, N_Bodies, 0)

            End Select

            ' After any handled or unhandled layout code the function ends here, skipping the
            ' error handler below.
            Exit Function

        End If

        Exit Function
' The error is logged with the function name, error number, message and Erl. Resume Next then
' continues after the failing statement, so for example a failed field read leaves that variable
' at its earlier value and the dispatch still runs.
L1:
        LogErrorjk("WindowsPrintingCustom", Err.Number, ErrorToString(), Erl())
        Resume Next
    End Function

End Module
