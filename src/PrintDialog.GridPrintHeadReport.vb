' Prints a company letterhead and a report title to the already open output file number 1, for a
' report printed on either a narrow or a wide page. CompanyHeadDosGeneralReport reads the company
' row through the shared recordset PmsModDos1.Mytable1000 and writes the name, nature, address and
' registration/phone details, each centred in its column width. GridPrintHeadReport then writes
' the caption of the caller's Label3, centred, and splits it over two rows when it is too long.
' Both functions return how many header rows they counted, and PrintSize = 1 selects the narrow
' widths. Neither function opens or closes file 1, so the caller must open it first.
Imports ADODB
Partial Friend Class PrintDialog
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Builds the company heading from a fresh "select * from company" query and returns a row
    ''' count. It counts 4 rows, or 5 when the nature field is non-blank. PrintSize 1 centres the
    ''' name in 40 columns and the other lines in 80. Any other PrintSize value uses 68 and 136.
    ''' </summary>
    Public Function CompanyHeadDosGeneralReport(ByVal PrintSize) As Object
        ' A failed query or field read is skipped rather than raised. The counter still advances
        ' after such a failure, so the returned count reflects the steps taken, not what actually
        ' reached the printer.
        On Error Resume Next
        Dim lineWidthTab As Object
        Dim Spaces As Object
        Dim PrnHead As String
        CompanyHeadDosGeneralReport = 0
        ' The recordset is shared and left open when this function ends, so each call closes it
        ' first (state 1 means open) before reopening it with the new query.
        If PmsModDos1.Mytable1000.State = 1 Then
            PmsModDos1.Mytable1000.Close()
        End If
        ' Fields are read from the current record, which right after Open is the first row
        ' returned.
        PmsModDos1.Mytable1000.Open("select * from company", asModSaleInvoicePrint.GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified, -1)
        If PrintSize = 1 Then
            'with width 40
            lineWidthTab = 40
            PrnHead = PmsModDos1.Mytable1000.Fields.Item("name").Value
            PrnHead = LTrim(RTrim(PrnHead))
            Spaces = Len(PrnHead)
            ' A name longer than the width is cut to that width. The centring below still uses
            ' Spaces, which holds the length measured before this cut.
            If Spaces > lineWidthTab Then
                PrnHead = LTrim(RTrim(Mid(PrnHead, 1, lineWidthTab)))
            End If
            ' For example, an 11-character name gives (40 - 11) / 2 = 14.5. Tab receives this as a
            ' whole column number, so the name starts about 14 columns in.
            lineWidthTab = (40 - Spaces) / 2
            Print(1, Chr(18), " ")
            ' The counter goes up once for this leading row and once for the name, so the name
            ' block counts as 2.
            CompanyHeadDosGeneralReport = CompanyHeadDosGeneralReport + 1
            ' This control character is written just before the name, and the name alone uses the
            ' narrower width.
            Print(1, Chr(14))
            Print(1, Tab(lineWidthTab), PrnHead)
            CompanyHeadDosGeneralReport = CompanyHeadDosGeneralReport + 1
            PrnHead = ""
            lineWidthTab = 80
            PrnHead = PmsModDos1.Mytable1000.Fields.Item("nature").Value
            PrnHead = LTrim(RTrim(PrnHead))
            Spaces = Len(PrnHead)
            If Spaces > lineWidthTab Then
                PrnHead = Mid(PrnHead, 1, lineWidthTab)
            End If
            lineWidthTab = (80 - Spaces) / 2
            ' A blank nature is neither printed nor counted, which is the only case where the
            ' total drops to 4.
            If Len(LTrim(RTrim(PrnHead))) > 0 Then
                Print(1, Chr(18))
                Print(1, Tab(lineWidthTab), PrnHead)
                CompanyHeadDosGeneralReport = CompanyHeadDosGeneralReport + 1
            End If
            PrnHead = ""
            lineWidthTab = 80
            ' address1 is used untrimmed, and address2, city and pincode are appended only when
            ' non-blank. The final trim removes the outer spaces of the joined string.
            PrnHead = PmsModDos1.Mytable1000.Fields.Item("address1").Value
            ' The address parts are joined with a space between them.
            If Len(LTrim(RTrim(PmsModDos1.Mytable1000.Fields.Item("address2").Value))) > 0 Then
                PrnHead = PrnHead & " " & LTrim(RTrim(PmsModDos1.Mytable1000.Fields.Item("address2").Value))
            End If
            If Len(LTrim(RTrim(PmsModDos1.Mytable1000.Fields.Item("city").Value))) > 0 Then
                PrnHead = PrnHead & " " & LTrim(RTrim(PmsModDos1.Mytable1000.Fields.Item("city").Value))
            End If
            If Len(LTrim(RTrim(PmsModDos1.Mytable1000.Fields.Item("pincode").Value))) > 0 Then
                PrnHead = PrnHead & " " & LTrim(RTrim(PmsModDos1.Mytable1000.Fields.Item("pincode").Value))
            End If
            PrnHead = LTrim(RTrim(PrnHead))
            Spaces = Len(PrnHead)
            If Spaces > lineWidthTab Then
                PrnHead = LTrim(RTrim(Mid(PrnHead, 1, lineWidthTab)))
            End If
            lineWidthTab = (80 - Spaces) / 2
            Print(1, Chr(18))
            Print(1, Tab(lineWidthTab), PrnHead)
            CompanyHeadDosGeneralReport = CompanyHeadDosGeneralReport + 1
            PrnHead = ""
            lineWidthTab = 80
            PrnHead = ""
            ' The three numbers are joined with three spaces after bstno and after cstno, whether
            ' or not each is present. So bstno "B1", a blank cstno and dlno "D9" give "B1
            ' D9", with six spaces between them. A blank bstno leaves only leading spaces, which
            ' the later trim removes.
            If Len(LTrim(RTrim(PmsModDos1.Mytable1000.Fields.Item("bstno").Value))) > 0 Then
                PrnHead = PrnHead & LTrim(RTrim(PmsModDos1.Mytable1000.Fields.Item("bstno").Value))
            End If
            PrnHead = PrnHead & Space(3)
            If Len(LTrim(RTrim(PmsModDos1.Mytable1000.Fields.Item("cstno").Value))) > 0 Then
                PrnHead = PrnHead & LTrim(RTrim(PmsModDos1.Mytable1000.Fields.Item("cstno").Value))
            End If
            PrnHead = PrnHead & Space(3)
            If Len(LTrim(RTrim(PmsModDos1.Mytable1000.Fields.Item("dlno").Value))) > 0 Then
                PrnHead = PrnHead & LTrim(RTrim(PmsModDos1.Mytable1000.Fields.Item("dlno").Value))
            End If
            ' phone2 and phone3 are added, comma-separated, only when phone1 is present. With
            ' phone1 "111" and phone2 "222" the line ends "   111,222".
            If Len(LTrim(RTrim(PmsModDos1.Mytable1000.Fields.Item("phone1").Value))) > 0 Then
                PrnHead = PrnHead & Space(3)
                PrnHead = PrnHead & LTrim(RTrim(PmsModDos1.Mytable1000.Fields.Item("phone1").Value))
                If Len(LTrim(RTrim(PmsModDos1.Mytable1000.Fields.Item("phone2").Value))) > 0 Then
                    PrnHead = PrnHead & "," & LTrim(RTrim(PmsModDos1.Mytable1000.Fields.Item("phone2").Value))
                End If
                If Len(LTrim(RTrim(PmsModDos1.Mytable1000.Fields.Item("phone3").Value))) > 0 Then
                    PrnHead = PrnHead & "," & LTrim(RTrim(PmsModDos1.Mytable1000.Fields.Item("phone3").Value))
                End If
            End If
            PrnHead = LTrim(RTrim(PrnHead))
            Spaces = Len(PrnHead)
            If Spaces > lineWidthTab Then
                PrnHead = LTrim(RTrim(Mid(PrnHead, 1, lineWidthTab)))
            End If
            lineWidthTab = (80 - Spaces) / 2
            Print(1, Chr(18))
            Print(1, Tab(lineWidthTab), PrnHead)
            CompanyHeadDosGeneralReport = CompanyHeadDosGeneralReport + 1
        Else
            ' This is the wide-page layout, with the same fields and order as above. Only the
            ' widths change: 68 for the name and 136 for the other lines.
            lineWidthTab = 68
            PrnHead = PmsModDos1.Mytable1000.Fields.Item("name").Value
            PrnHead = LTrim(RTrim(PrnHead))
            Spaces = Len(PrnHead)
            If Spaces > lineWidthTab Then
                PrnHead = LTrim(RTrim(Mid(PrnHead, 1, lineWidthTab)))
            End If
            lineWidthTab = (68 - Spaces) / 2
            Print(1, Chr(18), " ")
            CompanyHeadDosGeneralReport = CompanyHeadDosGeneralReport + 1
            Print(1, Chr(14))
            Print(1, Tab(lineWidthTab), PrnHead)
            CompanyHeadDosGeneralReport = CompanyHeadDosGeneralReport + 1
            PrnHead = ""
            lineWidthTab = 136
            PrnHead = PmsModDos1.Mytable1000.Fields.Item("nature").Value
            PrnHead = LTrim(RTrim(PrnHead))
            Spaces = Len(PrnHead)
            If Spaces > lineWidthTab Then
                ' Unlike the other lines, the nature is cut without a trim. Its blank check below
                ' trims on its own.
                PrnHead = Mid(PrnHead, 1, lineWidthTab)
            End If
            lineWidthTab = (136 - Spaces) / 2
            If Len(LTrim(RTrim(PrnHead))) > 0 Then
                Print(1, Chr(18))
                Print(1, Tab(lineWidthTab), PrnHead)
                CompanyHeadDosGeneralReport = CompanyHeadDosGeneralReport + 1
            End If
            PrnHead = ""
            lineWidthTab = 136
            PrnHead = PmsModDos1.Mytable1000.Fields.Item("address1").Value
            If Len(LTrim(RTrim(PmsModDos1.Mytable1000.Fields.Item("address2").Value))) > 0 Then
                PrnHead = PrnHead & " " & LTrim(RTrim(PmsModDos1.Mytable1000.Fields.Item("address2").Value))
            End If
            If Len(LTrim(RTrim(PmsModDos1.Mytable1000.Fields.Item("city").Value))) > 0 Then
                PrnHead = PrnHead & " " & LTrim(RTrim(PmsModDos1.Mytable1000.Fields.Item("city").Value))
            End If
            If Len(LTrim(RTrim(PmsModDos1.Mytable1000.Fields.Item("pincode").Value))) > 0 Then
                PrnHead = PrnHead & " " & LTrim(RTrim(PmsModDos1.Mytable1000.Fields.Item("pincode").Value))
            End If
            PrnHead = LTrim(RTrim(PrnHead))
            Spaces = Len(PrnHead)
            If Spaces > lineWidthTab Then
                PrnHead = LTrim(RTrim(Mid(PrnHead, 1, lineWidthTab)))
            End If
            lineWidthTab = (136 - Spaces) / 2
            Print(1, Chr(18))
            Print(1, Tab(lineWidthTab), PrnHead)
            CompanyHeadDosGeneralReport = CompanyHeadDosGeneralReport + 1
            PrnHead = ""
            lineWidthTab = 136
            PrnHead = ""
            If Len(LTrim(RTrim(PmsModDos1.Mytable1000.Fields.Item("bstno").Value))) > 0 Then
                PrnHead = PrnHead & LTrim(RTrim(PmsModDos1.Mytable1000.Fields.Item("bstno").Value))
            End If
            PrnHead = PrnHead & Space(3)
            If Len(LTrim(RTrim(PmsModDos1.Mytable1000.Fields.Item("cstno").Value))) > 0 Then
                PrnHead = PrnHead & LTrim(RTrim(PmsModDos1.Mytable1000.Fields.Item("cstno").Value))
            End If
            PrnHead = PrnHead & Space(3)
            If Len(LTrim(RTrim(PmsModDos1.Mytable1000.Fields.Item("dlno").Value))) > 0 Then
                PrnHead = PrnHead & LTrim(RTrim(PmsModDos1.Mytable1000.Fields.Item("dlno").Value))
            End If
            If Len(LTrim(RTrim(PmsModDos1.Mytable1000.Fields.Item("phone1").Value))) > 0 Then
                PrnHead = PrnHead & Space(3)
                PrnHead = PrnHead & LTrim(RTrim(PmsModDos1.Mytable1000.Fields.Item("phone1").Value))
                If Len(LTrim(RTrim(PmsModDos1.Mytable1000.Fields.Item("phone2").Value))) > 0 Then
                    PrnHead = PrnHead & "," & LTrim(RTrim(PmsModDos1.Mytable1000.Fields.Item("phone2").Value))
                End If
                If Len(LTrim(RTrim(PmsModDos1.Mytable1000.Fields.Item("phone3").Value))) > 0 Then
                    PrnHead = PrnHead & "," & LTrim(RTrim(PmsModDos1.Mytable1000.Fields.Item("phone3").Value))
                End If
            End If
            PrnHead = LTrim(RTrim(PrnHead))
            Spaces = Len(PrnHead)
            If Spaces > lineWidthTab Then
                PrnHead = LTrim(RTrim(Mid(PrnHead, 1, lineWidthTab)))
            End If
            lineWidthTab = (136 - Spaces) / 2
            Print(1, Chr(18))
            Print(1, Tab(lineWidthTab), PrnHead)
            CompanyHeadDosGeneralReport = CompanyHeadDosGeneralReport + 1
        End If
    End Function
    ''' <summary>
    ''' Prints the caption of target.Label3 as the report title and returns the number of rows used:
    ''' 0 for an empty caption, 1 when it fits, and 2 when it is split. target is late-bound, so it
    ''' must expose Label3.Caption at run time. The available title width is 70 columns when
    ''' PrintSize is 1 and 120 otherwise.
    ''' </summary>
    Public Function GridPrintHeadReport(ByVal target, ByVal PrintSize) As Object
        On Error Resume Next
        Dim PrnLine As String
        Dim PrnLenLine As Object
        Dim Spaces As Object
        Dim PrnCentreLine As String
        Dim RowCount As Object
        ' This control character goes out before any title text and is not counted in RowCount.
        Print(1, Chr(18))
        PrnLine = LTrim(RTrim(target.Label3.Caption))
        RowCount = 0
        'line1
        If PrintSize = 1 Then
            If Len(PrnLine) > 0 Then
                ' A title longer than 70 characters is split. Its first 69 characters are centred
                ' with AlignCentre and followed by "-", and the rest starts at character 70. A
                ' 100-character title therefore prints 69 characters plus "-", then the remaining
                ' 31 characters on the second row.
                If Len(PrnLine) > 70 Then
                    PrnCentreLine = Mid(PrnLine, 1, 69)
                    PrnLenLine = AlignCentre(PrnCentreLine, 70) + "-"
                    ' Mid with no length takes everything from position 70 onward. The second row
                    ' is never split further, however long it is.
                    PrnCentreLine = Mid(PrnLine, 70)
                    Spaces = AlignCentre(PrnCentreLine, 70)
                    Print(1, Tab(1), Chr(14))
                    ' On the first of the two rows, Chr(18) is appended after the text.
                    Print(1, Chr(15) & PrnLenLine & Chr(18))
                    RowCount = RowCount + 1
                    Print(1, Tab(1), Chr(14))
                    Print(1, Chr(15) & Spaces)
                    RowCount = RowCount + 1
                Else
                    ' A title of 70 characters or fewer is centred in one row through AlignCentre
                    ' and counted once.
                    PrnLenLine = AlignCentre(PrnLine, 70)
                    Print(1, Chr(14))
                    Print(1, Chr(15) & PrnLenLine)
                    RowCount = RowCount + 1
                End If
            End If
        Else
            If Len(PrnLine) > 0 Then
                ' This wide layout applies the same split rule at 120 characters: the first 119
                ' characters plus "-", then the remainder from character 120.
                If Len(PrnLine) > 120 Then
                    PrnCentreLine = Mid(PrnLine, 1, 119)
                    PrnLenLine = AlignCentre(PrnCentreLine, 120) + "-"
                    PrnCentreLine = Mid(PrnLine, 120)
                    Spaces = AlignCentre(PrnCentreLine, 120)
                    Print(1, Tab(1), Chr(14))
                    Print(1, Chr(15) & PrnLenLine & Chr(18))
                    RowCount = RowCount + 1
                    Print(1, Tab(1), Chr(14))
                    Print(1, Chr(15) & Spaces)
                    RowCount = RowCount + 1
                Else
                    PrnLenLine = AlignCentre(PrnLine, 120)
                    Print(1, Tab(1), Chr(14))
                    Print(1, Chr(15) & PrnLenLine)
                    RowCount = RowCount + 1
                End If
            End If
        End If
        ' Returns RowCount for the caller, which is 0 when Label3's caption is empty or only
        ' spaces.
        GridPrintHeadReport = RowCount
    End Function


    Private Sub CheckDefaultPrint_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CheckDefaultPrint.CheckedChanged

    End Sub

    Private Sub RdBtnSpaceOne_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles RdBtnSpaceOne.CheckedChanged

    End Sub

    ''' <summary>
    ''' When the first spacing option is chosen, ComboBox2 is set to "1" and the option is
    ''' highlighted cyan. The other two options are reset to white, so only one option appears
    ''' selected.
    ''' </summary>
    Private Sub RdBtnSpaceOne_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles RdBtnSpaceOne.Click
        On Error Resume Next
        If RdBtnSpaceOne.Checked Then
            RdBtnSpaceOne.BackColor = System.Drawing.Color.Cyan
            ComboBox2.Text = "1"
            RdBtnSpaceSecond.BackColor = System.Drawing.Color.White
            RdBtnSpaceThird.BackColor = System.Drawing.Color.White
        End If
    End Sub
    Private Sub RdBtnSpaceSecond_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles RdBtnSpaceSecond.CheckedChanged

    End Sub

    ''' <summary>
    ''' This mirrors the first option: it sets ComboBox2 to "2", colours this option cyan and resets
    ''' the other two options to white.
    ''' </summary>
    Private Sub RdBtnSpaceSecond_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles RdBtnSpaceSecond.Click
        On Error Resume Next
        If RdBtnSpaceSecond.Checked Then
            ComboBox2.Text = "2"
            RdBtnSpaceOne.BackColor = System.Drawing.Color.White
            RdBtnSpaceSecond.BackColor = System.Drawing.Color.Cyan
            RdBtnSpaceThird.BackColor = System.Drawing.Color.White
        End If
    End Sub
    Private Sub RdBtnSpaceThird_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles RdBtnSpaceThird.CheckedChanged

    End Sub

End Class
