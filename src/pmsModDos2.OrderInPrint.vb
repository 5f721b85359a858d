' Prints one or more documents from Mtable, chosen by the serial numbers in Inv_No, to a
' plain-text file of fixed-column lines for a character printer, and repeats the whole set Ncopy
' times. For each document it reads the header row, joins the Dtable detail rows to product, unit
' and summed variety quantities, and then prints the company header, the column heading, one line
' per detail row and a totals line, followed by a footer from FooterDosGeneralCustom. The layout
' row named by RecPrintName, held in Mytable900, sets which columns appear, where they sit and how
' pages break. FileHead counts the lines used on the current page, and page breaks, blank padding
' and the carried and brought-forward totals all depend on it, so a printed line that is not
' counted moves every later break. All output goes to file number 1, which is opened at the start
' and closed at the end, with TearOff and TearOffPrint around it.
Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic.Compatibility
Partial Module pmsModDos2

    '*              This Module Also Some Modification Dated 12-Jan-06 for Product Position            *

    'Function OrderInPrintDosGeneral-OrderInPrintDosGeneralCustom
    '-----------------------------------------------------------------------------
    ' * Purpose   : This Function for print all order in the folowing FIX Format In DOS. '
    '                (1)Company Header
    '                (2) Column Heading
    '                (3) Product Name , Order Qty and Free Qty
    '                (4) Packing 2x15
    '                (5) Batch No
    '                (6) Rate
    '                (7) Amount Without Free Qty
    '                (8) Product Discount Percentage
    '                (9) Amount With Free Qty
    '*                                                                          *
    ' * Parameters:                                                                      *
    ' *  Inv_No          -  String (Input/Output)                                         *
    ' *  RecPrintName    -  String (Input/Output)                                         *
    ' *  Ncopy           -  Integer (Input/Output)                                        *
    ' *  Mtable          -  String(50) (Input)                                        *
    ' *  Dtable          -  String(50) (Input)                                        *
    ' *  PFile           -  String(20) (Input)                                   *
    ' *                                                                              *
    ' * Created   : 08-may-2002                                                      *
    ' * Modified  : 21-May-2002                                                      *
    ' * Modified  : 31-Oct-2002                                                      *
    ' * Modified  : 06-Jul-2006   Batchtoprint Option added.
    ' *-----------------------------------------------------------------------------*
    'Worked On 16/Jan/2008
    Public Function OrderInPrintDosGeneral203Half(ByVal Inv_No As String, Optional ByRef RecPrintName As String = "", Optional ByRef Ncopy As Short = 1, Optional ByVal Mtable As String = "", Optional ByVal Dtable As String = "", Optional ByRef PFile As String = "") As String

        ' With On Error Resume Next, a statement that fails is skipped and the next one runs, so
        ' no error reaches the caller. A missing field or a failed query therefore shows up only
        ' as a blank or stale value in the printed output.
        On Error Resume Next

        ' Sno serves as the swap temporary when the row cells and the totals cells are reordered
        ' by column position.
        Dim Sno As Object
        ' ReportTotal estimates the lines one document needs: header size, footer size, heading
        ' lines and detail rows, added together before the page count is worked out.
        Dim ReportTotal As Object
        ' TotalFree and TotalQty are reset to 0 for each document and are summed row by row for
        ' the totals line.
        Dim TotalFree As Object
        Dim TotalQty As Object

        'Public Declarations Of Report Recordset
        Dim RepoParameter As New ADODB.Recordset
        ' RecGroup is reopened once per party when the group lines look up party names.
        Dim RecGroup As New ADODB.Recordset
        ' dbStock is reopened for each row whenever a net-sale column is switched on, keyed by
        ' that row's product and batch.
        Dim dbStock As New ADODB.Recordset
        ' DbStatic holds the taxplan row for the current detail row's tax name. It is reopened on
        ' every row.
        Dim DbStatic As New ADODB.Recordset

        'Report Onscreen
        Dim ProdTCount As Object
        ' TCase is the count of detail rows in the current document. It feeds the page estimate.
        Dim TCase As Object
        ' Assigning to .Value of a FixedLengthString pads with spaces or cuts to the declared
        ' width, so these buffers act as fixed-width cells. Several of them serve as scratch for
        ' unrelated columns: DiscRS carries cases, quantity, tax and product code text at
        ' different points. PColName keeps the string it was handed, so later reuse of a buffer
        ' does not change a cell already stored.
        Dim PQty_Renamed As New VB6.FixedLengthString(10)
        Dim RQty_Renamed As New VB6.FixedLengthString(7)
        Dim SQty_Renamed As New VB6.FixedLengthString(9)
        Dim DRate_Renamed As New VB6.FixedLengthString(6)
        Dim DiscRS_Renamed As New VB6.FixedLengthString(5)
        Dim PRate_Renamed As New VB6.FixedLengthString(11)
        Dim PBatch_Renamed As New VB6.FixedLengthString(11)
        Dim DMark_Renamed As New VB6.FixedLengthString(15)
        ' RepoLine is an 80-character buffer, matching the 79-character rules plus one.
        Dim RepoLine As New VB6.FixedLengthString(80)
        Dim RepoCompany As New ADODB.Recordset 'Ordinary Report Recordset For Company
        ' ProdHead holds the heading column positions filled by ProdColumnHeader. A row cell is
        ' printed only when its position equals one of these entries.
        Dim ProdHead(20) As Short 'Private Matrix Of Column Position
        Dim ProdHeadCap(20) As String 'Private Matrix Of Column Name
        ' PColCount is the number of heading columns ProdColumnHeader reported, and it bounds the
        ' print loop over ProdHead.
        Dim PColCount As Object 'of Column Position & Column Name
        Dim ProdLen As Short
        Dim PackProdLen As Short
        Dim BatchProdLen As Short
        ' PColPos and PColName are the current row's cells, used from index 1 to Count1. They are
        ' rebuilt from scratch for every detail row.
        Dim PColPos(20) As Short
        Dim PColName(20) As String
        ' PHColPos and PHColName hold the totals-line cells, used from index 1 to Temppos.
        Dim PHColPos(10) As Short
        Dim PHColName(10) As String
        ' TotSale sums the net sale amount of every row. Rounded to whole units, it is printed as
        ' the net total.
        Dim TotSale As Double ' Used in Report print
        Dim dbDiscount As New ADODB.Recordset
        Dim dbTax As New ADODB.Recordset
        Dim dbGeneral As New ADODB.Recordset
        Dim dbProduct As New ADODB.Recordset

        ' PrintRecCount is the page number within the document and starts at 1. DocRowCount counts
        ' the rows printed in the document. Total is the running figure chosen by the pagetotal
        ' setting, and CarriedTotal copies it after each row for the brought-forward line.
        Dim PrintRecCount, CumTotal, TotalCases, Total, DocRowCount, TmpPrint, CarriedTotal As Object
        Dim PageLeft, LineHeader, LineFooter, ColNo, PageDesc, ReportStage, Tmpvar, Count, Product, PrintPno As Object
        Dim MfgProd, Tmp, S1, S2, Count1, PfPack, PrPack, PInPack, PURate, PackVal As Object
        Dim ByhText, PName, Umalign, FlgFlatDisc, TaxCode, TaxPrintText, Prod, DiscRSVal As Object
        Dim NetSaleVal, TotalEffRate, PRate, PQty, PFQty, PAmt, PDis, PDR, PDRs, TaxBack, NetUnitRate As Object
        Dim K, kk, Tmps, Newpos, PullCase, G, LineCnt, TotalFreevar, GroupLineCount, GroupPartyName, RecSize, m1 As Object
        ' FileHead is the number of lines used so far on the current page. Every page-break test
        ' and every padding loop is computed from it.
        Dim FileHead As Short
        ' PageTotal is the page length from the layout row. With 0, none of the page-break tests
        ' can fire.
        Dim PageTotal As Short
        ' Temppos counts the cells placed on the totals line.
        Dim Temppos As Short
        Dim PBatchNo As String
        Dim TotalDisc As Double
        ' TmpVar7 and TmpVar11 are only passed through to FooterDosGeneralCustom.
        Dim TmpVar7, TmpVar11 As Double
        ' PGname and PGDisc hold party group names and discounts. They are resized for each page
        ' that reaches the totals line.
        Dim PGname() As String
        Dim PGDisc() As Double

        Dim Ary As Object
        ' The serial list is normalised to numbers. For example " 12,7 , x" splits into three
        ' items, Val gives 12, 7 and 0, and the result is "12,7,0". An empty Inv_No becomes "0".
        Ary = Split(Inv_No, ",")
        Dim J As Short
        J = 0
        ' Inv_No is ByRef, so the caller receives the normalised list. It also goes straight into
        ' the IN clause of the header query.
        Inv_No = ""
        For J = 0 To UBound(Ary) Step 1
            If Inv_No = "" Then
                ' Str puts a leading space before positive numbers; LTrim removes it so the list
                ' has no spaces.
                Inv_No = LTrim(Str(Val(Ary(J))))
            Else
                Inv_No = Inv_No & "," & LTrim(Str(Val(Ary(J))))
            End If
        Next

        'Create Company Recordset
        If Mytable1000.State = 1 Then Mytable1000.Close()
        If Mytable328.State = 1 Then Mytable328.Close()
        If Mytable900.State = 1 Then Mytable900.Close()
        If Mytable901.State = 1 Then Mytable901.Close()
        ' Company and parameter rows are opened before any layout work. Mytable328 supplies the
        ' Multidiscount switch read for each row.
        Mytable1000.Open("select * from company", GlobalConnection, 3)
        Mytable328.Open("select * from parameter", GlobalConnection, 3)
        ' Header rows for every selected serial number, in date then serial order, each carrying
        ' the party name as party_nm. The document loop walks this recordset.
        RepoCompany.Open("select " & Mtable & ".*,party.pname as party_nm from " & Mtable & " left join party on " & Mtable & ".pcode=party.pcode where sno in (" & Inv_No & ") order by date,sno", GlobalConnection, 3)
        ' Single quotes in RecPrintName are doubled, so a layout name such as O'Neil stays inside
        ' the SQL string literal.
        Mytable900.Open("select * from distributionparameter where recordname='" & Replace(RecPrintName, "'", "''") & "'", GlobalConnection, 3)
        ' Mytable901 is compared with Mytable900 by record name before the extra product columns
        ' are added.
        Mytable901.Open("select * from distributionpara where recordname='" & Replace(RecPrintName, "'", "''") & "'", GlobalConnection, 3)
        ' ProdColumnHeader fills ProdHead and ProdHeadCap and returns how many heading columns
        ' there are. Row cells are matched against these positions when printed.
        PColCount = ProdColumnHeader(ProdHead, ProdHeadCap, 0)
        Dim rsPartyFound As New ADODB.Recordset
        Dim mCount, N As Short
        ' Loads every party whose account type is group 20 or a group whose parent is 20, ordered
        ' by account order and then name.
        rsPartyFound.Open("select party.* from party where accounttype in (select groupaccount.groupaccno from groupaccount where groupaccno = 20 or groupunder = 20) order by accountorder,pname", GlobalConnection, 3)
        mCount = 0
        Dim PCode() As String
        ' The first pass only counts the parties, so the arrays can be sized before they are
        ' filled.
        If rsPartyFound.RecordCount > 0 Then
            rsPartyFound.MoveFirst()
            Do While Not rsPartyFound.EOF
                mCount = mCount + 1
                rsPartyFound.MoveNext()
            Loop
        End If
        ' The arrays are sized to mCount and used from index 1. With no matching parties, mCount
        ' is 0 and every loop over them does nothing.
        ReDim PCode(mCount)
        Dim PartyNetAmt(), PartyDisc() As Double
        ReDim PartyNetAmt(mCount)
        ReDim PartyDisc(mCount)
        Dim I1 As Object
        I1 = 0
        ' The second pass stores each party code as trimmed text in PCode, in the same order as
        ' the query.
        If rsPartyFound.RecordCount > 0 Then
            rsPartyFound.MoveFirst()
            Do While Not rsPartyFound.EOF
                I1 = I1 + 1
                PCode(I1) = LTrim(Str(rsPartyFound.Fields("pcode").Value))
                rsPartyFound.MoveNext()
            Loop
        End If

        ' OpenMode.Output creates the file or empties an existing one, so each call starts a fresh
        ' print file at WAreaAppPath plus PFile.
        FileOpen(1, WAreaAppPath & PFile, OpenMode.Output)
        ' TearOff runs before any line is written, and TearOffPrint runs after the last one.
        Call TearOff()
        ' PartyDis, PartyAmt and PartyExc are only passed through to each FooterDosGeneralCustom
        ' call.
        Dim PartyDis(20), PartyAmt(20), PartyExc(20) As Double
        ' BName holds the next serial number right-aligned in six characters.
        Dim BName As New VB6.FixedLengthString(6)

        ' Each copy rewinds the header recordset and prints every document again. The guard skips
        ' MoveFirst when no header rows matched.
        For N = 1 To Ncopy
            If RepoCompany.RecordCount > 0 Then RepoCompany.MoveFirst()
            Do While Not RepoCompany.EOF
                If Mytable3.State = 1 Then Mytable3.Close()
                ' Mytable3 is reopened with the party row of the current document, keyed by the
                ' header's pcode.
                Mytable3.Open("select * From party where pcode=" & RepoCompany.Fields("pcode").Value, GlobalConnection, 3)

                Dim mtot As Integer
                ' mtot keeps this document's serial number; the footer receives it as text.
                mtot = RepoCompany.Fields("sno").Value

                ' The per-party amounts and discounts are zeroed at the start of each document, so
                ' values never carry over from the previous document.
                For I1 = 1 To mCount Step 1
                    PartyNetAmt(I1) = 0
                    PartyDisc(I1) = 0
                Next

                Dim vtot As Object
                ' vtot is the serial number used to pick this document's detail rows in
                ' ProductStr.
                vtot = RepoCompany.Fields("sno").Value

                Dim PCnt As Object
                Dim repoCnt As Object
                Dim dHead As Object
                Dim dFoot As Object
                repoCnt = 0
                TCase = 0
                PCnt = 0
                ' The header and footer sizes from the layout row enter the page estimate. When
                ' the product heading is on, three more lines are counted for it.
                dHead = Mytable900.Fields("headersize").Value
                dFoot = Mytable900.Fields("footersize").Value
                If Mytable900.Fields("productheader").Value = (True) Then PCnt = 3
                Dim ProdTable As String
                Dim ProductStr As Object
                If RepoParameter.State = 1 Then RepoParameter.Close()

                ' The inner query splits the variety table's columns [1] to [15] into three sets
                ' of fifteen sums: UV for rows whose QFR is 'Q' or null, FUV for 'F' and RUV for
                ' 'R'. Each UNION ALL branch fills its own set and puts zeros in the other two, so
                ' summing per invno, product, batch, position and EntType yields separate totals
                ' for each kind. OrderIn reads OutDetailVariety.
                If UCase(Mtable) = UCase("OrderIn") Then
                    ProdTable = "SELECT invno, pno1, batchno, productPos,EntType, SUM(A) AS UV1, SUM(A1) AS UV2, SUM(A2) AS UV3, SUM(A3) AS UV4, SUM(A4) AS UV5, SUM(A5) AS UV6, SUM(A6) AS UV7, SUM(A7)AS UV8, SUM(A8) AS UV9, SUM(A9) AS UV10, SUM(A10) AS UV11, SUM(A11) AS UV12, SUM(A12) AS UV13, SUM(A13) AS UV14, SUM(A14) AS UV15, SUM(B) AS FUV1,SUM(B1) AS FUV2, SUM(B2) AS FUV3, SUM(B3) AS FUV4, SUM(B4) AS FUV5, SUM(B5) AS FUV6, SUM(B6) AS FUV7, SUM(B7) AS FUV8, SUM(B8) AS FUV9, SUM(B9)AS FUV10, SUM(B10) AS FUV11, SUM(B11) AS FUV12, SUM(B12) AS FUV13, SUM(B13) AS FUV14, SUM(B14) AS FUV15, SUM(C) AS RUV1, SUM(C1) AS RUV2, SUM(C2)AS RUV3, SUM(C3) AS RUV4, SUM(C4) AS RUV5, SUM(C5) AS RUV6, SUM(C6) AS RUV7, SUM(C7) AS RUV8, SUM(C8) AS RUV9, SUM(C9) AS RUV10, SUM(C10)AS RUV11, SUM(C11) AS RUV12, SUM(C12) AS RUV13, SUM(C13) AS RUV14, SUM(C14) AS RUV15 FROM (SELECT  invno, pno1, batchno, productPos,EntType, [1] AS A, [2] AS A1, [3] AS A2, [4] AS A3, [5] AS A4, [6] AS A5, [7] AS A6, [8] AS A7, [9] AS A8, [10] AS A9, [11] AS A10," & _
                    "[12] AS A11, [13] AS A12, [14] AS A13, [15] AS A14, 0 AS B, 0 AS B1, 0 AS B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, 0 AS B7, 0 AS B8, 0 AS B9, 0 AS B10," & _
                    "0 AS B11, 0 AS B12, 0 AS B13, 0 AS B14, 0 AS C, 0 AS C1, 0 AS C2, 0 AS C3, 0 AS C4, 0 AS C5, 0 AS C6, 0 AS C7, 0 AS C8, 0 AS C9, 0 AS C10, 0 AS C11, 0 AS C12, 0 AS C13, 0 AS C14 From OutDetailVariety WHERE IIF(OutDetailVariety.QFR IS NULL,'Q',OutDetailVariety.QFR) = ('Q') AND (invno IN (Val(" & RepoCompany.Fields("sno").Value & ")))Union All " & _
                    "SELECT invno, pno1, batchno, productPos,EntType, 0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, 0 AS A6, 0 AS A7, 0 AS A8, 0 AS A9, 0 AS A10, 0 AS A11, 0 AS A12," & _
                    "0 AS A13, 0 AS A14, [1] AS B, [2] AS B1, [3] AS B2, [4] AS B3, [5] AS B4, [6] AS B5, [7] AS B6, [8] AS B7, [9] AS B8, [10] AS B9, [11] AS B10, [12] AS B11, " & _
                    "[13] AS B12, [14] AS B13, [15] AS B14, 0 AS C, 0 AS C1, 0 AS C2, 0 AS C3, 0 AS C4, 0 AS C5, 0 AS C6, 0 AS C7, 0 AS C8, 0 AS C9, 0 AS C10, 0 AS C11," & _
                    "0 AS C12, 0 AS C13, 0 AS C14 FROM OutDetailVariety OutDetailVariety_2 WHERE (QFR = 'F') AND (invno IN (Val(" & RepoCompany.Fields("sno").Value & "))) " & _
                    "Union All " & _
                    "SELECT invno, pno1, batchno, productPos,EntType, 0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, 0 AS A6, 0 AS A7, 0 AS A8, 0 AS A9, 0 AS A10, 0 AS A11, 0 AS A12," & _
                    "0 AS A13, 0 AS A14, 0 AS B, 0 AS B1, 0 AS B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, 0 AS B7, 0 AS B8, 0 AS B9, 0 AS B10, 0 AS B11, 0 AS B12, 0 AS B13," & _
                    "0 AS B14, [1] AS C, [2] AS C1, [3] AS C2, [4] AS C3, [5] AS C4, [6] AS C5, [7] AS C6, [8] AS C7, [9] AS C8, [10] AS C9, [11] AS C10, [12] AS C11, [13] AS C12," & _
                    "[14] AS C13, [15] AS C14 FROM OutDetailVariety OutDetailVariety_1 WHERE (QFR = 'R') AND (invno IN (Val(" & RepoCompany.Fields("sno").Value & ")))) derivedtbl_1" & _
                    " GROUP BY invno, pno1, batchno, productPos,EntType"
                Else
                    ' Every other Mtable reads InDetailVariety with the same three-way split and
                    ' grouping.
                    ProdTable = "SELECT invno, pno1, batchno, productPos,EntType, SUM(A) AS UV1, SUM(A1) AS UV2, SUM(A2) AS UV3, SUM(A3) AS UV4, SUM(A4) AS UV5, SUM(A5) AS UV6, SUM(A6) AS UV7, SUM(A7)AS UV8, SUM(A8) AS UV9, SUM(A9) AS UV10, SUM(A10) AS UV11, SUM(A11) AS UV12, SUM(A12) AS UV13, SUM(A13) AS UV14, SUM(A14) AS UV15, SUM(B) AS FUV1,SUM(B1) AS FUV2, SUM(B2) AS FUV3, SUM(B3) AS FUV4, SUM(B4) AS FUV5, SUM(B5) AS FUV6, SUM(B6) AS FUV7, SUM(B7) AS FUV8, SUM(B8) AS FUV9, SUM(B9)AS FUV10, SUM(B10) AS FUV11, SUM(B11) AS FUV12, SUM(B12) AS FUV13, SUM(B13) AS FUV14, SUM(B14) AS FUV15, SUM(C) AS RUV1, SUM(C1) AS RUV2, SUM(C2)AS RUV3, SUM(C3) AS RUV4, SUM(C4) AS RUV5, SUM(C5) AS RUV6, SUM(C6) AS RUV7, SUM(C7) AS RUV8, SUM(C8) AS RUV9, SUM(C9) AS RUV10, SUM(C10)AS RUV11, SUM(C11) AS RUV12, SUM(C12) AS RUV13, SUM(C13) AS RUV14, SUM(C14) AS RUV15 FROM (SELECT  invno, pno1, batchno, productPos,EntType, [1] AS A, [2] AS A1, [3] AS A2, [4] AS A3, [5] AS A4, [6] AS A5, [7] AS A6, [8] AS A7, [9] AS A8, [10] AS A9, [11] AS A10," & _
                        "[12] AS A11, [13] AS A12, [14] AS A13, [15] AS A14, 0 AS B, 0 AS B1, 0 AS B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, 0 AS B7, 0 AS B8, 0 AS B9, 0 AS B10," & _
                        "0 AS B11, 0 AS B12, 0 AS B13, 0 AS B14, 0 AS C, 0 AS C1, 0 AS C2, 0 AS C3, 0 AS C4, 0 AS C5, 0 AS C6, 0 AS C7, 0 AS C8, 0 AS C9, 0 AS C10, 0 AS C11, 0 AS C12, 0 AS C13, 0 AS C14 From InDetailVariety WHERE IIF(InDetailVariety.QFR IS NULL,'Q',InDetailVariety.QFR) = ('Q') AND (invno IN (Val(" & RepoCompany.Fields("sno").Value & ")))Union All " & _
                        "SELECT invno, pno1, batchno, productPos,EntType, 0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, 0 AS A6, 0 AS A7, 0 AS A8, 0 AS A9, 0 AS A10, 0 AS A11, 0 AS A12," & _
                        "0 AS A13, 0 AS A14, [1] AS B, [2] AS B1, [3] AS B2, [4] AS B3, [5] AS B4, [6] AS B5, [7] AS B6, [8] AS B7, [9] AS B8, [10] AS B9, [11] AS B10, [12] AS B11, " & _
                        "[13] AS B12, [14] AS B13, [15] AS B14, 0 AS C, 0 AS C1, 0 AS C2, 0 AS C3, 0 AS C4, 0 AS C5, 0 AS C6, 0 AS C7, 0 AS C8, 0 AS C9, 0 AS C10, 0 AS C11," & _
                        "0 AS C12, 0 AS C13, 0 AS C14 FROM InDetailVariety InDetailVariety_2 WHERE (QFR = 'F') AND (invno IN (Val(" & RepoCompany.Fields("sno").Value & "))) " & _
                        "Union All " & _
                        "SELECT invno, pno1, batchno, productPos,EntType, 0 AS A, 0 AS A1, 0 AS A2, 0 AS A3, 0 AS A4, 0 AS A5, 0 AS A6, 0 AS A7, 0 AS A8, 0 AS A9, 0 AS A10, 0 AS A11, 0 AS A12," & _
                        "0 AS A13, 0 AS A14, 0 AS B, 0 AS B1, 0 AS B2, 0 AS B3, 0 AS B4, 0 AS B5, 0 AS B6, 0 AS B7, 0 AS B8, 0 AS B9, 0 AS B10, 0 AS B11, 0 AS B12, 0 AS B13," & _
                        "0 AS B14, [1] AS C, [2] AS C1, [3] AS C2, [4] AS C3, [5] AS C4, [6] AS C5, [7] AS C6, [8] AS C7, [9] AS C8, [10] AS C9, [11] AS C10, [12] AS C11, [13] AS C12," & _
                        "[14] AS C13, [15] AS C14 FROM InDetailVariety InDetailVariety_1 WHERE (QFR = 'R') AND (invno IN (Val(" & RepoCompany.Fields("sno").Value & ")))) derivedtbl_1" & _
                        " GROUP BY invno, pno1, batchno, productPos,EntType"
                End If

                If UCase(Mtable) = UCase("OrderIn") Then
                    ' The LEFT JOIN keeps detail rows that have no variety rows, leaving their UV,
                    ' FUV and RUV fields null. The IIF keeps rows whose EntType is 1301, and also
                    ' rows with no variety match, because a null EntType is treated as 1301. The
                    ' INNER JOIN to product drops detail rows whose pno1 has no product.
                    ProductStr = "SELECT " & Dtable & ".*, product.pname, unit.unitname, unit.subhead1, unit.subhead2, product.pack1, product.pack2," & _
                            "product.noofcase, product.mfg, product.pno, " & _
                            " AA.UV1 As UV1, AA.UV2 As UV2, AA.UV3 As UV3,AA.UV4 As UV4,AA.UV5 As UV5,AA.UV6 As UV6,AA.UV7 As UV7,AA.UV8 As UV8,AA.UV9 As UV9,AA.UV10 As UV10,  " & _
                            "AA.UV11 As UV11,AA.UV12 As UV12,AA.UV13 As UV13,AA.UV14 As UV14,AA.UV15 As UV15,AA.FUV1 As FUV1,AA.FUV2 As FUV2,AA.FUV3 As FUV3,AA.FUV4 As FUV4,AA.FUV5 As FUV5, " & _
                            " AA.FUV6 As FUV6,AA.FUV7 As FUV7,AA.FUV8 As FUV8,AA.FUV9 As FUV9,AA.FUV10 As FUV10,AA.FUV11 As FUV11,AA.FUV12 As FUV12,AA.FUV13 As FUV13,AA.FUV14 As FUV14,AA.FUV15 As FUV15, " & _
                            " AA.RUV1 As RUV1,AA.RUV2 As RUV2,AA.RUV3 As RUV3,AA.RUV4 As RUV4,AA.RUV5 As RUV5,AA.RUV6 As RUV6,AA.RUV7 As RUV7,AA.RUV8 As RUV8,AA.RUV9 As RUV9,AA.RUV10 As RUV10, AA.RUV11 As RUV11,AA.RUV12 As RUV12,AA.RUV13 As RUV13,AA.RUV14 As RUV14,AA.RUV15 As RUV15 " & _
                            "FROM ((" & Dtable & " LEFT JOIN (" & ProdTable & ") AS AA ON (" & Dtable & ".productPos=AA.productPos)  AND (" & Dtable & ".batchno=AA.batchno) AND (" & Dtable & ".pno1=AA.pno1) AND (" & Dtable & ".sno=Val(AA.INVNO))) INNER JOIN product ON " & Dtable & ".pno1 = product.pno1) LEFT JOIN unit ON product.unit = unit.unitno  where " & _
                            "" & Dtable & ".sno = " & LTrim(Str(vtot)) & " AND IIF(AA.EntType IS NOT NULL,AA.EntType,1301)=(1301)" 'Added 06-Feb-09
                Else
                    ' Same shape as the OrderIn query, but rows are kept when the variety EntType
                    ' is 2401 or missing.
                    ProductStr = "SELECT " & Dtable & ".*, product.pname, unit.unitname, unit.subhead1, unit.subhead2, product.pack1, product.pack2," & _
                            "product.noofcase, product.mfg, product.pno, " & _
                            " AA.UV1 As UV1, AA.UV2 As UV2, AA.UV3 As UV3,AA.UV4 As UV4,AA.UV5 As UV5,AA.UV6 As UV6,AA.UV7 As UV7,AA.UV8 As UV8,AA.UV9 As UV9,AA.UV10 As UV10,  " & _
                            "AA.UV11 As UV11,AA.UV12 As UV12,AA.UV13 As UV13,AA.UV14 As UV14,AA.UV15 As UV15,AA.FUV1 As FUV1,AA.FUV2 As FUV2,AA.FUV3 As FUV3,AA.FUV4 As FUV4,AA.FUV5 As FUV5, " & _
                            " AA.FUV6 As FUV6,AA.FUV7 As FUV7,AA.FUV8 As FUV8,AA.FUV9 As FUV9,AA.FUV10 As FUV10,AA.FUV11 As FUV11,AA.FUV12 As FUV12,AA.FUV13 As FUV13,AA.FUV14 As FUV14,AA.FUV15 As FUV15, " & _
                            " AA.RUV1 As RUV1,AA.RUV2 As RUV2,AA.RUV3 As RUV3,AA.RUV4 As RUV4,AA.RUV5 As RUV5,AA.RUV6 As RUV6,AA.RUV7 As RUV7,AA.RUV8 As RUV8,AA.RUV9 As RUV9,AA.RUV10 As RUV10, AA.RUV11 As RUV11,AA.RUV12 As RUV12,AA.RUV13 As RUV13,AA.RUV14 As RUV14,AA.RUV15 As RUV15 " & _
                            "FROM ((" & Dtable & " LEFT JOIN (" & ProdTable & ") AS AA ON (" & Dtable & ".productPos=AA.productPos)  AND (" & Dtable & ".batchno=AA.batchno) AND (" & Dtable & ".pno1=AA.pno1) AND (" & Dtable & ".sno=Val(AA.INVNO))) INNER JOIN product ON " & Dtable & ".pno1 = product.pno1) LEFT JOIN unit ON product.unit = unit.unitno  where " & _
                            "" & Dtable & ".sno = " & LTrim(Str(vtot)) & " AND IIF(AA.EntType IS NOT NULL,AA.EntType,2401)=(2401)" 'Added 06-Feb-09
                End If

                ' Every detail row of this document is loaded once. The row loop below walks it
                ' with MoveNext across all pages, and the pages end when it reaches EOF.
                RepoParameter.Open(ProductStr, GlobalConnection, 3)
                If RepoParameter.RecordCount > 0 Then RepoParameter.MoveFirst()
                TCase = RepoParameter.RecordCount 'Report Records Count
                'Report Header Counting
                ReportTotal = dHead + dFoot + PCnt + TCase
                PageTotal = Mytable900.Fields("pagelength").Value
                If CDbl(ReportTotal) <= CDbl(PageTotal) Then
                    ProdTCount = 1
                Else
                    ProdTCount = Int(CDbl(ReportTotal) / CDbl(PageTotal))
                    PageLeft = CDbl(ReportTotal) Mod CDbl(PageTotal)
                    ProdTCount = CDbl(ProdTCount) + 1
                End If
                ' Page number, running totals and row counters are reset for each document. Serial
                ' numbers and totals continue across the pages of one document but not into the
                ' next one.
                PrintRecCount = 1
                CumTotal = 0
                TotSale = 0
                TotalQty = 0
                TotalFree = 0
                TotalCases = 0
                Total = 0
                DocRowCount = 0
                TmpPrint = 0
                ' Each pass of this loop prints one page: header, heading, rows until the page
                ' fills or the rows run out, then the page bottom. Passes after the first start
                ' with two line feeds.
                Do
                    LineHeader = 0
                    ' On pages after the first that return to the loop top, TmpPrint is set to 1
                    ' and FileHead restarts at 2 for the two line feeds printed here.
                    If CDbl(PrintRecCount) > 1 Then
                        TmpPrint = 1
                        FileHead = 0
                        Print(1, Chr(10))
                        FileHead = FileHead + 1
                        Print(1, Chr(10))
                        FileHead = FileHead + 1
                    End If
                    ' The company header is printed only when companyhead is on, by
                    ' CompanyHeadDosGeneral4Half or, when customhead is on, by
                    ' HeaderDosGeneralCustom. Either one returns the number of lines it used.
                    If Mytable900.Fields("companyhead").Value = (True) Then
                        If Mytable900.Fields("customhead").Value = (False) Then
                            LineHeader = CompanyHeadDosGeneral4Half()
                        Else
                            LineHeader = HeaderDosGeneralCustom(RepoCompany, 0)
                        End If
                    End If
