' Stands in for Microsoft.VisualBasic.PowerPacks.Printing.Compatibility.VB6.Printer: the device is standard output.
Namespace Microsoft.VisualBasic.PowerPacks.Printing.Compatibility.VB6

    ' Print writes a line; NewPage, EndDoc and KillDoc mark the page end, document end and cancelled document of a job that has begun.
    Public Class Printer
        Public Property FontName As String
        Public Property FontSize As Single
        Private m_Page As Integer

        Public Sub Print(ByVal ParamArray args() As Object)
            If m_Page = 0 Then m_Page = 1
            Console.WriteLine(String.Concat(args))
        End Sub

        Public Sub NewPage()
            If m_Page = 0 Then m_Page = 1
            Console.WriteLine("<<end of page " & m_Page & ">>")
            m_Page += 1
        End Sub

        Public Sub EndDoc()
            If m_Page > 0 Then Console.WriteLine("<<end of document>>")
            m_Page = 0
        End Sub

        Public Sub KillDoc()
            If m_Page > 0 Then Console.WriteLine("<<document cancelled>>")
            m_Page = 0
        End Sub
    End Class

End Namespace
