' Builds a held invoice's Crystal report and either previews it on screen or exports it and opens
' the exported file. The one function opens an ADODB connection and first rewrites the product
' component text for products on the invoice. It then opens recordsets for invoice master, detail
' joined with summed variety quantities, party, product, stock, company and copy rows, and binds
' them by position to the report's first seven tables. Paper size, orientation, margins and
' printer come from the optional arguments and globals. After output, the recordsets, connection
' and report are closed, and a temporary report file, if present, is copied over the report file
' and deleted.
Imports Microsoft.Office.Interop
Imports ADODB
Imports System.Data.OleDb
Imports AlneLor.ImportExportPms
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Runtime.InteropServices

Partial Module asModSaleInvoicePrint



    ''' <summary>
    ''' P_Type 0 means an on-screen preview; any other value is passed to Sk_ExportCrystalReport as
    ''' the export type. Omitted optional numbers arrive as 0. NoofCopies decides which Pcopymaster
    ''' rows are loaded.
    ''' </summary>
    Public Function SK_HoldInvoicePreview(ByRef P_RptName As String, ByRef P_Invno As String,
                                      ByRef P_MTable As String, ByRef P_Dtable As String,
                                      Optional ByRef P_Type As Integer = Nothing, Optional ByRef P_PrtSetup As Integer = Nothing,
                                      Optional ByRef P_Papersize As Integer = Nothing, Optional ByRef P_Height As Integer = Nothing,
                                      Optional ByRef P_Width As Integer = Nothing,
                                      Optional ByRef P_Orientation As Integer = Nothing,
                                      Optional ByRef P_Top As Integer = Nothing, Optional ByRef P_Bottom As Integer = Nothing, Optional ByRef P_Left As Integer = Nothing, Optional ByRef P_Right As Integer = Nothing, Optional ByRef NoofCopies As Short = Nothing)

        ' With this in force a failing step does not stop the function; every later statement
        ' still runs, including the cleanup and file copy at the end.
        On Error Resume Next
        Dim Myfila As Object

        Dim FRptPreview As New Sk_FrmReport
        Dim HoldId As String
        Dim ExportedFile As String
        Dim NewFile, OldFile As String
        ' Normalises the invoice number for the SQL text: "00125" becomes "125", "12abc" becomes
        ' "12", and non-numeric text becomes "0". The invariant culture keeps a decimal point as
        ' "." whatever the machine's locale.
        Dim InvNo As String = Val(P_Invno).ToString(System.Globalization.CultureInfo.InvariantCulture)



        Dim NoofCpy As Integer = NoofCopies
        Dim StrPcopynn As String = ""
        ' Builds a quoted list for the Pcopymaster IN clause: NoofCopies = 3 gives '1','2','3'.
        ' Zero or an omitted value falls back to '1'.
        If Val(NoofCpy) > 0 Then

            For L = 1 To NoofCpy
                If StrPcopynn = "" Then
                    StrPcopynn = "'" & L & "'"
                Else
                    StrPcopynn = StrPcopynn & ",'" & L & "'"
                End If

            Next
        Else
            StrPcopynn = "'1'"
        End If
        Dim Cn As Connection
        Dim mRs As Recordset
        Dim mRs1 As Recordset
        Dim Mrs2 As Recordset
        Dim mRs3 As Recordset
        Dim mRs4 As Recordset
        Dim mRs5 As Recordset
        Dim mRs6 As Recordset
        Dim mRs7 As Recordset
        Dim mRs8 As Recordset

        Cn = New ADODB.Connection
        mRs = New ADODB.Recordset
        mRs1 = New ADODB.Recordset
        Mrs2 = New ADODB.Recordset
        mRs3 = New ADODB.Recordset
        mRs4 = New ADODB.Recordset
        mRs5 = New ADODB.Recordset
        mRs6 = New ADODB.Recordset
        mRs7 = New ADODB.Recordset
        mRs8 = New ADODB.Recordset
        Cn.Open(ConnectionString)


        FRptPreview.Text = "Print Preview"
        Dim rpt As ReportDocument = Nothing
        Dim Path2 As String
        rpt = New ReportDocument()
        Dim ReportPath As String = WArea & "\" & P_RptName
        Path2 = ReportPath
        rpt.FileName = (Path2)
        Dim Table As Table
        Dim Table1 As Table
        Dim Table2 As Table
        Dim table3 As Table
        Dim table4 As Table
        Dim table5 As Table
        Dim Table6 As Table

        Dim CRiteriaProd As String

        ' Report tables are taken by position, so the .rpt file must hold at least seven tables in
        ' this order. The SetDataSource calls below rely on the same order.
        Table = rpt.Database.Tables.Item(0)
        Table1 = rpt.Database.Tables.Item(1)
        Table2 = rpt.Database.Tables.Item(2)
        table3 = rpt.Database.Tables.Item(3)
        table4 = rpt.Database.Tables.Item(4)
        table5 = rpt.Database.Tables.Item(5)
        Table6 = rpt.Database.Tables.Item(6)


        ' Correlated subquery counting this invoice's detail rows for the product being updated.
        ' The two updates use it so that only products on this invoice are touched.
        CRiteriaProd = "Select Count(" & P_Dtable & ".Pno1) From " & P_Dtable & " Where " & P_Dtable & ".Pno1 = Product.Pno1 And " & P_Dtable & ".invno = (" & Val(P_Invno) & ")"


        ' Clears compdetail before the next statement appends component names. Without this,
        ' repeated previews would keep adding names onto the earlier text. The cursor and lock
        ' values 2, 2 are adOpenDynamic and adLockPessimistic.
        mRs1.Open("UPDATE product INNER JOIN (prodcompdetail INNER JOIN [comp] ON prodcompdetail.compno = [comp].compno) ON product.pno1 = prodcompdetail.pno SET product.compdetail = null Where iif((" & CRiteriaProd & ") Is Not Null,(" & CRiteriaProd & "),0) > (0)", Cn, 2, 2)
        ' Each matching component row appends its compname to compdetail, joined with ' + ', so a
        ' product with components A and B gets the text "A + B".
        mRs1.Open("UPDATE product INNER JOIN (prodcompdetail INNER JOIN [comp] ON prodcompdetail.compno = [comp].compno) ON product.pno1 = prodcompdetail.pno SET product.compdetail = iif(product.compdetail Is Not Null,product.compdetail + ' + ' + [comp].compname,[comp].compname) Where iif((" & CRiteriaProd & ") Is Not Null,(" & CRiteriaProd & "),0) > (0)", Cn, 2, 2)


        mRs.Open("Select * From " & P_MTable & " Where Invno IN( " & InvNo & ")", Cn,
                          CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)


        ' Pivots OutDetailVariety columns [1]..[15] into three groups by QFR. 'Q' or null goes to
        ' UV1-15, 'F' to FUV1-15 and 'R' to RUV1-15. Each UNION ALL branch zero-fills the other
        ' two groups, and the outer SUM per invno/pno1/batchno/productPos/EntType merges them into
        ' one row. For example, an 'F' row with [2]=4 adds 4 to FUV2 and 0 to UV2 and RUV2.
        Dim StrVariety As String = "SELECT invno, pno1, batchno, productPos,EntType, SUM(A) AS UV1, SUM(A1) AS UV2, SUM(A2) AS UV3, SUM(A3) AS UV4, SUM(A4) AS UV5, SUM(A5) AS UV6, SUM(A6) AS UV7, SUM(A7)AS UV8, SUM(A8) AS UV9, SUM(A9) AS UV10, SUM(A10) AS UV11, SUM(A11) AS UV12, SUM(A12) AS UV13, SUM(A13) AS UV14, SUM(A14) AS UV15, SUM(B) AS FUV1,SUM(B1) AS FUV2, SUM(B2) AS FUV3, SUM(B3) AS FUV4, SUM(B4) AS FUV5, SUM(B5) AS FUV6, SUM(B6) AS FUV7, SUM(B7) AS FUV8, SUM(B8) AS FUV9, SUM(B9)AS FUV10, SUM(B10) AS FUV11, SUM(B11) AS FUV12, SUM(B12) AS FUV13, SUM(B13) AS FUV14, SUM(B14) AS FUV15, SUM(C) AS RUV1, SUM(C1) AS RUV2, SUM(C2)AS RUV3, SUM(C3) AS RUV4, SUM(C4) AS RUV5, SUM(C5) AS RUV6, SUM(C6) AS RUV7, SUM(C7) AS RUV8, SUM(C8) AS RUV9, SUM(C9) AS RUV10, SUM(C10)AS RUV11, SUM(C11) AS RUV12, SUM(C12) AS RUV13, SUM(C13) AS RUV14, SUM(C14) AS RUV15 FROM " _
            & "(SELECT  invno, pno1, batchno, productPos,EntType, [1] AS A, [2] AS A1, [3] AS A2, [4] AS A3, [5] AS A4, [6] AS A5, [7] AS A6, " _
            & "[8] AS A7, [9] AS A8, [10] AS A9, [11] AS A10,[12] AS A11, [13] AS A12, [14] AS A13, [15] AS A14, 0 AS B, 0 AS B1, 0 AS B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, 0 AS B7, " _
            & "0 AS B8, 0 AS B9, 0 AS B10,0 AS B11, 0 AS B12, 0 AS B13, 0 AS B14, 0 AS C, 0 AS C1, 0 AS C2, 0 AS C3, 0 AS C4, 0 AS C5, 0 AS C6, 0 AS C7, 0 AS C8, 0 AS C9, 0 AS C10, 0 AS C11, 0 AS C12, 0 AS C13, 0 AS C14 From OutDetailVariety " _
            & "WHERE IIF(OutDetailVariety.QFR IS NULL,'Q',OutDetailVariety.QFR) = ('Q') AND (invno IN (Val(" & InvNo & ")))Union All " _
            & "SELECT invno, pno1, batchno, productPos,EntType, 0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, 0 AS A6, 0 AS A7, 0 AS A8, " _
            & "0 AS A9, 0 AS A10, 0 AS A11, 0 AS A12,0 AS A13, 0 AS A14, [1] AS B, [2] AS B1, [3] AS B2, [4] AS B3, [5] AS B4, [6] AS B5, [7] AS B6, [8] AS B7, [9] AS B8, [10] AS B9, " _
            & "[11] AS B10, [12] AS B11, [13] AS B12, [14] AS B13, [15] AS B14, 0 AS C, 0 AS C1, 0 AS C2, 0 AS C3, 0 AS C4, 0 AS C5, 0 AS C6, 0 AS C7, 0 AS C8, 0 AS C9, 0 AS C10, 0 AS C11,0 AS C12, 0 AS C13, 0 AS C14 FROM OutDetailVariety OutDetailVariety_2 " _
            & "WHERE (QFR = 'F') AND (invno IN (Val(" & InvNo & "))) Union All SELECT invno, pno1, batchno, productPos,EntType, 0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, 0 AS A6, 0 AS A7, " _
            & "0 AS A8, 0 AS A9, 0 AS A10, 0 AS A11, 0 AS A12,0 AS A13, 0 AS A14, 0 AS B, 0 AS B1, 0 AS B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, 0 AS B7, 0 AS B8, 0 AS B9, 0 AS B10, 0 AS B11, " _
            & "0 AS B12, 0 AS B13,0 AS B14, [1] AS C, [2] AS C1, [3] AS C2, [4] AS C3, [5] AS C4, [6] AS C5, [7] AS C6, [8] AS C7, [9] AS C8, [10] AS C9, [11] AS C10, [12] AS C11, [13] AS C12," _
            & "[14] AS C13, [15] AS C14 FROM OutDetailVariety OutDetailVariety_1 WHERE (QFR = 'R') AND (invno IN (Val(" & InvNo & ")))) derivedtbl_1 GROUP BY invno, pno1, batchno, productPos,EntType"

        ' The LEFT JOIN keeps detail lines that have no variety rows, because their null EntType
        ' is treated as 31101. A line whose only matches carry another EntType fails the final
        ' filter and is dropped.
        Dim StrActualData As String = "Select " & P_Dtable & ".*,AA.UV1 As UV1,AA.UV2 As UV2, AA.UV3 As UV3,AA.UV4 As UV4,AA.UV5 As UV5,AA.UV6 As UV6,AA.UV7 As UV7,AA.UV8 As UV8,AA.UV9 As UV9,AA.UV10 As UV10, " _
             & " AA.UV11 As UV11,AA.UV12 As UV12,AA.UV13 As UV13,AA.UV14 As UV14,AA.UV15 As UV15,AA.FUV1 As FUV1,AA.FUV2 As FUV2,AA.FUV3 As FUV3,AA.FUV4 As FUV4,AA.FUV5 As FUV5, " _
             & " AA.FUV6 As FUV6,AA.FUV7 As FUV7,AA.FUV8 As FUV8,AA.FUV9 As FUV9,AA.FUV10 As FUV10,AA.FUV11 As FUV11,AA.FUV12 As FUV12,AA.FUV13 As FUV13,AA.FUV14 As FUV14,AA.FUV15 As FUV15, " _
             & " AA.RUV1 As RUV1,AA.RUV2 As RUV2,AA.RUV3 As RUV3,AA.RUV4 As RUV4,AA.RUV5 As RUV5,AA.RUV6 As RUV6,AA.RUV7 As RUV7,AA.RUV8 As RUV8,AA.RUV9 As RUV9,AA.RUV10 As RUV10, AA.RUV11 As RUV11,AA.RUV12 As RUV12,AA.RUV13 As RUV13,AA.RUV14 As RUV14,AA.RUV15 As RUV15 From (" & P_Dtable &
            " LEFT JOIN (" & StrVariety & ") AS AA ON (" & P_Dtable & ".productPos=AA.productPos) " _
             & " AND (" & P_Dtable & ".batchno=AA.batchno) AND (" & P_Dtable & ".pno1=AA.pno1) AND (" & P_Dtable & ".Invno=Val(AA.INVNO)))" _
             & " Where " & P_Dtable & ".Invno IN (" & InvNo & ") AND IIF(AA.EntType IS NOT NULL,AA.EntType,31101)=(31101)"
        ' mRs1 is reused here after serving the two updates; this result feeds Table1.
        mRs1.Open(StrActualData, Cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)


        Mrs2.Open("Select * From Party", Cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        mRs3.Open("Select * From Product", Cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        mRs4.Open("Select * From Stock", Cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        mRs5.Open("Select * From Company", Cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        ' Val(Pcopyno) lets text copy numbers match the quoted list built above.
        mRs7.Open("Select * From Pcopymaster Where Val(Pcopyno) In (" & StrPcopynn & ")", Cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        ' Each recordset goes to the report table at the matching index read above. mRs6 is
        ' skipped, so Table6 gets mRs7.
        Table.SetDataSource(mRs)
        Table1.SetDataSource(mRs1)
        Table2.SetDataSource(Mrs2)
        table3.SetDataSource(mRs3)
        table4.SetDataSource(mRs4)
        table5.SetDataSource(mRs5)
        Table6.SetDataSource(mRs7)

        ' Verification and refresh happen after all data sources are bound and before print
        ' options are set.
        rpt.VerifyDatabase()
        rpt.Refresh()
        rpt.PrintOptions.PaperSize = CType(P_Papersize, PaperSize)


        ' A paper size value of 256 is replaced by the report's default paper size. P_Papersize is
        ' compared with the string "256" through VB's implicit conversion.
        If (P_Papersize = "256") Then

            rpt.PrintOptions.PaperSize = PaperSize.DefaultPaperSize
        End If

        ' Only 1 (portrait) and 2 (landscape) change the orientation; any other value keeps the
        ' report's own setting.
        If (P_Orientation = 1) Then

            rpt.PrintOptions.PaperOrientation = PaperOrientation.Portrait

        End If

        If (P_Orientation = 2) Then

            rpt.PrintOptions.PaperOrientation = PaperOrientation.Landscape


        End If

        Dim objPageMargins As PageMargins
        objPageMargins = rpt.PrintOptions.PageMargins
        Dim MarginPixels As Integer
        ' Each side is overwritten only for a positive argument, converted through
        ' Sk_ConvInchtoPixel. Zero or an omitted value keeps that side's margin as read from the
        ' report.
        If P_Top > 0 Then
            MarginPixels = Sk_ConvInchtoPixel(P_Top)


            objPageMargins.topMargin = MarginPixels

        End If

        If P_Bottom > 0 Then
            MarginPixels = Sk_ConvInchtoPixel(P_Bottom)


            objPageMargins.bottomMargin = MarginPixels

        End If


        If P_Left > 0 Then
            MarginPixels = Sk_ConvInchtoPixel(P_Left)


            objPageMargins.leftMargin = MarginPixels

        End If


        If P_Right > 0 Then
            MarginPixels = Sk_ConvInchtoPixel(P_Right)


            objPageMargins.rightMargin = MarginPixels



        End If
        ' Applies all four sides together, mixing any new values with the untouched ones read
        ' earlier.
        rpt.PrintOptions.ApplyPageMargins(objPageMargins)

        ' PrinterNamejk is a module-level printer name shared with the rest of the program.
        rpt.PrintOptions.PrinterName = PrinterNamejk


        ' ShowDialog blocks until the viewer is closed, so the cleanup below runs only after the
        ' user dismisses the preview.
        If P_Type = 0 Then

            FRptPreview.Sk_CViewer.ReportSource = rpt
            FRptPreview.Sk_CViewer.Zoom(100)
            FRptPreview.ShowDialog()
        Else
            ' Uses the raw P_Invno, not the normalised InvNo, so "00125" gives "HOLD-00125".
            HoldId = "HOLD-" & P_Invno
            ExportedFile = Sk_ExportCrystalReport(rpt, P_Type, HoldId, 1)
            ' An empty or blank export path means nothing is opened. The show flag 3 asks Windows
            ' to open the file's associated program maximised.
            If LTrim(RTrim(ExportedFile)) <> "" Then
                ShellExecute(FRptPreview.Handle.ToInt32, "Open", ExportedFile, Nothing, Nothing, 3)
            End If


        End If

        ' Only the recordsets that were opened are closed; the connection closes after them and
        ' the report last.
        mRs.Close()
        mRs1.Close()
        Mrs2.Close()
        mRs3.Close()
        mRs4.Close()
        mRs5.Close()
        mRs7.Close()
        Cn.Close()
        rpt.Close()
        rpt.Dispose()


        ' When the temporary report exists, it replaces the file at WArea\P_RptName and is then
        ' deleted. The next call therefore loads the replaced report.
        If Sk_FileExists("Sk_TempReport.rpt") = True Then

            Myfila = CreateObject("Scripting.FilesystemObject")

            OldFile = WArea & "\Sk_TempReport.rpt"
            NewFile = WArea & "\" & P_RptName

            Myfila.CopyFile(OldFile, NewFile)

            Myfila.DeleteFile(OldFile)

        End If
        ' The form is closed in both branches, though the export branch never showed it; only its
        ' window handle was used for ShellExecute.
        FRptPreview.Close()
        FRptPreview = Nothing
    End Function

End Module
