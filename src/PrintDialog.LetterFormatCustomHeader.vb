' Builds print output for the print dialog: custom letter headers written to a text file,
' word-wrapped text lines, and the list of print formats in Combo1. PrintLetterFormatCustomHeader
' opens file number 2, and FAlignT65 and HeaderCustom write to that same file number, so they only
' work between its FileOpen and FileClose. PrintDialogLoad fills Combo1 with format names only
' when the parameter table enables format selection.
Imports System.IO

Partial Friend Class PrintDialog
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns the combined line count from the subject and body1 headers, or whatever cnt holds
    ''' when On Error Resume Next skips a failing step.
    ''' </summary>
    Function PrintLetterFormatCustomHeader(tar As Object, ByVal TargetLetter As Object) As Object
        On Error Resume Next
        Dim cnt As Integer
        Dim sk As Object
        Dim s1, k, s2 As Object
        Dim snewname As String
        Dim target As PrintDialog
        target = tar
        k = TargetLetter
        Mytable1500.Index = ("lettermaster2")
        ' Positions Mytable1500 on the letter whose lettermaster2 key equals TargetLetter, so the
        ' subject and body1 fields read below come from that record.
        Mytable1500.Seek("=", k)
        ' l.txt is deleted first so the Output open below always starts from an empty file.
        snewname = asModSaleInvoicePrint.WAreaAppPath & "\OPERATION\PRINTING\l.txt"
        If File.Exists(snewname) = True Then
            File.Delete(snewname)
        End If

        FileOpen(2, asModSaleInvoicePrint.WAreaAppPath & "\OPERATION\PRINTING\l.txt", OpenMode.Output)
        cnt = 0
        Mytable3.Index = "party1"
        s1 = target.Combo1.Text
        ' Scans backwards for the last space. If there is none, the loop ends with sk at 0 and the
        ' whole text is used.
        For sk = Len(s1) To 1 Step -1
            If Mid(s1, sk, 1) = " " Then Exit For
        Next
        ' For example, "ABC Traders 1045" has its last space at position 12, so Mid from 13 gives
        ' "1045" and Val gives 1045.
        s2 = Val(Mid(s1, sk + 1, Len(s1)))
        ' Mytable3 is positioned on this party before the header text is written.
        Mytable3.Seek("=", s2)
        cnt = HeaderCustom(Mytable1500.Fields("subject").Value, 2)
        cnt = cnt + HeaderCustom(Mytable1500.Fields("body1").Value, 2)
        FileClose(2)
        PrintLetterFormatCustomHeader = cnt
    End Function

    ''' <summary>
    ''' Prints tx1 to file number 2 at column 4 in lines of at most 70 characters, breaking at each
    ''' carriage return, and returns the number of lines printed.
    ''' </summary>
    Function FAlignT65(ByVal tx1 As String) As Object
        On Error Resume Next
        Dim lineText, ch, textLength, column As Object, lineCount As Integer
        Dim position As Object
        textLength = Len(tx1)
        column = 0
        For position = 1 To textLength
            ch = Mid(tx1, position, 1)
            column = column + 1
            If ch <> vbCr Then
                lineText = lineText + ch
            End If
            ' Flushes the line at a carriage return and skips the next character, which is the LF
            ' of a CRLF pair.
            If ch = vbCr And column < 70 Then
                Print(2, TAB(4), LTrim(lineText))
                lineCount = lineCount + 1
                lineText = ""
                column = 0
                position = position + 1
            End If
            ' Hard wrap: 150 characters with no CR print as 70, then 70, then the last 10, giving
            ' 3 lines.
            If column = 70 Then
                If Len(lineText) > 0 Then
                    Print(2, TAB(4), LTrim(lineText))
                    lineCount = lineCount + 1
                    lineText = ""
                    column = 0
                End If
            End If
            ' Flushes any remaining text on the last character, since the loop has no later flush.
            If position = textLength Then
                If Len(lineText) > 0 Then
                    Print(2, TAB(4), LTrim(lineText))
                    lineCount = lineCount + 1
                End If
            End If
        Next
        FAlignT65 = lineCount
    End Function
    Private Sub PrintDialogLoad(ByVal prnDialog As PrintDialog)
        On Error GoTo SaveErr
        Dim b As Object, w2 As String = "", dt As New DataTable
        Dim dwt As DataRow
        If Mytable328.State = 1 Then Mytable328.Close()
        Mytable328.Open("select * from parameter", asModSaleInvoicePrint.GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ' Combo1 is filled only when the InvoiceFormatSelection flag is set.
        If Mytable328.Fields("InvoiceFormatSelection").Value = True Then
            If Len(LTrim(RTrim(prnDialog.Tag))) = 0 Then
                b = 0 : Exit Sub
            End If
            ' Maps the trimmed, upper-cased Tag to a remarksstyle code, so "PackingSlip " gives
            ' 12. An unmatched tag leaves b unset, and unset b compares equal to 0.
            If UCase(LTrim(RTrim(prnDialog.Tag))) = "DISTRIBUTION" Then
                b = 11
            ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "EXPRESSPRINT" Then
                b = 11
            ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "PACKINGSLIP" Then
                b = 12
            ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "SALEORDER" Then
                b = 13
            ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "SAMPLE" Then
                b = 14
            ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "MONEYRECEIPT" Then
                b = 15
            ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "PURCHASE" Then
                b = 21
            ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "CHALLAN" Then
                b = 22
            ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "ORDERFORM" Then
                b = 24
            ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "CREDITNOTE" Then
                b = 31
            ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "TRANSFERIN" Then
                b = 32
            ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "TRANSFEROUT" Then
                b = 33
            ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "REPLACEIN" Then
                b = 34
            ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "REPLACEOUT" Then
                b = 35
            ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "SHORTAGE" Then
                b = 36
            ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "SURPLUS" Then
                b = 37
            ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "BREAKAGE" Then
                b = 38
            ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "GODOWNTRANSFER" Then
                b = 39 'GODOWN TRANSFER
            ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "QUOTATION" Then
                b = 310
            ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "HOLD" Then
                b = 311
            ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "RELEASE" Then
                b = 312
            ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "DEBITNOTE" Then
                b = 313
            ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "VOUCHER" Then
                b = 51
            ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "JOURNAL" Then
                b = 52
            ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "MJOURNAL" Then
                b = 53
            ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "BILLCOLLECTION" Then
                b = 18
            ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "COMMISSION" Then
                b = 61
            ElseIf UCase(LTrim(RTrim(prnDialog.Tag))) = "CLAIM" Then
                b = 620
            End If

            If b = 0 Then Exit Sub
            w2 = "select distributionparameter.recordname from  distributionparameter" &
                " where remarksstyle = " & LTrim(Str(b))
            dt = pmsFillDataTable(w2, asModSaleInvoicePrint.ConnectionString)
            ' DataSource is cleared first because a WinForms ComboBox does not allow Items to be
            ' changed while it is data-bound.
            prnDialog.Combo1.DataSource = Nothing : prnDialog.Combo1.Items.Clear()
            If dt.Rows.Count > 0 Then
                For Each dwt In dt.Rows
                    prnDialog.Combo1.Items.Add(dwt("recordname"))
                Next
            End If
            If prnDialog.Option14.Checked Then PrintDialogLoadWindows(prnDialog)
            ' b is reused here to hold the saved WINDOWSPRINT setting, which defaults to
            ' "Preview".
            b = GetSetting("PMS", "Startup", "WINDOWSPRINT", "Preview")
            If b <> "" Then prnDialog.Combo3.Text = b
            prnDialog.Combo1.Select()
        End If
        Exit Sub
' Logs the error and resumes at the next statement, so loading continues after a failure.
SaveErr: objErr.pmsRuntimeExceptionTracker(Err, "AlneLorSaveErr", True)
        Resume Next
    End Sub

End Class
