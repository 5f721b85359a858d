Option Strict Off
Option Explicit On

Imports ADODB
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared


Partial Module asModSaleInvoicePrint

    Public Function Sk_ConvInchtoPixel(ByRef P_Inch As Object) As Integer
        On Error Resume Next
        Dim S_Pix As Integer
        ' Val turns non-numeric input into 0, and the Integer assignment rounds: 1 inch gives
        ' 195.84, stored as 196.
        S_Pix = Val(P_Inch) * (96 * 2.04)
        Return S_Pix

    End Function


    Public Function Sk_ExportCrystalReport(ByRef P_REPORT As CrystalDecisions.CrystalReports.Engine.ReportDocument, ByRef P_Type As Integer, ByRef P_Filename As Object, Optional ByVal NoOfCopies As Integer = 1) As Object
        On Error Resume Next
        '---------------------------------------------------------
        'P_Type
        '1 - Print
        '2 - Excel
        '3 - Word
        '4 - Notepad
        '5 - PDF    
        '---------------------------------------------------------
        '   PARAMETER               TYPE        DESCRIPTION
        '1  P_REPORT                Report      Report To Print
        '2  P_Type                  Integer     Export Type
        '3  P_Filename              String      File name
        '4  NoOfCopies              Integer     No Of Copies
        '   Returns                 String      File name
        '---------------------------------------------------------

        Dim EX_File_Name As Object, ChildFileName
        Dim xi, xin, xch
        Dim xSTR
        ' These are characters Windows forbids in file names. Removing "\" and ":" also drops any
        ' folder part, so the export lands in the current directory.
        xSTR = "/,:,\,?,*,<,>,|"


        xin = Split(xSTR, ",")
        For xi = LBound(xin) To UBound(xin)
            xch = xin(xi)
            P_Filename = Replace(P_Filename, xch, "")
        Next xi
        Err.Clear()
        If P_Type = 1 Then

            ' PrinterNamejk must be set before printing.
            P_REPORT.PrintOptions.PrinterName = PrinterNamejk
            ' Page range 0 to 0 prints every page, uncollated.
            P_REPORT.PrintToPrinter(NoOfCopies, False, 0, 0)

        ElseIf P_Type = 2 Then
            P_Filename = P_Filename & ".xls"
            If LTrim(RTrim(P_Filename)) <> "" Then
                P_REPORT.ExportToDisk(ExportFormatType.Excel, CStr(P_Filename))
                EX_File_Name = P_Filename
            End If
        ElseIf P_Type = 3 Then
            P_Filename = P_Filename & ".doc"
            If LTrim(RTrim(P_Filename)) <> "" Then
                P_REPORT.ExportToDisk(ExportFormatType.WordForWindows, CStr(P_Filename))
                EX_File_Name = P_Filename
            End If
        ElseIf P_Type = 4 Then
            P_Filename = P_Filename & ".txt"
            If LTrim(RTrim(P_Filename)) <> "" Then
                P_REPORT.ExportToDisk(ExportFormatType.Text, CStr(P_Filename))
                ' The text path is not returned; Notepad shows the file instead.
                Shell("Notepad.exe " & P_Filename, AppWinStyle.NormalFocus)
                ChildFileName = P_Filename
            End If
        ElseIf P_Type = 5 Then
            P_Filename = P_Filename & ".pdf"
            If LTrim(RTrim(P_Filename)) <> "" Then
                P_REPORT.ExportToDisk(ExportFormatType.PortableDocFormat, CStr(P_Filename))
                EX_File_Name = P_Filename
            End If
        End If
        ' Returns Nothing for printing, text export, an unknown type or a failed export.
        If Err.Number <> 0 Then EX_File_Name = Nothing
        Return EX_File_Name
    End Function

    ''' <summary>
    ''' Escapes single quotes for SQL strings; returns "" for Nothing/Null
    ''' </summary>
    Private Function SK_EscapeSqlString(ByVal value As String) As String
        If value Is Nothing Then
            Return ""
        Else
            ' Doubling quotes keeps "it's" a single literal: it''s.
            Return Replace(value, "'", "''")
        End If
    End Function

    ''' <summary>
    ''' Converts a double to a SQL decimal literal
    ''' (replaces a "," decimal separator with ".").
    ''' </summary>
    Private Function SK_DoubleToSql(ByVal value As Double) As String
        ' CStr follows the current culture, so 1,5 becomes 1.5.
        Return Replace(CStr(value), ",", ".")
    End Function

    ''' <summary>
    ''' Checks if a tax has a SchemeWiseTaxPlan defined (cached per tax name)
    ''' </summary>
    Private Function SK_GetHasSchemeTaxPlan(ByVal taxName As String, ByRef planCache As Object) As Boolean
        On Error Resume Next
        ' The key is trimmed and upper-cased, so " vat" and "VAT" share one cache entry.
        Dim taxKey As String = UCase(LTrim(RTrim(taxName)))
        ' planCache is late bound and needs Exists and Item. The caller owns it and sets how long
        ' results persist.
        If planCache.Exists(taxKey) Then
            Return planCache.Item(taxKey)
        End If

        Dim rsTC As ADODB.Recordset = New ADODB.Recordset
        ' A static cursor gives a real RecordCount; a forward-only cursor reports -1.
        Err.Clear()
        rsTC.Open("SELECT taxname FROM taxplan WHERE LTrim(RTrim(taxname)) = '" & SK_EscapeSqlString(LTrim(RTrim(taxName))) & "' AND schemewisetaxplan > 0", GlobalConnection, CursorTypeEnum.adOpenStatic)
        Dim hasPlan As Boolean = (rsTC.RecordCount > 0)
        If Err.Number = 0 Then planCache.Item(taxKey) = hasPlan
        rsTC.Close()
        Return hasPlan
    End Function

End Module
