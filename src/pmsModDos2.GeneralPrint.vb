Imports Microsoft.VisualBasic.Compatibility.VB6

Partial Module pmsModDos2
    ''' <summary>
    ''' Writes a plain-text print file for a comma-separated list of document numbers. Layout
    ''' settings come from the distributionparameter and distributionpara rows whose recordname
    ''' equals RecPrintName. Mtable names the master table and Dtable the detail table. Every
    ''' document is written Ncopy times, one after another, into WAreaAppPath &amp; PFile. Each
    ''' document gets a page head, one block of lines per detail row, page breaks with continuation
    ''' text, a totals line and a footer.
    ''' </summary>
    Function PrintDosGeneral4444Half(ByVal Inv_No As String, Optional ByRef RecPrintName As String = "", Optional ByRef Ncopy As Int16 = 1, Optional ByVal Mtable As String = "", Optional ByVal Dtable As String = "", Optional ByRef PFile As String = "") As String
        ' Every failing statement is skipped and the next one runs. A null field, a missing column
        ' or a failed query therefore leaves the target variable with its earlier value instead of
        ' stopping the print. Keep that in mind when tracing an odd line back to its data.
        On Error Resume Next
        ' Most working variables are declared As Object, so arithmetic and comparisons on them are
        ' late-bound. Their operand types are chosen at run time from whatever the recordset
        ' fields hold.
        Dim TotalLines As Object
        Dim HeaderLine As Object
        Dim SectionLines As Object
        Dim BreakHeaderLine As Object
        Dim tmpPno As Object
        Dim Co As Object
        Dim k As Object
        Dim Y As Object
        Dim Zx As Object
        ' PrintLines counts the physical lines written on the current page. Every page-break test
        ' below compares it with pagelength and footersize, so each Print that ends a line must
        ' add to it.
        Dim PrintLines As Short
        Dim Ms As Object
        Dim Mynds As Object
        Dim mynds1 As Object
        Dim MyFlat As Object
        Dim MyExpDate As Object
        Dim Mymf As Object
        Dim MyMf1 As Object
        Dim MyPack1 As Object
        Dim Mypack2 As Object
        Dim MyCasting As Object
        Dim MyPurRate As Object
        Dim Mydiscount As Object
        Dim Mymrp As Object
        Dim Myinstrate As Object
        Dim MyMRPStyle As Object
        Dim MFG As Object
        Dim MfgName As Object
        ' Set at 520 only when the product's mfg text is not blank. The batch-wise name at 557
        ' reuses whatever value was last stored here.
        Dim mfgprintsize As Short
        Dim strmr As Object
        Dim MPackUnit As Object
        Dim MyPackName As Object
        Dim APack As Object
        Dim CMn As Object
        Dim TotCases As Object
        Dim FullCases As Object
        Dim LooseQty As Object
        Dim ExpFormat As Object
        Dim MyPrintExpDate As Object
        Dim strbatchno As String
        Dim FPack As Short
        Dim FBatch As Short
        Dim UnitCount As Object
        Dim ArrPack As String
        Dim Myname As String
        Dim unitname As String
        Dim unitname1 As String
        Dim MStyle As Object
        Dim tradeRateprintsize As Object
        Dim traderateprintalign As Object
        Dim SStyle As Object
        Dim saleRateprintsize As Object
        Dim salerateprintalign As Object
        Dim Mydis As Object
        Dim salRate As Object
        Dim LineTaxAmt As Object
        Dim MyTotalMrp As Object
        Dim myPrintbatchnamesize As Object
        Dim Mychck As Object
        Dim ProductName As Object
        Dim ProSize As Short
        Dim RecNo As Short
        Dim ProductNameLines() As String
        Dim CurCol As Object
        Dim CurLineInColumn As Object
        Dim IndexColumnPrint As Object
        Dim Old_Pno As Object
        Dim SNo As Object
        Dim PageNo As Object
        Dim PageFlag As Object
        Dim CTCases As Object
        Dim CQty As Object
        Dim CTFreeQty As Object
        Dim TotalGrossAmt As Object
        Dim TempFooterSize As Object
        Dim MyTempFooterLine As Object
        Dim TmpPcode As Object
        Dim CTot As Double
        Dim Dy As Double
        Dim Dz As Double
        Dim Mi As Object
        Dim MyQty As Object
        Dim MyColPrintPosition As Object
        Dim AgainPrintPosition As Object
        Dim tmprow As Object
        Dim Temp As Object
        Dim Dc As Object
        Dim lcount As Object
        Dim X As Object
        Dim Bm As Object
        Dim I As Object
        Dim Ilp As Short
        Dim Jlp As Object
        Dim Klp As Object
        Dim SpaceLine As Object
        Dim FillLine As Object
        Dim BlankLine As Object
        Dim TailLine As Object
        Dim ColMaxValue As Object
        Dim ACPTYBRK As Object
        Dim CacCount As Object
        Dim TInvNo As String
        Dim mysql As String
        Dim VarietySql As String

        ' These fixed-length buffers are the cell widths: 7, 10, 9, 8, 6, 5, 13 and 11 characters.
        ' RSet right-aligns into the width and keeps only the leftmost characters when the text is
        ' longer. For example, RSet("12.50", 7) gives "  12.50", and RSet("12345.678", 7) gives
        ' "12345.6".
        Dim Zrate As New FixedLengthString(7)
        Dim ZQty As New FixedLengthString(10)
        Dim AAmount As New FixedLengthString(9)
        Dim tradeRate As New FixedLengthString(8)
        Dim ZHalfRate As New FixedLengthString(6)
        Dim SmallRate As New FixedLengthString(5)
        Dim ZFullRate As New FixedLengthString(13)
        Dim FullRate As New FixedLengthString(11)

        Dim ColumnHeadPrintp(20) As Short 'Holds the position of the columns of the items
        Dim ColumnHeadName(20) As String
        ' ColumnHeadPrint and ColumnHead are filled in pairs from index 1 for each printed line:
        ' the print column and the cell text. CurCol counts how many pairs are valid for the
        ' current line.
        Dim ColumnHeadPrint(20) As Short
        Dim ColumnHead(20) As String
        ' Footer total cells, as position and text pairs. At most six blocks below add to them
        ' (private mark, item count, cases, qty, free, net), so indexes 1 to 6 are the ones
        ' reached.
        Dim MyPrintPosition(10) As Short
        Dim MyPrintValue(10) As String

        Dim rs As New ADODB.Recordset
        Dim mydetailtable As New ADODB.Recordset
        Dim TotalAccount As Short
        Dim rs4 As New ADODB.Recordset
        ' RecNo is reset to 0 for every detail row at 447. From then on it holds the number of
        ' name lines in multi-line mode.
        RecNo = 1
        Dim ArrName() As String
        ' Inv_No is passed ByVal, so splitting it and rebuilding it here changes only the local
        ' copy. The loop at 148 joins the pieces back with commas: "12,15" stays "12,15".
        Dim InvNoArr() As String = Split(Inv_No, ",")
        Dim CountInvNo As Int16 = 0
        Inv_No = ""
        Dim rsoth5 As ADODB.Recordset
        Dim PcodeString1() As String
        Dim DebitAmt() As Double
        Dim CreditAmt() As Double
        Dim PartyCode() As String
        Dim CacAmount() As Double
        Dim adorsmrp As ADODB.Recordset
        Dim CLRateFQty() As Double
        Dim CLRateSQty() As Double
        Dim CLRFQty() As Double
        Dim Sord As FixedLengthString

        ' Rebuilds the list in the same order. The result is dropped unquoted into the IN (...)
        ' clause at 165 and 167, so each entry must already be a valid SQL literal.
        For CountInvNo = 0 To UBound(InvNoArr)
            If Inv_No = "" Then
                Inv_No = InvNoArr(CountInvNo)
            Else
                Inv_No = Inv_No & "," & InvNoArr(CountInvNo)
            End If
        Next CountInvNo
        ' These recordsets are shared at module level. ADO refuses to Open a recordset that is
        ' already open (State 1 means open), so any one left open by an earlier call is closed
        ' first.
        If Mytable1000.State = 1 Then Mytable1000.Close()
        If Mytable328.State = 1 Then Mytable328.Close()
        If Mytable900.State = 1 Then Mytable900.Close()
        If Mytable901.State = 1 Then Mytable901.Close()
        ' Mytable328 supplies the productprintname switch read at 450. Both recordsets stay open
        ' after this function returns and are closed by the next call at 155 to 158.
        Mytable1000.Open("select  * from company", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        Mytable328.Open("select  * from parameter", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        'Here Start To Collect Master Talbe Record
        If UCase(Mtable) = "STOCKTRANSFER" Then
            ' For stock transfers, only the distinct transfer numbers are fetched. The detail rows
            ' are read later per transfer by the query at 302.
            rs.Open("select  distinct TransferNo from  StockTransfer where TransferNo in (" & Inv_No & ")", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        Else
            ' The master table name is spliced into the SQL, and its rows come back ordered by
            ' invdate and then invno. Documents are therefore printed in date order, whatever
            ' order the numbers were passed in.
            rs.Open("select  " & Mtable & ".* from " & Mtable & " where invno in (" & Inv_No & ") order by invdate,invno", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        End If
        'Collect All Records From DistributionParameter
        Mytable900.Open("select  * from distributionparameter where recordname='" & Replace(RecPrintName, "'", "''") & "'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        'Collect All Records From DistributionPara
        Mytable901.Open("select  * from distributionpara where recordname='" & Replace(RecPrintName, "'", "''") & "'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ColMaxValue = 0
        ' ProdColumnHeader fills ColumnHeadPrintp and ColumnHeadName with the configured column
        ' positions. Its result becomes ColMaxValue, the upper bound for every position-matching
        ' loop (1088, 1107, 1235, 1254).
        ColMaxValue = ProdColumnHeader(ColumnHeadPrintp, ColumnHeadName, 0)

        rsoth5 = New ADODB.Recordset
        ' Loads the party accounts whose type is account group 20 or a group directly under 20.
        ' Each row is counted first so the per-account arrays can be sized before they are filled.
        rsoth5.Open("select  party.* from party where accounttype in (select groupaccount.groupaccno from groupaccount where groupaccno = 20 or groupunder = 20) order by accountorder,pname", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        TotalAccount = 0
        If rsoth5.RecordCount > 0 Then
            rsoth5.MoveFirst()
            Do While Not rsoth5.EOF
                TotalAccount = TotalAccount + 1
                rsoth5.MoveNext()
            Loop
        End If
        ' The arrays are sized TotalAccount and filled from index 1, because Dc is incremented
        ' before use. With 3 accounts, indexes 1 to 3 hold data and index 0 stays empty.
        ReDim PcodeString1(TotalAccount)
        ReDim DebitAmt(TotalAccount)
        ReDim CreditAmt(TotalAccount)
        Dc = 0
        If rsoth5.RecordCount > 0 Then
            rsoth5.MoveFirst()
            Do While Not rsoth5.EOF
                Dc = Dc + 1
                ' Str puts a leading space in front of a non-negative number and LTrim removes it,
                ' so pcode 105 is stored as "105".
                PcodeString1(Dc) = LTrim(Str(rsoth5.Fields("pcode").Value))
                rsoth5.MoveNext()
            Loop
        End If

        ReDim PartyCode(ACPTYBRK)
        ReDim CacAmount(ACPTYBRK)
        CacCount = 0
        ' Opens file number 1 for output. This creates the file or empties an existing one. Every
        ' Print and PrintLine below writes to this file number, and it is closed only at 1459
        ' after all copies are written.
        FileOpen(1, WAreaAppPath & PFile, OpenMode.Output)
        TearOff()   'Tear Off The Paper
        'Here Start To Detail Record Take ..
        adorsmrp = New ADODB.Recordset()
        ' These 21-slot arrays are passed untouched to the footer routine at 1396 and 1399.
        ReDim CLRateFQty(20)
        ReDim CLRateSQty(20)
        ReDim CLRFQty(20)
        ' Sord is a 6-character right-aligned serial buffer, refreshed for every detail row at
        ' 534.
        Sord = New FixedLengthString(6)
        ' Each copy rewinds the master recordset and reprints every document in full. With Ncopy =
        ' 2 and documents 12 and 15, the output order is 12, 15, 12, 15.
        For Co = 1 To Ncopy
            If rs.RecordCount > 0 Then rs.MoveFirst()
            Do While Not rs.EOF
                ' TInvNo keeps the current document number for the footer calls at 1396 and 1399.
                TInvNo = rs.Fields("invno").Value
                ' Clears the per-account debit and credit slots for each document, so the footer
                ' and the count at 1361 start from zero for this document.
                For k = 1 To TotalAccount
                    DebitAmt(k) = 0
                    CreditAmt(k) = 0
                Next

                ' tmpPno is spliced into both the variety pivot query and the detail query as the
                ' document number.
                tmpPno = rs.Fields("invno").Value
                If Mytable3.State = 1 Then Mytable3.Close()
                ' Because the Dim with New sits inside the loop, a fresh Command is built for each
                ' document. Its single parameter is appended only once per object. Mytable3 is
                ' left open holding the party row whose pcode matches this document.
                Dim PartyCmd As New ADODB.Command
                PartyCmd.ActiveConnection = GlobalConnection
                PartyCmd.CommandText = "select * from party where pcode=?"
                PartyCmd.Parameters.Append(PartyCmd.CreateParameter("p1", ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, 4, rs.Fields("pcode").Value))
                Mytable3.Open(PartyCmd, , ADODB.CursorTypeEnum.adOpenStatic)

                ' RELEASE and SURPLUS read their variety quantities from InDetailVariety; every
                ' other Mtable reads them from OutDetailVariety.
                If UCase(Mtable) = "RELEASE" Or UCase(Mtable) = "SURPLUS" Then
                    ' This query pivots the 15 variety columns [1] to [15] into three groups by
                    ' QFR. A null QFR or 'Q' goes to UV1..UV15, 'F' to FUV1..FUV15, and 'R' to
                    ' RUV1..RUV15. The other two groups are zero in each branch, and GROUP BY sums
                    ' them into one row per invno, pno1, batchno, productPos and EntType. Example:
                    ' a row with QFR 'F', [1]=4 and [2]=2 gives FUV1=4, FUV2=2 and all UV and RUV
                    ' values 0.
                    VarietySql = "SELECT invno, pno1, batchno, productPos,EntType" &
                        ", SUM(A) AS UV1, SUM(A1) AS UV2, SUM(A2) AS UV3, SUM(A3) AS UV4, SUM(A4) AS UV5" &
                        ", SUM(A5) AS UV6, SUM(A6) AS UV7, SUM(A7)AS UV8" &
                        ", SUM(A8) AS UV9, SUM(A9) AS UV10, SUM(A10) AS UV11" &
                        ", SUM(A11) AS UV12, SUM(A12) AS UV13, SUM(A13) AS UV14" &
                        ", SUM(A14) AS UV15, SUM(B) AS FUV1,SUM(B1) AS FUV2" &
                        ", SUM(B2) AS FUV3, SUM(B3) AS FUV4, SUM(B4) AS FUV5" &
                        ", SUM(B5) AS FUV6, SUM(B6) AS FUV7, SUM(B7) AS FUV8" &
                        ", SUM(B8) AS FUV9, SUM(B9)AS FUV10, SUM(B10) AS FUV11" &
                        ", SUM(B11) AS FUV12, SUM(B12) AS FUV13, SUM(B13) AS FUV14" &
                        ", SUM(B14) AS FUV15, SUM(C) AS RUV1, SUM(C1) AS RUV2" &
                        ", SUM(C2)AS RUV3, SUM(C3) AS RUV4, SUM(C4) AS RUV5" &
                        ", SUM(C5) AS RUV6, SUM(C6) AS RUV7, SUM(C7) AS RUV8" &
                        ", SUM(C8) AS RUV9, SUM(C9) AS RUV10, SUM(C10)AS RUV11" &
                        ", SUM(C11) AS RUV12, SUM(C12) AS RUV13, SUM(C13) AS RUV14" &
                        ", SUM(C14) AS RUV15 FROM (SELECT  invno, pno1, batchno, productPos,EntType" &
                        ", [1] AS A, [2] AS A1, [3] AS A2, [4] AS A3, [5] AS A4, [6] AS A5, [7] AS A6, [8] AS A7" &
                        ", [9] AS A8, [10] AS A9, [11] AS A10,[12] AS A11, [13] AS A12, [14] AS A13, [15] AS A14" &
                        ", 0 AS B, 0 AS B1, 0 AS B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, 0 AS B7, 0 AS B8" &
                        ", 0 AS B9, 0 AS B10,0 AS B11, 0 AS B12, 0 AS B13, 0 AS B14, 0 AS C, 0 AS C1, 0 AS C2" &
                        ", 0 AS C3, 0 AS C4, 0 AS C5, 0 AS C6, 0 AS C7, 0 AS C8, 0 AS C9, 0 AS C10, 0 AS C11" &
                        ", 0 AS C12, 0 AS C13, 0 AS C14" &
                        " From InDetailVariety WHERE IIF(InDetailVariety.QFR IS NULL,'Q',InDetailVariety.QFR) = ('Q') AND (invno IN (Val(" & tmpPno & ")))" &
                        "Union All " &
                        "SELECT invno, pno1, batchno, productPos,EntType, 0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, 0 AS A6, 0 AS A7, 0 AS A8, 0 AS A9, 0 AS A10, 0 AS A11, 0 AS A12," &
                        "0 AS A13, 0 AS A14, [1] AS B, [2] AS B1, [3] AS B2, [4] AS B3, [5] AS B4, [6] AS B5, [7] AS B6, [8] AS B7, [9] AS B8, [10] AS B9, [11] AS B10, [12] AS B11, " &
                        "[13] AS B12, [14] AS B13, [15] AS B14, 0 AS C, 0 AS C1, 0 AS C2, 0 AS C3, 0 AS C4, 0 AS C5, 0 AS C6, 0 AS C7, 0 AS C8, 0 AS C9, 0 AS C10, 0 AS C11," &
                        "0 AS C12, 0 AS C13, 0 AS C14 FROM InDetailVariety InDetailVariety_2 WHERE (QFR = 'F') AND (invno IN (Val(" & tmpPno & "))) " &
                        "Union All " &
                        "SELECT invno, pno1, batchno, productPos,EntType, 0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, 0 AS A6, 0 AS A7, 0 AS A8, 0 AS A9, 0 AS A10, 0 AS A11, 0 AS A12," &
                        "0 AS A13, 0 AS A14, 0 AS B, 0 AS B1, 0 AS B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, 0 AS B7, 0 AS B8, 0 AS B9, 0 AS B10, 0 AS B11, 0 AS B12, 0 AS B13," &
                        "0 AS B14, [1] AS C, [2] AS C1, [3] AS C2, [4] AS C3, [5] AS C4, [6] AS C5, [7] AS C6, [8] AS C7, [9] AS C8, [10] AS C9, [11] AS C10, [12] AS C11, [13] AS C12," &
                        "[14] AS C13, [15] AS C14 FROM InDetailVariety InDetailVariety_1 WHERE (QFR = 'R') AND (invno IN (Val(" & tmpPno & ")))) derivedtbl_1" &
                        " GROUP BY invno, pno1, batchno, productPos,EntType"
                Else
                    ' Same pivot as above but over OutDetailVariety. The detail queries at 305 to
                    ' 361 read the same UV, FUV and RUV aliases from either version, so any column
                    ' change must be made in both.
                    VarietySql = "SELECT invno, pno1, batchno, productPos,EntType" &
                        ", SUM(A) AS UV1, SUM(A1) AS UV2, SUM(A2) AS UV3, SUM(A3) AS UV4, SUM(A4) AS UV5" &
                        ", SUM(A5) AS UV6, SUM(A6) AS UV7, SUM(A7)AS UV8" &
                        ", SUM(A8) AS UV9, SUM(A9) AS UV10, SUM(A10) AS UV11" &
                        ", SUM(A11) AS UV12, SUM(A12) AS UV13, SUM(A13) AS UV14" &
                        ", SUM(A14) AS UV15, SUM(B) AS FUV1,SUM(B1) AS FUV2" &
                        ", SUM(B2) AS FUV3, SUM(B3) AS FUV4, SUM(B4) AS FUV5" &
                        ", SUM(B5) AS FUV6, SUM(B6) AS FUV7, SUM(B7) AS FUV8" &
                        ", SUM(B8) AS FUV9, SUM(B9)AS FUV10, SUM(B10) AS FUV11" &
                        ", SUM(B11) AS FUV12, SUM(B12) AS FUV13, SUM(B13) AS FUV14" &
                        ", SUM(B14) AS FUV15, SUM(C) AS RUV1, SUM(C1) AS RUV2" &
                        ", SUM(C2)AS RUV3, SUM(C3) AS RUV4, SUM(C4) AS RUV5" &
                        ", SUM(C5) AS RUV6, SUM(C6) AS RUV7, SUM(C7) AS RUV8" &
                        ", SUM(C8) AS RUV9, SUM(C9) AS RUV10, SUM(C10)AS RUV11" &
                        ", SUM(C11) AS RUV12, SUM(C12) AS RUV13, SUM(C13) AS RUV14" &
                        ", SUM(C14) AS RUV15 FROM (SELECT  invno, pno1, batchno, productPos,EntType" &
                        ", [1] AS A, [2] AS A1, [3] AS A2, [4] AS A3, [5] AS A4, [6] AS A5, [7] AS A6, [8] AS A7" &
                        ", [9] AS A8, [10] AS A9, [11] AS A10,[12] AS A11, [13] AS A12, [14] AS A13, [15] AS A14" &
                        ", 0 AS B, 0 AS B1, 0 AS B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, 0 AS B7, 0 AS B8" &
                        ", 0 AS B9, 0 AS B10,0 AS B11, 0 AS B12, 0 AS B13, 0 AS B14, 0 AS C, 0 AS C1, 0 AS C2" &
                        ", 0 AS C3, 0 AS C4, 0 AS C5, 0 AS C6, 0 AS C7, 0 AS C8, 0 AS C9, 0 AS C10, 0 AS C11" &
                        ", 0 AS C12, 0 AS C13, 0 AS C14" &
                        " From OutDetailVariety WHERE IIF(OutDetailVariety.QFR IS NULL,'Q',OutDetailVariety.QFR) = ('Q') AND (invno IN (Val(" & tmpPno & ")))" &
                        "Union All " &
                        "SELECT invno, pno1, batchno, productPos,EntType, 0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, 0 AS A6, 0 AS A7, 0 AS A8, 0 AS A9, 0 AS A10, 0 AS A11, 0 AS A12," &
                        "0 AS A13, 0 AS A14, [1] AS B, [2] AS B1, [3] AS B2, [4] AS B3, [5] AS B4, [6] AS B5, [7] AS B6, [8] AS B7, [9] AS B8, [10] AS B9, [11] AS B10, [12] AS B11, " &
                        "[13] AS B12, [14] AS B13, [15] AS B14, 0 AS C, 0 AS C1, 0 AS C2, 0 AS C3, 0 AS C4, 0 AS C5, 0 AS C6, 0 AS C7, 0 AS C8, 0 AS C9, 0 AS C10, 0 AS C11," &
                        "0 AS C12, 0 AS C13, 0 AS C14 FROM OutDetailVariety OutDetailVariety_2 WHERE (QFR = 'F') AND (invno IN (Val(" & tmpPno & "))) " &
                        "Union All " &
                        "SELECT invno, pno1, batchno, productPos,EntType, 0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, 0 AS A6, 0 AS A7, 0 AS A8, 0 AS A9, 0 AS A10, 0 AS A11, 0 AS A12," &
                        "0 AS A13, 0 AS A14, 0 AS B, 0 AS B1, 0 AS B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, 0 AS B7, 0 AS B8, 0 AS B9, 0 AS B10, 0 AS B11, 0 AS B12, 0 AS B13," &
                        "0 AS B14, [1] AS C, [2] AS C1, [3] AS C2, [4] AS C3, [5] AS C4, [6] AS C5, [7] AS C6, [8] AS C7, [9] AS C8, [10] AS C9, [11] AS C10, [12] AS C11, [13] AS C12," &
                        "[14] AS C13, [15] AS C14 FROM OutDetailVariety OutDetailVariety_1 WHERE (QFR = 'R') AND (invno IN (Val(" & tmpPno & ")))) derivedtbl_1" &
                        " GROUP BY invno, pno1, batchno, productPos,EntType"
                End If
                ' Stock transfers are keyed by TransferNo, so tmpPno is replaced by it here. The
                ' detail query joins only product data: it has no stock, unit or UV/FUV/RUV
                ' columns.
                If UCase(Mtable) = "STOCKTRANSFER" Then
                    tmpPno = rs.Fields("TransferNo").Value

                    mysql = "SELECT StockTransfer.*, product.* FROM StockTransfer LEFT JOIN product ON StockTransfer.Pno1 = product.pno1 where TransferNo =" & tmpPno
                Else
                    If UCase(Mtable) = "RELEASE" Then
                        ' The detail rows of this document are left-joined to the pivot (matched
                        ' on productPos, batchno, pno1 and the numeric invno), to product, to
                        ' stock by batch and pno1, and to unit. The IIF in the WHERE clause keeps
                        ' rows whose pivot EntType is 31201, and also rows with no pivot match at
                        ' all: there EntType is null and is replaced by 31201. Such rows print
                        ' with null UV values.
                        mysql = "SELECT " & Dtable & ".*, product.pname, product.pack1, product.pack2, stock.mfgdate, stock.expdate as exp, " &
                            " stock.instrate, stock.traderate, unit.subhead1, unit.subhead2, unit.unitname, unit.subhead4, unit.subhead5, " &
                            " product.mfg,product.flat,product.ProductPrintName,product.noofcase,product.pno, " &
                            " AA.UV1 As UV1, AA.UV2 As UV2, AA.UV3 As UV3,AA.UV4 As UV4,AA.UV5 As UV5,AA.UV6 As UV6,AA.UV7 As UV7,AA.UV8 As UV8,AA.UV9 As UV9,AA.UV10 As UV10, " &
                            " AA.UV11 As UV11,AA.UV12 As UV12,AA.UV13 As UV13,AA.UV14 As UV14,AA.UV15 As UV15" &
                            ",AA.FUV1 As FUV1,AA.FUV2 As FUV2,AA.FUV3 As FUV3,AA.FUV4 As FUV4,AA.FUV5 As FUV5, " &
                            " AA.FUV6 As FUV6,AA.FUV7 As FUV7,AA.FUV8 As FUV8,AA.FUV9 As FUV9,AA.FUV10 As FUV10,AA.FUV11 As FUV11,AA.FUV12 As FUV12,AA.FUV13 As FUV13,AA.FUV14 As FUV14,AA.FUV15 As FUV15, " &
                            " AA.RUV1 As RUV1,AA.RUV2 As RUV2,AA.RUV3 As RUV3,AA.RUV4 As RUV4,AA.RUV5 As RUV5,AA.RUV6 As RUV6,AA.RUV7 As RUV7,AA.RUV8 As RUV8,AA.RUV9 As RUV9,AA.RUV10 As RUV10," &
                            " AA.RUV11 As RUV11,AA.RUV12 As RUV12,AA.RUV13 As RUV13,AA.RUV14 As RUV14,AA.RUV15 As RUV15" &
                            " FROM (((" & Dtable & " LEFT JOIN (" & VarietySql & ") AS AA ON (" & Dtable & ".productPos=AA.productPos) " &
                            " AND (" & Dtable & ".batchno=AA.batchno) AND (" & Dtable & ".pno1=AA.pno1) AND (" & Dtable & ".invno=Val(AA.INVNO))) LEFT JOIN product ON " & Dtable & ".pno1 = product.pno1) LEFT JOIN stock ON (" & Dtable & ".batchno = stock.batchno) AND (" & Dtable & ".pno1 = stock.pno1)) " &
                            " LEFT JOIN unit ON product.unit = unit.unitno" &
                            " where " & Dtable & ".invno =" & LTrim(Str(tmpPno)) & " AND IIF(AA.EntType IS NOT NULL,AA.EntType,31201)=(31201)"
                    ElseIf UCase(Mtable) = "SURPLUS" Then
                        ' Same join as the RELEASE query; only the EntType value kept by the WHERE
                        ' clause differs (3701).
                        mysql = "SELECT " & Dtable & ".*, product.pname, product.pack1, product.pack2, stock.mfgdate, stock.expdate as exp, " &
                            " stock.instrate, stock.traderate, unit.subhead1, unit.subhead2, unit.unitname, unit.subhead4, unit.subhead5, " &
                            " product.mfg,product.flat,product.ProductPrintName,product.noofcase,product.pno, " &
                            " AA.UV1 As UV1, AA.UV2 As UV2, AA.UV3 As UV3,AA.UV4 As UV4,AA.UV5 As UV5,AA.UV6 As UV6,AA.UV7 As UV7,AA.UV8 As UV8,AA.UV9 As UV9,AA.UV10 As UV10, " &
                            " AA.UV11 As UV11,AA.UV12 As UV12,AA.UV13 As UV13,AA.UV14 As UV14,AA.UV15 As UV15" &
                            ",AA.FUV1 As FUV1,AA.FUV2 As FUV2,AA.FUV3 As FUV3,AA.FUV4 As FUV4,AA.FUV5 As FUV5, " &
                            " AA.FUV6 As FUV6,AA.FUV7 As FUV7,AA.FUV8 As FUV8,AA.FUV9 As FUV9,AA.FUV10 As FUV10,AA.FUV11 As FUV11,AA.FUV12 As FUV12,AA.FUV13 As FUV13,AA.FUV14 As FUV14,AA.FUV15 As FUV15, " &
                            " AA.RUV1 As RUV1,AA.RUV2 As RUV2,AA.RUV3 As RUV3,AA.RUV4 As RUV4,AA.RUV5 As RUV5,AA.RUV6 As RUV6,AA.RUV7 As RUV7,AA.RUV8 As RUV8,AA.RUV9 As RUV9,AA.RUV10 As RUV10," &
                            " AA.RUV11 As RUV11,AA.RUV12 As RUV12,AA.RUV13 As RUV13,AA.RUV14 As RUV14,AA.RUV15 As RUV15" &
                            " FROM (((" & Dtable & " LEFT JOIN (" & VarietySql & ") AS AA ON (" & Dtable & ".productPos=AA.productPos) " &
                            " AND (" & Dtable & ".batchno=AA.batchno) AND (" & Dtable & ".pno1=AA.pno1) AND (" & Dtable & ".invno=Val(AA.INVNO))) LEFT JOIN product ON " & Dtable & ".pno1 = product.pno1) LEFT JOIN stock ON (" & Dtable & ".batchno = stock.batchno) AND (" & Dtable & ".pno1 = stock.pno1)) " &
                            " LEFT JOIN unit ON product.unit = unit.unitno" &
                            " where " & Dtable & ".invno =" & LTrim(Str(tmpPno)) & " AND IIF(AA.EntType IS NOT NULL,AA.EntType,3701)=(3701)"
                    ElseIf UCase(Mtable) = "SHORTAGE" Then
                        ' Same join again, filtered on EntType 3601. The pivot comes from
                        ' OutDetailVariety because only RELEASE and SURPLUS read InDetailVariety.
                        mysql = "SELECT " & Dtable & ".*, product.pname, product.pack1, product.pack2, stock.mfgdate, stock.expdate as exp, " &
                            " stock.instrate, stock.traderate, unit.subhead1, unit.subhead2, unit.unitname, unit.subhead4, unit.subhead5, " &
                            " product.mfg,product.flat,product.ProductPrintName,product.noofcase,product.pno, " &
                            " AA.UV1 As UV1, AA.UV2 As UV2, AA.UV3 As UV3,AA.UV4 As UV4,AA.UV5 As UV5,AA.UV6 As UV6,AA.UV7 As UV7,AA.UV8 As UV8,AA.UV9 As UV9,AA.UV10 As UV10, " &
                            " AA.UV11 As UV11,AA.UV12 As UV12,AA.UV13 As UV13,AA.UV14 As UV14,AA.UV15 As UV15" &
                            ",AA.FUV1 As FUV1,AA.FUV2 As FUV2,AA.FUV3 As FUV3,AA.FUV4 As FUV4,AA.FUV5 As FUV5, " &
                            " AA.FUV6 As FUV6,AA.FUV7 As FUV7,AA.FUV8 As FUV8,AA.FUV9 As FUV9,AA.FUV10 As FUV10,AA.FUV11 As FUV11,AA.FUV12 As FUV12,AA.FUV13 As FUV13,AA.FUV14 As FUV14,AA.FUV15 As FUV15, " &
                            " AA.RUV1 As RUV1,AA.RUV2 As RUV2,AA.RUV3 As RUV3,AA.RUV4 As RUV4,AA.RUV5 As RUV5,AA.RUV6 As RUV6,AA.RUV7 As RUV7,AA.RUV8 As RUV8,AA.RUV9 As RUV9,AA.RUV10 As RUV10," &
                            " AA.RUV11 As RUV11,AA.RUV12 As RUV12,AA.RUV13 As RUV13,AA.RUV14 As RUV14,AA.RUV15 As RUV15" &
                            " FROM (((" & Dtable & " LEFT JOIN (" & VarietySql & ") AS AA ON (" & Dtable & ".productPos=AA.productPos) " &
                            " AND (" & Dtable & ".batchno=AA.batchno) AND (" & Dtable & ".pno1=AA.pno1) AND (" & Dtable & ".invno=Val(AA.INVNO))) LEFT JOIN product ON " & Dtable & ".pno1 = product.pno1) LEFT JOIN stock ON (" & Dtable & ".batchno = stock.batchno) AND (" & Dtable & ".pno1 = stock.pno1)) " &
                            " LEFT JOIN unit ON product.unit = unit.unitno" &
                            " where " & Dtable & ".invno =" & LTrim(Str(tmpPno)) & "  AND IIF(AA.EntType IS NOT NULL,AA.EntType,3601)=(3601)"
                    ElseIf UCase(Mtable) = "BREAKAGE" Then
                        ' Same join, filtered on EntType 3801 and built on the OutDetailVariety
                        ' pivot.
                        mysql = "SELECT " & Dtable & ".*, product.pname, product.pack1, product.pack2, stock.mfgdate, stock.expdate as exp, " &
                            " stock.instrate, stock.traderate, unit.subhead1, unit.subhead2, unit.unitname, unit.subhead4, unit.subhead5, " &
                            " product.mfg,product.flat,product.ProductPrintName,product.noofcase,product.pno, " &
                            " AA.UV1 As UV1, AA.UV2 As UV2, AA.UV3 As UV3,AA.UV4 As UV4,AA.UV5 As UV5,AA.UV6 As UV6,AA.UV7 As UV7,AA.UV8 As UV8,AA.UV9 As UV9,AA.UV10 As UV10, " &
                            " AA.UV11 As UV11,AA.UV12 As UV12,AA.UV13 As UV13,AA.UV14 As UV14,AA.UV15 As UV15" &
                            ",AA.FUV1 As FUV1,AA.FUV2 As FUV2,AA.FUV3 As FUV3,AA.FUV4 As FUV4,AA.FUV5 As FUV5, " &
                            " AA.FUV6 As FUV6,AA.FUV7 As FUV7,AA.FUV8 As FUV8,AA.FUV9 As FUV9,AA.FUV10 As FUV10,AA.FUV11 As FUV11,AA.FUV12 As FUV12,AA.FUV13 As FUV13,AA.FUV14 As FUV14,AA.FUV15 As FUV15, " &
                            " AA.RUV1 As RUV1,AA.RUV2 As RUV2,AA.RUV3 As RUV3,AA.RUV4 As RUV4,AA.RUV5 As RUV5,AA.RUV6 As RUV6,AA.RUV7 As RUV7,AA.RUV8 As RUV8,AA.RUV9 As RUV9,AA.RUV10 As RUV10," &
                            " AA.RUV11 As RUV11,AA.RUV12 As RUV12,AA.RUV13 As RUV13,AA.RUV14 As RUV14,AA.RUV15 As RUV15" &
                            " FROM (((" & Dtable & " LEFT JOIN (" & VarietySql & ") AS AA ON (" & Dtable & ".productPos=AA.productPos) " &
                            " AND (" & Dtable & ".batchno=AA.batchno) AND (" & Dtable & ".pno1=AA.pno1) AND (" & Dtable & ".invno=Val(AA.INVNO))) LEFT JOIN product ON " & Dtable & ".pno1 = product.pno1) LEFT JOIN stock ON (" & Dtable & ".batchno = stock.batchno) AND (" & Dtable & ".pno1 = stock.pno1)) " &
                            " LEFT JOIN unit ON product.unit = unit.unitno" &
                            " where " & Dtable & ".invno =" & LTrim(Str(tmpPno)) & "  AND IIF(AA.EntType IS NOT NULL,AA.EntType,3801)=(3801)"
                    Else
                        ' Used for any Mtable not named above. It is the same join, filtered on
                        ' EntType 31101.
                        mysql = "SELECT " & Dtable & ".*, product.pname, product.pack1, product.pack2, stock.mfgdate, stock.expdate as exp, " &
                            " stock.instrate, stock.traderate, unit.subhead1, unit.subhead2, unit.unitname, unit.subhead4, unit.subhead5, " &
                            " product.mfg,product.flat,product.ProductPrintName,product.noofcase,product.pno, " &
                            " AA.UV1 As UV1, AA.UV2 As UV2, AA.UV3 As UV3,AA.UV4 As UV4,AA.UV5 As UV5,AA.UV6 As UV6,AA.UV7 As UV7,AA.UV8 As UV8,AA.UV9 As UV9,AA.UV10 As UV10, " &
                            " AA.UV11 As UV11,AA.UV12 As UV12,AA.UV13 As UV13,AA.UV14 As UV14,AA.UV15 As UV15" &
                            ",AA.FUV1 As FUV1,AA.FUV2 As FUV2,AA.FUV3 As FUV3,AA.FUV4 As FUV4,AA.FUV5 As FUV5, " &
                            " AA.FUV6 As FUV6,AA.FUV7 As FUV7,AA.FUV8 As FUV8,AA.FUV9 As FUV9,AA.FUV10 As FUV10,AA.FUV11 As FUV11,AA.FUV12 As FUV12,AA.FUV13 As FUV13,AA.FUV14 As FUV14,AA.FUV15 As FUV15, " &
                            " AA.RUV1 As RUV1,AA.RUV2 As RUV2,AA.RUV3 As RUV3,AA.RUV4 As RUV4,AA.RUV5 As RUV5,AA.RUV6 As RUV6,AA.RUV7 As RUV7,AA.RUV8 As RUV8,AA.RUV9 As RUV9,AA.RUV10 As RUV10," &
                            " AA.RUV11 As RUV11,AA.RUV12 As RUV12,AA.RUV13 As RUV13,AA.RUV14 As RUV14,AA.RUV15 As RUV15" &
                            " FROM (((" & Dtable & " LEFT JOIN (" & VarietySql & ") AS AA ON (" & Dtable & ".productPos=AA.productPos) " &
                            " AND (" & Dtable & ".batchno=AA.batchno) AND (" & Dtable & ".pno1=AA.pno1) AND (" & Dtable & ".invno=Val(AA.INVNO))) LEFT JOIN product ON " & Dtable & ".pno1 = product.pno1) LEFT JOIN stock ON (" & Dtable & ".batchno = stock.batchno) AND (" & Dtable & ".pno1 = stock.pno1)) " &
                            " LEFT JOIN unit ON product.unit = unit.unitno" &
                            " where " & Dtable & ".invno =" & LTrim(Str(tmpPno)) & "  AND IIF(AA.EntType IS NOT NULL,AA.EntType,31101)=(31101)"
                    End If
                End If

                If mydetailtable.State = 1 Then mydetailtable.Close()
                ' A static cursor is used so that RecordCount is known. MoveFirst is done only
                ' when rows exist, because an empty recordset is already at EOF.
                mydetailtable.Open(mysql, GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If mydetailtable.RecordCount > 0 Then
                    mydetailtable.MoveFirst()
                End If

                'Take Variables For Detail Record On This Page
                TotalLines = Mytable900.Fields("pagelength").Value   'This page Length With Empty Line For Footer Printing
                ' These totals run across every page of one document and feed the footer totals
                ' line. They are cleared here, once per document, not per page. Dy and Dz are
                ' passed to the footer as zero.
                TempFooterSize = 0
                TotalGrossAmt = 0
                CTot = 0.0
                CQty = 0
                CTFreeQty = 0
                CTCases = 0
                Dy = 0.0
                Dz = 0.0
                PrintLines = 0
                PageNo = 0
                SNo = 0

' Every page of a document starts here. It is reached first by falling through and afterwards by
' GoTo from 1413 when a page break needs a fresh company head.
NextPage:
                PageNo = PageNo + 1
                PrintLines = 0
                ' The company head, standard or custom, is printed at the top of every page that
                ' passes through NextPage. The routine's return value is added to PrintLines as
                ' the number of lines it used.
                If Mytable900.Fields("companyhead").Value = True Then
                    'Take Variables For Company Head
                    If Mytable900.Fields("customhead").Value = False Then
                        'Add Company Head In Invoice
                        SectionLines = CompanyHeadDosGeneral4Half()
                    Else
                        SectionLines = HeaderDosGeneralCustom(rs, 0)
                    End If
                    PrintLines = PrintLines + SectionLines
                End If
                ' One pass of this loop prints the product header, the detail rows until a page
                ' break or the end of the data, the totals and the footer. When a break happens
                ' with pagewithoutheader not 0, 1 or 5, control comes back here, so only the
                ' product header is repeated and not the company head.
                Do
                    If Mytable900.Fields("productheader").Value = False Then
                    Else
                        ' pheadertype 1 prints the text column header and 2 the graphics header.
                        ' Stock transfers pass TransferNo only in the text style. Any other
                        ' pheadertype value prints no product header.
                        If Mytable900.Fields("pheadertype").Value = 1 Then
                            If UCase(Mtable) = "STOCKTRANSFER" Then
                                HeaderLine = InvoicePrintDosGeneral4444HalfPageHead(rs.Fields("TransferNo").Value, ColumnHeadPrintp, ColumnHeadName, Nothing)
                            Else
                                HeaderLine = InvoicePrintDosGeneral4444HalfPageHead(rs.Fields("invno").Value, ColumnHeadPrintp, ColumnHeadName, Nothing)
                            End If

                            ' In mode 5, pages after the first begin with a "Cont.. from Pg" line.
                            ' It is counted by adding 1 to HeaderLine before HeaderLine is added
                            ' to PrintLines.
                            If PageNo > 1 And Mytable900.Fields("pagewithoutheader").Value = 5 Then
                                Print(1, TAB(1), TAB(2), "Cont.. from Pg: " & PageNo - 1)
                                HeaderLine = HeaderLine + 1
                            End If
                        ElseIf Mytable900.Fields("pheadertype").Value = 2 Then
                            HeaderLine = HalfPageHeadGraphics(rs.Fields("invno").Value, ColumnHeadPrintp, ColumnHeadName)
                        End If
                        PrintLines = PrintLines + HeaderLine
                    End If

                    IndexColumnPrint = 0 'To Clear Column To Print In Detail Record

                    ' Each pass builds and prints one detail row. In multi-line name mode, the
                    ' label jumps below run the tail of this body again for each extra name line
                    ' before moving to the next row.
                    Do While Not mydetailtable.EOF

                        Old_Pno = mydetailtable.Fields("pno1").Value

                        Ms = " "

                        ' Counts the distinct MRPs among this product's stock batches with
                        ' quantity above zero. With multimrp on and two or more values (say
                        ' batches at MRP 10 and 12), the name is prefixed with "#".
                        If adorsmrp.State = 1 Then adorsmrp.Close()
                        adorsmrp.Open("select  distinct stock.mrp from stock where pno1 = " & LTrim(Str(mydetailtable.Fields("pno1").Value)) & " and quantity > 0 ", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                        If Mytable900.Fields("multimrp").Value = True Then
                            If adorsmrp.RecordCount > 1 Then Ms = "#"
                        End If

                        'Product Name Column
                        CurCol = 0
                        ' Per-row cell state. CurCol counts the cells filled for this line.
                        ' CurLineInColumn is the name line being printed. RecNo stays 0 unless the
                        ' multi-line path sets it, which makes the test at 1126 false for
                        ' single-line rows.
                        CurLineInColumn = 0
                        RecNo = 0
                        ' The name is cut to ProSize - 1 characters so that the one-character Ms
                        ' prefix plus the name fills exactly ProSize. With ProSize 20, "#" is
                        ' followed by 19 name characters, and AlignLeft pads shorter names to 20.
                        ProSize = Mytable900.Fields("productprintsize").Value
                        If Mytable900.Fields("product").Value = True Then
                            ' With the parameter switch off, the plain pname is always used. With
                            ' it on, ProductPrintName is preferred when not blank, and
                            ' distributionpara may switch to multi-line names.
                            If Mytable328.Fields("productprintname").Value = False Then
                                CurCol = CurCol + 1
                                ColumnHeadPrint(CurCol) = Mytable900.Fields("productcol").Value
                                ColumnHead(CurCol) = AlignLeft(Ms + Mid(RTrim(mydetailtable.Fields("pname").Value), 1, ProSize - 1), ProSize)
                            ElseIf Mytable901.RecordCount > 0 Then
                                ' The distributionpara flags apply only when its recordname
                                ' matches the distributionparameter recordname, ignoring case and
                                ' spaces. Otherwise the print-name-or-pname rule at 490 is used.
                                If UCase(LTrim(RTrim(Mytable900.Fields("recordname").Value))) = UCase(LTrim(RTrim(Mytable901.Fields("recordname").Value))) Then
                                    If Mytable901.Fields("ProductMultiLine").Value = False Then
                                        ' Appending "" turns a null ProductPrintName into an empty
                                        ' string, so a blank or null print name falls back to
                                        ' pname.
                                        If Len(RTrim(LTrim(mydetailtable.Fields("ProductPrintName").Value & ""))) > 0 Then
                                            CurCol = CurCol + 1
                                            ColumnHeadPrint(CurCol) = Mytable900.Fields("productcol").Value
                                            ColumnHead(CurCol) = AlignLeft(Ms + Mid(RTrim(mydetailtable.Fields("ProductPrintName").Value), 1, ProSize - 1), ProSize)
                                        Else
                                            CurCol = CurCol + 1
                                            ColumnHeadPrint(CurCol) = Mytable900.Fields("productcol").Value
                                            ColumnHead(CurCol) = AlignLeft(Ms + Mid(RTrim(mydetailtable.Fields("pname").Value), 1, ProSize - 1), ProSize)
                                        End If
                                    Else
                                        If Len(mydetailtable.Fields("productprintname").Value & "") > 0 Then
                                            ProductName = mydetailtable.Fields("productprintname").Value
                                        Else
                                            ProductName = mydetailtable.Fields("pname").Value
                                        End If

                                        ' NoOfLinesMemo gives the number of name lines, and
                                        ' LinesMemo fills ProductNameLines. Indexes 1 to RecNo are
                                        ' read at 483, which is why the array is sized RecNo.
                                        RecNo = NoOfLinesMemo(ProductName)

                                        ReDim ProductNameLines(RecNo)
                                        LinesMemo(ProductName, ProductNameLines)
' This label is re-entered from 1127 once for every name line after the first. CurCol is reset so
' that each pass starts with the name cell. No Ms prefix is added in multi-line mode.
ProductLine:
                                        CurCol = 0
                                        CurLineInColumn = CurLineInColumn + 1
                                        If CurLineInColumn > 0 And CurLineInColumn <= RecNo Then
                                            CurCol = CurCol + 1
                                            ColumnHeadPrint(CurCol) = Mytable900.Fields("productcol").Value
                                            ColumnHead(CurCol) = AlignLeft(Mid(RTrim(ProductNameLines(CurLineInColumn)), 1, ProSize - 1), ProSize)
                                            If CurLineInColumn > 1 Then GoTo PrintProduct
                                        Else
                                            ' Reached when CurLineInColumn is past RecNo. Control
                                            ' goes to printing with no cell built on this pass.
                                            GoTo PrintProduct
                                        End If
                                    End If
                                Else
                                    ' Same preference rule as 457, used when the recordname check
                                    ' fails.
                                    If Len(RTrim(LTrim(mydetailtable.Fields("ProductPrintName").Value & ""))) > 0 Then
                                        CurCol = CurCol + 1
                                        ColumnHeadPrint(CurCol) = Mytable900.Fields("productcol").Value
                                        ColumnHead(CurCol) = AlignLeft(Ms + Mid(RTrim(mydetailtable.Fields("ProductPrintName").Value), 1, ProSize - 1), ProSize)
                                    Else
                                        CurCol = CurCol + 1
                                        ColumnHeadPrint(CurCol) = Mytable900.Fields("productcol").Value
                                        ColumnHead(CurCol) = AlignLeft(Ms + Mid(RTrim(mydetailtable.Fields("pname").Value), 1, ProSize - 1), ProSize)
                                    End If
                                End If
                            Else
                                ' Same rule, used when distributionpara has no rows.
                                If Len(RTrim(LTrim(mydetailtable.Fields("ProductPrintName").Value & ""))) > 0 Then
                                    CurCol = CurCol + 1
                                    ColumnHeadPrint(CurCol) = Mytable900.Fields("productcol").Value
                                    ColumnHead(CurCol) = AlignLeft(Ms + Mid(RTrim(mydetailtable.Fields("ProductPrintName").Value), 1, ProSize - 1), ProSize)
                                Else
                                    CurCol = CurCol + 1
                                    ColumnHeadPrint(CurCol) = Mytable900.Fields("productcol").Value
                                    ColumnHead(CurCol) = AlignLeft(Ms + Mid(RTrim(mydetailtable.Fields("pname").Value), 1, ProSize - 1), ProSize)
                                End If
                            End If
                        End If
                        Mynds = " "
                        ' mynds1 holds product.pno, which becomes the printed product code when
                        ' productcodeStyle is 2 (at 1020).
                        Mynds = mydetailtable.Fields("pno").Value
                        mynds1 = " "
                        mynds1 = mydetailtable.Fields("pno").Value
                        MyFlat = mydetailtable.Fields("flat").Value
                        MFG = " "

                        ' The product-level maker text is the default mfg cell: trimmed, cut and
                        ' padded to mfgprintsize. A non-blank batch-wise name at 557 can replace
                        ' it.
                        If Len(LTrim(RTrim(mydetailtable.Fields("mfg").Value))) > 0 Then
                            mfgprintsize = Mytable900.Fields("mfgprintsize").Value
                            MFG = AlignLeft(Mid(LTrim(RTrim(mydetailtable.Fields("mfg").Value)), 1, mfgprintsize), mfgprintsize)
                        End If
                        ' The leakage and packinv columns print the detail row's fromgno and togno
                        ' fields as they are.
                        If Mytable900.Fields("leakage").Value = True Then
                            CurCol = CurCol + 1
                            ColumnHeadPrint(CurCol) = Mytable900.Fields("leakagecol").Value
                            ColumnHead(CurCol) = mydetailtable.Fields("fromgno").Value
                        End If
                        If Mytable900.Fields("packinv").Value = True Then
                            CurCol = CurCol + 1
                            ColumnHeadPrint(CurCol) = Mytable900.Fields("packinvcol").Value
                            ColumnHead(CurCol) = mydetailtable.Fields("togno").Value
                        End If

                        ' SNo counts finished rows, so SNo + 1 is this row's number. Row 7 gives
                        ' Sord "     7" and, with the sno column on, the cell "7.".
                        Sord.Value = RSet(LTrim(Str(SNo + 1)), Len(Sord.Value))
                        If Mytable900.Fields("sno").Value = True Then
                            CurCol = CurCol + 1
                            ColumnHeadPrint(CurCol) = Mytable900.Fields("snocol").Value
                            ColumnHead(CurCol) = LTrim(Str(SNo + 1)) & "."
                        End If
                        MyExpDate = mydetailtable.Fields("exp").Value
                        Mymf = mydetailtable.Fields("mfgdate").Value
                        MyPack1 = mydetailtable.Fields("pack1").Value
                        Mypack2 = mydetailtable.Fields("pack2").Value
                        MyCasting = mydetailtable.Fields("noofcase").Value
                        strbatchno = " "
                        strbatchno = mydetailtable.Fields("batchno").Value
                        ' The detail row's own rate and MRP are copied here. The stock values
                        ' joined in the query are read separately where needed.
                        MyPurRate = mydetailtable.Fields("rate").Value
                        Mydiscount = 0
                        Mymrp = mydetailtable.Fields("mrp").Value

                        ' When mfgprintstyle is not 1, MfgBatchWise looks up a name for this pno1
                        ' and batch. A non-blank result replaces the product maker text in the mfg
                        ' cell.
                        If Mytable900.Fields("mfg").Value = True Then
                            If Mytable901.Fields("mfgprintstyle").Value = 1 Then
                            Else
                                MfgName = MfgBatchWise(mydetailtable.Fields("pno1").Value, mydetailtable.Fields("batchno").Value)

                                If Len(LTrim(RTrim(MfgName))) > 0 Then
                                    MFG = AlignLeft(Mid(LTrim(RTrim(MfgName)), 1, mfgprintsize), mfgprintsize)
                                End If
                            End If
                            CurCol = CurCol + 1
                            ColumnHeadPrint(CurCol) = Mytable900.Fields("mfgcol").Value
                            ColumnHead(CurCol) = MFG
                        End If

                        ' Builds the pack text. Examples with pack1 10: pack2 0 gives "10" plus
                        ' the first 5 characters of MPackUnit; pack2 15 gives "10x15" plus the
                        ' first 3 characters. With both 0, the unit text is used alone.
                        If MyPack1 = 0 And Mypack2 = 0 Then
                            strmr = Mid(MPackUnit, 1)
                        ElseIf Mypack2 = 0 Then
                            strmr = LTrim(RTrim(Str(MyPack1))) & Mid(MPackUnit, 1, 5)
                        ElseIf MyPack1 = 0 Then
                            strmr = LTrim(RTrim(Str(Mypack2))) & Mid(MPackUnit, 1, 5)
                        Else
                            strmr = LTrim(RTrim(Str(MyPack1))) & "x" & LTrim(RTrim(Str(Mypack2))) & Mid(MPackUnit, 1, 3)
                        End If
                        If Mytable900.Fields("pack").Value = True Then
                            CurCol = CurCol + 1
                            ColumnHeadPrint(CurCol) = Mytable900.Fields("packcol").Value
                            FPack = Mytable900.Fields("packprintsize").Value
                            ColumnHead(CurCol) = AlignLeft(Mid(strmr, 1, Mytable900.Fields("packprintsize").Value), FPack)
                        End If

                        ' The case count uses the total units: quantity + free quantity +
                        ' replacement quantity.
                        If Mytable900.Fields("cases").Value = True Then
                            CurCol = CurCol + 1
                            ColumnHeadPrint(CurCol) = Mytable900.Fields("casescol").Value
                            TotCases = ""
                            If Mytable900.Fields("casecalculation").Value = False Then
                                ' With a positive case size, an exact division prints whole cases;
                                ' otherwise it prints "full-loose". Example: total 50 with case
                                ' size 12 gives 4 full cases and 50 Mod 12 = 2 loose, so "4-2". A
                                ' total of 48 gives "4".
                                If MyCasting > 0 Then
                                    If (mydetailtable.Fields("quantity").Value + mydetailtable.Fields("freequantity").Value + mydetailtable.Fields("repqty").Value) / MyCasting = Int((mydetailtable.Fields("quantity").Value + mydetailtable.Fields("freequantity").Value + mydetailtable.Fields("repqty").Value) / MyCasting) Then
                                        TotCases = LTrim(RTrim(Str(CDbl(Format((mydetailtable.Fields("quantity").Value + mydetailtable.Fields("freequantity").Value + mydetailtable.Fields("repqty").Value) / MyCasting, "########0")))))
                                    Else
                                        FullCases = Int((mydetailtable.Fields("quantity").Value + mydetailtable.Fields("freequantity").Value + mydetailtable.Fields("repqty").Value) / MyCasting)
                                        LooseQty = (mydetailtable.Fields("quantity").Value + mydetailtable.Fields("freequantity").Value + mydetailtable.Fields("repqty").Value) Mod MyCasting
                                        TotCases = FullCases & "-" & LooseQty
                                    End If
                                Else
                                    ' A case size of zero or below multiplies the total by its
                                    ' negated value. Example: case size -0.5 with total 10 gives
                                    ' "5". A case size of 0 gives "0".
                                    TotCases = LTrim(RTrim(Str(CDbl(Format((mydetailtable.Fields("quantity").Value + mydetailtable.Fields("freequantity").Value + mydetailtable.Fields("repqty").Value) * (MyCasting * -1), "########0.00")))))
                                End If
                                ColumnHead(CurCol) = TotCases
                            ElseIf Mytable900.Fields("casecalculation").Value = True Then
                                ' With casecalculation on, the cell text comes from RetPackUnit
                                ' for this product's packing and the total units.
                                TotCases = RetPackUnit(mydetailtable.Fields("pno1").Value, mydetailtable.Fields("packing").Value, APack, (mydetailtable.Fields("quantity").Value + mydetailtable.Fields("freequantity").Value + mydetailtable.Fields("repqty").Value), MyCasting, mydetailtable)
                                ColumnHead(CurCol) = TotCases
                            End If
                            ' The running case total adds the exact fraction for every row with a
                            ' non-zero case size, even when the cell shows "4-2". Example: 50
                            ' units at 12 per case adds 4.1666.
                            If MyCasting <> 0 Then CTCases = CTCases + ((mydetailtable.Fields("quantity").Value + mydetailtable.Fields("freequantity").Value + mydetailtable.Fields("repqty").Value) / MyCasting)
                        End If

                        If (Mytable900.Fields("batch").Value = True) Then
                            CurCol = CurCol + 1
                            ColumnHeadPrint(CurCol) = Mytable900.Fields("batchcol").Value
                            FBatch = Mytable900.Fields("batchprintsize").Value
                            ' The batch number is cut to batchprintsize characters and padded to
                            ' the same width.
                            ColumnHead(CurCol) = AlignLeft(Mid(strbatchno, 1, FBatch), FBatch)
                        End If

                        ' .NET date format codes are case-sensitive, and "mm" means minutes.
                        ' Lower-case "mm" is therefore turned into months ("MM"), and "YY" and
                        ' "DD" into "yy" and "dd". For example, "mm/YY" becomes "MM/yy": a
                        ' two-digit month and a two-digit year.
                        ExpFormat = Trim(Mytable900.Fields("expdateformat").Value)
                        ExpFormat = Replace(ExpFormat, "mm", "MM")
                        ExpFormat = Replace(ExpFormat, "YY", "yy")
                        ExpFormat = Replace(ExpFormat, "DD", "dd")

                        If Mytable900.Fields("expdate").Value = True Then
                            MyPrintExpDate = Format(MyExpDate, ExpFormat)
                            CurCol = CurCol + 1
                            ColumnHeadPrint(CurCol) = Mytable900.Fields("expdatecol").Value
                            ColumnHead(CurCol) = MyPrintExpDate
                        End If

                        If Mytable900.Fields("mfgdate").Value = True Then
                            ' The manufacture date uses the same normalised pattern as the expiry
                            ' date.
                            MyMf1 = Format(Mymf, ExpFormat)
                            CurCol = CurCol + 1
                            ColumnHeadPrint(CurCol) = Mytable900.Fields("mfgdatecol").Value
                            ColumnHead(CurCol) = MyMf1
                        End If

                        ' The MRP is formatted with two decimals and right-aligned in 7
                        ' characters: 125.5 becomes " 125.50". Longer values keep their leftmost 7
                        ' characters.
                        If Mytable900.Fields("mrp").Value = True Then
                            Zrate.Value = RSet(Format(Val(Mymrp), "######0.00"), Len(Zrate.Value))
                            CurCol = CurCol + 1
                            ColumnHeadPrint(CurCol) = Mytable900.Fields("mrpcol").Value
                            If Mytable901.RecordCount > 0 Then
                                If UCase(LTrim(RTrim(Mytable900.Fields("recordname").Value))) = UCase(LTrim(RTrim(Mytable901.Fields("recordname").Value))) Then
                                    MyMRPStyle = Mytable901.Fields("mrpstyle").Value
                                    ' mrpstyle 2 prints the larger of the row's MRP and the joined
                                    ' stock instrate. Example: MRP 100 and instrate 110 print
                                    ' "110.00". Style 1 and any other value keep the MRP set at
                                    ' 632.
                                    If MyMRPStyle = 1 Then
                                    ElseIf MyMRPStyle = 2 Then
                                        Myinstrate = 0
                                        Myinstrate = mydetailtable.Fields("instRate").Value
                                        If Val(Mymrp) >= Val(Myinstrate) Then
                                            Zrate.Value = RSet(Format(Val(Mymrp), "######0.00"), Len(Zrate.Value))
                                        Else
                                            Zrate.Value = RSet(Format(Val(Myinstrate), "######0.00"), Len(Zrate.Value))
                                        End If
                                    Else
                                    End If
                                End If
                            End If
                            ColumnHead(CurCol) = Zrate.Value
                        End If

                        ' qtyfreelot 1 and 3 print quantity and free in one combined cell. Mode 2
                        ' gives them separate cells. Modes 6 to 8 print the variety breakdown. Any
                        ' other value prints no quantity cell.
                        If Mytable900.Fields("qtyfreelot").Value = 1 Or Mytable900.Fields("qtyfreelot").Value = 3 Then
                            ' qtysize 13 builds the cell in the 13-character buffer; any other
                            ' size uses the 10-character ZQty.
                            If Mytable900.Fields("qtysize").Value = 13 Then
                                ZFullRate.Value = RSet(LTrim(RTrim(Str(mydetailtable.Fields("quantity").Value))), Len(ZFullRate.Value))
                            Else
                                ZQty.Value = RSet(LTrim(RTrim(Str(mydetailtable.Fields("quantity").Value))), Len(ZQty.Value))
                            End If

                            If Mytable900.Fields("qty").Value = True Then
                                CurCol = CurCol + 1
                                ColumnHeadPrint(CurCol) = Mytable900.Fields("qtycol").Value
                            End If
                            ' The quantity total grows for every row, whether or not the qty
                            ' column is shown.
                            CQty = CQty + mydetailtable.Fields("quantity").Value
                            ' Free quantity is appended after a "+": quantity 10 with free 2 gives
                            ' "10+2". It joins the free total only when the free column flag is
                            ' on.
                            If mydetailtable.Fields("freequantity").Value <> 0 Then
                                If Mytable900.Fields("qtysize").Value = 13 Then
                                    ZFullRate.Value = RSet(LTrim(ZFullRate.Value) + "+" + LTrim(RTrim(Str(mydetailtable.Fields("freequantity").Value))), Len(ZFullRate.Value))
                                Else
                                    ZQty.Value = RSet(LTrim(ZQty.Value) + "+" + LTrim(RTrim(Str(mydetailtable.Fields("freequantity").Value))), Len(ZQty.Value))
                                End If
                                If Mytable900.Fields("free").Value = True Then
                                    CTFreeQty = CTFreeQty + mydetailtable.Fields("freequantity").Value
                                End If
                            End If

                            ' A replacement quantity is appended with an "R" suffix, giving for
                            ' example "10+2+3R". It always joins the free total.
                            If mydetailtable.Fields("repqty").Value <> 0 Then
                                ZQty.Value = RSet(LTrim(ZQty.Value) + "+" + LTrim(Str(mydetailtable.Fields("repqty").Value)) + "R", Len(ZQty.Value))
                                CTFreeQty = CTFreeQty + mydetailtable.Fields("repqty").Value
                            End If
                            ' When the qty flag is off, no cell was opened at 662, so the text
                            ' built above is not placed in any column.
                            If Mytable900.Fields("qty").Value = False Then
                            ElseIf Mytable900.Fields("qtysize").Value = 13 Then
                                ColumnHead(CurCol) = ZFullRate.Value
                            Else

                                If Mytable900.Fields("qtyfreelot").Value = 3 Then
                                    ZQty.Value = RSet(LTrim(ZQty.Value) + LTrim(RTrim(CMn)), Len(ZQty.Value))
                                End If
                                ' "L" left-aligns and "C" centres within the buffer width; any
                                ' other setting right-aligns.
                                If UCase(LTrim(RTrim(Mytable900.Fields("qtyalign").Value))) = "L" Then
                                    ZQty.Value = LSet(LTrim(RTrim(ZQty.Value)), Len(ZQty.Value))
                                ElseIf UCase(LTrim(RTrim(Mytable900.Fields("qtyalign").Value))) = "C" Then
                                    ZQty.Value = AlignCentre(LTrim(RTrim(ZQty.Value)), Len(ZQty.Value))
                                Else
                                    ZQty.Value = RSet(LTrim(RTrim(ZQty.Value)), Len(ZQty.Value))
                                End If
                                ' With qtywithpack on, the trimmed quantity is followed by a space
                                ' and the pack unit, with no fixed width.
                                MyPackName = " " + MPackUnit
                                If Mytable900.Fields("qtywithpack").Value = False Then
                                    ColumnHead(CurCol) = ZQty.Value
                                Else
                                    ColumnHead(CurCol) = LTrim(RTrim(ZQty.Value)) + MyPackName
                                End If
                            End If
                        ElseIf Mytable900.Fields("qtyfreelot").Value = 2 Then
                            ' In mode 2 the quantity gets its own 5-character cell and, with the
                            ' free flag on, free quantity gets a second 5-character cell at
                            ' freecol. Both use the qtyalign setting.
                            SmallRate.Value = ""
                            SmallRate.Value = RSet(LTrim(RTrim(Str(mydetailtable.Fields("quantity").Value))), Len(SmallRate.Value))

                            If Mytable900.Fields("qty").Value = True Then
                                CurCol = CurCol + 1
                                ColumnHeadPrint(CurCol) = Mytable900.Fields("qtycol").Value
                                If UCase(LTrim(RTrim(Mytable900.Fields("qtyalign").Value))) = "L" Then
                                    SmallRate.Value = LSet(LTrim(RTrim(SmallRate.Value)), Len(SmallRate.Value))
                                ElseIf UCase(LTrim(RTrim(Mytable900.Fields("qtyalign").Value))) = "C" Then
                                    SmallRate.Value = AlignCentre(LTrim(RTrim(SmallRate.Value)), Len(SmallRate.Value))
                                Else
                                    SmallRate.Value = RSet(LTrim(RTrim(SmallRate.Value)), Len(SmallRate.Value))
                                End If

                                ColumnHead(CurCol) = SmallRate.Value
                            End If
                            CQty = CQty + mydetailtable.Fields("quantity").Value
                            If Mytable900.Fields("free").Value = True Then
                                CurCol = CurCol + 1
                                ColumnHeadPrint(CurCol) = Mytable900.Fields("freecol").Value
                                SmallRate.Value = ""
                                SmallRate.Value = RSet(LTrim(RTrim(Str(mydetailtable.Fields("freequantity").Value))), Len(SmallRate.Value))
                                CTFreeQty = CTFreeQty + mydetailtable.Fields("freequantity").Value

                                If Mytable901.Fields("rplqty").Value = True Then
                                Else
                                End If

                                If UCase(LTrim(RTrim(Mytable900.Fields("qtyalign").Value))) = "L" Then
                                    SmallRate.Value = LSet(LTrim(RTrim(SmallRate.Value)), Len(SmallRate.Value))
                                ElseIf UCase(LTrim(RTrim(Mytable900.Fields("qtyalign").Value))) = "C" Then
                                    SmallRate.Value = AlignCentre(LTrim(RTrim(SmallRate.Value)), Len(SmallRate.Value))
                                Else
                                    SmallRate.Value = RSet(LTrim(RTrim(SmallRate.Value)), Len(SmallRate.Value))
                                End If

                                ColumnHead(CurCol) = SmallRate.Value
                            End If
                        ElseIf Mytable900.Fields("qtyfreelot").Value = 6 Or Mytable900.Fields("qtyfreelot").Value = 7 Or Mytable900.Fields("qtyfreelot").Value = 8 Then
                            If rs4.State = 1 Then rs4.Close()
                            ArrPack = ""
                            ' Collects this product's unit names through unit, unitdetail and
                            ' UnitName, joined with commas in query order. Only the first two are
                            ' used: "Box,Pcs" gives unitname "Box" and unitname1 "Pcs".
                            rs4.Open("SELECT unitname.unitname" &
                                        " FROM ((product LEFT JOIN Unit ON product.unit=unit.unitno)" &
                                        " LEFT JOIN unitdetail ON unit.unitno=unitdetail.unitno)" &
                                        "LEFT JOIN UnitName ON unitdetail.unitNameNo=UnitName.Sno" &
                                        " WHERE pno1=" & mydetailtable.Fields("pno1").Value,
                                        GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                            UnitCount = 0
                            UnitCount = rs4.RecordCount
                            If UnitCount > 0 Then
                                Do While Not rs4.EOF
                                    Myname = rs4.Fields("unitname").Value

                                    If ArrPack = "" Then
                                        ArrPack = Myname
                                    Else
                                        ArrPack = ArrPack & "," & Myname
                                    End If
                                    rs4.MoveNext()
                                Loop
                            End If
                            ' When no unit names are found, ArrPack is empty. Split then returns
                            ' one empty element, so unitname becomes "" and unitname1 stays "".
                            ArrName = Split(ArrPack, ",")
                            unitname = ArrName(0)
                            unitname1 = ""
                            If UBound(ArrName) >= 1 Then unitname1 = ArrName(1)

                            If Mytable900.Fields("qtysize").Value = 13 Then
                                ' UV1, the first summed variety quantity, starts the cell. With a
                                ' 7-character buffer, longer text is cut from the right.
                                ZFullRate.Value = RSet(LTrim(RTrim(Str(mydetailtable.Fields("UV1").Value))), Len(ZFullRate.Value))
                            Else
                                Zrate.Value = RSet(LTrim(RTrim(Str(mydetailtable.Fields("UV1").Value))), Len(Zrate.Value))
                            End If

                            If Mytable900.Fields("qty").Value = True Then
                                CurCol = CurCol + 1
                                ColumnHeadPrint(CurCol) = Mytable900.Fields("qtycol").Value
                            End If
                            ' UV2 is added only when it is non-zero. With UV1 5 and UV2 3: mode 7
                            ' gives "5/3", mode 8 gives "5Box,3Pcs" (cut to "5Box,3P" in 7
                            ' characters), and mode 6 gives "5-3".
                            If mydetailtable.Fields("UV2").Value <> 0 Then
                                If Mytable900.Fields("qtyfreelot").Value = 7 Then
                                    Zrate.Value = RSet(LTrim(Zrate.Value) + "/" + LTrim(Str(mydetailtable.Fields("UV2").Value)) + "", Len(Zrate.Value))
                                ElseIf Mytable900.Fields("qtyfreelot").Value = 8 Then
                                    Zrate.Value = RSet(LTrim(Zrate.Value) + unitname + "," + LTrim(Str(mydetailtable.Fields("UV2").Value)) + unitname1 + "", Len(Zrate.Value))
                                Else
                                    Zrate.Value = RSet(LTrim(Zrate.Value) + "-" + LTrim(Str(mydetailtable.Fields("UV2").Value)) + "", Len(Zrate.Value))
                                End If
                            End If
                            If Mytable900.Fields("qtysize").Value = 13 Then
                                ' With qtysize 13, the same separators are chosen inline with IIf
                                ' and the text goes into the 13-character buffer, which fits
                                ' "5Box,3Pcs" whole.
                                If mydetailtable.Fields("UV2").Value <> 0 Then ZFullRate.Value = RSet(LTrim(ZFullRate.Value) & IIf(Mytable900.Fields("qtyfreelot").Value = 7, "/", IIf(Mytable900.Fields("qtyfreelot").Value = 8, unitname & ",", "-")) & LTrim(Str(mydetailtable.Fields("UV2").Value)) & IIf(Mytable900.Fields("qtyfreelot").Value = 8, unitname1, ""), Len(ZFullRate.Value))
                                ColumnHead(CurCol) = ZFullRate.Value
                            Else
                                If UCase(LTrim(RTrim(Mytable900.Fields("qtyalign").Value))) = "L" Then
                                    Zrate.Value = LSet(LTrim(RTrim(Zrate.Value)), Len(Zrate.Value))
                                ElseIf UCase(LTrim(RTrim(Mytable900.Fields("qtyalign").Value))) = "C" Then
                                    Zrate.Value = AlignCentre(LTrim(RTrim(Zrate.Value)), Len(Zrate.Value))
                                Else
                                    Zrate.Value = RSet(LTrim(RTrim(Zrate.Value)), Len(Zrate.Value))
                                End If
                                ColumnHead(CurCol) = Zrate.Value
                            End If
                            ' The free cell repeats the same layout using FUV1 and FUV2. This mode
                            ' adds nothing to the quantity, free or case totals used in the
                            ' footer.
                            If Mytable900.Fields("free").Value = True Then
                                Zrate.Value = ""
                                If Mytable900.Fields("qtysize").Value = 13 Then
                                    ZFullRate.Value = RSet(LTrim(RTrim(Str(mydetailtable.Fields("FUV1").Value))), Len(ZFullRate.Value))
                                Else
                                    Zrate.Value = RSet(LTrim(RTrim(Str(mydetailtable.Fields("FUV1").Value))), Len(Zrate.Value))
                                End If
                                CurCol = CurCol + 1
                                ColumnHeadPrint(CurCol) = Mytable900.Fields("freecol").Value

                                SmallRate.Value = ""
                                If mydetailtable.Fields("FUV2").Value <> 0 Then
                                    If Mytable900.Fields("qtyfreelot").Value = 7 Then
                                        Zrate.Value = RSet(LTrim(Zrate.Value) + "/" + LTrim(Str(mydetailtable.Fields("FUV2").Value)) + "", Len(Zrate.Value))
                                    ElseIf Mytable900.Fields("qtyfreelot").Value = 8 Then
                                        Zrate.Value = RSet(LTrim(Zrate.Value) + unitname + "," + LTrim(Str(mydetailtable.Fields("FUV2").Value)) + unitname1 + "", Len(Zrate.Value))
                                    Else
                                        Zrate.Value = RSet(LTrim(Zrate.Value) + "-" + LTrim(Str(mydetailtable.Fields("FUV2").Value)) + "", Len(Zrate.Value))
                                    End If
                                End If

                                If Mytable900.Fields("qtysize").Value = 13 Then
                                    If mydetailtable.Fields("FUV2").Value <> 0 Then ZFullRate.Value = RSet(LTrim(ZFullRate.Value) & IIf(Mytable900.Fields("qtyfreelot").Value = 7, "/", IIf(Mytable900.Fields("qtyfreelot").Value = 8, unitname & ",", "-")) & LTrim(Str(mydetailtable.Fields("FUV2").Value)) & IIf(Mytable900.Fields("qtyfreelot").Value = 8, unitname1, ""), Len(ZFullRate.Value))
                                    ColumnHead(CurCol) = ZFullRate.Value
                                Else
                                    If UCase(LTrim(RTrim(Mytable900.Fields("qtyalign").Value))) = "L" Then
                                        Zrate.Value = LSet(LTrim(RTrim(Zrate.Value)), Len(Zrate.Value))
                                    ElseIf UCase(LTrim(RTrim(Mytable900.Fields("qtyalign").Value))) = "C" Then
                                        Zrate.Value = AlignCentre(LTrim(RTrim(Zrate.Value)), Len(Zrate.Value))
                                    Else
                                        Zrate.Value = RSet(LTrim(RTrim(Zrate.Value)), Len(Zrate.Value))
                                    End If
                                    ColumnHead(CurCol) = Zrate.Value
                                End If
                            End If
                        End If

                        ' The trade-rate cell starts as the formatted traderate, right-aligned in
                        ' 7 characters. This is the value printed when distributionpara has rows
                        ' but the style chain below is not reached.
                        If Mytable900.Fields("traderate").Value = True Then
                            Zrate.Value = RSet(DecimalUpto24Num(mydetailtable.Fields("traderate").Value), Len(Zrate.Value))
                            CurCol = CurCol + 1
                            ColumnHeadPrint(CurCol) = Mytable900.Fields("traderatecol").Value

                            If Mytable901.RecordCount > 0 Then
                                ' When distributionpara belongs to another recordname, the
                                ' defaults are style 1, width 7 and right alignment.
                                If UCase(LTrim(RTrim(Mytable900.Fields("recordname").Value))) = UCase(LTrim(RTrim(Mytable901.Fields("recordname").Value))) Then
                                    MStyle = 0
                                    MStyle = Mytable901.Fields("traderatestyle").Value
                                    tradeRateprintsize = Mytable901.Fields("tradeRateprintsize").Value
                                    traderateprintalign = Mytable901.Fields("tradeRatealign").Value
                                Else
                                    MStyle = 1
                                    tradeRateprintsize = 7
                                    traderateprintalign = "R"
                                End If

                                If MStyle = 1 Then
                                    Mydis = DecimalUpto24Num(mydetailtable.Fields("traderate").Value)
                                ElseIf MStyle = 2 Then
                                    Mydis = DecimalUpto24Num(mydetailtable.Fields("traderate").Value - ((mydetailtable.Fields("traderate").Value / 100) * mydetailtable.Fields("discountper").Value))
                                ElseIf MStyle = 3 Then
                                    Mydis = mydetailtable.Fields("traderate").Value
                                    LineTaxAmt = 0
                                    LineTaxAmt = TaxCalFirst(mydetailtable.Fields("rate").Value, mydetailtable.Fields("mrp").Value, mydetailtable.Fields("quantity").Value, mydetailtable.Fields("freequantity").Value, mydetailtable.Fields("discountper").Value, mydetailtable.Fields("taxper").Value, 0, 0, 0)
                                    Mydis = DecimalUpto24Num(Val(Mydis) + (LineTaxAmt / mydetailtable.Fields("quantity").Value))
                                Else
                                    Mydis = DecimalUpto24Num(mydetailtable.Fields("traderate").Value)
                                End If

                                ' The configured width picks a buffer: 5 or less, 6, 7, 8, 9, or
                                ' 11 for anything larger. Only the 11-character buffer applies the
                                ' L/R/C alignment setting; the others always right-align.
                                If tradeRateprintsize <= 5 Then
                                    SmallRate.Value = RSet(Mydis, Len(SmallRate.Value))
                                    ColumnHead(CurCol) = SmallRate.Value
                                ElseIf tradeRateprintsize <= 6 Then
                                    ZHalfRate.Value = RSet(Mydis, Len(ZHalfRate.Value))
                                    ColumnHead(CurCol) = ZHalfRate.Value
                                ElseIf tradeRateprintsize <= 7 Then
                                    Zrate.Value = RSet(Mydis, Len(Zrate.Value))
                                    ColumnHead(CurCol) = Zrate.Value
                                ElseIf tradeRateprintsize <= 8 Then
                                    tradeRate.Value = RSet(Mydis, Len(tradeRate.Value))
                                    ColumnHead(CurCol) = tradeRate.Value
                                ElseIf tradeRateprintsize <= 9 Then
                                    AAmount.Value = RSet(Mydis, Len(AAmount.Value))
                                    ColumnHead(CurCol) = AAmount.Value
                                Else
                                    FullRate.Value = Mydis
                                    If UCase(traderateprintalign) = "L" Then
                                        FullRate.Value = LSet(LTrim(RTrim(FullRate.Value)), Len(FullRate.Value))
                                    ElseIf UCase(traderateprintalign) = "R" Then
                                        FullRate.Value = RSet(LTrim(RTrim(FullRate.Value)), Len(FullRate.Value))
                                    ElseIf UCase(traderateprintalign) = "C" Then
                                        FullRate.Value = AlignCentre(FullRate.Value, Len(FullRate.Value))
                                    End If
                                    ColumnHead(CurCol) = FullRate.Value
                                End If
                            Else
                                ' Without distributionpara rows, the formatted trade rate is used
                                ' with no padding.
                                LineTaxAmt = 0
                                Mydis = DecimalUpto24Num(mydetailtable.Fields("traderate").Value)
                                ColumnHead(CurCol) = Mydis
                            End If
                        End If

                        If Mytable900.Fields("salerate").Value = True Then
                            CurCol = CurCol + 1
                            ColumnHeadPrint(CurCol) = Mytable900.Fields("saleratecol").Value
                            ' The sale-rate settings come from distributionpara when its
                            ' recordname matches. Otherwise the defaults are style 1, width 7 and
                            ' left alignment.
                            If Mytable901.RecordCount > 0 Then
                                If UCase(LTrim(RTrim(Mytable900.Fields("recordname").Value))) = UCase(LTrim(RTrim(Mytable901.Fields("recordname").Value))) Then
                                    SStyle = 0
                                    SStyle = Mytable901.Fields("saleratestyle").Value
                                    saleRateprintsize = Mytable901.Fields("SaleRateprintsize").Value
                                    salerateprintalign = Mytable901.Fields("SaleRatealign").Value
                                Else
                                    SStyle = 1
                                    saleRateprintsize = 7
                                    salerateprintalign = "L"
                                End If

                                ' When actualratescheme is above 0, the row's rate is used.
                                ' Otherwise orgrate is used when it is non-zero and rate when it
                                ' is not.
                                If SStyle = 1 Then
                                    If Mytable900.Fields("actualratescheme").Value > 0 Then
                                        salRate = DecimalUpto24Num(LTrim(RTrim(Str(mydetailtable.Fields("rate").Value))))
                                    Else
                                        If mydetailtable.Fields("orgrate").Value <> 0 Then
                                            salRate = DecimalUpto24Num(LTrim(RTrim(Str(mydetailtable.Fields("orgrate").Value))))
                                        Else
                                            salRate = DecimalUpto24Num(LTrim(RTrim(Str(mydetailtable.Fields("rate").Value))))
                                        End If
                                    End If
                                ElseIf SStyle = 2 Then
                                    ' Style 2 takes discountper percent of rate off the chosen
                                    ' rate. Example: rate 50 with discountper 10 gives 45.
                                    If Mytable900.Fields("actualratescheme").Value > 0 Then
                                        salRate = DecimalUpto24Num(mydetailtable.Fields("rate").Value - ((mydetailtable.Fields("rate").Value / 100) * mydetailtable.Fields("discountper").Value))
                                    Else
                                        If mydetailtable.Fields("orgrate").Value <> 0 Then
                                            salRate = DecimalUpto24Num(mydetailtable.Fields("orgrate").Value - ((mydetailtable.Fields("rate").Value / 100) * mydetailtable.Fields("discountper").Value))
                                        Else
                                            salRate = DecimalUpto24Num(mydetailtable.Fields("rate").Value - ((mydetailtable.Fields("rate").Value / 100) * mydetailtable.Fields("discountper").Value))
                                        End If
                                    End If
                                Else
                                    If Mytable900.Fields("actualratescheme").Value > 0 Then
                                        salRate = DecimalUpto24Num(LTrim(RTrim(mydetailtable.Fields("rate").Value)))
                                    Else
                                        If mydetailtable.Fields("orgrate").Value <> 0 Then
                                            salRate = DecimalUpto24Num(LTrim(RTrim(mydetailtable.Fields("orgrate").Value)))
                                        Else
                                            salRate = DecimalUpto24Num(LTrim(RTrim(mydetailtable.Fields("rate").Value)))
                                        End If
                                    End If
                                End If

                                ' Same width buckets as the trade rate: only widths above 9 use
                                ' the 11-character buffer with the alignment setting.
                                If saleRateprintsize <= 5 Then
                                    SmallRate.Value = RSet(salRate, Len(SmallRate.Value))
                                    ColumnHead(CurCol) = SmallRate.Value
                                ElseIf saleRateprintsize <= 6 Then
                                    ZHalfRate.Value = RSet(salRate, Len(ZHalfRate.Value))
                                    ColumnHead(CurCol) = ZHalfRate.Value
                                ElseIf saleRateprintsize <= 7 Then
                                    Zrate.Value = RSet(salRate, Len(Zrate.Value))
                                    ColumnHead(CurCol) = Zrate.Value
                                ElseIf saleRateprintsize <= 8 Then
                                    tradeRate.Value = RSet(salRate, Len(tradeRate.Value))
                                    ColumnHead(CurCol) = tradeRate.Value
                                ElseIf saleRateprintsize <= 9 Then
                                    AAmount.Value = RSet(salRate, Len(AAmount.Value))
                                    ColumnHead(CurCol) = AAmount.Value
                                Else
                                    FullRate.Value = salRate
                                    If UCase(salerateprintalign) = "L" Then
                                        FullRate.Value = LSet(LTrim(RTrim(FullRate.Value)), Len(FullRate.Value))
                                    ElseIf UCase(salerateprintalign) = "R" Then
                                        FullRate.Value = RSet(LTrim(RTrim(FullRate.Value)), Len(FullRate.Value))
                                    ElseIf UCase(salerateprintalign) = "C" Then
                                        FullRate.Value = AlignCentre(FullRate.Value, Len(FullRate.Value))
                                    End If
                                    ColumnHead(CurCol) = FullRate.Value
                                End If
                            Else
                                ' Without distributionpara rows, the same rate choice is
                                ' right-aligned in 7 characters.
                                If Mytable900.Fields("actualratescheme").Value > 0 Then
                                    Zrate.Value = RSet(DecimalUpto24Num(LTrim(RTrim(Str(mydetailtable.Fields("rate").Value)))), Len(Zrate.Value))
                                Else
                                    If mydetailtable.Fields("orgrate").Value <> 0 Then
                                        Zrate.Value = RSet(DecimalUpto24Num(LTrim(RTrim(Str(mydetailtable.Fields("orgrate").Value)))), Len(Zrate.Value))
                                    Else
                                        Zrate.Value = RSet(DecimalUpto24Num(LTrim(RTrim(Str(mydetailtable.Fields("rate").Value)))), Len(Zrate.Value))
                                    End If
                                End If
                                ColumnHead(CurCol) = Zrate.Value
                            End If
                        End If

                        ' The amount is formatted with two decimals in 9 characters. The gross
                        ' total below adds every row's amount whether or not the amount column is
                        ' shown.
                        AAmount.Value = RSet(Format(Val(mydetailtable.Fields("amount").Value), "########0.00"), Len(AAmount.Value))

                        If Mytable900.Fields("amountrate").Value = True Then
                            CurCol = CurCol + 1
                            ColumnHeadPrint(CurCol) = Mytable900.Fields("amountratecol").Value
                            ColumnHead(CurCol) = AAmount.Value
                        End If

                        TotalGrossAmt = TotalGrossAmt + mydetailtable.Fields("amount").Value
                        If Mytable900.Fields("batchtoprint").Value = True Then
                            CurCol = CurCol + 1
                            ColumnHeadPrint(CurCol) = Mytable900.Fields("batchtoprintcol").Value
                            ' Alignment "U" prints a dash line of BatchToPrintNameSize characters
                            ' instead of the field. Otherwise the field is trimmed and cut to that
                            ' size, and a blank field prints one space.
                            If UCase(Mytable900.Fields("BatchToPrintalign").Value) = "U" Then
                                myPrintbatchnamesize = Mytable900.Fields("BatchToPrintNameSize").Value
                                ColumnHead(CurCol) = New String("-"c, myPrintbatchnamesize)
                            Else
                                myPrintbatchnamesize = Mytable900.Fields("BatchToPrintNameSize").Value
                                If Len(LTrim(RTrim(mydetailtable.Fields("batchtoprint").Value))) > 0 Then
                                    ColumnHead(CurCol) = Mid(LTrim(RTrim(mydetailtable.Fields("batchtoprint").Value)), 1, myPrintbatchnamesize)
                                Else
                                    ColumnHead(CurCol) = " "
                                End If
                            End If
                        End If
                        ' productcodeStyle 1 or less, or no distributionpara rows, prints pno1 as
                        ' text. Style 2 prints product.pno. Any other value leaves Zx as it was
                        ' for the previous row.
                        Mychck = 1
                        If Mytable901.RecordCount > 0 Then
                            Mychck = Mytable901.Fields("productcodeStyle").Value
                        End If
                        If Mychck <= 1 Then
                            Zx = LTrim(RTrim(Str(mydetailtable.Fields("pno1").Value)))
                        ElseIf Mychck = 2 Then
                            Zx = mynds1
                        End If
                        If Mytable900.Fields("productcode").Value = True Then
                            CurCol = CurCol + 1
                            ColumnHeadPrint(CurCol) = Mytable900.Fields("ProductCodecol").Value
                            ColumnHead(CurCol) = ItemAlignSize(Zx, Mytable900.Fields("ProductCodeprintsize").Value, Mytable900.Fields("ProductCodealign").Value)
                        End If
                        If Mytable901.RecordCount > 0 Then
                            Dim strrecname As Object = ""
                            strrecname = UCase(LTrim(RTrim(Mytable901.Fields("recordname").Value)))
                            ' The extra columns below apply only when distributionpara's
                            ' recordname matches. Each helper call gets the cell arrays and CurCol
                            ' so it can add its own cell.
                            If UCase(LTrim(RTrim(Mytable900.Fields("recordname").Value))) <> strrecname Then
                            Else
                                If Mytable901.Fields("totqty").Value = True Then
                                    Invoice4444ProductAdd(mydetailtable, ColumnHeadPrint, ColumnHead, CurCol, "totqty", "")
                                End If
                                MyTotalMrp = 0
                                ' MrpTotalSTYLE 2 uses the helper. Any other style computes
                                ' TaxCalOnAmtProduct from rate, MRP, quantity (and free quantity
                                ' when MrpTotalwithFree is on), discount and tax, then prints it
                                ' with two decimals in 8 characters at MrpTotalcol.
                                If Mytable901.Fields("MrpTotalSTYLE").Value = 2 Then
                                    If Mytable901.Fields("mrptotal").Value = True Then
                                        Invoice4444ProductAdd(mydetailtable, ColumnHeadPrint, ColumnHead, CurCol, "mrptotal", "")
                                    End If
                                Else
                                    If Mytable901.Fields("MrpTotalwithFree").Value = False Then
                                        MyTotalMrp = TaxCalOnAmtProduct(mydetailtable.Fields("rate").Value, mydetailtable.Fields("mrp").Value, mydetailtable.Fields("quantity").Value, 0, mydetailtable.Fields("discountper").Value, mydetailtable.Fields("taxper").Value)
                                    Else
                                        MyTotalMrp = TaxCalOnAmtProduct(mydetailtable.Fields("rate").Value, mydetailtable.Fields("mrp").Value, mydetailtable.Fields("quantity").Value, mydetailtable.Fields("freequantity").Value, mydetailtable.Fields("discountper").Value, mydetailtable.Fields("taxper").Value)
                                    End If
                                    If Mytable901.Fields("MrpTotal").Value = True Then
                                        tradeRate.Value = " "
                                        CurCol = CurCol + 1
                                        ColumnHeadPrint(CurCol) = Mytable901.Fields("MrpTotalcol").Value
                                        tradeRate.Value = RSet(Format(Val(MyTotalMrp), "#####0.00"), Len(tradeRate.Value))
                                        ColumnHead(CurCol) = tradeRate.Value
                                    End If
                                End If
                                If Mytable901.Fields("freeamt").Value = True Then
                                    Invoice4444ProductAdd(mydetailtable, ColumnHeadPrint, ColumnHead, CurCol, "FreeAmt", "")
                                End If
                                If Mytable901.Fields("instrate").Value = True Then
                                    Invoice4444ProductAdd(mydetailtable, ColumnHeadPrint, ColumnHead, CurCol, "InstRate", "")
                                End If
                                If Mytable901.Fields("trateamount").Value = True Then
                                    Invoice4444ProductAdd(mydetailtable, ColumnHeadPrint, ColumnHead, CurCol, "TRateAmount", "")
                                End If
                                If Mytable901.Fields("Godown").Value = True Then
                                    Invoice4444ProductAdd(mydetailtable, ColumnHeadPrint, ColumnHead, CurCol, "Godown", "")
                                End If
                                If Mytable901.Fields("RACK").Value = True Then
                                    Invoice4444ProductAdd(mydetailtable, ColumnHeadPrint, ColumnHead, CurCol, "RACK", "")
                                End If
                            End If
                        End If

' This label is the common print point for full rows and for extra name lines. The sort puts cells
' in rising column order by swapping each cell with any earlier cell at a larger position.
' Example: [30,5,12] becomes [5,30,12] and then [5,12,30].
PrintProduct:
                        'Sort the columns by print position
                        For Ilp = 1 To CurCol
                            For Klp = 1 To Ilp - 1
                                If ColumnHeadPrint(Ilp) < ColumnHeadPrint(Klp) Then
                                    Dc = ColumnHeadPrint(Ilp)
                                    ColumnHeadPrint(Ilp) = ColumnHeadPrint(Klp)
                                    ColumnHeadPrint(Klp) = Dc

                                    Temp = ColumnHead(Ilp)
                                    ColumnHead(Ilp) = ColumnHead(Klp)
                                    ColumnHead(Klp) = Temp
                                End If
                            Next Klp
                        Next Ilp
                        PrintStyle()
                        ' Walks the header positions in order and prints the first cell at each
                        ' position. Cells whose column is not a header position are skipped. Print
                        ' adds no line end, so the TAB to an earlier column on the next row moves
                        ' output to a new line. tmprow records where the last cell ends so that a
                        ' closing bar can be drawn.
                        For Ilp = 1 To ColMaxValue
                            For Jlp = 1 To CurCol
                                If ColumnHeadPrintp(Ilp) = ColumnHeadPrint(Jlp) Then
                                    If Mytable900.Fields("hline").Value = False Then
                                        Print(1, TAB(ColumnHeadPrintp(Ilp)), ColumnHead(Jlp))
                                    Else
                                        Print(1, TAB(ColumnHeadPrintp(Ilp)), "|" + ColumnHead(Jlp))
                                    End If
                                    tmprow = ColumnHeadPrintp(Ilp) + Len(ColumnHead(Jlp)) + 1
                                    Exit For
                                End If
                            Next Jlp
                        Next Ilp
                        ' In hline mode, a closing "|" is drawn just after the last printed cell.
                        If Mytable900.Fields("hline").Value = False Then
                        Else
                            Print(1, TAB(tmprow), "|")
                        End If
                        ' With page2 on, the same cells are printed again on the same line,
                        ' shifted right by page2pos. A column at position 5 with page2pos 70
                        ' prints at 75.
                        If Mytable900.Fields("page2").Value = True Then
                            AgainPrintPosition = Mytable900.Fields("page2pos").Value
                            For Ilp = 1 To ColMaxValue
                                For Jlp = 1 To CurCol
                                    If ColumnHeadPrintp(Ilp) = ColumnHeadPrint(Jlp) Then
                                        If Mytable900.Fields("hline").Value = False Then
                                            Print(1, TAB(AgainPrintPosition + ColumnHeadPrintp(Ilp)), ColumnHead(Jlp))
                                        Else
                                            Print(1, TAB(AgainPrintPosition + ColumnHeadPrintp(Ilp)), "|" + ColumnHead(Jlp))
                                        End If
                                        tmprow = AgainPrintPosition + ColumnHeadPrintp(Ilp) + Len(ColumnHead(Jlp)) + 1
                                        Exit For
                                    End If
                                Next Jlp
                            Next Ilp
                            If Mytable900.Fields("hline").Value = False Then
                            Else
                                Print(1, TAB(tmprow), "|")
                            End If
                        End If
                        ' Counts this physical line. For a multi-line name, control then returns
                        ' to ProductLine until all RecNo lines are out.
                        PrintLines = PrintLines + 1
                        If CurLineInColumn < RecNo Then
                            GoTo ProductLine
                        End If
                        ' The serial number advances once per detail row, after all its name
                        ' lines.
                        SNo = SNo + 1
                        If Mytable900.Fields("vline").Value = True Then
                            ' A dashed rule of prodlinesize characters follows every vlinesize
                            ' rows. With 5, rules come after rows 5, 10, 15 and so on, and each
                            ' rule counts as a line.
                            If SNo Mod Mytable900.Fields("vlinesize").Value = 0 Then
                                Print(1, TAB(1), New String("-"c, Mytable900.Fields("prodlinesize").Value))
                                PrintLines = PrintLines + 1
                            End If
                        End If
                        ' The row pointer moves before the page test, so the EOF checks below tell
                        ' whether any detail rows remain for this document.
                        mydetailtable.MoveNext()
                        If Mytable900.Fields("pagewithoutheader").Value = 0 Then
                            ' Mode 0 breaks whenever PrintLines + footersize + 1 is a multiple of
                            ' the page length. With pagelength 66 and footersize 10, that happens
                            ' at PrintLines 55. The continuation note goes at column 45 and
                            ' PageFlag keeps its earlier value.
                            If (TotalLines > 0 AndAlso (PrintLines + Mytable900.Fields("footersize").Value + 1) Mod TotalLines = 0) Then
                                Print(1, TAB(45), "Pg: " & PageNo & " Cont.. on Pg: " & PageNo + 1)
                                GoTo PageEnd
                            End If
                        ElseIf TotalLines > 0 Then
                            ' The detail area is full. With footersize 1 (PrintLines + 2 equals
                            ' the page length), the continuation lines are printed and the page
                            ' closes. If this was the last row, PageFlag 0 lets the footer print
                            ' on this page. Otherwise printing simply continues.
                            If ((PrintLines + Mytable900.Fields("footersize").Value + 1) = TotalLines) Then
                                If ((PrintLines + 2) = TotalLines) Then
                                    Print(1, TAB(50), "Pg: " & PageNo & " Cont.. on Pg: " & PageNo + 1)
                                    PrintLines = PrintLines + 1
                                    Print(1, TAB(60), "  ")
                                    PrintLines = PrintLines + 1
                                    GoTo PageEnd
                                ElseIf mydetailtable.EOF Then
                                    PageFlag = 0
                                    GoTo PageEnd
                                End If
                            ElseIf (PrintLines + 2) = TotalLines Then
                                Print(1, TAB(50), "Pg: " & PageNo & " Cont.. on Pg: " & PageNo + 1)
                                PrintLines = PrintLines + 1
                                Print(1, TAB(60), "  ")
                                PrintLines = PrintLines + 1
                                PageFlag = 1
                                GoTo PageEnd
                            ElseIf mydetailtable.EOF Then
                                ' After the last row, a footer that still fits ends the page
                                ' normally. Example: page 66, footer 10, PrintLines 50 gives 60,
                                ' which fits. At PrintLines 60 it does not fit: 4 blank lines (66
                                ' - 62) and the two continuation lines fill the page, and the
                                ' footer moves to a new one.
                                If (PrintLines + Mytable900.Fields("footersize").Value) <= TotalLines Then
                                    PageFlag = 0
                                    GoTo PageEnd
                                End If
                                For FillLine = 1 To (TotalLines - (PrintLines + 2))
                                    Print(1, TAB(1), " ")
                                    PrintLines = PrintLines + 1
                                Next FillLine
                                Print(1, TAB(50), "Pg: " & PageNo & " Cont.. on Pg: " & PageNo + 1)
                                PrintLines = PrintLines + 1
                                Print(1, TAB(60), "  ")
                                PrintLines = PrintLines + 1
                                PageFlag = 1
                                GoTo PageEnd
                            End If
                        End If
                        ' Spacer lines after each row are added to PrintLines before they are
                        ' printed, so the page test that follows counts them.
                        If Mytable900.Fields("prodlinespace").Value > 0 Then
                            PrintLines = PrintLines + Mytable900.Fields("prodlinespace").Value
                            For SpaceLine = 1 To Mytable900.Fields("prodlinespace").Value
                                Print(1, TAB(1))
                            Next SpaceLine
                        End If
                        ' The same page test is repeated after the spacer lines, because those
                        ' lines alone can reach the page limit.
                        If Mytable900.Fields("pagewithoutheader").Value = 0 Then
                            If (TotalLines > 0 AndAlso (PrintLines + Mytable900.Fields("footersize").Value + 1) Mod TotalLines = 0) Then
                                Print(1, TAB(50), "Pg: " & PageNo & " Cont.. on Pg: " & PageNo + 1)
                                GoTo PageEnd
                            End If
                        ElseIf TotalLines > 0 Then
                            If ((PrintLines + Mytable900.Fields("footersize").Value + 1) = TotalLines) Then
                                If ((PrintLines + 2) = TotalLines) Then
                                    Print(1, TAB(50), "Pg: " & PageNo & " Cont.. on Pg: " & PageNo + 1)
                                    PrintLines = PrintLines + 1
                                    Print(1, TAB(60), "  ")
                                    PrintLines = PrintLines + 1
                                    GoTo PageEnd
                                ElseIf mydetailtable.EOF Then
                                    PageFlag = 0
                                    GoTo PageEnd
                                End If
                            ElseIf (PrintLines + 2) = TotalLines Then
                                Print(1, TAB(50), "Pg: " & PageNo & " Cont.. on Pg: " & PageNo + 1)
                                PrintLines = PrintLines + 1
                                Print(1, TAB(60), "  ")
                                PrintLines = PrintLines + 1
                                PageFlag = 1
                                GoTo PageEnd
                            ElseIf mydetailtable.EOF Then
                                If (PrintLines + Mytable900.Fields("footersize").Value) <= TotalLines Then
                                    PageFlag = 0
                                    GoTo PageEnd
                                End If
                                For FillLine = 1 To (TotalLines - (PrintLines + 2))
                                    Print(1, TAB(1), " ")
                                    PrintLines = PrintLines + 1
                                Next FillLine
                                Print(1, TAB(50), "Pg: " & PageNo & " Cont.. on Pg: " & PageNo + 1)
                                PrintLines = PrintLines + 1
                                Print(1, TAB(60), "  ")
                                PrintLines = PrintLines + 1
                                PageFlag = 1
                                GoTo PageEnd
                            End If
                        End If
                        If mydetailtable.EOF Then Exit Do
                    Loop
                    ' With pageend 0, the detail area is padded down to pagelength - footersize -
                    ' 1. Example: page 66, footer 10, PrintLines 40 gives 15 filler lines. In
                    ' hline style 1, each filler line carries a bar at every column position.
                    If Mytable900.Fields("pageend").Value = 0 Then
                        TempFooterSize = 0
                        PrintLines = PrintLines + TempFooterSize
                        For I = 1 To (Mytable900.Fields("pagelength").Value - (PrintLines + Mytable900.Fields("footersize").Value + 1))
                            PrintStyle()
                            If Mytable900.Fields("hline").Value = False Then
                                PrintLine(1, " ")
                            ElseIf Mytable900.Fields("hlinestyle").Value = 1 Then
                                For Ilp = 1 To ColMaxValue
                                    For Jlp = 1 To CurCol
                                        If ColumnHeadPrintp(Ilp) = ColumnHeadPrint(Jlp) Then
                                            Print(1, TAB(ColumnHeadPrintp(Ilp)), "|")
                                            tmprow = ColumnHeadPrintp(Ilp) + Len(ColumnHead(Jlp)) + 1
                                            Exit For
                                        End If
                                    Next Jlp
                                Next Ilp
                            End If
                            If Mytable900.Fields("hline").Value = False Then
                            ElseIf Mytable900.Fields("hlinestyle").Value = 1 Then
                                Print(1, TAB(tmprow), "|")
                            End If
                            If Mytable900.Fields("page2").Value = True Then
                                AgainPrintPosition = Mytable900.Fields("page2pos").Value
                                If Mytable900.Fields("hline").Value = False Then
                                    Print(1, " ")
                                ElseIf Mytable900.Fields("hlinestyle").Value = 1 Then
                                    For Ilp = 1 To ColMaxValue
                                        For Jlp = 1 To CurCol
                                            If ColumnHeadPrintp(Ilp) = ColumnHeadPrint(Jlp) Then
                                                Print(1, TAB(AgainPrintPosition + ColumnHeadPrintp(Ilp)), "|")
                                                tmprow = AgainPrintPosition + ColumnHeadPrintp(Ilp) + Len(ColumnHead(Jlp)) + 1
                                                Exit For
                                            End If
                                        Next Jlp
                                    Next Ilp
                                End If
                                If Mytable900.Fields("hline").Value = False Then
                                ElseIf Mytable900.Fields("hlinestyle").Value = 1 Then
                                    Print(1, TAB(tmprow), "|")
                                End If
                            End If
                            PrintLines = PrintLines + 1
                            ' After each filler line, a printer control sequence starting with the
                            ' ESC character is sent.
                            Print(1, Chr(27) & "!" & Chr(0) & Chr(27) & "-0")
                        Next I
                        ' PrintLine ends the filler block with a line end after Chr(18).
                        PrintLine(1, TAB(1), Chr(18))
                    End If
                    ' Builds the totals line as position and text pairs, reusing the quantity
                    ' buffers. Each block below adds one cell when its flag is on.
                    MyColPrintPosition = 0
                    If Mytable900.Fields("privatemark").Value = True Then
                        If Len(LTrim(RTrim(Mytable900.Fields("privatemarkprint").Value))) > 0 Then
                            MyColPrintPosition = MyColPrintPosition + 1
                            MyPrintPosition(MyColPrintPosition) = Mytable900.Fields("privatemarkcol").Value
                            MyPrintValue(MyColPrintPosition) = Mytable900.Fields("privatemarkprint").Value
                        End If
                    End If
                    ' A non-null label prints followed by the master row's noitem count.
                    If Not IsDBNull(Mytable900.Fields("noofitemprint").Value) Then
                        MyColPrintPosition = MyColPrintPosition + 1
                        MyPrintPosition(MyColPrintPosition) = Mytable900.Fields("noofitemcol").Value
                        MyPrintValue(MyColPrintPosition) = Mytable900.Fields("noofitemprint").Value + " " + LTrim(Str(rs.Fields("noitem").Value))
                    End If

                    If Mytable900.Fields("totalcases").Value = True Then
                        ' Str of the fractional case total can be long. The 5-character RSet keeps
                        ' its leftmost characters, so 4.1666… prints as "4.166".
                        SmallRate.Value = RSet(LTrim(RTrim(Str(CTCases))), Len(SmallRate.Value))
                        MyColPrintPosition = MyColPrintPosition + 1
                        MyPrintPosition(MyColPrintPosition) = Mytable900.Fields("casescol").Value
                        MyPrintValue(MyColPrintPosition) = SmallRate.Value
                    End If
                    If Mytable900.Fields("totalqty").Value = True Then
                        ZQty.Value = RSet(LTrim(RTrim(Str(CQty))), Len(ZQty.Value))
                        MyColPrintPosition = MyColPrintPosition + 1
                        MyPrintPosition(MyColPrintPosition) = Mytable900.Fields("qtycol").Value
                        If UCase(LTrim(RTrim(Mytable900.Fields("qtyalign").Value))) = "L" Then
                            ZQty.Value = LSet(LTrim(RTrim(ZQty.Value)), Len(ZQty.Value))
                            MyPrintValue(MyColPrintPosition) = ZQty.Value
                        ElseIf UCase(LTrim(RTrim(Mytable900.Fields("qtyalign").Value))) = "C" Then
                            MyPrintValue(MyColPrintPosition) = AlignCentre(LTrim(RTrim(ZQty.Value)), Len(ZQty.Value))
                        Else
                            ZQty.Value = RSet(LTrim(RTrim(ZQty.Value)), Len(ZQty.Value))
                            MyPrintValue(MyColPrintPosition) = ZQty.Value
                        End If
                    End If
                    If Mytable900.Fields("totalfree").Value = True Then
                        ' With totalqty off, the free total gets its own cell at the qty column.
                        If Mytable900.Fields("totalqty").Value = False Then
                            MyColPrintPosition = MyColPrintPosition + 1
                            MyPrintPosition(MyColPrintPosition) = Mytable900.Fields("qtycol").Value
                            MyPrintValue(MyColPrintPosition) = "0"
                        End If
                        ' Adds free to the quantity total. When totalqty is on, the last cell
                        ' holds the padded quantity text, and late-bound + turns it back into a
                        ' number: "        25" plus a free total of 4 prints 29. With totalqty
                        ' off, the new cell starts from "0", so only the free total prints.
                        MyQty = (MyPrintValue(MyColPrintPosition) + CTFreeQty)
                        ZQty.Value = RSet(LTrim(RTrim(Str(MyQty))), Len(ZQty.Value))
                        If UCase(LTrim(RTrim(Mytable900.Fields("qtyalign").Value))) = "L" Then
                            ZQty.Value = LSet(LTrim(RTrim(ZQty.Value)), Len(ZQty.Value))
                            MyPrintValue(MyColPrintPosition) = ZQty.Value
                        ElseIf UCase(LTrim(RTrim(Mytable900.Fields("qtyalign").Value))) = "C" Then
                            MyPrintValue(MyColPrintPosition) = AlignCentre(LTrim(RTrim(ZQty.Value)), Len(ZQty.Value))
                        Else
                            ZQty.Value = RSet(LTrim(RTrim(ZQty.Value)), Len(ZQty.Value))
                            MyPrintValue(MyColPrintPosition) = ZQty.Value
                        End If
                    End If
                    If Mytable900.Fields("nettotal").Value = True Then
                        Mi = 0
                        ' The gross total is rounded to a whole number with Math.Round, which
                        ' rounds halves to the even value: 1234.5 gives 1234 and 1235.5 gives
                        ' 1236. It then prints as "1234.00" in 10 characters.
                        Mi = Math.Round(Val(CStr(TotalGrossAmt)), 0)
                        ZQty.Value = RSet(Format(Val(Mi), "######0.00"), Len(ZQty.Value))
                        MyColPrintPosition = MyColPrintPosition + 1
                        MyPrintPosition(MyColPrintPosition) = Mytable900.Fields("netsaleamountcol").Value
                        ZQty.Value = RSet(LTrim(RTrim(ZQty.Value)), Len(ZQty.Value))
                        MyPrintValue(MyColPrintPosition) = ZQty.Value
                    End If

                    'Attach Record On Different Print Position
                    'bubble sort
                    For X = 1 To MyColPrintPosition
                        ' Sorts the totals cells by column so the TAB calls at 1354 move only
                        ' rightwards on one line. Example: [20,30,10] becomes [30,20,10], then
                        ' [20,30,10], then [10,30,20], and finally [10,20,30].
                        For Bm = 1 To MyColPrintPosition - 1
                            If MyPrintPosition(Bm) > MyPrintPosition(X) Then
                                Dc = MyPrintPosition(X)
                                MyPrintPosition(X) = MyPrintPosition(Bm)
                                MyPrintPosition(Bm) = Dc
                                Temp = MyPrintValue(X)
                                MyPrintValue(X) = MyPrintValue(Bm)
                                MyPrintValue(Bm) = Temp
                            End If
                        Next
                    Next

                    PrintStyle()
                    For X = 1 To MyColPrintPosition
                        ' Prints every totals cell at its own column on a single line. A TAB to an
                        ' earlier column would wrap to the next line, which is why the sort comes
                        ' first.
                        Print(1, TAB(MyPrintPosition(X)), MyPrintValue(X))
                    Next
                    Print(1, Chr(27) & "!" & Chr(0) & Chr(27) & "-0")
                    Print(1, TAB(1), Chr(18))

                    ' The totals line counts as one line.
                    PrintLines = PrintLines + 1
                    lcount = 0
                    For Y = 1 To TotalAccount
                        If DebitAmt(Y) > 0 Then
                            lcount = lcount + 1
                        End If
                    Next
                    lcount = 0
                    Print(1, Chr(18))
' Reached by GoTo from the page tests with PageFlag set, or by falling through after the totals
' line.
PageEnd:
                    ' For a forced break outside mode 5, PageBreake4444 prints the break header
                    ' for the next page. PrintLines restarts from the line count it returns, and
                    ' PageNo advances.
                    If PageFlag = 1 Then
                        If Mytable900.Fields("pagewithoutheader").Value <> 5 Then
                            BreakHeaderLine = 0
                            PrintLines = 0
                            BreakHeaderLine = PageBreake4444(tmpPno, Mytable900.Fields("PageHeaderSize").Value, PageNo, rs.Fields("pcode").Value, rs.Fields("invdate").Value, 0, "")
                            PrintLines = PrintLines + BreakHeaderLine
                            PageNo = PageNo + 1
                        Else
                            ' In mode 5, a forced break after the last row starts a fresh page
                            ' carrying only the company head, so the footer that follows lands on
                            ' it.
                            If mydetailtable.EOF Then
                                PrintLines = 0
                                If Mytable900.Fields("companyhead").Value = True Then
                                    'Take Variables For Company Head
                                    If Mytable900.Fields("customhead").Value = False Then
                                        'Add Company Head In Invoice
                                        SectionLines = CompanyHeadDosGeneral4Half()
                                    Else
                                        SectionLines = HeaderDosGeneralCustom(rs, 0)
                                    End If
                                    PrintLines = PrintLines + SectionLines
                                End If
                            End If
                        End If
                    End If
                    ' The footer prints in mode 0 on every pass, and in other modes once the
                    ' detail rows are exhausted. With pageend 0, InsertSpace first pads to
                    ' pagelength - PrintLines - footersize lines and the footer follows. Otherwise
                    ' the footer prints first and the page is padded after it.
                    If Mytable900.Fields("pagewithoutheader").Value = 0 Or mydetailtable.EOF = True Then
                        If Mytable900.Fields("pageend").Value = 0 Then
                            MyTempFooterLine = InsertSpace(Mytable900.Fields("pagelength").Value - (PrintLines + Mytable900.Fields("footersize").Value), ColumnHeadPrintp, ColumnHeadPrint, ColumnHead, ColMaxValue, CurCol)
                            PrintLines = PrintLines + MyTempFooterLine
                            SectionLines = FooterDosGeneralCustom(PcodeString1, DebitAmt, CreditAmt, TInvNo, CLRateFQty, CLRateSQty, CLRFQty, Val(TmpPcode), Dy, Dz, rs, 0, 0, "SHORTAGE")
                            PrintLines = PrintLines + SectionLines
                        Else
                            SectionLines = FooterDosGeneralCustom(PcodeString1, DebitAmt, CreditAmt, TInvNo, CLRateFQty, CLRateSQty, CLRFQty, Val(TmpPcode), Dy, Dz, rs, 0, 0, "SHORTAGE")
                            PrintLines = PrintLines + SectionLines
                            MyTempFooterLine = InsertSpace(Mytable900.Fields("pagelength").Value - PrintLines, ColumnHeadPrintp, ColumnHeadPrint, ColumnHead, ColMaxValue, CurCol)
                            PrintLines = PrintLines + MyTempFooterLine
                        End If
                    End If
                    ' With rows left, modes 0, 1 and 5 restart at NextPage; mode 5 first blanks
                    ' out the remaining lines of the page. Any other mode falls to the end of the
                    ' loop and repeats only the product header.
                    If Not mydetailtable.EOF Then
                        'Check whether the footer is printed for pagewithoutheader 0, 1 or 5 before starting the next page
                        If Mytable900.Fields("pagewithoutheader").Value = 0 Or Mytable900.Fields("pagewithoutheader").Value = 1 Or Mytable900.Fields("pagewithoutheader").Value = 5 Then
                            If Mytable900.Fields("pagewithoutheader").Value = 5 Then
                                For BlankLine = 1 To (Mytable900.Fields("pagelength").Value - PrintLines)
                                    Print(1, " ")
                                Next
                            End If
                            GoTo NextPage
                        End If
                    Else
                        ' All detail rows of this document are printed, so the page loop ends.
                        Exit Do
                    End If
                Loop

                If Mytable900.Fields("interestdiscountbillprint").Value = True Then
                    Dim intpcode As Integer
                    Dim intinvno As String
                    Dim intinvdate As Date
                    Dim intinvamount As Double
                    Dim checkdiscountlines As Object

                    intpcode = rs.Fields("pcode").Value
                    intinvno = rs.Fields("invno").Value
                    intinvdate = rs.Fields("invdate").Value
                    intinvamount = rs.Fields("gross").Value

                    ' Passes the master row's party code, number, date and gross value to
                    ' InterestDiscountPrint4444. Only a positive result adds lastlinesapace line
                    ' feeds after it.
                    checkdiscountlines = InterestDiscountPrint4444(intpcode, intinvno, intinvdate, intinvamount)
                    If checkdiscountlines > 0 Then
                        For TailLine = 1 To Mytable900.Fields("lastlinesapace").Value
                            Print(1, Chr(10))
                        Next
                    End If
                End If
                ' With a positive page length, space output is added until PrintLines reaches it.
                ' Nothing is added once the page is already full.
                If Mytable900.Fields("pagelength").Value > 0 Then
                    If PrintLines >= Mytable900.Fields("pagelength").Value Then
                    Else
                        Ilp = Mytable900.Fields("pagelength").Value - PrintLines
                        For TailLine = 1 To Ilp
                            Print(1, " ")
                        Next
                    End If
                End If
                ' extralines adds a fixed number of blank outputs after each document, before the
                ' next one starts.
                If Mytable900.Fields("extralines").Value <= 0 Then
                Else
                    For BlankLine = 1 To Mytable900.Fields("extralines").Value
                        Print(1, " ")
                    Next
                End If
                ' Moves to the next document for this copy. The copy loop rewinds at 212.
                rs.MoveNext()
            Loop
        Next Co
        ' The closing tear-off runs once, after all copies of all documents, matching the TearOff
        ' call made at the start.
        TearOffPrint()   'Tear Off The Paper
        rs.Close()
        ' Closing file number 1 completes the print file. The shared recordsets opened at 159 to
        ' 173 stay open until the next call closes them.
        FileClose(1)

    End Function
End Module