' PageHead is also reached by GoTo for continuation pages that skip the company header. For that
' reason the header line count is added only on pages that print the company header.
PageHead: 'In Addition Label For Goto
                    ' A page reached through GoTo before any restart at the loop top starts
                    ' counting from 0. Pages begun at the loop top keep the 2 already counted.
                    If CDbl(TmpPrint) = 0 Then FileHead = 0
                    If CDbl(PrintRecCount) = 1 Or CDbl(TmpPrint) = 1 Then FileHead = CDbl(FileHead) + CDbl(LineHeader)
                    ' Every page after the first opens with the brought-forward line showing
                    ' CarriedTotal, which is the running Total as it stood after the last row of
                    ' the previous page.
                    If CDbl(PrintRecCount) > 1 Then
                        If CDbl(TmpPrint) = 0 Then
                            Print(1, Chr(10))
                            FileHead = FileHead + 1
                            Print(1, Chr(10))
                            FileHead = FileHead + 1
                        End If
                        ' The pagetotal setting picks the column where the running total is
                        ' printed: 1 the amount column, 2 the net sale amount column, 3 the
                        ' shortage column, and anything else column 60. The same mapping is
                        ' repeated wherever a carried total is printed.
                        If Mytable900.Fields("pagetotal").Value = 1 Then
                            ColNo = Mytable900.Fields("amountratecol").Value
                        Else
                            If Mytable900.Fields("pagetotal").Value = 2 Then
                                ColNo = Mytable900.Fields("netsaleamountcol").Value
                            Else
                                If Mytable900.Fields("pagetotal").Value = 3 Then
                                    ColNo = Mytable900.Fields("shortagecol").Value
                                Else
                                    ColNo = 60
                                End If
                            End If
                        End If

                        ' For example, a CarriedTotal of 350 is formatted as "350.00" and
                        ' right-aligned in the nine-character cell.
                        SQty_Renamed.Value = RSet(Format(CarriedTotal, "########0.00"), Len(SQty_Renamed.Value))
                        Call PrintStyle()
                        ' With PageBreakStyle 2 or 3, "Contd.. From" and the previous page number
                        ' go in front of the label. Style 1 prints that text on its own line below
                        ' instead.
                        If Mytable900.Fields("PageBreakStyle").Value = 2 Or Mytable900.Fields("PageBreakStyle").Value = 3 Then Print(1, "Contd.. From " & PrintRecCount - 1)
                        If Len(RTrim(Mytable900.Fields("PageB_FText").Value)) > 0 Then
                            PageDesc = Mytable900.Fields("PageB_FText").Value
                        Else
                            PageDesc = "Total b/f :"
                        End If
                        ' The label starts 20 columns left of the total column. With column 60,
                        ' "Total b/f :" begins at column 40 and the figure at 60.
                        Print(1, TAB(ColNo - 20), (PageDesc))
                        Print(1, TAB(ColNo), SQty_Renamed.Value & Chr(27) & Chr(0))
                        FileHead = FileHead + 1
                        If Mytable900.Fields("PageBreakStyle").Value = 1 Then
                            Print(1, TAB(ColNo - 13), "Contd.. From " & PrintRecCount - 1)
                            FileHead = FileHead + 1
                        End If
                    End If
                    ' When the product heading is off, the heading is skipped and rows start
                    ' straight after the header.
                    If Mytable900.Fields("productheader").Value = (False) Then GoTo ReportProduct
                    ' pheadertype 1 prints the text heading and pheadertype 2 the graphics
                    ' heading, which also receives the document's invno. The returned line count
                    ' is added to FileHead.
                    If Mytable900.Fields("pheadertype").Value = 1 Then
                        ReportStage = PurchasePrintDosGeneral4444HalfPageHead(ProdHead, ProdHeadCap)
                    ElseIf Mytable900.Fields("pheadertype").Value = 2 Then
                        Tmpvar = RepoCompany.Fields("invno").Value
                        ReportStage = HalfPageHeadGraphics(Tmpvar, ProdHead, ProdHeadCap)
                    End If
                    FileHead = CDbl(FileHead) + CDbl(ReportStage)
