' Saves a grid's chosen columns as a named report definition, and writes a plain-text letter
' heading to a file. SaveReport first deletes any report rows whose name matches the grid's parent
' caption, along with their detail rows. It then inserts a new report row with the next serial
' number and the dialog's settings, plus one detail row per marked column. PrintLetterFormat
' either passes the job to PrintLetterFormatCustomHeader or writes the company heading and party
' address to l.txt on file number 2, counting the lines. Both methods run under On Error Resume
' Next, so a failing step is skipped and the following steps still run.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Partial Friend Class PrintDialog
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' tar is used as an AxMSHFlexGrid, and the report name is the trimmed caption of its Parent.
    ''' </summary>
    Function SaveReport(ByVal tar As Object) As Object
        On Error Resume Next
        Dim rs As New ADODB.Recordset
        Dim rs2 As New ADODB.Recordset
        Dim target As AxMSHierarchicalFlexGridLib.AxMSHFlexGrid
        Dim rv As Object

        rv = 0
        target = tar
        Dim rs1 As New ADODB.Recordset
        Dim RepnameP As Object
        RepnameP = LTrim(RTrim(target.Parent.Text))
        ' Single quotes in the name are doubled, so a caption with an apostrophe still yields a
        ' valid SQL literal.
        rs1.Open("select report.* from report where reportname = '" & Replace(RepnameP, "'", "''") & "'", GlobalConnection, 3, -1)
        If rs1.RecordCount > 0 Then
            rs1.MoveFirst()
            ' For each report row with this name, its detail rows are deleted before the row
            ' itself, so saving again replaces the old definition instead of adding a duplicate.
            Do While rs1.EOF = False
                Dim rvx As Object
                rvx = rs1.Fields("sno").Value
                If rs.State = 1 Then rs.Close()
                rs.Open("select reportdetail.* from reportdetail where sno = " & LTrim(Str(rvx)), GlobalConnection, 3, -1)
                If rs.RecordCount > 0 Then
                    rs.MoveFirst()
                    Do While rs.EOF = False
                        rs.Delete()
                        rs.MoveNext()
                    Loop
                End If
                rs1.Delete()
                rs1.MoveNext()
            Loop
        End If
        Dim NewSnoP As Object
        NewSnoP = 0
        If rs2.State = 1 Then rs2.Close()
        rs2.Open("select max(report.sno) as mx from report ", GlobalConnection, 3, -1)
        ' The new sno is the largest existing sno plus one, so an empty table gives 1 and a
        ' maximum of 7 gives 8.
        If Not IsDBNull(rs2.Fields("mx").Value) Then NewSnoP = rs2.Fields("mx").Value Else NewSnoP = 0
        NewSnoP = NewSnoP + 1
        Dim rs3x, rs4x, rs5x, rs6x, rs7x, rs8x As Object
        ' The three checkboxes are stored as the text form of their state, while Option1 and
        ' Option8 are stored as "1" or "0".
        rs3x = LTrim(Str(Check1.Checked))
        rs4x = LTrim(Str(Check2.Checked))
        rs5x = LTrim(Str(Check5.Checked))
        If Option1.Checked = True Then rs6x = "1" Else rs6x = "0"
        rs7x = LTrim(Text1.Text)
        If Option8.Checked = True Then rs8x = "1" Else rs8x = "0"
        Dim q1x As Object
        q1x = "insert into report(sno,reportname,reporthead,companyheader,reportheader,pageno,footertext,printstyle,footnote) values (" & LTrim(Str(NewSnoP)) & ",'" & Replace(RepnameP, "'", "''") & "','" & Replace(RepnameP, "'", "''") & "','" & rs3x & "','" & rs4x & "','" & rs5x & "','" & Replace(rs7x, "'", "''") & "','" & rs6x & "','" & rs8x & "')"
        GlobalConnection.Execute(q1x)
        Dim columnheadcounter As Object
        Dim i As Object
        columnheadcounter = 0
        ' This loop leaves the counter equal to FixedCols, so saved columns get positions that
        ' start after the fixed columns.
        For i = 0 To target.FixedCols - 1
            columnheadcounter = columnheadcounter + 1
        Next
        ' A column counts as selected when its row-1 cell is red. Setting Row and Col moves the
        ' grid's current cell as a side effect. Each selected column gets the next position while
        ' keeping its own index, so with FixedCols 1 and red cells in columns 2 and 5, the rows
        ' are (2,1) and (5,2).
        For i = 0 To target.Cols - 1
            target.Row = 1
            target.Col = i
            If target.CellBackColor = System.Drawing.Color.Red Then
                Dim rs9x, rs10x As Object
                rs9x = target.ColWidth(i)
                rs10x = "insert into reportdetail(sno,columnno,columnpos,ColumnSize) values (" & LTrim(Str(NewSnoP)) & "," & LTrim(Str(i)) & "," & LTrim(Str(columnheadcounter)) & "," & LTrim(Str(rs9x)) & ")"
                GlobalConnection.Execute(rs10x)
                columnheadcounter = columnheadcounter + 1
            End If
        Next
    End Function

    ''' <summary>
    ''' Returns the custom-header result when Mytable1500 finds the letter, and otherwise the
    ''' running line count. tar.Parent must expose Combo1.
    ''' </summary>
    Public Function PrintLetterFormat(ByVal tar As Object, ByVal TargetLetter As Object) As Object
        On Error Resume Next
        Dim slen, svar, pcode, lineprinted As Object
        Dim xu, y, letterno As Object
        Dim target, ctrl1 As Object
        Dim rv As Object
        Dim rs1 As New ADODB.Recordset
        Dim rs2 As New ADODB.Recordset
        Dim x, spacer, xstr As Object
        target = tar
        ctrl1 = target.Parent
        letterno = TargetLetter

        Mytable1500.Index = "lettermaster2"
        ' A match on the lettermaster2 index means the letter has its own header, and no l.txt is
        ' written.
        Mytable1500.Seek("=", letterno)
        If Mytable1500.NoMatch = False Then
            rv = PrintLetterFormatCustomHeader(ctrl1, TargetLetter)
            PrintLetterFormat = rv
            Exit Function
        End If
        Dim lptr As Object
        ' The previous l.txt is removed so that each run starts with an empty file.
        lptr = System.Windows.Forms.Application.StartupPath & "\OPERATION\PRINTING\l.txt"
        If System.IO.File.Exists(lptr) = True Then
            System.IO.File.Delete(lptr)
        End If
        FileSystem.FileOpen(2, System.Windows.Forms.Application.StartupPath & "\OPERATION\PRINTING\l.txt", OpenMode.Output)
        lineprinted = 0

        slen = 40
        If Mytable1000.State = 1 Then Mytable1000.Close()
        Mytable1000.Open("select * from company", GlobalConnection, 3, -1)
        svar = Mytable1000.Fields("name").Value
        svar = LTrim(RTrim(svar))
        y = Len(svar)
        If y > slen Then
            svar = LTrim(RTrim(Mid(svar, 1, slen)))
        End If
        ' The spacer is computed from the length before truncation. A 20-character name gives
        ' (40-20)/2 = 10, but a 50-character name gives -5 even though only 40 characters are
        ' printed.
        spacer = (slen - y) / 2
        FileSystem.Print(2, Chr(18), " ") : lineprinted = lineprinted + 1
        FileSystem.Print(2, Chr(14))
        FileSystem.Print(2, TAB(spacer), svar) : lineprinted = lineprinted + 1
        svar = ""
        slen = 80
        svar = Mytable1000.Fields("nature").Value
        svar = LTrim(RTrim(svar))
        y = Len(svar)
        If y > slen Then
            svar = Mid(svar, 1, slen)
        End If
        spacer = (slen - y) / 2
        ' The nature line is written only when non-empty, unlike the other heading lines, which
        ' are printed even when blank.
        If Len(LTrim(RTrim(svar))) > 0 Then
            FileSystem.Print(2, Chr(18))
            FileSystem.Print(2, TAB(spacer), svar) : lineprinted = lineprinted + 1
        End If

        svar = ""
        slen = 80
        svar = Mytable1000.Fields("address1").Value
        If Len(LTrim(RTrim(Mytable1000.Fields("address2").Value))) > 0 Then
            svar = svar + " " + LTrim(RTrim(Mytable1000.Fields("address2").Value))
        End If
        If Len(LTrim(RTrim(Mytable1000.Fields("city").Value))) > 0 Then
            svar = svar + " " + LTrim(RTrim(Mytable1000.Fields("city").Value))
        End If
        If Len(LTrim(RTrim(Mytable1000.Fields("pincode").Value))) > 0 Then
            svar = svar + " " + LTrim(RTrim(Mytable1000.Fields("pincode").Value))
        End If
        svar = LTrim(RTrim(svar))
        y = Len(svar)
        If y > slen Then
            svar = LTrim(RTrim(Mid(svar, 1, slen)))
        End If
        spacer = (slen - y) / 2

        FileSystem.Print(2, Chr(18))
        FileSystem.Print(2, TAB(spacer), svar) : lineprinted = lineprinted + 1

        svar = ""
        slen = 80
        svar = ""
        ' The three registration numbers are always joined by three spaces, so an empty one leaves
        ' a wider gap. Phone2 and phone3 are appended only when phone1 is present.
        If Len(LTrim(RTrim(Mytable1000.Fields("bstno").Value))) > 0 Then
            svar = svar + LTrim(RTrim(Mytable1000.Fields("bstno").Value))
        End If
        svar = svar + Space(3)
        If Len(LTrim(RTrim(Mytable1000.Fields("cstno").Value))) > 0 Then
            svar = svar + LTrim(RTrim(Mytable1000.Fields("cstno").Value))
        End If
        svar = svar + Space(3)
        If Len(LTrim(RTrim(Mytable1000.Fields("dlno").Value))) > 0 Then
            svar = svar + LTrim(RTrim(Mytable1000.Fields("dlno").Value))
        End If
        If Len(LTrim(RTrim(Mytable1000.Fields("phone1").Value))) > 0 Then
            svar = svar + Space(3) + LTrim(RTrim(Mytable1000.Fields("phone1").Value))
            If Len(LTrim(RTrim(Mytable1000.Fields("phone2").Value))) > 0 Then
                svar = svar + "," + LTrim(RTrim(Mytable1000.Fields("phone2").Value))
            End If
            If Len(LTrim(RTrim(Mytable1000.Fields("phone3").Value))) > 0 Then
                svar = svar + "," + LTrim(RTrim(Mytable1000.Fields("phone3").Value))
            End If
        End If
        svar = LTrim(RTrim(svar))
        y = Len(svar)
        If y > slen Then
            svar = LTrim(RTrim(Mid(svar, 1, slen)))
        End If
        spacer = (slen - y) / 2
        FileSystem.Print(2, Chr(18))
        FileSystem.Print(2, TAB(spacer), svar) : lineprinted = lineprinted + 1

        ' The counter is already positive here, so the 80-dash rule is always written, but it is
        ' not added to the count.
        If lineprinted > 0 Then FileSystem.Print(2, New String("-", 80))

        FileSystem.Print(2, Chr(18)) : lineprinted = lineprinted + 1
        Dim zz As Object
        x = 0
        zz = Len(xstr)
        For x = zz To 1 Step -1
            If Mid(xstr, x, 1) = " " Then Exit For
        Next
        pcode = Val(Mid(xstr, x + 1, Len(xstr)))
        ' The number after the last space in Combo1.Text is taken as the party code, so "ABC
        ' Traders 42" gives 42. With no space, the loop ends at 0 and the whole text is passed to
        ' Val.
        xstr = ctrl1.Combo1.Text
        zz = Len(xstr)
        For x = zz To 1 Step -1
            If Mid(xstr, x, 1) = " " Then Exit For
        Next
        xu = Val(Mid(xstr, x + 1, Len(xstr)))
        ' Only code 1 prints a party block, and code 2 prints nothing.
        If pcode = 1 Then
            If rs1.State = 1 Then rs1.Close()
            rs1.Open("select * from party where pcode=" & xu, GlobalConnection, 3, -1)
            FileSystem.Print(2, " ") : lineprinted = lineprinted + 1
            FileSystem.Print(2, TAB(4), "M/S " & rs1.Fields("pname").Value, TAB(60), "Date: ") : lineprinted = lineprinted + 1
            FileSystem.Print(2, TAB(4), "    " & rs1.Fields("address1").Value) : lineprinted = lineprinted + 1
            FileSystem.Print(2, TAB(4), "    " & rs1.Fields("city").Value) : lineprinted = lineprinted + 1
            If rs2.State = 1 Then rs2.Close()
            ' The Head Qtr. line uses the first row of districtname, which is not filtered by
            ' party.
            rs2.Open("select * from districtname", GlobalConnection, 3, -1)
            If rs2.RecordCount > 0 Then
                FileSystem.Print(2, TAB(4), "Head Qtr.:" & rs2.Fields("districtname").Value) : lineprinted = lineprinted + 1
            End If
        ElseIf pcode = 2 Then
        End If

        Dim col1, col2, col3 As Object
        Dim a1, c1, b1 As Object
        col1 = ""
        a1 = 0
        col2 = ""
        c1 = 0
        col3 = ""
        b1 = 0
        ' FAlignT65's result is added to the count as lines. With every column text empty and
        ' every count zero, the padding loops below do not run.
        spacer = FAlignT65(col1)
        lineprinted = lineprinted + spacer
        Dim o As Object
        For o = 1 To a1
            FileSystem.Print(2, " ") : lineprinted = lineprinted + 1
        Next
        spacer = FAlignT65(col2)
        lineprinted = lineprinted + spacer
        For o = 1 To c1
            FileSystem.Print(2, " ") : lineprinted = lineprinted + 1
        Next
        spacer = FAlignT65(col3)
        lineprinted = lineprinted + spacer
        For o = 1 To b1
            FileSystem.Print(2, " ") : lineprinted = lineprinted + 1
        Next

        ' File number 2 is closed before returning so that the text is flushed. The returned tally
        ' includes the lines counted from FAlignT65.
        FileSystem.FileClose(2)
        PrintLetterFormat = lineprinted

    End Function

End Class
