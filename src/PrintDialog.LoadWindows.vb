' Fills the print dialog's Combo1 with the distribution layouts that match the document kind held
' in the dialog's Tag. The method first reads the parameter table and goes further only when its
' first row has InvoiceFormatSelection set. A Parameter2 lookup then chooses between a narrower
' and a wider set of remarksstyle codes. Those codes become a WHERE clause on
' distributionparameter. The rows that come back replace the form-level dtWin table and supply the
' combo items in row order, and a non-empty Option14.Tag is then written into the combo text
' before focus moves to the combo.
Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic.Compatibility
Partial Friend Class PrintDialog
	Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Works on the dialog passed in rather than on Me, so every control access goes through
    ''' prnDialog. The Tag is compared after trimming and upper-casing, so " challan " and "Challan"
    ''' both select the CHALLAN codes.
    ''' </summary>
    Private Sub PrintDialogLoadWindows(ByVal prnDialog As PrintDialog)
        ' Any runtime error jumps to AlneLorSaveErr. The handler logs the error and carries on
        ' after the failing statement instead of leaving the method.
        On Error GoTo AlneLorSaveErr

        ' Set before any check, so rloadrpt is True even when the method returns early for a blank
        ' or unknown Tag.
        rloadrpt = True
        ' Starts as an empty string. If no keyword below matches, it stays empty and the check
        ' before the query returns without touching the combo.
        Dim lsWhere As Object = ""
        Dim pm1WhRcrd As Object
        Dim sqlWindowCr13 As String = String.Empty

        Dim createCloudDefaults As Object
        Dim dtWindowCr13 As New DataTable
        sqlWindowCr13 = "select * from parameter"
        dtWindowCr13 = pmsFillDataTable(sqlWindowCr13, ConnectionString)
        ' Only the first row of parameter is read. An empty table, or a value that can't be
        ' compared with True, raises an error that goes to the handler.
        If dtWindowCr13.Rows(0).Item("InvoiceFormatSelection") = True Then
            Dim dt1Window As DataTable

            Dim sql As String
            dt1Window = New DataTable
            sql = String.Empty
            ' Selects rows where either flag name, upper-cased in SQL, has Fieldvalue1 equal to 1.
            ' One such row is enough to switch to the narrower code set below.
            sql = "Select Fieldvalue1 From Parameter2 Where (Ucase(FieldName1)='WINDOWCR13PRINT' Or Ucase(FieldName1)='NEWWINDOSPRINT') And Fieldvalue1=1"
            dt1Window = pmsFillDataTable(sql, ConnectionString)
            pm1WhRcrd = dt1Window.Rows.Count
            ' A nonzero count offers only the codes ending in 02; for example, DISTRIBUTION gives
            ' remarksstyle=1102 alone.
            If pm1WhRcrd > 0 Then
                ' A blank Tag returns before any query runs, leaving Combo1 and dtWin as they
                ' were.
                If Len(LTrim(RTrim(prnDialog.Tag))) = 0 Then
                    lsWhere = "0"
                    Exit Sub
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "DISTRIBUTION" Then
                    lsWhere = " Where remarksstyle=1102 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "PACKINGSLIP" Then
                    lsWhere = " Where remarksstyle=1202 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "SALEORDER" Then
                    lsWhere = " Where remarksstyle=1302 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "SAMPLE" Then
                    lsWhere = " Where remarksstyle=1402 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "MONEYRECEIPT" Then
                    lsWhere = " Where remarksstyle=1502 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "PURCHASE" Then
                    ' PURCHASE and VOUCHER are the only keywords in this branch that match two
                    ' codes each.
                    lsWhere = " Where remarksstyle=2102 Or remarksstyle=22202 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "CHALLAN" Then
                    lsWhere = " Where remarksstyle=2202 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "ORDERFORM" Then
                    lsWhere = " Where remarksstyle=2402 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "CREDITNOTE" Then
                    lsWhere = " Where remarksstyle=3102 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "TRANSFERIN" Then
                    lsWhere = " Where remarksstyle=3202 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "TRANSFEROUT" Then
                    lsWhere = " Where remarksstyle=3302 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "REPLACEIN" Then
                    lsWhere = " Where remarksstyle=3402 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "REPLACEOUT" Then
                    lsWhere = " Where remarksstyle=3502 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "SHORTAGE" Then
                    lsWhere = " Where remarksstyle=3602 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "SURPLUS" Then
                    lsWhere = " Where remarksstyle=3702 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "BREAKAGE" Then
                    lsWhere = " Where remarksstyle=3802 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "GODOWNTRANSFER" Then
                    lsWhere = " Where remarksstyle=3902 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "QUOTATION" Then
                    lsWhere = " Where remarksstyle=31002 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "HOLD" Then
                    lsWhere = " Where remarksstyle=31102 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "RELEASE" Then
                    lsWhere = " Where remarksstyle=31202 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "DEBITNOTE" Then
                    lsWhere = " Where remarksstyle=31302 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "VOUCHER" Then
                    lsWhere = " Where remarksstyle=5102 Or remarksstyle=5502 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "JOURNAL" Then
                    lsWhere = " Where remarksstyle=5202 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "MJOURNAL" Then
                    lsWhere = " Where remarksstyle=5302 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "BILLCOLLECTION" Then
                    lsWhere = " Where remarksstyle=1802 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "COMMISSION" Then
                    lsWhere = " Where remarksstyle=6102 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "CLAIM" Then
                    lsWhere = " Where remarksstyle=6202 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "REPORT" Then
                    lsWhere = " Where remarksstyle=9002 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "PRESCRIPTION" Then
                    lsWhere = " Where remarksstyle=6302 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "SCHEMECIRCULAR" Then
                    lsWhere = " Where remarksstyle=6402 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "EMI" Then
                    lsWhere = " Where remarksstyle=6502 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "COMMITMENT" Then
                    lsWhere = " Where remarksstyle=6602 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "LRDISPATCH" Then
                    lsWhere = " Where remarksstyle=6702 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "INVENTORY" Then
                    lsWhere = " Where remarksstyle=6802 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "LETTERTOBANK" Then
                    lsWhere = " Where remarksstyle=6902 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "RENTALBILLING" Then
                    lsWhere = " Where remarksstyle=7002 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "VOUCHERCLEARDATE" Then
                    lsWhere = " Where remarksstyle=7102 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "LOANALLOTMENT" Then
                    lsWhere = " Where remarksstyle=7202 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "LOANINTERESTRAISE" Then
                    lsWhere = " Where remarksstyle=7302 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "LOANINTERESTCLUB" Then
                    lsWhere = " Where remarksstyle=7402 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "LOANCLOSER" Then
                    lsWhere = " Where remarksstyle=7502 "
                End If
            Else
                ' In this branch the 01 variant is added beside the 02 code, so DISTRIBUTION gives
                ' 1101 Or 1102.
                If Len(LTrim(RTrim(prnDialog.Tag))) = 0 Then
                    lsWhere = "0"
                    Exit Sub
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "DISTRIBUTION" Then
                    lsWhere = " Where remarksstyle=1101 Or remarksstyle=1102 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "PACKINGSLIP" Then
                    lsWhere = " Where remarksstyle=1201 Or remarksstyle=1202 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "SALEORDER" Then
                    lsWhere = " Where remarksstyle=1301 Or remarksstyle=1302 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "SAMPLE" Then
                    lsWhere = " Where remarksstyle=1401 Or remarksstyle=1402 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "MONEYRECEIPT" Then
                    ' Concatenation gives " Where remarksstyle=1501  Or remarksstyle=1502" with no
                    ' trailing space. The later Replace still finds " Where " at its start, so the
                    ' bracketing works the same.
                    lsWhere = " Where remarksstyle=1501 " & " Or remarksstyle=1502"
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "PURCHASE" Then
                    ' PURCHASE adds 2101 and 2222 to the two codes used in the narrower branch;
                    ' VOUCHER likewise adds 5101 and 5155.
                    lsWhere = " Where remarksstyle=2101 Or remarksstyle=2222 Or remarksstyle=2102 Or remarksstyle=22202 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "CHALLAN" Then
                    lsWhere = " Where remarksstyle=2201 Or remarksstyle=2202 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "ORDERFORM" Then
                    lsWhere = " Where remarksstyle=2401 Or remarksstyle=2402 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "CREDITNOTE" Then
                    lsWhere = " Where remarksstyle=3101 Or remarksstyle=3102 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "TRANSFERIN" Then
                    lsWhere = " Where remarksstyle=3201 Or remarksstyle=3202 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "TRANSFEROUT" Then
                    lsWhere = " Where remarksstyle=3301 Or remarksstyle=3302 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "REPLACEIN" Then
                    lsWhere = " Where remarksstyle=3401 Or remarksstyle=3402 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "REPLACEOUT" Then
                    lsWhere = " Where remarksstyle=3501 Or remarksstyle=3502 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "SHORTAGE" Then
                    lsWhere = " Where remarksstyle=3601 Or remarksstyle=3602 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "SURPLUS" Then
                    lsWhere = " Where remarksstyle=3701 Or remarksstyle=3702 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "BREAKAGE" Then
                    lsWhere = " Where remarksstyle=3801 Or remarksstyle=3802 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "GODOWNTRANSFER" Then
                    lsWhere = " Where remarksstyle=3901 Or remarksstyle=3902 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "QUOTATION" Then
                    lsWhere = " Where remarksstyle=31001 Or remarksstyle=31002 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "HOLD" Then
                    lsWhere = " Where remarksstyle=31101 Or remarksstyle=31102 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "RELEASE" Then
                    lsWhere = " Where remarksstyle=31201 Or remarksstyle=31202 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "DEBITNOTE" Then
                    lsWhere = " Where remarksstyle=31301 Or remarksstyle=31302 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "VOUCHER" Then
                    lsWhere = " Where remarksstyle=5101 Or remarksstyle=5155 Or remarksstyle=5102 Or remarksstyle=5502 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "JOURNAL" Then
                    lsWhere = " Where remarksstyle=5201 Or remarksstyle=5202 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "MJOURNAL" Then
                    lsWhere = " Where remarksstyle=5301 Or remarksstyle=5302 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "BILLCOLLECTION" Then
                    lsWhere = " Where remarksstyle=1801 Or remarksstyle=1802 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "COMMISSION" Then
                    lsWhere = " Where remarksstyle=6101 Or remarksstyle=6102 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "CLAIM" Then
                    lsWhere = " Where remarksstyle=6201 Or remarksstyle=6202 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "REPORT" Then
                    lsWhere = " Where remarksstyle=9001 Or remarksstyle=9002 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "PRESCRIPTION" Then
                    ' From PRESCRIPTION down, both branches give the same single 02 code, so the
                    ' Parameter2 flag makes no difference for these keywords.
                    lsWhere = " Where remarksstyle=6302 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "SCHEMECIRCULAR" Then
                    lsWhere = " Where remarksstyle=6402 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "EMI" Then
                    lsWhere = " Where remarksstyle=6502 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "COMMITMENT" Then
                    lsWhere = " Where remarksstyle=6602 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "LRDISPATCH" Then
                    lsWhere = " Where remarksstyle=6702 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "INVENTORY" Then
                    lsWhere = " Where remarksstyle=6802 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "LETTERTOBANK" Then
                    lsWhere = " Where remarksstyle=6902 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "RENTALBILLING" Then
                    lsWhere = " Where remarksstyle=7002 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "VOUCHERCLEARDATE" Then
                    lsWhere = " Where remarksstyle=7102 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "LOANALLOTMENT" Then
                    lsWhere = " Where remarksstyle=7202 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "LOANINTERESTRAISE" Then
                    lsWhere = " Where remarksstyle=7302 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "LOANINTERESTCLUB" Then
                    lsWhere = " Where remarksstyle=7402 "
                ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "LOANCLOSER" Then
                    lsWhere = " Where remarksstyle=7502 "
                End If
            End If
            ' Reached only with a non-empty Tag. An unrecognised keyword leaves lsWhere empty and
            ' ends the method here.
            If lsWhere = "" Then Exit Sub
            Dim sqlPrintDistribution As String = ""
            Dim dtWinPrint As New DataTable

            ' The clause built above always begins with " Where ", so its codes are bracketed and
            ' the tilde filter is appended with "and". For CHALLAN with the window-only setting
            ' this gives "... from distributionparameter  Where (remarksstyle=2202 ) and
            ' instr(left(headline10,100),'~')=0". MValue is the first 100 characters of
            ' headline10, trimmed.
            sqlPrintDistribution = "select recordname,ltrim(trim(left(headline10,100))) as MValue from distributionparameter " & Replace(lsWhere, " Where ", " Where (", 1, 1) & ") and instr(left(headline10,100),'~')=0"
            ' Each returned row carries recordname, which fills the list, and MValue. Rows whose
            ' first 100 characters of headline10 contain a tilde are left out by the query.
            dtWinPrint = pmsFillDataTable(sqlPrintDistribution, ConnectionString)
            ' DataSource is cleared first because a bound ComboBox does not allow its Items
            ' collection to be changed; Items.Clear would raise an error while a source is set.
            prnDialog.Combo1.DataSource = Nothing
            prnDialog.Combo1.Items.Clear()
            ' The previous dtWin is cleared and disposed, then replaced by a copy. As a result,
            ' row i of dtWin lines up with item i of Combo1, and later changes to dtWinPrint do
            ' not reach it.
            dtWin.Clear()
            dtWin.Dispose()
            dtWin = dtWinPrint.Copy
            ' Items are added in query order. With no rows the combo is left empty, and dtWin is
            ' an empty copy.
            If dtWinPrint.Rows.Count > 0 Then
                For Each dr As DataRow In dtWinPrint.Rows
                    prnDialog.Combo1.Items.Add(dr.Item("recordname"))

                Next
            End If

            ' When this flag compares equal to True, the code after the last "=" in the clause is
            ' passed, together with the fetched rows, to CreateDefaultBillOnCloudRecords.
            If createCloudDefaults = True Then
                Dim recordno As Integer
                ' For the window-only CHALLAN clause " Where remarksstyle=2202 " this takes "2202
                ' ". For a two-code clause such as PURCHASE it takes only the last code, "22202 ".
                ' The text reaches the Integer by implicit conversion under Option Strict Off.
                recordno = lsWhere.ToString.Substring(lsWhere.ToString.LastIndexOf("=") + 1)
                CreateDefaultBillOnCloudRecords(dtWinPrint, recordno)
            End If

            ' Runs after the list is rebuilt, so the text is set against the new items. An empty
            ' Tag leaves the combo text as the rebuild left it.
            If prnDialog.Option14.Tag <> "" Then

                prnDialog.Combo1.Text = prnDialog.Option14.Tag
            End If

            ' Select and Focus put keyboard input on the combo once it is filled.
            prnDialog.Combo1.Select()
            prnDialog.Combo1.Focus()
        End If
        ' Normal exit, placed before the label so the handler runs only on an error. When
        ' InvoiceFormatSelection is not True, the method does no more than set rloadrpt and run
        ' the parameter query.
        Exit Sub
AlneLorSaveErr:
        ' Passes the error object and the label name to the tracker on objErr. Resume Next then
        ' continues after the failing statement. For example, if the distributionparameter query
        ' fails, dtWinPrint keeps the empty table created before it, so the combo is cleared,
        ' dtWin becomes an empty copy and no items are added.
        objErr.pmsRuntimeExceptionTracker(Err, "AlneLorSaveErr", True)
        Resume Next
    End Sub

End Class
