' Writes one or more vouchers, chosen by number from a caller-named master table and its detail
' table, to a printer text file as fixed-column lines with ESC/P control codes. The layout comes
' from the distributionparameter row named by RecPrintName: which columns print and where, the
' page length, headers, footers and rule lines. For each copy and each voucher it prints a header,
' then one line per detail row (party name and amounts, optionally repeated side by side), then
' adjustment lines, then a footer fed with running Dr and Cr totals, and finally pads to the page
' length. Page breaks jump forward to the SlipFooter label and back to the Back label, so the
' order of those labels inside the Do loop carries the paging logic.
Imports Microsoft.VisualBasic.Compatibility.VB6

Partial Module pmsModDos2

    ''' <summary>
    ''' Inv_No is a comma-separated list of voucher numbers, Mtable and Dtable name the master and
    ''' detail tables, Ncopy repeats the whole run, and PFile is the output file name under
    ''' WAreaAppPath. Inv_No is ByVal, so rewriting it below does not change the caller's string.
    ''' </summary>
    Public Sub MoneyPrintDosGeneral4444Half(ByVal Inv_No As String, Optional ByRef RecPrintName As String = "", Optional ByRef Ncopy As Short = 1, Optional ByVal Mtable As String = "", Optional ByVal Dtable As String = "", Optional ByRef PFile As String = "")
        ' Any failing statement is skipped and execution carries on with the next one, so a failed
        ' query or a missing field shows up only as missing or blank output, never as an
        ' exception.
        On Error Resume Next
        Dim Mytable6 As New ADODB.Recordset
        Dim rsInvoiceAdj2 As New ADODB.Recordset
        Dim rssaleInvAdj2 As New ADODB.Recordset
        Dim rsInvoiceAdjOPb As New ADODB.Recordset
        Dim mymoneytable As New ADODB.Recordset
        Dim PartyGroupRs As ADODB.Recordset

        ' These are declared As Object, so arithmetic and comparisons on them are late-bound and
        ' follow the type of whatever field value is assigned.
        Dim SlipPageLength As Object
        Dim Re As Object
        Dim RRc As Object
        Dim PageHeadSize As Object
        Dim sjk As Object
        Dim XX As Object
        Dim Tno As Object
        Dim VAdj As Object
        Dim CrAmt As Object
        Dim HRight As Object
        Dim Xpos2 As Object
        Dim vv As Object
        Dim rowno1 As Object
        Dim RowIdx As Object
        Dim p As Object
        Dim q As Object
        Dim nCol As Object
        Dim LT As Object
        Dim prevIdx As Object
        Dim colIdx As Object
        Dim noOfItemNo As Object
        Dim itemA As Object
        Dim itemB As Object
        Dim ProdCount As Object
        Dim prodIdx As Object
        Dim ItemCount As Object
        Dim NoOfProducts As Object
        Dim ItemTotal As Object
        Dim AdjToType As Object
        Dim Ida As Object
        Dim Idb As Object
        Dim padLine As Object
        Dim totdramount As Object
        Dim totcramount As Double

        Dim CurVoucherNo As String
        Dim xPosition As Short
        Dim MP As Short
        Dim col As Short

        Dim Rupees As Double
        ' Amounts are right-aligned into these fixed widths; for example, 1234.5 is formatted as
        ' "1234.50" and set into 9 characters as "  1234.50".
        Dim AmtCell As New FixedLengthString(9)
        Dim ChequeAmount As New FixedLengthString(11)
        ' xyarray and xyarrayCode hold the header column positions filled by
        ' ProdColumnHeaderAccount. xArr and xArrCode hold the current row's columns at indexes 1
        ' to nCol, of which this code fills at most four.
        Dim xyarray(20) As Short
        Dim xyarrayCode(20) As String
        Dim xArr(20) As Short
        Dim xArrCode(20) As String

        Dim noOfItemRef(10) As Short
        Dim noOfItemText(10) As String
        Dim SP() As String
        Dim TT(), TSA(), MTEx(), SRef(), ACRef() As Double
        Dim PrintBufferValue() As String
        Dim PrintBufferTotal() As Double
        Dim PrintBufferAdjLine() As String

        Dim VoucherNos() As String
        ' Each entry is quoted with its apostrophes doubled to build an SQL IN list; for example,
        ' input 101,10'2 becomes '101','10''2'.
        VoucherNos = Split(Inv_No, ",")

        Dim vn As Short
        vn = 0
        Inv_No = ""
        For vn = 0 To UBound(VoucherNos)
            If Inv_No = "" Then
                Inv_No = "'" & Replace(VoucherNos(vn), "'", "''") & "'"
            Else
                Inv_No = Inv_No & ",'" & Replace(VoucherNos(vn), "'", "''") & "'"
            End If
        Next


        ' These recordsets are declared outside this sub and may still be open from an earlier
        ' call, so each is closed before it is reopened.
        If Mytable1000.State = ADODB.ObjectStateEnum.adStateOpen Then Mytable1000.Close()
        If Mytable328.State = ADODB.ObjectStateEnum.adStateOpen Then Mytable328.Close()
        If Mytable900.State = ADODB.ObjectStateEnum.adStateOpen Then Mytable900.Close()
        If Mytable901.State = ADODB.ObjectStateEnum.adStateOpen Then Mytable901.Close()
        ' Cursor type 3 is a static ADO cursor, which gives a usable RecordCount and allows
        ' MoveFirst to rewind.
        Mytable1000.Open("select  * from company", GlobalConnection, 3, -1)
        Mytable328.Open("select  * from parameter", GlobalConnection, 3, -1)
        ' Sorting by mdate and then mno makes vouchers print in date order, whatever order Inv_No
        ' listed them in.
        mymoneytable.Open("select  [" & Mtable & "].* from [" & Mtable & "] where mno in (" & Inv_No & ")  order by mdate,mno", GlobalConnection, 3, -1)

        ' Mytable900 supplies every layout flag and column position read below; both layout
        ' queries are keyed by the same recordname.
        Mytable900.Open("select  * from distributionparameter where recordname='" & Replace(RecPrintName, "'", "''") & "'", GlobalConnection, 3, -1)
        Mytable901.Open("select  * from distributionpara where recordname='" & Replace(RecPrintName, "'", "''") & "'", GlobalConnection, 3, -1)
        ' Re is used below as the number of filled entries in xyarray, and each row column is
        ' printed only where its position equals one of these header positions.
        Re = ProdColumnHeaderAccount(xyarray, xyarrayCode)

        PartyGroupRs = New ADODB.Recordset
        ' These are the parties whose account type is group 20 or a group directly under it; their
        ' codes become the SP list handed to the footer.
        PartyGroupRs.Open("select  party.* from party where accounttype in (select groupaccount.groupaccno from groupaccount where groupaccno = 20 or groupunder = 20) order by accountorder,pname", GlobalConnection, 3, -1)
        Dim Y As Short
        Y = 0
        If PartyGroupRs.RecordCount > 0 Then
            PartyGroupRs.MoveFirst()

            ' Y is counted by walking the records, and it sizes SP, TT and TSA so that indexes 1
            ' to Y are usable; index 0 stays unused.
            While Not PartyGroupRs.EOF
                Y = Y + 1
                PartyGroupRs.MoveNext()
            End While
        End If
        ReDim SP(Y)
        ReDim TT(Y)
        ReDim TSA(Y)
        rowno1 = 0
        If PartyGroupRs.RecordCount > 0 Then
            PartyGroupRs.MoveFirst()
            While Not PartyGroupRs.EOF
                rowno1 = rowno1 + 1
                ' Str puts a leading space before positive numbers, and LTrim removes it, so SP
                ' holds bare code text.
                SP(rowno1) = LTrim(Str(PartyGroupRs.Fields("pcode").Value))
                PartyGroupRs.MoveNext()
            End While
        End If


        ' File number 1 is the channel for every Print and PrintLine below, and it is closed only
        ' after all copies are written.
        FileOpen(1, WAreaAppPath & PFile, OpenMode.Output)

        ' TearOff runs once before the copies and TearOffPrint runs once after them.
        TearOff()

        ReDim MTEx(20)
        ReDim SRef(20)
        ReDim ACRef(20)
        Dim SlipSnoText As New FixedLengthString(6)

        '------------------------------------------------------------------------------
        For vv = 1 To Ncopy
            ' The master recordset is rewound for each copy, so every copy reprints every voucher;
            ' with Ncopy 0 the file holds only the tear-off output.
            If mymoneytable.RecordCount > 0 Then mymoneytable.MoveFirst()
            While Not mymoneytable.EOF
                CurVoucherNo = mymoneytable.Fields("mno").Value
                xPosition = 0
                ' TT and TSA are cleared for each voucher because they go to the footer as
                ' per-voucher figures.
                For RowIdx = 1 To Y
                    TT(RowIdx) = 0.0
                    TSA(RowIdx) = 0.0
                Next
                sjk = mymoneytable.Fields("mno").Value
                XX = "'" & sjk & "'"


                ' For a non-JOURNAL voucher flagged as an advance payment, the net effect of the
                ' nested tests is code 7 when Mtable is MONEY and code 6 otherwise.
                If UCase(Mtable) <> "JOURNAL" Then

                    If mymoneytable.Fields("isAdvancePayment").Value = 1 Then
                        If UCase(Mtable) <> "MONEY" Then
                            Call RG_PrepareTaxCalProductWise(XX, 6, 0, "")
                        Else
                            If UCase(Mtable) <> "VOUCHER" Then
                                Call RG_PrepareTaxCalProductWise(XX, 7, 0, "")
                            Else
                                If UCase(Mtable) <> "MJOURNAL" Then
                                    Call RG_PrepareTaxCalProductWise(XX, 777, 0, "")

                                End If
                            End If
                        End If

                    End If
                End If
                If (Mytable6.State = ADODB.ObjectStateEnum.adStateOpen) Then Mytable6.Close()

                ' extralines 1 restricts the detail rows to Dr lines, 2 restricts them to Cr
                ' lines, and any other value takes all lines of the voucher.
                If Mytable900.Fields("extralines").Value = 1 Then
                    Mytable6.Open("select  " & Dtable & ".* from " & Dtable & " where mno ='" & Replace(LTrim(sjk), "'", "''") & "' and acctype='Dr'", GlobalConnection, 3, -1)
                Else
                    If Mytable900.Fields("extralines").Value = 2 Then
                        Mytable6.Open("select  " & Dtable & ".* from " & Dtable & " where mno ='" & Replace(LTrim(sjk), "'", "''") & "' and acctype='Cr'", GlobalConnection, 3, -1)
                    Else
                        Mytable6.Open("select  " & Dtable & ".* from " & Dtable & " where mno ='" & Replace(LTrim(sjk), "'", "''") & "'", GlobalConnection, 3, -1)
                    End If
                End If
                If Mytable6.RecordCount > 0 Then Mytable6.MoveFirst()

                SlipPageLength = Mytable900.Fields("pagelength").Value
                ' The totals build up across every page of one voucher, so a footer printed at a
                ' page break receives the totals so far.
                totdramount = 0
                totcramount = 0

' Back is reached at the start of each voucher and again after each mid-voucher footer; it resets
' the line count and reprints the company header.
Back:
                xPosition = 0
                If Mytable900.Fields("companyhead").Value = True Then
                    If Mytable900.Fields("customhead").Value = False Then
                        RRc = CompanyHeadDosGeneral4Half()
                    Else
                        RRc = HeaderDosGeneralCustom(mymoneytable, 0)
                    End If
                    xPosition = xPosition + RRc
                End If
                Do
                    If (Mytable900.Fields("productheader").Value = False) Then
                    Else
                        If Mytable900.Fields("pheadertype").Value = 1 Then
                            PageHeadSize = MoneyPrintDosGeneral4444HalfPageHead(mymoneytable.Fields("mno").Value, xyarray, xyarrayCode)
                        End If
                        xPosition = xPosition + PageHeadSize
                    End If
                    ' p restarts at 0 on every page, so serial numbers and the vline rule spacing
                    ' restart as well.
                    p = 0
                    q = 0
                    ' The loop resumes from the detail recordset's current position, so after a
                    ' page break it continues with the row after the last one printed.
                    While SafeDosHasCurrentRecord(Mytable6)
                        Tno = Mytable6.Fields("pcode").Value
                        If Mytable3.State = ADODB.ObjectStateEnum.adStateOpen Then Mytable3.Close()
                        ' The party row is fetched only to print its name in the product column.
                        Mytable3.Open("select  * from party where pcode=" & Tno, GlobalConnection, 3, -1)
                        ' VAdj keeps the padjustment of the last Cr row seen, and it decides below
                        ' whether adjustment lines print.
                        If Mytable6.Fields("acctype").Value = "Cr" Then
                            VAdj = Mytable6.Fields("padjustment").Value
                        End If
                        SlipSnoText.Value = RSet(LTrim(Str(p + 1)), Len(SlipSnoText.Value))

                        nCol = 0
                        If Mytable900.Fields("sno").Value = True Then
                            nCol = nCol + 1
                            xArr(nCol) = Mytable900.Fields("snocol").Value
                            ' The serial column shows, for example, "3." for the third row on the
                            ' page.
                            xArrCode(nCol) = LTrim(Str(p + 1)) & "."
                        End If

                        MP = Mytable900.Fields("productprintsize").Value
                        If Mytable900.Fields("product").Value = True Then
                            nCol = nCol + 1
                            xArr(nCol) = Mytable900.Fields("productcol").Value
                            ' The name is cut to MP-1 characters and passed to AlignLeft with
                            ' width MP; with MP 20, at most 19 characters of the name are used.
                            xArrCode(nCol) = AlignLeft(Mid(RTrim(Mytable3.Fields("pname").Value), 1, MP - 1) _
                            , MP)
                        End If

                        If Mytable900.Fields("netsaleamount").Value = True Then
                            CrAmt = SafeDosFieldDouble(Mytable6, "cramount", 0)
                            AmtCell.Value = RSet(Format(Val(CrAmt), "########0.00"), Len(AmtCell.Value))
                            nCol = nCol + 1
                            xArr(nCol) = Mytable900.Fields("netsaleamountcol").Value
                            xArrCode(nCol) = AmtCell.Value
                        End If

                        ' CrAmt is added to the credit total whether or not its column is shown;
                        ' the debit total likewise takes dramount on every row.
                        totcramount = totcramount + Val(CrAmt)
                        AmtCell.Value = RSet(Format(SafeDosFieldDouble(Mytable6, "dramount", 0), "########0.00"), Len(AmtCell.Value))

                        If Mytable900.Fields("amountrate").Value = True Then
                            nCol = nCol + 1
                            xArr(nCol) = Mytable900.Fields("amountratecol").Value
                            xArrCode(nCol) = AmtCell.Value
                        End If
                        totdramount = totdramount + SafeDosFieldDouble(Mytable6, "dramount", 0)
                        ' This exchange sort orders the columns by position and moves their texts
                        ' with them; for example, positions 30, 5, 50 become 5, 30, 50 after the
                        ' first exchange.
                        For col = 1 To nCol
                            For prevIdx = 1 To col - 1
                                If xArr(col) < xArr(prevIdx) Then
                                    rowno1 = xArr(col)
                                    xArr(col) = xArr(prevIdx)
                                    xArr(prevIdx) = rowno1
                                    LT = xArrCode(col)
                                    xArrCode(col) = xArrCode(prevIdx)
                                    xArrCode(prevIdx) = LT
                                End If
                            Next
                        Next
                        PrintStyle()
                        ' For each header position the first row column at the same position is
                        ' printed, and a column whose position matches no header entry is not
                        ' printed.
                        For col = 1 To Re
                            For colIdx = 1 To nCol
                                If xyarray(col) = xArr(colIdx) Then
                                    If Mytable900.Fields("hline").Value = False Then
                                        Print(1, TAB(xyarray(col)), xArrCode(colIdx))
                                    Else
                                        Print(1, TAB(xyarray(col)), "|" & xArrCode(colIdx))
                                    End If
                                    ' HRight ends up just past the last printed column, which is
                                    ' where the closing bar goes when hline is on.
                                    HRight = xyarray(col) + Len(xArrCode(colIdx)) + 1
                                    Exit For
                                End If
                            Next
                        Next
                        If Mytable900.Fields("hline").Value = False Then
                        Else
                            Print(1, TAB(HRight), "|")
                        End If
                        ' page2 prints the same row a second time, shifted right by page2pos
                        ' characters, to produce a side-by-side duplicate.
                        If Mytable900.Fields("page2").Value = True Then
                            Xpos2 = Mytable900.Fields("page2pos").Value
                            For col = 1 To Re
                                For colIdx = 1 To nCol
                                    If xyarray(col) = xArr(colIdx) Then

                                        If Mytable900.Fields("hline").Value = False Then
                                            Print(1, TAB(Xpos2 + xyarray(col)), xArrCode(colIdx))
                                        Else
                                            Print(1, TAB(Xpos2 + xyarray(col)), "|" & xArrCode(colIdx))
                                        End If
                                        HRight = Xpos2 + xyarray(col) + Len(xArrCode(colIdx)) + 1

                                        Exit For
                                    End If
                                Next
                            Next
                            If Mytable900.Fields("hline").Value = False Then
                            Else
                                Print(1, TAB(HRight), "|")
                            End If

                        End If
                        p = p + 1
                        xPosition = xPosition + 1
                        ' ESC ! 0 clears the printer's print modes and ESC - 0 turns off underline
                        ' after each row.
                        Print(1, Chr(27) & "!" & Chr(0) & Chr(27) & "-0")
                        If Mytable900.Fields("vline").Value = True Then

                            ' For example, with vlinesize 5 a dashed rule prodlinesize long
                            ' follows rows 5, 10 and so on, and each rule counts as one line.
                            If ((p Mod Mytable900.Fields("vlinesize").Value) = 0) Then
                                PrintLine(1, TAB(1), New String("-"c, Mytable900.Fields("prodlinesize").Value))
                                xPosition = xPosition + 1
                            End If
                        End If


                        ' Advancing before the page-break test lets the footer path see EOF once
                        ' the last row has printed.
                        Mytable6.MoveNext()
                        ' A page break fires when rows so far, plus the footer height, plus one
                        ' reach a multiple of the page length. With SlipPageLength 33 and footersize 8 it
                        ' fires at xPosition 24 and 57. It jumps to SlipFooter to print the footer, then
                        ' returns to Back to start the next page.
                        If SlipPageLength > 0 AndAlso ((xPosition + Mytable900.Fields("footersize").Value + 1) Mod SlipPageLength = 0) Then
                            PrintLine(1, TAB(60), "Cont.. on Next Page")
                            GoTo SlipFooter
                        End If
                        If Mytable6.EOF Then Exit While
                    End While

                    ' Only one count text can be set here, so noOfItemNo ends as 0 or 1 and the
                    ' following sort has nothing to reorder.
                    noOfItemNo = 0
                    If (Len(LTrim(RTrim(Mytable900.Fields("noofitemprint").Value))) > 0) Then
                        noOfItemNo = noOfItemNo + 1
                        noOfItemRef(noOfItemNo) = Mytable900.Fields("noofitemcol").Value
                        noOfItemText(noOfItemNo) = Mytable900.Fields("noofitemprint").Value
                    End If

                    For itemA = 1 To noOfItemNo
                        For itemB = 1 To noOfItemNo - 1
                            If noOfItemRef(itemB) > noOfItemRef(itemA) Then
                                rowno1 = noOfItemRef(itemA)
                                noOfItemRef(itemA) = noOfItemRef(itemB)
                                noOfItemRef(itemB) = rowno1
                                LT = noOfItemText(itemA)
                                noOfItemText(itemA) = noOfItemText(itemB)
                                noOfItemText(itemB) = LT
                            End If
                        Next
                    Next


                    ' Chr(15) switches the printer to condensed print for the count text and
                    ' adjustment lines, and Chr(18) further down switches it back.
                    Print(1, Chr(15))
                    xPosition = xPosition + 1
                    For itemA = 1 To noOfItemNo
                        Print(1, TAB(noOfItemRef(itemA)), noOfItemText(itemA))
                    Next

                    ' ProdCount counts parties with a positive TT total and, plus 16, sizes the
                    ' adjustment buffers.
                    ProdCount = 0
                    For prodIdx = 1 To Y
                        If TT(prodIdx) > 0 Then
                            ProdCount = ProdCount + 1
                        End If
                    Next
                    ReDim PrintBufferValue(ProdCount + 16)
                    ReDim PrintBufferTotal(ProdCount + 16)
                    ReDim PrintBufferAdjLine(ProdCount + 16)

                    ItemCount = 0
                    NoOfProducts = ProdCount
                    ItemTotal = 0
                    ProdCount = 0
                    Rupees = 0
                    ' Adjustment lines print only when the last credit row carried a positive
                    ' padjustment.
                    If VAdj > 0 Then

                        If (rsInvoiceAdj2.State = ADODB.ObjectStateEnum.adStateOpen) Then rsInvoiceAdj2.Close()
                        If UCase(Mtable) = "MONEY" Then

                            ' For MONEY vouchers the adjustments are matched by the voucher number
                            ' as text with type 15; a Distribution target is looked up in sale,
                            ' and an Opening target in openingbalance.
                            rsInvoiceAdj2.Open("select  adjustvalue.* from adjustvalue where fromno ='" & Replace(LTrim(RTrim(CurVoucherNo)), "'", "''") & "' and type = 15", GlobalConnection, 3, -1)
                            If rsInvoiceAdj2.RecordCount > 0 Then
                                rsInvoiceAdj2.MoveFirst()
                                While Not rsInvoiceAdj2.EOF
                                    AdjToType = rsInvoiceAdj2.Fields("totype").Value
                                    If LTrim(RTrim(CStr(AdjToType))) = "Distribution" Then
                                        If rssaleInvAdj2.State = ADODB.ObjectStateEnum.adStateOpen Then rssaleInvAdj2.Close()

                                        rssaleInvAdj2.Open("select  * from sale where invno='" & rsInvoiceAdj2.Fields("tono").Value & "'", GlobalConnection, 3, -1)

                                        ' Ida and Idb become a single space only when the company
                                        ' prefix or suffix is null.
                                        If IsDBNull(Mytable1000.Fields("prefix").Value) Then Ida = " "
                                        If IsDBNull(Mytable1000.Fields("suffix").Value) Then Idb = " "
                                        If rssaleInvAdj2.RecordCount > 0 Then

                                            ' The line shows the invoice number, its date as
                                            ' dd/MM/yy, its gross total and the adjusted amount,
                                            ' and it adds one to the line count.
                                            PrintLine(1, TAB(1), "[#]Inv. No.:" & Ida & Trim(rsInvoiceAdj2.Fields("tono").Value) & Idb & " Dt.:" & Format(rssaleInvAdj2.Fields("invdate").Value, "dd/MM/yy") & " Total:" & Format(Trim(rssaleInvAdj2.Fields("gross").Value), "########0.00") & " Adj.Amt :" & Format(Trim(rsInvoiceAdj2.Fields("amount").Value), "#######0.00"))
                                            xPosition = xPosition + 1

                                        End If
                                    ElseIf LTrim(RTrim(CStr(AdjToType))) = "Opening" Then
                                        If rsInvoiceAdjOPb.State = ADODB.ObjectStateEnum.adStateOpen Then rsInvoiceAdjOPb.Close()
                                        rsInvoiceAdjOPb.Open("select  * from openingbalance where no1='" & rsInvoiceAdj2.Fields("tono").Value & "'", GlobalConnection, 3, -1)
                                        If rsInvoiceAdjOPb.RecordCount > 0 Then
                                            PrintLine(1, TAB(1), "[#]Inv. No.:" & Trim(rsInvoiceAdj2.Fields("tono").Value) & " Dt.:" & Format(rsInvoiceAdjOPb.Fields("date").Value, "dd/MM/yy") & " Total:" & Format(Trim(rsInvoiceAdjOPb.Fields("dramount").Value), "########0.00") & " Adj.Amt :" & Format(Trim(rsInvoiceAdj2.Fields("amount").Value), "#######0.00"))
                                            xPosition = xPosition + 1

                                        End If
                                    End If

                                    rsInvoiceAdj2.MoveNext()
                                End While
                            End If
                        ElseIf (UCase(Mtable) = "VOUCHER" Or UCase(Mtable) = "JOURNAL") Then
                            ' Here fromno is compared as a number; for example, CurVoucherNo
                            ' "0042" becomes 42 through CDbl, Str and trimming.
                            rsInvoiceAdj2.Open("select  adjustvalue.* from adjustvalue where fromno = " & LTrim(RTrim(Str(CDbl(CurVoucherNo)))) & " and type = 1", GlobalConnection, 3, -1)
                            If rsInvoiceAdj2.RecordCount > 0 Then
                                rsInvoiceAdj2.MoveFirst()
                                While Not rsInvoiceAdj2.EOF

                                    If rssaleInvAdj2.State = ADODB.ObjectStateEnum.adStateOpen Then rssaleInvAdj2.Close()
                                    rssaleInvAdj2.Open("select  * from purchase where sno='" & rsInvoiceAdj2.Fields("tono").Value & "'", GlobalConnection, 3, -1)
                                    If rssaleInvAdj2.RecordCount > 0 Then
                                        ItemCount = ItemCount + 1
                                        ' Each matching purchase is stored as a line of text in
                                        ' PrintBufferAdjLine, indexed from 1 by ItemCount.
                                        PrintBufferAdjLine(ItemCount) = "[#]S No.:" + rsInvoiceAdj2.Fields("tono").Value + " " + "Dt.:" + Format(rssaleInvAdj2.Fields("sdate").Value, "dd/MM/yy") + " Total:" + Format(rssaleInvAdj2.Fields("gross").Value, "########0.00") + " " + "Adj.Amt.:" + Format(rsInvoiceAdj2.Fields("amount").Value, "#######0.00")
                                        If ItemTotal < ProdCount Then
                                            ItemTotal = ItemTotal + 1
                                            ChequeAmount.Value = RSet(Format(PrintBufferTotal(ItemTotal), "########0.00"), Len(ChequeAmount.Value))
                                        End If
                                    End If


                                    rsInvoiceAdj2.MoveNext()
                                End While
                            End If
                        End If
                    End If

                    Print(1, Chr(18))
' SlipFooter is reached both when the rows run out and from a page break. A page break skips the
' count text, the adjustment lines and the Chr(18).
SlipFooter:
                    If Mytable900.Fields("pagewithoutheader").Value = 0 Then
                        ' The footer returns the number of lines it wrote; the literal "MONEY" is
                        ' passed whatever Mtable is.
                        RRc = FooterDosGeneralCustom(SP, TT, TSA, CurVoucherNo, _
                                          MTEx, SRef, ACRef, Val(q), totdramount, totcramount, mymoneytable, 0, 0, "MONEY")
                        xPosition = xPosition + RRc
                    End If
                    ' Rows left over mean a page break occurred. With pagewithoutheader 0 control
                    ' returns to Back for a new header; otherwise the Do loop repeats with only
                    ' the product header and keeps counting lines.
                    If Not Mytable6.EOF Then
                        If Mytable900.Fields("pagewithoutheader").Value = 0 Then
                            GoTo Back
                        End If
                    Else
                        Exit Do
                    End If
                Loop

                ' This pads the voucher up to the next multiple of the page length. For example,
                ' with pagelength 33 and xPosition 40, col is 7 and 26 padding prints follow.
                If Mytable900.Fields("pagelength").Value > 0 Then
                    If (xPosition Mod Mytable900.Fields("pagelength").Value) = 0 Then

                    Else
                        col = xPosition Mod Mytable900.Fields("pagelength").Value
                        For padLine = 1 To (Mytable900.Fields("pagelength").Value - col)
                            Print(1, " ")
                        Next
                    End If
                End If

                ' The next voucher starts with freshly reset TT and TSA, but its totals are reset
                ' only on reaching them further down.
                mymoneytable.MoveNext()
            End While
        Next
        ' Tear-off output is written once after all copies, and then file 1 is closed.
        TearOffPrint()
        FileClose(1)
    End Sub

End Module
