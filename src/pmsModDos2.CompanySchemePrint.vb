' Writes a plain-text "Scheme Circular" to print.txt under WAreaAppPath for the scheme whose
' number is Val(invno). It reads the companyscheme row joined to its party, and the
' companyschemedetail rows joined to product and to the party named as the product's company. The
' header and footer memo fields are wrapped in two passes. The first pass cuts them into lines of
' at most 70 characters in a temp file, marking with "~" each line that ended at a carriage
' return. The second reads them back and passes only unmarked lines to AlignJustify. File 1 stays
' open for the whole run, while file 3 is reopened for each write and read of temp.
Imports ADODB
Imports Microsoft.VisualBasic.Compatibility

Partial Module pmsModDos2
    Public Sub CompanySchemePrint(ByRef invno As String)
        ' Any failing statement, such as a missing field or a failed open, is skipped and printing
        ' carries on.
        On Error Resume Next
        Dim TitleText As String, BoxLine As String, FormatNo As Short
        Dim j As Object, i As Object, ZI As Short, mRs As Object, l As Object, k As Object, m As Object, n As Object, o As Object, p As Object, ChunkLen As Short
        Dim grp As Object, OfferText As Object, SrNo As Object

        Dim newdd As New VB6.FixedLengthString(12)
        Dim newmm As New VB6.FixedLengthString(8)


        If Mytable1000.State = 1 Then Mytable1000.Close()
        ' The company table is opened before CompanyHeadDosGeneral is called further down.
        Mytable1000.Open("select  * from company", GlobalConnection, CursorTypeEnum.adOpenStatic, , -1)
        FileOpen(1, WAreaAppPath & "\print.txt", OpenMode.Output)
        ' m and p are both Val(invno), so the loop prints exactly one circular, ended by a form
        ' feed.
        m = Val(invno)
        p = Val(invno)
        Dim MyTable As New ADODB.Recordset
        Dim Mytable2 As New ADODB.Recordset
        While m <= p
            o = m
            MyTable.Open("select companyscheme.*,party.pname,party.city from companyscheme left join party on companyscheme.pcode=party.pcode where companyscheme.sno=" & o, GlobalConnection, CursorTypeEnum.adOpenStatic, , -1)
            TitleText = "Scheme Circular" : FormatNo = 40
            n = AlignCentre(TitleText, FormatNo)

            CompanyHeadDosGeneral()
            Print(1, Chr(14))
            PrintLine(1, n)
            Print(1, Chr(18))

            ' Header wrap pass: each output line is either text up to a carriage return followed
            ' by "~", or a hard 70-character chunk with no marker.
            FileOpen(3, WAreaAppPath & "\temp", OpenMode.Output)
            j = 0
            If IsDBNull(MyTable.Fields("header").Value) = False Then
                If Len(MyTable.Fields("header").Value) > 0 Then j = Len(MyTable.Fields("header").Value)
            End If

            l = 0
            While l < j
                If l = 0 Then
                    k = 1
                Else
                    k = l
                End If
                ' Scans up to 71 characters from k for a carriage return; i is reset each step, so
                ' it is 1 only when the loop exits on one.
                For ZI = k To k + 70
                    i = 0
                    If Mid$(MyTable.Fields("header").Value, ZI, 1) = vbCr Then
                        i = 1 : Exit For
                    End If
                Next
                If i > 0 Then
                    ' For "Hello" & vbCrLf & "World", the CR is found at ZI=6 with l=0, so
                    ' ChunkLen=6 and Mid takes the 5 characters "Hello".
                    ChunkLen = ZI - l
                    BoxLine = Mid(MyTable.Fields("header").Value, l + 1, ChunkLen - 1) + "~"
                    ' Skips the chunk, its CR and the following LF: l goes from 0 to 7, so the
                    ' next Mid starts at 8, "World".
                    l = l + 1
                    l = l + ChunkLen
                Else
                    ' With no CR in reach, a full 70 characters are taken and l advances by the
                    ' length actually read, which ends the loop at the text's end.
                    ChunkLen = 70
                    BoxLine = Mid(MyTable.Fields("header").Value, l + 1, ChunkLen)
                    l = l + Len(BoxLine)
                End If
                PrintLine(3, BoxLine)
            End While
            FileClose(3)
            PrintLine(1, New String("-", 80))
            ' Read-back pass: unmarked lines are hard breaks and get justified to 70; marked lines
            ' ended a paragraph, so they are only cut at the "~".
            FileOpen(3, WAreaAppPath & "\temp", OpenMode.Input)
            While Not EOF(3)
                BoxLine = LineInput(3)
                j = InStr(BoxLine, "~")
                If j = 0 Then
                    FormatNo = 70
                    BoxLine = AlignJustify(BoxLine, FormatNo)
                Else
                    BoxLine = Mid$(BoxLine, 1, j - 1)
                End If
                ' A blank paragraph leaves just "~", which trims to an empty string and is not
                ' printed.
                If Len(BoxLine) > 0 Then
                    PrintLine(1, TAB(1), BoxLine)
                End If
            End While
            FileClose(3)
            PrintLine(1, New String("-", 80))
            Print(1, TAB(1), "Name :" & MyTable.Fields("pname").Value)
            i = MyTable.Fields("city").Value
            ' Name, number and date share one line; the city value is kept in i and printed on the
            ' next line.
            Print(1, TAB(52), "S.Cir. No.:" & MyTable.Fields("sno").Value)

            PrintLine(1, " Date :" & Format(MyTable.Fields("date").Value, "dd/MM/yyyy"))

            PrintLine(1, TAB(1), "City :" & i, TAB(86))
            PrintLine(1, New String("-", 80))
            PrintLine(1, TAB(1), TAB(1), "Sno.", TAB(8), "Particulars ", TAB(26), "Pack", TAB(36), "Mfg.", TAB(47), "Scheme", TAB(57), " From ", TAB(67), " Upto ")
            PrintLine(1, New String("-", 80))

            If Mytable2.State = 1 Then Mytable2.Close()
            ' Str gives positive numbers a leading space, hence the trims before building the SQL.
            Mytable2.Open("SELECT companyschemedetail.*, party.pname, product.pname as prd, product.pack1, product.pack2 FROM (companyschemedetail LEFT JOIN product ON companyschemedetail.pno1 = product.pno1) LEFT JOIN party ON product.company = party.pcode where companyschemedetail.sno = " & LTrim(RTrim(Str(o))), GlobalConnection, CursorTypeEnum.adOpenStatic, , -1)
            If Mytable2.RecordCount > 0 Then
                Mytable2.MoveFirst()
                SrNo = 1
                While Mytable2.EOF = False
                    mRs = Mytable2.Fields("pno1").Value
                    ' The row has no PrintLine; TAB(1) here starts a new line because the print
                    ' position is already past column 1.
                    Print(1, TAB(1), SrNo)
                    Print(1, TAB(5), Mid(LTrim(RTrim(Mytable2.Fields("prd").Value)), 1, 20))
                    Print(1, TAB(26), LTrim(RTrim(Str(Mytable2.Fields("pack1").Value))) & " x " & LTrim(RTrim(Str(Mytable2.Fields("pack2").Value))))
                    Print(1, TAB(36), Mid(LTrim(RTrim(Mytable2.Fields("pname").Value)), 1, 10))
                    ' The scheme column shows quantity and free quantity as, for example, "10+1".
                    OfferText = LTrim(Str(Mytable2.Fields("quantity").Value)) & "+" & LTrim(Str(Mytable2.Fields("free").Value))
                    Print(1, TAB(47), OfferText)
                    Print(1, TAB(57), Mytable2.Fields("fromdate").Value)
                    Print(1, TAB(68), Mytable2.Fields("todate").Value)
                    Mytable2.MoveNext()
                    SrNo = SrNo + 1
                End While
            End If

            ' SrNo ends one above the row count, so 3 rows leave SrNo=4 and give 16 blank lines,
            ' padding the table to a fixed height.
            For grp = 1 To 20 - SrNo
                PrintLine(1, "  ")
            Next
            If Len(LTrim(RTrim(MyTable.Fields("narration").Value))) > 0 Then
                PrintLine(1, New String("-", 80))
                PrintLine(1, "Remarks :" & MyTable.Fields("narration").Value)
            End If

            ' The footer goes through the same wrap and justify passes as the header.
            FileOpen(3, WAreaAppPath & "\temp", OpenMode.Output)
            j = Len(MyTable.Fields("footer").Value)
            l = 0
            While l < j
                If l = 0 Then
                    k = 1
                Else
                    k = l
                End If
                For ZI = k To k + 70
                    i = 0
                    If Mid$(MyTable.Fields("footer").Value, ZI, 1) = vbCr Then
                        i = 1 : Exit For
                    End If
                Next
                If i > 0 Then
                    ChunkLen = ZI - l
                    BoxLine = Mid(MyTable.Fields("footer").Value, l + 1, ChunkLen - 1) + "~"
                    l = l + 1
                    l = l + ChunkLen
                Else
                    ChunkLen = 70
                    BoxLine = Mid(MyTable.Fields("footer").Value, l + 1, ChunkLen)
                    l = l + Len(BoxLine)
                End If
                PrintLine(3, BoxLine)
            End While
            FileClose(3)
            PrintLine(1, New String("-", 80))
            FileOpen(3, WAreaAppPath & "\temp", OpenMode.Input)
            While Not EOF(3)
                BoxLine = LineInput(3)
                j = InStr(BoxLine, "~")
                If j = 0 Then
                    FormatNo = 70
                    BoxLine = AlignJustify(BoxLine, FormatNo)
                Else
                    BoxLine = Mid$(BoxLine, 1, j - 1)
                End If
                If Len(BoxLine) > 0 Then
                    PrintLine(1, TAB(1), BoxLine)
                End If
            End While
            FileClose(3)
            PrintLine(1, New String("-", 80))
            m = m + 1
            ' Chr(12) is the ASCII form feed, so each circular starts on a new page.
            PrintLine(1, Chr(12))
        End While
        FileClose(1)
    End Sub

End Module
