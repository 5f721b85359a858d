' Rewrites a text file line by line so that each line keeps only characters allowed by the
' "invalidchar" table, reads registry values to report the processor architecture, loads a query
' result into a DataTable and opens help files from a folder beneath the application's startup
' path. K_Change_Text_File passes each line through K_Check_Invalid_Char1, which reads its rules
' through GlobalConnection. JK_GetOSBitVersion relies on JK_ReadRegistry for the raw processor
' identifier.
Imports System
Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Data.SqlClient
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Drawing.Printing
Imports Microsoft.Office.Interop
Imports System.Runtime.InteropServices

Partial Friend Class PrintDialog
    Inherits System.Windows.Forms.Form


    Sub K_Change_Text_File(ByRef fname As String)

        'Call General Function Change Text File

        On Error Resume Next

        Dim Line As Object
        Dim tline As Object
        Dim fname3 As Object
        Dim fname4 As Object
        Dim fs As Object

        ' The cleaned copy goes to kk1.txt in the same folder as fname; createTextFile with True
        ' overwrites any earlier kk1.txt.
        fname3 = (Mid(fname, 1, InStrRev(fname, "\") - 1) & "\kk1.txt")
        fs = CreateObject("Scripting.FileSystemObject")

        Line = fs.OpenTextFile(fname, 1, False)
        fname4 = fs.createTextFile(fname3, True)
        If Line Is Nothing OrElse fname4 Is Nothing Then
            If Line IsNot Nothing Then Line.Close()
            If fname4 IsNot Nothing Then fname4.Close()
            fs = Nothing
            Exit Sub
        End If

        Do While Not Line.AtEndOfStream = True
            tline = Line.readline
            tline = K_Check_Invalid_Char1(tline)
            ' Err is cleared before each write so that the check below reacts only to this write;
            ' a failed write stops the loop.
            Err.Clear()
            fname4.writeline(tline)
            If Err.Number <> 0 Then Exit Do
            tline = ""
        Loop

        Line.Close()
        fname4.Close()
        ' If an error is still set after closing, the original file is kept and the partial
        ' kk1.txt is left in place; otherwise the original is deleted and kk1.txt is renamed to
        ' take its name.
        If Err.Number <> 0 Then
            fs = Nothing
            Exit Sub
        End If
        fs.deletefile(fname, True)
        Rename(fname3, fname)

        fs = Nothing

    End Sub

    ''' <summary>
    ''' Returns target with characters filtered by the rules in the invalidchar table. One-character
    ''' kchar rows form the set of allowed characters, and two-character rows form pairs that are
    ''' removed.
    ''' </summary>
    Function K_Check_Invalid_Char1(ByRef target As Object, Optional ByRef K_Replace_Char As String = "") As String

        'Call General Function Check Invalid Character

        On Error Resume Next

        Dim Str_Char As Object
        Dim SpecialChar As Object
        Dim Str_Result As Object

        Dim K_Str_1 As Object
        Dim K_I As Object
        Dim K_J As Object
        Dim Spc_Char_Used As Object
        Dim InSp_Char As Object
        Dim Sp_Char As Object
        Dim K_Sp_Char As String

        Dim rs, rs1 As New AdoDb.Recordset

        rs.Open("invalidchar", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockPessimistic)
        rs1.Open("invalidchar", GlobalConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockPessimistic)

        'Populate Special Character Array  
        rs.MoveFirst()

        Do While rs.EOF <> True
            ' Rows whose kchar has any other length are ignored.
            If Len(rs.Fields("kchar").Value) = 1 Then
                Str_Char = Str_Char & rs.Fields("kchar").Value
            Else
                If Len(rs.Fields("kchar").Value) = 2 Then
                    SpecialChar = SpecialChar & rs.Fields("kchar").Value & ","
                End If
            End If
            rs.MovenExT()
        Loop

        ' The trailing comma is removed so that Split below does not produce an empty last entry.
        If Len(SpecialChar) > 2 Then
            If InStr(SpecialChar, ",") > 0 Then
                SpecialChar = Mid(SpecialChar, 1, Len(SpecialChar) - 1)
            End If
        End If

        K_Sp_Char = Str_Char

        'You can Replace Special Char by Use "K_Replace_Char" Arguments
        'If you set "K_Replace_Char" by "A" then all Special Character replace by "A"

        For K_I = 1 To Len(target)
            ' Spaces are always kept. Any other character is kept only if it is in the allowed
            ' set; otherwise it is dropped, or replaced by K_Replace_Char when that is not empty.
            If Asc(Mid(target, K_I, 1)) <> 32 Then
                K_Str_1 = Mid(target, K_I, 1)
                If InStr(1, K_Sp_Char, K_Str_1) > 0 Then
                    Spc_Char_Used = Spc_Char_Used & Mid(target, K_I, 1)
                Else
                    Sp_Char = Sp_Char & Mid(target, K_I, 1)
                    If K_Replace_Char <> "" Then
                        Spc_Char_Used = Spc_Char_Used & K_Replace_Char
                    End If
                End If
            Else
                If Asc(Mid(target, K_I, 1)) = 32 Then
                    Spc_Char_Used = Spc_Char_Used & Mid(target, K_I, 1)
                End If
            End If
        Next K_I

        ' Each listed pair is then removed, without regard to case, in a separate pass over the
        ' filtered text. For example, with the allowed set "abc" and the pair "ab", the text "ab
        ' c!" first becomes "ab c" and then " c".
        K_Str_1 = Split(SpecialChar, ",")

        For K_I = LBound(K_Str_1) To UBound(K_Str_1)
            For K_J = 1 To Len(Spc_Char_Used)
                Sp_Char = UCase(Mid(Spc_Char_Used, K_J, 2))
                ' InSp_Char marks that the previous position began a match, so the second
                ' character of the pair is skipped too.
                If InSp_Char = 1 Then
                    InSp_Char = 0
                ElseIf UCase(K_Str_1(K_I)) = Sp_Char Then
                    InSp_Char = 1
                Else
                    Str_Result = Str_Result & Mid(Spc_Char_Used, K_J, 1)
                End If
            Next K_J
            ' Each pass works on the result of the previous pass.
            Spc_Char_Used = Str_Result
            Str_Result = ""
        Next K_I

        rs.Close()
        rs1.Close()
        K_Check_Invalid_Char1 = Spc_Char_Used

    End Function

    Function JK_GetOSBitVersion() As String

        'Find Out Your Computer Operating System Configuration

        On Error Resume Next
        Dim ss As String

        ss = ""
        Dim ss1 As String
        Dim SS2 As String
        SS2 = ""

        SS2 = JK_ReadRegistry(HKEY_LOCAL_MACHINE, "Hardware\Description\System\CentralProcessor\0", "Identifier")

        ' An identifier beginning with "x86" gives "32 bit"; any other value, including
        ' JK_ReadRegistry's "Not Found", gives "64 bit".
        If Mid(SS2, 1, 3) = "x86" Then
            ss1 = "32 bit"
            ss = ss1
        Else
            ss1 = "64 bit"
            ss = ss1
        End If

        ss1 = Nothing : SS2 = Nothing
        JK_GetOSBitVersion = ss

    End Function

    ''' <summary>
    ''' Returns the value as text: a DWORD as a decimal number, binary data as hex, and anything
    ''' else as a string. It returns "Not Found" if the query fails or an earlier error is still
    ''' set.
    ''' </summary>
    Function JK_ReadRegistry(ByVal Group As Integer, ByVal Section As String, ByVal Key As String) As String

        'Get Registry Value
        On Error Resume Next
        On Error Resume Next

        Dim Handle As Integer
        Dim SiteTemp As Object
        Dim SiteValue As Double
        Dim i As Object
        Dim ssTemp As Object

        'Call Open Register
        Dim lResult As Integer
        Dim Siz As Integer
        Dim lValueType As Integer
        lResult = RegOpenKey(Group, Section, Handle)

        'Call Read Register 
        Dim Key_Data As String
        ' A 2048-character buffer is passed in, and Siz is updated to the number of bytes actually
        ' written.
        Key_Data = Space(2048)
        Siz = Len(Key_Data)
        lResult = RegQueryValueEx(Handle, Key, 0, lValueType, Key_Data, Siz)

        If lResult = 0 And Err.Number = 0 Then
            If lValueType = 4 Then
                ' Type 4 (DWORD) rebuilds the little-endian value from its four bytes and formats
                ' it with at least three digits. For example, bytes 1,1,0,0 give 257, and a value
                ' of 5 gives "005".
                SiteValue = Asc(Mid(Key_Data, 1, 1)) + 256 * Asc(Mid(Key_Data, 2, 1)) + 65536 * Asc(Mid(Key_Data, 3, 1)) + 16777216.0 * Asc(Mid(Key_Data, 4, 1))
                Key_Data = VB.Format(SiteValue, "000")
            ElseIf lValueType = 3 Then
                ssTemp = ""
                For i = 1 To Siz
                    ' Type 3 (binary) turns each of the Siz returned bytes into two hex digits,
                    ' padding single digits with a leading zero.
                    SiteTemp = Hex(Asc(Mid(Key_Data, i, 1)))
                    If Len(SiteTemp) = 1 Then SiteTemp = "0" & SiteTemp
                    ssTemp = ssTemp + SiteTemp
                Next
                Key_Data = ssTemp
            Else
                ' Other types are treated as strings, and the last character, the terminator
                ' counted in Siz, is dropped.
                Key_Data = VB.Left(Key_Data, Siz - 1)
            End If
        Else
            Key_Data = "Not Found"
        End If
        ' The handle is closed whether or not the read succeeded.
        lResult = RegCloseKey(Handle)
        JK_ReadRegistry = Key_Data

    End Function

    ''' <summary>
    ''' Fills a DataTable through an OleDb adapter. On any exception it returns whatever rows were
    ''' loaded, which may be none, so callers cannot tell a failure from an empty result.
    ''' </summary>
    Function pmsFillDataTable(ByVal Query As String, ByVal ConnectionString As String) As DataTable
        Dim Dt As New DataTable
        Try
            Dim sqlDt As New OleDb.OleDbDataAdapter
            sqlDt = New OleDb.OleDbDataAdapter(Query, ConnectionString)
            sqlDt.Fill(Dt)
            sqlDt.Dispose()
            Return Dt
        Catch ex As Exception
            Return Dt
        End Try
    End Function

    ''' <summary>
    ''' Return codes: 0 when no file name is given, -2 when the "Help Files" folder is missing, -1
    ''' when the file is missing, and 1 after a launch is attempted. Messages are shown only when
    ''' ShowMsgBoxOnDisput is True.
    ''' </summary>
    Function pmsOpenHelpPDFFile(ByVal FileNameWithExtension As String, Optional ByVal ShowMsgBoxOnDisput As Boolean = False) As Integer

        On Error Resume Next
        If FileNameWithExtension.Trim = "" Then
            If ShowMsgBoxOnDisput Then
                MsgBox("Help File Name Not Supplied!" & vbNewLine & _
                       "Can Not Start Help File!", MsgBoxStyle.Critical, "PMS Help Assistant")
            End If
            Return 0
        End If
        Dim PathStr As String = Application.StartupPath & "\Help Files"
        If Directory.Exists(PathStr) = False Then
            If ShowMsgBoxOnDisput Then
                MsgBox("Help Files Collection Folder " & Chr(34) & "Help Files" & Chr(34) & " Does Not Exists!" & vbNewLine & _
                       "Can Not Start Help File!", MsgBoxStyle.Critical, "PMS Help Assistant")
            End If
            Return -2
        End If
        PathStr = PathStr & "\" & FileNameWithExtension
        If File.Exists(PathStr) = False Then
            If ShowMsgBoxOnDisput Then
                MsgBox("Help File " & Chr(34) & FileNameWithExtension & Chr(34) & " Does Not Exists!" & vbNewLine & _
                       "Can Not Start Help File!", MsgBoxStyle.Critical, "PMS Help Assistant")
            End If
            Return -1
        Else
            ' The file is opened with its associated application. Because of On Error Resume Next,
            ' a failed start still returns 1.
            System.Diagnostics.Process.Start(PathStr)
            Return 1
        End If
    End Function

End Class
