' Builds fixed-width printer output for a purchase document and reads one value out of a delimited
' string. The header routine writes to file number 1, which the caller must already have open, and
' takes its layout switches from the current records of Mytable900 and Mytable1000. TextStyle pads
' text with AlignLeft, AlignRight or AlignCentre, then wraps it in ESC printer codes chosen by a
' style code. Styled strings from TextStyle can be placed in the tval cells that the header
' prints.
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports Microsoft.VisualBasic.Compatibility

Partial Module pmsModDos2

    Public Function PurchasePrintDosGeneral4444HalfPageHead(ByRef Tabs() As Short, ByRef tval() As String) As Short
        On Error Resume Next
        Dim po As Object
        Dim ct As Object
        Dim TbsLen As Object
        Dim TbsPos As Object
        Dim prefixVal As Object
        Dim suffixVal As Object
        Dim prefx As VB6.FixedLengthString = New VB6.FixedLengthString(7)
        Dim suffx As VB6.FixedLengthString = New VB6.FixedLengthString(8)
        Dim campo As VB6.FixedLengthString = New VB6.FixedLengthString(5)
        Dim leftt As VB6.FixedLengthString = New VB6.FixedLengthString(11)
        Dim middlt As VB6.FixedLengthString = New VB6.FixedLengthString(11)
        prefixVal = Mytable1000.Fields("prefix").Value
        suffixVal = Mytable1000.Fields("suffix").Value
        ' Sends ESC ! 0 first so the dashed rule starts in the base print mode, whatever an
        ' earlier TextStyle call left set.
        Print(1, TAB(1), Chr(27) & Chr(33) & Chr(0))
        Print(1, New String("-", CInt(Mytable900.Fields("prodlinesize").Value)))
        ' When page2 is on, a second copy of each row is printed beside the first, shifted right
        ' by the page2posline column for rules and by page2pos for cells.
        If Mytable900.Fields("page2").Value = True Then
            TbsLen = Mytable900.Fields("page2posline").Value
            Print(1, TAB(TbsLen), New String("-", CInt(Mytable900.Fields("prodlinesize").Value)))
        End If
        ' ct is an untyped Object that starts empty and is only ever incremented, at this line and
        ' two later ones, so the function returns 3.
        ct = ct + 1
        Call PrintStyle()
        ' Starts at index 1, so Tabs(0) and tval(0) are never printed. A Tabs entry of zero or
        ' less hides that column. Tabs and tval are read with the same index.
        For po = 1 To UBound(Tabs)
            If Tabs(po) > 0 Then
                ' With hline on, each cell is prefixed with a bar, and one closing bar is printed
                ' after the last cell.
                If Mytable900.Fields("hline").Value = False Then
                    Print(1, TAB(Tabs(po)), tval(po))
                Else
                    Print(1, TAB(Tabs(po)), "|" & tval(po))
                End If
            End If
        Next po

        If Mytable900.Fields("hline").Value = False Then

        Else
            Print(1, "|")
        End If
        If Mytable900.Fields("page2").Value = True Then
            TbsPos = Mytable900.Fields("page2pos").Value

            ' Repeats the first loop for the side copy by adding page2pos to each tab stop. For
            ' example, page2pos 70 and a tab of 5 print the cell at column 75.
            For po = 1 To UBound(Tabs)
                If Tabs(po) > 0 Then
                    If Mytable900.Fields("hline").Value = False Then
                        'mid/add part
                        Print(1, TAB(CShort(TbsPos + Tabs(po))), tval(po))
                    Else
                        Print(1, TAB(CShort(TbsPos + Tabs(po))), "|" & tval(po))
                    End If
                End If
            Next po

            If Mytable900.Fields("hline").Value = False Then

            Else
                Print(1, "|")
            End If
        End If
        ct = ct + 1
        ' Closes the header with the same reset and rule as its top.
        Print(1, TAB(1), Chr(27) & Chr(33) & Chr(0))
        Print(1, New String("-", CInt(Mytable900.Fields("prodlinesize").Value)))
        If Mytable900.Fields("page2").Value = True Then
            TbsLen = Mytable900.Fields("page2posline").Value
            Print(1, TAB(CShort(TbsLen)), New String("-", CInt(Mytable900.Fields("prodlinesize").Value)))
        End If
        ct = ct + 1
        PurchasePrintDosGeneral4444HalfPageHead = ct  '  AND return total lines PRINTED
    End Function

    Public Function RG_ReturnGstTaxAmt(ByVal txtfld As String)
        Dim strarr() As String
        Dim amt As Double = 0

        ' An empty string returns 0. A non-empty string must contain "|PMS|", because element 1 of
        ' the split is read.
        If txtfld <> "" Then
            strarr = Split(txtfld, "|PMS|")
            ' Val reads the leading number of the second field. For example, "x|PMS|12.5" returns
            ' 12.5, and a second field with no leading digits gives 0.
            amt = Val(strarr(1))
        End If
        Return amt
    End Function

    Public Function AlignRight(ByRef TXT As String, ByRef within As Short)
        Dim ln As Object
        Dim spaces As Object
        ' The width is measured on trimmed text, so surrounding spaces do not count toward the
        ' padding.
        ln = Len(LTrim(RTrim(TXT)))
        spaces = within - ln
        ' For example, "42" within 6 gets 4 leading spaces. Text as long as the width or longer is
        ' returned as is and is not cut.
        If spaces > 0 Then
            AlignRight = Space(spaces) & TXT
        Else
            AlignRight = TXT
        End If
    End Function

    ''' <summary>
    ''' d4 is the field width passed to the alignment helper. d3 is a style code made of a mode
    ''' letter and an alignment letter, and it is uppercased, so "bl" acts like "BL".
    ''' </summary>
    Public Function TextStyle(ByRef tx As String, ByRef d3 As Object, ByRef d4 As Short) As Object
        ' Errors are skipped, so a failing alignment call can leave the result empty rather than
        ' raising.
        On Error Resume Next
        Dim prnstr As Object
        Dim overprnstr As Object
        Dim TXT As String
        TXT = tx
        Select Case UCase(d3)
            Case "BL" ' BOLD LEFT
                prnstr = AlignLeft(TXT, d4)
                ' Each styled case puts a mode prefix before the padded text and ends with ESC !
                ' 0, so text printed after it returns to the base mode.
                TextStyle = Chr(27) & Chr(33) & Chr(8) + prnstr + Chr(27) + Chr(33) + Chr(0)
            Case "BR" ' BOLD RIGHT
                prnstr = AlignRight(TXT, d4)
                TextStyle = Chr(27) & Chr(33) & Chr(8) + prnstr + Chr(27) + Chr(33) + Chr(0)
            Case "BC" ' BOLD CENTER
                prnstr = AlignCentre(TXT, d4)
                TextStyle = Chr(27) & Chr(33) & Chr(8) + prnstr + Chr(27) + Chr(33) + Chr(0)
            Case "DL" ' Double width LEFT
                prnstr = AlignLeft(TXT, d4)
                TextStyle = Chr(27) & Chr(33) & Chr(32) + prnstr + Chr(27) + Chr(33) + Chr(0)
            Case "DR" ' Double width RIGHT
                prnstr = AlignRight(TXT, d4)
                TextStyle = Chr(27) & Chr(33) & Chr(32) + prnstr + Chr(27) + Chr(33) + Chr(0)
            Case "DC" ' Double width CENTER
                prnstr = AlignCentre(TXT, d4)
                TextStyle = Chr(27) & Chr(33) & Chr(32) + prnstr + Chr(27) + Chr(33) + Chr(0)
            Case "DBL" ' Double width BOLD LEFT
                prnstr = AlignLeft(TXT, d4)
                ' The double-width bold cases also turn ESC W on before the text and off after it,
                ' before the final reset.
                TextStyle = Chr(27) & Chr(33) & Chr(8) & Chr(27) & Chr(87) & Chr(49) + prnstr + Chr(27) + Chr(87) + Chr(48) + Chr(27) + Chr(33) + Chr(0)
            Case "DBC" ' Double width BOLD CENTER
                prnstr = AlignCentre(TXT, d4)
                TextStyle = Chr(27) & Chr(33) & Chr(8) & Chr(27) & Chr(87) & Chr(49) + prnstr + Chr(27) + Chr(87) + Chr(48) + Chr(27) + Chr(33) + Chr(0)
            Case "DBR" ' Double width BOLD RIGHT
                prnstr = AlignRight(TXT, d4)
                TextStyle = Chr(27) & Chr(33) & Chr(8) & Chr(27) & Chr(87) & Chr(49) + prnstr + Chr(27) + Chr(87) + Chr(48) + Chr(27) + Chr(33) + Chr(0)
            Case "CL" 'compressed LEFT
                prnstr = AlignLeft(TXT, d4)
                TextStyle = Chr(27) & Chr(33) & Chr(4) + prnstr + Chr(27) + Chr(33) + Chr(0)
            Case "CR" 'compressed RIGHT
                prnstr = AlignRight(TXT, d4)
                TextStyle = Chr(27) & Chr(33) & Chr(4) + prnstr + Chr(27) + Chr(33) + Chr(0)
            Case "CC" 'compressed CENTER
                prnstr = AlignCentre(TXT, d4)
                TextStyle = Chr(27) & Chr(33) & Chr(4) + prnstr + Chr(27) + Chr(33) + Chr(0)
            Case "NL" 'Normal LEFT
                prnstr = AlignLeft(TXT, d4)
                TextStyle = Chr(27) & Chr(33) & Chr(0) + prnstr + Chr(27) + Chr(33) + Chr(0)
            Case "NR" 'Normal RIGHT
                prnstr = AlignRight(TXT, d4)
                TextStyle = Chr(27) & Chr(33) & Chr(0) + prnstr + Chr(27) + Chr(33) + Chr(0)
            Case "NC" 'Normal CENTER
                prnstr = AlignCentre(TXT, d4)
                TextStyle = Chr(27) & Chr(33) & Chr(0) + prnstr + Chr(27) + Chr(33) + Chr(0)
            Case "NUL" 'Normal underlined LEFT
                prnstr = AlignLeft(TXT, d4)
                ' The underlined cases turn ESC - on before the text and off after it, inside the
                ' ESC ! 0 reset.
                TextStyle = Chr(27) & Chr(33) & Chr(0) & Chr(27) & Chr(45) & Chr(1) + prnstr + Chr(27) + Chr(45) + Chr(0) + Chr(27) + Chr(33) + Chr(0)
            Case "NUR" 'Normal underlined RIGHT
                prnstr = AlignRight(TXT, d4)
                TextStyle = Chr(27) & Chr(33) & Chr(0) & Chr(27) & Chr(45) & Chr(1) + prnstr + Chr(27) + Chr(45) + Chr(0) + Chr(27) + Chr(33) + Chr(0)
            Case "NUC" 'Normal underlined_Center
                prnstr = AlignCentre(TXT, d4)
                TextStyle = Chr(27) & Chr(33) & Chr(0) & Chr(27) & Chr(45) & Chr(1) + prnstr + Chr(27) + Chr(45) + Chr(0) + Chr(27) + Chr(33) + Chr(0)
            ' NLU, NRU and NCU match but assign nothing, so they return Nothing, as does any code
            ' not listed.
            Case "NLU" 'Normal left underlined
            Case "NRU"
            Case "NCU"
                'Do not recognized
            Case "ML" 'Master Line LEFT
                prnstr = AlignLeft(TXT, d4)
                TextStyle = Chr(27) & Chr(33) & Chr(1) + prnstr + Chr(27) + Chr(33) + Chr(0)
            Case "MR" 'Master Line RIGHT
                prnstr = AlignRight(TXT, d4)
                TextStyle = Chr(27) & Chr(33) & Chr(1) + prnstr + Chr(27) + Chr(33) + Chr(0)
            Case "MC" 'Master Line CENTER
                prnstr = AlignCentre(TXT, d4)
                TextStyle = Chr(27) & Chr(33) & Chr(1) + prnstr + Chr(27) + Chr(33) + Chr(0)
            Case "MBL" 'Same as Master Line Bold LEFT
                prnstr = AlignLeft(TXT, d4)
                ' MBL adds ESC E before the text and ESC F after it, on top of the ESC ! 1 mode
                ' used by the other M codes.
                TextStyle = Chr(27) & Chr(33) & Chr(1) & Chr(27) & Chr(69) + prnstr + Chr(27) + Chr(70) + Chr(27) + Chr(33) + Chr(0)
            Case "VBCR" 'Value Center Right For Transfer
                ' VBCR returns the text unpadded and without any printer codes.
                TextStyle = TXT


        End Select
    End Function

End Module
