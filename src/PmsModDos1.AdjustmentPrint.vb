' Writes the adjustment details of one invoice to the open output file number 1, as one or more
' "[#]" lines under the invoice. Both functions read the invoice number and the two adjustment
' amounts from the current row of the passed recordset. They then look up adjustvalue rows for
' that invoice and fetch the matching credit note, opening balance or money receipt through
' GlobalConnection. The tout and sale variants are alike except for the adjustvalue type codes
' they query (31/32 versus 1/11). The sale variant also prints an opening-balance line only when
' that balance row exists.
Imports ADODB
Imports System.Data.SqlClient
Imports AlneLor.asModSaleInvoicePrint
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Partial Module PmsModDos1
    ''' <summary>
    ''' Reads only the current row of MyTempSale and never moves it. Each lookup result goes to file
    ''' 1, so the caller must have opened that file first.
    ''' </summary>
    Public Function ToutAdjustmentPrint(ByRef MyTempSale As ADODB.Recordset)
        ' Any failing statement is skipped and execution continues, so a missing field or empty
        ' lookup does not stop the later lines or the closing of the recordsets.
        On Error Resume Next
        Dim NoRec As Object
        ' In VB.NET the As New clause applies to both names, so MyRec and MyRec1 are each a fresh
        ' Recordset.
        Dim MyRec, MyRec1 As New Recordset
        NoRec = 0
        ' Credit-side adjustments are listed only when the invoice's adjustment amount is nonzero.
        If MyTempSale.Fields("adjustment").Value <> 0 Then
            ' Single quotes are doubled so the invoice number stays inside the SQL string literal,
            ' and & "" turns a Null into an empty string. A static cursor is used so RecordCount
            ' gives a real count.
            MyRec1.Open("select adjustvalue.* from adjustvalue where fromno ='" & Replace(MyTempSale.Fields("invno").Value & "", "'", "''") & "' and type = 31", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            If MyRec1.RecordCount > 0 Then
                MyRec1.MoveFirst()
                While Not MyRec1.EOF
            ' Rows targeting a credit note are resolved against the credit table; every other
            ' target type is looked up as an opening balance by no1.
            If MyRec1.Fields("totype").Value = "CreditNote" Then
                ' MyRec is reused for each row, and an open ADO Recordset cannot be opened again,
                ' so it is closed first when State is open (1).
                If MyRec.State = 1 Then MyRec.Close()
                MyRec.Open("select * from credit where creditno='" & Replace(MyRec1.Fields("tono").Value & "", "'", "''") & "'", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                NoRec = NoRec + 1
                ' Writes Chr(15) at column 1 before each adjustment line.
                Print(1, TAB(1), Chr(15))
                ' Amounts use two fixed decimals, so an adjusted amount of 120.5 prints as
                ' "Adj.Amt.:120.50" and zero prints as "0.00".
                PrintLine(1, "[#]C.Note No.:" & Trim(MyRec1.Fields("tono").Value) & " Dt.:" & Format(MyRec.Fields("creditdate").Value, "dd/MM/yy") & " Total:" & Format(Trim(MyRec.Fields("gross").Value), "########0.00") & " Adj.Amt.:" & Format(Trim(MyRec1.Fields("amount").Value), "#######0.00"))
            Else
                If MyRec.State = 1 Then MyRec.Close()
                MyRec.Open("select date,cramount from openingbalance where no1='" & Replace(MyRec1.Fields("tono").Value & "", "'", "''") & "'", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                NoRec = NoRec + 1
                Print(1, TAB(1), Chr(15))
                PrintLine(1, "[#]Op.C/N No.:" & Trim(MyRec1.Fields("tono").Value) & " Dt.:" & Format(MyRec.Fields("date").Value, "dd/MM/yy") & " Total:" & Format(Trim(MyRec.Fields("cramount").Value), "########0.00") & " Adj.Amt.:" & Format(Trim(MyRec1.Fields("amount").Value), "#######0.00"))
            End If
                    MyRec1.MoveNext()
                End While
            End If
        End If
        ' Receipt-side adjustments come from padjustment and are matched to money receipts through
        ' type 32.
        If MyTempSale.Fields("padjustment").Value <> 0 Then
            ' The first block may have left MyRec1 open, and Open would otherwise fail on it.
            If MyRec1.State = 1 Then MyRec1.Close()
            MyRec1.Open("select adjustvalue.* from adjustvalue where fromno ='" & Replace(MyTempSale.Fields("invno").Value & "", "'", "''") & "' and type = 32", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            If MyRec1.RecordCount > 0 Then
                MyRec1.MoveFirst()
                While Not MyRec1.EOF
                    If MyRec.State = 1 Then MyRec.Close()
                    ' Only credit ('Cr') entries of the receipt are read, and the receipt number
                    ' is trimmed on both sides before quoting.
                    MyRec.Open("select moneydetail.* from moneydetail where mno ='" & Replace(LTrim(RTrim(MyRec1.Fields("tono").Value)), "'", "''") & "' and acctype ='Cr'", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                    If MyRec.RecordCount > 0 Then
                        MyRec.MoveFirst()
                        ' One line is printed per matching moneydetail row, so a receipt with two
                        ' credit entries yields two lines with the same adjusted amount.
                        While Not MyRec.EOF
                            Print(1, TAB(1), Chr(15))
                            NoRec = NoRec + 1
                            ' Written with Print rather than PrintLine, so this call adds no line
                            ' terminator of its own.
                            Print(1, TAB(1), "[#] M.Receipt No.:" & MyRec1.Fields("tono").Value & "  " & "Dt.:" & Format(MyRec.Fields("mdate").Value, "dd/MM/yy") & "  " & "Total :" & Format(MyRec.Fields("cramount").Value, "########0.00") & "  " & "Adj. Amount :" & Format(MyRec1.Fields("amount").Value, "#######0.00"))
                            MyRec.MoveNext()
                        End While
                    End If
                    MyRec1.MoveNext()
                End While
            End If
        End If
        ' Both recordsets are closed only if open, because the branches above may never have
        ' opened them.
        If MyRec.State = 1 Then MyRec.Close()
        If MyRec1.State = 1 Then MyRec1.Close()
        ' Always returns a single space; the real output is what was written to file 1.
        Return " "
    End Function
    ''' <summary>
    ''' Same flow as ToutAdjustmentPrint, using adjustvalue types 1 and 11 and counting printed
    ''' lines in AdjLineCount.
    ''' </summary>
    Public Function SaleAdjustmentPrint(ByRef MyTempSale As ADODB.Recordset)
        On Error Resume Next
        Dim MyRec, MyRec1 As New Recordset
        Dim NoRec, AdjLineCount As Object

        AdjLineCount = 0
        If MyTempSale.Fields("adjustment").Value <> 0 Then
            ' Type 1 selects the credit-side adjustments for this invoice.
            MyRec1.Open("select adjustvalue.* from adjustvalue where fromno ='" & Replace(MyTempSale.Fields("invno").Value & "", "'", "''") & "' and type = 1", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            If MyRec1.RecordCount > 0 Then
                MyRec1.MoveFirst()
                While Not MyRec1.EOF
                    If MyRec1.Fields("totype").Value = "CreditNote" Then
                        If MyRec.State = 1 Then MyRec.Close()
                        MyRec.Open("select * from credit where creditno='" & Replace(MyRec1.Fields("tono").Value & "", "'", "''") & "'", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                        Print(1, TAB(1), Chr(15))
                        ' AdjLineCount counts the adjustment lines written.
                        AdjLineCount = AdjLineCount + 1
                        PrintLine(1, "[#]C.Note No.:" & Trim(MyRec1.Fields("tono").Value) & " Dt.:" & Format(MyRec.Fields("creditdate").Value, "dd/MM/yy") & " Total:" & Format(Trim(MyRec.Fields("gross").Value), "########0.00") & " Adj.Amt.:" & Format(Trim(MyRec1.Fields("amount").Value), "#######0.00"))
                    Else
                        If MyRec.State = 1 Then MyRec.Close()
                        MyRec.Open("select * from openingbalance where no1='" & Replace(MyRec1.Fields("tono").Value & "", "'", "''") & "'", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                        NoRec = 0
                        ' The opening-balance line is printed only when the lookup returned at
                        ' least one row.
                        NoRec = MyRec.RecordCount
                        If NoRec > 0 Then
                            AdjLineCount = AdjLineCount + 1
                            Print(1, TAB(1), Chr(15))
                            PrintLine(1, "[#]Op.C/N No.:" & Trim(MyRec1.Fields("tono").Value) & " Dt.:" & Format(MyRec.Fields("date").Value, "dd/MM/yy") & " Total:" & Format(Trim(MyRec.Fields("cramount").Value), "########0.00") & " Adj.Amt.:" & Format(Trim(MyRec1.Fields("amount").Value), "#######0.00"))
                        End If
                    End If
                    MyRec1.MoveNext()
                End While
            End If
        End If
        If MyTempSale.Fields("padjustment").Value <> 0 Then
            If MyRec1.State = 1 Then MyRec1.Close()
            ' Type 11 selects the receipt-side adjustments that are matched against moneydetail.
            MyRec1.Open("select adjustvalue.* from adjustvalue where fromno ='" & Replace(MyTempSale.Fields("invno").Value & "", "'", "''") & "' and type = 11", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            If MyRec1.RecordCount > 0 Then
                MyRec1.MoveFirst()
                While Not MyRec1.EOF
                    If MyRec.State = 1 Then MyRec.Close()
                    MyRec.Open("select moneydetail.* from moneydetail where mno ='" & Replace(LTrim(RTrim(MyRec1.Fields("tono").Value)), "'", "''") & "' and acctype ='Cr'", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                    If MyRec.RecordCount > 0 Then
                        MyRec.MoveFirst()
                        While Not MyRec.EOF
                            Print(1, TAB(1), Chr(15))
                            AdjLineCount = AdjLineCount + 1
                            Print(1, TAB(1), "[#] M.Receipt No.:" & MyRec1.Fields("tono").Value & "  " & "Dt.:" & Format(MyRec.Fields("mdate").Value, "dd/MM/yy") & "  " & "Total :" & Format(MyRec.Fields("cramount").Value, "########0.00") & "  " & "Adj. Amount :" & Format(MyRec1.Fields("amount").Value, "#######0.00"))
                            MyRec.MoveNext()
                        End While
                    End If
                    MyRec1.MoveNext()
                End While
            End If
        End If
        If MyRec.State = 1 Then MyRec.Close()
        If MyRec1.State = 1 Then MyRec1.Close()
        ' Returns a single space, as the tout variant does.
        Return " "
    End Function
End Module
