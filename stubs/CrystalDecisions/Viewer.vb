' Stands in for Crystal Reports' CrystalDecisions.Windows.Forms: the viewer shows the report's listing; the designer control only holds its report.
Imports System.Windows.Forms
Imports CrystalDecisions.CrystalReports.Engine

Namespace CrystalDecisions.Windows.Forms
    Public Class CrystalReportViewer
        Inherits UserControl
        Private ReadOnly Box As New TextBox With {.Multiline = True, .ReadOnly = True, .TabStop = False, .ScrollBars = ScrollBars.Both, .Dock = DockStyle.Fill, .Font = New Drawing.Font(Drawing.FontFamily.GenericMonospace, 9)}
        Private mSource As Object
        Public Property ActiveViewIndex As Integer

        Public Sub New()
            Controls.Add(Box)
        End Sub

        Public Property ReportSource As Object
            Get
                Return mSource
            End Get
            Set(value As Object)
                mSource = value
                Box.Text = If(TypeOf value Is ReportDocument, CType(value, ReportDocument).Listing().Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf), "")
            End Set
        End Property

        ''' <summary>
        ''' Does nothing here; the library's viewer rescales the shown report.
        ''' </summary>
        Public Sub Zoom(zoomLevel As Integer)
        End Sub
    End Class

    Public Class CRDesignerCtrl
        Inherits UserControl
        Public Property ReportObject As Object
    End Class
End Namespace
