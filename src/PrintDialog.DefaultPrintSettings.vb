' Saves and restores the default print layout name shown in Combo1. For every form Tag the name is
' kept in parameter2 under the key TAG_DEFPRINT. For the DISTRIBUTION tag it is also kept either
' in parameter2 under DEFPRINTSET_WITHOUTSERIES or in the BillSeries row for the current series.
' Each place has two slots: one used when Option14 is checked (FiledValue2, PrintRecordNameWin)
' and one used otherwise (FiledUsedName, PrintRecordName). Saving happens only while chk_defprint
' is checked. RG_LoadDefRecOthers reads Mytable328, which RG_LoadDefRec_No_Series opens.
Imports ADODB
Partial Class PrintDialog
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Writes Combo1.Text as the DISTRIBUTION default: to the shared DEFPRINTSET_WITHOUTSERIES
    ''' parameter when no bill series exist, otherwise to the BillSeries row named by the start of
    ''' Text5.
    ''' </summary>
    Private Sub RG_DefPrintSetting()
        ' After logging, Resume Next continues at the statement after the one that failed, so the
        ' remaining SQL still runs.
        On Error GoTo Err_RG_DefPrintSetting
        If chk_defprint.Checked = False Then Exit Sub
        If UCase(Me.Tag) = "DISTRIBUTION" Then
            Dim defserno, defSeriesNo
            Dim mytableser1 As New ADODB.Recordset, mytableparam1 As New ADODB.Recordset
            ' A static cursor makes RecordCount return the real row count. The count only decides
            ' whether any series are defined.
            mytableser1.Open("select * from BillSeries", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            Dim cnt As Integer = 0
            cnt = mytableser1.RecordCount
            If cnt = 0 Then
                mytableparam1.Open("select * from parameter2 where UCASE(FieldName1)='DEFPRINTSET_WITHOUTSERIES'", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                Dim Cnt1 As Integer = 0
                Cnt1 = mytableparam1.RecordCount
                ' The parameter row may not exist yet. It is inserted on first save and updated
                ' afterwards, so only one DEFPRINTSET_WITHOUTSERIES row is kept.
                If Cnt1 = 0 Then
                    If Option14.Checked = True Then
                        GlobalConnection.Execute("INSERT INTO parameter2(FieldName1,FiledValue2) VALUES ('DEFPRINTSET_WITHOUTSERIES','" & Replace(Me.Combo1.Text, "'", "''") & "')")
                    Else
                        GlobalConnection.Execute("INSERT INTO parameter2(FieldName1,FiledUsedName) VALUES ('DEFPRINTSET_WITHOUTSERIES','" & Replace(Me.Combo1.Text, "'", "''") & "')")
                    End If
                Else
                    If Option14.Checked = True Then
                        GlobalConnection.Execute("update parameter2 set FiledValue2='" & Replace(Me.Combo1.Text, "'", "''") & "' where FieldName1='DEFPRINTSET_WITHOUTSERIES'")
                    Else
                        GlobalConnection.Execute("update parameter2 set FiledUsedName='" & Replace(Me.Combo1.Text, "'", "''") & "' where FieldName1='DEFPRINTSET_WITHOUTSERIES'")
                    End If
                End If
            Else
                ' Only the first BillSeries record's SeriesSize is read. The code treats all
                ' series names as having this same width.
                Dim defserize As Integer = 0
                defserize = mytableser1.Fields("SeriesSize").Value
                defserno = Me.Text5.Text
                ' With SeriesSize 3 and Text5 "AB 0012", Mid gives "AB " and trimming gives the
                ' series name "AB".
                defSeriesNo = LTrim(RTrim(Mid(defserno, 1, defserize)))
                If Option14.Checked = True Then
                    GlobalConnection.Execute("update BillSeries set PrintRecordNameWin='" & Replace(Me.Combo1.Text, "'", "''") & "' where SeriesName='" & Replace(defSeriesNo, "'", "''") & "'")
                Else
                    GlobalConnection.Execute("update BillSeries set PrintRecordName='" & Replace(Me.Combo1.Text, "'", "''") & "' where SeriesName='" & Replace(defSeriesNo, "'", "''") & "'")
                End If
            End If
            ' mytableparam1 is opened only when there are no series, so each recordset is closed
            ' only if it is open (State 1).
            If mytableser1.State = 1 Then mytableser1.Close()
            If mytableparam1.State = 1 Then mytableparam1.Close()
        End If
Exit Sub
Err_RG_DefPrintSetting:
Call objErr.pmsRuntimeExceptionTracker(Err(),"AlneLorSaveErr", True)
Resume Next

    End Sub
    ''' <summary>
    ''' Loads Combo1 from a saved default: first the TAG_DEFPRINT parameter, and for DISTRIBUTION
    ''' the series-less parameter or the current series' record names. It also reopens the parameter
    ''' and company recordsets that the other loader relies on.
    ''' </summary>
    Private Sub RG_LoadDefRec_No_Series()
       on Error Goto Catch_RG_LoadDefRec_No_Series

        ' Mytable1000 and Mytable328 are shared form-level recordsets. They are closed before
        ' reopening so that a repeated call does not fail on an already-open recordset.
        If Mytable1000.State = 1 Then Mytable1000.Close()
        If Mytable328.State = 1 Then Mytable328.Close()
        Mytable328.Open("select * from parameter", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        Mytable1000.Open("select * from company", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        Dim defdest As Object = 1
        Dim defno, defpartram, defpar, defserno, defSeriesNo, defbil, defpart
        Dim Search As String = ""
        Dim tabname As String = ""
        tabname = UCase(Me.Tag)
        Dim dt As New DataTable
        defno = 0
        ' A saved TAG_DEFPRINT row takes priority over every series-based lookup. When one is
        ' found, the method exits right after filling Combo1.
        Search = "select FiledValue2,FiledUsedName from parameter2 where UCASE(FieldName1)='" & tabname.Trim & "_DEFPRINT'"
        dt = pmsFillDataTable(Search, ConnectionString)
        defno = dt.Rows.Count
        If defno > 0 Then
            ' defaultprintdestination comes from the first row of the parameter table.
            defdest = Val(Mytable328.Fields("defaultprintdestination").Value.ToString)
            ' As on the other load paths, either destination 6 or Option14 selects the FiledValue2
            ' layout.
            If defdest = 6 Or Me.Option14.Checked = True Then
                Me.Combo1.Text = dt.Rows(0)("FiledValue2")
                Me.Combo1.Focus()
                RG_getRptName()
            Else
                Me.Combo1.Text = dt.Rows(0)("FiledUsedName")
                Me.Combo1.Focus()
            End If
            Exit Sub
        End If
        If UCase(Me.Tag) = "DISTRIBUTION" Then
            Dim mytableser1 As New ADODB.Recordset
            mytableser1.Open("select * from BillSeries", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            defno = 0
            defno = mytableser1.RecordCount
            Me.Label19.Text = ""
            Dim mytableparam2 As New ADODB.Recordset
            mytableparam2.Open("select FiledValue2,FiledUsedName from parameter2 where UCASE(FieldName1)='DEFPRINTSET_WITHOUTSERIES'", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            defpartram = 0
            defpartram = mytableparam2.RecordCount
            ' The series-less parameter is used only when no BillSeries rows exist. Otherwise the
            ' series branch below sets the name.
            If defpartram > 0 And defno = 0 Then
                defdest = Val(Mytable328.Fields("defaultprintdestination").Value.ToString)
                If defdest = 6 Or Me.Option14.Checked = True Then
                    ' A NULL slot falls back to the built-in "DISTRIBUTION" layout name.
                    If IsDBNull(mytableparam2.Fields("FiledValue2").Value) = True Then
                        Me.Combo1.Text = "DISTRIBUTION"
                    Else
                        Me.Combo1.Text = mytableparam2.Fields("FiledValue2").Value.ToString
                    End If
                    Me.Combo1.Focus()
                    RG_getRptName()
                Else
                    If IsDBNull(mytableparam2.Fields("FiledUsedName").Value) = True Then
                        Me.Combo1.Text = "DISTRIBUTION"
                    Else
                        Me.Combo1.Text = mytableparam2.Fields("FiledUsedName").Value.ToString
                    End If
                    Me.Combo1.Focus()
                End If
            End If

            Dim mytableparam3 As New ADODB.Recordset
            If defno > 0 Then
                defpar = 0
                defpar = mytableser1.Fields("SeriesSize").Value
                defserno = Me.Text5.Text
                defSeriesNo = LTrim(RTrim(Mid(defserno, 1, defpar)))
                mytableser1.Close()
                ' The recordset is reopened on just the current series row, so the record-name
                ' fields below come from that series.
                mytableser1.Open("select * from BillSeries WHERE SeriesName='" & Replace(defSeriesNo, "'", "''") & "'", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                defbil = 0
                defbil = Mytable1000.Fields("statecode").Value
                defpart = 0
                defpart = Me.lblPartyStateCode.Text
                ' Both state codes go through Val so they compare as numbers. For example, company
                ' "27" against party "29" gives 27 <> 29, which selects the inter-state record
                ' name.
                defbil = Val(defbil.ToString)
                defpart = Val(defpart.ToString)
                ' Unlike the other load paths, this branch checks Option14 or rbBillOnCloud, not
                ' the default destination.
                If Option14.Checked = True Or Me.rbBillOnCloud.Checked = True Then
                    If defbil <> defpart Then
                        ' For an inter-state party, InterWinRecordName is used only if it is
                        ' non-NULL and non-blank. Otherwise the ordinary PrintRecordNameWin is
                        ' used, without the "DISTRIBUTION" fallback.
                        If IsDBNull(mytableser1.Fields("InterWinRecordName").Value) = True Then
                            Me.Combo1.Text = mytableser1.Fields("PrintRecordNameWin").Value.ToString
                        Else
                            If Trim(mytableser1.Fields("InterWinRecordName").Value.ToString) = "" Then
                                Me.Combo1.Text = mytableser1.Fields("PrintRecordNameWin").Value.ToString
                            Else
                                Me.Combo1.Text = mytableser1.Fields("InterWinRecordName").Value.ToString
                            End If

                        End If

                    Else

                        If IsDBNull(mytableser1.Fields("PrintRecordNameWin").Value) = True Then
                            Me.Combo1.Text = "DISTRIBUTION"
                        Else
                            Me.Combo1.Text = mytableser1.Fields("PrintRecordNameWin").Value.ToString
                        End If

                    End If
                    If mytableser1.State = 1 Then mytableser1.Close()
                    ' headline10 of the chosen distributionparameter record is shown in Label19,
                    ' which was cleared earlier so that a failed lookup leaves it empty.
                    mytableser1.Open("select headline10 from distributionparameter WHERE recordname='" & Replace(Me.Combo1.Text, "'", "''") & "'", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                    Me.Label19.Text = mytableser1.Fields("headline10").Value.ToString
                Else
                    ' This mirrors the branch above but with the other-slot columns
                    ' InterDosRecordName and PrintRecordName, and without filling Label19.
                    If defbil <> defpart Then
                        If IsDBNull(mytableser1.Fields("InterDosRecordName").Value) = True Then
                            Me.Combo1.Text = mytableser1.Fields("PrintRecordName").Value.ToString
                        Else
                            If Trim(mytableser1.Fields("InterDosRecordName").Value.ToString) = "" Then
                                Me.Combo1.Text = mytableser1.Fields("PrintRecordName").Value.ToString
                            Else

                                Me.Combo1.Text = mytableser1.Fields("InterDosRecordName").Value.ToString
                            End If

                        End If
                    Else
                        If IsDBNull(mytableser1.Fields("PrintRecordName").Value) = True Then
                            Me.Combo1.Text = "DISTRIBUTION"
                        Else
                            Me.Combo1.Text = mytableser1.Fields("PrintRecordName").Value.ToString
                        End If

                    End If
                End If
                Me.Combo1.Focus()
            End If
            ' The variable now holds either the BillSeries or the distributionparameter recordset.
            ' Whichever one is open gets closed.
            If mytableser1.State = 1 Then mytableser1.Close()
            If mytableparam2.State = 1 Then mytableparam2.Close()
        End If
Exit Sub
Catch_RG_LoadDefRec_No_Series:
Call objErr.pmsRuntimeExceptionTracker(Err(),"AlneLorSaveErr", True)
Resume Next

    End Sub
    ''' <summary>
    ''' Saves Combo1.Text as the TAG_DEFPRINT default for the form's Tag, replacing the slot
    ''' selected by Option14 and keeping the other slot's earlier value.
    ''' </summary>
    Private Sub RG_DefPrintSettingOthers()
        On Error GoTo Err_RG_DefPrintSetting
        If chk_defprint.Checked = False Then Exit Sub
        Dim sqllay As String = ""
        Dim tabname As String = ""
        tabname = UCase(Me.Tag)
        ' "NULL" is the SQL literal written when the other slot had no value or no row existed.
        Dim oldWin As String = "NULL", oldDos As String = "NULL"
        Dim dtlay As New DataTable
        dtlay = pmsFillDataTable("select FiledValue2,FiledUsedName from parameter2 where UCASE(FieldName1)='" & tabname.Trim & "_DEFPRINT'", ConnectionString)
        If dtlay.Rows.Count > 0 Then
            ' Stored values are turned into quoted SQL literals with doubled single quotes, so
            ' they can be put straight into the INSERT.
            If Not IsDBNull(dtlay.Rows(0)("FiledValue2")) Then oldWin = "'" & Replace(dtlay.Rows(0)("FiledValue2").ToString, "'", "''") & "'"
            If Not IsDBNull(dtlay.Rows(0)("FiledUsedName")) Then oldDos = "'" & Replace(dtlay.Rows(0)("FiledUsedName").ToString, "'", "''") & "'"
        End If
        ' The delete-then-insert sequence leaves a single row for the key. The saved old values
        ' carry the untouched slot across.
        sqllay = "delete * from parameter2 where fieldname1='" & tabname.Trim & "_DEFPRINT'"
        GlobalConnection.Execute(sqllay)
        If Option14.Checked = True Then
            ' For example, with Option14 checked and an old FiledUsedName of X, the new row gets
            ' FiledValue2 set to Combo1.Text and FiledUsedName set to 'X'.
            GlobalConnection.Execute("INSERT INTO parameter2(FieldName1,FiledValue2,FiledUsedName) VALUES ('" & tabname.Trim & "_DEFPRINT','" & Replace(Me.Combo1.Text, "'", "''") & "'," & oldDos & ")")
        Else
            GlobalConnection.Execute("INSERT INTO parameter2(FieldName1,FiledUsedName,FiledValue2) VALUES ('" & tabname.Trim & "_DEFPRINT','" & Replace(Me.Combo1.Text, "'", "''") & "'," & oldWin & ")")
        End If

Exit Sub
Err_RG_DefPrintSetting:
Call objErr.pmsRuntimeExceptionTracker(Err(),"AlneLorSaveErr", True)
Resume Next

    End Sub
    ''' <summary>
    ''' Fills Combo1 from the TAG_DEFPRINT parameter for the form's Tag. The slot is chosen by
    ''' destination 6 or Option14, as in the other loaders.
    ''' </summary>
    Private Sub RG_LoadDefRecOthers()
       on Error Goto Catch_RG_LoadDefRecOthers

        ' A hidden layout box has nothing to fill, so nothing is read.
        If Me.Combo1.Visible = False Then Exit Sub
        Dim defpar, defpart
        Dim tabname As String = ""
        tabname = UCase(Me.Tag)
        Dim mytableparam2 As New ADODB.Recordset
        defpar = 0
        mytableparam2.Open("select FiledValue2,FiledUsedName from parameter2 where UCASE(FieldName1)='" & tabname.Trim & "_DEFPRINT'", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        defpar = mytableparam2.RecordCount
        defpart = 1
        If defpar > 0 Then
            ' This uses the first parameter row of Mytable328, which must already be open. If it
            ' is not, the error is logged and execution resumes at the next line.
            defpart = Val(Mytable328.Fields("defaultprintdestination").Value.ToString)
            If defpart = 6 Or Me.Option14.Checked = True Then
                Me.Combo1.Text = mytableparam2.Fields("FiledValue2").Value.ToString
                Me.Combo1.Focus()
                ' Only the FiledValue2 slot triggers RG_getRptName, the same as in
                ' RG_LoadDefRec_No_Series.
                RG_getRptName()
            Else
                Me.Combo1.Text = mytableparam2.Fields("FiledUsedName").Value.ToString
                Me.Combo1.Focus()
            End If
        End If
        mytableparam2.Close()

Exit Sub
Catch_RG_LoadDefRecOthers:
Call objErr.pmsRuntimeExceptionTracker(Err(),"AlneLorSaveErr", True)
Resume Next

    End Sub
End Class
