' Builds the header labels and starting print columns for a product line layout. It reads one
' settings row from each of two parameter tables by record name. Each column flag that is True
' appends a column position to Tabs and a label to tval at the next index, starting from 1. Most
' labels are padded to a fixed width, chosen either by a per-column print size or by the label's
' length, and alignment codes choose left, right or centred layout. Columns from the second table
' are added only when both rows carry the same record name, and a size list can add one column per
' size row. Finally both arrays are sorted together by column position, and the number of entries
' is returned.
Imports Microsoft.VisualBasic.Compatibility.VB6

Partial Module PmsModDos1

    ''' <summary>
    ''' Tabs and tval are filled in step from index 1, and index 0 is never written. Both arrays
    ''' must be large enough for every enabled column, including one per size row when that option
    ''' is on. The return value is the number of filled pairs, so callers should read only entries 1
    ''' to that count. Entries beyond the count keep whatever the caller put there, as does any
    ''' entry whose label branch assigns nothing.
    ''' </summary>
    Function ProdColumnHeaderCustom(ByRef Tabs() As Short, ByRef tval() As String, ByRef RecordNamePrintdistpara As Object) As Object
        ' A runtime error does not stop the function. This covers a missing field, an empty
        ' recordset or an index beyond the arrays. Execution continues with the next statement, so
        ' a bad setting gives a shorter or partly filled header instead of an exception reaching
        ' the caller.
        On Error Resume Next
        Dim i, j, k As Object
        ' These fixed-length buffers set the padding widths used below: x is 7, y is 10, Z is 9, a
        ' is 8, b is 6, c is 5 and f is 13 characters. A FixedLengthString always keeps its Value
        ' at its declared length, so Len of any buffer's Value is its width, and the length tests
        ' below rely on this. The buffers are reused across many columns. Each label is copied out
        ' to tval as a string before the buffer is assigned again.
        Dim x As FixedLengthString = New FixedLengthString(7)
        Dim y As FixedLengthString = New FixedLengthString(10)
        Dim Z As FixedLengthString = New FixedLengthString(9)
        Dim a As FixedLengthString = New FixedLengthString(8)
        Dim b As FixedLengthString = New FixedLengthString(6)
        Dim c As FixedLengthString = New FixedLengthString(5)
        Dim d As FixedLengthString = New FixedLengthString(11)
        Dim e As FixedLengthString = New FixedLengthString(11)
        Dim f As FixedLengthString = New FixedLengthString(13)
        ' RS1 holds the settings row from distributionparameter and RD1 the row from
        ' distributionpara. Only the first row of each result is ever read.
        Dim RS1, RD1 As New ADODB.Recordset
        Dim RecNo, J1, K1, K2, J6, J2, J3, J4, J5, J7, J8, J9, J10 As Object
        ' DAO database handle built from the connection string. It is used only to read the
        ' SizeMaster rows when the size option is enabled.
        Dim DbSizeMas As Object = New Microsoft.Office.Interop.Access.Dao.Database(ConnectionString)

        J10 = 0
        J9 = 0
        J8 = 0
        J7 = 0
        J6 = 0
        J5 = 0
        J4 = 0
        J3 = 0
        J2 = 0
        J1 = 0
        ' RecNo is both the count of filled entries and the index of the newest one. Each enabled
        ' column adds one to it before writing, so the first column lands at index 1.
        RecNo = 0
        ' The record name is joined to an empty string so that a Nothing or null name becomes
        ' empty text. Each single quote is doubled so the name can sit inside the quoted SQL
        ' literal; for example, Std'A becomes Std''A. A static cursor is used so that RecordCount
        ' is known before any row is read.
        RS1.Open("select * from  distributionparameter where recordname='" & Replace(RecordNamePrintdistpara & "", "'", "''") & "'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ' Same lookup against the second table. That table holds extra column settings, plus print
        ' sizes that can override the widths chosen for trade rate and sale rate in the first
        ' table.
        RD1.Open("select * from  distributionpara where recordname='" & Replace(RecordNamePrintdistpara & "", "'", "''") & "'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ' Each row is positioned on its first record only when one exists. An empty result leaves
        ' the cursor with no current row, so the field reads that follow raise errors, and the
        ' error handler continues past them.
        If RS1.RecordCount > 0 Then
            RS1.MoveFirst()
        End If
        If RD1.RecordCount > 0 Then
            RD1.MoveFirst()
        End If
        ' Every block in this section follows one pattern. When the flag field is True, RecNo
        ' advances, the position comes from the matching col field, and the label comes from the
        ' print field with outer spaces trimmed. A blank label is stored as a single space, not an
        ' empty string, so every enabled column still has printable text. The blocks run in a
        ' fixed order, but that order does not decide the output, because the arrays are sorted by
        ' position at the end.
        With RS1
            ' Serial number column. Its label is trimmed but not padded, so its printed width
            ' equals its text length.
            If .Fields("sno").Value = True Then
                RecNo = RecNo + 1
                ' Tabs is declared Short, so each column setting is converted to a whole number as
                ' it is stored. A value outside the Short range raises an error that the handler
                ' continues past, leaving that position as it was.
                Tabs(RecNo) = .Fields("snocol").Value
                If Len(LTrim(RTrim(RS1.Fields("snoprint").Value))) > 0 Then
                    tval(RecNo) = LTrim(RTrim(RS1.Fields("snoprint").Value))
                Else
                    tval(RecNo) = " "
                End If
            End If
            If .Fields("product").Value = True Then
                RecNo = RecNo + 1
                Tabs(RecNo) = .Fields("productcol").Value
                If Len(LTrim(RTrim(RS1.Fields("productprint").Value))) > 0 Then
                    tval(RecNo) = LTrim(RTrim(RS1.Fields("productprint").Value))
                Else
                    tval(RecNo) = " "
                End If
            End If
            If .Fields("mfg").Value = True Then
                RecNo = RecNo + 1
                Tabs(RecNo) = .Fields("mfgcol").Value
                If Len(LTrim(RTrim(RS1.Fields("mfgprint").Value))) > 0 Then
                    tval(RecNo) = LTrim(RTrim(RS1.Fields("mfgprint").Value))
                Else
                    tval(RecNo) = " "
                End If
            End If
            ' The label for this column is read from packingprint, while the flag and column
            ' fields use the shorter pack prefix.
            If .Fields("pack").Value = True Then
                RecNo = RecNo + 1
                Tabs(RecNo) = .Fields("packcol").Value
                If Len(LTrim(RTrim(RS1.Fields("packingprint").Value))) > 0 Then
                    tval(RecNo) = LTrim(RTrim(RS1.Fields("packingprint").Value))
                Else
                    tval(RecNo) = " "
                End If
            End If
            If .Fields("cases").Value = True Then
                RecNo = RecNo + 1
                Tabs(RecNo) = .Fields("casescol").Value
                If Len(LTrim(RTrim(RS1.Fields("casesprint").Value))) > 0 Then
                    ' A label of up to 5 characters is right-aligned in the 5-wide buffer, so Cs
                    ' becomes three spaces then Cs. A longer label is kept whole, without padding.
                    If Not Len(LTrim(RTrim(RS1.Fields("casesprint").Value))) > Len(c.Value) Then
                        c.Value = RSet(LTrim(RTrim(RS1.Fields("casesprint").Value)), Len(c.Value))
                        tval(RecNo) = c.Value
                    Else
                        tval(RecNo) = LTrim(RTrim(RS1.Fields("casesprint").Value))
                    End If
                Else
                    tval(RecNo) = " "
                End If
            End If

            If .Fields("batch").Value = True Then
                RecNo = RecNo + 1
                Tabs(RecNo) = .Fields("batchcol").Value
                If Len(LTrim(RTrim(RS1.Fields("batchprint").Value))) > 0 Then
                    tval(RecNo) = LTrim(RTrim(RS1.Fields("batchprint").Value))
                Else
                    tval(RecNo) = " "
                End If
            End If
            If .Fields("expdate").Value = True Then
                RecNo = RecNo + 1
                Tabs(RecNo) = .Fields("expdatecol").Value
                If Len(LTrim(RTrim(RS1.Fields("expdateprint").Value))) > 0 Then
                    tval(RecNo) = LTrim(RTrim(RS1.Fields("expdateprint").Value))
                Else
                    tval(RecNo) = " "
                End If
            End If
            If .Fields("mrp").Value = True Then
                RecNo = RecNo + 1
                Tabs(RecNo) = .Fields("mrpcol").Value
                If Len(LTrim(RTrim(RS1.Fields("mrpprint").Value))) > 0 Then
                    ' MRP labels use the 7-wide buffer, so MRP becomes four spaces then MRP and
                    ' ends at the same offset as other 7-wide amount labels. A label of 8 or more
                    ' characters is left unpadded.
                    If Not Len(LTrim(RTrim(RS1.Fields("mrpprint").Value))) > Len(x.Value) Then
                        x.Value = RSet(LTrim(RTrim(RS1.Fields("mrpprint").Value)), Len(x.Value))
                        tval(RecNo) = x.Value
                    Else
                        tval(RecNo) = LTrim(RTrim(RS1.Fields("mrpprint").Value))
                    End If
                Else
                    tval(RecNo) = " "
                End If
            End If
            ' Trade rate width is chosen in one of two ways. When the second table has a row with
            ' the same record name, its tradeRateprintsize picks the buffer: a size of 5 or less
            ' gives width 5, sizes 6, 7, 8 and 9 give those widths, and any other size leaves the
            ' trimmed label unpadded. Otherwise the label's length picks the width, trying 7 first
            ' and then 9.
            If .Fields("traderate").Value = True Then
                RecNo = RecNo + 1
                Tabs(RecNo) = .Fields("traderatecol").Value
                If RD1.RecordCount > 0 Then
                    ' This check compares the raw, untrimmed record name values. The later check
                    ' that guards the second-table columns trims and upper-cases both sides
                    ' instead.
                    If RS1.Fields("recordname").Value = RD1.Fields("recordname").Value Then
                        J5 = LTrim(RTrim(RS1.Fields("traderateprint").Value))
                        ' For example, size 8 with the label Rate gives four spaces then Rate. In
                        ' this branch an empty label is not turned into a single space. The chosen
                        ' buffer fills with spaces instead, and the unpadded fallback for other
                        ' sizes stores an empty string.
                        If RD1.Fields("tradeRateprintsize").Value <= 5 Then
                            c.Value = RSet(J5, Len(c.Value))
                            tval(RecNo) = c.Value
                        ElseIf RD1.Fields("tradeRateprintsize").Value = 6 Then
                            b.Value = RSet(J5, Len(b.Value))
                            tval(RecNo) = b.Value
                        ElseIf RD1.Fields("tradeRateprintsize").Value = 7 Then
                            x.Value = RSet(J5, Len(x.Value))
                            tval(RecNo) = x.Value
                        ElseIf RD1.Fields("tradeRateprintsize").Value = 8 Then
                            a.Value = RSet(J5, Len(a.Value))
                            tval(RecNo) = a.Value
                        ElseIf RD1.Fields("tradeRateprintsize").Value = 9 Then
                            Z.Value = RSet(J5, Len(Z.Value))
                            tval(RecNo) = Z.Value
                        Else
                            tval(RecNo) = LTrim(RTrim(RS1.Fields("traderateprint").Value))
                        End If
                    Else
                        ' Without a matching size setting, the label length picks the width. Up to
                        ' 7 characters go into the 7-wide buffer, 8 or 9 characters into the
                        ' 9-wide one, and longer labels stay as they are. For example, Trade Rt
                        ' has 8 characters and becomes one space then Trade Rt.
                        If Len(LTrim(RTrim(RS1.Fields("traderateprint").Value))) > 0 Then
                            If Not Len(LTrim(RTrim(RS1.Fields("traderateprint").Value))) > Len(x.Value) Then
                                x.Value = RSet(LTrim(RTrim(RS1.Fields("traderateprint").Value)), Len(x.Value))
                                tval(RecNo) = x.Value
                            ElseIf Not Len(LTrim(RTrim(RS1.Fields("traderateprint").Value))) > Len(Z.Value) Then
                                Z.Value = RSet(LTrim(RTrim(RS1.Fields("traderateprint").Value)), Len(Z.Value))
                                tval(RecNo) = Z.Value
                            Else
                                tval(RecNo) = LTrim(RTrim(RS1.Fields("traderateprint").Value))
                            End If
                        Else
                            tval(RecNo) = " "
                        End If
                    End If
                Else
                    ' Same length-based choice as above, used when the second table returned no
                    ' row at all.
                    If Len(LTrim(RTrim(RS1.Fields("traderateprint").Value))) > 0 Then
                        If Not Len(LTrim(RTrim(RS1.Fields("traderateprint").Value))) > Len(x.Value) Then
                            x.Value = RSet(LTrim(RTrim(RS1.Fields("traderateprint").Value)), Len(x.Value))
                            tval(RecNo) = x.Value
                        ElseIf Not Len(LTrim(RTrim(RS1.Fields("traderateprint").Value))) > Len(Z.Value) Then
                            Z.Value = RSet(LTrim(RTrim(RS1.Fields("traderateprint").Value)), Len(Z.Value))
                            tval(RecNo) = Z.Value
                        Else
                            tval(RecNo) = LTrim(RTrim(RS1.Fields("traderateprint").Value))
                        End If
                    Else
                        tval(RecNo) = " "
                    End If
                End If
            End If
            ' The quantity label layout depends on the qtyfreelot mode. Modes 1 and 3 use the
            ' 10-wide buffer and mode 2 the 5-wide one. Modes 6, 7 and 8 use the 13-wide buffer
            ' when qtysize is 10 or more, and the 7-wide buffer otherwise. Any other mode value
            ' records the column position but assigns no label, so that tval entry keeps the
            ' caller's value.
            If .Fields("qty").Value = True Then
                RecNo = RecNo + 1
                Tabs(RecNo) = .Fields("qtycol").Value
                If .Fields("qtyfreelot").Value = 1 Or .Fields("qtyfreelot").Value = 3 Then
                    If Len(LTrim(RTrim(RS1.Fields("qtyprint").Value))) > 0 Then
                        If Not Len(LTrim(RTrim(RS1.Fields("qtyprint").Value))) > Len(y.Value) Then
                            ' The right-aligned value written first is replaced in the left and
                            ' right cases. Only the centred case reads it back, trimmed, as the
                            ' text passed to AlignCentre. A qtyalign of L gives left alignment, C
                            ' gives centring, and any other value, including blank, gives right
                            ' alignment. For example, Qty with L becomes Qty followed by seven
                            ' spaces.
                            y.Value = RSet(LTrim(RTrim(RS1.Fields("qtyprint").Value)), Len(y.Value))
                            If UCase(LTrim(RTrim(RS1.Fields("qtyalign").Value))) = "L" Then
                                y.Value = LSet(LTrim(RTrim(RS1.Fields("qtyprint").Value)), Len(y.Value))
                                tval(RecNo) = y.Value
                            ElseIf UCase(LTrim(RTrim(RS1.Fields("qtyalign").Value))) = "C" Then
                                tval(RecNo) = AlignCentre(LTrim(RTrim(y.Value)), Len(y.Value))
                            Else
                                y.Value = RSet(LTrim(RTrim(RS1.Fields("qtyprint").Value)), Len(y.Value))
                                tval(RecNo) = y.Value
                            End If
                        Else
                            tval(RecNo) = LTrim(RTrim(RS1.Fields("qtyprint").Value))
                        End If
                    Else
                        tval(RecNo) = " "
                    End If
                ' In mode 2 quantity and free goods get separate narrow columns, so the quantity
                ' label is fitted to 5 characters with the same alignment rules.
                ElseIf .Fields("qtyfreelot").Value = 2 Then
                    If Len(LTrim(RTrim(RS1.Fields("qtyprint").Value))) > 0 Then
                        If Not Len(LTrim(RTrim(RS1.Fields("qtyprint").Value))) > Len(c.Value) Then
                            c.Value = RSet(LTrim(RTrim(RS1.Fields("qtyprint").Value)), Len(c.Value))
                            If UCase(LTrim(RTrim(RS1.Fields("qtyalign").Value))) = "L" Then
                                c.Value = LSet(LTrim(RTrim(RS1.Fields("qtyprint").Value)), Len(c.Value))
                                tval(RecNo) = c.Value
                            ElseIf UCase(LTrim(RTrim(RS1.Fields("qtyalign").Value))) = "C" Then
                                tval(RecNo) = AlignCentre(LTrim(RTrim(c.Value)), Len(c.Value))
                            Else
                                c.Value = RSet(LTrim(RTrim(RS1.Fields("qtyprint").Value)), Len(c.Value))
                                tval(RecNo) = c.Value
                            End If
                        Else
                            tval(RecNo) = LTrim(RTrim(RS1.Fields("qtyprint").Value))
                        End If
                    Else
                        tval(RecNo) = " "
                    End If

                ElseIf .Fields("qtyfreelot").Value = 6 Or .Fields("qtyfreelot").Value = 7 Or .Fields("qtyfreelot").Value = 8 Then
                    If Len(LTrim(RTrim(RS1.Fields("qtyprint").Value))) > 0 Then
                        ' In modes 6 to 8, a qtysize of 10 or more selects the 13-wide buffer with
                        ' right alignment. This path ignores qtyalign and does not test the label
                        ' length first.
                        If RS1.Fields("qtysize").Value >= 10 Then
                            f.Value = RSet(LTrim(RTrim(RS1.Fields("qtyprint").Value)), Len(f.Value))
                            tval(RecNo) = f.Value
                        ElseIf Not Len(LTrim(RTrim(RS1.Fields("qtyprint").Value))) > Len(x.Value) Then
                            x.Value = RSet(LTrim(RTrim(RS1.Fields("qtyprint").Value)), Len(x.Value))
                            If UCase(LTrim(RTrim(RS1.Fields("qtyalign").Value))) = "L" Then
                                x.Value = LSet(LTrim(RTrim(RS1.Fields("qtyprint").Value)), Len(x.Value))
                                tval(RecNo) = x.Value
                            ElseIf UCase(LTrim(RTrim(RS1.Fields("qtyalign").Value))) = "C" Then
                                tval(RecNo) = AlignCentre(LTrim(RTrim(x.Value)), Len(x.Value))
                            Else
                                x.Value = RSet(LTrim(RTrim(RS1.Fields("qtyprint").Value)), Len(x.Value))
                                tval(RecNo) = x.Value
                            End If
                        Else
                            tval(RecNo) = LTrim(RTrim(RS1.Fields("qtyprint").Value))
                        End If
                    Else
                        tval(RecNo) = " "
                    End If
                End If
            End If
            ' The free-goods label also depends on the quantity mode. In modes 1 and 3 it gets no
            ' column of its own. Instead it is joined onto the entry at the current RecNo, and the
            ' combined text is fitted into the 10-wide buffer. That entry is the quantity label
            ' only when the quantity column was enabled just before.
            If .Fields("free").Value = True Then
                If RS1.Fields("qtyfreelot").Value = 1 Or .Fields("qtyfreelot").Value = 3 Then
                    If Len(LTrim(RTrim(RS1.Fields("freeprint").Value))) > 0 Then
                        ' Leading padding from the earlier step is trimmed before joining, so it
                        ' does not count against the width. For example, a stored quantity label
                        ' of seven spaces then Qty, plus a free label of +Fr, gives Qty+Fr
                        ' right-aligned as four spaces then Qty+Fr. If the free label is blank,
                        ' the existing entry is left unchanged.
                        y.Value = RSet(LTrim(tval(RecNo)) + LTrim(RTrim(RS1.Fields("freeprint").Value)), Len(y.Value))
                        If UCase(LTrim(RTrim(RS1.Fields("qtyalign").Value))) = "L" Then
                            y.Value = LSet(LTrim(RTrim(tval(RecNo))) + LTrim(RTrim(RS1.Fields("freeprint").Value)), Len(y.Value))
                            tval(RecNo) = y.Value
                        ElseIf UCase(LTrim(RTrim(RS1.Fields("qtyalign").Value))) = "C" Then
                            tval(RecNo) = AlignCentre(LTrim(RTrim(y.Value)), Len(y.Value))
                        Else
                            y.Value = RSet(LTrim(tval(RecNo)) + LTrim(RTrim(RS1.Fields("freeprint").Value)), Len(y.Value))
                            tval(RecNo) = y.Value
                        End If
                    Else
                        tval(RecNo) = tval(RecNo)
                    End If
                ' Mode 2 adds a separate free column at freecol. It is right-aligned in 5
                ' characters unless qtyalign asks for left or centre, so the free column shares
                ' its alignment setting with the quantity column.
                ElseIf .Fields("qtyfreelot").Value = 2 Then
                    RecNo = RecNo + 1
                    Tabs(RecNo) = .Fields("freecol").Value
                    If Len(LTrim(RTrim(RS1.Fields("freeprint").Value))) > 0 Then
                        c.Value = RSet(LTrim(RTrim(RS1.Fields("freeprint").Value)), Len(c.Value))
                        If UCase(LTrim(RTrim(RS1.Fields("qtyalign").Value))) = "L" Then
                            c.Value = LSet(LTrim(RTrim(RS1.Fields("freeprint").Value)), Len(c.Value))
                            tval(RecNo) = c.Value
                        ElseIf UCase(LTrim(RTrim(RS1.Fields("qtyalign").Value))) = "C" Then
                            tval(RecNo) = AlignCentre(LTrim(RTrim(c.Value)), Len(c.Value))
                        Else
                            c.Value = RSet(LTrim(RTrim(RS1.Fields("freeprint").Value)), Len(c.Value))
                            tval(RecNo) = c.Value
                        End If
                    Else
                        tval(RecNo) = " "
                    End If
                ' Modes 6 to 8 add a separate free column. It follows the same width rules as the
                ' quantity label in these modes, including the 13-wide buffer for a qtysize of 10
                ' or more.
                ElseIf .Fields("qtyfreelot").Value = 6 Or .Fields("qtyfreelot").Value = 7 Or .Fields("qtyfreelot").Value = 8 Then
                    RecNo = RecNo + 1
                    Tabs(RecNo) = .Fields("freecol").Value
                    If Len(LTrim(RTrim(RS1.Fields("freeprint").Value))) > 0 Then
                        If RS1.Fields("qtysize").Value >= 10 Then
                            f.Value = RSet(LTrim(RTrim(RS1.Fields("freeprint").Value)), Len(f.Value))
                            tval(RecNo) = f.Value
                        ElseIf Not Len(LTrim(RTrim(RS1.Fields("freeprint").Value))) > Len(x.Value) Then
                            x.Value = RSet(LTrim(RTrim(RS1.Fields("freeprint").Value)), Len(x.Value))
                            If UCase(LTrim(RTrim(RS1.Fields("qtyalign").Value))) = "L" Then
                                x.Value = LSet(LTrim(RTrim(RS1.Fields("freeprint").Value)), Len(x.Value))
                                tval(RecNo) = x.Value
                            ElseIf UCase(LTrim(RTrim(RS1.Fields("qtyalign").Value))) = "C" Then
                                tval(RecNo) = AlignCentre(LTrim(RTrim(x.Value)), Len(x.Value))
                            Else
                                x.Value = RSet(LTrim(RTrim(RS1.Fields("freeprint").Value)), Len(x.Value))
                                tval(RecNo) = x.Value
                            End If
                        Else
                            tval(RecNo) = LTrim(RTrim(RS1.Fields("freeprint").Value))
                        End If

                    Else
                        tval(RecNo) = " "
                    End If
                End If
            End If

            ' Discount rate labels of up to 6 characters are right-aligned in 6 spaces; for
            ' example, Dis% becomes two spaces then Dis%. Longer labels are left unpadded.
            If .Fields("discountrate").Value = True Then
                RecNo = RecNo + 1
                Tabs(RecNo) = .Fields("discountratecol").Value
                If Len(LTrim(RTrim(RS1.Fields("discountrateprint").Value))) > 0 Then
                    If Not Len(LTrim(RTrim(RS1.Fields("discountrateprint").Value))) > Len(b.Value) Then
                        b.Value = RSet(LTrim(RTrim(RS1.Fields("discountrateprint").Value)), Len(b.Value))
                        tval(RecNo) = b.Value
                    Else
                        tval(RecNo) = LTrim(RTrim(RS1.Fields("discountrateprint").Value))
                    End If
                Else
                    tval(RecNo) = " "
                End If
            End If
            ' Trade discount labels use the 5-wide buffer with the same rule: padded when they
            ' fit, left whole otherwise.
            If .Fields("tradediscount").Value = True Then
                RecNo = RecNo + 1
                Tabs(RecNo) = .Fields("tradediscountcol").Value
                If Len(LTrim(RTrim(RS1.Fields("tradediscountprint").Value))) > 0 Then
                    If Not Len(LTrim(RTrim(RS1.Fields("tradediscountprint").Value))) > Len(c.Value) Then
                        c.Value = RSet(LTrim(RTrim(RS1.Fields("tradediscountprint").Value)), Len(c.Value))
                        tval(RecNo) = c.Value
                    Else
                        tval(RecNo) = LTrim(RTrim(RS1.Fields("tradediscountprint").Value))
                    End If
                Else
                    tval(RecNo) = " "
                End If
            End If
            ' Sale rate uses the same two-way width choice as trade rate. With a matching
            ' second-table row, SaleRateprintsize picks a buffer of width 5 to 9. Without a match,
            ' the label length chooses width 7 or 9.
            If .Fields("salerate").Value = True Then
                RecNo = RecNo + 1
                Tabs(RecNo) = .Fields("saleratecol").Value

                If RD1.RecordCount > 0 Then
                    If RS1.Fields("recordname").Value = RD1.Fields("recordname").Value Then
                        J5 = LTrim(RTrim(RS1.Fields("salerateprint").Value))
                        If RD1.Fields("SaleRateprintsize").Value <= 5 Then
                            c.Value = RSet(J5, Len(c.Value))
                            tval(RecNo) = c.Value
                        ElseIf RD1.Fields("SaleRateprintsize").Value = 6 Then
                            b.Value = RSet(J5, Len(b.Value))
                            tval(RecNo) = b.Value
                        ElseIf RD1.Fields("SaleRateprintsize").Value = 7 Then
                            x.Value = RSet(J5, Len(x.Value))
                            tval(RecNo) = x.Value
                        ElseIf RD1.Fields("SaleRateprintsize").Value = 8 Then
                            a.Value = RSet(J5, Len(a.Value))
                            tval(RecNo) = a.Value
                        ElseIf RD1.Fields("SaleRateprintsize").Value = 9 Then
                            Z.Value = RSet(J5, Len(Z.Value))
                            tval(RecNo) = Z.Value
                        Else
                            tval(RecNo) = LTrim(RTrim(RS1.Fields("salerateprint").Value))
                        End If
                    Else
                        If Len(LTrim(RTrim(RS1.Fields("salerateprint").Value))) > 0 Then
                            If Not Len(LTrim(RTrim(RS1.Fields("salerateprint").Value))) > Len(x.Value) Then
                                x.Value = RSet(LTrim(RTrim(RS1.Fields("salerateprint").Value)), Len(x.Value))
                                tval(RecNo) = x.Value
                            ElseIf Not Len(LTrim(RTrim(RS1.Fields("salerateprint").Value))) > Len(Z.Value) Then
                                Z.Value = RSet(LTrim(RTrim(RS1.Fields("salerateprint").Value)), Len(Z.Value))
                                tval(RecNo) = Z.Value
                            Else
                                tval(RecNo) = LTrim(RTrim(RS1.Fields("salerateprint").Value))
                            End If
                        Else
                            tval(RecNo) = " "
                        End If
                    End If
                Else
                    If Len(LTrim(RTrim(RS1.Fields("salerateprint").Value))) > 0 Then
                        If Not Len(LTrim(RTrim(RS1.Fields("salerateprint").Value))) > Len(x.Value) Then
                            x.Value = RSet(LTrim(RTrim(RS1.Fields("salerateprint").Value)), Len(x.Value))
                            tval(RecNo) = x.Value
                        ElseIf Not Len(LTrim(RTrim(RS1.Fields("salerateprint").Value))) > Len(Z.Value) Then
                            Z.Value = RSet(LTrim(RTrim(RS1.Fields("salerateprint").Value)), Len(Z.Value))
                            tval(RecNo) = Z.Value
                        Else
                            tval(RecNo) = LTrim(RTrim(RS1.Fields("salerateprint").Value))
                        End If
                    Else
                        tval(RecNo) = " "
                    End If
                End If
            End If
            If .Fields("amountrate").Value = True Then
                RecNo = RecNo + 1
                Tabs(RecNo) = .Fields("amountratecol").Value
                If Len(LTrim(RTrim(RS1.Fields("amountrateprint").Value))) > 0 Then
                    ' The length test compares against the 7-wide buffer, but the label is padded
                    ' into the 9-wide one. So a label of up to 7 characters gets at least two
                    ' leading spaces; for example, Amount becomes three spaces then Amount. Labels
                    ' of 8 or more characters are left unpadded.
                    If Not Len(LTrim(RTrim(RS1.Fields("amountrateprint").Value))) > Len(x.Value) Then
                        Z.Value = RSet(LTrim(RTrim(RS1.Fields("amountrateprint").Value)), Len(Z.Value))
                        tval(RecNo) = Z.Value
                    Else
                        tval(RecNo) = LTrim(RTrim(RS1.Fields("amountrateprint").Value))
                    End If
                Else
                    tval(RecNo) = " "
                End If
            End If
            If .Fields("mfgdate").Value = True Then
                RecNo = RecNo + 1
                Tabs(RecNo) = .Fields("mfgdatecol").Value
                If Len(LTrim(RTrim(RS1.Fields("mfgdateprint").Value))) > 0 Then
                    tval(RecNo) = LTrim(RTrim(RS1.Fields("mfgdateprint").Value))
                Else
                    tval(RecNo) = " "
                End If
            End If

            ' Tax rate always pads, even an empty label. A taxprintsize of 5 or less gives width
            ' 5, and sizes 6 and 7 give those widths. Every other size, including 8 and anything
            ' above 9, uses the 9-wide buffer.
            If .Fields("taxrate").Value = True Then
                RecNo = RecNo + 1
                Tabs(RecNo) = .Fields("taxratecol").Value
                If Len(LTrim(RTrim(RS1.Fields("taxrateprint").Value))) > 0 Then
                    ' Only trailing spaces are removed here. The 5-wide case then trims leading
                    ' spaces too. The other sizes keep leading spaces unless an alignment code
                    ' trims the text again.
                    J9 = RTrim(RS1.Fields("taxrateprint").Value)
                Else
                    J9 = " "
                End If
                If RS1.Fields("taxprintsize").Value <= 5 Then
                    c.Value = LTrim(RTrim(J9))
                    ' A taxalign of L, R or C re-trims the text and aligns it within the buffer.
                    ' Any other code keeps the buffer's own layout, with the text at the left and
                    ' spaces after it. For example, Tax with size 7 and R becomes four spaces then
                    ' Tax.
                    If UCase(RS1.Fields("taxalign").Value) = "L" Then
                        c.Value = LSet(LTrim(RTrim(c.Value)), Len(c.Value))
                    ElseIf UCase(RS1.Fields("taxalign").Value) = "R" Then
                        c.Value = RSet(LTrim(RTrim(c.Value)), Len(c.Value))
                    ElseIf UCase(RS1.Fields("taxalign").Value) = "C" Then
                        c.Value = AlignCentre(c.Value, Len(c.Value))
                    End If
                    tval(RecNo) = c.Value
                ElseIf RS1.Fields("taxprintsize").Value = 6 Then
                    b.Value = J9
                    If UCase(RS1.Fields("taxalign").Value) = "L" Then
                        b.Value = LSet(LTrim(RTrim(b.Value)), Len(b.Value))
                    ElseIf UCase(RS1.Fields("taxalign").Value) = "R" Then
                        b.Value = RSet(LTrim(RTrim(b.Value)), Len(b.Value))
                    ElseIf UCase(RS1.Fields("taxalign").Value) = "C" Then
                        b.Value = AlignCentre(b.Value, Len(b.Value))
                    End If
                    tval(RecNo) = b.Value
                ElseIf RS1.Fields("taxprintsize").Value = 7 Then
                    x.Value = J9
                    If UCase(RS1.Fields("taxalign").Value) = "L" Then
                        x.Value = LSet(LTrim(RTrim(x.Value)), Len(x.Value))
                    ElseIf UCase(RS1.Fields("taxalign").Value) = "R" Then
                        x.Value = RSet(LTrim(RTrim(x.Value)), Len(x.Value))
                    ElseIf UCase(RS1.Fields("taxalign").Value) = "C" Then
                        x.Value = AlignCentre(x.Value, Len(x.Value))
                    End If
                    tval(RecNo) = x.Value
                Else
                    Z.Value = J9
                    If UCase(RS1.Fields("taxalign").Value) = "L" Then
                        Z.Value = LSet(LTrim(RTrim(Z.Value)), Len(Z.Value))
                    ElseIf UCase(RS1.Fields("taxalign").Value) = "R" Then
                        Z.Value = RSet(LTrim(RTrim(Z.Value)), Len(Z.Value))
                    ElseIf UCase(RS1.Fields("taxalign").Value) = "C" Then
                        Z.Value = AlignCentre(Z.Value, Len(Z.Value))
                    End If
                    tval(RecNo) = Z.Value
                End If
            End If
            If .Fields("leakage").Value = True Then
                RecNo = RecNo + 1
                Tabs(RecNo) = .Fields("leakagecol").Value
                If Len(LTrim(RTrim(RS1.Fields("leakageprint").Value))) > 0 Then
                    tval(RecNo) = LTrim(RTrim(RS1.Fields("leakageprint").Value))
                Else
                    tval(RecNo) = " "
                End If
            End If
            If .Fields("short").Value = True Then
                RecNo = RecNo + 1
                Tabs(RecNo) = .Fields("shortcol").Value
                If Len(LTrim(RTrim(RS1.Fields("shortprint").Value))) > 0 Then
                    ' Same 7-against-9 rule as the amount column: a label that fits in 7
                    ' characters is right-aligned in 9.
                    If Not Len(LTrim(RTrim(RS1.Fields("shortprint").Value))) > Len(x.Value) Then
                        Z.Value = RSet(LTrim(RTrim(RS1.Fields("shortprint").Value)), Len(Z.Value))
                        tval(RecNo) = Z.Value
                    Else
                        tval(RecNo) = LTrim(RTrim(RS1.Fields("shortprint").Value))
                    End If
                Else
                    tval(RecNo) = " "
                End If
            End If

            ' Net sale rate is right-aligned in the 7-wide buffer when it fits, and left unpadded
            ' otherwise.
            If .Fields("netsalerate").Value = True Then
                RecNo = RecNo + 1
                Tabs(RecNo) = .Fields("netsaleratecol").Value
                If Len(LTrim(RTrim(RS1.Fields("netsalerateprint").Value))) > 0 Then
                    If Not Len(LTrim(RTrim(RS1.Fields("netsalerateprint").Value))) > Len(x.Value) Then
                        x.Value = RSet(LTrim(RTrim(RS1.Fields("netsalerateprint").Value)), Len(x.Value))
                        tval(RecNo) = x.Value
                    Else
                        tval(RecNo) = LTrim(RTrim(RS1.Fields("netsalerateprint").Value))
                    End If
                Else
                    tval(RecNo) = " "
                End If
            End If
            If .Fields("netsaleamount").Value = True Then
                RecNo = RecNo + 1
                Tabs(RecNo) = .Fields("netsaleamountcol").Value
                If Len(LTrim(RTrim(RS1.Fields("netsaleamountprint").Value))) > 0 Then
                    ' Net sale amount follows the same 7-against-9 rule as the amount and short
                    ' columns.
                    If Not Len(LTrim(RTrim(RS1.Fields("netsaleamountprint").Value))) > Len(x.Value) Then
                        Z.Value = RSet(LTrim(RTrim(RS1.Fields("netsaleamountprint").Value)), Len(Z.Value))
                        tval(RecNo) = Z.Value
                    Else
                        tval(RecNo) = LTrim(RTrim(RS1.Fields("netsaleamountprint").Value))
                    End If
                Else
                    tval(RecNo) = " "
                End If
            End If
            If .Fields("discountamount").Value = True Then
                RecNo = RecNo + 1
                Tabs(RecNo) = .Fields("discountamountcol").Value
                If Len(LTrim(RTrim(RS1.Fields("discountamountprint").Value))) > 0 Then
                    ' Discount amount is right-aligned in 7 characters when it fits; for example,
                    ' Disc Amt has 8 characters and stays unpadded.
                    If Not Len(LTrim(RTrim(RS1.Fields("discountamountprint").Value))) > Len(x.Value) Then
                        x.Value = RSet(LTrim(RTrim(RS1.Fields("discountamountprint").Value)), Len(x.Value))
                        tval(RecNo) = x.Value
                    Else
                        tval(RecNo) = LTrim(RTrim(RS1.Fields("discountamountprint").Value))
                    End If
                Else
                    tval(RecNo) = " "
                End If
            End If

            If .Fields("taxamount").Value = True Then
                RecNo = RecNo + 1
                Tabs(RecNo) = .Fields("taxamountcol").Value
                If Len(LTrim(RTrim(RS1.Fields("taxamountprint").Value))) > 0 Then
                    ' Tax amount uses the same fit-in-7 rule as discount amount.
                    If Not Len(LTrim(RTrim(RS1.Fields("taxamountprint").Value))) > Len(x.Value) Then
                        x.Value = RSet(LTrim(RTrim(RS1.Fields("taxamountprint").Value)), Len(x.Value))
                        tval(RecNo) = x.Value
                    Else
                        tval(RecNo) = LTrim(RTrim(RS1.Fields("taxamountprint").Value))
                    End If
                Else
                    tval(RecNo) = " "
                End If
            End If

            If .Fields("batchtoprint").Value = True Then
                RecNo = RecNo + 1
                Tabs(RecNo) = .Fields("batchtoprintcol").Value
                ' This column's label is read from batchtoprintname and is never padded.
                If Len(LTrim(RTrim(RS1.Fields("batchtoprintname").Value))) > 0 Then
                    tval(RecNo) = LTrim(RTrim(RS1.Fields("batchtoprintname").Value))
                Else
                    tval(RecNo) = " "
                End If
            End If

            ' Pack quantity follows the same size and alignment scheme as tax rate. Sizes of 5 or
            ' less, 6, and 7 get their own widths, and every other size gets width 9. L, R or C
            ' set the alignment, and any other code keeps the buffer's left layout.
            If .Fields("PackQty").Value = True Then
                RecNo = RecNo + 1
                Tabs(RecNo) = .Fields("PackQtycol").Value
                If Len(LTrim(RTrim(RS1.Fields("Packqtyprint").Value))) > 0 Then
                    J9 = RTrim(RS1.Fields("PackQtyprint").Value)
                Else
                    J9 = " "
                End If
                If RS1.Fields("PackQtyPrintsize").Value <= 5 Then
                    c.Value = LTrim(RTrim(J9))
                    If UCase(RS1.Fields("PackQtyalign").Value) = "L" Then
                        c.Value = LSet(LTrim(RTrim(c.Value)), Len(c.Value))
                    ElseIf UCase(RS1.Fields("PackQtyalign").Value) = "R" Then
                        c.Value = RSet(LTrim(RTrim(c.Value)), Len(c.Value))
                    ElseIf UCase(RS1.Fields("PackQtyalign").Value) = "C" Then
                        c.Value = AlignCentre(c.Value, Len(c.Value))
                    End If
                    tval(RecNo) = c.Value
                ElseIf RS1.Fields("PackQtyPrintsize").Value = 6 Then
                    b.Value = J9
                    If UCase(RS1.Fields("PackQtyalign").Value) = "L" Then
                        b.Value = LSet(LTrim(RTrim(b.Value)), Len(b.Value))
                    ElseIf UCase(RS1.Fields("PackQtyalign").Value) = "R" Then
                        b.Value = RSet(LTrim(RTrim(b.Value)), Len(b.Value))
                    ElseIf UCase(RS1.Fields("PackQtyalign").Value) = "C" Then
                        b.Value = AlignCentre(b.Value, Len(b.Value))
                    End If
                    tval(RecNo) = b.Value
                ElseIf RS1.Fields("PackQtyprintsize").Value = 7 Then
                    x.Value = J9
                    If UCase(RS1.Fields("PackQtyalign").Value) = "L" Then
                        x.Value = LSet(LTrim(RTrim(x.Value)), Len(x.Value))
                    ElseIf UCase(RS1.Fields("PackQtyalign").Value) = "R" Then
                        x.Value = RSet(LTrim(RTrim(x.Value)), Len(x.Value))
                    ElseIf UCase(RS1.Fields("PackQtyalign").Value) = "C" Then
                        x.Value = AlignCentre(x.Value, Len(x.Value))
                    End If
                    tval(RecNo) = x.Value
                Else
                    Z.Value = J9
                    If UCase(RS1.Fields("PackQtyalign").Value) = "L" Then
                        Z.Value = LSet(LTrim(RTrim(Z.Value)), Len(Z.Value))
                    ElseIf UCase(RS1.Fields("PackQtyalign").Value) = "R" Then
                        Z.Value = RSet(LTrim(RTrim(Z.Value)), Len(Z.Value))
                    ElseIf UCase(RS1.Fields("PackQtyalign").Value) = "C" Then
                        Z.Value = AlignCentre(Z.Value, Len(Z.Value))
                    End If
                    tval(RecNo) = Z.Value
                End If
            End If

            ' Product code uses the same size and alignment scheme, read from its own ProductCode
            ' fields.
            If .Fields("ProductCode").Value = True Then
                RecNo = RecNo + 1
                Tabs(RecNo) = .Fields("ProductCodecol").Value

                If Len(LTrim(RTrim(RS1.Fields("ProductCodeprint").Value))) > 0 Then
                    J9 = RTrim(RS1.Fields("ProductCodeprint").Value)
                Else
                    J9 = " "
                End If
                If RS1.Fields("ProductCodeprintsize").Value <= 5 Then
                    c.Value = LTrim(RTrim(J9))
                    If UCase(RS1.Fields("ProductCodeAlign").Value) = "L" Then
                        c.Value = LSet(LTrim(RTrim(c.Value)), Len(c.Value))
                    ElseIf UCase(RS1.Fields("ProductCodeAlign").Value) = "R" Then
                        c.Value = RSet(LTrim(RTrim(c.Value)), Len(c.Value))
                    ElseIf UCase(RS1.Fields("ProductCodeAlign").Value) = "C" Then
                        c.Value = AlignCentre(c.Value, Len(c.Value))
                    End If
                    tval(RecNo) = c.Value
                ElseIf RS1.Fields("ProductCodeprintsize").Value = 6 Then
                    b.Value = J9
                    If UCase(RS1.Fields("ProductCodeAlign").Value) = "L" Then
                        b.Value = LSet(LTrim(RTrim(b.Value)), Len(b.Value))
                    ElseIf UCase(RS1.Fields("ProductCodeAlign").Value) = "R" Then
                        b.Value = RSet(LTrim(RTrim(b.Value)), Len(b.Value))
                    ElseIf UCase(RS1.Fields("ProductCodeAlign").Value) = "C" Then
                        b.Value = AlignCentre(b.Value, Len(b.Value))
                    End If
                    tval(RecNo) = b.Value
                ElseIf RS1.Fields("ProductCodeprintsize").Value = 7 Then
                    x.Value = J9
                    If UCase(RS1.Fields("ProductCodeAlign").Value) = "L" Then
                        x.Value = LSet(LTrim(RTrim(x.Value)), Len(x.Value))
                    ElseIf UCase(RS1.Fields("ProductCodeAlign").Value) = "R" Then
                        x.Value = RSet(LTrim(RTrim(x.Value)), Len(x.Value))
                    ElseIf UCase(RS1.Fields("ProductCodeAlign").Value) = "C" Then
                        x.Value = AlignCentre(x.Value, Len(x.Value))
                    End If
                    tval(RecNo) = x.Value

                Else
                    Z.Value = J9
                    If UCase(RS1.Fields("ProductCodeAlign").Value) = "L" Then
                        Z.Value = LSet(LTrim(RTrim(Z.Value)), Len(Z.Value))
                    ElseIf UCase(RS1.Fields("ProductCodeAlign").Value) = "R" Then
                        Z.Value = RSet(LTrim(RTrim(Z.Value)), Len(Z.Value))
                    ElseIf UCase(RS1.Fields("ProductCodeAlign").Value) = "C" Then
                        Z.Value = AlignCentre(Z.Value, Len(Z.Value))
                    End If
                    tval(RecNo) = Z.Value
                End If

            End If
            If .Fields("DiscountRs").Value = True Then
                RecNo = RecNo + 1
                Tabs(RecNo) = .Fields("DiscountRscol").Value
                If Len(LTrim(RTrim(RS1.Fields("DiscountRsprint").Value))) > 0 Then
                    J9 = RTrim(RS1.Fields("DiscountRsprint").Value)
                Else
                    J9 = " "
                End If
                ' The Rs discount column has a size setting but no alignment setting, so every
                ' size right-aligns. For example, size 7 with Disc gives three spaces then Disc,
                ' and sizes of 8 or more use the 9-wide buffer.
                If RS1.Fields("DiscountRsPrintsize").Value <= 5 Then
                    c.Value = LTrim(RTrim(J9))
                    c.Value = RSet(LTrim(RTrim(c.Value)), Len(c.Value))
                    tval(RecNo) = c.Value
                ElseIf RS1.Fields("DiscountRsPrintsize").Value = 6 Then
                    b.Value = J9
                    b.Value = RSet(LTrim(RTrim(b.Value)), Len(b.Value))
                    tval(RecNo) = b.Value
                ElseIf RS1.Fields("DiscountRsprintsize").Value = 7 Then
                    x.Value = J9
                    x.Value = RSet(LTrim(RTrim(x.Value)), Len(x.Value))
                    tval(RecNo) = x.Value
                Else
                    Z.Value = J9
                    Z.Value = RSet(LTrim(RTrim(Z.Value)), Len(Z.Value))
                    tval(RecNo) = Z.Value
                End If
            End If
            If .Fields("PackInv").Value = True Then
                RecNo = RecNo + 1
                Tabs(RecNo) = .Fields("PackInvCol").Value
                If Len(LTrim(RTrim(RS1.Fields("PackInvPrint").Value))) > 0 Then
                    tval(RecNo) = LTrim(RTrim(RS1.Fields("PackInvPrint").Value))
                Else
                    tval(RecNo) = " "
                End If
            End If

        End With

        ' Second-table columns are added only when that table returned a row and its record name
        ' matches the first row's, after trimming and upper-casing both sides. With no match, only
        ' the first table's entries are sorted and counted.
        If RD1.RecordCount > 0 Then
            K2 = ""
            K2 = RD1.Fields("recordname").Value
            If UCase(LTrim(RTrim(RS1.Fields("recordname").Value))) = UCase(LTrim(RTrim(K2))) Then
                With RD1
                    ' Most second-table columns take their width only from their own print size,
                    ' always right-aligned. A size of 5 or less gives width 5, sizes 6 and 7 give
                    ' those widths, and any other size gives the 9-wide buffer.
                    If .Fields("discountrsqty").Value = True Then
                        RecNo = RecNo + 1
                        Tabs(RecNo) = .Fields("discountrsqtycol").Value
                        If Len(LTrim(RTrim(RD1.Fields("discountrsqtyprint").Value))) > 0 Then
                            ' For example, size 6 with the label RsQty pads it to one space then
                            ' RsQty. Size 8 would use the 9-wide buffer, giving four spaces then
                            ' RsQty.
                            If RD1.Fields("DiscountRsqtyprintsize").Value <= 5 Then
                                c.Value = RSet(LTrim(RTrim(RD1.Fields("discountrsqtyprint").Value)), Len(c.Value))
                                tval(RecNo) = c.Value
                            ElseIf RD1.Fields("DiscountRsqtyprintsize").Value = 6 Then
                                b.Value = RSet(LTrim(RTrim(RD1.Fields("discountrsqtyprint").Value)), Len(b.Value))
                                tval(RecNo) = b.Value
                            ElseIf RD1.Fields("DiscountRsqtyprintsize").Value = 7 Then
                                x.Value = RSet(LTrim(RTrim(RD1.Fields("discountrsqtyprint").Value)), Len(x.Value))
                                tval(RecNo) = x.Value
                            Else
                                Z.Value = RSet(LTrim(RTrim(RD1.Fields("discountrsqtyprint").Value)), Len(Z.Value))
                                tval(RecNo) = Z.Value
                            End If
                        Else
                            tval(RecNo) = " "
                        End If
                    End If
                    ' The trade discount amount takes its width from tradedisamtsize, using the
                    ' same size-to-width mapping.
                    If .Fields("tradedisamt").Value = True Then
                        RecNo = RecNo + 1
                        Tabs(RecNo) = .Fields("tradedisamtcol").Value
                        If Len(LTrim(RTrim(RD1.Fields("tradedisamtprintname").Value))) > 0 Then
                            If RD1.Fields("tradedisamtsize").Value <= 5 Then
                                c.Value = RSet(LTrim(RTrim(RD1.Fields("tradedisamtprintname").Value)), Len(c.Value))
                                tval(RecNo) = c.Value
                            ElseIf RD1.Fields("tradedisamtsize").Value = 6 Then
                                b.Value = RSet(LTrim(RTrim(RD1.Fields("tradedisamtprintname").Value)), Len(b.Value))
                                tval(RecNo) = b.Value
                            ElseIf RD1.Fields("tradedisamtsize").Value = 7 Then
                                x.Value = RSet(LTrim(RTrim(RD1.Fields("tradedisamtprintname").Value)), Len(x.Value))
                                tval(RecNo) = x.Value
                            Else
                                Z.Value = RSet(LTrim(RTrim(RD1.Fields("tradedisamtprintname").Value)), Len(Z.Value))
                                tval(RecNo) = Z.Value
                            End If
                        Else
                            tval(RecNo) = " "
                        End If
                    End If
                    ' Total quantity ignores any print size and fits its label into 7 characters
                    ' when it can, leaving longer labels whole.
                    If .Fields("Totqty").Value = True Then
                        x.Value = " "
                        RecNo = RecNo + 1
                        Tabs(RecNo) = .Fields("Totqtycol").Value
                        If Len(LTrim(RTrim(RD1.Fields("Totqtyprint").Value))) > 0 Then
                            If Not Len(LTrim(RTrim(RD1.Fields("Totqtyprint").Value))) > Len(x.Value) Then
                                x.Value = RSet(LTrim(RTrim(RD1.Fields("Totqtyprint").Value)), Len(x.Value))
                                tval(RecNo) = x.Value
                            Else
                                tval(RecNo) = LTrim(RTrim(RD1.Fields("Totqtyprint").Value))
                            End If
                        Else
                            tval(RecNo) = " "
                        End If
                    End If

                    ' Size columns come from the SizeMaster rows rather than a single setting.
                    ' Each row adds one column labelled with its trimmed size name, starting at
                    ' DSizecol and stepping right by DSizeprintsize positions.
                    If .Fields("Dsize").Value = True Then
                        J1 = DbSizeMas.OpenRecordset("select SizeMaster.* from  SizeMaster", Microsoft.Office.Interop.Access.Dao.RecordsetTypeEnum.dbOpenDynaset)

                        ' Moving to the last record makes the DAO RecordCount reflect all rows,
                        ' and the cursor then returns to the first row for the loop. On an empty
                        ' table, MoveFirst raises an error that the handler continues past, and
                        ' since EOF is True the loop adds nothing.
                        If J1.RecordCount > 0 Then J1.MoveLast()

                        J1.MoveFirst()

                        K1 = RD1.Fields("DSizecol").Value
                        J3 = RD1.Fields("DSizeprintsize").Value
                        ' A size of 0 would place every size column at the same position, so a
                        ' step of 3 is used instead. For example, DSizecol 40 with size 4 and the
                        ' sizes S, M and L gives columns 40, 44 and 48.
                        If J3 = 0 Then J3 = 3

                        While J1.EOF = False
                            RecNo = RecNo + 1
                            Tabs(RecNo) = K1
                            tval(RecNo) = LTrim(RTrim(J1.Fields("size").Value))
                            K1 = K1 + J3

                            J1.MoveNext()
                        End While
                    End If

                    If .Fields("MrpTotal").Value = True Then
                        a.Value = " "
                        RecNo = RecNo + 1
                        Tabs(RecNo) = .Fields("MrpTotalcol").Value
                        ' The MRP total label is right-aligned in 8 characters when it fits, and
                        ' left unpadded otherwise.
                        If Len(LTrim(RTrim(RD1.Fields("MrpTotalprint").Value))) > 0 Then
                            If Not Len(LTrim(RTrim(RD1.Fields("MrpTotalprint").Value))) > Len(a.Value) Then
                                a.Value = RSet(LTrim(RTrim(RD1.Fields("MrpTotalprint").Value)), Len(a.Value))
                                tval(RecNo) = a.Value
                            Else
                                tval(RecNo) = LTrim(RTrim(RD1.Fields("MrpTotalprint").Value))
                            End If
                        Else
                            tval(RecNo) = " "
                        End If
                    End If
                    ' Excise, DisForNet and FreeAmt each read their own print size and share the
                    ' size-to-width mapping of the other second-table amounts.
                    If .Fields("excise").Value = True Then
                        RecNo = RecNo + 1
                        Tabs(RecNo) = .Fields("excisecol").Value
                        If Len(LTrim(RTrim(RD1.Fields("exciseprint").Value))) > 0 Then
                            If RD1.Fields("exciseprintsize").Value <= 5 Then
                                c.Value = RSet(LTrim(RTrim(RD1.Fields("exciseprint").Value)), Len(c.Value))
                                tval(RecNo) = c.Value
                            ElseIf RD1.Fields("exciseprintsize").Value = 6 Then
                                b.Value = RSet(LTrim(RTrim(RD1.Fields("exciseprint").Value)), Len(b.Value))
                                tval(RecNo) = b.Value
                            ElseIf RD1.Fields("exciseprintsize").Value = 7 Then
                                x.Value = RSet(LTrim(RTrim(RD1.Fields("exciseprint").Value)), Len(x.Value))
                                tval(RecNo) = x.Value
                            Else
                                Z.Value = RSet(LTrim(RTrim(RD1.Fields("exciseprint").Value)), Len(Z.Value))
                                tval(RecNo) = Z.Value
                            End If
                        Else
                            tval(RecNo) = " "
                        End If
                    End If
                    If .Fields("DisForNet").Value = True Then
                        RecNo = RecNo + 1
                        Tabs(RecNo) = .Fields("DisForNetcol").Value
                        If Len(LTrim(RTrim(RD1.Fields("DisForNetprint").Value))) > 0 Then
                            If RD1.Fields("DisForNetprintsize").Value <= 5 Then
                                c.Value = RSet(LTrim(RTrim(RD1.Fields("DisForNetprint").Value)), Len(c.Value))
                                tval(RecNo) = c.Value
                            ElseIf RD1.Fields("DisForNetprintsize").Value = 6 Then
                                b.Value = RSet(LTrim(RTrim(RD1.Fields("DisForNetprint").Value)), Len(b.Value))
                                tval(RecNo) = b.Value
                            ElseIf RD1.Fields("DisForNetprintsize").Value = 7 Then
                                x.Value = RSet(LTrim(RTrim(RD1.Fields("DisForNetprint").Value)), Len(x.Value))
                                tval(RecNo) = x.Value
                            Else
                                Z.Value = RSet(LTrim(RTrim(RD1.Fields("DisForNetprint").Value)), Len(Z.Value))
                                tval(RecNo) = Z.Value
                            End If
                        Else
                            tval(RecNo) = " "
                        End If
                    End If
                    If .Fields("FreeAmt").Value = True Then
                        RecNo = RecNo + 1
                        Tabs(RecNo) = .Fields("FreeAmtcol").Value
                        If Len(LTrim(RTrim(RD1.Fields("FreeAmtprint").Value))) > 0 Then
                            If RD1.Fields("FreeAmtprintsize").Value <= 5 Then
                                c.Value = RSet(LTrim(RTrim(RD1.Fields("FreeAmtprint").Value)), Len(c.Value))
                                tval(RecNo) = c.Value
                            ElseIf RD1.Fields("FreeAmtprintsize").Value = 6 Then
                                b.Value = RSet(LTrim(RTrim(RD1.Fields("FreeAmtprint").Value)), Len(b.Value))
                                tval(RecNo) = b.Value
                            ElseIf RD1.Fields("FreeAmtprintsize").Value = 7 Then
                                x.Value = RSet(LTrim(RTrim(RD1.Fields("FreeAmtprint").Value)), Len(x.Value))
                                tval(RecNo) = x.Value
                            Else
                                Z.Value = RSet(LTrim(RTrim(RD1.Fields("FreeAmtprint").Value)), Len(Z.Value))
                                tval(RecNo) = Z.Value
                            End If
                        Else
                            tval(RecNo) = " "
                        End If
                    End If
                    ' Godown and rack labels are cut to their print size with Mid rather than
                    ' padded. For example, a size of 3 keeps only the first 3 characters of a
                    ' longer name. When the name is blank, the position is still recorded but no
                    ' label is assigned, so the entry keeps the caller's value.
                    If .Fields("Godown").Value = True Then
                        RecNo = RecNo + 1
                        Tabs(RecNo) = .Fields("Godowncol").Value
                        If Len(LTrim(RTrim(RD1.Fields("GodownPrintname").Value))) > 0 Then
                            K1 = RTrim(RD1.Fields("GodownprintName").Value)
                            tval(RecNo) = Mid(K1, 1, RD1.Fields("GodownPrintSize").Value)
                        End If
                    End If

                    If .Fields("Rack").Value = True Then
                        RecNo = RecNo + 1
                        Tabs(RecNo) = .Fields("Rackcol").Value
                        If Len(LTrim(RTrim(RD1.Fields("RackPrintName").Value))) > 0 Then
                            K2 = RTrim(RD1.Fields("RackprintName").Value)
                            tval(RecNo) = Mid(K2, 1, RD1.Fields("RackPrintSize").Value)
                        End If
                    End If

                    ' The instrate and trateamount columns use the same right-aligned size mapping
                    ' as the other second-table amounts.
                    If .Fields("instrate").Value = True Then
                        RecNo = RecNo + 1
                        Tabs(RecNo) = .Fields("instratecol").Value
                        If Len(LTrim(RTrim(RD1.Fields("instrateprint").Value))) > 0 Then
                            If RD1.Fields("instrateprintsize").Value <= 5 Then
                                c.Value = RSet(LTrim(RTrim(RD1.Fields("instrateprint").Value)), Len(c.Value))
                                tval(RecNo) = c.Value
                            ElseIf RD1.Fields("instrateprintsize").Value = 6 Then
                                b.Value = RSet(LTrim(RTrim(RD1.Fields("instrateprint").Value)), Len(b.Value))
                                tval(RecNo) = b.Value
                            ElseIf RD1.Fields("instrateprintsize").Value = 7 Then
                                x.Value = RSet(LTrim(RTrim(RD1.Fields("instrateprint").Value)), Len(x.Value))
                                tval(RecNo) = x.Value
                            Else
                                Z.Value = RSet(LTrim(RTrim(RD1.Fields("instrateprint").Value)), Len(Z.Value))
                                tval(RecNo) = Z.Value
                            End If
                        Else
                            tval(RecNo) = " "
                        End If
                    End If
                    If .Fields("trateamount").Value = True Then
                        RecNo = RecNo + 1
                        Tabs(RecNo) = .Fields("trateamountcol").Value
                        If Len(LTrim(RTrim(RD1.Fields("trateamountprint").Value))) > 0 Then
                            If RD1.Fields("trateamountprintsize").Value <= 5 Then
                                c.Value = RSet(LTrim(RTrim(RD1.Fields("trateamountprint").Value)), Len(c.Value))
                                tval(RecNo) = c.Value
                            ElseIf RD1.Fields("trateamountprintsize").Value = 6 Then
                                b.Value = RSet(LTrim(RTrim(RD1.Fields("trateamountprint").Value)), Len(b.Value))
                                tval(RecNo) = b.Value
                            ElseIf RD1.Fields("trateamountprintsize").Value = 7 Then
                                x.Value = RSet(LTrim(RTrim(RD1.Fields("trateamountprint").Value)), Len(x.Value))
                                tval(RecNo) = x.Value
                            Else
                                Z.Value = RSet(LTrim(RTrim(RD1.Fields("trateamountprint").Value)), Len(Z.Value))
                                tval(RecNo) = Z.Value
                            End If
                        Else
                            tval(RecNo) = " "
                        End If
                    End If
                    ' The rplqty label reuses the first table's quantity mode. In modes 6, 7 and 8
                    ' it follows the quantity rules, including qtysize and qtyalign. Other modes
                    ' use rplqtyprintsize with the usual right-aligned widths of 5, 6, 7 or 9.
                    If .Fields("rplqty").Value = True Then
                        RecNo = RecNo + 1
                        Tabs(RecNo) = .Fields("rplqtycol").Value
                        If RS1.Fields("qtyfreelot").Value = 6 Or RS1.Fields("qtyfreelot").Value = 7 Or RS1.Fields("qtyfreelot").Value = 8 Then
                            If Len(LTrim(RTrim(RD1.Fields("rplqtyprint").Value))) > 0 Then
                                If RS1.Fields("qtysize").Value >= 10 Then
                                    f.Value = RSet(LTrim(RTrim(RD1.Fields("rplqtyprint").Value)), Len(f.Value))
                                    tval(RecNo) = f.Value
                                ElseIf Not Len(LTrim(RTrim(RD1.Fields("rplqtyprint").Value))) > Len(x.Value) Then
                                    x.Value = RSet(LTrim(RTrim(RD1.Fields("rplqtyprint").Value)), Len(x.Value))
                                    If UCase(LTrim(RTrim(RS1.Fields("qtyalign").Value))) = "L" Then
                                        x.Value = LSet(LTrim(RTrim(RD1.Fields("rplqtyprint").Value)), Len(x.Value))
                                        tval(RecNo) = x.Value
                                    ElseIf UCase(LTrim(RTrim(RS1.Fields("qtyalign").Value))) = "C" Then
                                        tval(RecNo) = AlignCentre(LTrim(RTrim(x.Value)), Len(x.Value))
                                    Else
                                        x.Value = RSet(LTrim(RTrim(RD1.Fields("rplqtyprint").Value)), Len(x.Value))
                                        tval(RecNo) = x.Value
                                    End If
                                Else
                                    tval(RecNo) = LTrim(RTrim(RD1.Fields("rplqtyprint").Value))
                                End If

                            Else
                                tval(RecNo) = " "
                            End If
                        Else
                            If Len(LTrim(RTrim(RD1.Fields("rplqtyprint").Value))) > 0 Then
                                If RD1.Fields("rplqtyprintsize").Value <= 5 Then
                                    c.Value = RSet(LTrim(RTrim(RD1.Fields("rplqtyprint").Value)), Len(c.Value))
                                    tval(RecNo) = c.Value
                                ElseIf RD1.Fields("rplqtyprintsize").Value = 6 Then
                                    b.Value = RSet(LTrim(RTrim(RD1.Fields("rplqtyprint").Value)), Len(b.Value))
                                    tval(RecNo) = b.Value
                                ElseIf RD1.Fields("rplqtyprintsize").Value = 7 Then
                                    x.Value = RSet(LTrim(RTrim(RD1.Fields("rplqtyprint").Value)), Len(x.Value))
                                    tval(RecNo) = x.Value
                                Else
                                    Z.Value = RSet(LTrim(RTrim(RD1.Fields("rplqtyprint").Value)), Len(Z.Value))
                                    tval(RecNo) = Z.Value
                                End If
                            Else
                                tval(RecNo) = " "
                            End If
                        End If
                    End If
                End With
            End If

        End If

        ' A bubble sort orders the entries by column position, moving each label with its position
        ' so the pairs stay matched. Only strictly greater positions are swapped, so entries
        ' sharing a position keep the order in which they were added. For example, positions 30,
        ' 10 and 20 with labels A, B and C end as 10, 20 and 30 with B, C and A. With a count of 0
        ' or 1, the outer loop does not run.
        For J2 = 1 To RecNo - 1
            For J3 = 1 To RecNo - J2
                If Tabs(J3) > Tabs(J3 + 1) Then
                    K2 = Tabs(J3)
                    Tabs(J3) = Tabs(J3 + 1)
                    Tabs(J3 + 1) = K2
                    K1 = tval(J3)
                    tval(J3) = tval(J3 + 1)
                    tval(J3 + 1) = K1
                End If
            Next
        Next
        RS1.Close()
        RD1.Close()
        ' Returns the final RecNo as an Object. It counts every filled pair, including the size
        ' columns.
        Return RecNo
    End Function

End Module
