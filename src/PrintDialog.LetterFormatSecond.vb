' Appends a letter body stored in a DAO table to the pending print file, then makes that combined
' file the new print.txt. PrintLetterFormatSecond first copies print.txt onto the end of l.txt
' through a hidden batch file. It then looks up the target letter and hands its body2 text to
' HeaderCustom, which writes each field to file number 2 and returns a line count. The caller adds
' that count to its running line total; when no letter matches, it pads with blanks and line feeds
' up to pagelen instead. File number 2 must be open before HeaderCustom runs.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports Microsoft.Office.Interop.Access.Dao
Partial Friend Class PrintDialog
    Inherits System.Windows.Forms.Form

    '---------------------------------------------------------------------------------------
    ' Proc : PrintLetterFormatSecond
    ' DateTime  : 7/22/2008 01:33
    ' Purpose   : print
    '---------------------------------------------------------------------------------------
    Public Function PrintLetterFormatSecond(ByRef s As Object, ByRef pagelen As Object, ByRef TargetLetter As Object, Optional ByVal Form1500 As Form = Nothing) As Object
        ' Errors are suppressed here, but a failure up to the seek stops the routine before
        ' print.txt is replaced.
        On Error Resume Next
        'UPGRADE_WARNING: Dim j was changed from As Short to As Object. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="0EED7F75-8410-4727-A6D5-6E5ED272311C"'
        Dim cmd, rline, rstr, buffer, j As Object

        'UPGRADE_WARNING: Dim i was changed from As Short to As Object. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="0EED7F75-8410-4727-A6D5-6E5ED272311C"'
        Dim i As Object
        'UPGRADE_WARNING: Dim charcount was changed from As Short to As Integer. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="0EED7F75-8410-4727-A6D5-6E5ED272311C"'
        Dim charcount As Integer
        Dim lenbody2 As String
        Dim lenbody3 As Object
        Dim rbody2 As String
        Dim rbody3 As Object
        Dim LetterMaster2, TARGETLETTER2, k As Object
        ' The DOS Type command with >> appends print.txt to l.txt, so l.txt starts with what was
        ' already queued and the letter is written after it.
        cmd = "Type " & asModSaleInvoicePrint.WAreaAppPath & "\OPERATION\PRINTING\print.txt >> " & asModSaleInvoicePrint.WAreaAppPath & "\OPERATION\PRINTING\l.txt"

        FileOpen(3, asModSaleInvoicePrint.WAreaAppPath & "\letter.bat", OpenMode.Output)
        PrintLine(3, cmd)
        FileClose(3)
        buffer = asModSaleInvoicePrint.WAreaAppPath & "\letter.bat"
        ' Shell starts the batch file hidden and returns without waiting for it to finish.
        j = Shell(buffer, AppWinStyle.Hide)
        Dim ch As Object
        Dim p As Integer
        ' Line totals are accumulated in p, starting from s, and compared with pagelen at the end.
        p = s
        ' The message box holds execution so the batch copy can complete before l.txt is opened
        ' for appending below.
        MsgBox("Press Enter To Continue ")
        Dim L As Object
        L = TargetLetter
        FileOpen(2, asModSaleInvoicePrint.WAreaAppPath & "\OPERATION\PRINTING\l.txt", OpenMode.Append)
        ' Selects the table index named lettermaster2 so the Seek below matches TargetLetter
        ' against that index's key.
        Mytable1500.Index = "lettermaster2"
        Mytable1500.Seek("=", L)
        If Err.Number <> 0 Then
            FileClose(2)
            MsgBox("Printing could not continue: " & Err.Description)
            Exit Function
        End If
        ' On a match, the body2 field is laid out by HeaderCustom into file 2 and its returned
        ' count is added to p.
        If Not Mytable1500.NoMatch Then
            p = p + HeaderCustom(Mytable1500.Fields("body2").Value, 2)
        Else
            FileOpen(2, asModSaleInvoicePrint.WAreaAppPath & "\OPERATION\PRINTING\l.txt", OpenMode.Append)
            lenbody2 = ""
            lenbody3 = ""
            rbody2 = ""
            rbody3 = ""
            j = FAlignT65(lenbody2)
            p = p + j
            For k = 1 To lenbody3
                Print(2, " ")
                p = p + 1
            Next k
            j = FAlignT65(rbody2)
            p = p + j
            For k = 1 To rbody3
                Print(2, " ")
                p = p + 1
            Next k
            ' Line feeds fill the rest of the page: with pagelen 66 and p at 40, 26 are written;
            ' if p already reaches pagelen, none are.
            For i = 1 To pagelen - p
                Print(2, Chr(10))
            Next i
        End If
        FileClose(2)

        ' print.txt is deleted so that l.txt, now holding the old queue plus this letter, can take
        ' its name.
        Kill(asModSaleInvoicePrint.WAreaAppPath & "\OPERATION\PRINTING\print.txt")
        Rename(asModSaleInvoicePrint.WAreaAppPath & "\OPERATION\PRINTING\l.txt", asModSaleInvoicePrint.WAreaAppPath & "\OPERATION\PRINTING\print.txt")
    End Function

    '---------------------------------------------------------------------------------------
    ' Proc : HeaderCustom
    ' DateTime  : 6/26/2010 15:55
    '---------------------------------------------------------------------------------------
    Function HeaderCustom(ByVal mfld As Object, ByVal NoFile As Integer)
        On Error Resume Next
        'UPGRADE_WARNING: Dim j was changed from As Short to As Object. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="0EED7F75-8410-4727-A6D5-6E5ED272311C"'
        Dim TR As Object
        Dim k, bfld, buf, d, e, j, str1, f, a, B As Object
        Dim fldLen As Integer
        Dim C1 As String
        Dim C2 As String
        Dim s As String
        Dim i As Long
        Dim columno() As Object
        ReDim columno(100)

        ' TR counts the split lines starting at 1, and each stored line goes in columno(TR).
        TR = 1
        J = 1
        mfld = LTrim(RTrim(mfld))
        ' Splits mfld at each line feed, or at a carriage return when no line feed remains; every
        ' stored piece keeps its ending character.
        Do While J <= Len(mfld) - 1
            k = InStr(J, mfld, Chr(10))
            If k = 0 Then
                k = InStr(J, mfld, Chr(13))
            End If
            If k > 0 Then
                If J = 1 Then
                    columno(TR) = VB.Mid(mfld, J, (k - (J - 1)))
                Else
                    columno(TR) = VB.Mid(mfld, J, (k - (J - 1)))
                End If
                J = k + 1
                TR = TR + 1
            Else
                Exit Do
            End If
        Loop
        ' Each line is a run of "~"-terminated tokens of the form name,column,style,length; for
        ' example "DATE,10,B,8~" gives s = DATE, B = 10, d = B and fldLen = 8.
        For f = 1 To TR
            bfld = columno(f)
            J = Len(bfld)
            e = 1
            Do While e < J
                str1 = InStr(e, bfld, "~")
                If str1 > 0 Then
                    a = VB.Mid(bfld, e, (str1 - e))
                    e = str1 + 1
                    i = InStr(1, a, ",")
                    s = Mid$(a, 1, i - 1)
                    buf = i + 1
                    i = InStr(buf, a, ",")
                    B = Mid$(a, buf, i - buf)
                    buf = i + 1
                    i = InStr(buf, a, ",")
                    d = Mid$(a, buf, i - buf)
                    buf = i + 1
                    ' The length is read from just past the third comma to the end of the token,
                    ' with Val turning it into a number.
                    fldLen = Val(Mid$(a, buf, Len(a) - i))
                    buf = i + 1
                    C2 = ""
                    ' The named parameter's value is fetched for that length; the dash and line
                    ' names keep it whole, while every other name is cut to fldLen characters.
                    C2 = pmsModDos2.ParaMeterValue(s, fldLen)
                    If UCase(s) = "DASH" Then
                        C2 = C2
                    Else
                        If UCase(s) = "DDASH" Then
                            C2 = C2
                        Else
                            If UCase(s) = "GDASH" Then
                                C2 = C2
                            Else
                                If UCase(s) = "GDDASH" Then
                                    C2 = C2
                                Else
                                    If UCase(s) = "SLINE" Then
                                        C2 = C2
                                    Else
                                        If UCase(s) = "SDASH" Then
                                            C2 = C2
                                        Else
                                            If UCase(s) = "SDDASH" Then
                                                C2 = C2
                                            Else
                                                C2 = VB.Mid(C2, 1, fldLen)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                    C1 = ""
                    ' TextStyle applies style code d to the value before it is printed.
                    C1 = pmsModDos2.TextStyle(C2, d, fldLen)
                    ' A positive column places the text with TAB; otherwise it follows whatever
                    ' was printed last on that line.
                    If B > 0 Then
                        Print(NoFile, TAB(B), C1)
                    Else
                        Print(NoFile, C1)
                    End If
                Else
                    ' Once no "~" is found from e, the full line is printed as plain text and the
                    ' scan of that line ends.
                    C2 = VB.Mid(bfld, 1, Len(bfld))
                    Print(NoFile, C2)
                    Exit Do
                End If
            Loop
        Next f

        ' f is one past TR when the loop ends, so a body of two terminated lines (TR = 3) returns
        ' 4, which the caller adds to its line count.
        HeaderCustom = f
    End Function

End Class
