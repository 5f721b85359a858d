' Fills Combo1 with print formats from the distributionparameter table, but only when the
' InvoiceFormatSelection field of Mytable328 is True. The form's Tag names the document type, and
' that name is turned into a WHERE clause on remarksstyle. Each matching record shows its
' recordname in the combo and carries headline10 as its value. Any earlier choice kept in
' Option14.Tag is then preselected and the combo takes focus. Runtime errors are logged through
' objErr and execution resumes at the next statement.
Partial Friend Class PrintDialog
    Inherits System.Windows.Forms.Form

    Private Sub PrintDialogLoadWindows_G301219()
        On Error GoTo PrintDialogLoadWindowsErr_G301219
        ' rloadrpt is set before any check, so it stays True even when the procedure exits early.
        rloadrpt = True
        Dim strsql As Object = ""
        Dim dt As DataTable
        If Mytable328.Fields("InvoiceFormatSelection").Value = True Then
            ' Tag is trimmed and upper-cased before every comparison, so " packingslip " selects
            ' code 1201. A blank Tag exits here and leaves the combo unchanged.
            If Len(LTrim(RTrim(Me.Tag))) = 0 Then
                strsql = "0"
                Exit Sub
            ElseIf UCase(LTrim(RTrim(Me.Tag))) = "DISTRIBUTION" Then
                strsql = " Where remarksstyle=1101 "
            ElseIf UCase(LTrim(RTrim(Me.Tag))) = "PACKINGSLIP" Then
                strsql = " Where remarksstyle=1201 "
            ElseIf UCase(LTrim(RTrim(Me.Tag))) = "SALEORDER" Then
                strsql = " Where remarksstyle=1301 "
            ElseIf UCase(LTrim(RTrim(Me.Tag))) = "SAMPLE" Then
                strsql = " Where remarksstyle=1401 "
            ElseIf UCase(LTrim(RTrim(Me.Tag))) = "MONEYRECEIPT" Then
                strsql = " Where remarksstyle=1501 "
            ElseIf UCase(LTrim(RTrim(Me.Tag))) = "PURCHASE" Then
                ' PURCHASE matches two style codes, 2101 and 2222; VOUCHER below does the same
                ' with 5101 and 5155.
                strsql = " Where remarksstyle=2101 Or remarksstyle=2222 "
            ElseIf UCase(LTrim(RTrim(Me.Tag))) = "CHALLAN" Then
                strsql = " Where remarksstyle=2201 "
            ElseIf UCase(LTrim(RTrim(Me.Tag))) = "ORDERFORM" Then
                strsql = " Where remarksstyle=2401 "
            ElseIf UCase(LTrim(RTrim(Me.Tag))) = "CREDITNOTE" Then
                strsql = " Where remarksstyle=3101 "
            ElseIf UCase(LTrim(RTrim(Me.Tag))) = "TRANSFERIN" Then
                strsql = " Where remarksstyle=3201 "
            ElseIf UCase(LTrim(RTrim(Me.Tag))) = "TRANSFEROUT" Then
                strsql = " Where remarksstyle=3301 "
            ElseIf UCase(LTrim(RTrim(Me.Tag))) = "REPLACEIN" Then
                strsql = " Where remarksstyle=3401 "
            ElseIf UCase(LTrim(RTrim(Me.Tag))) = "REPLACEOUT" Then
                strsql = " Where remarksstyle=3501 "
            ElseIf UCase(LTrim(RTrim(Me.Tag))) = "SHORTAGE" Then
                strsql = " Where remarksstyle=3601 "
            ElseIf UCase(LTrim(RTrim(Me.Tag))) = "SURPLUS" Then
                strsql = " Where remarksstyle=3701 "
            ElseIf UCase(LTrim(RTrim(Me.Tag))) = "BREAKAGE" Then
                strsql = " Where remarksstyle=3801 "
            ElseIf UCase(LTrim(RTrim(Me.Tag))) = "GODOWNTRANSFER" Then
                strsql = " Where remarksstyle=3901 "
            ElseIf UCase(LTrim(RTrim(Me.Tag))) = "QUOTATION" Then
                strsql = " Where remarksstyle=31001 "
            ElseIf UCase(LTrim(RTrim(Me.Tag))) = "HOLD" Then
                strsql = " Where remarksstyle=31101 "
            ElseIf UCase(LTrim(RTrim(Me.Tag))) = "RELEASE" Then
                strsql = " Where remarksstyle=31201 "
            ElseIf UCase(LTrim(RTrim(Me.Tag))) = "DEBITNOTE" Then
                strsql = " Where remarksstyle=31301 "

            ElseIf UCase(LTrim(RTrim(Me.Tag))) = "VOUCHER" Then
                strsql = " Where remarksstyle=5101 Or remarksstyle=5155 "
            ElseIf UCase(LTrim(RTrim(Me.Tag))) = "JOURNAL" Then
                strsql = " Where remarksstyle=5201 "
            ElseIf UCase(LTrim(RTrim(Me.Tag))) = "MJOURNAL" Then
                strsql = " Where remarksstyle=5301 "
            ElseIf UCase(LTrim(RTrim(Me.Tag))) = "BILLCOLLECTION" Then
                strsql = " Where remarksstyle=1801 "

            ElseIf UCase(LTrim(RTrim(Me.Tag))) = "COMMISSION" Then
                strsql = " Where remarksstyle=6101 "
            ElseIf UCase(LTrim(RTrim(Me.Tag))) = "CLAIM" Then
                strsql = " Where remarksstyle=6201 "

            ElseIf UCase(LTrim(RTrim(Me.Tag))) = "REPORT" Then
                strsql = " Where remarksstyle=9001 "
            End If

            ' A Tag not in the list leaves strsql empty, so the procedure exits without querying
            ' or touching the combo.
            If strsql = "" Then Exit Sub

            Dim dtstr As String = "" : dt = New DataTable

            ' strsql already starts with " Where", so it is appended directly; JOURNAL yields
            ' "select recordname,headline10 from distributionparameter  Where remarksstyle=5201 ".
            dtstr = "select recordname,headline10 from distributionparameter " & strsql
            dt = pmsFillDataTable(dtstr, ConnectionString)

            ' The binding is removed before Items.Clear, because the items of a data-bound
            ' ComboBox cannot be changed.
            Combo1.DataSource = Nothing
            Combo1.Items.Clear()
            ' With no rows the combo stays empty and unbound.
            If dt.Rows.Count > 0 Then
                Combo1.DataSource = dt
                Combo1.DisplayMember = "recordname"    ' text field name 
                ' SelectedValue then returns the record's headline10, while the user sees
                ' recordname.
                Combo1.ValueMember = "headline10"
            End If


            ' Setting Text to a previously stored record name selects the matching item, if the
            ' list has one.
            If Me.Option14.Tag <> "" Then
                Combo1.Text = Me.Option14.Tag
            End If
            Combo1.Select()
            Combo1.Focus()

        End If

        Exit Sub

' Resume Next continues at the statement after the one that failed, so later steps still run after
' a logged error.
PrintDialogLoadWindowsErr_G301219: objErr.pmsRuntimeExceptionTracker(Err(), "AlneLorSaveErr", True)
        Resume Next

    End Sub

End Class
