' Works out how many pages a print job will take from the settings in the print dialog, and builds
' header text from a stored line format. PrintPagesCount turns the dialog's radio buttons, check
' boxes and text fields into numeric codes. It then reserves lines for the company header, picks
' the grid to measure from the global MenuDisp, and passes everything to SK_NoofPrintPages. The
' result is written back into the dialog's labels. CompanyHeadDosGeneral4HalfCustom reads one
' distributionparameter row named by Combo1, splits the chosen headline at carriage returns and
' parses each line's tilde-ended field specs. Both functions use the shared GlobalConnection.
Imports ADODB
Imports AxMSHierarchicalFlexGridLib
Partial Friend Class PrintDialog
	Inherits System.Windows.Forms.Form
	Public WithEvents Label10 As System.Windows.Forms.Label

    ''' <summary>
    ''' Every setting is read from the dialog passed in, not from Me, and the page count is
    ''' delivered through that dialog's Label13 and txttotalnoofpages rather than as a return value.
    ''' </summary>
    Function PrintPagesCount(ByVal prnDialog As PrintDialog) As Object
        Dim DefPrnValue As Object
        Dim DefPrnUnit As Object
        Dim compHeadFlag As Object
        Dim reportHeadFlag As Object
        Dim pageNoFlag As Object
        Dim compHeadLines As Object
        Dim DefPrnCpi As Object
        Dim DefPrnLpi As Object
        Dim CompData As Object
        Dim PrintSize As Object
        Dim HeadSpace As Object
        Dim ArInfo As Object
        Dim GridObj As AxMSHFlexGrid
        Dim DefPrnLnFromTop As Object
        Dim vLineFlag As Object
        Dim PagesCount As Object
        Dim fromPage As Long
        Dim toPage As Long
        Dim hLineFlag As Object
        Dim MultiGrid As Object

        ' Any error jumps to PrnErr, which logs it and resumes at the next statement, so later
        ' steps still run with whatever values were set up to that point.
        On Error GoTo PrnErr

        ' These codes, like the unit codes below, are the values SK_NoofPrintPages receives: 0 for
        ' grid printing and 1 for report printing.
        If prnDialog.Option1.Checked = True Then
            DefPrnValue = 0 'FlexGrid
        Else
            DefPrnValue = 1 'Report
        End If

        ' Option3 gives unit 0 and takes priority; otherwise Option4 gives 2, and anything else
        ' gives 1.
        If prnDialog.Option3.Checked = True Then
            DefPrnUnit = 0 'Paper Page unit
        Else
            If prnDialog.Option4.Checked = True Then
                DefPrnUnit = 2 'Continous Page
            Else
                DefPrnUnit = 1 'Page
            End If
        End If

        If prnDialog.Check1.Checked = True Then
            compHeadFlag = 1 'form head
        Else
            compHeadFlag = 0
        End If
        If prnDialog.Check2.Checked = True Then
            reportHeadFlag = 1
        Else
            reportHeadFlag = 0
        End If
        If prnDialog.Check5.Checked = True Then
            pageNoFlag = 1
        Else
            pageNoFlag = 0
        End If
        compHeadLines = 4
        DefPrnCpi = 2

        DefPrnLnFromTop = 72
        ' Lines per page are the combo value minus one, so "66" gives 65; an empty or non-numeric
        ' entry goes through Val as 0 and gives -1.
        DefPrnLpi = Val(prnDialog.ComboBox2.Text) - 1
        If prnDialog.Check7.Checked = True Then
            vLineFlag = 1
        Else
            vLineFlag = 0
        End If
        If prnDialog.Check8.Checked = True Then
            hLineFlag = 1
        Else
            hLineFlag = 0
        End If
        PrintSize = 80
        ' A Text2 value of 11 or more switches to the 132-column width, so 10 keeps 80 and 12
        ' gives 132.
        If Val(prnDialog.Text2.Text) >= 11 Then
            PrintSize = 132
        Else
            PrintSize = 80
        End If
        HeadSpace = 0
        ' The number of header lines to reserve is the upper bound of the header text split on
        ' vbCr, so text with three carriage returns reserves 3.
        If compHeadFlag = 1 Then
            ' Closing first lets the shared Mytable328 recordset be reopened even if an earlier
            ' call left it open.
            If Mytable328.State = 1 Then Mytable328.Close()
            Mytable328.Open("select * from parameter", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            If Mytable328.Fields("CustomHeadReport").Value = False Then
                CompData = CompanyHeadDosGeneralReportNew(1)
                ArInfo = Split(CompData, vbCr)
                compHeadLines = UBound(ArInfo)
            Else
                ArInfo = Split(CompData, vbCr)
                compHeadLines = UBound(ArInfo) - 1
            End If
        Else
            compHeadLines = 0
        End If
        ' All four listed codes measure PTempFormforPrint, and only 100 and 1000 also set
        ' MultiGrid; any other MenuDisp value leaves GridObj as Nothing.
        If MenuDisp = 100 Then
            GridObj = prnDialog.PTempFormforPrint
            MultiGrid = 1
        ElseIf MenuDisp = 1000 Then
            GridObj = prnDialog.PTempFormforPrint
            MultiGrid = 1
        ElseIf MenuDisp = 10000 Then
            GridObj = prnDialog.PTempFormforPrint
        ElseIf MenuDisp = 20000 Then
            GridObj = prnDialog.PTempFormforPrint
        End If

        ' The page range is read with Val, so an empty or non-numeric field gives 0.
        fromPage = Val(prnDialog.Text6.Text)
        toPage = Val(prnDialog.Text7.Text)
        ' HeadSpace is 0 here, and the last two arguments are the numeric values of Label14 and
        ' Label15.
        PagesCount = SK_NoofPrintPages(GridObj, DefPrnValue, DefPrnUnit, compHeadFlag, reportHeadFlag, pageNoFlag, compHeadLines, DefPrnCpi, DefPrnLpi, DefPrnLnFromTop, vLineFlag, hLineFlag, PrintSize, HeadSpace, fromPage, toPage, "", Val(prnDialog.Label14.Text), Val(prnDialog.Label15.Text))
        prnDialog.Label10.Text = "Total Pages:"
        prnDialog.Label13.Text = PagesCount
        ' The text box copies the label so the count appears in both places.
        prnDialog.txttotalnoofpages.Text = prnDialog.Label13.Text
        Exit Function
PrnErr:
        ' The error is logged under the tag "AlneLorSaveErr" with the flag True, and Resume Next
        ' then continues after the failing statement.
        objErr.pmsRuntimeExceptionTracker(Err, "AlneLorSaveErr", True)
        Resume Next
    End Function

    ''' <summary>
    ''' Builds header text from the distributionparameter row of the format chosen in Combo1.
    ''' Because of On Error Resume Next, a failing line is skipped, and if no row is found the
    ''' function returns without a value.
    ''' </summary>
    Function CompanyHeadDosGeneral4HalfCustom(PrintSize As Integer, Optional MyTempSale As ADODB.Recordset = Nothing) As Object
        On Error Resume Next
        Dim RetDosForm As String
        Dim Selpara As Object
        Dim CompanyHead As Object
        Dim CompanyHead1 As Object
        Dim dosnewform As Object
        Dim HealineCnt As Object
        Dim TempAmr1 As Object
        Dim Leng As Object
        Dim Posi1 As Object
        Dim Left1 As Object
        Dim Left2 As Object
        Dim TempArray(100) As Object
        Dim Count As Object
        Dim HeadLine As Object
        Dim TempLeft1 As String
        Dim J As Object
        Dim TLen As Object
        Dim TPosi As Long
        Dim Tleft1 As Object
        Dim TArr As Object
        Dim Collen1 As Integer
        Dim TAlign As String
        Dim TAlignChar As Object
        Dim Condense As String

        Dim rsDistPara As New ADODB.Recordset

        ' The format is looked up by the record name currently shown in this form's Combo1, not by
        ' a parameter.
        Selpara = Combo1.Text
        rsDistPara.Open("select * from distributionparameter where recordname='" & Selpara & "'", GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If Not rsDistPara.RecordCount > 0 Then
            rsDistPara.Close()
            Exit Function
        Else
            CompanyHead = rsDistPara.Fields("headline10").Value

            If rsDistPara.Fields("headline9").Value <> "" Then
                CompanyHead1 = rsDistPara.Fields("headline9").Value
            Else
                CompanyHead1 = rsDistPara.Fields("headline10").Value
            End If
            HealineCnt = 1

            ' A PrintSize of 1 selects headline10; any other value selects headline9, falling back
            ' to headline10 when headline9 is empty.
            If PrintSize = 1 Then
                dosnewform = CompanyHead
            Else
                dosnewform = CompanyHead1

            End If

            TempAmr1 = 1
            ' Each pass stores the text from TempAmr1 up to one character past the next vbCr, then
            ' skips two characters. For example, "AB"&vbCrLf&"CD"&vbCrLf stores "AB"&vbCrLf at
            ' index 1 and "CD"&vbCrLf at index 2, leaving HealineCnt at 3; any text after the last
            ' vbCr is not stored.
            Do While TempAmr1 <= Len(dosnewform) - 1
                Leng = InStr(CInt(TempAmr1), dosnewform, vbCr, CompareMethod.Binary)
                If Leng > 0 Then
                    If TempAmr1 = 1 Then
                        TempArray(HealineCnt) = Mid(dosnewform, CInt(TempAmr1), CInt(Leng - (TempAmr1 - 2)))
                    Else
                        TempArray(HealineCnt) = Mid(dosnewform, CInt(TempAmr1), CInt(Leng - (TempAmr1 - 2)))
                    End If
                    TempAmr1 = Leng + 2
                    HealineCnt = HealineCnt + 1
                Else
                    Exit Do
                End If
            Loop
        End If
        rsDistPara.Close()
        Dim Numper As Integer
        ' Indexes 1 through HealineCnt-1 are the slots filled by the split above.
        For Numper = 1 To CInt(HealineCnt) - 1
            HeadLine = TempArray(Numper)
            TempAmr1 = CInt(Len(HeadLine))
            J = 1
            ' Each spec runs up to a tilde and is split on commas into an align keyword, Left1,
            ' Left2 and a width ending in an alignment letter. For example, "C,5,0,20L~" gives
            ' TAlign "C", Left1 "5", Left2 "0", Collen1 20 (from Val("20L")) and TAlignChar "L".
            Do While J < TempAmr1
                TLen = InStr(CInt(J), HeadLine, "~", CompareMethod.Binary)
                If TLen > 0 Then
                    Tleft1 = Mid(HeadLine, CInt(J), CInt(TLen - J))
                    J = TLen + 1
                    TPosi = InStr(1, Tleft1, ",", CompareMethod.Binary)
                    TAlign = Mid(Tleft1, 1, CInt(TPosi - 1))
                    Posi1 = TPosi + 1
                    TPosi = InStr(CInt(Posi1), Tleft1, ",", CompareMethod.Binary)
                    Left1 = Mid(Tleft1, CInt(Posi1), CInt(TPosi - Posi1))
                    Posi1 = TPosi + 1
                    TPosi = InStr(CInt(Posi1), Tleft1, ",", CompareMethod.Binary)
                    Left2 = Mid(Tleft1, CInt(Posi1), CInt(TPosi - Posi1))
                    Posi1 = TPosi + 1
                    Collen1 = Val(Mid(Tleft1, CInt(Posi1), CInt(Len(Tleft1) - TPosi)))
                    TArr = Mid(Tleft1, CInt(Posi1), CInt(Len(Tleft1) - TPosi))
                    TAlignChar = Microsoft.VisualBasic.Right(TArr, 1)
                    Posi1 = TPosi + 1
                    Condense = ""
                    ' The dash and line keywords leave Condense as it is; any other keyword trims
                    ' it to Collen1 characters, keeping the right end for "R" and the left end for
                    ' every other letter.
                    Select Case UCase(TAlign)
                        Case "DASH"
                            Condense = Condense
                        Case "DDASH"
                            Condense = Condense
                        Case "GDASH"
                            Condense = Condense
                        Case "GDDASH"
                            Condense = Condense
                        Case "SLINE"
                            Condense = Condense
                        Case "SDASH"
                            Condense = Condense
                        Case "SDDASH"
                            Condense = Condense
                        Case Else
                            Select Case UCase(TAlignChar)
                                Case "R"
                                    Condense = Microsoft.VisualBasic.Right(Condense, Collen1)
                                Case Else
                                    Condense = Mid$(Condense, 1, Collen1)
                            End Select

                    End Select

                    TempLeft1 = ""
                    If Left1 > 0 Then
                        RetDosForm = RetDosForm & TempLeft1
                    Else
                        RetDosForm = RetDosForm & TempLeft1
                    End If
                Else
                    ' When no tilde remains in the line, J moves forward one character at a time
                    ' until it reaches the end of the line.
                    J = J + 1
                End If
            Loop
            If Asc(TempLeft1) > 0 Then
                RetDosForm = RetDosForm & vbCr
            End If
        Next
        Count = Numper

        ' Count ends up holding headersize from the shared Mytable900 recordset, replacing the
        ' loop index stored on the line before.
        Count = Mytable900.Fields("headersize").Value

        Return RetDosForm
    End Function

End Class
