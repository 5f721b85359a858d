Option Strict Off
Option Explicit On
Imports ADODB
Imports Microsoft.VisualBasic.Compatibility.VB6
Partial Module PmsModDos1
    ''' <summary>
    ''' Fills Tabs and tval from index PT + 1 with the product columns of the open layout
    ''' (Mytable900/Mytable901): those of ProdColumnHeaderCustom, then the distributionpara columns it
    ''' leaves out. Sorted by position; returns the last index used.
    ''' </summary>
    Function ProdColumnHeader(ByRef Tabs() As Short, ByRef tval() As String, Optional ByVal PT As Short = 0) As Object
        On Error Resume Next
        Dim i, j, k, W As Object
        Dim T(UBound(Tabs)) As Short
        Dim V(UBound(tval)) As String
        k = ProdColumnHeaderCustom(T, V, Mytable900.Fields("recordname").Value & "")
        For i = 1 To k
            PT = PT + 1
            Tabs(PT) = T(i)
            tval(PT) = V(i)
        Next
        If Mytable901.RecordCount > 0 AndAlso UCase(LTrim(RTrim(Mytable900.Fields("recordname").Value))) = UCase(LTrim(RTrim(Mytable901.Fields("recordname").Value))) Then
            ' Text columns take their caption on the left, amounts on the right, in the print size.
            For Each k In Split("Weight,MarginAmt,dispertot,TotMarginAmt,PieceQty,SGST_TAXPER,IGST_TAXPER,CGST_TAXPER,TAXABLE_AMT,SGST_TAX,IGST_TAX,CGST_TAX,CESS_TAXPER,CESS_TAX,SPECIFICCESS_PER,SPECIFICCESS_TAX,DIS3_PER,DIS4_PER,DIS3_AMT,DIS4_AMT,CaseRate,ProdComp,Composition,exptoprint,Prodgroup,SALESMAN,UnitName,PRODUCT_HSN", ",")
                If Mytable901.Fields(k).Value = True Then
                    PT = PT + 1
                    Tabs(PT) = Mytable901.Fields(pmsModDos2.Para901Name(k, "col")).Value
                    tval(PT) = LTrim(RTrim(Mytable901.Fields(pmsModDos2.Para901Name(k, "print")).Value & ""))
                    W = Val(Mytable901.Fields(pmsModDos2.Para901Name(k, "printsize")).Value & "")
                    If W < 5 Then W = 5
                    If Len(tval(PT)) < W Then tval(PT) = IIf(InStr("ProdComp,Composition,exptoprint,Prodgroup,SALESMAN,UnitName,PRODUCT_HSN", k) > 0, LSet(tval(PT), W), RSet(tval(PT), W))
                    If tval(PT) = "" Then tval(PT) = " "
                End If
            Next
        End If
        For i = 2 To PT
            For j = 1 To PT - 1
                If Tabs(j) > Tabs(j + 1) Then
                    k = Tabs(j)
                    Tabs(j) = Tabs(j + 1)
                    Tabs(j + 1) = k
                    k = tval(j)
                    tval(j) = tval(j + 1)
                    tval(j + 1) = k
                End If
            Next
        Next
        ProdColumnHeader = PT
    End Function

    ''' <summary>
    ''' Prints NoOfLines filler lines (none when 0 or less) and returns how many: blank, or with
    ''' hlinestyle 1 a "|" at each header column the last row used (Tabs/RowTabs/RowVal, HeadCount
    ''' and RowCount as the row printer has them), again at page2pos when page2 is on.
    ''' </summary>
    Function InsertSpace(ByVal NoOfLines As Object, ByRef Tabs() As Short, ByRef RowTabs() As Short, ByRef RowVal() As String, ByVal HeadCount As Object, ByVal RowCount As Object) As Object
        On Error Resume Next
        Dim L, i, j, EndPos, Shift As Object
        InsertSpace = 0
        For L = 1 To NoOfLines
            Call pmsModDos2.PrintStyle()
            If Mytable900.Fields("hline").Value = True And Mytable900.Fields("hlinestyle").Value = 1 Then
                Shift = 0
                Do
                    For i = 1 To HeadCount
                        For j = 1 To RowCount
                            If Tabs(i) = RowTabs(j) Then
                                Print(1, TAB(Shift + Tabs(i)), "|")
                                EndPos = Shift + Tabs(i) + Len(RowVal(j)) + 1
                                Exit For
                            End If
                        Next
                    Next
                    Print(1, TAB(EndPos), "|")
                    If Shift > 0 Or Mytable900.Fields("page2").Value = False Then Exit Do
                    Shift = Mytable900.Fields("page2pos").Value
                Loop
            Else
                PrintLine(1, " ")
            End If
            Print(1, Chr(27) & "!" & Chr(0) & Chr(27) & "-" & Chr(48))
            InsertSpace = InsertSpace + 1
        Next
    End Function

    ''' <summary>
    ''' The rows of invoice InvNo of detail table Dtable as the invoice prints them: the detail
    ''' fields with the tax lines of temp4 (filled just before), stock, product, unit and the
    ''' product's company. ProductOrder 7, 9 and 11 group by company, taxper and group name, as
    ''' their headings expect; rows otherwise come in entry order.
    ''' </summary>
    Function RG_ReturnSaleQuery(ByVal Dtable As String, ByVal InvNo As Object, ByVal Mtable As String) As String
        Dim Pos As String = Dtable & IIf(UCase(Mtable) = "QUOTATION", ".autoinc", ".recpos")
        Dim Ord As String = Pos
        If Mytable900.Fields("ProductOrder").Value = 7 Then Ord = "party.pname, " & Pos
        If Mytable900.Fields("ProductOrder").Value = 9 Then Ord = Dtable & ".taxper, " & Pos
        If Mytable900.Fields("ProductOrder").Value = 11 Then Ord = "product.groupname, " & Pos
        RG_ReturnSaleQuery = "SELECT " & Dtable & ".*, temp4.string1, temp4.string2, temp4.string3, temp4.double1, temp4.string5, temp4.string6, product.ProductPrintName as prdprintname, product.pname as product_nm, product.pno, product.flat, product.mfg, unit.subhead1, unit.subhead2, product.pack1, product.pack2, product.noofcase, party.pname as Company, product.groupname, product.prodpack, product.weight, product.rack, product.composition, unit.unitname, stock.mfgdate, stock.instrate, stock.traderate, stock.netrate" & _
            " FROM ((((" & Dtable & " LEFT JOIN temp4 ON (" & Dtable & ".invno = temp4.InvNo) AND (" & Dtable & ".batchno = temp4.string4) AND (" & Dtable & ".pno1 = temp4.double2) AND (" & Pos & " = temp4.double3))" & _
            " LEFT JOIN stock ON (" & Dtable & ".batchno = stock.batchno) AND (" & Dtable & ".pno1 = stock.pno1)) LEFT JOIN product ON " & Dtable & ".pno1 = product.pno1) LEFT JOIN unit ON product.unit = unit.unitno) LEFT JOIN party ON product.company = party.pcode" & _
            " WHERE " & Dtable & ".invno = '" & Replace(LTrim(CStr(InvNo)), "'", "''") & "' ORDER BY " & Ord
    End Function
End Module
