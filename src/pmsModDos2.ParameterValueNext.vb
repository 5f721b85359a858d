Partial Module pmsModDos2
    ''' <summary>
    ''' Resolves one printed placeholder name (d1) to its value for the document whose current row
    ''' is MyTempSale. Names are matched without regard to case. Any name not listed here goes on to
    ''' ParameterValueNextSecond with the same three arguments. A case that assigns nothing, such as
    ''' an unrecognised payment code, leaves the result Nothing, so the caller gets an empty value
    ''' instead of an error.
    ''' </summary>
    Public Function ParameterValueNext(ByVal d1 As String, ByVal d4 As Short, Optional ByRef MyTempSale As ADODB.Recordset = Nothing) As Object
        ' invoiceNo is used only by QUOTATION->DISCOUNTAMT. There it holds the quotation's invno,
        ' which is placed in the saledetail query with its apostrophes doubled.
        Dim invoiceNo As Object
        ' balanceText receives the finished "amount Cr." or "amount Dr." string in each CURRENTBAL
        ' case before that string is returned.
        Dim balanceText As Object
        ' partyCode is the pcode of the detail row chosen for a balance. It reaches ReturnBalance
        ' through Val, so a text code "0042" arrives as the number 42.
        Dim partyCode As Object
        ' balance is an Object so it can hold whatever ReturnBalance gives back. Each balance case
        ' first sets it to 0, so the "< 0" test always has a number to compare, even when no
        ' detail row is found.
        Dim balance As Object
        ' wordsText is passed to RupeesInWords and read back right after each call. In the cases
        ' that split rupees and paise, the rupee words must be appended to amountText before the
        ' second call overwrites wordsText.
        Dim wordsText As Object
        Dim wholePart As Object
        ' amountText is built in order: "Rupees ", then the rupee words, then either " and Paise "
        ' with the paise words or nothing, then " Only.".
        Dim amountText As Object
        ' fraction holds text, not a number, because Format returns strings such as "0.75" or
        ' "0.00". The later comparison with 0 and the multiplication by 100 convert that text back
        ' to a number, which Option Strict Off allows.
        Dim fraction As Object
        Dim paiseInit As Object
        ' mnoValue is the header's mno. Each receipt, voucher and journal case reads it again and
        ' uses it as the key of its detail-table query.
        Dim mnoValue As Object
        ' amount is a Double, so Int(amount) drops the fraction: 1250.75 gives 1250 and a fraction
        ' of 0.75. A Null total or gross cannot be stored here and raises.
        Dim amount As Double
        ' Every query below opens a static cursor because a forward-only cursor reports
        ' RecordCount as -1, which would make each "> 0" check false.
        Dim lookup As New ADODB.Recordset
        ' tlocal3 is used only by CREDIT->COPYCOUNT. Because it is separate from tlocal and
        ' lookup, the Finally block can check and close each recordset on its own State.
        Dim tlocal3 As New ADODB.Recordset
        ' balanceDate is a Date so that ToOADate and FromOADate can move it by whole days. Any
        ' time of day stored in mdate is kept through the shift.
        Dim balanceDate As Date
        ' tlocal serves the three PACKINGSLIP party-detail cases and QUOTATION->DISCOUNTAMT. Only
        ' one of these runs per call, so tlocal is opened at most once.
        Dim tlocal As New ADODB.Recordset
        ' Each of these seven recordsets is created by As New and then replaced just below by the
        ' MyTempSale reference. The object made here is never opened, and the Finally block never
        ' closes it.
        Dim MONEYMYRpt As New ADODB.Recordset
        Dim VOUCHERMYRpt As New ADODB.Recordset
        Dim creditMAIN As New ADODB.Recordset
        Dim TempReplaceIN As New ADODB.Recordset
        Dim TempReplaceOUT As New ADODB.Recordset
        Dim QUOTATIONMYRpt As New ADODB.Recordset
        Dim JOURNALMYRpt As New ADODB.Recordset

        ' All seven names refer to the one MyTempSale object; the name used in a case only shows
        ' which document that case expects. The caller must pass the header row of the document
        ' named by the placeholder prefix, positioned on the current record. If MyTempSale is
        ' omitted, every case that reads these names fails when it touches Fields.
        MONEYMYRpt = MyTempSale
        VOUCHERMYRpt = MyTempSale
        creditMAIN = MyTempSale
        TempReplaceIN = MyTempSale
        TempReplaceOUT = MyTempSale
        QUOTATIONMYRpt = MyTempSale
        JOURNALMYRpt = MyTempSale


        ' UCase makes matching case-insensitive, so every Case label must be written in upper case
        ' or it can never match.
        Try
        ' Only the first matching Case runs, so one call opens at most one lookup query. There is
        ' no Catch. An error inside a case, such as reading a field of an empty recordset or
        ' turning a Null into text, passes through Finally to the caller. When the caller is
        ' ParaMeterValue, which runs under On Error Resume Next, its assignment is skipped and its
        ' result stays Nothing.
        Select Case UCase(d1)
            ' The PACKINGSLIP cases never read MyTempSale. They depend only on Mytable3 and
            ' GlobalConnection, so they still resolve when the caller leaves the recordset out.
            Case Is = "PACKINGSLIP->PARTYECC"

                ' Mytable3 must already be positioned on the party row of the document. Val
                ' followed by LTrim turns pcode into plain number text, so the SQL always receives
                ' a number: " 0012" becomes 12, and a non-numeric code becomes 0.
                tlocal.Open("select partydetail.ECC from partydetail where pcode = " & LTrim(Val(Mytable3.Fields("pcode").Value)), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                ' With no partydetail row the result stays Nothing.
                If tlocal.RecordCount > 0 Then
                    ' After Open, the static cursor sits on the first row. If partydetail holds
                    ' several rows for the pcode, the first one returned supplies the value. A
                    ' Null ECC raises when it is converted to text for RTrim.
                    ParameterValueNext = LTrim(RTrim(tlocal.Fields("ECC").Value))
                End If

            Case Is = "PACKINGSLIP->PARTYDIVISION"

                ' Same pcode lookup as the ECC case; only the column differs.
                tlocal.Open("select partydetail.DIVISION from partydetail where pcode = " & LTrim(Val(Mytable3.Fields("pcode").Value)), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If tlocal.RecordCount > 0 Then
                    ParameterValueNext = LTrim(RTrim(tlocal.Fields("DIVISION").Value))
                End If
            Case Is = "PACKINGSLIP->PARTYCOMMISSIONERATE"

                ' Same pcode lookup as the ECC case; only the column differs.
                tlocal.Open("select partydetail.COMMISSIONERATE from partydetail where pcode = " & LTrim(Val(Mytable3.Fields("pcode").Value)), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If tlocal.RecordCount > 0 Then
                    ParameterValueNext = LTrim(RTrim(tlocal.Fields("COMMISSIONERATE").Value))
                End If

                'money

            Case Is = "MONEY->MNO"
                ' Receipt fields are read directly from the receipt header passed as MyTempSale.
                ParameterValueNext = LTrim(RTrim(MONEYMYRpt.Fields("mno").Value))
            Case Is = "MONEY->MDATE"
                ' LTrim on a date field returns it as text in the current culture's date format.
                ParameterValueNext = LTrim(MONEYMYRpt.Fields("mdate").Value)
            Case Is = "MONEY->MOP"
                ' Payment mode codes are C for Cash, H for Cheque, D for D.Draft and E for ECS.
                ' Any other code leaves the result Nothing.
                If MONEYMYRpt.Fields("mop").Value = "C" Then
                    ParameterValueNext = "Cash"
                ElseIf MONEYMYRpt.Fields("mop").Value = "H" Then
                    ParameterValueNext = "Cheque"
                ElseIf MONEYMYRpt.Fields("mop").Value = "D" Then
                    ParameterValueNext = "D.Draft"
                ElseIf MONEYMYRpt.Fields("mop").Value = "E" Then
                    ParameterValueNext = "ECS"
                End If

            ' mopdate, like mdate and cleardate, goes through LTrim only. Its printed form
            ' therefore follows the machine's date settings, unlike the credit-note dates, which
            ' are fixed to dd/MM/yyyy.
            Case Is = "MONEY->MOPDATE"
                ParameterValueNext = LTrim(MONEYMYRpt.Fields("mopdate").Value)
            ' MOPNO, MOPbank, MOPpay and narration are trimmed on both sides, so fixed-width
            ' padding in the column never reaches the printout.
            Case Is = "MONEY->MOPNO"
                ParameterValueNext = LTrim(RTrim(MONEYMYRpt.Fields("MOPNO").Value))
            Case Is = "MONEY->MOPBANK"
                ParameterValueNext = LTrim(RTrim(MONEYMYRpt.Fields("MOPbank").Value))
            Case Is = "MONEY->MOPPAY"
                ParameterValueNext = LTrim(RTrim(MONEYMYRpt.Fields("MOPpay").Value))
            Case Is = "MONEY->NARRATION"
                ParameterValueNext = LTrim(RTrim(MONEYMYRpt.Fields("narration").Value))
            Case Is = "MONEY->NOOFITEM"
                ' Val turns the count into a number first, so "05" prints "5" and blank prints
                ' "0".
                ParameterValueNext = LTrim(RTrim(Val(MONEYMYRpt.Fields("noofitem").Value)))
            ' numberd follows the same Val-then-text rule as noofitem: " 12" prints "12", and
            ' "12A" also prints "12".
            Case Is = "MONEY->NUMBERD"
                ParameterValueNext = LTrim(RTrim(Val(MONEYMYRpt.Fields("numberd").Value)))
            Case Is = "MONEY->CLEARDATE"
                ParameterValueNext = LTrim(MONEYMYRpt.Fields("cleardate").Value)
            Case Is = "MONEY->AUTOINC"
                ' AUTOINC is printed as number text, so leading zeros and spaces are dropped.
                ParameterValueNext = LTrim(Val(MONEYMYRpt.Fields("AUTOINC").Value))


            Case Is = "MONEY->DRPARTYNAME"
                mnoValue = MONEYMYRpt.Fields("mno").Value
                ' mno is embedded as a quoted literal, so each apostrophe is doubled: O'7 becomes
                ' 'O''7'. Only detail rows with acctype 'Dr' are joined to party, and if several
                ' match, the first row returned supplies the value. With no match, MoveFirst is
                ' skipped and reading the field on the empty recordset raises.
                lookup.Open("select party.pname from moneydetail inner join party on moneydetail.pcode=party.pcode where mno ='" & Replace(LTrim(mnoValue), "'", "''") & "' and acctype='Dr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If lookup.RecordCount > 0 Then lookup.MoveFirst()
                ' pname is returned as stored, with no trimming, unlike the header fields read
                ' from MyTempSale. A Null name comes back as DBNull instead of raising, because no
                ' conversion to text is made.
                ParameterValueNext = lookup.Fields("pname").Value
            ' The address, city and state cases repeat the Dr query with a different party column.
            ' In each one, the first Dr row returned decides which party's detail is printed.
            Case Is = "MONEY->DRPARTYADDRESS1"
                mnoValue = MONEYMYRpt.Fields("mno").Value
                lookup.Open("select party.address1 from moneydetail inner join party on moneydetail.pcode=party.pcode where mno ='" & Replace(LTrim(mnoValue), "'", "''") & "' and acctype='Dr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If lookup.RecordCount > 0 Then lookup.MoveFirst()
                ParameterValueNext = lookup.Fields("address1").Value
            Case Is = "MONEY->DRPARTYADDRESS2"
                mnoValue = MONEYMYRpt.Fields("mno").Value
                lookup.Open("select party.address2 from moneydetail inner join party on moneydetail.pcode=party.pcode where mno ='" & Replace(LTrim(mnoValue), "'", "''") & "' and acctype='Dr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If lookup.RecordCount > 0 Then lookup.MoveFirst()
                ParameterValueNext = lookup.Fields("address2").Value
            Case Is = "MONEY->DRPARTYADDRESS3"
                mnoValue = MONEYMYRpt.Fields("mno").Value
                lookup.Open("select party.address3 from moneydetail inner join party on moneydetail.pcode=party.pcode where mno ='" & Replace(LTrim(mnoValue), "'", "''") & "' and acctype='Dr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If lookup.RecordCount > 0 Then lookup.MoveFirst()
                ParameterValueNext = lookup.Fields("address3").Value
            Case Is = "MONEY->DRPARTYCITY"
                mnoValue = MONEYMYRpt.Fields("mno").Value
                lookup.Open("select party.CITY from moneydetail inner join party on moneydetail.pcode=party.pcode where mno ='" & Replace(LTrim(mnoValue), "'", "''") & "' and acctype='Dr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If lookup.RecordCount > 0 Then lookup.MoveFirst()
                ParameterValueNext = lookup.Fields("CITY").Value
            Case Is = "MONEY->DRPARTYSTATE"
                mnoValue = MONEYMYRpt.Fields("mno").Value
                lookup.Open("select party.STATE from moneydetail inner join party on moneydetail.pcode=party.pcode where mno ='" & Replace(LTrim(mnoValue), "'", "''") & "' and acctype='Dr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If lookup.RecordCount > 0 Then lookup.MoveFirst()
                ParameterValueNext = lookup.Fields("STATE").Value
            ' DRAMOUNT reads moneydetail alone, with no join, so it still returns a value when the
            ' Dr row's pcode has no party record. It prints one row's dramount, not a total; the
            ' total is spelled out only by INWORDS(MONEY->DRGROSS).
            Case Is = "MONEY->DRAMOUNT"
                mnoValue = MONEYMYRpt.Fields("mno").Value
                lookup.Open("select moneydetail.dramount from moneydetail where mno ='" & Replace(LTrim(mnoValue), "'", "''") & "' and acctype='Dr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If lookup.RecordCount > 0 Then lookup.MoveFirst()
                ' "########0.00" gives at least one whole digit and always two decimals, with no
                ' digit grouping. For example, 1234.5 prints "1234.50" and 0.4 prints "0.40".
                ParameterValueNext = Format(lookup.Fields("dramount").Value, "########0.00")

            Case Is = "MONEY->CRPARTYNAME"
                mnoValue = MONEYMYRpt.Fields("mno").Value
                ' Same lookups as the Dr block, applied to the rows with acctype 'Cr'.
                lookup.Open("select party.pname from moneydetail inner join party on moneydetail.pcode=party.pcode where mno ='" & Replace(LTrim(mnoValue), "'", "''") & "' and acctype='Cr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If lookup.RecordCount > 0 Then lookup.MoveFirst()
                ParameterValueNext = lookup.Fields("pname").Value
            Case Is = "MONEY->CRPARTYADDRESS1"
                mnoValue = MONEYMYRpt.Fields("mno").Value
                lookup.Open("select party.address1 from moneydetail inner join party on moneydetail.pcode=party.pcode where mno ='" & Replace(LTrim(mnoValue), "'", "''") & "' and acctype='Cr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If lookup.RecordCount > 0 Then lookup.MoveFirst()
                ParameterValueNext = lookup.Fields("address1").Value
            Case Is = "MONEY->CRPARTYADDRESS2"
                mnoValue = MONEYMYRpt.Fields("mno").Value
                lookup.Open("select party.address2 from moneydetail inner join party on moneydetail.pcode=party.pcode where mno ='" & Replace(LTrim(mnoValue), "'", "''") & "' and acctype='Cr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                ParameterValueNext = lookup.Fields("address2").Value
            Case Is = "MONEY->CRPARTYADDRESS3"
                mnoValue = MONEYMYRpt.Fields("mno").Value
                lookup.Open("select party.address3 from moneydetail inner join party on moneydetail.pcode=party.pcode where mno ='" & Replace(LTrim(mnoValue), "'", "''") & "' and acctype='Cr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If lookup.RecordCount > 0 Then lookup.MoveFirst()
                ParameterValueNext = lookup.Fields("address3").Value
            Case Is = "MONEY->CRPARTYCITY"
                mnoValue = MONEYMYRpt.Fields("mno").Value
                lookup.Open("select party.CITY from moneydetail inner join party on moneydetail.pcode=party.pcode where mno ='" & Replace(LTrim(mnoValue), "'", "''") & "' and acctype='Cr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If lookup.RecordCount > 0 Then lookup.MoveFirst()
                ParameterValueNext = lookup.Fields("CITY").Value
            Case Is = "MONEY->CRPARTYSTATE"
                mnoValue = MONEYMYRpt.Fields("mno").Value
                lookup.Open("select party.STATE from moneydetail inner join party on moneydetail.pcode=party.pcode where mno ='" & Replace(LTrim(mnoValue), "'", "''") & "' and acctype='Cr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If lookup.RecordCount > 0 Then lookup.MoveFirst()
                ParameterValueNext = lookup.Fields("STATE").Value
            ' Like DRAMOUNT, this prints the cramount of the first Cr row returned, with no join
            ' to party and no summing.
            Case Is = "MONEY->CRAMOUNT"
                mnoValue = MONEYMYRpt.Fields("mno").Value
                lookup.Open("select moneydetail.cramount from moneydetail where mno ='" & Replace(LTrim(mnoValue), "'", "''") & "' and acctype='Cr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If lookup.RecordCount > 0 Then lookup.MoveFirst()
                ParameterValueNext = Format(lookup.Fields("cramount").Value, "########0.00")

            Case Is = "INWORDS(MONEY->CRGROSS)"
                paiseInit = 0
                mnoValue = MONEYMYRpt.Fields("mno").Value
                ' The sum covers every detail row of the receipt, Dr and Cr alike, since the only
                ' filter is mno. With no detail rows, sum returns Null, and storing that in the
                ' Double amount raises.
                lookup.Open("select sum(cramount) as cr1 from moneydetail where mno ='" & Replace(LTrim(mnoValue), "'", "''") & "'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                ' SUM with no GROUP BY always returns exactly one row. RecordCount is therefore 1,
                ' and MoveFirst leaves the cursor where it already is.
                If lookup.RecordCount > 0 Then lookup.MoveFirst()
                amount = lookup.Fields("cr1").Value
                ' The fraction is rounded to two places by Format before it is tested, which
                ' removes binary noise. For example, 12.3 held as 12.2999… gives "0.30", so the
                ' paise part is 30 and not 29. For 1250.75 the fraction is "0.75" and the text is
                ' "Rupees <words> and Paise <words for 75> Only.". The full amount, not
                ' Int(amount), is what goes to RupeesInWords. When the fraction rounds to "0.00",
                ' the " and Paise" part is left out.
                fraction = Format(amount - Int(amount), "########0.00")
                amountText = "Rupees "
                ' fraction is text such as "0.75". Comparing it with the number 0 converts it, so
                ' "0.00" counts as equal and the plain "Rupees <words> Only." branch is taken.
                If fraction <> 0 Then
                    wholePart = Int(amount)
                    RupeesInWords(amount, wordsText)
                    amountText = amountText + wordsText + " and Paise "
                    ' fraction * 100 converts the text and scales it. "0.75" gives 75, and "0.30"
                    ' gives 30.000000000000004, which CLng rounds to 30 before it is spelled out.
                    RupeesInWords(CLng(fraction * 100), wordsText)
                    amountText = amountText + wordsText + " Only."
                Else
                    ' With no paise, the whole amount goes to RupeesInWords once, so 1250 gives
                    ' "Rupees <words for 1250> Only.".
                    RupeesInWords(amount, wordsText)
                    amountText = amountText + wordsText + " Only."
                End If
                ParameterValueNext = amountText
            Case Is = "INWORDS(MONEY->DRGROSS)"
                paiseInit = 0
                mnoValue = MONEYMYRpt.Fields("mno").Value
                ' Same as the Cr total but summing dramount. The alias cr1 is shared by both
                ' queries, so the read below needs no change.
                lookup.Open("select sum(dramount) as cr1 from moneydetail where mno ='" & Replace(LTrim(mnoValue), "'", "''") & "'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If lookup.RecordCount > 0 Then lookup.MoveFirst()
                amount = lookup.Fields("cr1").Value
                fraction = Format(amount - Int(amount), "########0.00")
                amountText = "Rupees "
                ' DRGROSS builds its wording with exactly the same steps as CRGROSS; only the
                ' summed column differs.
                If fraction <> 0 Then
                    wholePart = Int(amount)
                    RupeesInWords(amount, wordsText)
                    amountText = amountText + wordsText + " and Paise "
                    RupeesInWords(CLng(fraction * 100), wordsText)
                    amountText = amountText + wordsText + " Only."
                Else
                    RupeesInWords(amount, wordsText)
                    amountText = amountText + wordsText + " Only."
                End If
                ParameterValueNext = amountText

            Case Is = "MONEY->INVTIME"
                ' The named format "Medium Time" prints a 12-hour time with hours, minutes and
                ' AM/PM.
                ParameterValueNext = Format(MONEYMYRpt.Fields("invtime").Value, "MEDIUM TIME")

            Case Is = "MONEY->CURRENTBAL"
                mnoValue = MONEYMYRpt.Fields("mno").Value
                ' The party whose balance is printed comes from a Cr row of the receipt. TOP 1 has
                ' no ORDER BY, so when there are several Cr rows the row used is whichever the
                ' database returns first.
                lookup.Open("select top 1  mdate,pcode FROM moneydetail where mno ='" & Replace(LTrim(mnoValue), "'", "''") & "' and acctype='Cr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                ' Starting at 0 means a receipt with no Cr row prints "0.00 Dr." instead of
                ' failing.
                balance = 0
                If lookup.RecordCount > 0 Then
                    ' partyCode and mdate come from the same Cr row. ReturnBalance is therefore
                    ' given that party together with the day after that row's date.
                    partyCode = lookup.Fields("pcode").Value
                    balanceDate = lookup.Fields("mdate").Value
                    ' ToOADate counts in days, so adding 1 moves to the same time on the following
                    ' day. ReturnBalance is therefore asked for the day after the receipt date; a
                    ' receipt dated 5 March asks for 6 March.
                    balanceDate = Date.FromOADate(balanceDate.ToOADate + 1)
                    ' In every balance case in this function, the third argument to ReturnBalance
                    ' is an empty string.
                    balance = ReturnBalance(Val(partyCode), balanceDate, "")
                End If
                ' The sign picks the suffix. A negative balance prints as its absolute value
                ' followed by " Cr.", and zero or positive prints followed by " Dr.". For example,
                ' -1500.5 prints "1500.50 Cr." and 250 prints "250.00 Dr.".
                If balance < 0 Then
                    balanceText = Format(balance * -1, "######0.00") & " Cr."
                Else
                    ' The two masks differ in their number of # signs, but # never limits width,
                    ' so both print every whole digit. Val turns the Object result into a number
                    ' before formatting, and a zero balance prints "0.00 Dr.".
                    balanceText = Format(Val(balance), "#######0.00") & " Dr."
                End If
                ParameterValueNext = balanceText
            Case Is = "MONEY->BOOKRECNO"
                ' Returned as stored, with no trimming or formatting, unlike the other receipt
                ' fields.
                ParameterValueNext = MONEYMYRpt.Fields("MRecno").Value

            Case Is = "MONEY->SALESPERSON"
                mnoValue = MONEYMYRpt.Fields("mno").Value
                ' Sales persons are rows of the party table, joined on [money].SalesPersonNo. The
                ' brackets keep the table name distinct from the SQL money type name. With no
                ' matching row, reading pname raises.
                lookup.Open("select party.pname from [money] inner join party on [money].SalesPersonNo=party.pcode where mno ='" & Replace(LTrim(mnoValue), "'", "''") & "'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                ' If several [money] rows share the mno, the first row returned supplies pname.
                ' The name is returned untrimmed.
                ParameterValueNext = lookup.Fields("pname").Value

                'money end
                'voucher
            Case Is = "VOUCHER->MNO"
                ' Voucher fields are read directly from the voucher header passed as MyTempSale.
                ParameterValueNext = LTrim(RTrim(VOUCHERMYRpt.Fields("mno").Value))
            ' The voucher header cases read the same columns as the receipt ones and apply the
            ' same trimming and Val rules. Only the list of MOP codes differs.
            Case Is = "VOUCHER->MDATE"
                ParameterValueNext = LTrim(VOUCHERMYRpt.Fields("mdate").Value)
            Case Is = "VOUCHER->MOP"
                ' Vouchers recognise C, H and D only; E or any other code leaves the result
                ' Nothing.
                If VOUCHERMYRpt.Fields("mop").Value = "C" Then
                    ParameterValueNext = "Cash"
                ElseIf VOUCHERMYRpt.Fields("mop").Value = "H" Then
                    ParameterValueNext = "Cheque"
                ElseIf VOUCHERMYRpt.Fields("mop").Value = "D" Then
                    ParameterValueNext = "D.Draft"
                End If
            Case Is = "VOUCHER->MOPDATE"
                ParameterValueNext = LTrim(VOUCHERMYRpt.Fields("mopdate").Value)
            Case Is = "VOUCHER->MOPNO"
                ParameterValueNext = LTrim(RTrim(VOUCHERMYRpt.Fields("MOPNO").Value))
            Case Is = "VOUCHER->MOPBANK"
                ParameterValueNext = LTrim(RTrim(VOUCHERMYRpt.Fields("MOPbank").Value))
            Case Is = "VOUCHER->MOPPAY"
                ParameterValueNext = LTrim(RTrim(VOUCHERMYRpt.Fields("MOPpay").Value))
            Case Is = "VOUCHER->NARRATION"
                ParameterValueNext = LTrim(RTrim(VOUCHERMYRpt.Fields("narration").Value))
            Case Is = "VOUCHER->NOOFITEM"
                ParameterValueNext = LTrim(RTrim(Val(VOUCHERMYRpt.Fields("noofitem").Value)))
            Case Is = "VOUCHER->NUMBERD"
                ParameterValueNext = LTrim(RTrim(Val(VOUCHERMYRpt.Fields("numberd").Value)))
            Case Is = "VOUCHER->CLEARDATE"
                ParameterValueNext = LTrim(VOUCHERMYRpt.Fields("cleardate").Value)
            Case Is = "VOUCHER->AUTOINC"
                ParameterValueNext = LTrim(Val(VOUCHERMYRpt.Fields("AUTOINC").Value))
            ' The voucher party lookups copy the receipt ones, with voucherdetail in place of
            ' moneydetail. They use the same mno key with apostrophes doubled, the same Dr or Cr
            ' filter, and the first row returned.
            Case Is = "VOUCHER->DRPARTYNAME"
                mnoValue = VOUCHERMYRpt.Fields("mno").Value
                lookup.Open("select party.pname from voucherdetail inner join party on voucherdetail.pcode=party.pcode where mno ='" & Replace(LTrim(mnoValue), "'", "''") & "' and acctype='Dr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If lookup.RecordCount > 0 Then lookup.MoveFirst()
                ParameterValueNext = lookup.Fields("pname").Value
            Case Is = "VOUCHER->DRPARTYADDRESS1"
                mnoValue = VOUCHERMYRpt.Fields("mno").Value
                lookup.Open("select party.address1 from voucherdetail inner join party on voucherdetail.pcode=party.pcode where mno ='" & Replace(LTrim(mnoValue), "'", "''") & "' and acctype='Dr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If lookup.RecordCount > 0 Then lookup.MoveFirst()
                ParameterValueNext = lookup.Fields("address1").Value
            Case Is = "VOUCHER->DRPARTYADDRESS2"
                mnoValue = VOUCHERMYRpt.Fields("mno").Value
                lookup.Open("select party.address2 from voucherdetail inner join party on voucherdetail.pcode=party.pcode where mno ='" & Replace(LTrim(mnoValue), "'", "''") & "' and acctype='Dr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If lookup.RecordCount > 0 Then lookup.MoveFirst()
                ParameterValueNext = lookup.Fields("address2").Value
            Case Is = "VOUCHER->DRPARTYADDRESS3"
                mnoValue = VOUCHERMYRpt.Fields("mno").Value
                lookup.Open("select party.address3 from voucherdetail inner join party on voucherdetail.pcode=party.pcode where mno ='" & Replace(LTrim(mnoValue), "'", "''") & "' and acctype='Dr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If lookup.RecordCount > 0 Then lookup.MoveFirst()
                ParameterValueNext = lookup.Fields("address3").Value
            Case Is = "VOUCHER->DRPARTYCITY"
                mnoValue = VOUCHERMYRpt.Fields("mno").Value
                lookup.Open("select party.CITY from voucherdetail inner join party on voucherdetail.pcode=party.pcode where mno ='" & Replace(LTrim(mnoValue), "'", "''") & "' and acctype='Dr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If lookup.RecordCount > 0 Then lookup.MoveFirst()
                ParameterValueNext = lookup.Fields("CITY").Value
            Case Is = "VOUCHER->DRPARTYSTATE"
                mnoValue = VOUCHERMYRpt.Fields("mno").Value
                lookup.Open("select party.STATE from voucherdetail inner join party on voucherdetail.pcode=party.pcode where mno ='" & Replace(LTrim(mnoValue), "'", "''") & "' and acctype='Dr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If lookup.RecordCount > 0 Then lookup.MoveFirst()
                ParameterValueNext = lookup.Fields("STATE").Value
            ' VOUCHER->DRAMOUNT prints the dramount of the first Dr row in voucherdetail, so 500
            ' prints "500.00". It is one row's amount, not a sum.
            Case Is = "VOUCHER->DRAMOUNT"
                mnoValue = VOUCHERMYRpt.Fields("mno").Value
                lookup.Open("select voucherdetail.dramount from voucherdetail where mno ='" & Replace(LTrim(mnoValue), "'", "''") & "' and acctype='Dr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If lookup.RecordCount > 0 Then lookup.MoveFirst()
                ParameterValueNext = Format(lookup.Fields("dramount").Value, "########0.00")

            ' The Cr block repeats the Dr block with acctype 'Cr'; nothing else in the queries
            ' changes.
            Case Is = "VOUCHER->CRPARTYNAME"
                mnoValue = VOUCHERMYRpt.Fields("mno").Value
                lookup.Open("select party.pname from voucherdetail inner join party on voucherdetail.pcode=party.pcode where mno ='" & Replace(LTrim(mnoValue), "'", "''") & "' and acctype='Cr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If lookup.RecordCount > 0 Then lookup.MoveFirst()
                ParameterValueNext = lookup.Fields("pname").Value
            Case Is = "VOUCHER->CRPARTYADDRESS1"
                mnoValue = VOUCHERMYRpt.Fields("mno").Value
                lookup.Open("select party.address1 from voucherdetail inner join party on voucherdetail.pcode=party.pcode where mno ='" & Replace(LTrim(mnoValue), "'", "''") & "' and acctype='Cr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If lookup.RecordCount > 0 Then lookup.MoveFirst()
                ParameterValueNext = lookup.Fields("address1").Value
            Case Is = "VOUCHER->CRPARTYADDRESS2"
                mnoValue = VOUCHERMYRpt.Fields("mno").Value
                lookup.Open("select party.address2 from voucherdetail inner join party on voucherdetail.pcode=party.pcode where mno ='" & Replace(LTrim(mnoValue), "'", "''") & "' and acctype='Cr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If lookup.RecordCount > 0 Then lookup.MoveFirst()
                ParameterValueNext = lookup.Fields("address2").Value
            Case Is = "VOUCHER->CRPARTYADDRESS3"
                mnoValue = VOUCHERMYRpt.Fields("mno").Value
                lookup.Open("select party.address3 from voucherdetail inner join party on voucherdetail.pcode=party.pcode where mno ='" & Replace(LTrim(mnoValue), "'", "''") & "' and acctype='Cr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If lookup.RecordCount > 0 Then lookup.MoveFirst()
                ParameterValueNext = lookup.Fields("address3").Value
            Case Is = "VOUCHER->CRPARTYCITY"
                mnoValue = VOUCHERMYRpt.Fields("mno").Value
                lookup.Open("select party.CITY from voucherdetail inner join party on voucherdetail.pcode=party.pcode where mno ='" & Replace(LTrim(mnoValue), "'", "''") & "' and acctype='Cr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If lookup.RecordCount > 0 Then lookup.MoveFirst()
                ParameterValueNext = lookup.Fields("CITY").Value
            Case Is = "VOUCHER->CRPARTYSTATE"
                mnoValue = VOUCHERMYRpt.Fields("mno").Value
                lookup.Open("select party.STATE from voucherdetail inner join party on voucherdetail.pcode=party.pcode where mno ='" & Replace(LTrim(mnoValue), "'", "''") & "' and acctype='Cr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If lookup.RecordCount > 0 Then lookup.MoveFirst()
                ParameterValueNext = lookup.Fields("STATE").Value
            ' As with the receipt, this is one row's cramount, not a total over the voucher.
            Case Is = "VOUCHER->CRAMOUNT"
                mnoValue = VOUCHERMYRpt.Fields("mno").Value
                lookup.Open("select voucherdetail.cramount from voucherdetail where mno ='" & Replace(LTrim(mnoValue), "'", "''") & "' and acctype='Cr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If lookup.RecordCount > 0 Then lookup.MoveFirst()
                ParameterValueNext = Format(lookup.Fields("cramount").Value, "########0.00")

            Case Is = "INWORDS(VOUCHER->CRGROSS)"
                paiseInit = 0
                mnoValue = VOUCHERMYRpt.Fields("mno").Value
                ' Voucher totals in words follow the receipt rule: the sum over every detail row
                ' of the mno, rounded paise, and Null when there are no rows.
                lookup.Open("select sum(cramount) as cr1 from voucherdetail where mno ='" & Replace(LTrim(mnoValue), "'", "''") & "'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If lookup.RecordCount > 0 Then lookup.MoveFirst()
                amount = lookup.Fields("cr1").Value
                fraction = Format(amount - Int(amount), "########0.00")
                amountText = "Rupees "
                ' The branch rule matches the receipt totals. "0.00" skips the paise words; any
                ' other fraction adds " and Paise " followed by the paise in words.
                If fraction <> 0 Then
                    wholePart = Int(amount)
                    RupeesInWords(amount, wordsText)
                    amountText = amountText + wordsText + " and Paise "
                    RupeesInWords(CLng(fraction * 100), wordsText)
                    amountText = amountText + wordsText + " Only."
                Else
                    RupeesInWords(amount, wordsText)
                    amountText = amountText + wordsText + " Only."
                End If
                ParameterValueNext = amountText
            Case Is = "INWORDS(VOUCHER->DRGROSS)"
                paiseInit = 0
                mnoValue = VOUCHERMYRpt.Fields("mno").Value
                ' Same as the voucher Cr total, summing dramount.
                lookup.Open("select sum(dramount) as cr1 from voucherdetail where mno ='" & Replace(LTrim(mnoValue), "'", "''") & "'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If lookup.RecordCount > 0 Then lookup.MoveFirst()
                amount = lookup.Fields("cr1").Value
                fraction = Format(amount - Int(amount), "########0.00")
                amountText = "Rupees "
                If fraction <> 0 Then
                    wholePart = Int(amount)
                    RupeesInWords(amount, wordsText)
                    amountText = amountText + wordsText + " and Paise "
                    RupeesInWords(CLng(fraction * 100), wordsText)
                    amountText = amountText + wordsText + " Only."
                Else
                    RupeesInWords(amount, wordsText)
                    amountText = amountText + wordsText + " Only."
                End If
                ParameterValueNext = amountText

            Case Is = "VOUCHER->CURRENTBAL"
                mnoValue = VOUCHERMYRpt.Fields("mno").Value
                ' Vouchers take the party from a Dr row, where receipts use a Cr row. The
                ' day-after date and the Cr./Dr. sign rule are the same as for receipts.
                lookup.Open("select top 1  mdate,pcode FROM voucherdetail where mno ='" & Replace(LTrim(mnoValue), "'", "''") & "' and acctype='Dr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                ' balance starts at 0, so a voucher with no Dr row prints "0.00 Dr.".
                balance = 0
                If lookup.RecordCount > 0 Then
                    partyCode = lookup.Fields("pcode").Value
                    balanceDate = lookup.Fields("mdate").Value
                    ' One day is added, as in the receipt case: a Dr row dated 31 March asks
                    ' ReturnBalance for 1 April.
                    balanceDate = Date.FromOADate(balanceDate.ToOADate + 1)
                    balance = ReturnBalance(Val(partyCode), balanceDate, "")
                End If
                If balance < 0 Then
                    ' The positive figure is turned into text with CStr and back into a number
                    ' with Val before Format. For example, -1500.5 prints "1500.50 Cr.".
                    balanceText = Format(Val(CStr(balance * -1)), "######0.00") & " Cr."
                Else
                    balanceText = Format(Val(balance), "#######0.00") & " Dr."
                End If
                ParameterValueNext = balanceText
                'voucher end
                'journal
            Case Is = "JOURNAL->MNO"
                ' Journal fields are read directly from the journal header passed as MyTempSale.
                ParameterValueNext = LTrim(RTrim(JOURNALMYRpt.Fields("mno").Value))
            ' The journal header cases read the same columns as receipts and vouchers and apply
            ' the same trimming and Val rules.
            Case Is = "JOURNAL->MDATE"
                ParameterValueNext = LTrim(JOURNALMYRpt.Fields("mdate").Value)
            Case Is = "JOURNAL->MOP"
                ' Journals print D.Draft for every code other than C and H, including E and blank.
                If JOURNALMYRpt.Fields("mop").Value = "C" Then
                    ParameterValueNext = "Cash"
                ElseIf JOURNALMYRpt.Fields("mop").Value = "H" Then
                    ParameterValueNext = "Cheque"
                Else
                    ParameterValueNext = "D.Draft"
                End If
            Case Is = "JOURNAL->MOPDATE"
                ParameterValueNext = LTrim(JOURNALMYRpt.Fields("mopdate").Value)
            Case Is = "JOURNAL->MOPNO"
                ParameterValueNext = LTrim(RTrim(JOURNALMYRpt.Fields("MOPNO").Value))
            Case Is = "JOURNAL->MOPBANK"
                ParameterValueNext = LTrim(RTrim(JOURNALMYRpt.Fields("MOPbank").Value))
            Case Is = "JOURNAL->MOPPAY"
                ParameterValueNext = LTrim(RTrim(JOURNALMYRpt.Fields("MOPpay").Value))
            Case Is = "JOURNAL->NARRATION"
                ParameterValueNext = LTrim(RTrim(JOURNALMYRpt.Fields("narration").Value))
            Case Is = "JOURNAL->NOOFITEM"
                ParameterValueNext = LTrim(RTrim(Val(JOURNALMYRpt.Fields("noofitem").Value)))
            Case Is = "JOURNAL->NUMBERD"
                ParameterValueNext = LTrim(RTrim(Val(JOURNALMYRpt.Fields("numberd").Value)))
            Case Is = "JOURNAL->CLEARDATE"
                ParameterValueNext = LTrim(JOURNALMYRpt.Fields("cleardate").Value)
            Case Is = "JOURNAL->AUTOINC"
                ParameterValueNext = LTrim(Val(JOURNALMYRpt.Fields("AUTOINC").Value))
            ' The journal party lookups follow the receipt pattern with JOURNALdetail as the
            ' detail table. They use the mno key with apostrophes doubled, a Dr or Cr side, and
            ' the first row returned.
            Case Is = "JOURNAL->DRPARTYNAME"
                mnoValue = JOURNALMYRpt.Fields("mno").Value
                lookup.Open("select party.pname from JOURNALdetail inner join party on JOURNALdetail.pcode=party.pcode where mno ='" & Replace(LTrim(mnoValue), "'", "''") & "' and acctype='Dr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If lookup.RecordCount > 0 Then lookup.MoveFirst()
                ParameterValueNext = lookup.Fields("pname").Value
            Case Is = "JOURNAL->DRPARTYADDRESS1"
                mnoValue = JOURNALMYRpt.Fields("mno").Value
                lookup.Open("select party.address1 from JOURNALdetail inner join party on JOURNALdetail.pcode=party.pcode where mno ='" & Replace(LTrim(mnoValue), "'", "''") & "' and acctype='Dr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If lookup.RecordCount > 0 Then lookup.MoveFirst()
                ParameterValueNext = lookup.Fields("address1").Value
            Case Is = "JOURNAL->DRPARTYADDRESS2"
                mnoValue = JOURNALMYRpt.Fields("mno").Value
                lookup.Open("select party.address2 from JOURNALdetail inner join party on JOURNALdetail.pcode=party.pcode where mno ='" & Replace(LTrim(mnoValue), "'", "''") & "' and acctype='Dr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If lookup.RecordCount > 0 Then lookup.MoveFirst()
                ParameterValueNext = lookup.Fields("address2").Value
            Case Is = "JOURNAL->DRPARTYADDRESS3"
                mnoValue = JOURNALMYRpt.Fields("mno").Value
                lookup.Open("select party.address3 from JOURNALdetail inner join party on JOURNALdetail.pcode=party.pcode where mno ='" & Replace(LTrim(mnoValue), "'", "''") & "' and acctype='Dr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If lookup.RecordCount > 0 Then lookup.MoveFirst()
                ParameterValueNext = lookup.Fields("address3").Value
            Case Is = "JOURNAL->DRPARTYCITY"
                mnoValue = JOURNALMYRpt.Fields("mno").Value
                lookup.Open("select party.CITY from JOURNALdetail inner join party on JOURNALdetail.pcode=party.pcode where mno ='" & Replace(LTrim(mnoValue), "'", "''") & "' and acctype='Dr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If lookup.RecordCount > 0 Then lookup.MoveFirst()
                ParameterValueNext = lookup.Fields("CITY").Value
            Case Is = "JOURNAL->DRPARTYSTATE"
                mnoValue = JOURNALMYRpt.Fields("mno").Value
                lookup.Open("select party.STATE from JOURNALdetail inner join party on JOURNALdetail.pcode=party.pcode where mno ='" & Replace(LTrim(mnoValue), "'", "''") & "' and acctype='Dr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If lookup.RecordCount > 0 Then lookup.MoveFirst()
                ParameterValueNext = lookup.Fields("STATE").Value
            ' JOURNAL->DRAMOUNT and CRAMOUNT each print one row's amount to two decimals. Totals
            ' for a journal appear only through the INWORDS journal cases.
            Case Is = "JOURNAL->DRAMOUNT"
                mnoValue = JOURNALMYRpt.Fields("mno").Value
                lookup.Open("select JOURNALdetail.dramount from JOURNALdetail where mno ='" & Replace(LTrim(mnoValue), "'", "''") & "' and acctype='Dr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If lookup.RecordCount > 0 Then lookup.MoveFirst()
                ParameterValueNext = Format(lookup.Fields("dramount").Value, "########0.00")

            Case Is = "JOURNAL->CRPARTYNAME"
                mnoValue = JOURNALMYRpt.Fields("mno").Value
                lookup.Open("select party.pname from JOURNALdetail inner join party on JOURNALdetail.pcode=party.pcode where mno ='" & Replace(LTrim(mnoValue), "'", "''") & "' and acctype='Cr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If lookup.RecordCount > 0 Then lookup.MoveFirst()
                ParameterValueNext = lookup.Fields("pname").Value
            Case Is = "JOURNAL->CRPARTYADDRESS1"
                mnoValue = JOURNALMYRpt.Fields("mno").Value
                lookup.Open("select party.address1 from JOURNALdetail inner join party on JOURNALdetail.pcode=party.pcode where mno ='" & Replace(LTrim(mnoValue), "'", "''") & "' and acctype='Cr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If lookup.RecordCount > 0 Then lookup.MoveFirst()
                ParameterValueNext = lookup.Fields("address1").Value
            Case Is = "JOURNAL->CRPARTYADDRESS2"
                mnoValue = JOURNALMYRpt.Fields("mno").Value
                lookup.Open("select party.address2 from JOURNALdetail inner join party on JOURNALdetail.pcode=party.pcode where mno ='" & Replace(LTrim(mnoValue), "'", "''") & "' and acctype='Cr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If lookup.RecordCount > 0 Then lookup.MoveFirst()
                ParameterValueNext = lookup.Fields("address2").Value
            Case Is = "JOURNAL->CRPARTYADDRESS3"
                mnoValue = JOURNALMYRpt.Fields("mno").Value
                lookup.Open("select party.address3 from JOURNALdetail inner join party on JOURNALdetail.pcode=party.pcode where mno ='" & Replace(LTrim(mnoValue), "'", "''") & "' and acctype='Cr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If lookup.RecordCount > 0 Then lookup.MoveFirst()
                ParameterValueNext = lookup.Fields("address3").Value
            Case Is = "JOURNAL->CRPARTYCITY"
                mnoValue = JOURNALMYRpt.Fields("mno").Value
                lookup.Open("select party.CITY from JOURNALdetail inner join party on JOURNALdetail.pcode=party.pcode where mno ='" & Replace(LTrim(mnoValue), "'", "''") & "' and acctype='Cr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If lookup.RecordCount > 0 Then lookup.MoveFirst()
                ParameterValueNext = lookup.Fields("CITY").Value
            Case Is = "JOURNAL->CRPARTYSTATE"
                mnoValue = JOURNALMYRpt.Fields("mno").Value
                lookup.Open("select party.STATE from JOURNALdetail inner join party on JOURNALdetail.pcode=party.pcode where mno ='" & Replace(LTrim(mnoValue), "'", "''") & "' and acctype='Cr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If lookup.RecordCount > 0 Then lookup.MoveFirst()
                ParameterValueNext = lookup.Fields("STATE").Value
            Case Is = "JOURNAL->CRAMOUNT"
                mnoValue = JOURNALMYRpt.Fields("mno").Value
                lookup.Open("select JOURNALdetail.cramount from JOURNALdetail where mno ='" & Replace(LTrim(mnoValue), "'", "''") & "' and acctype='Cr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If lookup.RecordCount > 0 Then lookup.MoveFirst()
                ParameterValueNext = Format(lookup.Fields("cramount").Value, "########0.00")

            Case Is = "INWORDS(JOURNAL->CRGROSS)"
                mnoValue = JOURNALMYRpt.Fields("mno").Value
                ' Journal totals in words follow the receipt rule over JOURNALdetail.
                lookup.Open("select sum(cramount) as cr1 from JOURNALdetail where mno ='" & Replace(LTrim(mnoValue), "'", "''") & "'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If lookup.RecordCount > 0 Then lookup.MoveFirst()
                ' These are the same steps as the receipt total: all JOURNALdetail rows of the mno
                ' are summed, then split into rupees and rounded paise.
                amount = lookup.Fields("cr1").Value
                fraction = Format(amount - Int(amount), "########0.00")
                amountText = "Rupees "
                If fraction <> 0 Then
                    wholePart = Int(amount)
                    RupeesInWords(amount, wordsText)
                    amountText = amountText + wordsText + " and Paise "
                    RupeesInWords(CLng(fraction * 100), wordsText)
                    amountText = amountText + wordsText + " Only."
                Else
                    RupeesInWords(amount, wordsText)
                    amountText = amountText + wordsText + " Only."
                End If
                ParameterValueNext = amountText
            Case Is = "INWORDS(JOURNAL->DRGROSS)"
                mnoValue = JOURNALMYRpt.Fields("mno").Value
                ' Same as the journal Cr total, summing dramount.
                lookup.Open("select sum(dramount) as cr1 from JOURNALdetail where mno ='" & Replace(LTrim(mnoValue), "'", "''") & "'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If lookup.RecordCount > 0 Then lookup.MoveFirst()
                amount = lookup.Fields("cr1").Value
                fraction = Format(amount - Int(amount), "########0.00")
                amountText = "Rupees "
                If fraction <> 0 Then
                    wholePart = Int(amount)
                    RupeesInWords(amount, wordsText)
                    amountText = amountText + wordsText + " and Paise "
                    RupeesInWords(CLng(fraction * 100), wordsText)
                    amountText = amountText + wordsText + " Only."
                Else
                    RupeesInWords(amount, wordsText)
                    amountText = amountText + wordsText + " Only."
                End If
                ParameterValueNext = amountText
            ' A journal entry has both sides, so the Dr party and the Cr party each get their own
            ' balance placeholder. The two cases differ only in the acctype filter.
            Case Is = "JOURNAL->DRCURRENTBAL"
                ' The Dr party is the first Dr row returned by the unordered TOP 1 query. If one
                ' journal has several Dr rows, which one is used depends on the database's row
                ' order.
                mnoValue = JOURNALMYRpt.Fields("mno").Value
                lookup.Open("select top 1  mdate,pcode FROM journaldetail where mno ='" & Replace(LTrim(mnoValue), "'", "''") & "' and acctype='Dr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                balance = 0
                If lookup.RecordCount > 0 Then
                    partyCode = lookup.Fields("pcode").Value
                    balanceDate = lookup.Fields("mdate").Value
                    ' This is the same day-after shift as in the receipt balance, so the detail
                    ' row's date plus one day goes to ReturnBalance.
                    balanceDate = Date.FromOADate(balanceDate.ToOADate + 1)
                    balance = ReturnBalance(Val(partyCode), balanceDate, "")
                End If
                If balance < 0 Then
                    balanceText = Format(Val(CStr(balance * -1)), "######0.00") & " Cr."
                Else
                    balanceText = Format(Val(balance), "#######0.00") & " Dr."
                End If
                ParameterValueNext = balanceText

            Case Is = "JOURNAL->CRCURRENTBAL"
                mnoValue = JOURNALMYRpt.Fields("mno").Value
                ' The Cr balance picks its party from the first Cr row in the same way, so the two
                ' placeholders can print balances for two different parties.
                lookup.Open("select top 1  mdate,pcode FROM journaldetail where mno ='" & Replace(LTrim(mnoValue), "'", "''") & "' and acctype='Cr'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                balance = 0
                If lookup.RecordCount > 0 Then
                    partyCode = lookup.Fields("pcode").Value
                    balanceDate = lookup.Fields("mdate").Value
                    balanceDate = Date.FromOADate(balanceDate.ToOADate + 1)
                    balance = ReturnBalance(Val(partyCode), balanceDate, "")
                End If
                If balance < 0 Then
                    ' Val(balance) * -1 makes the figure positive without the CStr round trip of
                    ' the Dr case; -80 prints "80.00 Cr.".
                    balanceText = Format((Val(balance) * -1), "######0.00") & " Cr."
                Else
                    balanceText = Format(Val(balance), "#######0.00") & " Dr."
                End If
                ParameterValueNext = balanceText

                'journal end

                'quotation

            Case Is = "QUOTATION->INVNO"
                ' Quotation header fields come from MyTempSale. Amounts go through Val, so a blank
                ' amount prints "0.00".
                ParameterValueNext = LTrim(RTrim(QUOTATIONMYRpt.Fields("invno").Value))
            ' invdate is printed as trimmed text, not as a formatted date, so its form follows the
            ' machine's date settings. The credit-note dates use a fixed dd/MM/yyyy instead.
            Case Is = "QUOTATION->INVDATE"
                ParameterValueNext = LTrim(RTrim(QUOTATIONMYRpt.Fields("invdate").Value))
            Case Is = "QUOTATION->LRNO"
                ' lrno, transport, challanno, bank and the address lines are only right-trimmed,
                ' so leading spaces entered by the user stay on the printout.
                ParameterValueNext = RTrim(QUOTATIONMYRpt.Fields("lrno").Value)
            ' orderdate, challandate, lrdate and duedate follow the same trimmed-text rule as
            ' invdate.
            Case Is = "QUOTATION->ORDERDATE"
                ParameterValueNext = LTrim(RTrim(QUOTATIONMYRpt.Fields("orderdate").Value))
            Case Is = "QUOTATION->TRANSPORT"
                ParameterValueNext = RTrim(QUOTATIONMYRpt.Fields("transport").Value)
            ' nofcases goes through Val, so "3" prints "3" and "03" also prints "3".
            Case Is = "QUOTATION->NOFCASES"
                ParameterValueNext = LTrim(RTrim(Val(QUOTATIONMYRpt.Fields("nofcases").Value)))
            Case Is = "QUOTATION->CHALLANNO"
                ParameterValueNext = RTrim(QUOTATIONMYRpt.Fields("challanno").Value)
            Case Is = "QUOTATION->CHALLANDATE"
                ParameterValueNext = LTrim(RTrim(QUOTATIONMYRpt.Fields("challandate").Value))
            Case Is = "QUOTATION->AMOUNT"
                ParameterValueNext = Format(Val(QUOTATIONMYRpt.Fields("amount").Value), "########0.00")
            Case Is = "QUOTATION->SALETAX"
                ParameterValueNext = Format(Val(QUOTATIONMYRpt.Fields("saletax").Value), "########0.00")
            Case Is = "QUOTATION->SALETAXPER"
                ' The number of # signs varies from case to case, but it never truncates: 18
                ' prints "18.00", and a twelve-digit amount prints all twelve digits before the
                ' decimals.
                ParameterValueNext = Format(Val(QUOTATIONMYRpt.Fields("saletaxper").Value), "#######0.00")
            Case Is = "QUOTATION->TOT"
                ParameterValueNext = Format(Val(QUOTATIONMYRpt.Fields("tot").Value), "########0.00")
            Case Is = "QUOTATION->TOTPER"
                ParameterValueNext = Format(Val(QUOTATIONMYRpt.Fields("totper").Value), "########0.00")
            Case Is = "QUOTATION->GROSS"
                ' gross is formatted here to two decimals. INWORDS(QUOTATION->GROSS) spells out
                ' the same column in words.
                ParameterValueNext = Format(Val(QUOTATIONMYRpt.Fields("gross").Value), "########0.00")
            Case Is = "QUOTATION->CASHDISCOUNT"
                ParameterValueNext = Format(Val(QUOTATIONMYRpt.Fields("cashdiscount").Value), "########0.00")
            Case Is = "QUOTATION->CASHDISCOUNTPER"
                ParameterValueNext = Format(Val(QUOTATIONMYRpt.Fields("cashdiscountper").Value), "#########0.00")
            Case Is = "QUOTATION->NOITEM"
                ParameterValueNext = LTrim(RTrim(Val(QUOTATIONMYRpt.Fields("noitem").Value)))
            Case Is = "QUOTATION->PAID"
                ParameterValueNext = Format(Val(QUOTATIONMYRpt.Fields("paid").Value), "########0.00")
            Case Is = "QUOTATION->TOTAL"
                ParameterValueNext = Format(Val(QUOTATIONMYRpt.Fields("total").Value), "########0.00")
            ' taxes, extratot and extratotper go through Val and then straight to text, with no
            ' fixed decimals, so 12.5 prints "12.5" and 12 prints "12".
            Case Is = "QUOTATION->TAXES"
                ParameterValueNext = LTrim(RTrim(Val(QUOTATIONMYRpt.Fields("taxes").Value)))
            Case Is = "QUOTATION->EXTRATOT"
                ParameterValueNext = LTrim(RTrim(Val(QUOTATIONMYRpt.Fields("extratot").Value)))
            Case Is = "QUOTATION->EXTRATOTPER"
                ParameterValueNext = LTrim(RTrim(Val(QUOTATIONMYRpt.Fields("extratotper").Value)))
            Case Is = "QUOTATION->LRDATE"
                ParameterValueNext = LTrim(RTrim(QUOTATIONMYRpt.Fields("lrdate").Value))
            ' Both the placeholder and the column are spelled FRIEGHT. A template written with
            ' FREIGHT does not match this case.
            Case Is = "QUOTATION->FRIEGHT"
                ParameterValueNext = Format(Val(QUOTATIONMYRpt.Fields("frieght").Value), "########0.00")
            Case Is = "QUOTATION->REMARKS"
                ParameterValueNext = LTrim(RTrim(QUOTATIONMYRpt.Fields("remarks").Value))
            ' taxno goes through Val, so only a leading number survives: "27AB" prints "27", and a
            ' value that starts with a letter prints "0".
            Case Is = "QUOTATION->TAXNO"
                ParameterValueNext = LTrim(RTrim(Val(QUOTATIONMYRpt.Fields("taxno").Value)))
            ' totaltax uses the same Val-then-text rule as taxes, so it has no fixed decimals
            ' either.
            Case Is = "QUOTATION->TOTALTAX"
                ParameterValueNext = LTrim(RTrim(Val(QUOTATIONMYRpt.Fields("totaltax").Value)))
            Case Is = "QUOTATION->DUEDATE"
                ParameterValueNext = LTrim(RTrim(QUOTATIONMYRpt.Fields("duedate").Value))
            Case Is = "QUOTATION->BANK"
                ParameterValueNext = RTrim(QUOTATIONMYRpt.Fields("bank").Value)
            Case Is = "QUOTATION->PRODWISETAX"
                ParameterValueNext = Format(Val(QUOTATIONMYRpt.Fields("prodwisetax").Value), "########0.00")
            Case Is = "QUOTATION->PRODWISEDISCOUNT"
                ParameterValueNext = Format(Val(QUOTATIONMYRpt.Fields("prodwisediscount").Value), "########0.00")
            Case Is = "QUOTATION->ADDRESS1"
                ParameterValueNext = RTrim(QUOTATIONMYRpt.Fields("address1").Value)
            Case Is = "QUOTATION->ADDRESS2"
                ParameterValueNext = RTrim(QUOTATIONMYRpt.Fields("address2").Value)
            Case Is = "QUOTATION->RDPERMIT"
                ParameterValueNext = RTrim(QUOTATIONMYRpt.Fields("rdpermit").Value)
            Case Is = "QUOTATION->ORDERNO"
                ParameterValueNext = RTrim(QUOTATIONMYRpt.Fields("orderno").Value)
            Case Is = "QUOTATION->ROUNDEDOFF"
                ' The # placeholders do not limit width, so 1234.5 still prints "1234.50". The
                ' format only fixes the two decimals.
                ParameterValueNext = Format(QUOTATIONMYRpt.Fields("roundedoff").Value, "##0.00")
            Case Is = "QUOTATION->PRIVATEMARK"
                ParameterValueNext = RTrim(QUOTATIONMYRpt.Fields("privatemark").Value)
            ' cashdiscounton and masterdis go through Val with no decimal format, so 5 prints "5".
            ' CREDIT->CASHDISCOUNTON formats the same column as "5.00".
            Case Is = "QUOTATION->CASHDISCOUNTON"
                ParameterValueNext = LTrim(RTrim(Val(QUOTATIONMYRpt.Fields("cashdiscounton").Value)))
            Case Is = "QUOTATION->MASTERDIS"
                ParameterValueNext = LTrim(RTrim(Val(QUOTATIONMYRpt.Fields("masterdis").Value)))
            ' mastertax and type are trimmed text and skip Val, so codes made of letters print as
            ' entered.
            Case Is = "QUOTATION->MASTERTAX"
                ParameterValueNext = LTrim(RTrim(QUOTATIONMYRpt.Fields("mastertax").Value))
            Case Is = "QUOTATION->TYPE"
                ParameterValueNext = LTrim(RTrim(QUOTATIONMYRpt.Fields("type").Value))
            ' packno is printed as Val text, so "0007" gives "7".
            Case Is = "QUOTATION->PACKNO"
                ParameterValueNext = LTrim(RTrim(Val(QUOTATIONMYRpt.Fields("packno").Value)))
            Case Is = "QUOTATION->INVOICETYPE"
                ' An invoicetype of 1 prints " CASH" and 2 prints " CREDIT", each with the leading
                ' space kept on the printout. Any other value leaves the result Nothing.
                If QUOTATIONMYRpt.Fields("invoicetype").Value = 1 Then
                    ParameterValueNext = " CASH"
                ElseIf QUOTATIONMYRpt.Fields("invoicetype").Value = 2 Then
                    ParameterValueNext = " CREDIT"
                End If
            Case Is = "QUOTATION->ADJUSTMENT"
                ' adjustment is formatted straight from the field, without Val, so 12.5 prints
                ' "12.50".
                ParameterValueNext = Format(QUOTATIONMYRpt.Fields("adjustment").Value, "#########0.00")
            Case Is = "INWORDS(QUOTATION->GROSS)"
                ' The quotation's own gross is spelled out, with the same rounding and paise rule
                ' as the receipt totals.
                amount = QUOTATIONMYRpt.Fields("gross").Value
                fraction = Format(amount - Int(amount), "########0.00")
                amountText = "Rupees "
                If fraction <> 0 Then
                    wholePart = Int(amount)
                    RupeesInWords(amount, wordsText)
                    amountText = amountText + wordsText + " and Paise "
                    RupeesInWords(CLng(fraction * 100), wordsText)
                    amountText = amountText + wordsText + " Only."
                Else
                    RupeesInWords(amount, wordsText)
                    amountText = amountText + wordsText + " Only."
                End If
                ParameterValueNext = amountText
            Case Is = "INWORDS(QUOTATION->GROSS-QUOTATION->ADJUSTMENT)"
                ' The net of adjustment is spelled out as one figure with no paise split. The
                ' wording is "<words> Rupees Only." with no leading "Rupees". A fractional
                ' difference is passed to RupeesInWords as it stands.
                RupeesInWords(QUOTATIONMYRpt.Fields("gross").Value - QUOTATIONMYRpt.Fields("adjustment").Value, wordsText)
                amountText = wordsText + " Rupees Only."
                ParameterValueNext = amountText
            Case Is = "INWORDS(QUOTATION->GROSS-QUOTATION->PADJUSTMENT)"
                ' Same wording as the adjustment case, using padjustment in place of adjustment.
                RupeesInWords(QUOTATIONMYRpt.Fields("gross").Value - QUOTATIONMYRpt.Fields("padjustment").Value, wordsText)
                amountText = wordsText + " Rupees Only."
                ParameterValueNext = amountText

            Case Is = "QUOTATION->SALESPERSON"
                ' salespersonno is passed through Val so the SQL receives a number. If no party
                ' row matches, the result stays Nothing.
                lookup.Open("select pname from party where pcode=" & Val(QUOTATIONMYRpt.Fields("salespersonno").Value), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                ' pname is returned untrimmed here, while the MSR and district names below are
                ' trimmed on both sides.
                If lookup.RecordCount > 0 Then ParameterValueNext = lookup.Fields("pname").Value
            Case Is = "QUOTATION->MSR"

                ' The representative number comes from Mytable3, the party row, not from the
                ' quotation. A single space is returned when no match is found, so the placeholder
                ' prints blank rather than nothing.
                lookup.Open("select msrname from msr where msrno=" & Val(Mytable3.Fields("msrno").Value), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If lookup.RecordCount > 0 Then
                    ParameterValueNext = LTrim(RTrim(lookup.Fields("msrname").Value))
                Else
                    ParameterValueNext = " "
                End If
            Case Is = "QUOTATION->PARTYDISTRICT"

                ' The district lookup is keyed by the party row's partydistrict through Val. Like
                ' the MSR case, it returns a single space when no district row matches.
                lookup.Open("select districtname from district where districtno=" & Val(Mytable3.Fields("partydistrict").Value), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If lookup.RecordCount > 0 Then
                    ParameterValueNext = LTrim(RTrim(lookup.Fields("districtname").Value))
                Else
                    ParameterValueNext = " "
                End If
            Case Is = "QUOTATION->PARTYNAME"

                ' Party fields come from Mytable3, which must already be on the party row of this
                ' quotation.
                ParameterValueNext = LTrim(RTrim(Mytable3.Fields("pname").Value))
            Case Is = "QUOTATION->PARTYADDRESS1"

                ' Each party field is read directly from Mytable3. A Null column raises when it is
                ' converted to text for RTrim.
                ParameterValueNext = LTrim(RTrim(Mytable3.Fields("address1").Value))

            Case Is = "QUOTATION->PARTYADDRESS2"

                ParameterValueNext = LTrim(RTrim(Mytable3.Fields("address2").Value))

            Case Is = "QUOTATION->PARTYADDRESS3"

                ParameterValueNext = LTrim(RTrim(Mytable3.Fields("address3").Value))
            Case Is = "QUOTATION->PARTYCITY"

                ParameterValueNext = LTrim(RTrim(Mytable3.Fields("city").Value))

            Case Is = "QUOTATION->PARTYPINCODE"

                ParameterValueNext = LTrim(RTrim(Mytable3.Fields("pincode").Value))

            Case Is = "QUOTATION->PARTYPHONE1"

                ParameterValueNext = LTrim(RTrim(Mytable3.Fields("phone1").Value))

            Case Is = "QUOTATION->PARTYDLNO"

                ParameterValueNext = LTrim(RTrim(Mytable3.Fields("DLNO").Value))

            Case Is = "QUOTATION->PARTYCSTNO"

                ParameterValueNext = LTrim(RTrim(Mytable3.Fields("CSTNO").Value))

            Case Is = "QUOTATION->PARTYBSTNO"

                ParameterValueNext = LTrim(RTrim(Mytable3.Fields("BSTNO").Value))

            Case Is = "QUOTATION->PARTYTRANSPORT"

                ParameterValueNext = LTrim(RTrim(Mytable3.Fields("transport").Value))

            Case Is = "QUOTATION->PARTYBANK"

                ' PARTYBANK reads the column bname, the same column that ParameterValueNextThird
                ' maps a PARTYBANK request to.
                ParameterValueNext = LTrim(RTrim(Mytable3.Fields("bname").Value))

            Case Is = "QUOTATION->PARTYCONTACTPERSON"

                ParameterValueNext = LTrim(RTrim(Mytable3.Fields("contactperson").Value))
            Case Is = "QUOTATION->DISCOUNTAMT"
                invoiceNo = QUOTATIONMYRpt.Fields("invno").Value
                ' The discount is summed over the saledetail rows with the same invno. Rows
                ' (discount 10, discountrs 2) and (5, 0) give "13.00". With no rows the sum is
                ' Null and "0.00" is printed.
                tlocal.Open("select sum(discount-discountrs) as m2 from saledetail where invno='" & Replace(LTrim(invoiceNo), "'", "''") & "'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If Not IsDBNull(tlocal.Fields("m2").Value) Then
                    ParameterValueNext = Format(tlocal.Fields("m2").Value, "########0.00")
                Else
                    ' Format(0, "####0.00") gives "0.00", the same text the wider mask would print
                    ' for zero.
                    ParameterValueNext = Format(0, "####0.00")
                End If

            Case Is = "QUOTATION->PARTYPRINTNAME"
                ' PARTYPRINTNAME reads Mytable3's printname, which is a separate column from
                ' pname.
                ParameterValueNext = LTrim(RTrim(Mytable3.Fields("printname").Value))
                'quotation end
                'credit

            Case Is = "CREDIT->CREDITNO"
                ' creditno is printed as trimmed text here, while REPLACEIN->CREDITNO passes the
                ' same column through Val.
                ParameterValueNext = LTrim(RTrim(creditMAIN.Fields("creditno").Value))
            Case Is = "CREDIT->CREDITDATE"
                ' Prints day, month, then four-digit year. The slash is replaced by the current
                ' culture's date separator.
                ParameterValueNext = Format(creditMAIN.Fields("CREDITdate").Value, "dd/MM/yyyy")
            Case Is = "CREDIT->NOOFITEM"
                ParameterValueNext = LTrim(RTrim(Val(creditMAIN.Fields("noofitem").Value)))
            Case Is = "CREDIT->AMOUNT"
                ' Credit-note amounts are formatted straight from the field, without Val, using a
                ' two-decimal mask, so 1234.5 prints "1234.50".
                ParameterValueNext = Format(creditMAIN.Fields("amount").Value, "#######0.00")
            Case Is = "CREDIT->GROSS"
                ParameterValueNext = Format(creditMAIN.Fields("GROSS").Value, "#######0.00")
            Case Is = "CREDIT->LESSDISCOUNT"
                ParameterValueNext = Format(creditMAIN.Fields("lessdiscount").Value, "#######0.00")
            Case Is = "CREDIT->PRODTAX"
                ParameterValueNext = Format(creditMAIN.Fields("PRODTAX").Value, "#######0.00")
            Case Is = "CREDIT->TOTALTAX"
                ParameterValueNext = Format(creditMAIN.Fields("TOTALTAX").Value, "#######0.00")
            Case Is = "CREDIT->TOTALTAXPER"
                ' Percentages use the same two-decimal mask as amounts, so 12 prints "12.00".
                ParameterValueNext = Format(creditMAIN.Fields("TOTALTAXPER").Value, "#######0.00")
            Case Is = "CREDIT->LESSDISCOUNTPER"
                ParameterValueNext = Format(creditMAIN.Fields("LESSDISCOUNTPER").Value, "#######0.00")
            Case Is = "CREDIT->PRODTAXPER"
                ParameterValueNext = Format(creditMAIN.Fields("PRODTAXPER").Value, "#######0.00")
            Case Is = "CREDIT->REMARKS"
                ParameterValueNext = LTrim(RTrim(creditMAIN.Fields("REMARKS").Value))
            Case Is = "CREDIT->PAID"
                ParameterValueNext = Format(creditMAIN.Fields("PAID").Value, "#######0.00")
            Case Is = "CREDIT->ADJUSTMENT"
                ParameterValueNext = Format(creditMAIN.Fields("ADJUSTMENT").Value, "#######0.00")
            Case Is = "CREDIT->REFNO"
                ' refno is trimmed text and keeps any letters, unlike the counts that Val turns
                ' into numbers.
                ParameterValueNext = LTrim(RTrim(creditMAIN.Fields("REFNO").Value))
            Case Is = "CREDIT->ROUNDEDOFF"
                ParameterValueNext = Format(creditMAIN.Fields("roundedoff").Value, "#######0.00")
            Case Is = "CREDIT->FREIGHT"
                ParameterValueNext = Format(creditMAIN.Fields("FREIGHT").Value, "#######0.00")
            Case Is = "CREDIT->NUMBERD"
                ParameterValueNext = LTrim(RTrim(Val(creditMAIN.Fields("NUMBERD").Value)))
            Case Is = "CREDIT->CASHDISCOUNTON"
                ' cashdiscounton has two decimals here, so 5 prints "5.00", while
                ' QUOTATION->CASHDISCOUNTON prints "5".
                ParameterValueNext = Format(creditMAIN.Fields("cashdiscounton").Value, "#######0.00")
            Case Is = "CREDIT->CASHDISCOUNTPER"
                ParameterValueNext = Format(creditMAIN.Fields("cashdiscountPER").Value, "#######0.00")
            Case Is = "CREDIT->CASHDISCOUNTAMT"
                ParameterValueNext = Format(creditMAIN.Fields("cashdiscountAMT").Value, "#######0.00")
            Case Is = "CREDIT->CLAIMDATE"
                ' CLAIMDATE and LRDATE use the same dd/MM/yyyy pattern as CREDITDATE, so each
                ' prints day, month and year in that order.
                ParameterValueNext = Format(creditMAIN.Fields("CLAIMdate").Value, "dd/MM/yyyy")
            Case Is = "CREDIT->NOFCASES"
                ' NOFCASES and NUMBERD go through Val, so "05" prints "5".
                ParameterValueNext = LTrim(RTrim(Val(creditMAIN.Fields("NOFCASES").Value)))
            Case Is = "CREDIT->LRNO"
                ParameterValueNext = LTrim(RTrim(creditMAIN.Fields("LRNO").Value))
            Case Is = "CREDIT->LRDATE"
                ParameterValueNext = Format(creditMAIN.Fields("LRDATE").Value, "dd/MM/yyyy")


            Case Is = "CREDIT->TRANSPORT"
                ' transport and privatemark are trimmed on both sides here, while the quotation's
                ' transport keeps its leading spaces.
                ParameterValueNext = LTrim(RTrim(creditMAIN.Fields("TRANSPORT").Value))
            Case Is = "CREDIT->PRIVATEMARK"
                ParameterValueNext = LTrim(RTrim(creditMAIN.Fields("PRIVATEMARK").Value))
            Case Is = "CREDIT->COPYCOUNT"
                ' printcopy on the credit note is a pcopymaster key, and the copy count printed is
                ' that row's printcopy. If that value is Null, the raw key from the credit note is
                ' printed instead. If no pcopymaster row exists, reading qqt on the empty
                ' recordset raises.
                tlocal3.Open("select printcopy as qqt from pcopymaster where pcopyno = " & LTrim(Val(creditMAIN.Fields("printcopy").Value)), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If Not IsDBNull(tlocal3.Fields("qqt").Value) Then
                    ' The copy count is returned exactly as pcopymaster holds it, with no trimming
                    ' or formatting.
                    ParameterValueNext = tlocal3.Fields("qqt").Value
                Else
                    ParameterValueNext = creditMAIN.Fields("printcopy").Value
                End If


            Case Is = "INWORDS(CREDIT->GROSS)"

                ' The credit note's gross is spelled out, with the same rupees-and-paise wording
                ' as the receipt totals.
                amount = creditMAIN.Fields("gross").Value
                ' This is the same split as the other gross totals. For 100, the fraction formats
                ' as "0.00", so no paise words are added.
                fraction = Format(amount - Int(amount), "########0.00")
                amountText = "Rupees "
                If fraction <> 0 Then
                    wholePart = Int(amount)
                    RupeesInWords(amount, wordsText)
                    amountText = amountText + wordsText + " and Paise "
                    RupeesInWords(CLng(fraction * 100), wordsText)
                    amountText = amountText + wordsText + " Only."
                Else
                    RupeesInWords(amount, wordsText)
                    amountText = amountText + wordsText + " Only."
                End If
                ParameterValueNext = amountText
            Case Is = "CREDIT->PARTYDISTRICT"
                ' The district name is found through the party row's partydistrict. A single space
                ' is returned when there is no match.
                lookup.Open("select districtname from district where districtno=" & Val(Mytable3.Fields("partydistrict").Value), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If lookup.RecordCount > 0 Then
                    ParameterValueNext = LTrim(RTrim(lookup.Fields("districtname").Value))
                Else
                    ParameterValueNext = " "
                End If

            Case Is = "CREDIT->PARTYNAME"

                ' Party fields come from Mytable3, which must already be on the credit note's
                ' party row.
                ParameterValueNext = LTrim(RTrim(Mytable3.Fields("pname").Value))

            Case Is = "CREDIT->PARTYADDRESS1"

                ParameterValueNext = LTrim(RTrim(Mytable3.Fields("address1").Value))

            Case Is = "CREDIT->PARTYADDRESS2"

                ParameterValueNext = LTrim(RTrim(Mytable3.Fields("address2").Value))
            Case Is = "CREDIT->PARTYADDRESS3"

                ParameterValueNext = LTrim(RTrim(Mytable3.Fields("address3").Value))

            Case Is = "CREDIT->PARTYCITY"

                ParameterValueNext = LTrim(RTrim(Mytable3.Fields("city").Value))
            Case Is = "CREDIT->PARTYSTATE"

                ' Credit notes add PARTYSTATE and PARTYREFBY, which the quotation set lacks. STATE
                ' is read from Mytable3 like the other party fields.
                ParameterValueNext = LTrim(RTrim(Mytable3.Fields("STATE").Value))
            Case Is = "CREDIT->PARTYPINCODE"

                ParameterValueNext = LTrim(RTrim(Mytable3.Fields("pincode").Value))

            Case Is = "CREDIT->PARTYPHONE1"

                ParameterValueNext = LTrim(RTrim(Mytable3.Fields("phone1").Value))


            Case Is = "CREDIT->PARTYDLNO"

                ParameterValueNext = LTrim(RTrim(Mytable3.Fields("DLNO").Value))

            Case Is = "CREDIT->PARTYCSTNO"

                ParameterValueNext = LTrim(RTrim(Mytable3.Fields("CSTNO").Value))

            Case Is = "CREDIT->PARTYBSTNO"

                ParameterValueNext = LTrim(RTrim(Mytable3.Fields("BSTNO").Value))

            Case Is = "CREDIT->PARTYTRANSPORT"

                ParameterValueNext = LTrim(RTrim(Mytable3.Fields("transport").Value))

            Case Is = "CREDIT->PARTYBANK"

                ParameterValueNext = LTrim(RTrim(Mytable3.Fields("bname").Value))

            Case Is = "CREDIT->PARTYCONTACTPERSON"

                ParameterValueNext = LTrim(RTrim(Mytable3.Fields("contactperson").Value))

            Case Is = "CREDIT->PARTYREFBY"

                ' PARTYREFBY reads prefby, the same column that ParameterValueNextThird maps REFBY
                ' to.
                ParameterValueNext = LTrim(RTrim(Mytable3.Fields("prefby").Value))

            Case Is = "CREDIT->PARTYPRINTNAME"

                ParameterValueNext = LTrim(RTrim(Mytable3.Fields("PRINTNAME").Value))

            Case Is = "CREDIT->ADDRESS1"

                ' Unlike the PARTY fields, these come from the credit note itself and keep any
                ' leading spaces.
                ParameterValueNext = RTrim(creditMAIN.Fields("address1").Value)

            Case Is = "CREDIT->ADDRESS2"

                ParameterValueNext = RTrim(creditMAIN.Fields("address2").Value)
                'credit end
                'pmsmodtran

            Case Is = "REPLACEIN->CREDITNO"

                ' Val normalises the number, so "007" prints "7" and a non-numeric value prints
                ' "0".
                ParameterValueNext = LTrim(RTrim(Val(TempReplaceIN.Fields("creditno").Value)))
            Case Is = "REPLACEIN->CREDITDATE"

                ' Dates for replacement-in documents use dd/MM/yyyy, as on the credit note.
                ParameterValueNext = Format(TempReplaceIN.Fields("CREDITdate").Value, "dd/MM/yyyy")
            Case Is = "REPLACEIN->NOOFITEM"
                ParameterValueNext = LTrim(RTrim(Val(TempReplaceIN.Fields("noofitem").Value)))
            Case Is = "REPLACEIN->AMOUNT"
                ' Replacement-in amounts repeat the credit-note formatting: the field value goes
                ' straight to Format with a two-decimal mask, without Val.
                ParameterValueNext = Format(TempReplaceIN.Fields("amount").Value, "#######0.00")
            Case Is = "REPLACEIN->GROSS"
                ParameterValueNext = Format(TempReplaceIN.Fields("GROSS").Value, "#######0.00")
            Case Is = "REPLACEIN->LESSDISCOUNT"
                ParameterValueNext = Format(TempReplaceIN.Fields("lessdiscount").Value, "#######0.00")
            Case Is = "REPLACEIN->PRODTAX"
                ParameterValueNext = Format(TempReplaceIN.Fields("PRODTAX").Value, "#######0.00")
            Case Is = "REPLACEIN->TOTALTAX"
                ParameterValueNext = Format(TempReplaceIN.Fields("TOTALTAX").Value, "#######0.00")
            Case Is = "REPLACEIN->TOTALTAXPER"
                ParameterValueNext = Format(TempReplaceIN.Fields("TOTALTAXPER").Value, "#######0.00")
            Case Is = "REPLACEIN->LESSDISCOUNTPER"
                ParameterValueNext = Format(TempReplaceIN.Fields("LESSDISCOUNTPER").Value, "#######0.00")
            Case Is = "REPLACEIN->PRODTAXPER"
                ParameterValueNext = Format(TempReplaceIN.Fields("PRODTAXPER").Value, "#######0.00")
            Case Is = "REPLACEIN->REMARKS"
                ' REMARKS, REFNO, LRNO, TRANSPORT and PRIVATEMARK are trimmed on both sides.
                ParameterValueNext = LTrim(RTrim(TempReplaceIN.Fields("REMARKS").Value))
            Case Is = "REPLACEIN->PAID"
                ParameterValueNext = Format(TempReplaceIN.Fields("PAID").Value, "#######0.00")
            Case Is = "REPLACEIN->ADJUSTMENT"
                ParameterValueNext = Format(TempReplaceIN.Fields("ADJUSTMENT").Value, "#######0.00")
            Case Is = "REPLACEIN->REFNO"
                ParameterValueNext = LTrim(RTrim(TempReplaceIN.Fields("REFNO").Value))
            Case Is = "REPLACEIN->ROUNDEDOFF"
                ParameterValueNext = Format(TempReplaceIN.Fields("roundedoff").Value, "#######0.00")
            Case Is = "REPLACEIN->NUMBERD"
                ' NUMBERD and NOFCASES go through Val, so "05" prints "5".
                ParameterValueNext = LTrim(RTrim(Val(TempReplaceIN.Fields("NUMBERD").Value)))
            Case Is = "REPLACEIN->NOFCASES"
                ParameterValueNext = LTrim(RTrim(Val(TempReplaceIN.Fields("NOFCASES").Value)))
            Case Is = "REPLACEIN->LRNO"
                ParameterValueNext = LTrim(RTrim(TempReplaceIN.Fields("LRNO").Value))
            Case Is = "REPLACEIN->LRDATE"
                ParameterValueNext = Format(TempReplaceIN.Fields("LRdate").Value, "dd/MM/yyyy")
            Case Is = "REPLACEIN->TRANSPORT"
                ParameterValueNext = LTrim(RTrim(TempReplaceIN.Fields("TRANSPORT").Value))
            Case Is = "REPLACEIN->PRIVATEMARK"
                ParameterValueNext = LTrim(RTrim(TempReplaceIN.Fields("PRIVATEMARK").Value))
            Case Is = "INWORDS(REPLACEIN->GROSS)"
                ' Same rupees-and-paise wording as the credit note, using this record's gross.
                amount = TempReplaceIN.Fields("gross").Value
                ' For 100, the fraction is "0.00" and the text is "Rupees <words for 100> Only.";
                ' for 99.5, it is "0.50", so the paise words are for 50.
                fraction = Format(amount - Int(amount), "########0.00")
                amountText = "Rupees "
                If fraction <> 0 Then
                    wholePart = Int(amount)
                    RupeesInWords(amount, wordsText)
                    amountText = amountText + wordsText + " and Paise "
                    RupeesInWords(CLng(fraction * 100), wordsText)
                    amountText = amountText + wordsText + " Only."
                Else
                    RupeesInWords(amount, wordsText)
                    amountText = amountText + wordsText + " Only."
                End If
                ParameterValueNext = amountText
                'pmstran

            Case Is = "REPLACEIN->PARTYDISTRICT"
                ' Same district lookup as for credit notes, with a single space when there is no
                ' match.
                lookup.Open("select districtname from district where districtno=" & Val(Mytable3.Fields("partydistrict").Value), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If lookup.RecordCount > 0 Then
                    ParameterValueNext = LTrim(RTrim(lookup.Fields("districtname").Value))
                Else
                    ParameterValueNext = " "
                End If

            Case Is = "REPLACEIN->PARTYNAME"

                ' Party fields come from Mytable3, which must already be on this document's party
                ' row.
                ParameterValueNext = LTrim(RTrim(Mytable3.Fields("pname").Value))

            Case Is = "REPLACEIN->PARTYADDRESS1"

                ParameterValueNext = LTrim(RTrim(Mytable3.Fields("address1").Value))

            Case Is = "REPLACEIN->PARTYADDRESS2"

                ParameterValueNext = LTrim(RTrim(Mytable3.Fields("address2").Value))

            Case Is = "REPLACEIN->PARTYADDRESS3"
                ' Replacement-in has PARTYREFBY and PARTYPRINTNAME but no PARTYSTATE, so a STATE
                ' placeholder for this kind goes on to ParameterValueNextSecond.
                ParameterValueNext = LTrim(RTrim(Mytable3.Fields("address3").Value))
            Case Is = "REPLACEIN->PARTYCITY"

                ParameterValueNext = LTrim(RTrim(Mytable3.Fields("city").Value))

            Case Is = "REPLACEIN->PARTYPINCODE"

                ParameterValueNext = LTrim(RTrim(Mytable3.Fields("pincode").Value))

            Case Is = "REPLACEIN->PARTYPHONE1"

                ParameterValueNext = LTrim(RTrim(Mytable3.Fields("phone1").Value))

            Case Is = "REPLACEIN->PARTYDLNO"

                ParameterValueNext = LTrim(RTrim(Mytable3.Fields("DLNO").Value))

            Case Is = "REPLACEIN->PARTYCSTNO"

                ParameterValueNext = LTrim(RTrim(Mytable3.Fields("CSTNO").Value))

            Case Is = "REPLACEIN->PARTYBSTNO"

                ParameterValueNext = LTrim(RTrim(Mytable3.Fields("BSTNO").Value))

            Case Is = "REPLACEIN->PARTYTRANSPORT"

                ParameterValueNext = LTrim(RTrim(Mytable3.Fields("transport").Value))

            Case Is = "REPLACEIN->PARTYBANK"

                ParameterValueNext = LTrim(RTrim(Mytable3.Fields("bname").Value))

            Case Is = "REPLACEIN->PARTYCONTACTPERSON"

                ParameterValueNext = LTrim(RTrim(Mytable3.Fields("contactperson").Value))

            Case Is = "REPLACEIN->PARTYREFBY"

                ParameterValueNext = LTrim(RTrim(Mytable3.Fields("prefby").Value))

            Case Is = "REPLACEIN->PARTYPRINTNAME"

                ParameterValueNext = LTrim(RTrim(Mytable3.Fields("PRINTNAME").Value))

                'sale return get new datas
            Case Is = "REPLACEOUT->INVNO"
                ' Val normalises the invoice number, so "007" prints "7" and a non-numeric value
                ' prints "0".
                ParameterValueNext = LTrim(RTrim(Val(TempReplaceOUT.Fields("invno").Value)))
            Case Is = "REPLACEOUT->INVDATE"
                ' Replacement-out header fields mirror the quotation set, read from MyTempSale.
                ParameterValueNext = LTrim(RTrim(TempReplaceOUT.Fields("invdate").Value))
            Case Is = "REPLACEOUT->LRNO"
                ' lrno, transport, challanno, bank and the address lines are right-trimmed only,
                ' so leading spaces stay on the printout.
                ParameterValueNext = RTrim(TempReplaceOUT.Fields("lrno").Value)
            Case Is = "REPLACEOUT->ORDERDATE"
                ParameterValueNext = LTrim(RTrim(TempReplaceOUT.Fields("orderdate").Value))
            Case Is = "REPLACEOUT->TRANSPORT"
                ParameterValueNext = RTrim(TempReplaceOUT.Fields("transport").Value)
            Case Is = "REPLACEOUT->NOFCASES"
                ' nofcases goes through Val, so a blank value prints "0".
                ParameterValueNext = LTrim(RTrim(Val(TempReplaceOUT.Fields("nofcases").Value)))
            Case Is = "REPLACEOUT->CHALLANNO"
                ParameterValueNext = RTrim(TempReplaceOUT.Fields("challanno").Value)
            Case Is = "REPLACEOUT->CHALLANDATE"
                ParameterValueNext = LTrim(RTrim(TempReplaceOUT.Fields("challandate").Value))
            Case Is = "REPLACEOUT->AMOUNT"
                ' Amounts use Val before Format, as in the quotation, and are fixed to two
                ' decimals.
                ParameterValueNext = Format(Val(TempReplaceOUT.Fields("amount").Value), "########0.00")
            Case Is = "REPLACEOUT->SALETAX"
                ParameterValueNext = Format(Val(TempReplaceOUT.Fields("saletax").Value), "########0.00")
            Case Is = "REPLACEOUT->SALETAXPER"
                ParameterValueNext = Format(Val(TempReplaceOUT.Fields("saletaxper").Value), "#######0.00")
            Case Is = "REPLACEOUT->TOT"
                ParameterValueNext = Format(Val(TempReplaceOUT.Fields("tot").Value), "########0.00")
            Case Is = "REPLACEOUT->TOTPER"
                ParameterValueNext = Format(Val(TempReplaceOUT.Fields("totper").Value), "########0.00")
            Case Is = "REPLACEOUT->GROSS"
                ParameterValueNext = Format(Val(TempReplaceOUT.Fields("gross").Value), "########0.00")
            Case Is = "REPLACEOUT->CASHDISCOUNT"
                ParameterValueNext = Format(Val(TempReplaceOUT.Fields("cashdiscount").Value), "########0.00")
            Case Is = "REPLACEOUT->CASHDISCOUNTPER"
                ParameterValueNext = Format(Val(TempReplaceOUT.Fields("cashdiscountper").Value), "#########0.00")
            Case Is = "REPLACEOUT->NOITEM"
                ParameterValueNext = LTrim(RTrim(Val(TempReplaceOUT.Fields("noitem").Value)))
            Case Is = "REPLACEOUT->PAID"
                ParameterValueNext = Format(Val(TempReplaceOUT.Fields("paid").Value), "########0.00")
            Case Is = "REPLACEOUT->TOTAL"
                ParameterValueNext = Format(Val(TempReplaceOUT.Fields("total").Value), "########0.00")
            Case Is = "REPLACEOUT->TAXES"
                ' taxes, extratot and extratotper print as Val text with no fixed decimals, so
                ' 12.5 prints "12.5".
                ParameterValueNext = LTrim(RTrim(Val(TempReplaceOUT.Fields("taxes").Value)))
            Case Is = "REPLACEOUT->EXTRATOT"
                ParameterValueNext = LTrim(RTrim(Val(TempReplaceOUT.Fields("extratot").Value)))
            Case Is = "REPLACEOUT->EXTRATOTPER"
                ParameterValueNext = LTrim(RTrim(Val(TempReplaceOUT.Fields("extratotper").Value)))
            Case Is = "REPLACEOUT->LRDATE"
                ParameterValueNext = LTrim(RTrim(TempReplaceOUT.Fields("lrdate").Value))
            ' The placeholder and the column are spelled FRIEGHT here too.
            Case Is = "REPLACEOUT->FRIEGHT"
                ParameterValueNext = Format(Val(TempReplaceOUT.Fields("frieght").Value), "########0.00")
            Case Is = "REPLACEOUT->REMARKS"
                ' REMARKS is right-trimmed only for this kind, while QUOTATION->REMARKS trims both
                ' sides.
                ParameterValueNext = RTrim(TempReplaceOUT.Fields("remarks").Value)
            Case Is = "REPLACEOUT->TAXNO"
                ' taxno goes through Val, so only its leading number is printed.
                ParameterValueNext = LTrim(RTrim(Val(TempReplaceOUT.Fields("taxno").Value)))
            Case Is = "REPLACEOUT->TOTALTAX"
                ParameterValueNext = LTrim(RTrim(Val(TempReplaceOUT.Fields("totaltax").Value)))
            Case Is = "REPLACEOUT->DUEDATE"
                ParameterValueNext = LTrim(RTrim(TempReplaceOUT.Fields("duedate").Value))
            Case Is = "REPLACEOUT->BANK"
                ParameterValueNext = RTrim(TempReplaceOUT.Fields("bank").Value)
            Case Is = "REPLACEOUT->PRODWISETAX"
                ParameterValueNext = Format(Val(TempReplaceOUT.Fields("prodwisetax").Value), "########0.00")
            Case Is = "REPLACEOUT->PRODWISEDISCOUNT"
                ParameterValueNext = Format(Val(TempReplaceOUT.Fields("prodwisediscount").Value), "########0.00")
            Case Is = "REPLACEOUT->ADDRESS1"
                ParameterValueNext = RTrim(TempReplaceOUT.Fields("address1").Value)
            Case Is = "REPLACEOUT->ADDRESS2"
                ParameterValueNext = RTrim(TempReplaceOUT.Fields("address2").Value)

            Case Is = "REPLACEOUT->RDPERMIT"
                ParameterValueNext = RTrim(TempReplaceOUT.Fields("rdpermit").Value)
            Case Is = "REPLACEOUT->ORDERNO"
                ParameterValueNext = RTrim(TempReplaceOUT.Fields("orderno").Value)
            Case Is = "REPLACEOUT->ROUNDEDOFF"
                ' "##0.00" always prints at least one whole digit and two decimals, so -0.4 prints
                ' "-0.40".
                ParameterValueNext = Format(TempReplaceOUT.Fields("roundedoff").Value, "##0.00")

            Case Is = "REPLACEOUT->NUMBERD"
                ' NUMBERD and PACKNO go through Val, so "007" prints "7".
                ParameterValueNext = LTrim(RTrim(Val(TempReplaceOUT.Fields("numberd").Value)))

            Case Is = "REPLACEOUT->PACKNO"
                ParameterValueNext = LTrim(RTrim(Val(TempReplaceOUT.Fields("packno").Value)))

            Case Is = "REPLACEOUT->INVOICETYPE"
                ' Same mapping as the quotation: 1 is " CASH", 2 is " CREDIT", and anything else
                ' leaves Nothing.
                If TempReplaceOUT.Fields("invoicetype").Value = 1 Then
                    ParameterValueNext = " CASH"
                ElseIf TempReplaceOUT.Fields("invoicetype").Value = 2 Then
                    ParameterValueNext = " CREDIT"
                End If
            Case Is = "REPLACEOUT->ADJUSTMENT"
                ' adjustment is formatted without Val, so 12.5 prints "12.50".
                ParameterValueNext = Format(TempReplaceOUT.Fields("adjustment").Value, "#########0.00")
            Case Is = "INWORDS(REPLACEOUT->GROSS)"
                ' Same rupees-and-paise wording as the quotation gross.
                amount = TempReplaceOUT.Fields("gross").Value
                ' This is the same rupees-and-paise split, so a gross of 100 gives no paise words.
                fraction = Format(amount - Int(amount), "########0.00")
                amountText = "Rupees "
                If fraction <> 0 Then
                    wholePart = Int(amount)
                    RupeesInWords(amount, wordsText)
                    amountText = amountText + wordsText + " and Paise "
                    RupeesInWords(CLng(fraction * 100), wordsText)
                    amountText = amountText + wordsText + " Only."
                Else
                    RupeesInWords(amount, wordsText)
                    amountText = amountText + wordsText + " Only."
                End If
                ParameterValueNext = amountText
            Case Is = "INWORDS(REPLACEOUT->GROSS-REPLACEOUT->ADJUSTMENT)"
                ' Same as the quotation net of adjustment: one figure, worded "<words> Rupees
                ' Only.".
                RupeesInWords(TempReplaceOUT.Fields("gross").Value - TempReplaceOUT.Fields("adjustment").Value, wordsText)
                amountText = wordsText + " Rupees Only."
                ParameterValueNext = amountText
            Case Is = "REPLACEOUT->MSRNO"

                ' Same lookup as QUOTATION->MSR: the placeholder named MSRNO prints the
                ' representative's name, found through Mytable3's msrno, or a single space when
                ' there is none.
                lookup.Open("select msrname from msr where msrno=" & Val(Mytable3.Fields("msrno").Value), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If lookup.RecordCount > 0 Then
                    ParameterValueNext = LTrim(RTrim(lookup.Fields("msrname").Value))
                Else
                    ParameterValueNext = " "
                End If
            Case Is = "REPLACEOUT->PARTYDISTRICT"

                ' Same district lookup as for credit notes, with a single space when there is no
                ' match.
                lookup.Open("select districtname from district where districtno=" & Val(Mytable3.Fields("partydistrict").Value), GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If lookup.RecordCount > 0 Then
                    ParameterValueNext = LTrim(RTrim(lookup.Fields("districtname").Value))
                Else
                    ParameterValueNext = " "
                End If
            Case Is = "REPLACEOUT->PARTYNAME"
                ' Party fields come from Mytable3, which must already be on this document's party
                ' row.
                ParameterValueNext = LTrim(RTrim(Mytable3.Fields("pname").Value))
            Case Is = "REPLACEOUT->PARTYADDRESS1"
                ' The replacement-out party set stops at PARTYPHONE1. DLNO, CSTNO, BSTNO and the
                ' other party placeholders for this kind go on to ParameterValueNextSecond.
                ParameterValueNext = LTrim(RTrim(Mytable3.Fields("address1").Value))
            Case Is = "REPLACEOUT->PARTYADDRESS2"
                ParameterValueNext = LTrim(RTrim(Mytable3.Fields("address2").Value))
            Case Is = "REPLACEOUT->PARTYADDRESS3"
                ParameterValueNext = LTrim(RTrim(Mytable3.Fields("address3").Value))
            Case Is = "REPLACEOUT->PARTYCITY"
                ParameterValueNext = LTrim(RTrim(Mytable3.Fields("city").Value))
            Case Is = "REPLACEOUT->PARTYPINCODE"
                ParameterValueNext = LTrim(RTrim(Mytable3.Fields("pincode").Value))
            Case Is = "REPLACEOUT->PARTYPHONE1"
                ParameterValueNext = LTrim(RTrim(Mytable3.Fields("phone1").Value))
            Case Else
                ' Anything not matched here, including placeholders of other document kinds, is
                ' resolved by ParameterValueNextSecond. d4 and MyTempSale are passed through
                ' unchanged; this is the only place d4 is used.
                ParameterValueNext = ParameterValueNextSecond(d1, d4, MyTempSale)
        End Select
        Finally
            ' Finally runs whether a case returned normally or raised, so any query opened in this
            ' call is closed before control leaves. The State test is needed because ADO raises on
            ' Close of a recordset that was never opened. MyTempSale and its seven aliases are not
            ' closed here, so the caller's header recordset stays open and on its row.
            If lookup.State = ADODB.ObjectStateEnum.adStateOpen Then lookup.Close()
            If tlocal.State = ADODB.ObjectStateEnum.adStateOpen Then tlocal.Close()
            If tlocal3.State = ADODB.ObjectStateEnum.adStateOpen Then tlocal3.Close()
        End Try
    End Function
End Module