ReportProduct: 'In Addition Label For Goto
                    ' Count is passed to each footer call as a number.
                    Count = 0
                    ' The row loop continues from wherever the previous page stopped. Each pass
                    ' builds the cells for one detail row, prints them and then tests whether the
                    ' page is full.
                    Do While Not RepoParameter.EOF
                        Product = RepoParameter.Fields("pno1").Value 'Temporary Save Product Code Variable
                        PrintPno = RepoParameter.Fields("pno").Value 'Temporary Save Product PNO
                        'Code Added On 20th Dec 2003.
                        If Len(RTrim(LTrim((RepoParameter.Fields("mfg").Value)))) > 0 Then
                            ProdLen = Mytable900.Fields("mfgprintsize").Value 'Global Save Product Print Size
                            Tmp = Mid(LTrim(RTrim(RepoParameter.Fields("mfg").Value)), 1, ProdLen)
                            MfgProd = AlignLeft(Tmp, ProdLen)
                        Else
                            MfgProd = " "
                        End If
                        ' PrintPno keeps at most the first four characters of the trimmed product
                        ' number.
                        If Len(PrintPno) > 0 Then
                            PrintPno = Mid(LTrim(RTrim(PrintPno)), 1, 4)
                        Else
                            PrintPno = ""
                        End If
                        S1 = " "
                        S2 = RepoParameter.Fields("subhead1").Value
                        ' For example, with 4 rows already printed in this document, BName holds "
                        ' 5".
                        BName.Value = RSet(LTrim(Str(DocRowCount + 1)), Len(BName.Value))
                        Count1 = 0
                        ' Serial numbers come from DocRowCount + 1, and DocRowCount counts the
                        ' rows printed in this document. Numbering therefore runs on across pages
                        ' instead of restarting.
                        If Mytable900.Fields("sno").Value = (True) Then
                            Count1 = Count1 + 1
                            PColPos(Count1) = Mytable900.Fields("snocol").Value
                            PColName(Count1) = LTrim(Str((DocRowCount + 1))) & "."
                        End If
                        ' The product name is cut to one less than productprintsize and prefixed
                        ' with a space. With size 20, "PARACETAMOL 500MG TABLETS" becomes "
                        ' PARACETAMOL 500MG T", exactly 20 characters.
                        ProdLen = Mytable900.Fields("productprintsize").Value
                        If Mytable900.Fields("product").Value = (True) Then
                            Count1 = Count1 + 1
                            PColPos(Count1) = Mytable900.Fields("productcol").Value

                            Tmp = Mid(RTrim(RepoParameter.Fields("pname").Value), 1, ProdLen - 1)
                            PColName(Count1) = AlignLeft(S1 + Tmp, ProdLen)
                        End If
                        'Code Added on 20feb2003
                        PfPack = RepoParameter.Fields("pack1").Value
                        PrPack = RepoParameter.Fields("pack2").Value
                        PInPack = RepoParameter.Fields("noofcase").Value
                        BatchProdLen = Mytable900.Fields("batchprintsize").Value 'Global Save Product Print Size
                        ' Code Added on 02-March-2013 for Multidiscount...
                        If Mytable328.Fields("Multidiscount").Value = (False) Then
                            If Not IsDBNull(RepoParameter.Fields("batchtoprint").Value) Then
                                PBatchNo = RepoParameter.Fields("batchtoprint").Value
                            Else
                                PBatchNo = RepoParameter.Fields("batchno").Value
                            End If
                        ElseIf Mytable328.Fields("Multidiscount").Value = (True) Then
                            PBatchNo = RepoParameter.Fields("batchno").Value
                        End If
                        ' Multidiscount Code End
                        'Code Added on 6-feb-2003
                        PURate = RepoParameter.Fields("rate").Value
                        ' When one pack size is 0, the other is followed by up to five characters
                        ' of the unit subheading. For example pack1 10, pack2 0 and "STRIPS" give
                        ' "10STRIP". When both are set, they are joined with x and up to three
                        ' characters: 2, 15 and "TAB" give "2x15TAB".
                        If Mytable900.Fields("pack").Value = (True) Then
                            Count1 = Count1 + 1
                            PColPos(Count1) = Mytable900.Fields("packcol").Value
                            If PrPack = 0 Then
                                PackVal = LTrim(RTrim(Str(PfPack))) & Mid(S2, 1, 5)
                            ElseIf PfPack = 0 Then
                                PackVal = LTrim(RTrim(Str(PrPack))) & Mid(S2, 1, 5)
                            Else
                                PackVal = LTrim(RTrim(Str(PfPack))) & "x" & LTrim(RTrim(Str(PrPack))) & Mid(S2, 1, 3)
                            End If

                            PackProdLen = Mytable900.Fields("packprintsize").Value
                            PColName(Count1) = AlignLeft(Mid(PackVal, 1, PackProdLen), PackProdLen)
                        End If

                        ' Cases are (quantity + free) / noofcase. With 25, 5 and 12 that is 2.5,
                        ' printed as "2.5". With Actualcases on, Int takes the whole cases, giving
                        ' 2. TotalCases adds the same figure, so the totals line matches the rows.
                        If Mytable900.Fields("cases").Value = (True) Then
                            Count1 = Count1 + 1
                            PColPos(Count1) = Mytable900.Fields("casescol").Value
                            If Mytable900.Fields("Actualcases").Value = (False) Then
                                DiscRS_Renamed.Value = LTrim(RTrim(Str(CDbl((Format((RepoParameter.Fields("quantity").Value + RepoParameter.Fields("free").Value) / (PInPack), "########0.00"))))))
                            Else
                                DiscRS_Renamed.Value = LTrim(RTrim(Str(CDbl((Format(Int((RepoParameter.Fields("quantity").Value + RepoParameter.Fields("free").Value) / (PInPack)), "########0.00"))))))
                            End If
                            PColName(Count1) = DiscRS_Renamed.Value
                            If Mytable900.Fields("Actualcases").Value = (False) Then
                                TotalCases = TotalCases + (RepoParameter.Fields("quantity").Value + RepoParameter.Fields("free").Value) / (PInPack)
                            Else
                                TotalCases = TotalCases + Int((RepoParameter.Fields("quantity").Value + RepoParameter.Fields("free").Value) / (PInPack))
                            End If
                        End If

                        ' The batch text is cut to batchprintsize and left-aligned in that width.
                        If Mytable900.Fields("batch").Value = (True) Then
                            Count1 = Count1 + 1
                            PColPos(Count1) = Mytable900.Fields("batchcol").Value
                            BatchProdLen = Mytable900.Fields("batchprintsize").Value
                            PColName(Count1) = AlignLeft(Mid(PBatchNo, 1, BatchProdLen), BatchProdLen)
                        End If

                        ' Modes 1 and 3 print quantity and free together in one cell. For example,
                        ' quantity 24 and free 4 give "24+4", right-aligned in ten characters
                        ' before the alignment step below re-pads it.
                        If Mytable900.Fields("qtyfreelot").Value = 1 Or Mytable900.Fields("qtyfreelot").Value = 3 Then
                            PQty_Renamed.Value = RSet(LTrim(RTrim(Str(RepoParameter.Fields("quantity").Value))), Len(PQty_Renamed.Value))
                            If Mytable900.Fields("qty").Value = (True) Then
                                Count1 = Count1 + 1
                                PColPos(Count1) = Mytable900.Fields("qtycol").Value
                            End If
                            TotalQty = TotalQty + RepoParameter.Fields("quantity").Value
                            ' The free quantity is joined to the cell whenever it is non-zero. It
                            ' is added to TotalFree only when the free column is switched on.
                            If Not RepoParameter.Fields("free").Value = 0 Then
                                PQty_Renamed.Value = RSet(LTrim(PQty_Renamed.Value) & "+" & LTrim(RTrim(Str(RepoParameter.Fields("free").Value))), Len(PQty_Renamed.Value))
                                If Mytable900.Fields("free").Value = (True) Then
                                    TotalFree = TotalFree + RepoParameter.Fields("free").Value
                                End If
                            End If
                            If Mytable900.Fields("qtyfreelot").Value = 3 Then
                                PQty_Renamed.Value = RSet(LTrim(PQty_Renamed.Value) & LTrim(RTrim(ByhText)), Len(PQty_Renamed.Value))
                            End If
                            'Code Change 25.11.2003
                            PName = " " + S2
                            ' With qtywithpack on, a space and the unit subheading are appended,
                            ' so "24+4" becomes "24+4 TAB", subject to the ten-character width.
                            If Mytable900.Fields("qtywithpack").Value = True Then
                                If (Mytable900.Fields("qtyfreelot").Value = 5) Then
                                    PQty_Renamed.Value = RetPackVal(RepoParameter.Fields("quantity").Value, RepoParameter.Fields("freequantity").Value, S2, Umalign)
                                Else
                                    PQty_Renamed.Value = LTrim(RTrim(PQty_Renamed.Value)) & PName
                                End If
                            End If

                            ' qtyalign L left-aligns the cell, C centres it through AlignCentre,
                            ' and any other value right-aligns it.
                            If UCase(LTrim(RTrim(Mytable900.Fields("qtyalign").Value))) = "L" Then
                                PQty_Renamed.Value = LSet(LTrim(RTrim(PQty_Renamed.Value)), Len(PQty_Renamed.Value))

                            Else
                                If UCase(LTrim(RTrim(Mytable900.Fields("qtyalign").Value))) = "C" Then

                                    PQty_Renamed.Value = AlignCentre(LTrim(RTrim(PQty_Renamed.Value)), Len(PQty_Renamed.Value)) ' Align Centre Text
                                Else

                                    PQty_Renamed.Value = RSet(LTrim(RTrim(PQty_Renamed.Value)), Len(PQty_Renamed.Value)) ' Right set text
                                End If
                            End If

                            PColName(Count1) = PQty_Renamed.Value
                        ElseIf Mytable900.Fields("qtyfreelot").Value = 2 Then
                            DiscRS_Renamed.Value = ""
                            DiscRS_Renamed.Value = RSet(LTrim(RTrim(Str(RepoParameter.Fields("quantity").Value))), Len(DiscRS_Renamed.Value))
                            If Mytable900.Fields("qty").Value = (True) Then
                                Count1 = Count1 + 1
                                PColPos(Count1) = Mytable900.Fields("qtycol").Value
                                If UCase(LTrim(RTrim(Mytable900.Fields("qtyalign").Value))) = "L" Then
                                    DiscRS_Renamed.Value = LSet(LTrim(RTrim(DiscRS_Renamed.Value)), Len(DiscRS_Renamed.Value))
                                ElseIf UCase(LTrim(RTrim(Mytable900.Fields("qtyalign").Value))) = "C" Then
                                    DiscRS_Renamed.Value = AlignCentre(LTrim(RTrim(DiscRS_Renamed.Value)), Len(DiscRS_Renamed.Value))
                                Else
                                    DiscRS_Renamed.Value = RSet(LTrim(RTrim(DiscRS_Renamed.Value)), Len(DiscRS_Renamed.Value))
                                End If
                                PColName(Count1) = DiscRS_Renamed.Value
                            End If
                            TotalQty = TotalQty + RepoParameter.Fields("quantity").Value
                            If Mytable900.Fields("free").Value = (True) Then
                                Count1 = Count1 + 1
                                PColPos(Count1) = Mytable900.Fields("freecol").Value
                                DiscRS_Renamed.Value = ""
                                DiscRS_Renamed.Value = RSet(LTrim(RTrim(Str(RepoParameter.Fields("free").Value))), Len(DiscRS_Renamed.Value))
                                TotalFree = TotalFree + RepoParameter.Fields("free").Value
                                If UCase(LTrim(RTrim(Mytable900.Fields("qtyalign").Value))) = "L" Then
                                    DiscRS_Renamed.Value = LSet(LTrim(RTrim(DiscRS_Renamed.Value)), Len(DiscRS_Renamed.Value))
                                ElseIf UCase(LTrim(RTrim(Mytable900.Fields("qtyalign").Value))) = "C" Then
                                    DiscRS_Renamed.Value = AlignCentre(LTrim(RTrim(DiscRS_Renamed.Value)), Len(DiscRS_Renamed.Value))
                                Else
                                    DiscRS_Renamed.Value = RSet(LTrim(RTrim(DiscRS_Renamed.Value)), Len(DiscRS_Renamed.Value))
                                End If
                                PColName(Count1) = DiscRS_Renamed.Value
                            End If
                        End If
                        ' When disalprint is off, a non-zero discount percent prints as "##0.00",
                        ' so 7.5 becomes "7.50". When it is zero, the configured text
                        ' (flatrateprint or netdiscvalue, chosen by the flat-rate settings) is
                        ' printed if it is non-blank, and "0.00" otherwise.
                        If Mytable900.Fields("discountrate").Value = (True) Then
                            If Mytable900.Fields("disalprint").Value = (False) Then
                                If Not RepoParameter.Fields("discountper").Value = 0 Then
                                    DRate_Renamed.Value = RSet(Format(Val(RepoParameter.Fields("discountper").Value), "##0.00"), Len(DRate_Renamed.Value))
                                Else
                                    If Mytable900.Fields("flatrate").Value = (True) Then
                                        If FlgFlatDisc = 1 Then
                                            If Not Len(LTrim(RTrim(Mytable900.Fields("flatrateprint").Value))) = (0) Then
                                                DRate_Renamed.Value = RSet(RTrim(Mytable900.Fields("flatrateprint").Value), Len(DRate_Renamed.Value))
                                            Else
                                                DRate_Renamed.Value = RSet(Format(Val(RepoParameter.Fields("discountper").Value), "##0.00"), Len(DRate_Renamed.Value))
                                            End If
                                        ElseIf FlgFlatDisc = 2 Then
                                            If Not Len(LTrim(RTrim(Mytable900.Fields("netdiscvalue").Value))) = (0) Then
                                                DRate_Renamed.Value = RSet(RTrim(Mytable900.Fields("netdiscvalue").Value), Len(DRate_Renamed.Value))
                                            Else
                                                DRate_Renamed.Value = RSet(Format(Val(RepoParameter.Fields("discountper").Value), "##0.00"), Len(DRate_Renamed.Value))
                                            End If
                                        Else
                                            If Not Len(LTrim(RTrim(Mytable900.Fields("netdiscvalue").Value))) = (0) Then
                                                DRate_Renamed.Value = RSet(RTrim(Mytable900.Fields("netdiscvalue").Value), Len(DRate_Renamed.Value))
                                            Else
                                                DRate_Renamed.Value = RSet(Format(Val(RepoParameter.Fields("discountper").Value), "##0.00"), Len(DRate_Renamed.Value))
                                            End If
                                        End If
                                    Else
                                        If Not Len(LTrim(RTrim(Mytable900.Fields("netdiscvalue").Value))) = (0) Then
                                            DRate_Renamed.Value = RSet(RTrim(Mytable900.Fields("netdiscvalue").Value), Len(DRate_Renamed.Value))
                                        Else
                                            DRate_Renamed.Value = RSet(Format(Val(RepoParameter.Fields("discountper").Value), "##0.00"), Len(DRate_Renamed.Value))
                                        End If
                                    End If
                                End If
                            Else
                                ' With disalprint on, the sign is shown explicitly: 7.5 prints as
                                ' "-7.50", and -2 is multiplied by -1 and prints as "+2.00". A
                                ' zero percent falls back to the same configured-text rules as
                                ' above.
                                If RepoParameter.Fields("discountper").Value > 0 Then
                                    DRate_Renamed.Value = RSet(Format(Val(RepoParameter.Fields("discountper").Value), "-#0.00"), Len(DRate_Renamed.Value))
                                ElseIf RepoParameter.Fields("discountper").Value < 0 Then
                                    DRate_Renamed.Value = RSet(Format(Val(RepoParameter.Fields("discountper").Value * -1), "+#0.00"), Len(DRate_Renamed.Value))
                                Else
                                    If Mytable900.Fields("flatrate").Value = (True) Then
                                        If FlgFlatDisc = 1 Then
                                            If Not Len(LTrim(RTrim(Mytable900.Fields("flatrateprint").Value))) = (0) Then
                                                DRate_Renamed.Value = RSet(RTrim(Mytable900.Fields("flatrateprint").Value), Len(DRate_Renamed.Value))
                                            Else
                                                DRate_Renamed.Value = RSet(Format(Val(RepoParameter.Fields("discountper").Value), "##0.00"), Len(DRate_Renamed.Value))
                                            End If
                                        Else
                                            If Not Len(LTrim(RTrim(Mytable900.Fields("netdiscvalue").Value))) = (0) Then
                                                DRate_Renamed.Value = RSet(RTrim(Mytable900.Fields("netdiscvalue").Value), Len(DRate_Renamed.Value))
                                            Else
                                                DRate_Renamed.Value = RSet(Format(Val(RepoParameter.Fields("discountper").Value), "##0.00"), Len(DRate_Renamed.Value))
                                            End If
                                        End If
                                    Else
                                        If Not Len(LTrim(RTrim(Mytable900.Fields("netdiscvalue").Value))) = (0) Then
                                            DRate_Renamed.Value = RSet(RTrim(Mytable900.Fields("netdiscvalue").Value), Len(DRate_Renamed.Value))
                                        Else
                                            DRate_Renamed.Value = RSet(Format(Val(RepoParameter.Fields("discountper").Value), "##0.00"), Len(DRate_Renamed.Value))
                                        End If
                                    End If
                                End If
                            End If

                            ' The discount cell is added after the sign handling, so exactly one
                            ' cell is added whichever branch produced the text.
                            Count1 = Count1 + 1
                            PColPos(Count1) = Mytable900.Fields("discountratecol").Value
                            PColName(Count1) = DRate_Renamed.Value
                        End If
                        'Code Added on 2-August-2012
                        TaxCode = LTrim(RTrim(RepoParameter.Fields("taxper").Value))
                        If DbStatic.State = 1 Then DbStatic.Close()
                        DbStatic.Open("select * from taxplan where taxname='" & Replace(TaxCode, "'", "''") & "'", GlobalConnection, 3)
                        If DbStatic.RecordCount > 0 Then
                            If Not IsDBNull(DbStatic.Fields("printname").Value) Then
                                TaxPrintText = LTrim(RTrim(DbStatic.Fields("printname").Value)) 'Global Save Tax Print Name
                            Else
                                TaxPrintText = LTrim(RTrim(RepoParameter.Fields("taxper").Value)) 'Global Save Tax Print Name
                            End If
                        Else
                            TaxPrintText = LTrim(RTrim(RepoParameter.Fields("taxper").Value)) 'Global Save Tax Print Name
                        End If
                        If Mytable900.Fields("taxrate").Value = (True) Then
                            Count1 = Count1 + 1
                            PColPos(Count1) = Mytable900.Fields("taxratecol").Value
                            ' taxprintsize chooses the buffer width: 5 or less uses five
                            ' characters, 6 uses six, 7 uses seven, and larger values use nine.
                            ' For sizes 7 and up the cell is trimmed after alignment, so only
                            ' sizes up to 6 keep the alignment padding.
                            If Mytable900.Fields("taxprintsize").Value <= 5 Then
                                DiscRS_Renamed.Value = LTrim(RTrim(TaxPrintText))
                                If UCase(Mytable900.Fields("taxalign").Value) = "L" Then
                                    DiscRS_Renamed.Value = LSet(LTrim(RTrim(DiscRS_Renamed.Value)), Len(DiscRS_Renamed.Value))
                                ElseIf UCase(Mytable900.Fields("taxalign").Value) = "R" Then
                                    DiscRS_Renamed.Value = RSet(LTrim(RTrim(DiscRS_Renamed.Value)), Len(DiscRS_Renamed.Value))
                                ElseIf UCase(Mytable900.Fields("taxalign").Value) = "C" Then
                                    DiscRS_Renamed.Value = AlignCentre(DiscRS_Renamed.Value, Len(DiscRS_Renamed.Value))
                                End If
                                PColName(Count1) = DiscRS_Renamed.Value
                            ElseIf Mytable900.Fields("taxprintsize").Value = 6 Then
                                DRate_Renamed.Value = TaxPrintText
                                If UCase(Mytable900.Fields("taxalign").Value) = "L" Then
                                    DRate_Renamed.Value = LSet(LTrim(RTrim(DRate_Renamed.Value)), Len(DRate_Renamed.Value))
                                ElseIf UCase(Mytable900.Fields("taxalign").Value) = "R" Then
                                    DRate_Renamed.Value = RSet(LTrim(RTrim(DRate_Renamed.Value)), Len(DRate_Renamed.Value))
                                ElseIf UCase(Mytable900.Fields("taxalign").Value) = "C" Then
                                    DRate_Renamed.Value = AlignCentre(DRate_Renamed.Value, Len(DRate_Renamed.Value))
                                End If
                                PColName(Count1) = DRate_Renamed.Value
                            ElseIf Mytable900.Fields("taxprintsize").Value = 7 Then
                                RQty_Renamed.Value = TaxPrintText
                                If UCase(Mytable900.Fields("taxalign").Value) = "L" Then
                                    RQty_Renamed.Value = LSet(LTrim(RTrim(RQty_Renamed.Value)), Len(RQty_Renamed.Value))
                                ElseIf UCase(Mytable900.Fields("taxalign").Value) = "R" Then
                                    RQty_Renamed.Value = RSet(LTrim(RTrim(RQty_Renamed.Value)), Len(RQty_Renamed.Value))
                                ElseIf UCase(Mytable900.Fields("taxalign").Value) = "C" Then
                                    RQty_Renamed.Value = AlignCentre(RQty_Renamed.Value, Len(RQty_Renamed.Value))
                                End If
                                PColName(Count1) = LTrim(RTrim(RQty_Renamed.Value))
                            Else
                                SQty_Renamed.Value = TaxPrintText
                                If UCase(Mytable900.Fields("taxalign").Value) = "L" Then
                                    SQty_Renamed.Value = LSet(LTrim(RTrim(SQty_Renamed.Value)), Len(SQty_Renamed.Value))
                                ElseIf UCase(Mytable900.Fields("taxalign").Value) = "R" Then
                                    SQty_Renamed.Value = RSet(LTrim(RTrim(SQty_Renamed.Value)), Len(SQty_Renamed.Value))
                                ElseIf UCase(Mytable900.Fields("taxalign").Value) = "C" Then
                                    SQty_Renamed.Value = AlignCentre(SQty_Renamed.Value, Len(SQty_Renamed.Value))
                                End If
                                PColName(Count1) = LTrim(RTrim(SQty_Renamed.Value))
                            End If
                        End If

                        ' Code Added on 09-May-2013 for Decimal Qty Rate...
                        If Mytable900.Fields("actualratescheme").Value > 0 Then
                            RQty_Renamed.Value = RSet(DecimalUpto24Num(LTrim(RTrim(Str(RepoParameter.Fields("rate").Value)))), Len(RQty_Renamed.Value))
                        Else
                            If RepoParameter.Fields("orgrate").Value <> 0 Then
                                RQty_Renamed.Value = RSet(DecimalUpto24Num(LTrim(RTrim(Str(RepoParameter.Fields("orgrate").Value)))), Len(RQty_Renamed.Value))
                            Else
                                RQty_Renamed.Value = RSet(DecimalUpto24Num(LTrim(RTrim(Str(RepoParameter.Fields("rate").Value)))), Len(RQty_Renamed.Value))
                            End If
                        End If
                        ' Code End

                        If Mytable900.Fields("salerate").Value = (True) Then
                            Count1 = Count1 + 1
                            PColPos(Count1) = Mytable900.Fields("saleratecol").Value
                            PColName(Count1) = RQty_Renamed.Value
                        End If
                        ' Calculating Net Sale Value
                        ' Code Added on 25-Sep-2012
                        If Mytable900.Fields("netsalerate").Value = (True) Then

                            ' Open Stock Table
                            If dbStock.State = 1 Then dbStock.Close()
                            dbStock.Open("select stock.* from stock where pno1 = " & LTrim(Str(RepoParameter.Fields("pno1").Value)) & " and batchno = '" & Replace(LTrim(RTrim(RepoParameter.Fields("batchno").Value)), "'", "''") & "'", GlobalConnection, 3)
                            ' Net unit rate is (rate × quantity + tax − discount) / (quantity +
                            ' free quantity). With rate 10, quantity 20, free 5, percent 10,
                            ' discountrs 0 and tax 9: amount 200, discount 20.00, and (200 + 9 −
                            ' 20) / 25 = 7.56.
                            NetSaleVal = 0
                            ' * All Calculation change in Minus from Plus Sign on 05-Jul-2007
                            PRate = RepoParameter.Fields("rate").Value
                            PQty = RepoParameter.Fields("quantity").Value
                            PFQty = RepoParameter.Fields("freequantity").Value
                            PQty = PQty
                            PAmt = PRate * PQty
                            PDis = RepoParameter.Fields("discountper").Value
                            PDR = RepoParameter.Fields("discount").Value
                            PDRs = 0
                            ' When a discount percent is set, the rupee discount is the percent of
                            ' the amount rounded to two places, plus discountrs. When it is zero,
                            ' the stored discount field is used as it is.
                            If Not PDis = 0 Then
                                PDRs = Format(((PAmt * PDis) / 100), "########0.00")
                                PDRs = Format(PDRs + RepoParameter.Fields("discountrs").Value, "#######0.00")
                            Else
                                PDRs = 0
                                PDRs = PDR
                            End If

                            TaxBack = 0
                            TaxBack = RepoParameter.Fields("tax").Value
                            NetSaleVal = ((PAmt + TaxBack) - (PDRs)) / (PQty + PFQty)
                            NetUnitRate = NetSaleVal
                            NetUnitRate = Val(NetUnitRate)
                            RQty_Renamed.Value = RSet(DecimalUpto24Num(NetUnitRate), Len(RQty_Renamed.Value))
                            Count1 = Count1 + 1
                            PColPos(Count1) = Mytable900.Fields("netsaleratecol").Value
                            PColName(Count1) = RQty_Renamed.Value
                        End If


                        If Mytable900.Fields("netsaleamount").Value = (True) Then

                            ' Code Added on 25-Sep-2012
                            ' Open Stock Table
                            If dbStock.State = 1 Then dbStock.Close()
                            dbStock.Open("select stock.* from stock where pno1 = " & LTrim(Str(RepoParameter.Fields("pno1").Value)) & " and batchno = '" & Replace(LTrim(RTrim(RepoParameter.Fields("batchno").Value)), "'", "''") & "'", GlobalConnection, 3)
                            ' * All Calculation change in Minus from Plus Sign on 05-Jul-2007
                            PRate = RepoParameter.Fields("rate").Value
                            PQty = RepoParameter.Fields("quantity").Value
                            PFQty = RepoParameter.Fields("freequantity").Value
                            PQty = PQty
                            PAmt = PRate * PQty
                            PDis = RepoParameter.Fields("discountper").Value
                            PDR = RepoParameter.Fields("discount").Value
                            PDRs = 0
                            TotalEffRate = 0
                            If Not PDis = 0 Then
                                PDRs = Format(((PAmt * PDis) / 100), "########0.00")
                                PDRs = Format(PDRs + RepoParameter.Fields("discountrs").Value, "#######0.00")
                            Else
                                PDRs = 0
                                PDRs = PDR
                            End If

                            TaxBack = 0
                            TaxBack = RepoParameter.Fields("tax").Value
                            ' The net sale amount uses the same unit rate as the net rate column.
                            ' In the example above, 25 × 7.56 gives "189.00".
                            TotalEffRate = ((PAmt + TaxBack) - (PDRs)) / (PQty + PFQty)
                            NetUnitRate = TotalEffRate
                            NetUnitRate = Val(NetUnitRate)
                            SQty_Renamed.Value = RSet(Format(Val((PQty + PFQty) * NetUnitRate), "########0.00"), Len(SQty_Renamed.Value))

                            Count1 = Count1 + 1
                            PColPos(Count1) = Mytable900.Fields("netsaleamountcol").Value
                            PColName(Count1) = SQty_Renamed.Value
                        End If
                        ' TotSale adds the row's net amount, rounded to two places, from the
                        ' quantities and unit rate worked out in the net-sale blocks above.
                        TotSale = TotSale + CDbl(Format(CDbl((PQty + PFQty) * NetUnitRate), "########0.00"))
                        ' The stored amount, formatted to two places, is the value of the amount
                        ' column.
                        SQty_Renamed.Value = RSet(Format(Val(RepoParameter.Fields("amount").Value), "########0.00"), Len(SQty_Renamed.Value))
                        If Mytable900.Fields("amountrate").Value = (True) Then
                            Count1 = Count1 + 1
                            PColPos(Count1) = Mytable900.Fields("amountratecol").Value
                            PColName(Count1) = SQty_Renamed.Value
                        End If
                        ' Code Added on 16-April-2011 for CUMULATIVE Total...
                        CumTotal = CumTotal + RepoParameter.Fields("amount").Value
                        ' Total follows the pagetotal mode: 1 adds the amount, 2 the net sale
                        ' amount and 3 the amount less discount. It is never reset between pages,
                        ' so each carried figure is the running total up to that row. For example,
                        ' amounts 100 and 250 carry 350.00.
                        If Mytable900.Fields("pagetotal").Value = 1 Then
                            Total = Total + RepoParameter.Fields("amount").Value
                        Else
                            If Mytable900.Fields("pagetotal").Value = 2 Then
                                Total = Total + Format(CDbl((PQty + PFQty) * NetUnitRate), "########0.00")
                            Else
                                If Mytable900.Fields("pagetotal").Value = 3 Then
                                    Total = Total + Format(RepoParameter.Fields("amount").Value - RepoParameter.Fields("discount").Value, "########0.00")
                                End If
                            End If
                        End If
                        ' The short column shows the amount less discount. For example, 250 less
                        ' 12.5 prints "237.50".
                        If Mytable900.Fields("short").Value = (True) Then
                            SQty_Renamed.Value = RSet(Format(Val(CStr(RepoParameter.Fields("amount").Value - RepoParameter.Fields("discount").Value)), "########0.00"), Len(SQty_Renamed.Value))
                            Count1 = Count1 + 1
                            PColPos(Count1) = Mytable900.Fields("shortcol").Value
                            PColName(Count1) = SQty_Renamed.Value
                        End If
                        ' The discount and tax amount cells reuse the seven-character buffer with
                        ' the format "####0.00".
                        If Mytable900.Fields("discountamount").Value = (True) Then
                            RQty_Renamed.Value = RSet(Format(RepoParameter.Fields("discount").Value, "####0.00"), Len(RQty_Renamed.Value))
                            Count1 = Count1 + 1
                            PColPos(Count1) = Mytable900.Fields("discountamountcol").Value
                            PColName(Count1) = RQty_Renamed.Value
                        End If
                        If Mytable900.Fields("taxamount").Value = (True) Then
                            RQty_Renamed.Value = RSet(Format(RepoParameter.Fields("tax").Value, "####0.00"), Len(RQty_Renamed.Value))
                            Count1 = Count1 + 1
                            PColPos(Count1) = Mytable900.Fields("taxamountcol").Value
                            PColName(Count1) = RQty_Renamed.Value
                        End If


                        ' Prod is the product's pno1 as trimmed text, for the product code column.
                        Prod = LTrim(RTrim(Str(RepoParameter.Fields("pno1").Value)))

                        ' The product code cell uses the same width rules as the tax cell: 5 or
                        ' less, 6, 7, or larger, with larger widths trimmed after alignment.
                        If Mytable900.Fields("productcode").Value = (True) Then
                            Count1 = Count1 + 1
                            PColPos(Count1) = Mytable900.Fields("ProductCodecol").Value
                            If Mytable900.Fields("ProductCodeprintsize").Value <= 5 Then
                                DiscRS_Renamed.Value = LTrim(RTrim(Prod))
                                If UCase(Mytable900.Fields("ProductCodealign").Value) = "L" Then
                                    DiscRS_Renamed.Value = LSet(LTrim(RTrim(DiscRS_Renamed.Value)), Len(DiscRS_Renamed.Value))
                                ElseIf UCase(Mytable900.Fields("ProductCodealign").Value) = "R" Then
                                    DiscRS_Renamed.Value = RSet(LTrim(RTrim(DiscRS_Renamed.Value)), Len(DiscRS_Renamed.Value))
                                ElseIf UCase(Mytable900.Fields("ProductCodealign").Value) = "C" Then
                                    DiscRS_Renamed.Value = AlignCentre(DiscRS_Renamed.Value, Len(DiscRS_Renamed.Value))
                                End If
                                PColName(Count1) = DiscRS_Renamed.Value
                            ElseIf Mytable900.Fields("ProductCodeprintsize").Value = 6 Then
                                DRate_Renamed.Value = Prod
                                If UCase(Mytable900.Fields("ProductCodealign").Value) = "L" Then
                                    DRate_Renamed.Value = LSet(LTrim(RTrim(DRate_Renamed.Value)), Len(DRate_Renamed.Value))
                                ElseIf UCase(Mytable900.Fields("ProductCodealign").Value) = "R" Then
                                    DRate_Renamed.Value = RSet(LTrim(RTrim(DRate_Renamed.Value)), Len(DRate_Renamed.Value))
                                ElseIf UCase(Mytable900.Fields("ProductCodealign").Value) = "C" Then
                                    DRate_Renamed.Value = AlignCentre(DRate_Renamed.Value, Len(DRate_Renamed.Value))
                                End If
                                PColName(Count1) = DRate_Renamed.Value
                            ElseIf Mytable900.Fields("ProductCodeprintsize").Value = 7 Then
                                RQty_Renamed.Value = Prod
                                If UCase(Mytable900.Fields("ProductCodealign").Value) = "L" Then
                                    RQty_Renamed.Value = LSet(LTrim(RTrim(RQty_Renamed.Value)), Len(RQty_Renamed.Value))
                                ElseIf UCase(Mytable900.Fields("ProductCodealign").Value) = "R" Then
                                    RQty_Renamed.Value = RSet(LTrim(RTrim(RQty_Renamed.Value)), Len(RQty_Renamed.Value))
                                ElseIf UCase(Mytable900.Fields("ProductCodealign").Value) = "C" Then
                                    RQty_Renamed.Value = AlignCentre(RQty_Renamed.Value, Len(RQty_Renamed.Value))
                                End If
                                PColName(Count1) = LTrim(RTrim(RQty_Renamed.Value))
                            Else
                                SQty_Renamed.Value = Prod
                                If UCase(Mytable900.Fields("ProductCodealign").Value) = "L" Then
                                    SQty_Renamed.Value = LSet(LTrim(RTrim(SQty_Renamed.Value)), Len(SQty_Renamed.Value))
                                ElseIf UCase(Mytable900.Fields("ProductCodealign").Value) = "R" Then
                                    SQty_Renamed.Value = RSet(LTrim(RTrim(SQty_Renamed.Value)), Len(SQty_Renamed.Value))
                                ElseIf UCase(Mytable900.Fields("ProductCodealign").Value) = "C" Then
                                    SQty_Renamed.Value = AlignCentre(SQty_Renamed.Value, Len(SQty_Renamed.Value))
                                End If
                                PColName(Count1) = LTrim(RTrim(SQty_Renamed.Value))
                            End If
                        End If

                        ' DiscRSVal is 0 at this point, so the rupee-discount cell shows 0.00 in
                        ' the width chosen by DiscountRsprintsize.
                        DiscRSVal = 0

                        If Mytable900.Fields("DiscountRs").Value = (True) Then
                            DiscRS_Renamed.Value = " "
                            DRate_Renamed.Value = " "
                            RQty_Renamed.Value = " "
                            Count1 = Count1 + 1
                            PColPos(Count1) = Mytable900.Fields("DiscountRscol").Value
                            If Mytable900.Fields("DiscountRsprintsize").Value <= 5 Then
                                DiscRS_Renamed.Value = LTrim(RTrim(DiscRSVal))
                                DiscRS_Renamed.Value = RSet(Format(Val(DiscRS_Renamed.Value), "#0.00"), Len(DiscRS_Renamed.Value))
                                PColName(Count1) = DiscRS_Renamed.Value
                            ElseIf Mytable900.Fields("DiscountRsprintsize").Value = 6 Then
                                DRate_Renamed.Value = DiscRSVal
                                DRate_Renamed.Value = RSet(Format(Val(DRate_Renamed.Value), "##0.00"), Len(DRate_Renamed.Value))
                                PColName(Count1) = DRate_Renamed.Value
                            ElseIf Mytable900.Fields("DiscountRsprintsize").Value = 7 Then
                                RQty_Renamed.Value = DiscRSVal
                                RQty_Renamed.Value = RSet(Format(Val(RQty_Renamed.Value), "###0.00"), Len(RQty_Renamed.Value))
                                PColName(Count1) = RQty_Renamed.Value
                            Else
                                SQty_Renamed.Value = DiscRSVal
                                SQty_Renamed.Value = RSet(Format(Val(SQty_Renamed.Value), "######0.00"), Len(SQty_Renamed.Value))
                                PColName(Count1) = SQty_Renamed.Value
                            End If
                        End If

                        ' Extra product columns are added only when the two layout tables hold the
                        ' same record name, compared trimmed and in upper case. A mismatch jumps
                        ' past both calls.
                        If Mytable901.RecordCount > 0 Then
                            Tmp = ""
                            Tmp = UCase(LTrim(RTrim(Mytable901.Fields("recordname").Value)))
                            If Not UCase(LTrim(RTrim(Mytable900.Fields("recordname").Value))) = Tmp Then GoTo NoPriRecProduct
                            'Code Added 20Feb2003
                            If Mytable901.Fields("UnitName").Value = True Then Call Invoice4444ProductAdd(RepoParameter, PColPos, PColName, Count1, "UNITNAME", "")
                            If Mytable901.Fields("PieceQty").Value = True Then Call Invoice4444ProductAdd(RepoParameter, PColPos, PColName, Count1, "PIECEQTY", "") 'Code Added on 06-feb-2003

