' Prepares sale-invoice data for Crystal Reports printing and holds shared print state.
' CreateSalePaymentQrData reads the UPI id and payee name from the first Company row. It copies
' the open sale recordset into a fabricated recordset, giving every row a PaymentQrCode PNG: a
' ZXing-encoded UPI payment link, or a blank white image when no UPI id is available. The report
' checks, TrySetSalePaymentQrData and CreateEmptyCrystalTable let the data be attached to a
' report, with fallbacks when something fails. Other helpers read a WAMOBILE= part from split
' command text and gather subreport field references to recognise an HSN summary subreport.
Imports System.Runtime.InteropServices
Imports System.Globalization
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Windows.Forms
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.ComponentModel
Imports ZXing
Imports ZXing.Common
Imports ZXing.QrCode
Imports ZXing.QrCode.Internal

Partial Module asModSaleInvoicePrint
    Private ShowAdj As Boolean

    Public ReportFromDate As Date
    Public ReportToDate As Date
    Public File_Flg As Short
    Public ConnectionString, WArea, WAreaAppPath As String
    Public LoginOperator As String

    ''' <summary>
    ''' Win32 Sleep, which blocks the calling thread for the given number of milliseconds.
    ''' </summary>
    Public Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Integer)

    ''' <summary>
    ''' Bound to the ANSI entry point, so the string arguments are marshalled as ANSI text.
    ''' </summary>
    Public Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hwnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer

    ''' <summary>
    ''' Z-order handles and flags for setWindowPos; flags combine with Or, e.g. SWP_NOMOVE Or
    ''' SWP_NOSIZE = &amp;H3 changes only the Z-order and keeps position and size.
    ''' </summary>
    Public Const HWND_TOPMOST As Short = -1
    Public Const HWND_NOTOPMOST As Short = -2
    Public Const SWP_NOACTIVATE As Short = &H10
    Public Const SWP_SHOWWINDOW As Short = &H40
    Public Const SWP_NOMOVE As Short = &H2
    Public Const SWP_NOSIZE As Short = &H1
    ''' <summary>
    ''' A show-command value of the kind passed as nShowCmd to ShellExecute.
    ''' </summary>
    Public Const SW_SHOWMAXIMIZED As Short = 3

    Declare Function setWindowPos Lib "user32" Alias "SetWindowPos" (ByVal hwnd As Integer, ByVal hwndInsertAfter As Integer, ByVal x As Integer, ByVal y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal wFlags As Integer) As Integer

    ''' <summary>
    ''' Created when the module is first used and shared by everything that reads this field.
    ''' </summary>
    Public GlobalConnection As New ADODB.Connection
    Public WA_CurrentRecNo As String = ""
    Public WA_CurrentEntryHint As String = ""
    Public WA_CurrentMainTableHint As String = ""

    Public WA_LastKnownMobileFromUI As String = ""
    Public WA_DefaultMobileNo As String = ""
    Public oneByOnePrint As Boolean = False
    Private PdfFilesForMerge As String = ""
    Private cmdFileLocation As String = ""
    Public PrinterNamejk As String
    Public asProjectType As String

    Public JK_Report As CrystalDecisions.CrystalReports.Engine.ReportDocument
    Public ReportDisplayState As Short

    ''' <summary>
    ''' Placeholder so the PaymentQrCode column is never left without an image; if even this 8x8 PNG
    ''' cannot be produced, a zero-length array is returned instead.
    ''' </summary>
    Private Function CreateBlankPaymentQrImage() As Byte()
        Try
            Using imageBitmap As New Bitmap(8, 8)
                Using graphicsSurface As Graphics = Graphics.FromImage(imageBitmap)
                    ' A new Bitmap starts fully transparent, so it is painted white to print as an
                    ' empty square.
                    graphicsSurface.Clear(Color.White)
                End Using

                Using qrStream As New MemoryStream()
                    imageBitmap.Save(qrStream, ImageFormat.Png)
                    Return qrStream.ToArray()
                End Using
            End Using
        Catch
            Return New Byte() {}
        End Try
    End Function

    ''' <summary>
    ''' Encodes the URI as a 320x320 pixel QR PNG with a one-module quiet zone and the lowest
    ''' error-correction level, which keeps the module count smallest for a given text; any encoding
    ''' or saving failure yields the blank image.
    ''' </summary>
    Private Function CreatePaymentQrImage(paymentUri As String) As Byte()
        Try
            Dim qrWriter As New BarcodeWriter()
            qrWriter.Format = BarcodeFormat.QR_CODE
            qrWriter.Options = New QrCodeEncodingOptions() With {
                .Height = 320,
                .Width = 320,
                .Margin = 1,
                .ErrorCorrection = ErrorCorrectionLevel.L
            }

            Using qrBitmap As Bitmap = qrWriter.Write(paymentUri)
                Using qrStream As New MemoryStream()
                    qrBitmap.Save(qrStream, ImageFormat.Png)
                    Return qrStream.ToArray()
                End Using
            End Using
        Catch
            Return CreateBlankPaymentQrImage()
        End Try
    End Function

    Private Function BuildSalePaymentUri(upiId As String, payeeName As String, invoiceNo As String, grossAmount As Decimal) As String
        Try
            Dim noteText As String = Trim(invoiceNo)
            ' An empty invoice number still yields a note, "Bill No 0".
            If noteText = "" Then noteText = "0"
            noteText = "Bill No " & noteText

            If Trim(payeeName) = "" Then payeeName = "PMS"

            Return "upi://pay" &
                   "?pa=" & Uri.EscapeDataString(Trim(upiId)) &
                   "&pn=" & Uri.EscapeDataString(Trim(payeeName)) &
                   "&cu=INR" &
                   "&tn=" & Uri.EscapeDataString(noteText) &
                   "&am=" & grossAmount.ToString("0.00", CultureInfo.InvariantCulture)
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns a new client-side recordset with the same columns and rows as sourceData plus an
    ''' image per row, or Nothing when sourceData is not open or anything fails. If opening the
    ''' OleDb connection fails, the outer Catch returns Nothing. A failing Company query only clears
    ''' the UPI id, so rows still get blank images. The payee falls back from cname to name to
    ''' "PMS".
    ''' </summary>
    Private Function CreateSalePaymentQrData(sourceData As ADODB.Recordset, sourceConnectionString As String) As ADODB.Recordset
        Try
            Dim paymentUpiId As String = ""
            Dim paymentPayeeName As String = "PMS"

            Using sqlConnection As New System.Data.OleDb.OleDbConnection(sourceConnectionString)
                sqlConnection.Open()
                Try
                    Dim companyTable As New DataTable()
                    Using adapter As New System.Data.OleDb.OleDbDataAdapter("SELECT TOP 1 * FROM Company", sqlConnection)
                        adapter.Fill(companyTable)
                    End Using

                    If companyTable.Rows.Count > 0 Then
                        If companyTable.Columns.Contains("Bank1UPIID") AndAlso Not IsDBNull(companyTable.Rows(0)("Bank1UPIID")) Then
                            paymentUpiId = Trim(CStr(companyTable.Rows(0)("Bank1UPIID")))
                        End If
                        If companyTable.Columns.Contains("cname") AndAlso Not IsDBNull(companyTable.Rows(0)("cname")) Then
                            paymentPayeeName = Trim(CStr(companyTable.Rows(0)("cname")))
                        ElseIf companyTable.Columns.Contains("name") AndAlso Not IsDBNull(companyTable.Rows(0)("name")) Then
                            paymentPayeeName = Trim(CStr(companyTable.Rows(0)("name")))
                        End If
                    End If
                Catch
                    paymentUpiId = ""
                End Try
            End Using

            ' 1 is adStateOpen; this is checked only after the Company lookup has run.
            If sourceData Is Nothing OrElse sourceData.State <> 1 Then
                Return Nothing
            End If

            Dim qrColumnIndex As Integer = -1
            Dim invoiceNumberIndex As Integer = -1
            Dim grossAmountIndex As Integer = -1
            Dim qrData As New ADODB.Recordset()
            ' A client cursor lets this recordset be built from appended fields and opened without
            ' any connection.
            qrData.CursorLocation = ADODB.CursorLocationEnum.adUseClient

            For fieldIndex As Integer = 0 To sourceData.Fields.Count - 1
                Dim sourceField As ADODB.Field = sourceData.Fields(fieldIndex)
                ' Columns are copied in order, so index i here matches index i in sourceData; the
                ' copy loop below depends on that. Only numeric and decimal fields get the source
                ' precision and scale.
                qrData.Fields.Append(sourceField.Name, sourceField.Type, sourceField.DefinedSize, ADODB.FieldAttributeEnum.adFldUnspecified)
                If sourceField.Type = ADODB.DataTypeEnum.adNumeric OrElse sourceField.Type = ADODB.DataTypeEnum.adDecimal Then
                    qrData.Fields(fieldIndex).Precision = sourceField.Precision
                    qrData.Fields(fieldIndex).NumericScale = sourceField.NumericScale
                End If
                If String.Equals(sourceField.Name, "PaymentQrCode", StringComparison.OrdinalIgnoreCase) Then
                    qrColumnIndex = fieldIndex
                End If
                If String.Equals(sourceField.Name, "invno", StringComparison.OrdinalIgnoreCase) Then
                    invoiceNumberIndex = fieldIndex
                End If
                If String.Equals(sourceField.Name, "gross", StringComparison.OrdinalIgnoreCase) Then
                    grossAmountIndex = fieldIndex
                End If
            Next

            ' When the source has no PaymentQrCode column, one is appended last (its index is the
            ' count before the append) as long binary of up to 1 MB.
            If qrColumnIndex < 0 Then
                qrColumnIndex = qrData.Fields.Count
                qrData.Fields.Append("PaymentQrCode", ADODB.DataTypeEnum.adLongVarBinary, 1048576, ADODB.FieldAttributeEnum.adFldUnspecified)
            End If

            ' With no source and no connection this opens an empty, purely local recordset that
            ' accepts AddNew and Update.
            qrData.Open(Missing.Value, Missing.Value, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockBatchOptimistic, ADODB.CommandTypeEnum.adCmdUnspecified)

            If sourceData.RecordCount > 0 Then
                sourceData.MoveFirst()
            End If

            Do Until sourceData.EOF
                qrData.AddNew(Missing.Value, Missing.Value)

                Dim currentInvoiceNumber As String = ""
                If invoiceNumberIndex >= 0 AndAlso Not IsDBNull(sourceData.Fields(invoiceNumberIndex).Value) Then
                    currentInvoiceNumber = CStr(sourceData.Fields(invoiceNumberIndex).Value)
                End If

                Dim currentGrossAmount As Decimal = 0
                If grossAmountIndex >= 0 AndAlso Not IsDBNull(sourceData.Fields(grossAmountIndex).Value) Then
                    ' The value goes through its string form and the current culture; if parsing
                    ' fails, TryParse leaves 0, so the link carries am=0.00.
                    Decimal.TryParse(CStr(sourceData.Fields(grossAmountIndex).Value), currentGrossAmount)
                End If

                ' Stays blank unless a UPI id was found and a non-empty URI was built.
                Dim currentQrImage As Byte() = CreateBlankPaymentQrImage()
                If paymentUpiId <> "" Then
                    Dim paymentUri As String = BuildSalePaymentUri(paymentUpiId, paymentPayeeName, currentInvoiceNumber, currentGrossAmount)
                    If paymentUri <> "" Then
                        currentQrImage = CreatePaymentQrImage(paymentUri)
                    End If
                End If

                ' Copies every source column except PaymentQrCode, leaving nulls unset in the new
                ' row; binary columns go through AppendChunk and the rest through Value.
                For fieldIndex As Integer = 0 To sourceData.Fields.Count - 1
                    If Not String.Equals(sourceData.Fields(fieldIndex).Name, "PaymentQrCode", StringComparison.OrdinalIgnoreCase) AndAlso
                       Not IsDBNull(sourceData.Fields(fieldIndex).Value) Then
                        If sourceData.Fields(fieldIndex).Type = ADODB.DataTypeEnum.adLongVarBinary OrElse
                           sourceData.Fields(fieldIndex).Type = ADODB.DataTypeEnum.adVarBinary OrElse
                           sourceData.Fields(fieldIndex).Type = ADODB.DataTypeEnum.adBinary Then
                            qrData.Fields(fieldIndex).AppendChunk(sourceData.Fields(fieldIndex).Value)
                        Else
                            qrData.Fields(fieldIndex).Value = sourceData.Fields(fieldIndex).Value
                        End If
                    End If
                Next

                ' An appended QR column is always long binary, but a source-supplied one may have
                ' another type and takes a direct assignment.
                If qrData.Fields(qrColumnIndex).Type = ADODB.DataTypeEnum.adLongVarBinary Then
                    qrData.Fields(qrColumnIndex).AppendChunk(currentQrImage)
                Else
                    qrData.Fields(qrColumnIndex).Value = currentQrImage
                End If

                ' With batch-optimistic locking and no connection, this commits the row only to
                ' the local recordset.
                qrData.Update(Missing.Value, Missing.Value)
                sourceData.MoveNext()
            Loop

            ' Leaves the source cursor on its first row so the caller can read it again from the
            ' start.
            If Not (sourceData.BOF AndAlso sourceData.EOF) Then
                sourceData.MoveFirst()
            End If

            If Not qrData.BOF AndAlso Not qrData.EOF Then
                qrData.MoveFirst()
            End If

            Return qrData
        Catch ex As Exception
            Try
                ' Makes a best effort to rewind the source even on failure; errors from the rewind
                ' itself are ignored.
                If sourceData IsNot Nothing AndAlso sourceData.State = ADODB.ObjectStateEnum.adStateOpen AndAlso sourceData.RecordCount > 0 Then
                    sourceData.MoveFirst()
                End If
            Catch
            End Try
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks only at the first table of the report's database; a missing report, no tables or any
    ''' exception gives False.
    ''' </summary>
    Private Function SaleReportHasPaymentQrCode(report As CrystalDecisions.CrystalReports.Engine.ReportDocument) As Boolean
        Try
            If report Is Nothing OrElse report.Database.Tables.Count = 0 Then
                Return False
            End If

            For Each fieldDefinition As CrystalDecisions.CrystalReports.Engine.DatabaseFieldDefinition In report.Database.Tables(0).Fields
                If String.Equals(fieldDefinition.Name, "PaymentQrCode", StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
            Next

            Return False
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns False after logging, so the caller can keep the ordinary sale data when the report
    ''' table rejects the QR recordset.
    ''' </summary>
    Private Function TrySetSalePaymentQrData(reportTable As CrystalDecisions.CrystalReports.Engine.Table, paymentQrData As ADODB.Recordset) As Boolean
        Try
            reportTable.SetDataSource(paymentQrData)
            Return True
        Catch ex As Exception
            GlobalErrorHandler.LogMessage("Payment QR data source unavailable; using normal sale data. " & ex.Message, "TrySetSalePaymentQrData", "asModSaleInvoicePrint")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True when COMPLUS_OnlyUseLatestCLR is "1"; otherwise judged from the Crystal engine
    ''' assembly's file version, e.g. 13.0.21 or 14.0.0 give True and 13.0.20 gives False. Any
    ''' failure reading the version gives False.
    ''' </summary>
    Private Function CrystalSupportsConfigFreeDisconnectedData() As Boolean
        Try
            If String.Equals(Environment.GetEnvironmentVariable("COMPLUS_OnlyUseLatestCLR"), "1", StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If

            Dim crystalAssemblyPath As String = GetType(CrystalDecisions.CrystalReports.Engine.ReportDocument).Assembly.Location
            Dim crystalVersion = FileVersionInfo.GetVersionInfo(crystalAssemblyPath)

            Return crystalVersion.FileMajorPart > 13 OrElse
                (crystalVersion.FileMajorPart = 13 AndAlso crystalVersion.FileMinorPart = 0 AndAlso crystalVersion.FileBuildPart >= 21)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a row-less DataTable with the same column names and order as the recordset, mapping
    ''' ADO types to .NET types; strings and any unlisted type become String. An exception returns
    ''' Nothing.
    ''' </summary>
    Private Function CreateEmptyCrystalTable(sourceData As ADODB.Recordset) As DataTable
        Try
            Dim crystalTable As New DataTable()

            For fieldIndex As Integer = 0 To sourceData.Fields.Count - 1
                Dim sourceField As ADODB.Field = sourceData.Fields(fieldIndex)
                Dim columnType As Type = GetType(String)

                Select Case sourceField.Type
                    Case ADODB.DataTypeEnum.adInteger, ADODB.DataTypeEnum.adSmallInt,
                         ADODB.DataTypeEnum.adTinyInt, ADODB.DataTypeEnum.adUnsignedInt,
                         ADODB.DataTypeEnum.adUnsignedSmallInt, ADODB.DataTypeEnum.adUnsignedTinyInt
                        columnType = GetType(Integer)
                    Case ADODB.DataTypeEnum.adBigInt, ADODB.DataTypeEnum.adUnsignedBigInt
                        columnType = GetType(Long)
                    Case ADODB.DataTypeEnum.adCurrency, ADODB.DataTypeEnum.adDecimal, ADODB.DataTypeEnum.adNumeric
                        columnType = GetType(Decimal)
                    Case ADODB.DataTypeEnum.adSingle
                        columnType = GetType(Single)
                    Case ADODB.DataTypeEnum.adDouble
                        columnType = GetType(Double)
                    Case ADODB.DataTypeEnum.adBoolean
                        columnType = GetType(Boolean)
                    Case ADODB.DataTypeEnum.adDate, ADODB.DataTypeEnum.adDBDate, ADODB.DataTypeEnum.adDBTime,
                         ADODB.DataTypeEnum.adDBTimeStamp
                        columnType = GetType(Date)
                    Case ADODB.DataTypeEnum.adBinary, ADODB.DataTypeEnum.adLongVarBinary,
                         ADODB.DataTypeEnum.adVarBinary
                        columnType = GetType(Byte())
                    Case Else
                        columnType = GetType(String)
                End Select

                crystalTable.Columns.Add(sourceField.Name, columnType)
            Next

            Return crystalTable
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads the .rpt only to inspect its fields. A missing file returns False without loading. The
    ''' Finally block closes and disposes the document on success and on error alike.
    ''' </summary>
    Private Function SaleReportFileHasPaymentQrCode(reportPath As String) As Boolean
        Dim report As CrystalDecisions.CrystalReports.Engine.ReportDocument = Nothing
        Try
            If Not File.Exists(reportPath) Then Return False

            report = New CrystalDecisions.CrystalReports.Engine.ReportDocument()
            report.Load(reportPath)
            Return SaleReportHasPaymentQrCode(report)
        Catch
            Return False
        Finally
            If report IsNot Nothing Then
                Try
                    report.Close()
                    report.Dispose()
                Catch
                End Try
            End If
        End Try
    End Function

    ''' <summary>
    ''' Keeps only digits and, if there are more than ten, the last ten, e.g. "+91 98765-43210"
    ''' becomes "919876543210" and then "9876543210". Fewer than ten digits gives "".
    ''' </summary>
    Private Function WA_NormalizeMobileParam(ByVal value As String) As String
        On Error Resume Next
        Dim digits As String = ""

        For Each ch As Char In value
            If Char.IsDigit(ch) Then digits &= ch
        Next

        If digits.Length > 10 Then digits = digits.Substring(digits.Length - 10)
        If digits.Length = 10 Then Return digits

        Return ""
    End Function

    Private Function WA_IsCommandMobileParam(ByVal value As String) As Boolean
        On Error Resume Next
        ' Case-insensitive after trimming; Left returns the whole string when it is shorter than
        ' nine characters, so short parts simply do not match.
        Return (UCase(Left(Trim(value), 9)) = "WAMOBILE=")
    End Function

    ''' <summary>
    ''' Returns the first part that carries a valid number; a WAMOBILE= part with a bad number is
    ''' skipped so a later one can still win. No match returns "".
    ''' </summary>
    Private Function WA_ReadCommandMobileNo(ByRef getval() As String) As String
        On Error Resume Next
        Dim i As Long
        Dim partText As String

        For i = LBound(getval) To UBound(getval)
            partText = Trim(getval(i))
            If WA_IsCommandMobileParam(partText) Then
                ' Mid from position 10 drops the nine-character "WAMOBILE=" prefix.
                Dim mobileNo As String = WA_NormalizeMobileParam(Mid(partText, 10))
                If mobileNo <> "" Then Return mobileNo
            End If
        Next
        Return ""
    End Function

    Private Function GetOptionalCommandPart(ByRef values() As String, ByVal index As Integer, Optional ByVal defaultValue As String = "") As String
        ' Returns the default for a missing array or an index outside its bounds instead of
        ' throwing.
        If values Is Nothing Then Return defaultValue
        If index < LBound(values) OrElse index > UBound(values) Then Return defaultValue
        Return values(index)
    End Function

    ''' <summary>
    ''' Matching is by substring on the upper-cased text, so "COMMAND_1.STRING1" would also match a
    ''' reference such as COMMAND_1.STRING10. A report counts as a summary when it references
    ''' PRODPACK, DOUBLE1 and one of the STRING fields but nothing from COMMAND_9.
    ''' </summary>
    Friend Function SK_IsHsnSummarySubreport(ByVal contentReferences As String, Optional ByVal reportName As String = "") As Boolean
        Dim qry1 As String = UCase(contentReferences)
        Dim hasProdPack As Boolean = qry1.Contains("COMMAND_3.PRODPACK")
        Dim hasDouble1 As Boolean = qry1.Contains("COMMAND_1.DOUBLE1")
        Dim hasStringField As Boolean = qry1.Contains("COMMAND_1.STRING1") OrElse qry1.Contains("COMMAND_1.STRING2") OrElse qry1.Contains("COMMAND_1.STRING3")
        Dim hasCommand9 As Boolean = qry1.Contains("COMMAND_9.")
        If hasProdPack AndAlso hasDouble1 AndAlso hasStringField AndAlso Not hasCommand9 Then Return True

        ' The legacy C13 TALLY V8 HSN subreport exposes no field references,
        ' so treat only that exact report as summary-only.
        Dim normalizedReportName As String = UCase(Path.GetFileName(Trim(reportName)))
        ' GetFileName drops any directory, so a full path to the report still matches by file name
        ' alone.
        Return qry1 = "" AndAlso normalizedReportName = "C13_TALLY_V8.RPT"
    End Function

    ''' <summary>
    ''' Appends pipe-separated text: Table.Field for database fields, formula text for formula
    ''' fields, then FormulaName and Name for every field kind. Nothing is appended for a null
    ''' field, and an error partway through leaves whatever was already appended.
    ''' </summary>
    Private Sub SK_AddSubreportFieldReference(ByRef references As StringBuilder, ByVal fieldDefinition As FieldDefinition)
        If fieldDefinition Is Nothing Then Return
        Try
            Dim databaseField As DatabaseFieldDefinition = TryCast(fieldDefinition, DatabaseFieldDefinition)
            If databaseField IsNot Nothing Then
                references.Append("|").Append(databaseField.TableName).Append(".").Append(databaseField.Name)
            End If
            Dim formulaField As FormulaFieldDefinition = TryCast(fieldDefinition, FormulaFieldDefinition)
            If formulaField IsNot Nothing Then
                references.Append("|").Append(formulaField.Text)
            End If
            references.Append("|").Append(fieldDefinition.FormulaName).Append("|").Append(fieldDefinition.Name)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Gathers field references from every field object in every section, every formula's text,
    ''' group, sort, summary and running-total fields, and both selection formulas into one
    ''' pipe-joined string for SK_IsHsnSummarySubreport. Because the two selection formulas are
    ''' always appended, a completed walk never returns an empty string; only an exception does.
    ''' </summary>
    Private Function SK_CollectSubreportContentReferences(ByVal subReport As ReportDocument) As String
        Dim references As New StringBuilder()
        Try
            For Each reportSection As Section In subReport.ReportDefinition.Sections
                For Each obj As ReportObject In reportSection.ReportObjects
                    If TypeOf obj Is FieldObject Then
                        Dim fld As FieldObject = DirectCast(obj, FieldObject)
                        SK_AddSubreportFieldReference(references, fld.DataSource)
                    End If
                Next
            Next
            For Each formula As FormulaFieldDefinition In subReport.DataDefinition.FormulaFields
                references.Append("|").Append(formula.Text)
            Next
            For Each grp As Group In subReport.DataDefinition.Groups
                SK_AddSubreportFieldReference(references, grp.ConditionField)
            Next
            For Each sort As SortField In subReport.DataDefinition.SortFields
                SK_AddSubreportFieldReference(references, sort.Field)
            Next
            For Each summary As SummaryFieldDefinition In subReport.DataDefinition.SummaryFields
                ' The secondary field may be Nothing; SK_AddSubreportFieldReference returns early
                ' for that.
                SK_AddSubreportFieldReference(references, summary.SummarizedField)
                SK_AddSubreportFieldReference(references, summary.SecondarySummarizedField)
            Next
            For Each runningTotal As RunningTotalFieldDefinition In subReport.DataDefinition.RunningTotalFields
                SK_AddSubreportFieldReference(references, runningTotal.SummarizedField)
                SK_AddSubreportFieldReference(references, runningTotal.SecondarySummarizedField)
            Next
            ' Appended even when empty, so each call adds at least a separator here.
            references.Append("|").Append(subReport.DataDefinition.GroupSelectionFormula)
            references.Append("|").Append(subReport.DataDefinition.SavedDataSelectionFormula)
        Catch
            Return ""
        End Try
        Return references.ToString()
    End Function

End Module
