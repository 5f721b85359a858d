' Stands in for Crystal Reports' CrystalDecisions.CrystalReports.Engine: a report file is a text placeholder (a line per table, "NAME: FIELD, ..." naming its fields, "subreport NAME" starts a subreport); output is a listing of the data handed over.
Imports System.Drawing
Imports System.IO
Imports System.Text
Imports CrystalDecisions.Shared
Imports PdfSharp.Drawing
Imports PdfSharp.Fonts
Imports PdfSharp.Pdf

Namespace CrystalDecisions.CrystalReports.Engine
    ''' <summary>A collection found by index or name; with a maker, what is looked up and missing is made.</summary>
    Public Class Items(Of T)
        Implements IEnumerable
        Friend ReadOnly List As New List(Of T)
        Private ReadOnly Make As Func(Of String, T)
        Friend Sub New(Optional make As Func(Of String, T) = Nothing)
            Me.Make = make
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property
        ''' <summary>
        ''' By position with a maker, missing items up to the index are made and named Section1,
        ''' Section2 and so on, where the Crystal collections raise an error for a position out of
        ''' range.
        ''' </summary>
        Default Public ReadOnly Property Item(index As Object) As T
            Get
                If TypeOf index Is String Then
                    For Each o In List
                        If String.Compare(CObj(o).Name, index, True) = 0 Then Return o
                    Next
                    If Make Is Nothing Then Throw New ArgumentException("Invalid name: " & index)
                    List.Add(Make(index))
                    Return List(List.Count - 1)
                End If
                Do While Make IsNot Nothing AndAlso CInt(index) >= List.Count
                    List.Add(Make("Section" & (List.Count + 1)))
                Loop
                Return List(CInt(index))
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.GetEnumerator()
        End Function
    End Class

    Public Class ReportDocument
        Inherits ComponentModel.Component
        Private mFile As String = ""
        Public Property Name As String = ""
        Public ReadOnly Property Database As New Database
        Public ReadOnly Property Subreports As New Items(Of ReportDocument)
        Public ReadOnly Property ReportDefinition As New ReportDefinition
        Public ReadOnly Property DataDefinition As New DataDefinition
        Public ReadOnly Property PrintOptions As New PrintOptions
        Public ReadOnly Property SummaryInfo As New SummaryInfo

        Public Property FileName As String
            Get
                Return mFile
            End Get
            Set(value As String)
                Load(value)
            End Set
        End Property

        Public Sub Load(filename As String)
            If Not File.Exists(filename) Then Throw New FileNotFoundException("Load report failed.", filename)
            mFile = filename : Name = Path.GetFileName(filename.Replace("\"c, "/"c))
            Database.Tables.List.Clear() : Subreports.List.Clear()
            Dim target As ReportDocument = Me
            For Each l In File.ReadAllLines(filename).Select(Function(s) s.Trim()).Where(Function(s) s <> "")
                If l.StartsWith("subreport ", StringComparison.OrdinalIgnoreCase) Then
                    target = New ReportDocument With {.Name = l.Substring(10).Trim()}
                    Subreports.List.Add(target)
                Else
                    ' "NAME: FIELD, FIELD" also names the fields the report was designed with.
                    Dim p() As String = l.Split(":"c), t As New Table With {.Name = p(0).Trim()}
                    If p.Length > 1 Then t.Fields.List.AddRange(p(1).Split(","c).Select(Function(x) New DatabaseFieldDefinition With {.Name = x.Trim(), .TableName = t.Name}))
                    target.Database.Tables.List.Add(t)
                End If
            Next
        End Sub

        Public Function OpenSubreport(subreportName As String) As ReportDocument
            Return Subreports(subreportName)
        End Function

        ''' <summary>
        ''' Checks nothing here, while in Crystal it verifies the report's tables against the
        ''' database.
        ''' </summary>
        Public Sub VerifyDatabase()
        End Sub

        ''' <summary>
        ''' Does nothing here, while in Crystal it refreshes the data the report uses.
        ''' </summary>
        Public Sub Refresh()
        End Sub

        ''' <summary>
        ''' Does nothing here, while in Crystal it closes the report and frees its resources.
        ''' </summary>
        Public Sub Close()
        End Sub

        ''' <summary>
        ''' Any format but PDF gets the plain text listing here, not the Word, Excel or other format
        ''' Crystal writes.
        ''' </summary>
        Public Sub ExportToDisk(formatType As ExportFormatType, fileName As String)
            If formatType = ExportFormatType.PortableDocFormat Then WritePdf(Listing(), fileName) Else File.WriteAllText(fileName, Listing())
        End Sub

        ''' <summary>
        ''' Writes the listing to the console once per copy instead of sending it to a printer, and
        ''' collated and the page range are ignored.
        ''' </summary>
        Public Sub PrintToPrinter(nCopies As Integer, collated As Boolean, startPageN As Integer, endPageN As Integer)
            For c = 1 To Math.Max(nCopies, 1)
                Console.WriteLine("=== report to printer " & PrintOptions.PrinterName & " ===")
                Console.Write(Listing())
                Console.WriteLine("=== end of report ===")
            Next
        End Sub

        ''' <summary>What the program handed to the report: file, title, text objects, each table's rows.</summary>
        Friend Function Listing() As String
            Dim sb As New StringBuilder
            sb.AppendLine("Report " & Name)
            If SummaryInfo.ReportTitle <> "" Then sb.AppendLine("Title: " & SummaryInfo.ReportTitle)
            AppendBody(sb, "")
            Return sb.ToString()
        End Function

        Private Sub AppendBody(sb As StringBuilder, indent As String)
            For Each o In ReportDefinition.ReportObjects.List.Concat(ReportDefinition.Sections.List.SelectMany(Function(s) s.ReportObjects.List))
                If TypeOf o Is TextObject AndAlso CType(o, TextObject).Text <> "" Then sb.AppendLine(indent & o.Name & ": " & CType(o, TextObject).Text)
            Next
            For Each t In Database.Tables.List
                sb.AppendLine(indent & "Table " & t.Name & If(t.Rows Is Nothing, " (no data)", " (" & t.Rows.Count & " rows)"))
                If t.Rows Is Nothing Then Continue For
                For r = 0 To t.Rows.Count - 1
                    sb.AppendLine(indent & "  " & (r + 1) & ": " & String.Join("; ", t.Fields.List.Select(Function(f, c) f.Name & " = " & If(TypeOf t.Rows(r)(c) Is Byte(), Convert.ToBase64String(t.Rows(r)(c)), Convert.ToString(t.Rows(r)(c))))))
                Next
            Next
            For Each s In Subreports.List
                sb.AppendLine(indent & "Subreport " & s.Name)
                s.AppendBody(sb, indent & "  ")
            Next
        End Sub

        ''' <summary>The listing as a PDF: monospace lines on as many A4 pages as needed.</summary>
        Private Shared Sub WritePdf(text As String, fileName As String)
            If GlobalFontSettings.FontResolver Is Nothing Then GlobalFontSettings.FontResolver = New MonoFontResolver
            Dim doc As New PdfDocument, font As New XFont("Mono", 9), gfx As XGraphics = Nothing, y As Double = 1000
            For Each line In text.TrimEnd().Split({vbCrLf, vbLf}, StringSplitOptions.None)
                Do
                    If y > 800 Then
                        If gfx IsNot Nothing Then gfx.Dispose()
                        Dim page = doc.AddPage()
                        page.Size = PdfSharp.PageSize.A4
                        gfx = XGraphics.FromPdfPage(page) : y = 40
                    End If
                    gfx.DrawString(Left(line, 95), font, XBrushes.Black, 40, y)
                    line = Mid(line, 96) : y += 11
                Loop While line <> ""
            Next
            If gfx IsNot Nothing Then gfx.Dispose()
            doc.Save(fileName)
        End Sub

        ''' <summary>Every face PDFsharp asks for is DejaVu Sans Mono (Debian's fonts-dejavu-core).</summary>
        Private Class MonoFontResolver
            Implements IFontResolver
            Public Function ResolveTypeface(familyName As String, bold As Boolean, italic As Boolean) As FontResolverInfo Implements IFontResolver.ResolveTypeface
                Return New FontResolverInfo("DejaVuSansMono")
            End Function
            Public Function GetFont(faceName As String) As Byte() Implements IFontResolver.GetFont
                Return File.ReadAllBytes("/usr/share/fonts/truetype/dejavu/DejaVuSansMono.ttf")
            End Function
        End Class
    End Class

    Public Class Database
        Public ReadOnly Property Tables As New Items(Of Table)
    End Class

    Public Class Table
        Public Property Name As String
        Public ReadOnly Property Fields As New Items(Of DatabaseFieldDefinition)
        Friend Rows As List(Of Object())

        ''' <summary>Takes the rows as they are now from an ADODB Recordset (late bound), a DataTable or a DataSet.</summary>
        Public Sub SetDataSource(source As Object)
            Fields.List.Clear() : Rows = New List(Of Object())
            If TypeOf source Is DataSet Then source = If(source.Tables.Contains(Name), source.Tables(Name), source.Tables(0))
            If TypeOf source Is DataTable Then
                For Each c As DataColumn In source.Columns
                    Fields.List.Add(New DatabaseFieldDefinition With {.Name = c.ColumnName, .TableName = Name})
                Next
                For Each r As DataRow In source.Rows
                    Rows.Add(r.ItemArray)
                Next
                Return
            End If
            Dim fs As Object = source.Fields, n As Integer = fs.Count
            For i = 0 To n - 1
                Fields.List.Add(New DatabaseFieldDefinition With {.Name = fs(i).Name, .TableName = Name})
            Next
            If Not (source.BOF And source.EOF) Then source.MoveFirst()
            Do Until source.EOF
                Dim row(n - 1) As Object
                For i = 0 To n - 1
                    row(i) = fs(i).Value
                Next
                Rows.Add(row) : source.MoveNext()
            Loop
        End Sub
    End Class

    Public Class ReportDefinition
        Public ReadOnly Property Sections As New Items(Of Section)(Function(n) New Section With {.Name = n})
        Public ReadOnly Property ReportObjects As New ReportObjects
    End Class

    Public Class Section
        Public Property Name As String
        Public Property Height As Integer
        Public ReadOnly Property ReportObjects As New ReportObjects
    End Class

    Public Class ReportObjects
        Inherits Items(Of ReportObject)
        Public Sub New()
            MyBase.New(Function(n) New TextObject With {.Name = n})
        End Sub
    End Class

    Public Class ReportObject
        Public Property Name As String
        Public Property Height As Integer
        Public Property Width As Integer
    End Class

    Public Class SubreportObject
        Inherits ReportObject
        Public Property SubreportName As String
    End Class

    Public Class FieldObject
        Inherits ReportObject
        Public Property DataSource As FieldDefinition
        Public Property Font As New Font(FontFamily.GenericMonospace, 9)
        Public Sub ApplyFont(font As Font)
            Me.Font = font
        End Sub
    End Class

    ''' <summary>Objects looked up by name are made as TextObject, so they serve as a text or a field object.</summary>
    Public Class TextObject
        Inherits FieldObject
        Public Property Text As String = ""
    End Class

    Public Class FieldDefinition
        Public Property Name As String
        Public Property FormulaName As String
    End Class

    Public Class DatabaseFieldDefinition
        Inherits FieldDefinition
        Public Property TableName As String
    End Class

    Public Class FormulaFieldDefinition
        Inherits FieldDefinition
        Public Property Text As String
    End Class

    Public Class SummaryFieldDefinition
        Inherits FieldDefinition
        Public Property SummarizedField As FieldDefinition
        Public Property SecondarySummarizedField As FieldDefinition
    End Class

    Public Class RunningTotalFieldDefinition
        Inherits SummaryFieldDefinition
    End Class

    Public Class Group
        Public Property ConditionField As FieldDefinition
    End Class

    Public Class SortField
        Public Property Field As FieldDefinition
    End Class

    Public Class DataDefinition
        Public ReadOnly Property FormulaFields As New Items(Of FormulaFieldDefinition)
        Public ReadOnly Property Groups As New Items(Of Group)
        Public ReadOnly Property SortFields As New Items(Of SortField)
        Public ReadOnly Property SummaryFields As New Items(Of SummaryFieldDefinition)
        Public ReadOnly Property RunningTotalFields As New Items(Of RunningTotalFieldDefinition)
        Public Property GroupSelectionFormula As String = ""
        Public Property SavedDataSelectionFormula As String = ""
    End Class

    Public Class PrintOptions
        Public Property PaperSize As PaperSize
        Public Property PaperOrientation As PaperOrientation
        Public Property PrinterName As String = ""
        Public ReadOnly Property PageMargins As PageMargins
        Public Sub ApplyPageMargins(margins As PageMargins)
            _PageMargins = margins
        End Sub
    End Class

    Public Class SummaryInfo
        Public Property ReportTitle As String = ""
    End Class
End Namespace
