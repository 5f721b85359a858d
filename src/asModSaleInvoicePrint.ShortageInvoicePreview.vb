' Builds a Crystal Reports shortage report for the invoice numbers in P_Invno, then either
' previews it in a modal viewer form or exports it to a file and opens that file. The invoice list
' is normalised to numbers first. Two UPDATE statements then rebuild product.compdetail for the
' products on those invoices. Seven ADO recordsets are opened on one connection and bound by
' position to report tables 0 to 6, and paper, orientation, margin and printer settings are
' applied before output. Cleanup closes the recordsets, the connection and the report, and then
' moves a temporary report file over the report file in WArea if one exists.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports ADODB
Imports CrystalDecisions.Shared
Imports Microsoft.VisualBasic.Compatibility

Partial Module asModSaleInvoicePrint

    Public Function SK_ShortageInvoicePreview(ByRef P_RptName As String, ByRef P_Invno As String, ByRef P_MTable As String, ByRef P_Dtable As String, Optional ByRef P_Type As Integer = 0, Optional ByRef P_PrtSetup As Integer = 0, Optional ByRef P_Papersize As Integer = 0, Optional ByRef P_Height As Integer = 0, Optional ByRef P_Width As Integer = 0, Optional ByRef P_Orientation As Integer = 0, Optional ByRef P_Top As Integer = 0, Optional ByRef P_Bottom As Integer = 0, Optional ByRef P_Left As Integer = 0, Optional ByRef P_Right As Integer = 0, Optional ByRef NoofCopies As Short = 0)
        ' Every statement below runs under On Error Resume Next, so a failing step, such as a
        ' missing report table or a recordset that does not open, is skipped and execution
        ' continues with the next one.
        On Error Resume Next
        Dim Con As ADODB.Connection
        Dim MSTR, DSTR, [CSTR], PNSTR, PRSTR, PDSTR, STSTR, CMPSTR, PCMTRSTR As ADODB.Recordset
        Dim OBJFSO As Object
        Dim cTab, PTab, PTab1, PTab2, PTab3, PTab4, PTab5 As CrystalDecisions.CrystalReports.Engine.Table
        Dim FFPath As String
        Dim SourceFile, DestinationFile, TmpString As String
        Dim JK As Integer
        Dim CopyNoList As String
        Dim id As Integer

        Dim xrfrm As New Sk_FrmReport
        Dim objForm As Sk_FrmReport
        objForm = xrfrm

        Dim SQL1 As String
        Dim Tmpsql, MNOT1Q As String

        ' NoofCopies decides which Pcopymaster rows are loaded for table 6.
        JK = NoofCopies

        ' The normalised list is spliced directly into every IN clause below, so each element is a
        ' plain number.
        Dim InvList As String = Sk_NumericInList(P_Invno)

        ' Builds a quoted list of copy numbers from 1 up to the count: 3 gives '1','2','3', while
        ' 0 or a negative count gives just '1'.
        CopyNoList = ""
        If Val(JK) > 0 Then
            id = 1
            Do Until Val(id) > Val(JK)
                If CopyNoList = "" Then
                    CopyNoList = "'" & id & "'"
                Else
                    CopyNoList = CopyNoList & "," & "'" & id & "'"
                End If
                id = id + 1
            Loop
        Else
            CopyNoList = "'1'"
        End If

        Con = New ADODB.Connection
        MSTR = New ADODB.Recordset
        DSTR = New ADODB.Recordset
        [CSTR] = New ADODB.Recordset
        PNSTR = New ADODB.Recordset
        PRSTR = New ADODB.Recordset
        PDSTR = New ADODB.Recordset
        STSTR = New ADODB.Recordset
        CMPSTR = New ADODB.Recordset

        PCMTRSTR = New ADODB.Recordset

        Con.Open(ConnectionString)

        objForm.Text = "Print Preview"

        'Set Crystal Report Object
        Dim myReportDocument As CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim Rpath As String

        'Create New Instance of Main Report
        myReportDocument = Nothing
        myReportDocument = New CrystalDecisions.CrystalReports.Engine.ReportDocument
        ' The report file is loaded from the WArea folder, and the same path is the copy target
        ' during cleanup.
        Rpath = WArea & "\" & P_RptName

        myReportDocument.FileName = Rpath

        'Rebinding tables into report
        cTab = myReportDocument.Database.Tables(0)
        PTab = myReportDocument.Database.Tables(1)
        PTab1 = myReportDocument.Database.Tables(2)
        PTab2 = myReportDocument.Database.Tables(3)
        PTab3 = myReportDocument.Database.Tables(4)
        PTab4 = myReportDocument.Database.Tables(5)
        PTab5 = myReportDocument.Database.Tables(6)

        ' Correlated subquery counting the detail rows for the outer query's product on the listed
        ' invoices, so the updates touch only products that appear on those invoices.
        SQL1 = "Select Count(" & P_Dtable & ".Pno1) From " & P_Dtable & " Where " & P_Dtable & ".Pno1 = Product.Pno1 And " & P_Dtable & ".invno in (" & InvList & ")"

        ' Clears compdetail on matched products before the next statement rebuilds it.
        PNSTR.Open("UPDATE product INNER JOIN (prodcompdetail INNER JOIN [comp] ON prodcompdetail.compno = [comp].compno) ON product.pno1 = prodcompdetail.pno" & _
            " SET product.compdetail = null" & _
            " Where iif((" & SQL1 & ") Is Not Null,(" & SQL1 & "),0) > (0)", Con, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic)

        ' Appends each matched comp name to the current value with " + " between names, so without
        ' the reset above, names from an earlier run would stay in front. An action query leaves
        ' PNSTR closed, which lets the same object be reopened for the detail rows.
        PNSTR.Open("UPDATE product INNER JOIN (prodcompdetail INNER JOIN [comp] ON prodcompdetail.compno = [comp].compno) ON product.pno1 = prodcompdetail.pno" & _
            " SET product.compdetail = iif(product.compdetail Is Not Null,product.compdetail + ' + ' + [comp].compname,[comp].compname)" & _
            " Where iif((" & SQL1 & ") Is Not Null,(" & SQL1 & "),0) > (0)", Con, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic)
        ' Master rows for the listed invoices, bound to report table 0.
        MSTR.Open("Select * From " & P_MTable & " Where Invno in (" & InvList & ")", Con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        ' Pivots OutDetailVariety by QFR. Rows with a null or 'Q' value put columns [1]..[15] into
        ' the A group, 'F' rows into B and 'R' rows into C, with zeros elsewhere, and rows with
        ' any other QFR are left out. SUM grouped by invno, pno1, batchno, productPos and EntType
        ' then merges them into one row per key. For example, a 'Q' row with [3]=2 and an 'F' row
        ' with [3]=4 for the same key give UV3=2, FUV3=4 and RUV3=0. Val(invno) lets text invoice
        ' numbers match the numeric list.
        Tmpsql = "SELECT invno, pno1, batchno, productPos,EntType" & _
        ", SUM(A) AS UV1" & _
        ", SUM(A1) AS UV2" & _
        ", SUM(A2) AS UV3" & _
        ", SUM(A3) AS UV4" & _
        ", SUM(A4) AS UV5" & _
        ", SUM(A5) AS UV6" & _
        ", SUM(A6) AS UV7" & _
        ", SUM(A7)AS UV8" & _
        ", SUM(A8) AS UV9" & _
        ", SUM(A9) AS UV10" & _
        ", SUM(A10) AS UV11" & _
        ", SUM(A11) AS UV12" & _
        ", SUM(A12) AS UV13" & _
        ", SUM(A13) AS UV14" & _
        ", SUM(A14) AS UV15" & _
        ", SUM(B) AS FUV1" & _
        ",SUM(B1) AS FUV2" & _
        ", SUM(B2) AS FUV3" & _
        ", SUM(B3) AS FUV4" & _
        ", SUM(B4) AS FUV5" & _
        ", SUM(B5) AS FUV6" & _
        ", SUM(B6) AS FUV7" & _
        ", SUM(B7) AS FUV8" & _
        ", SUM(B8) AS FUV9" & _
        ", SUM(B9)AS FUV10" & _
        ", SUM(B10) AS FUV11" & _
        ", SUM(B11) AS FUV12" & _
        ", SUM(B12) AS FUV13" & _
        ", SUM(B13) AS FUV14" & _
        ", SUM(B14) AS FUV15" & _
        ", SUM(C) AS RUV1" & _
        ", SUM(C1) AS RUV2" & _
        ", SUM(C2)AS RUV3" & _
        ", SUM(C3) AS RUV4" & _
        ", SUM(C4) AS RUV5" & _
        ", SUM(C5) AS RUV6" & _
        ", SUM(C6) AS RUV7" & _
        ", SUM(C7) AS RUV8" & _
        ", SUM(C8) AS RUV9" & _
        ", SUM(C9) AS RUV10" & _
        ", SUM(C10)AS RUV11" & _
        ", SUM(C11) AS RUV12" & _
        ", SUM(C12) AS RUV13" & _
        ", SUM(C13) AS RUV14" & _
        ", SUM(C14) AS RUV15 FROM " & _
        "(SELECT  invno, pno1, batchno, productPos,EntType, [1] AS A" & _
        ", [2] AS A1" & _
        ", [3] AS A2" & _
        ", [4] AS A3" & _
        ", [5] AS A4" & _
        ", [6] AS A5" & _
        ", [7] AS A6" & _
        ", [8] AS A7" & _
        ", [9] AS A8" & _
        ", [10] AS A9" & _
        ", [11] AS A10," & _
        "[12] AS A11" & _
        ", [13] AS A12" & _
        ", [14] AS A13" & _
        ", [15] AS A14" & _
        ", 0 AS B" & _
        ", 0 AS B1" & _
        ", 0 AS B2" & _
        ", 0 AS B3" & _
        ", 0 AS B4" & _
        ", 0 AS B5" & _
        ", 0 AS B6" & _
        ", 0 AS B7" & _
        ", 0 AS B8" & _
        ", 0 AS B9" & _
        ", 0 AS B10," & _
        "0 AS B11" & _
        ", 0 AS B12" & _
        ", 0 AS B13" & _
        ", 0 AS B14" & _
        ", 0 AS C" & _
        ", 0 AS C1" & _
        ", 0 AS C2" & _
        ", 0 AS C3" & _
        ", 0 AS C4" & _
        ", 0 AS C5" & _
        ", 0 AS C6" & _
        ", 0 AS C7" & _
        ", 0 AS C8" & _
        ", 0 AS C9" & _
        ", 0 AS C10" & _
        ", 0 AS C11" & _
        ", 0 AS C12" & _
        ", 0 AS C13" & _
        ", 0 AS C14" & _
        " From OutDetailVariety WHERE IIF(OutDetailVariety.QFR IS NULL,'Q',OutDetailVariety.QFR) = ('Q') AND (Val(invno) IN (" & InvList & "))" & _
        "Union All " & _
        "SELECT invno, pno1, batchno, productPos,EntType, 0 AS A" & _
        ", 0 AS A1" & _
        ", 0 AS A2" & _
        ", 0 AS A3" & _
        ", 0 AS A4" & _
        ", 0 AS A5" & _
        ", 0 AS A6" & _
        ", 0 AS A7" & _
        ", 0 AS A8" & _
        ", 0 AS A9" & _
        ", 0 AS A10" & _
        ", 0 AS A11" & _
        ", 0 AS A12," & _
        "0 AS A13" & _
        ", 0 AS A14" & _
        ", [1] AS B" & _
        ", [2] AS B1" & _
        ", [3] AS B2" & _
        ", [4] AS B3" & _
        ", [5] AS B4" & _
        ", [6] AS B5" & _
        ", [7] AS B6" & _
        ", [8] AS B7" & _
        ", [9] AS B8" & _
        ", [10] AS B9" & _
        ", [11] AS B10" & _
        ", [12] AS B11" & _
        ", [13] AS B12" & _
        ", [14] AS B13" & _
        ", [15] AS B14" & _
        ", 0 AS C" & _
        ", 0 AS C1" & _
        ", 0 AS C2" & _
        ", 0 AS C3" & _
        ", 0 AS C4" & _
        ", 0 AS C5" & _
        ", 0 AS C6" & _
        ", 0 AS C7" & _
        ", 0 AS C8" & _
        ", 0 AS C9" & _
        ", 0 AS C10" & _
        ", 0 AS C11,0 AS C12" & _
        ", 0 AS C13" & _
        ", 0 AS C14 " & _
        "FROM OutDetailVariety OutDetailVariety_2 WHERE (QFR = 'F') AND (Val(invno) IN (" & InvList & "))" & _
        " Union All " & _
        "SELECT invno, pno1, batchno, productPos,EntType, 0 AS A" & _
        ", 0 AS A1" & _
        ", 0 AS A2" & _
        ", 0 AS A3" & _
        ", 0 AS A4" & _
        ", 0 AS A5" & _
        ", 0 AS A6" & _
        ", 0 AS A7" & _
        ", 0 AS A8" & _
        ", 0 AS A9" & _
        ", 0 AS A10" & _
        ", 0 AS A11" & _
        ", 0 AS A12," & _
        "0 AS A13" & _
        ", 0 AS A14" & _
        ", 0 AS B" & _
        ", 0 AS B1" & _
        ", 0 AS B2" & _
        ", 0 AS B3" & _
        ", 0 AS B4" & _
        ", 0 AS B5" & _
        ", 0 AS B6" & _
        ", 0 AS B7" & _
        ", 0 AS B8" & _
        ", 0 AS B9" & _
        ", 0 AS B10" & _
        ", 0 AS B11" & _
        ", 0 AS B12" & _
        ", 0 AS B13," & _
        "0 AS B14" & _
        ", [1] AS C" & _
        ", [2] AS C1" & _
        ", [3] AS C2" & _
        ", [4] AS C3" & _
        ", [5] AS C4" & _
        ", [6] AS C5" & _
        ", [7] AS C6" & _
        ", [8] AS C7" & _
        ", [9] AS C8" & _
        ", [10] AS C9" & _
        ", [11] AS C10" & _
        ", [12] AS C11" & _
        ", [13] AS C12," & _
        "[14] AS C13" & _
        ", [15] AS C14 " & _
        "FROM OutDetailVariety OutDetailVariety_1 WHERE (QFR = 'R') AND (Val(invno) IN (" & InvList & ")))" & _
        " derivedtbl_1 GROUP BY invno, pno1, batchno, productPos,EntType"

        ' Returns every detail row of P_Dtable for the listed invoices, left-joined to the pivot
        ' on productPos, batchno, pno1 and invoice number. The last condition maps a missing match
        ' to 3601, so unmatched rows are kept with null UV/FUV/RUV columns, while a matched row
        ' survives only when its EntType is 3601.
        MNOT1Q = "Select " & P_Dtable & ".*," & _
        "AA.UV1 As UV1,AA.UV2 As UV2, " & _
        "AA.UV3 As UV3,AA.UV4 As UV4,AA.UV5 As UV5,AA.UV6 As UV6,AA.UV7 As UV7,AA.UV8 As UV8,AA.UV9 As UV9,AA.UV10 As UV10, " & _
        " AA.UV11 As UV11,AA.UV12 As UV12,AA.UV13 As UV13,AA.UV14 As UV14,AA.UV15 As UV15," & _
        "AA.FUV1 As FUV1,AA.FUV2 As FUV2,AA.FUV3 As FUV3,AA.FUV4 As FUV4,AA.FUV5 As FUV5, " & _
        " AA.FUV6 As FUV6,AA.FUV7 As FUV7,AA.FUV8 As FUV8,AA.FUV9 As FUV9,AA.FUV10 As FUV10," & _
        "AA.FUV11 As FUV11,AA.FUV12 As FUV12,AA.FUV13 As FUV13,AA.FUV14 As FUV14,AA.FUV15 As FUV15, " & _
        " AA.RUV1 As RUV1,AA.RUV2 As RUV2,AA.RUV3 As RUV3,AA.RUV4 As RUV4,AA.RUV5 As RUV5,AA.RUV6 As RUV6,AA.RUV7 As RUV7,AA.RUV8 As RUV8,AA.RUV9 As RUV9,AA.RUV10 As RUV10, " & _
        "AA.RUV11 As RUV11,AA.RUV12 As RUV12,AA.RUV13 As RUV13,AA.RUV14 As RUV14,AA.RUV15 As RUV15" & _
        " From (" & P_Dtable & " LEFT JOIN (" & Tmpsql & ") AS AA ON (" & P_Dtable & ".productPos=AA.productPos) " & _
        " AND (" & P_Dtable & ".batchno=AA.batchno) AND (" & P_Dtable & ".pno1=AA.pno1) AND (" & P_Dtable & ".Invno=Val(AA.INVNO))) Where " & P_Dtable & ".Invno in (" & InvList & ")" & _
        " AND IIF(AA.EntType IS NOT NULL,AA.EntType,3601)=(3601)"

        ' Detail recordset for report table 1.
        PNSTR.Open(MNOT1Q, Con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        ' Party, Product, Stock and Company are read whole and bound to tables 2 to 5, which
        ' leaves the report to link them to the invoice rows.
        PRSTR.Open("Select * From Party", Con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        PDSTR.Open("Select * From Product", Con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        STSTR.Open("Select * From Stock", Con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        CMPSTR.Open("Select * From Company", Con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        ' Copy-master rows for table 6, one per copy number in CopyNoList.
        PCMTRSTR.Open("Select * From Pcopymaster Where Val(Pcopyno) In (" & CopyNoList & ")", Con, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        ' Binding order must match the table positions read above: master, detail, party, product,
        ' stock, company and copy master.
        cTab.SetDataSource(MSTR)
        PTab.SetDataSource(PNSTR)
        PTab1.SetDataSource(PRSTR)
        PTab2.SetDataSource(PDSTR)
        PTab3.SetDataSource(STSTR)
        PTab4.SetDataSource(CMPSTR)
        PTab5.SetDataSource(PCMTRSTR)

        ' Checks the report against the bound data and refreshes it before print options are set.
        myReportDocument.VerifyDatabase()
        myReportDocument.Refresh()

        ' The incoming number is assigned as a paper size directly, except that 256 is replaced by
        ' DefaultPaperSize.
        myReportDocument.PrintOptions.PaperSize = P_Papersize
        If P_Papersize = "256" Then
            myReportDocument.PrintOptions.PaperSize = CType(CrystalDecisions.Shared.PaperSize.DefaultPaperSize, CrystalDecisions.Shared.PaperSize)
        End If

        'Call Orientation and Papersize
        If P_Orientation = 1 Then
            myReportDocument.PrintOptions.PaperOrientation = CType(CrystalDecisions.Shared.PaperOrientation.Portrait, CrystalDecisions.Shared.PaperOrientation)
        End If
        If P_Orientation = 2 Then
            myReportDocument.PrintOptions.PaperOrientation = CType(CrystalDecisions.Shared.PaperOrientation.Landscape, CrystalDecisions.Shared.PaperOrientation)
        End If

        ' The margins read here are changed locally and reach the report only through
        ' ApplyPageMargins below.
        Dim PMTRX As CrystalDecisions.Shared.PageMargins
        PMTRX = myReportDocument.PrintOptions.PageMargins

        'Call Printer Margins
        If P_Top > 0 Then
            Dim ptop As Object = P_Top
            Dim rettop As Integer = Sk_ConvInchtoPixel(ptop)
            P_Top = ptop
            PMTRX.topMargin = rettop
        End If
        ' Same handling as the top margin, for the bottom margin.
        If P_Bottom > 0 Then
            Dim pbottom As Object = P_Bottom
            Dim retbottom As Integer = Sk_ConvInchtoPixel(pbottom)
            P_Bottom = pbottom

            PMTRX.bottomMargin = retbottom
        End If
        ' Same handling, for the left margin.
        If P_Left > 0 Then
            Dim pleft As Object = P_Left
            Dim retleft As Integer = Sk_ConvInchtoPixel(pleft)
            P_Left = pleft

            PMTRX.leftMargin = retleft
        End If
        ' Same handling, for the right margin.
        If P_Right > 0 Then
            Dim pRight As Object = P_Right
            Dim retRight As Integer = Sk_ConvInchtoPixel(pRight)
            P_Right = pRight

            PMTRX.rightMargin = retRight
        End If

        ' Applies all four margins at once, including the ones left unchanged.
        myReportDocument.PrintOptions.ApplyPageMargins(PMTRX)

        'Call Printer Name
        myReportDocument.PrintOptions.PrinterName = PrinterNamejk

        ' P_Type 0 means an on-screen preview. Any other value is passed to the export helper as
        ' the export kind.
        If P_Type = 0 Then

            objForm.Sk_CViewer.ReportSource = myReportDocument

            objForm.Sk_CViewer.Zoom(100)

            ' ShowDialog blocks until the viewer closes, so the cleanup below runs only after the
            ' preview ends.
            objForm.ShowDialog()

        Else

            ' The export name is "SHRT-" followed by the raw invoice text, for example SHRT-12,15
            ' for two invoices.
            TmpString = "SHRT" & "-" & P_Invno
            FFPath = Sk_ExportCrystalReport(myReportDocument, P_Type, TmpString, 1)
            Dim retval
            ' A blank path from the export helper means no file is opened.
            If LTrim(RTrim(FFPath)) <> "" Then
                retval = ShellExecute(xrfrm.Handle.ToInt32, "Open", FFPath, vbNullString, vbNullString, 3)
            End If

        End If

        'Release Memory
        MSTR.Close()
        PNSTR.Close()
        PRSTR.Close()
        PDSTR.Close()
        STSTR.Close()
        CMPSTR.Close()
        PCMTRSTR.Close()

        Con.Close()
        ' The report is closed and disposed before its file in WArea may be overwritten below.
        myReportDocument.Close()
        myReportDocument.Dispose()

        ' If the temporary report file exists, it is copied over the report file that was loaded
        ' at the start and then deleted.
        If Sk_FileExists("Sk_TempReport.rpt") = True Then

            OBJFSO = CreateObject("Scripting.FilesystemObject")
            SourceFile = WArea & "\Sk_TempReport.rpt"
            DestinationFile = WArea & "\" & P_RptName
            OBJFSO.CopyFile(SourceFile, DestinationFile)

            OBJFSO.DeleteFile(SourceFile)

        End If
        ' The form is closed through xrfrm, since objForm only pointed to the same instance.
        objForm = Nothing

        xrfrm.Close()
        Return SK_ShortageInvoicePreview

    End Function

    ''' <summary>
    ''' Splits the comma list and passes each part through Val, which reads leading digits and
    ''' ignores spaces. For example, "12, 15" gives "12,15", "7abc" gives "7", and an empty or
    ''' non-numeric part gives "0". Invariant culture keeps a decimal point as "." whatever the
    ''' machine's locale.
    ''' </summary>
    Private Function Sk_NumericInList(ByVal Value As String) As String
        Dim Parts() As String = Split(Value, ",")
        For i As Integer = 0 To UBound(Parts)
            Parts(i) = Val(Parts(i)).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Next
        Return Join(Parts, ",")
    End Function
End Module
