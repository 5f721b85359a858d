' Evaluates small "!"-delimited arithmetic expressions and prints invoice sub-reports to the open
' print file number 1. DstCal folds tokens left to right and sends "a:b" tokens to ParaMeterValue
' along with the caller's current sale record. The printing and totalling functions open their
' queries through OpenByValue, which binds one text key to the "?" placeholder. They then walk the
' static recordset after checking RecordCount. Those functions run under On Error Resume Next, so
' a failing statement is skipped rather than stopping the print, and they close their open
' recordsets before returning.
Option Strict Off
Option Explicit On
Imports ADODB
Imports VB = Microsoft.VisualBasic
Partial Module PmsModDos1
    ''' <summary>
    ''' Returns the result formatted with two decimals: "!5!+!3!" gives "8.00" and "!10!*2" gives
    ''' "20.00". An operand inside "!...!" is either a literal number or an "x:y" pair looked up as
    ''' ParaMeterValue("x-&gt;y", 20, MyTempSale). There is no precedence: each operator applies to
    ''' the running value and the operand that follows it.
    ''' </summary>
    Function DstCal(ByRef d1 As Object, Optional ByRef MyTempSale As ADODB.Recordset = Nothing, Optional ByRef fmtp As Short = 0) As Object
        Dim Value1 As Double
        Dim Value2 As Double
        Dim Oparator As String
        Dim Ttc As Object
        Dim TNo1 As Object
        Dim TNo2 As Object
        Dim tempNew1 As Object
        Dim tempNew2 As Object
        Dim c1 As Object
        Dim Count As Object
        Dim Sp As Object
        Dim L1 As Object
        Dim Value As Object
        Value = d1
        Count = 1
        ' Count walks the string. At a "!" it jumps past the matching closing "!", and otherwise
        ' it moves on by one character.
        Do While Count <= Len(Value)
            If Mid(Value, Count, 1) = "!" Then
                L1 = InStr(Count + 1, Value, "!")
                If L1 > 0 Then
                    Ttc = Mid(Value, Count + 1, L1 - (Count + 1))
                Else
                    ' A "!" with no closing partner yields an empty token and moves Count to the
                    ' end, which ends the loop.
                    Ttc = ""
                    L1 = Len(Value)
                End If
                If Len(Ttc) > 0 Then
                    Sp = InStr(Ttc, ":")
                    If Sp > 0 Then
                        TNo1 = Mid(Ttc, 1, Sp - 1)
                        TNo2 = Mid(Ttc, Sp + 1)
                        ' When fmtp is 1 the lookup is skipped and the token takes whatever Value2
                        ' already holds, which is 0 until a lookup has run.
                        If fmtp = 1 = True Then
                        Else
                            Value2 = ParaMeterValue(CStr(TNo1 & "->" & TNo2), 20, MyTempSale)
                        End If
                        tempNew1 = Value2
                    Else
                        tempNew1 = Ttc
                    End If
                    If Len(Oparator) > 0 Then
                        Select Case Oparator
                            Case "+"
                                Value1 = Value1 + tempNew1
                            Case "-"
                                Value1 = Value1 - tempNew1
                            Case "*"
                                Value1 = Value1 * tempNew1
                            Case "/"
                                Value1 = Value1 / tempNew1
                            Case Else
                        End Select
                        ' Clearing the accumulated loose characters here means any text typed
                        ' between operator and token is dropped once the token consumes the
                        ' operator.
                        Oparator = ""
                        tempNew2 = ""
                    Else
                        ' The first operand seeds the running value with tempNew1.
                        Value1 = tempNew1
                    End If
                End If
                Count = L1 + 1
            Else
                ' Characters outside tokens either set the pending operator, where a later one
                ' replaces an earlier one, or build a literal operand in tempNew2.
                c1 = Mid(Value, Count, 1)
                Select Case c1
                    Case "+", "-", "*", "/"
                        Oparator = c1
                    Case Else
                        tempNew2 = tempNew2 & c1
                End Select
                Count = Count + 1
            End If
        Loop
        ' Applies an operator left pending by a trailing literal, as in "!10!*2", where "2" never
        ' sits inside "!" marks.
        If Len(Oparator) > 0 And Len(tempNew2) > 0 Then
            Select Case Oparator
                Case "+"
                    Value1 = Value1 + tempNew2
                Case "-"
                    Value1 = Value1 - tempNew2
                Case "*"
                    Value1 = Value1 * tempNew2
                Case "/"
                    Value1 = Value1 / tempNew2
                Case Else
            End Select
        End If
        DstCal = Format(Value1, "#########0.00")
    End Function
    ''' <summary>
    ''' Opens Rs on GlobalConnection with a static cursor, which gives callers a usable RecordCount.
    ''' Sql needs one "?" placeholder, matched by the single parameter appended here.
    ''' </summary>
    Private Sub OpenByValue(ByVal Rs As ADODB.Recordset, ByVal Sql As String, ByVal KeyValue As Object)
        Dim Cmd As New ADODB.Command
        Dim KeyText As String
        ' A key that is Nothing or DBNull is sent as an empty string, and Math.Max keeps the
        ' declared parameter size at least 1 for that case.
        If KeyValue Is Nothing OrElse IsDBNull(KeyValue) Then
            KeyText = ""
        Else
            KeyText = CStr(KeyValue)
        End If
        Cmd.ActiveConnection = GlobalConnection
        Cmd.CommandText = Sql
        Cmd.Parameters.Append(Cmd.CreateParameter("p1", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, Math.Max(1, Len(KeyText)), KeyText))
        Rs.Open(Cmd, , CursorTypeEnum.adOpenStatic)
    End Sub
    ''' <summary>
    ''' Prints one line per product of invoice inv held in non-shop godowns, starting at column d2
    ''' of print file 1. The product name fills the left 70% of width d4 and the whole number of
    ''' cases fills the right 30%. For d4 = 80 the columns are 56 and 24 characters.
    ''' </summary>
    Function SalePrintGodownQty(ByRef d2 As Short, ByRef d3 As Short, ByRef d4 As Short, ByRef inv As String) As Object
        On Error Resume Next
        Dim Temp1 As New ADODB.Recordset
        Dim Counter1 As Object
        Dim Instring1 As Object
        Dim Instring2 As Object
        Dim TCQty As Object
        Dim cple1 As Object
        Dim cple2 As Object
        Dim Kplen1 As Short
        Dim Kplen2 As Short
        Dim NewInv As Object
        Counter1 = 0
        Kplen1 = CShort(Int(d4 / 100 * 70))
        Kplen2 = CShort(Int(d4 / 100 * 30))
        NewInv = inv
        ' Quantities include free quantity and are summed per product name. Leading spaces are
        ' trimmed from the invoice number before it is bound.
        OpenByValue(Temp1, "select product.pname, sum(quantity+freequantity) as qt from saledetail inner join product on saledetail.pno1 = product.pno1 where invno =? and godownname in (select godown.godownname from godown where shop=false) group by product.pname", LTrim(NewInv))
        Dim Temp2 As Recordset = New ADODB.Recordset
        Dim Temp3 As Recordset = New ADODB.Recordset

        If Temp1.RecordCount > 0 Then
            Temp1.MoveFirst()
            Instring1 = 0
            While Temp1.EOF = False
                ' Temp2 and Temp3 are reused for every product, so each must be closed before it
                ' is reopened.
                If Temp2.State = 1 Then Temp2.Close()
                OpenByValue(Temp2, "select unit.subhead1,unit.subhead3 from unit inner join product on unit.unitno = product.unit where unitno in (select product.unit from product where pname=?)", Temp1.Fields("pname").Value)
                If Temp2.RecordCount > 0 Then
                    Instring2 = " " & Temp2.Fields("subhead3").Value
                Else
                    Instring2 = " "
                End If
                If Temp3.State = 1 Then Temp3.Close()
                OpenByValue(Temp3, "select product.noofcase from product where pname=?", Temp1.Fields("pname").Value)
                If Temp3.RecordCount > 0 Then
                    Instring2 = " " & Temp3.Fields("subhead3").Value
                Else
                    Instring2 = " "
                End If
                TCQty = 0
                TCQty = Temp3.Fields("noofcase").Value
                cple1 = pmsModDos2.TextStyle(CStr(Temp1.Fields("pname").Value), d3, Kplen1)
                cple2 = Space(Kplen2)
                ' Cases are the integer part of the quantity divided by the product's noofcase, so
                ' 50 units at 12 per case prints "4" plus the unit text. A missing or zero
                ' noofcase leaves the case column blank.
                If IsNumeric(TCQty) AndAlso Val(TCQty) <> 0 Then cple2 = pmsModDos2.TextStyle((LTrim(RTrim(Str(Int(Temp1.Fields("qt").Value / TCQty)))) + Instring2), d3, Kplen2)
                PrintLine(1, TAB(d2), cple1 & cple2)
                Temp1.MoveNext()
            End While
        End If
        ' Each recordset is closed only when its State is 1 (open), so one whose query failed is
        ' left alone.
        If Temp1.State = 1 Then Temp1.Close()
        If Temp2.State = 1 Then Temp2.Close()
        If Temp3.State = 1 Then Temp3.Close()

    End Function
    ''' <summary>
    ''' Prints one line for each type 3 adjustment made from the current record's creditno, then
    ''' returns a single space. Each line shows the target document's number, date and total, and
    ''' the adjusted amount.
    ''' </summary>
    Function CreditAdjustmentPrint(ByRef MyTempSale As ADODB.Recordset) As Object
        On Error Resume Next
        Dim RowPos As Object
        Dim Temp1 As New ADODB.Recordset
        Dim Temp2 As New ADODB.Recordset
        Dim ttype As Object
        RowPos = 0
        OpenByValue(Temp1, "select adjustvalue.* from adjustvalue where fromno =? and type = 3", MyTempSale.Fields("creditno").Value)
        If Temp1.RecordCount > 0 Then
            Temp1.MoveFirst()
            While Temp1.EOF = False
                ttype = Temp1.Fields("totype").Value
                ' Temp2 is shared by every adjustment row and must be closed before the next
                ' lookup reopens it.
                If Temp2.State = 1 Then Temp2.Close()
                ' totype picks the table holding the target: sale and transferout are read by
                ' invno, and openingbalance by no1 with its date and dramount. Any other totype
                ' prints nothing for that row.
                If ttype = "Distribution" Then
                    OpenByValue(Temp2, "select gross,invdate from sale where invno=?", Temp1.Fields("tono").Value)
                    RowPos = RowPos + 1

                    Print(1, VB.TAB(1), Chr(15))
                    PrintLine(1, "[#]Inv. No.:" & Trim(Temp1.Fields("tono").Value) & "  Dt.:" & Format(Temp2.Fields("invdate").Value, "dd/MM/yy") & " Total:" & Format(Trim(Temp2.Fields("gross").Value), "########0.00") & " Adj. Amt.:" & Format(Trim(Temp1.Fields("amount").Value), "#######0.00"))
                ElseIf ttype = "TransferOut" Then
                    OpenByValue(Temp2, "select gross,invdate from transferout where invno=?", Temp1.Fields("tono").Value)
                    RowPos = RowPos + 1
                    Print(1, VB.TAB(1), Chr(15))
                    PrintLine(1, "[#]Inv. No.:" & Trim(Temp1.Fields("tono").Value) & "  Dt.:" & Format(Temp2.Fields("invdate").Value, "dd/MM/yy") & " Total:" & Format(Trim(Temp2.Fields("gross").Value), "########0.00") & " Adj. Amt.:" & Format(Trim(Temp1.Fields("amount").Value), "#######0.00"))
                ElseIf ttype = "Opening" Then
                    OpenByValue(Temp2, "select date,dramount from openingbalance where no1=?", Temp1.Fields("tono").Value)
                    RowPos = RowPos + 1
                    Print(1, VB.TAB(1), Chr(15))
                    PrintLine(1, "[#]Inv. No.:" & Trim(Temp1.Fields("tono").Value) & "  Dt.:" & Format(Temp2.Fields("date").Value, "dd/MM/yy") & " Total:" & Format(Trim(Temp2.Fields("dramount").Value), "########0.00") & " Adj. Amt.:" & Format(Trim(Temp1.Fields("amount").Value), "#######0.00"))
                End If
                Temp1.MoveNext()
            End While
        End If
        If Temp1.State = 1 Then Temp1.Close()
        If Temp2.State = 1 Then Temp2.Close()
        CreditAdjustmentPrint = " "
    End Function
    ''' <summary>
    ''' Returns the replacement value of the current invoice as rate times repqty, summed over its
    ''' saledetail rows and formatted with two decimals. Rows of 10 × 3 and 2.5 × 4 give "40.00",
    ''' and an invoice with no rows gives "0.00".
    ''' </summary>
    Function SaleRplTotal(ByRef MyTempSale As ADODB.Recordset) As Object
        On Error Resume Next
        Dim E As Object
        Dim F As Object
        Dim Total As Double
        Dim Rsdq As New ADODB.Recordset
        Dim SaleInvNo As Object

        SaleInvNo = MyTempSale.Fields("invno").Value
        OpenByValue(Rsdq, "select saledetail.* from saledetail where invno =? order by recpos", LTrim(SaleInvNo))
        Total = 0
        If Rsdq.RecordCount > 0 Then
            Rsdq.MoveFirst()
            While Rsdq.EOF = False
                Total = Total + (Rsdq.Fields("rate").Value * Rsdq.Fields("repqty").Value)
                Rsdq.MoveNext()
            End While
        End If
        F = Format(Total, "######0.00")
        E = F
        SaleRplTotal = E
    End Function
End Module
