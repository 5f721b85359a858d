' Rearranges the print dialog for DOS-style output, Windows-style output or bill-on-cloud output,
' and works out which printer name to use. The two mode handlers show, hide and stack panels and
' resize the form, but only when MenuDisp is 100, 1000, 10000 or 20000; for any other value they
' collapse the form and reload the printer list. Saved printer names live in the PRINTERSETTING
' row of Parameter2 and are read or written through SetDOSnWinPrinter. JK_LoadPrinter fills a
' combo box and hands the chosen name to JK_SetTempPrinter, which keeps jkPrinterSetting and
' DefPrinterName in step. TearOffReport sends ESC j paper-feed codes to file number 1, and every
' non-empty routine here runs under On Error Resume Next, so failures carry on silently.
Imports ADODB
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.IO.Ports
Imports System.Data.OleDb
Partial Class PrintDialog
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' In both full layouts Frame1 sits just below Frame10, and Frame2, Panel5 and Frame9 are
    ''' placed from its bottom edge.
    ''' </summary>
    Public WithEvents Frame1 As System.Windows.Forms.Panel
    Public WithEvents Label12 As System.Windows.Forms.Label
    Public WithEvents Label11 As System.Windows.Forms.Label

    ''' <summary>
    ''' Selecting the third spacing choice writes "3" into ComboBox2 and marks this button cyan
    ''' while the other two spacing buttons turn white; unchecking does nothing here.
    ''' </summary>
    Private Sub RdBtnSpaceThird_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles RdBtnSpaceThird.Click
        On Error Resume Next
        If RdBtnSpaceThird.Checked Then
            ComboBox2.Text = "3"
            RdBtnSpaceThird.BackColor = System.Drawing.Color.Cyan
            RdBtnSpaceOne.BackColor = System.Drawing.Color.White
            RdBtnSpaceSecond.BackColor = System.Drawing.Color.White
        End If
    End Sub

    Private Sub Check4_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Check4.CheckedChanged

    End Sub

    ''' <summary>
    ''' Switching to DOS output forces Option6 on unless Option10 is already checked, then picks the
    ''' full or collapsed layout from MenuDisp.
    ''' </summary>
    Private Sub Rdbtndos_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Rdbtndos.CheckedChanged
        On Error Resume Next
        If Rdbtndos.Checked Then

            If Not Option10.Checked Then
                Option6.Checked = True
            End If

            ' Only these four MenuDisp values get the full layout with Frame1, Frame2, Frame3,
            ' Frame5, Frame7 and Frame9 visible and the form at 678 by 430.
            If MenuDisp = 100 Or MenuDisp = 1000 Or MenuDisp = 10000 Or MenuDisp = 20000 Then
                Frame9.Visible = True
                Frame1.Visible = True
                Frame2.Visible = True
                Panel5.Visible = False
                Frame3.Visible = True
                Frame5.Visible = True
                Frame7.Visible = True
                Frame3.Location = New System.Drawing.Point(456, 5)
                ' Each control below is placed from the bottom edge of the one placed before it,
                ' so the order of these lines matters. For example, Panel3 at (10, 20) with height
                ' 50 puts Panel2 at (227, 71); with its height of 70, Frame10 lands at Y 143.
                Panel2.Location = New System.Drawing.Point(Panel3.Location.X + 217, Panel3.Location.Y + Panel3.Height + 1)
                Panel2.Size = New System.Drawing.Size(235, 70)
                Frame10.Location = New System.Drawing.Point(Panel2.Location.X, Panel2.Location.Y + Panel2.Height + 2)
                Frame1.Location = New System.Drawing.Point(Frame10.Location.X, Frame10.Location.Y + Frame10.Height + 5)
                Frame2.Location = New System.Drawing.Point(Frame1.Location.X, Frame1.Location.Y + Frame1.Height + 5)
                Frame2.Size = New System.Drawing.Size(235, 42)

                ' Panel5 gets the same slot and size as Frame2, but it is hidden in DOS mode, so
                ' Frame2 shows there.
                Panel5.Location = New System.Drawing.Point(Frame1.Location.X, Frame1.Location.Y + Frame1.Height + 5)
                Panel5.Size = New System.Drawing.Size(235, 42)

                Frame9.Location = New System.Drawing.Point(Frame1.Location.X, Frame1.Location.Y + Frame1.Height + 1)
                Frame9.Size = New System.Drawing.Size(235, 69)
                ' Frame5 sits under Frame6 at the same width, and Text1 is kept 10 pixels narrower
                ' so it fits inside Frame5.
                Frame5.Location = New System.Drawing.Point(Frame6.Location.X, Frame6.Location.Y + Frame6.Height + 5)
                Frame5.Width = Frame6.Width
                Text1.Width = Frame5.Width - 10
                Frame4.Location = New System.Drawing.Point(Frame7.Location.X, Frame7.Location.Y + Frame7.Height + 10)
                Me.Size = New System.Drawing.Size(678, 430)
                Check3.Enabled = True
                Check7.Enabled = True
                Check8.Enabled = True
                Text6.Enabled = True
                Text7.Enabled = True
                Label11.Enabled = True
                Label12.Enabled = True
                Label13.Enabled = True
            Else
                Frame1.Visible = False
                Frame2.Visible = False
                Frame3.Visible = False
                Frame5.Visible = False
                Frame7.Visible = False
                Frame9.Visible = False
                Me.Size = New System.Drawing.Size(462, 340)
                Frame4.Location = New System.Drawing.Point(Frame10.Location.X + 22, Frame10.Location.Y + Frame10.Height + 40)
                Label28.Location = New System.Drawing.Point(Frame9.Location.X, Frame9.Location.Y + Frame9.Height + 45)
                ' Combo1 is emptied before PrintDialogLoad is called with this form, and Check3 is
                ' disabled in this layout.
                Combo1.Items.Clear()
                PrintDialogLoad(Me)
                Check3.Enabled = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Switching to Windows output forces Option14 on unless Option14 or rbBillOnCloud is already
    ''' checked. The full layout here hides Frame2, Frame5, Frame7 and Frame9 and shows Panel5 under
    ''' Frame1. Frame3 moves under Frame6, Frame4 goes below Frame2's slot, and the form becomes 462
    ''' by 410.
    ''' </summary>
    Private Sub Rdbtnwindows_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Rdbtnwindows.CheckedChanged
        On Error Resume Next
        If Rdbtnwindows.Checked Then
            If Not Option14.Checked And Not rbBillOnCloud.Checked Then Option14.Checked = True
            If MenuDisp = 100 Or MenuDisp = 1000 Or MenuDisp = 10000 Or MenuDisp = 20000 Then
                Frame9.Visible = False
                Frame1.Visible = True
                Frame2.Visible = False
                Panel5.Visible = True
                Frame3.Visible = True
                Frame5.Visible = False
                Frame7.Visible = False
                Panel2.Location = New System.Drawing.Point(Panel3.Location.X + 217, Panel3.Location.Y + Panel3.Height + 1)
                Panel2.Size = New System.Drawing.Size(235, 70)
                Frame10.Location = New System.Drawing.Point(Panel2.Location.X, Panel2.Location.Y + Panel2.Height + 2)
                Frame1.Location = New System.Drawing.Point(Frame10.Location.X, Frame10.Location.Y + Frame10.Height + 5)
                Frame2.Location = New System.Drawing.Point(Frame1.Location.X, Frame1.Location.Y + Frame1.Height + 1)
                Frame2.Size = New System.Drawing.Size(235, 42)

                Panel5.Location = New System.Drawing.Point(Frame1.Location.X, Frame1.Location.Y + Frame1.Height + 1)
                Panel5.Size = New System.Drawing.Size(235, 42)
                Frame9.Location = New System.Drawing.Point(Frame1.Location.X, Frame1.Location.Y + Frame1.Height + 1)
                Frame9.Size = New System.Drawing.Size(235, 69)
                Frame5.Location = New System.Drawing.Point(Frame6.Location.X, Frame6.Location.Y + Frame6.Height + 5)
                Frame5.Width = Frame6.Width
                Text1.Width = Frame5.Width - 10
                Frame3.Location = New System.Drawing.Point(Frame6.Location.X + 2, Frame6.Location.Y + Frame6.Height + 3)
                Frame4.Location = New System.Drawing.Point(Frame2.Location.X + 15, Frame2.Location.Y + Frame2.Height + 15)
                Me.Size = New System.Drawing.Size(462, 410)
                Check3.Enabled = True
                Check7.Enabled = True
                Check8.Enabled = True
                Text6.Enabled = True
                Text7.Enabled = True
                Label11.Enabled = True
                Label12.Enabled = True
                Label13.Enabled = True
            Else
                Frame1.Visible = False
                Frame2.Visible = False
                Frame3.Visible = False
                Frame5.Visible = False
                Frame7.Visible = False
                Frame9.Visible = False
                Me.Size = New System.Drawing.Size(462, 340)
                Frame4.Location = New System.Drawing.Point(Frame10.Location.X + 22, Frame10.Location.Y + Frame10.Height + 40)
                Label28.Location = New System.Drawing.Point(Frame9.Location.X, Frame9.Location.Y + Frame9.Height + 45)
                Check3.Enabled = False
                Combo1.Items.Clear()
                ' The Windows printer list is reloaded only while rloadrpt is False.
                If rloadrpt = False Then
                    PrintDialogLoadWindows(Me)
                End If
            End If
        End If
    End Sub

    Private Sub Combo3_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Combo3.SelectedIndexChanged

    End Sub

    Private Sub Frame6_Paint(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.PaintEventArgs) Handles Frame6.Paint

    End Sub

    ''' <summary>
    ''' Bill-on-cloud output always switches to Windows mode, because both MenuDisp branches set
    ''' Rdbtnwindows. When that button was not already checked, this runs
    ''' Rdbtnwindows_CheckedChanged before the printer list reload below. sender is read late-bound,
    ''' so it must be a control with a Checked property.
    ''' </summary>
    Private Sub rbBillOnCloud_CheckedChanged(sender As Object, e As EventArgs) Handles rbBillOnCloud.CheckedChanged
        On Error Resume Next
        If sender.Checked Then
            If MenuDisp = 100 Or MenuDisp = 1000 Or MenuDisp = 10000 Or MenuDisp = 20000 Then
                Rdbtnwindows.Checked = True
            Else
                Rdbtnwindows.Checked = True
            End If
            PrintDialogLoadWindows(Me)
            Frame10.Enabled = False
            Combo3.Enabled = True
            Label4.Enabled = True
            Text4.Enabled = True
            ' W_PrintSel is set to 1, and Combo4 takes the saved printer name for the mode that
            ' Option14 picks.
            W_PrintSel = 1
            ' Option14.Checked converts to the Short -1 when True or 0 when False, which is what
            ' SetDOSnWinPrinter compares against True.
            Combo4.Text = SetDOSnWinPrinter(Option14.Checked)
            ' A Combo4 text made only of spaces is blanked while Frame11 is visible.
            If LTrim(RTrim(Combo4.Text)) = "" And Frame11.Visible = True Then Combo4.Text = ""
            RG_LoadDefRec_No_Series()
        End If
    End Sub

    Private Sub rbBillOnCloud_Click(sender As Object, e As EventArgs) Handles rbBillOnCloud.Click

    End Sub

    Private Sub pbBillOnCloudHelp_Click(sender As Object, e As EventArgs) Handles pbBillOnCloudHelp.Click
        On Error Resume Next
        Dim loadHelp As Integer
        loadHelp = pmsOpenHelpPDFFile("PMS Help On Bill On Cloud.pdf", True)
    End Sub

    ''' <summary>
    ''' When save is False, this reads the first Parameter2 row whose FieldName1 is PRINTERSETTING
    ''' and whose FieldValue1 is 1. It returns FiledValue2 when windows equals True and
    ''' FiledUsedName otherwise, and nothing is assigned when no row matches. When save is True,
    ''' PrinterName is written into the same column of that row instead. Because True converts to
    ''' the Short -1, only windows = -1 picks FiledValue2; for example, passing 1 reads or writes
    ''' FiledUsedName.
    ''' </summary>
    Function SetDOSnWinPrinter(ByVal windows As Short, Optional ByVal PrinterName As String = "", Optional ByVal save As Boolean = False) As Object
        On Error Resume Next
        Dim rstParameter As New ADODB.Recordset
        Dim cntr As Integer
        ' check whether Printer Setting is On
        If save = False Then
            rstParameter.Open("select * from Parameter2 where ltrim(rtrim(ucase(FieldName1)))='PRINTERSETTING' AND VAL(FieldValue1)=1", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            ' The static cursor gives a real RecordCount, so a zero count skips the read and the
            ' function result is left unassigned.
            cntr = Val(CStr(rstParameter.RecordCount))
            If cntr > 0 Then
                If windows = True Then
                    SetDOSnWinPrinter = rstParameter.Fields("FiledValue2").Value
                Else
                    SetDOSnWinPrinter = rstParameter.Fields("FiledUsedName").Value
                End If
            End If
            rstParameter.Close()
        Else
            ' The save path opens the same query with a pessimistic lock so the matched row can be
            ' edited and written back with UpdateBatch.
            rstParameter.Open("select * from Parameter2 where ltrim(rtrim(ucase(FieldName1)))='PRINTERSETTING' AND VAL(FieldValue1)=1", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockPessimistic)
            cntr = Val(CStr(rstParameter.RecordCount))
            If cntr > 0 Then
                If windows = True Then
                    rstParameter.Fields("FiledValue2").Value = PrinterName
                Else
                    rstParameter.Fields("FiledUsedName").Value = PrinterName
                End If
                rstParameter.UpdateBatch(AffectEnum.adAffectCurrent)
                rstParameter.UpdateBatch(AffectEnum.adAffectCurrent)
            End If
            rstParameter.Close()
        End If
    End Function

    ''' <summary>
    ''' Every installed printer with a non-blank name is appended to rControl; the list is not
    ''' cleared first. The saved name for the current Option14 mode is then shown, or the system
    ''' default printer's name when that is blank. The chosen name is passed on to
    ''' JK_SetTempPrinter.
    ''' </summary>
    Public Sub JK_LoadPrinter(ByRef rControl As ComboBox, ByVal PrintDialog As PrintDialog)
        On Error Resume Next
        Dim PrinterName As String
        Dim pSetting As System.Drawing.Printing.PrinterSettings
        Dim ctr As Integer
        For ctr = 0 To System.Drawing.Printing.PrinterSettings.InstalledPrinters.Count - 1
            PrinterName = ""
            PrinterName = System.Drawing.Printing.PrinterSettings.InstalledPrinters.Item(ctr)
            If PrinterName.Trim.Length > 0 Then
                rControl.Items.Add(PrinterName)
            End If
        Next
        ' A new PrinterSettings starts out naming the system default printer, and that default is
        ' used when no saved name is found.
        pSetting = New System.Drawing.Printing.PrinterSettings
        rControl.Text = ""
        rControl.Text = SetDOSnWinPrinter(PrintDialog.Option14.Checked)
        ' if settings not found then set default printer as printer
        ' from printers else set the printer with settings name
        If rControl.Text.Trim = "" Then
            rControl.Text = pSetting.PrinterName
        Else
            pSetting.PrinterName = rControl.Text
        End If
        JK_SetTempPrinter(rControl.Text)
    End Sub

    ''' <summary>
    ''' On the first call, DefPrinterName is empty, so the system default printer's name is stored
    ''' there and DeviceName is ignored. Only later calls apply a non-empty DeviceName. For example,
    ''' two calls with the same printer name set jkPrinterSetting to the default the first time and
    ''' to that name the second time.
    ''' </summary>
    Public Sub JK_SetTempPrinter(ByVal DeviceName As String)
        On Error Resume Next
        Dim ppp As New System.Drawing.Printing.PrinterSettings()
        ' if default Printer Name is not saved then this is a first print
        ' i.e, save the default printer name (if printer not installed or removed)
        ' in DefPrinterName variable
        If DefPrinterName = "" Then
            DefPrinterName = ppp.PrinterName
        Else
            ' if Default Printer Name is Saved then set the new Printer Name
            ' based on condition
            If DeviceName <> "" Then
                ppp.PrinterName = DeviceName
            Else
                DeviceName = ppp.PrinterName
            End If
        End If
        ' assigns the new printer name in a Temp. printer setting class
        jkPrinterSetting.PrinterName = ppp.PrinterName
        ppp = Nothing
    End Sub

    ''' <summary>
    ''' A non-empty DeviceName is applied at once and DefPrinterName is reset to "". As a result,
    ''' the next JK_SetTempPrinter call records the default again and ignores its argument. An empty
    ''' DeviceName leaves jkPrinterSetting on the system default printer.
    ''' </summary>
    Public Sub JK_SetDefaultAsPrinter(ByVal DeviceName As String)
        On Error Resume Next
        Dim ppp As New System.Drawing.Printing.PrinterSettings()
        If DeviceName <> "" Then
            ppp.PrinterName = DeviceName
            DefPrinterName = ""
        End If
        jkPrinterSetting.PrinterName = ppp.PrinterName
        ppp = Nothing
    End Sub

    ''' <summary>
    ''' Mytable328 is closed first if its State is 1 (open), then reopened on the parameter table,
    ''' and the first row's tearoffreport and tearspaceReport fields are read. File number 1 must
    ''' already be open for output, because the feed codes are printed to it.
    ''' </summary>
    Sub TearOffReport()
        On Error Resume Next
        If Mytable328.State = 1 Then Mytable328.Close()
        Mytable328.Open("select * from parameter", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        'For tearoffreport = true
        If Mytable328.Fields("tearoffreport").Value = True Then
            ' Each step of tearspaceReport adds 36/216 inch of feed. Values outside 0 to 23 send
            ' nothing.
            Select Case Mytable328.Fields("tearspaceReport").Value
                Case 0
                    Print(1, Chr(27) & "j" & Chr(0))                 '                          ESC j n-- move forward n/216 inches
                Case 1
                    Print(1, Chr(27) & "j" & "$")           '                          ESC j n-- move forward 36/216 inches
                Case 2
                    Print(1, Chr(27) & "j" & "H")           '                          ESC j n-- move forward 72/216 inches
                Case 3
                    Print(1, Chr(27) & "j" & "l")           '                          ESC j n-- move forward 108/216 inches
                Case 4
                    Print(1, Chr(27) & "j" & Chr(144))      '                          ESC j n-- move forward 144/216 inches
                Case 5
                    Print(1, Chr(27) & "j" & Chr(180))      '                          ESC j n-- move forward 180/216 inches
                Case 6
                    ' From 6 upward, the n byte of ESC j n cannot hold the full amount, so the
                    ' feed is split into repeated ESC j 216 steps plus a remainder. A trailing ESC
                    ' j with Chr(0) adds no feed.
                    Print(1, Chr(27) & "j" & Chr(216) & Chr(27) & "j" & Chr(0))       '     ESC j n-- move forward 216/216 inches

                Case 7
                    Print(1, Chr(27) & "j" & Chr(216) & Chr(27) & "j" & "$") '     ESC j n-- move forward 252/216 inches
                Case 8
                    ' For example, 8 sends 216 then "H", character code 72, giving 216 + 72 =
                    ' 288/216 inch.
                    Print(1, Chr(27) & "j" & Chr(216) & Chr(27) & "j" & "H") '     ESC j n-- move forward 288/216 inches
                Case 9
                    Print(1, Chr(27) & "j" & Chr(216) & Chr(27) & "j" & "l") '     ESC j n-- move forward 324/216 inches
                Case 10
                    Print(1, Chr(27) & "j" & Chr(216) & Chr(27) & "j" & Chr(144)) 'ESC j n-- move forward 360/216 inches
                Case 11
                    Print(1, Chr(27) & "j" & Chr(216) & Chr(27) & "j" & Chr(180)) 'ESC j n-- move forward 396/216 inches
                Case 12
                    Print(1, Chr(27) & "j" & Chr(216) & Chr(27) & "j" & Chr(216) & Chr(27) & "j" & Chr(0)) 'ESC j n-- move forward 432/216 inches
                Case 13
                    Print(1, Chr(27) & "j" & Chr(216) & Chr(27) & "j" & Chr(216) & Chr(27) & "j" & "$") ' ESC j n-- move forward 468/216 inches
                Case 14
                    Print(1, Chr(27) & "j" & Chr(216) & Chr(27) & "j" & Chr(216) & Chr(27) & "j" & "H") ' ESC j n-- move forward 504/216 inches
                Case 15
                    Print(1, Chr(27) & "j" & Chr(216) & Chr(27) & "j" & Chr(216) & Chr(27) & "j" & "l") ' ESC j n-- move forward 540/216 inches
                Case 16
                    Print(1, Chr(27) & "j" & Chr(216) & Chr(27) & "j" & Chr(216) & Chr(27) & "j" & Chr(144)) ' ESC j n-- move forward 576/216 inches
                Case 17
                    Print(1, Chr(27) & "j" & Chr(216) & Chr(27) & "j" & Chr(216) & Chr(27) & "j" & Chr(180)) ' ESC j n-- move forward 612/216 inches
                Case 18
                    ' Three full 216 steps cover 648/216 inch, so the final ESC j with Chr(0) adds
                    ' nothing more.
                    Print(1, Chr(27) & "j" & Chr(216) & Chr(27) & "j" & Chr(216) & Chr(27) & "j" & Chr(216) & Chr(27) & "j" & Chr(0)) ' ESC j n-- move forward 648/216 inches
                Case 19
                    Print(1, Chr(27) & "j" & Chr(216) & Chr(27) & "j" & Chr(216) & Chr(27) & "j" & Chr(216) & Chr(27) & "j" & "$") ' ESC j n-- move forward 684/216 inches
                Case 20
                    Print(1, Chr(27) & "j" & Chr(216) & Chr(27) & "j" & Chr(216) & Chr(27) & "j" & Chr(216) & Chr(27) & "j" & "H") ' ESC j n-- move forward 720/216 inches
                Case 21
                    Print(1, Chr(27) & "j" & Chr(216) & Chr(27) & "j" & Chr(216) & Chr(27) & "j" & Chr(216) & Chr(27) & "j" & "l") ' ESC j n-- move forward 756/216 inches
                Case 22
                    Print(1, Chr(27) & "j" & Chr(216) & Chr(27) & "j" & Chr(216) & Chr(27) & "j" & Chr(216) & Chr(27) & "j" & Chr(144)) '             ESC j n-- move forward 792/216 inches
                Case 23
                    Print(1, Chr(27) & "j" & Chr(216) & Chr(27) & "j" & Chr(216) & Chr(27) & "j" & Chr(216) & Chr(27) & "j" & Chr(180)) '       ESC j n-- move forward 828/216 inches 

            End Select
        End If
    End Sub

End Class
