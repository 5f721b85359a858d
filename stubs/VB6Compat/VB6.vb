' Stands in for Microsoft.VisualBasic.Compatibility.VB6 (FixedLengthString and the support functions the program calls).
Imports System.Drawing

Namespace Microsoft.VisualBasic.Compatibility.VB6

    Public Class FixedLengthString
        Private ReadOnly m_Len As Integer
        Private m_Value As String

        Public Sub New(ByVal MaxChars As Integer)
            m_Len = MaxChars
            m_Value = New String(" "c, MaxChars)
        End Sub

        Public Sub New(ByVal MaxChars As Integer, ByVal InitialValue As String)
            Me.New(MaxChars)
            Value = InitialValue
        End Sub

        ' Always exactly the declared length: shorter text is padded with spaces, longer text is cut.
        Public Property Value() As String
            Get
                Return m_Value
            End Get
            Set(ByVal NewValue As String)
                If NewValue Is Nothing Then NewValue = ""
                m_Value = If(NewValue.Length >= m_Len, NewValue.Substring(0, m_Len), NewValue.PadRight(m_Len))
            End Set
        End Property

        Public Overrides Function ToString() As String
            Return m_Value
        End Function
    End Class

    <HideModuleName()>
    Public Module Support

        ' VB6's Format: Strings.Format, with VB6's date letters: m/mm the month unless after an hour (n the minute), h/hh 0-23.
        Public Function Format(ByVal Expression As Object, Optional ByVal Style As String = "", Optional ByVal DayOfWeek As FirstDayOfWeek = FirstDayOfWeek.Sunday, Optional ByVal WeekOfYear As FirstWeekOfYear = FirstWeekOfYear.Jan1) As String
            If TypeOf Expression Is Date AndAlso Style <> "" Then
                Dim s As New System.Text.StringBuilder, afterHour As Boolean
                For Each c As Char In Style
                    Select Case c
                        ' Every h becomes H, so the hour stays 0-23 even beside an AM/PM marker,
                        ' where VB6's Format uses a 12-hour clock.
                        Case "h"c, "H"c : afterHour = True : c = "H"c
                        Case "m"c, "M"c : c = If(afterHour, "m"c, "M"c)
                        Case "n"c : c = "m"c
                        Case Else : If Char.IsLetter(c) Then afterHour = False
                    End Select
                    s.Append(c)
                Next
                Style = s.ToString()
            End If
            Return Strings.Format(Expression, Style)
        End Function

        Public Function CopyArray(ByVal SourceArray As Array) As Array
            If SourceArray Is Nothing Then Return Nothing
            Return DirectCast(SourceArray.Clone(), Array)
        End Function

        Public Function FontChangeSize(ByVal CurrentFont As Font, ByVal Size As Single) As Font
            Return New Font(CurrentFont.FontFamily, Size, CurrentFont.Style, CurrentFont.Unit, CurrentFont.GdiCharSet, CurrentFont.GdiVerticalFont)
        End Function
    End Module

End Namespace
