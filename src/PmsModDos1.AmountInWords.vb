' Turns a small left-to-right arithmetic expression into an amount, then writes that amount in
' Indian-style words. AMTINWORDS scans the expression and resolves each operand written between
' exclamation marks. An operand with a colon goes through ParaMeterValue with the optional
' recordset; any other operand is used as a literal. Each pending operator is applied in reading
' order. The result is split into its whole part and a two-decimal fraction, and each part goes to
' RupeesInWords. RupeesInWords splits an integer into crore, lakh, thousand, hundred and tens
' groups by digit count and builds its ByRef output through AppendNumberWords.
Partial Module PmsModDos1
    ''' <summary>
    ''' Operands sit between "!" pairs, e.g. "!5!+10". Text outside the marks is either an operator
    ''' or a literal collected into D3. So that expression loads 5, and after the loop it applies 5
    ''' + 10 = 15.
    ''' </summary>
    Function AMTINWORDS(ByRef d1 As Object, Optional ByRef MyTempSale As ADODB.Recordset = Nothing)
        ' Any statement that raises an error is skipped and scanning continues, so a failing
        ' operand leaves the running total unchanged instead of stopping the conversion.
        On Error Resume Next
        Dim r, s, cc1 As Double
        Dim r4, r5, r6, c1, c2, cc2, ci1
        Dim mvalu, r7 As String
        Dim i, D3, C4
        i = d1
        c1 = 1
        Do While c1 <= Len(i)
            If Mid(i, c1, 1) = "!" Then
                c2 = InStr(c1 + 1, i, "!")
                If c2 > 0 Then
                    C4 = Mid(i, c1 + 1, c2 - (c1 + 1))
                Else
                    ' An unmatched "!" gives an empty operand and sets c2 = c1, so the scan just
                    ' steps past that single mark.
                    C4 = ""
                    c2 = c1
                End If
                If Len(C4) > 0 Then
                    ' "a:b" becomes the key "a->b" for ParaMeterValue, called with 20 and the
                    ' caller's recordset. Text without a colon is used as the literal value.
                    ci1 = InStr(C4, ":")
                    If ci1 > 0 Then
                        Dim ParaLeft, ParaRight As Object, ParaKey As String
                        ParaLeft = Mid(C4, 1, ci1 - 1)
                        ParaRight = Mid(C4, ci1 + 1)
                        ParaKey = ParaLeft + "->" + ParaRight
                        cc1 = ParaMeterValue(ParaKey, 20, MyTempSale)
                        cc2 = cc1
                    Else
                        cc2 = C4
                    End If
                    ' Operators have no precedence: "!2!+!3!*!4!" gives (2+3)*4 = 20. With no
                    ' pending operator, the operand replaces the total, which is how the first
                    ' operand is loaded.
                    If Len(mvalu) > 0 Then
                        If mvalu = "+" Then
                            s = s + cc2
                        ElseIf mvalu = "-" Then
                            s = s - cc2
                        ElseIf mvalu = "*" Then
                            s = s * cc2
                        ElseIf mvalu = "/" Then
                            s = s / cc2
                        End If
                        mvalu = ""
                        ' Clearing D3 drops any loose characters read before this operand, so they
                        ' are not applied again as a trailing literal.
                        D3 = ""
                    Else
                        s = cc2
                    End If
                End If
                ' Resumes just past the closing mark so the operand text is not scanned again.
                c1 = c2 + 1
            Else
                r4 = Mid(i, c1, 1)
                Select Case r4
                Case "+"
                    mvalu = r4
                Case "-"
                    mvalu = r4
                Case "*"
                    mvalu = r4
                Case "/"
                    mvalu = r4
                Case Else
                    ' Every character other than the four operators is appended to D3, including
                    ' digits and spaces.
                    D3 = D3 + r4
                End Select
                c1 = c1 + 1
            End If
        Loop
        ' D3 is applied only here, after the scan, using whatever operator is still pending.
        If Len(mvalu) > 0 And Len(D3) > 0 Then
            If mvalu = "+" Then
                s = s + D3
            ElseIf mvalu = "-" Then
                s = s - D3
            ElseIf mvalu = "*" Then
                s = s * D3
            ElseIf mvalu = "/" Then
                s = s / D3
            End If
        End If
        r = s
        ' The fraction is rounded to two places as text. For example, 15.256 gives "0.26", which
        ' becomes 26 after multiplying by 100.
        r4 = Format(r - Int(r), "########0.00")
        r6 = ""
        ' An amount with a fraction produces "<whole> and <hundredths>."; a whole amount produces
        ' only the whole-part words.
        If r4 <> 0 Then
            r5 = Int(r)
            Call RupeesInWords(Val(r5), r7)
            r6 = r6 + r7 + " and "
            Call RupeesInWords(CLng(r4 * 100), r7)
            r6 = r6 + r7 + "."
        Else
            ' r is passed ByRef, so RupeesInWords truncates it in place to its integer part.
            Call RupeesInWords(r, r7)
            r6 = r6 + r7 + ""
        End If
        AMTINWORDS = r6
    End Function
    ''' <summary>
    ''' c is the number to convert and rps receives the words. c is overwritten with its integer
    ''' part, so a variable passed in is truncated for the caller too.
    ''' </summary>
    Function RupeesInWords(ByRef c, ByRef rps)
        On Error Resume Next
        c = Int(CDbl(c))
        rps = ""
        Dim r, r1, i, a(10)
        ' Zero and negative values leave rps empty.
        If c > 0 Then
            Dim c1 As String
            Dim c2
            ' Str adds a leading space for positive numbers; trimming it makes the length equal
            ' the digit count.
            c1 = LTrim(RTrim(Str(c)))
            c2 = Len(c1)
            ' Beyond nine digits, everything left of the last seven digits is converted
            ' recursively and given " Crore". For example, 1234567890 sends 123 to the recursive
            ' call and continues with "4567890" as seven digits.
            If c2 > 9 Then
                Call RupeesInWords(Val(Left(c1, c2 - 7)), rps)
                rps = rps + " Crore"
                c1 = Right(c1, 7)
                c2 = 7
            End If
            r = 1
            Dim r7 As String
            ' a(1) holds the most significant digit. i walks a from the left while c2 counts the
            ' digits still to place.
            For i = 1 To c2 Step 1
                r7 = Mid(c1, i, 1)
                a(r) = Val(r7)
                r = r + 1
            Next i
            i = 1
            ' Each block consumes one or two digits and lowers c2, so the next matching block runs
            ' in the same pass. The blocks follow the Indian grouping from crore down to ones.
            Do While c2 <> 0
                If c2 = 9 Then
                    '100,000,000 crore
                    r = a(i)
                    r = r * 10 + a(i + 1)
                    ' A pair below twenty is passed as one number, e.g. digits 1,2 give
                    ' AppendNumberWords(12). Otherwise the tens value and the unit go separately,
                    ' e.g. 4,5 give 40 then 5.
                    If r < 20 Then
                        Call AppendNumberWords(r, rps)
                        rps = rps + " Crore"
                        i = i + 2
                        c2 = c2 - 2
                    Else
                        r = a(i)
                        r = r * 10
                        Call AppendNumberWords(r, rps)
                        i = i + 1
                        r = a(i)
                        Call AppendNumberWords(r, rps)
                        rps = rps + " Crore"
                        i = i + 1
                        c2 = c2 - 2
                    End If
                End If
                If c2 = 8 Then
                    '10,000,000 crore
                    r = a(i)
                    i = i + 1
                    Call AppendNumberWords(r, rps)
                    rps = rps + " Crore"
                    c2 = c2 - 1
                End If
                If c2 = 7 Then
                    '10,000,00  Lakh
                    r = a(i)
                    r = r * 10 + a(i + 1)
                    ' The r > 0 check sends a "00" pair to the Else branch, where the suffix is
                    ' withheld.
                    If r < 20 And r > 0 Then
                        Call AppendNumberWords(r, rps)
                        rps = rps + " Lakh"
                        i = i + 2
                        c2 = c2 - 2
                    Else
                        r = a(i)
                        r1 = a(i)
                        r1 = LTrim(Str(Val(r1) * 10))
                        r = r * 10
                        Call AppendNumberWords(r, rps)
                        i = i + 1
                        r1 = r1 + a(i)
                        r = a(i)
                        Call AppendNumberWords(r, rps)
                        ' r1 rebuilds the pair as tens*10 + unit. So digits 2,0 give r1 = 20, and
                        ' " Lakh" is still added even though the unit is zero.
                        If r <> 0 Or (r1 Mod 10 = 0 And r1 > 0) Then
                            rps = rps + " Lakh"
                        End If
                        i = i + 1
                        c2 = c2 - 2
                    End If
                End If
                ' A single lakh digit gets " Lakh" only when it is nonzero.
                If c2 = 6 Then
                    ' 1,000,00 Lakh
                    r = a(i)
                    i = i + 1
                    Call AppendNumberWords(r, rps)
                    If r <> 0 Then
                        rps = rps + " Lakh"
                    End If
                    c2 = c2 - 1
                End If
                If c2 = 5 Then
                    '10,000 thousand
                    r = a(i)
                    r = r * 10 + a(i + 1)
                    If r < 20 And r > 0 Then
                        Call AppendNumberWords(r, rps)
                        rps = rps + " Thousand"
                        i = i + 2
                        c2 = c2 - 2
                    Else
                        r = a(i)
                        r = r * 10
                        Call AppendNumberWords(r, rps)
                        r1 = a(i)
                        r1 = LTrim(Str(Val(r1) * 10))
                        i = i + 1
                        r1 = r1 + a(i)
                        r = a(i)
                        Call AppendNumberWords(r, rps)
                        ' The rule matches the lakh pair: in 1200000 the thousand pair is 0,0, so
                        ' no " Thousand" is added.
                        If r <> 0 Or (r1 Mod 10 = 0 And r1 > 0) Then
                            rps = rps + " Thousand"
                        End If
                        i = i + 1
                        c2 = c2 - 2
                    End If
                End If
                If c2 = 4 Then
                    '1000 thousand
                    r = a(i)
                    i = i + 1
                    Call AppendNumberWords(r, rps)
                    If r <> 0 Then
                        rps = rps + " Thousand"
                    End If
                    c2 = c2 - 1
                End If
                ' The hundreds digit gets " Hundred" only when nonzero, so for 1050 its 0 adds no
                ' " Hundred".
                If c2 = 3 Then
                    '100s
                    r = a(i)
                    i = i + 1
                    Call AppendNumberWords(r, rps)
                    If r <> 0 Then
                        rps = rps + " Hundred"
                    End If
                    r = a(i)
                    c2 = c2 - 1
                End If
                ' For 305 this block sees digits 0,5, so r = 5. AppendNumberWords(5) runs once and
                ' both digits are consumed.
                If c2 = 2 Then
                    '10s
                    r = a(i)
                    r = r * 10 + a(i + 1)
                    If r < 20 And r > 0 Then
                        Call AppendNumberWords(r, rps)
                        i = i + 2
                        c2 = c2 - 2
                    Else
                        r = a(i)
                        r = r * 10
                        Call AppendNumberWords(r, rps)
                        i = i + 1
                        r = a(i)
                        Call AppendNumberWords(r, rps)
                        i = i + 1
                        c2 = c2 - 2
                    End If
                End If
                ' Reached only for a one-digit number, because every longer value finishes in the
                ' two-digit tens block.
                If c2 = 1 Then
                    'Ones
                    r = a(i)
                    Call AppendNumberWords(r, rps)
                    i = i + 1
                    c2 = c2 - 1
                End If
            Loop
        End If
    End Function
End Module
