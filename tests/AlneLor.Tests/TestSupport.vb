Imports System.Diagnostics
Imports Mono.Data.Sqlite

''' <summary>Shared by the tests: a database made from db/pms12.sql, and the program run as a child process.</summary>
Public Module TestSupport
    ''' <summary>The folder of the built program (the test project copies AlneLor.exe beside itself).</summary>
    Public ReadOnly ProgramDir As String = Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location)

    ''' <summary>A new folder holding pms12.accdb made from db/pms12.sql, then <paramref name="rows"/> run on it.</summary>
    Public Function NewDatabase(rows As String) As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "alnelor-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim file As String = Path.Combine(dir, "pms12.accdb")
        Execute(file, System.IO.File.ReadAllText(Path.Combine(ProgramDir, "db", "pms12.sql")) & vbLf & rows)
        Return file
    End Function

    ''' <summary>Runs <paramref name="sql"/> on the database file <paramref name="dbFile"/>.</summary>
    Public Sub Execute(dbFile As String, sql As String)
        Using con As New SqliteConnection("Data Source=" & dbFile), cmd As New SqliteCommand(sql, con)
            con.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>The connection string the accounting system hands over, for a database file.</summary>
    Public Function ConnectionFor(dbFile As String) As String
        Return "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & dbFile & ";Persist Security Info=False"
    End Function

    ''' <summary>Runs AlneLor.exe with the command line split at spaces as a shell would (a backslash escapes, so write \\ for \); kills it after the time limit.</summary>
    Public Function RunProgram(line As String, Optional seconds As Integer = 60, Optional env As Dictionary(Of String, String) = Nothing) As String
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(ProgramDir, "AlneLor.exe") & """ " & line)
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        psi.WorkingDirectory = ProgramDir
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        If env IsNot Nothing Then
            For Each kv In env
                psi.EnvironmentVariables(kv.Key) = kv.Value
            Next
        End If
        Using p As Process = Process.Start(psi)
            Dim errTask = p.StandardError.ReadToEndAsync()
            Dim outTask = p.StandardOutput.ReadToEndAsync()
            If Not p.WaitForExit(seconds * 1000) Then p.Kill()
            p.WaitForExit()
            Return outTask.Result & errTask.Result
        End Using
    End Function

    ''' <summary>Runs a DOSP_PREVIEW line through Sub Main on a new database and returns the print file without the printer's control codes.</summary>
    Public Function DosPrint(rows As String, ptype As String, docs As String, mtable As String, dtable As String, Optional copies As Integer = 1) As String
        Dim name As String = "dos-" & Guid.NewGuid().ToString("N") & ".txt"
        ' CompanySchemePrint always writes print.txt.
        Dim file As String = Path.Combine(ProgramDir, If(ptype = "SCHEMECIRCULAR", "print.txt", name))
        IO.File.Delete(file)
        Dim sep As String = "|PMS|"
        ' "\\" reaches the program as the "\" its print file name begins with.
        RunProgram("DOSP_PREVIEW@" & String.Join("@", ptype, docs, "DOS", copies, mtable, dtable, "\\" & name) & "@" & sep &
            String.Join(sep, "x", "x", "x", "x", "x", "x", "x", "x", "admin", ConnectionFor(NewDatabase(rows)), "/tmp", "PRN"), 30)
        Dim s As String = IO.File.ReadAllText(file)
        IO.File.Delete(file)
        Return Text.RegularExpressions.Regex.Replace(s, "\x1B[!\-][\s\S]|\x1B|[\x00-\x09\x0B\x0C\x0E-\x1F]", "")
    End Function

    ''' <summary>A new database of <paramref name="rows"/> and a distributionparameter row for each format (recordname, remarksstyle, report file, its tables comma-separated), whose report is a placeholder
    ''' of those tables in ProgramDir. In the test process WArea is the folder of the runner (My.Application's), so <paramref name="inProcess"/> names the reports relative to it.</summary>
    Public Function FormatsDatabase(formats As String()(), inProcess As Boolean, rows As String) As String
        Dim wArea As New Uri(AlneLor.My.MyProject.Application.Info.DirectoryPath & "/")
        For Each f In formats
            File.WriteAllText(Path.Combine(ProgramDir, f(2)), f(3).Replace(",", vbLf))
            If inProcess Then f(2) = Uri.UnescapeDataString(wArea.MakeRelativeUri(New Uri(Path.Combine(ProgramDir, f(2)))).ToString())
        Next
        Return NewDatabase("insert into distributionparameter(recordname, remarksstyle, headline10, customfooter, ProductOrder, InWordsPosition, printcreditadj, hlinestyle, extralines) values " &
            String.Join(",", formats.Select(Function(f) "('" & f(0) & "', " & f(1) & ", '" & f(2) & "', 0, 0, '0', 0, 0, 0)")) & ";" & rows)
    End Function

    ''' <summary>For each row of table <paramref name="table"/> in a report listing, the values of <paramref name="columns"/> joined by "/".</summary>
    Public Function Values(listing As String, table As String, ParamArray columns As String()) As String()
        Return WindowsPrintTests.Rows(listing, table).Select(Function(r) String.Join("/", columns.Select(Function(c) r.First(Function(x) x.StartsWith(c & " = ")).Substring(c.Length + 3)))).ToArray()
    End Function

    ''' <summary>The start's command line printing record(s) <paramref name="recno"/> of print format <paramref name="format"/> to device TXT (field 16: <paramref name="oneByOne"/>);
    ''' the listing in the export named <paramref name="export"/>.</summary>
    Public Function TextExport(dbFile As String, format As String, recno As String, export As String, Optional oneByOne As String = "") As String
        Dim file As String = Path.Combine(ProgramDir, export)
        IO.File.Delete(file)
        RunProgram(String.Join("|PMS|", format, format, recno, "0", "0", "1", "TXT", "", "x", "admin", ConnectionFor(dbFile), "/tmp", "PRN", "", "", "", oneByOne))
        Return IO.File.ReadAllText(file)
    End Function
End Module