NoPriRecProduct: 'In Addition Label For Goto

                        End If
                        ' The row cells are ordered by column position. For positions 30, 10 and
                        ' 20, the second entry swaps with the first (10, 30, 20), then the third
                        ' swaps with the second (10, 20, 30). The names move with their positions.
                        For K = 1 To Count1 Step 1
                            For kk = 1 To K - 1 Step 1
                                If PColPos(K) < PColPos(kk) Then
                                    Sno = PColPos(K)
                                    PColPos(K) = PColPos(kk)
                                    PColPos(kk) = Sno
                                    Tmps = PColName(K)
                                    PColName(K) = PColName(kk)
                                    PColName(kk) = Tmps
                                End If
                            Next kk
                        Next K
                        ' PrintStyle is called before every printed row and before the blank and
                        ' totals lines.
                        Call PrintStyle()
                        ' Heading columns are walked left to right, and each prints the first row
                        ' cell whose position matches exactly. A cell at a position not in
                        ' ProdHead is never printed.
                        For kk = 1 To PColCount
                            For K = 1 To Count1 Step 1
                                If ProdHead(kk) = PColPos(K) Then
                                    If Mytable900.Fields("hline").Value = (False) Then
                                        Print(1, TAB(ProdHead(kk)), PColName(K))
                                    Else
                                        Print(1, TAB(ProdHead(kk)), "|" & PColName(K))
                                    End If
                                    ' Newpos tracks the column just past the last printed cell,
                                    ' where the closing bar goes when hline is on.
                                    Newpos = ProdHead(kk) + Len(PColName(K)) + 1
                                    Exit For
                                End If
                            Next K
                        Next kk
                        If Mytable900.Fields("hline").Value = (False) Then
                        Else

                            Print(1, TAB(Newpos), "|")

                        End If

                        ' The row is counted both in the document row count, which drives serial
                        ' numbers and rule spacing, and in the page line count.
                        DocRowCount = DocRowCount + 1
                        FileHead = FileHead + 1
                        ' In ESC/P terms, ESC ! 0 resets the print mode and ESC - 0 turns
                        ' underline off, so each row ends in plain mode.
                        Print(1, Chr(27) & "!" & Chr(0) & Chr(27) & "-0")
                        ' A dashed rule of prodlinesize characters follows every vlinesize-th row.
                        ' With a size of 5, it comes after rows 5, 10, 15 and so on, and each rule
                        ' counts as a page line.
                        If Mytable900.Fields("vline").Value = (True) Then
                            If CDbl(DocRowCount) Mod Mytable900.Fields("vlinesize").Value = 0 Then
                                PrintLine(1, TAB(1), StrDup(Mytable900.Fields("prodlinesize").Value, "-"))
                                FileHead = FileHead + 1
                            End If
                        End If

                        ' CarriedTotal is copied after MoveNext, so it already includes the row
                        ' just printed when a page break follows.
                        RepoParameter.MoveNext()
                        CarriedTotal = Total
                        PullCase = 0
                        If Mytable900.Fields("pagewithoutheader").Value = 0 Then
                            ' A page ends when FileHead + footersize + 1 reaches
                            ' PageTotal. Example: page length 36 and footer 8 end the page when
                            ' FileHead reaches 27. FileHead goes back to 0 on each new page, so each
                            ' page breaks at the same count.
                            If ((FileHead + Mytable900.Fields("footersize").Value + 1) >= PageTotal) And PageTotal > 0 Then
                                If Mytable900.Fields("pagetotal").Value > 0 Then
                                    If Mytable900.Fields("pagetotal").Value = 1 Then
                                        ColNo = Mytable900.Fields("amountratecol").Value
                                    Else
                                        If Mytable900.Fields("pagetotal").Value = 2 Then
                                            ColNo = Mytable900.Fields("netsaleamountcol").Value
                                        Else
                                            If Mytable900.Fields("pagetotal").Value = 3 Then
                                                ColNo = Mytable900.Fields("shortagecol").Value
                                            Else
                                                ColNo = 60
                                            End If
                                        End If
                                    End If
                                    ' The carried-forward figure is the running Total, e.g.
                                    ' "350.00" right-aligned in nine characters.
                                    SQty_Renamed.Value = RSet(Format(Val(Str(Total)), "########0.00"), Len(SQty_Renamed.Value))
                                    If Mytable900.Fields("PageBreakline").Value = 2 Then
                                        G = "-"
                                        If Len(RTrim(Mytable900.Fields("PageBreaklineChar").Value)) > 0 Then G = Mytable900.Fields("PageBreaklineChar").Value
                                        ' The rule is 79 copies of the first character of
                                        ' PageBreaklineChar, or of "-" when that field is blank.
                                        ' With PageBreakline 2 a rule is drawn both above and
                                        ' below the c/f line.
                                        PrintLine(1, TAB(1), Chr(27) & "!" & Chr(0) & StrDup(79, Chr(Asc(G))))
                                    End If

                                    Call PrintStyle()

                                    If Mytable900.Fields("PageBreakStyle").Value = 2 Then Print(1, "Cont.. on Page " & PrintRecCount + 1)
                                    If Len(RTrim(Mytable900.Fields("PageC_FText").Value)) > 0 Then
                                        PageDesc = Mytable900.Fields("PageC_FText").Value
                                    Else
                                        PageDesc = "Total c/f :"
                                    End If
                                    Print(1, TAB(ColNo - 20), (PageDesc))
                                    PrintLine(1, TAB(ColNo), SQty_Renamed.Value & Chr(27) & Chr(0))
                                End If
                                If Mytable900.Fields("PageBreakStyle").Value = 1 Then PrintLine(1, TAB(ColNo - 13), "Cont.. on Page " & PrintRecCount + 1)
                                If Mytable900.Fields("PageBreakline").Value = 1 Or Mytable900.Fields("PageBreakline").Value = 2 Then
                                    G = "-"
                                    If Len(RTrim(Mytable900.Fields("PageBreaklineChar").Value)) > 0 Then G = Mytable900.Fields("PageBreaklineChar").Value
                                    PrintLine(1, TAB(1), Chr(27) & "!" & Chr(0) & StrDup(79, Chr(Asc(G))))
                                End If
                                ' A full page skips the rest of the row loop and goes to the page
                                ' bottom, where the footer and next-page decision happen.
                                GoTo PageBottom
                            End If
                        Else 'For if page did not start with header
                            ' Pages without a header break when FileHead + 3 reaches
                            ' PageTotal. PullCase is set so the closing step does not print the
                            ' carried total again.
                            If ((FileHead + 3) >= PageTotal) And PageTotal > 0 Then
                                ' For example, with a page length of 36 this break fires when
                                ' FileHead reaches 33.
                                If Mytable900.Fields("pagetotal").Value > 0 Then
                                    If Mytable900.Fields("pagetotal").Value = 1 Then
                                        ColNo = Mytable900.Fields("amountratecol").Value
                                    Else
                                        If Mytable900.Fields("pagetotal").Value = 2 Then
                                            ColNo = Mytable900.Fields("netsaleamountcol").Value
                                        Else
                                            If Mytable900.Fields("pagetotal").Value = 3 Then
                                                ColNo = Mytable900.Fields("shortagecol").Value
                                            Else
                                                ColNo = 60
                                            End If
                                        End If
                                    End If

                                    SQty_Renamed.Value = RSet(Format(Val(Str(Total)), "########0.00"), Len(SQty_Renamed.Value))
                                    If Mytable900.Fields("PageBreakline").Value = 2 Then
                                        G = "-"
                                        If Len(RTrim(Mytable900.Fields("PageBreaklineChar").Value)) > 0 Then G = Mytable900.Fields("PageBreaklineChar").Value
                                        PrintLine(1, TAB(1), Chr(27) & "!" & Chr(0) & StrDup(79, Chr(Asc(G))))
                                    End If

                                    Call PrintStyle()

                                    If Mytable900.Fields("PageBreakStyle").Value = 2 Then Print(1, "Cont.. on Page " & PrintRecCount + 1)
                                    If Len(RTrim(Mytable900.Fields("PageC_FText").Value)) > 0 Then
                                        PageDesc = Mytable900.Fields("PageC_FText").Value
                                    Else
                                        PageDesc = "Total c/f :"
                                    End If
                                    Print(1, TAB(ColNo - 20), (PageDesc))
                                    PrintLine(1, TAB(ColNo), SQty_Renamed.Value & Chr(27) & Chr(0))
                                End If
                                If Mytable900.Fields("PageBreakStyle").Value = 1 Then PrintLine(1, TAB(ColNo - 13), "Cont.. on Page " & PrintRecCount + 1)
                                If Mytable900.Fields("PageBreakline").Value = 1 Or Mytable900.Fields("PageBreakline").Value = 2 Then
                                    G = "-"
                                    If Len(RTrim(Mytable900.Fields("PageBreaklineChar").Value)) > 0 Then G = Mytable900.Fields("PageBreaklineChar").Value
                                    PrintLine(1, TAB(1), Chr(27) & "!" & Chr(0) & StrDup(79, Chr(Asc(G))))
                                End If
                                ' PullCase marks that the last row handled ended the page. It is
                                ' reset for every row, so it stays 1 only when the break came on
                                ' the final row.
                                PullCase = 1
                                GoTo PageBottom
                            End If
                        End If
                        ' When the rows run out without a page break, the loop ends here and the
                        ' page is padded before the totals line.
                        If RepoParameter.EOF Then Exit Do
                    Loop
                    ' Blank rows fill the page up to the footer. For example, length 36, 20 lines
                    ' used and footer 8 give 36 − 29 = 7 blank rows. A result of 0 or less prints
                    ' none.
                    PageLeft = Mytable900.Fields("pagelength").Value - (CDbl(FileHead) + CDbl(Mytable900.Fields("footersize").Value) + 1)
                    For LineCnt = 1 To PageLeft Step 1
                        Call PrintStyle()
                        If Mytable900.Fields("hline").Value = (False) Then
                            PrintLine(1, " ")
                        Else
                            ' With hline on, blank rows repeat the vertical bars at the positions
                            ' of the last row's cells.
                            For kk = 1 To PColCount
                                For K = 1 To Count1 Step 1
                                    If ProdHead(kk) = PColPos(K) Then
                                        Print(1, TAB(ProdHead(kk)), "|")
                                        Newpos = ProdHead(kk) + Len(PColName(K)) + 1
                                        Exit For
                                    End If
                                Next K
                            Next kk

                        End If
                        If Mytable900.Fields("hline").Value = (False) Then
                        Else
                            Print(1, TAB(Newpos), "|")
                        End If
                        FileHead = FileHead + 1
                        Print(1, Chr(27) & "!" & Chr(0) & Chr(27) & "-0")
                    Next LineCnt
                    ' Chr(18) is DC2, which cancels condensed print on ESC/P printers.
                    Print(1, TAB(1), Chr(18))
                    Temppos = 0
                    ' The totals line is built like a row: entries with a column and text, sorted
                    ' by column and printed with TAB. The private mark is printed only when its
                    ' text is non-blank.
                    If Mytable900.Fields("privatemark").Value = (True) Then
                        If Len(LTrim(RTrim(Mytable900.Fields("privatemarkprint").Value))) > 0 Then
                            Temppos = Temppos + 1
                            PHColPos(Temppos) = Mytable900.Fields("privatemarkcol").Value
                            PHColName(Temppos) = Mytable900.Fields("privatemarkprint").Value
                        End If
                    End If

                    ' The item count comes from the header record's noitem field, after the
                    ' noofitemprint caption.
                    If Not IsDBNull(Mytable900.Fields("noofitemprint").Value) Then
                        Temppos = Temppos + 1
                        PHColPos(Temppos) = Mytable900.Fields("noofitemcol").Value
                        PHColName(Temppos) = Mytable900.Fields("noofitemprint").Value + " " + LTrim(Str(RepoCompany.Fields("noitem").Value))
                    End If

                    ' Total cases are placed under the cases column, right-aligned in five
                    ' characters.
                    If Mytable900.Fields("totalcases").Value = (True) Then
                        DiscRS_Renamed.Value = RSet(LTrim(RTrim(Str(TotalCases))), Len(DiscRS_Renamed.Value))
                        Temppos = Temppos + 1
                        PHColPos(Temppos) = Mytable900.Fields("casescol").Value
                        PHColName(Temppos) = DiscRS_Renamed.Value
                    End If
                    ' The quantity total sits under the quantity column and follows the same
                    ' qtyalign rule as the rows.
                    If Mytable900.Fields("totalqty").Value = (True) Then
                        PQty_Renamed.Value = RSet(LTrim(RTrim(Str(TotalQty))), Len(PQty_Renamed.Value))
                        Temppos = Temppos + 1
                        PHColPos(Temppos) = Mytable900.Fields("qtycol").Value
                        If UCase(LTrim(RTrim(Mytable900.Fields("qtyalign").Value))) = "L" Then
                            PQty_Renamed.Value = LSet(LTrim(RTrim(PQty_Renamed.Value)), Len(PQty_Renamed.Value))
                            Tmps = PQty_Renamed.Value
                        Else
                            If UCase(LTrim(RTrim(Mytable900.Fields("qtyalign").Value))) = "C" Then
                                Tmps = AlignCentre(LTrim(RTrim(PQty_Renamed.Value)), Len(PQty_Renamed.Value))
                            Else
                                PQty_Renamed.Value = RSet(LTrim(RTrim(PQty_Renamed.Value)), Len(PQty_Renamed.Value))
                                Tmps = PQty_Renamed.Value
                            End If
                        End If
                        PHColName(Temppos) = (Tmps)
                    End If

                    If Mytable900.Fields("totalfree").Value = (True) Then

                        ' With totalqty on, this changes the quantity entry in place, so the qty
                        ' column shows quantity and free together. With totalqty off, the free
                        ' total gets its own entry at the qty column.
                        If Mytable900.Fields("totalqty").Value = (True) Then
                            ' For example, a quantity total of 240 and a free total of 20 show 260
                            ' in the quantity cell.
                            TotalFreevar = TotalQty + TotalFree
                        Else
                            Temppos = Temppos + 1
                            PHColPos(Temppos) = Mytable900.Fields("qtycol").Value
                            TotalFreevar = TotalFree
                        End If
                        PQty_Renamed.Value = RSet(LTrim(RTrim(Str(TotalFreevar))), Len(PQty_Renamed.Value))
                        If UCase(LTrim(RTrim(Mytable900.Fields("qtyalign").Value))) = "L" Then
                            PQty_Renamed.Value = LSet(LTrim(RTrim(PQty_Renamed.Value)), Len(PQty_Renamed.Value))
                            Tmps = PQty_Renamed.Value
                        Else
                            If UCase(LTrim(RTrim(Mytable900.Fields("qtyalign").Value))) = "C" Then
                                Tmps = AlignCentre(LTrim(RTrim(PQty_Renamed.Value)), Len(PQty_Renamed.Value))
                            Else
                                PQty_Renamed.Value = RSet(LTrim(RTrim(PQty_Renamed.Value)), Len(PQty_Renamed.Value))
                                Tmps = PQty_Renamed.Value
                            End If
                        End If
                        PHColName(Temppos) = (Tmps)
                    End If


                    ' TotSale is rounded to whole units with Math.Round, which rounds halves to
                    ' the even number. So 1234.56 prints "1235.00" and 1234.50 prints "1234.00",
                    ' under the net sale amount column.
                    If Mytable900.Fields("nettotal").Value = (True) Then
                        Dim RoundedNetTotal As Object
                        RoundedNetTotal = 0
                        RoundedNetTotal = Math.Round(Val(CStr(TotSale)), 0)

                        PQty_Renamed.Value = RSet(Format(Val(RoundedNetTotal), "######0.00"), Len(PQty_Renamed.Value))
                        Temppos = Temppos + 1
                        PHColPos(Temppos) = Mytable900.Fields("netsaleamountcol").Value
                        PQty_Renamed.Value = RSet(LTrim(RTrim(PQty_Renamed.Value)), Len(PQty_Renamed.Value))
                        PHColName(Temppos) = PQty_Renamed.Value
                    End If
                    ' The totals entries are ordered by column. For 20, 30 and 10 the passes give
                    ' 30, 20, 10, then 20, 30, 10, then 10, 30, 20 and finally 10, 20, 30.
                    For kk = 1 To Temppos Step 1
                        For K = 1 To Temppos - 1 Step 1
                            If PHColPos(K) > PHColPos(kk) Then
                                Sno = PHColPos(kk)
                                PHColPos(kk) = PHColPos(K)
                                PHColPos(K) = Sno
                                Tmps = PHColName(kk)
                                PHColName(kk) = PHColName(K)
                                PHColName(K) = Tmps
                            End If
                        Next K
                    Next kk
                    Call PrintStyle()
                    For kk = 1 To Temppos
                        Print(1, TAB(PHColPos(kk)), PHColName(kk))
                    Next kk
                    Print(1, Chr(27) & "!" & Chr(0) & Chr(27) & "-0")
                    Print(1, TAB(1), Chr(18))
                    ' The totals line is counted as one page line.
                    FileHead = FileHead + 1

                    ' Parties with a positive net amount are counted first, so the group arrays
                    ' are sized to that count plus 16 spare slots.
                    GroupLineCount = 0
                    For J = 1 To mCount Step 1
                        If PartyNetAmt(J) > 0 Then
                            GroupLineCount = GroupLineCount + 1
                        End If
                    Next
                    ReDim PGname(GroupLineCount + 16)
                    ReDim PGDisc(GroupLineCount + 16)
                    GroupLineCount = 0

                    ' With amountontax on, each group line is the first ten characters of the
                    ' party name followed by " On " and the amount. Otherwise only the name is
                    ' used. Every included party's discount is also added to TotalDisc.
                    If Mytable900.Fields("amountontax").Value = (True) Then
                        For J = 1 To mCount Step 1
                            If PartyNetAmt(J) > 0 Then
                                GroupLineCount = GroupLineCount + 1
                                If RecGroup.State = 1 Then RecGroup.Close()
                                RecGroup.Open("select pname from party where pcode=" & Val(PCode(J)), GlobalConnection, 3)

                                GroupPartyName = Mid(RecGroup.Fields("pname").Value, 1, 10)
                                PGname(GroupLineCount) = GroupPartyName & " On " & Format(LTrim(Str(PartyNetAmt(J))), "########0.00")
                                PGDisc(GroupLineCount) = PartyDisc(J)
                                TotalDisc = TotalDisc + PartyDisc(J)
                            End If
                        Next
                    Else
                        For J = 1 To mCount Step 1
                            If PartyNetAmt(J) > 0 Then
                                GroupLineCount = GroupLineCount + 1
                                If RecGroup.State = 1 Then RecGroup.Close()
                                RecGroup.Open("select pname from party where pcode=" & Val(PCode(J)), GlobalConnection, 3)

                                GroupPartyName = Mid(RecGroup.Fields("pname").Value, 1, 10)
                                PGname(GroupLineCount) = GroupPartyName
                                PGDisc(GroupLineCount) = PartyDisc(J)
                                TotalDisc = TotalDisc + PartyDisc(J)
                            End If

                        Next
                    End If

                    ' ''' Footer Part Of Printing
                    Print(1, Chr(18))

