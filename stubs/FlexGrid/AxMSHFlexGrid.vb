' Stands in for the MSHFlexGrid ActiveX control (AxMSHierarchicalFlexGridLib.AxMSHFlexGrid): a plain control holding the grid's cells.
Imports System.Drawing
Imports System.Windows.Forms

Namespace MSHierarchicalFlexGridLib
    Public Enum AlignmentSettings
        flexAlignLeftTop = 0 : flexAlignLeftCenter = 1 : flexAlignLeftBottom = 2
        flexAlignCenterTop = 3 : flexAlignCenterCenter = 4 : flexAlignCenterBottom = 5
        flexAlignRightTop = 6 : flexAlignRightCenter = 7 : flexAlignRightBottom = 8
        flexAlignGeneral = 9
    End Enum
End Namespace

Namespace AxMSHierarchicalFlexGridLib

    ' The grid's data and its property forms (TextMatrix(r, c), ColWidth(c) ...); AxMSHFlexGrid adds the get_/set_ forms of the interop wrapper.
    Public Class MSHFlexGridBase
        Inherits Control
        Implements System.ComponentModel.ISupportInitialize

        Private Class Cell
            Public Text As String = ""
            Public BackColor As Color = Color.Empty
            Public ForeColor As Color = Color.Empty
        End Class

        ''' <summary>
        ''' Nothing paints these cells, so the control draws only its background, where the ActiveX
        ''' grid draws cells and gridlines.
        ''' </summary>
        Private m_Cells As New List(Of List(Of Cell))   ' rows of cells
        Private m_Widths As New List(Of Integer)        ' twips, -1 = default
        Private m_Aligns As New List(Of Short)
        Private m_Cols As Integer
        Private m_Row, m_Col As Integer
        Private m_DataSource As Object

        Public Sub New()
            FixedRows = 1 : FixedCols = 1
            Cols = 2 : Rows = 2
            Row = 1 : Col = 1
        End Sub

        Public Property FixedRows As Integer
        Public Property FixedCols As Integer
        Public Property OcxState As AxHost.State

        Public Property Rows As Integer
            Get
                Return m_Cells.Count
            End Get
            Set(ByVal value As Integer)
                While m_Cells.Count > value : m_Cells.RemoveAt(m_Cells.Count - 1) : End While
                While m_Cells.Count < value
                    Dim r As New List(Of Cell)
                    For i = 1 To m_Cols : r.Add(New Cell) : Next
                    m_Cells.Add(r)
                End While
            End Set
        End Property

        Public Property Cols As Integer
            Get
                Return m_Cols
            End Get
            Set(ByVal value As Integer)
                m_Cols = value
                For Each r In m_Cells
                    While r.Count > value : r.RemoveAt(r.Count - 1) : End While
                    While r.Count < value : r.Add(New Cell) : End While
                Next
                While m_Widths.Count > value : m_Widths.RemoveAt(m_Widths.Count - 1) : m_Aligns.RemoveAt(m_Aligns.Count - 1) : End While
                While m_Widths.Count < value : m_Widths.Add(-1) : m_Aligns.Add(MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignGeneral) : End While
            End Set
        End Property

        ' Setting Row or Col moves the current cell and collapses the selection onto it.
        Public Property Row As Integer
            Get
                Return m_Row
            End Get
            Set(ByVal value As Integer)
                ' No range check here, while the ActiveX grid raises an error for a row outside
                ' the grid.
                m_Row = value : RowSel = value
            End Set
        End Property

        Public Property Col As Integer
            Get
                Return m_Col
            End Get
            Set(ByVal value As Integer)
                m_Col = value : ColSel = value
            End Set
        End Property

        Public Property RowSel As Integer
        Public Property ColSel As Integer

        Public Property TextMatrix(ByVal Row As Integer, ByVal Col As Integer) As String
            Get
                Return m_Cells(Row)(Col).Text
            End Get
            Set(ByVal value As String)
                m_Cells(Row)(Col).Text = value
                Invalidate()
            End Set
        End Property

        Public Overrides Property Text As String
            Get
                Return TextMatrix(m_Row, m_Col)
            End Get
            Set(ByVal value As String)
                ' Only the current cell changes here, as with the cell colors; with FillStyle set
                ' to flexFillRepeat, the ActiveX grid sets every selected cell.
                TextMatrix(m_Row, m_Col) = value
            End Set
        End Property

        Public Property CellBackColor As Color
            Get
                Return m_Cells(m_Row)(m_Col).BackColor
            End Get
            Set(ByVal value As Color)
                m_Cells(m_Row)(m_Col).BackColor = value
            End Set
        End Property

        Public Property CellForeColor As Color
            Get
                Return m_Cells(m_Row)(m_Col).ForeColor
            End Get
            Set(ByVal value As Color)
                m_Cells(m_Row)(m_Col).ForeColor = value
            End Set
        End Property

        ' Width in twips; a column never sized reports the default of 960 twips.
        Public Property ColWidth(ByVal index As Integer) As Integer
            Get
                Return If(m_Widths(index) < 0, 960, m_Widths(index))
            End Get
            Set(ByVal value As Integer)
                m_Widths(index) = value
            End Set
        End Property

        Public Property ColAlignment(ByVal index As Integer) As Short
            Get
                Return m_Aligns(index)
            End Get
            Set(ByVal value As Short)
                m_Aligns(index) = value
            End Set
        End Property

        ' Moves column index (cells, width, alignment) to position NewPosition.
        Public WriteOnly Property ColPosition(ByVal index As Integer) As Integer
            Set(ByVal NewPosition As Integer)
                For Each r In m_Cells
                    Dim c = r(index) : r.RemoveAt(index) : r.Insert(NewPosition, c)
                Next
                Dim w = m_Widths(index) : m_Widths.RemoveAt(index) : m_Widths.Insert(NewPosition, w)
                Dim a = m_Aligns(index) : m_Aligns.RemoveAt(index) : m_Aligns.Insert(NewPosition, a)
            End Set
        End Property

        ' A recordset (late-bound) replaces the grid: row 0 takes the field names, each record a row, beside the fixed columns.
        Public Property DataSource As Object
            Get
                Return m_DataSource
            End Get
            Set(ByVal value As Object)
                m_DataSource = value
                If value Is Nothing Then Return
                Dim n As Integer = value.Fields.Count
                Rows = 0 : Cols = 0
                Rows = FixedRows + 1 : Cols = FixedCols + n
                For i = 0 To n - 1 : TextMatrix(0, FixedCols + i) = CStr(value.Fields(i).Name) : Next
                Dim r = FixedRows
                If Not (value.BOF And value.EOF) Then value.MoveFirst()
                Do While Not value.EOF
                    If r >= Rows Then Rows = r + 1
                    For i = 0 To n - 1 : TextMatrix(r, FixedCols + i) = If(IsDBNull(value.Fields(i).Value), "", CStr(value.Fields(i).Value)) : Next
                    r += 1
                    value.MoveNext()
                Loop
                Invalidate()
            End Set
        End Property

        ''' <summary>
        ''' Empty here, and OcxState is only stored; the AxHost wrapper creates the ActiveX control
        ''' and applies that state when initialization ends.
        ''' </summary>
        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class AxMSHFlexGrid
        Inherits MSHFlexGridBase

        Public Shadows Function get_TextMatrix(ByVal Row As Integer, ByVal Col As Integer) As String
            Return TextMatrix(Row, Col)
        End Function

        Public Shadows Function get_ColWidth(ByVal index As Integer) As Integer
            Return ColWidth(index)
        End Function

        Public Shadows Function get_ColAlignment(ByVal index As Integer) As Short
            Return ColAlignment(index)
        End Function

        Public Shadows Sub set_ColPosition(ByVal index As Integer, ByVal Value As Integer)
            ColPosition(index) = Value
        End Sub
    End Class

End Namespace
