' Builds the company header block for a character-mode printer report as one string, taken from
' the current record of the company table right after it is opened. The shared recordset
' Mytable1000 is reopened on GlobalConnection, and its fields fill up to four lines: name, nature
' of business, joined address, then registration numbers with phone numbers. When PrintSize is 1,
' the name is limited to 40 characters and the other lines to 80; any other value uses 68 and 136.
' Each line is prefixed with printer control characters and ends with a carriage return.
Option Strict Off
Option Explicit On

Imports ADODB
Imports System.Math
Imports System.Drawing.Printing
Imports Microsoft.VisualBasic.PowerPacks.Printing.Compatibility.VB6
Imports Microsoft.VisualBasic.Compatibility
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports VB = Microsoft.VisualBasic
Partial Friend Class PrintDialog
    Inherits System.Windows.Forms.Form
    
    
    ''' <summary>
    ''' The result is the header text as a String, returned through Object; while the text is built,
    ''' the function name also holds a running line count.
    ''' </summary>
    Public Function CompanyHeadDosGeneralReportNew(ByVal PrintSize As Object) As Object
        ' Any runtime error, such as a failed open or field read, skips to the next statement, so
        ' the function still returns whatever text was built up to that point.
        On Error Resume Next
        Dim Flen As Integer
        Dim NameLen As Object
        Dim PrintStr As String
        Dim X As String
        CompanyHeadDosGeneralReportNew = 0
        ' State 1 is adStateOpen. The shared recordset is closed first because ADO raises an error
        ' when Open is called on an already open recordset.
        If Mytable1000.State = 1 Then
            Mytable1000.Close()
        End If
        Mytable1000.Open("select * from company", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If PrintSize = 1 Then
            ' The name is trimmed and cut to 40 characters: a 52-character name keeps its first
            ' 40, and any spaces exposed at the end by the cut are trimmed. Unlike the later
            ' lines, the name line is emitted even when it is empty.
            Flen = 40
            X = Mytable1000.Fields("name").Value
            X = LTrim(RTrim(X))
            NameLen = Len(X)
            If NameLen > Flen Then
                X = LTrim(RTrim(Mid(X, 1, Flen)))
            End If
            NameLen = (Flen - NameLen) / 2
            ' Control characters 18 and then 14 precede the name. PrintStr is assigned here rather
            ' than appended, so the header always starts fresh.
            PrintStr = Chr(18)
            CompanyHeadDosGeneralReportNew = CompanyHeadDosGeneralReportNew + 1
            PrintStr = PrintStr & Chr(14)
            PrintStr = PrintStr & X & Chr(13)
            CompanyHeadDosGeneralReportNew = CompanyHeadDosGeneralReportNew + 1
            X = ""
            Flen = 80
            ' The nature line is cut to 80 characters without a second trim, and it is left out
            ' entirely when blank.
            X = Mytable1000.Fields("nature").Value
            X = LTrim(RTrim(X))
            NameLen = Len(X)
            If NameLen > Flen Then
                X = Mid(X, 1, Flen)
            End If
            NameLen = (Flen - NameLen) / 2
            If Len(LTrim(RTrim(X))) > 0 Then
                PrintStr = PrintStr & Chr(18)
                PrintStr = PrintStr & X & Chr(13)
                CompanyHeadDosGeneralReportNew = CompanyHeadDosGeneralReportNew + 1
            End If
            ' address1, address2, city and pincode are joined with a space between them. The parts
            ' after address1 are trimmed, and then the joined text.
            X = ""
            ' A joined address of 90 characters keeps its first 80, which are then trimmed again
            ' before the line is added.
            Flen = 80
            X = Mytable1000.Fields("address1").Value
            If Len(LTrim(RTrim(Mytable1000.Fields("address2").Value))) > 0 Then
                X = X & " " & LTrim(RTrim(Mytable1000.Fields("address2").Value))
            End If
            If Len(LTrim(RTrim(Mytable1000.Fields("city").Value))) > 0 Then
                X = X & " " & LTrim(RTrim(Mytable1000.Fields("city").Value))
            End If
            If Len(LTrim(RTrim(Mytable1000.Fields("pincode").Value))) > 0 Then
                X = X & " " & LTrim(RTrim(Mytable1000.Fields("pincode").Value))
            End If
            X = LTrim(RTrim(X))
            NameLen = Len(X)
            If NameLen > Flen Then
                X = LTrim(RTrim(Mid(X, 1, Flen)))
            End If
            NameLen = (Flen - NameLen) / 2
            If Len(LTrim(RTrim(X))) > 0 Then
                PrintStr = PrintStr & Chr(18)
                PrintStr = PrintStr & X & Chr(13)
                CompanyHeadDosGeneralReportNew = CompanyHeadDosGeneralReportNew + 1
            End If
            X = ""
            Flen = 80
            X = ""
            ' The three registration numbers are always separated by three spaces, even when a
            ' value is blank. The later trim removes only outer spaces, so bstno "B1", a blank
            ' cstno and dlno "D1" give "B1", six spaces, then "D1".
            If Len(LTrim(RTrim(Mytable1000.Fields("bstno").Value))) > 0 Then
                X = X & LTrim(RTrim(Mytable1000.Fields("bstno").Value))
            End If
            X = X & Space(3)
            If Len(LTrim(RTrim(Mytable1000.Fields("cstno").Value))) > 0 Then
                X = X & LTrim(RTrim(Mytable1000.Fields("cstno").Value))
            End If
            X = X & Space(3)
            If Len(LTrim(RTrim(Mytable1000.Fields("dlno").Value))) > 0 Then
                X = X & LTrim(RTrim(Mytable1000.Fields("dlno").Value))
            End If
            ' phone2 and phone3 are appended with commas only when phone1 is present, so a phone2
            ' without a phone1 is never printed.
            If Len(LTrim(RTrim(Mytable1000.Fields("phone1").Value))) > 0 Then
                X = X & Space(3)
                X = X & LTrim(RTrim(Mytable1000.Fields("phone1").Value))
                If Len(LTrim(RTrim(Mytable1000.Fields("phone2").Value))) > 0 Then
                    X = X & "," & LTrim(RTrim(Mytable1000.Fields("phone2").Value))
                End If
                If Len(LTrim(RTrim(Mytable1000.Fields("phone3").Value))) > 0 Then
                    X = X & "," & LTrim(RTrim(Mytable1000.Fields("phone3").Value))
                End If
            End If
            X = LTrim(RTrim(X))
            NameLen = Len(X)
            If NameLen > Flen Then
                X = LTrim(RTrim(Mid(X, 1, Flen)))
            End If
            NameLen = (Flen - NameLen) / 2
            ' This line is left out when every registration and phone field is blank, because the
            ' separators alone trim away to nothing.
            If Len(LTrim(RTrim(X))) > 0 Then
                PrintStr = PrintStr & Chr(18)
                PrintStr = PrintStr & X & Chr(13)
                CompanyHeadDosGeneralReportNew = CompanyHeadDosGeneralReportNew + 1
            End If
        Else
            ' The wider layout allows 68 characters for the name and 80 * 1.7 for the other lines;
            ' every field is handled by the same rules as in the first branch.
            Flen = 68
            X = Mytable1000.Fields("name").Value
            X = LTrim(RTrim(X))
            NameLen = Len(X)
            If NameLen > Flen Then
                X = LTrim(RTrim(Mid(X, 1, Flen)))
            End If
            NameLen = (Flen - NameLen) / 2
            ' In this layout a space follows control character 18 before the name, and the text is
            ' appended to PrintStr, which is still empty at this point.
            PrintStr = PrintStr & Chr(18) & Chr(32)
            CompanyHeadDosGeneralReportNew = CompanyHeadDosGeneralReportNew + 1
            PrintStr = PrintStr & Chr(14)
            PrintStr = PrintStr & X & Chr(13)
            CompanyHeadDosGeneralReportNew = CompanyHeadDosGeneralReportNew + 1
            X = ""
            ' Flen is an Integer, so 80 * 1.7 = 136.0 is stored as exactly 136.
            Flen = 80 * 1.7
            X = Mytable1000.Fields("nature").Value
            X = LTrim(RTrim(X))
            NameLen = Len(X)
            If NameLen > Flen Then
                X = Mid(X, 1, Flen)
            End If
            NameLen = (Flen - NameLen) / 2
            If Len(LTrim(RTrim(X))) > 0 Then
                PrintStr = PrintStr & Chr(18)
                PrintStr = PrintStr & X & Chr(13)
                CompanyHeadDosGeneralReportNew = CompanyHeadDosGeneralReportNew + 1
            End If
            X = ""
            Flen = 80 * 1.7
            X = Mytable1000.Fields("address1").Value
            If Len(LTrim(RTrim(Mytable1000.Fields("address2").Value))) > 0 Then
                X = X & " " & LTrim(RTrim(Mytable1000.Fields("address2").Value))
            End If
            If Len(LTrim(RTrim(Mytable1000.Fields("city").Value))) > 0 Then
                X = X & " " & LTrim(RTrim(Mytable1000.Fields("city").Value))
            End If
            If Len(LTrim(RTrim(Mytable1000.Fields("pincode").Value))) > 0 Then
                X = X & " " & LTrim(RTrim(Mytable1000.Fields("pincode").Value))
            End If
            X = LTrim(RTrim(X))
            NameLen = Len(X)
            If NameLen > Flen Then
                X = LTrim(RTrim(Mid(X, 1, Flen)))
            End If
            NameLen = (Flen - NameLen) / 2
            If Len(LTrim(RTrim(X))) > 0 Then
                PrintStr = PrintStr & Chr(18)
                PrintStr = PrintStr & X & Chr(13)
                CompanyHeadDosGeneralReportNew = CompanyHeadDosGeneralReportNew + 1
            End If
            X = ""
            Flen = 80 * 1.7
            X = ""
            If Len(LTrim(RTrim(Mytable1000.Fields("bstno").Value))) > 0 Then
                X = X & LTrim(RTrim(Mytable1000.Fields("bstno").Value))
            End If
            X = X & Space(3)
            If Len(LTrim(RTrim(Mytable1000.Fields("cstno").Value))) > 0 Then
                X = X & LTrim(RTrim(Mytable1000.Fields("cstno").Value))
            End If
            X = X & Space(3)
            If Len(LTrim(RTrim(Mytable1000.Fields("dlno").Value))) > 0 Then
                X = X & LTrim(RTrim(Mytable1000.Fields("dlno").Value))
            End If
            If Len(LTrim(RTrim(Mytable1000.Fields("phone1").Value))) > 0 Then
                X = X & Space(3)
                X = X & LTrim(RTrim(Mytable1000.Fields("phone1").Value))
                If Len(LTrim(RTrim(Mytable1000.Fields("phone2").Value))) > 0 Then
                    X = X & "," & LTrim(RTrim(Mytable1000.Fields("phone2").Value))
                End If
                If Len(LTrim(RTrim(Mytable1000.Fields("phone3").Value))) > 0 Then
                    X = X & "," & LTrim(RTrim(Mytable1000.Fields("phone3").Value))
                End If
            End If
            X = LTrim(RTrim(X))
            NameLen = Len(X)
            If NameLen > Flen Then
                X = LTrim(RTrim(Mid(X, 1, Flen)))
            End If
            NameLen = (Flen - NameLen) / 2
            If Len(LTrim(RTrim(X))) > 0 Then
                PrintStr = PrintStr & Chr(18)
                PrintStr = PrintStr & X & Chr(13)
                CompanyHeadDosGeneralReportNew = CompanyHeadDosGeneralReportNew + 1
            End If
        End If
        ' The assembled string replaces the numeric count held in the function name, so callers
        ' receive the header text.
        CompanyHeadDosGeneralReportNew = PrintStr
    End Function
End Class