' PageBottom is reached both when a page fills and when the rows end. In header mode, the footer
' is printed here for every page.
PageBottom: 'In Addition Label For Goto  **** For if Page Did not Start with a header
                    If Mytable900.Fields("pagewithoutheader").Value = 0 Then
                        ' RecSize counts footers printed at the page bottom. While it is 0, the
                        ' closing block after the page loop supplies the footer.
                        RecSize = RecSize + 1
                        ' The footer receives the party arrays, the document serial number and the
                        ' header recordset. It returns the number of lines it printed, which is
                        ' added to FileHead.
                        LineFooter = FooterDosGeneralCustom(PCode, PartyNetAmt, PartyDisc, CStr(mtot), PartyDis, PartyAmt, PartyExc, Val(Count), TmpVar7, TmpVar11, RepoCompany, 0, 0, "ORDERIN")
                        FileHead = CDbl(FileHead) + CDbl(LineFooter)
                    End If

                    ' While rows remain, the page number goes up. Modes 0 and 2 restart at the
                    ' loop top with a fresh company header, and any other mode jumps to PageHead
                    ' and skips it.
                    If Not RepoParameter.EOF Then
                        PrintRecCount = PrintRecCount + 1
                        If Mytable900.Fields("pagewithoutheader").Value = 0 Or Mytable900.Fields("pagewithoutheader").Value = 2 Then
                            Continue Do
                        End If
                        GoTo PageHead
                    Else
                        Exit Do
                    End If
                Loop
                ' Runs only when no footer has been printed at the page bottom.
                If RecSize = 0 Then

                    ' The footer fits when the lines used plus the footer size do not exceed the
                    ' page. For example, 25 + 8 ≤ 36 prints it here; 30 + 8 moves it to a new
                    ' page.
                    If (FileHead + Mytable900.Fields("footersize").Value) <= PageTotal And PageTotal > 0 Then
                        LineFooter = FooterDosGeneralCustom(PCode, PartyNetAmt, PartyDisc, CStr(mtot), PartyDis, PartyAmt, PartyExc, Val(Count), TmpVar7, TmpVar11, RepoCompany, 0, 0, "ORDERIN")
                        FileHead = CDbl(FileHead) + CDbl(LineFooter)
                    Else
                        ' When the final row already printed the carried-forward lines, only two
                        ' lines are counted for them. Otherwise the c/f block is printed here and
                        ' each of its lines is counted.
                        If PullCase = 0 Then
                            If Mytable900.Fields("pagetotal").Value > 0 Then

                                If Mytable900.Fields("pagetotal").Value = 1 Then
                                    ColNo = Mytable900.Fields("amountratecol").Value
                                Else
                                    If Mytable900.Fields("pagetotal").Value = 2 Then
                                        ColNo = Mytable900.Fields("netsaleamountcol").Value
                                    Else
                                        If Mytable900.Fields("pagetotal").Value = 3 Then
                                            ColNo = Mytable900.Fields("shortagecol").Value
                                        Else
                                            ColNo = 60
                                        End If
                                    End If
                                End If

                                SQty_Renamed.Value = RSet(Format(Val(Str(Total)), "########0.00"), Len(SQty_Renamed.Value))
                                If Mytable900.Fields("PageBreakline").Value = 2 Then
                                    G = "-"
                                    If Len(RTrim(Mytable900.Fields("PageBreaklineChar").Value)) > 0 Then G = Mytable900.Fields("PageBreaklineChar").Value
                                    PrintLine(1, TAB(1), Chr(27) & "!" & Chr(0) & StrDup(79, Chr(Asc(G))))
                                    FileHead = FileHead + 1
                                End If
                                Call PrintStyle()

                                If Mytable900.Fields("PageBreakStyle").Value = 2 Then Print(1, "Cont.. on Page " & PrintRecCount + 1)

                                If Len(RTrim(Mytable900.Fields("PageC_FText").Value)) > 0 Then
                                    PageDesc = Mytable900.Fields("PageC_FText").Value
                                Else
                                    PageDesc = "Total c/f :"
                                End If
                                Print(1, TAB(ColNo - 20), (PageDesc))

                                Print(1, TAB(ColNo), SQty_Renamed.Value & Chr(27) & Chr(0))
                                FileHead = FileHead + 1

                            End If
                            If Mytable900.Fields("PageBreakStyle").Value = 1 Then
                                Print(1, TAB(ColNo - 13), "Cont.. on Page " & PrintRecCount + 1)
                                FileHead = FileHead + 1
                            End If
                            If Mytable900.Fields("PageBreakline").Value = 1 Or Mytable900.Fields("PageBreakline").Value = 2 Then
                                G = "-"
                                If Len(RTrim(Mytable900.Fields("PageBreaklineChar").Value)) > 0 Then G = Mytable900.Fields("PageBreaklineChar").Value
                                PrintLine(1, TAB(1), Chr(27) & "!" & Chr(0) & StrDup(79, Chr(Asc(G))))
                                FileHead = FileHead + 1
                            End If
                        Else
                            FileHead = FileHead + 2
                        End If

                        ' The current page is finished with line feeds. For example, 31 lines used
                        ' on a 36-line page adds 5.
                        PageLeft = PageTotal - FileHead
                        For J = 1 To PageLeft Step 1
                            Print(1, Chr(10))
                        Next J
                        ' The new page begins at 0 lines and opens with the brought-forward line.
                        ' Because PrintRecCount was not incremented on this path, "Contd.. From"
                        ' shows the current page number.
                        FileHead = 0
                        If Mytable900.Fields("pagetotal").Value = 1 Then
                            ColNo = Mytable900.Fields("amountratecol").Value
                        Else
                            If Mytable900.Fields("pagetotal").Value = 2 Then
                                ColNo = Mytable900.Fields("netsaleamountcol").Value
                            Else
                                If Mytable900.Fields("pagetotal").Value = 3 Then
                                    ColNo = Mytable900.Fields("shortagecol").Value
                                Else
                                    ColNo = 60
                                End If
                            End If
                        End If
                        SQty_Renamed.Value = RSet(Format(Val(CarriedTotal), "########0.00"), Len(SQty_Renamed.Value))
                        Call PrintStyle()
                        If Mytable900.Fields("PageBreakStyle").Value = 2 Then Print(1, "Contd.. From " & PrintRecCount)
                        If Len(RTrim(Mytable900.Fields("PageB_FText").Value)) > 0 Then
                            PageDesc = Mytable900.Fields("PageB_FText").Value
                        Else
                            PageDesc = "Total b/f :"
                        End If
                        Print(1, TAB(ColNo - 20), (PageDesc))
                        PrintLine(1, TAB(ColNo), SQty_Renamed.Value & Chr(27) & Chr(0))
                        FileHead = FileHead + 1
                        If Mytable900.Fields("PageBreakStyle").Value = 1 Then
                            Print(1, TAB(ColNo - 13), "Contd.. From " & PrintRecCount)
                            FileHead = FileHead + 1
                        End If
                        If Mytable900.Fields("pageend").Value = 1 Then
                            If Mytable900.Fields("pagelength").Value > 0 Then
                                ' With pageend 1, padding before the footer pushes it to the
                                ' bottom of the page. Example: length 36, 2 lines used and footer
                                ' 8 leave room on the page, so 26 line feeds are
                                ' added.
                                If (Mytable900.Fields("footersize").Value + FileHead) < Mytable900.Fields("pagelength").Value Then
                                    PageLeft = Mytable900.Fields("pagelength").Value - (FileHead + Mytable900.Fields("footersize").Value)
                                    For J = 1 To PageLeft Step 1
                                        Print(1, Chr(10))
                                    Next J
                                End If
                            End If
                        End If
                        ' The footer goes on the new page, after the brought-forward line and any
                        ' padding.
                        LineFooter = FooterDosGeneralCustom(PCode, PartyNetAmt, PartyDisc, CStr(mtot), PartyDis, PartyAmt, PartyExc, Val(Count), TmpVar7, TmpVar11, RepoCompany, 0, 0, "ORDERIN")
                        FileHead = CDbl(FileHead) + CDbl(LineFooter)
                    End If
                End If

                ' With pageend 0, the last page is filled with line feeds up to the page length so
                ' the next document starts on a new page. For example, 30 lines used on a 36-line
                ' page adds 6.
                If Mytable900.Fields("pageend").Value = 0 Then
                    If Mytable900.Fields("pagelength").Value > 0 Then
                        If FileHead < Mytable900.Fields("pagelength").Value Then
                            PageLeft = Mytable900.Fields("pagelength").Value - FileHead
                            For J = 1 To PageLeft Step 1
                                Print(1, Chr(10))
                            Next J
                        End If
                    End If
                End If
                m1 = m1 + 1
                ' Moves to the next selected document. The copy loop rewinds once every document
                ' has printed.
                RepoCompany.MoveNext()
            Loop
        Next
        ' TearOffPrint runs once, after every copy of every document.
        Call TearOffPrint()
        ' The recordsets opened in this function are closed here. The shared Mytable recordsets
        ' stay open until the next call closes them.
        RepoCompany.Close()
        If rsPartyFound.State = 1 Then rsPartyFound.Close()
        If RepoParameter.State = 1 Then RepoParameter.Close()
        If dbStock.State = 1 Then dbStock.Close()
        If DbStatic.State = 1 Then DbStatic.Close()
        If RecGroup.State = 1 Then RecGroup.Close()

        ' Closing file number 1 finishes the print file named by PFile.
        FileClose(1)

    End Function
End Module
