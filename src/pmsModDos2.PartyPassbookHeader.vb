' Builds a text file of header lines for a party passbook from a template stored in the Mytable900
' record. RG_PartyPassbookHeader chooses a template, splits it into lines, and fills each
' "~"-terminated field spec using ParaMeterValue and TextStyle. It then writes the result to
' print.txt under WAreaAppPath, after printer escape codes and a block of blank lines.
Option Strict Off
Option Explicit On
Imports ADODB
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Module pmsModDos2
    Public Sub RG_PartyPassbookHeader(ByRef PrintSize As Object, Optional ByRef MyTempSale As ADODB.Recordset = Nothing)
        ' Any runtime error from here on is skipped, and the next statement runs.
        On Error Resume Next
        Dim FetchingLine, I, j, K, Y, PartStart, Temp12 As Object
        Dim FieldSpec As Object
        Dim Temp11, Temp13, Temp14, Temp9 As Object
        Dim FieldBuffer As New Microsoft.VisualBasic.Compatibility.VB6.FixedLengthString(25)
        Dim FieldSize As Short
        Dim ParamData, StyledText, FieldName As String
        Dim Temp20 As String
        Dim FetchSize As Short
        Dim TempLine As String
        Dim Temp121, JJJ As Object
        Dim FormatData As Object
        Dim MEMORYDATA(100) As Object
        Temp9 = SafeDosFieldString(Mytable900, "headline10", "")
        ' The headline9 template is used when it is non-blank, otherwise headline10; PrintSize 1
        ' always takes headline10.
        If SafeDosFieldString(Mytable900, "headline9", "") <> "" Then
            Temp121 = SafeDosFieldString(Mytable900, "headline9", "")
        Else
            Temp121 = SafeDosFieldString(Mytable900, "headline10", "")
        End If
        Temp11 = 1
        If PrintSize = 1 Then
            TempLine = Temp9
        Else
            TempLine = Temp121
        End If
        TempLine = LTrim(RTrim(TempLine))
        Temp13 = 1
        ' A blank template produces no output file at all.
        If Len(TempLine) = 0 Then
            Exit Sub
        End If
        ' Each stored line keeps its CR and the LF after it, e.g. "ab"+CR+LF+"cd" stores
        ' "ab"+CR+LF (length 3-(1-2)=4) and resumes at position 5; text after the last CR is
        ' stored as the final line.
        Do Until Temp13 > Len(TempLine) - 1
            Temp12 = InStr(CInt(Temp13), CStr(TempLine), Chr(13))
            If Temp12 > 0 Then
                If Temp13 = 1 Then
                    MEMORYDATA(Temp11) = _
                      Mid(LTrim(RTrim(TempLine)), _
                      Temp13, _
                      Temp12 - (Temp13 - 2))
                Else
                    MEMORYDATA(Temp11) = Mid(LTrim(RTrim(TempLine)), Temp13, Temp12 - (Temp13 - 2))
                End If
                Temp13 = Temp12 + 2
                Temp11 = Temp11 + 1
            Else
                MEMORYDATA(Temp11) = Mid(TempLine, Temp13)
                Temp11 = Temp11 + 1
                Exit Do
            End If
        Loop
        ' Only MEMORYDATA slots 1 to Temp11-1 were filled by the split above.
        For Temp14 = 1 To Temp11 - 1
            FetchingLine = MEMORYDATA(Temp14)
            Temp13 = Len(FetchingLine)
            Temp9 = 1
            Do Until Temp9 >= Temp13
                ' A field spec runs from the scan position to the next "~", and text with no
                ' following "~" is skipped one character at a time.
                Temp12 = InStr(CInt(Temp9), CStr(FetchingLine), "~", CompareMethod.Binary)
                If Temp12 > 0 Then
                    FieldSpec = Mid(FetchingLine, Temp9, Temp12 - Temp9)
                    Temp9 = Temp12 + 1
                    I = InStr(1, CStr(FieldSpec), ",")
                    ' Each spec has the form name,j,Y,size. For example, "NAME,1,x,10R" gives
                    ' FieldName "NAME", j "1", Y "x" and K "10R", so FieldSize is 10 and JJJ is
                    ' "R".
                    FieldName = Mid(FieldSpec, 1, I - 1)
                    PartStart = I + 1
                    I = InStr(CInt(PartStart), CStr(FieldSpec), ",")
                    j = Mid(FieldSpec, PartStart, I - PartStart)
                    PartStart = I + 1
                    I = InStr(CInt(PartStart), CStr(FieldSpec), ",")
                    Y = Mid(FieldSpec, PartStart, I - PartStart)
                    PartStart = I + 1
                    FieldSize = Val(Mid(FieldSpec, CInt(PartStart), Len(FieldSpec) - I))
                    K = Mid(FieldSpec, CInt(PartStart), Len(FieldSpec) - I)
                    JJJ = Right(K, 1)
                    PartStart = I + 1
                    ParamData = ""
                    ParamData = ParaMeterValue(FieldName, FieldSize, MyTempSale)
                    ' Dash and line field names keep the whole value from ParaMeterValue, and
                    ' every other name is cut to FieldSize.
                    Select Case UCase(FieldName)
                        Case Is = "DASH"
                            ParamData = ParamData
                        Case Is = "DDASH"
                            ParamData = ParamData
                        Case Is = "GDASH"
                            ParamData = ParamData
                        Case Is = "GDDASH"
                            ParamData = ParamData
                        Case Is = "SLINE"
                            ParamData = ParamData
                        Case Is = "SDASH"
                            ParamData = ParamData
                        Case Is = "SDDASH"
                            ParamData = ParamData
                        Case Else
                            Select Case UCase(JJJ)
                                Case Is = "R"
                                    ' A trailing "R" on the size keeps the rightmost FieldSize
                                    ' characters; without it, the leftmost are kept.
                                    ParamData = Right(ParamData, FieldSize)
                                Case Else
                                    ParamData = Mid(ParamData, 1, CInt(FieldSize))
                            End Select
                    End Select
                    StyledText = ""
                    StyledText = TextStyle(ParamData, Y, FieldSize)
                    If j > 0 Then
                        Temp20 = Temp20 & StyledText
                    Else
                        Temp20 = Temp20 & StyledText
                    End If
                Else
                    Temp9 = Temp9 + 1
                End If
            Loop
            ' A line break is added after a template line only when its last styled field is
            ' non-empty.
            If Asc(StyledText) > 0 Then Temp20 = Temp20 & Chr(13)
        Next Temp14
        ' The Short assignment rounds the half page length, so a page length of 66 gives 33, and
        ' the loop below prints 34 blank lines.
        FetchSize = (Mytable900.Fields("pagelength").Value / 2)
        FetchingLine = Split(Temp20, Chr(13))
        ' File number 1 is fixed, and Output mode replaces any earlier print.txt.
        FileOpen(1, CStr(WAreaAppPath & "\" & "print.txt"), OpenMode.Output)
        ' The escape sequence goes before the content and the Chr(18) sequence after it, so both
        ' wrap the whole printout.
        Print(1, Chr(27) & Chr(15))
        For Y = 0 To FetchSize
            Print(1, TAB(1), "     ")
            j = j + 1
        Next Y
        ' Splitting on CR gives the filled lines in template order.
        For I = LBound(FetchingLine) To UBound(FetchingLine)
            TempLine = FetchingLine(I)
            Print(1, TAB(1), TempLine)
        Next I
        Print(1, Chr(27) & Chr(18))
        FileClose(1)
        FormatData = "\print.txt"
        FileClose(1)
    End Sub

End Module
