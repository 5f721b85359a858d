Imports System.IO
Imports ADODB

Partial Friend Class PrintDialog
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Starts this program in DOSP_PREVIEW mode for the entry type (Tag), record number(s) (Text5),
    ''' format (Combo1) and copies (Text4). That run writes the print file and then printconf.txt,
    ''' which Command1 waits for. Returns the print file's path under the program folder.
    ''' </summary>
    Private Function PrintDialogPrint() As String
        ' Mtable starts as the lowercased Tag, and only the listed entry types replace it, so an
        ' unlisted Tag is used as its own table name.
        Dim Mtable As String = LCase(Trim(Tag))
        Select Case UCase(Trim(Tag))
            Case "DISTRIBUTION" : Mtable = "sale"
            Case "PACKINGSLIP" : Mtable = "pack"
            Case "MONEYRECEIPT" : Mtable = "money"
            Case "CREDITNOTE" : Mtable = "credit"
            Case "DEBITNOTE" : Mtable = "debit"
            Case "SALEORDER" : Mtable = "orderin"
            Case "ORDERFORM" : Mtable = "companyorder"
            Case "GODOWNTRANSFER" : Mtable = "StockTransfer"
        End Select
        ' A printconf.txt left by an earlier job would end the wait at once.
        If File.Exists(Application.StartupPath & "\printconf.txt") Then File.Delete(Application.StartupPath & "\printconf.txt")
        ' The program relaunches itself hidden, with the arguments joined by "|PMS|" and the first
        ' argument split by "@". For example, Tag "DISTRIBUTION", Text5 "12", Combo1 "A" and Text4
        ' "2" give "DOSP_PREVIEW@DISTRIBUTION@12@A@2@sale@saledetail@\print.txt@". Shell does not
        ' wait for that run to finish.
        Shell("""" & Reflection.Assembly.GetExecutingAssembly().Location & """ " & String.Join("|PMS|", {"DOSP_PREVIEW@" & Tag & "@" & Text5.Text & "@" & Combo1.Text & "@" & Val(Text4.Text) & "@" & Mtable & "@" & Mtable & "detail@\print.txt@",
              "", "", "", "", "", "", "", "", LoginOperator, asModSaleInvoicePrint.ConnectionString, "", PrinterNamejk}), AppWinStyle.Hide)
        ' The relative path comes back right after Shell, so the file may not be written yet when
        ' the caller gets it.
        Return "\print.txt"
    End Function

    ''' <summary>
    ''' The flex-grid twin of PrintPagesReport_NET: writes the grid held in frm.PTempFormforPrint
    ''' as text to OPERATION\PRINTING\Print.Txt.
    ''' </summary>
    Function PrintPagesReport(Optional ByVal frm As Object = Nothing)
        ' A failing statement is skipped, so its variable keeps its old value, and the file is
        ' still written from whatever rStr holds.
        On Error Resume Next
        Dim rStr, gstr, InvAy, I, FilPath, rCompHead
        Dim normalCondensed, printAreaMode, compHeadFlag, reportHeadFlag, pageNoFlag, strLnSpacing, vLineFlag, hLineFlag, paperColumns, fromPage, toPage
        normalCondensed = If(frm.Option1.Checked, 0, 1)
        printAreaMode = If(frm.Option3.Checked, 0, If(frm.Option4.Checked, 2, 1))
        compHeadFlag = If(frm.Check1.Checked, 1, 0)
        reportHeadFlag = If(frm.Check2.Checked, 1, 0)
        pageNoFlag = If(frm.Check5.Checked, 1, 0)
        strLnSpacing = Val(frm.ComboBox2.Text) - 1
        vLineFlag = If(frm.Check7.Checked, 1, 0)
        hLineFlag = If(frm.Check8.Checked, 1, 0)
        paperColumns = If(Val(frm.Text2.Text) >= 11, 132, 80)
        ' Empty, zero or non-numeric Text6 gives a fromPage of 1. toPage is kept only when it lies
        ' between 1 and the count shown in Label13, and is 0 otherwise. For example, with Label13
        ' "5", Text7 "9" gives 0.
        fromPage = If(Val(frm.Text6.Text) > 0, CLng(Val(frm.Text6.Text)), 1)
        toPage = If(Val(frm.Text7.Text) > 0 And Val(frm.Text7.Text) <= Val(frm.Label13.Text), CLng(Val(frm.Text7.Text)), 0)
        ' The recordset stays open after this, so the PageEjectReport check at the end can still
        ' read it.
        If Mytable328.State = ObjectStateEnum.adStateOpen Then Mytable328.Close()
        Mytable328.Open("select * from parameter", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If Mytable328.Fields("CustomHeadReport").Value = False Then rCompHead = CompanyHeadDosGeneralReportNew(1) Else rCompHead = ""
        ' For any other MenuDisp, rStr stays empty, and the file gets only the control codes and
        ' the optional form feed.
        If MenuDisp = 100 Or MenuDisp = 1000 Or MenuDisp = 10000 Or MenuDisp = 20000 Then
            ' The label shows a literal ampersand as "&&", so the title is unescaped before
            ' printing.
            rStr = SK_PrintTextPages(frm.PTempFormforPrint, normalCondensed, printAreaMode, compHeadFlag, reportHeadFlag, pageNoFlag, rCompHead, lblTitle.Text.Replace("&&", "&"), 72, strLnSpacing, vLineFlag, hLineFlag, paperColumns, 0, fromPage, toPage, Chr(27) & "G", Chr(27) & "H", Val(frm.Label14.Text), Val(frm.Label15.Text))
        End If
        FilPath = WAreaAppPath & "\OPERATION"
        If Not Directory.Exists(FilPath) Then Directory.CreateDirectory(FilPath)
        FilPath = WAreaAppPath & "\OPERATION\PRINTING"
        If Not Directory.Exists(FilPath) Then Directory.CreateDirectory(FilPath)
        If File.Exists(FilPath & "\Print.Txt") Then File.Delete(FilPath & "\Print.Txt")
        InvAy = Split(rStr, "|P|M|S|")
        ' File number 1 is fixed, and FileClose(1) at the end releases it.
        FileOpen(1, FilPath & "\Print.Txt", OpenMode.Output)
        TearOffReport()
        Print(1, Chr(&H1B) & Chr(&H4F) & Chr(&H12))
        For I = LBound(InvAy) To UBound(InvAy)
            gstr = InvAy(I)
            ' Parts split on "|P|M|S|" that start with "|~|" lose that marker and their outer
            ' spaces. They are then wrapped in ESC G and ESC H.
            If Strings.Left(gstr, 3) = "|~|" Then
                Print(1, TAB(1), Chr(18) & Chr(27) & Chr(71) & LTrim(RTrim(Mid(gstr, 4))) & Chr(27) & Chr(72) & Chr(18))
            ElseIf normalCondensed = 0 Then
                ' Option1 gives normalCondensed 0, which wraps each line in Chr(18). Otherwise
                ' each line is wrapped in Chr(15).
                Print(1, TAB(1), Chr(18) & gstr & Chr(18))
            Else
                Print(1, TAB(1), Chr(15) & gstr & Chr(15))
            End If
        Next
        ' A form feed is added only when the parameter row has PageEjectReport set.
        If Mytable328.Fields("PageEjectReport").Value = True Then Print(1, Chr(&HC))
        FileClose(1)
    End Function
End Class
