' Reads print defaults from the parameter tables when the dialog loads, checks the matching
' print-mode and destination option buttons, and fills the paper, spacing and output combo boxes.
' It lays out the form in two ways: a full layout when MenuDisp is 100, 1000, 10000 or 20000, and
' a compact one for every other value. GetPaperSize estimates how many characters wide the grid in
' PTempFormforPrint will print, and the load and Option1 handlers turn that estimate into label
' text. The destination handlers switch between DOS and Windows printing through Rdbtndos,
' Rdbtnwindows and W_PrintSel, and fetch the printer name with SetDOSnWinPrinter. Errors are
' either skipped with On Error Resume Next or logged through objErr, after which execution resumes
' at the next statement.
Option Strict Off
Option Explicit On
Imports ADODB
Partial Friend Class PrintDialog
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns sp HTML non-breaking-space entities joined together, so 3 gives
    ''' "&amp;nbsp;&amp;nbsp;&amp;nbsp;". A value of 0 or less skips the loop and returns an empty
    ''' string.
    ''' </summary>
    Function RG_FillSpace(ByVal sp As Integer) As String
        Dim k As Integer
        Dim StrSp As String

        StrSp = ""
        For k = 1 To sp
            ' Both branches append one entity per pass; the first pass only starts the string.
            If StrSp = "" Then
                StrSp = "&nbsp;"
            Else
                StrSp = StrSp & "&nbsp;"
            End If
        Next k

        RG_FillSpace = StrSp
    End Function

    ''' <summary>
    ''' Looks for the file inside the WArea folder through the Scripting.FileSystemObject COM
    ''' object, so callers pass a name relative to WArea. P_Filename is ByVal, so the caller's
    ''' variable keeps its original value.
    ''' </summary>
    Function Sk_FileExists(ByVal P_Filename As Object) As Boolean
        On Error Resume Next
        Dim FsObject As Object = CreateObject("Scripting.FileSystemObject")
        Dim ThisFileExists As Object
        P_Filename = WArea & "\" & P_Filename
        ThisFileExists = FsObject.FileExists(P_Filename)
        ' When creating the object or calling FileExists fails, ThisFileExists stays unset, and
        ' this comparison then yields False.
        If ThisFileExists = True Then Sk_FileExists = True Else Sk_FileExists = False
        FsObject = Nothing
    End Function

    ''' <summary>
    ''' Closes the dialog and ignores any error raised while closing.
    ''' </summary>
    Private Sub Command2_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Command2.Click

        On Error Resume Next
        Me.Close()
    End Sub

    ''' <summary>
    ''' Runs every time the form is activated, not only on first show, so the stored destination and
    ''' the page count are refreshed whenever the user returns to the dialog.
    ''' </summary>
    Private Sub PrintDialog_Activated(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Me.Activated

        On Error GoTo Err_Renamed
        ' ADO raises an error when Open is called on an already open recordset (State 1 is
        ' adStateOpen), so the recordset is closed first.
        If Mytable328.State = 1 Then Mytable328.Close()
        Mytable328.Open("select * from parameter", GlobalConnection, 3)

        printDetination_ = Mytable328.Fields("defaultprintdestination").Value

        If MenuDisp = 100 Or MenuDisp = 1000 Or MenuDisp = 10000 Or MenuDisp = 20000 Then
            Call PrintPagesCount(Me)
        End If

        Exit Sub
' The error is logged and execution resumes at the statement after the failing one, so the rest of
' the handler still runs.
Err_Renamed:
        objErr.pmsRuntimeExceptionTracker(Err, "AlneLorSaveErr", True)
        Resume Next
    End Sub

    ''' <summary>
    ''' Runs in this order: read the parameter row, read the default copy count, check the stored
    ''' mode and destination options, fill the combos, apply the layout for MenuDisp, override the
    ''' output type from the registry, then load the printers.
    ''' </summary>
    Private Sub PrintDialog_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

        Dim DefaultPrintMode As Object
        Dim DefaultPrintDestination As Object
        Dim defCopiesQuery As Object
        Dim J As Object
        Dim GPrintHFlex As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid = PTempFormforPrint
        On Error GoTo Err_Renamed
        rloadrpt = False
        chk_defprint.Checked = False
        Dim sql As String = String.Empty
        Dim dtparamprinter As New DataTable
        sql = "select * from parameter"
        dtparamprinter = pmsFillDataTable(sql, ConnectionString)
        ' Rows(0) is read before the Rows.Count check further down, so an empty parameter table
        ' raises an error here; the handler logs it and continues with the next line.
        printDetination_ = dtparamprinter.Rows(0)("defaultprintdestination")
        defCopiesQuery = "Select FieldValue1 FROM parameter2 WHERE FieldName1='defaultprintset'"
        'Building the Recordset
        Dim sqlRecordset As Recordset = New Recordset()
        sqlRecordset.Open(defCopiesQuery, GlobalConnection, 3, LockTypeEnum.adLockUnspecified, -1)
        ' Text4 is changed only when the defaultprintset value exists and is not blank. A stored 0
        ' becomes 1, so "0" gives 1 copy and "3" gives 3.
        If sqlRecordset.RecordCount > 0 AndAlso Not IsDBNull(sqlRecordset.Fields("FieldValue1").Value) AndAlso Len(LTrim(RTrim(sqlRecordset.Fields("FieldValue1").Value))) > 0 Then
            Text4.Text = IIf(sqlRecordset.Fields("FieldValue1").Value = 0, 1, sqlRecordset.Fields("FieldValue1").Value)
        End If
        If sqlRecordset.State = 1 Then sqlRecordset.Close()
        KeyPreview = True
        Dim ResPrtNo As New Recordset

        If MenuDisp = 100 Then
            J = 1
        Else
            If MenuDisp = 1000 Then
                J = 1
            Else
                If MenuDisp = 10000 Then
                Else
                    If MenuDisp = 20000 Then
                    End If
                End If
            End If
        End If

        If dtparamprinter.Rows.Count > 0 Then
            DefaultPrintMode = dtparamprinter.Rows(0)("defaultprintmode")
            DefaultPrintDestination = dtparamprinter.Rows(0)("defaultprintdestination")
            ' Mode 1 checks Option1 and mode 2 checks Option2; any other value leaves both as the
            ' designer set them.
            If DefaultPrintMode = 1 Then
                Option1.Checked = True
            Else
                If DefaultPrintMode = 2 Then Option2.Checked = True
            End If
            Option13.Visible = True
            ' Destination codes 1 to 7 map to Option6, 7, 10, 11, 13, 14 and 15. Setting Checked
            ' on Option10, 11, 13, 14 or 15 runs that option's CheckedChanged handler below
            ' whenever the value actually changes.
            If DefaultPrintDestination = 1 Then
                Option6.Checked = True
            Else
                If DefaultPrintDestination = 2 Then
                    Option7.Checked = True
                Else
                    If DefaultPrintDestination = 3 Then
                        Option10.Checked = True
                    Else
                        If DefaultPrintDestination = 4 Then
                            Option11.Checked = True
                        Else
                            If DefaultPrintDestination = 5 Then
                                Option13.Checked = True
                            Else
                                If DefaultPrintDestination = 6 Then
                                    Option14.Checked = True
                                    W_PrintSel = 1
                                Else
                                    If DefaultPrintDestination = 7 Then Option15.Checked = True
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If

        ComboBox1.Items.Clear()
        ComboBox1.Items.Add("Fanfold")
        ComboBox1.Items.Add("Letter")
        ComboBox1.Items.Add("Tabloid")
        ComboBox1.Items.Add("Ledger")
        ComboBox1.Items.Add("Legal")
        ComboBox1.Items.Add("Statement")
        ComboBox1.Items.Add("Executive")
        ComboBox1.Items.Add("A3")
        ComboBox1.Items.Add("A4")
        ComboBox1.Items.Add("Custom")
        ' Fanfold is preselected together with the 8.5 and 12 values in Text2 and Text3.
        ComboBox1.Text = "Fanfold"
        Text2.Text = "8.5"
        Text3.Text = "12"
        ComboBox2.Items.Clear()
        ComboBox2.Items.Add("1")
        ComboBox2.Items.Add("2")
        ComboBox2.Items.Add("3")
        ComboBox2.Text = "1"
        RdBtnSpaceOne.Checked = True
        RdBtnSpaceOne.BackColor = System.Drawing.Color.Cyan
        Combo3.Items.Clear()
        Combo3.Items.Add("Preview")
        Combo3.Items.Add("Printer")
        Combo3.Items.Add("Pdf")
        Combo3.Items.Add("Ms-Excel")
        Combo3.Items.Add("Ms-Word")
        Combo3.Items.Add("Txt")
        ' Preview is only a starting value; a non-empty registry setting read near the end of this
        ' method replaces it.
        Combo3.Text = "Preview"
        Dim getvalue_os_version As String = JK_GetOSBitVersion()
        Dim xpOsText As String = "64 BIT"
        ' The comparison ignores case, so Option13 is disabled whenever JK_GetOSBitVersion reports
        ' "64 bit" in any casing.
        If xpOsText.ToUpper = getvalue_os_version.ToUpper Then
            Option13.Enabled = False
        Else
            Option13.Enabled = True
        End If
        If MenuDisp = 100 Or MenuDisp = 1000 Or MenuDisp = 10000 Or MenuDisp = 20000 Then
            ' Mytable1500 must already be open. Its letter names go into Combo2 unless the stored
            ' destination is 6.
            If DefaultPrintDestination <> 6 Then
                If Mytable1500.RecordCount > 0 Then
                    Mytable1500.MoveFirst()
                    Do While Not Mytable1500.EOF
                        Combo2.Items.Add(Mytable1500.Fields("lettername").Value)
                        Mytable1500.MoveNext()
                    Loop
                End If
            End If
            ' Option6 is checked here whatever destination the stored default selected above.
            Option6.Checked = True
            Frame9.Visible = True
            Frame1.Visible = True
            Frame2.Visible = True
            Frame3.Visible = True
            Frame5.Visible = True
            ' Panel5 is set again in the lines below, and the last assignment, driven by the
            ' stored destination, decides whether it is shown.
            If Option14.Checked = True Then
                Panel5.Visible = True
            Else
                Panel5.Visible = False
            End If

            Frame7.Visible = True
            Panel5.Visible = True
            ' Each control is placed from the position and size of the one set before it, so these
            ' statements must stay in this order. For example, if Panel3 is at (10, 20) with
            ' height 50, Panel2 goes to (227, 71) and Frame10 to y = 71 + 70 + 2 = 143.
            Panel2.Location = New System.Drawing.Point((Panel3.Location.X) + 217, (Panel3.Location.Y) + Panel3.Height + 1)
            Panel2.Size = New System.Drawing.Size(235, 70)

            Frame10.Location = New System.Drawing.Point(Panel2.Location.X, Panel2.Location.Y + Panel2.Height + 2)
            Frame1.Location = New System.Drawing.Point(Frame10.Location.X, Frame10.Location.Y + Frame10.Height + 5)
            Frame2.Location = New System.Drawing.Point(Frame1.Location.X, Frame1.Location.Y + Frame1.Height + 5)
            ' Frame2 and Panel5 get the same spot below Frame1, and Frame9 is placed 4 pixels
            ' higher.
            Panel5.Location = New System.Drawing.Point(Frame1.Location.X, Frame1.Location.Y + Frame1.Height + 5)
            Frame2.Size = New System.Drawing.Size(235, 42)
            Frame9.Location = New System.Drawing.Point(Frame1.Location.X, Frame1.Location.Y + Frame1.Height + 1)
            Frame9.Size = New System.Drawing.Size(235, 69)
            ' Frame5 sits under Frame6 at Frame6's width, and Text1 is kept 10 pixels narrower
            ' than Frame5.
            Frame5.Location = New System.Drawing.Point(Frame6.Location.X, Frame6.Location.Y + Frame6.Height + 5)
            Frame5.Width = Frame6.Width
            Text1.Width = Frame5.Width - 10
            Frame5.Height = Frame5.Height + 19
            Text1.Height = Text1.Height + 17
            Label26.Enabled = True
            Frame4.Location = New System.Drawing.Point(Frame7.Location.X, Frame7.Location.Y + Frame7.Height + 10)
            ' The full layout uses 678 by 430, while the compact branch uses 462 by 340.
            Me.Size = New System.Drawing.Size(678, 430)
            Check3.Enabled = True
            Check7.Enabled = True
            Check8.Enabled = True
            Text6.Enabled = True
            Text7.Enabled = True
            Label11.Enabled = True
            Label12.Enabled = True
            Label13.Enabled = True

            ' GetPaperSize moves the grid's current row while scanning columns, so Row and RowSel
            ' are saved here and restored after the call.
            Dim Kl, KlSEL As Object
            Kl = GPrintHFlex.Row
            KlSEL = GPrintHFlex.RowSel
            ' The Else case also receives the raw column total that GetPaperSize returns for
            ' Option2 beyond 190, and Nothing when neither mode option is checked.
            Select Case GetPaperSize(GPrintHFlex)
                Case 1
                    Label5.Text = "Print Data on 80 Col. Size"
                    Label16.Text = " "
                Case 2
                    Label5.Text = "Print Data on  136 Col. Size"
                    Label16.Text = "Select Paper Type LEDGER for 136 Col."
                Case Else
                    Label5.Text = "Print Data on  > 136 Col. Size"
                    Label16.Text = "Select Paper Type LEDGER for 136 Col."
            End Select
            GPrintHFlex.Row = Kl
            GPrintHFlex.RowSel = KlSEL

            ' A stored destination of 6 selects Windows printing with Panel5 shown; every other
            ' value selects DOS printing with Panel5 hidden.
            If DefaultPrintDestination = 6 Then
                Rdbtnwindows.Checked = True
                Panel5.Visible = True
            Else
                Rdbtndos.Checked = True
                Panel5.Visible = False
            End If
        Else
            ' For all other MenuDisp values the grid-related frames are hidden and the form
            ' shrinks.
            Frame1.Visible = False
            Frame2.Visible = False
            Frame3.Visible = False
            Frame5.Visible = False
            Frame7.Visible = False
            Frame9.Visible = False
            Panel5.Visible = False
            Label26.Enabled = False
            Panel5.Visible = False
            Me.Size = New System.Drawing.Size(462, 340)
            Frame4.Location = New System.Drawing.Point(Frame10.Location.X + 22, Frame10.Location.Y + Frame10.Height + 40)
            Label28.Location = New System.Drawing.Point(Frame9.Location.X, Frame9.Location.Y + Frame9.Height + 45)
            Check3.Enabled = False
            If DefaultPrintDestination = 6 Then
                Rdbtnwindows.Checked = True
            Else
                ' Rdbtndos and Option6 were checked by InitializeComponent, before Tag was set, so
                ' their handlers loaded no formats for this entry type.
                Rdbtndos.Checked = True : PrintDialogLoad(Me) : RG_LoadDefRec_No_Series()
            End If
        End If

        Dim WPopup_Win_Rpts As Object
        ' GetSetting returns "Preview" when the PMS\Startup\WINDOWSPRINT key is missing, and the
        ' check below skips only a key stored as an empty string.
        WPopup_Win_Rpts = GetSetting("PMS", "Startup", "WINDOWSPRINT", "Preview")
        If WPopup_Win_Rpts <> "" Then
            Combo3.Text = WPopup_Win_Rpts
        End If
        ' Combo4 is filled after every option handler triggered during load has already set its
        ' text.
        JK_LoadPrinter(Combo4, Me)
        ' Frame11 becomes visible only at this point, so the blank-name checks in the option
        ' handlers have no effect while the form is loading.
        Frame11.Visible = True
        Exit Sub
