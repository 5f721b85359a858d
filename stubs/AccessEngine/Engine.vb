' Stands in for the Access database engine (ACE OLEDB): opens the database an Access connection string names as SQLite and translates the Access SQL the program uses.
Imports System.Data
Imports System.IO
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace AccessEngine
    Public Module Engine
        Private registered As Boolean
        ''' <summary>Opens Data Source as SQLite; where its folder does not exist here, the same file name in PMS_DATA_DIR.</summary>
        Public Function Connect(ByVal connectionString As String) As SqliteConnection
            Dim file As String = Regex.Match(connectionString & "", "Data Source\s*=\s*([^;]*)", RegexOptions.IgnoreCase).Groups(1).Value.Trim().Trim(""""c).Replace("\"c, "/"c)
            Dim dir As String = Environment.GetEnvironmentVariable("PMS_DATA_DIR")
            If dir <> "" AndAlso Not Directory.Exists(Path.GetDirectoryName(Path.GetFullPath(file))) Then file = Path.Combine(dir, Path.GetFileName(file))
            If Not registered Then
                For Each t As Type In {GetType(ValFn), GetType(UCaseFn), GetType(LeftFn), GetType(LenFn), GetType(NzFn), GetType(CStrFn)}
                    SqliteFunction.RegisterFunction(t)
                Next
                registered = True
            End If
            Dim cn As New SqliteConnection("Data Source=" & file & ";FailIfMissing=True")
            cn.Open()
            Return cn
        End Function

        ''' <summary>Translates the Access SQL the program uses and SQLite lacks: TOP n, UPDATE t INNER JOIN, (SELECT …) UNION (SELECT …), Val(x) = 'n' and In ('n', ...), LTrim(RTrim(x)) In (n, ...) compared as numbers, Delete * From, Left(), #m-d-yyyy# dates, + beside quoted text.
        ''' Val, UCase, Left, Len, Nz and CStr are SQL functions (below); IIf, Trim, InStr, True/False SQLite has.</summary>
        Public Function Translate(ByVal sql As String) As String
            Dim top As Match = Regex.Match(sql, "^(\s*select\s+)top\s+(\d+)\s+", RegexOptions.IgnoreCase)
            If top.Success Then sql = top.Groups(1).Value & sql.Substring(top.Length) & " LIMIT " & top.Groups(2).Value
            sql = Regex.Replace(sql, "^\s*\(\s*(select\b[\s\S]*?)\)\s*(union(?:\s+all)?)\s*\(\s*(select\b[\s\S]*)\)", "$1 $2 $3", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "^\s*update\s+(\w+)\s+inner\s+join\s+([\s\S]+?)\s+on\s+([^()]+?)\s+set\s+\1\.(\w+)\s*=\s*([\s\S]+?)\s+where\s+([\s\S]*)$", "UPDATE $1 SET $4 = $5 FROM $2 WHERE ($3) AND ($6)", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "(\bval\s*\([^()]*\)\s*(?:=|<>)\s*)'(-?[\d.]+)'", "$1$2", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "(\bval\s*\([^()]*\)\s+in\s*\()([^()]*)\)", Function(m) m.Groups(1).Value & Regex.Replace(m.Groups(2).Value, "'(-?[\d.]+)'", "$1") & ")", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "\b(ltrim\s*\(\s*rtrim\s*\([^()]*\)\s*\))(\s+in\s*\(\s*-?[\d.]+(?:\s*,\s*-?[\d.]+)*\s*\))", "val($1)$2", RegexOptions.IgnoreCase)
            Dim parts As String() = Regex.Split(sql, "('(?:[^']|'')*')")
            For i As Integer = 0 To parts.Length - 1 Step 2
                Dim p As String = Regex.Replace(parts(i), "^(\s*delete)\s+\*(\s+from\b)", "$1$2", RegexOptions.IgnoreCase)
                p = Regex.Replace(p, "\bleft\s*\(", "pms_left(", RegexOptions.IgnoreCase)
                p = Regex.Replace(p, "#(\d{1,2})[-/](\d{1,2})[-/](\d{4})#", Function(m) String.Format("'{0}-{1:00}-{2:00}'", m.Groups(3).Value, CInt(m.Groups(1).Value), CInt(m.Groups(2).Value)))
                If i > 0 Then p = Regex.Replace(p, "^\s*\+", " ||")
                If i < parts.Length - 1 Then p = Regex.Replace(p, "\+\s*$", "|| ")
                parts(i) = p
            Next
            Return String.Join("", parts)
        End Function

        ''' <summary>A command on cn with the translated SQL and the values bound in order to its ? marks.</summary>
        Public Function Command(ByVal cn As SqliteConnection, ByVal sql As String, Optional ByVal values As IEnumerable = Nothing) As SqliteCommand
            Dim cmd As New SqliteCommand(Translate(sql), cn)
            If values IsNot Nothing Then
                For Each v As Object In values
                    cmd.Parameters.Add(New SqliteParameter With {.Value = ToDb(v)})
                Next
            End If
            Return cmd
        End Function

        ''' <summary>A value as stored: dates as text yyyy-MM-dd (with the time when it has one), Nothing as NULL.</summary>
        Public Function ToDb(ByVal v As Object) As Object
            If v Is Nothing Then Return DBNull.Value
            If TypeOf v Is Date Then Return CDate(v).ToString(If(CDate(v).TimeOfDay.Ticks = 0, "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss"))
            Return v
        End Function

        ''' <summary>Runs a query into a new table (Nothing for a statement that returns no rows); a column takes its values' type and keeps its declared type name as ExtendedProperties "decl".</summary>
        Public Function Load(ByVal cmd As SqliteCommand) As DataTable
            Dim t As New DataTable()
            Using rd As SqliteDataReader = cmd.ExecuteReader()
                If rd.FieldCount = 0 Then Return Nothing
                Dim rows As New List(Of Object())
                While rd.Read()
                    Dim vals(rd.FieldCount - 1) As Object
                    rd.GetValues(vals)
                    rows.Add(vals)
                End While
                For i As Integer = 0 To rd.FieldCount - 1
                    Dim k As Integer = i, tys As List(Of Type) = rows.Where(Function(v) Not IsDBNull(v(k))).Select(Function(v) v(k).GetType()).Distinct().ToList()
                    Dim ty As Type = If(tys.Count = 1, tys(0), If(tys.Count = 0, rd.GetFieldType(i), If(tys.All(Function(x) x.IsPrimitive OrElse x Is GetType(Decimal)), GetType(Double), GetType(Object))))
                    Dim name As String = rd.GetName(i), n As Integer = 1
                    While t.Columns.Contains(name) : name = rd.GetName(i) & n : n += 1 : End While
                    t.Columns.Add(name, If(ty Is GetType(Object) AndAlso tys.Count = 0, GetType(String), ty)).ExtendedProperties("decl") = rd.GetDataTypeName(i)
                Next
                For Each vals As Object() In rows
                    t.Rows.Add(vals)
                Next
            End Using
            t.AcceptChanges()
            Return t
        End Function
    End Module

    ' The Access functions the program's SQL calls, as SQLite functions.
    <SqliteFunction(Name:="val", Arguments:=1, FuncType:=FunctionType.Scalar)> Public Class ValFn : Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal a As Object()) As Object
            If IsDBNull(a(0)) Then Return a(0)
            Dim v As Double = Conversion.Val(CStr(a(0)))
            Return If(v = Math.Floor(v) AndAlso Math.Abs(v) < 1.0E+15, CObj(CLng(v)), v)
        End Function
    End Class
    <SqliteFunction(Name:="ucase", Arguments:=1, FuncType:=FunctionType.Scalar)> Public Class UCaseFn : Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal a As Object()) As Object
            Return If(IsDBNull(a(0)), a(0), UCase(CStr(a(0))))
        End Function
    End Class
    <SqliteFunction(Name:="pms_left", Arguments:=2, FuncType:=FunctionType.Scalar)> Public Class LeftFn : Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal a As Object()) As Object
            Return If(IsDBNull(a(0)), a(0), Left(CStr(a(0)), CInt(a(1))))
        End Function
    End Class
    <SqliteFunction(Name:="len", Arguments:=1, FuncType:=FunctionType.Scalar)> Public Class LenFn : Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal a As Object()) As Object
            Return If(IsDBNull(a(0)), a(0), Len(CStr(a(0))))
        End Function
    End Class
    <SqliteFunction(Name:="nz", Arguments:=2, FuncType:=FunctionType.Scalar)> Public Class NzFn : Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal a As Object()) As Object
            Return If(IsDBNull(a(0)), a(1), a(0))
        End Function
    End Class
    <SqliteFunction(Name:="cstr", Arguments:=1, FuncType:=FunctionType.Scalar)> Public Class CStrFn : Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal a As Object()) As Object
            Return If(IsDBNull(a(0)), a(0), CStr(a(0)))
        End Function
    End Class
End Namespace
