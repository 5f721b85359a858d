' Writes exception reports and informational messages to text files beside the executable, with
' marker files in the application folder switching features on. InitGlobalErrorHandler has to run
' first: it sets the tracker flag and, when either marker file exists, routes first-chance,
' UI-thread and unhandled exceptions to LogException, which appends a JSON-like record to
' ErrorLog.txt. StartTiming, RecordTimingPoint and EndTiming share a stopwatch dictionary keyed by
' thread and calling method, and they append lines to the tracker file under one lock. A separate
' locked list collects checkpoint timings into a summary string and passes each entry on to
' LogMessage.
Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.IO
Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Threading
Imports System.Windows.Forms

Module GlobalErrorHandler
    ''' <summary>
    ''' Guards both OperationTimingEntries and LastOperationTimingSummary, so updates made through
    ''' this module keep the summary in step with the list.
    ''' </summary>
    Private ReadOnly OperationTimingLock As New Object()
    Private ReadOnly OperationTimingEntries As New List(Of String)()
    ' summary string ready for UI code (PrintPreview) to consume
    Public LastOperationTimingSummary As String = String.Empty

    ''' <summary>
    ''' Set only by InitGlobalErrorHandler; until it runs, StartTiming, RecordTimingPoint and
    ''' EndTiming return at once.
    ''' </summary>
    Private trackerOn As Boolean = False
    Private trackerFile As String = Nothing

    ' lock used while writing to the tracker file to avoid interleaved/corrupted lines
    Private ReadOnly trackerSyncRoot As New Object()

    ' Set while LogException appends to the log file on this thread.
    <ThreadStatic> Private inLogException As Boolean

    ' Key berdasarkan Thread.ID+Method/Class untuk mengelak race condition & bertindih
    Private ReadOnly trackerItems As New Dictionary(Of String, Stopwatch)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' The tracker depends only on errorlogT.txt existing. The exception handlers are attached only
    ''' when ErrorLogA.txt or ErrorLogM.txt exists, and none of these files is read.
    ''' </summary>
    Public Sub InitGlobalErrorHandler()
        Dim appPath As String = AppDomain.CurrentDomain.BaseDirectory
        trackerFile = Path.Combine(appPath, "errorlogT.txt")
        trackerOn = File.Exists(trackerFile)

        Dim logAssistant = File.Exists(Path.Combine(appPath, "ErrorLogA.txt"))
        Dim logMsgBox = File.Exists(Path.Combine(appPath, "ErrorLogM.txt"))

        If logAssistant OrElse logMsgBox Then
            ' FirstChanceException fires for every thrown exception, including ones caught later,
            ' so ErrorLog.txt also records exceptions that were handled.
            AddHandler AppDomain.CurrentDomain.FirstChanceException, AddressOf LogException
            AddHandler Application.ThreadException, AddressOf OnThreadException
            AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf OnUnhandledException
        End If
    End Sub

    ''' <summary>
    ''' Wraps the exception so one formatter serves all three events; an exception already logged
    ''' when first thrown can appear a second time here.
    ''' </summary>
    Public Sub OnThreadException(sender As Object, e As System.Threading.ThreadExceptionEventArgs)
        LogException(sender, New FirstChanceExceptionEventArgs(e.Exception))
    End Sub

    Public Sub OnUnhandledException(sender As Object, e As UnhandledExceptionEventArgs)
        ' ExceptionObject is typed Object, so a thrown value that is not an Exception is skipped
        ' without logging.
        If TypeOf e.ExceptionObject Is Exception Then
            LogException(sender, New FirstChanceExceptionEventArgs(CType(e.ExceptionObject, Exception)))
        End If
    End Sub

    Public Sub LogException(sender As Object, e As FirstChanceExceptionEventArgs)
        ' Re-entry guard: an exception thrown while this thread appends to the log raises
        ' FirstChanceException again, and without the flag LogException would recurse.
        If inLogException Then Return
        Dim appPath As String = AppDomain.CurrentDomain.BaseDirectory
        Dim exceptionLogFilename As String = Path.Combine(appPath, "ErrorLog.txt")

        Dim timestamp As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
        Dim message As String = e.Exception.Message
        Dim source As String = If(e.Exception.Source, "Unknown Source")
        Dim methodd As String = If(e.Exception.TargetSite?.ToString(), "Unknown Method")
        Dim stackTrace As String = ""

        Try
            ' Capture and format the stack trace
            Dim stackTraceObj As New StackTrace(e.Exception, True)
            ' Each frame becomes "Type.Method (in file:line:col)"; without debug symbols a frame
            ' reads like "Ns.Form1.Load (in UnknownFile:0:0)".
            Dim stackFrames = stackTraceObj.GetFrames()

            If stackFrames IsNot Nothing Then
                For Each frame As StackFrame In stackFrames
                    If frame IsNot Nothing Then
                        Dim methodName As String = If(frame.GetMethod()?.Name, "UnknownMethod")
                        Dim typeName As String = If(frame.GetMethod()?.DeclaringType?.FullName, "UnknownType")
                        Dim fileName As String = If(frame.GetFileName(), "UnknownFile")
                        Dim lineNumber As Integer = frame.GetFileLineNumber()
                        Dim columnNumber As Integer = frame.GetFileColumnNumber()

                        stackTrace &= String.Format("{0}.{1} (in {2}:{3}:{4}){5}", typeName, methodName, fileName, lineNumber, columnNumber, vbCrLf)
                    End If
                Next
            End If

            ' Fallback if stack trace is empty
            If String.IsNullOrWhiteSpace(stackTrace) Then
                stackTrace = If(e.Exception.StackTrace, "No Stack Trace Available")
            End If
        Catch ex As Exception
            ' The catch keeps logging going if frame inspection fails; the failure message
            ' replaces the trace.
            stackTrace = "Stack trace extraction failed: " & ex.Message
        End Try

        ' Final fallback for stack trace
        If String.IsNullOrWhiteSpace(stackTrace) Then
            stackTrace = If(e.Exception.StackTrace, "No Stack Trace Available")
        End If

        ' Only the message and stack trace have double quotes swapped for apostrophes. The stack
        ' trace keeps its line breaks, each one preceded by " \ ".
        Dim errorText As String =
        "{" & vbCrLf &
        """timestamp"":""" & timestamp & """," & vbCrLf &
        """message"":""" & message.Replace("""", "'") & """," & vbCrLf &
        """source"":""" & source & """," & vbCrLf &
        """target"":""" & methodd & """," & vbCrLf &
        """stackTrace"":""" & stackTrace.Replace("""", "'").Replace(vbCrLf, " \ " & vbCrLf) & """" & vbCrLf &
        "}" & vbCrLf

        ' Shown before the file write, so the modal box blocks the throwing thread until it is
        ' dismissed. With first-chance logging it appears even for exceptions caught later.
        Dim logJsonMsgBoxFile As String = Path.Combine(Application.StartupPath, "ErrorLogM.txt")
        If File.Exists(logJsonMsgBoxFile) Then
            Try
                MessageBox.Show(errorText, "Application Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Catch
            End Try
        End If

        Try
            ' The flag covers only the append, and Finally clears it so later exceptions on this
            ' thread are still logged; write failures are swallowed.
            inLogException = True
            File.AppendAllText(exceptionLogFilename, errorText)
        Catch
        Finally
            inLogException = False
        End Try
    End Sub

    ''' <summary>
    ''' Skips two frames (this function and its Start/Record/End caller) and keys on thread id plus
    ''' the first method outside this module, e.g. "7|AlneLor.Form1.Print". Start, Point and
    ''' End match only when called from the same method on the same thread.
    ''' </summary>
    Private Function TrackerKey() As String
        Try
            ' Skips this function and its direct caller, then returns at the first frame whose
            ' type is outside this module.
            Dim stack As New StackTrace(2, False)
            For Each f As StackFrame In stack.GetFrames()
                Dim m = f.GetMethod()
                If m IsNot Nothing AndAlso m.DeclaringType IsNot Nothing AndAlso m.DeclaringType.FullName <> GetType(GlobalErrorHandler).FullName Then
                    Return Thread.CurrentThread.ManagedThreadId.ToString() & "|" & m.DeclaringType.FullName & "." & m.Name
                End If
            Next
        Catch
        End Try
        ' Used when every frame belongs to this module or inspection fails; all such calls on one
        ' thread then share a key such as "7|unknown".
        Return Thread.CurrentThread.ManagedThreadId.ToString() & "|unknown"
    End Function

    ''' <summary>
    ''' Produces lines like "12:03:04.567 | ElapsedMs=250 | POINT | Text=loaded | Key=…", with
    ''' ElapsedMs left blank for START. Breaks in the text become spaces and pipes become slashes,
    ''' so each record stays on one line.
    ''' </summary>
    Private Sub WriteTracker(eventName As String, key As String, watch As Stopwatch, text As String)
        If Not trackerOn OrElse String.IsNullOrEmpty(trackerFile) Then Return
        Try
            Dim elapsed As String = If(eventName = "START", "", "ElapsedMs=" & watch.ElapsedMilliseconds.ToString())
            Dim cleanText As String = (If(text Is Nothing, "", text)).Replace(vbCr, " ").Replace(vbLf, " ").Replace("|", "/")
            Dim line As String = DateTime.Now.ToString("HH:mm:ss.fff") & " | " & elapsed & " | " & eventName & " | Text=" & cleanText & " | Key=" & key & Environment.NewLine
            ' The lock that guards trackerItems also serializes appends, so lines from different
            ' threads never interleave.
            SyncLock trackerSyncRoot
                File.AppendAllText(trackerFile, line)
            End SyncLock
        Catch
        End Try
    End Sub

    ' Track Start
    Public Sub StartTiming(Optional text As String = "")
        If Not trackerOn Then Return
        Dim key As String = TrackerKey()
        Dim w As Stopwatch = Stopwatch.StartNew()
        SyncLock trackerSyncRoot
            ' Replaces any unfinished stopwatch under the same key, so a second Start in the same
            ' method restarts timing and the earlier run never gets an END line.
            trackerItems(key) = w
        End SyncLock
        WriteTracker("START", key, w, text)
    End Sub

    ' Track Point
    Public Sub RecordTimingPoint(Optional text As String = "")
        If Not trackerOn Then Return
        Dim key As String = TrackerKey()
        Dim w As Stopwatch = Nothing
        SyncLock trackerSyncRoot
            trackerItems.TryGetValue(key, w)
        End SyncLock
        ' A point is written only when a matching Start exists for this thread and method;
        ' otherwise nothing happens.
        If w IsNot Nothing Then
            WriteTracker("POINT", key, w, text)
        End If
    End Sub

    ' Track End
    Public Sub EndTiming(Optional text As String = "")
        If Not trackerOn Then Return
        Dim key As String = TrackerKey()
        Dim w As Stopwatch = Nothing
        SyncLock trackerSyncRoot
            ' Removing the entry inside the lock pairs each END with one START; a second EndTiming
            ' call finds nothing and writes nothing.
            If trackerItems.TryGetValue(key, w) Then
                trackerItems.Remove(key)
            End If
        End SyncLock
        If w IsNot Nothing Then
            w.Stop()
            WriteTracker("END", key, w, text)
        End If
    End Sub

    Public Sub ResetOperationTiming()
        SyncLock OperationTimingLock
            OperationTimingEntries.Clear()
            LastOperationTimingSummary = String.Empty
        End SyncLock
    End Sub

    ''' <summary>
    ''' checkpoint "Load" with 125 gives "Load: 125 ms". The summary is rebuilt on every add, for
    ''' example "Load: 125 ms | Render: 300 ms".
    ''' </summary>
    Public Function AddOperationTiming(checkpoint As String, elapsedMs As Long, Optional functionName As String = "Timing", Optional formName As String = "PrintPreview") As String
        Dim entry As String = String.Format("{0}: {1} ms", checkpoint, elapsedMs)

        SyncLock OperationTimingLock
            OperationTimingEntries.Add(entry)
            LastOperationTimingSummary = String.Join(" | ", OperationTimingEntries.ToArray())
        End SyncLock

        ' Called outside the lock, so file I/O and any message box do not block other threads that
        ' are timing.
        LogMessage(entry, functionName, formName)

        Return entry
    End Function

    Public Function GetOperationTimingSummary() As String
        SyncLock OperationTimingLock
            Return LastOperationTimingSummary
        End SyncLock
    End Function

    Public Function GetOperationTimingEntries() As String()
        SyncLock OperationTimingLock
            ' Returns a copy, so callers cannot change the shared list.
            Return OperationTimingEntries.ToArray()
        End SyncLock
    End Function


    ''' <summary>
    ''' Works whether or not InitGlobalErrorHandler has run. It writes a plain line to the OPERATION
    ''' folder log, a JSON-like INFO record to ErrorLog.txt, and shows a message box when
    ''' ErrorLogM.txt exists.
    ''' </summary>
    Public Sub LogMessage(exceptionMessage As String, functionName As String, formName As String)
        Dim appPath As String = Application.StartupPath
        Dim pmsFolder As String = Path.Combine(appPath, "OPERATION")
        Dim logFilename As String = Path.Combine(pmsFolder, "PMSWNET.txt")
        Dim exceptionLogFilename As String = Path.Combine(appPath, "ErrorLog.txt")
        Dim logJsonMsgBoxFile = Path.Combine(appPath, "ErrorLogM.txt")

        ' Sits outside any Try, so a failure to create the folder reaches the caller.
        If Not Directory.Exists(pmsFolder) Then
            Directory.CreateDirectory(pmsFolder)
        End If

        Dim timestamp As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
        ' Plain line format: "timestamp: form : function : message".
        Dim logEntry As String = String.Format("{0}: {1} : {2} : {3}", timestamp, formName, functionName, exceptionMessage)

        Try
            ' With FileShare.None, a concurrent writer fails here and falls to the catch, which
            ' retries with an error-prefixed line; a second failure is dropped.
            Using fs As New FileStream(logFilename, FileMode.Append, FileAccess.Write, FileShare.None)
                Using writer As New StreamWriter(fs)
                    writer.WriteLine(logEntry)
                End Using
            End Using
        Catch ex As Exception
            Try
                File.AppendAllText(logFilename, $"[ERROR WHILE LOGGING PMSWNET] {DateTime.Now}: {ex.Message}: {functionName}: {formName}: {exceptionMessage}" & Environment.NewLine)
            Catch
            End Try
        End Try

        ' Only quotes in the message are replaced; form and function names go in unchanged.
        Dim jsonEntry As String =
        "{" & vbCrLf &
        "  ""level"": ""INFO""," & vbCrLf &
        $"  ""timestamp"": ""{timestamp}""," & vbCrLf &
        $"  ""form"": ""{formName}""," & vbCrLf &
        $"  ""function"": ""{functionName}""," & vbCrLf &
        $"  ""message"": ""{exceptionMessage.Replace("""", "'")}""" & vbCrLf &
        "}" & vbCrLf

        Try
            File.AppendAllText(exceptionLogFilename, jsonEntry)
        Catch ex As Exception
        End Try

        If File.Exists(logJsonMsgBoxFile) Then
            Try
                MessageBox.Show($"{logEntry}", "Log Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch
            End Try
        End If
    End Sub


End Module
