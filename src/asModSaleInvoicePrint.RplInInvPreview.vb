Imports VB = Microsoft.VisualBasic
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine


Partial Module asModSaleInvoicePrint
    ''' <summary>
    ''' Builds a Crystal Reports preview for the credit numbers in P_Invno. Tax rows of type 13 are
    ''' first staged into temp3, one row per number. Seven queries then run in a fixed order:
    ''' master, detail with variety pivot and temp4, Party, Product, Stock, Company and Pcopymaster.
    ''' Each result is bound by position to the report table with the same index, and the report is
    ''' always shown in a modal viewer on A4 paper. The function has On Error Resume Next, so any
    ''' failing statement is skipped and the run continues with whatever data already exists.
    ''' </summary>
    Public Function SK_RplInInvPreview(ByRef P_RptName As String, ByRef P_Invno As String, ByRef P_MTable As String, ByRef P_Dtable As String, Optional ByRef NoofCopies As Short = 0)
        On Error Resume Next
        Dim strpath As String
        Dim vpath As String
        Dim strmasterqry As String
        Dim strstockqry As String = String.Empty
        Dim strpview As String = String.Empty
        Dim strsndry As String = String.Empty
        Dim strallqry As String = String.Empty
        Dim strCompany As String = String.Empty
        Dim strproductqry As String = String.Empty
        Dim strdetailqry As String = String.Empty
        Dim strpartyqry As String = String.Empty
        Dim strpcopy As String
        Dim Acname As String
        Dim TaxAmt, TaxOnAmt As String
        Dim Total, Total1 As Double
        Dim rcno, i, k As Integer
        Dim straccnm As String
        Dim stronamt As String
        Dim strtaxamount As String
        Dim cn As New ADODB.Connection
        Dim rs As New ADODB.Recordset
        Dim rs1 As ADODB.Recordset()
        Dim strinvlist, strinvnos As String
        Dim TempArray As String()
        Dim ReportName As String
        Dim TempArray1 As String()
        Dim strvarietyqry As String
        Dim rpt As ReportDocument
        Dim ObjFSO As Object
        Dim Fm As New Sk_FrmReport
        Dim v As Sk_FrmReport
        Dim ab As String
        Dim S As String = ""
        Dim ii As Integer

        ' S becomes the quoted copy-number list that selects Pcopymaster rows, e.g. 3 copies give
        ' '1','2','3'. A count of 0 or less gives '1'.
        ii = NoofCopies
        If Val(ii) > 0 Then
            For k = 1 To Val(ii)
                If S = "" Then
                    S = "'" & k & "'"
                Else
                    S = S & "," & "'" & k & "'"
                End If
            Next
        Else
            S = "'1'"
        End If
        With cn
            .Open(ConnectionString)
        End With
        v = Fm
        With v
            .Text = "Print Preview"
        End With

        ' The numbers are split on commas and joined back without quotes, so "5,7" stays 5,7. They
        ' are later placed unquoted inside IN (...) and compared against creditno and Val(invno).
        strinvnos = P_Invno
        TempArray = Split(strinvnos, ",")
        For i = LBound(TempArray) To UBound(TempArray)
            If strinvlist = "" Then
                strinvlist = TempArray(i)
            Else
                strinvlist = strinvlist + "," + TempArray(i)
            End If
        Next i
        ' P_Invno is ByRef, so the caller's variable also receives the rejoined list.
        P_Invno = strinvlist
        With rs
            ' State 1 is adStateOpen. In the Open calls, 3 is adOpenStatic and -1 is
            ' adLockUnspecified.
            If .State = 1 Then .Close()
            ' temp3 is emptied so the master join sees only the numbers printed now.
            .Open("delete from temp3", cn, 3, -1)
        End With
        For i = LBound(TempArray) To UBound(TempArray)
            ' This refreshes Invtaxdetail for this number and type 13 before the query below reads
            ' it.
            SK_InvTaxDetail(TempArray(i), cn, 13, 0, "")
            With rs
                If .State = 1 Then .Close()
                ' Single quotes in the number are doubled, and Type is read through Val and
                ' compared with '13'.
                .Open("Select * From Invtaxdetail Where Invno = '" & Replace(TempArray(i), "'", "''") & "' And Val(Type) = '13'", cn, 3, -1)
            End With

            rcno = rs.RecordCount
            Acname = ""
            TaxOnAmt = ""
            TaxAmt = ""
            Total1 = 0
            Total = 0
            ' Each tax row adds one vbCr-separated line to the names, taxable amounts and tax
            ' amounts. An empty name prints as BLANK and an empty amount prints as 0.00, so line n
            ' of each string belongs to the same row.
            Do While Not rs.EOF
                If rs.Fields("Accountname").Value.ToString <> "" Then
                    straccnm = rs.Fields("Accountname").Value
                Else
                    straccnm = "BLANK"
                End If
                If rs.Fields("TaxOnAmt").Value.ToString <> "" Then
                    stronamt = Format(rs.Fields("TaxOnAmt").Value, "########0.00")
                Else
                    stronamt = "0.00"
                End If
                If rs.Fields("TaxAmt").Value.ToString <> "" Then
                    strtaxamount = Format(rs.Fields("TaxAmt").Value, "########0.00")
                Else
                    strtaxamount = "0.00"
                End If
                If Acname = "" Then
                    Acname = straccnm
                Else
                    Acname = Acname + vbCr + straccnm
                End If
                If TaxOnAmt = "" Then
                    TaxOnAmt = stronamt
                Else
                    TaxOnAmt = TaxOnAmt + vbCr + stronamt
                End If
                If TaxAmt = "" Then
                    TaxAmt = strtaxamount
                Else
                    TaxAmt = TaxAmt + vbCr + strtaxamount
                End If
                ' Totals are summed from the strings already formatted to two decimals, so they
                ' match the printed lines.
                Total = Val(Total) + CDbl(stronamt)
                Total1 = Val(Total1) + CDbl(strtaxamount)
                rs.MoveNext()
            Loop
            With rs
                If .State = 1 Then .Close()
                ' Cursor type 3 with lock type 3 (adLockOptimistic) allows AddNew and UpdateBatch
                ' on temp3.
                .Open("select * from temp3", cn, 3, 3)
                .AddNew()
                ' The number is stored in temp3.caseqty, which the master query joins to creditno.
                ' A number listed twice adds two rows, and its master row then appears twice.
                .Fields("caseqty").Value = TempArray(i)
                .Fields("AccName").Value = Acname
                .Fields("AccOnAmt").Value = TaxOnAmt
                .Fields("AccTax").Value = TaxAmt
                ' The format keeps at least two decimals and at most four.
                .Fields("TotalOnTaxAmt").Value = Format(Val(Total), "########0.00##")
                .Fields("TotalTaxAmt").Value = Format(Val(Total1), "########0.00##")
                .UpdateBatch(ADODB.AffectEnum.adAffectCurrent)
            End With
        Next i
        ' P_MTable must have a creditno column, because both the join and the filter use it.
        strmasterqry = "SELECT " & P_MTable & ".*,TEMP3.Accname As Accname ,temp3.AccOnAmt As AccOnAmt, temp3.AccTax As AccTax,temp3.TotalOnTaxAmt As TotalOnTaxAmt,temp3.TotalTaxAmt As TotalTaxAmt FROM " & P_MTable & " left join temp3 on " & P_MTable & ".creditno=temp3.caseqty WHERE " & P_MTable & ".creditno in (" & P_Invno & ")"
        ' This must run before the detail query, which reads temp4.
        RG_PrepareTaxCalProductWise(P_Invno, 13, 0, "")
        ' InDetailVariety columns [1] to [15] are pivoted by QFR. 'Q' or null go to UV, 'F' goes
        ' to FUV and 'R' goes to RUV, and the other two sets are zero in each branch. The GROUP BY
        ' sums then merge them, e.g. a Q row with [1]=4 and an R row with [1]=1 give UV1=4 and
        ' RUV1=1.
        strvarietyqry = "SELECT invno, pno1, batchno, productPos,EntType, SUM(A) AS UV1, SUM(A1) AS UV2, SUM(A2) AS UV3, SUM(A3) AS UV4, SUM(A4) AS UV5, " & _
          "SUM(A5) AS UV6, SUM(A6) AS UV7, SUM(A7)AS UV8, SUM(A8) AS UV9, SUM(A9) AS UV10, SUM(A10) AS UV11, SUM(A11) AS UV12, SUM(A12) AS UV13, " & _
          "SUM(A13) AS UV14, SUM(A14) AS UV15, SUM(B) AS FUV1,SUM(B1) AS FUV2, SUM(B2) AS FUV3, SUM(B3) AS FUV4, SUM(B4) AS FUV5, SUM(B5) AS FUV6, " & _
          "SUM(B6) AS FUV7, SUM(B7) AS FUV8, SUM(B8) AS FUV9, SUM(B9)AS FUV10, SUM(B10) AS FUV11, SUM(B11) AS FUV12, SUM(B12) AS FUV13, SUM(B13) " & _
          "AS FUV14, SUM(B14) AS FUV15, SUM(C) AS RUV1, SUM(C1) AS RUV2, SUM(C2)AS RUV3, SUM(C3) AS RUV4, SUM(C4) AS RUV5, SUM(C5) AS RUV6, SUM(C6) AS RUV7, " & _
          "SUM(C7) AS RUV8, SUM(C8) AS RUV9, SUM(C9) AS RUV10, SUM(C10)AS RUV11, SUM(C11) AS RUV12, SUM(C12) AS RUV13, SUM(C13) AS RUV14, SUM(C14) AS RUV15 " & _
          "FROM " & _
          "(SELECT  invno, pno1, batchno, productPos,EntType, [1] AS A, [2] AS A1, [3] AS A2, [4] AS A3, [5] AS A4, [6] AS A5, [7] AS A6, [8] AS A7, [9] AS A8, " & _
          "[10] AS A9, [11] AS A10,[12] AS A11, [13] AS A12, [14] AS A13, [15] AS A14, 0 AS B, 0 AS B1, 0 AS B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, " & _
          "0 AS B7, 0 AS B8, 0 AS B9, 0 AS B10,0 AS B11, 0 AS B12, 0 AS B13, 0 AS B14, 0 AS C, 0 AS C1, 0 AS C2, 0 AS C3, 0 AS C4, 0 AS C5, 0 AS C6, 0 AS C7, " & _
          "0 AS C8, 0 AS C9, 0 AS C10, 0 AS C11, 0 AS C12, 0 AS C13, 0 AS C14 From InDetailVariety WHERE IIF(InDetailVariety.QFR IS NULL,'Q',InDetailVariety.QFR) = ('Q') " & _
          "AND (Val(invno) IN (" & P_Invno & "))" & _
          "Union All " & _
          "SELECT invno, pno1, batchno, productPos,EntType, 0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, 0 AS A6, 0 AS A7, 0 AS A8, 0 AS A9, 0 AS A10, 0 AS A11, 0 AS A12,0 AS A13, 0 AS A14, " & _
          "[1] AS B, [2] AS B1, [3] AS B2, [4] AS B3, [5] AS B4, [6] AS B5, [7] AS B6, [8] AS B7, [9] AS B8, [10] AS B9, [11] AS B10, [12] AS B11, [13] AS " & _
          "B12, [14] AS B13, [15] AS B14, 0 AS C, 0 AS C1, 0 AS C2, 0 AS C3, 0 AS C4, 0 AS C5, 0 AS C6, 0 AS C7, 0 AS C8, 0 AS C9, 0 AS C10, 0 AS C11,0 AS C12, 0 AS C13, 0 AS C14 FROM InDetailVariety InDetailVariety_2 WHERE (QFR = 'F') " & _
          "AND (Val(invno) IN (" & P_Invno & ")) " & _
          "Union All " & _
          "SELECT invno, pno1, batchno, productPos,EntType, 0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, 0 AS A6, 0 AS A7, 0 AS A8, 0 AS A9, 0 AS A10, 0 AS A11, 0 AS A12,0 AS A13, 0 AS A14, 0 AS B, 0 AS B1, 0 AS B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, 0 AS B7, " & _
          "0 AS B8, 0 AS B9, 0 AS B10, 0 AS B11, 0 AS B12, 0 AS B13,0 AS B14, [1] AS C, [2] AS C1, [3] AS C2, [4] AS C3, [5] AS C4, [6] AS C5, [7] AS C6, " & _
          "[8] AS C7, [9] AS C8, [10] AS C9, [11] AS C10, [12] AS C11, " & _
          "[13] AS C12,[14] AS C13, [15] AS C14 FROM InDetailVariety InDetailVariety_1 WHERE (QFR = 'R') AND (Val(invno) IN (" & P_Invno & "))) derivedtbl_1 " & _
          "GROUP BY invno, pno1, batchno, productPos,EntType"

        ' Detail lines with no variety row get EntType 3401 through the IIF, so they pass the
        ' filter together with lines whose EntType is 3401. creditno is matched against Val of the
        ' invno text in AA and temp4.
        strdetailqry = "SELECT replaceindetail.*,temp4.string1,temp4.string2,temp4.string3,temp4.string4,temp4.string5,temp4.double1,temp4.string6, " & _
         " AA.UV1 As UV1, AA.UV2 As UV2, AA.UV3 As UV3,AA.UV4 As UV4,AA.UV5 As UV5,AA.UV6 As UV6,AA.UV7 As UV7,AA.UV8 As UV8,AA.UV9 As UV9,AA.UV10 As UV10, " & _
         " AA.UV11 As UV11,AA.UV12 As UV12,AA.UV13 As UV13,AA.UV14 As UV14,AA.UV15 As UV15,AA.FUV1 As FUV1,AA.FUV2 As FUV2,AA.FUV3 As FUV3,AA.FUV4 As FUV4,AA.FUV5 As FUV5, " & _
         " AA.FUV6 As FUV6,AA.FUV7 As FUV7,AA.FUV8 As FUV8,AA.FUV9 As FUV9,AA.FUV10 As FUV10,AA.FUV11 As FUV11,AA.FUV12 As FUV12,AA.FUV13 As FUV13,AA.FUV14 As FUV14,AA.FUV15 As FUV15, " & _
         " AA.RUV1 As RUV1,AA.RUV2 As RUV2,AA.RUV3 As RUV3,AA.RUV4 As RUV4,AA.RUV5 As RUV5,AA.RUV6 As RUV6,AA.RUV7 As RUV7,AA.RUV8 As RUV8,AA.RUV9 As RUV9,AA.RUV10 As RUV10, " & _
         "AA.RUV11 As RUV11,AA.RUV12 As RUV12,AA.RUV13 As RUV13,AA.RUV14 As RUV14,AA.RUV15 As RUV15 " & _
         "from (replaceindetail LEFT JOIN (" & strvarietyqry & ") AS AA " & _
         "ON (replaceindetail.productPos=AA.productPos)  AND (replaceindetail.batchno=AA.batchno) AND (replaceindetail.pno1=AA.pno1) " & _
         "AND (replaceindetail.creditno=Val(AA.INVNO))) " & _
         "LEFT JOIN temp4 ON (replaceindetail.AutoInc = temp4.double3) AND (replaceindetail.batchno = temp4.string4) AND (replaceindetail.pno1 = temp4.double2) and " & _
         " (replaceindetail.creditno = val( temp4.invno))" & _
         " Where Ltrim(Rtrim(replaceindetail.creditno)) in (" & LTrim(RTrim(P_Invno)) & ") AND IIF(AA.EntType IS NOT NULL,AA.EntType,3401)=(3401)"

        strpartyqry = "Select * From Party"
        strproductqry = "Select * From Product"
        strstockqry = "Select * From Stock"
        strCompany = "Select * From Company"
        strpcopy = "Select * From Pcopymaster Where Val(Pcopyno) In (" & S & ")"
        ' The queries are chained with "::" and split apart again, so array index i holds the
        ' recordset for report table i. The order here must match the report's table order.
        strallqry = strmasterqry & "::" & strdetailqry & "::" & strpartyqry & "::" & strproductqry & "::" & strstockqry & "::" & strCompany & "::" & strpcopy
        TempArray1 = Split(strallqry, "::")
        ReDim rs1(UBound(TempArray1))
        For i = 0 To UBound(TempArray1)
            rs1(i) = New ADODB.Recordset
            rs1(i).Open(TempArray1(i), cn, 3, -1)
        Next
        rpt = Nothing
        rpt = New ReportDocument
        ReportName = WArea & "\" & P_RptName
        rpt.FileName = ReportName
        ' Tables are bound by position, so rs1(i - 1) feeds table i - 1.
        For i = 1 To rpt.Database.Tables.Count
            rpt.Database.Tables(i - 1).SetDataSource(rs1(i - 1))
        Next i
        rpt.VerifyDatabase()
        rpt.Refresh()
        ' Paper size is always A4 here; this function takes no paper, orientation or margin
        ' parameters.
        rpt.PrintOptions.PaperSize = PaperSize.PaperA4

        ''Page setting Margins
        Dim pmOption As PageMargins
        pmOption = rpt.PrintOptions.PageMargins
        ' The right margin is set equal to the left margin, and the top and bottom margins stay as
        ' stored in the report.
        pmOption.rightMargin = pmOption.leftMargin
        rpt.PrintOptions.ApplyPageMargins(pmOption)
        rpt.PrintOptions.PrinterName = PrinterNamejk
        v.Sk_CViewer.ReportSource = rpt
        v.Sk_CViewer.Zoom(100)
        ' The dialog is modal, so the report and connection are closed only after the viewer is
        ' dismissed.
        v.ShowDialog()
        rpt.Close()
        cn.Close()
        rpt.Dispose()
        ab = "Sk_TempReport.rpt"

        ' When Sk_TempReport.rpt exists, it is copied over the report file in the work area and
        ' then deleted.
        If Sk_FileExists(ab) = True Then
            ObjFSO = CreateObject("Scripting.FilesystemObject")
            strpath = WArea & "\Sk_TempReport.rpt"
            vpath = WArea & "\" & P_RptName
            ObjFSO.CopyFile(strpath, vpath)
            ObjFSO.DeleteFile(strpath)
        End If
        v = Nothing
        Fm.Close()
    End Function

End Module
