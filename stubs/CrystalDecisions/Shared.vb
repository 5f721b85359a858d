' Stands in for Crystal Reports' CrystalDecisions.Shared: the enums and structures the program names.
Namespace CrystalDecisions.Shared
    Public Enum PaperSize
        DefaultPaperSize = 0
        PaperA4 = 9
    End Enum

    Public Enum PaperOrientation
        DefaultPaperOrientation = 0
        Portrait = 1
        Landscape = 2
    End Enum

    Public Enum ExportFormatType
        WordForWindows = 3
        Excel = 4
        PortableDocFormat = 5
        Text = 9
    End Enum

    Public Structure PageMargins
        Public leftMargin, topMargin, rightMargin, bottomMargin As Integer
    End Structure

    ''' <summary>
    ''' Empty in this stub, unlike the library's, which holds parameter values.
    ''' </summary>
    Public Class ParameterField
    End Class

    Public Class ParameterFields
    End Class

    Public Class ReportObjects
    End Class
End Namespace
