' Builds the printable totals for one invoice. Each function reads invno from the header recordset
' it is passed and queries replaceoutdetail, transferoutdetail or saledetail over
' GlobalConnection. The item-total functions add up a value per row, then format the sum with two
' decimals and right-justify it in a 10-character field. The group and company functions first
' find the groups or parties that appear on the invoice, then run one sum query for each and join
' the results into a single line of "  name : amount" pieces. Every function uses On Error Resume
' Next, so a failure gives an empty or partial result instead of an exception.
Option Strict Off
Option Explicit On


Imports ADODB
Imports Microsoft.VisualBasic.Compatibility.VB6
Partial Module PmsModDos1
    ''' <summary>
    ''' Adds mrp × freequantity over the replaceoutdetail rows of the invoice. For example, rows
    ''' (mrp 12.5, free 2) and (mrp 4, free 3) give 25 + 12 = 37, returned as "     37.00".
    ''' </summary>
    Function ReplaceOutPrintMrpTotalFree(ByRef MyTempSale As ADODB.Recordset)
        On Error Resume Next
        Dim MyTempSales As New ADODB.Recordset
        ' The fixed-length holder is 10 characters wide, so Len(tmptotal.Value) below is always
        ' 10.
        Dim tmptotal As New FixedLengthString(10)
        Dim invno As Object
        invno = MyTempSale.Fields("invno").Value
        ' invno goes into the SQL unquoted, so it is compared as a number. Str puts a leading
        ' space before positive numbers, and LTrim removes it.
        MyTempSales.Open("select replaceoutdetail.* from replaceoutdetail where invno =" & LTrim(Str(invno)) & " order by autoinc", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        Dim tamount As Double
        tamount = 0
        ' State 1 means the recordset is open. With a static cursor, RecordCount is exact, so an
        ' invoice with no rows skips the loop and the total stays 0.
        If MyTempSales.State = 1 AndAlso MyTempSales.RecordCount > 0 Then
            MyTempSales.MoveFirst()
            Do Until MyTempSales.EOF
                ' If the product for a row raises an error, Resume Next skips this addition, so
                ' that row adds nothing to the total.
                tamount = tamount + MyTempSales.Fields("mrp").Value * MyTempSales.Fields("freequantity").Value
                MyTempSales.MoveNext()
            Loop
        End If
        ' "######0.00" always keeps at least one integer digit and two decimals. A total of 0
        ' becomes "0.00", which RSet pads to "      0.00".
        tmptotal.Value = RSet(Format(tamount, "######0.00"), Len(tmptotal.Value))
        MyTempSales.Close()
        ReplaceOutPrintMrpTotalFree = tmptotal.Value
    End Function
    ''' <summary>
    ''' Adds mrp × freequantity over the transferoutdetail rows of the invoice. Here invno is
    ''' matched as a quoted text value.
    ''' </summary>
    Function ToutPrintMrpTotalFree(ByRef MyTempSale As ADODB.Recordset)
        On Error Resume Next
        Dim MyTempSales As New ADODB.Recordset
        Dim tmptotal As New FixedLengthString(10)
        Dim invno As Object
        invno = MyTempSale.Fields("invno").Value
        ' Replace doubles any apostrophe in invno so that it stays inside the SQL string literal.
        MyTempSales.Open("select transferoutdetail.* from transferoutdetail where invno ='" & Replace(LTrim(invno), "'", "''") & "' order by recpos", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        Dim tamount As Double
        tamount = 0
        If MyTempSales.RecordCount > 0 Then
            MyTempSales.MoveFirst()
            Do Until MyTempSales.EOF
                tamount = tamount + MyTempSales.Fields("mrp").Value * MyTempSales.Fields("freequantity").Value
                MyTempSales.MoveNext()
            Loop
        End If

        tmptotal.Value = RSet(Format(tamount, "######0.00"), Len(tmptotal.Value))
        MyTempSales.Close()
        ToutPrintMrpTotalFree = tmptotal.Value
    End Function
    ''' <summary>
    ''' Adds mrp × quantity over the transferoutdetail rows, leaving out free goods. For example,
    ''' mrp 10 with quantity 5 gives 50.00.
    ''' </summary>
    Function ToutPrintMrpTotal(ByRef MyTempSale As ADODB.Recordset)
        On Error Resume Next
        Dim MyTempSales As New ADODB.Recordset
        Dim tmptotal As New FixedLengthString(10)

        Dim tamount As Double
        tamount = 0
        Dim invno As Object
        invno = MyTempSale.Fields("invno").Value
        MyTempSales.Open("select transferoutdetail.* from transferoutdetail where invno ='" & Replace(LTrim(invno), "'", "''") & "' order by recpos", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If MyTempSales.RecordCount > 0 Then
            MyTempSales.MoveFirst()
            Do Until MyTempSales.EOF
                tamount = tamount + MyTempSales.Fields("mrp").Value * MyTempSales.Fields("quantity").Value
                MyTempSales.MoveNext()
            Loop
        End If

        tmptotal.Value = RSet(Format(tamount, "######0.00"), Len(tmptotal.Value))
        MyTempSales.Close()
        ToutPrintMrpTotal = tmptotal.Value
    End Function
    ''' <summary>
    ''' Adds mrp × (quantity + freequantity) for each transferoutdetail row. For example, mrp 10,
    ''' quantity 5 and free 1 give 60.00, which is the sum of the paid-only and free-only totals
    ''' above.
    ''' </summary>
    Function ToutPrintMrpTotalWithFree(ByRef MyTempSale As ADODB.Recordset)
        On Error Resume Next
        Dim MyTempSales As New ADODB.Recordset
        Dim tmptotal As New FixedLengthString(10)
        Dim invno As Object
        invno = MyTempSale.Fields("invno").Value
        MyTempSales.Open("select transferoutdetail.* from transferoutdetail where invno ='" & Replace(LTrim(invno), "'", "''") & "' order by recpos", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        Dim tamount As Double
        tamount = 0
        If MyTempSales.RecordCount > 0 Then
            MyTempSales.MoveFirst()
            Do Until MyTempSales.EOF
                tamount = tamount + MyTempSales.Fields("mrp").Value * (MyTempSales.Fields("quantity").Value + MyTempSales.Fields("freequantity").Value)
                MyTempSales.MoveNext()
            Loop
        End If
        tmptotal.Value = RSet(Format(tamount, "######0.00"), Len(tmptotal.Value))
        Dim TMPTOTALAMT As String
        TMPTOTALAMT = tmptotal.Value
        MyTempSales.Close()
        ToutPrintMrpTotalWithFree = TMPTOTALAMT
    End Function
    ''' <summary>
    ''' Each saledetail row adds the value that TaxCalOnAmtProduct returns for that row's rate, mrp,
    ''' quantity, freequantity, discountper and taxper. The total is then padded to 10 characters
    ''' like the other totals.
    ''' </summary>
    Function SalePrintMrpTotal(ByRef MyTempSale As ADODB.Recordset)
        On Error Resume Next
        Dim MyTempSales As New ADODB.Recordset
        Dim tmptotal As New FixedLengthString(10)
        Dim TMPTOTALAMT As String
        Dim tAMOUNT As Double
        tAMOUNT = 0
        Dim invno As Object
        invno = MyTempSale.Fields("invno").Value
        MyTempSales.Open("select saledetail.* from saledetail where invno ='" & Replace(LTrim(invno), "'", "''") & "' order by recpos", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If MyTempSales.RecordCount > 0 Then
            MyTempSales.MoveFirst()
            Do Until MyTempSales.EOF
                ' The inner parentheses pass each field value as a temporary copy, so
                ' TaxCalOnAmtProduct cannot write back into the recordset fields.
                tAMOUNT = tAMOUNT + (TaxCalOnAmtProduct((MyTempSales.Fields("rate").Value), (MyTempSales.Fields("mrp").Value), (MyTempSales.Fields("quantity").Value), (MyTempSales.Fields("freequantity").Value), (MyTempSales.Fields("discountper").Value), (MyTempSales.Fields("taxper").Value)))

                MyTempSales.MoveNext()
            Loop
        End If

        tmptotal.Value = RSet(Format(tAMOUNT, "######0.00"), Len(tmptotal.Value))
        TMPTOTALAMT = tmptotal.Value
        MyTempSales.Close()
        SalePrintMrpTotal = TMPTOTALAMT
    End Function
    ''' <summary>
    ''' Adds the same TaxCalOnAmtProduct expression per row as SalePrintMrpTotal, so for the same
    ''' invoice both functions return the same string.
    ''' </summary>
    Function SalePrintMrpTotalWithFree(ByRef MyTempSale As ADODB.Recordset)
        On Error Resume Next
        Dim MyTempSales As New ADODB.Recordset
        Dim tmptotal As New FixedLengthString(10)
        Dim invno As Object
        Dim TMPTOTALAMT As String
        Dim tamount As Double
        tamount = 0
        invno = MyTempSale.Fields("invno").Value
        MyTempSales.Open("select saledetail.* from saledetail where invno ='" & Replace(LTrim(invno), "'", "''") & "' order by recpos", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If MyTempSales.RecordCount > 0 Then
            MyTempSales.MoveFirst()
            Do Until MyTempSales.EOF
                tamount = tamount + TaxCalOnAmtProduct((MyTempSales.Fields("rate").Value), (MyTempSales.Fields("mrp").Value), (MyTempSales.Fields("quantity").Value), (MyTempSales.Fields("freequantity").Value), (MyTempSales.Fields("discountper").Value), (MyTempSales.Fields("taxper").Value))
                MyTempSales.MoveNext()
            Loop
        End If
        tmptotal.Value = RSet(Format(tamount, "######0.00"), Len(tmptotal.Value))
        TMPTOTALAMT = tmptotal.Value
        MyTempSales.Close()
        SalePrintMrpTotalWithFree = TMPTOTALAMT
    End Function
    ''' <summary>
    ''' Adds mrp × freequantity over the saledetail rows. The result is padded directly with RSet to
    ''' width 10 instead of going through a fixed-length holder.
    ''' </summary>
    Function SalePrintMrpTotalFree(ByRef MyTempSale As ADODB.Recordset)
        On Error Resume Next
        Dim MyTempSales As New ADODB.Recordset
        Dim invno As Object
        Dim TMPTOTALAMT As Object
        Dim tamount As Double
        tamount = 0
        invno = MyTempSale.Fields("invno").Value
        MyTempSales.Open("select saledetail.* from saledetail where invno ='" & Replace(LTrim(invno), "'", "''") & "' order by recpos", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If MyTempSales.RecordCount > 0 Then
            MyTempSales.MoveFirst()
            Do Until MyTempSales.EOF
                tamount = tamount + MyTempSales.Fields("mrp").Value * MyTempSales.Fields("freequantity").Value
                MyTempSales.MoveNext()
            Loop
        End If
        ' For example, mrp 8 × free 2 plus mrp 5 × free 1 gives 21, returned as "     21.00".
        TMPTOTALAMT = RSet(Format(tamount, "######0.00"), 10)
        MyTempSales.Close()
        SalePrintMrpTotalFree = TMPTOTALAMT
    End Function
    ''' <summary>
    ''' Adds rate × freequantity over the saledetail rows, which values the free goods at the row
    ''' rate instead of the mrp.
    ''' </summary>
    Function SalePrintSaleTotalFree(ByRef MyTempSale As ADODB.Recordset)
        On Error Resume Next
        Dim MyTempSales As New ADODB.Recordset
        Dim invno As Object
        Dim TMPTOTALAMT As Object
        Dim tamount As Double
        tamount = 0
        invno = MyTempSale.Fields("invno").Value
        MyTempSales.Open("select saledetail.* from saledetail where invno ='" & Replace(LTrim(invno), "'", "''") & "' order by recpos", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If MyTempSales.RecordCount > 0 Then
            MyTempSales.MoveFirst()
            Do Until MyTempSales.EOF
                tamount = tamount + MyTempSales.Fields("rate").Value * MyTempSales.Fields("freequantity").Value
                MyTempSales.MoveNext()
            Loop
        End If
        TMPTOTALAMT = RSet(Format(tamount, "######0.00"), 10)
        MyTempSales.Close()
        SalePrintSaleTotalFree = TMPTOTALAMT
    End Function
    ''' <summary>
    ''' Works in two steps. It first finds every group name used by a product on the invoice, then
    ''' sums amount - discount, without tax, for that group's saledetail rows on this invoice. For
    ''' example, TABLETS 120 and SYRUP 45.5 give "  TABLETS : 120.00  SYRUP : 45.50".
    ''' </summary>
    Function SalePrintGroupAmtWTax(ByRef MyTempSale As ADODB.Recordset)
        On Error Resume Next
        ' Both variables are String. TMPGROUPTAMT starts as Nothing, which & treats as empty. If
        ' no group adds text, the function returns Nothing.
        Dim TMPGROUPTAMT, tAMOUNT As String
        Dim MyGroup As New ADODB.Recordset
        Dim MyRecordset2 As New ADODB.Recordset
        Dim invno As Object
        invno = MyTempSale.Fields("invno").Value
        Dim tgroupname As Object
        MyGroup.Open("select groupname from group where groupname in (select product.groupname from product where pno1 in (select saledetail.pno1 from saledetail where invno ='" & Replace(LTrim(invno), "'", "''") & "'))", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If MyGroup.RecordCount > 0 Then
            MyGroup.MoveFirst()
            Do Until MyGroup.EOF
                tgroupname = MyGroup.Fields("groupname").Value
                ' The same recordset is reused for each group. It must be closed before it is
                ' opened again, because ADO raises an error when Open is called on an open
                ' recordset.
                If MyRecordset2.State = 1 Then
                    MyRecordset2.Close()
                End If
                MyRecordset2.Open("select sum(amount - discount) as tamt from saledetail where pno1 in(select product.pno1 from product where groupname ='" & Replace(LTrim(tgroupname), "'", "''") & "') and invno ='" & Replace(LTrim(invno), "'", "''") & "'", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                ' SUM over no matching rows returns NULL, so such a group adds no text. ADO
                ' matches the field name "tAmt" to the alias tamt without regard to case.
                If IsDBNull(MyRecordset2.Fields("tAmt").Value) = False Then
                    tAMOUNT = Format(MyRecordset2.Fields("tAmt").Value, "########0.00")
                    ' Mid keeps only the first 8 characters of the name, so "INJECTIONS" prints as
                    ' "INJECTIO".
                    TMPGROUPTAMT = TMPGROUPTAMT & "  " & Mid(MyGroup.Fields("groupname").Value, 1, 8) & " : " & tAMOUNT
                End If

                MyGroup.MoveNext()
            Loop
        End If
        ' If no group was found, MyRecordset2 was never opened. Closing it then raises an error,
        ' which Resume Next passes over.
        MyRecordset2.Close()
        MyGroup.Close()
        SalePrintGroupAmtWTax = TMPGROUPTAMT
    End Function
    ''' <summary>
    ''' Same two-step scheme, but it groups by the party whose pcode equals product.company and
    ''' labels each piece with the first 8 characters of prefby. It sums amount - discount, without
    ''' tax.
    ''' </summary>
    Function SalePrintCompAmtWTax(ByRef MyTempSale As ADODB.Recordset)
        On Error Resume Next
        Dim TMPGROUPTAMT, tAMOUNT As String
        Dim MyGroup As New ADODB.Recordset
        Dim MyRecordset2 As New ADODB.Recordset
        Dim invno As Object
        invno = MyTempSale.Fields("invno").Value
        Dim tgroupname As Object
        MyGroup.Open("select party.pcode,party.pname,party.prefby from party where pcode in (select product.company from product where pno1 in (select saledetail.pno1 from saledetail where invno ='" & Replace(LTrim(invno), "'", "''") & "'))", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If MyGroup.RecordCount > 0 Then
            MyGroup.MoveFirst()
            Do Until MyGroup.EOF
                tgroupname = MyGroup.Fields("pcode").Value
                If MyRecordset2.State = 1 Then
                    MyRecordset2.Close()
                End If
                ' pcode is inserted unquoted through Str and LTrim, so company is compared as a
                ' number.
                MyRecordset2.Open("select sum(amount - discount) as tamt from saledetail where pno1 in(select product.pno1 from product where company = " & LTrim(Str(tgroupname)) & ") and invno ='" & Replace(LTrim(invno), "'", "''") & "'", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                If IsDBNull(MyRecordset2.Fields("tAmt").Value) = False Then
                    tAMOUNT = Format(MyRecordset2.Fields("tAmt").Value, "########0.00")
                    TMPGROUPTAMT = TMPGROUPTAMT & "  " & Mid(MyGroup.Fields("prefby").Value, 1, 8) & " : " & tAMOUNT
                End If

                MyGroup.MoveNext()
            Loop
        End If
        MyRecordset2.Close()
        MyGroup.Close()
        SalePrintCompAmtWTax = TMPGROUPTAMT
    End Function
    ''' <summary>
    ''' Same as SalePrintGroupAmtWTax, except that each group sum includes the tax column: amount +
    ''' tax - discount.
    ''' </summary>
    Function SalePrintGroupAmt(ByRef MyTempSale As ADODB.Recordset)
        On Error Resume Next
        Dim TMPGROUPTAMT, tAMOUNT As String
        Dim MyGroup As New ADODB.Recordset
        Dim MyRecordset2 As New ADODB.Recordset
        Dim invno As Object
        invno = MyTempSale.Fields("invno").Value
        Dim tgroupname As Object
        MyGroup.Open("select groupname from group where groupname in (select product.groupname from product where pno1 in (select saledetail.pno1 from saledetail where invno ='" & Replace(LTrim(invno), "'", "''") & "'))", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If MyGroup.RecordCount > 0 Then
            MyGroup.MoveFirst()
            Do Until MyGroup.EOF
                tgroupname = MyGroup.Fields("groupname").Value
                If MyRecordset2.State = 1 Then
                    MyRecordset2.Close()
                End If
                ' For example, one row with amount 100, tax 5 and discount 10 contributes 95.00
                ' here, against 90.00 in SalePrintGroupAmtWTax.
                MyRecordset2.Open("select sum(amount+tax - discount) as tamt from saledetail where pno1 in(select product.pno1 from product where groupname ='" & Replace(LTrim(tgroupname), "'", "''") & "') and invno ='" & Replace(LTrim(invno), "'", "''") & "'", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                If IsDBNull(MyRecordset2.Fields("tAmt").Value) = False Then
                    tAMOUNT = Format(MyRecordset2.Fields("tAmt").Value, "########0.00")
                    TMPGROUPTAMT = TMPGROUPTAMT & "  " & Mid(MyGroup.Fields("groupname").Value, 1, 8) & " : " & tAMOUNT
                End If

                MyGroup.MoveNext()
            Loop
        End If
        MyRecordset2.Close()
        MyGroup.Close()
        SalePrintGroupAmt = TMPGROUPTAMT
    End Function

    ''' <summary>
    ''' The company version of SalePrintGroupAmt: sums amount + tax - discount per party and labels
    ''' each piece with prefby. The ByVal parameter still refers to the caller's recordset object.
    ''' </summary>
    Function SalePrintCompAmt(ByVal MyTempSale As ADODB.Recordset)
        On Error Resume Next
        Dim TMPGROUPTAMT, tAMOUNT As String
        Dim MyGroup As New ADODB.Recordset
        Dim MyRecordset2 As New ADODB.Recordset
        Dim invno As Object
        invno = MyTempSale.Fields("invno").Value
        Dim tgroupname As Object
        MyGroup.Open("select party.pcode,party.pname,party.prefby from party where pcode in (select product.company from product where pno1 in (select saledetail.pno1 from saledetail where invno ='" & Replace(LTrim(invno), "'", "''") & "'))", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If MyGroup.RecordCount > 0 Then
            MyGroup.MoveFirst()
            Do Until MyGroup.EOF
                tgroupname = MyGroup.Fields("pcode").Value
                If MyRecordset2.State = 1 Then
                    MyRecordset2.Close()
                End If
                MyRecordset2.Open("select sum(amount+tax - discount) as tamt from saledetail where pno1 in(select product.pno1 from product where company = " & LTrim(Str(tgroupname)) & ") and invno ='" & Replace(LTrim(invno), "'", "''") & "'", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                If IsDBNull(MyRecordset2.Fields("tAmt").Value) = False Then
                    tAMOUNT = Format(MyRecordset2.Fields("tAmt").Value, "########0.00")
                    TMPGROUPTAMT = TMPGROUPTAMT & "  " & Mid(MyGroup.Fields("prefby").Value, 1, 8) & " : " & tAMOUNT
                End If

                MyGroup.MoveNext()
            Loop
        End If
        MyRecordset2.Close()
        MyGroup.Close()
        SalePrintCompAmt = TMPGROUPTAMT
    End Function
    ''' <summary>
    ''' Pads text with the same number of spaces on each side. The count is taken from the trimmed
    ''' length, but TXT is inserted as given, including any outer spaces.
    ''' </summary>
    Function AlignCentre(ByRef TXT As String, ByRef within As Short)
        On Error Resume Next
        Dim alignedtxt As String
        Dim lentxt, spaceinbegin As Object
        lentxt = Len(LTrim(RTrim(TXT)))
        ' Int rounds down, so an odd amount of slack loses one space. For example, "INVOICE" (7
        ' characters) within 20 gives 6 spaces on each side, 19 characters in all.
        spaceinbegin = Int((within - lentxt) / 2)
        ' If the trimmed text is longer than within, the count is negative and Space raises an
        ' error. Resume Next then skips this assignment, and the function returns Nothing.
        alignedtxt = Space(spaceinbegin) & TXT & Space(spaceinbegin)
        AlignCentre = alignedtxt
    End Function
End Module
