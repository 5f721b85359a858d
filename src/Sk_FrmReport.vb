Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports System.IO
Imports System.Text

Public Class Sk_FrmReport
    ''' <summary>
    ''' The same text is URI-escaped into the text parameter of both the desktop and web links.
    ''' </summary>
    Private Const DefaultShareMessage As String = "Please find the attached report PDF."
    Private Sub btnWhatsAppShare_Click(sender As Object, e As EventArgs) Handles btnWhatsAppShare.Click
        ' Any runtime error jumps to L1, which reports it and resumes at L0, so the button, label
        ' and cursor are restored after a failure as well as after success.
        On Error GoTo L1
        Dim partyMobileNo As String = NormalizeMobile(txtWhatsAppMobile.Text)
        ' A typed value that does not yield ten digits blocks sharing, for example "98765". An
        ' empty box is allowed: partyMobileNo stays "" and the links open without a phone
        ' parameter.
        If txtWhatsAppMobile.Text.Trim <> "" AndAlso partyMobileNo = "" Then
            MsgBox("Enter valid 10 digit WhatsApp number.", MsgBoxStyle.Exclamation, "WhatsApp Share")
            Exit Sub
        End If

        Me.Cursor = Cursors.WaitCursor
        btnWhatsAppShare.Enabled = False
        lblShareInfo.Text = "Preparing PDF for WhatsApp share..."

        Dim reportToExport As ReportDocument = GetCurrentReportDocument()
        If reportToExport Is Nothing Then
            MsgBox("Unable to detect report source for this preview.", MsgBoxStyle.Exclamation, "WhatsApp Share")
        Else
            Dim pdfPath As String = BuildSharePdfPath()
            reportToExport.ExportToDisk(ExportFormatType.PortableDocFormat, pdfPath)
            ' The file is checked for after the export, so a missing PDF is reported here and is
            ' never placed on the clipboard.
            If Not File.Exists(pdfPath) Then
                MsgBox("PDF export failed for WhatsApp sharing.", MsgBoxStyle.Exclamation, "WhatsApp Share")
            Else
                PreparePdfClipboard(pdfPath)
                ' OpenWhatsAppDesktop returns False only when Process.Start raised an error, and
                ' only then is the web link opened. The paste attempt runs in both cases.
                If Not OpenWhatsAppDesktop(partyMobileNo) Then
                    OpenWhatsAppWeb(partyMobileNo)
                End If
                TryAutoPasteInWhatsApp()
            End If
        End If
L0:
        lblShareInfo.Text = "Export preview as PDF and share on WhatsApp."
        btnWhatsAppShare.Enabled = True
        Me.Cursor = Cursors.Default
        Exit Sub
L1:
        MsgBox("WhatsApp share failed: " & Err.Description, MsgBoxStyle.Exclamation, "WhatsApp Share")
        Resume L0
    End Sub

    Private Function GetCurrentReportDocument() As ReportDocument
        On Error Resume Next
        ' The viewer's own ReportSource takes precedence. SK_Report is returned only when the
        ' viewer holds something other than a ReportDocument.
        If TypeOf Sk_CViewer.ReportSource Is ReportDocument Then
            Return CType(Sk_CViewer.ReportSource, ReportDocument)
        End If
        If SK_Report IsNot Nothing Then
            Return SK_Report
        End If
        Return Nothing
    End Function

    Private Function BuildSharePdfPath() As String
        Dim mailDocPath As String = IO.Path.Combine(My.Application.Info.DirectoryPath, "OPERATION", "MAILDOC")
        If Not IO.Directory.Exists(mailDocPath) Then
            IO.Directory.CreateDirectory(mailDocPath)
        End If

        ' The fff part gives millisecond resolution, so repeated shares within the same second
        ' still get distinct file names.
        Dim fileName As String = "PreviewShare_" & Format(Now, "yyyyMMdd_HHmmssfff") & ".pdf"
        Dim pdfPath As String = IO.Path.Combine(mailDocPath, fileName)
        Return pdfPath
    End Function

    Private Sub PreparePdfClipboard(pdfPath As String)
        On Error Resume Next
        Dim fileDropList As New Collections.Specialized.StringCollection
        fileDropList.Add(pdfPath)
        ' The path is placed as a file drop list rather than as text, so pasting attaches the PDF
        ' itself. Errors here are ignored and do not stop the share.
        Clipboard.Clear()
        Clipboard.SetFileDropList(fileDropList)
    End Sub

    Private Function OpenWhatsAppDesktop(partyMobileNo As String) As Boolean
        On Error Resume Next
        Dim whatsappUri As String = BuildWhatsAppUri("whatsapp://send", partyMobileNo)
        Process.Start(whatsappUri)
        ' Under On Error Resume Next a failing Process.Start leaves a non-zero Err.Number and
        ' execution continues, so this comparison reports whether the launch succeeded.
        Return Err.Number = 0
    End Function

    Private Sub OpenWhatsAppWeb(partyMobileNo As String)
        On Error Resume Next
        Dim whatsappUri As String = BuildWhatsAppUri("https://web.whatsapp.com/send", partyMobileNo)
        Process.Start(whatsappUri)
    End Sub

    Private Sub TryAutoPasteInWhatsApp()
        On Error Resume Next
        ' Fixed waits are used: 3000 ms for WhatsApp to open, then 700 ms after activating the
        ' window titled "WhatsApp" before sending Ctrl+V. Errors such as no matching window are
        ' skipped.
        Threading.Thread.Sleep(3000)
        AppActivate("WhatsApp")
        Threading.Thread.Sleep(700)
        SendKeys.SendWait("^v")
    End Sub

    Private Function BuildWhatsAppUri(baseUrl As String, partyMobileNo As String) As String
        Dim whatsappUrl As New StringBuilder(baseUrl)
        whatsappUrl.Append("?text=")
        whatsappUrl.Append(Uri.EscapeDataString(DefaultShareMessage))
        If partyMobileNo <> "" Then
            ' The 91 prefix is placed before the ten digits, so "9876543210" becomes
            ' &phone=919876543210. The number is digits only and needs no escaping.
            whatsappUrl.Append("&phone=91")
            whatsappUrl.Append(partyMobileNo)
        End If
        Return whatsappUrl.ToString()
    End Function
    Private Function ResolvePartyMobileNo() As String
        Try
            ' A cached UI value wins when it normalizes to ten digits, and the database is queried
            ' only otherwise. Any exception yields "".
            Dim cached As String = NormalizeMobile(WA_LastKnownMobileFromUI)
            If cached <> "" Then
                Return cached
            End If
            Dim fetched As String = TryFetchMobileFromContext()
            Return NormalizeMobile(fetched)
        Catch
            Return ""
        End Try
    End Function

    Private Function TryFetchMobileFromContext() As String
        On Error Resume Next
        ' Only the first record number of a comma-separated list is used for the lookup.
        Dim primaryRecNo As String = GetPrimaryRecNo(WA_CurrentRecNo)
        If primaryRecNo = "" Then
            Return ""
        End If

        Dim fetched As String = ""
        ' The explicit table hint is tried first. Otherwise the entry hint picks the table, for
        ' example SALEORDER maps to orderin. An unrecognized hint leaves fetched as "".
        If WA_CurrentMainTableHint <> "" Then
            fetched = TryFetchMobileFromTable(WA_CurrentMainTableHint, primaryRecNo)
            If fetched <> "" Then
                Return fetched
            End If
        End If

        Select Case UCase(WA_CurrentEntryHint)
            Case "SALE"
                fetched = TryFetchMobileFromTable("sale", primaryRecNo)
            Case "PURCHASE"
                fetched = TryFetchMobileFromTable("purchase", primaryRecNo)
            Case "CHALLAN"
                fetched = TryFetchMobileFromTable("challan", primaryRecNo)
            Case "TRANSFEROUT"
                fetched = TryFetchMobileFromTable("transferout", primaryRecNo)
            Case "TRANSFERIN"
                fetched = TryFetchMobileFromTable("transferin", primaryRecNo)
            Case "SAMPLE"
                fetched = TryFetchMobileFromTable("sample", primaryRecNo)
            Case "SALEORDER"
                fetched = TryFetchMobileFromTable("orderin", primaryRecNo)
            Case "CREDIT"
                fetched = TryFetchMobileFromTable("credit", primaryRecNo)
            Case "DEBIT"
                fetched = TryFetchMobileFromTable("debit", primaryRecNo)
            Case "MONEY"
                fetched = TryFetchMobileFromTable("money", primaryRecNo)
            Case "VOUCHER"
                fetched = TryFetchMobileFromTable("voucher", primaryRecNo)
            Case "JOURNAL"
                fetched = TryFetchMobileFromTable("journal", primaryRecNo)
            Case "MJOURNAL"
                fetched = TryFetchMobileFromTable("mjournal", primaryRecNo)
        End Select

        Return fetched
    End Function

    Private Function TryFetchMobileFromTable(tableName As String, recNo As String) As String
        Dim con As ADODB.Connection = Nothing
        Try
            con = New ADODB.Connection
            con.Open(ConnectionString)

            ' Each id column is tried in order, and the first query that returns a row with a
            ' non-blank phone1 wins. If a query fails, for example because the table lacks that
            ' column, the inner Catch swallows the error and the loop moves to the next column.
            ' The Finally blocks close the recordset and the connection even on the early Return.
            Dim idColumns() As String = {"invno", "sno", "creditno", "mno", "orderno"}
            For Each idColumn As String In idColumns
                Dim rs As ADODB.Recordset = Nothing
                Try
                    Dim sqlText As String
                    ' Keep SQL simple/native for Jet and use value match across specific column.
                    sqlText = "SELECT TOP 1 party.phone1 AS phone1 FROM [" & tableName & "] INNER JOIN party ON [" & _
                              tableName & "].pcode = party.pcode WHERE Len(Trim(Nz(party.phone1,''))) > 0 AND " & _
                              BuildColumnCompareClause(tableName, idColumn, recNo)

                    rs = New ADODB.Recordset
                    rs.Open(sqlText, con, ADODB.CursorTypeEnum.adOpenStatic)
                    If Not rs.EOF Then
                        Return CStr(rs.Fields("phone1").Value)
                    End If
                Catch
                Finally
                    If rs IsNot Nothing AndAlso rs.State = ADODB.ObjectStateEnum.adStateOpen Then
                        rs.Close()
                    End If
                End Try
            Next
        Catch
        Finally
            If con IsNot Nothing AndAlso con.State = ADODB.ObjectStateEnum.adStateOpen Then
                con.Close()
            End If
        End Try
        Return ""
    End Function

    Private Function BuildColumnCompareClause(tableName As String, idCol As String, recNo As String) As String
        ' Single quotes are doubled so recNo can sit inside the SQL literal. For example, table
        ' sale, column invno and recNo 12 give CStr([sale].[invno])='12'.
        Dim safeRecNo As String = recNo.Replace("'", "''")
        ' String-only comparison avoids strict implicit conversion errors (e.g. bytes data type mismatch).
        Return "CStr([" & tableName & "].[" & idCol & "])='" & safeRecNo & "'"
    End Function

    Private Function GetPrimaryRecNo(recNo As String) As String
        ' Entries are trimmed, so " 12 , 15" gives "12".
        Dim parts() As String = Split(recNo, ",")
        If parts.Length = 0 Then
            Return ""
        End If
        Return parts(0).Trim
    End Function

    Private Function NormalizeDigitsOnly(value As String) As String
        If String.IsNullOrEmpty(value) Then
            Return String.Empty
        End If
        Try
            Dim sb As New StringBuilder
            For Each ch As Char In value
                ' Only the characters 0 to 9 are kept, so "+91 98765-43210" becomes
                ' "919876543210".
                If ch >= "0"c AndAlso ch <= "9"c Then
                    sb.Append(ch)
                End If
            Next
            Return sb.ToString
        Catch
            Return String.Empty
        End Try
    End Function
    Private Function NormalizeMobile(value As String) As String
        Try
            Dim digits As String = NormalizeDigitsOnly(value)
            ' Fewer than ten digits gives empty. More than ten keeps the last ten, so
            ' "919876543210" becomes "9876543210".
            If digits.Length < 10 Then
                Return String.Empty
            End If
            If digits.Length > 10 Then
                digits = digits.Substring(digits.Length - 10)
            End If
            Return digits
        Catch
            Return String.Empty
        End Try
    End Function

    Private Sub Sk_FrmReport_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            ' A MaxLength of 0 removes the TextBox length limit, so a pasted number with spaces or
            ' a prefix arrives whole before TextChanged reduces it.
            txtWhatsAppMobile.MaxLength = 0
            txtWhatsAppMobile.Text = ResolvePartyMobileNo()
        Catch
            txtWhatsAppMobile.Text = ""
        End Try
    End Sub

    ''' <summary>
    ''' This flag is set while the handler rewrites the text, because assigning Text raises
    ''' TextChanged again.
    ''' </summary>
    Private isUpdatingMobileText As Boolean
    Private Sub txtWhatsAppMobile_TextChanged(sender As Object, e As EventArgs) Handles txtWhatsAppMobile.TextChanged
        If isUpdatingMobileText Then
            Exit Sub
        End If

        Try
            Dim digitsOnly As String = NormalizeDigitsOnly(txtWhatsAppMobile.Text)
            If digitsOnly.Length > 10 Then
                digitsOnly = digitsOnly.Substring(digitsOnly.Length - 10)
            End If

            ' The text is rewritten only when it differs, and the caret is moved to the end.
            ' Unlike NormalizeMobile, values shorter than ten digits are kept so the user can keep
            ' typing.
            If digitsOnly <> txtWhatsAppMobile.Text Then
                isUpdatingMobileText = True
                Try
                    txtWhatsAppMobile.Text = digitsOnly
                    txtWhatsAppMobile.SelectionStart = txtWhatsAppMobile.Text.Length
                Finally
                    isUpdatingMobileText = False
                End Try
            End If
        Catch
            isUpdatingMobileText = False
        End Try
    End Sub
End Class
