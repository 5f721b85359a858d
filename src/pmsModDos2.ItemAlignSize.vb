' Pads or truncates a value to a fixed-width string, then places it left, right or through
' AlignCentre for column-style output. The requested size selects one of a few fixed widths: 5 for
' any size up to 5, exactly 6, 7, 13, 14, 15 or 16 for those sizes, and 9 for every other size.
' Each branch repeats the same steps: store the value in a fixed-length buffer, trim it, then pad
' it back out to the buffer width. Option Strict Off lets the Object parameters be compared and
' upper-cased through late binding.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.Compatibility
Partial Module pmsModDos2
    ''' <summary>
    ''' Returns Nothing when IAlign, upper-cased, is not L, R or C, because no branch then assigns
    ''' the result. The ByRef parameters are only read here.
    ''' </summary>
    Public Function ItemAlignSize(ByRef IValue As Object, ByRef ISize As Object, ByRef IAlign As Object) As Object
        ' A runtime error moves on to the next statement instead of reaching the caller.
        On Error Resume Next
        ' On assignment, each buffer pads shorter text with spaces and cuts longer text to its
        ' width, so Len of its Value always equals that width.
        Dim IVal7 As New VB6.FixedLengthString(7)
        Dim IVal10 As New VB6.FixedLengthString(10)
        Dim IVal9 As New VB6.FixedLengthString(9)
        Dim IVal8 As New VB6.FixedLengthString(8)
        Dim IVal6 As New VB6.FixedLengthString(6)
        Dim IVal5 As New VB6.FixedLengthString(5)
        Dim IVal11 As New VB6.FixedLengthString(11)
        Dim IVal13 As New VB6.FixedLengthString(13)
        Dim IVal14 As New VB6.FixedLengthString(14)
        Dim IVal15 As New VB6.FixedLengthString(15)
        Dim IVal16 As New VB6.FixedLengthString(16)
        Dim IVal20 As New VB6.FixedLengthString(11)
        ' Sizes of 5 or less, including zero or negative ones, all give a 5-character result. For
        ' example, size 3 with "AB" and "L" returns "AB   ".
        If ISize <= 5 Then
            ' Only this branch trims before storing, so leading spaces never count toward the
            ' width. The other branches store the raw value, where leading spaces take up width
            ' and can push trailing characters past the cut.
            IVal5.Value = LTrim(RTrim(IValue))
            If UCase(IAlign) = "L" Then
                ' Trimming and then applying LSet at the buffer width gives left-aligned text
                ' padded with trailing spaces.
                IVal5.Value = LSet(LTrim(RTrim(IVal5.Value)), Len(IVal5.Value))
                ItemAlignSize = IVal5.Value
            ElseIf UCase(IAlign) = "R" Then
                ' RSet pads on the left instead, so "AB" at width 5 becomes "   AB".
                IVal5.Value = RSet(LTrim(RTrim(IVal5.Value)), Len(IVal5.Value))
                ItemAlignSize = IVal5.Value
            ElseIf UCase(IAlign) = "C" Then
                ' AlignCentre receives the untrimmed buffer together with its width.
                IVal5.Value = AlignCentre(IVal5.Value, Len(IVal5.Value))
                ItemAlignSize = IVal5.Value
            End If
        ElseIf ISize = 6 Then
            ' For example, "AB" with "R" is stored as "AB    ", trimmed to "AB", then right-set to
            ' "    AB".
            IVal6.Value = IValue
            If UCase(IAlign) = "L" Then
                IVal6.Value = LSet(LTrim(RTrim(IVal6.Value)), Len(IVal6.Value))
                ItemAlignSize = IVal6.Value
            ElseIf UCase(IAlign) = "R" Then
                IVal6.Value = RSet(LTrim(RTrim(IVal6.Value)), Len(IVal6.Value))
                ItemAlignSize = IVal6.Value
            ElseIf UCase(IAlign) = "C" Then
                IVal6.Value = AlignCentre(IVal6.Value, Len(IVal6.Value))
                ItemAlignSize = IVal6.Value
            End If
        ElseIf ISize = 7 Then
            IVal7.Value = IValue
            If UCase(IAlign) = "L" Then
                IVal7.Value = LSet(LTrim(RTrim(IVal7.Value)), Len(IVal7.Value))
                ItemAlignSize = IVal7.Value
            ElseIf UCase(IAlign) = "R" Then
                IVal7.Value = RSet(LTrim(RTrim(IVal7.Value)), Len(IVal7.Value))
                ItemAlignSize = IVal7.Value
            ElseIf UCase(IAlign) = "C" Then
                IVal7.Value = AlignCentre(IVal7.Value, Len(IVal7.Value))
                ItemAlignSize = IVal7.Value
            End If
        ElseIf ISize = 13 Then
            IVal13.Value = IValue
            If UCase(IAlign) = "L" Then
                IVal13.Value = LSet(LTrim(RTrim(IVal13.Value)), Len(IVal13.Value))
                ItemAlignSize = IVal13.Value
            ElseIf UCase(IAlign) = "R" Then
                IVal13.Value = RSet(LTrim(RTrim(IVal13.Value)), Len(IVal13.Value))
                ItemAlignSize = IVal13.Value
            ElseIf UCase(IAlign) = "C" Then
                IVal13.Value = AlignCentre(IVal13.Value, Len(IVal13.Value))
                ItemAlignSize = IVal13.Value
            End If
        ElseIf ISize = 14 Then
            IVal14.Value = IValue
            If UCase(IAlign) = "L" Then
                IVal14.Value = LSet(LTrim(RTrim(IVal14.Value)), Len(IVal14.Value))
                ItemAlignSize = IVal14.Value
            ElseIf UCase(IAlign) = "R" Then
                IVal14.Value = RSet(LTrim(RTrim(IVal14.Value)), Len(IVal14.Value))
                ItemAlignSize = IVal14.Value
            ElseIf UCase(IAlign) = "C" Then
                IVal14.Value = AlignCentre(IVal14.Value, Len(IVal14.Value))
                ItemAlignSize = IVal14.Value
            End If
        ElseIf ISize = 15 Then
            IVal15.Value = IValue
            If UCase(IAlign) = "L" Then
                IVal15.Value = LSet(LTrim(RTrim(IVal15.Value)), Len(IVal15.Value))
                ItemAlignSize = IVal15.Value
            ElseIf UCase(IAlign) = "R" Then
                IVal15.Value = RSet(LTrim(RTrim(IVal15.Value)), Len(IVal15.Value))
                ItemAlignSize = IVal15.Value
            ElseIf UCase(IAlign) = "C" Then
                IVal15.Value = AlignCentre(IVal15.Value, Len(IVal15.Value))
                ItemAlignSize = IVal15.Value
            End If
        ElseIf ISize = 16 Then
            IVal16.Value = IValue
            If UCase(IAlign) = "L" Then
                IVal16.Value = LSet(LTrim(RTrim(IVal16.Value)), Len(IVal16.Value))
                ItemAlignSize = IVal16.Value
            ElseIf UCase(IAlign) = "R" Then
                IVal16.Value = RSet(LTrim(RTrim(IVal16.Value)), Len(IVal16.Value))
                ItemAlignSize = IVal16.Value
            ElseIf UCase(IAlign) = "C" Then
                IVal16.Value = AlignCentre(IVal16.Value, Len(IVal16.Value))
                ItemAlignSize = IVal16.Value
            End If
        Else
            ' Any other size, such as 8, 10, 12 or 20, falls back to a 9-character buffer, so the
            ' result width can differ from the size asked for.
            IVal9.Value = IValue
            If UCase(IAlign) = "L" Then
                IVal9.Value = LSet(LTrim(RTrim(IVal9.Value)), Len(IVal9.Value))
                ItemAlignSize = IVal9.Value
            ElseIf UCase(IAlign) = "R" Then
                IVal9.Value = RSet(LTrim(RTrim(IVal9.Value)), Len(IVal9.Value))
                ItemAlignSize = IVal9.Value
            ElseIf UCase(IAlign) = "C" Then
                IVal9.Value = AlignCentre(IVal9.Value, Len(IVal9.Value))
                ItemAlignSize = IVal9.Value
            End If
        End If
        Exit Function
    End Function
End Module
