' Turns the print options on a late-bound dialog form into settings, has SK_PrintTextPages_NET lay
' out the grid as text pages, and writes the result to Print.Txt under the work area's
' OPERATION\PRINTING folder. The first row of the parameter table decides two things: whether a
' company heading is built and whether a final page eject is written. The layout string comes back
' with "|P|M|S|" between lines. Each piece becomes one output line, wrapped in control characters
' chosen by the normal or condensed setting.
Imports ADODB
Imports AlneLor.asModSaleInvoicePrint
Imports System.Data.OleDb
Partial Class PrintDialog
    Inherits System.Windows.Forms.Form

    Public WithEvents Label15 As System.Windows.Forms.Label
    Public WithEvents Label14 As System.Windows.Forms.Label
    Public WithEvents Label13 As System.Windows.Forms.Label

    ''' <summary>
    ''' frm is read late-bound, so any form with controls named Option1, Option3, Option4, Check1,
    ''' Check2, Check5, Check7, Check8, ComboBox2, Text2, Text6, Text7 and Label13 to Label15 can be
    ''' passed. On Error Resume Next passes over any failing statement and runs the next one.
    ''' </summary>
    Function PrintPagesReport_NET(Optional ByRef frm As Object = Nothing, Optional dgv As DataGridView = Nothing, Optional gridReportTitle As String = "")
        On Error Resume Next
        Dim rStr, gstr
        Dim normalCondensed, printAreaMode, compHeadFlag, rCompHead, pageNoFlag, paperColumns, vLineFlag, hLineFlag, strLnSpacing, reportHeadFlag, pageLengthLines, collateFlag
        Dim Line1 As Long, Line2 As Long
        Dim fromPage As Long, toPage As Long
        Dim doubleStrikeOn As String, doubleStrikeOff As String
        Dim InvAy
        Dim I
        Dim FilPath As String
        Dim VB6

        ' A normalCondensed of 0 later wraps each plain line in Chr(18), and 1 wraps it in
        ' Chr(15).
        If frm.Option1.Checked = True Then
            normalCondensed = 0
        Else
            normalCondensed = 1
        End If

        ' Option3 gives mode 0, Option4 gives 2, and neither gives 1.
        If frm.Option3.Checked = True Then
            printAreaMode = 0
        Else
            If frm.Option4.Checked = True Then
                printAreaMode = 2
            Else
                printAreaMode = 1
            End If
        End If

        If frm.Check1.Checked = True Then
            compHeadFlag = 1
        Else
            compHeadFlag = 0
        End If

        If frm.Check2.Checked = True Then
            reportHeadFlag = 1
        Else
            reportHeadFlag = 0
        End If

        If frm.Check5.Checked = True Then
            pageNoFlag = 1
        Else
            pageNoFlag = 0
        End If

        ' This 4 never reaches the layout call, because both branches at the parameter check
        ' replace it.
        rCompHead = 4
        VB6 = 1
        pageLengthLines = 72
        ' The combo text is one more than the spacing passed on, so "2" gives 1 and an empty box
        ' gives -1.
        strLnSpacing = Val(frm.ComboBox2.Text) - 1
        If frm.Check7.Checked = True Then
            vLineFlag = 1
        Else
            vLineFlag = 0
        End If

        If frm.Check8.Checked = True Then
            hLineFlag = 1
        Else
            hLineFlag = 0
        End If
        paperColumns = 80
        ' A Text2 value of 11 or more selects 132 columns, so "11" gives 132 and "10" gives 80.
        If Val(frm.Text2.Text) >= 11 Then 'Added on 11-03-2016
            paperColumns = 132
        Else
            paperColumns = 80
        End If
        collateFlag = 0

        ' The from page falls back to 1 when Text6 is empty, zero or negative, and CLng rounds a
        ' fraction, so "2.7" gives 3.
        If Val(frm.Text6.Text) > 0 Then
            fromPage = CLng(Val(frm.Text6.Text))
        Else
            fromPage = 1
        End If

        ' The to page is kept only from 1 up to the page total in Label13, so with Label13 "3"
        ' and Text7 "5" it becomes 0.
        If Val(frm.Text7.Text) > 0 And Val(frm.Text7.Text) <= Val(frm.Label13.Text) Then 'Checking Copies are Entered Correctly 05-11-2012
            toPage = CLng(Val(frm.Text7.Text))
        Else
            toPage = 0
        End If

        ' The whole parameter table is loaded and the connection is closed straight away. Only the
        ' first row's CustomHeadReport and PageEjectReport are then read, from the filled
        ' DataTable.
        Dim dt As New DataTable()
        Dim conn As New OleDbConnection()
        conn.ConnectionString = asModSaleInvoicePrint.ConnectionString
        conn.Open()
        Dim adp As New OleDbDataAdapter()
        Dim strQuery As String = String.Empty
        strQuery = "select * from parameter"
        adp = New OleDbDataAdapter(strQuery, conn)
        adp.Fill(dt)
        adp.Dispose()
        conn.Close()
        conn.Dispose()
        ' When CustomHeadReport is False the heading text is built here; otherwise an empty
        ' heading is passed.
        If dt.Rows(0)("CustomHeadReport") = False Then
            rCompHead = CompanyHeadDosGeneralReportNew_NET(1)
        Else
            rCompHead = ""
        End If

        ' Label14 and Label15 are passed to the layout call unchanged, with Val reading the
        ' leading number and giving 0 when there is none.
        Line1 = Val(frm.Label14.Text)
        Line2 = Val(frm.Label15.Text)
        doubleStrikeOn = Chr(27) & "G"
        doubleStrikeOff = Chr(27) & "H"
        gstr = gridReportTitle
        ' MenuDisp values 100, 1000, 10000 and 20000 all make the same call; any other value
        ' leaves rStr unset.
        If MenuDisp = 100 Then
            rStr = SK_PrintTextPages_NET(dgv, normalCondensed, printAreaMode, compHeadFlag, reportHeadFlag, pageNoFlag, rCompHead, gstr, pageLengthLines, strLnSpacing, vLineFlag, hLineFlag, paperColumns, collateFlag, fromPage, toPage, doubleStrikeOn, doubleStrikeOff, Line1, Line2, Nothing)
        Else
            If MenuDisp = 1000 Then
                rStr = SK_PrintTextPages_NET(dgv, normalCondensed, printAreaMode, compHeadFlag, reportHeadFlag, pageNoFlag, rCompHead, gstr, pageLengthLines, strLnSpacing, vLineFlag, hLineFlag, paperColumns, collateFlag, fromPage, toPage, doubleStrikeOn, doubleStrikeOff, Line1, Line2, Nothing)
            Else
                If MenuDisp = 10000 Then
                    rStr = SK_PrintTextPages_NET(dgv, normalCondensed, printAreaMode, compHeadFlag, reportHeadFlag, pageNoFlag, rCompHead, gstr, pageLengthLines, strLnSpacing, vLineFlag, hLineFlag, paperColumns, collateFlag, fromPage, toPage, doubleStrikeOn, doubleStrikeOff, Line1, Line2, Nothing)
                Else
                    If MenuDisp = 20000 Then
                        rStr = SK_PrintTextPages_NET(dgv, normalCondensed, printAreaMode, compHeadFlag, reportHeadFlag, pageNoFlag, rCompHead, gstr, pageLengthLines, strLnSpacing, vLineFlag, hLineFlag, paperColumns, collateFlag, fromPage, toPage, doubleStrikeOn, doubleStrikeOff, Line1, Line2, Nothing)
                    End If
                End If
            End If
        End If

        Dim strFileName As String
        ' Each folder level is created in turn if absent, and an old Print.Txt is deleted before
        ' the file is opened for output.
        FilPath = WAreaAppPath & "\OPERATION"
        If Not System.IO.Directory.Exists(FilPath) Then System.IO.Directory.CreateDirectory(FilPath)
        FilPath = WAreaAppPath & "\OPERATION\PRINTING"
        If Not System.IO.Directory.Exists(FilPath) Then System.IO.Directory.CreateDirectory(FilPath)
        strFileName = FilPath & "\Print.Txt"
        If System.IO.File.Exists(strFileName) Then
            System.IO.File.Delete(strFileName)
        End If
        ' Each "|P|M|S|" marks a printed line, and a line starting with "|~|" loses that marker,
        ' is trimmed, and is wrapped in the same codes as doubleStrikeOn and doubleStrikeOff.
        InvAy = Split(rStr, "|P|M|S|")
        ' File number 1 stays open through every Print call below and is released only by
        ' FileClose(1) at the end.
        FileOpen(1, FilPath & "\Print.Txt", OpenMode.Output)
        TearOffReport_NET()
        Print(1, Chr(&H1B) & Chr(&H4F) & Chr(&H12))
        For I = LBound(InvAy) To UBound(InvAy)
            gstr = InvAy(I)
            If Strings.Left(gstr, 3) = "|~|" Then
                Print(1, TAB(1), Chr(18) & Chr(27) & Chr(71) & LTrim(RTrim(Mid(gstr, 4))) & Chr(27) & Chr(72) & Chr(18))
            Else
                If normalCondensed = 0 Then
                    Print(1, TAB(1), Chr(18) & gstr & Chr(18))
                Else
                    Print(1, TAB(1), Chr(15) & gstr & Chr(15))
                End If
            End If
        Next
        ' With PageEjectReport True, a form-feed character ends the file after the last line.
        If dt.Rows(0)("PageEjectReport") = True Then
            Print(1, Chr(&HC))
        End If
        FileClose(1)
    End Function
End Class
