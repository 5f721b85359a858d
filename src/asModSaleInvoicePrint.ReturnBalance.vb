' Works out a party's balance as it stands at the start of a given date, within the current
' financial year. ReturnBalance reads the party's opening debit and credit from the party table
' and the year start from the company table. It then runs two summing queries over entries dated
' from the year start to the day before the given date. The first covers sale, purchase, transfer,
' debit and credit documents; the second covers the credit and debit lines of money, voucher,
' journal, footer and mjournal entries. It combines the opening and both sets of totals into one
' signed figure, with the debit side positive. Every query runs on the shared GlobalConnection,
' which has to be open before the call.
Partial Module asModSaleInvoicePrint

    ''' <summary>
    ''' acc is the party code, matched against party.pcode and the detail pcode columns. It is also
    ''' tested directly against fixed codes (2, 3, 4, 6, 7) that switch extra totals on. The result
    ''' is a number held in an Object, positive when debits exceed credits.
    ''' </summary>
    Function ReturnBalance(ByVal acc As Short, ByVal cdtt As Date, Optional ByVal constring As String = "") As Object
        ' With errors resumed, a failed query or field read just skips that statement. For
        ' example, when no party row has pcode acc, reading its fields raises an error on the
        ' empty recordset, and curbalance keeps the 0 set below.
        On Error Resume Next
        Dim element As Object
        Dim prs1 As New ADODB.Recordset
        Dim Comm As Object
        Dim qur As String, tilldate As Date, yearstartdate As Date
        Dim newb As Object
        Dim curbalance, millex, oth, rec, rcv, prec, adj, drtot As Object
        Dim nob As Object
        ' These totals start at zero, so any of them whose query fails or sums to Null adds
        ' nothing to the final figure.
        rcv = 0 : millex = 0 : oth = 0 : rec = 0 : newb = 0 : prec = 0 : curbalance = 0
        Dim prs As New ADODB.Recordset
        qur = "select * from party where pcode =" & acc & ""
        ' Cursor type 3 is a static cursor, which is what lets RecordCount be read on the
        ' recordsets opened the same way further down; lock type -1 leaves locking unspecified.
        prs.Open(qur, GlobalConnection, 3, -1)
        nob = prs.Fields("accounttype").Value
        ' tilldate is the upper bound of every date range below. BETWEEN includes both ends, so
        ' entries dated cdtt itself are left out.
        tilldate = DateAdd(Microsoft.VisualBasic.DateInterval.Day, -1, cdtt)
        Dim cprs As New ADODB.Recordset
        Dim cop As Object
        qur = "SELECT yearfrom, yearto,prefix From company"
        If cprs.State = 1 Then
            cprs.Close()
        End If
        cprs.Open(qur, GlobalConnection, 3, -1)
        ' yearstartdate is the lower bound of every range: yearfrom from the first company row.
        ' Each range writes both dates as #MM-dd-yyyy# literals, which Access reads month first,
        ' whatever the machine's short date format.
        yearstartdate = cprs.Fields("yearfrom").Value
        cprs.Close()
        ' The opening balance is debit opening minus credit opening, so a party with a debit
        ' opening of 500 starts at 500, and one with only a credit opening of 300 starts at -300.
        curbalance = prs.Fields("dropening").Value - prs.Fields("cropening").Value
        ' Party code 4 alone also carries the value of opening stock. Each prodstockopening row
        ' adds (quantity + quantityfree) times purchaserate, so 10 paid and 2 free at 5.00 adds
        ' 60.00, rounded to two decimals by Format. If the sum is Null, as with an empty table,
        ' IsNumeric fails and nothing is added.
        If acc = 4 Then
            Dim prs221 As New ADODB.Recordset
            qur = "select sum((quantity+quantityfree) *purchaserate) as ss2 from prodstockopening "
            If prs221.State = 1 Then
                prs221.Close()
            End If
            prs221.Open(qur, GlobalConnection, 3, -1)
            If IsNumeric(prs221.Fields("ss2").Value) Then
                curbalance = curbalance + Format(prs221.Fields("ss2").Value, "#########0.00")
            End If
        End If
        ' When the year starts on or after the asked date, there is no earlier day in the year to
        ' total. The balance is then just the opening figure, plus opening stock for code 4; for
        ' example, a year starting on the asked date itself returns the opening.
        If yearstartdate >= cdtt Then
            newb = curbalance
            ReturnBalance = newb
        Else
            millex = 0 : rec = 0
            Dim newprset As Boolean = False
            ' This query only decides newprset. The text acc & "=6" puts a literal test into the
            ' WHERE, such as 6=6 or 5=6, so for any other code no purchase row qualifies. A SUM
            ' with no GROUP BY still returns one row, whose value is Null when nothing matched.
            qur = "select '0.00' as billtot,'0.00' as purtot,'0.00' as puractot,iif(sum(purchase.otheradj)>0,sum(purchase.otheradj),sum(purchase.otheradj)*(-1) )as puractot227,'0.00' as saleactot,'0.00' as saleactot236,'0.00' as mf1,'0.00' as mt from purchase where sdate between #" & Format(yearstartdate, "MM-dd-yyyy") & "# and #" & Format(tilldate, "MM-dd-yyyy") & "# and " & acc & "=6"
            prs1 = Nothing
            prs1 = New ADODB.Recordset
            prs1.Open(qur, GlobalConnection, 3, -1)
            If prs1.State = 1 Then
                If prs1.RecordCount > 0 Then
                    ' newprset becomes True only for code 6 with purchases in range whose otheradj
                    ' sum is not Null. It then selects which branch feeds puractot227 further
                    ' down.
                    If Not IsDBNull(prs1.Fields("puractot227").Value) Then
                        newprset = True
                    End If
                End If
            End If
            ' Start of the first union. Every branch returns the same eight columns in the same
            ' order, because UNION ALL lines them up by position, and each fills one column with a
            ' SUM and the rest with '0.00'. The party's accounttype value is written into the
            ' text, so "1 in(1,2)" keeps the branch and any other type empties it. Sales gross
            ' goes to billtot.
            qur = "select sum(sale.gross) as billtot,'0.00' as purtot,'0.00' as puractot,'0.00' as puractot227,'0.00' as saleactot,'0.00' as saleactot236,'0.00' as mf1,'0.00' as mt" &
                " from sale where invdate between #" & Format(yearstartdate, "MM-dd-yyyy") & "# and #" & Format(tilldate, "MM-dd-yyyy") & "# and " & prs.Fields("accounttype").Value &
                " in(1,2)  and pcode = " & LTrim(Str(acc))
            ' Posted transfers out and posted debit notes for the party also count toward billtot,
            ' which is added in the final formula.
            Dim prs121 As String = "select sum(transferout.gross) as billtot,'0.00' as purtot,'0.00' as puractot,'0.00' as puractot227,'0.00' as saleactot,'0.00' as saleactot236,'0.00' as mf1,'0.00' as mt" &
                " from transferout where invdate between #" & Format(yearstartdate, "MM-dd-yyyy") & "# and #" & Format(tilldate, "MM-dd-yyyy") & "# and " & prs.Fields("accounttype").Value &
                " in(1,2) and  postinginaccount = true and pcode = " & LTrim(Str(acc))
            Dim prs131 As String = "select sum(debit.gross) as billtot,'0.00' as purtot,'0.00' as puractot,'0.00' as puractot227,'0.00' as saleactot,'0.00' as saleactot236,'0.00' as mf1,'0.00' as mt" &
                " from debit where creditdate between #" & Format(yearstartdate, "MM-dd-yyyy") & "# and #" & Format(tilldate, "MM-dd-yyyy") & "# and " & prs.Fields("accounttype").Value &
                " in(1,2) and postinginaccount = true and pcode = " & LTrim(Str(acc))
            ' Purchases, posted transfers in and posted credit notes for the party make up purtot,
            ' which is subtracted in the final formula.
            Dim prs141 As String = "select '0.00' as billtot,sum(purchase.invamt) as purtot,'0.00' as puractot,'0.00' as puractot227,'0.00' as saleactot,'0.00' as saleactot236,'0.00' as mf1,'0.00' as mt" &
                " from purchase where sdate between #" & Format(yearstartdate, "MM-dd-yyyy") & "# and #" & Format(tilldate, "MM-dd-yyyy") & "# and " & prs.Fields("accounttype").Value &
                " in(1,2) and pcode = " & LTrim(Str(acc))
            Dim prs151 As String = "select '0.00' as billtot,sum(transferin.invamt) as purtot,'0.00' as puractot,'0.00' as puractot227,'0.00' as saleactot,'0.00' as saleactot236,'0.00' as mf1,'0.00' as mt" &
                " from transferin where sdate between #" & Format(yearstartdate, "MM-dd-yyyy") & "# and #" & Format(tilldate, "MM-dd-yyyy") & "# and " & prs.Fields("accounttype").Value &
                " in(1,2) and postinginaccount = true and pcode = " & LTrim(Str(acc))
            Dim prs161 As String = "select '0.00' as billtot,sum(credit.gross) as purtot,'0.00' as puractot,'0.00' as puractot227,'0.00' as saleactot,'0.00' as saleactot236,'0.00' as mf1,'0.00' as mt" &
                " from credit where creditdate between #" & Format(yearstartdate, "MM-dd-yyyy") & "# and #" & Format(tilldate, "MM-dd-yyyy") & "# and " & prs.Fields("accounttype").Value &
                " in(1,2) and pcode = " & LTrim(Str(acc)) & " and postinginaccount = true"
            ' For code 2 only, purchase and posted transfer-in totals plus excise and kot amounts,
            ' less product discount, go to puractot. These branches have no pcode filter, so they
            ' cover every party's documents.
            Dim prs18 As String = "select '0.00' as billtot,'0.00' as purtot,sum(purchase.total+purchase.exciseamt+purchase.kotamt-purchase.proddis) as puractot,'0.00' as puractot227,'0.00' as saleactot,'0.00' as saleactot236,'0.00' as mf1,'0.00' as mt" &
                " from purchase where sdate between #" & Format(yearstartdate, "MM-dd-yyyy") & "# and #" & Format(tilldate, "MM-dd-yyyy") & "# and " & acc & "=2"
            Dim prs19 As String = "select '0.00' as billtot,'0.00' as purtot,sum(transferin.total+transferin.exciseamt+transferin.kotamt-transferin.proddis) as puractot,'0.00' as puractot227,'0.00' as saleactot,'0.00' as saleactot236,'0.00' as mf1,'0.00' as mt" &
                " from transferin where sdate between #" & Format(yearstartdate, "MM-dd-yyyy") & "# and #" & Format(tilldate, "MM-dd-yyyy") & "# and postinginaccount = true and " & acc & "=2"
            Dim prs201 As String
            ' puractot227 takes one source only. When newprset is set, debit notes give zeros here
            ' and the purchase otheradj branch below supplies the figure. Otherwise that otheradj
            ' branch, which is identical to the first query, sums to Null, and posted debit
            ' amounts less discount supply it.
            If newprset = True Then
                prs201 = "select '0.00' as billtot,'0.00' as purtot,'0.00' as puractot,'0.00' as puractot227,'0.00' as saleactot,'0.00' as saleactot236,'0.00' as mf1,'0.00' as mt" &
                " from debit where creditdate between #" & Format(yearstartdate, "MM-dd-yyyy") & "# and #" & Format(tilldate, "MM-dd-yyyy") & "# and postinginaccount = true and " & acc & "=6"
            Else
                prs201 = "select '0.00' as billtot,'0.00' as purtot,'0.00' as puractot,sum(debit.amount-debit.lessdiscount) as puractot227,'0.00' as saleactot,'0.00' as saleactot236,'0.00' as mf1,'0.00' as mt" &
                " from debit where creditdate between #" & Format(yearstartdate, "MM-dd-yyyy") & "# and #" & Format(tilldate, "MM-dd-yyyy") & "# and postinginaccount = true and " & acc & "=6"
            End If
            Dim prs211 As String = "select '0.00' as billtot,'0.00' as purtot,'0.00' as puractot,iif(sum(purchase.otheradj)>0,sum(purchase.otheradj),sum(purchase.otheradj)*(-1) )as puractot227,'0.00' as saleactot,'0.00' as saleactot236,'0.00' as mf1,'0.00' as mt" &
                " from purchase where sdate between #" & Format(yearstartdate, "MM-dd-yyyy") & "# and #" & Format(tilldate, "MM-dd-yyyy") & "# and " & acc & "=6"
            ' Code 7 collects posted credit amounts less discount into saleactot. Code 3 collects
            ' sale and posted transfer-out totals less product discount into saleactot236.
            Dim prs24 As String = "select '0.00' as billtot,'0.00' as purtot,'0.00' as puractot,'0.00' as puractot227,sum(credit.amount - credit.lessdiscount) as saleactot,'0.00' as saleactot236,'0.00' as mf1,'0.00' as mt" &
                " from credit where creditdate between #" & Format(yearstartdate, "MM-dd-yyyy") & "# and #" & Format(tilldate, "MM-dd-yyyy") & "# and postinginaccount = true and " & acc & "=7"
            Dim prs25 As String = "select '0.00' as billtot,'0.00' as purtot,'0.00' as puractot,'0.00' as puractot227,'0.00' as saleactot,sum(sale.total-sale.prodwisediscount) as saleactot236,'0.00' as mf1,'0.00' as mt" &
                " from sale where invdate between #" & Format(yearstartdate, "MM-dd-yyyy") & "# and #" & Format(tilldate, "MM-dd-yyyy") & "# and " & acc & "=3"
            Dim prs26 As String = "select '0.00' as billtot,'0.00' as purtot,'0.00' as puractot,'0.00' as puractot227,'0.00' as saleactot,sum(transferout.total-prodwisediscount) as saleactot236,'0.00' as mf1,'0.00' as mt" &
                " from transferout where invdate between #" & Format(yearstartdate, "MM-dd-yyyy") & "# and #" & Format(tilldate, "MM-dd-yyyy") & "# and postinginaccount = true and " & acc & "=3"
            ' The outer query adds up each column across the branches; Chr(13) only breaks the
            ' text into lines. The outer SUM ignores Null sums from empty branches, and a column
            ' whose branches all miss comes back Null.
            qur = "select sum(billtot) as billtot1,sum(purtot) as purtot1,sum(puractot) as puractot1,sum(puractot227) as puractot2,sum(saleactot) as saleactot1,sum(saleactot236) as saleactot2,sum(mf1) as mf11,sum(mt) as mt1" &
                " from( " & qur & Chr(13) & " UNION all " & Chr(13) & prs121 & Chr(13) & " UNION all " & Chr(13) & prs131 & Chr(13) & " UNION all " & Chr(13) & prs141 & Chr(13) & " UNION all " & Chr(13) & prs151 & Chr(13) & " UNION all " & Chr(13) & prs161 & Chr(13) & " UNION all " & Chr(13) & prs18 & Chr(13) & " UNION all " & Chr(13) & prs19 & Chr(13) & " UNION all " & Chr(13) & prs201 & Chr(13) & " UNION all " & Chr(13) & prs211 & Chr(13) & " UNION all " & Chr(13) & prs24 & Chr(13) & " UNION all " & Chr(13) & prs25 & Chr(13) & " UNION all " & Chr(13) & prs26 & ")"
            prs1 = Nothing
            prs1 = New ADODB.Recordset
            prs1.Open(qur, GlobalConnection, 3, -1)
            ' Second union, over ledger entries for the party. Credit amounts from money, voucher,
            ' journal, footerdetail and mjournal lines go to mf1, and the matching debit amounts
            ' go to mt. Each detail row is dated through its header's mdate, except footerdetail,
            ' which carries its own mdate.
            Dim prs311 As String = "Select '0.00' as billtot,'0.00' as purtot,'0.00' as puractot,'0.00' as puractot227,'0.00' as saleactot,'0.00' as saleactot236,sum(moneydetail.cramount) as mf1,'0.00' as mt" &
                " from moneydetail left join [money] on moneydetail.mno = [money].mno where ([money].mdate between #" & Format(yearstartdate, "MM-dd-yyyy") & "# and #" & Format(tilldate, "MM-dd-yyyy") & "#) and moneydetail.pcode = " & LTrim(Str(acc))
            Dim prs321 As String = "select '0.00' as billtot,'0.00' as purtot,'0.00' as puractot,'0.00' as puractot227,'0.00' as saleactot,'0.00' as saleactot236,sum(voucherdetail.cramount) as mf1,'0.00' as mt" &
                " from voucherdetail left join voucher on voucherdetail.mno = voucher.mno where (voucher.mdate between #" & Format(yearstartdate, "MM-dd-yyyy") & "# and #" & Format(tilldate, "MM-dd-yyyy") & "#) and voucherdetail.pcode = " & LTrim(Str(acc))
            Dim prs131m As String = "select '0.00' as billtot,'0.00' as purtot,'0.00' as puractot,'0.00' as puractot227,'0.00' as saleactot,'0.00' as saleactot236,sum(journaldetail.cramount) as mf1,'0.00' as mt" &
               " from journaldetail left join journal on journaldetail.mno = journal.mno where (journal.mdate between #" & Format(yearstartdate, "MM-dd-yyyy") & "# and #" & Format(tilldate, "MM-dd-yyyy") & "#) and journaldetail.pcode = " & LTrim(Str(acc))
            Dim prs341 As String = "select '0.00' as billtot,'0.00' as purtot,'0.00' as puractot,'0.00' as puractot227,'0.00' as saleactot,'0.00' as saleactot236,sum(footerdetail.cramount) as mf1,'0.00' as mt" &
                " from footerdetail where (mdate between #" & Format(yearstartdate, "MM-dd-yyyy") & "# and #" & Format(tilldate, "MM-dd-yyyy") & "#) and footerdetail.pcode = " & LTrim(Str(acc))
            Dim pts As String = "select '0.00' as billtot,'0.00' as purtot,'0.00' as puractot,'0.00' as puractot227,'0.00' as saleactot,'0.00' as saleactot236,sum(mjournaldetail.cramount) as mf1,'0.00' as mt" &
                " from mjournaldetail left join mjournal on mjournaldetail.mno = mjournal.mno where (mjournal.mdate between #" & Format(yearstartdate, "MM-dd-yyyy") & "# and #" & Format(tilldate, "MM-dd-yyyy") & "#) and mjournaldetail.pcode = " & LTrim(Str(acc))
            Dim prsq As String = "select '0.00' as billtot,'0.00' as purtot,'0.00' as puractot,'0.00' as puractot227,'0.00' as saleactot,'0.00' as saleactot236,'0.00' as mf1,sum(moneydetail.dramount) as mt" &
                " from moneydetail left join [money] on moneydetail.mno = [money].mno  where ([money].mdate between #" & Format(yearstartdate, "MM-dd-yyyy") & "# and #" & Format(tilldate, "MM-dd-yyyy") & "#) and moneydetail.pcode = " & LTrim(Str(acc))
            ' prs18 and prs201 are reused here for debit branches. The first union's text was
            ' already built from their old values, so these reassignments must stay after that
            ' string is built, or the first query would total the wrong things.
            prs18 = "select '0.00' as billtot,'0.00' as purtot,'0.00' as puractot,'0.00' as puractot227,'0.00' as saleactot,'0.00' as saleactot236,'0.00' as mf1,sum(voucherdetail.dramount) as mt" &
                " from voucherdetail left join voucher on voucherdetail.mno = voucher.mno where (voucher.mdate between #" & Format(yearstartdate, "MM-dd-yyyy") & "# and #" & Format(tilldate, "MM-dd-yyyy") & "#) and voucherdetail.pcode = " & LTrim(Str(acc))
            Dim ptj As String = "select '0.00' as billtot,'0.00' as purtot,'0.00' as puractot,'0.00' as puractot227,'0.00' as saleactot,'0.00' as saleactot236,'0.00' as mf1,sum(journaldetail.dramount) as mt" &
                " from journaldetail left join journal on journaldetail.mno = journal.mno where (journal.mdate between #" & Format(yearstartdate, "MM-dd-yyyy") & "# and #" & Format(tilldate, "MM-dd-yyyy") & "#) and journaldetail.pcode = " & LTrim(Str(acc))
            prs201 = "select '0.00' as billtot,'0.00' as purtot,'0.00' as puractot,'0.00' as puractot227,'0.00' as saleactot,'0.00' as saleactot236,'0.00' as mf1,sum(footerdetail.dramount) as mt" &
                " from footerdetail where (mdate between #" & Format(yearstartdate, "MM-dd-yyyy") & "# and #" & Format(tilldate, "MM-dd-yyyy") & "#) and footerdetail.pcode = " & LTrim(Str(acc))
            Dim ptc As String = "select '0.00' as billtot,'0.00' as purtot,'0.00' as puractot,'0.00' as puractot227,'0.00' as saleactot,'0.00' as saleactot236,'0.00' as mf1,sum(mjournaldetail.dramount) as mt" &
                " from mjournaldetail left join mjournal on mjournaldetail.mno = mjournal.mno where (mjournal.mdate between #" & Format(yearstartdate, "MM-dd-yyyy") & "# and #" & Format(tilldate, "MM-dd-yyyy") & "#) and mjournaldetail.pcode = " & LTrim(Str(acc))
            ' This union has the same column shape as the first, so both recordsets use the same
            ' field names, though only mf11 and mt1 carry values here.
            qur = "select sum(billtot) as billtot1,sum(purtot) as purtot1,sum(puractot) as puractot1,sum(puractot227) as puractot2,sum(saleactot) as saleactot1,sum(saleactot236) as saleactot2,sum(mf1) as mf11,sum(mt) as mt1" &
                " from( " & prs311 & Chr(13) & " UNION all " & Chr(13) & prs321 & Chr(13) & " UNION all " & Chr(13) & prs131m & Chr(13) & " UNION all " & Chr(13) & prs341 & Chr(13) & " UNION all " & Chr(13) & pts & Chr(13) & " UNION all " & Chr(13) & prsq & Chr(13) & " UNION all " & Chr(13) & prs18 & Chr(13) & " UNION all " & Chr(13) & ptj & Chr(13) & " UNION all " & Chr(13) & prs201 & Chr(13) & " UNION all " & Chr(13) & ptc & ")"
            Dim prs27 As ADODB.Recordset = Nothing
            prs27 = New ADODB.Recordset
            prs27.Open(qur, GlobalConnection, 3, -1)
            If prs1.State = 1 Then
                If prs1.RecordCount > 0 Then
                    ' Each total is copied only when it is not Null, so an empty total keeps its
                    ' earlier value.
                    If Not IsDBNull(prs1.Fields("billtot1").Value) Then prec = Val(prs1.Fields("billtot1").Value)
                    If Not IsDBNull(prs1.Fields("purtot1").Value) Then rcv = Val(prs1.Fields("purtot1").Value)
                    If Not IsDBNull(prs1.Fields("puractot1").Value) Then millex = Val(prs1.Fields("puractot1").Value)
                    If Not IsDBNull(prs1.Fields("puractot2").Value) Then Comm = Val(prs1.Fields("puractot2").Value)
                    If Not IsDBNull(prs1.Fields("saleactot1").Value) Then oth = Val(prs1.Fields("saleactot1").Value)
                    If Not IsDBNull(prs1.Fields("saleactot2").Value) Then rec = Val(prs1.Fields("saleactot2").Value)
                End If
            End If
            If prs27.State = 1 Then
                If prs27.RecordCount > 0 Then
                    ' cop holds the ledger credits and drtot the ledger debits for the period.
                    If Not IsDBNull(prs27.Fields("mf11").Value) Then cop = Val(prs27.Fields("mf11").Value)
                    If Not IsDBNull(prs27.Fields("mt1").Value) Then drtot = Val(prs27.Fields("mt1").Value)
                End If
            End If
            ' The debit side adds and the credit side subtracts. Example: opening 1000, sales 500,
            ' ledger debits 200, purchases 400 and ledger credits 300 give 1000 + 500 + 200 - (400
            ' + 300) = 1000.
            newb = Val(drtot) + Val(prec) + Val(millex) + Val(oth) + Val(curbalance) - (Val(cop) + Val(rcv) + Val(rec) + Val(adj) + Val(Comm))
            ReturnBalance = newb
            If Not element Is Nothing Then
                element.Close()
            End If
        End If
    End Function


End Module
