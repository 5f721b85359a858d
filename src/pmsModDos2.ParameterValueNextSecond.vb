Imports ADODB
Imports System.Data.SqlClient
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Data.OleDb
Imports ZXing
Imports ZXing.Common

Partial Module pmsModDos2

    ''' <summary>
    ''' Resolves one print token, such as "PURCHASE-&gt;GROSS", to the value printed in its place.
    ''' Tokens are matched case-insensitively. Party fields come from the current row of Mytable3,
    ''' and document fields come from MyTempSale. Both must already be positioned on the record
    ''' being printed. A branch that leaves myitem unset returns Nothing.
    ''' </summary>
    Function ParameterValueNextSecond(ByRef d1 As String, ByRef d4 As Short, Optional ByRef MyTempSale As ADODB.Recordset = Nothing) As Object
        ' RecUsed takes the lookups that return a row to read, such as party name, address,
        ' amount, district, salesperson and msr name. Only one Case runs per call, so each
        ' recordset here is opened at most once in a call. Every call creates fresh recordsets.
        Dim RecUsed As New ADODB.Recordset
        Dim MytableTempDebit As New ADODB.Recordset
        Dim MytableTempCredit As New ADODB.Recordset
        Dim MytableTempPurchase As New ADODB.Recordset
        Dim MytableTempTranferIn As New ADODB.Recordset
        Dim MytableTempSTransfer As New ADODB.Recordset
        ' RecPartyDetail serves the partydetail lookups keyed by party code. It also serves the
        ' saledetail discount sum for SAMPLE->DISCOUNTAMT.
        Dim RecPartyDetail As New ADODB.Recordset
        Dim MytableTempSample As New ADODB.Recordset
        Dim MytableTempCompanyOrder As New ADODB.Recordset
        Dim MytableTempDebitNote As New ADODB.Recordset
        ' RecQuantity receives the SUM queries over detail lines, which are the MRP values and the
        ' sample quantities. An aggregate query with no GROUP BY returns one row even when no
        ' detail line matches.
        Dim RecQuantity As New ADODB.Recordset
        ' myitem is the only result holder, and it is returned as Object. Most branches put a
        ' String in it. The MRP and quantity sums put in a number, and branches that assign
        ' nothing leave Nothing.
        Dim myitem As Object
        ' Every document alias below points at the one MyTempSale recordset, and the New objects
        ' created above are discarded. The caller must therefore pass the recordset for the
        ' document type named in the token, because PURCHASE, SAMPLE, COMPANYORDER and DEBIT
        ' fields are all read from this same object. If MyTempSale is left as Nothing, any
        ' document token fails on its first Fields access.
        MytableTempDebit = MyTempSale
        ' These are reference assignments, so moving the cursor through any alias would move
        ' MyTempSale itself. No branch here moves it, so the caller's current row is the same
        ' after the call.
        MytableTempCredit = MyTempSale
        MytableTempPurchase = MyTempSale
        MytableTempTranferIn = MyTempSale
        MytableTempSTransfer = MyTempSale
        MytableTempSample = MyTempSale
        MytableTempCompanyOrder = MyTempSale
        MytableTempDebitNote = MyTempSale


        ' The token is upper-cased but not trimmed. A token with stray spaces, such as "
        ' PURCHASE->GROSS", matches no Case here and is passed on through Case Else.
        Select Case UCase(d1)
            ' REPLACEOUT party fields read the current Mytable3 row directly, with surrounding
            ' spaces trimmed.
            Case "REPLACEOUT->PARTYDLNO"
                ' LTrim(RTrim(...)) strips spaces at both ends. A fixed-width value such as "DL123
                ' " prints as "DL123".
                myitem = LTrim(RTrim(Mytable3.Fields("DLNO").Value))
            Case "REPLACEOUT->PARTYCSTNO"
                myitem = LTrim(RTrim(Mytable3.Fields("CSTNO").Value))
            Case "REPLACEOUT->PARTYBSTNO"
                myitem = LTrim(RTrim(Mytable3.Fields("BSTNO").Value))
            Case "REPLACEOUT->PARTYTRANSPORT"
                ' This token reads the party's own transport column. PURCHASE->TRANSPORT and
                ' TRANSFERIN->TRANSPORT read the document's transport column instead.
                myitem = LTrim(RTrim(Mytable3.Fields("transport").Value))
            Case "REPLACEOUT->PARTYBANK"
                ' Token and column names differ here: PARTYBANK reads bname, and PARTYREFBY reads
                ' prefby. A search by token name alone will not find the column.
                myitem = LTrim(RTrim(Mytable3.Fields("bname").Value))
            Case "REPLACEOUT->PARTYCONTACTPERSON"
                myitem = LTrim(RTrim(Mytable3.Fields("contactperson").Value))
            Case "REPLACEOUT->PARTYREFBY"
                myitem = LTrim(RTrim(Mytable3.Fields("prefby").Value))
            Case "REPLACEOUT->PARTYPRINTNAME"
                ' The stored print name is returned even when it is blank. Only
                ' SAMPLE->PARTYPRINTNAME falls back to pname.
                myitem = LTrim(RTrim(Mytable3.Fields("printname").Value))
            ' The party code goes to ReturnBalance as the raw field value, with no Val or
            ' trimming. The balance comes back unformatted, so its type and text are whatever
            ' ReturnBalance yields.
            Case "REPLACEOUT->PARTYCURRENTBAL"
                ' The cut-off passed to ReturnBalance is one day past the current time, so entries
                ' dated today fall before it.
                myitem = ReturnBalance(Mytable3.Fields("pcode").Value, Now.AddDays(1), "")


            Case "MJOURNAL->MNO"
                ' MJOURNAL tokens read whatever recordset the caller passed as MyTempSale, under
                ' the alias MytableTempDebit. For these tokens the caller must pass the journal
                ' voucher row, because its mno keys every detail query below.
                myitem = LTrim(RTrim(MytableTempDebit.Fields("mno").Value))
            Case "MJOURNAL->MDATE"
                ' LTrim turns the date into text in the current culture's short date format,
                ' unlike the dd/MM/yyyy used for company orders and debit notes.
                myitem = LTrim(MytableTempDebit.Fields("mdate").Value)
            Case "MJOURNAL->MOP"
                ' Only C, H, D and E are mapped. Any other mode code leaves myitem unset, and
                ' Nothing is returned.
                If MytableTempDebit.Fields("mop").Value = "C" Then
                    myitem = "Cash"
                ElseIf MytableTempDebit.Fields("mop").Value = "H" Then
                    ' Each ElseIf reads the mop field again and compares it as stored. A code
                    ' padded to "C " equals none of the four letters, so it also returns Nothing.
                    myitem = "Cheque"
                ElseIf MytableTempDebit.Fields("mop").Value = "D" Then
                    myitem = "D.Draft"
                ElseIf MytableTempDebit.Fields("mop").Value = "E" Then
                    myitem = "ECS"

                End If
            ' MOPDATE and CLEARDATE follow the MDATE rule: LTrim turns the date into short date
            ' text. That text has no trailing spaces, so leaving out RTrim gives the same result.
            Case "MJOURNAL->MOPDATE"
                myitem = LTrim(MytableTempDebit.Fields("mopdate").Value)
            Case "MJOURNAL->MOPNO"
                myitem = LTrim(RTrim(MytableTempDebit.Fields("MOPNO").Value))
            Case "MJOURNAL->MOPBANK"
                myitem = LTrim(RTrim(MytableTempDebit.Fields("MOPbank").Value))
            Case "MJOURNAL->MOPPAY"
                myitem = LTrim(RTrim(MytableTempDebit.Fields("MOPpay").Value))
            Case "MJOURNAL->NARRATION"
                myitem = LTrim(RTrim(MytableTempDebit.Fields("narration").Value))
            Case "MJOURNAL->NOOFITEM"
                ' Val turns a blank or non-numeric count into 0, and leading digits such as
                ' "12abc" into 12. The trims then turn the number back into text.
                myitem = LTrim(RTrim(Val(MytableTempDebit.Fields("noofitem").Value)))
            Case "MJOURNAL->NUMBERD"
                ' Val keeps only the leading number. A stored "007" prints as "7", and "3.50"
                ' prints as "3.5".
                myitem = LTrim(RTrim(Val(MytableTempDebit.Fields("numberd").Value)))
            Case "MJOURNAL->CLEARDATE"
                myitem = LTrim(MytableTempDebit.Fields("cleardate").Value)
            Case "MJOURNAL->AUTOINC"
                ' Only LTrim is applied here. The text of a Val result has no surrounding spaces,
                ' so this matches the fully trimmed form used by the other counts.
                myitem = LTrim(Val(MytableTempDebit.Fields("AUTOINC").Value))
            Case "MJOURNAL->REMARKS1"
                ' REMARKS1 through REMARKS10 map one-to-one to columns remarks1 to remarks10 of
                ' the voucher row. Each is trimmed at both ends.
                myitem = LTrim(RTrim(MytableTempDebit.Fields("remarks1").Value))
            Case "MJOURNAL->REMARKS2"
                myitem = LTrim(RTrim(MytableTempDebit.Fields("remarks2").Value))
            Case "MJOURNAL->REMARKS3"
                myitem = LTrim(RTrim(MytableTempDebit.Fields("remarks3").Value))
            Case "MJOURNAL->REMARKS4"
                myitem = LTrim(RTrim(MytableTempDebit.Fields("remarks4").Value))
            Case "MJOURNAL->REMARKS5"
                myitem = LTrim(RTrim(MytableTempDebit.Fields("remarks5").Value))
            Case "MJOURNAL->REMARKS6"
                myitem = LTrim(RTrim(MytableTempDebit.Fields("remarks6").Value))
            Case "MJOURNAL->REMARKS7"
                myitem = LTrim(RTrim(MytableTempDebit.Fields("remarks7").Value))
            Case "MJOURNAL->REMARKS8"
                myitem = LTrim(RTrim(MytableTempDebit.Fields("remarks8").Value))
            Case "MJOURNAL->REMARKS9"
                myitem = LTrim(RTrim(MytableTempDebit.Fields("remarks9").Value))
            Case "MJOURNAL->REMARKS10"
                myitem = LTrim(RTrim(MytableTempDebit.Fields("remarks10").Value))

            Case "MJOURNAL->DRPARTYNAME"
                Dim q1 As Object
                ' The voucher number comes from the caller's current row, so every Dr or Cr lookup
                ' in this group refers to the voucher being printed. LTrim drops only leading
                ' spaces before the number goes into the literal.
                q1 = MytableTempDebit.Fields("mno").Value
                ' Doubling single quotes keeps a voucher number such as O'1 inside the SQL
                ' literal. This takes the first Dr line. With several Dr lines the database
                ' returns them in no set order.
                RecUsed.Open("select  party.pname from mJOURNALdetail inner join party on mJOURNALdetail.pcode=party.pcode where mno ='" + Replace(LTrim(q1), "'", "''") + "' and acctype='Dr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                ' With a static cursor RecordCount is exact. When no line matches, a single space
                ' is printed.
                If RecUsed.RecordCount > 0 Then
                    RecUsed.MoveFirst()
                    myitem = RecUsed.Fields("pname").Value
                Else
                    myitem = " "
                End If
            Case "MJOURNAL->DRPARTYADDRESS1"
                Dim q1 As Object
                q1 = MytableTempDebit.Fields("mno").Value
                RecUsed.Open("select  party.address1 from mJOURNALdetail inner join party on mJOURNALdetail.pcode=party.pcode where mno ='" + Replace(LTrim(q1), "'", "''") + "' and acctype='Dr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                ' MoveFirst runs only when rows exist, and the address is then read from the party
                ' of the first Dr line. Unlike DRPARTYNAME, this lookup has no single-space
                ' branch, so the token expects the voucher to have a Dr line.
                If RecUsed.RecordCount > 0 Then RecUsed.MoveFirst()
                myitem = RecUsed.Fields("address1").Value
            Case "MJOURNAL->DRPARTYADDRESS2"
                Dim q1 As Object
                q1 = MytableTempDebit.Fields("mno").Value
                RecUsed.Open("select  party.address2 from mJOURNALdetail inner join party on mJOURNALdetail.pcode=party.pcode where mno ='" + Replace(LTrim(q1), "'", "''") + "' and acctype='Dr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If RecUsed.RecordCount > 0 Then RecUsed.MoveFirst()
                myitem = RecUsed.Fields("address2").Value
            Case "MJOURNAL->DRPARTYADDRESS3"
                Dim q1 As Object
                q1 = MytableTempDebit.Fields("mno").Value
                RecUsed.Open("select  party.address3 from mJOURNALdetail inner join party on mJOURNALdetail.pcode=party.pcode where mno ='" + Replace(LTrim(q1), "'", "''") + "' and acctype='Dr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If RecUsed.RecordCount > 0 Then RecUsed.MoveFirst()
                myitem = RecUsed.Fields("address3").Value
            ' City and state are read through Fields by the same names used in the SELECT list,
            ' CITY and STATE. Renaming one side without the other breaks the lookup.
            Case "MJOURNAL->DRPARTYCITY"
                Dim q1 As Object
                q1 = MytableTempDebit.Fields("mno").Value
                RecUsed.Open("select  party.CITY from mJOURNALdetail inner join party on mJOURNALdetail.pcode=party.pcode where mno ='" + Replace(LTrim(q1), "'", "''") + "' and acctype='Dr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If RecUsed.RecordCount > 0 Then RecUsed.MoveFirst()
                myitem = RecUsed.Fields("CITY").Value
            Case "MJOURNAL->DRPARTYSTATE"
                Dim q1 As Object
                q1 = MytableTempDebit.Fields("mno").Value
                RecUsed.Open("select  party.STATE from mJOURNALdetail inner join party on mJOURNALdetail.pcode=party.pcode where mno ='" + Replace(LTrim(q1), "'", "''") + "' and acctype='Dr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If RecUsed.RecordCount > 0 Then RecUsed.MoveFirst()
                myitem = RecUsed.Fields("STATE").Value
            Case "MJOURNAL->DRAMOUNT"
                Dim q1 As Object
                q1 = MytableTempDebit.Fields("mno").Value
                ' Only the dramount of Dr lines is selected, and only the first row is printed. A
                ' voucher with Dr lines of 1000 and 500 prints one of them, not 1500. The INWORDS
                ' form is the one that sums the voucher.
                RecUsed.Open("select  mJOURNALdetail.dramount from mJOURNALdetail where mno ='" + Replace(LTrim(q1), "'", "''") + "' and acctype='Dr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If RecUsed.RecordCount > 0 Then RecUsed.MoveFirst()
                ' The mask always gives two decimals and no group separators: 1500 prints as
                ' "1500.00" and 12.5 as "12.50". Leading # signs do not limit the number of
                ' digits.
                myitem = Format(Val(RecUsed.Fields("dramount").Value), "########0.00")

            ' Credit-side lookups repeat the debit ones with acctype 'Cr', under the same
            ' first-row and no-row rules.
            Case "MJOURNAL->CRPARTYNAME"
                Dim q1 As Object
                q1 = MytableTempDebit.Fields("mno").Value
                RecUsed.Open("select  party.pname from mJOURNALdetail inner join party on mJOURNALdetail.pcode=party.pcode where mno ='" + Replace(LTrim(q1), "'", "''") + "' and acctype='Cr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If RecUsed.RecordCount > 0 Then RecUsed.MoveFirst()
                myitem = RecUsed.Fields("pname").Value
            Case "MJOURNAL->CRPARTYADDRESS1"
                Dim q1 As Object
                q1 = MytableTempDebit.Fields("mno").Value
                RecUsed.Open("select  party.address1 from mJOURNALdetail inner join party on mJOURNALdetail.pcode=party.pcode where mno ='" + Replace(LTrim(q1), "'", "''") + "' and acctype='Cr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If RecUsed.RecordCount > 0 Then RecUsed.MoveFirst()
                myitem = RecUsed.Fields("address1").Value
            Case "MJOURNAL->CRPARTYADDRESS2"
                Dim q1 As Object
                q1 = MytableTempDebit.Fields("mno").Value
                RecUsed.Open("select  party.address2 from mJOURNALdetail inner join party on mJOURNALdetail.pcode=party.pcode where mno ='" + Replace(LTrim(q1), "'", "''") + "' and acctype='Cr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If RecUsed.RecordCount > 0 Then RecUsed.MoveFirst()
                myitem = RecUsed.Fields("address2").Value
            Case "MJOURNAL->CRPARTYADDRESS3"
                Dim q1 As Object
                q1 = MytableTempDebit.Fields("mno").Value
                RecUsed.Open("select  party.address3 from mJOURNALdetail inner join party on mJOURNALdetail.pcode=party.pcode where mno ='" + Replace(LTrim(q1), "'", "''") + "' and acctype='Cr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If RecUsed.RecordCount > 0 Then RecUsed.MoveFirst()
                myitem = RecUsed.Fields("address3").Value
            Case "MJOURNAL->CRPARTYCITY"
                Dim q1 As Object
                q1 = MytableTempDebit.Fields("mno").Value
                RecUsed.Open("select  party.CITY from mJOURNALdetail inner join party on mJOURNALdetail.pcode=party.pcode where mno ='" + Replace(LTrim(q1), "'", "''") + "' and acctype='Cr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If RecUsed.RecordCount > 0 Then RecUsed.MoveFirst()
                myitem = RecUsed.Fields("CITY").Value
            Case "MJOURNAL->CRPARTYSTATE"
                Dim q1 As Object
                q1 = MytableTempDebit.Fields("mno").Value
                RecUsed.Open("select  party.STATE from mJOURNALdetail inner join party on mJOURNALdetail.pcode=party.pcode where mno ='" + Replace(LTrim(q1), "'", "''") + "' and acctype='Cr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If RecUsed.RecordCount > 0 Then RecUsed.MoveFirst()
                myitem = RecUsed.Fields("STATE").Value
            Case "MJOURNAL->CRAMOUNT"
                Dim q1 As Object
                q1 = MytableTempDebit.Fields("mno").Value
                ' This query selects every column of the Cr lines but reads only cramount from the
                ' first row. The printed value is the same as if cramount alone were selected.
                RecUsed.Open("select  mJOURNALdetail.* from mJOURNALdetail where mno ='" + Replace(LTrim(q1), "'", "''") + "' and acctype='Cr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If RecUsed.RecordCount > 0 Then RecUsed.MoveFirst()
                ' This works like DRAMOUNT: Val, then the two-decimal mask, so a cramount of 250
                ' prints "250.00".
                myitem = Format(Val(RecUsed.Fields("cramount").Value), "########0.00")
            Case "INWORDS(MJOURNAL->CRGROSS)"
                ' q, q1 to q4 are Objects. q1 holds the voucher number, q2 the formatted fraction,
                ' q3 the sentence being built, and q4 each wording that RupeesInWords hands back
                ' through its second argument.
                Dim q, q1, q2, q3, q4 As Object
                Dim kk As Double
                q1 = MytableTempDebit.Fields("mno").Value
                ' Sums cramount over every line of the voucher, Dr and Cr alike. Lines whose
                ' cramount is NULL are skipped by SUM. A voucher with no lines gives NULL, which
                ' leaves kk at 0.
                RecUsed.Open("select  sum(cramount) as cr1 from mJOURNALdetail where mno ='" + Replace(LTrim(q1), "'", "''") + "'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If RecUsed.RecordCount > 0 Then RecUsed.MoveFirst()
                If Not IsDBNull(RecUsed.Fields("cr1").Value) Then kk = RecUsed.Fields("cr1").Value
                ' Splits off the paise. For 1234.75, q2 is "0.75" and the paise words are built
                ' from 75. Formatting to two places also absorbs binary noise: 10.1 leaves
                ' 0.0999…, which formats as "0.10" and gives 10 paise. Int rounds down, so a
                ' negative total such as -10.25 leaves 0.75.
                q2 = Format(kk - Int(kk), "########0.00")
                ' Full shape for 1234.75: "Rupees ", the words for the rupees, " and Paise ", the
                ' words for 75, then " Only.". For 1234.00 it is "Rupees ", the words, then "
                ' Only.". The words themselves come from RupeesInWords.
                q3 = "Rupees "
                ' q2 is text, but the comparison with 0 is numeric, so "0.00" counts as zero and
                ' only the whole-rupee wording is built.
                If Not q2 = 0 Then
                    q = Int(kk)
                    ' The rupee part is worded from the whole of kk, fraction included; the paise
                    ' are worded separately just below.
                    RupeesInWords(kk, q4)
                    q3 = q3 + q4 + " and Paise "
                    ' Multiplying the text "0.75" by 100 converts it back to a number, here 75.
                    RupeesInWords(CLng(q2 * 100), q4)
                    q3 = q3 + q4 + " Only."
                Else
                    ' Whole-rupee path: the fraction formats as "0.00", so kk is worded as it is
                    ' and no paise part is added.
                    RupeesInWords(kk, q4)
                    q3 = q3 + q4 + " Only."
                End If
                myitem = q3

            Case "INWORDS(MJOURNAL->DRGROSS)"
                Dim q, q1, q2, q3, q4 As Object
                Dim kk As Double
                ' The debit total keys on the same voucher number from the current row as the
                ' credit total.
                q1 = MytableTempDebit.Fields("mno").Value
                ' Same wording as the credit total, but summing dramount; the result column keeps
                ' the alias cr1.
                RecUsed.Open("select  sum(dramount) as cr1 from mJOURNALdetail where mno ='" + Replace(LTrim(q1), "'", "''") + "'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If RecUsed.RecordCount > 0 Then RecUsed.MoveFirst()
                ' Unlike the credit form, the sum is read with no IsDBNull test. This token
                ' therefore expects the voucher to have at least one line with a non-NULL
                ' dramount.
                kk = RecUsed.Fields("cr1").Value
                ' Same fraction split as the credit total. For a dramount sum of 800.5, q2 is
                ' "0.50" and the paise are worded from 50.
                q2 = Format(kk - Int(kk), "########0.00")
                q3 = "Rupees "
                If Not q2 = 0 Then
                    q = Int(kk)
                    RupeesInWords(kk, q4)
                    q3 = q3 + q4 + " and Paise "
                    RupeesInWords(CLng(q2 * 100), q4)
                    q3 = q3 + q4 + " Only."
                Else
                    RupeesInWords(kk, q4)
                    q3 = q3 + q4 + " Only."
                End If
                myitem = q3

            Case "PURCHASE->SNO"
                ' PURCHASE tokens read the caller's purchase header row through
                ' MytableTempPurchase, which is MyTempSale itself. Its sno also keys the
                ' purchasedetail sums further down.
                myitem = LTrim(RTrim(MytableTempPurchase.Fields("sno").Value))
            Case "PURCHASE->INVNO"
                myitem = LTrim(RTrim(MytableTempPurchase.Fields("INVNO").Value))
            Case "PURCHASE->SDATE"
                ' SDATE, INVDATE, CHALLANDATE, DUEDATE and LRDATE print as short date text, like
                ' MJOURNAL->MDATE, not through a fixed day/month/year mask.
                myitem = LTrim(RTrim(MytableTempPurchase.Fields("sdate").Value))
            Case "PURCHASE->INVDATE"
                myitem = LTrim(RTrim(MytableTempPurchase.Fields("INVDATE").Value))
            Case "PURCHASE->CHALLANNO"
                myitem = LTrim(RTrim(MytableTempPurchase.Fields("CHALLANNO").Value))
            Case "PURCHASE->CHALLANDATE"
                myitem = LTrim(RTrim(MytableTempPurchase.Fields("CHALLANDATE").Value))
            Case "PURCHASE->NOFCASES"
                ' NOFCASES and NOOFCASES are separate columns. Each prints through Val as a plain
                ' number, so 4 prints as "4".
                myitem = LTrim(RTrim(Val(MytableTempPurchase.Fields("NOFCASES").Value)))
            Case "PURCHASE->DUEDATE"
                myitem = LTrim(RTrim(MytableTempPurchase.Fields("DUEDATE").Value))
            Case "PURCHASE->NOITEM"
                myitem = LTrim(RTrim(Val(MytableTempPurchase.Fields("NOITEM").Value)))
            Case "PURCHASE->TOTAL"
                ' Amounts print with at least one integer digit and exactly two decimals. Val
                ' turns non-numeric text into 0, so such a value prints "0.00", and 0.5 prints
                ' "0.50".
                myitem = Format(Val(MytableTempPurchase.Fields("TOTAL").Value), "#######0.00")
            Case "PURCHASE->CASHDISCOUNTAMOUNT"
                myitem = Format(Val(MytableTempPurchase.Fields("CASHDISCOUNTAMOUNT").Value), "#######0.00")
            Case "PURCHASE->CASHDISCOUNTPER"
                ' Percentages use a shorter mask but still give two decimals: 5 prints as "5.00".
                myitem = Format(Val(MytableTempPurchase.Fields("CASHDISCOUNTPER").Value), "###0.00")
            Case "PURCHASE->CASHDISCOUNT"
                myitem = Format(Val(MytableTempPurchase.Fields("CASHDISCOUNT").Value), "#######0.00")
            Case "PURCHASE->SALETAXPER"
                ' SALETAXPER and TOTPER use a five-character mask and CASHDISCOUNTPER a
                ' four-character one. They print the same text, because # positions only show
                ' digits that exist: 18 prints "18.00" under either.
                myitem = Format(Val(MytableTempPurchase.Fields("SALETAXPER").Value), "####0.00")
            Case "PURCHASE->SALETAX"
                myitem = Format(Val(MytableTempPurchase.Fields("SALETAX").Value), "#######0.00")
            Case "PURCHASE->TOTPER"
                myitem = Format(Val(MytableTempPurchase.Fields("TOTPER").Value), "####0.00")
            Case "PURCHASE->TOT"
                myitem = Format(Val(MytableTempPurchase.Fields("TOT").Value), "#######0.00")
            Case "PURCHASE->GROSS"
                myitem = Format(Val(MytableTempPurchase.Fields("GROSS").Value), "#######0.00")
            Case "PURCHASE->PAID"
                myitem = Format(Val(MytableTempPurchase.Fields("PAID").Value), "#######0.00")
            Case "PURCHASE->TRANSPORT"
                myitem = LTrim(RTrim(MytableTempPurchase.Fields("TRANSPORT").Value))
            Case "PURCHASE->FRIEGHT"
                ' Token and column are both spelled FRIEGHT, and BEFOREFRIEGHT reads the
                ' BEFOREfrieght column. The token text and the column name must keep matching for
                ' the field to print.
                myitem = Format(Val(MytableTempPurchase.Fields("frieght").Value), "#######0.00")
            Case "PURCHASE->REMARKS"
                myitem = LTrim(RTrim(MytableTempPurchase.Fields("REMARKS").Value))
            Case "PURCHASE->LRNO"
                myitem = LTrim(RTrim(MytableTempPurchase.Fields("LRNO").Value))
            Case "PURCHASE->LRDATE"
                myitem = LTrim(RTrim(MytableTempPurchase.Fields("LRDATE").Value))
            Case "PURCHASE->NOOFCASES"
                myitem = LTrim(RTrim(Val(MytableTempPurchase.Fields("NOOFCASES").Value)))
            Case "PURCHASE->BEFOREFRIEGHT"
                myitem = Format(Val(MytableTempPurchase.Fields("BEFOREfrieght").Value), "#######0.00")
            Case "PURCHASE->RDPERMITNO"
                myitem = LTrim(RTrim(MytableTempPurchase.Fields("RDPERMITNO").Value))
            Case "PURCHASE->TAXNO"
                ' TAXNO is printed as an amount with two decimals, so a stored 3 shows as "3.00".
                ' SAMPLE->TAXNO prints the same column name as a plain number.
                myitem = Format(Val(MytableTempPurchase.Fields("TAXNO").Value), "#######0.00")
            Case "PURCHASE->PRODTAX"
                ' PRODTAX and PRODDIS follow the same Val and seven-# mask rule as the other
                ' purchase amounts.
                myitem = Format(Val(MytableTempPurchase.Fields("PRODTAX").Value), "#######0.00")
            Case "PURCHASE->PRODDIS"
                myitem = Format(Val(MytableTempPurchase.Fields("PRODDIS").Value), "#######0.00")
            Case "PURCHASE->PADJUSTMENT"
                myitem = Format(Val(MytableTempPurchase.Fields("PADJUSTMENT").Value), "#######0.00")
            Case "PURCHASE->ADJUSTMENT"
                ' ADJUSTMENT and PADJUSTMENT are separate columns, and each has its own
                ' gross-less-adjustment wording token further down.
                myitem = Format(Val(MytableTempPurchase.Fields("ADJUSTMENT").Value), "#######0.00")
            Case "PURCHASE->INVAMT"
                myitem = Format(Val(MytableTempPurchase.Fields("INVAMT").Value), "#######0.00")
            Case "PURCHASE->INVAMTOTHER"
                myitem = Format(Val(MytableTempPurchase.Fields("INVAMTOTHER").Value), "#######0.00")
            Case "PURCHASE->CASHDISCOUNTON"
                myitem = Format(Val(MytableTempPurchase.Fields("CASHDISCOUNTON").Value), "#######0.00")
            Case "PURCHASE->ROUNDEDOFF"
                ' Unlike the other purchase amounts, this value goes to Format without Val.
                myitem = Format(MytableTempPurchase.Fields("ROUNDEDOFF").Value, "#######0.00")
            Case "PURCHASE->NUMBERD"
                myitem = LTrim(RTrim(Val(MytableTempPurchase.Fields("NUMBERD").Value)))
            Case "PURCHASE->OTHERADJ"
                myitem = Format(Val(MytableTempPurchase.Fields("OTHERADJ").Value), "#######0.00")
            Case "PURCHASE->EXCISEAMT"
                myitem = Format(Val(MytableTempPurchase.Fields("EXCISEAMT").Value), "#######0.00")
            Case "PURCHASE->MRPVALUE"
                ' Sums billed quantity times MRP over the bill's lines. With no lines SUM gives
                ' NULL, and a single space is printed. The sum is returned as a number, not
                ' formatted to two places like the header amounts.
                RecQuantity.Open("select  sum(qtybilled*MRP) as qqt from purchasedetail where sno = '" + Replace(MytableTempPurchase.Fields("sno").Value, "'", "''") + "'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                ' The aggregate always yields one row, so the test is on qqt being NULL and not on
                ' RecordCount. qqt is NULL when no purchasedetail line carries this sno.
                If Not IsDBNull(RecQuantity.Fields("qqt").Value) Then
                    ' The raw sum is returned. For example, 10 billed at an MRP of 12.5 comes back
                    ' as the number 125, not the text "125.00".
                    myitem = RecQuantity.Fields("qqt").Value
                Else
                    myitem = " "
                End If
            Case "PURCHASE->MRPFREEVALUE"
                ' Same as the billed MRP value, but over free quantity only.
                RecQuantity.Open("select  sum(qtyfree*MRP) as qqt from purchasedetail where sno = '" + Replace(MytableTempPurchase.Fields("sno").Value, "'", "''") + "'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If Not IsDBNull(RecQuantity.Fields("qqt").Value) Then
                    myitem = RecQuantity.Fields("qqt").Value
                Else
                    myitem = " "
                End If
            Case "PURCHASE->MRPTOTALVALUE"
                ' Each line counts qtybilled and qtyfree together: 10 billed and 2 free at an MRP
                ' of 5 add 60. A line where either quantity is NULL adds nothing, since its
                ' product is NULL and SUM skips it.
                RecQuantity.Open("select  sum((qtybilled+qtyfree)*MRP) as qqt from purchasedetail where sno = '" + Replace(MytableTempPurchase.Fields("sno").Value, "'", "''") + "'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If Not IsDBNull(RecQuantity.Fields("qqt").Value) Then
                    myitem = RecQuantity.Fields("qqt").Value
                Else
                    myitem = " "
                End If
            Case "INWORDS(PURCHASE->GROSS)"
                Dim q, q1, q2, q3, q4 As Object
                Dim kk As Double
                ' kk is Double, so a NULL gross cannot be read here.
                kk = MytableTempPurchase.Fields("gross").Value
                ' For a gross of 500 the difference is 0 and q2 is "0.00", so the else branch
                ' words 500 alone.
                q2 = Format(kk - Int(kk), "########0.00")
                q3 = "Rupees "
                If Not q2 = 0 Then
                    q = Int(kk)
                    RupeesInWords(kk, q4)
                    q3 = q3 + q4 + " and Paise "
                    RupeesInWords(CLng(q2 * 100), q4)
                    q3 = q3 + q4 + " Only."
                Else
                    RupeesInWords(kk, q4)
                    q3 = q3 + q4 + " Only."
                End If
                myitem = q3
            Case "INWORDS(PURCHASE->GROSS-PURCHASE->ADJUSTMENT)"
                Dim q3, q4 As Object
                ' No paise split here. The whole difference is worded, and the text ends with "
                ' Rupees Only." instead of starting with "Rupees ". A gross of 1050.50 less an
                ' adjustment of 50.50 words 1000.
                RupeesInWords(MytableTempPurchase.Fields("gross").Value - MytableTempPurchase.Fields("adjustment").Value, q4)
                q3 = q4 + " Rupees Only."
                myitem = q3

            Case "INWORDS(PURCHASE->GROSS-PURCHASE->PADJUSTMENT)"
                Dim q3, q4 As Object
                ' Same as the adjustment form, using padjustment.
                RupeesInWords(MytableTempPurchase.Fields("gross").Value - MytableTempPurchase.Fields("padjustment").Value, q4)
                q3 = q4 + " Rupees Only."
                myitem = q3

            Case "PURCHASE->PARTYDISTRICT"
                ' The district number comes from the party row. Val turns a blank or non-numeric
                ' value into 0, so the query still runs. When no district matches, a single space
                ' is printed.
                RecUsed.Open("select  districtname from district where districtno=" & Val(Mytable3.Fields("partydistrict").Value), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                ' With a static cursor, RecordCount is the exact count. A count of 0 means no
                ' district row has this number, including district 0 produced by a blank party
                ' value.
                If RecUsed.RecordCount > 0 Then
                    myitem = LTrim(RTrim(RecUsed.Fields("districtname").Value))
                Else
                    myitem = " "
                End If

            Case "PURCHASE->PARTYNAME"
                ' PURCHASE party tokens read the same Mytable3 columns as REPLACEOUT and the other
                ' document groups. Which party prints depends only on Mytable3's current row, not
                ' on the purchase row.
                myitem = LTrim(RTrim(Mytable3.Fields("pname").Value))
            Case "PURCHASE->PARTYADDRESS1"
                myitem = LTrim(RTrim(Mytable3.Fields("address1").Value))
            Case "PURCHASE->PARTYADDRESS2"
                myitem = LTrim(RTrim(Mytable3.Fields("address2").Value))
            Case "PURCHASE->PARTYADDRESS3"
                myitem = LTrim(RTrim(Mytable3.Fields("address3").Value))
            Case "PURCHASE->PARTYCITY"
                myitem = LTrim(RTrim(Mytable3.Fields("city").Value))
            Case "PURCHASE->PARTYPINCODE"
                myitem = LTrim(RTrim(Mytable3.Fields("pincode").Value))
            Case "PURCHASE->PARTYPHONE1"
                myitem = LTrim(RTrim(Mytable3.Fields("phone1").Value))
            Case "PURCHASE->PARTYDLNO"
                myitem = LTrim(RTrim(Mytable3.Fields("DLNO").Value))
            Case "PURCHASE->PARTYCSTNO"
                myitem = LTrim(RTrim(Mytable3.Fields("CSTNO").Value))
            Case "PURCHASE->PARTYBSTNO"
                myitem = LTrim(RTrim(Mytable3.Fields("BSTNO").Value))
            Case "PURCHASE->PARTYTRANSPORT"
                myitem = LTrim(RTrim(Mytable3.Fields("transport").Value))
            Case "PURCHASE->PARTYBANK"
                myitem = LTrim(RTrim(Mytable3.Fields("bname").Value))
            Case "PURCHASE->PARTYCONTACTPERSON"
                myitem = LTrim(RTrim(Mytable3.Fields("contactperson").Value))
            Case "PURCHASE->PARTYREFBY"
                myitem = LTrim(RTrim(Mytable3.Fields("prefby").Value))

            ' TRANSFERIN branches mirror PURCHASE field for field, reading TRANSFERINdetail for
            ' the MRP sums.
            Case "TRANSFERIN->SNO"
                ' TRANSFERIN tokens read the transfer-in header through MytableTempTranferIn,
                ' which is again MyTempSale. The caller passes the transfer-in row for these
                ' tokens.
                myitem = LTrim(RTrim(MytableTempTranferIn.Fields("sno").Value))
            Case "TRANSFERIN->INVNO"
                myitem = LTrim(RTrim(MytableTempTranferIn.Fields("INVNO").Value))
            Case "TRANSFERIN->SDATE"
                myitem = LTrim(RTrim(MytableTempTranferIn.Fields("sdate").Value))
            Case "TRANSFERIN->INVDATE"
                myitem = LTrim(RTrim(MytableTempTranferIn.Fields("INVDATE").Value))
            Case "TRANSFERIN->CHALLANNO"
                myitem = LTrim(RTrim(MytableTempTranferIn.Fields("CHALLANNO").Value))
            Case "TRANSFERIN->CHALLANDATE"
                myitem = LTrim(RTrim(MytableTempTranferIn.Fields("CHALLANDATE").Value))
            Case "TRANSFERIN->NOFCASES"
                myitem = LTrim(RTrim(Val(MytableTempTranferIn.Fields("NOFCASES").Value)))
            Case "TRANSFERIN->DUEDATE"
                myitem = LTrim(RTrim(MytableTempTranferIn.Fields("DUEDATE").Value))
            Case "TRANSFERIN->NOITEM"
                myitem = LTrim(RTrim(Val(MytableTempTranferIn.Fields("NOITEM").Value)))
            Case "TRANSFERIN->TOTAL"
                myitem = Format(Val(MytableTempTranferIn.Fields("TOTAL").Value), "#######0.00")
            Case "TRANSFERIN->CASHDISCOUNTAMOUNT"
                myitem = Format(Val(MytableTempTranferIn.Fields("CASHDISCOUNTAMOUNT").Value), "#######0.00")
            Case "TRANSFERIN->CASHDISCOUNTPER"
                myitem = Format(Val(MytableTempTranferIn.Fields("CASHDISCOUNTPER").Value), "###0.00")
            Case "TRANSFERIN->CASHDISCOUNT"
                myitem = Format(Val(MytableTempTranferIn.Fields("CASHDISCOUNT").Value), "#######0.00")
            Case "TRANSFERIN->SALETAXPER"
                myitem = Format(Val(MytableTempTranferIn.Fields("SALETAXPER").Value), "####0.00")
            Case "TRANSFERIN->SALETAX"
                myitem = Format(Val(MytableTempTranferIn.Fields("SALETAX").Value), "#######0.00")
            Case "TRANSFERIN->TOTPER"
                myitem = Format(Val(MytableTempTranferIn.Fields("TOTPER").Value), "####0.00")
            Case "TRANSFERIN->TOT"
                myitem = Format(Val(MytableTempTranferIn.Fields("TOT").Value), "#######0.00")
            Case "TRANSFERIN->GROSS"
                ' TRANSFERIN amounts use the same Val and seven-# mask as PURCHASE, so a gross of
                ' 7420 prints "7420.00".
                myitem = Format(Val(MytableTempTranferIn.Fields("GROSS").Value), "#######0.00")
            Case "TRANSFERIN->PAID"
                myitem = Format(Val(MytableTempTranferIn.Fields("PAID").Value), "#######0.00")
            Case "TRANSFERIN->TRANSPORT"
                myitem = LTrim(RTrim(MytableTempTranferIn.Fields("TRANSPORT").Value))
            Case "TRANSFERIN->FRIEGHT"
                myitem = Format(Val(MytableTempTranferIn.Fields("frieght").Value), "#######0.00")
            Case "TRANSFERIN->REMARKS"
                myitem = LTrim(RTrim(MytableTempTranferIn.Fields("REMARKS").Value))
            Case "TRANSFERIN->LRNO"
                myitem = LTrim(RTrim(MytableTempTranferIn.Fields("LRNO").Value))
            Case "TRANSFERIN->LRDATE"
                myitem = LTrim(RTrim(MytableTempTranferIn.Fields("LRDATE").Value))
            Case "TRANSFERIN->NOOFCASES"
                myitem = LTrim(RTrim(Val(MytableTempTranferIn.Fields("NOOFCASES").Value)))
            Case "TRANSFERIN->BEFOREFRIEGHT"
                myitem = Format(Val(MytableTempTranferIn.Fields("BEFOREfrieght").Value), "#######0.00")
            Case "TRANSFERIN->RDPERMITNO"
                myitem = LTrim(RTrim(MytableTempTranferIn.Fields("RDPERMITNO").Value))
            Case "TRANSFERIN->TAXNO"
                myitem = Format(Val(MytableTempTranferIn.Fields("TAXNO").Value), "#######0.00")
            Case "TRANSFERIN->PRODTAX"
                myitem = Format(Val(MytableTempTranferIn.Fields("PRODTAX").Value), "#######0.00")
            Case "TRANSFERIN->PRODDIS"
                myitem = Format(Val(MytableTempTranferIn.Fields("PRODDIS").Value), "#######0.00")
            Case "TRANSFERIN->PADJUSTMENT"
                myitem = Format(Val(MytableTempTranferIn.Fields("PADJUSTMENT").Value), "#######0.00")
            Case "TRANSFERIN->ADJUSTMENT"
                myitem = Format(Val(MytableTempTranferIn.Fields("ADJUSTMENT").Value), "#######0.00")
            Case "TRANSFERIN->INVAMT"
                myitem = Format(Val(MytableTempTranferIn.Fields("INVAMT").Value), "#######0.00")
            Case "TRANSFERIN->INVAMTOTHER"
                myitem = Format(Val(MytableTempTranferIn.Fields("INVAMTOTHER").Value), "#######0.00")
            Case "TRANSFERIN->CASHDISCOUNTON"
                myitem = Format(Val(MytableTempTranferIn.Fields("CASHDISCOUNTON").Value), "#######0.00")
            Case "TRANSFERIN->ROUNDEDOFF"
                ' Unlike PURCHASE->ROUNDEDOFF, this value goes through Val before Format, so text
                ' with no leading number prints "0.00".
                myitem = Format(Val(MytableTempTranferIn.Fields("ROUNDEDOFF").Value), "#######0.00")
            Case "TRANSFERIN->NUMBERD"
                myitem = LTrim(RTrim(Val(MytableTempTranferIn.Fields("NUMBERD").Value)))
            Case "TRANSFERIN->OTHERADJ"
                myitem = Format(Val(MytableTempTranferIn.Fields("OTHERADJ").Value), "#######0.00")
            Case "TRANSFERIN->EXCISEAMT"
                myitem = Format(Val(MytableTempTranferIn.Fields("EXCISEAMT").Value), "#######0.00")
            Case "TRANSFERIN->MRPVALUE"
                ' Sums billed quantity times MRP over TRANSFERINdetail. With no lines, a single
                ' space is printed.
                RecQuantity.Open("select  sum(qtybilled*MRP) as qqt from TRANSFERINdetail where sno = '" + Replace(MytableTempTranferIn.Fields("sno").Value, "'", "''") + "'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If Not IsDBNull(RecQuantity.Fields("qqt").Value) Then
                    myitem = RecQuantity.Fields("qqt").Value
                Else
                    myitem = " "
                End If
            Case "TRANSFERIN->MRPFREEVALUE"
                ' Free-quantity MRP value over TRANSFERINdetail, with the same rule as MRPVALUE: a
                ' NULL sum prints a single space.
                RecQuantity.Open("select  sum(qtyfree*MRP) as qqt from TRANSFERINdetail where sno = '" + Replace(MytableTempTranferIn.Fields("sno").Value, "'", "''") + "'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If Not IsDBNull(RecQuantity.Fields("qqt").Value) Then
                    myitem = RecQuantity.Fields("qqt").Value
                Else
                    myitem = " "
                End If
            Case "TRANSFERIN->MRPTOTALVALUE"
                ' Billed and free quantities count together. A line with either quantity NULL adds
                ' nothing.
                RecQuantity.Open("select  sum((qtybilled+qtyfree)*MRP) as qqt from TRANSFERINdetail where sno = '" + Replace(MytableTempTranferIn.Fields("sno").Value, "'", "''") + "'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If Not IsDBNull(RecQuantity.Fields("qqt").Value) Then
                    myitem = RecQuantity.Fields("qqt").Value
                Else
                    myitem = " "
                End If
            ' Same rupee and paise wording as the purchase gross. A NULL gross cannot go into kk.
            Case "INWORDS(TRANSFERIN->GROSS)"
                Dim q, q1, q2, q3, q4 As Object
                Dim kk As Double
                kk = MytableTempTranferIn.Fields("gross").Value
                q2 = Format(kk - Int(kk), "########0.00")
                q3 = "Rupees "
                If Not q2 = 0 Then
                    q = Int(kk)
                    RupeesInWords(kk, q4)
                    q3 = q3 + q4 + " and Paise "
                    RupeesInWords(CLng(q2 * 100), q4)
                    q3 = q3 + q4 + " Only."
                Else
                    RupeesInWords(kk, q4)
                    q3 = q3 + q4 + " Only."
                End If
                myitem = q3
            ' Whole difference worded with no paise split, ending in " Rupees Only.".
            Case "INWORDS(TRANSFERIN->GROSS-TRANSFERIN->ADJUSTMENT)"
                Dim q3, q4 As Object
                ' Gross and adjustment are subtracted as raw field values, with no Val, before the
                ' difference goes to RupeesInWords. The PURCHASE forms work the same way.
                RupeesInWords(MytableTempTranferIn.Fields("gross").Value - MytableTempTranferIn.Fields("adjustment").Value, q4)
                q3 = q4 + " Rupees Only."
                myitem = q3
            Case "INWORDS(TRANSFERIN->GROSS-TRANSFERIN->PADJUSTMENT)"
                Dim q3, q4 As Object
                RupeesInWords(MytableTempTranferIn.Fields("gross").Value - MytableTempTranferIn.Fields("padjustment").Value, q4)
                q3 = q4 + " Rupees Only."
                myitem = q3
            Case "TRANSFERIN->PARTYDISTRICT"
                ' This district lookup is keyed by the party row and is identical to
                ' PURCHASE->PARTYDISTRICT.
                RecUsed.Open("select  districtname from district where districtno=" & Val(Mytable3.Fields("partydistrict").Value), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If RecUsed.RecordCount > 0 Then
                    myitem = LTrim(RTrim(RecUsed.Fields("districtname").Value))
                Else
                    myitem = " "
                End If
            Case "TRANSFERIN->PARTYNAME"
                myitem = LTrim(RTrim(Mytable3.Fields("pname").Value))
            Case "TRANSFERIN->PARTYADDRESS1"
                myitem = LTrim(RTrim(Mytable3.Fields("address1").Value))
            Case "TRANSFERIN->PARTYADDRESS2"
                myitem = LTrim(RTrim(Mytable3.Fields("address2").Value))
            Case "TRANSFERIN->PARTYADDRESS3"
                myitem = LTrim(RTrim(Mytable3.Fields("address3").Value))
            Case "TRANSFERIN->PARTYCITY"
                myitem = LTrim(RTrim(Mytable3.Fields("city").Value))
            Case "TRANSFERIN->PARTYPINCODE"
                myitem = LTrim(RTrim(Mytable3.Fields("pincode").Value))
            Case "TRANSFERIN->PARTYPHONE1"
                myitem = LTrim(RTrim(Mytable3.Fields("phone1").Value))
            Case "TRANSFERIN->PARTYDLNO"
                myitem = LTrim(RTrim(Mytable3.Fields("DLNO").Value))
            Case "TRANSFERIN->PARTYCSTNO"
                myitem = LTrim(RTrim(Mytable3.Fields("CSTNO").Value))
            Case "TRANSFERIN->PARTYBSTNO"
                myitem = LTrim(RTrim(Mytable3.Fields("BSTNO").Value))
            Case "TRANSFERIN->PARTYTRANSPORT"
                myitem = LTrim(RTrim(Mytable3.Fields("transport").Value))
            Case "TRANSFERIN->PARTYBANK"
                myitem = LTrim(RTrim(Mytable3.Fields("bname").Value))
            Case "TRANSFERIN->PARTYCONTACTPERSON"
                myitem = LTrim(RTrim(Mytable3.Fields("contactperson").Value))
            Case "TRANSFERIN->PARTYREFBY"
                myitem = LTrim(RTrim(Mytable3.Fields("prefby").Value))


            ' Stock transfer fields print as stored, with surrounding spaces trimmed.
            Case "STOCKTRANSFER->TRANSFERNO"
                ' The stock transfer group has no party tokens here. FROMGNO and TOGNO print as
                ' stored codes, and SDATE prints as short date text.
                myitem = LTrim(RTrim(MytableTempSTransfer.Fields("TRANSFERNO").Value))
            Case "STOCKTRANSFER->FROMGNO"
                myitem = LTrim(RTrim(MytableTempSTransfer.Fields("FROMGNO").Value))
            Case "STOCKTRANSFER->TOGNO"
                myitem = LTrim(RTrim(MytableTempSTransfer.Fields("TOGNO").Value))
            Case "STOCKTRANSFER->SDATE"
                myitem = LTrim(RTrim(MytableTempSTransfer.Fields("SDATE").Value))

            Case "SAMPLE->INVNO"
                ' SAMPLE tokens read the sample invoice row. Its invno keys the sampledetail and
                ' saledetail sums further down.
                myitem = LTrim(RTrim(MytableTempSample.Fields("invno").Value))
            Case "SAMPLE->INVDATE"
                myitem = LTrim(RTrim(MytableTempSample.Fields("invdate").Value))

            Case "SAMPLE->LRNO"
                ' Only trailing spaces are removed from these sample fields, so leading spaces in
                ' the stored value still print.
                myitem = RTrim(MytableTempSample.Fields("lrno").Value)
            Case "SAMPLE->ORDERDATE"
                myitem = LTrim(RTrim(MytableTempSample.Fields("orderdate").Value))
            Case "SAMPLE->TRANSPORT"
                myitem = RTrim(MytableTempSample.Fields("transport").Value)
            Case "SAMPLE->NOFCASES"
                ' NOFCASES goes through Val, so both "3 " and "3" print as "3".
                myitem = LTrim(RTrim(Val(MytableTempSample.Fields("nofcases").Value)))
            Case "SAMPLE->CHALLANNO"
                myitem = RTrim(MytableTempSample.Fields("challanno").Value)
            Case "SAMPLE->CHALLANDATE"
                myitem = LTrim(RTrim(MytableTempSample.Fields("challandate").Value))
            Case "SAMPLE->AMOUNT"
                ' Sample amounts use an eight-# mask. The text matches the seven-# masks above, so
                ' 1250.5 prints "1250.50".
                myitem = Format(Val(MytableTempSample.Fields("amount").Value), "########0.00")
            Case "SAMPLE->SALETAX"
                myitem = Format(Val(MytableTempSample.Fields("saletax").Value), "########0.00")
            Case "SAMPLE->SALETAXPER"
                ' SALETAXPER here and CASHDISCOUNTPER below use longer masks than their purchase
                ' counterparts, but the output is the same: 12 prints "12.00".
                myitem = Format(Val(MytableTempSample.Fields("saletaxper").Value), "#######0.00")
            Case "SAMPLE->TOT"
                myitem = Format(Val(MytableTempSample.Fields("tot").Value), "########0.00")
            Case "SAMPLE->TOTPER"
                myitem = Format(Val(MytableTempSample.Fields("totper").Value), "########0.00")
            Case "SAMPLE->GROSS"
                myitem = Format(Val(MytableTempSample.Fields("gross").Value), "########0.00")
            Case "SAMPLE->CASHDISCOUNT"
                myitem = Format(Val(MytableTempSample.Fields("cashdiscount").Value), "########0.00")
            Case "SAMPLE->CASHDISCOUNTPER"
                myitem = Format(Val(MytableTempSample.Fields("cashdiscountper").Value), "#########0.00")
            Case "SAMPLE->NOITEM"
                myitem = LTrim(RTrim(Val(MytableTempSample.Fields("noitem").Value)))
            Case "SAMPLE->PAID"
                myitem = Format(Val(MytableTempSample.Fields("paid").Value), "########0.00")
            Case "SAMPLE->TOTAL"
                myitem = Format(Val(MytableTempSample.Fields("total").Value), "########0.00")
            Case "SAMPLE->TAXES"
                ' The Val result becomes text without a mask, so 12.5 prints "12.5" and 12 prints
                ' "12".
                myitem = LTrim(RTrim(Val(MytableTempSample.Fields("taxes").Value)))
            Case "SAMPLE->EXTRATOT"
                ' EXTRATOT and EXTRATOTPER print without a mask, as TAXES does, so 0 prints "0",
                ' not "0.00".
                myitem = LTrim(RTrim(Val(MytableTempSample.Fields("extratot").Value)))
            Case "SAMPLE->EXTRATOTPER"
                myitem = LTrim(RTrim(Val(MytableTempSample.Fields("extratotper").Value)))


            Case "SAMPLE->LRDATE"
                myitem = LTrim(RTrim(MytableTempSample.Fields("lrdate").Value))

            Case "SAMPLE->FRIEGHT"
                myitem = Format(Val(MytableTempSample.Fields("frieght").Value), "########0.00")
            Case "SAMPLE->REMARKS"
                ' This and the other RTrim-only sample fields keep leading spaces, so a stored "
                ' Note" prints with both of its spaces.
                myitem = RTrim(MytableTempSample.Fields("remarks").Value)
            Case "SAMPLE->REMARKS2"
                myitem = RTrim(MytableTempSample.Fields("remarks2").Value)
            Case "SAMPLE->PROMOCYCLE"
                myitem = RTrim(MytableTempSample.Fields("PROMOCYCLE").Value)
            Case "SAMPLE->TAXNO"
                ' TAXNO and TOTALTAX print here as plain numbers, unlike PURCHASE->TAXNO, which
                ' shows two decimals.
                myitem = LTrim(RTrim(Val(MytableTempSample.Fields("taxno").Value)))
            Case "SAMPLE->TOTALTAX"
                myitem = LTrim(RTrim(Val(MytableTempSample.Fields("totaltax").Value)))
            Case "SAMPLE->DUEDATE"
                myitem = LTrim(RTrim(MytableTempSample.Fields("duedate").Value))
            Case "SAMPLE->BANK"
                myitem = RTrim(MytableTempSample.Fields("bank").Value)
            Case "SAMPLE->PRODWISETAX"
                ' PRODWISETAX and PRODWISEDISCOUNT use the eight-# amount mask, so 45 prints
                ' "45.00".
                myitem = Format(Val(MytableTempSample.Fields("prodwisetax").Value), "########0.00")
            Case "SAMPLE->PRODWISEDISCOUNT"
                myitem = Format(Val(MytableTempSample.Fields("prodwisediscount").Value), "########0.00")
            Case "SAMPLE->ADDRESS1"
                myitem = RTrim(MytableTempSample.Fields("address1").Value)
            Case "SAMPLE->ADDRESS2"
                myitem = RTrim(MytableTempSample.Fields("address2").Value)
            Case "SAMPLE->RDPERMIT"
                myitem = RTrim(MytableTempSample.Fields("rdpermit").Value)
            Case "SAMPLE->ORDERNO"
                myitem = RTrim(MytableTempSample.Fields("orderno").Value)
            Case "SAMPLE->ROUNDEDOFF"
                ' The shorter mask keeps the sign and two decimals: -0.4 prints "-0.40". Here the
                ' raw value goes to Format without Val.
                myitem = Format(MytableTempSample.Fields("roundedoff").Value, "##0.00")
            Case "SAMPLE->PRIVATEMARK"
                myitem = RTrim(MytableTempSample.Fields("privatemark").Value)
            Case "SAMPLE->NUMBERD"
                myitem = LTrim(RTrim(Val(MytableTempSample.Fields("numberd").Value)))
            Case "SAMPLE->CASHDISCOUNTON"
                ' CASHDISCOUNTON prints here as a plain number, while the PURCHASE and TRANSFERIN
                ' tokens of the same name print two decimals.
                myitem = LTrim(RTrim(Val(MytableTempSample.Fields("cashdiscounton").Value)))
            Case "SAMPLE->MASTERDIS"
                ' MASTERDIS goes through Val, but MASTERTAX does not. MASTERTAX therefore prints
                ' its stored text trimmed, even when that text is not numeric.
                myitem = LTrim(RTrim(Val(MytableTempSample.Fields("masterdis").Value)))
            Case "SAMPLE->MASTERTAX"
                myitem = LTrim(RTrim(MytableTempSample.Fields("mastertax").Value))
            Case "SAMPLE->TYPE"
                myitem = LTrim(RTrim(MytableTempSample.Fields("type").Value))

            Case "SAMPLE->INVOICETYPE"
                ' Codes 1 and 2 print with a leading space. Any other code leaves Nothing.
                If MytableTempSample.Fields("invoicetype").Value = 1 Then
                    myitem = " CASH"
                ElseIf MytableTempSample.Fields("invoicetype").Value = 2 Then
                    myitem = " CREDIT"

                End If
            Case "SAMPLE->QTY"
                ' Total quantity over this invoice's sampledetail lines. With no lines SUM gives
                ' NULL, and a single space is printed.
                RecQuantity.Open("select  sum(quantity) as qqt from sampledetail where invno = '" + Replace(MytableTempSample.Fields("invno").Value, "'", "''") + "'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If Not IsDBNull(RecQuantity.Fields("qqt").Value) Then
                    myitem = RecQuantity.Fields("qqt").Value
                Else
                    myitem = " "
                End If
            Case "SAMPLE->FREEQTY"
                ' Free quantity adds freequantity and repqty per line. A line where either is NULL
                ' is left out of the sum.
                RecQuantity.Open("select  sum(freequantity+repqty) as qqt from sampledetail where invno = '" + Replace(MytableTempSample.Fields("invno").Value, "'", "''") + "'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If Not IsDBNull(RecQuantity.Fields("qqt").Value) Then
                    ' Example: freequantity 5 with repqty 2 on one line, and 3 with 0 on another,
                    ' gives 10.
                    myitem = RecQuantity.Fields("qqt").Value
                Else
                    myitem = " "
                End If

            ' Same rupee and paise wording as the journal totals. A NULL gross cannot go into kk.
            Case "INWORDS(SAMPLE->GROSS)"
                Dim q, q1, q2, q3, q4 As Object
                Dim kk As Double
                kk = MytableTempSample.Fields("gross").Value
                q2 = Format(kk - Int(kk), "########0.00")
                q3 = "Rupees "
                If Not q2 = 0 Then
                    q = Int(kk)
                    RupeesInWords(kk, q4)
                    q3 = q3 + q4 + " and Paise "
                    RupeesInWords(CLng(q2 * 100), q4)
                    q3 = q3 + q4 + " Only."
                Else
                    RupeesInWords(kk, q4)
                    q3 = q3 + q4 + " Only."
                End If
                myitem = q3
            Case "SAMPLE->HEADQTR"
                ' HEADQTR prints the same district name as PARTYDISTRICT.
                RecUsed.Open("select  districtname from district where districtno=" & Val(Mytable3.Fields("partydistrict").Value), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If RecUsed.RecordCount > 0 Then
                    myitem = LTrim(RTrim(RecUsed.Fields("districtname").Value))
                Else
                    myitem = " "
                End If
            Case "SAMPLE->SALESPERSON"
                ' Always prints a single space.
                myitem = " "
            Case "SAMPLE->PARTYDISTRICT"
                ' HEADQTR and PARTYDISTRICT run the same query. Both print a single space when no
                ' district row matches.
                RecUsed.Open("select  districtname from district where districtno=" & Val(Mytable3.Fields("partydistrict").Value), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If RecUsed.RecordCount > 0 Then
                    myitem = LTrim(RTrim(RecUsed.Fields("districtname").Value))
                Else
                    myitem = " "
                End If
            Case "SAMPLE->PARTYNAME"
                myitem = LTrim(RTrim(Mytable3.Fields("pname").Value))
            Case "SAMPLE->PARTYADDRESS1"
                myitem = LTrim(RTrim(Mytable3.Fields("address1").Value))
            Case "SAMPLE->PARTYADDRESS2"
                myitem = LTrim(RTrim(Mytable3.Fields("address2").Value))
            Case "SAMPLE->PARTYADDRESS3"
                myitem = LTrim(RTrim(Mytable3.Fields("address3").Value))
            Case "SAMPLE->PARTYCITY"
                myitem = LTrim(RTrim(Mytable3.Fields("city").Value))
            Case "SAMPLE->PARTYPINCODE"
                myitem = LTrim(RTrim(Mytable3.Fields("pincode").Value))
            Case "SAMPLE->PARTYPHONE1"
                myitem = LTrim(RTrim(Mytable3.Fields("phone1").Value))
            Case "SAMPLE->PARTYDLNO"
                myitem = LTrim(RTrim(Mytable3.Fields("DLNO").Value))
            Case "SAMPLE->PARTYCSTNO"
                myitem = LTrim(RTrim(Mytable3.Fields("CSTNO").Value))
            Case "SAMPLE->PARTYBSTNO"
                myitem = LTrim(RTrim(Mytable3.Fields("BSTNO").Value))
            Case "SAMPLE->PARTYTRANSPORT"
                myitem = LTrim(RTrim(Mytable3.Fields("transport").Value))
            Case "SAMPLE->PARTYBANK"
                myitem = LTrim(RTrim(Mytable3.Fields("bname").Value))
            Case "SAMPLE->PARTYCONTACTPERSON"
                myitem = LTrim(RTrim(Mytable3.Fields("contactperson").Value))
            Case "SAMPLE->PARTYREFBY"
                myitem = LTrim(RTrim(Mytable3.Fields("prefby").Value))

            Case "SAMPLE->PARTYDESTINATION"
                ' The party code goes through Val, so it is compared as a number. With no
                ' partydetail row this branch sets nothing and Nothing is returned, unlike the
                ' district lookups, which print a space.
                RecPartyDetail.Open("select  partydetail.destination from partydetail where pcode = " & LTrim(Val(Mytable3.Fields("pcode").Value)), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If RecPartyDetail.RecordCount > 0 Then
                    myitem = LTrim(RTrim(RecPartyDetail.Fields("destination").Value))
                End If
            Case "SAMPLE->PARTYBANKADD1"
                ' Each partydetail token runs the same pcode query again for its own column. A
                ' party with several partydetail rows prints the value from the row the cursor
                ' opens on.
                RecPartyDetail.Open("select  partydetail.BANKADD1 from partydetail where pcode = " & LTrim(Val(Mytable3.Fields("pcode").Value)), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If RecPartyDetail.RecordCount > 0 Then
                    myitem = LTrim(RTrim(RecPartyDetail.Fields("BANKADD1").Value))
                End If
            Case "SAMPLE->PARTYBANKADD2"
                RecPartyDetail.Open("select  partydetail.BANKADD2 from partydetail where pcode = " & LTrim(Val(Mytable3.Fields("pcode").Value)), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If RecPartyDetail.RecordCount > 0 Then
                    myitem = LTrim(RTrim(RecPartyDetail.Fields("BANKADD2").Value))
                End If
            Case "SAMPLE->PARTYBANKCITY"
                RecPartyDetail.Open("select  partydetail.BANKCITY from partydetail where pcode = " & LTrim(Val(Mytable3.Fields("pcode").Value)), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If RecPartyDetail.RecordCount > 0 Then
                    myitem = LTrim(RTrim(RecPartyDetail.Fields("BANKCITY").Value))
                End If
            Case "SAMPLE->PARTYBANKPINCODE"
                RecPartyDetail.Open("select  partydetail.BANKPINCODE from partydetail where pcode = " & LTrim(Val(Mytable3.Fields("pcode").Value)), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If RecPartyDetail.RecordCount > 0 Then
                    myitem = LTrim(RTrim(RecPartyDetail.Fields("BANKPINCODE").Value))
                End If
            Case "SAMPLE->PARTYCADD1"
                RecPartyDetail.Open("select  partydetail.CADD1 from partydetail where pcode = " & LTrim(Val(Mytable3.Fields("pcode").Value)), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If RecPartyDetail.RecordCount > 0 Then
                    myitem = LTrim(RTrim(RecPartyDetail.Fields("CADD1").Value))
                End If
            Case "SAMPLE->PARTYCADD2"
                ' CADD1, CADD2, CCITY and CPINCODE follow the same pattern as the bank address
                ' tokens: one query per token, and Nothing when there is no partydetail row.
                RecPartyDetail.Open("select  partydetail.CADD2 from partydetail where pcode = " & LTrim(Val(Mytable3.Fields("pcode").Value)), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If RecPartyDetail.RecordCount > 0 Then
                    myitem = LTrim(RTrim(RecPartyDetail.Fields("CADD2").Value))
                End If
            Case "SAMPLE->PARTYCCITY"
                RecPartyDetail.Open("select  partydetail.CCITY from partydetail where pcode = " & LTrim(Val(Mytable3.Fields("pcode").Value)), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If RecPartyDetail.RecordCount > 0 Then
                    myitem = LTrim(RTrim(RecPartyDetail.Fields("CCITY").Value))
                End If
            Case "SAMPLE->PARTYCPINCODE"
                RecPartyDetail.Open("select  partydetail.CPINCODE from partydetail where pcode = " & LTrim(Val(Mytable3.Fields("pcode").Value)), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If RecPartyDetail.RecordCount > 0 Then
                    myitem = LTrim(RTrim(RecPartyDetail.Fields("CPINCODE").Value))
                End If
            Case "SAMPLE->PARTYPARTYRANGE"
                RecPartyDetail.Open("select  partydetail.PARTYRANGE from partydetail where pcode = " & LTrim(Val(Mytable3.Fields("pcode").Value)), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If RecPartyDetail.RecordCount > 0 Then
                    myitem = LTrim(RTrim(RecPartyDetail.Fields("PARTYRANGE").Value))
                End If
            Case "SAMPLE->PARTYECC"
                RecPartyDetail.Open("select  partydetail.ECC from partydetail where pcode = " & LTrim(Val(Mytable3.Fields("pcode").Value)), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If RecPartyDetail.RecordCount > 0 Then
                    myitem = LTrim(RTrim(RecPartyDetail.Fields("ECC").Value))
                End If
            Case "SAMPLE->PARTYDIVISION"
                RecPartyDetail.Open("select  partydetail.DIVISION from partydetail where pcode = " & LTrim(Val(Mytable3.Fields("pcode").Value)), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If RecPartyDetail.RecordCount > 0 Then
                    myitem = LTrim(RTrim(RecPartyDetail.Fields("DIVISION").Value))
                End If
            Case "SAMPLE->PARTYCOMMISSIONERATE"
                RecPartyDetail.Open("select  partydetail.COMMISSIONERATE from partydetail where pcode = " & LTrim(Val(Mytable3.Fields("pcode").Value)), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If RecPartyDetail.RecordCount > 0 Then
                    myitem = LTrim(RTrim(RecPartyDetail.Fields("COMMISSIONERATE").Value))
                End If
            Case "SAMPLE->DISCOUNTAMT"
                ' q1 is the sample invoice number. It is left-trimmed and its quotes are doubled
                ' before it goes into the SQL literal, as in the journal lookups.
                Dim q1 As Object = MytableTempSample.Fields("invno").Value
                ' Sums discount less discountrs over the saledetail lines carrying this invno. No
                ' lines give NULL, printed as "0.00".
                RecPartyDetail.Open("select  sum(discount-discountrs) as m2 from saledetail where invno='" & Replace(LTrim(q1), "'", "''") & "'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If Not IsDBNull(RecPartyDetail.Fields("m2").Value) Then
                    ' Example: discount 10 with discountrs 2.5 on one line, and 4 with 0 on
                    ' another, gives 11.5, printed "11.50". A line with either column NULL drops
                    ' out of the sum.
                    myitem = Format(RecPartyDetail.Fields("m2").Value, "########0.00")
                Else
                    myitem = Format(0, "####0.00")
                End If

            Case "SAMPLE->PARTYPRINTNAME"
                ' A print name that is blank after trimming falls back to the party name.
                If Len(LTrim(RTrim(Mytable3.Fields("printname").Value))) > 0 Then
                    ' Example: a print name of "   " trims to length 0, so pname prints instead.
                    myitem = LTrim(RTrim(Mytable3.Fields("printname").Value))
                Else
                    myitem = LTrim(RTrim(Mytable3.Fields("pname").Value))
                End If
            Case "COMPANYORDER->SNO"
                ' The serial number goes through Val, so it prints as a plain number.
                myitem = LTrim(RTrim(Val(MytableTempCompanyOrder.Fields("sno").Value)))
            Case "COMPANYORDER->DATE"
                ' Prints two-digit day and month and a four-digit year. The "/" becomes the
                ' current culture's date separator.
                myitem = Format(MytableTempCompanyOrder.Fields("date").Value, "dd/MM/yyyy")
            Case "COMPANYORDER->PARTYNAME"
                myitem = LTrim(RTrim(Mytable3.Fields("pname").Value))
            Case "COMPANYORDER->PARTYADDRESS1"
                myitem = LTrim(RTrim(Mytable3.Fields("address1").Value))
            Case "COMPANYORDER->PARTYADDRESS2"
                myitem = LTrim(RTrim(Mytable3.Fields("address2").Value))
            Case "COMPANYORDER->PARTYCITY"
                myitem = LTrim(RTrim(Mytable3.Fields("city").Value))
            Case "COMPANYORDER->PARTYPINCODE"
                myitem = LTrim(RTrim(Mytable3.Fields("pincode").Value))
            Case "COMPANYORDER->CALCULATIONON"
                ' CALCULATIONON prints its stored text, trimmed at both ends.
                myitem = LTrim(RTrim(MytableTempCompanyOrder.Fields("calculationon").Value))
            Case "COMPANYORDER->NOOFITEM"
                myitem = LTrim(RTrim(Val(MytableTempCompanyOrder.Fields("noofitem").Value)))
            Case "COMPANYORDER->TOTAL"
                ' Company order amounts go to Format without Val, with two decimals.
                myitem = Format(MytableTempCompanyOrder.Fields("total").Value, "#######0.00")
            Case "COMPANYORDER->OTHERADJ"
                ' OTHERADJ and GROSS print like TOTAL, so 99 prints "99.00".
                myitem = Format(MytableTempCompanyOrder.Fields("otheradj").Value, "#######0.00")
            Case "COMPANYORDER->GROSS"
                myitem = Format(MytableTempCompanyOrder.Fields("gross").Value, "#######0.00")
            Case "COMPANYORDER->HEADER"
                ' HEADER and FOOTER lose only leading spaces, so any trailing spaces in the stored
                ' text still print.
                myitem = LTrim(MytableTempCompanyOrder.Fields("header").Value)
            Case "COMPANYORDER->FOOTER"
                myitem = LTrim(MytableTempCompanyOrder.Fields("footer").Value)
            Case "COMPANYORDER->NARRATION"
                myitem = LTrim(RTrim(MytableTempCompanyOrder.Fields("narration").Value))
            Case "COMPANYORDER->SALESPERSONNO"
                ' q starts as Nothing. VB string comparison treats Nothing as equal to "", so the
                ' later test sees an unfilled q as empty and prints a space.
                Dim q As String
                ' Every row of this join carries the same pname, because party.pcode must equal
                ' the salesperson number in the filter, so the first row is enough. With no
                ' matching company order or party, or with a NULL pname, q is left empty.
                RecUsed.Open("select  party.pname FROM companyorder INNER JOIN party ON companyorder.salespersonno = party.pcode where companyorder.salespersonno=" & Val(MytableTempCompanyOrder.Fields("salespersonno").Value), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If RecUsed.RecordCount > 0 AndAlso Not IsDBNull(RecUsed.Fields("pname").Value) Then q = RecUsed.Fields("pname").Value
                ' An empty name prints as a single space.
                If Not q = "" Then
                    ' The name is read again from the field and trimmed. q only decides between
                    ' printing the name and printing a space.
                    myitem = LTrim(RTrim(RecUsed.Fields("pname").Value))
                Else
                    myitem = " "
                End If
            ' Same rupee and paise wording as the other gross totals. A NULL gross cannot go into
            ' kk.
            Case "INWORDS(COMPANYORDER->GROSS)"
                Dim q, q1, q2, q3, q4 As Object
                Dim kk As Double
                kk = MytableTempCompanyOrder.Fields("gross").Value
                q2 = Format(kk - Int(kk), "########0.00")
                q3 = "Rupees "
                If Not q2 = 0 Then
                    q = Int(kk)
                    RupeesInWords(kk, q4)
                    q3 = q3 + q4 + " and Paise "
                    RupeesInWords(CLng(q2 * 100), q4)
                    q3 = q3 + q4 + " Only."
                Else
                    RupeesInWords(kk, q4)
                    q3 = q3 + q4 + " Only."
                End If
                myitem = q3
            Case "COMPANYORDER->SALEEFFECTIVEDATE"
                ' SALEEFFECTIVEDATE uses the dd/MM/yyyy mask with no NULL test, unlike LRDATE, so
                ' this token expects a date to be present.
                myitem = Format(MytableTempCompanyOrder.Fields("saleeffectivedate").Value, "dd/MM/yyyy")
            Case "COMPANYORDER->TOTALSALESDAY"
                myitem = LTrim(RTrim(Val(MytableTempCompanyOrder.Fields("totalsalesday").Value)))
            Case "COMPANYORDER->TOTALSTOCKDAY"
                myitem = LTrim(RTrim(Val(MytableTempCompanyOrder.Fields("totalstockday").Value)))
            Case "COMPANYORDER->LRNO"
                ' LRNO and TRANSPORT print as stored text, trimmed at both ends.
                myitem = LTrim(RTrim(MytableTempCompanyOrder.Fields("lrno").Value))
            Case "COMPANYORDER->LRDATE"
                ' A missing LR date prints as an empty string, not the single space the lookups
                ' use.
                If Not IsDBNull(MytableTempCompanyOrder.Fields("lrdate").Value) Then
                    myitem = Format(MytableTempCompanyOrder.Fields("lrdate").Value, "dd/MM/yyyy")
                Else
                    myitem = ""
                End If
            Case "COMPANYORDER->TRANSPORT"
                myitem = LTrim(RTrim(MytableTempCompanyOrder.Fields("transport").Value))

            Case "DEBIT->CREDITNO"
                ' DEBIT tokens read the debit note row passed as MyTempSale. creditno goes through
                ' Val, so it prints as a plain number.
                myitem = LTrim(RTrim(Val(MytableTempDebitNote.Fields("creditno").Value)))
            Case "DEBIT->CREDITDATE"
                ' Debit note dates use the same day/month/year mask, with the culture's date
                ' separator.
                myitem = Format(MytableTempDebitNote.Fields("CREDITdate").Value, "dd/MM/yyyy")
            Case "DEBIT->NOOFITEM"
                myitem = LTrim(RTrim(Val(MytableTempDebitNote.Fields("noofitem").Value)))
            Case "DEBIT->AMOUNT"
                ' Debit note amounts go to Format without Val, with two decimals.
                myitem = Format(MytableTempDebitNote.Fields("amount").Value, "#######0.00")
            Case "DEBIT->GROSS"
                myitem = Format(MytableTempDebitNote.Fields("GROSS").Value, "#######0.00")
            Case "DEBIT->LESSDISCOUNT"
                myitem = Format(MytableTempDebitNote.Fields("lessdiscount").Value, "#######0.00")
            Case "DEBIT->PRODTAX"
                myitem = Format(MytableTempDebitNote.Fields("PRODTAX").Value, "#######0.00")
            Case "DEBIT->TOTALTAX"
                myitem = Format(MytableTempDebitNote.Fields("TOTALTAX").Value, "#######0.00")
            Case "DEBIT->TOTALTAXPER"
                ' Percentage columns use the same amount mask as the totals, so a TOTALTAXPER of 5
                ' prints "5.00".
                myitem = Format(MytableTempDebitNote.Fields("TOTALTAXPER").Value, "#######0.00")
            Case "DEBIT->LESSDISCOUNTPER"
                myitem = Format(MytableTempDebitNote.Fields("LESSDISCOUNTPER").Value, "#######0.00")
            Case "DEBIT->PRODTAXPER"
                myitem = Format(MytableTempDebitNote.Fields("PRODTAXPER").Value, "#######0.00")
            Case "DEBIT->REMARKS"
                myitem = LTrim(RTrim(MytableTempDebitNote.Fields("REMARKS").Value))
            Case "DEBIT->PAID"
                myitem = Format(MytableTempDebitNote.Fields("PAID").Value, "#######0.00")
            Case "DEBIT->ADJUSTMENT"
                myitem = Format(MytableTempDebitNote.Fields("ADJUSTMENT").Value, "#######0.00")
            Case "DEBIT->REFNO"
                ' REFNO is text and is only trimmed. Unlike CREDITNO, it is not turned into a
                ' number.
                myitem = LTrim(RTrim(MytableTempDebitNote.Fields("REFNO").Value))
            Case "DEBIT->ROUNDEDOFF"
                ' The debit rounding uses the seven-# mask. It prints the same text as
                ' SAMPLE->ROUNDEDOFF's shorter mask, since # positions add no padding.
                myitem = Format(MytableTempDebitNote.Fields("ROUNDEDOFF").Value, "#######0.00")
            Case "DEBIT->NUMBERD"
                myitem = LTrim(RTrim(Val(MytableTempDebitNote.Fields("NUMBERD").Value)))
            Case "DEBIT->FROMDATE"
                ' FROMDATE and TODATE print as day/month/year. They have no NULL test, so these
                ' tokens expect both dates to be set.
                myitem = Format(MytableTempDebitNote.Fields("FROMDATE").Value, "dd/MM/yyyy")
            Case "DEBIT->TODATE"
                myitem = Format(MytableTempDebitNote.Fields("TODATE").Value, "dd/MM/yyyy")
            Case "DEBIT->MSR"
                ' As with the salesperson lookup, q starts as Nothing, which compares equal to "".
                ' A party with no msr row therefore prints a single space.
                Dim q As String
                ' All rows share the one party, so they carry the same msrname and the first is
                ' taken. A party with no matching msr row leaves q empty.
                RecUsed.Open("select  msr.msrname FROM (debit INNER JOIN party ON debit.pcode = party.pcode) INNER JOIN msr ON party.msrno = msr.msrno where debit.pcode=" & Val(MytableTempDebitNote.Fields("pcode").Value), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If RecUsed.RecordCount > 0 Then q = RecUsed.Fields("msrname").Value
                If Not q = "" Then
                    myitem = LTrim(RTrim(RecUsed.Fields("msrname").Value))
                Else
                    myitem = " "
                End If
            Case "DEBIT->PARTYDISTRICT"
                ' This is the same district lookup as in the other groups, keyed by Mytable3's
                ' partydistrict.
                RecUsed.Open("select  districtname from district where districtno=" & Val(Mytable3.Fields("partydistrict").Value), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If RecUsed.RecordCount > 0 Then
                    myitem = LTrim(RTrim(RecUsed.Fields("districtname").Value))
                Else
                    myitem = " "
                End If
            ' Same rupee and paise wording as the other gross totals. A NULL gross cannot go into
            ' kk.
            Case "INWORDS(DEBIT->GROSS)"
                Dim q, q1, q2, q3, q4 As Object
                Dim kk As Double
                kk = MytableTempDebitNote.Fields("gross").Value
                q2 = Format(kk - Int(kk), "########0.00")
                q3 = "Rupees "
                If Not q2 = 0 Then
                    q = Int(kk)
                    RupeesInWords(kk, q4)
                    q3 = q3 + q4 + " and Paise "
                    RupeesInWords(CLng(q2 * 100), q4)
                    q3 = q3 + q4 + " Only."
                Else
                    RupeesInWords(kk, q4)
                    q3 = q3 + q4 + " Only."
                End If
                myitem = q3
            Case "DEBIT->PARTYNAME"
                ' DEBIT party fields come from Mytable3 exactly as the PURCHASE ones do.
                myitem = LTrim(RTrim(Mytable3.Fields("pname").Value))
            Case "DEBIT->PARTYADDRESS1"
                myitem = LTrim(RTrim(Mytable3.Fields("address1").Value))
            Case "DEBIT->PARTYADDRESS2"
                myitem = LTrim(RTrim(Mytable3.Fields("address2").Value))
            Case "DEBIT->PARTYADDRESS3"
                myitem = LTrim(RTrim(Mytable3.Fields("address3").Value))
            Case "DEBIT->PARTYCITY"
                myitem = LTrim(RTrim(Mytable3.Fields("city").Value))
            Case "DEBIT->PARTYPINCODE"
                myitem = LTrim(RTrim(Mytable3.Fields("pincode").Value))
            Case "DEBIT->PARTYPHONE1"
                myitem = LTrim(RTrim(Mytable3.Fields("phone1").Value))
            Case "DEBIT->PARTYDLNO"
                myitem = LTrim(RTrim(Mytable3.Fields("DLNO").Value))
            Case "DEBIT->PARTYCSTNO"
                myitem = LTrim(RTrim(Mytable3.Fields("CSTNO").Value))
            Case "DEBIT->PARTYBSTNO"
                myitem = LTrim(RTrim(Mytable3.Fields("BSTNO").Value))
            Case "DEBIT->PARTYTRANSPORT"
                myitem = LTrim(RTrim(Mytable3.Fields("transport").Value))
            Case "DEBIT->PARTYBANK"
                myitem = LTrim(RTrim(Mytable3.Fields("bname").Value))
            Case "DEBIT->PARTYCONTACTPERSON"
                myitem = LTrim(RTrim(Mytable3.Fields("contactperson").Value))
            Case "DEBIT->PARTYREFBY"
                myitem = LTrim(RTrim(Mytable3.Fields("prefby").Value))
            ' Unlike SAMPLE->PARTYPRINTNAME, a blank print name here is not replaced by the party
            ' name.
            Case "DEBIT->PARTYPRINTNAME"
                myitem = LTrim(RTrim(Mytable3.Fields("PRINTNAME").Value))

            Case Else
                ' Unlisted tokens pass on unchanged with d4 and the record. The first matching
                ' Case wins, so a token added above hides any handling of the same token there.
                myitem = ParameterValueNextThird(d1, d4, MyTempSale)
        End Select

        ' Assigning to the function name sets the return value. That value is myitem as set by the
        ' matched Case, or as returned by ParameterValueNextThird.
        ParameterValueNextSecond = myitem

    End Function

End Module
