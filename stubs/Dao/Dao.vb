' Stands in for DAO (Microsoft.Office.Interop.Access.Dao, COM): Database.OpenRecordset and a Recordset with Index/Seek, over SQLite through AccessEngine.
Imports System.Data
Imports Mono.Data.Sqlite

Namespace Microsoft.Office.Interop.Access.Dao
    Public Enum RecordsetTypeEnum
        dbOpenDynaset = 2
    End Enum

    Public Class Database
        Private ReadOnly db As SqliteConnection

        Public Sub New(ByVal connectionString As String)
            db = Global.AccessEngine.Connect(connectionString)
        End Sub

        ''' <summary>A query, or a table name (then Index and Seek work on it).</summary>
        Public Function OpenRecordset(ByVal Name As String, Optional ByVal Type As Object = Nothing) As Recordset
            ' Type is ignored here, while DAO uses it to pick the recordset kind.
            Dim isTable As Boolean = Not Name.Trim().Contains(" ")
            Return New Recordset(db, If(isTable, Name, Nothing), Global.AccessEngine.Load(Global.AccessEngine.Command(db, If(isTable, "SELECT * FROM [" & Name & "]", Name))))
        End Function
    End Class

    Public Class Field
        Friend Row As DataRow
        Friend Col As DataColumn

        Public ReadOnly Property Value As Object
            Get
                Return Row(Col)
            End Get
        End Property
    End Class

    Public Class Recordset
        Private ReadOnly db As SqliteConnection
        Private ReadOnly table As String
        Private ReadOnly t As DataTable
        Private pos As Integer
        Private keys As String()
        Public NoMatch As Boolean

        Friend Sub New(ByVal db As SqliteConnection, ByVal table As String, ByVal t As DataTable)
            Me.db = db : Me.table = table : Me.t = t
        End Sub

        Public ReadOnly Property Fields(ByVal Index As Object) As Field
            Get
                Return New Field With {.Row = t.Rows(pos), .Col = If(TypeOf Index Is String, t.Columns(CStr(Index)), t.Columns(CInt(Index)))}
            End Get
        End Property

        Public ReadOnly Property RecordCount As Integer
            Get
                ' Always the full row count here, while a DAO dynaset counts only the rows reached
                ' until MoveLast.
                Return t.Rows.Count
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean
            Get
                Return pos >= t.Rows.Count
            End Get
        End Property

        Public Sub MoveFirst()
            pos = 0
        End Sub

        Public Sub MoveLast()
            pos = t.Rows.Count - 1
        End Sub

        Public Sub MoveNext()
            ' No check at EOF here, where DAO raises a no-current-record error.
            pos += 1
        End Sub

        ''' <summary>The index's columns, read from the database's index of that name.</summary>
        Public WriteOnly Property Index As String
            Set(ByVal v As String)
                Dim l As New List(Of String)
                Using rd As SqliteDataReader = Global.AccessEngine.Command(db, "PRAGMA index_info([" & v & "])").ExecuteReader()
                    While rd.Read() : l.Add(rd.GetString(2)) : End While
                End Using
                keys = l.ToArray()
            End Set
        End Property

        ''' <summary>Finds the first row whose index columns equal the keys ("=" only, the comparison the program makes).</summary>
        Public Sub Seek(ByVal Comparison As String, ParamArray ByVal Key() As Object)
            ' Comparison is ignored and keys compare as text, so "<" or ">" also finds an equal
            ' row, unlike DAO.
            For i As Integer = 0 To t.Rows.Count - 1
                Dim r As DataRow = t.Rows(i), hit As Boolean = True
                For k As Integer = 0 To Math.Min(keys.Length, Key.Length) - 1
                    hit = hit AndAlso CStr(r(keys(k)) & "") = CStr(Key(k) & "")
                Next
                If hit Then pos = i : NoMatch = False : Exit Sub
            Next
            NoMatch = True
        End Sub
    End Class
End Namespace
