' Writes printer-ready text for old-style line printers to file number 1: a centred company
' heading taken from Mytable1000, and party passbook ledger pages built from the rows of temp3.
' RG_PassBookLedger drives the passbook path. It calls RG_PrintPassBookPage, which reads layout
' settings from the PARTYPASSBOOK distribution parameter, recreates print.txt and prints the
' entries. It then records the last printed line in passbookLine so the next run can resume on the
' same page. CompanyHeadDosGeneral needs file 1 already open and Mytable1000 positioned on the
' company record.
Imports ADODB
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports Microsoft.VisualBasic.Compatibility.VB6
Imports DAO = Microsoft.Office.Interop.Access.Dao
Partial Module pmsModDos2
    Public Sub CompanyHeadDosGeneral()
        ' With errors skipped, a null field leaves the previous mname or a partial line in place
        ' instead of stopping the heading.
        On Error Resume Next
        Dim I, L As Object
        Dim mname As String
        Dim mlen As Short

        mlen = 45
        mname = Mytable1000.Fields("name").Value
        mname = LTrim(RTrim(mname))
        L = Len(mname)
        If L > mlen Then mname = LTrim(RTrim(Mid(mname, 1, mlen)))
        ' Centring offset is half the spare width, e.g. a 25-character name in 45 columns gives
        ' TAB((45-25)/2) = TAB(10).
        I = (mlen - L) / 2
        ' Chr(18), Chr(14) and the other Chr codes below are printer control characters sent
        ' in-line before the text.
        PrintLine(1, Chr(18) & Chr(32))
        Print(1, Chr(14))
        PrintLine(1, TAB(I), mname)

        mname = ""
        mlen = 80

        mname = Mytable1000.Fields("nature").Value
        mname = LTrim(RTrim(mname))
        L = Len(mname)
        If L > mlen Then mname = Mid(mname, 1, mlen)
        I = (mlen - L) / 2
        ' The nature line is skipped entirely when blank, so no empty centred line is printed.
        If Len(LTrim(RTrim(mname))) > 0 Then
            Print(1, Chr(18))
            Print(1, TAB(I), mname)
        End If

        mname = ""
        mlen = 80

        ' Address parts are joined with single spaces, and each optional part is added only when
        ' it is non-blank after trimming.
        mname = Mytable1000.Fields("address1").Value
        If Len(LTrim(RTrim(Mytable1000.Fields("address2").Value))) > 0 Then
            mname = mname & " " & LTrim(RTrim(Mytable1000.Fields("address2").Value))
        End If
        If Len(LTrim(RTrim(Mytable1000.Fields("city").Value))) > 0 Then
            mname = mname & " " & LTrim(RTrim(Mytable1000.Fields("city").Value))
        End If
        If Len(LTrim(RTrim(Mytable1000.Fields("pincode").Value))) > 0 Then
            mname = mname & " " & LTrim(RTrim(Mytable1000.Fields("pincode").Value))
        End If

        mname = LTrim(RTrim(mname))
        L = Len(mname)
        If L > mlen Then mname = LTrim(RTrim(Mid(mname, 1, mlen)))
        I = (mlen - L) / 2
        Print(1, Chr(18))
        Print(1, TAB(I), mname)

        mname = ""
        mlen = 80
        mname = ""
        If Len(LTrim(RTrim(Mytable1000.Fields("bstno").Value))) > 0 Then
            mname = mname & LTrim(RTrim(Mytable1000.Fields("bstno").Value))
        End If
        ' The three-space separators are added even when a registration number is blank; the trim
        ' below removes only leading and trailing gaps.
        mname = mname & Space(3)
        If Len(LTrim(RTrim(Mytable1000.Fields("cstno").Value))) > 0 Then
            mname = mname & LTrim(RTrim(Mytable1000.Fields("cstno").Value))
        End If
        mname = mname & Space(3)
        If Len(LTrim(RTrim(Mytable1000.Fields("dlno").Value))) > 0 Then
            mname = mname & LTrim(RTrim(Mytable1000.Fields("dlno").Value))
        End If

        ' Phones appear only when phone1 is present; phone2 and phone3 are then comma-joined after
        ' it, e.g. "111,222".
        If Len(LTrim(RTrim(Mytable1000.Fields("phone1").Value))) > 0 Then
            mname = mname & Space(3)
            mname = mname & LTrim(RTrim(Mytable1000.Fields("phone1").Value))
            If Len(LTrim(RTrim(Mytable1000.Fields("phone2").Value))) > 0 Then
                mname = mname & "," & LTrim(RTrim(Mytable1000.Fields("phone2").Value))
            End If
            If Len(LTrim(RTrim(Mytable1000.Fields("phone3").Value))) > 0 Then
                mname = mname & "," & LTrim(RTrim(Mytable1000.Fields("phone3").Value))
            End If
        End If

        mname = LTrim(RTrim(mname))
        L = Len(mname)
        If L > mlen Then mname = LTrim(RTrim(Mid(mname, 1, mlen)))
        I = (mlen - L) / 2

        Print(1, Chr(18))
        PrintLine(1, TAB(I), mname)
        Print(1, Chr(18))
    End Sub
    ''' <summary>
    ''' Pads TXT to pos characters by inserting one extra space after each run of spaces, left to
    ''' right, repeating passes until pos - Len(TXT) spaces are added. Text without a space, or
    ''' already at least pos long, is returned unchanged.
    ''' </summary>
    Function AlignJustify(ByRef TXT As String, ByRef pos As Short)
        On Error Resume Next
        Dim I, J, s, k, M, N, O As Object
        M = Len(TXT)
        O = pos
        N = O - M
        AlignJustify = TXT
        While I < N And InStr(TXT, " ") > 0
            J = 1
            Do While J <= Len(AlignJustify)
                s = Mid(AlignJustify, J, 1)
                If s = " " Then
                    k = J + 1
                    M = 0
                    ' Skips over the whole run of spaces so the new space goes at its end, e.g. "a
                    ' b c" with pos 7 becomes "a  b c" and then "a  b  c".
                    Do While Mid(AlignJustify, k, 1) = " "
                        k = k + 1
                        M = M + 1
                    Loop
                    J = J + M
                    AlignJustify = Mid(AlignJustify, 1, J) & " " & Mid(AlignJustify, J + 1, Len(AlignJustify))
                    J = J + 1
                    I = I + 1
                    If I = N Then Exit Do
                End If
                J = J + 1
            Loop
        End While
    End Function
    ''' <summary>
    ''' Print.txt stays open during the page routine, including the StPg = 1 branch that never
    ''' closes it, so file 1 is closed here.
    ''' </summary>
    Public Sub RG_PassBookLedger(ByRef pcode As Object, ByRef PgLine As Object, ByRef NewPg As Object, ByRef StPg As Object)
        On Error Resume Next
        Dim chk, elerow As Object
        elerow = 0
        chk = RG_PrintPassBookPage(pcode, PgLine, NewPg, StPg)
        FileClose(1)
    End Sub
    Public Function RG_PrintPassBookPage(ByRef pcode As Object, ByRef PgLine As Object, ByRef NewPg As Object, ByRef StPg As Object)
        On Error Resume Next
        If Mytable900.State = 1 Then Mytable900.Close()
        Mytable900.Open("select * from distributionparameter where recordname='PARTYPASSBOOK'", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        Dim prstr, elerow, n, i, x As Object
        Dim linet, repid, repid2, n1, n2, i1, i2, c As Object
        Dim prlen As Object
        Dim PrLine, PageLen As Short
        Dim LS, LText4, LText5 As Object
        Dim CurFy As Object
        Dim LL, LL1, LL2 As Object
        Dim tLL, tLL2 As Object
        Dim reccount As Short
        Dim sumreccount As Short
        Dim f1, sq As Object
        Dim LN As Object
        prlen = 5
        PageLen = CShort(Mytable900.Fields("pagelength").Value)
        Dim Hsize As Object
        Hsize = 2
        ' The header is never shorter than two filler lines, whatever HeaderSize holds.
        If Mytable900.Fields("HeaderSize").Value > 2 Then Hsize = Mytable900.Fields("HeaderSize").Value
        Dim showproductCode As Object
        showproductCode = 0
        ' The product-code column is printed only when the flag is set and a print width is given;
        ' prlen then limits string3 to that width.
        If Mytable900.Fields("ProductCode").Value = True Then
            If Not IsDBNull(Mytable900.Fields("ProductCodePrintSize").Value) Then
                prlen = Mytable900.Fields("ProductCodePrintSize").Value
                showproductCode = 1
            End If
        End If
        repid = WAreaAppPath & "\Print.Txt"
        If System.IO.File.Exists(repid) Then System.IO.File.Delete(repid)
        FileOpen(1, WAreaAppPath & "\print.txt", OpenMode.Output)
        Print(1, Chr(27) & Chr(15))
        Dim StartLine As Short
        StartLine = 0
        Dim db As Object = New DAO.Database(ConnectionString)
        Dim mq As DAO.Recordset
        Dim StopLineNo As Short
        Dim PP1 As FixedLengthString
        Dim pr2 As DAO.Recordset
        Dim ds, dsl, pdate, ptype, pdd, Y As String
        Dim CurBal, CtrBook As Object
        Dim pMC As Object
        ' StPg = 1 starts a new passbook: the saved stop lines for the party are erased, nothing
        ' is printed and the function returns 1.
        If StPg = 1 Then
            GlobalConnection.Execute("delete from passbookLine where pcode= " & Val(pcode))
            StartLine = 1
            RG_PrintPassBookPage = StartLine
            MsgBox("Insert PassBook from Page No. 1", 64)
        Else
            CurBal = 1
            ' Sorting by id descending makes the first row the most recent stop line for this
            ' party.
            mq = db.OpenRecordset("select * from passbookLine where pcode= " & Val(pcode) & _
                                       " order by id desc", DAO.RecordsetTypeEnum.dbOpenDynaset)
            StopLineNo = 0
            If mq.RecordCount > 0 Then
                StopLineNo = mq.Fields("Linenumber").Value
                ' An opening balance is printed only when the party has no saved stop line.
                CurBal = 0
            End If
            pMC = 0
            ' NewPg forces printing from the top of a fresh page with a Brought Forward line
            ' instead of resuming mid-page.
            If NewPg = 1 Then
                StopLineNo = 0
                pMC = 1
            End If
            If StopLineNo > 0 Then
                ' Resuming skips StopLineNo + 1 filler entries, one past the last printed line.
                For n1 = 0 To StopLineNo
                    Print(1, TAB(1), "     ")
                    PrLine = PrLine + 1
                Next
            Else
                For n1 = 0 To Hsize - 1
                    Print(1, TAB(1), "     ")
                    PrLine = PrLine + 1
                Next
            End If
            PP1 = New FixedLengthString(11)
            pr2 = db.OpenRecordset("select * from temp3 ", DAO.RecordsetTypeEnum.dbOpenDynaset)
            Do While Not pr2.EOF
                If CurBal = 1 Then
                    Print(1, TAB(30), "Op.Balance", TAB(103), pr2.Fields("curbal").Value)
                    PrLine = PrLine + 1
                    CurBal = 0
                End If
                If pMC = 1 Then
                    Print(1, TAB(85), "Brought Forward", TAB(103), pr2.Fields("curbal").Value)
                    PrLine = PrLine + 1
                    pMC = 0
                End If
                Print(1, TAB(5), pr2.Fields("AdjBillDate").Value)
                Print(1, TAB(15), Left(pr2.Fields("string5").Value, 13))
                Print(1, TAB(30), Left(pr2.Fields("string1").Value, 29))
                If showproductCode = 1 Then Print(1, TAB(60), Left(pr2.Fields("string3").Value, prlen))
                Y = "0.00"
                PP1.Value = ""
                If Not IsDBNull(pr2.Fields("AdjAmt").Value) Then Y = pr2.Fields("AdjAmt").Value
                ' RSet right-aligns the amount in the 11-character field, so AdjAmt and
                ' AdjBillGross line up in columns 76 and 88; a null amount prints as 0.00.
                PP1.Value = RSet(Y, Len(PP1.Value))
                Print(1, TAB(76), PP1.Value)
                Y = "0.00"
                PP1.Value = ""
                If Not IsDBNull(pr2.Fields("AdjBillGross").Value) Then Y = pr2.Fields("AdjBillGross").Value
                PP1.Value = RSet(Y, Len(PP1.Value))
                Print(1, TAB(88), PP1.Value)
                Print(1, TAB(103), pr2.Fields("AdjBalance").Value)
                PrLine = PrLine + 1
                ' When the printed count reaches PgLine, two filler lines are inserted before
                ' printing continues.
                If PgLine = PrLine Then
                    Print(1, TAB(1), "     ")
                    PrLine = PrLine + 1
                    Print(1, TAB(1), "     ")
                    PrLine = PrLine + 1
                End If
                ' At the page length the running balance is carried forward. The count restarts,
                ' e.g. Hsize 2 gives 2 header fillers, 1 blank and the Brought Forward line,
                ' leaving PrLine at 4.
                If PageLen - 1 = PrLine - 1 Then
                    Print(1, TAB(88), "Carry Forward")
                    Print(1, TAB(103), pr2.Fields("AdjBalance").Value)
                    PrLine = 0
                    For n1 = 0 To Hsize - 1
                        Print(1, TAB(1), "     ")
                        PrLine = PrLine + 1
                    Next
                    Print(1, TAB(1), "     ")
                    PrLine = PrLine + 1
                    Print(1, TAB(85), "Brought Forward")
                    Print(1, TAB(103), pr2.Fields("AdjBalance").Value)
                    PrLine = PrLine + 1
                End If
                pr2.MoveNext()
            Loop
            ' If the count ended exactly on the previous stop line, it is moved one further before
            ' saving.
            If StopLineNo = PrLine Then
                PrLine = PrLine + 1
            End If
            ' Saving PrLine lets the next call resume directly below the last entry printed.
            GlobalConnection.Execute("insert into passbookLine(pcode,Linenumber) values (" & Val(pcode) & "," & PrLine & ")")
            Print(1, Chr(27) & Chr(18))
            FileClose(1)
            f1 = "\print.txt"
            RG_PrintPassBookPage = StartLine
        End If
    End Function
End Module
