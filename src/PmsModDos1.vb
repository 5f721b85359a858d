' Shared recordsets and helpers for invoices printed as plain text with printer escape codes. The
' helpers read fields with fallbacks, look up flags in Parameter2, find a batch's manufacturer,
' choose an expiry date to print, wrap product names in style codes and write the continuation
' header at a page break. Mytable900 must already be open and positioned on the print-parameter
' row before RG_ProductStyle, RG_ReturnExpDate or PageBreake4444 run, because they read its fields
' directly. RG_ReturnExpDate also reads Mytable901, and PageBreake4444 reads Mytable1000. Queries
' run on GlobalConnection, and page-break output goes to file number 1, which the caller must
' already have open.
Imports VB = Microsoft.VisualBasic
Imports ADODB
Partial Module PmsModDos1
    Public Mytable3 As New ADODB.Recordset 'STOCK TABLE
    Public Mytable1000 As New ADODB.Recordset 'Invoicenoprefix
    Public Mytable328 As New ADODB.Recordset
    Public Mytable900 As New ADODB.Recordset 'Doss Parameter
    Public Mytable901 As New ADODB.Recordset 'DOS TEMPSALEDETAIL


    ' Safe field access helpers
    Public Function SafeDosHasCurrentRecord(ByVal rs As ADODB.Recordset) As Boolean
        On Error Resume Next
        If rs Is Nothing Then Exit Function
        If rs.State <> ObjectStateEnum.adStateOpen Then Exit Function
        If (rs.BOF Or rs.EOF) Then Exit Function
        SafeDosHasCurrentRecord = True
    End Function

    ''' <summary>
    ''' The fallback comes back in three cases: there is no current record, the field lookup raises
    ''' an error (such as an unknown field name), or the value is DBNull.
    ''' </summary>
    Public Function SafeDosFieldValue(ByVal rs As ADODB.Recordset, ByVal fieldName As String, Optional ByVal fallback As Object = Nothing) As Object
        On Error Resume Next
        If Not SafeDosHasCurrentRecord(rs) Then
            SafeDosFieldValue = fallback
            Exit Function
        End If
        Dim v As Object = rs.Fields(fieldName).Value
        ' Err is cleared so this lookup failure is not seen by later Err.Number checks in the
        ' caller.
        If Err.Number <> 0 Then
            Err.Clear()
            SafeDosFieldValue = fallback
            Exit Function
        End If
        If IsDBNull(v) Then
            SafeDosFieldValue = fallback
            Exit Function
        End If
        SafeDosFieldValue = v
    End Function

    ''' <summary>
    ''' The fallback is also passed to SafeDosFieldValue, so a missing or null field returns the
    ''' fallback trimmed. For example, a fallback of " x " comes back as "x". Only a Nothing result
    ''' returns the fallback untouched.
    ''' </summary>
    Public Function SafeDosFieldString(ByVal rs As ADODB.Recordset, ByVal fieldName As String, Optional ByVal fallback As String = "") As String
        Dim v As Object = SafeDosFieldValue(rs, fieldName, fallback)
        If v Is Nothing Then
            SafeDosFieldString = fallback
            Exit Function
        End If
        SafeDosFieldString = LTrim(RTrim(CStr(v)))
    End Function

    ''' <summary>
    ''' Only Nothing, DBNull or blank text give the fallback. Other text goes through Val, which
    ''' reads the leading number, so "12.5kg" gives 12.5 and "abc" gives 0 rather than the fallback.
    ''' </summary>
    Public Function SafeDosValueToDouble(ByVal value As Object, Optional ByVal fallback As Double = 0) As Double
        On Error Resume Next
        If value Is Nothing OrElse IsDBNull(value) Then
            SafeDosValueToDouble = fallback
            Exit Function
        End If
        Dim txt As String = LTrim(RTrim(CStr(value)))
        If Len(txt) = 0 Then
            SafeDosValueToDouble = fallback
            Exit Function
        End If
        SafeDosValueToDouble = Val(txt)
    End Function

    ''' <summary>
    ''' Non-numeric field text therefore yields 0, not the fallback.
    ''' </summary>
    Public Function SafeDosFieldDouble(ByVal rs As ADODB.Recordset, ByVal fieldName As String, Optional ByVal fallback As Double = 0) As Double
        SafeDosFieldDouble = SafeDosValueToDouble(SafeDosFieldValue(rs, fieldName, fallback), fallback)
    End Function

    ''' <summary>
    ''' Wraps the name in an escape prefix and a closing sequence chosen by printmidstyle 1 to 6.
    ''' Styles 4 to 6 append one more escape sequence after the closing one. Any other value returns
    ''' the name unchanged.
    ''' </summary>
    Public Function RG_ProductStyle(ByRef prodnm_ As String)
        Dim RG_ProductStyle_ As Object
        RG_ProductStyle_ = ""
        RG_ProductStyle_ = prodnm_
        If Mytable900.Fields("printmidstyle").Value = 1 Then ' BOLD
            RG_ProductStyle_ = Chr(27) & "!" & Chr(8) + RG_ProductStyle_ + Chr(27) + "!" + Chr(1)
        ElseIf Mytable900.Fields("printmidstyle").Value = 2 Then 'EMPHASIZED
            RG_ProductStyle_ = Chr(27) & "!" & Chr(8) + RG_ProductStyle_ + Chr(27) + "!" + Chr(4)
        ElseIf Mytable900.Fields("printmidstyle").Value = 3 Then 'ENLARGED
            RG_ProductStyle_ = Chr(27) & "!" & Chr(8) + RG_ProductStyle_ + Chr(27) + "!" + Chr(0)
        ElseIf Mytable900.Fields("printmidstyle").Value = 4 Then 'UNDERLINED
            RG_ProductStyle_ = Chr(27) & "!" & Chr(8) + RG_ProductStyle_ + Chr(27) + "!" + Chr(1) + Chr(27) + "-" + Chr(49)
        ElseIf Mytable900.Fields("printmidstyle").Value = 5 Then 'ITALICS
            RG_ProductStyle_ = Chr(27) & "!" & Chr(8) + RG_ProductStyle_ + Chr(27) + "!" + Chr(4) + Chr(27) + "-" + Chr(49)
        ElseIf Mytable900.Fields("printmidstyle").Value = 6 Then  'DOUBLESTRIKE
            RG_ProductStyle_ = Chr(27) & "!" & Chr(8) + RG_ProductStyle_ + Chr(27) + "!" + Chr(0) + Chr(27) + "-" + Chr(49)
        End If
        RG_ProductStyle = RG_ProductStyle_
    End Function
    ''' <summary>
    ''' Searches purchase and transfer-in lines for this product number and batch, newest sdate
    ''' first. It returns the first non-blank mfgby, so a newer row with a blank manufacturer is
    ''' skipped in favour of an older filled one. If no row has a manufacturer, the result stays
    ''' Nothing.
    ''' </summary>
    Public Function MfgBatchWise(ByRef prno1 As String, ByRef bthno As String)
        On Error Resume Next
        Dim mfscrit As String
        Dim mftable As New ADODB.Recordset
        ' Single quotes in the batch number are doubled so the batch can sit inside the SQL string
        ' literal. UNION also drops duplicate (mfgby, sdate) pairs across the two sources.
        mfscrit = "select purchasedetail.mfgby,purchase.sdate from purchasedetail inner join purchase on purchase.sno = purchasedetail.sno where pno1 = " & LTrim(Str(CDbl(prno1))) & " and batchno='" & Replace(LTrim(bthno), "'", "''") & "' " & _
                        "union select transferindetail.mfgby,transferin.sdate from transferindetail inner join transferin on transferin.sno = transferindetail.sno where pno1 = " & LTrim(Str(CDbl(prno1))) & " and batchno = '" & Replace(LTrim(bthno), "'", "''") & "' " & _
                        "order by sdate desc "
        mftable.Open(mfscrit, GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If mftable.RecordCount > 0 Then
            mftable.MoveFirst()
            Do While Not mftable.EOF
                If Len(LTrim(RTrim(mftable.Fields("mfgby").Value))) > 0 Then
                    MfgBatchWise = mftable.Fields("mfgby").Value
                    Exit Do
                End If
                mftable.MoveNext()
            Loop
        End If

        mftable.Close()
    End Function
    ''' <summary>
    ''' Returns 1 only when Parameter2 holds a PRODUCTDOSSTYLE row with FieldValue1 = 1, otherwise
    ''' 0. Only the first matching row is re-checked.
    ''' </summary>
    Public Function RG_ProductBoldStyle()
        Dim RG_ProductBoldStyle_ As Short = 0
        Dim RG_Tempparameter As New ADODB.Recordset
        RG_Tempparameter.Open("select * from Parameter2 where ucase(FieldName1)='PRODUCTDOSSTYLE' AND FieldValue1=1", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified, -1)
        If RG_Tempparameter.RecordCount > 0 Then
            If UCase(RG_Tempparameter.Fields("FieldName1").Value) = "PRODUCTDOSSTYLE" And RG_Tempparameter.Fields("FieldValue1").Value = 1 Then
                RG_ProductBoldStyle_ = 1
            End If
        End If
        RG_Tempparameter.Close()
        RG_ProductBoldStyle = RG_ProductBoldStyle_
    End Function
    ''' <summary>
    ''' Same lookup pattern as RG_ProductBoldStyle, for the USESIMPLEDISCOUNT flag.
    ''' </summary>
    Public Function RG_SimpleDiscount()
        Dim RG_SimpleDiscount_ As Object = 0
        Dim RG_Tempparameter As New ADODB.Recordset
        RG_Tempparameter.Open("select * from Parameter2 where ucase(FieldName1)='USESIMPLEDISCOUNT' AND FieldValue1=1", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified, -1)
        If RG_Tempparameter.RecordCount > 0 Then
            If UCase(RG_Tempparameter.Fields("FieldName1").Value) = "USESIMPLEDISCOUNT" And RG_Tempparameter.Fields("FieldValue1").Value = 1 Then
                RG_SimpleDiscount_ = 1
            End If
        End If
        RG_Tempparameter.Close()
        RG_SimpleDiscount = RG_SimpleDiscount_
    End Function
    ''' <summary>
    ''' Stock's expiry is used only when Mytable900's recordname equals Mytable901's and
    ''' Mytable901's exptoprint is True. Otherwise the sale line's exptoprint is preferred when it
    ''' is a date, then its expdate. The result is "" when nothing qualifies.
    ''' </summary>
    Public Function RG_ReturnExpDate(ByVal MyTempSaledetail As ADODB.Recordset)
        Dim RG_parametertype, RG_ReturnExpDate_
        RG_ReturnExpDate_ = ""
        If Not Mytable901.EOF Then
            RG_parametertype = Mytable901.Fields("recordname").Value            'PARAMETER TYPE
        End If
        Dim ExpToPrint, ExpFromSaleDetail
        Dim RG_tmpstktab As New ADODB.Recordset
        ExpToPrint = SafeDosFieldValue(MyTempSaledetail, "exptoprint", Nothing)
        ExpFromSaleDetail = SafeDosFieldValue(MyTempSaledetail, "expdate", Nothing)
        If Mytable900.Fields("recordname").Value = RG_parametertype Then
            If Mytable901.Fields("exptoprint").Value = True Then
                ' This branch reads pno1 and batchno directly, so MyTempSaledetail must be on a
                ' record here. The first stock match's expdate is returned as stored, which may be
                ' DBNull.
                RG_tmpstktab.Open("select stock.expdate as expdate from stock where pno1 = " & LTrim(Str(MyTempSaledetail.Fields("pno1").Value)) & " and batchno = '" & Replace(LTrim(RTrim(MyTempSaledetail.Fields("batchno").Value)), "'", "''") & "'", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                If Not RG_tmpstktab.EOF Then
                    RG_ReturnExpDate_ = RG_tmpstktab.Fields("expdate").Value
                End If
                RG_tmpstktab.Close()
            Else
                If IsDate(ExpToPrint) Then
                    RG_ReturnExpDate_ = ExpToPrint
                ElseIf IsDate(ExpFromSaleDetail) Then
                    RG_ReturnExpDate_ = ExpFromSaleDetail
                End If
            End If
        Else
            If IsDate(ExpToPrint) Then
                RG_ReturnExpDate_ = ExpToPrint
            ElseIf IsDate(ExpFromSaleDetail) Then
                RG_ReturnExpDate_ = ExpFromSaleDetail
            End If
        End If
        RG_ReturnExpDate = RG_ReturnExpDate_
    End Function
    ''' <summary>
    ''' Writes the header for a continued page and returns how many lines it ended with PrintLine,
    ''' so the caller can keep its line count. With pagewithoutheader = 6 it writes a c/f line, two
    ''' blank lines, the party line, the invoice number/date line and a b/f line, which gives 6.
    ''' Without that setting it gives 4.
    ''' </summary>
    Public Function PageBreake4444(ByRef invno As Object, ByRef invoiceline As Object, ByRef nextpage As Object, ByRef pcode As Object, ByRef invDate As Object, Optional ByRef PgTotal As Short = 0, Optional ByRef party_nm As String = "")
        On Error Resume Next
        Dim InvoiceDateprint, _GenInvoiceno As Object
        Dim line_ As Object
        Dim BuyerPartyName As Object
        Dim FieldTotal As Object
        Dim PageBreakCol As Object
        Dim TextCF As Object
        ' A pagebreakline of 0 means column 50 is used for the right-hand header text.
        If Mytable900.Fields("pagebreakline").Value = 0 Then
            PageBreakCol = 50
        Else
            PageBreakCol = Mytable900.Fields("pagebreakline").Value
        End If
        Dim FormatPgTotal As New Microsoft.VisualBasic.Compatibility.VB6.FixedLengthString(9)

        ' pagewithoutheader = 6 turns on the carried and brought forward totals. pagetotal picks
        ' which column the total aligns under, with 60 as the default. The label sits 20 columns
        ' to its left, so a column of 70 puts the label at 50.
        If Mytable900.Fields("pagewithoutheader").Value = 6 Then
            If Mytable900.Fields("pagetotal").Value = 1 Then
                FieldTotal = Mytable900.Fields("amountratecol").Value
            ElseIf Mytable900.Fields("pagetotal").Value = 2 Then
                FieldTotal = Mytable900.Fields("netsaleamountcol").Value
            ElseIf Mytable900.Fields("pagetotal").Value = 3 Then
                FieldTotal = Mytable900.Fields("shortagecol").Value
            Else
                FieldTotal = 60
            End If
            ' PgTotal is a Short, so the total always ends in .00. RSet right-aligns it in 9
            ' characters, so 1234 becomes "  1234.00".
            FormatPgTotal.Value = RSet(Format(PgTotal, "#####0.00"), Len(FormatPgTotal.Value))
            If Len(RTrim(Mytable900.Fields("PageC_FText").Value)) > 0 Then
                TextCF = Mytable900.Fields("PageC_FText").Value
            Else
                TextCF = "Total c/f :"
            End If
            Print(1, TAB(FieldTotal - 20), TextCF)
            PrintLine(1, TAB(FieldTotal), FormatPgTotal.Value & Chr(27) & Chr(0))
            line_ = line_ + 1
        End If
        ' line_ starts as Nothing. Object addition treats it as 0, so the first increment gives 1.
        PrintLine(1, TAB(1), "  ")
        line_ = line_ + 1
        PrintLine(1, TAB(1), "  ")
        line_ = line_ + 1
        ' When partynameprint is blank, the label falls back to "M/S :".
        BuyerPartyName = Mytable900.Fields("partynameprint").Value
        If Len(LTrim(RTrim(BuyerPartyName))) > 0 Then
        Else
            BuyerPartyName = "M/S :"
        End If
        If party_nm <> "" Then
            ' Print does not end the line, so the party name and the "Cont.. From Pg No." text
            ' from the next PrintLine share one line. The party name is cut to 25 characters so it
            ' stays left of PageBreakCol.
            Print(1, TAB(2), Chr(27) & "!" & Chr(8) & BuyerPartyName & LTrim(Mid(party_nm, 1, 25)) & Chr(27) & "!" & Chr(0))
        Else
            Print(1, TAB(1), "    ")
        End If
        PrintLine(1, TAB(PageBreakCol), "Cont.. From Pg No.:  " & nextpage)
        line_ = line_ + 1
        Dim pre, su
        pre = Mytable1000.Fields("prefix").Value
        su = Mytable1000.Fields("suffix").Value
        If Len(RTrim(pre)) > 0 Then
        Else
            pre = " "
        End If
        If Len(RTrim(su)) > 0 Then
        Else
            su = " "
        End If
        ' Print leaves the line open, so the invoice number label and number share a line with the
        ' date printed next at PageBreakCol. The label falls back to "No.:".
        _GenInvoiceno = Mytable900.Fields("invoicenoprint").Value
        If Len(LTrim(RTrim(_GenInvoiceno))) > 0 Then
        Else
            _GenInvoiceno = "No.:"
        End If
        Print(1, TAB(2), _GenInvoiceno & invno)

        InvoiceDateprint = Mytable900.Fields("invoicedateprint").Value
        If Len(LTrim(RTrim(InvoiceDateprint))) > 0 Then
        Else
            InvoiceDateprint = "Date :"
        End If
        PrintLine(1, TAB(PageBreakCol), InvoiceDateprint & invDate)
        line_ = line_ + 1
        ' This block depends on FieldTotal and FormatPgTotal set in the first pagewithoutheader =
        ' 6 block. The b/f line therefore repeats the same total printed as c/f.
        If Mytable900.Fields("pagewithoutheader").Value = 6 Then
            If Len(RTrim(Mytable900.Fields("PageB_FText").Value)) > 0 Then
                TextCF = Mytable900.Fields("PageB_FText").Value
            Else
                TextCF = "Total b/f :"
            End If
            Print(1, TAB(FieldTotal - 20), TextCF)
            PrintLine(1, TAB(FieldTotal), FormatPgTotal.Value & Chr(27) & Chr(0))
            line_ = line_ + 1
        End If
        ' Only PrintLine calls are counted, because Print calls continue the same physical line.
        PageBreake4444 = line_
    End Function

End Module
