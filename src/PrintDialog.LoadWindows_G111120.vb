' Fills Combo1 with the names of saved print layouts for the document type held in the form's Tag,
' but only when the current mytable328 record has InvoiceFormatSelection set. A flag lookup in
' Parameter2 decides which remarksstyle codes count for each Tag value. When a flag is on, only
' the code ending in 02 is used. Otherwise a wider set is used, mostly adding the matching 01
' code. The chosen codes become a WHERE clause on distributionparameter, and the result is copied
' into the shared dtWin table in the same row order as Combo1's items. Option14.Tag can then
' restore an earlier choice.
Partial Friend Class PrintDialog
    Inherits Form

    ''' <summary>
    ''' Works in three steps: it checks the flags, turns the trimmed, upper-cased Tag into a
    ''' remarksstyle filter in sTm, then loads and lists the matching layout rows.
    ''' </summary>
    Private Sub PrintDialogLoadWindows_G111120()
        ' Any failing statement is logged by the handler below and then skipped. For example, if
        ' the flag query fails, dtchk stays the empty New DataTable, its count is 0, and the
        ' unflagged branch is taken.
        On Error GoTo AlneLorSaveErr
        ' This is set before any check, so it stays True even when the method leaves early or does
        ' nothing.
        rloadrpt = True
        ' An empty value means no Tag matched. The check before the layout query relies on this to
        ' leave without touching Combo1 or dtWin.
        Dim sTm As Object = ""
        ' When this setting is off, only rloadrpt changes and Combo1 keeps whatever it held.
        If mytable328.Fields("InvoiceFormatSelection").Value = True Then
            Dim QueryTest12 As String
            Dim dvnt As Object
            Dim dtchk As New DataTable
            QueryTest12 = String.Empty
            ' Matches either flag name without regard to case, and only rows whose value is 1, so
            ' any enabled flag yields at least one row.
            QueryTest12 = "Select Fieldvalue1 From Parameter2 Where (Ucase(FieldName1) ='WINDOWCR13PRINT' Or Ucase(FieldName1)='NEWWINDOSPRINT') And Fieldvalue1=1"
            dtchk = pmsFillDataTable(QueryTest12, ConnectionString)
            ' Holds the number of enabled flags; one or more selects the branch that uses only the
            ' 02 codes.
            dvnt = dtchk.Rows.Count
            If dvnt > 0 Then
                ' A blank or whitespace-only Tag leaves before any layout query, so the combo and
                ' dtWin keep their earlier contents.
                If Len(LTrim(RTrim(Tag))) = 0 Then
                    sTm = "0"
                    Exit Sub
                ElseIf UCase(LTrim(RTrim(Tag))) = "DISTRIBUTION" Then
                    ' Each Tag value maps to its own filter; the Tag is trimmed and upper-cased
                    ' first. For example, a Tag of " packingslip " becomes PACKINGSLIP and gives
                    ' remarksstyle 1202.
                    sTm = " Where remarksstyle=1102 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "PACKINGSLIP" Then
                    sTm = " Where remarksstyle=1202 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "SALEORDER" Then
                    sTm = " Where remarksstyle=1302 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "SAMPLE" Then
                    sTm = " Where remarksstyle=1402 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "MONEYRECEIPT" Then
                    sTm = " Where remarksstyle=1502 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "PURCHASE" Then
                    ' PURCHASE and VOUCHER are the only values in this branch that match two
                    ' codes.
                    sTm = " Where remarksstyle=2102 Or remarksstyle=22202 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "CHALLAN" Then
                    sTm = " Where remarksstyle=2202 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "ORDERFORM" Then
                    sTm = " Where remarksstyle=2402 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "CREDITNOTE" Then
                    sTm = " Where remarksstyle=3102 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "TRANSFERIN" Then
                    sTm = " Where remarksstyle=3202 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "TRANSFEROUT" Then
                    sTm = " Where remarksstyle=3302 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "REPLACEIN" Then
                    sTm = " Where remarksstyle=3402 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "REPLACEOUT" Then
                    sTm = " Where remarksstyle=3502 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "SHORTAGE" Then
                    sTm = " Where remarksstyle=3602 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "SURPLUS" Then
                    sTm = " Where remarksstyle=3702 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "BREAKAGE" Then
                    sTm = " Where remarksstyle=3802 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "GODOWNTRANSFER" Then
                    sTm = " Where remarksstyle=3902 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "QUOTATION" Then
                    sTm = " Where remarksstyle=31002 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "HOLD" Then
                    sTm = " Where remarksstyle=31102 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "RELEASE" Then
                    sTm = " Where remarksstyle=31202 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "DEBITNOTE" Then
                    sTm = " Where remarksstyle=31302 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "VOUCHER" Then
                    sTm = " Where remarksstyle=5102 Or remarksstyle=5502 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "JOURNAL" Then
                    sTm = " Where remarksstyle=5202 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "MJOURNAL" Then
                    sTm = " Where remarksstyle=5302 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "BILLCOLLECTION" Then
                    sTm = " Where remarksstyle=1802 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "COMMISSION" Then
                    sTm = " Where remarksstyle=6102 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "CLAIM" Then
                    sTm = " Where remarksstyle=6202 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "REPORT" Then
                    sTm = " Where remarksstyle=9002 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "PRESCRIPTION" Then
                    sTm = " Where remarksstyle=6302 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "SCHEMECIRCULAR" Then
                    sTm = " Where remarksstyle=6402 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "EMI" Then
                    sTm = " Where remarksstyle=6502 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "COMMITMENT" Then
                    sTm = " Where remarksstyle=6602 " 'Commitment
                ElseIf UCase(LTrim(RTrim(Tag))) = "LRDISPATCH" Then
                    sTm = " Where remarksstyle=6702 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "INVENTORY" Then
                    sTm = " Where remarksstyle=6802 " 'Inventory
                ElseIf UCase(LTrim(RTrim(Tag))) = "LETTERTOBANK" Then
                    sTm = " Where remarksstyle=6902 " 'Letter To Bank
                ElseIf UCase(LTrim(RTrim(Tag))) = "RENTALBILLING" Then
                    sTm = " Where remarksstyle=7002 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "VOUCHERCLEARDATE" Then
                    ' A Tag not listed here leaves sTm empty, so the method exits after the
                    ' chains.
                    sTm = " Where remarksstyle=7102 "
                End If
            Else
                ' Same blank-Tag exit as in the flagged branch.
                If Len(LTrim(RTrim(Tag))) = 0 Then
                    sTm = "0"
                    Exit Sub
                ElseIf UCase(LTrim(RTrim(Tag))) = "DISTRIBUTION" Then
                    ' Without the flag, each of these types accepts both its 01 and 02 codes.
                    sTm = " Where remarksstyle=1101 Or remarksstyle=1102 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "PACKINGSLIP" Then
                    sTm = " Where remarksstyle=1201 Or remarksstyle=1202 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "SALEORDER" Then
                    sTm = " Where remarksstyle=1301 Or remarksstyle=1302 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "SAMPLE" Then
                    sTm = " Where remarksstyle=1401 Or remarksstyle=1402 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "MONEYRECEIPT" Then
                    sTm = " Where remarksstyle=1501  Or remarksstyle=1502"
                ElseIf UCase(LTrim(RTrim(Tag))) = "PURCHASE" Then
                    ' PURCHASE also accepts 2222 here, and VOUCHER below also accepts 5155;
                    ' neither code appears in the flagged branch.
                    sTm = " Where remarksstyle=2101 Or remarksstyle=2222 Or remarksstyle=2102 Or remarksstyle=22202 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "CHALLAN" Then
                    sTm = " Where remarksstyle=2201 Or remarksstyle=2202 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "ORDERFORM" Then
                    sTm = " Where remarksstyle=2401 Or remarksstyle=2402 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "CREDITNOTE" Then
                    sTm = " Where remarksstyle=3101 Or remarksstyle=3102 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "TRANSFERIN" Then
                    sTm = " Where remarksstyle=3201 Or remarksstyle=3202 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "TRANSFEROUT" Then
                    sTm = " Where remarksstyle=3301 Or remarksstyle=3302 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "REPLACEIN" Then
                    sTm = " Where remarksstyle=3401 Or remarksstyle=3402 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "REPLACEOUT" Then
                    sTm = " Where remarksstyle=3501 Or remarksstyle=3502 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "SHORTAGE" Then
                    sTm = " Where remarksstyle=3601 Or remarksstyle=3602 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "SURPLUS" Then
                    sTm = " Where remarksstyle=3701 Or remarksstyle=3702 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "BREAKAGE" Then
                    sTm = " Where remarksstyle=3801 Or remarksstyle=3802 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "GODOWNTRANSFER" Then
                    sTm = " Where remarksstyle=3901 Or remarksstyle=3902 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "QUOTATION" Then
                    sTm = " Where remarksstyle=31001 Or remarksstyle=31002 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "HOLD" Then
                    sTm = " Where remarksstyle=31101 Or remarksstyle=31102 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "RELEASE" Then
                    sTm = " Where remarksstyle=31201 Or remarksstyle=31202 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "DEBITNOTE" Then
                    sTm = " Where remarksstyle=31301 Or remarksstyle=31302 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "VOUCHER" Then
                    sTm = " Where remarksstyle=5101 Or remarksstyle=5155 Or remarksstyle=5102 Or remarksstyle=5502 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "JOURNAL" Then
                    sTm = " Where remarksstyle=5201 Or remarksstyle=5202 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "MJOURNAL" Then
                    sTm = " Where remarksstyle=5301 Or remarksstyle=5302 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "BILLCOLLECTION" Then
                    sTm = " Where remarksstyle=1801 Or remarksstyle=1802 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "COMMISSION" Then
                    sTm = " Where remarksstyle=6101 Or remarksstyle=6102 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "CLAIM" Then
                    sTm = " Where remarksstyle=6201 Or remarksstyle=6202 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "REPORT" Then
                    sTm = " Where remarksstyle=9001 Or remarksstyle=9002 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "PRESCRIPTION" Then
                    ' From PRESCRIPTION onward, both branches use the same single code, so the
                    ' flag makes no difference for these types.
                    sTm = " Where remarksstyle=6302 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "SCHEMECIRCULAR" Then
                    sTm = " Where remarksstyle=6402 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "EMI" Then
                    sTm = " Where remarksstyle=6502 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "COMMITMENT" Then
                    sTm = " Where remarksstyle=6602 " 'Commitment
                ElseIf UCase(LTrim(RTrim(Tag))) = "LRDISPATCH" Then
                    sTm = " Where remarksstyle=6702 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "INVENTORY" Then
                    sTm = " Where remarksstyle=6802 " 'Inventory
                ElseIf UCase(LTrim(RTrim(Tag))) = "LETTERTOBANK" Then
                    sTm = " Where remarksstyle=6902 " 'Letter To Bank
                ElseIf UCase(LTrim(RTrim(Tag))) = "RENTALBILLING" Then
                    sTm = " Where remarksstyle=7002 "
                ElseIf UCase(LTrim(RTrim(Tag))) = "VOUCHERCLEARDATE" Then
                    sTm = " Where remarksstyle=7102 "
                End If
            End If

            ' Reached only when InvoiceFormatSelection is set; an empty sTm means the Tag matched
            ' nothing.
            If sTm = "" Then Exit Sub
            Dim Str1wnHeader As String = ""
            Dim DtSrtwnHeader As New DataTable
            ' Only the first " Where " becomes " Where (", which wraps the Or list before the AND
            ' is appended. Otherwise AND would bind tighter and apply the tilde test to the last
            ' code only. Example: " Where remarksstyle=1101 Or remarksstyle=1102 " becomes "Where
            ' (remarksstyle=1101 Or remarksstyle=1102 ) and instr(...)=0". Rows whose first 100
            ' characters of headline10 contain '~' are left out.
            Str1wnHeader = "select recordname,ltrim(trim(left(headline10,100))) as MValue from distributionparameter " & Replace(sTm, " Where ", " Where (", 1, 1) & ") and instr(left(headline10,100),'~')=0"
            ' If this call fails, Resume Next leaves DtSrtwnHeader as the empty table made above,
            ' so dtWin and Combo1 both end up empty.
            DtSrtwnHeader = pmsFillDataTable(Str1wnHeader, ConnectionString)
            ' The binding must be removed first, because Items cannot be changed while a
            ' DataSource is set.
            Combo1.DataSource = Nothing
            Combo1.Items.Clear()
            ' The old table is emptied and disposed before being replaced, so its rows are not
            ' kept.
            dtWin.Clear()
            dtWin.Dispose()
            ' A copy gives dtWin rows of its own, separate from the local table. Its row order
            ' matches the order the names are added below, so item index i in Combo1 refers to row
            ' i of dtWin.
            dtWin = DtSrtwnHeader.Copy
            ' With no rows, the combo stays empty while dtWin holds an empty copy with the same
            ' columns.
            If DtSrtwnHeader.Rows.Count > 0 Then
                For Each objDataRow1 As DataRow In DtSrtwnHeader.Rows
                    Combo1.Items.Add(objDataRow1.Item("recordname"))
                Next
            End If
            ' Restores a previously stored layout name as the combo's text, if one was kept in
            ' Option14.Tag.
            If Option14.Tag <> "" Then Combo1.Text = Option14.Tag
            ' Selecting and focusing the combo lets the user pick a layout straight away.
            Combo1.Select()
            Combo1.Focus()
        End If
' Stops the normal path from running into the error handler.
Exit Sub
AlneLorSaveErr:
        ' Logs the error with this method's name before execution continues.
        objErr.pmsRuntimeExceptionTracker(Err(), System.Reflection.MethodBase.GetCurrentMethod().Name, True)
        ' Resumes at the statement after the one that failed, so the remaining steps still run
        ' with whatever values were already set.
        Resume Next
    End Sub

End Class
