' Stands in for the maker's importExportpms library: CombinePdf merges PDF files with PDFsharp.
Imports System.IO
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO

Namespace importExportpms.Models
    Public Class CombinePdf
        Public Sub New(connectionString As String)
        End Sub

        ''' <summary>Writes to target the pages of each PDF named in the comma-separated list, the names taken in folder.</summary>
        Public Sub MergePdfFiles(fileList As String, target As String, folder As String)
            Using output As New PdfDocument
                For Each name In fileList.Split(","c).Select(Function(s) s.Trim()).Where(Function(s) s <> "")
                    Using input = PdfReader.Open(Path.Combine(folder, name), PdfDocumentOpenMode.Import)
                        For Each page As PdfPage In input.Pages
                            output.AddPage(page)
                        Next
                    End Using
                Next
                output.Save(target)
            End Using
        End Sub
    End Class
End Namespace
