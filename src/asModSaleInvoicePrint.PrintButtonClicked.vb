' Checks for a file in the application folder, chooses a sale rate by scanning a recordset, and
' declares two print handlers with empty bodies. Errors in the file check are logged and execution
' resumes at the next statement.
Imports Microsoft.VisualBasic.PowerPacks
Imports System.IO
Imports Microsoft.Office.Interop
Imports CrystalDecisions
Imports CrystalDecisions.CrystalReports
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports ADODB
Imports System.Convert
Imports System.Type

Partial Module asModSaleInvoicePrint
    Public Function Sk_FileExists(ByRef P_Filename As Object) As Boolean
        On Error GoTo Err_Renamed
        Dim MyFullFilename As String
        Dim objFile As Object
        ' P_Filename is joined after a backslash to the application folder, so it is expected to
        ' be a relative name such as "inv.rpt".
        MyFullFilename = My.Application.Info.DirectoryPath & "\" & P_Filename
        If System.IO.File.Exists(MyFullFilename) Then
            Sk_FileExists = True
        Else
            Sk_FileExists = False
        End If
        objFile = Nothing
        Exit Function
Err_Renamed:
        ' Logs the routine name, error number, message and line, then resumes at the statement
        ' after the failing one.
        Call LogErrorjk("Sk_FileExists", Err.Number, ErrorToString, Erl)
        Resume Next
    End Function
    ''' <summary>
    ''' Returns OrgRate only when it is positive and some row from the current position has
    ''' schemewisetaxplan above zero; otherwise returns salerate. For example, OrgRate 120 and
    ''' salerate 100 give 120 if such a row exists, else 100.
    ''' </summary>
    Public Function RG_GetSaleRate_ADODB(OrgRate As Double, salerate As Double, ByVal RS As ADODB.Recordset) As Double
        On Error Resume Next
        Dim Rate1 As Double
        Rate1 = 0
        If OrgRate > 0 Then
            Dim Fnd As Boolean
            Fnd = False
            ' The scan moves the caller's recordset cursor, leaving it on the matching row or at
            ' EOF.
            Do While Not RS.EOF
                If RS.Fields("schemewisetaxplan").Value > 0 Then
                    Fnd = True
                    Exit Do
                End If
                RS.MoveNext()
            Loop
            If Fnd Then
                Rate1 = OrgRate
            End If
        End If
        If Rate1 > 0 Then
            RG_GetSaleRate_ADODB = Rate1
        Else
            RG_GetSaleRate_ADODB = salerate
        End If
    End Function


    Private Sub JK_PrintButtonClicked(ByRef Reportjk As CrystalDecisions.CrystalReports.Engine.ReportDocument)


    End Sub


    Private Sub JK_PrintButtonClickedDef()


    End Sub

End Module
