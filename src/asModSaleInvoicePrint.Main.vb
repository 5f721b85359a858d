' Serves as the print program's command-line entry point. When started with no arguments it shows
' the menu window. Otherwise it splits the command line on "|PMS|", fills shared globals such as
' ConnectionString, WArea, WAreaAppPath and GlobalConnection, and dispatches on the first part to
' a preview, DOS-print or Windows-print routine. The globals and the open GlobalConnection must be
' in place before dispatch, because the called routines use them. SK_ShowHsnSummarySection is a
' Crystal Reports helper that makes the section holding an HSN subreport show for a single print.
Imports ADODB

Partial Module asModSaleInvoicePrint

    ''' <summary>
    ''' Searches the report's sections for the subreport whose name matches hsnSubreport.Name,
    ''' ignoring case. It then reaches the report's underlying ReportClientDocument through
    ''' reflection. If that section's first condition formula is exactly {COMMAND.CAMOUNT}=0, it is
    ''' replaced with False. Every failed lookup returns quietly, and any exception is swallowed so
    ''' that printing goes on.
    ''' </summary>
    Private Sub SK_ShowHsnSummarySection(ByVal report As CrystalDecisions.CrystalReports.Engine.ReportDocument, ByVal hsnSubreport As CrystalDecisions.CrystalReports.Engine.ReportDocument, ByVal reportName As String)
        Try
            Dim targetSectionName As String = ""
            ' Exit For in the inner loop only leaves that loop, so the outer loop is stopped
            ' separately once a section name is found.
            For Each section As CrystalDecisions.CrystalReports.Engine.Section In report.ReportDefinition.Sections
                For Each reportObject As CrystalDecisions.CrystalReports.Engine.ReportObject In section.ReportObjects
                    If TypeOf reportObject Is CrystalDecisions.CrystalReports.Engine.SubreportObject Then
                        Dim subreportObject As CrystalDecisions.CrystalReports.Engine.SubreportObject = CType(reportObject, CrystalDecisions.CrystalReports.Engine.SubreportObject)
                        If String.Compare(subreportObject.SubreportName, hsnSubreport.Name, True) = 0 Then
                            targetSectionName = section.Name
                            Exit For
                        End If
                    End If
                Next
                If targetSectionName <> "" Then Exit For
            Next

            ' When no section holds the subreport, there is nothing to change.
            If targetSectionName = "" Then Return

            ' The property is looked up by name at run time, and its members are used late-bound,
            ' so a runtime without ReportClientDocument simply skips the override.
            Dim rdProp = report.GetType().GetProperty("ReportClientDocument")
            If rdProp Is Nothing Then Return
            Dim rd = rdProp.GetValue(report, Nothing)
            Dim rdc = rd.ReportDefController
            Dim reportDefinition = rdc.ReportDefinition
            Dim targetSection = reportDefinition.FindSectionByName(targetSectionName)
            If targetSection Is Nothing Then Return

            ' The format is edited on a clone, and nothing changes in the report until SetProperty
            ' applies the clone.
            Dim sectionToChange = targetSection.Format.Clone(True)
            Dim visibilityFormulas = sectionToChange.ConditionFormulas
            If visibilityFormulas.Count = 0 Then Return

            Dim section1Formula = visibilityFormulas.Formula(0)
            ' Spaces and CR/LF pairs are stripped and the text is uppercased before comparing. For
            ' example, " {Command.CAmount} = 0 " becomes "{COMMAND.CAMOUNT}=0" and matches.
            Dim cleanedFormula As String = UCase(Replace(Replace(Trim(section1Formula.Text), " ", ""), vbCrLf, ""))
            ' Only this exact formula is overridden, so any other condition on the section is left
            ' alone.
            If cleanedFormula <> "{COMMAND.CAMOUNT}=0" Then Return

            ' With the formula fixed at False, the condition no longer depends on the amount, so a
            ' zero amount no longer affects the section.
            section1Formula.Text = "False"
            rdc.ReportSectionController.SetProperty(targetSection, 1, sectionToChange)
            GlobalErrorHandler.LogMessage("Enabled HSN summary section '" & targetSectionName & "' in report '" & reportName & "' for this print only.", "HSN_SUMMARY_VISIBILITY", "asModSaleInvoicePrint")
        Catch
            ' Keep printing even if section visibility override fails in this runtime.
        End Try
    End Sub

    ''' <summary>
    ''' Positions 8 to 12 of the "|PMS|" parts are read unconditionally, while 13 to 16 are
    ''' optional. Preview modes re-split the whole command line on "@" and read their own fields
    ''' from that split.
    ''' </summary>
    Sub Main()
        GlobalErrorHandler.InitGlobalErrorHandler()
        Dim Fs As Object
        Dim WTBuf As String
        WTBuf = String.Empty
        Dim TmpPath() As String
        Dim TmpStr As String
        ' Every failing statement is logged at ErrLoop, and Resume Next continues with the
        ' following statement, so a short command line does not stop Main.
        On Error GoTo ErrLoop
        TmpStr = Interaction.Command()
        ' Started with no command line, the program shows its menu window.
        If Trim(TmpStr) = "" Then
            Application.Run(New MDIParent1)
            Exit Sub
        End If
        ' For example, "A|PMS|B" gives TmpPath(0) = "A" and TmpPath(1) = "B".
        TmpPath = Split(TmpStr, "|PMS|", , CompareMethod.Binary)

        WA_DefaultMobileNo = WA_ReadCommandMobileNo(TmpPath)
        WA_LastKnownMobileFromUI = WA_DefaultMobileNo

        ' The template name is resolved relative to the executable's folder.
        WTBuf = My.Application.Info.DirectoryPath & "\" & TmpPath(8) 'Report Template File!
        LoginOperator = TmpPath(9)
        File_Flg = False
        ConnectionString = TmpPath(10)
        cmdFileLocation = TmpPath(11)
        PrinterNamejk = TmpPath(12)
        Dim mailInvoiceFlag As Short = 0
        ' An absent part comes back as "", and Val("") is 0, so mailing defaults to off.
        mailInvoiceFlag = Val(GetOptionalCommandPart(TmpPath, 13, ""))
        Dim pdfName As String = GetOptionalCommandPart(TmpPath, 14, "")
        Dim pdfFolder As String = GetOptionalCommandPart(TmpPath, 15, "")
        ' If a mobile-number parameter lands in the PDF name or folder position, that position is
        ' treated as empty.
        If WA_IsCommandMobileParam(pdfName) Then pdfName = ""
        If WA_IsCommandMobileParam(pdfFolder) Then pdfFolder = ""
        Dim onePrintFlag As String = GetOptionalCommandPart(TmpPath, 16, "False")
        oneByOnePrint = False
        ' Accepts "True" or "False" text; otherwise any nonzero number turns one-by-one printing
        ' on. For example, "1" gives True, while "0" or non-numeric text gives False.
        If Not Boolean.TryParse(onePrintFlag, oneByOnePrint) Then
            oneByOnePrint = Val(onePrintFlag) <> 0
        End If

        ' If local.accdb exists beside the executable, the working area comes from the FilePath
        ' column of LocalInfo. Otherwise it falls back to the executable's folder.
        Dim DataBaseName As String = My.Application.Info.DirectoryPath & "\local.accdb"
        If System.IO.File.Exists(DataBaseName) = True Then
            Dim strcnn As String
            Dim con As New ADODB.Connection
            strcnn = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & My.Application.Info.DirectoryPath & "\local.accdb;Persist Security Info=False;Jet OLEDB:Database Password="
            con.Open(strcnn)
            Dim rs As New ADODB.Recordset
            Dim strsql As String
            strsql = "Select * from LocalInfo"
            rs.Open(strsql, con, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
            If rs.RecordCount > 0 Then
                WArea = rs.Fields("FilePath").Value
                WAreaAppPath = rs.Fields("FilePath").Value
            End If
            rs.Close()
            con.Close()
        Else
            WArea = My.Application.Info.DirectoryPath
            WAreaAppPath = My.Application.Info.DirectoryPath
        End If
        Fs = Nothing
        ' The shared connection uses the connection string from part 10 and is opened before any
        ' mode is dispatched.
        GlobalConnection = New ADODB.Connection
        GlobalConnection.ConnectionString = ConnectionString
        GlobalConnection.Open()
        Dim rsCon1 As New ADODB.Recordset
        ' The mode is chosen from the trimmed first 12 characters of the first "|PMS|" part.
        ' CUST_PREVIEW then reads "@" fields: 1 is the type, 2 the data, 3 the print name, 4 and 5
        ' the dates, and 6 the title.
        If RTrim(LTrim(Left(TmpPath(0), 12))) = "CUST_PREVIEW" Then
            Dim TmpPath1() As String
            Dim PType As String
            Dim PrintName As String
            Dim P2Dt As String
            TmpPath1 = Split(TmpStr, "@", , CompareMethod.Binary)
            PType = TmpPath1(1)
            PrintName = TmpPath1(3)
            P2Dt = TmpPath1(2)
            ReportFromDate = CDate(TmpPath1(4))
            ReportToDate = CDate(TmpPath1(5))
            Dim rptTitle As String
            rptTitle = TmpPath1(6)
            If PType = "DAYBOOK" Then
                RG_DayBookPrint(PrintName, P2Dt)
            ElseIf PType = "REPORT" Then
                Call RG_ShowCustomPreview(PrintName, P2Dt, rptTitle)
            ElseIf PType = "PASSBOOK" Then
                Dim PrintName1() As String
                ' For PASSBOOK, the data field holds three values separated by "#".
                PrintName1 = Split(P2Dt, "#", , CompareMethod.Binary)
                Call RG_PassBookLedger(PrintName, PrintName1(0), PrintName1(1), PrintName1(2))
            ElseIf PType = "VANLOAD" Then
                Call Sleep(1000)
                Call RG_VanLoad(PrintName, P2Dt)
            ElseIf PType = "VANLOADQ" Then
                Call Sleep(1000)
                Call RG_QuotationVanLoadingOnCrystal(PrintName, P2Dt)
            End If
        ElseIf RTrim(LTrim(Left(TmpPath(0), 12))) = "DOSP_PREVIEW" Then
            Dim TmpPath1() As String
            Dim PType As String
            Dim P2Dt As String
            Dim PrintName As String
            Dim PSteps As Short
            Dim P3Dt As String
            Dim P4Dt As String
            Dim strPathToPrinterJk As String
            ' DOSP_PREVIEW reads "@" fields 1 to 7: type, data, print name, step count, two
            ' further data fields and the printer path.
            TmpPath1 = Split(TmpStr, "@", , CompareMethod.Binary)
            PType = TmpPath1(1)
            P2Dt = TmpPath1(2)
            PrintName = TmpPath1(3)
            PSteps = Val(TmpPath1(4))
            P3Dt = TmpPath1(5)
            P4Dt = TmpPath1(6)
            strPathToPrinterJk = TmpPath1(7)

            Dim Dbtyp As Short
            Dim strsql As String
            Dim con As New ADODB.Connection
            Dim formtd As Boolean

            con.ConnectionString = ConnectionString
            con.Open()

            Dbtyp = 0
            formtd = False
            ' The project type is PMSR when at least one company row has sectorid 5, and PMSW
            ' otherwise. Only whether the recordset is empty decides this.
            strsql = "Select sectorid from company where sectorid=5"

            rsCon1.Open(strsql, con, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

            Dbtyp = rsCon1.RecordCount
            If Not rsCon1.EOF Then
                formtd = True
            End If
            rsCon1.Close()
            con.Close()


            If formtd = True Then
                asProjectType = "PMSR"
            Else
                asProjectType = "PMSW"
            End If

            ' DOS printing always uses the executable's folder, overriding any path taken from
            ' local.accdb.
            WArea = My.Application.Info.DirectoryPath
            WAreaAppPath = My.Application.Info.DirectoryPath
            ' Each group of document types goes to its own routine. An unmatched type prints
            ' nothing but still writes printconf.txt.
            If PType = "DISTRIBUTION" Or PType = "TRANSFEROUT" Or PType = "SAMPLE" Or PType = "PACKINGSLIP" Or PType = "QUOTATION" Then
                Call InvoicePrintDosGeneral4444Half(P2Dt, PrintName, PSteps, P3Dt, P4Dt, strPathToPrinterJk)
            ElseIf PType = "PURCHASE" Or PType = "TRANSFERIN" Or PType = "CHALLAN" Then
                Call PurchasePrintDosGeneral4444Half(P2Dt, PrintName, PSteps, P3Dt, P4Dt, strPathToPrinterJk)
            ElseIf PType = "MJOURNAL" Or PType = "MONEYRECEIPT" Or PType = "VOUCHER" Or PType = "JOURNAL" Then
                Call MoneyPrintDosGeneral4444Half(P2Dt, PrintName, PSteps, P3Dt, P4Dt, strPathToPrinterJk)
            ElseIf PType = "CREDITNOTE" Or PType = "DEBITNOTE" Or PType = "REPLACEIN" Then
                Call CreditPrintDosGeneral4444Half(P2Dt, PrintName, PSteps, P3Dt, P4Dt, strPathToPrinterJk)
            ElseIf PType = "REPLACEOUT" Then
                Call ReplaceOutPrintDosGeneral4444Half(P2Dt, PrintName, PSteps, P3Dt, P4Dt, strPathToPrinterJk)
            ElseIf PType = "SALEORDER" Or PType = "ORDERFORM" Then
                Call OrderInPrintDosGeneral203Half(P2Dt, PrintName, PSteps, P3Dt, P4Dt, strPathToPrinterJk)
            ElseIf PType = "GODOWNTRANSFER" Or PType = "HOLD" Or PType = "BREAKAGE" Or PType = "SURPLUS" Or PType = "SHORTAGE" Or PType = "RELEASE" Then
                Call PrintDosGeneral4444Half(P2Dt, PrintName, PSteps, P3Dt, P4Dt, strPathToPrinterJk)
            ElseIf PType = "SCHEMECIRCULAR" Then
                Call CompanySchemePrint(P2Dt)
            End If

            ' A State of 1 means the ADODB connection is open.
            If GlobalConnection.State = 1 Then GlobalConnection.Close()

            ' printconf.txt is rewritten on each DOS print with a single completion line naming
            ' the printer path.
            If System.IO.File.Exists(My.Application.Info.DirectoryPath & "\printconf.txt") = True Then
                System.IO.File.Delete(My.Application.Info.DirectoryPath & "\printconf.txt")
            End If
            FileOpen(1, My.Application.Info.DirectoryPath & "\printconf.txt", OpenMode.Output)
            PrintLine(1, "File Written Completed: " & strPathToPrinterJk)
            FileClose(1)
            ' The End statement that follows terminates the whole process at once, so this mode
            ' never returns to the dispatch below.
            Fs = Nothing
            End
            Fs = Nothing
        ElseIf RTrim(LTrim(Left(TmpPath(0), 12))) = "BARC_PREVIEW" Then
            ' BARC_PREVIEW passes "@" fields 1 and 2 straight to the barcode routine.
            Dim TmpPath1() As String
            TmpPath1 = Split(TmpStr, "@", , CompareMethod.Binary)
            Call RG_BarCodeprint(TmpPath1(1), TmpPath1(2))
        ElseIf Left(TmpPath(0), 12) = "GRID_PREVIEW" Then
            ' Unlike the modes above, GRID_PREVIEW and FORM_PREVIEW compare the first 12
            ' characters without trimming.
            Dim TmpPath1() As String
            TmpPath1 = Split(TmpStr, "@", , CompareMethod.Binary)
            Call RG_GridPreview(TmpPath1(1), TmpPath1(2))
        ElseIf Left(TmpPath(0), 12) = "FORM_PREVIEW" Then
            Dim TmpPath1() As String
            TmpPath1 = Split(TmpStr, "@", , CompareMethod.Binary)
            pmsShowPrintDialog(TmpPath1(1), TmpPath(2), "", "", "00", "", "")
        Else
            ' By default, "|PMS|" parts 0 to 7 go to Windows printing together with the optional
            ' mail flag, PDF name and PDF folder. Part 3 is converted with Val, so non-numeric
            ' text becomes 0.
            WindowsPrintingCustom(TmpPath(0), TmpPath(1), TmpPath(2), Val(TmpPath(3)), TmpPath(4), TmpPath(5), TmpPath(6), TmpPath(7), mailInvoiceFlag, pdfName, pdfFolder)
        End If
        Exit Sub
ErrLoop:
        ' After logging, Resume Next returns to the statement after the one that failed.
        LogErrorjk("Main", Err.Number, ErrorToString(), Erl)
        Resume Next
    End Sub
End Module
