Imports ADODB
Imports AlneLor.asModSaleInvoicePrint
Imports System.Data.OleDb
Partial Class PrintDialog
    Inherits System.Windows.Forms.Form

    Public WithEvents Label15 As System.Windows.Forms.Label
    Public WithEvents Label14 As System.Windows.Forms.Label
    Public WithEvents Label13 As System.Windows.Forms.Label

    ''' <summary>
    ''' frm is late-bound, so it must expose the Option, Check, Text, ComboBox2 and Label controls
    ''' read below.
    ''' </summary>
    Function PrintPagesReport_NET(Optional ByRef frm As Object = Nothing, Optional dgv As DataGridView = Nothing, Optional GstTilal As String = "")
        ' Because of On Error Resume Next, a failing step (no row in parameter, a control missing
        ' on frm, a file error) is skipped and the next line still runs, so the print file may
        ' still be written with whatever was built.
        On Error Resume Next
        Dim rStr, gstr
        Dim PgSize, FtSize, rItalicOnStr, rCompHead, rInvCustDet, rGstTot, rDrftFtStr, rLQFtStr, strLnSpacing, rDefHead, rCpyWdth, rBold
        Dim Line1 As Long, Line2 As Long
        Dim asOrigi As Long, asDuplc As Long
        Dim asCtcc As String, asDtcc As String
        Dim InvAy
        Dim I
        Dim FilPath As String
        Dim VB6

        If frm.Option1.Checked = True Then
            PgSize = 0
        Else
            PgSize = 1
        End If

        If frm.Option3.Checked = True Then
            FtSize = 0
        Else
            If frm.Option4.Checked = True Then
                FtSize = 2
            Else
                FtSize = 1
            End If
        End If

        If frm.Check1.Checked = True Then
            rItalicOnStr = 1
        Else
            rItalicOnStr = 0
        End If

        If frm.Check2.Checked = True Then
            rDefHead = 1
        Else
            rDefHead = 0
        End If

        If frm.Check5.Checked = True Then
            rInvCustDet = 1
        Else
            rInvCustDet = 0
        End If

        rCompHead = 4
        VB6 = 1
        rCpyWdth = 72
        ' The chosen spacing is passed one lower: "2" gives 1, and empty or non-numeric text gives
        ' -1.
        strLnSpacing = Val(frm.ComboBox2.Text) - 1
        If frm.Check7.Checked = True Then
            rDrftFtStr = 1
        Else
            rDrftFtStr = 0
        End If

        If frm.Check8.Checked = True Then
            rLQFtStr = 1
        Else
            rLQFtStr = 0
        End If
        rGstTot = 80
        If Val(frm.Text2.Text) >= 11 Then 'Added on 11-03-2016
            rGstTot = 132
        Else
            rGstTot = 80
        End If
        rBold = 0

        ' Original copies fall back to 1 when Text6 is empty, zero or negative, and CLng rounds a
        ' fraction, so "2.7" gives 3.
        If Val(frm.Text6.Text) > 0 Then
            asOrigi = CLng(Val(frm.Text6.Text))
        Else
            asOrigi = 1
        End If

        ' Duplicate copies are kept only from 1 up to the number in Label13, so with Label13 "3"
        ' and Text7 "5" the count becomes 0.
        If Val(frm.Text7.Text) > 0 And Val(frm.Text7.Text) <= Val(frm.Label13.Text) Then 'Checking Copies are Entered Correctly 05-11-2012
            asDuplc = CLng(Val(frm.Text7.Text))
        Else
            asDuplc = 0
        End If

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
        ' When CustomHeadReport is set, the heading is empty, so the company heading built here
        ' never prints.
        If dt.Rows(0)("CustomHeadReport") = False Then
            rCompHead = CompanyHeadDosGeneralReportNew_NET(1)
        Else
            rCompHead = ""
        End If

        Line1 = Val(frm.Label14.Text)
        Line2 = Val(frm.Label15.Text)
        asCtcc = Chr(27) & "G"
        asDtcc = Chr(27) & "H"
        gstr = GstTilal
        ' All four menu codes make the same call, and any other MenuDisp leaves rStr empty, so no
        ' report text is written.
        If MenuDisp = 100 Then
            rStr = SK_PrintTextPages_NET(dgv, PgSize, FtSize, rItalicOnStr, rDefHead, rInvCustDet, rCompHead, gstr, rCpyWdth, strLnSpacing, rDrftFtStr, rLQFtStr, rGstTot, rBold, asOrigi, asDuplc, asCtcc, asDtcc, Line1, Line2, Nothing)
        Else
            If MenuDisp = 1000 Then
                rStr = SK_PrintTextPages_NET(dgv, PgSize, FtSize, rItalicOnStr, rDefHead, rInvCustDet, rCompHead, gstr, rCpyWdth, strLnSpacing, rDrftFtStr, rLQFtStr, rGstTot, rBold, asOrigi, asDuplc, asCtcc, asDtcc, Line1, Line2, Nothing)
            Else
                If MenuDisp = 10000 Then
                    rStr = SK_PrintTextPages_NET(dgv, PgSize, FtSize, rItalicOnStr, rDefHead, rInvCustDet, rCompHead, gstr, rCpyWdth, strLnSpacing, rDrftFtStr, rLQFtStr, rGstTot, rBold, asOrigi, asDuplc, asCtcc, asDtcc, Line1, Line2, Nothing)
                Else
                    If MenuDisp = 20000 Then
                        rStr = SK_PrintTextPages_NET(dgv, PgSize, FtSize, rItalicOnStr, rDefHead, rInvCustDet, rCompHead, gstr, rCpyWdth, strLnSpacing, rDrftFtStr, rLQFtStr, rGstTot, rBold, asOrigi, asDuplc, asCtcc, asDtcc, Line1, Line2, Nothing)
                    End If
                End If
            End If
        End If

        Dim strFileName As String
        FilPath = WAreaAppPath & "\OPERATION"
        If Not System.IO.Directory.Exists(FilPath) Then System.IO.Directory.CreateDirectory(FilPath)
        FilPath = WAreaAppPath & "\OPERATION\PRINTING"
        If Not System.IO.Directory.Exists(FilPath) Then System.IO.Directory.CreateDirectory(FilPath)
        strFileName = FilPath & "\Print.Txt"
        ' Each run replaces the previous Print.Txt.
        If System.IO.File.Exists(strFileName) Then
            System.IO.File.Delete(strFileName)
        End If
        ' Each "|P|M|S|" marks a printed line, and a line starting with "|~|" loses that marker,
        ' is trimmed, and is wrapped in the same codes as asCtcc and asDtcc.
        InvAy = Split(rStr, "|P|M|S|")
        FileOpen(1, FilPath & "\Print.Txt", OpenMode.Output)
        TearOffReport_NET()
        Print(1, Chr(&H1B) & Chr(&H4F) & Chr(&H12))
        For I = LBound(InvAy) To UBound(InvAy)
            gstr = InvAy(I)
            If Strings.Left(gstr, 3) = "|~|" Then
                Print(1, TAB(1), Chr(18) & Chr(27) & Chr(71) & LTrim(RTrim(Mid(gstr, 4))) & Chr(27) & Chr(72) & Chr(18))
            Else
                ' Option1 wraps every line in Chr(18), and otherwise Chr(15) is used.
                If PgSize = 0 Then
                    Print(1, TAB(1), Chr(18) & gstr & Chr(18))
                Else
                    Print(1, TAB(1), Chr(15) & gstr & Chr(15))
                End If
            End If
        Next
        ' Chr(&HC) is a form feed and is only sent when PageEjectReport is set.
        If dt.Rows(0)("PageEjectReport") = True Then
            Print(1, Chr(&HC))
        End If
        FileClose(1)
    End Function
End Class
