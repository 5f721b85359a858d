' Handles the print dialog's option buttons and numeric text boxes, and saves, restores and
' measures the set of grid columns chosen for printing. A column counts as chosen when its cell in
' row 1 has a red back color. SaveReport2 writes those column indices to the report and
' reportdetail tables, keyed by the title of the form that holds the grid, and PrintReport2 reads
' them back to recolor and reposition the columns. GetPaperSize2 sums column widths by the scope
' picked in Option3 to Option5 and maps the total to a paper-size code through Option1 or Option2.
' Every routine sets On Error Resume Next, so a failing statement is skipped and execution
' continues with the next one.
Partial Friend Class PrintDialog
	Inherits System.Windows.Forms.Form
	''' <summary>
	''' Label5 and Label16 receive the column-size text and the paper-type hint from the option
	''' handlers, and Label4 is enabled and disabled together with Text4.
	''' </summary>
	Public WithEvents Label16 As System.Windows.Forms.Label
	Public WithEvents Label5 As System.Windows.Forms.Label
	Public WithEvents Label4 As System.Windows.Forms.Label

	''' <summary>
	''' Refreshes the width labels and the page count when the sender becomes checked; Option3 to
	''' Option5 repeat exactly these steps.
	''' </summary>
	Private Sub Option2_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        On Error Resume Next
        Dim addBy, kk
        Dim tar As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid
        ' Only the checking side of the toggle acts, so the CheckedChanged raised for a button
        ' being unchecked falls through.
        If eventSender.Checked Then
            If MenuDisp = 100 Then
                addBy = 1
            ElseIf MenuDisp = 1000 Then
                addBy = 1
            ElseIf MenuDisp = 10000 Then
            ElseIf MenuDisp = 20000 Then
            End If

            ' The code from GetPaperSize picks the labels: 1 gives the 80-column text and blanks
            ' the hint, 2 gives the 136-column text with the LEDGER hint, and any other value,
            ' including an empty one left by a skipped error, gives the over-136 text with the
            ' same hint.
            kk = GetPaperSize(tar)
            If kk = 1 Then
                Label5.Text = "Print Data on 80 Col. Size"
                Label16.Text = " "
            ElseIf kk = 2 Then
                Label5.Text = "Print Data on  136 Col. Size"
                Label16.Text = "Select Paper Type LEDGER for 136 Col."
            Else
                Label5.Text = "Print Data on  > 136 Col. Size"
                Label16.Text = "Select Paper Type LEDGER for 136 Col."
            End If
            PrintPagesCount(Me)
        End If
	End Sub

	''' <summary>
	''' Same steps as Option2_CheckedChanged; Option3 to Option5 are also the print-scope choices
	''' that GetPaperSize2 reads.
	''' </summary>
	Private Sub Option3_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Option3.CheckedChanged
        On Error Resume Next
        Dim addBy, kk
        Dim tar As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid
        If eventSender.Checked Then
            If MenuDisp = 100 Then
                addBy = 1
            ElseIf MenuDisp = 1000 Then
                addBy = 1
            ElseIf MenuDisp = 10000 Then
            ElseIf MenuDisp = 20000 Then
            End If

            kk = GetPaperSize(tar)
            If kk = 1 Then
                Label5.Text = "Print Data on 80 Col. Size"
                Label16.Text = " "
            ElseIf kk = 2 Then
                Label5.Text = "Print Data on  136 Col. Size"
                Label16.Text = "Select Paper Type LEDGER for 136 Col."
            Else
                Label5.Text = "Print Data on  > 136 Col. Size"
                Label16.Text = "Select Paper Type LEDGER for 136 Col."
            End If
            PrintPagesCount(Me)
        End If
	End Sub

	Private Sub Option4_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Option4.CheckedChanged
        On Error Resume Next
        Dim addBy, kk
        Dim tar As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid
        If eventSender.Checked Then
            If MenuDisp = 100 Then
                addBy = 1
            ElseIf MenuDisp = 1000 Then
                addBy = 1
            ElseIf MenuDisp = 10000 Then
            ElseIf MenuDisp = 20000 Then
            End If

            kk = GetPaperSize(tar)
            If kk = 1 Then
                Label5.Text = "Print Data on 80 Col. Size"
                Label16.Text = " "
            ElseIf kk = 2 Then
                Label5.Text = "Print Data on  136 Col. Size"
                Label16.Text = "Select Paper Type LEDGER for 136 Col."
            Else
                Label5.Text = "Print Data on  > 136 Col. Size"
                Label16.Text = "Select Paper Type LEDGER for 136 Col."
            End If
            PrintPagesCount(Me)
        End If
	End Sub

	Private Sub Option5_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Option5.CheckedChanged
		Dim addBy, kk
		Dim tar As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid
		If eventSender.Checked Then
            ' Here On Error Resume Next is set only after the sender is found checked, so an error
            ' while reading eventSender.Checked is not suppressed.
            On Error Resume Next
            If MenuDisp = 100 Then
                addBy = 1
            ElseIf MenuDisp = 1000 Then
                addBy = 1
            ElseIf MenuDisp = 10000 Then
            ElseIf MenuDisp = 20000 Then
            End If

            kk = GetPaperSize(tar)
            If kk = 1 Then
                Label5.Text = "Print Data on 80 Col. Size"
                Label16.Text = " "
            ElseIf kk = 2 Then
                Label5.Text = "Print Data on  136 Col. Size"
                Label16.Text = "Select Paper Type LEDGER for 136 Col."
            Else
                Label5.Text = "Print Data on  > 136 Col. Size"
                Label16.Text = "Select Paper Type LEDGER for 136 Col."
            End If
            PrintPagesCount(Me)
        End If
	End Sub

	''' <summary>
	''' Checking Option6 selects Rdbtndos, enables the Text4 entry and locks Combo3 on PREVIEW, then
	''' refills the printer name and reloads the default record series.
	''' </summary>
	Private Sub Option6_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Option6.CheckedChanged
		On Error Resume Next

		If eventSender.Checked Then
			If Option6.Checked = True Then
				Rdbtndos.Checked = True
				Label4.Enabled = True
				Text4.Enabled = True
				Combo3.Enabled = False
				Combo3.Text = "PREVIEW"
			Else
				Label4.Enabled = False
				Text4.Enabled = False
			End If
			' W_PrintSel is reset before Combo4 is refilled from SetDOSnWinPrinter, with the
			' Option14 state as its first argument.
			W_PrintSel = 0
			Combo4.Text = SetDOSnWinPrinter(Option14.Checked, "", False)
			' While Frame11 is shown, a printer name made only of spaces is collapsed to an empty
			' string.
			If (LTrim(RTrim(Combo4.Text)) = "" And Frame11.Visible = True) Then Combo4.Text = ""
			' Only this handler, not Option7's, reloads through RG_LoadDefRec_No_Series.
			RG_LoadDefRec_No_Series()
		End If
	End Sub

	''' <summary>
	''' Locks Combo3 on PREVIEW like Option6, but enables Text4 only if Option6 is checked at the
	''' same time.
	''' </summary>
	Private Sub Option7_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Option7.CheckedChanged
		On Error Resume Next

		If eventSender.Checked Then
			Combo3.Enabled = False
			Combo3.Text = "PREVIEW"
			If Option6.Checked = True Then
				Label4.Enabled = True
				Text4.Enabled = True
			Else
				Label4.Enabled = False
				Text4.Enabled = False
			End If
			W_PrintSel = 0
			Combo4.Text = SetDOSnWinPrinter(Option14.Checked, "", False)
			If (LTrim(RTrim(Combo4.Text)) = "" And Frame11.Visible = True) Then Combo4.Text = ""
		End If
	End Sub

	''' <summary>
	''' Replaces the saved column selection for the grid's form title: report rows of that name and
	''' their reportdetail rows are deleted, a new report row gets the next sno, and one
	''' reportdetail row is added per red-marked column.
	''' </summary>
	Public Function SaveReport2(ByRef tar As Object) As Object
        On Error Resume Next
        Dim ksno As Object
        Dim i As Object
        Dim k
        Dim tsql, TName, Crpno
        Dim Rs2, Rs3, Rs4 As ADODB.Recordset
        Rs2 = New ADODB.Recordset
        Rs3 = New ADODB.Recordset
        Rs4 = New ADODB.Recordset
        i = 0
        Dim HfgTar As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid
        HfgTar = tar
        ' The trimmed caption of the form hosting the grid is the report key; single quotes are
        ' doubled so the name can sit inside SQL string literals.
        TName = LTrim(RTrim(HfgTar.FindForm().Text))
        Rs4.Open("select report.* from report where reportname = '" + Replace(TName, "'", "''") + "'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
        If Rs4.RecordCount > 0 Then
            Rs4.MoveFirst()
            Do While Rs4.EOF = False
                Crpno = Rs4.Fields("sno").Value
                If Rs3.State = 1 Then Rs3.Close()
                ' Detail rows of each old report are deleted one by one through the recordset
                ' before their parent row is deleted.
                Rs3.Open("select reportdetail.* from reportdetail where sno = " + LTrim(Str(Crpno)), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
                If Rs3.RecordCount > 0 Then
                    Rs3.MoveFirst()
                    Do While Rs3.EOF = False
                        Rs3.Delete()
                        Rs3.MoveNext()
                    Loop
                End If
                Rs4.Delete()
                Rs4.MoveNext()
            Loop
        End If
        ksno = 0
        ' The new sno is max(sno)+1, or 1 when the table is empty and max returns NULL; existing
        ' numbers 4 and 7 give 8.
        Rs2.Open("select max(report.sno) as mx from report ", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If Not IsDBNull(Rs2.Fields("mx").Value) Then
            ksno = Rs2.Fields("mx").Value
        Else
            ksno = 0
        End If
        ksno = ksno + 1
        ' No column list is given, so the values (sno, name, name) follow the table's own column
        ' order.
        tsql = "insert into report values (" + LTrim(Str(ksno)) & ",'" + Replace(TName, "'", "''") + "','" + Replace(TName, "'", "''") + "')"
        GlobalConnection.Execute(tsql)
        i = 0
        ' Scans row 1 of every column; each red cell becomes a detail row (sno, column index,
        ' running order i). With red at columns 2 and 5 the rows are (sno,2,0) and (sno,5,1).
        For k = 0 To HfgTar.Cols - 1
            HfgTar.Row = 1
            HfgTar.Col = k
            If HfgTar.CellBackColor.Equals(System.Drawing.Color.Red) Then
                tsql = "insert into reportdetail values (" + LTrim(Str(ksno)) + "," + LTrim(Str(k)) + "," + LTrim(Str(i)) + ")"
                GlobalConnection.Execute(tsql)
                i = i + 1
            End If
        Next k
        If Rs2.State = 1 Then Rs2.Close()
        If Rs3.State = 1 Then Rs3.Close()
        If Rs4.State = 1 Then Rs4.Close()
    End Function

	''' <summary>
	''' Restores a selection saved by SaveReport2: clears red marks in row 1, then for each report
	''' row matching the form title marks each stored column red and moves it with set_ColPosition.
	''' </summary>
	Public Function PrintReport2(ByRef tar As Object) As Object
		On Error Resume Next

        Dim i As Object
        Dim k
        Dim TName, Crpno
        Dim Rs2, Rs3 As ADODB.Recordset
        Rs2 = New ADODB.Recordset
        Rs3 = New ADODB.Recordset
        i = 0
        Dim HfgTar As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid
        HfgTar = tar
        For k = 0 To HfgTar.Cols - 1
            HfgTar.Row = 1
            HfgTar.Col = k
            If HfgTar.CellBackColor.Equals(System.Drawing.Color.Red) Then
                ' &HFFFFFF read as an OLE color is white, so marks from the current session are
                ' cleared before the stored set is applied.
                HfgTar.CellBackColor = System.Drawing.ColorTranslator.FromOle(&HFFFFFF)
            End If
        Next k
        TName = LTrim(RTrim(HfgTar.FindForm().Text))
        If Rs2.State = 1 Then Rs2.Close()
        Rs2.Open("select report.* from report where reportname = '" + Replace(TName, "'", "''") + "'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If Rs2.RecordCount > 0 Then
            Rs2.MoveFirst()
            Do While Rs2.EOF = False
                Crpno = Rs2.Fields("sno").Value
                If Rs3.State = 1 Then Rs3.Close()
                Rs3.Open("select reportdetail.* from reportdetail where sno = " + LTrim(Str(Crpno)), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If Rs3.RecordCount > 0 Then
                    Rs3.MoveFirst()
                    Do While Rs3.EOF = False
                        HfgTar.Row = 1
                        ' The stored column number both selects the cell to mark and is the column
                        ' passed to set_ColPosition, with ColumnPos as its target position.
                        HfgTar.Col = Rs3.Fields("columnno").Value
                        HfgTar.CellBackColor = System.Drawing.Color.Red
                        HfgTar.set_ColPosition(Rs3.Fields("columnno").Value, Rs3.Fields("ColumnPos").Value)
                        Rs3.MoveNext()
                    Loop
                End If
                Rs2.MoveNext()
            Loop
        End If
        If Rs2.State = 1 Then Rs2.Close()
        If Rs3.State = 1 Then Rs3.Close()

	End Function

	''' <summary>
	''' Estimates printed width by summing each counted column's ColWidth divided by 135. Option3
	''' counts every column, Option4 the fixed columns plus red-marked ones (or all columns when
	''' none is red), and Option5 the fixed columns plus red-marked ones with no fallback.
	''' </summary>
	Public Function GetPaperSize2(ByRef tar As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid) As Object
        On Error Resume Next
        ' ColWidthSum is a Short, so each running total is rounded on assignment: three columns of
        ' width 1000 add 7.41 each and give 7, 14, then 22.
        Dim ColWidthSum As Short, AnsCurColWid, FixedColSum
        Dim FixedColCount
        Dim i, j, RowSae, RowEae
        Dim Tmp, O_Print
        Dim HfgTar As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid
        HfgTar = tar
        FixedColCount = 0

        ColWidthSum = 0
        ' If none of the three is checked, O_Print stays empty, nothing is summed, and the total
        ' of 0 maps to code 1 when Option1 or Option2 is checked.
        If Option3.Checked Then
            O_Print = 1
        ElseIf Option4.Checked Then
            O_Print = 2
        ElseIf Option5.Checked Then
            O_Print = 3
        End If

        If O_Print = 1 Then
            '//To Calculate Complete FlexGrid Width
            For i = 0 To HfgTar.Cols - 1
                HfgTar.Row = 1
                HfgTar.Col = i
                AnsCurColWid = HfgTar.get_ColWidth(i) / 135
                ColWidthSum = ColWidthSum + AnsCurColWid
            Next i

        ElseIf O_Print = 2 Then
            FixedColSum = 0
            ' The width loop moves the current cell, so Row and RowSel are saved here and put back
            ' afterward to keep the user's row selection.
            RowSae = HfgTar.Row
            RowEae = HfgTar.RowSel
            For j = 0 To HfgTar.FixedCols - 1
                FixedColSum = FixedColSum + 1
                AnsCurColWid = HfgTar.get_ColWidth(j) / 135
                ColWidthSum = ColWidthSum + AnsCurColWid
            Next j
            Tmp = 0
            For i = 0 To HfgTar.Cols - 1
                HfgTar.Row = 1
                HfgTar.Col = i
                If HfgTar.CellBackColor.Equals(System.Drawing.Color.Red) Then
                    FixedColSum = FixedColSum + 1
                    AnsCurColWid = HfgTar.get_ColWidth(i) / 135
                    ColWidthSum = ColWidthSum + AnsCurColWid
                    Tmp = 1
                End If
            Next i
            ' With no red cell found, FixedColSum equals FixedCols, so this loop adds every
            ' non-fixed column to the fixed ones already counted.
            If Tmp = 0 Then
                For i = FixedColSum To HfgTar.Cols - 1
                    HfgTar.Row = 1
                    HfgTar.Col = i
                    AnsCurColWid = HfgTar.get_ColWidth(i) / 135
                    ColWidthSum = ColWidthSum + AnsCurColWid
                    Tmp = 1
                Next i
            End If
            HfgTar.Row = RowSae
            HfgTar.RowSel = RowEae
        ElseIf O_Print = 3 Then
            For j = 0 To HfgTar.FixedCols - 1
                HfgTar.Row = 0
                HfgTar.Col = j
                AnsCurColWid = HfgTar.get_ColWidth(j) / 135
                ColWidthSum = ColWidthSum + AnsCurColWid
            Next j
            For i = 0 To HfgTar.Cols - 1
                HfgTar.Row = 1
                HfgTar.Col = i
                If HfgTar.CellBackColor.Equals(System.Drawing.Color.Red) Then
                    AnsCurColWid = HfgTar.get_ColWidth(i) / 135
                    ColWidthSum = ColWidthSum + AnsCurColWid
                End If
            Next i
        End If
        FixedColCount = 0
        ' Option1 maps up to 80 to 1, above 80 up to 132 to 2, and anything larger to 3. Option2
        ' maps up to 120 to 1 and up to 190 to 2. With neither checked the result is left empty.
        If Option1.Checked = True Then
            If ColWidthSum <= 80 Then
                GetPaperSize2 = 1
            ElseIf (ColWidthSum > 80 And ColWidthSum <= 132) Then
                GetPaperSize2 = 2
            Else
                GetPaperSize2 = 3
            End If
        ElseIf Option2.Checked = True Then
            If ColWidthSum <= 120 Then
                GetPaperSize2 = 1
            ElseIf ColWidthSum > 120 And ColWidthSum <= 190 Then
                GetPaperSize2 = 2
            Else
                ' Above 190 the raw width is returned instead of a code, so a total of 250 comes
                ' back as 250.
                GetPaperSize2 = ColWidthSum
            End If
        End If
	End Function

	''' <summary>
	''' Left-aligns TXT in a field of within characters by appending spaces. The count uses the
	''' trimmed length but pads the untrimmed text, so "AB" in 5 gives "AB   " while " AB" gives "
	''' AB   ", one character longer. If the trimmed text is longer than within, Space gets a
	''' negative count and raises an error, which is skipped, and the result is left empty.
	''' </summary>
	Public Function Alignleft2(ByRef TXT As String, ByRef within As Short) As Object
		On Error Resume Next

        Dim j
        Dim toprint, lent
        lent = Len(LTrim(RTrim(TXT)))
        j = within - lent
        toprint = TXT + Space(j)
        Alignleft2 = toprint

	End Function

	''' <summary>
	''' Selecting everything on entry lets typing replace the old value.
	''' </summary>
	Private Sub Text4_Enter(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Text4.Enter
		On Error Resume Next

		Text4.SelectAll()

	End Sub
	''' <summary>
	''' A blank entry is accepted as is. Non-numeric text or a negative number cancels validation
	''' and keeps focus in the box; otherwise the text is normalized through Val, so "007" becomes
	''' "7".
	''' </summary>
	Private Sub Text4_Validating(ByVal eventSender As System.Object, ByVal eventArgs As System.ComponentModel.CancelEventArgs) Handles Text4.Validating
		' Cancel starts from the incoming value and is written back at the end, so only the checks
		' below can turn it to True.
		Dim Cancel As Boolean = eventArgs.Cancel
		On Error Resume Next

		If Not IsNumeric(Text4.Text) Then
			If Len(LTrim(RTrim(Text4.Text))) > 0 Then
				Cancel = True
			End If
		Else
			If Val(Text4.Text) < 0 Then
				Cancel = True
			Else
				Text4.Text = CStr(Val(Text4.Text))
			End If
		End If

		eventArgs.Cancel = Cancel
	End Sub
	Private Sub Text6_Enter(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Text6.Enter
		On Error Resume Next

		Text6.SelectAll()

	End Sub
	''' <summary>
	''' Same rules as Text4, and the value also may not exceed the number shown in Label13.
	''' </summary>
	Private Sub Text6_Validating(ByVal eventSender As System.Object, ByVal eventArgs As System.ComponentModel.CancelEventArgs) Handles Text6.Validating
		Dim Cancel As Boolean = eventArgs.Cancel
		On Error Resume Next

		If Not IsNumeric(Text6.Text) Then
			If Len(LTrim(RTrim(Text6.Text))) > 0 Then
				Cancel = True
			End If
		Else
			If Val(Text6.Text) < 0 Then
				Cancel = True
			Else
				If Val(Text6.Text) > Val(Label13.Text) Then
					Cancel = True
				Else
					Text6.Text = CStr(Val(Text6.Text))
				End If
			End If
		End If

		eventArgs.Cancel = Cancel
	End Sub
	Private Sub Text7_Enter(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Text7.Enter
		On Error Resume Next

		Text7.SelectAll()

	End Sub
	''' <summary>
	''' Text7 must also be at least Text6, so the two boxes form a range bounded by Label13. With
	''' Label13 at 10, Text6 at 3 and Text7 at 2 is rejected, and so is Text7 at 12. A blank Text6
	''' counts as 0.
	''' </summary>
	Private Sub Text7_Validating(ByVal eventSender As System.Object, ByVal eventArgs As System.ComponentModel.CancelEventArgs) Handles Text7.Validating
		Dim Cancel As Boolean = eventArgs.Cancel
		On Error Resume Next

		If Not IsNumeric(Text7.Text) Then
			If Len(LTrim(RTrim(Text7.Text))) > 0 Then
				Cancel = True
			End If
		Else
			If Val(Text7.Text) < 0 Then
				Cancel = True
			Else
				If Val(Text7.Text) > Val(Label13.Text) Then
					Cancel = True
				Else
					If Val(Text7.Text) < Val(Text6.Text) Then
						Cancel = True
					Else
						Text7.Text = CStr(Val(Text7.Text))
					End If
				End If
			End If
		End If

		eventArgs.Cancel = Cancel
	End Sub
End Class
