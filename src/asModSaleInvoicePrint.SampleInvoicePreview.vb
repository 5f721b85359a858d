' Builds a sample-invoice Crystal Report from ADODB recordsets for one or more invoices, then
' previews it, exports it or saves it as a PDF. The comma-separated invoice numbers become a
' quoted SQL IN list. Each invoice's print counter in the master table is raised, and one temp3
' row is written per invoice holding its tax lines and totals. Product component text is then
' rebuilt, and the master, detail and lookup recordsets are opened and bound by position to the
' report's nine tables. Print options are applied before the output branch, and the recordsets,
' connection, report and form are closed at the end.
Imports ADODB
Imports System.IO
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Partial Module asModSaleInvoicePrint

#Region "Sample Invocie Preview"
    ' Sample Invoice Print
    Function SK_SampleInvoicePreview(ByRef P_RptName As String, ByRef P_Invno As String, ByRef P_MTable As String, ByRef P_Dtable As String, Optional ByRef P_Type As Integer = Nothing, Optional ByRef P_PrtSetup As Integer = Nothing, Optional ByRef P_Papersize As Integer = Nothing, Optional ByRef P_Height As Integer = Nothing, Optional ByRef P_Width As Integer = Nothing, Optional ByRef P_Orientation As Integer = Nothing, Optional ByRef P_Top As Integer = Nothing, Optional ByRef P_Bottom As Integer = Nothing, Optional ByRef P_Left As Integer = Nothing, Optional ByRef P_Right As Integer = Nothing, Optional ByRef NoofCopies As Short = Nothing, Optional ByRef P_ProdOrder As Short = Nothing, Optional ByRef MailInvoice As Object = 0)
        ' Any failing step, such as a missing field, a report with fewer than nine tables or a
        ' recordset that did not open, is skipped and the next line runs. The function never
        ' raises, and it never assigns a return value.
        On Error Resume Next
        Dim NewCaption, mfilepath, mfileDest, mfilenameweb, SFname, Sstring As Object
        Dim mSql As String = String.Empty
        Dim mSql1 As String = String.Empty

        Dim mRptPath, mDataTable As String
        Dim mPrintCopy, Pqty As Double
        Dim mCopy, mTaxRows As Integer
        Dim mPrintDate As Date
        Dim Pcode, I As Integer
        Dim mCopyItem, mTaxType As String
        Dim mTax, mDiscount, mFTaxaxable, mDiscountA As Double
        Dim mtaxableamt, mtaxamt As String
        Dim mInvNo, mJoin, Mfrom, Mto As String
        Dim mCopyName, xxs, Mstring As String
        Dim mCurbal As String
        Dim Mcomp As String
        Dim I3, Mtotcopy As Integer
        Dim MInvList As String
        Dim MInvArry() As String
        Dim xInvno, Mrecord As String
        Dim Fn2 As Integer

        Dim MRecordset3 As New ADODB.Recordset
        Dim Mrs_company As New ADODB.Recordset
        Dim MRs_stock As New ADODB.Recordset
        Dim MRs_copy As New ADODB.Recordset
        Dim MrMSR As New ADODB.Recordset
        Dim MrDist As New ADODB.Recordset
        Dim Ptable As String
        Dim exp1, exp2, exp3 As String
        Dim finalName As String 'Print Invoice In Multiple Page Purpose
        Dim rptdocument1 As CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim Itable1, Itable2, Itable3, Itable4, Itable5, Itable6, Itable7, Itable8, Itable9 As CrystalDecisions.CrystalReports.Engine.Table 'Print Invoice In Multiple Page Purpose
        Dim Mcommand As String
        Dim MaMstring As String
        Dim MCallFormO As New Sk_FrmReport
        Dim MCallform As Sk_FrmReport = MCallFormO
        Dim strFileToSearch As String
        Dim MFso As Object
        Dim mRptFile As String
        Dim P_Path As String


        'Start For Print No of Copy       <<<------------<<<
        mCopy = NoofCopies
        'Start For Print No of Copy       <<<------------<<<

        mCopyItem = ""

        ' mCopyItem becomes a quoted list of copy numbers for the Pcopymaster filter. For example,
        ' NoofCopies 3 gives '1','2','3', and 0 or an omitted value gives '1'.
        If Val(mCopy) > 0 Then                                ' IF No. Of Copy Not Enter then Print Normal copy
            For I3 = 1 To Val(mCopy)
                If mCopyItem = "" Then
                    mCopyItem = "'" & CStr(I3) & "'"
                Else
                    mCopyItem = mCopyItem & ",'" & CStr(I3) & "'"
                End If
            Next
        Else
            mCopyItem = "'1'"
        End If

        xInvno = P_Invno
        ' Elements are not trimmed, so "S1, S2" yields "S1" and " S2" with its leading space.
        MInvArry = Split(xInvno, ",")

        For I3 = LBound(MInvArry) To UBound(MInvArry)

            If MInvList = "" Then
                ' Each number has its single quotes doubled and is wrapped in quotes, so S1,O'K
                ' becomes 'S1','O''K'.
                MInvList = "'" & Replace(MInvArry(I3), "'", "''") & "'"
            Else
                MInvList = MInvList & "," & "'" & Replace(MInvArry(I3), "'", "''") & "'"
            End If

        Next

        ' P_Invno is ByRef, so the caller's variable also receives the quoted list. Every later IN
        ' clause and both output file names are built from this form.
        P_Invno = MInvList

        Dim asMModuleConnection As Connection
        Dim asModRecordSet, asModRecordSet1, asModRecordSet2 As Recordset
        asMModuleConnection = New Connection
        asModRecordSet = New Recordset
        asModRecordSet1 = New Recordset
        asModRecordSet2 = New Recordset
        ' This one connection serves every recordset below and is also handed to SK_InvTaxDetail.
        asMModuleConnection.Open(ConnectionString)

        MCallform.Text = "Print Preview"

        If asModRecordSet.State = ADODB.ObjectStateEnum.adStateOpen Then asModRecordSet.Close()
        ' temp3 is emptied first, so the later LEFT JOIN to TEMP3 only finds rows written for the
        ' invoices in this call.
        asModRecordSet.Open("delete from temp3", asMModuleConnection, ADODB.CursorTypeEnum.adOpenStatic)

        'Start Loop For Print Multiple Invoice
        For I3 = LBound(MInvArry) To UBound(MInvArry)

            If asModRecordSet.State = 1 Then asModRecordSet.Close()
            ' Cursor 3 is adOpenStatic, which makes RecordCount usable, and lock 2 is
            ' adLockPessimistic, which allows the printcopy edit below.
            asModRecordSet.Open("select invdate,pcode,printcopy from " & P_MTable & " where invno ='" & Replace(MInvArry(I3), "'", "''") & "'", asMModuleConnection, 3, 2)

            ' When the invoice is not in the master table, Pcode keeps the value from the previous
            ' invoice in the list.
            If asModRecordSet.RecordCount > 0 Then
                Pcode = asModRecordSet.Fields("pcode").Value
                mPrintDate = asModRecordSet.Fields("invdate").Value
                ' Each call adds one to the invoice's stored print count, and UpdateBatch writes
                ' it back.
                asModRecordSet.Fields("printcopy").Value = Val(asModRecordSet.Fields("printcopy").Value) + 1

                asModRecordSet.UpdateBatch(ADODB.AffectEnum.adAffectCurrent)
                asModRecordSet.UpdateBatch(ADODB.AffectEnum.adAffectCurrent)  'If 2 copy Print
            End If
            ' The date is moved forward one day through its OLE date value, so 1 March becomes 2
            ' March.
            mPrintDate = Date.FromOADate(mPrintDate.ToOADate + 1)


            ' Get Invoice Tax Detail....

            'MOdify on 26-07-07 Start

            mTaxType = "7"

            ' SK_InvTaxDetail runs with type 7 before Invtaxdetail is read, and the query then
            ' filters on Val(Type) matching the same "7".
            SK_InvTaxDetail(MInvArry(I3), asMModuleConnection, 7, 0, "")
            If asModRecordSet.State = 1 Then asModRecordSet.Close()
            asModRecordSet.Open("Select * From Invtaxdetail Where Invno = '" & Replace(CStr(MInvArry(I3)), "'", "''") & "' And Val(Type) = '" & CStr(mTaxType) & "'", asMModuleConnection, 3)
            mTaxRows = asModRecordSet.RecordCount

            '' Get Invoice Tax Detail....
            Dim MaAccountname As String = ""
            Dim MaTaxable As String = ""
            Dim MaTax As String = ""
            Dim MTotTaxableAmt As Double = 0
            Dim MTotTaxAmt As Double = 0
            ' Three parallel columns are built, separated by carriage returns. A blank account
            ' name becomes "BLANK" and a blank amount becomes "0.00", so the lines stay aligned.
            ' Example: rows A 100/5 and B 50/2.5 give "A", CR, "B" as the names, "100.00", CR,
            ' "50.00" as the taxable column, "5.00", CR, "2.50" as the tax column, and totals of
            ' 150 and 7.5.
            While Not asModRecordSet.EOF
                If asModRecordSet.Fields("Accountname").Value.ToString <> "" Then
                    Mstring = asModRecordSet.Fields("Accountname").Value
                Else
                    Mstring = "BLANK"
                End If

                If asModRecordSet.Fields("TaxOnAmt").Value.ToString <> "" Then
                    mtaxableamt = Format(asModRecordSet.Fields("TaxOnAmt").Value, "########0.00")
                Else
                    mtaxableamt = "0.00"
                End If
                If asModRecordSet.Fields("TaxAmt").Value.ToString <> "" Then
                    mtaxamt = Format(asModRecordSet.Fields("TaxAmt").Value, "########0.00")
                Else
                    mtaxamt = "0.00"
                End If

                If MaAccountname = "" Then
                    MaAccountname = Mstring
                Else
                    MaAccountname = MaAccountname & Chr(13) & Mstring
                End If

                If MaTaxable = "" Then
                    MaTaxable = mtaxableamt
                Else
                    MaTaxable = MaTaxable & Chr(13) & mtaxableamt
                End If
                If MaTax = "" Then
                    MaTax = mtaxamt
                Else
                    MaTax = MaTax & Chr(13) & mtaxamt
                End If

                ' The Format pattern has no group separators, so CDbl reads the whole formatted
                ' amount, in the machine's decimal mark.
                MTotTaxableAmt = Val(MTotTaxableAmt) + CDbl(mtaxableamt)
                MTotTaxAmt = Val(MTotTaxAmt) + CDbl(mtaxamt)
                asModRecordSet.MoveNext()
            End While
            'MOdify on 26-07-07 End
            If asModRecordSet.State = 1 Then asModRecordSet.Close()
            ' Lock 3 is adLockOptimistic. The table is opened only so that one new row can be
            ' appended for the current invoice.
            asModRecordSet.Open("select * from temp3", asMModuleConnection, 3, 3)
            asModRecordSet.AddNew()
            asModRecordSet.Fields("InvNo").Value = MInvArry(I3)

            asModRecordSet.Fields("AccName").Value = MaAccountname  ' Account
            asModRecordSet.Fields("AccOnAmt").Value = MaTaxable    'Taxable Amout
            asModRecordSet.Fields("AccTax").Value = MaTax           'Tax
            ' The totals keep two to four decimals, so 150 is written as "150.00" and 7.125 as
            ' "7.125".
            asModRecordSet.Fields("TotalOnTaxAmt").Value = Format(Val(MTotTaxableAmt), "########0.00##")
            asModRecordSet.Fields("TotalTaxAmt").Value = Format(Val(MTotTaxAmt), "########0.00##")
            ' If the invoice was not found in the master table, this is the previous invoice's
            ' Pcode, or 0 for the first one.
            asModRecordSet.Fields("pcode").Value = Pcode
            asModRecordSet.Fields("curbal").Value = mCurbal
            asModRecordSet.UpdateBatch(ADODB.AffectEnum.adAffectCurrent)

        Next

        rptdocument1 = Nothing

        ' A fresh ReportDocument is loaded from the report file under WArea.
        rptdocument1 = New CrystalDecisions.CrystalReports.Engine.ReportDocument
        'End Loop print Multiple Invoice

        mRptPath = WArea & "\" & P_RptName
        rptdocument1.FileName = mRptPath
        ' Tables are taken by fixed index 0 to 8. The report must hold nine tables in the same
        ' order as the SetDataSource calls further down.
        Itable1 = rptdocument1.Database.Tables(0)
        Itable2 = rptdocument1.Database.Tables(1)
        Itable3 = rptdocument1.Database.Tables(2)
        Itable4 = rptdocument1.Database.Tables(3)
        Itable5 = rptdocument1.Database.Tables(4)
        Itable6 = rptdocument1.Database.Tables(5)
        Itable7 = rptdocument1.Database.Tables(6)
        Itable8 = rptdocument1.Database.Tables(7)
        Itable9 = rptdocument1.Database.Tables(8)
        'Start Update temp4
        mSql1 = "Select Count(" & P_Dtable & ".Pno1) From " & P_Dtable & " Where " & P_Dtable & ".Pno1 = Product.Pno1 And " & P_Dtable & ".Invno IN( " & P_Invno & ")"

        ' compdetail is first cleared for the matched products, then rebuilt in the next
        ' statement. Without the reset, a second print would keep appending to the old text.
        asModRecordSet1.Open("UPDATE product INNER JOIN (prodcompdetail INNER JOIN [comp] ON prodcompdetail.compno = [comp].compno) ON product.pno1 = prodcompdetail.pno SET product.compdetail = null Where iif((" & mSql1 & ") Is Not Null,(" & mSql1 & "),0) > (0)", asMModuleConnection, 2, 2)
        ' Each joined component name is appended to any existing compdetail text with " + "
        ' between them, or becomes the text when compdetail is null.
        asModRecordSet1.Open("UPDATE product INNER JOIN (prodcompdetail INNER JOIN [comp] ON prodcompdetail.compno = [comp].compno) ON product.pno1 = prodcompdetail.pno SET product.compdetail = iif(product.compdetail Is Not Null,product.compdetail + ' + ' + [comp].compname,[comp].compname) Where iif((" & mSql1 & ") Is Not Null,(" & mSql1 & "),0) > (0)", asMModuleConnection, 2, 2)

        'END Update Temp4



        'Start Open Recordset
        If asModRecordSet.State = 1 Then asModRecordSet.Close()

        ' The master rows are joined to party, the msr to asm to rsm to dsm chain, district, area,
        ' state and temp3. LEFT JOINs keep every selected invoice even when a lookup has no match.
        Mcommand = "SELECT " & P_MTable & ".*,TEMP3.Accname As Accname ,temp3.AccOnAmt As AccOnAmt, temp3.AccTax As AccTax, temp3.TotalOnTaxAmt As TotalOnTaxAmt,temp3.TotalTaxAmt As TotalTaxAmt, district.districtname As districtname,  area.areaname As areaname, state.statename As statename, msr.msrname As msrname, asm.asmname As asmname,  rsm.rsmname As rsmname, dsm.dsmname As dsmname FROM ((((((" & P_MTable & " LEFT JOIN party ON " & P_MTable & ".pcode = party.pcode)  LEFT JOIN (msr LEFT JOIN (asm LEFT JOIN (rsm LEFT JOIN dsm ON rsm.dsmno = dsm.dsmno) ON asm.rsmno = rsm.rsmno) ON msr.asmno = asm.asmno)  ON party.msrno = msr.msrno) LEFT JOIN district ON " & P_MTable & ".headqtr = district.districtno) LEFT JOIN area ON district.areano = area.areano)  LEFT JOIN state ON area.stateno = state.stateno) LEFT JOIN TEMP3 ON TEMP3.InvNo=" & P_MTable & ".InvNo)  Where " & P_MTable & ".invno IN( " & P_Invno & ")"
        asModRecordSet.Open(Mcommand, asMModuleConnection, 3)

        ' RG_PrepareTaxCalProductWise is called with the quoted list before the detail query is
        ' built and opened.
        RG_PrepareTaxCalProductWise(P_Invno, 10, 0, "")
        ' This pivots the OutDetailVariety columns [1] to [15] into three groups. QFR 'Q' or null
        ' feeds UV1 to UV15, 'F' feeds FUV1 to FUV15, and 'R' feeds RUV1 to RUV15. Each branch
        ' zeroes the other two groups, so the SUM per invno, pno1, batchno, productPos and ENTTYPE
        ' merges them into one row. Example: a Q row with [1]=5 and an F row with [1]=2 under the
        ' same key give UV1 5 and FUV1 2.
        MaMstring = "SELECT invno, pno1, batchno, productPos,ENTTYPE, " & _
                    "SUM(A) AS UV1, SUM(A1) AS UV2, SUM(A2) AS UV3, SUM(A3) AS UV4, SUM(A4) AS UV5, SUM(A5) AS UV6, SUM(A6) AS UV7, SUM(A7)AS UV8, " & _
                    "SUM(A8) AS UV9, SUM(A9) AS UV10, SUM(A10) AS UV11, SUM(A11) AS UV12, SUM(A12) AS UV13, SUM(A13) AS UV14, SUM(A14) AS UV15, " & _
                    "SUM(B) AS FUV1,SUM(B1) AS FUV2, SUM(B2) AS FUV3, SUM(B3) AS FUV4, SUM(B4) AS FUV5, SUM(B5) AS FUV6, SUM(B6) AS FUV7, SUM(B7) AS FUV8, " & _
                    "SUM(B8) AS FUV9, SUM(B9)AS FUV10, SUM(B10) AS FUV11, SUM(B11) AS FUV12, SUM(B12) AS FUV13, SUM(B13) AS FUV14, SUM(B14) AS FUV15, " & _
                    "SUM(C) AS RUV1, SUM(C1) AS RUV2, SUM(C2)AS RUV3, SUM(C3) AS RUV4, SUM(C4) AS RUV5, SUM(C5) AS RUV6, SUM(C6) AS RUV7, SUM(C7) AS RUV8, " & _
                    "SUM(C8) AS RUV9, SUM(C9) AS RUV10, SUM(C10)AS RUV11, SUM(C11) AS RUV12, SUM(C12) AS RUV13, SUM(C13) AS RUV14, SUM(C14) AS RUV15 FROM " & _
                    "(SELECT  invno, pno1, batchno, productPos,ENTTYPE, [1] AS A, [2] AS A1, [3] AS A2, [4] AS A3, [5] AS A4, [6] AS A5, [7] AS A6, [8] AS A7, [9] AS A8, [10] AS A9, [11] AS A10,[12] AS A11, [13] AS A12, [14] AS A13, [15] AS A14, " & _
                    "0 AS B, 0 AS B1, 0 AS B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, 0 AS B7, 0 AS B8, 0 AS B9, 0 AS B10,0 AS B11, 0 AS B12, 0 AS B13, 0 AS B14, " & _
                    "0 AS C, 0 AS C1, 0 AS C2, 0 AS C3, 0 AS C4, 0 AS C5, 0 AS C6, 0 AS C7, 0 AS C8, 0 AS C9, 0 AS C10, 0 AS C11, 0 AS C12, 0 AS C13, 0 AS C14 " & _
                    "From OutDetailVariety " & _
                    "WHERE IIF(OutDetailVariety.QFR IS NULL,'Q',OutDetailVariety.QFR) = ('Q') AND (invno IN (" & P_Invno & "))" & _
                    "Union All " & _
                    "SELECT invno, pno1, batchno, productPos,ENTTYPE, 0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, 0 AS A6, 0 AS A7, 0 AS A8, 0 AS A9, 0 AS A10, 0 AS A11, 0 AS A12,0 AS A13, 0 AS A14, [1] AS B, [2] AS B1, [3] AS B2, [4] AS B3, [5] AS B4, [6] AS B5, [7] AS B6, [8] AS B7, [9] AS B8, [10] AS B9, [11] AS B10, [12] AS B11, [13] AS B12, [14] AS B13, [15] AS B14, " & _
                    "0 AS C, 0 AS C1, 0 AS C2, 0 AS C3, 0 AS C4, 0 AS C5, 0 AS C6, 0 AS C7, 0 AS C8, 0 AS C9, 0 AS C10, 0 AS C11,0 AS C12, 0 AS C13, 0 AS C14 FROM OutDetailVariety OutDetailVariety_2 WHERE (QFR = 'F') AND (invno IN (" & P_Invno & ")) " & _
                    "Union All " & _
                    "SELECT invno, pno1, batchno, productPos,ENTTYPE, 0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, 0 AS A6, 0 AS A7, 0 AS A8, 0 AS A9, 0 AS A10, 0 AS A11, 0 AS A12,0 AS A13, 0 AS A14, " & _
                    "0 AS B, 0 AS B1, 0 AS B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, 0 AS B7, 0 AS B8, 0 AS B9, 0 AS B10, 0 AS B11, 0 AS B12, 0 AS B13,0 AS B14, [1] AS C, [2] AS C1, [3] AS C2, [4] AS C3, [5] AS C4, [6] AS C5, [7] AS C6, [8] AS C7, [9] AS C8, [10] AS C9, [11] AS C10, [12] AS C11, [13] AS C12,[14] AS C13, [15] AS C14 " & _
                    "FROM OutDetailVariety OutDetailVariety_1 WHERE (QFR = 'R') AND (invno IN (" & P_Invno & ")))" & _
                    " derivedtbl_1 GROUP BY invno, pno1, batchno, productPos,ENTTYPE"

            ' Detail lines are joined to that aggregate on four keys, and to temp4 where pno1
            ' matches double2, batchno matches string4 and RecPos matches double3. The final IIF
            ' keeps a line when it has no aggregate match or when its EntType is 1401.
            exp1 = "Select sampledetail.*,temp4.string1, temp4.string2, temp4.string3, temp4.double1, " & _
                    "AA.UV1 As UV1, AA.UV2 As UV2, AA.UV3 As UV3,AA.UV4 As UV4,AA.UV5 As UV5,AA.UV6 As UV6,AA.UV7 As UV7,AA.UV8 As UV8,AA.UV9 As UV9,AA.UV10 As UV10, " & _
                    " AA.UV11 As UV11,AA.UV12 As UV12,AA.UV13 As UV13,AA.UV14 As UV14,AA.UV15 As UV15,AA.FUV1 As FUV1,AA.FUV2 As FUV2,AA.FUV3 As FUV3,AA.FUV4 As FUV4,AA.FUV5 As FUV5, " & _
                    " AA.FUV6 As FUV6,AA.FUV7 As FUV7,AA.FUV8 As FUV8,AA.FUV9 As FUV9,AA.FUV10 As FUV10,AA.FUV11 As FUV11,AA.FUV12 As FUV12,AA.FUV13 As FUV13,AA.FUV14 As FUV14,AA.FUV15 As FUV15, " & _
                    " AA.RUV1 As RUV1,AA.RUV2 As RUV2,AA.RUV3 As RUV3,AA.RUV4 As RUV4,AA.RUV5 As RUV5,AA.RUV6 As RUV6,AA.RUV7 As RUV7,AA.RUV8 As RUV8,AA.RUV9 As RUV9,AA.RUV10 As RUV10, " & _
                    "AA.RUV11 As RUV11,AA.RUV12 As RUV12,AA.RUV13 As RUV13,AA.RUV14 As RUV14,AA.RUV15 As RUV15 " & _
                    "From (sampledetail LEFT JOIN (" & MaMstring & ") AS AA ON (sampledetail.productPos=AA.productPos)  AND (sampledetail.batchno=AA.batchno) AND (sampledetail.pno1=AA.pno1) AND (sampledetail.INVNO=AA.INVNO)) LEFT JOIN temp4 ON (sampledetail.invno = temp4.InvNo) AND (sampledetail.pno1 = temp4.double2) AND (sampledetail.batchno = temp4.string4) " & _
                          " and (sampledetail.RecPos = temp4.double3) Where Ltrim(Rtrim(sampledetail.Invno)) in (" & LTrim(RTrim(P_Invno)) & ")" & _
                        " AND IIF(AA.EntType IS NOT NULL,AA.EntType,1401)=(1401)"
        mSql = exp1

        ' asModRecordSet1 was used above only for action queries, so it can be reopened here with
        ' the detail rows for report table 1.
        asModRecordSet1.Open(mSql, asMModuleConnection, 3)  '<----------<<<

        'Call all Master
        asModRecordSet2.Open("Select * From Party", asMModuleConnection, 3) '<----------<<<
        MRecordset3.Open("Select * From Product", asMModuleConnection, 3) '<----------<<<
        MRs_stock.Open("Select * From Stock", asMModuleConnection, 3) '<----------<<<
        Mrs_company.Open("Select * From Company", asMModuleConnection, 3) '<----------<<<
        ' Only copy-master rows whose numeric Pcopyno is in the list built from NoofCopies are
        ' passed to the report.
        MRs_copy.Open("Select * From Pcopymaster Where Val(Pcopyno) In (" & mCopyItem & ")", asMModuleConnection, 3) '<----------<<<

        MrMSR.Open("Select * From Msr", asMModuleConnection, 3)
        MrDist.Open("Select * From District", asMModuleConnection, 3)
        'END Crystal Report


        'Start For Master TAble Format Add with Crystal Report Document
        Itable1.SetDataSource(asModRecordSet)
        ' Each recordset is bound to the report table with the same position, so changing this
        ' order or the report's table order mismatches the data.
        Itable2.SetDataSource(asModRecordSet1)
        Itable3.SetDataSource(asModRecordSet2)
        Itable4.SetDataSource(MRecordset3)
        Itable5.SetDataSource(MRs_stock)
        Itable6.SetDataSource(Mrs_company)
        Itable7.SetDataSource(MRs_copy)

        Itable8.SetDataSource(MrMSR)
        Itable9.SetDataSource(MrDist)
        'End For Master TAble Format Add with Crystal Report Document

        rptdocument1.VerifyDatabase()
        ' The report is verified against the bound sources and refreshed before any print or
        ' export settings are applied.
        rptdocument1.Refresh()

        ' The integer is assigned straight to the paper size. A value of 256 is replaced by the
        ' driver's default paper size.
        rptdocument1.PrintOptions.PaperSize = P_Papersize
        If P_Papersize = "256" Then
            rptdocument1.PrintOptions.PaperSize = PaperSize.DefaultPaperSize
        End If

        ' Only 1 (portrait) and 2 (landscape) change the orientation. Any other value keeps the
        ' orientation stored in the report.
        If P_Orientation = 1 Then
            rptdocument1.PrintOptions.PaperOrientation = PaperOrientation.Portrait
        End If
        If P_Orientation = 2 Then
            rptdocument1.PrintOptions.PaperOrientation = PaperOrientation.Landscape
        End If
        ' Margins are copied from the report and overridden only when positive, after conversion
        ' by Sk_ConvInchtoPixel. The edited copy then takes effect through ApplyPageMargins.
        Dim PM As PageMargins = rptdocument1.PrintOptions.PageMargins
        If P_Top > 0 Then
            PM.topMargin = Sk_ConvInchtoPixel(P_Top)
        End If
        If P_Bottom > 0 Then
            PM.bottomMargin = Sk_ConvInchtoPixel(P_Bottom)
        End If
        If P_Left > 0 Then
            PM.leftMargin = Sk_ConvInchtoPixel(P_Left)

        End If
        If P_Right > 0 Then
            PM.rightMargin = Sk_ConvInchtoPixel(P_Right)
        End If
        rptdocument1.PrintOptions.ApplyPageMargins(PM)
        rptdocument1.PrintOptions.PrinterName = PrinterNamejk ' SELECT PRINT FROM SELECT PRINTER SUB
        ' A value of 1 saves a PDF instead of showing anything. Both folder levels are created if
        ' absent, and the quotes are stripped from the name, so 'S1','S2' is saved as
        ' SAMPLE_S1,S2.pdf.
        If MailInvoice = 1 Then
            mfilepath = My.Application.Info.DirectoryPath & "\OPERATION" '<< code for Save PDF & attach in Mail>---**>
            If Not Directory.Exists(mfilepath) Then Directory.CreateDirectory(mfilepath)

            mfilepath = My.Application.Info.DirectoryPath & "\OPERATION\MAILDOC" '<< code for Save PDF & attach in Mail>---**>

            If Not Directory.Exists(mfilepath) Then Directory.CreateDirectory(mfilepath)
            mfileDest = Nothing
            SFname = mfilepath & "\" & "SAMPLE_" & Replace(P_Invno, "'", "")

            'PDF EXPORT<<<<<<<<<<<<<<<<<<<<<<
            rptdocument1.ExportToDisk(ExportFormatType.PortableDocFormat, CStr(SFname & ".pdf"))

        Else

            ' Type 0 shows the report modally at 100% zoom. Any other value is passed to
            ' Sk_ExportCrystalReport under the name "SAMP-" followed by the quoted list.
            If P_Type = 0 Then
                '-----------------CRYSTAL REPORT PREVIEW OPTION----------------------------->

                MCallform.Sk_CViewer.ReportSource = rptdocument1
                MCallform.Sk_CViewer.Zoom(100)

                MCallform.ShowDialog()
            Else
                SFname = "SAMP-" & P_Invno
                Mstring = Sk_ExportCrystalReport(rptdocument1, P_Type, SFname, 1)

                '-----------------CRYSTAL REPORT PREVIEW OPTION----------------------------->

                If LTrim(RTrim(Mstring)) <> "" Then
                    Dim hWndForm As Integer
                    hWndForm = MCallFormO.Handle.ToInt32
                    ' The exported file is opened with its associated program. Show command 3
                    ' opens the window maximized, and the preview form's handle is given as the
                    ' owner window.
                    ShellExecute(hWndForm, "Open", Mstring, vbNullString, vbNullString, 3)
                End If

            End If

            ' When Sk_TempReport.rpt is present, it is copied over the report file in WArea and
            ' then deleted.
            If Sk_FileExists("Sk_TempReport.rpt") = True Then
                MFso = CreateObject("Scripting.FilesystemObject")

                strFileToSearch = WArea & "\" & "Sk_TempReport.rpt"
                mRptFile = WArea & "\" & P_RptName
                MFso.CopyFile(strFileToSearch, mRptFile)
                MFso.DeleteFile(strFileToSearch)
            End If
            MCallform = Nothing
        End If
        ' These run in both branches, so the recordsets, the connection and the form are closed
        ' even when only a PDF was saved.
        asModRecordSet.Close()
        asModRecordSet1.Close()
        asModRecordSet2.Close()
        MRecordset3.Close()
        MRs_stock.Close()
        Mrs_company.Close()
        MRs_copy.Close()
        MrMSR.Close()
        MrDist.Close()
        asMModuleConnection.Close()
        ' The report is closed before being disposed, after every recordset and the connection it
        ' was bound to have been closed.
        rptdocument1.Close()
        rptdocument1.Dispose()
        MCallFormO.Close()


    End Function
#End Region

End Module
