' Builds a Crystal quotation report for one or more comma-separated invoice numbers, then previews
' it, exports it, or writes it as a PDF for mailing. The single function first rebuilds
' per-invoice tax summary rows in temp3 from Invtaxdetail, then rewrites product component text
' for the products on those invoices. It then opens eight ADODB recordsets and binds them, in a
' fixed order, to the first eight tables of the report file loaded from WArea. Paper size,
' orientation, margins and printer are applied from the arguments before output. temp3 is emptied
' at the start of every call, and the caller's P_Invno and NoofCopies variables are rewritten
' because they are passed ByRef.
Partial Module asModSaleInvoicePrint


    ''' <summary>
    ''' P_Type 0 shows the preview form and any other value is handed to Sk_ExportCrystalReport.
    ''' MailInvoice equal to 1 writes a PDF instead of either. Margins are only changed when the
    ''' value is positive, and P_Papersize is applied directly except for 256.
    ''' </summary>
    Function SK_QuotationInvPreview(ByRef P_RptName As String, ByRef P_Invno As String, ByRef P_MTable As String, ByRef P_Dtable As String, Optional ByRef P_Type As Integer = 0, Optional ByRef P_PrtSetup As Integer = 0, Optional ByRef P_Papersize As Integer = 0, Optional ByRef P_Height As Integer = 0, Optional ByRef P_Width As Integer = 0, Optional ByRef P_Orientation As Integer = 0, Optional ByRef P_Top As Integer = 0, Optional ByRef P_Bottom As Integer = 0, Optional ByRef P_Left As Integer = 0, Optional ByRef P_Right As Integer = 0, Optional ByRef NoofCopies As Short = 0, Optional ByRef P_ProdOrder As Short = 0, Optional ByRef MailInvoice As Object = 0)
        ' Any runtime error continues with the following statement, so every later step still runs
        ' after a failed open, query or export.
        On Error Resume Next
        Dim MySrt1 As String = String.Empty
        Dim AccTax As String, AccOnAmt As String, AccName As String, TmpString As String
        Dim TaxRowCnt As Integer
        Dim TotOnTaxSum As Double, TotalTaxAmt As Double
        Dim InvType As String
        Dim PkList As String
        Dim CntVar As Integer
        Dim Cn As New ADODB.Connection, Rs As New ADODB.Recordset, Rs1 As New ADODB.Recordset, Rs2 As New ADODB.Recordset
        Dim Rs3 As New ADODB.Recordset, Rs4 As New ADODB.Recordset, Rs5 As New ADODB.Recordset, Rs6 As New ADODB.Recordset
        Dim Rs8 As New ADODB.Recordset, Rs9 As New ADODB.Recordset
        Dim SqlStr As String
        Dim ArrInv() As String, PSTR As String, PSTR1 As String
        Dim cntFr As Integer, cntTo As Integer
        Dim ReportPath As String, reportNameWitPath As String
        Dim Path As String
        Dim Rep As CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim ReportTile As String
        Dim FilePath As String
        Dim SendMailPath As Object
        Dim Tbl As CrystalDecisions.CrystalReports.Engine.Table
        Dim Tbl1 As CrystalDecisions.CrystalReports.Engine.Table
        Dim Tbl2 As CrystalDecisions.CrystalReports.Engine.Table
        Dim Tbl3 As CrystalDecisions.CrystalReports.Engine.Table
        Dim Tbl4 As CrystalDecisions.CrystalReports.Engine.Table
        Dim Tbl5 As CrystalDecisions.CrystalReports.Engine.Table
        Dim Tbl6 As CrystalDecisions.CrystalReports.Engine.Table
        Dim Tbl7 As CrystalDecisions.CrystalReports.Engine.Table
        Dim StrSQLOV As String
        Dim obj As Object

        Dim frm As New Sk_FrmReport
        With frm
            ' A zero copy count becomes 1, and because the argument is ByRef the caller also sees
            ' 1.
            If Val(NoofCopies) = 0 Then NoofCopies = 1
            cntTo = NoofCopies
            PkList = ""
            ' Builds a quoted list of copy numbers for the Pcopymaster filter, e.g. 3 copies gives
            ' '1','2','3'; a negative count falls to the Else branch and gives '1'.
            If Val(cntTo) > 0 Then
                CntVar = 1
                Do While Val(CntVar) <= Val(cntTo)
                    If PkList = "" Then
                        PkList = "'" & CntVar & "'"
                    Else
                        PkList = PkList & ",'" & CntVar & "'"
                    End If
                    CntVar = CntVar + 1
                Loop
            Else
                PkList = "'1'"
            End If
            Cn.Open(ConnectionString)
            .Text = "Print Preview"

            ' Tax rows are matched on Val(Type) equal to this value, the same 10 that is passed to
            ' SK_InvTaxDetail below.
            InvType = "10"

            PSTR1 = P_Invno
            ' Each piece is quoted and its single quotes are doubled, e.g. Q1,O'B gives
            ' 'Q1','O''B'; spaces are not trimmed, so "Q1, Q2" yields ' Q2' with the leading
            ' space.
            ArrInv = Split(PSTR1, ",")
            For cntFr = LBound(ArrInv) To UBound(ArrInv)
                If PSTR = "" Then
                    PSTR = "'" & Replace(ArrInv(cntFr), "'", "''") & "'"
                Else
                    PSTR = PSTR & "," & "'" & Replace(ArrInv(cntFr), "'", "''") & "'"
                End If
            Next

            ' From here on P_Invno holds the quoted list that every IN clause uses, and the
            ' caller's variable is replaced by it.
            P_Invno = PSTR

            If Rs.State = ADODB.ObjectStateEnum.adStateOpen Then Rs.Close()

            ' temp3 is cleared so that it holds only the rows written for the invoices of this
            ' call.
            Rs.Open("delete from temp3", Cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            For cntFr = LBound(ArrInv) To UBound(ArrInv)

                ' Called for each invoice before that invoice's Invtaxdetail rows are read.
                Call SK_InvTaxDetail(ArrInv(cntFr), Cn, 10, 0, "")


                If Rs.State = ADODB.ObjectStateEnum.adStateOpen Then Rs.Close()
                Rs.Open("Select * From Invtaxdetail Where Invno = '" & Replace(ArrInv(cntFr), "'", "''") & "' And Val(Type) = '" & InvType & "'", Cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                TaxRowCnt = Rs.RecordCount
                Dim AccOnAmtList As String
                Dim AccTaxList As String

                TmpString = ""
                AccOnAmtList = ""
                AccTaxList = ""


                TotOnTaxSum = 0
                TotalTaxAmt = 0

                ' Builds three parallel vbCr-separated lists, one line per tax row, so names and
                ' amounts line up in the report. For example, rows (VAT, 200, 10) and (CST, 50.5,
                ' 1.01) give "VAT", CR, "CST"; "200.00", CR, "50.50"; and totals 250.5 and 11.01.
                Do While Not Rs.EOF
                    ' A blank account name prints as BLANK, and blank amounts below print as 0.00,
                    ' so every list keeps the same number of lines.
                    If Rs.Fields("Accountname").Value.ToString <> "" Then
                        AccName = Rs.Fields("Accountname").Value
                    Else
                        AccName = "BLANK"
                    End If

                    If Rs.Fields("TaxOnAmt").Value.ToString <> "" Then
                        ' Rounds to two decimals with no thousands separators.
                        AccOnAmt = Format(Rs.Fields("TaxOnAmt").Value, "########0.00")
                    Else
                        AccOnAmt = "0.00"
                    End If

                    If Rs.Fields("TaxAmt").Value.ToString <> "" Then
                        AccTax = Format(Rs.Fields("TaxAmt").Value, "########0.00")
                    Else
                        AccTax = "0.00"
                    End If

                    If TmpString = "" Then
                        TmpString = AccName
                    Else
                        TmpString = TmpString & vbCr & AccName
                    End If

                    If AccOnAmtList = "" Then
                        AccOnAmtList = AccOnAmt
                    Else
                        AccOnAmtList = AccOnAmtList & vbCr & AccOnAmt
                    End If

                    If AccTaxList = "" Then
                        AccTaxList = AccTax
                    Else
                        AccTaxList = AccTaxList & vbCr & AccTax
                    End If

                    ' The totals add the rounded two-decimal strings, so they equal the sum of the
                    ' printed lines rather than the raw values.
                    TotOnTaxSum = Val(TotOnTaxSum) + CDbl(AccOnAmt)
                    TotalTaxAmt = Val(TotalTaxAmt) + CDbl(AccTax)

                    Rs.MoveNext()
                Loop


                If Rs.State = ADODB.ObjectStateEnum.adStateOpen Then Rs.Close()
                ' The table is reopened with optimistic locking so that a row can be added. One
                ' row is written per invoice even when it has no tax rows; that row has empty
                ' lists and zero totals.
                Rs.Open("select * from temp3", Cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)

                Rs.AddNew()
                Rs.Fields("InvNo").Value = ArrInv(cntFr)
                Rs.Fields("AccName").Value = TmpString
                Rs.Fields("AccOnAmt").Value = AccOnAmtList
                Rs.Fields("AccTax").Value = AccTaxList
                ' At least two and at most four decimals, e.g. 250.5 is stored as 250.50.
                Rs.Fields("TotalOnTaxAmt").Value = Format(Val(TotOnTaxSum), "########0.00##")
                Rs.Fields("TotalTaxAmt").Value = Format(Val(TotalTaxAmt), "########0.00##")
                Rs.UpdateBatch(ADODB.AffectEnum.adAffectCurrent)

            Next

            If Rs.State = ADODB.ObjectStateEnum.adStateOpen Then Rs.Close()


            Rep = Nothing

            Rep = New CrystalDecisions.CrystalReports.Engine.ReportDocument
            ' The layout file is read from the work-area folder by the name the caller passes.
            ReportPath = (WArea) & "\" & P_RptName
            Rep.FileName = ReportPath

            ' Tables are taken by index, so the report must define at least eight tables, in the
            ' order that the SetDataSource calls below expect.
            Tbl = Rep.Database.Tables(0)
            Tbl1 = Rep.Database.Tables(1)
            Tbl2 = Rep.Database.Tables(2)
            Tbl3 = Rep.Database.Tables(3)
            Tbl4 = Rep.Database.Tables(4)
            Tbl5 = Rep.Database.Tables(5)
            Tbl6 = Rep.Database.Tables(6)
            Tbl7 = Rep.Database.Tables(7)

            ' Correlated subquery counting the P_Dtable lines of these invoices that carry the
            ' outer Product row's Pno1; a count above zero selects the products to update.
            MySrt1 = "Select Count(" & P_Dtable & ".Pno1) From " & P_Dtable & " " &
                              "Where " & P_Dtable & ".Pno1 = Product.Pno1 And " & P_Dtable & ".invno in (" & P_Invno & ")"

            ' Clears compdetail first so that the next statement builds it from scratch instead of
            ' appending to text left by an earlier call.
            Rs1.Open("UPDATE product INNER JOIN (prodcompdetail INNER JOIN [comp] ON prodcompdetail.compno = [comp].compno) ON product.pno1 = prodcompdetail.pno SET product.compdetail = null Where iif((" & MySrt1 & ") Is Not Null,(" & MySrt1 & "),0) > (0)", Cn, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockPessimistic)

            ' Appends each joined component name, separated by " + ", to the compdetail of
            ' products that appear on these invoices.
            Rs1.Open("UPDATE product INNER JOIN (prodcompdetail INNER JOIN [comp] ON prodcompdetail.compno = [comp].compno) ON product.pno1 = prodcompdetail.pno " &
                  "SET product.compdetail = iif(product.compdetail Is Not Null,product.compdetail + ' + ' + [comp].compname,[comp].compname) Where iif((" & MySrt1 & ") Is Not Null,(" & MySrt1 & "),0) > (0)", Cn, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockPessimistic)

            ' The master rows get their invoice's temp3 tax lists through a left join. The join
            ' and filter name the quotation table directly, so P_MTable has to resolve to that
            ' table.
            Rs.Open("Select " & P_MTable & ".*,TEMP3.Accname As Accname ,temp3.AccOnAmt As AccOnAmt, temp3.AccTax As AccTax,temp3.TotalOnTaxAmt As TotalOnTaxAmt,temp3.TotalTaxAmt As TotalTaxAmt " &
                    "From " & P_MTable & " left join temp3 on quotation.invno=temp3.invno Where quotation.Invno in (" & P_Invno & ")", Cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            ' Runs with the quoted invoice list before the detail query, which joins temp4.
            Call RG_PrepareTaxCalProductWise(P_Invno, 15, 0, "")

            ' Pivots OutDetailVariety columns [1] to [15] into three groups: QFR 'Q' or null goes
            ' to UV1-UV15, 'F' to FUV1-FUV15 and 'R' to RUV1-RUV15. Zeros fill the other groups,
            ' and SUM then merges them into one row per invno, pno1, batchno, productPos and
            ' ENTTYPE. For example, a Q row with [1]=5 and an F row with [1]=2 give UV1=5 and
            ' FUV1=2.
            SqlStr = "SELECT invno, pno1, batchno, productPos,ENTTYPE, SUM(A) AS UV1, SUM(A1) AS UV2, SUM(A2) AS UV3, SUM(A3) AS UV4, SUM(A4) AS UV5, SUM(A5) AS UV6, SUM(A6) AS UV7, " &
                    "SUM(A7)AS UV8, SUM(A8) AS UV9, SUM(A9) AS UV10, SUM(A10) AS UV11, SUM(A11) AS UV12, SUM(A12) AS UV13, SUM(A13) AS UV14, SUM(A14) AS UV15, SUM(B) AS FUV1," &
                    "SUM(B1) AS FUV2, SUM(B2) AS FUV3, SUM(B3) AS FUV4, SUM(B4) AS FUV5, SUM(B5) AS FUV6, SUM(B6) AS FUV7, SUM(B7) AS FUV8, SUM(B8) AS FUV9, SUM(B9)AS FUV10, " &
                    "SUM(B10) AS FUV11, SUM(B11) AS FUV12, SUM(B12) AS FUV13, SUM(B13) AS FUV14, SUM(B14) AS FUV15, SUM(C) AS RUV1, SUM(C1) AS RUV2, SUM(C2)AS RUV3, SUM(C3) AS RUV4, " &
                    "SUM(C4) AS RUV5, SUM(C5) AS RUV6, SUM(C6) AS RUV7, SUM(C7) AS RUV8, SUM(C8) AS RUV9, SUM(C9) AS RUV10, SUM(C10)AS RUV11, SUM(C11) AS RUV12, SUM(C12) AS RUV13, SUM(C13) AS RUV14, SUM(C14) AS RUV15 FROM " &
                    "(SELECT  invno, pno1, batchno, productPos,ENTTYPE, [1] AS A, [2] AS A1, [3] AS A2, [4] AS A3, [5] AS A4, [6] AS A5, [7] AS A6, [8] AS A7, " &
                    "[9] AS A8, [10] AS A9, [11] AS A10,[12] AS A11, [13] AS A12, [14] AS A13, [15] AS A14, 0 AS B, 0 AS B1, 0 AS B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, 0 AS B7, " &
                    "0 AS B8, 0 AS B9, 0 AS B10,0 AS B11, 0 AS B12, 0 AS B13, 0 AS B14, 0 AS C, 0 AS C1, 0 AS C2, 0 AS C3, 0 AS C4, 0 AS C5, 0 AS C6, 0 AS C7, 0 AS C8, 0 AS C9, 0 AS C10, 0 AS C11, " &
                    "0 AS C12, 0 AS C13, 0 AS C14 From OutDetailVariety WHERE IIF(OutDetailVariety.QFR IS NULL,'Q',OutDetailVariety.QFR) = ('Q') AND (invno IN (" & P_Invno & "))" &
                    "Union All SELECT invno, pno1, batchno, productPos,ENTTYPE, 0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, 0 AS A6, 0 AS A7, 0 AS A8, " &
                    "0 AS A9, 0 AS A10, 0 AS A11, 0 AS A12,0 AS A13, 0 AS A14, [1] AS B, [2] AS B1, [3] AS B2, [4] AS B3, [5] AS B4, [6] AS B5, [7] AS B6, [8] AS B7, " &
                    "[9] AS B8, [10] AS B9, [11] AS B10, [12] AS B11, [13] AS B12, [14] AS B13, [15] AS B14, 0 AS C, 0 AS C1, 0 AS C2, 0 AS C3, 0 AS C4, 0 AS C5, 0 AS C6, " &
                    "0 AS C7, 0 AS C8, 0 AS C9, 0 AS C10, 0 AS C11,0 AS C12, 0 AS C13, 0 AS C14 FROM OutDetailVariety OutDetailVariety_2 WHERE (QFR = 'F') AND " &
                    "(invno IN (" & P_Invno & ")) Union All SELECT invno, pno1, batchno, productPos,ENTTYPE, 0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, 0 AS A6, 0 AS A7, " &
                    "0 AS A8, 0 AS A9, 0 AS A10, 0 AS A11, 0 AS A12,0 AS A13, 0 AS A14, 0 AS B, 0 AS B1, 0 AS B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, 0 AS B7, 0 AS B8, 0 AS B9, 0 AS B10, 0 AS B11, " &
                    "0 AS B12, 0 AS B13,0 AS B14, [1] AS C, [2] AS C1, [3] AS C2, [4] AS C3, [5] AS C4, [6] AS C5, [7] AS C6, [8] AS C7, [9] AS C8, [10] AS C9, [11] AS C10, [12] AS C11, [13] AS C12," &
                    "[14] AS C13, [15] AS C14 FROM OutDetailVariety OutDetailVariety_1 " &
                    "WHERE (QFR = 'R') AND (invno IN (" & P_Invno & "))) derivedtbl_1 GROUP BY invno, pno1, batchno, productPos,ENTTYPE"

            ' The left joins keep detail lines that have no variety or temp4 data. A missing
            ' EntType is treated as 31001, so those lines pass the filter, while lines whose
            ' variety rows carry another EntType are dropped.
            StrSQLOV = "SELECT Quotationdetail.*,temp4.string1,temp4.string2,temp4.string3,temp4.string4,temp4.string5,temp4.double1,temp4.string6, AA.UV1 As UV1, AA.UV2 As UV2, AA.UV3 As UV3,AA.UV4 As UV4,AA.UV5 As UV5," &
                 "AA.UV6 As UV6,AA.UV7 As UV7,AA.UV8 As UV8,AA.UV9 As UV9,AA.UV10 As UV10,  AA.UV11 As UV11,AA.UV12 As UV12,AA.UV13 As UV13,AA.UV14 As UV14,AA.UV15 As UV15,AA.FUV1 As FUV1,AA.FUV2 As FUV2,AA.FUV3 As FUV3,AA.FUV4 As FUV4,AA.FUV5 As FUV5," &
                 "  AA.FUV6 As FUV6,AA.FUV7 As FUV7,AA.FUV8 As FUV8,AA.FUV9 As FUV9,AA.FUV10 As FUV10,AA.FUV11 As FUV11,AA.FUV12 As FUV12,AA.FUV13 As FUV13,AA.FUV14 As FUV14,AA.FUV15 As FUV15,  AA.RUV1 As RUV1,AA.RUV2 As RUV2,AA.RUV3 As RUV3,AA.RUV4 As RUV4,AA.RUV5 As RUV5,AA.RUV6 As RUV6,AA.RUV7 As RUV7,AA.RUV8 As RUV8,AA.RUV9 As RUV9,AA.RUV10 As RUV10, " &
                 "AA.RUV11 As RUV11,AA.RUV12 As RUV12,AA.RUV13 As RUV13,AA.RUV14 As RUV14,AA.RUV15 As RUV15 from (Quotationdetail LEFT JOIN (" & SqlStr & ") AS AA ON (Quotationdetail.productPos=AA.productPos)  AND " &
                 "(Quotationdetail.batchno=AA.batchno) AND (Quotationdetail.pno1=AA.pno1) AND (Quotationdetail.INVNO=AA.INVNO)) LEFT JOIN temp4 ON (Quotationdetail.AutoInc = temp4.double3) AND (Quotationdetail.batchno = temp4.string4) AND (Quotationdetail.pno1 = temp4.double2) and (Quotationdetail.invno = temp4.invno) " &
                 "Where Ltrim(Rtrim(Quotationdetail.Invno)) in (" & LTrim(RTrim(P_Invno)) & ") AND IIF(AA.EntType IS NOT NULL,AA.EntType,31001)=(31001)"

            ' Adds the QUOTATION description for each line position and orders the lines by
            ' ProductPos.
            StrSQLOV = "select a.*,b.Description as ProductDetailDescription from ( " & StrSQLOV & ")as a left join(select * from ProductDetailDescription where RecordType='QUOTATION') as " &
                       "b on a.invno=b.invno and a.ProductPos=b.ProductPos order by a.ProductPos"
            Rs1.Open(StrSQLOV, Cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            Rs2.Open("Select * From Party", Cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            Rs3.Open("Select * From Product", Cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            Rs4.Open("Select * From Stock", Cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            Rs5.Open("Select * From Company", Cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' Picks one Pcopymaster row for each copy number in PkList.
            Rs8.Open("Select * From Pcopymaster Where Val(Pcopyno) In (" & PkList & ")", Cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            Rs9.Open("Select * From Doctor", Cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' Table index to recordset: 0 master, 1 detail, 2 Party, 3 Product, 4 Stock, 5
            ' Company, 6 Pcopymaster and 7 Doctor.
            Tbl.SetDataSource(Rs)
            Tbl1.SetDataSource(Rs1)
            Tbl2.SetDataSource(Rs2)
            Tbl3.SetDataSource(Rs3)
            Tbl4.SetDataSource(Rs4)
            Tbl5.SetDataSource(Rs5)
            Tbl6.SetDataSource(Rs8)
            Tbl7.SetDataSource(Rs9)

            ' Verification and refresh come after all the data sources are set, so the report
            ' reads the bound recordsets.
            Rep.VerifyDatabase()
            Rep.Refresh()

            Rep.PrintOptions.PaperSize = P_Papersize
            ' 256 replaces the value set just above with the printer's default paper size.
            If P_Papersize = "256" Then
                Rep.PrintOptions.PaperSize = CrystalDecisions.Shared.PaperSize.DefaultPaperSize
            End If

            ' Values other than 1 or 2 leave the orientation saved in the layout.
            If P_Orientation = 1 Then
                Rep.PrintOptions.PaperOrientation = CrystalDecisions.Shared.PaperOrientation.Portrait
            End If

            If P_Orientation = 2 Then
                Rep.PrintOptions.PaperOrientation = CrystalDecisions.Shared.PaperOrientation.Landscape
            End If

            Dim pMargin As CrystalDecisions.Shared.PageMargins
            ' Starts from the layout's own margins, so any side given as zero or less keeps its
            ' saved value.
            pMargin = Rep.PrintOptions.PageMargins

            If P_Top > 0 Then pMargin.topMargin = Sk_ConvInchtoPixel(P_Top)
            If P_Bottom > 0 Then pMargin.bottomMargin = Sk_ConvInchtoPixel(P_Bottom)
            If P_Left > 0 Then pMargin.leftMargin = Sk_ConvInchtoPixel(P_Left)
            If P_Right > 0 Then pMargin.rightMargin = Sk_ConvInchtoPixel(P_Right)

            Rep.PrintOptions.ApplyPageMargins(pMargin)

            Rep.PrintOptions.PrinterName = PrinterNamejk

            ' The mail path only writes the PDF; no preview or export follows, and the temporary
            ' report file is not handled. The name strips the quotes from the list, e.g. 'Q1','Q2'
            ' becomes QUOTATION_Q1,Q2.pdf.
            If MailInvoice = 1 Then
                obj = My.Application.Info.DirectoryPath & "\OPERATION"
                If Not System.IO.Directory.Exists(obj) Then
                    System.IO.Directory.CreateDirectory(obj)
                End If
                obj = My.Application.Info.DirectoryPath & "\OPERATION\MAILDOC"
                If Not System.IO.Directory.Exists(obj) Then
                    System.IO.Directory.CreateDirectory(obj)
                End If

                Dim s As Object
                s = Nothing
                SendMailPath = obj & "\QUOTATION_" & Replace(P_Invno, "'", "")
                Rep.ExportToDisk(CrystalDecisions.Shared.ExportFormatType.PortableDocFormat, SendMailPath & ".pdf")
            Else
                ' Zero shows the modal viewer at 100 percent zoom. Any other value exports the
                ' report and opens the returned path through the shell with show command 3, but
                ' only when that path is not blank.
                If P_Type = 0 Then
                    .Sk_CViewer.ReportSource = Rep
                    .Sk_CViewer.Zoom(100)
                    .ShowDialog()
                Else

                    ' The title is built from the quoted list, so it keeps the quote characters.
                    ReportTile = "QUOT-" & P_Invno
                    FilePath = Sk_ExportCrystalReport(Rep, P_Type, ReportTile, 1)

                    If Not LTrim(RTrim(FilePath)) = "" Then
                        ShellExecute(.Handle.ToInt32, "Open", FilePath, Nothing, Nothing, 3)
                    End If
                End If

                ' When Sk_TempReport.rpt exists, it is copied over the caller's report file in
                ' WArea and then deleted.
                If Sk_FileExists("Sk_TempReport.rpt") = True Then
                    Dim [Object] As Object
                    [Object] = CreateObject("Scripting.FilesystemObject")
                    Path = WArea & "\Sk_TempReport.rpt"
                    reportNameWitPath = WArea & "\" & P_RptName
                    [Object].CopyFile(Path, reportNameWitPath)
                    [Object].DeleteFile(Path)
                End If

            End If
            ' All the recordsets and the connection are closed only after output, because the
            ' report reads from them while previewing or exporting.
            Rs.Close()
            Rs1.Close()
            Rs2.Close()
            Rs3.Close()
            Rs4.Close()
            Rs5.Close()
            Rs8.Close()
            Rs9.Close()
            Cn.Close()
            Rep.Close()
            Rep.Dispose()

        End With
        ' The form is closed in every path, including the mail and export paths where it was never
        ' shown.
        frm.Close()
    End Function


End Module
