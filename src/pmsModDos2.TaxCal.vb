' Computes the tax on one invoice line from the rows of a named tax plan, taken in orderby
' sequence so that each row can build on the tax that earlier rows added up. For each row, TaxCal
' picks a base: the rate, the MRP, or the MRP with the row's percent backed out. It adjusts that
' base for discount, a percentage reduction, a flat additional amount and the KOT amount, then
' adds a percentage tax or a per-quantity tax. It returns either the plan's total tax or, when an
' account is given, only the tax of the rows posted to that account. It reads GlobalConnection and
' the current row of Mytable328, so both must be open before it is called.
Imports System.Data.SqlClient
Imports System.Management
Imports ADODB
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop
Imports Excel = Microsoft.Office.Interop.Excel
Imports Microsoft.VisualBasic.Compatibility
Imports System.Net.Mail
Imports System.Data.OleDb
Imports Microsoft.Office.Interop.Access
Imports System.Runtime.InteropServices.Marshal
Imports System.Drawing.Printing

Partial Module pmsModDos2
    ''' <summary>
    ''' Returns the tax as a Double held in an Object. Rate1 is ByRef and is overwritten with
    ''' Actualrate when the plan has a scheme-wise row, so the caller sees the changed rate. An
    ''' acname above 0 narrows the result to one account; 0 returns the whole plan's tax.
    ''' </summary>
    Public Function TaxCal(ByRef Rate1 As Double, ByRef Mrp1 As Double, ByRef Qty1 As Double, ByRef Free1 As Double, ByRef Dis1 As Single, ByRef TaxPlan1 As String, ByRef Addl As Double, ByRef acname As Int16, ByRef ddd As Double, ByRef RsDis As Double, Optional ByRef Actualrate As Double = 0, Optional ByRef KotAmt As Double = 0, Optional ByRef jkonamt As Double = 0) As Object
        ' Because errors are resumed, a failed query or field read never raises. The failing
        ' statement is skipped, and later steps use whatever the variables already hold.
        On Error Resume Next
        Dim Mytable1 As New ADODB.Recordset
        Dim Taxamount As Object, Amt1 As Object, Vtax As Object, Cess1 As Object, RO As Object
        Dim Post As Object
        Dim tmpchange As Double, Amt2 As Double, Disamt1 As Object, Taxo As Object, Taxf As Object
        Dim FreeQ As Object, TaxonAmt As Object, less As Object
        Dim LessAmt As Object
        Dim Vtax1 As Double
        Dim TaxOn As Object, Mcess As Object
        Dim TaxAfterBefore As Object
        Dim alltax As Double
        Dim account1 As Object
        Dim accno As Object
        Dim taxbefaft As Object
        Dim tmp1 As Double, Dblump1 As Double
        TaxCal = CDbl(vb6.Format(TaxCal, "#########0.00"))
        tmpchange = 0
        Post = 0
        Rate1 = Rate1
        Taxamount = CDbl(vb6.Format(Taxamount, "#########0.00"))
        Amt2 = 0
        RO = CDbl(vb6.Format(RO, "#########0.00"))
        ' Rows are read in orderby sequence because later rows build on tax added up by earlier
        ' ones. Quotes in the plan name are doubled, and cursor type 3 (static) gives a usable
        ' RecordCount.
        Mytable1.Open("select taxplan.* from taxplan where (taxname ='" & Replace(Trim(RTrim(TaxPlan1)), "'", "''") & "') order by orderby", asModSaleInvoicePrint.GlobalConnection, 3)
        If Mytable1.RecordCount > 0 Then
            ' When an account is requested but no row of the plan posts to it, the function
            ' returns 0 without computing anything.
            If acname > 0 Then
                accno = 0
                If Mytable1.RecordCount > 0 Then
                    Mytable1.MoveFirst()
                    Do While Not Mytable1.EOF
                        If Mytable1.Fields("account").Value = acname Then accno = accno + 1
                        Mytable1.MoveNext()
                    Loop
                End If
                If accno = 0 Then
                    TaxCal = 0
                    Mytable1.Close()
                    Exit Function
                End If
            End If
            ' Any row with schemewisetaxplan above 0 switches the whole plan to Actualrate. The
            ' swap happens once, before the tax loop starts.
            If Actualrate > 0 Then
                Mytable1.MoveFirst()
                Dim sw As Boolean = False
                Do While Not Mytable1.EOF
                    If Mytable1.Fields("schemewisetaxplan").Value > 0 Then
                        sw = True
                        Exit Do
                    End If
                    Mytable1.MoveNext()
                Loop
                If sw = True Then Rate1 = Actualrate
            End If
            If Mytable1.RecordCount > 0 Then Mytable1.MoveFirst()
            Dim tot As Double = 0
            ' Vtax1 (the running tax), Post, Amt2, Taxo and Disamt1 persist across iterations, so
            ' each row can see what earlier rows produced. A taxonrate value other than 1, 2 or 3
            ' reuses the previous row's base and discount.
            Do While Not Mytable1.EOF
                tot = Mytable1.Fields("TaxInQty").Value
                taxbefaft = Mytable1.Fields("taxsur").Value
                TaxAfterBefore = Mytable1.Fields("afterbefore").Value
                TaxOn = Mytable1.Fields("taxonrate").Value
                FreeQ = Mytable1.Fields("taxonfree").Value
                LessAmt = Mytable1.Fields("calculateon").Value
                less = Mytable1.Fields("LessPerOnAmt").Value
                ' Rate-based rows discount the base: a fixed ddd wins over the percentage, and
                ' RsDis is added on top. For example, Rate1 50, Qty1 10, Dis1 5 and RsDis 3 give a
                ' base of 500 and a discount of 25 + 3 = 28.
                If TaxOn = 1 Then
                    If FreeQ = False Then
                        Taxo = Rate1 * Qty1
                        Taxf = Rate1 * Qty1
                    Else
                        Taxo = (Rate1) * (Qty1 + Free1)
                        Taxf = (Rate1) * (Qty1 + Free1)
                    End If
                    If ddd > 0 Then
                        Disamt1 = ddd
                    Else
                        Disamt1 = vb6.Format((Taxf * Dis1) / 100, "#########0.00")
                    End If
                    If RsDis > 0 Then Disamt1 = Disamt1 + RsDis
                ElseIf TaxOn = 2 Then
                    If FreeQ = False Then
                        Taxo = Mrp1 * Qty1
                    Else
                        Taxo = (Mrp1) * (Qty1 + Free1)
                    End If
                    Disamt1 = 0
                ElseIf TaxOn = 3 Then
                    If FreeQ = False Then
                        Taxo = (100 / (100 + Val(Mytable1.Fields("percent").Value))) * Mrp1 * Qty1
                    Else
                        Taxo = (100 / (100 + Val(Mytable1.Fields("percent").Value))) * Mrp1 * (Qty1 + Free1)
                    End If
                    Disamt1 = 0
                End If
                ' Chooses what the row is calculated on: the base alone, the base plus Post, Post
                ' alone, or by default the base plus all tax so far, which makes the taxes
                ' compound.
                If LessAmt = 2 Then 'on base
                    Taxo = Taxo
                ElseIf LessAmt = 3 And taxbefaft = 1 Then 'on total
                    Taxo = Taxo + Post
                ElseIf LessAmt = 3 And taxbefaft = 2 Then
                    Taxo = Post
                Else
                    Taxo = Taxo + Vtax1
                End If
                ' LessPerOnAmt trims the base by a percentage: a base of 1000 with less at 40
                ' becomes 600.
                If less <> 0 Then
                    Taxo = Taxo - ((Taxo * less) / 100)
                End If
                If TaxOn = 1 Then
                    If Addl <> 0 Then
                        Taxo = Taxo + (Addl * Qty1)  'FLAT ADDITIONAL AMOUNT
                    End If
                End If
                If Amt1 > 0 Then
                    Disamt1 = Disamt1 - ((Disamt1 * Amt1) / 100)
                End If
                Dim AddlonAmt As Double = 0
                Dim altp As Double
                altp = 0
                Dim newamt As Double
                ' The KOT amount joins the taxable amount only when the current Mytable328 row has
                ' showkot = 2.
                If Mytable328.Fields("showkot").Value = 2 Then
                    tmp1 = Taxo + KotAmt
                    TaxonAmt = tmp1
                Else
                    tmp1 = Taxo
                    TaxonAmt = tmp1
                End If
                If Mytable1.Fields("taxsur").Value = 2 Then
                    If LessAmt = 2 Then 'for base
                        TaxonAmt = AddlonAmt
                    Else
                        If LessAmt = 3 Then 'for total
                            TaxonAmt = Post
                        Else
                            TaxonAmt = Amt2
                        End If
                    End If
                End If
                ' An afterbefore of 1 taxes the amount after the discount is subtracted; any other
                ' value ignores the discount.
                If Mytable1.Fields("afterbefore").Value = 1 Then

                    ' Rows with taxsur = 3 only reduce tmp1 and add to Dblump1. They never add to
                    ' Vtax1 or AddlonAmt, so they leave the returned tax unchanged.
                    If Mytable1.Fields("taxsur").Value = 3 Then
                        newamt = (TaxonAmt - altp) + (((tmp1 - Disamt1) * Mytable1.Fields("percent").Value) / 100)  'tmp1=amount
                        Dblump1 = Dblump1 + (((tmp1 - Disamt1) * Mytable1.Fields("percent").Value) / 100)
                        tmp1 = tmp1 - (((tmp1 - Disamt1) * Mytable1.Fields("percent").Value) / 100)
                    Else
                        ' A TaxInQty of 0 means a percentage tax. For example, tmp1 1000, Disamt1
                        ' 100 and percent 5 give 45, which is added to Vtax1 and AddlonAmt, and
                        ' tmp1 becomes 1045. Otherwise the tax is per unit: Qty1 10 at TaxInQty 2
                        ' gives 20.
                        If Val(tot) = 0 Then
                            TaxonAmt = (TaxonAmt - altp) + (((tmp1 - Disamt1) * Mytable1.Fields("percent").Value) / 100)
                            Vtax1 = Vtax1 + (((tmp1 - Disamt1) * Mytable1.Fields("percent").Value) / 100)
                            AddlonAmt = (((tmp1 - Disamt1) * Mytable1.Fields("percent").Value) / 100)
                            tmp1 = tmp1 + (((tmp1 - Disamt1) * Mytable1.Fields("percent").Value) / 100)
                        Else
                            TaxonAmt = (TaxonAmt - altp) + (Qty1 * Mytable1.Fields("TAXINQTY").Value)
                            Vtax1 = Vtax1 + (Qty1 * Mytable1.Fields("TAXINQTY").Value)
                            AddlonAmt = (Qty1 * Mytable1.Fields("TAXINQTY").Value)
                            tmp1 = tmp1 + (Qty1 * Mytable1.Fields("TAXINQTY").Value)
                        End If
                    End If
                Else
                    If Mytable1.Fields("taxsur").Value = 3 Then
                        newamt = (TaxonAmt - altp) + (((tmp1 - Disamt1) * Mytable1.Fields("percent").Value) / 100)
                        Dblump1 = Dblump1 + (((tmp1 - Disamt1) * Mytable1.Fields("percent").Value) / 100)
                        tmp1 = tmp1 - (((tmp1 - Disamt1) * Mytable1.Fields("percent").Value) / 100)
                    Else
                        ' Works as in the branch above but on the amount before discount: tmp1
                        ' 1000 at 5 percent gives 50.
                        If Val(tot) = 0 Then
                            TaxonAmt = (TaxonAmt - altp) + (((tmp1) * Mytable1.Fields("percent").Value) / 100)
                            Vtax1 = Vtax1 + (((tmp1) * Mytable1.Fields("percent").Value) / 100)
                            AddlonAmt = ((tmp1) * Mytable1.Fields("percent").Value) / 100
                            tmp1 = tmp1 + (((tmp1) * Mytable1.Fields("percent").Value) / 100)
                        Else
                            TaxonAmt = (TaxonAmt - altp) + (Qty1 * Mytable1.Fields("taxINqty").Value)
                            Vtax1 = Vtax1 + (Qty1 * Mytable1.Fields("taxINqty").Value)
                            AddlonAmt = (Qty1 * Mytable1.Fields("TAXINQTY").Value)
                            tmp1 = tmp1 + (Qty1 * Mytable1.Fields("taxINqty").Value)
                        End If
                    End If
                End If
                ' Amt2 freezes at the first nonzero running tax. Post keeps the running tax up to
                ' the last row not calculated on the total, and later rows with calculateon = 3
                ' use it as their base.
                If Amt2 = 0 Then Amt2 = Vtax1
                If LessAmt <> 3 Then Post = Vtax1
                If Mytable1.Fields("taxsur").Value = 1 Then
                    TaxonAmt = tmp1
                ElseIf Mytable1.Fields("taxsur").Value = 3 Then
                    TaxonAmt = tmp1

                End If
                ' Only this row's own tax, not the running total, is credited to the requested
                ' account.
                If Mytable1.Fields("account").Value = acname Then
                    tmpchange = tmpchange + AddlonAmt

                End If

                Mytable1.MoveNext()
            Loop
            ' With an account, the sum of that account's rows is returned; without one, the plan's
            ' full running tax is returned.
            If acname > 0 Then
                TaxCal = Val(tmpchange)
            Else
                TaxCal = Vtax1
            End If
        Else
            ' The plan has no rows, so Vtax1 is still 0 and the tax returned is 0.
            TaxCal = Vtax1
        End If
        Mytable1.Close()
    End Function
End Module
