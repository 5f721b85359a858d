Imports System.Diagnostics
Public Class clsPmsErrorLog
    Public Function pmsRuntimeExceptionTracker(ByRef err As ErrObject, fileName As String, isAppend As Boolean) As Integer
        Try
            Dim st = New StackTrace(err.GetException, True)
            Dim lnoStr As String = Right(st.ToString, 8)
            Dim sf As StackFrame
            Dim funStr As String = ""
            For Each sf In st.GetFrames
                funStr = sf.GetMethod().Name & vbCrLf
            Next
            My.Computer.FileSystem.WriteAllText(System.Windows.Forms.Application.StartupPath & "\OPERATION\errorlog\" & fileName & ".txt", "LN: -" & lnoStr & err.Number.ToString & " -Run Time Ex:(" & err.Description & ")" & " Fun:" & funStr & vbCrLf, isAppend)
        Catch ex As Exception
            'Do Nothing
        End Try
    End Function

    Public Function pmsDeleteExceptionTrackerFilejk(fileName As String) As Integer
        Try
            If My.Computer.FileSystem.FileExists(System.Windows.Forms.Application.StartupPath & "\OPERATION\errorlog\" & fileName & ".txt") Then
                My.Computer.FileSystem.DeleteFile(System.Windows.Forms.Application.StartupPath & "\OPERATION\errorlog\" & fileName & ".txt")
            End If
        Catch ex As Exception
            'Do Nothing
        End Try
    End Function
End Class
