' Builds the company heading block for plain-text printer output and returns it as one string. The
' method reads the first row of the company table through an OLE DB connection whose connection
' string comes from asModSaleInvoicePrint. It then appends up to four lines: name, nature,
' address, and a registration and phone line. PrintSize 1 selects the narrower widths (40 for the
' name, 80 for the rest), and any other value selects 68 and 136. Each line is trimmed, cut to its
' width, preceded by ASCII control characters and ended with a carriage return.
Imports System.Data.SqlClient
Imports ADODB
Imports System.Data.OleDb

Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Math
Imports importExportpms.ConStr
Imports System.Drawing.Printing
Imports System.Drawing.Imaging

Partial Friend Class PrintDialog
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Result is a String in an Object. Lines are separated only by Chr(13), with no line feed, so
    ''' the caller's output path decides how the lines advance.
    ''' </summary>
    Public Function CompanyHeadDosGeneralReportNew_NET(ByVal PrintSize) As Object
        ' Any failing statement, such as reading Rows(0) when the company table is empty, is
        ' skipped and execution continues. The returned string can then lack the parts whose
        ' statements failed.
        On Error Resume Next
        Dim RetStr, TempStr As String
        Dim RowCnt As Object
        RowCnt = 0
        Dim MaxLineLen As Integer
        Dim PadLen, CurLineLen As Object
        Dim Dt As New DataTable
        Dim Da As New OleDbDataAdapter
        Dim OleCon As New OleDbConnection
        OleCon.ConnectionString = asModSaleInvoicePrint.ConnectionString
        OleCon.Open()
        Dim Sql As String = String.Empty

        ' Every column of the table is fetched, but only Rows(0) is read below, so with several
        ' company rows the rest are ignored.
        Sql = "select * from company"
        Da = New OleDbDataAdapter(Sql, OleCon)
        Da.Fill(Dt)
        ' Fill has already copied the rows into Dt, so the connection can be released before any
        ' row is read.
        OleCon.Dispose()

        ' PrintSize is compared as a late-bound value. Only a value equal to 1 takes the narrow
        ' branch, and everything else, including Nothing or 2, uses the wide widths.
        If PrintSize = 1 Then
            MaxLineLen = 40
            TempStr = Dt.Rows(0).Item("name")
            TempStr = LTrim(RTrim(TempStr))
            CurLineLen = Len(TempStr)
            ' A name over 40 characters keeps its first 40, then trailing spaces exposed by the
            ' cut are trimmed again.
            If CurLineLen > MaxLineLen Then
                TempStr = LTrim(RTrim(Mid(TempStr, 1, MaxLineLen)))
            End If
            PadLen = (MaxLineLen - CurLineLen) / 2
            ' Chr(18) is ASCII DC2 and Chr(14) is ASCII SO. The name line is always emitted, even
            ' when the name is blank, while the later lines are skipped when empty.
            RetStr = RetStr & Chr(18)
            RowCnt = RowCnt + 1
            RetStr = RetStr & Chr(14) & TempStr & Chr(13)
            RowCnt = RowCnt + 1
            TempStr = ""
            MaxLineLen = 80
            TempStr = Dt.Rows(0).Item("nature")
            TempStr = LTrim(RTrim(TempStr))
            CurLineLen = Len(TempStr)
            ' Unlike the other lines, the cut nature text is not trimmed again, so a cut landing
            ' on a space keeps it.
            If CurLineLen > MaxLineLen Then
                TempStr = Mid(TempStr, 1, MaxLineLen)
            End If
            PadLen = (MaxLineLen - CurLineLen) / 2
            If Len(LTrim(RTrim(TempStr))) > 0 Then
                RetStr = RetStr & Chr(18) & TempStr & Chr(13)
                RowCnt = RowCnt + 1
            End If

            TempStr = ""
            MaxLineLen = 80
            ' The address parts are joined with no separator. For example, address1 "12 Main St"
            ' and city "Pune" give "12 Main StPune". Blank address2, city or pincode add nothing.
            TempStr = Dt.Rows(0).Item("address1")
            If Len(LTrim(RTrim(Dt.Rows(0).Item("address2")))) > 0 Then
                TempStr = TempStr & LTrim(RTrim(Dt.Rows(0).Item("address2")))
            End If
            If Len(LTrim(RTrim(Dt.Rows(0).Item("city")))) > 0 Then
                TempStr = TempStr & LTrim(RTrim(Dt.Rows(0).Item("city")))
            End If
            If Len(LTrim(RTrim(Dt.Rows(0).Item("pincode")))) > 0 Then
                TempStr = TempStr & LTrim(RTrim(Dt.Rows(0).Item("pincode")))
            End If
            TempStr = LTrim(RTrim(TempStr))
            CurLineLen = Len(TempStr)
            If CurLineLen > MaxLineLen Then
                TempStr = LTrim(RTrim(Mid(TempStr, 1, MaxLineLen)))
            End If
            PadLen = (MaxLineLen - CurLineLen) / 2
            If Len(LTrim(RTrim(TempStr))) > 0 Then
                RetStr = RetStr & Chr(18) & TempStr & Chr(13)
                RowCnt = RowCnt + 1
            End If

            TempStr = ""
            MaxLineLen = 80
            TempStr = ""
            ' Fixed three-space gaps sit between bstno, cstno and dlno even when a value is blank.
            ' For example, only cstno "C1" gives "   C1   ", which the trim below reduces to "C1".
            ' Only interior gaps survive that trim, so blank bstno and dlno around a value vanish.
            If Len(LTrim(RTrim(Dt.Rows(0).Item("bstno")))) > 0 Then
                TempStr = TempStr & LTrim(RTrim(Dt.Rows(0).Item("bstno")))
            End If
            TempStr = TempStr & Space(3)
            If Len(LTrim(RTrim(Dt.Rows(0).Item("cstno")))) > 0 Then
                TempStr = TempStr & LTrim(RTrim(Dt.Rows(0).Item("cstno")))
            End If
            TempStr = TempStr & Space(3)
            If Len(LTrim(RTrim(Dt.Rows(0).Item("dlno")))) > 0 Then
                TempStr = TempStr & LTrim(RTrim(Dt.Rows(0).Item("dlno")))
            End If

            ' phone2 and phone3 are appended only inside this block, so they are dropped when
            ' phone1 is blank. Otherwise they are joined with commas, as in "111,222".
            If Len(LTrim(RTrim(Dt.Rows(0).Item("phone1")))) > 0 Then
                TempStr = TempStr & Space(3)
                TempStr = TempStr & LTrim(RTrim(Dt.Rows(0).Item("phone1")))
                If Len(LTrim(RTrim(Dt.Rows(0).Item("phone2")))) > 0 Then
                    TempStr = TempStr & "," & LTrim(RTrim(Dt.Rows(0).Item("phone2")))
                End If
                If Len(LTrim(RTrim(Dt.Rows(0).Item("phone3")))) > 0 Then
                    TempStr = TempStr & "," & LTrim(RTrim(Dt.Rows(0).Item("phone3")))
                End If
            End If
            ' The final trim removes the leading or trailing gaps left by blank fields. The length
            ' check then cuts the line to 80 characters.
            TempStr = LTrim(RTrim(TempStr))
            CurLineLen = Len(TempStr)
            If CurLineLen > MaxLineLen Then
                TempStr = LTrim(RTrim(Mid(TempStr, 1, MaxLineLen)))
            End If
            PadLen = (MaxLineLen - CurLineLen) / 2
            If Len(LTrim(RTrim(TempStr))) > 0 Then
                RetStr = RetStr & Chr(18) & TempStr & Chr(13)
                RowCnt = RowCnt + 1
            End If
        Else
            ' The wide branch repeats the narrow steps, with the name cut at 68 and the other
            ' lines cut at 136.
            MaxLineLen = 68
            TempStr = Dt.Rows(0).Item("name")
            TempStr = LTrim(RTrim(TempStr))
            CurLineLen = Len(TempStr)
            If CurLineLen > MaxLineLen Then
                TempStr = LTrim(RTrim(Mid(TempStr, 1, MaxLineLen)))
            End If
            PadLen = (MaxLineLen - CurLineLen) / 2
            ' The wide branch places a space (Chr(32)) after DC2, so its control sequence before
            ' the name differs from the narrow branch.
            RetStr = RetStr & Chr(18) & Chr(32)
            RowCnt = RowCnt + 1
            RetStr = RetStr & Chr(14) & TempStr & Chr(13)
            RowCnt = RowCnt + 1
            TempStr = ""
            MaxLineLen = 136
            TempStr = Dt.Rows(0).Item("nature")
            TempStr = LTrim(RTrim(TempStr))
            CurLineLen = Len(TempStr)
            If CurLineLen > MaxLineLen Then
                TempStr = Mid(TempStr, 1, MaxLineLen)
            End If
            PadLen = (MaxLineLen - CurLineLen) / 2
            If Len(LTrim(RTrim(TempStr))) > 0 Then
                RetStr = RetStr & Chr(18) & TempStr & Chr(13)
                RowCnt = RowCnt + 1
            End If

            TempStr = ""
            MaxLineLen = 136
            ' As in the narrow branch, the address parts are concatenated without separators and
            ' then cut to 136 characters.
            TempStr = Dt.Rows(0).Item("address1")
            If Len(LTrim(RTrim(Dt.Rows(0).Item("address2")))) > 0 Then
                TempStr = TempStr & LTrim(RTrim(Dt.Rows(0).Item("address2")))
            End If
            If Len(LTrim(RTrim(Dt.Rows(0).Item("city")))) > 0 Then
                TempStr = TempStr & LTrim(RTrim(Dt.Rows(0).Item("city")))
            End If
            If Len(LTrim(RTrim(Dt.Rows(0).Item("pincode")))) > 0 Then
                TempStr = TempStr & LTrim(RTrim(Dt.Rows(0).Item("pincode")))
            End If
            TempStr = LTrim(RTrim(TempStr))
            CurLineLen = Len(TempStr)
            If CurLineLen > MaxLineLen Then
                TempStr = LTrim(RTrim(Mid(TempStr, 1, MaxLineLen)))
            End If
            PadLen = (MaxLineLen - CurLineLen) / 2
            If Len(LTrim(RTrim(TempStr))) > 0 Then
                RetStr = RetStr & Chr(18) & TempStr & Chr(13)
                RowCnt = RowCnt + 1
            End If

            TempStr = ""
            MaxLineLen = 136
            TempStr = ""
            ' The registration line follows the same gap and phone rules as the narrow branch,
            ' with a wider cut.
            If Len(LTrim(RTrim(Dt.Rows(0).Item("bstno")))) > 0 Then
                TempStr = TempStr & LTrim(RTrim(Dt.Rows(0).Item("bstno")))
            End If
            TempStr = TempStr & Space(3)
            If Len(LTrim(RTrim(Dt.Rows(0).Item("cstno")))) > 0 Then
                TempStr = TempStr & LTrim(RTrim(Dt.Rows(0).Item("cstno")))
            End If
            TempStr = TempStr & Space(3)
            If Len(LTrim(RTrim(Dt.Rows(0).Item("dlno").Value))) > 0 Then
                TempStr = TempStr & LTrim(RTrim(Dt.Rows(0).Item("dlno")))
            End If

            If Len(LTrim(RTrim(Dt.Rows(0).Item("phone1")))) > 0 Then
                TempStr = TempStr & Space(3)
                TempStr = TempStr & LTrim(RTrim(Dt.Rows(0).Item("phone1")))
                If Len(LTrim(RTrim(Dt.Rows(0).Item("phone2")))) > 0 Then
                    TempStr = TempStr & "," & LTrim(RTrim(Dt.Rows(0).Item("phone2")))
                End If
                If Len(LTrim(RTrim(Dt.Rows(0).Item("phone3")))) > 0 Then
                    TempStr = TempStr & "," & LTrim(RTrim(Dt.Rows(0).Item("phone3")))
                End If
            End If
            TempStr = LTrim(RTrim(TempStr))
            CurLineLen = Len(TempStr)
            If CurLineLen > MaxLineLen Then
                TempStr = LTrim(RTrim(Mid(TempStr, 1, MaxLineLen)))
            End If
            PadLen = (MaxLineLen - CurLineLen) / 2
            If Len(LTrim(RTrim(TempStr))) > 0 Then
                RetStr = RetStr & Chr(18) & TempStr & Chr(13)
                RowCnt = RowCnt + 1
            End If
        End If
        ' Assigning to the function name sets the return value. The string is the concatenation of
        ' the header lines built in whichever branch ran.
        CompanyHeadDosGeneralReportNew_NET = RetStr
    End Function

End Class