Err_Renamed:
        objErr.pmsRuntimeExceptionTracker(Err, "AlneLorSaveErr", True)
        Resume Next
    End Sub

    ''' <summary>
    ''' Sums ColWidth / 135 over the columns chosen by Option3, Option4 or Option5 into a character
    ''' estimate, then classifies it with thresholds that depend on Option1 or Option2. For example,
    ''' a column 1350 wide adds 10.
    ''' </summary>
    Function GetPaperSize(ByVal tar As Object) As Object
        On Error Resume Next
        Dim GPrintHFlex As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid
        GPrintHFlex = tar

        ' Total_Len is an Integer, so the running sum is rounded each time it is assigned: 0 +
        ' 1000 / 135 (about 7.41) stores 7.
        Dim Total_Len As Integer
        Dim AvgSize As Object
        Dim P, Q As Object
        Dim fixedAndMarkedCols As Object
        Dim ColPrt_Rpt As Object
        Dim WKl, WKlSEL As Object
        Dim ColInc As Object
        AvgSize = 0
        Total_Len = 0
        ' When none of Option3 to Option5 is checked, ColPrt_Rpt stays unset, no column is
        ' counted, and the total stays 0, which classifies as size 1.
        If Option3.Checked = True Then
            ColPrt_Rpt = 1
        ElseIf Option4.Checked = True Then
            ColPrt_Rpt = 2
        ElseIf Option5.Checked = True Then
            ColPrt_Rpt = 3
        End If

        ' This branch counts every column. It leaves Row at 1, so a caller that needs the
        ' selection must save it, as the load handler does.
        If ColPrt_Rpt = 1 Then
            '<--- Passing GPrintHFlex grid next to form to get Paper Size Coding
            For P = 0 To GPrintHFlex.Cols - 1
                GPrintHFlex.Row = 1
                GPrintHFlex.Col = P
                AvgSize = GPrintHFlex.ColWidth(P) / 135
                Total_Len = Total_Len + AvgSize
            Next P
        ElseIf ColPrt_Rpt = 2 Then
            '<--- Passing GPrintHFlex grid next to form to get Paper Size Coding
            fixedAndMarkedCols = 0
            WKl = GPrintHFlex.Row
            WKlSEL = GPrintHFlex.RowSel
            For P = 0 To GPrintHFlex.FixedCols - 1
                fixedAndMarkedCols = fixedAndMarkedCols + 1
                AvgSize = GPrintHFlex.ColWidth(P) / 135
                Total_Len = Total_Len + AvgSize
            Next P
            ColInc = 0
            For Q = 0 To GPrintHFlex.Cols - 1
                GPrintHFlex.Row = 1
                GPrintHFlex.Col = Q
                If GPrintHFlex.CellBackColor = System.Drawing.Color.Red Then
                    fixedAndMarkedCols = fixedAndMarkedCols + 1
                    AvgSize = GPrintHFlex.ColWidth(Q) / 135
                    Total_Len = Total_Len + AvgSize
                    ColInc = 1
                End If
            Next Q
            ' When no red column exists, every column after the fixed ones is counted.
            ' fixedAndMarkedCols equals FixedCols here, so with 2 fixed columns and 6 in all,
            ' columns 2 to 5 are added.
            If ColInc = 0 Then
                ' The loop starts at fixedAndMarkedCols, which still equals FixedCols because no
                ' red column was found.
                For Q = fixedAndMarkedCols To GPrintHFlex.Cols - 1
                    GPrintHFlex.Row = 1
                    GPrintHFlex.Col = Q
                    AvgSize = GPrintHFlex.ColWidth(Q) / 135
                    Total_Len = Total_Len + AvgSize
                    ColInc = 1
                Next Q
            End If
            ' Only this branch restores Row and RowSel itself.
            GPrintHFlex.Row = WKl
            GPrintHFlex.RowSel = WKlSEL

        ElseIf ColPrt_Rpt = 3 Then
            '<--- Passing GPrintHFlex grid next to form to get Paper Size Coding
            For P = 0 To GPrintHFlex.FixedCols - 1
                GPrintHFlex.Row = 0
                GPrintHFlex.Col = P
                AvgSize = GPrintHFlex.ColWidth(P) / 135
                Total_Len = Total_Len + AvgSize
            Next P

            For P = 0 To GPrintHFlex.Cols - 1
                GPrintHFlex.Row = 1
                GPrintHFlex.Col = P
                If GPrintHFlex.CellBackColor = System.Drawing.Color.Red Then
                    AvgSize = GPrintHFlex.ColWidth(P) / 135
                    Total_Len = Total_Len + AvgSize
                End If
            Next P
        End If

        fixedAndMarkedCols = 0
        ' With Option1 the limits are 80 and 132, so a total of 100 gives 2. With Option2 the
        ' limits are 120 and 190, and anything larger returns the total itself, so 250 returns
        ' 250.
        If Option1.Checked = True Then
            If Total_Len <= 80 Then
                GetPaperSize = 1
            ElseIf Total_Len > 80 And Total_Len <= 132 Then
                GetPaperSize = 2
            Else
                GetPaperSize = 3
            End If
        ElseIf Option2.Checked = True Then
            If Total_Len <= 120 Then
                GetPaperSize = 1
            ElseIf Total_Len > 120 And Total_Len <= 190 Then
                GetPaperSize = 2
            Else
                GetPaperSize = Total_Len
            End If
        End If
    End Function

    ''' <summary>
    ''' Writes eventArgs.Cancel back unchanged, so this handler never blocks closing.
    ''' </summary>
    Private Sub PrintDialog_FormClosing(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        Dim Cancel As Boolean = eventArgs.Cancel
        Dim UnloadMode As System.Windows.Forms.CloseReason = eventArgs.CloseReason

        eventArgs.Cancel = Cancel
    End Sub

    Private Sub Option1_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        ' Recomputes the paper-size label and the page count only when the sender has just become
        ' checked, not when it is unchecked.
        If eventSender.Checked Then
            On Error Resume Next
            Dim TMenuDisp As Object
            Dim kl As Object
            Dim GPrintHFlex As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid = PTempFormforPrint
            If MenuDisp = 100 Then
                TMenuDisp = 1
            Else
                If MenuDisp = 1000 Then
                    TMenuDisp = 1
                Else
                    If MenuDisp = 10000 Then
                    Else
                        If MenuDisp = 20000 Then
                        End If
                    End If
                End If
            End If

            '''Check Letter Size
            kl = GetPaperSize(GPrintHFlex)

            ' Uses the same label mapping as the load handler, so 2 means 136 columns and any
            ' other non-1 value means wider.
            If kl = 1 Then
                Label5.Text = "Print Data on 80 Col. Size"
                Label16.Text = " "
            ElseIf kl = 2 Then
                Label5.Text = "Print Data on  136 Col. Size"
                Label16.Text = "Select Paper Type LEDGER for 136 Col."
            Else
                Label5.Text = "Print Data on  > 136 Col. Size"
                Label16.Text = "Select Paper Type LEDGER for 136 Col."
            End If
            Call PrintPagesCount(Me)
        End If
    End Sub

    ''' <summary>
    ''' Forces preview and DOS mode, enables the copy count only when Option6 is checked, reloads
    ''' the DOS formats, and clears W_PrintSel before fetching the printer name.
    ''' </summary>
    Private Sub Option10_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Option10.CheckedChanged
        On Error Resume Next
        If eventSender.Checked Then
            Combo3.Enabled = False
            Combo3.Text = "PREVIEW"
            Rdbtndos.Checked = True
            If Option6.Checked = True Then
                Label4.Enabled = True
                Text4.Enabled = True
            Else
                Label4.Enabled = False
                Text4.Enabled = False
            End If
            Call PrintDialogLoad(Me)
            W_PrintSel = 0
            Combo4.Text = SetDOSnWinPrinter(Option14.Checked, "", False)
            ' A name made only of spaces is replaced by an empty string, but only while Frame11 is
            ' visible.
            If LTrim(RTrim(Combo4.Text)) = "" And Frame11.Visible = True Then
                Combo4.Text = ""
            End If
            ' Runs after PrintDialogLoad, in the same order the load handler uses in its compact
            ' branch.
            Call RG_LoadDefRec_No_Series()
        End If
    End Sub

    ''' <summary>
    ''' Behaves like Option10 but does not switch to DOS mode, reload formats or change W_PrintSel.
    ''' </summary>
    Private Sub Option11_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Option11.CheckedChanged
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
            Combo4.Text = SetDOSnWinPrinter(Option14.Checked, "", False)
            If LTrim(RTrim(Combo4.Text)) = "" And Frame11.Visible = True Then
                Combo4.Text = ""
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only refreshes the page count when the option becomes checked.
    ''' </summary>
    Private Sub Option12_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Option12.CheckedChanged
        If eventSender.Checked Then
            On Error Resume Next
            Call PrintPagesCount(Me)
        End If
    End Sub

    ''' <summary>
    ''' Switches to DOS mode and clears W_PrintSel without reloading any formats.
    ''' </summary>
    Private Sub Option13_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Option13.CheckedChanged
        On Error Resume Next
        If eventSender.Checked Then
            Combo3.Enabled = False
            Combo3.Text = "PREVIEW"
            Rdbtndos.Checked = True
            W_PrintSel = 0
            Combo4.Text = SetDOSnWinPrinter(Option14.Checked, "", False)
            If LTrim(RTrim(Combo4.Text)) = "" And Frame11.Visible = True Then
                Combo4.Text = ""
            End If
        End If
    End Sub

    ''' <summary>
    ''' Both MenuDisp branches check Rdbtnwindows. The handler then loads the Windows formats,
    ''' enables the output and copy controls, and sets W_PrintSel to 1, which marks Windows
    ''' printing.
    ''' </summary>
    Public Sub Option14_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Option14.CheckedChanged
        On Error Resume Next
        If eventSender.Checked Then
            If MenuDisp = 100 Or MenuDisp = 1000 Or MenuDisp = 10000 Or MenuDisp = 20000 Then
                Rdbtnwindows.Checked = True
            Else
                Rdbtnwindows.Checked = True
            End If
            Call PrintDialogLoadWindows(Me)
            Frame10.Enabled = True
            Combo3.Enabled = True
            Label4.Enabled = True
            Text4.Enabled = True
            W_PrintSel = 1
            Combo4.Text = SetDOSnWinPrinter(Option14.Checked, "", False)
            If LTrim(RTrim(Combo4.Text)) = "" And Frame11.Visible = True Then
                Combo4.Text = ""
            End If
            Call RG_LoadDefRec_No_Series()
        End If
    End Sub

    ''' <summary>
    ''' Disables the output combo and clears W_PrintSel, but leaves the DOS and Windows buttons as
    ''' they are.
    ''' </summary>
    Private Sub Option15_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Option15.CheckedChanged
        On Error Resume Next
        If eventSender.Checked Then
            Combo3.Enabled = False
            Combo3.Text = "PREVIEW"
            W_PrintSel = 0
            Combo4.Text = SetDOSnWinPrinter(Option14.Checked, "", False)
            If LTrim(RTrim(Combo4.Text)) = "" And Frame11.Visible = True Then
                Combo4.Text = ""
            End If
        End If
    End Sub

    ''' <summary>
    ''' Changes only W_PrintSel and the printer name; the output combo and the DOS and Windows
    ''' buttons are left unchanged.
    ''' </summary>
    Private Sub Option16_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Option16.CheckedChanged
        On Error Resume Next
        If eventSender.Checked Then
            W_PrintSel = 0
            Combo4.Text = SetDOSnWinPrinter(Option14.Checked, "", False)
            If LTrim(RTrim(Combo4.Text)) = "" And Frame11.Visible = True Then
                Combo4.Text = ""
            End If
        End If
    End Sub
End Class
