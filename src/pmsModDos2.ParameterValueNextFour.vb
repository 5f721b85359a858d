Option Explicit On

Partial Module pmsModDos2
    ''' <summary>
    ''' Maps a print-layout placeholder token in d1 to its value. Any token not listed below is
    ''' returned unchanged, so an unhandled tag prints as its own text. Cases that read from
    ''' MyTempSale need that recordset passed and positioned on the document row, even though the
    ''' parameter is optional.
    ''' </summary>
    Function ParameterValueNextFour(ByRef d1 As String, ByRef d4 As Short, Optional ByRef MyTempSale As ADODB.Recordset = Nothing) As Object
        ' aa collects the result of whichever case runs and is the only value returned. Because it
        ' is an Object, it can hold a trimmed string, a joined string, a numeric sum or a field
        ' value exactly as ADO returns it.
        Dim aa As Object
        ' bb keeps the mno of MyTempSale as read from the field. CStr converts it to text only
        ' when the SQL string is built, so a numeric or text mno works the same way.
        Dim bb As Object
        Dim dd As Double
        ' rs is created fresh on each call. Only one Case runs per call, so rs is opened at most
        ' once and needs no close between queries. The single check after End Select releases it.
        Dim rs As New ADODB.Recordset
        Dim xx() As String
        
        ' UCase makes token matching case-insensitive, so "party->panno" and "PARTY->PanNo" reach
        ' the same case. Case Else still returns d1 with its original casing, because only the
        ' Select expression is upper-cased.
        Select Case UCase(d1)
            
            ' PAN, Aadhaar, interest rate and due days come from the current row of Mytable3.
            ' Mytable3 must be positioned on the wanted party before the call, since no lookup by
            ' pcode is done here.
            Case "PARTY->PANNO"
                ' The value is trimmed on both sides before it is returned. For example, a stored
                ' " 12 " becomes "12", so the layout does not carry padding from a fixed-width
                ' column.
                aa = RTrim(LTrim(Mytable3.Fields("pancardno").Value))
            Case "PARTY->AADHARNO"
                ' The party table spells this column Aadhaarno. Any new party-based Aadhaar case
                ' must use the same name, or the field lookup fails.
                aa = RTrim(LTrim(Mytable3.Fields("Aadhaarno").Value))
                
            ' Company values come from the current row of Mytable1000. RTrim(LTrim()) removes
            ' padding from fixed-width columns so the printed text is not spaced out.
            Case "COMPANY->STATECODE"
                ' The statecode is read from the current company row, so this case and
                ' COMPANY->STATENAMECODE print the same code only while Mytable1000 stays on that
                ' row.
                aa = RTrim(LTrim(Mytable1000.Fields("statecode").Value))
            Case "COMPANY->PANNO"
                aa = RTrim(LTrim(Mytable1000.Fields("pancardno").Value))
            Case "COMPANY->AADHARNO"
                ' The company column is spelled adharno, while the party table uses Aadhaarno.
                ' Keep each spelling as is, because the field is looked up by name.
                aa = RTrim(LTrim(Mytable1000.Fields("adharno").Value))
                
                
            ' The bank, account, branch and IFSC cases all read from the same current Mytable1000
            ' row. Together they describe one company's bank details, provided Mytable1000 is not
            ' moved between tokens of one layout.
            Case "COMPANY->BANK"
                aa = RTrim(LTrim(Mytable1000.Fields("bname").Value))
            Case "COMPANY->ACCOUNTNO"
                aa = RTrim(LTrim(Mytable1000.Fields("baccountNo").Value))
            ' Branch name and branch code are separate columns with separate tokens. A layout that
            ' wants both must use both tokens.
            Case "COMPANY->BRANCHNAME"
                aa = RTrim(LTrim(Mytable1000.Fields("bbranchName").Value))
            Case "COMPANY->BRANCHCODE"
                aa = RTrim(LTrim(Mytable1000.Fields("bbranchcode").Value))
                
            ' The IFSC value is trimmed like the other company bank fields, so surrounding spaces
            ' from the stored column never reach the printout.
            Case "COMPANY->IFSCCODE"
                aa = RTrim(LTrim(Mytable1000.Fields("IFSCCODE").Value))
                
            Case "COMPANY->STATENAMECODE"
                ' No trimming is done here. Padding in state or statecode is kept in the printed
                ' value. Example: state "Kerala", statecode "32" gives "Kerala - 32".
                aa = Mytable1000.Fields("state").Value & " - " & Mytable1000.Fields("statecode").Value
                
            Case "PARTY->STATENAMECODE"
                ' pcode is put into the SQL without quotes, so it must be numeric. Unlike the
                ' Mytable3 cases above, this looks up the party of the document in MyTempSale by
                ' its pcode.
                rs.Open("select  state,statecode from party where pcode=" & MyTempSale.Fields("pcode").Value, GlobalConnection, 3, -1)
                ' No RecordCount check is made here. A party row for the document's pcode must
                ' exist, or reading the field at EOF raises an ADO error. The joined text follows
                ' the same "state - code" form as the company case.
                aa = rs.Fields("state").Value & " - " & rs.Fields("statecode").Value
            Case "PARTY->STATECODE"
                ' Each MyTempSale-based PARTY-> token runs its own query. A layout with state
                ' name, code and place tokens therefore queries party once per token for the same
                ' pcode.
                rs.Open("select  statecode from party where pcode=" & MyTempSale.Fields("pcode").Value, GlobalConnection, 3, -1)
                ' The value is returned untrimmed and as ADO gives it. Unlike the Mytable3 cases,
                ' any padding or a database NULL passes straight to the caller.
                aa = rs.Fields("statecode").Value
            Case "PARTY->STATENAME"
                rs.Open("select  state from party where pcode=" & MyTempSale.Fields("pcode").Value, GlobalConnection, 3, -1)
                aa = rs.Fields("state").Value
            Case "PARTY->PLACEOFSUPPLY"
                ' Place of supply is read from the party record, not from the document. Every
                ' document for the same pcode prints the same place until the party row changes.
                rs.Open("select  PLACEOFSUPPLY from party where pcode=" & MyTempSale.Fields("pcode").Value, GlobalConnection, 3, -1)
                aa = rs.Fields("PLACEOFSUPPLY").Value
            Case "PARTY->PLACEOFDELIVERY"
                ' Place of delivery follows the same per-party lookup and untrimmed return as
                ' place of supply.
                rs.Open("select  PLACEOFDELIVERY from party where pcode=" & MyTempSale.Fields("pcode").Value, GlobalConnection, 3, -1)
                aa = rs.Fields("PLACEOFDELIVERY").Value
                
                'moneydetail
            Case "MONEY->CRPARTYPANNO"
                ' All document-based cases below key on the mno of MyTempSale. They differ only in
                ' the detail table and in acctype, where 'Cr' selects the credit party and 'Dr'
                ' the debit party.
                bb = MyTempSale.Fields("mno").Value
                ' Single quotes in mno are doubled so the value stays one SQL string literal. For
                ' example, A'1 becomes 'A''1'. LTrim strips only leading spaces, so trailing
                ' spaces in mno must match the stored value.
                rs.Open("select  party.pancardno from moneydetail inner join party on party.pcode=moneydetail.pcode where mno ='" & Replace(LTrim(CStr(bb)), "'", "''") & "' and acctype='Cr'", GlobalConnection, 3, -1)
                ' Cursor type 3 is a static cursor, so RecordCount gives the real row count here.
                ' With no matching row the recordset is at EOF, and ADO raises an error on the
                ' field read that follows. A matching party row is therefore expected for each
                ' document.
                If rs.RecordCount > 0 Then rs.MoveFirst()
                ' If several Cr lines exist for the document, only the first row returned is used.
                ' The query has no ORDER BY, so which party that is depends on the database.
                aa = rs.Fields("pancardno").Value
            Case "MONEY->CRPARTYAADHARNO"
                bb = MyTempSale.Fields("mno").Value
                ' Only the Aadhaarno column is selected, so the Fields name must match that
                ' column. Changing the SELECT list without changing the field read would fail at
                ' run time.
                rs.Open("select  party.Aadhaarno from moneydetail inner join party on party.pcode=moneydetail.pcode where mno ='" & Replace(LTrim(CStr(bb)), "'", "''") & "' and acctype='Cr'", GlobalConnection, 3, -1)
                If rs.RecordCount > 0 Then rs.MoveFirst()
                aa = rs.Fields("Aadhaarno").Value
            Case "MONEY->CRPARTYSTATECODE"
                bb = MyTempSale.Fields("mno").Value
                ' The inner join drops moneydetail lines whose pcode has no party row. A Cr line
                ' for an unknown pcode therefore behaves as if no line exists.
                rs.Open("select  party.statecode from moneydetail inner join party on party.pcode=moneydetail.pcode where mno ='" & Replace(LTrim(CStr(bb)), "'", "''") & "' and acctype='Cr'", GlobalConnection, 3, -1)
                If rs.RecordCount > 0 Then rs.MoveFirst()
                aa = rs.Fields("statecode").Value
            Case "MONEY->CRPARTYSTATENAMECODE"
                bb = MyTempSale.Fields("mno").Value
                ' state and statecode are selected from the same joined row, so both parts of the
                ' joined text always belong to the same credit party.
                rs.Open("select  party.state,party.statecode from moneydetail inner join party on party.pcode=moneydetail.pcode where mno ='" & Replace(LTrim(CStr(bb)), "'", "''") & "' and acctype='Cr'", GlobalConnection, 3, -1)
                If rs.RecordCount > 0 Then rs.MoveFirst()
                aa = rs.Fields("state").Value & " - " & rs.Fields("statecode").Value
            Case "MONEY->CRPARTYPLACEOFSUPPLY"
                bb = MyTempSale.Fields("mno").Value
                ' The place of supply comes from the credit party's master record, found through
                ' the Cr line of the money document.
                rs.Open("select  party.PLACEOFSUPPLY from moneydetail inner join party on party.pcode=moneydetail.pcode where mno ='" & Replace(LTrim(CStr(bb)), "'", "''") & "' and acctype='Cr'", GlobalConnection, 3, -1)
                If rs.RecordCount > 0 Then rs.MoveFirst()
                aa = rs.Fields("PLACEOFSUPPLY").Value
            Case "MONEY->CRPARTYPLACEOFDELIVERY"
                bb = MyTempSale.Fields("mno").Value
                rs.Open("select  party.PLACEOFDELIVERY from moneydetail inner join party on party.pcode=moneydetail.pcode where mno ='" & Replace(LTrim(CStr(bb)), "'", "''") & "' and acctype='Cr'", GlobalConnection, 3, -1)
                If rs.RecordCount > 0 Then rs.MoveFirst()
                aa = rs.Fields("PLACEOFDELIVERY").Value
                
                
                'voucherdetail
            Case "VOUCHER->CRPARTYPANNO"
                ' The voucher cases key on the same MyTempSale mno field. The recordset passed in
                ' must be positioned on a row whose mno matches voucherdetail.mno for the voucher
                ' being printed.
                bb = MyTempSale.Fields("mno").Value
                rs.Open("select  party.pancardno from voucherdetail inner join party on party.pcode=voucherdetail.pcode where mno ='" & Replace(LTrim(CStr(bb)), "'", "''") & "' and acctype='Cr'", GlobalConnection, 3, -1)
                If rs.RecordCount > 0 Then rs.MoveFirst()
                ' The first returned row is used when several Cr lines exist, as in the money
                ' cases. The same row-order dependence applies here.
                aa = rs.Fields("pancardno").Value
            Case "VOUCHER->CRPARTYAADHARNO"
                bb = MyTempSale.Fields("mno").Value
                rs.Open("select  party.Aadhaarno from voucherdetail inner join party on party.pcode=voucherdetail.pcode where mno ='" & Replace(LTrim(CStr(bb)), "'", "''") & "' and acctype='Cr'", GlobalConnection, 3, -1)
                If rs.RecordCount > 0 Then rs.MoveFirst()
                aa = rs.Fields("Aadhaarno").Value
            Case "VOUCHER->CRPARTYSTATECODE"
                bb = MyTempSale.Fields("mno").Value
                rs.Open("select  party.statecode from voucherdetail inner join party on party.pcode=voucherdetail.pcode where mno ='" & Replace(LTrim(CStr(bb)), "'", "''") & "' and acctype='Cr'", GlobalConnection, 3, -1)
                If rs.RecordCount > 0 Then rs.MoveFirst()
                aa = rs.Fields("statecode").Value
            Case "VOUCHER->CRPARTYSTATENAMECODE"
                bb = MyTempSale.Fields("mno").Value
                rs.Open("select  party.state,party.statecode from voucherdetail inner join party on party.pcode=voucherdetail.pcode where mno ='" & Replace(LTrim(CStr(bb)), "'", "''") & "' and acctype='Cr'", GlobalConnection, 3, -1)
                If rs.RecordCount > 0 Then rs.MoveFirst()
                ' The joined form matches the other STATENAMECODE cases. For example, a credit
                ' party with state "Kerala" and code "32" prints "Kerala - 32".
                aa = rs.Fields("state").Value & " - " & rs.Fields("statecode").Value
            Case "VOUCHER->CRPARTYPLACEOFSUPPLY"
                bb = MyTempSale.Fields("mno").Value
                rs.Open("select  party.PLACEOFSUPPLY from voucherdetail inner join party on party.pcode=voucherdetail.pcode where mno ='" & Replace(LTrim(CStr(bb)), "'", "''") & "' and acctype='Cr'", GlobalConnection, 3, -1)
                If rs.RecordCount > 0 Then rs.MoveFirst()
                aa = rs.Fields("PLACEOFSUPPLY").Value
            Case "VOUCHER->CRPARTYPLACEOFDELIVERY"
                bb = MyTempSale.Fields("mno").Value
                rs.Open("select  party.PLACEOFDELIVERY from voucherdetail inner join party on party.pcode=voucherdetail.pcode where mno ='" & Replace(LTrim(CStr(bb)), "'", "''") & "' and acctype='Cr'", GlobalConnection, 3, -1)
                If rs.RecordCount > 0 Then rs.MoveFirst()
                aa = rs.Fields("PLACEOFDELIVERY").Value
                
                
                
            ' Same lookup as the Cr voucher cases, but on the debit line of the voucher.
            Case "VOUCHER->DRPARTYPANNO"
                bb = MyTempSale.Fields("mno").Value
                ' Only acctype changes from the Cr case, so a voucher with a Cr line but no Dr
                ' line works for Cr tokens and raises an EOF error on field reads for Dr tokens.
                rs.Open("select  party.pancardno from voucherdetail inner join party on party.pcode=voucherdetail.pcode where mno ='" & Replace(LTrim(CStr(bb)), "'", "''") & "' and acctype='Dr'", GlobalConnection, 3, -1)
                If rs.RecordCount > 0 Then rs.MoveFirst()
                aa = rs.Fields("pancardno").Value
            Case "VOUCHER->DRPARTYAADHARNO"
                bb = MyTempSale.Fields("mno").Value
                rs.Open("select  party.Aadhaarno from voucherdetail inner join party on party.pcode=voucherdetail.pcode where mno ='" & Replace(LTrim(CStr(bb)), "'", "''") & "' and acctype='Dr'", GlobalConnection, 3, -1)
                If rs.RecordCount > 0 Then rs.MoveFirst()
                aa = rs.Fields("Aadhaarno").Value
            Case "VOUCHER->DRPARTYSTATECODE"
                bb = MyTempSale.Fields("mno").Value
                rs.Open("select  party.statecode from voucherdetail inner join party on party.pcode=voucherdetail.pcode where mno ='" & Replace(LTrim(CStr(bb)), "'", "''") & "' and acctype='Dr'", GlobalConnection, 3, -1)
                If rs.RecordCount > 0 Then rs.MoveFirst()
                aa = rs.Fields("statecode").Value
            Case "VOUCHER->DRPARTYSTATENAMECODE"
                bb = MyTempSale.Fields("mno").Value
                rs.Open("select  party.state,party.statecode from voucherdetail inner join party on party.pcode=voucherdetail.pcode where mno ='" & Replace(LTrim(CStr(bb)), "'", "''") & "' and acctype='Dr'", GlobalConnection, 3, -1)
                If rs.RecordCount > 0 Then rs.MoveFirst()
                ' The debit party's state and code come from one joined row, so they cannot be
                ' mixed with the credit party's values.
                aa = rs.Fields("state").Value & " - " & rs.Fields("statecode").Value
            Case "VOUCHER->DRPARTYPLACEOFSUPPLY"
                bb = MyTempSale.Fields("mno").Value
                rs.Open("select  party.PLACEOFSUPPLY from voucherdetail inner join party on party.pcode=voucherdetail.pcode where mno ='" & Replace(LTrim(CStr(bb)), "'", "''") & "' and acctype='Dr'", GlobalConnection, 3, -1)
                If rs.RecordCount > 0 Then rs.MoveFirst()
                aa = rs.Fields("PLACEOFSUPPLY").Value
            Case "VOUCHER->DRPARTYPLACEOFDELIVERY"
                bb = MyTempSale.Fields("mno").Value
                rs.Open("select  party.PLACEOFDELIVERY from voucherdetail inner join party on party.pcode=voucherdetail.pcode where mno ='" & Replace(LTrim(CStr(bb)), "'", "''") & "' and acctype='Dr'", GlobalConnection, 3, -1)
                If rs.RecordCount > 0 Then rs.MoveFirst()
                aa = rs.Fields("PLACEOFDELIVERY").Value
                
                
                
                
                'journaldetail
            Case "JOURNAL->CRPARTYPANNO"
                bb = MyTempSale.Fields("mno").Value
                ' The journal cases mirror the voucher cases with journaldetail as the detail
                ' table. MyTempSale must be on the journal whose mno is stored in journaldetail.
                rs.Open("select  party.pancardno from journaldetail inner join party on party.pcode=journaldetail.pcode where mno ='" & Replace(LTrim(CStr(bb)), "'", "''") & "' and acctype='Cr'", GlobalConnection, 3, -1)
                If rs.RecordCount > 0 Then rs.MoveFirst()
                aa = rs.Fields("pancardno").Value
            Case "JOURNAL->CRPARTYAADHARNO"
                bb = MyTempSale.Fields("mno").Value
                rs.Open("select  party.Aadhaarno from journaldetail inner join party on party.pcode=journaldetail.pcode where mno ='" & Replace(LTrim(CStr(bb)), "'", "''") & "' and acctype='Cr'", GlobalConnection, 3, -1)
                If rs.RecordCount > 0 Then rs.MoveFirst()
                aa = rs.Fields("Aadhaarno").Value
            Case "JOURNAL->CRPARTYSTATECODE"
                bb = MyTempSale.Fields("mno").Value
                rs.Open("select  party.statecode from journaldetail inner join party on party.pcode=journaldetail.pcode where mno ='" & Replace(LTrim(CStr(bb)), "'", "''") & "' and acctype='Cr'", GlobalConnection, 3, -1)
                If rs.RecordCount > 0 Then rs.MoveFirst()
                aa = rs.Fields("statecode").Value
            Case "JOURNAL->CRPARTYSTATENAMECODE"
                bb = MyTempSale.Fields("mno").Value
                rs.Open("select  party.state,party.statecode from journaldetail inner join party on party.pcode=journaldetail.pcode where mno ='" & Replace(LTrim(CStr(bb)), "'", "''") & "' and acctype='Cr'", GlobalConnection, 3, -1)
                If rs.RecordCount > 0 Then rs.MoveFirst()
                ' Credit-side state name and code are joined untrimmed, so padding stored in
                ' either party column shows up around the " - ".
                aa = rs.Fields("state").Value & " - " & rs.Fields("statecode").Value
            Case "JOURNAL->CRPARTYPLACEOFSUPPLY"
                bb = MyTempSale.Fields("mno").Value
                rs.Open("select  party.PLACEOFSUPPLY from journaldetail inner join party on party.pcode=journaldetail.pcode where mno ='" & Replace(LTrim(CStr(bb)), "'", "''") & "' and acctype='Cr'", GlobalConnection, 3, -1)
                If rs.RecordCount > 0 Then rs.MoveFirst()
                aa = rs.Fields("PLACEOFSUPPLY").Value
            Case "JOURNAL->CRPARTYPLACEOFDELIVERY"
                bb = MyTempSale.Fields("mno").Value
                rs.Open("select  party.PLACEOFDELIVERY from journaldetail inner join party on party.pcode=journaldetail.pcode where mno ='" & Replace(LTrim(CStr(bb)), "'", "''") & "' and acctype='Cr'", GlobalConnection, 3, -1)
                If rs.RecordCount > 0 Then rs.MoveFirst()
                aa = rs.Fields("PLACEOFDELIVERY").Value
                
                
                
            Case "JOURNAL->DRPARTYPANNO"
                bb = MyTempSale.Fields("mno").Value
                ' Dr journal tokens select the debit line with acctype='Dr'. This acctype text
                ' must match the stored value exactly as the database compares it.
                rs.Open("select  party.pancardno from journaldetail inner join party on party.pcode=journaldetail.pcode where mno ='" & Replace(LTrim(CStr(bb)), "'", "''") & "' and acctype='Dr'", GlobalConnection, 3, -1)
                If rs.RecordCount > 0 Then rs.MoveFirst()
                aa = rs.Fields("pancardno").Value
            Case "JOURNAL->DRPARTYAADHARNO"
                bb = MyTempSale.Fields("mno").Value
                rs.Open("select  party.Aadhaarno from journaldetail inner join party on party.pcode=journaldetail.pcode where mno ='" & Replace(LTrim(CStr(bb)), "'", "''") & "' and acctype='Dr'", GlobalConnection, 3, -1)
                If rs.RecordCount > 0 Then rs.MoveFirst()
                aa = rs.Fields("Aadhaarno").Value
            Case "JOURNAL->DRPARTYSTATECODE"
                bb = MyTempSale.Fields("mno").Value
                rs.Open("select  party.statecode from journaldetail inner join party on party.pcode=journaldetail.pcode where mno ='" & Replace(LTrim(CStr(bb)), "'", "''") & "' and acctype='Dr'", GlobalConnection, 3, -1)
                If rs.RecordCount > 0 Then rs.MoveFirst()
                aa = rs.Fields("statecode").Value
            Case "JOURNAL->DRPARTYSTATENAMECODE"
                bb = MyTempSale.Fields("mno").Value
                rs.Open("select  party.state,party.statecode from journaldetail inner join party on party.pcode=journaldetail.pcode where mno ='" & Replace(LTrim(CStr(bb)), "'", "''") & "' and acctype='Dr'", GlobalConnection, 3, -1)
                If rs.RecordCount > 0 Then rs.MoveFirst()
                ' When a journal has several Dr lines, the first row returned supplies both state
                ' and code, so the two parts still come from one party.
                aa = rs.Fields("state").Value & " - " & rs.Fields("statecode").Value
            Case "JOURNAL->DRPARTYPLACEOFSUPPLY"
                bb = MyTempSale.Fields("mno").Value
                rs.Open("select  party.PLACEOFSUPPLY from journaldetail inner join party on party.pcode=journaldetail.pcode where mno ='" & Replace(LTrim(CStr(bb)), "'", "''") & "' and acctype='Dr'", GlobalConnection, 3, -1)
                If rs.RecordCount > 0 Then rs.MoveFirst()
                aa = rs.Fields("PLACEOFSUPPLY").Value
            Case "JOURNAL->DRPARTYPLACEOFDELIVERY"
                bb = MyTempSale.Fields("mno").Value
                rs.Open("select  party.PLACEOFDELIVERY from journaldetail inner join party on party.pcode=journaldetail.pcode where mno ='" & Replace(LTrim(CStr(bb)), "'", "''") & "' and acctype='Dr'", GlobalConnection, 3, -1)
                If rs.RecordCount > 0 Then rs.MoveFirst()
                aa = rs.Fields("PLACEOFDELIVERY").Value
                
                
                
                
            ' Mjournaldetail follows the journaldetail pattern, with the same Cr and Dr cases.
            Case "MJOURNAL->CRPARTYPANNO"
                bb = MyTempSale.Fields("mno").Value
                ' Mjournaldetail is joined to party on pcode in the same way as the other detail
                ' tables. Only the table name in the FROM and ON clauses differs.
                rs.Open("select  party.pancardno from Mjournaldetail inner join party on party.pcode=Mjournaldetail.pcode where mno ='" & Replace(LTrim(CStr(bb)), "'", "''") & "' and acctype='Cr'", GlobalConnection, 3, -1)
                If rs.RecordCount > 0 Then rs.MoveFirst()
                aa = rs.Fields("pancardno").Value
            Case "MJOURNAL->CRPARTYAADHARNO"
                bb = MyTempSale.Fields("mno").Value
                rs.Open("select  party.Aadhaarno from Mjournaldetail inner join party on party.pcode=Mjournaldetail.pcode where mno ='" & Replace(LTrim(CStr(bb)), "'", "''") & "' and acctype='Cr'", GlobalConnection, 3, -1)
                If rs.RecordCount > 0 Then rs.MoveFirst()
                aa = rs.Fields("Aadhaarno").Value
            Case "MJOURNAL->CRPARTYSTATECODE"
                bb = MyTempSale.Fields("mno").Value
                rs.Open("select  party.statecode from Mjournaldetail inner join party on party.pcode=Mjournaldetail.pcode where mno ='" & Replace(LTrim(CStr(bb)), "'", "''") & "' and acctype='Cr'", GlobalConnection, 3, -1)
                If rs.RecordCount > 0 Then rs.MoveFirst()
                aa = rs.Fields("statecode").Value
            Case "MJOURNAL->CRPARTYSTATENAMECODE"
                bb = MyTempSale.Fields("mno").Value
                rs.Open("select  party.state,party.statecode from Mjournaldetail inner join party on party.pcode=Mjournaldetail.pcode where mno ='" & Replace(LTrim(CStr(bb)), "'", "''") & "' and acctype='Cr'", GlobalConnection, 3, -1)
                If rs.RecordCount > 0 Then rs.MoveFirst()
                aa = rs.Fields("state").Value & " - " & rs.Fields("statecode").Value
            Case "MJOURNAL->CRPARTYPLACEOFSUPPLY"
                bb = MyTempSale.Fields("mno").Value
                rs.Open("select  party.PLACEOFSUPPLY from Mjournaldetail inner join party on party.pcode=Mjournaldetail.pcode where mno ='" & Replace(LTrim(CStr(bb)), "'", "''") & "' and acctype='Cr'", GlobalConnection, 3, -1)
                If rs.RecordCount > 0 Then rs.MoveFirst()
                aa = rs.Fields("PLACEOFSUPPLY").Value
            Case "MJOURNAL->CRPARTYPLACEOFDELIVERY"
                bb = MyTempSale.Fields("mno").Value
                rs.Open("select  party.PLACEOFDELIVERY from Mjournaldetail inner join party on party.pcode=Mjournaldetail.pcode where mno ='" & Replace(LTrim(CStr(bb)), "'", "''") & "' and acctype='Cr'", GlobalConnection, 3, -1)
                If rs.RecordCount > 0 Then rs.MoveFirst()
                aa = rs.Fields("PLACEOFDELIVERY").Value
                
                
                
            Case "MJOURNAL->DRPARTYPANNO"
                bb = MyTempSale.Fields("mno").Value
                ' The debit-side Mjournal cases repeat the journal Dr pattern, so a new field
                ' added for one detail table needs a matching case for each table and side.
                rs.Open("select  party.pancardno from Mjournaldetail inner join party on party.pcode=Mjournaldetail.pcode where mno ='" & Replace(LTrim(CStr(bb)), "'", "''") & "' and acctype='Dr'", GlobalConnection, 3, -1)
                If rs.RecordCount > 0 Then rs.MoveFirst()
                aa = rs.Fields("pancardno").Value
            Case "MJOURNAL->DRPARTYAADHARNO"
                bb = MyTempSale.Fields("mno").Value
                rs.Open("select  party.Aadhaarno from Mjournaldetail inner join party on party.pcode=Mjournaldetail.pcode where mno ='" & Replace(LTrim(CStr(bb)), "'", "''") & "' and acctype='Dr'", GlobalConnection, 3, -1)
                If rs.RecordCount > 0 Then rs.MoveFirst()
                aa = rs.Fields("Aadhaarno").Value
            Case "MJOURNAL->DRPARTYSTATECODE"
                bb = MyTempSale.Fields("mno").Value
                rs.Open("select  party.statecode from Mjournaldetail inner join party on party.pcode=Mjournaldetail.pcode where mno ='" & Replace(LTrim(CStr(bb)), "'", "''") & "' and acctype='Dr'", GlobalConnection, 3, -1)
                If rs.RecordCount > 0 Then rs.MoveFirst()
                aa = rs.Fields("statecode").Value
            Case "MJOURNAL->DRPARTYSTATENAMECODE"
                bb = MyTempSale.Fields("mno").Value
                rs.Open("select  party.state,party.statecode from Mjournaldetail inner join party on party.pcode=Mjournaldetail.pcode where mno ='" & Replace(LTrim(CStr(bb)), "'", "''") & "' and acctype='Dr'", GlobalConnection, 3, -1)
                If rs.RecordCount > 0 Then rs.MoveFirst()
                ' The state name and code of the Mjournal debit party are joined into one string
                ' from the same returned row.
                aa = rs.Fields("state").Value & " - " & rs.Fields("statecode").Value
            Case "MJOURNAL->DRPARTYPLACEOFSUPPLY"
                bb = MyTempSale.Fields("mno").Value
                rs.Open("select  party.PLACEOFSUPPLY from Mjournaldetail inner join party on party.pcode=Mjournaldetail.pcode where mno ='" & Replace(LTrim(CStr(bb)), "'", "''") & "' and acctype='Dr'", GlobalConnection, 3, -1)
                If rs.RecordCount > 0 Then rs.MoveFirst()
                aa = rs.Fields("PLACEOFSUPPLY").Value
            Case "MJOURNAL->DRPARTYPLACEOFDELIVERY"
                bb = MyTempSale.Fields("mno").Value
                rs.Open("select  party.PLACEOFDELIVERY from Mjournaldetail inner join party on party.pcode=Mjournaldetail.pcode where mno ='" & Replace(LTrim(CStr(bb)), "'", "''") & "' and acctype='Dr'", GlobalConnection, 3, -1)
                If rs.RecordCount > 0 Then rs.MoveFirst()
                aa = rs.Fields("PLACEOFDELIVERY").Value
                
            ' Totals discount3Amt over all saledetail lines of the invoice in MyTempSale. Example:
            ' lines of 10.50 and 4.50 give 15. With no lines, SUM returns NULL.
            Case "SALE->DIS3AMTTOTAL"
                ' An aggregate query without GROUP BY always returns exactly one row, so no
                ' RecordCount check is needed before reading disamt. invno is quoted and its
                ' single quotes are doubled, the same way as mno.
                rs.Open("select  sum(discount3Amt) as disamt from saledetail where invno ='" & Replace(LTrim(CStr(MyTempSale.Fields("invno").Value)), "'", "''") & "'", GlobalConnection, 3, -1)
                ' The IsDBNull test covers both an invoice with no saledetail lines and one whose
                ' discount3Amt values are all NULL, since SUM yields NULL in either case.
                If Not IsDBNull(rs.Fields("disamt").Value) Then
                    aa = rs.Fields("disamt").Value
                Else
                    ' The fallback is the text "0.00", while the summed value is numeric. Callers
                    ' get a string here and a number otherwise.
                    aa = "0.00"
                End If
            ' Same as the discount3 total, but summing discount4Amt.
            Case "SALE->DIS4AMTTOTAL"
                ' The query and the NULL handling are the same as the discount3 total. Only the
                ' summed column differs, so both cases must be changed together if the table or
                ' key changes.
                rs.Open("select  sum(discount4Amt) as disamt from saledetail where invno ='" & Replace(LTrim(CStr(MyTempSale.Fields("invno").Value)), "'", "''") & "'", GlobalConnection, 3, -1)
                If Not IsDBNull(rs.Fields("disamt").Value) Then
                    aa = rs.Fields("disamt").Value
                Else
                    aa = "0.00"
                End If
            Case "PARTY->INTERESTRATE"
                ' LTrim turns the stored number into text before trimming, so a rate of 12.5 comes
                ' back as the string "12.5" rather than as a number.
                aa = RTrim(LTrim(Mytable3.Fields("interestrate").Value))
            Case "PARTY->DUEDAYS"
                ' The DUEDAYS token reads the creditdays column of the current Mytable3 row and
                ' returns it as trimmed text.
                aa = RTrim(LTrim(Mytable3.Fields("creditdays").Value))
            ' Returning d1 itself lets the caller detect an unhandled token by comparing the
            ' result with the input.
            Case Else
                aa = d1
        End Select
        ' Cases that read only Mytable3, Mytable1000 or Case Else never open rs. Checking State
        ' first avoids calling Close on a recordset that was never opened, which ADO rejects with
        ' an error.
        If rs.State <> ADODB.ObjectStateEnum.adStateClosed Then rs.Close()
        
        ' The result is an Object. Depending on the case it is a trimmed string, a joined string
        ' or a raw field value, so callers must not assume one type.
        ParameterValueNextFour = aa
    End Function
End Module
