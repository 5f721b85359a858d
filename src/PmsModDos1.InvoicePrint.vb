' Builds a text print file for one or more invoices. Each detail value is placed at a configured
' column, and raw printer control characters are written between rows. One function drives the
' whole job: it loads the layout rows named by RecPrintName, reads invoice headers from the given
' header table and prepares tax figures for each invoice. It then walks the detail query one row
' at a time, collecting cells, sorting them by column and printing them. The line counter D1 and
' page counter PC decide when to write a continuation note, a page header, the totals row, credit
' detail and the footer, and blank lines pad each invoice out to the page length. Output file
' number 1 is opened before TearOff and closed after TearOffPrint, and the module-level recordsets
' are closed and reopened on each call.
Imports Microsoft.VisualBasic.Compatibility

Partial Module PmsModDos1

    ''' <summary>
    ''' Inv_No is a comma-separated list of invoice numbers. Mtable and Dtable name the header and
    ''' detail tables, and RecPrintName picks the layout rows in distributionparameter and
    ''' distributionpara. Ncopy sets how many times the whole set of invoices is written. PFile is
    ''' appended to the application folder to form the output path, and the same PFile text is
    ''' returned. Although RecPrintName and Ncopy are ByRef, this method only reads them.
    ''' </summary>
    Public Function InvoicePrintDosGeneral4444Half(ByVal Inv_No As String, Optional ByRef RecPrintName As String = "", Optional ByRef Ncopy As Short = 1, Optional ByVal Mtable As String = "", Optional ByVal Dtable As String = "", Optional ByRef PFile As String = "") As String
        ' With Resume Next in force, a statement that raises an error is skipped and execution
        ' carries on with the next one. A missing column or a failed query therefore gives blank
        ' or leftover values in the output instead of stopping the print. Any change here must
        ' assume that later code runs even when an earlier open or field read failed.
        On Error Resume Next
        Dim SpaceLp, LineLp, FooterTotal, AGLp, TotLn, TotLp, FillLp, SpLp, PadLp As Object
        Dim NII, Line11, Ln, i, RPCode, HC4, HC2, HC1, RDetail, RHeader, ShortLp, PrnC As Object
        Dim MfgPrintSize, IntselPS As Short
        Dim PrintItemArr() As String
        ' RPCode1 serves as the temporary for swapping cell strings in both column sorts below.
        ' AGCount, declared further down, plays the same role for the column numbers once it has
        ' finished counting account groups.
        Dim R1, RPCode1, TotPageAmt, KHeadR, FdPgLen As Object
        Dim MytableTax As New ADODB.Recordset
        ' Values written into these fixed-length strings with RSet are right-aligned to the field
        ' width: 7 for the tax amount, 10 for quantity totals, 9 for amounts, 8 for the MRP total,
        ' 6 for the discount percent and 5 for discount rupees and the case total. Text longer
        ' than the width keeps only its leftmost characters.
        Dim FLStyle As New VB6.FixedLengthString(7)
        Dim Qty As New VB6.FixedLengthString(10)
        Dim Amt As New VB6.FixedLengthString(9)
        Dim MFTotal1 As New VB6.FixedLengthString(8)
        Dim Disper As New VB6.FixedLengthString(6)
        Dim DisRs As New VB6.FixedLengthString(5)
        ' These four total arrays are passed to FooterDosGeneralCustom just as they are declared.
        ' No statement in this method writes to them.
        Dim SMFTotal1(20) As Double
        Dim SMFTotal(20) As Double
        Dim MFTotal(20) As Double
        Dim MFTotalInt(20) As Single
        Dim Mytable7 As New ADODB.Recordset
        Dim D1 As Short
        ' ProdColumnHeader fills ProdColHeader with the column position of each printed header
        ' column and returns how many it filled (UMRet). Row printing walks these positions in
        ' order, so a detail cell only prints when its column number equals one of them.
        Dim ProdColHeader(30) As Short
        Dim ProdItemStringHeader(30) As String
        Dim SMaxCol, PackPrintSize, BatchPrintSize As Short
        ' SPrintCol and SItemString hold one row's cells, indexed from 1 by RDetail. Each enabled
        ' column appends one pair. With 31 slots, a row can hold at most 30 cells.
        Dim SPrintCol(30) As Short
        Dim SItemString(30) As String
        ' These hold the totals row. At most five cells are added: private mark, item count,
        ' cases, the quantity or free cell, and net total. The free total only adds a cell when
        ' the quantity total is off.
        Dim SNCPrintCol(10) As Short
        Dim SNCItemString(10) As String
        Dim TotGross, PRS1, PRS2 As Double
        Dim Mytable4 As New ADODB.Recordset
        Dim Mytable6 As New ADODB.Recordset
        Dim MytablePKG As New ADODB.Recordset
        Dim MytableCol As New ADODB.Recordset
        ' PrintItemLine is the number of lines in a multi-line product name. It is reset to 0 for
        ' each detail row, so the jump back for extra name lines only happens when the multi-line
        ' branch sets it above 1.
        Dim PrintItemLine As Short = 1
        Dim MytableRet As New ADODB.Recordset
        Dim Mytable1 As New ADODB.Recordset

        Dim PrintItemCode As Short
        ' When RG_ProductBoldStyle returns 1, the product-name cell is passed through
        ' RG_ProductStyle before printing. The same value is also given to ProdColumnHeader.
        PrintItemCode = RG_ProductBoldStyle()

        Dim SimpleDisc As Object
        SimpleDisc = RG_SimpleDiscount()

        Dim Mytable As New ADODB.Recordset
        Dim Mytable5 As New ADODB.Recordset
        Dim InvArr() As String = Split(Inv_No, ",")
        Dim MLp As Short = 0

        ' Inv_No is ByVal, so clearing it only changes the local copy. The loop rebuilds it as a
        ' quoted SQL list with embedded quotes doubled. For example, "A1,B'2" becomes 'A1','B''2'.
        Inv_No = ""

        Dim InvCount As Short = 1
        For MLp = 0 To UBound(InvArr)
            If (Inv_No = "") Then
                Inv_No = "'" & Replace(InvArr(MLp), "'", "''") & "'"
            Else
                Inv_No = Inv_No & ",'" & Replace(InvArr(MLp), "'", "''") & "'"
            End If
            ' InvCount starts at 1 and goes up once per list element. Whenever Split yields at
            ' least one element, it ends above 1 and the IN-list query below is the one built.
            InvCount = InvCount + 1
        Next

        ' An ADO recordset must be closed before Open is called on it again. These are
        ' module-level recordsets that can still be open from an earlier call. Cursor type 3 is a
        ' static cursor, which makes RecordCount usable further down.
        If (Mytable1000.State = 1) Then Mytable1000.Close()
        If (Mytable328.State = 1) Then Mytable328.Close()
        If (Mytable900.State = 1) Then Mytable900.Close()
        If (Mytable901.State = 1) Then Mytable901.Close()
        ' Only the current row of company and parameter is read later. Mytable328 supplies
        ' switches such as productprintname and Multidiscount.
        Mytable1000.Open("select * from company", GlobalConnection, 3, -1)
        Mytable328.Open("select * from parameter", GlobalConnection, 3, -1)

        Dim SqlStr As String
        ' The header query left-joins party so an invoice without a matching party still prints,
        ' with a null party_nm. Rows come back in invdate then invno order, which sets the order
        ' invoices appear in the file.
        If (InvCount > 1) Then
            SqlStr = "select " & Mtable & ".*,party.pname as party_nm " & _
                                   " from " & Mtable & " left join party on " & Mtable & ".pcode=party.pcode " & _
                                   " where invno in (" & Inv_No & ") order by invdate,invno"
        Else
            SqlStr = "select " & Mtable & ".*,party.pname as party_nm " & _
                              " from " & Mtable & " left join party on " & Mtable & ".pcode=party.pcode " & _
                              " where invno ='" & Inv_No & "' order by invdate,invno"

        End If

        Mytable4.Open(SqlStr, GlobalConnection, 3, -1)
        ' Mytable900 holds the main layout switches and column positions, read from its current
        ' row everywhere below. Mytable901 holds extra column switches and can be empty, which is
        ' why several reads below check its RecordCount or EOF first.
        Mytable900.Open("select * from distributionparameter where recordname='" & Replace(RecPrintName, "'", "''") & "'", GlobalConnection, 3, -1)

        Mytable901.Open("select * from distributionpara where recordname='" & Replace(RecPrintName, "'", "''") & "'", GlobalConnection, 3, -1)

        Dim UMRet As Object
        UMRet = 0
        UMRet = ProdColumnHeader(ProdColHeader, ProdItemStringHeader, PrintItemCode)

        SqlStr = ""
        ' These parties are those whose account type is group 20 or a group placed directly under
        ' 20, in account-order then name order. Their pcodes become the slots passed to
        ' TaxCalPrint and the footer.
        SqlStr = "select party.pcode from party left " & _
               "join groupaccount on party.accounttype=groupaccount.groupaccno where " & _
               "groupaccount.groupaccno=20 or groupaccount.groupunder=20 order " & _
               " by party.accountorder, party.pname"
        Mytable5.Open(SqlStr, GlobalConnection, 3, -1)
        ' The parties are counted first so the three arrays below can be sized to the number of
        ' parties.
        Dim NoOfAccountGroup As Short = 0
        If Mytable5.RecordCount > 0 Then
            Mytable5.MoveFirst()
            Do While Not Mytable5.EOF
                NoOfAccountGroup = NoOfAccountGroup + 1
                Mytable5.MoveNext()
            Loop
        End If
        ' A bound of N gives indexes 0 to N. Only 1 to N are used. With three parties, slots 1, 2
        ' and 3 receive their pcodes and slot 0 stays empty.
        Dim MfgNameArr(NoOfAccountGroup) As String
        Dim MfgMrpArr(NoOfAccountGroup) As Double
        Dim MfgOrgMrpArr(NoOfAccountGroup) As Double
        Dim AGCount As Object = 0

        If (Mytable5.RecordCount > 0) Then
            Mytable5.MoveFirst()

            Do While Not Mytable5.EOF
                AGCount = AGCount + 1
                ' Str puts a leading space before a positive number, and LTrim removes it. For
                ' example, Str(25) gives " 25", stored as "25".
                MfgNameArr(AGCount) = LTrim(Str(Mytable5.Fields("pcode").Value))
                Mytable5.MoveNext()
            Loop
        End If
        ' PFile is joined to the application folder with no separator added, so it must start with
        ' one to land inside that folder. OpenMode.Output replaces any existing file of that name.
        FileOpen(1, My.Application.Info.DirectoryPath & PFile, OpenMode.Output)
        Dim d As Object

        Call TearOff()
        Dim SNoText As New VB6.FixedLengthString(6)

        ' Each copy rewinds the headers and reprints every invoice. The printcopy update inside
        ' runs once per copy per invoice, so two copies of three invoices raise each invoice's
        ' printcopy by 2.
        For PrnC = 1 To Ncopy

            ' TotPageAmt is the running page amount. It is cleared only here and after an
            ' invoice's totals, so it carries across page breaks within one invoice.
            TotPageAmt = 0
            If (Mytable4.RecordCount > 0) Then
                Mytable4.MoveFirst()
            End If
            Do While Not Mytable4.EOF
                If (Mytable3.State = 1) Then Mytable3.Close()
                ' pcode is concatenated without quotes, so this lookup relies on pcode being
                ' numeric.
                Mytable3.Open("select * from party where pcode=" & Mytable4.Fields("pcode").Value, GlobalConnection, 3, -1)
                Dim FooterInvNo As String = Mytable4.Fields("invno").Value
                Dim InvNo As Object = FooterInvNo
                GlobalConnection.Execute("update " & Mtable & " set printcopy=printcopy+1 where invno='" & Replace(CStr(InvNo), "'", "''") & "'")
                ' The MRP arrays are cleared for each invoice before the detail pass below, so
                ' totals from one invoice do not carry into the next.
                For ShortLp = 1 To NoOfAccountGroup
                    MfgMrpArr(ShortLp) = 0
                    MfgOrgMrpArr(ShortLp) = 0
                Next
                If (Mytable.State = 1) Then Mytable.Close()
                SqlStr = ""
                SqlStr = "select  disfornet,discountrs,orgmrp,mrp,rate,quantity,freequantity,discountper,taxper,orgrate   from " & Dtable & " where invno ='" & Replace(LTrim(InvNo), "'", "''") & "' order by recpos"

                ' This first pass over the detail rows only feeds TaxCalPrint. Nothing is printed
                ' here. Nulls in disfornet and discountrs count as 0, and their sum is passed as
                ' the discount. A non-zero orgmrp is preferred over mrp: with orgmrp 0 and mrp 45
                ' the MRP used is 45, while orgmrp 50 gives 50.
                Mytable.Open("select " & Dtable & ".* from " & Dtable & " where invno ='" & Replace(LTrim(InvNo), "'", "''") & "' order by recpos", GlobalConnection, 3, -1)
                Do While Not Mytable.EOF
                    Dim RMrp1, RDisForNet, Rs1 As Object
                    RMrp1 = 0
                    RDisForNet = 0
                    Rs1 = 0
                    If (Not IsDBNull(Mytable.Fields("disfornet").Value)) Then
                        RDisForNet = Mytable.Fields("disfornet").Value
                    End If
                    If (Not IsDBNull(Mytable.Fields("discountrs").Value)) Then
                        Rs1 = Mytable.Fields("discountrs").Value
                    End If

                    If (Val(Mytable.Fields("orgmrp").Value) <> 0) Then
                        RMrp1 = Mytable.Fields("orgmrp").Value
                    Else
                        RMrp1 = Mytable.Fields("mrp").Value
                    End If

                    Dim RRate As Double = Mytable.Fields("rate").Value
                    Dim RMRP As Double = Val(RMrp1)
                    Dim RQty As Double = Mytable.Fields("quantity").Value
                    Dim RFQty As Double = Mytable.Fields("freequantity").Value
                    Dim RDisPer1 As Single = Mytable.Fields("discountper").Value
                    Dim RTaxPer As String = Mytable.Fields("taxper").Value
                    Dim MFTotalRs As Double = 0
                    Dim TotDisRs As Double = RDisForNet + Rs1
                    Dim ROrgRate As Double = Mytable.Fields("orgrate").Value

                    Dim RetData As Object
                    RetData = TaxCalPrint(RRate, RMRP, RQty, RFQty, RDisPer1, RTaxPer, NoOfAccountGroup, MfgNameArr, MfgMrpArr, MfgOrgMrpArr, MFTotalRs, TotDisRs, ROrgRate)
                    Mytable.MoveNext()

                Loop

                Dim EntryTable As Object = ""
                ' WCndr is the invoice number quoted as an SQL literal, the form
                ' RG_PrepareTaxCalProductWise receives. EntryTable is later passed to the credit
                ' and footer routines.
                Dim WCndr As Object = "'" & Replace(CStr(InvNo), "'", "''") & "'"
                ' ProductOrder 3 skips the product-wise preparation. Otherwise the header table
                ' name, compared without regard to case, picks the mode passed to
                ' RG_PrepareTaxCalProductWise and sets EntryTable. Any other table name leaves
                ' EntryTable empty and prepares nothing.
                If (Mytable900.Fields("ProductOrder").Value = 3) Then
                Else
                    If (UCase(Mtable) = "SALE") Then
                        EntryTable = "SALE"
                        RG_PrepareTaxCalProductWise(WCndr, 0, 0, "")
                    ElseIf (UCase(Mtable) = "TRANSFEROUT") Then
                        RG_PrepareTaxCalProductWise(WCndr, 1, 0, "")
                        EntryTable = "TRANSFEROUT"
                    ElseIf (UCase(Mtable) = "PACK") Then
                        EntryTable = "PACK"
                        RG_PrepareTaxCalProductWise(WCndr, 8, 0, "")
                    ElseIf (UCase(Mtable) = "QUOTATION") Then
                        EntryTable = "QUOTATION"
                        RG_PrepareTaxCalProductWise(WCndr, 15, 0, "")
                    ElseIf (UCase(Mtable) = "SAMPLE") Then
                        EntryTable = "SAMPLE"
                        RG_PrepareTaxCalProductWise(WCndr, 10, 0, "")
                    End If
                End If

                If (Mytable6.State = 1) Then Mytable6.Close()

                Dim RQuery As Object
                ' Mytable6 holds the rows that actually print. Every per-row field below, and
                ' every total except the TaxCalPrint figures, comes from it.
                RQuery = RG_ReturnSaleQuery(Dtable, InvNo, Mtable)

                Mytable6.Open((RQuery), GlobalConnection, 3, -1)
                If (Mytable6.RecordCount > 0) Then Mytable6.MoveFirst()
                ' PrnLine is the page length in lines. A value of 0 disables all the page-break
                ' checks below, because each one first tests PrnLine > 0.
                Dim PrnLine As Object = Mytable900.Fields("pagelength").Value
                Dim PageBreakCol As Short
                ' PageBreakCol is the column where the "Pg: n Cont.. on Pg: n+1" note is printed.
                ' It defaults to 50 when the layout gives 0.
                If (Mytable900.Fields("pagebreakline").Value = 0) Then
                    PageBreakCol = 50
                Else
                    PageBreakCol = Mytable900.Fields("pagebreakline").Value
                End If

                ' These totals are reset once per invoice, not per page, so quantity, free, cases,
                ' gross and the two discount sums cover the whole invoice even when it runs over
                ' several pages.
                Dim CreditLines As Object
                CreditLines = 0
                Dim TotAmt As Object
                TotAmt = 0
                TotGross = 0
                Dim SHeadR As Object
                SHeadR = 0
                Dim KQty As Object = 0
                Dim KFree As Object = 0
                Dim TotSCases As Object = 0
                Dim TotPacks As Object = 0
                PRS1 = 0
                PRS2 = 0
                D1 = 0

                ' PC counts pages within the invoice, and it goes up at the top of each pass of
                ' the page loop. SNo is the row serial number. It carries across pages and goes up
                ' once per product, however many name lines that product prints.
                Dim PC As Object = 0
                Dim SNo As Object = 0
                ' This loop runs once per page. It only repeats through Continue Do, which
                ' reprints the company head, and it ends with Exit Do once the last page is done.
                Do
                    PC = PC + 1
                    ' D1 counts lines printed on the current page. Every break decision compares
                    ' it with the page length and footer size.
                    D1 = 0
                    If (Mytable900.Fields("companyhead").Value = True) Then
                        If (Mytable900.Fields("customhead").Value = False) Then
                            KHeadR = CompanyHeadDosGeneral4Half()
                        Else
                            Dim RetHead As Short = 0
                            KHeadR = HeaderDosGeneralCustom(Mytable4, RetHead)
                        End If
                        D1 = D1 + KHeadR
                    End If
                    Dim Cust1 As Boolean
                    ' Continue While returns here to begin a new page that repeats only the
                    ' product header and not the company head. The loop itself is left with Exit
                    ' While.
                    While True
                        ' When productheader is off, Cust1 is set and no rows are printed. The
                        ' Cust1 block further down moves Mytable6 to EOF, so the totals and footer
                        ' still follow.
                        If (Mytable900.Fields("productheader").Value = False) Then
                            Cust1 = True
                        Else
                            Cust1 = False
                            If (Mytable1.State = 1) Then Mytable1.Close()
                            ' The number of detail rows with a non-zero discount percent is passed
                            ' to the text header routine. An empty result is treated as 0.
                            Mytable1.Open("select count(*) as DisP1 from " & Dtable & " where invno ='" & Replace(LTrim(InvNo), "'", "''") & "' and discountper<> 0 ", GlobalConnection, 3, -1)
                            Dim RDisPerType1 As Object
                            If (CStr(Mytable1.Fields("disp1").Value) <> "") Then
                                RDisPerType1 = Mytable1.Fields("disp1").Value
                            Else
                                RDisPerType1 = 0
                            End If
                            If (Mytable900.Fields("pheadertype").Value = 1) Then
                                RHeader = InvoicePrintDosGeneral4444HalfPageHead(Mytable4.Fields("invno").Value, ProdColHeader, ProdItemStringHeader, RDisPerType1)
                                ' In pagewithoutheader mode 5, each page after the first gets a
                                ' line naming the previous page number under its header. That line
                                ' is counted into RHeader.
                                If (PC > 1 And Mytable900.Fields("pagewithoutheader").Value = 5) Then
                                    PrintLine(1, TAB(1), TAB(2), "Cont.. from Pg: " & PC - 1)
                                    RHeader = RHeader + 1
                                End If
                            ElseIf (Mytable900.Fields("pheadertype").Value = 2) Then
                                RHeader = HalfPageHeadGraphics(Mytable4.Fields("invno").Value, ProdColHeader, ProdItemStringHeader)
                            End If
                            D1 = D1 + RHeader
                            Dim RNet As Object = 0
                            ' Each pass handles one detail row. The running totals are added
                            ' first, so they are counted even when the row's other cells are
                            ' skipped.
                            While (SafeDosHasCurrentRecord(Mytable6))

                                PRS1 = PRS1 + SafeDosFieldDouble(Mytable6, "discount1Amt", 0.0)
                                PRS2 = PRS2 + SafeDosFieldDouble(Mytable6, "discount2Amt", 0.0)
                                KQty = KQty + SafeDosFieldDouble(Mytable6, "quantity", 0.0)
                                KFree = KFree + SafeDosFieldDouble(Mytable6, "freequantity", 0.0)
                                ' Cases equal the sum of quantity and free divided by noofcase,
                                ' which is skipped when noofcase is 0. For example, quantity 22,
                                ' free 2 and noofcase 12 add 2 cases.
                                If SafeDosFieldDouble(Mytable6, "noofcase", 0.0) <> 0 Then TotSCases = TotSCases + (SafeDosFieldDouble(Mytable6, "quantity", 0.0) + SafeDosFieldDouble(Mytable6, "freequantity", 0.0)) / SafeDosFieldDouble(Mytable6, "noofcase", 0.0)

                                Dim NPno As Object = Mytable6.Fields("pno1").Value
                                ' The three name variants chain their defaults: prdprintname falls
                                ' back to the base name and productprintname falls back to
                                ' prdprintname. So the most specific non-empty name wins, and the
                                ' plain name is used when neither of the others is set.
                                Dim Prdnm As String = SafeDosFieldString(Mytable6, "product_nm", SafeDosFieldString(Mytable6, "PRODUCTNAME", ""))
                                Dim Prdprt As String = SafeDosFieldString(Mytable6, "prdprintname", Prdnm)
                                Dim Prodprint As String = SafeDosFieldString(Mytable6, "productprintname", Prdprt)
                                Dim RMfgTrim As String = SafeDosFieldString(Mytable6, "mfg", "")
                                Dim RSubTrim1 As String = SafeDosFieldString(Mytable6, "subhead1", "")
                                Dim RSubTrim2 As String = SafeDosFieldString(Mytable6, "subhead2", "")
                                Dim RMultiText As Object = " "
                                If (Mytable7.State = 1) Then Mytable7.Close()

                                ' With multimrp on, a "#" prefix marks a product when stock holds
                                ' more than one distinct MRP with positive quantity. Otherwise the
                                ' prefix is a space, so the name column stays aligned.
                                If (Mytable900.Fields("multimrp").Value = True) Then
                                    Mytable7.Open("select distinct stock.mrp from stock where pno1 = " & LTrim(Str(Mytable6.Fields("pno1").Value)) & " and quantity > 0 ", GlobalConnection, 3, -1)
                                    If (Mytable7.RecordCount > 1) Then
                                        RMultiText = "#"
                                    Else
                                        RMultiText = " "
                                    End If
                                Else
                                    RMultiText = " "
                                End If
                                RDetail = 0
                                Dim PrintItemCount As Object = 0
                                PrintItemLine = 0
                                ' SMaxCol is the product column width. The name is cut to
                                ' SMaxCol-1 characters so that the one-character prefix plus the
                                ' name fills exactly SMaxCol. With a width of 20, that is the
                                ' prefix plus 19 characters, padded by AlignLeft.
                                SMaxCol = Mytable900.Fields("productprintsize").Value

                                If (Mytable900.Fields("product").Value = True) Then
                                    If (Mytable328.Fields("productprintname").Value = False) Then
                                        RDetail = RDetail + 1
                                        SPrintCol(RDetail) = Mytable900.Fields("productcol").Value
                                        SItemString(RDetail) = AlignLeft(RMultiText + Mid(RTrim(Prdnm), 1, SMaxCol - 1), SMaxCol)
                                    Else
                                        If (Mytable901.RecordCount > 0) Then
                                            ' The distributionpara switches are only used when its
                                            ' recordname matches the main layout's, ignoring
                                            ' spaces and case. Otherwise the print name, or the
                                            ' base name when that is blank, goes in a single line.
                                            If (UCase(LTrim(RTrim(Mytable900.Fields("recordname").Value))) = UCase(LTrim(RTrim(Mytable901.Fields("recordname").Value)))) Then

                                                If (Mytable901.Fields("ProductMultiLine").Value = False) Then
                                                    If (Len(RTrim(LTrim(Prdprt))) > 0) Then
                                                        RDetail = RDetail + 1
                                                        SPrintCol(RDetail) = Mytable900.Fields("productcol").Value
                                                        SItemString(RDetail) = AlignLeft(RMultiText + Mid(RTrim(Prdprt), 1, SMaxCol - 1), SMaxCol)
                                                    Else
                                                        RDetail = RDetail + 1
                                                        SPrintCol(RDetail) = Mytable900.Fields("productcol").Value
                                                        SItemString(RDetail) = AlignLeft(RMultiText + Mid(RTrim(Prdnm), 1, SMaxCol - 1), SMaxCol)
                                                    End If
                                                Else
                                                    Dim PrintItemString As Object
                                                    If (Len(Prodprint) > 0) Then
                                                        PrintItemString = Prodprint
                                                    Else
                                                        PrintItemString = Prdprt
                                                    End If
                                                    ' NoOfLinesMemo gives the number of lines in the
                                                    ' text, and LinesMemo fills PrintItemArr from index
                                                    ' 1. These multi-line names carry no "#" prefix.
                                                    PrintItemLine = NoOfLinesMemo(PrintItemString)
                                                    ReDim PrintItemArr(0 To PrintItemLine)
                                                    LinesMemo(PrintItemString, PrintItemArr)
SReplace:
                                                    RDetail = 0
                                                    PrintItemCount = PrintItemCount + 1
                                                    If (PrintItemCount > 0 And PrintItemCount <= PrintItemLine) Then
                                                        RDetail = RDetail + 1
                                                        SPrintCol(RDetail) = Mytable900.Fields("productcol").Value
                                                        SItemString(RDetail) = AlignLeft(Mid(RTrim(PrintItemArr(PrintItemCount)), 1, SMaxCol - 1), SMaxCol)
                                                        If (PrintItemCount > 1) Then GoTo SPrint
                                                    Else
                                                        GoTo SPrint
                                                    End If
                                                End If
                                            Else
                                                If (Len(RTrim(LTrim(Prdprt))) > 0) Then
                                                    RDetail = RDetail + 1
                                                    SPrintCol(RDetail) = Mytable900.Fields("productcol").Value
                                                    SItemString(RDetail) = AlignLeft(RMultiText + Mid(RTrim(Prdprt), 1, SMaxCol - 1), SMaxCol)
                                                Else
                                                    RDetail = RDetail + 1
                                                    SPrintCol(RDetail) = Mytable900.Fields("productcol").Value
                                                    SItemString(RDetail) = AlignLeft(RMultiText + Mid(RTrim(Prdnm), 1, SMaxCol - 1), SMaxCol)
                                                End If
                                            End If
                                        Else
                                            If (Len(RTrim(LTrim(Prdprt))) > 0) Then
                                                RDetail = RDetail + 1
                                                SPrintCol(RDetail) = Mytable900.Fields("productcol").Value
                                                SItemString(RDetail) = AlignLeft(RMultiText + Mid(RTrim(Prdprt), 1, SMaxCol - 1), SMaxCol)
                                            Else
                                                RDetail = RDetail + 1
                                                SPrintCol(RDetail) = Mytable900.Fields("productcol").Value
                                                SItemString(RDetail) = AlignLeft(RMultiText + Mid(RTrim(Prdnm), 1, SMaxCol - 1), SMaxCol)
                                            End If
                                        End If
                                    End If
                                    ' The style is applied to the last cell added, which is the
                                    ' product cell at this point. Later name lines jump past this
                                    ' step and print unstyled.
                                    If (PrintItemCode = 1) Then
                                        SItemString(RDetail) = RG_ProductStyle(SItemString(RDetail))
                                    End If
                                End If

                                Dim RPno As Object = " "
                                RPno = Mytable6.Fields("pno").Value
                                Dim RPnostr As Object = " "
                                Dim RFlat As Object
                                RPnostr = Mytable6.Fields("pno").Value
                                RFlat = Mytable6.Fields("flat").Value
                                Dim MfgTrim As Object = " "
                                If Len(RMfgTrim) > 0 Then
                                    ' MfgPrintSize is only assigned when the row has an mfg value.
                                    ' Rows without one keep the width from an earlier row, and the
                                    ' width is 0 before any row has set it.
                                    MfgPrintSize = Mytable900.Fields("mfgprintsize").Value
                                    MfgTrim = AlignLeft(Mid(RMfgTrim, 1, MfgPrintSize), MfgPrintSize)
                                End If

                                Dim Sub1 As Object = RSubTrim1
                                Dim Sub2 As Object = RSubTrim2

                                Dim NC1 As Object
                                ' With ProductOrder 7, 9 or 11, a heading holding the row's
                                ' company, taxper or groupname is written at column 5 whenever
                                ' that value differs from the previous row. HC1, HC2 and HC4 are
                                ' never reset, so the comparison runs on across pages, invoices
                                ' and copies. Each heading counts as one line.
                                If (Mytable900.Fields("ProductOrder").Value = 7) Then
                                    NC1 = Mytable6.Fields("company").Value
                                    If (LTrim(RTrim(NC1)) <> LTrim(RTrim(HC1))) Then
                                        Dim RC1 As Object = Chr(27) & "!" & (Chr(8) + Mytable6.Fields("company").Value + Chr(27) + "!" + Chr(0))
                                        Print(1, TAB(5), RC1)
                                        D1 = D1 + 1
                                    End If
                                    HC1 = Mytable6.Fields("company").Value
                                End If

                                If (Mytable900.Fields("ProductOrder").Value = 9) Then
                                    Dim NC2 As Object
                                    NC2 = Mytable6.Fields("taxper").Value
                                    If (LTrim(RTrim(NC2)) <> LTrim(RTrim(HC2))) Then
                                        Dim RC1 As Object = Chr(27) & "!" & (Chr(8) + Mytable6.Fields("taxper").Value + Chr(27) + "!" + Chr(0))
                                        Print(1, TAB(5), RC1)
                                        D1 = D1 + 1
                                    End If
                                    HC2 = Mytable6.Fields("taxper").Value
                                End If
                                If (Mytable900.Fields("ProductOrder").Value = 11) Then
                                    Dim NC4 As Object
                                    NC4 = Mytable6.Fields("groupname").Value
                                    If (LTrim(RTrim(NC4)) <> LTrim(RTrim(HC4))) Then
                                        Dim RC1 As Object = Chr(27) & "!" & (Chr(8) + Mytable6.Fields("groupname").Value + Chr(27) + "!" + Chr(0))
                                        Print(1, TAB(5), RC1)
                                        D1 = D1 + 1
                                    End If
                                    HC4 = Mytable6.Fields("groupname").Value
                                End If
                                SNoText.Value = RSet(LTrim(Str(SNo + 1)), Len(SNoText.Value))

                                ' The serial cell shows the next number with a trailing dot. For
                                ' example, SNo 4 prints "5.".
                                If (Mytable900.Fields("sno").Value = True) Then
                                    RDetail = RDetail + 1
                                    SPrintCol(RDetail) = Mytable900.Fields("snocol").Value
                                    SItemString(RDetail) = LTrim(Str(SNo + 1)) & "."
                                End If

                                Dim MBQty As Object = Mytable6.Fields("pack1").Value
                                Dim PBQty As Object = Mytable6.Fields("pack2").Value
                                Dim NoOfCase As Object = Mytable6.Fields("noofcase").Value

                                Dim TextBatchNo As String = " "

                                Dim RBatchSize As Object = Mytable900.Fields("batchprintsize").Value
                                ' With Multidiscount 0, batchtoprint is used unless it is blank,
                                ' in which case batchno is used. Otherwise, the layout's
                                ' batchtoprint switch forces batchno, and without that switch
                                ' batchtoprint2 is used unless it is blank.
                                If (Mytable328.Fields("Multidiscount").Value = 0) Then
                                    If (Len(Trim(Mytable6.Fields("batchtoprint").Value)) = 0) Then
                                        TextBatchNo = Mytable6.Fields("batchno").Value
                                    Else
                                        TextBatchNo = Mytable6.Fields("batchtoprint").Value
                                    End If
                                Else
                                    If (Mytable328.Fields("Multidiscount").Value <> 0) Then
                                        If (Mytable900.Fields("batchtoprint").Value = True) Then
                                            TextBatchNo = Mytable6.Fields("batchno").Value
                                        Else
                                            If (Len(Trim(Mytable6.Fields("batchtoprint2").Value)) = 0) Then
                                                TextBatchNo = Mytable6.Fields("batchno").Value
                                            Else
                                                TextBatchNo = Mytable6.Fields("batchtoprint2").Value
                                            End If
                                        End If
                                    End If
                                End If
                                Dim RRate As Object = Mytable6.Fields("rate").Value
                                Dim RFlatRate As Object = 0
                                ' RFlatRate is only ever set to 0 or 1 here, from whether the
                                ' row's flatrate is non-zero.
                                If (Mytable6.Fields("flatrate").Value <> 0) Then RFlatRate = 1
                                Dim RMRP As Object = Mytable6.Fields("mrp").Value
                                Dim BatchMfg As Object
                                Dim PackText As Object
                                If (Mytable900.Fields("mfg").Value = True) Then

                                    Dim MfgPno1 As String = Mytable6.Fields("pno1").Value
                                    Dim Batchno As String = Mytable6.Fields("batchno").Value
                                    ' A batch-specific manufacturer from MfgBatchWise replaces the
                                    ' product's mfg text when it is not blank, cut to
                                    ' MfgPrintSize.
                                    BatchMfg = MfgBatchWise(MfgPno1, Batchno)
                                    If (Len(LTrim(RTrim(CStr(BatchMfg)))) > 0) Then
                                        Batchno = Mid(LTrim(RTrim(CStr(BatchMfg))), 1, MfgPrintSize)
                                        MfgTrim = AlignLeft(Batchno, MfgPrintSize)
                                    End If
                                    RDetail = RDetail + 1
                                    SPrintCol(RDetail) = Mytable900.Fields("mfgcol").Value
                                    SItemString(RDetail) = MfgTrim
                                End If

                                MBQty = Mytable6.Fields("pack1").Value
                                PBQty = Mytable6.Fields("pack2").Value

                                ' Pack sizes of 0 are left out of the pack text. For example,
                                ' pack1 10 with pack2 0 and subhead1 "TABS" gives "10TABS". Pack
                                ' 10 and 2 with subhead1 "STRIP" gives "10x2STR". With both sizes
                                ' 0, the whole subhead1 is used.
                                If ((MBQty = 0 And PBQty = 0)) Then
                                    PackText = Mid(Sub1, 1)
                                ElseIf (PBQty = 0) Then
                                    PackText = LTrim(RTrim(Str(MBQty))) & Mid(Sub1, 1, 5)
                                ElseIf (MBQty = 0) Then
                                    PackText = LTrim(RTrim(Str(PBQty))) & Mid(Sub1, 1, 5)
                                Else
                                    PackText = LTrim(RTrim(Str(MBQty))) & "x" & LTrim(RTrim(Str(PBQty))) & Mid(Sub1, 1, 3)
                                End If

                                If (Mytable900.Fields("pack").Value = True) Then
                                    RDetail = RDetail + 1
                                    SPrintCol(RDetail) = Mytable900.Fields("packcol").Value
                                    PackPrintSize = Mytable900.Fields("packprintsize").Value
                                    SItemString(RDetail) = AlignLeft(Mid(PackText, 1, Mytable900.Fields("packprintsize").Value), PackPrintSize)
                                End If

                                If (Mytable900.Fields("cases").Value = True) Then

                                    ' The shared helper receives the row, both cell arrays and
                                    ' RDetail, plus a keyword naming which cell to build. The same
                                    ' pattern is used for MRP, quantity, rates and the extra
                                    ' columns below.
                                    Call Invoice4444ProductAdd(Mytable6, SPrintCol, SItemString, RDetail, "CASES", NoOfCase)

                                End If

                                If (Mytable900.Fields("batch").Value = True) Then
                                    RDetail = RDetail + 1
                                    SPrintCol(RDetail) = Mytable900.Fields("batchcol").Value

                                    BatchPrintSize = Mytable900.Fields("batchprintsize").Value
                                    SItemString(RDetail) = AlignLeft(Mid(TextBatchNo, 1, BatchPrintSize), BatchPrintSize)
                                End If
                                Dim BRS As Object
                                If (Mytable6.Fields("scheme").Value <> "") Then
                                    BRS = "[" & LTrim(RTrim(Mytable6.Fields("scheme").Value)) & "]"
                                Else
                                    BRS = " "
                                End If
                                If (Mytable900.Fields("leakage").Value = True) Then
                                    RDetail = RDetail + 1
                                    SPrintCol(RDetail) = Mytable900.Fields("leakagecol").Value
                                    SItemString(RDetail) = BRS
                                End If
                                Dim DistParaRecName As Object = ""
                                If (Mytable901.RecordCount > 0) Then
                                    DistParaRecName = Mytable901.Fields("recordname").Value
                                End If
                                Dim Exdate As Object = RG_ReturnExpDate(Mytable6)
                                ' The layout's format is rewritten for Format: month must be "MM",
                                ' because "mm" means minutes, and year and day must be lowercase.
                                ' A stored "mm/YY" therefore becomes "MM/yy". A value that is not
                                ' a valid date adds no cell at all.
                                Dim rsExpDateFormat As Object = Trim(Mytable900.Fields("expdateformat").Value)
                                rsExpDateFormat = Replace(rsExpDateFormat, "mm", "MM")
                                rsExpDateFormat = Replace(rsExpDateFormat, "YY", "yy")
                                rsExpDateFormat = Replace(rsExpDateFormat, "DD", "dd")
                                Dim ExDate1 As Object
                                If (Mytable900.Fields("expdate").Value = True) Then
                                    If (IsDate(Exdate)) Then
                                        ExDate1 = Format(CDate(Exdate), rsExpDateFormat)
                                        RDetail = RDetail + 1
                                        SPrintCol(RDetail) = Mytable900.Fields("expdatecol").Value
                                        SItemString(RDetail) = ExDate1
                                    End If
                                End If
                                Dim Mfgdate As Object
                                If (Mytable900.Fields("mfgdate").Value = True) Then
                                    Mfgdate = SafeDosFieldValue(Mytable6, "mfgdate", Nothing)
                                    If (IsDate(Mfgdate)) Then
                                        Dim Mfgdate1 As Object
                                        Mfgdate1 = Format(CDate(Mfgdate), rsExpDateFormat)
                                        RDetail = RDetail + 1
                                        SPrintCol(RDetail) = Mytable900.Fields("mfgdatecol").Value
                                        SItemString(RDetail) = Mfgdate1
                                    End If
                                End If

                                If (Mytable900.Fields("mrp").Value = True) Then

                                    Call Invoice4444ProductAdd(Mytable6, SPrintCol, SItemString, RDetail, "MRP", RMRP)

                                End If

                                Dim QtyFormatVal As Object = ""
                                QtyFormatVal = Mytable901.Fields("QtyFormat").Value

                                If (Mytable900.Fields("Qty").Value = True Or Mytable900.Fields("Free").Value = True) Then

                                    Call Invoice4444ProductAdd(Mytable6, SPrintCol, SItemString, RDetail, "QTY", "")

                                End If

                                ' Under Multidiscount, two 5-wide cells are added, discount1 at
                                ' discountratecol and discount2 at tradediscountcol. Otherwise a
                                ' single 6-wide percent cell is built below.
                                If (Mytable900.Fields("discountrate").Value = True) Then
                                    If (Mytable328.Fields("Multidiscount").Value <> 0) Then

                                        DisRs.Value = RSet(Format(Mytable6.Fields("discount1").Value, "#####0.00"), Len(DisRs.Value))
                                        RDetail = RDetail + 1
                                        SPrintCol(RDetail) = Mytable900.Fields("discountratecol").Value
                                        SItemString(RDetail) = DisRs.Value
                                        DisRs.Value = RSet(Format(Mytable6.Fields("discount2").Value, "#####0.00"), Len(DisRs.Value))
                                        RDetail = RDetail + 1
                                        SPrintCol(RDetail) = Mytable900.Fields("tradediscountcol").Value
                                        SItemString(RDetail) = DisRs.Value
                                    Else
                                        ' With disalprint off, a non-zero percent prints as a
                                        ' number, so 7.5 becomes "  7.50". A zero percent prints
                                        ' the layout's flatrateprint text for flat-rate rows or
                                        ' its netdiscvalue text, and shows "0.00" when the chosen
                                        ' text is blank.
                                        If (Mytable900.Fields("disalprint").Value = False) Then
                                            If (Mytable6.Fields("discountper").Value <> 0) Then
                                                Disper.Value = RSet(Format(Mytable6.Fields("discountper").Value, "##0.00"), Len(Disper.Value))
                                            Else
                                                If (Mytable900.Fields("flatrate").Value = True) Then
                                                    If (RFlatRate = 1) Then
                                                        If (Len(LTrim(RTrim(Mytable900.Fields("flatrateprint").Value))) > 0) Then
                                                            Disper.Value = RSet(RTrim(Mytable900.Fields("flatrateprint").Value), Len(Disper.Value))
                                                        Else
                                                            Disper.Value = RSet(Format(Mytable6.Fields("discountper").Value, "##0.00"), Len(Disper.Value))
                                                        End If

                                                    ElseIf (RFlatRate = 2) Then
                                                        If (Len(LTrim(RTrim(Mytable900.Fields("netdiscvalue").Value))) > 0) Then
                                                            Disper.Value = RSet(RTrim(Mytable900.Fields("netdiscvalue").Value), Len(Disper.Value))
                                                        Else
                                                            Disper.Value = RSet(Format(Mytable6.Fields("discountper").Value, "##0.00"), Len(Disper.Value))
                                                        End If
                                                    Else
                                                        If (Len(LTrim(RTrim(Mytable900.Fields("netdiscvalue").Value))) > 0) Then
                                                            Disper.Value = RSet(RTrim(Mytable900.Fields("netdiscvalue").Value), Len(Disper.Value))
                                                        Else
                                                            Disper.Value = RSet(Format(Mytable6.Fields("discountper").Value, "##0.00"), Len(Disper.Value))
                                                        End If
                                                    End If

                                                ElseIf (Len(LTrim(RTrim(Mytable900.Fields("netdiscvalue").Value))) > 0) Then
                                                    Disper.Value = RSet(RTrim(Mytable900.Fields("netdiscvalue").Value), Len(Disper.Value))
                                                Else
                                                    Disper.Value = RSet(Format(Mytable6.Fields("discountper").Value, "##0.00"), Len(Disper.Value))
                                                End If

                                            End If
                                        Else

                                            ' With disalprint on, the sign is printed reversed and
                                            ' as a literal: 5 prints "-5.00" and -2 prints
                                            ' "+2.00". Zero falls through to the same flat-rate or
                                            ' net-value text as above. In this branch the row's
                                            ' flat field also decides which text is used.
                                            If (Mytable6.Fields("discountper").Value > 0) Then
                                                Disper.Value = RSet(Format(Mytable6.Fields("discountper").Value, "-#0.00"), Len(Disper.Value))

                                            ElseIf (Mytable6.Fields("discountper").Value < 0) Then
                                                Disper.Value = RSet(Format(Mytable6.Fields("discountper").Value * -1, "+#0.00"), Len(Disper.Value))

                                            ElseIf (Mytable900.Fields("flatrate").Value = True) Then
                                                If (RFlatRate = 1) Then
                                                    If (Len(LTrim(RTrim(Mytable900.Fields("flatrateprint").Value))) > 0) Then
                                                        Disper.Value = RSet(RTrim(Mytable900.Fields("flatrateprint").Value), Len(Disper.Value))
                                                    Else
                                                        Disper.Value = RSet(Format(Mytable6.Fields("discountper").Value, "##0.00"), Len(Disper.Value))
                                                    End If

                                                ElseIf (RFlatRate = 2) Then
                                                    If (Len(LTrim(RTrim(Mytable900.Fields("netdiscvalue").Value))) > 0) Then
                                                        Disper.Value = RSet(RTrim(Mytable900.Fields("netdiscvalue").Value), Len(Disper.Value))
                                                    Else
                                                        Disper.Value = RSet(Format(Mytable6.Fields("discountper").Value, "##0.00"), Len(Disper.Value))
                                                    End If
                                                Else
                                                    If (RFlat = True) Then
                                                        If (Len(LTrim(RTrim(Mytable900.Fields("flatrateprint").Value))) > 0) Then
                                                            Disper.Value = RSet(RTrim(Mytable900.Fields("flatrateprint").Value), Len(Disper.Value))
                                                        Else
                                                            Disper.Value = RSet(Format(Mytable6.Fields("discountper").Value, "##0.00"), Len(Disper.Value))
                                                        End If
                                                    Else
                                                        If (Len(LTrim(RTrim(Mytable900.Fields("netdiscvalue").Value))) > 0) Then
                                                            Disper.Value = RSet(RTrim(Mytable900.Fields("netdiscvalue").Value), Len(Disper.Value))
                                                        Else
                                                            Disper.Value = RSet(Format(Mytable6.Fields("discountper").Value, "##0.00"), Len(Disper.Value))
                                                        End If
                                                    End If

                                                End If

                                            ElseIf (Len(LTrim(RTrim(Mytable900.Fields("netdiscvalue").Value))) > 0) Then

                                                Disper.Value = RSet(RTrim(Mytable900.Fields("netdiscvalue").Value), Len(Disper.Value))

                                            Else

                                                Disper.Value = RSet(Format(Mytable6.Fields("discountper").Value, "##0.00"), Len(Disper.Value))

                                            End If
                                        End If

                                        RDetail = RDetail + 1
                                        SPrintCol(RDetail) = Mytable900.Fields("discountratecol").Value
                                        SItemString(RDetail) = Disper.Value
                                    End If
                                End If

                                Dim TaxPerP As Object = LTrim(RTrim(Mytable6.Fields("taxper").Value))
                                If (MytableTax.State = 1) Then MytableTax.Close()
                                ' The tax cell shows the taxplan printname for this taxper. When
                                ' printname is null or no taxplan row matches, the raw taxper is
                                ' shown instead. The lookup runs once per row.
                                MytableTax.Open("select printname from taxplan where taxname='" & Replace(CStr(TaxPerP), "'", "''") & "'", GlobalConnection, 3, -1)
                                Dim TaxPerPrint As Object = TaxPerP
                                If Not (IsDBNull(MytableTax.Fields("printname").Value)) Then
                                    TaxPerPrint = LTrim(RTrim(MytableTax.Fields("printname").Value))
                                Else

                                    TaxPerPrint = LTrim(RTrim(Mytable6.Fields("taxper").Value))
                                End If

                                If (Mytable900.Fields("taxrate").Value = True) Then
                                    RDetail = RDetail + 1
                                    SPrintCol(RDetail) = Mytable900.Fields("taxratecol").Value
                                    SItemString(RDetail) = ItemAlignSize(TaxPerPrint, Mytable900.Fields("taxprintsize").Value, Mytable900.Fields("taxalign").Value)
                                End If

                                If (Mytable900.Fields("traderate").Value = True) Then

                                    Call Invoice4444ProductAdd(Mytable6, SPrintCol, SItemString, RDetail, "traderate", "")

                                End If

                                If (Mytable900.Fields("salerate").Value = True) Then

                                    Call Invoice4444ProductAdd(Mytable6, SPrintCol, SItemString, RDetail, "salerate", "")

                                End If

                                ' NetAmountStyle defaults to 0 when distributionpara has no row.
                                ' That value takes the final branch below, which gives the same
                                ' result as style 1.
                                Dim NetAmtStyle As Object = 0
                                If (Not Mytable901.EOF) Then
                                    NetAmtStyle = Mytable901.Fields("NetAmountStyle").Value
                                End If
                                Dim rsAmt As Object = 0

                                If (Mytable900.Fields("netsaleamount").Value = True) Then

                                    Amt.Value = " "
                                    ' Style 1 and unknown styles use NetAmount. Style 2 is amount
                                    ' plus tax, style 5 is amount plus tax minus discount, and
                                    ' style 6 is netrate times quantity. For example, style 5 with
                                    ' amount 100, tax 12 and discount 5 prints 107.00.
                                    If NetAmtStyle = 1 Then
                                        rsAmt = SafeDosFieldDouble(Mytable6, "NetAmount", 0.0)
                                    ElseIf NetAmtStyle = 2 Then
                                        rsAmt = SafeDosFieldDouble(Mytable6, "Amount", 0.0) + SafeDosFieldDouble(Mytable6, "tax", 0.0)
                                    ElseIf NetAmtStyle = 5 Then
                                        rsAmt = SafeDosFieldDouble(Mytable6, "Amount", 0.0) + SafeDosFieldDouble(Mytable6, "tax", 0.0) - SafeDosFieldDouble(Mytable6, "discount", 0.0)
                                    ElseIf NetAmtStyle = 6 Then
                                        rsAmt = SafeDosFieldDouble(Mytable6, "netrate", 0.0) * SafeDosFieldDouble(Mytable6, "quantity", 0.0)
                                    Else
                                        rsAmt = SafeDosFieldDouble(Mytable6, "NetAmount", 0.0)
                                    End If
                                    Amt.Value = RSet(Format(rsAmt, "########0.00"), Len(Amt.Value))

                                    RDetail = RDetail + 1
                                    SPrintCol(RDetail) = Mytable900.Fields("netsaleamountcol").Value
                                    SItemString(RDetail) = Amt.Value
                                End If

                                ' rsAmt is rounded to two decimals by Format before it is added.
                                ' It stays 0 when the net amount column is off, so TotGross, and
                                ' the net total cell built from it, only grow when that column is
                                ' printed.
                                TotGross = TotGross + Format(rsAmt, "########0.00")

                                Amt.Value = RSet(Format(SafeDosFieldDouble(Mytable6, "amount", 0.0), "########0.00"), Len(Amt.Value))

                                If (Mytable900.Fields("amountrate").Value = True) Then
                                    RDetail = RDetail + 1
                                    SPrintCol(RDetail) = Mytable900.Fields("amountratecol").Value
                                    SItemString(RDetail) = Amt.Value
                                End If
                                ' TotAmt adds the row amount whether or not the amount column is
                                ' printed.
                                TotAmt = TotAmt + SafeDosFieldDouble(Mytable6, "amount", 0.0)
                                If (Mytable900.Fields("SHORT").Value = True) Then

                                    Call Invoice4444ProductAdd(Mytable6, SPrintCol, SItemString, RDetail, "short", "")

                                End If

                                If (Mytable900.Fields("DISCOUNTAMOUNT").Value = True) Then

                                    Call Invoice4444ProductAdd(Mytable6, SPrintCol, SItemString, RDetail, "DISCOUNTAMOUNT", "")

                                End If
                                If (Mytable900.Fields("packinv").Value = True) Then
                                    RDetail = RDetail + 1
                                    SPrintCol(RDetail) = Mytable900.Fields("packinvcol").Value
                                    SItemString(RDetail) = SafeDosFieldString(Mytable6, "packno", "")
                                End If

                                If (Mytable900.Fields("packqty").Value = True) Then

                                    Call Invoice4444ProductAdd(Mytable6, SPrintCol, SItemString, RDetail, "PACKQTY", "")

                                End If

                                If (Mytable900.Fields("taxamount").Value = True) Then
                                    FLStyle.Value = RSet(Format(SafeDosFieldDouble(Mytable6, "tax", 0.0), "####0.00"), Len(FLStyle.Value))
                                    RDetail = RDetail + 1
                                    SPrintCol(RDetail) = Mytable900.Fields("taxamountcol").Value
                                    SItemString(RDetail) = FLStyle.Value
                                End If

                                If (Mytable900.Fields("batchtoprint").Value = True) Then

                                    Call Invoice4444ProductAdd(Mytable6, SPrintCol, SItemString, RDetail, "BATCHTOPRINT", "")

                                End If
                                Dim ProdCodeStyle As Object = 1
                                If (Not Mytable901.EOF) Then
                                    ProdCodeStyle = Mytable901.Fields("productcodeStyle").Value
                                End If

                                ' Style 1 or below prints the numeric pno1, and style 2 prints
                                ' pno. Any other style leaves RPCode as it was for the previous
                                ' row, because RPCode is never reset.
                                If (ProdCodeStyle <= 1) Then
                                    RPCode = LTrim(RTrim(Str(Mytable6.Fields("pno1").Value)))
                                ElseIf (ProdCodeStyle = 2) Then
                                    RPCode = RPnostr
                                End If
                                If (Mytable900.Fields("productcode").Value = True) Then
                                    RDetail = RDetail + 1
                                    SPrintCol(RDetail) = Mytable900.Fields("ProductCodecol").Value
                                    SItemString(RDetail) = ItemAlignSize(RPCode, Mytable900.Fields("ProductCodeprintsize").Value, Mytable900.Fields("ProductCodealign").Value)
                                End If

                                If (Mytable900.Fields("DiscountRs").Value = True) Then
                                    Call Invoice4444ProductAdd(Mytable6, SPrintCol, SItemString, RDetail, "DiscountRs", "")

                                End If

                                If (Mytable900.Fields("netsalerate").Value = True) Then

                                    Call Invoice4444ProductAdd(Mytable6, SPrintCol, SItemString, RDetail, "NETSALERATE", "")

                                End If

                                If (Mytable901.RecordCount > 0) Then
                                    Dim DistParaRecNameU As Object = ""
                                    DistParaRecNameU = UCase(LTrim(RTrim(Mytable901.Fields("recordname").Value)))
                                    If (UCase(LTrim(RTrim(Mytable900.Fields("recordname").Value))) <> DistParaRecNameU) Then
                                    Else

                                        If (Mytable901.Fields("DiscountRsqty").Value = True) Then
                                            Call Invoice4444ProductAdd(Mytable6, SPrintCol, SItemString, RDetail, "DiscountRsqty", "")
                                        End If

                                        If (Mytable901.Fields("totqty").Value = True) Then
                                            Call Invoice4444ProductAdd(Mytable6, SPrintCol, SItemString, RDetail, "totqty", "")
                                        End If
                                        Dim TaxCalOnAmt As Object = 0
                                        ' MrpTotalSTYLE 2 hands the MRP total cell to the shared
                                        ' helper. Any other style computes it here with
                                        ' TaxCalOnAmtProduct, leaving free quantity out unless
                                        ' MrpTotalwithFree is on.
                                        If (Mytable901.Fields("MrpTotalSTYLE").Value = 2) Then
                                            If (Mytable901.Fields("mrptotal").Value = True) Then
                                                Call Invoice4444ProductAdd(Mytable6, SPrintCol, SItemString, RDetail, "mrptotal", "")

                                            End If
                                        Else

                                            If (Mytable901.Fields("MrpTotalwithFree").Value = False) Then
                                                TaxCalOnAmt = TaxCalOnAmtProduct(Mytable6.Fields("rate").Value, Mytable6.Fields("mrp").Value, Mytable6.Fields("quantity").Value, 0, Mytable6.Fields("discountper").Value, Mytable6.Fields("taxper").Value)
                                            Else
                                                TaxCalOnAmt = TaxCalOnAmtProduct(Mytable6.Fields("rate").Value, Mytable6.Fields("mrp").Value, Mytable6.Fields("quantity").Value, Mytable6.Fields("freequantity").Value, Mytable6.Fields("discountper").Value, Mytable6.Fields("taxper").Value)
                                            End If

                                            If (Mytable901.Fields("MrpTotal").Value = True) Then
                                                MFTotal1.Value = " "
                                                RDetail = RDetail + 1
                                                SPrintCol(RDetail) = Mytable901.Fields("MrpTotalcol").Value
                                                MFTotal1.Value = RSet(Format(TaxCalOnAmt, "#####0.00"), Len(MFTotal1.Value))
                                                SItemString(RDetail) = MFTotal1.Value

                                            End If
                                        End If

                                        If (Mytable901.Fields("excise").Value = True) Then

                                            Call Invoice4444ProductAdd(Mytable6, SPrintCol, SItemString, RDetail, "excise", "")

                                        End If

                                        If (Mytable901.Fields("tradedisamt").Value = True) Then

                                            Call Invoice4444ProductAdd(Mytable6, SPrintCol, SItemString, RDetail, "TradeDisAmt", "")

                                        End If

                                        If (Mytable901.Fields("disfornet").Value = True) Then

                                            Call Invoice4444ProductAdd(Mytable6, SPrintCol, SItemString, RDetail, "DisForNet", "")

                                        End If
                                        If (Mytable901.Fields("freeamt").Value = True) Then

                                            Call Invoice4444ProductAdd(Mytable6, SPrintCol, SItemString, RDetail, "FreeAmt", "")

                                        End If

                                        If (Mytable901.Fields("instrate").Value = True) Then

                                            Call Invoice4444ProductAdd(Mytable6, SPrintCol, SItemString, RDetail, "InstRate", "")

                                        End If
                                        If (Mytable901.Fields("trateamount").Value = True) Then

                                            Call Invoice4444ProductAdd(Mytable6, SPrintCol, SItemString, RDetail, "TRateAmount", "")

                                        End If
                                        If (Mytable901.Fields("rplqty").Value = True) Then

                                            Call Invoice4444ProductAdd(Mytable6, SPrintCol, SItemString, RDetail, "RplQty", "")

                                        End If

                                        If (Mytable901.Fields("Godown").Value = True) Then

                                            Call Invoice4444ProductAdd(Mytable6, SPrintCol, SItemString, RDetail, "Godown", "")

                                        End If
                                        If (Mytable901.Fields("RACK").Value = True) Then

                                            Call Invoice4444ProductAdd(Mytable6, SPrintCol, SItemString, RDetail, "RACK", "")

                                        End If
                                        If (Mytable901.Fields("Weight").Value = True) Then

                                            Call Invoice4444ProductAdd(Mytable6, SPrintCol, SItemString, RDetail, "Weight", "")

                                        End If

                                        If (Mytable901.Fields("ProdComp").Value = True) Then

                                            Call Invoice4444ProductAdd(Mytable6, SPrintCol, SItemString, RDetail, "ProdComp", "")

                                        End If
                                        If (Mytable901.Fields("MarginAmt").Value = True) Then

                                            Call Invoice4444ProductAdd(Mytable6, SPrintCol, SItemString, RDetail, "MarginAmt", "")

                                        End If

                                        If (Mytable901.Fields("dispertot").Value = True) Then

                                            Call Invoice4444ProductAdd(Mytable6, SPrintCol, SItemString, RDetail, "mdissum", "")

                                        End If
                                        If (Mytable901.Fields("Composition").Value = True) Then

                                            Call Invoice4444ProductAdd(Mytable6, SPrintCol, SItemString, RDetail, "Prdcomposition", "")

                                        End If
                                        If (Mytable901.Fields("TotMarginAmt").Value = True) Then

                                            Call Invoice4444ProductAdd(Mytable6, SPrintCol, SItemString, RDetail, "TotalMarginAmt", "")

                                        End If

                                        If (Mytable901.Fields("exptoprint").Value = True) Then

                                            Call Invoice4444ProductAdd(Mytable6, SPrintCol, SItemString, RDetail, "exptoprint", "")

                                        End If

                                        If (Mytable901.Fields("Prodgroup").Value = True) Then

                                            Call Invoice4444ProductAdd(Mytable6, SPrintCol, SItemString, RDetail, "GROUPNAME", "")

                                        End If

                                        If (Mytable901.Fields("SALESMAN").Value = True) Then

                                            Call Invoice4444ProductAdd(Mytable6, SPrintCol, SItemString, RDetail, "SALESMAN", "")

                                        End If

                                        If (Mytable901.Fields("UnitName").Value = True) Then

                                            Call Invoice4444ProductAdd(Mytable6, SPrintCol, SItemString, RDetail, "UNITNAME", "")

                                        End If

                                        If (Mytable901.Fields("PieceQty").Value = True) Then

                                            Call Invoice4444ProductAdd(Mytable6, SPrintCol, SItemString, RDetail, "PIECEQTY", "")

                                        End If

                                        If (Mytable901.Fields("SGST_TAXPER").Value = True) Then

                                            Call Invoice4444ProductAdd(Mytable6, SPrintCol, SItemString, RDetail, "SGST_TAXPER", "")

                                        End If

                                        If (Mytable901.Fields("IGST_TAXPER").Value = True) Then

                                            Call Invoice4444ProductAdd(Mytable6, SPrintCol, SItemString, RDetail, "IGST_TAXPER", "")

                                        End If

                                        If (Mytable901.Fields("CGST_TAXPER").Value = True) Then

                                            Call Invoice4444ProductAdd(Mytable6, SPrintCol, SItemString, RDetail, "CGST_TAXPER", "")

                                        End If

                                        If (Mytable901.Fields("TAXABLE_AMT").Value = True) Then

                                            Call Invoice4444ProductAdd(Mytable6, SPrintCol, SItemString, RDetail, "TAXABLE_AMT", "")

                                        End If

                                        If (Mytable901.Fields("PRODUCT_HSN").Value = True) Then

                                            Call Invoice4444ProductAdd(Mytable6, SPrintCol, SItemString, RDetail, "PRODUCT_HSN", "")

                                        End If
                                        If (Mytable901.Fields("SGST_TAX").Value = True) Then

                                            Call Invoice4444ProductAdd(Mytable6, SPrintCol, SItemString, RDetail, "SGST_TAX", "")

                                        End If

                                        If (Mytable901.Fields("IGST_TAX").Value = True) Then

                                            Call Invoice4444ProductAdd(Mytable6, SPrintCol, SItemString, RDetail, "IGST_TAX", "")

                                        End If

                                        If (Mytable901.Fields("CGST_TAX").Value = True) Then

                                            Call Invoice4444ProductAdd(Mytable6, SPrintCol, SItemString, RDetail, "CGST_TAX", "")

                                        End If

                                        If (Mytable901.Fields("CESS_TAXPER").Value = True) Then

                                            Call Invoice4444ProductAdd(Mytable6, SPrintCol, SItemString, RDetail, "CESS_TAXPER", "")

                                        End If

                                        If (Mytable901.Fields("CESS_TAX").Value = True) Then

                                            Call Invoice4444ProductAdd(Mytable6, SPrintCol, SItemString, RDetail, "CESS_TAX", "")

                                        End If

                                        If (Mytable901.Fields("SPECIFICCESS_PER").Value = True) Then

                                            Call Invoice4444ProductAdd(Mytable6, SPrintCol, SItemString, RDetail, "SPECIFICCESS_PER", "")

                                        End If

                                        If (Mytable901.Fields("SPECIFICCESS_TAX").Value = True) Then

                                            Call Invoice4444ProductAdd(Mytable6, SPrintCol, SItemString, RDetail, "SPECIFICCESS_TAX", "")

                                        End If

                                        If (Mytable901.Fields("DIS3_PER").Value = True) Then

                                            Call Invoice4444ProductAdd(Mytable6, SPrintCol, SItemString, RDetail, "DIS3_PER", "")

                                        End If

                                        If (Mytable901.Fields("DIS4_PER").Value = True) Then

                                            Call Invoice4444ProductAdd(Mytable6, SPrintCol, SItemString, RDetail, "DIS4_PER", "")

                                        End If

                                        If (Mytable901.Fields("DIS3_AMT").Value = True) Then

                                            Call Invoice4444ProductAdd(Mytable6, SPrintCol, SItemString, RDetail, "DIS3_AMT", "")

                                        End If
                                        If (Mytable901.Fields("DIS4_AMT").Value = True) Then

                                            Call Invoice4444ProductAdd(Mytable6, SPrintCol, SItemString, RDetail, "DIS4_AMT", "")

                                        End If
                                        If (Mytable901.Fields("CaseRate").Value = True) Then

                                            Call Invoice4444ProductAdd(Mytable6, SPrintCol, SItemString, RDetail, "CASERATE", "")

                                        End If

                                    End If
                                End If

                                ' pagetotal chooses what the running page amount adds per row: 1
                                ' adds amount, 2 adds netmount or falls back to NetAmount, and 3
                                ' adds amount minus discount. For example, mode 3 with amount 250
                                ' and discount 10 adds 240. Other values add nothing.
                                If (Mytable900.Fields("pagetotal").Value = 1) Then
                                    TotPageAmt = TotPageAmt + SafeDosFieldDouble(Mytable6, "amount", 0.0)
                                ElseIf (Mytable900.Fields("pagetotal").Value = 2) Then
                                    TotPageAmt = TotPageAmt + SafeDosFieldDouble(Mytable6, "netmount", SafeDosFieldDouble(Mytable6, "NetAmount", 0.0))

                                ElseIf (Mytable900.Fields("pagetotal").Value = 3) Then
                                    TotPageAmt = TotPageAmt + (SafeDosFieldDouble(Mytable6, "amount", 0.0) - SafeDosFieldDouble(Mytable6, "discount", 0.0))
                                End If
SPrint:
                                ' The cells are sorted by ascending column. Each cell is compared
                                ' with every earlier one and swapped when its column is smaller.
                                ' For example, columns 30, 5, 12 become 5, 30, 12 and then 5, 12,
                                ' 30.
                                For i = 1 To RDetail
                                    For Ln = 1 To i - 1
                                        If (SPrintCol(i) < SPrintCol(Ln)) Then
                                            AGCount = SPrintCol(i)
                                            SPrintCol(i) = SPrintCol(Ln)
                                            SPrintCol(Ln) = AGCount
                                            RPCode1 = SItemString(i)
                                            SItemString(i) = SItemString(Ln)
                                            SItemString(Ln) = RPCode1
                                        End If
                                    Next
                                Next
                                Call PrintStyle()
                                ' Cells are printed in header-column order. Each header position
                                ' prints the first cell whose column equals it exactly, so a cell
                                ' at any other column is dropped. Print adds no line end, and a
                                ' TAB to a column left of the current position moves to the next
                                ' line. NII records where the last cell ends, so "ABC" at column
                                ' 10 gives 14, where the closing bar goes.
                                For i = 1 To UMRet
                                    For Line11 = 1 To RDetail
                                        If (ProdColHeader(i) = SPrintCol(Line11)) Then
                                            If (Mytable900.Fields("hline").Value = False) Then
                                                Print(1, TAB(ProdColHeader(i)), SItemString(Line11))
                                            Else
                                                Print(1, TAB(ProdColHeader(i)), "|" & SItemString(Line11))
                                            End If
                                            NII = ProdColHeader(i) + Len(SItemString(Line11)) + 1
                                            Exit For

                                        End If
                                    Next Line11
                                Next i
                                If (Mytable900.Fields("hline").Value = False) Then
                                Else
                                    Print(1, TAB(NII), "|")
                                End If
                                ' page2 repeats the same cells shifted right by page2pos. For
                                ' example, with page2pos 70, a cell at column 10 prints at column
                                ' 80.
                                If (Mytable900.Fields("page2").Value = True) Then
                                    Dim Page2Ln As Object = Mytable900.Fields("page2pos").Value
                                    For i = 1 To UMRet
                                        For Line11 = 1 To RDetail
                                            If (ProdColHeader(i) = SPrintCol(Line11)) Then
                                                If (Mytable900.Fields("hline").Value = False) Then
                                                    Print(1, TAB(Page2Ln + ProdColHeader(i)), SItemString(Line11))
                                                Else
                                                    Print(1, TAB(Page2Ln + ProdColHeader(i)), "|" & SItemString(Line11))
                                                End If
                                                NII = Page2Ln + ProdColHeader(i) + Len(SItemString(Line11)) + 1
                                                Exit For

                                            End If
                                        Next Line11
                                    Next i
                                    If (Mytable900.Fields("hline").Value = False) Then
                                    Else
                                        Print(1, TAB(NII), "|")
                                    End If
                                End If
                                D1 = D1 + 1

                                ' While name lines remain, control returns to SReplace before the
                                ' serial number increases, so SNo and the page checks below
                                ' advance once per product.
                                If (PrintItemCount < PrintItemLine) Then
                                    GoTo SReplace
                                End If
                                SNo = SNo + 1

                                ' When orgrate is positive, an extra line at actualratecol shows
                                ' it. Scheme 1 adds the scheme text and scheme 2 leaves it out.
                                ' Either way the line is counted.
                                If (Mytable6.Fields("orgrate").Value > 0) Then

                                    Dim RPos As Object = Mytable900.Fields("actualratecol").Value
                                    If (Mytable900.Fields("actualratescheme").Value = 1) Then

                                        Print(1, TAB(RPos), "Actual Rate =" + DecimalUpto24Num(Str(Mytable6.Fields("orgrate").Value)) + " [Scheme=" + LTrim(RTrim(Mytable6.Fields("scheme").Value)) + "]")
                                        D1 = D1 + 1
                                    ElseIf (Mytable900.Fields("actualratescheme").Value = 2) Then
                                        Print(1, TAB(RPos), "Actual Rate =" + DecimalUpto24Num(Str(Mytable6.Fields("orgrate").Value)))
                                        D1 = D1 + 1
                                    End If
                                End If
                                Print(1, Chr(27) & "!" & Chr(0) & Chr(27) & "-" & Chr(48))

                                ' A dashed rule of prodlinesize characters is printed after every
                                ' vlinesize-th product. For example, size 5 puts one after
                                ' products 5, 10 and so on.
                                If (Mytable900.Fields("vline").Value = True) Then
                                    If (SNo Mod Mytable900.Fields("vlinesize").Value) = 0 Then
                                        PrintLine(1, TAB(1), New String("-"c, Mytable900.Fields("prodlinesize").Value))
                                        D1 = D1 + 1
                                    End If
                                End If
                                ' The cursor moves forward before the page checks so that EOF
                                ' tells them whether the row just printed was the invoice's last.
                                Mytable6.MoveNext()
                                ' In mode 0, a page ends whenever D1 plus footersize plus 1 is a
                                ' multiple of the page length. For example, a page of 66 with
                                ' footer 10 breaks at D1 55. IntselPS is not set here, so no page
                                ' header is printed. Each page then gets the footer and starts
                                ' again with the company head.
                                If (Mytable900.Fields("pagewithoutheader").Value = 0) Then
                                    If (PrnLine > 0 AndAlso (D1 + Mytable900.Fields("footersize").Value + 1) Mod PrnLine = 0) Then
                                        PrintLine(1, TAB(PageBreakCol), "Pg: " & PC & " Cont.. on Pg: " & PC + 1)
                                        GoTo PageBreak
                                    End If
                                Else
                                    ' The other modes check exact line positions. Breaking with
                                    ' IntselPS 0 keeps the footer on this page, while IntselPS 1
                                    ' asks for a page header first. Example on a 66-line page with
                                    ' footer 12: if the last row leaves D1 at 60, 60+12 is over
                                    ' 66, so four blank lines bring D1 to 64. The two-line
                                    ' continuation note then fills the page and the footer moves
                                    ' to the next one.
                                    If (PrnLine > 0) Then
                                        If (D1 + Mytable900.Fields("footersize").Value + 1) = PrnLine Then

                                            If (LTrim(RTrim(Mytable900.Fields("IntimationPrintName").Value)) = "1") Then
                                                IntselPS = 0
                                                GoTo PageBreak
                                            End If
                                            If (D1 + 2) = PrnLine Then
                                                PrintLine(1, TAB(PageBreakCol), "Pg: " & PC & " Cont.. on Pg: " & PC + 1)
                                                D1 = D1 + 1
                                                PrintLine(1, TAB(PageBreakCol), "  ")
                                                D1 = D1 + 1
                                                GoTo PageBreak
                                            End If
                                            If (Mytable6.EOF) Then
                                                IntselPS = 0
                                                GoTo PageBreak
                                            End If
                                        Else
                                            If (D1 + 2) = PrnLine Then
                                                PrintLine(1, TAB(PageBreakCol), "Pg: " & PC & " Cont.. on Pg: " & PC + 1)
                                                D1 = D1 + 1
                                                PrintLine(1, TAB(PageBreakCol), "  ")
                                                D1 = D1 + 1
                                                IntselPS = 1
                                                GoTo PageBreak
                                            End If
                                            If (Mytable6.EOF) Then
                                                If ((D1 + Mytable900.Fields("footersize").Value) <= PrnLine) Then
                                                    IntselPS = 0
                                                    GoTo PageBreak
                                                End If
                                                For PadLp = 1 To PrnLine - (D1 + 2)
                                                    PrintLine(1, TAB(1), " ")
                                                    D1 = D1 + 1
                                                Next
                                                PrintLine(1, TAB(PageBreakCol), "Pg: " & PC & " Cont.. on Pg: " & PC + 1)
                                                D1 = D1 + 1
                                                PrintLine(1, TAB(PageBreakCol), "  ")
                                                D1 = D1 + 1
                                                IntselPS = 1
                                                GoTo PageBreak
                                            End If
                                        End If
                                    End If
                                End If
                                ' prodlinespace blank lines follow each product and are counted.
                                ' The break checks then run again because the spacing can reach
                                ' the break point. This second set has no IntimationPrintName
                                ' case.
                                If (Mytable900.Fields("prodlinespace").Value > 0) Then
                                    D1 = D1 + Mytable900.Fields("prodlinespace").Value
                                    For SpLp = 1 To Mytable900.Fields("prodlinespace").Value
                                        PrintLine(1, TAB(1))
                                    Next
                                End If

                                If (Mytable900.Fields("pagewithoutheader").Value = 0) Then
                                    If ((PrnLine > 0 AndAlso (D1 + Mytable900.Fields("footersize").Value + 1) Mod PrnLine = 0)) Then
                                        PrintLine(1, TAB(PageBreakCol), "Pg: " & PC & " Cont.. on Pg: " & PC + 1)
                                        GoTo PageBreak
                                    End If
                                Else
                                    If (PrnLine > 0) Then
                                        If (D1 + Mytable900.Fields("footersize").Value + 1) = PrnLine Then
                                            If (D1 + 2) = PrnLine Then
                                                PrintLine(1, TAB(PageBreakCol), "Pg: " & PC & " Cont.. on Pg: " & PC + 1)
                                                D1 = D1 + 1
                                                PrintLine(1, TAB(PageBreakCol), "  ")
                                                D1 = D1 + 1
                                                GoTo PageBreak
                                            End If
                                            If (Mytable6.EOF) Then
                                                IntselPS = 0
                                                GoTo PageBreak
                                            End If
                                        Else
                                            If (D1 + 2) = PrnLine Then
                                                PrintLine(1, TAB(PageBreakCol), "Pg: " & PC & " Cont.. on Pg: " & PC + 1)
                                                D1 = D1 + 1
                                                PrintLine(1, TAB(PageBreakCol), "  ")
                                                D1 = D1 + 1
                                                IntselPS = 1
                                                GoTo PageBreak
                                            End If
                                            If (Mytable6.EOF) Then
                                                If ((D1 + Mytable900.Fields("footersize").Value) <= PrnLine) Then
                                                    IntselPS = 0
                                                    GoTo PageBreak
                                                End If
                                                For PadLp = 1 To PrnLine - (D1 + 2)
                                                    PrintLine(1, TAB(1), " ")
                                                    D1 = D1 + 1
                                                Next
                                                PrintLine(1, TAB(PageBreakCol), "Pg: " & PC & " Cont.. on Pg: " & PC + 1)
                                                D1 = D1 + 1
                                                PrintLine(1, TAB(PageBreakCol), "  ")
                                                D1 = D1 + 1
                                                IntselPS = 1
                                                GoTo PageBreak
                                            End If
                                        End If
                                    End If
                                End If
                                If (Mytable6.EOF) Then
                                    Exit While
                                End If
                            End While

                        End If
                        ' With no product header, the remaining rows are skipped unprinted so that
                        ' EOF holds for the totals and footer steps.
                        If (Cust1 = True) Then
                            Do While Not Mytable6.EOF
                                Mytable6.MoveNext()
                            Loop
                        End If
                        ' With pageend 0 and e&oe off, credit detail is printed before the fill
                        ' lines. A layout row named after this one with "_return" appended selects
                        ' the custom credit routine. D1 is replaced by the returned value, not
                        ' increased by it.
                        If (Mytable900.Fields("pageend").Value = 0) Then
                            If (Mytable900.Fields("e&oe").Value = False) Then
                                R1 = LTrim(RTrim(Mytable900.Fields("recordname").Value)) & "_return"

                                If (MytableRet.State = 1) Then MytableRet.Close()
                                MytableRet.Open("select recordname from distributionparameter where ucase(recordname) ='" & Replace(CStr(R1), "'", "''") & "'", GlobalConnection, 3, -1)

                                If (MytableRet.RecordCount > 0) Then
                                    CreditLines = CreditDetailPrint4444Custom(Mytable4.Fields("invno").Value, PC, Mytable4.Fields("pcode").Value, Mytable4.Fields("invdate").Value, D1, R1, Mytable4, EntryTable)
                                Else
                                    CreditLines = CreditDetailPrint4444(Mytable4.Fields("invno").Value, Val(PC), Mytable4.Fields("pcode").Value, Mytable4.Fields("invdate").Value, D1, EntryTable)
                                End If

                                D1 = CreditLines
                            End If

                            ' The page is filled down to the footer. For example, with a page of
                            ' 66, D1 40 and footer 12, 13 fill lines are printed. Each one is
                            ' blank, or shows bars at the header columns when hline is on with
                            ' hlinestyle 1. A count of 0 or less prints none.
                            For FillLp = 1 To Mytable900.Fields("pagelength").Value - (D1 + Mytable900.Fields("footersize").Value + 1)
                                Call PrintStyle()
                                If Mytable900.Fields("hline").Value = False Then
                                    PrintLine(1, " ")
                                Else
                                    If Mytable900.Fields("hlinestyle").Value = 1 Then
                                        For i = 1 To UMRet
                                            For Line11 = 1 To RDetail
                                                If (ProdColHeader(i) = SPrintCol(Line11)) Then
                                                    Print(1, TAB(ProdColHeader(i)), "|")
                                                    NII = ProdColHeader(i) + Len(SItemString(Line11)) + 1
                                                    Exit For

                                                End If
                                            Next Line11
                                        Next i
                                    End If
                                End If
                                If (Mytable900.Fields("hline").Value = False) Then

                                Else
                                    If (Mytable900.Fields("hlinestyle").Value = 1) Then
                                        Print(1, TAB(NII), "|")
                                    End If
                                End If
                                If (Mytable900.Fields("page2").Value = True) Then
                                    Dim Page2Ln As Object = Mytable900.Fields("page2pos").Value
                                    If Mytable900.Fields("hline").Value = False Then
                                        Print(1, " ")
                                    Else
                                        If Mytable900.Fields("hlinestyle").Value = 1 Then
                                            For i = 1 To UMRet
                                                For Line11 = 1 To RDetail
                                                    If (ProdColHeader(i) = SPrintCol(Line11)) Then
                                                        Print(1, TAB(Page2Ln + ProdColHeader(i)), "|")
                                                        NII = Page2Ln + ProdColHeader(i) + Len(SItemString(Line11)) + 1
                                                        Exit For

                                                    End If
                                                Next Line11
                                            Next i
                                        End If
                                    End If
                                    If (Mytable900.Fields("hline").Value = False) Then

                                    Else
                                        If (Mytable900.Fields("hlinestyle").Value = 1) Then
                                            Print(1, TAB(NII), "|")
                                        End If
                                    End If

                                End If
                                D1 = D1 + 1

                                Print(1, Chr(27) & "!" & Chr(0) & Chr(27) & "-" & Chr(48))
                            Next
                            Print(1, TAB(1), Chr(18))
                        End If
                        Dim TotCellCount As Object = 0
                        If (Mytable900.Fields("privatemark").Value = True) Then
                            If (Len(LTrim(RTrim(Mytable900.Fields("privatemarkprint").Value))) > 0) Then
                                TotCellCount = TotCellCount + 1
                                SNCPrintCol(TotCellCount) = Mytable900.Fields("privatemarkcol").Value
                                ' The private mark cell joins the layout's label with the
                                ' invoice's privatemark value. It is only added when the label is
                                ' not blank.
                                SNCItemString(TotCellCount) = Mytable900.Fields("privatemarkprint").Value + LTrim(RTrim(Mytable4.Fields("privatemark").Value))
                            End If
                        End If
                        If (IsDBNull(Mytable900.Fields("noofitemprint").Value) = False) Then

                            TotCellCount = TotCellCount + 1
                            SNCPrintCol(TotCellCount) = Mytable900.Fields("noofitemcol").Value
                            SNCItemString(TotCellCount) = Mytable900.Fields("noofitemprint").Value + " " + LTrim(Str(Mytable4.Fields("noitem").Value))
                        End If

                        If (Mytable900.Fields("totalcases").Value = True) Then
                            ' The case total keeps any fraction. For example, 2.5 is printed as "
                            ' 2.5" in the 5-wide field.
                            DisRs.Value = RSet(LTrim(RTrim(Str(TotSCases))), Len(DisRs.Value))
                            TotCellCount = TotCellCount + 1
                            SNCPrintCol(TotCellCount) = Mytable900.Fields("casescol").Value
                            SNCItemString(TotCellCount) = DisRs.Value
                        End If

                        If (Mytable900.Fields("totalqty").Value = True) Then
                            TotCellCount = TotCellCount + 1
                            SNCPrintCol(TotCellCount) = Mytable900.Fields("qtycol").Value
                            ' The L and default branches both RSet the quantity total into Qty's
                            ' 10 columns. C centres it in a width equal to the total's own length.
                            If (UCase(LTrim(RTrim(Mytable900.Fields("qtyalign").Value))) = "L") Then
                                Qty.Value = RSet(LTrim(RTrim(Str(KQty))), Len(Qty.Value))
                                SNCItemString(TotCellCount) = Qty.Value
                            ElseIf (UCase(LTrim(RTrim(Mytable900.Fields("qtyalign").Value))) = "C") Then
                                SNCItemString(TotCellCount) = AlignCentre(LTrim(RTrim(KQty)), Len(KQty))
                            Else
                                Qty.Value = RSet(LTrim(RTrim(Str(KQty))), Len(Qty.Value))
                                SNCItemString(TotCellCount) = Qty.Value
                            End If
                        End If

                        ' With totalqty on, the free total is added to the quantity cell; with it
                        ' off, the free total gets its own cell at the qty column.
                        If (Mytable900.Fields("totalfree").Value = True) Then
                            Dim TFree As Object
                            If (Mytable900.Fields("totalqty").Value = False) Then
                                TotCellCount = TotCellCount + 1
                                SNCPrintCol(TotCellCount) = Mytable900.Fields("qtycol").Value
                                SNCItemString(TotCellCount) = "0"
                            End If
                            ' TFree reads the cell it is about to replace as a number and adds the
                            ' free total. With quantity 100 and free 10 the cell shows 110. With
                            ' the quantity total off, the new cell starts at "0" and shows the
                            ' free total alone.
                            TFree = SafeDosValueToDouble(SNCItemString(TotCellCount), 0.0) + SafeDosValueToDouble(KFree, 0.0)
                            Qty.Value = RSet(LTrim(RTrim(Str(TFree))), Len(Qty.Value))
                            If (UCase(LTrim(RTrim(Mytable900.Fields("qtyalign").Value))) = "L") Then
                                Qty.Value = LSet(LTrim(RTrim(Qty.Value)), Len(Qty.Value))
                                SNCItemString(TotCellCount) = Qty.Value
                            ElseIf (UCase(LTrim(RTrim(Mytable900.Fields("qtyalign").Value))) = "C") Then
                                SNCItemString(TotCellCount) = AlignCentre(LTrim(RTrim(TFree)), Len(TFree))
                            Else
                                Qty.Value = RSet(LTrim(RTrim(Qty.Value)), Len(Qty.Value))
                                SNCItemString(TotCellCount) = Qty.Value
                            End If
                        End If

                        If (Mytable900.Fields("nettotal").Value = True) Then
                            Dim rsNet As Object = 0
                            ' Math.Round with no mode rounds halves to the even whole number, so
                            ' 1234.5 gives 1234 and 1235.5 gives 1236. The result is then printed
                            ' with .00.
                            rsNet = Math.Round(TotGross, 0)
                            Qty.Value = RSet(Format(rsNet, "######0.00"), Len(Qty.Value))
                            TotCellCount = TotCellCount + 1
                            SNCPrintCol(TotCellCount) = Mytable900.Fields("netsaleamountcol").Value
                            SNCItemString(TotCellCount) = Qty.Value
                        End If
                        ' The totals cells are swapped so that lower columns come first. For
                        ' example, columns 30, 5, 12 end as 5, 12, 30. They are then printed on
                        ' one line at those columns.
                        For TotLp = 1 To TotCellCount
                            For TotLn = 1 To TotCellCount - 1
                                If (SNCPrintCol(TotLn) > SNCPrintCol(TotLp)) Then
                                    AGCount = SNCPrintCol(TotLp)
                                    SNCPrintCol(TotLp) = SNCPrintCol(TotLn)
                                    SNCPrintCol(TotLn) = AGCount
                                    RPCode1 = SNCItemString(TotLp)
                                    SNCItemString(TotLp) = SNCItemString(TotLn)
                                    SNCItemString(TotLn) = RPCode1
                                End If
                            Next
                        Next

                        Call PrintStyle()
                        For TotLp = 1 To TotCellCount
                            Print(1, TAB(SNCPrintCol(TotLp)), SNCItemString(TotLp))
                        Next
                        Print(1, Chr(27) & "!" & Chr(0) & Chr(27) & "-" & Chr(48))
                        Print(1, TAB(1), Chr(18))

                        D1 = D1 + 1

                        Dim MfgCount As Object = 0
                        For AGLp = 1 To NoOfAccountGroup
                            If (MfgMrpArr(AGLp) > 0) Then
                                MfgCount = MfgCount + 1
                            End If
                        Next
                        MfgCount = 0
                        Print(1, Chr(18))
                        TotPageAmt = 0
' This point is reached by falling through after an invoice's totals, or by a jump from a
' page-break check with IntselPS set there. IntselPS keeps its last value between pages and
' invoices.
PageBreak:
                        If (IntselPS = 1) Then
                            ' Styles below 5 print the page header without a carried amount. Style
                            ' 6 passes the running TotPageAmt and the party name. Both styles
                            ' count the header lines and advance PC.
                            If (Mytable900.Fields("pagewithoutheader").Value < 5) Then
                                Dim RetHeadLine As Object = 0
                                D1 = 0
                                RetHeadLine = PageBreake4444(InvNo, Mytable900.Fields("PageHeaderSize").Value, PC, Mytable4.Fields("pcode").Value, Mytable4.Fields("invdate").Value, 0, "")
                                D1 = D1 + RetHeadLine
                                PC = PC + 1
                            ElseIf (Mytable900.Fields("pagewithoutheader").Value = 5) Then
                                ' Mode 5 only prints a header here once the rows are done,
                                ' reprinting the company head so the footer lands on a fresh page.
                                ' Mid-invoice pages in mode 5 get their head from the next pass of
                                ' the page loop.
                                If (Mytable6.EOF) Then
                                    D1 = 0
                                    If (Mytable900.Fields("companyhead").Value = True) Then
                                        If (Mytable900.Fields("customhead").Value = False) Then
                                            KHeadR = CompanyHeadDosGeneral4Half()
                                        Else
                                            Dim RetHead As Short = 0
                                            KHeadR = HeaderDosGeneralCustom(Mytable4, RetHead)
                                        End If
                                        D1 = D1 + KHeadR
                                    End If
                                End If
                            ElseIf (Mytable900.Fields("pagewithoutheader").Value = 6) Then
                                Dim RetHeadLine As Object = 0
                                D1 = 0
                                RetHeadLine = PageBreake4444(InvNo, Mytable900.Fields("PageHeaderSize").Value, PC, Mytable4.Fields("pcode").Value, Mytable4.Fields("invdate").Value, Val(TotPageAmt), Mytable4.Fields("party_nm").Value)
                                D1 = D1 + RetHeadLine
                                PC = PC + 1
                            End If
                        End If
                        ' The footer is printed on every page in mode 0, and in other modes only
                        ' once the rows are exhausted.
                        If (Mytable900.Fields("pagewithoutheader").Value = 0 Or Mytable6.EOF) Then
                            ' CreditLines 0 means the credit detail has not been printed yet, which is
                            ' the case when pageend is non-zero. It is printed here before the
                            ' footer.
                            If (CreditLines = 0 And Mytable6.EOF) Then
                                If (Mytable900.Fields("e&oe").Value = False) Then
                                    R1 = LTrim(RTrim(Mytable900.Fields("recordname").Value)) & "_return"
                                    If (MytableRet.State = 1) Then MytableRet.Close()
                                    MytableRet.Open("select recordname from distributionparameter where ucase(recordname) ='" & Replace(CStr(R1), "'", "''") & "'", GlobalConnection, 3, -1)
                                    If (MytableRet.RecordCount > 0) Then
                                        CreditLines = CreditDetailPrint4444Custom(Mytable4.Fields("invno").Value, PC, Mytable4.Fields("pcode").Value, Mytable4.Fields("invdate").Value, D1, R1, Mytable4, EntryTable)
                                    Else
                                        CreditLines = CreditDetailPrint4444(Mytable4.Fields("invno").Value, Val(PC), Mytable4.Fields("pcode").Value, Mytable4.Fields("invdate").Value, D1, EntryTable)
                                    End If
                                    D1 = 0
                                    D1 = D1 + CreditLines
                                End If
                            End If
                            ' With pageend 0, space is inserted up to the footer and then the
                            ' footer follows. Otherwise the footer comes first and the space after
                            ' it runs to the page length. Either way, the returned line counts are
                            ' added to D1.
                            If (Mytable900.Fields("pageend").Value = 0) Then
                                Dim RSpace As Object
                                RSpace = InsertSpace(Mytable900.Fields("pagelength").Value - (D1 + Mytable900.Fields("footersize").Value), ProdColHeader, SPrintCol, SItemString, UMRet, RDetail)
                                D1 = D1 + RSpace
                                KHeadR = FooterDosGeneralCustom(MfgNameArr, MfgMrpArr, MfgOrgMrpArr, FooterInvNo, SMFTotal1, SMFTotal, MFTotal, Val(FooterTotal), PRS1, PRS2, Mytable4, D1, 0, CStr(EntryTable))
                                D1 = D1 + KHeadR
                            Else
                                KHeadR = FooterDosGeneralCustom(MfgNameArr, MfgMrpArr, MfgOrgMrpArr, FooterInvNo, SMFTotal1, SMFTotal, MFTotal, Val(FooterTotal), PRS1, PRS2, Mytable4, D1, 0, CStr(EntryTable))
                                D1 = D1 + KHeadR
                                Dim RSpace As Object
                                RSpace = InsertSpace(Mytable900.Fields("pagelength").Value - D1, ProdColHeader, SPrintCol, SItemString, UMRet, RDetail)
                                D1 = D1 + RSpace
                            End If
                        End If
                        Dim RIntimation As String = ""
                        If Not IsDBNull(Mytable900.Fields("IntimationPrintName").Value) Then
                            RIntimation = Mytable900.Fields("IntimationPrintName").Value
                        End If
                        ' When IntimationPrintName is "1" and rows remain, modes 0, 1 and 5 start
                        ' a full new page, with mode 5 first padding to the page end and printing
                        ' the continuation note. Other modes only repeat the product header. When
                        ' no rows remain, the page loop ends.
                        If (LTrim(RTrim(RIntimation)) = "1") Then
                            If Not Mytable6.EOF Then
                                If (Mytable900.Fields("pagewithoutheader").Value = 0 Or Mytable900.Fields("pagewithoutheader").Value = 1 Or Mytable900.Fields("pagewithoutheader").Value = 5) Then
                                    If (Mytable900.Fields("pagewithoutheader").Value = 5) Then
                                        Dim RemLines As Object = 0
                                        RemLines = Mytable900.Fields("pagelength").Value - (D1 + 1)
                                        For LineLp = 1 To RemLines
                                            If (Mytable900.Fields("pagelength").Value = (D1 + 2)) Then
                                                PrintLine(1, TAB(PageBreakCol), "Pg: " & PC & " Cont.. on Pg: " & PC + 1)
                                                D1 = D1 + 1
                                                Exit For
                                            End If
                                            PrintLine(1, " ")
                                            D1 = D1 + 1
                                        Next
                                    End If
                                    Continue Do
                                End If
                                Continue While
                            End If
                            Exit Do
                        End If
                        ' Without intimation, a page with rows left in modes 0, 1 or 5 starts a
                        ' full new page, and mode 5 pads the rest of the page with blank lines
                        ' first. Other modes fall through to repeat the product header. When no
                        ' rows remain, the loop is left.
                        If Not Mytable6.EOF Then
                            If (Mytable900.Fields("pagewithoutheader").Value = 0 Or Mytable900.Fields("pagewithoutheader").Value = 1 Or Mytable900.Fields("pagewithoutheader").Value = 5) Then
                                If (Mytable900.Fields("pagewithoutheader").Value = 5) Then
                                    For LineLp = 1 To Mytable900.Fields("pagelength").Value - D1
                                        PrintLine(1, " ")
                                    Next
                                End If
                                Continue Do
                            End If
                        Else
                            Exit While
                        End If
                    End While
                    Exit Do
                Loop
                ' When InterestDiscountPrint4444 returns a positive value, lastlinesapace line
                ' feeds are written after it.
                If (Mytable900.Fields("interestdiscountbillprint").Value = True) Then

                    d = InterestDiscountPrint4444(Mytable4.Fields("pcode").Value, Mytable4.Fields("invno").Value, Mytable4.Fields("invdate").Value, Mytable4.Fields("gross").Value)

                    If (d > 0) Then
                        For SpaceLp = 1 To Mytable900.Fields("lastlinesapace").Value
                            Print(1, Chr(10))
                        Next
                    End If
                End If
                ' Pads the invoice to the full page length unless D1 already reaches it. The extra
                ' lines below are then added after every invoice.
                If (Mytable900.Fields("pagelength").Value > 0) Then
                    If (D1 >= Mytable900.Fields("pagelength").Value) Then
                    Else
                        FdPgLen = Mytable900.Fields("pagelength").Value - D1
                        For SpaceLp = 1 To FdPgLen
                            PrintLine(1, " ")
                        Next
                    End If
                End If
                If (Mytable900.Fields("extralines").Value <= 0) Then
                Else
                    For LineLp = 1 To Mytable900.Fields("extralines").Value
                        PrintLine(1, " ")
                    Next
                End If
                Mytable4.MoveNext()
            Loop
        Next
        ' TearOffPrint closes the pair opened by TearOff before the file is closed. The function
        ' returns the PFile text it was given.
        Call TearOffPrint()
        FileClose(1)
        InvoicePrintDosGeneral4444Half = PFile
        Exit Function

        MsgBox(Err.Description)
        Resume Next

    End Function

End Module
