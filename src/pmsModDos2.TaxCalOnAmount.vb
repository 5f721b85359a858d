' Works out tax figures for one item line by walking the rows of a named tax plan, read from the
' taxplan table on GlobalConnection in orderby order. Each row picks a base from rate or MRP times
' quantity, with or without free quantity, and may add the tax already gathered from earlier rows.
' It applies its percent after or before the line discount. Surcharge rows (taxsur 3) are kept
' apart and never feed later bases. TaxCalOnAmount returns the taxable amount and TaxCalFirst
' returns the tax; given an account, both return only the part from rows posted to it, and Nothing
' if the plan has no such row.
Imports System.Data.SqlClient
Imports System.Math
Imports System.Drawing.Printing
Imports CrystalDecisions.CrystalReports.Engine
Imports Microsoft.Office.Interop
Imports Microsoft.VisualBasic.Compatibility

Partial Module pmsModDos2

    ''' <summary>
    ''' Returns the amount tax is charged on, not the tax: f gains each counted row's base, less
    ''' discount when afterbefore is 1. Example: Rate1 100, Qty1 10, Free1 2, Dis1 5, ddd 0, one row
    ''' with taxonrate 1, taxonfree false, calculateon 2, afterbefore 1 and percent 12 gives c 1000,
    ''' e 50 and a result of 950. With taxonfree true, c is 1200 but e stays 50, giving 1150.
    ''' </summary>
    Function TaxCalOnAmount(ByRef Rate1 As Double, ByRef Mrp1 As Double, ByRef Qty1 As Double, ByRef Free1 As Double, ByRef Dis1 As Single, ByRef TaxPlan1 As String, ByRef Addl As Double, ByRef acname As Short, ByRef ddd As Double)
        Dim a, B, c, d, e, f As Object
        Dim g As Double
        Dim Tax3, Tax4 As Double
        Dim Tax7 As Object
        Dim rs As New ADODB.Recordset
        ' Single quotes in the trimmed plan name are doubled so it stays inside the SQL literal;
        ' the static cursor lets the rows be rewound with MoveFirst and walked twice.
        rs.Open("select taxplan.* from taxplan where (taxname ='" & Replace(LTrim(RTrim(TaxPlan1)), "'", "''") & "') order by orderby", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic)

        ' With an account given, the plan must hold at least one row posted to it, else the
        ' function leaves at once with no value set, returning Nothing.
        If acname > 0 Then
            Dim Count1 As Object
            Count1 = 0
            If rs.RecordCount > 0 Then
                rs.MoveFirst()
                While rs.EOF = False
                    If rs.Fields("account").Value = acname Then Count1 = Count1 + 1
                    rs.MoveNext()
                End While
            End If
            If Count1 = 0 Then rs.Close() : Exit Function
        End If

        If rs.RecordCount > 0 Then rs.MoveFirst()
        While rs.EOF = False
            Dim SURtp, AftBef, RateTp, Chk1, Cal2 As Object
            SURtp = rs.Fields("taxsur").Value
            AftBef = rs.Fields("afterbefore").Value
            RateTp = rs.Fields("taxonrate").Value
            Chk1 = rs.Fields("taxonfree").Value
            Cal2 = rs.Fields("calculateon").Value
            ' taxonrate picks the base: 1 is rate times quantity with a discount, 2 is MRP times
            ' quantity, 3 is MRP with this row's percent taken back out; MRP bases carry no
            ' discount. Any other value leaves c and e as the previous row set them.
            If RateTp = 1 Then
                If Chk1 = False Then
                    c = Rate1 * Qty1
                    B = Rate1 * Qty1
                Else
                    c = Rate1 * (Qty1 + Free1)
                    B = Rate1 * Qty1
                End If
                ' B never includes free quantity, so free goods raise the base but not the
                ' discount; a positive ddd is a fixed discount that overrides the percentage Dis1.
                If ddd > 0 Then e = ddd Else e = (B * Dis1) / 100
            ElseIf RateTp = 2 Then
                If Chk1 = False Then
                    c = Mrp1 * Qty1
                Else
                    c = Mrp1 * (Qty1 + Free1)
                End If
                e = 0
            ElseIf RateTp = 3 Then
                If Chk1 = False Then
                    ' Example: Mrp1 112, Qty1 10 and percent 12 give 100/112 × 1120 = 1000, the
                    ' price with the included tax removed.
                    c = ((100 / (100 + Val(rs.Fields("percent").Value))) * Mrp1 * Qty1)
                Else
                    c = ((100 / (100 + Val(rs.Fields("percent").Value))) * Mrp1 * (Qty1 + Free1))
                End If
                e = 0
            End If
            ' Unless calculateon is 2, the base also carries Tax4, the non-surcharge tax of
            ' earlier rows, so after a 12% row gave 114, a row with calculateon 1 on a 1000 base
            ' uses 1114.
            If Cal2 = 2 Then
                c = c
            Else
                c = c + Tax4
            End If

            If Addl <> 0 Then
                c = c + (Addl * Qty1)
            End If
            If d > 0 Then e = e - ((e * d) / 100)

            Dim Tax1, Tax2 As Double
            ' f as it stands before this row, so that the account's figure takes only this row's amount.
            Dim RowStartF As Object = f
            Tax1 = 0
            Tax2 = 0
            ' Formatting to two decimals and converting back rounds the base to cents before any
            ' percent is applied.
            g = Format(c, "##########0.00")

            a = g
            ' Rows with a negative percent add nothing, not even to the account figure;
            ' zero-percent rows still add their base to f.
            If Val(rs.Fields("percent").Value) < 0 Then

            Else
                ' taxsur 2 taxes the tax gathered so far: the base becomes Tax4 instead of the
                ' line amount.
                If rs.Fields("taxsur").Value = 2 Then
                    a = Tax4
                End If
                ' afterbefore 1 applies the percent to the amount less discount e; otherwise only
                ' surcharge rows subtract e and ordinary rows use the full amount.
                If rs.Fields("afterbefore").Value = 1 Then
                    If rs.Fields("taxsur").Value = 3 Then 'surcharge
                        Tax2 = Tax2 + ((a - e) * rs.Fields("percent").Value) / 100
                        Tax3 = Tax3 + ((a - e) * rs.Fields("percent").Value) / 100
                        g = g - ((a - e) * rs.Fields("percent").Value) / 100
                    Else
                        Tax1 = Tax1 + ((a - e) * rs.Fields("percent").Value) / 100
                        Tax4 = Tax4 + ((a - e) * rs.Fields("percent").Value) / 100
                        g = g + ((a - e) * rs.Fields("percent").Value) / 100
                        ' f sums bases, not tax; surcharge rows leave both f and Tax4 untouched.
                        f = f + (a - e)
                    End If
                Else
                    If rs.Fields("taxsur").Value = 3 Then 'surcharge
                        Tax2 = Tax2 + ((a - e) * rs.Fields("percent").Value) / 100
                        Tax3 = Tax3 + ((a - e) * rs.Fields("percent").Value) / 100
                        g = g - ((a - e) * rs.Fields("percent").Value) / 100
                    Else
                        Tax1 = Tax1 + ((a) * rs.Fields("percent").Value) / 100
                        Tax4 = Tax4 + ((a) * rs.Fields("percent").Value) / 100
                        g = g + ((a) * rs.Fields("percent").Value) / 100
                        f = f + (a)
                    End If
                End If
                If rs.Fields("taxsur").Value = 1 Then
                    a = g
                ElseIf rs.Fields("taxsur").Value = 3 Then
                    a = g
                End If
                ' This adds what this row added to f, rounded to 2 places; a surcharge row adds
                ' nothing.
                If rs.Fields("account").Value = acname Then Tax7 = Tax7 + Val(Format(f - RowStartF, "##########0.00"))
            End If
            rs.MoveNext()
        End While
        rs.Close()
        ' The account figure is returned only when positive; when acname is 0 or its rows sum to 0
        ' or less, the total base f is returned.
        If (Tax7 > 0) And (acname > 0) Then
            TaxCalOnAmount = Tax7
        Else
            TaxCalOnAmount = f
        End If
    End Function
    ''' <summary>
    ''' Returns tax, not base: Tax4 sums each processed non-surcharge row's tax, and Tax7 the tax
    ''' from rows posted to acname. Unlike TaxCalOnAmount, it adds Addl only for rate bases, leaves
    ''' the base unrounded and skips zero-percent rows rather than negative ones.
    ''' </summary>
    Function TaxCalFirst(ByRef Rate1 As Double, ByRef Mrp1 As Double, ByRef Qty1 As Double, ByRef Free1 As Double, ByRef Dis1 As Single, ByRef TaxPlan1 As String, ByRef Addl As Double, ByRef acname As Short, ByRef ddd As Double)
        Dim a, B, c, d, e, f, g As Object
        Dim g1 As Double
        Dim Tax3, Tax4 As Double
        Dim Tax7 As Object
        Dim rs As New ADODB.Recordset
        rs.Open("select taxplan.* from taxplan where (taxname ='" & Replace(LTrim(RTrim(TaxPlan1)), "'", "''") & "') order by orderby", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic)

        If acname > 0 Then
            Dim Count1 As Object
            Count1 = 0
            If rs.RecordCount > 0 Then
                rs.MoveFirst()
                While rs.EOF = False
                    If rs.Fields("account").Value = acname Then Count1 = Count1 + 1
                    rs.MoveNext()
                End While
            End If
            If Count1 = 0 Then rs.Close() : Exit Function
        End If

        If rs.RecordCount > 0 Then rs.MoveFirst()
        ' Rows are counted by walking to EOF, then the cursor is rewound for the tax loop.
        Dim Count11 As Object
        Count11 = 0
        While rs.EOF = False
            Count11 = Count11 + 1
            rs.MoveNext()
        End While
        If rs.RecordCount > 0 Then rs.MoveFirst()
        ' The loop ends at Count11 − 1, so the last row in orderby order is never processed and a
        ' one-row plan returns 0. Example: rows of 12% then 1% with calculateon 1 before a final
        ' row, on base 1000 with discount 50, give 114 then (1114 − 50) × 1% = 10.64, returning
        ' 124.64.
        For g = 1 To (Count11 - 1)
            Dim SURtp, AftBef, RateTp, Chk1, Cal2 As Object
            SURtp = rs.Fields("taxsur").Value
            AftBef = rs.Fields("afterbefore").Value
            RateTp = rs.Fields("taxonrate").Value
            Chk1 = rs.Fields("taxonfree").Value
            Cal2 = rs.Fields("calculateon").Value
            If RateTp = 1 Then
                If Chk1 = False Then
                    c = Rate1 * Qty1
                    B = Rate1 * Qty1
                Else
                    c = Rate1 * (Qty1 + Free1)
                    B = Rate1 * Qty1
                End If
                If ddd > 0 Then e = ddd Else e = (B * Dis1) / 100
            ElseIf RateTp = 2 Then
                If Chk1 = False Then
                    c = Mrp1 * Qty1
                Else
                    c = Mrp1 * (Qty1 + Free1)
                End If
                e = 0
            ElseIf RateTp = 3 Then
                If Chk1 = False Then
                    c = ((100 / (100 + Val(rs.Fields("percent").Value))) * Mrp1 * Qty1)
                Else
                    c = ((100 / (100 + Val(rs.Fields("percent").Value))) * Mrp1 * (Qty1 + Free1))
                End If
                e = 0
            End If
            If Cal2 = 2 Then
                c = c
            Else
                c = c + Tax4
            End If
            ' Addl per unit joins the base only on rate-based rows.
            If RateTp = 1 Then
                If Addl <> 0 Then
                    c = c + (Addl * Qty1)
                End If
            End If
            If d > 0 Then e = e - ((e * d) / 100)

            Dim Tax1, Tax2 As Double
            Tax1 = 0
            Tax2 = 0
            ' f is reset per row so it holds only this row's tax; surcharge rows leave it at 0 and
            ' so add nothing to Tax7.
            f = 0
            g1 = c

            a = g1
            If Val(rs.Fields("percent").Value) = 0 Then

            Else
                If rs.Fields("taxsur").Value = 2 Then
                    a = Tax4
                End If
                If rs.Fields("afterbefore").Value = 1 Then
                    If rs.Fields("taxsur").Value = 3 Then 'surcharge
                        Tax2 = Tax2 + ((a - e) * rs.Fields("percent").Value) / 100
                        Tax3 = Tax3 + ((a - e) * rs.Fields("percent").Value) / 100
                        g1 = g1 - ((a - e) * rs.Fields("percent").Value) / 100
                    Else
                        Tax1 = Tax1 + ((a - e) * rs.Fields("percent").Value) / 100
                        Tax4 = Tax4 + ((a - e) * rs.Fields("percent").Value) / 100
                        f = ((a - e) * rs.Fields("percent").Value) / 100
                        g1 = g1 + ((a - e) * rs.Fields("percent").Value) / 100
                    End If
                Else
                    If rs.Fields("taxsur").Value = 3 Then 'surcharge
                        Tax2 = Tax2 + ((a - e) * rs.Fields("percent").Value) / 100
                        Tax3 = Tax3 + ((a - e) * rs.Fields("percent").Value) / 100
                        g1 = g1 - ((a - e) * rs.Fields("percent").Value) / 100
                    Else
                        Tax1 = Tax1 + ((a) * rs.Fields("percent").Value) / 100
                        Tax4 = Tax4 + ((a) * rs.Fields("percent").Value) / 100
                        f = ((a) * rs.Fields("percent").Value) / 100
                        g1 = g1 + ((a) * rs.Fields("percent").Value) / 100
                    End If
                End If
                If rs.Fields("taxsur").Value = 1 Then
                    a = g1
                ElseIf rs.Fields("taxsur").Value = 3 Then
                    a = g1
                End If
                If rs.Fields("account").Value = acname Then Tax7 = Tax7 + f
            End If
            rs.MoveNext()
        Next
        rs.Close()
        ' As in TaxCalOnAmount, the account total is used only when positive; otherwise the summed
        ' tax Tax4 of the processed rows is returned.
        If (Tax7 > 0) And (acname > 0) Then
            TaxCalFirst = Tax7
        Else
            TaxCalFirst = Tax4
        End If
    End Function

End Module
