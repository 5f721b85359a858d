' Stands in for System.Data.OleDb (Mono's throws NotImplementedException): connection, command and adapter over SQLite through AccessEngine.
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb
    Public Class OleDbConnection
        Implements IDisposable
        Public ConnectionString As String
        Friend Db As SqliteConnection

        Public Sub New(Optional ByVal connectionString As String = "")
            Me.ConnectionString = connectionString
        End Sub

        Public Sub Open()
            ' No check here, unlike OleDbConnection, which throws InvalidOperationException if it
            ' is already open.
            Db = Global.AccessEngine.Connect(ConnectionString)
        End Sub

        Public Sub Close()
            Dispose()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If Db IsNot Nothing Then Db.Dispose()
            Db = Nothing
        End Sub
    End Class

    Public Class OleDbParameterCollection
        Inherits List(Of Object)

        ''' <summary>Parameters bind by position to the ? marks; the name is not used.</summary>
        Public Sub AddWithValue(ByVal parameterName As String, ByVal value As Object)
            Add(value)
        End Sub
    End Class

    Public Class OleDbCommand
        Implements IDisposable
        Public CommandText As String
        Public Connection As OleDbConnection
        ''' <summary>
        ''' Held but never read in this stub; OleDbCommand with StoredProcedure calls CommandText as
        ''' a procedure.
        ''' </summary>
        Public CommandType As CommandType = CommandType.Text
        Public ReadOnly Parameters As New OleDbParameterCollection()

        Public Sub New(Optional ByVal cmdText As String = "", Optional ByVal connection As OleDbConnection = Nothing)
            CommandText = cmdText : Me.Connection = connection
        End Sub

        Friend Function Make() As SqliteCommand
            Return Global.AccessEngine.Command(Connection.Db, CommandText, Parameters)
        End Function

        Public Function ExecuteNonQuery() As Integer
            Return Make().ExecuteNonQuery()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Implements IDisposable
        Public SelectCommand As OleDbCommand

        Public Sub New()
        End Sub

        Public Sub New(ByVal selectCommandText As String, ByVal selectConnection As OleDbConnection)
            SelectCommand = New OleDbCommand(selectCommandText, selectConnection)
        End Sub

        Public Sub New(ByVal selectCommandText As String, ByVal selectConnectionString As String)
            Me.New(selectCommandText, New OleDbConnection(selectConnectionString))
        End Sub

        ''' <summary>Adds the query's rows (and columns) to dataTable; opens the connection for the while if it is closed.</summary>
        Public Function Fill(ByVal dataTable As DataTable) As Integer
            Dim cn As OleDbConnection = SelectCommand.Connection, opened As Boolean = cn.Db Is Nothing
            If opened Then cn.Open()
            Try
                Dim t As DataTable = Global.AccessEngine.Load(SelectCommand.Make())
                dataTable.Merge(t, False, MissingSchemaAction.Add)
                Return t.Rows.Count
            Finally
                If opened Then cn.Dispose()
            End Try
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
