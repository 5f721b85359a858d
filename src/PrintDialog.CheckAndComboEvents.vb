' Event handlers for the print dialog's option controls. Most checkbox and combo changes end by
' calling PrintPagesCount with this form. The paper-size combo fills the Text2 and Text3 size
' boxes first and then calls it. Combo1 changes look up a row in dtWin and show its second column
' in Label19, but only while Option14 is checked. Combo4 holds a printer name that is passed to
' the temporary-printer and default-printer routines.
Option Strict Off
Option Explicit On
Partial Friend Class PrintDialog
	Inherits System.Windows.Forms.Form
	''' <summary>
	''' WithEvents lets Sub procedures with Handles clauses receive this control's events.
	''' </summary>
	Public WithEvents PTempFormforPrint As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid
	Public WithEvents chk_defprint As System.Windows.Forms.CheckBox
	Public WithEvents Label19 As System.Windows.Forms.Label
	Public WithEvents Label20 As System.Windows.Forms.Label
	Public WithEvents Panel1 As System.Windows.Forms.Panel
	Public WithEvents lblheaderinformation As System.Windows.Forms.Label
	Public WithEvents lblpapersettings As System.Windows.Forms.Label
	Public WithEvents Label21 As System.Windows.Forms.Label
	Public WithEvents Label22 As System.Windows.Forms.Label
	Public WithEvents lblPrintMode As System.Windows.Forms.Label
	Public WithEvents lblFootertype As System.Windows.Forms.Label
	Public WithEvents Label25 As System.Windows.Forms.Label
	Public WithEvents Label26 As System.Windows.Forms.Label
	Public WithEvents txttotalnoofpages As System.Windows.Forms.TextBox
	Public WithEvents lblPrintArea As System.Windows.Forms.Label
	Public WithEvents lblPrintdestination As System.Windows.Forms.Label
	Public WithEvents Label29 As System.Windows.Forms.Label
	Public WithEvents Label27 As System.Windows.Forms.Label
	Public WithEvents Label28 As System.Windows.Forms.Label
	Public WithEvents CommonDialog1 As System.Windows.Forms.PrintDialog
	Public WithEvents RdBtnSpaceThird As System.Windows.Forms.RadioButton
	Public WithEvents RdBtnSpaceSecond As System.Windows.Forms.RadioButton
	Public WithEvents RdBtnSpaceOne As System.Windows.Forms.RadioButton
	Public WithEvents Panel3 As System.Windows.Forms.Panel
	Public WithEvents Label23 As System.Windows.Forms.Label
	Public WithEvents Rdbtndos As System.Windows.Forms.RadioButton
	Public WithEvents Rdbtnwindows As System.Windows.Forms.RadioButton
	Public WithEvents Option2 As System.Windows.Forms.RadioButton
	Public WithEvents Option1 As System.Windows.Forms.RadioButton
	Public WithEvents Label3 As System.Windows.Forms.Label
	Public WithEvents RdbPortrait As System.Windows.Forms.RadioButton
	Public WithEvents RdbLandScape As System.Windows.Forms.RadioButton
	Public WithEvents Label24 As System.Windows.Forms.Label
	Public WithEvents lbltoShowPrintFromdg As System.Windows.Forms.Label
	Public WithEvents rbBillOnCloud As System.Windows.Forms.RadioButton
	Public WithEvents txtMobileNo As System.Windows.Forms.TextBox
	Public WithEvents txtPartyName As System.Windows.Forms.TextBox
	Private Sub Check1_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Check1.CheckStateChanged
		
		' Errors raised inside PrintPagesCount are skipped silently, so a failed count never
		' interrupts toggling the box.
		On Error Resume Next
		PrintPagesCount(Me)
	End Sub
	Private Sub Check2_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Check2.CheckStateChanged
		
		On Error Resume Next
		PrintPagesCount(Me)
	End Sub
	Private Sub Check3_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Check3.CheckStateChanged
		
		On Error Resume Next
	End Sub
	Private Sub Check4_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Check4.CheckStateChanged
		
		
	End Sub
	Private Sub Check8_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Check8.CheckStateChanged
		
		On Error Resume Next
		PrintPagesCount(Me)
	End Sub
	Private Sub CheckDefaultPrint_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CheckDefaultPrint.CheckStateChanged
		
		On Error Resume Next
		' A blank or whitespace-only printer name returns early. Unchecking the box also does
		' nothing, since only the Checked state is acted on.
		If Combo4.Text.Trim = "" Then Exit Sub
		If CheckDefaultPrint.CheckState = CheckState.Checked Then
			JK_SetDefaultAsPrinter(Combo4.Text)
			' CShort of a Boolean gives -1 for True and 0 for False, so the first argument is -1
			' when Option14 is checked.
			SetDOSnWinPrinter(CShort(Option14.Checked), Combo4.Text, True)
		End If
	End Sub
	Private Sub Combo1_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Combo1.TextChanged
		
		On Error Resume Next
		' Both the TextChanged and SelectedIndexChanged handlers run this lookup, so one selection
		' may repeat it. That is harmless because it only reassigns Label19.
		RG_getRptName()
	End Sub
	Private Sub Combo1_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Combo1.SelectedIndexChanged
		
		On Error Resume Next
		RG_getRptName()
	End Sub
	Private Sub RG_getRptName()
		
		On Error Resume Next
		' Empty Combo1 text leaves Label19 holding its previous value.
		If Combo1.Text <> "" Then
			If Option14.Checked = True Then
				' Single quotes are doubled so the DataTable.Select filter stays valid; for
				' example, Day's Sales becomes 'Day''s Sales'.
				Dim arl() As DataRow = dtWin.Select("recordname='" & Combo1.Text.Trim.Replace("'", "''") & "'")
				If arl.Length > 0 Then
					' Uses the second column of the first matching row; with no match the label is
					' cleared.
					Label19.Text = arl(0).Item(1).ToString
				Else
					Label19.Text = ""
				End If
			Else
				Label19.Text = ""
			End If
		End If
	End Sub

	''' <summary>
	''' Reads Combo1.SelectedValue directly instead of filtering dtWin. It has no On Error handler,
	''' so any exception reaches the caller.
	''' </summary>
	Private Sub RG_getRptName_G301219()
		Dim Rs As ADODB.Recordset
		Rs = New ADODB.Recordset
		If Combo1.Text <> "" Then
			If Option14.Checked = True Then
				Label19.Text = Combo1.SelectedValue.ToString
			Else
				Label19.Text = ""
			End If
		End If

	End Sub
	Private Sub Combo4_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Combo4.SelectedIndexChanged
		
		On Error Resume Next
		' Each new selection in Combo4 passes the chosen printer name on.
		JK_SetTempPrinter(Combo4.Text)
	End Sub
	Private Sub ComboBox1_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles ComboBox1.SelectedIndexChanged
		
		On Error Resume Next
		' Both boxes are enabled first so that Custom leaves them editable; the check below
		' disables them for every other size.
		Text2.Enabled = True
		Text3.Enabled = True
		
      
		' Sizes are width then height in inches, for example Letter is 8.5 by 11 and Ledger is
		' Tabloid turned, 17 by 11. Text that matches no case keeps the previous values but still
		' disables the boxes.
		Select Case ComboBox1.Text
			Case "Fanfold"
				Text2.Text = "8.5"
				Text3.Text = "12"
			Case "Letter"
				Text2.Text = "8.5"
				Text3.Text = "11"
			Case "Tabloid"
				Text2.Text = "11"
				Text3.Text = "17"
			Case "Ledger"
				Text2.Text = "17"
				Text3.Text = "11"
			Case "Legal"
				Text2.Text = "8.5"
				Text3.Text = "14"
			Case "Statement"
				Text2.Text = "5.5"
				Text3.Text = "8.5"
			Case "Executive"
				Text2.Text = "7.25"
				Text3.Text = "10.5"
			Case "A3"
				Text2.Text = "11.69"
				Text3.Text = "16.53"
			Case "A4"
				Text2.Text = "8.26"
				Text3.Text = "11.69"
			' Custom only seeds Letter dimensions; the user can then edit them.
			Case "Custom"
				Text2.Text = "8.5"
				Text3.Text = "11"
		End Select
      
		If ComboBox1.Text <> "Custom" Then
			Text2.Enabled = False
			Text3.Enabled = False
		End If
		' Called last, so it runs after the size boxes hold the new values.
		PrintPagesCount(Me)
	End Sub
	Private Sub ComboBox2_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles ComboBox2.SelectedIndexChanged
		
		On Error Resume Next
		' Changing ComboBox2 only triggers PrintPagesCount, with errors ignored.
		PrintPagesCount(Me)
	End Sub
End Class
