Imports ADODB
Imports CrystalDecisions.CrystalReports.Engine
Imports System.IO.Ports
Imports System.Drawing.Printing
Imports System.Windows.Forms
Imports System.Math
Imports Microsoft.VisualBasic.Compatibility.VB6

Partial Module asModSaleInvoicePrint

    ''' <summary>
    ''' Formats a positive value with as many decimals as the decimalupto field of Mytable328's
    ''' current row says: 3, 4, 5 or 6, and two for any other setting. For example, 12.5 with
    ''' decimalupto 3 gives "12.500". Zero, negative or non-numeric input never assigns the result,
    ''' so Nothing is returned.
    ''' </summary>
    Public Function RG_DecimalUpto(ByRef value_Fld)
       
        On Error Resume Next
        If Val(value_Fld) > 0 Then
            If Mytable328.Fields("decimalupto").Value = 4 Then
                RG_DecimalUpto = Format(value_Fld, "########0.0000")
            ElseIf Mytable328.Fields("decimalupto").Value = 3 Then
                RG_DecimalUpto = Format(value_Fld, "########0.000")
            ElseIf Mytable328.Fields("decimalupto").Value = 5 Then
                RG_DecimalUpto = Format(value_Fld, "########0.00000")
            ElseIf Mytable328.Fields("decimalupto").Value = 6 Then
                RG_DecimalUpto = Format(value_Fld, "########0.000000")
            Else
                RG_DecimalUpto = Format(value_Fld, "########0.00")
            End If
        End If
        Exit Function
    End Function
    ''' <summary>
    ''' Uses the same formatting as RG_DecimalUpto, but D supplies the decimal count, so no table is
    ''' read. For example, 7 with D = 5 gives "7.00000", and D = 0 falls back to two decimals,
    ''' giving "7.00".
    ''' </summary>
    Public Function RG_DecimalUpto_NEW(ByRef value_Fld As Object, ByRef D As Short)

        On Error Resume Next
        If Val(value_Fld) > 0 Then
            If D = 4 Then
                RG_DecimalUpto_NEW = Format(value_Fld, "########0.0000")
            ElseIf D = 3 Then
                RG_DecimalUpto_NEW = Format(value_Fld, "########0.000")
            ElseIf D = 5 Then
                RG_DecimalUpto_NEW = Format(value_Fld, "########0.00000")
            ElseIf D = 6 Then
                RG_DecimalUpto_NEW = Format(value_Fld, "########0.000000")
            Else
                RG_DecimalUpto_NEW = Format(value_Fld, "########0.00")
            End If
        End If
        Exit Function
    End Function
    ''' <summary>
    ''' Rebuilds temp1 with one row for each distinct product, batch and invoice in saledetail for
    ''' the invoices in inv, holding that batch's maker and supplier details, and returns a detail
    ''' query that joins saledetail to those rows. inv must already be a quoted comma list such as
    ''' '1','2', because it goes straight inside IN. The returned query also reads temp4, which this
    ''' function does not fill.
    ''' </summary>
    Public Function RG_ReturnMfgByQuery(ByRef inv, ByRef constring)
        Dim strTransferInQuery As String = String.Empty
        Dim stringSELECT As Object

        On Error GoTo L1
        Dim strMufactureBy, strSupplier, strAddress1, strfaxno, stremail, strcstno, strbstno, strtransport, strbankname, strphone1, strphone3, strcontactperson As Object
        Dim strQuery As String
        Dim prodNo As Object
        Dim prodBatch As Object

        Dim MyConn As New Connection
        Dim myCmd11 As String
        MyConn.Open(constring)
        ' temp1 is emptied first so rows from an earlier call cannot match the join in the
        ' returned query.
        myCmd11 = "delete from temp1"
        MyConn.Execute(myCmd11)

        Dim myTable As New Recordset
        ' A static cursor with optimistic locking allows rows to be added through AddNew and
        ' Update.
        myTable.Open("select * from temp1", MyConn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic)
        Dim myTable1 As New Recordset
        Dim myTable2 As New Recordset
        myTable2.Open("select distinct pno1,batchno,invno from saledetail where invno in (" & inv & ") ", MyConn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        Do Until myTable2.EOF
            myTable.AddNew()
            prodNo = myTable2.Fields("pno1").Value
            prodBatch = myTable2.Fields("batchno").Value
            myTable.Fields("dinteger1").Value = prodNo
            ' Every field is reset to an empty string for each row, so a batch with no purchase or
            ' transfer-in record gets blanks instead of the previous batch's supplier.
            strMufactureBy = ""
            strSupplier = ""
            strAddress1 = ""
            strQuery = ""
            strfaxno = ""
            stremail = ""
            strcstno = ""
            strbstno = ""
            strtransport = ""
            strbankname = ""
            strphone1 = ""
            strphone3 = ""
            strcontactperson = ""

            ' Quotes in the batch number are doubled. The product number is numeric and goes in
            ' unquoted. The purchase and transfer-in queries share one column list so they can be
            ' combined by UNION.
            strQuery = "select top 1 purchasedetail.mfgby,purchase.sdate,party.pname, party.address1, party.faxno, party.email, party.cstno, party.bstno, party.transport, party.bname, party.phone1, party.phone3, party.contactperson FROM (purchasedetail INNER JOIN purchase ON purchasedetail.sno = purchase.sno) LEFT JOIN party ON purchase.pcode = party.pcode where pno1 = " & LTrim(Str(prodNo)) & " and batchno='" & LTrim(Replace(prodBatch, "'", "''")) & "' "
            strTransferInQuery = "select top 1 transferindetail.mfgby,transferin.sdate,party.pname, party.address1, party.faxno, party.email, party.cstno, party.bstno, party.transport, party.bname, party.phone1, party.phone3, party.contactperson FROM (transferindetail INNER JOIN transferin ON transferindetail.sno = transferin.sno) LEFT JOIN party ON transferin.pcode = party.pcode where pno1 = " & LTrim(Str(prodNo)) & " and batchno='" & LTrim(Replace(prodBatch, "'", "''")) & "' "

            ' The combined rows are sorted by sdate with the newest first, so the first row is the
            ' later-dated candidate. For example, an older purchase and a newer transfer-in yield
            ' the transfer-in's supplier.
            strQuery = strQuery & " UNION " & strTransferInQuery & " ORDER BY sdate desc"
            If myTable1.State = 1 Then myTable1.Close()
            myTable1.Open(strQuery, MyConn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            If myTable1.RecordCount > 0 Then
                myTable1.MoveFirst()
                Do Until myTable1.EOF
                    strMufactureBy = myTable1.Fields("mfgby").Value
                    strSupplier = myTable1.Fields("pname").Value
                    strAddress1 = myTable1.Fields("address1").Value
                    strfaxno = myTable1.Fields("faxno").Value
                    stremail = myTable1.Fields("email").Value
                    strcstno = myTable1.Fields("cstno").Value
                    strbstno = myTable1.Fields("bstno").Value
                    strtransport = myTable1.Fields("transport").Value
                    strbankname = myTable1.Fields("bname").Value
                    strphone1 = myTable1.Fields("phone1").Value
                    strphone3 = myTable1.Fields("phone3").Value
                    strcontactperson = myTable1.Fields("contactperson").Value
                    ' Only the first row is read, and the loop exits right after it.
                    Exit Do
                Loop
            End If


            myTable.Fields("dstring").Value = strMufactureBy
            myTable.Fields("dstring1").Value = myTable2.Fields("invno").Value
            myTable.Fields("dstring2").Value = strSupplier
            myTable.Fields("dstring3").Value = strAddress1
            myTable.Fields("dstring4").Value = strfaxno
            myTable.Fields("dstring5").Value = stremail
            myTable.Fields("dstring6").Value = strcstno
            myTable.Fields("dstring7").Value = strbstno
            myTable.Fields("dstring8").Value = strtransport
            myTable.Fields("dstring9").Value = strbankname
            myTable.Fields("dstring10").Value = strphone1
            myTable.Fields("dstring11").Value = strphone3
            myTable.Fields("dstring12").Value = strcontactperson
            ' dinteger1, dstring1 and dstring13 are the keys the returned query matches against
            ' saledetail's pno1, invno and batchno.
            myTable.Fields("dstring13").Value = prodBatch
            myTable.Update()
            myTable2.MoveNext()

        Loop

        stringSELECT = "saledetail"
        ' Only rows whose tax plan has orderby 1 or no tax plan are kept. Rows come back ordered
        ' by recpos, which is also the column matched to temp4.double3.
        RG_ReturnMfgByQuery = "SELECT " & stringSELECT & ".*, taxplan.percent AS Taxpercent, taxplan.printname AS TaxPrintname, party.pname AS Taxaccountname, party_1.pname AS Postingaccountname,temp1.dstring as MfgBy ,temp1.dstring2 as Supplier " & _
                            ",temp1.dstring3 as Address1,temp1.dstring4 as Fax,temp1.dstring5 as Email,temp1.dstring6 as TinCst,temp1.dstring7 as TinVat,temp1.dstring8 as Transport " & _
                            ",temp1.dstring9 as Bank,temp1.dstring10 as Phone1,temp1.dstring11 as Phone3,temp1.dstring12 as ContactPerson, temp4.string1, temp4.string2, temp4.string3, temp4.double1 ,temp4.string5 ,temp4.string6 " &
                            "FROM ((((" & stringSELECT & " LEFT JOIN taxplan ON " & stringSELECT & ".taxper = taxplan.taxname) LEFT JOIN party ON taxplan.account = party.pcode) LEFT JOIN party AS party_1 ON taxplan.taxplanaccount = party_1.pcode)  LEFT JOIN temp1 ON (saledetail.batchno = temp1.dstring13) AND (saledetail.invno = temp1.dstring1) AND (saledetail.pno1 = temp1.dinteger1)) LEFT JOIN temp4 ON (saledetail.invno = temp4.InvNo) AND (saledetail.pno1 = temp4.double2) AND (saledetail.batchno = temp4.string4) and (saledetail.RecPos = temp4.double3) " & _
                            "Where " & stringSELECT & ".invno IN (" & inv & ") And IIF(taxplan.orderby IS NOT NULL,taxplan.orderby,1) = (1) order by recpos"
' Both the normal path and the error path reach this cleanup. Each object is closed only if it is
' open, and Resume Next keeps one failing Close from skipping the rest.
L2:
        On Error Resume Next
        If myTable2.State = 1 Then myTable2.Close()
        If myTable1.State = 1 Then myTable1.Close()
        If myTable.State = 1 Then myTable.Close()
        If MyConn.State = 1 Then MyConn.Close()
        Exit Function
L1:
        ' After logging, if the saledetail recordset never opened, control jumps to cleanup and
        ' Nothing is returned. Otherwise execution resumes after the failing statement, so the
        ' loop and the returned query still go ahead.
        LogErrorjk("RG_ReturnMfgByQuery", Err.Number, ErrorToString(), Erl)
        If myTable2 Is Nothing OrElse myTable2.State <> 1 Then Resume L2
        Resume Next
    End Function
End Module
