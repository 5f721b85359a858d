' Sends printer control bytes and a company letterhead to the output opened as file number 1,
' reading print settings from Mytable328 and company details from Mytable1000. TearOff sends a
' settings-dependent group of ESC "j" sequences when tear-off is switched on.
' CompanyHeadDosGeneral4Half prints the header rows, then a wrapped, centred line of party names
' read through GlobalConnection, and returns a row counter. Both subs read fields of the current
' row, so file 1 and the two recordsets must be ready before either is called.
Imports ADODB
Imports Microsoft.VisualBasic.Compatibility.VB6

Partial Module pmsModDos2

    Public Sub TearOff()
        ' Errors are ignored and execution continues with the next statement, so a failing field
        ' read or write does not reach the caller.
        On Error Resume Next

        If Mytable328.Fields("tearoff").Value = True Then

            ' Values 0 to 5 each pick one ending byte. Every higher value is 6*q + r: q extra ESC
            ' "j" Chr(216) sequences come first, then the ending of case r. Values outside 0 to 23
            ' match no case and send nothing.
            Select Case Mytable328.Fields("notearspace").Value
                Case 0
                    Print(1, Chr(27) & "j" & Chr(0))
                Case 1
                    Print(1, Chr(27) & "j" & "$")
                Case 2
                    Print(1, Chr(27) & "j" & "H")
                Case 3
                    Print(1, Chr(27) & "j" & "l")
                Case 4
                    Print(1, Chr(27) & "j" & Chr(144))
                Case 5
                    Print(1, Chr(27) & "j" & Chr(180))
                Case 6
                    ' Worked example: value 14 is 6*2 + 2, so it sends two Chr(216) sequences
                    ' followed by the "H" ending of case 2.
                    Print(1, Chr(27) & "j" & Chr(216) & Chr(27) & "j" & Chr(0))
                Case 7
                    Print(1, Chr(27) & "j" & Chr(216) & Chr(27) & "j" & "$")
                Case 8
                    Print(1, Chr(27) & "j" & Chr(216) & Chr(27) & "j" & "H")
                Case 9
                    Print(1, Chr(27) & "j" & Chr(216) & Chr(27) & "j" & "l")
                Case 10
                    Print(1, Chr(27) & "j" & Chr(216) & Chr(27) & "j" & Chr(144))
                Case 11
                    Print(1, Chr(27) & "j" & Chr(216) & Chr(27) & "j" & Chr(180))
                Case 12
                    Print(1, Chr(27) & "j" & Chr(216) & Chr(27) & "j" & Chr(216) & Chr(27) & "j" & Chr(0))
                Case 13
                    Print(1, Chr(27) & "j" & Chr(216) & Chr(27) & "j" & Chr(216) & Chr(27) & "j" & "$")
                Case 14
                    Print(1, Chr(27) & "j" & Chr(216) & Chr(27) & "j" & Chr(216) & Chr(27) & "j" & "H")
                Case 15
                    Print(1, Chr(27) & "j" & Chr(216) & Chr(27) & "j" & Chr(216) & Chr(27) & "j" & "l")
                Case 16
                    Print(1, Chr(27) & "j" & Chr(216) & Chr(27) & "j" & Chr(216) & Chr(27) & "j" & Chr(144))
                Case 17
                    Print(1, Chr(27) & "j" & Chr(216) & Chr(27) & "j" & Chr(216) & Chr(27) & "j" & Chr(180))
                Case 18
                    Print(1, Chr(27) & "j" & Chr(216) & Chr(27) & "j" & Chr(216) & Chr(27) & "j" & Chr(216) & Chr(27) & "j" & Chr(0))
                Case 19
                    Print(1, Chr(27) & "j" & Chr(216) & Chr(27) & "j" & Chr(216) & Chr(27) & "j" & Chr(216) & Chr(27) & "j" & "$")
                Case 20
                    Print(1, Chr(27) & "j" & Chr(216) & Chr(27) & "j" & Chr(216) & Chr(27) & "j" & Chr(216) & Chr(27) & "j" & "H")
                Case 21
                    Print(1, Chr(27) & "j" & Chr(216) & Chr(27) & "j" & Chr(216) & Chr(27) & "j" & Chr(216) & Chr(27) & "j" & "l")
                Case 22
                    Print(1, Chr(27) & "j" & Chr(216) & Chr(27) & "j" & Chr(216) & Chr(27) & "j" & Chr(216) & Chr(27) & "j" & Chr(144))
                Case 23
                    Print(1, Chr(27) & "j" & Chr(216) & Chr(27) & "j" & Chr(216) & Chr(27) & "j" & Chr(216) & Chr(27) & "j" & Chr(180))
            End Select


        End If

    End Sub

    Public Function CompanyHeadDosGeneral4Half()
        Dim mstr, msg, Mcap, I

        ' Assigning to a 25-character fixed string pads short text with spaces and cuts long text,
        ' so the right-hand column never runs past 25 characters.
        Dim tele1 As FixedLengthString = New FixedLengthString(25)

        Print(1, Chr(18))
        Print(1, Chr(14))


        ' The company name is centred in 40 characters and printed on its own row.
        msg = AlignCentre(LTrim(RTrim(Mytable1000.Fields("name").Value)), 40)
        PrintLine(1, TAB(1), msg)
        I = I + 1

        Print(1, Chr(18)) 'condensed mode end on

        If Len(LTrim(RTrim(Mytable1000.Fields("bstno").Value))) > 0 Then
            ' The number is cut to 20 characters so it ends before the address that starts at
            ' column 21 on the same row.
            Print(1, TAB(1), Mid(LTrim(RTrim(Mytable1000.Fields("bstno").Value)), 1, 20))
        End If

        Print(1, Chr(18)) 'condensed mode end on

        If Len(LTrim(RTrim(Mytable1000.Fields("address1").Value))) > 0 Then
            msg = AlignCentre(LTrim(RTrim(Mytable1000.Fields("address1").Value)), 40)
            Print(1, TAB(21), msg)
        End If
        msg = ""
        If Len(LTrim(RTrim(Mytable1000.Fields("phone1").Value))) > 0 Then
            msg = LTrim(RTrim(Mytable1000.Fields("phone1").Value))
        End If
        If Len(LTrim(RTrim(Mytable1000.Fields("phone2").Value))) > 0 Then
            ' The two phone numbers are joined with no separator between them.
            msg = msg + LTrim(RTrim(Mytable1000.Fields("phone2").Value))
        End If

        ' Example: if the two numbers together are 30 characters long, only the first 25 are
        ' printed.
        tele1.Value = msg
        Print(1, Chr(15))
        PrintLine(1, TAB(68), tele1.Value)
        Print(1, Chr(18))
        I = I + 1
        msg = ""
        If Len(LTrim(RTrim(Mytable1000.Fields("cstno").Value))) > 0 Then Print(1, TAB(1), Mid(LTrim(RTrim(Mytable1000.Fields("cstno").Value)), 1, 20))

        Dim k

        k = 0
        Print(1, Chr(18))
        ' When address2 is present it takes the middle of this row, and nature is printed later by
        ' the k = 0 branch. k = 1 records that nature is already printed.
        If Len(LTrim(RTrim(Mytable1000.Fields("address2").Value))) > 0 Then
            msg = AlignCentre(LTrim(RTrim(Mytable1000.Fields("address2").Value)), 40)
            Print(1, TAB(21), msg)
            I = I + 1
        ElseIf Len(LTrim(RTrim(Mytable1000.Fields("nature").Value))) > 0 Then

            msg = msg + LTrim(RTrim(Mytable1000.Fields("nature").Value))

            msg = AlignCentre(LTrim(RTrim(Mytable1000.Fields("nature").Value)), 40)
            Print(1, TAB(21), msg)
            I = I + 1
            k = 1
        End If

        If Len(LTrim(RTrim(Mytable1000.Fields("dlno").Value))) > 0 Then

            ' The dlno value closes the second row at column 68. When dlno is empty, PrintLine is
            ' not called here and the row stays open.
            Mcap = Mid(LTrim(RTrim(Mytable1000.Fields("dlno").Value)), 1, 25)
            tele1.Value = Mcap
            Print(1, Chr(15))
            PrintLine(1, TAB(68), tele1.Value)

        End If

        ' This prints nature only when address2 used the earlier slot, so nature appears at most
        ' once.
        If k = 0 Then
            Print(1, Chr(18))
            If Len(LTrim(RTrim(Mytable1000.Fields("nature").Value))) > 0 Then

                msg = msg + LTrim(RTrim(Mytable1000.Fields("nature").Value))

                msg = AlignCentre(LTrim(RTrim(Mytable1000.Fields("nature").Value)), 40)
                Print(1, TAB(21), msg)
                I = I + 1
                k = 1
            End If
        End If

        Dim mytable1112 As New Recordset
        ' A static cursor is opened so that RecordCount is known and MoveFirst can be called when
        ' rows exist.
        mytable1112.Open("select party.prefby from party where accounttype=2 order by prefby", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        If mytable1112.RecordCount > 0 Then mytable1112.MoveFirst()
        ' The line starts with "**", names are joined with "*", and one more "*" is added at the
        ' end.
        mstr = "**"

        Dim S
        S = 1

        Print(1, TAB(1), Chr(15)) 'condensed mode on
        Do While mytable1112.EOF = False

            ' When adding the next name would push the line past 135 characters, the current line
            ' is centred and printed first. The new line then starts empty, not with "**".
            If Len(mstr) + Len(LTrim(RTrim(mytable1112.Fields("prefby").Value))) > 135 Then
                S = (135 - Len(LTrim(RTrim(mstr)))) / 2
                PrintLine(1, TAB(S), mstr)
                I = I + 1
                mstr = ""
            End If

            If Len(LTrim(RTrim(mytable1112.Fields("prefby").Value))) > 0 Then
                mstr = mstr + LTrim(RTrim(mytable1112.Fields("prefby").Value))
                mstr = mstr + "*"
            End If

            mytable1112.MoveNext()
        Loop
        mytable1112.Close()

        mstr = mstr + "*"

        ' The line is centred in 135 columns. With no party rows the line is "***", so S = (135 -
        ' 3) / 2 = 66.
        S = (135 - Len(LTrim(RTrim(mstr)))) / 2
        PrintLine(1, TAB(S), mstr)

        I = I + 1
        mstr = ""

        ' The return value is the number of increments made to I, not an exact count of printed
        ' lines.
        Return I
    End Function

End Module
