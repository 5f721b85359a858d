' Formats product values for invoice printing and describes quantities as pack and unit text. The
' excise function appends one entry to the parallel Tab2 column and Tval2 text arrays when the
' shared Mytable901 settings enable excise, and advances pt2 to that entry. RetPackVal splits a
' decimal quantity into whole units and sub-units. RetPackUnit reads product and unit headings
' from the database and describes a quantity in cases, either from a dash-separated packing string
' or by dividing by the pack size.
Imports Microsoft.VisualBasic.Compatibility

Partial Module pmsModDos2

    ''' <summary>
    ''' The return value is set to 0 at the end whatever happens. Callers get the result through the
    ''' ByRef arrays and pt2.
    ''' </summary>
    Public Function rkInvoice4444ProductAdd(ByRef TempSaledetail As Object, ByRef Tab2() As Short, ByRef Tval2() As String, ByRef pt2 As Object, ByRef FldName As Object, Optional ByRef FLD1 As Object = "") As Object
        ' Errors are skipped, so a failed field read does not stop the remaining lines from
        ' running.
        On Error Resume Next

        Dim Ed, rv2 As Object
        Dim Cent As New VB6.FixedLengthString(7)
        Dim Rate As New VB6.FixedLengthString(10)
        Dim Amt As New VB6.FixedLengthString(9)
        Dim DiscA As New VB6.FixedLengthString(8)
        Dim DiscP As New VB6.FixedLengthString(6)
        Dim ExAmt As New VB6.FixedLengthString(5)
        Dim Adiscp As New VB6.FixedLengthString(11)
        Dim Adisca As New VB6.FixedLengthString(11)
        Dim SchSP As New VB6.FixedLengthString(12)
        Dim SchPP As New VB6.FixedLengthString(13)
        Dim DednVal As New VB6.FixedLengthString(14)
        Dim DednPer As New VB6.FixedLengthString(15)
        Dim SchDedValue As New VB6.FixedLengthString(16)

        rv2 = 0

        Dim Mytable81, mytable791, MTable71, SSR4242, mytable205 As New ADODB.Recordset

        ' Only the "EXCISE" field name is handled. Any other name leaves the arrays and pt2
        ' unchanged.
        Select Case UCase(FldName)

            Case "EXCISE"
                'CHECK EXCISE REQ
                rv2 = 0
                rv2 = TempSaledetail.Fields("excise").Value
                'Check Excise exists
                If Mytable901.Fields("excise").Value = True Then
                    ExAmt.Value = " "
                    DiscP.Value = " "
                    Amt.Value = " "
                    Cent.Value = " "
                    ' pt2 is incremented before writing, so afterwards it points at the slot just
                    ' filled.
                    pt2 = pt2 + 1
                    Tab2(pt2) = Mytable901.Fields("excisecol").Value
                    ' The print size picks the fixed width: up to 5 gives 5 characters, 6 gives 6,
                    ' 7 gives 7, and anything else gives 9. RSet right-aligns the formatted value
                    ' in that width. For example, 12.5 at size 7 becomes "  12.50".
                    If Mytable901.Fields("exciseprintsize").Value <= 5 Then
                        ExAmt.Value = LTrim(RTrim(rv2))
                        ExAmt.Value = RSet(Format(ExAmt.Value, "#0.00"), Len(ExAmt.Value))
                        Tval2(pt2) = ExAmt.Value
                    ElseIf Mytable901.Fields("exciseprintsize").Value = 6 Then
                        DiscP.Value = rv2
                        DiscP.Value = RSet(Format(DiscP.Value, "##0.00"), Len(DiscP.Value))
                        Tval2(pt2) = DiscP.Value
                    ElseIf Mytable901.Fields("exciseprintsize").Value = 7 Then
                        Cent.Value = rv2
                        Cent.Value = RSet(Format(Cent.Value, "###0.00"), Len(Cent.Value))
                        Tval2(pt2) = Cent.Value
                    Else
                        Amt.Value = rv2
                        Amt.Value = RSet(Format(Amt.Value, "######0.00"), Len(Amt.Value))
                        Tval2(pt2) = Amt.Value
                    End If
                End If

        End Select

        rkInvoice4444ProductAdd = 0

    End Function

    ''' <summary>
    ''' The quantity is split at its decimal point. The fraction is scaled to sub-units and appended
    ''' with sHead2. For example, 2.25 yields "2" &amp; sHead1 &amp; " 250" &amp; sHead2.
    ''' </summary>
    Function RetPackVal(ByRef Qty1 As Double, ByRef Free1 As Double, ByRef sHead1 As String, ByRef sHead2 As String) As Object

        Dim val1, val2, xQty As Object
        val1 = 0
        xQty = CDbl(Qty1)
        val1 = InStr(xQty, ".")
        If val1 > 0 Then
            val2 = Mid(xQty, 1, val1 - 1)
            xQty = Mid(xQty, val1 + 1)
            xQty = "." & xQty
            Dim t2 As String
            ' xQty is now "." followed by digits, so it compares numerically. ".25" is 0.25, which
            ' is below 1, giving t2 = 250.
            If xQty < 1 Then
                t2 = xQty * 1000
            ElseIf Mid(xQty, 1, 2) = "00" Then
                t2 = xQty * 1
            ElseIf Mid(xQty, 1, 1) = "0" Then
                t2 = xQty * 10
            Else
                t2 = xQty * 100
            End If

            ' When the whole part is zero, only the sub-unit text is returned. For example, 0.5
            ' gives "500" & sHead2.
            If Val(val2) = 0 Then
                RetPackVal = t2 & sHead2
            Else
                RetPackVal = val2 & "" & sHead1 & " " & t2 & "" & sHead2
            End If
            ' A nonzero free quantity is appended after "+".
            If Free1 <> 0 Then
                RetPackVal = RetPackVal & "+" & Free1
            End If
        Else
            ' A quantity with no decimal point keeps whole units only. For example, 3 with 1 free
            ' gives "3" & sHead1 & "+1".
            If Free1 = 0 Then
                RetPackVal = xQty & sHead1
            Else
                RetPackVal = xQty & sHead1 & "+" & Free1
            End If
        End If

    End Function


    Function RetPackUnit(ByVal ppno As Integer, ByVal P_PACKING As String, ByVal unx As String, ByVal T1Qty As Double, ByVal Pkss As Double, ByVal sdetail As ADODB.Recordset) As Object
        On Error Resume Next

        Dim stx As String
        Dim rcnt As Short = 0
        Dim HRec As New ADODB.Recordset
        Dim ts1, ts2, ts3 As Object
        Dim f1, f3, f2, f4, f5 As Object
        Dim ftr, packing1, noofcase1, subhead5 As Object
        'GET PACKING DETAILS

        stx = "Select * From Product Where Pno1=" & ppno
        ' Case count, packing and dpack come from the product row. If no row exists, they stay
        ' empty and the headings below show empty brackets.
        HRec.Open(stx, GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        rcnt = HRec.RecordCount
        If rcnt > 0 Then
            noofcase1 = HRec.Fields("noofcase").Value
            packing1 = HRec.Fields("packing").Value
            subhead5 = HRec.Fields("dpack").Value
        End If
        HRec.Close()

        Dim Mtable25 As New ADODB.Recordset()
        stx = "Select * From [unit] Where unitname='" & Replace(unx, "'", "''") & "'"
        Mtable25.Open(stx, GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        rcnt = Mtable25.RecordCount
        If rcnt > 0 Then
            ' Each unit heading gets the product's matching figure in brackets, such as subhead3
            ' followed by "(12)".
            ts3 = Mtable25.Fields("subhead3").Value & "(" & noofcase1 & ")"
            ts2 = Mtable25.Fields("subhead4").Value & "(" & packing1 & ")"
            ts1 = Mtable25.Fields("subhead5").Value & "(" & subhead5 & ")"
        End If
        Mtable25.Close()

        ' The packing text is split on two dashes. For example, "2-0-5" gives f2 "2", f4 "0" and
        ' f5 "5". Without a second dash, f4 and f5 stay empty.
        ftr = P_PACKING
        f1 = InStr(1, ftr, "-")
        If f1 > 0 Then
            f2 = Mid(ftr, 1, f1 - 1)
            f3 = InStr(f1 + 1, ftr, "-")
            If f3 > 0 Then
                f4 = Mid(ftr, f1 + 1, f3 - (f1 + 1))
                f5 = Mid(ftr, f3 + 1, Len(ftr) - f3)
            End If
        End If

        Dim xtt As String = ""
        ' The first part with a nonzero value wins, so "2-0-5" produces "2 " & ts3.
        If Val(f2) > 0 Then
            xtt = f2 & " " & ts3
        ElseIf Val(f4) > 0 Then
            xtt = f4 & " " & ts2
        ElseIf Val(f5) > 0 Then
            xtt = f5 & " " & ts1
        End If

        ' With no usable packing text, the quantity is divided by the pack size. For example, 30
        ' with Pkss 12 gives "2-6 " & ts3, while 24 gives "2 " & ts3.
        If xtt = "" Then
            If T1Qty / Pkss = Int(T1Qty / Pkss) Then
                xtt = LTrim(RTrim(Str(CDbl(Format((T1Qty / Pkss), "########0"))))) & " " & ts3
            Else
                Dim fx1 As Object
                Dim fx2 As Object

                fx1 = Int(T1Qty / Pkss)
                fx2 = T1Qty Mod Pkss
                xtt = fx1 & "-" & fx2 & " " & ts3
            End If
        End If
        RetPackUnit = xtt
    End Function

End Module
