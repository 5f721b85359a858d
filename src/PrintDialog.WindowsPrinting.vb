' Sets up and runs printing for a report grid. PrintReport looks up the saved layout for the
' calling form's grid. It finds the layout by the grid's parent caption, reading the report and
' reportdetail tables. It then marks each listed column's row-1 cell red and applies that column's
' width and position. WindowsPrinting moves a text file into OPERATION\PRINTING under the work
' area and asks for a printer. It then prints the file line by line, using the parameter table's
' tearoff flag.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Friend Class PrintDialog
	Inherits System.Windows.Forms.Form

    Public Function PrintReport(ByVal myform)
        On Error Resume Next
        Dim Mystm As New ADODB.Recordset
        Dim Mystm5 As ADODB.Recordset
        Dim MFGRID As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid
        Dim SerialColNo As Object
        Dim II As Object
        Dim MyReportname, MyReportSno

        MFGRID = myform.MSHFlexGrid1
        SerialColNo = 0
        '*************blink cells OF CHECKBOX
        With MFGRID
            ' Resets red cells left by an earlier call, so only columns in the current layout end
            ' up red.
            For II = 0 To .Cols - 1
                .Row = 1
                .Col = II
                If .CellBackColor = System.Drawing.Color.Red Then
                    .CellBackColor = System.Drawing.Color.White
                End If

            Next
        End With
        MyReportname = VB.LTrim(VB.RTrim(MFGRID.Parent.Text))
        Mystm5 = New ADODB.Recordset
        ' Doubling single quotes keeps a caption with an apostrophe a valid SQL literal.
        Mystm5.Open("select report.* from  report where reportname = '" & Replace(MyReportname, "'", "''") & "'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic)
        If Mystm5.RecordCount > 0 Then
            Mystm5.MoveFirst()
            '************To use alignment
            Check1.Checked = Mystm5.Fields("companyheader").Value
            Check2.Checked = Mystm5.Fields("reportheader").Value
            Check3.Checked = Mystm5.Fields("PageNo").Value
            Check2.Checked = Mystm5.Fields("reportheader").Value


            Do While Not Mystm5.EOF
                MyReportSno = Mystm5.Fields("sno").Value
                ' The one recordset is reused for each report row, so it is closed first if open
                ' (State 1).
                If Mystm.State = 1 Then Mystm.Close()
                ' Str pads a non-negative number with a leading space, so 12 becomes " 12"; LTrim
                ' makes it "12".
                Mystm.Open("select reportdetail.* from  reportdetail where sno = " & VB.LTrim(Str(MyReportSno)), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic)
                If Mystm.RecordCount > 0 Then
                    Mystm.MoveFirst()
                    Do While Not Mystm.EOF
                        With MFGRID
                            .Row = 1
                            .Col = Mystm.Fields("columnno").Value
                            .CellBackColor = System.Drawing.Color.Red
                            ' A size of zero or less keeps the grid's current width.
                            If Mystm.Fields("columnsize").Value > 0 Then
                                .ColWidth(Mystm.Fields("columnno").Value) = Mystm.Fields("columnsize").Value
                            End If
                            ' Columns are moved in record order, so each move acts on the grid as
                            ' earlier moves left it.
                            .ColPosition(Mystm.Fields("columnno").Value) = Mystm.Fields("ColumnPos").Value
                            Mystm.MoveNext()
                        End With

                    Loop
                End If
                Mystm5.MoveNext()
            Loop
        End If

    End Function

    Public Function WindowsPrintPdf(ByVal Txfile)

    End Function
    Public Function WindowsPrinting(ByVal PFRM As PrintDialog, ByVal Txfile As String)
        ' Any failing statement is skipped and execution continues, so a failed move gives no error
        ' here; a cancelled printer choice, or a print file that cannot be opened, ends the function
        ' without printing.
        On Error Resume Next
        '************************************Apr.08.2008
        Dim Procno
        Dim MyString As Object

        If Mytable328.State = 1 Then Mytable328.Close()
        Mytable328.Open("select * from parameter", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic)
        'My temp folder name
        Dim FilePath As String = WAreaAppPath & "\OPERATION"
        If System.IO.Directory.Exists(FilePath) = False Then
            System.IO.Directory.CreateDirectory(FilePath)
        End If
        FilePath = WAreaAppPath & "\OPERATION\PRINTING"
        If System.IO.Directory.Exists(FilePath) = False Then
            System.IO.Directory.CreateDirectory(FilePath)
        End If

        ' Txfile is joined straight onto both paths, so "\R1.TXT" lands as
        ' OPERATION\PRINTING\R1.TXT, replacing any existing file. The move runs before the dialog,
        ' so a cancel leaves the file moved.
        My.Computer.FileSystem.MoveFile(WAreaAppPath & Txfile, FilePath & Txfile, True)
        If PFRM.CommonDialog1.ShowDialog() <> DialogResult.OK Then Exit Function

        K_Change_Text_File(WAreaAppPath & "\OPERATION\PRINTING" & Txfile)
        Printer.KillDoc()
        Printer.FontSize = 10
        Printer.FontName = "Courier New"
        ' Clearing Err makes the check below reflect only the FileOpen.
        Err.Clear()
        FileOpen(4, WAreaAppPath & "\OPERATION\PRINTING" & Txfile, OpenMode.Input, OpenAccess.Default, OpenShare.Default, -1)
        If Err.Number <> 0 Then Exit Function
        ' Procno rises only when tearoff is True on the first line, so just that line is skipped.
        ' With tearoff False, Procno stays 1 and every line prints.
        Procno = 1
        While Not VB.EOF(4)
            MyString = LineInput(4)
            If Procno = 1 Then

                If Mytable328.Fields("tearoff").Value = True Then
                    Procno = Procno + 1
                    GoTo HelpArea
                End If
            End If
            Printer.Print(MyString)
HelpArea:
        End While
        FileClose(4)
        Printer.NewPage()

        Printer.EndDoc()
    End Function
End Class
