' Stands in for ADODB (Microsoft ActiveX Data Objects, COM): Connection, Recordset, Fields, Command over SQLite through AccessEngine.
Imports System.Data
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace ADODB
    Public Enum CursorTypeEnum
        adOpenUnspecified = -1 : adOpenDynamic = 2 : adOpenStatic = 3
    End Enum
    Public Enum LockTypeEnum
        adLockUnspecified = -1 : adLockPessimistic = 2 : adLockOptimistic = 3 : adLockBatchOptimistic = 4
    End Enum
    Public Enum ObjectStateEnum
        adStateClosed = 0 : adStateOpen = 1
    End Enum
    Public Enum AffectEnum
        adAffectCurrent = 1 : adAffectAll = 3
    End Enum
    Public Enum CursorLocationEnum
        adUseServer = 2 : adUseClient = 3
    End Enum
    Public Enum FieldAttributeEnum
        adFldUnspecified = -1
    End Enum
    Public Enum CommandTypeEnum
        adCmdUnspecified = -1
    End Enum
    Public Enum ParameterDirectionEnum
        adParamInput = 1
    End Enum
    Public Enum DataTypeEnum
        adSmallInt = 2 : adInteger = 3 : adSingle = 4 : adDouble = 5 : adCurrency = 6 : adDate = 7 : adBoolean = 11 : adDecimal = 14
        adTinyInt = 16 : adUnsignedTinyInt = 17 : adUnsignedSmallInt = 18 : adUnsignedInt = 19 : adBigInt = 20 : adUnsignedBigInt = 21
        adBinary = 128 : adNumeric = 131 : adDBDate = 133 : adDBTime = 134 : adDBTimeStamp = 135 : adVarWChar = 202 : adVarBinary = 204 : adLongVarBinary = 205
    End Enum

    Public Class Connection
        Public ConnectionString As String
        Friend Db As SqliteConnection

        ''' <summary>
        ''' UserID, Password and Options are ignored here; ADO passes the user name and password to
        ''' the provider and honours Options.
        ''' </summary>
        Public Sub Open(Optional ByVal ConnectionString As String = "", Optional ByVal UserID As String = "", Optional ByVal Password As String = "", Optional ByVal Options As Integer = -1)
            If ConnectionString <> "" Then Me.ConnectionString = ConnectionString
            Db = AccessEngine.Connect(Me.ConnectionString)
        End Sub

        ''' <summary>
        ''' Closing a connection that is not open throws a NullReferenceException here, where ADO
        ''' raises its "Operation is not allowed when the object is closed" error.
        ''' </summary>
        Public Sub Close()
            Db.Dispose()
            Db = Nothing
        End Sub

        Public ReadOnly Property State As Integer
            Get
                Return If(Db Is Nothing, ObjectStateEnum.adStateClosed, ObjectStateEnum.adStateOpen)
            End Get
        End Property

        ''' <summary>
        ''' RecordsAffected is never set and Options is ignored here, whereas ADO returns in
        ''' RecordsAffected the count of rows the statement changed.
        ''' </summary>
        Public Function Execute(ByVal CommandText As String, Optional ByRef RecordsAffected As Object = Nothing, Optional ByVal Options As Integer = -1) As Recordset
            Dim rs As New Recordset()
            rs.Open(CommandText, Me)
            Return If(rs.State = ObjectStateEnum.adStateOpen, rs, Nothing)
        End Function
    End Class

    Public Class ConnectionClass
        Inherits Connection
    End Class

    Public Class Parameter
        Public Value As Object
    End Class

    Public Class Parameters
        Inherits List(Of Parameter)
        Public Sub Append(ByVal Object_ As Parameter)
            Add(Object_)
        End Sub
    End Class

    Public Class Command
        Public ActiveConnection As Connection
        Public CommandText As String
        Public ReadOnly Parameters As New Parameters()

        ''' <summary>
        ''' Only Value is kept, and Name, Type, Direction and Size are dropped, unlike ADO, whose
        ''' Parameter stores all of them.
        ''' </summary>
        Public Function CreateParameter(Optional ByVal Name As String = "", Optional ByVal Type As DataTypeEnum = 0, Optional ByVal Direction As ParameterDirectionEnum = ParameterDirectionEnum.adParamInput, Optional ByVal Size As Integer = 0, Optional ByVal Value As Object = Nothing) As Parameter
            Return New Parameter With {.Value = Value}
        End Function
    End Class

    Public Class Field
        Private ReadOnly rs As Recordset
        Private ReadOnly col As DataColumn

        Friend Sub New(ByVal rs As Recordset, ByVal col As DataColumn)
            Me.rs = rs : Me.col = col
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return col.ColumnName
            End Get
        End Property

        Public ReadOnly Property Type As DataTypeEnum
            Get
                If col.ExtendedProperties.Contains("type") Then Return CType(col.ExtendedProperties("type"), DataTypeEnum)
                Select Case System.Type.GetTypeCode(col.DataType)
                    Case TypeCode.Boolean : Return DataTypeEnum.adBoolean
                    Case TypeCode.DateTime : Return DataTypeEnum.adDate
                    Case TypeCode.Decimal : Return DataTypeEnum.adCurrency
                    Case TypeCode.Double : Return DataTypeEnum.adDouble
                    Case TypeCode.Single : Return DataTypeEnum.adSingle
                    Case TypeCode.Int16 : Return DataTypeEnum.adSmallInt
                    Case TypeCode.Byte : Return DataTypeEnum.adUnsignedTinyInt
                    Case TypeCode.Int32, TypeCode.Int64 : Return DataTypeEnum.adInteger
                End Select
                Return If(col.DataType Is GetType(Byte()), DataTypeEnum.adLongVarBinary, DataTypeEnum.adVarWChar)
            End Get
        End Property

        ''' <summary>
        ''' With no appended or declared size this gives a fixed 255 for text and 8 for anything
        ''' else, where ADO reports the provider's size for the column.
        ''' </summary>
        Public ReadOnly Property DefinedSize As Integer
            Get
                If col.ExtendedProperties.Contains("size") Then Return CInt(col.ExtendedProperties("size"))
                Dim m As Match = Regex.Match(col.ExtendedProperties("decl") & "", "\((\d+)")
                If m.Success Then Return CInt(m.Groups(1).Value)
                Return If(col.DataType Is GetType(String), 255, 8)
            End Get
        End Property

        ''' <summary>Digits and decimals of a numeric field, kept on its column; not used to round.</summary>
        Public Property Precision As Byte
            Get
                Return CByte(If(col.ExtendedProperties("precision"), 0))
            End Get
            Set(ByVal v As Byte)
                col.ExtendedProperties("precision") = v
            End Set
        End Property

        Public Property NumericScale As Byte
            Get
                Return CByte(If(col.ExtendedProperties("scale"), 0))
            End Get
            Set(ByVal v As Byte)
                col.ExtendedProperties("scale") = v
            End Set
        End Property

        Public Property Value As Object
            Get
                Return rs.Current()(col)
            End Get
            Set(ByVal v As Object)
                rs.Current()(col) = If(v Is Nothing, DBNull.Value, v)
            End Set
        End Property

        Public Sub AppendChunk(ByVal Data As Object)
            Dim old As Object = Value
            If IsDBNull(old) Then
                Value = Data
            ElseIf TypeOf old Is Byte() Then
                Dim a As Byte() = CType(old, Byte()), b As Byte() = CType(Data, Byte())
                Dim c(a.Length + b.Length - 1) As Byte
                a.CopyTo(c, 0) : b.CopyTo(c, a.Length)
                Value = c
            Else
                Value = CStr(old) & CStr(Data)
            End If
        End Sub
    End Class

    Public Class Fields
        Private ReadOnly rs As Recordset

        Friend Sub New(ByVal rs As Recordset)
            Me.rs = rs
        End Sub

        ''' <summary>By position or by name ignoring case; a name not in the recordset raises an error, as ADO does.</summary>
        Default Public ReadOnly Property Item(ByVal Index As Object) As Field
            Get
                If TypeOf Index Is String Then
                    If Not rs.Table.Columns.Contains(CStr(Index)) Then Throw New IndexOutOfRangeException("Item cannot be found in the collection corresponding to the requested name or ordinal: " & CStr(Index))
                    Return New Field(rs, rs.Table.Columns(CStr(Index)))
                End If
                Return New Field(rs, rs.Table.Columns(CInt(Index)))
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return If(rs.Table Is Nothing, 0, rs.Table.Columns.Count)
            End Get
        End Property

        ''' <summary>Adds a column to a recordset not yet opened (opened then with no source, it stays in memory).</summary>
        Public Sub Append(ByVal Name As String, ByVal Type As DataTypeEnum, Optional ByVal DefinedSize As Integer = 0, Optional ByVal Attrib As FieldAttributeEnum = FieldAttributeEnum.adFldUnspecified, Optional ByVal FieldValue As Object = Nothing)
            If rs.Table Is Nothing Then rs.Table = New DataTable()
            Dim t As System.Type = GetType(String)
            Select Case Type
                Case DataTypeEnum.adBoolean : t = GetType(Boolean)
                Case DataTypeEnum.adDate, DataTypeEnum.adDBDate, DataTypeEnum.adDBTime, DataTypeEnum.adDBTimeStamp : t = GetType(Date)
                Case DataTypeEnum.adCurrency, DataTypeEnum.adDecimal, DataTypeEnum.adNumeric : t = GetType(Decimal)
                Case DataTypeEnum.adDouble : t = GetType(Double)
                Case DataTypeEnum.adSingle : t = GetType(Single)
                Case DataTypeEnum.adSmallInt, DataTypeEnum.adInteger, DataTypeEnum.adTinyInt, DataTypeEnum.adUnsignedTinyInt, DataTypeEnum.adUnsignedSmallInt : t = GetType(Integer)
                Case DataTypeEnum.adBigInt, DataTypeEnum.adUnsignedInt, DataTypeEnum.adUnsignedBigInt : t = GetType(Long)
                Case DataTypeEnum.adBinary, DataTypeEnum.adVarBinary, DataTypeEnum.adLongVarBinary : t = GetType(Byte())
            End Select
            Dim c As DataColumn = rs.Table.Columns.Add(Name, t)
            c.ExtendedProperties("type") = Type
            c.ExtendedProperties("size") = DefinedSize
        End Sub
    End Class

    ''' <summary>Rows held in memory; AddNew/Update/UpdateBatch/Delete write to the one table the SQL selects from.</summary>
    Public Class Recordset
        Friend Table As DataTable
        Private rows As New List(Of DataRow)
        Private pos As Integer
        Private db As SqliteConnection
        Private source As String
        Private ReadOnly rowids As New Dictionary(Of DataRow, Long)
        Private isOpen As Boolean
        Private flt As Object = ""
        Private srt As String = ""
        Public CursorLocation As CursorLocationEnum = CursorLocationEnum.adUseServer

        Public ReadOnly Property Fields As Fields
            Get
                Return New Fields(Me)
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Object) As Field
            Get
                Return Fields(Index)
            End Get
        End Property

        ''' <summary>Runs Source (SQL text, a table name or a Command) on ActiveConnection (a Connection or a connection string); with no source, opens the appended fields in memory.</summary>
        Public Sub Open(Optional ByVal Source As Object = Nothing, Optional ByVal ActiveConnection As Object = Nothing, Optional ByVal CursorType As CursorTypeEnum = CursorTypeEnum.adOpenUnspecified, Optional ByVal LockType As LockTypeEnum = LockTypeEnum.adLockUnspecified, Optional ByVal Options As Integer = -1)
            ' CursorType, LockType and Options are ignored, so every recordset here scrolls and
            ' can be edited, whereas ADO opens forward-only and read-only by default and then
            ' rejects AddNew, Update and Delete.
            If isOpen Then Throw New InvalidOperationException("Operation is not allowed when the object is open.")
            Dim values As IEnumerable = Nothing
            If TypeOf Source Is Command Then
                Dim c As Command = CType(Source, Command)
                ActiveConnection = c.ActiveConnection : values = From p In c.Parameters Select p.Value : Source = c.CommandText
            End If
            rowids.Clear()
            If TypeOf Source Is String Then
                If TypeOf ActiveConnection Is String Then
                    Dim cn As New Connection()
                    cn.Open(CStr(ActiveConnection))
                    ActiveConnection = cn
                End If
                db = CType(ActiveConnection, Connection).Db
                Dim sql As String = CStr(Source)
                If Regex.IsMatch(sql, "^\s*\[?\w+\]?\s*$") Then sql = "select * from " & sql
                Me.source = Nothing
                Dim m As Match = Regex.Match(sql, "^\s*select\s+(?!distinct\b)[\s\S]*?\sfrom\s+\[?(\w+)\]?\s*(?:where\b[\s\S]*|order\s+by\b[\s\S]*)?$", RegexOptions.IgnoreCase)
                If m.Success AndAlso Not Regex.IsMatch(sql, "\b(join|group\s+by|union)\b", RegexOptions.IgnoreCase) Then
                    Try
                        Table = AccessEngine.Load(AccessEngine.Command(db, Regex.Replace(sql, "^\s*select\s+(top\s+\d+\s+)?", "SELECT $1[" & m.Groups(1).Value & "].rowid AS pms_rowid, ", RegexOptions.IgnoreCase), values))
                        Me.source = m.Groups(1).Value
                        For Each r As DataRow In Table.Rows
                            If Not IsDBNull(r(0)) Then rowids(r) = CLng(r(0))
                        Next
                        Table.Columns.RemoveAt(0)
                    Catch ex As SqliteException
                    End Try
                End If
                If Me.source Is Nothing Then Table = AccessEngine.Load(AccessEngine.Command(db, sql, values))
                If Table Is Nothing Then Exit Sub
            ElseIf Table Is Nothing Then
                Table = New DataTable()
            End If
            isOpen = True
            flt = "" : srt = ""
            Reload()
        End Sub

        Private Sub Reload()
            rows = New List(Of DataRow)(Table.Select(If(TypeOf flt Is String, CStr(flt), ""), srt))
            pos = 0
        End Sub

        Friend Function Current() As DataRow
            If pos < 0 OrElse pos >= rows.Count Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.")
            Return rows(pos)
        End Function

        Public Sub Close()
            If Not isOpen Then Throw New InvalidOperationException("Operation is not allowed when the object is closed.")
            isOpen = False
            Table = Nothing
            rows.Clear()
        End Sub

        Public ReadOnly Property State As Integer
            Get
                Return If(isOpen, ObjectStateEnum.adStateOpen, ObjectStateEnum.adStateClosed)
            End Get
        End Property

        ''' <summary>
        ''' Counts rows for every cursor, where ADO gives -1 when the cursor cannot count, as with a
        ''' forward-only server cursor.
        ''' </summary>
        Public ReadOnly Property RecordCount As Integer
            Get
                If Not isOpen Then Throw New InvalidOperationException("Operation is not allowed when the object is closed.")
                Return rows.Where(Function(r) Not Gone(r)).Count()
            End Get
        End Property

        ''' <summary>
        ''' EOF and BOF answer even on a closed recordset, where ADO raises its "object is closed"
        ''' error.
        ''' </summary>
        Public ReadOnly Property EOF As Boolean
            Get
                Return pos >= rows.Count
            End Get
        End Property

        Public ReadOnly Property BOF As Boolean
            Get
                Return pos < 0 OrElse rows.Count = 0
            End Get
        End Property

        ''' <summary>Moving away from a changed row saves it first, as ADO does; rows deleted are dropped from the cursor.</summary>
        Private Sub Leave()
            If pos >= 0 AndAlso pos < rows.Count AndAlso rows(pos).RowState <> DataRowState.Unchanged AndAlso Not Gone(rows(pos)) Then Save(rows(pos))
        End Sub

        Private Shared Function Gone(ByVal r As DataRow) As Boolean
            Return r.RowState = DataRowState.Deleted OrElse r.RowState = DataRowState.Detached
        End Function

        Private Sub Purge()
            Dim cur As DataRow = If(pos >= 0 AndAlso pos < rows.Count, rows(pos), Nothing)
            rows.RemoveAll(AddressOf Gone)
            pos = If(cur Is Nothing, pos, rows.IndexOf(cur))
        End Sub

        Public Sub MoveFirst()
            Leave() : Purge() : pos = 0
        End Sub

        Public Sub MoveLast()
            Leave() : Purge() : pos = rows.Count - 1
        End Sub

        Public Sub MoveNext()
            If pos >= rows.Count Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.")
            Leave()
            If Gone(rows(pos)) Then rows.RemoveAt(pos) Else pos += 1
        End Sub

        ''' <summary>
        ''' Only a string filter is applied, in DataTable.Select syntax, and any other value, such
        ''' as an ADO FilterGroupEnum constant, clears the filter here.
        ''' </summary>
        Public WriteOnly Property Filter As Object
            Set(ByVal v As Object)
                Leave() : flt = v : Reload()
            End Set
        End Property

        ''' <summary>
        ''' Sorting works here whatever CursorLocation is, while ADO sorts only a client-side cursor
        ''' (adUseClient).
        ''' </summary>
        Public WriteOnly Property Sort As String
            Set(ByVal v As String)
                Leave() : srt = v : Reload()
            End Set
        End Property

        ''' <summary>Index and Seek need a table opened directly, which a recordset of SQL text is not: they raise ADO's error.</summary>
        Public WriteOnly Property Index As String
            Set(ByVal v As String)
                Throw New NotSupportedException("Current provider does not support the necessary interface for Index functionality.")
            End Set
        End Property

        Public Sub Seek(ByVal KeyValues As Object, Optional ByVal SeekOption As Object = Nothing)
            Throw New NotSupportedException("Current provider does not support the necessary interface for Index functionality.")
        End Sub

        ''' <summary>
        ''' FieldList and Values are ignored, while ADO uses them to fill and save the new record at
        ''' once.
        ''' </summary>
        Public Sub AddNew(Optional ByVal FieldList As Object = Nothing, Optional ByVal Values As Object = Nothing)
            Leave()
            Dim r As DataRow = Table.NewRow()
            Table.Rows.Add(r)
            rows.Add(r)
            pos = rows.Count - 1
        End Sub

        ''' <summary>
        ''' Fields and Values are ignored, while ADO sets them on the current record before saving
        ''' it.
        ''' </summary>
        Public Sub Update(Optional ByVal Fields As Object = Nothing, Optional ByVal Values As Object = Nothing)
            Save(Current())
        End Sub

        ''' <summary>
        ''' AffectRecords is ignored, so every added or changed row is saved.
        ''' </summary>
        Public Sub UpdateBatch(Optional ByVal AffectRecords As AffectEnum = AffectEnum.adAffectAll)
            For Each r As DataRow In Table.Rows.Cast(Of DataRow).ToList()
                If r.RowState = DataRowState.Added OrElse r.RowState = DataRowState.Modified Then Save(r)
            Next
        End Sub

        ''' <summary>
        ''' The row leaves the table at once even under batch locking, where ADO waits for
        ''' UpdateBatch, and AffectRecords is ignored.
        ''' </summary>
        Public Sub Delete(Optional ByVal AffectRecords As AffectEnum = AffectEnum.adAffectCurrent)
            Dim r As DataRow = Current()
            If source IsNot Nothing AndAlso rowids.ContainsKey(r) Then AccessEngine.Command(db, "DELETE FROM [" & source & "] WHERE rowid=?", {rowids(r)}).ExecuteNonQuery()
            r.Delete()
        End Sub

        ''' <summary>Writes an added or changed row to the source table (the columns the table has), then reads it back.</summary>
        Private Sub Save(ByVal r As DataRow)
            If source IsNot Nothing Then
                Dim cols As New List(Of String), vals As New List(Of Object)
                Using rd As SqliteDataReader = AccessEngine.Command(db, "PRAGMA table_info([" & source & "])").ExecuteReader()
                    While rd.Read()
                        Dim n As String = rd.GetString(1)
                        If Not Table.Columns.Contains(n) Then Continue While
                        If r.RowState = DataRowState.Added AndAlso IsDBNull(r(n)) Then Continue While
                        If r.RowState = DataRowState.Modified AndAlso Equals(r(n, DataRowVersion.Original), r(n)) Then Continue While
                        cols.Add("[" & n & "]") : vals.Add(r(n))
                    End While
                End Using
                Dim id As Long
                If r.RowState = DataRowState.Added Then
                    AccessEngine.Command(db, If(cols.Count = 0, "INSERT INTO [" & source & "] DEFAULT VALUES", "INSERT INTO [" & source & "](" & String.Join(",", cols) & ") VALUES(" & String.Join(",", cols.Select(Function(c) "?")) & ")"), vals).ExecuteNonQuery()
                    id = CLng(AccessEngine.Command(db, "SELECT last_insert_rowid()").ExecuteScalar())
                    rowids(r) = id
                Else
                    id = rowids(r)
                    vals.Add(id)
                    If cols.Count > 0 Then AccessEngine.Command(db, "UPDATE [" & source & "] SET " & String.Join(",", cols.Select(Function(c) c & "=?")) & " WHERE rowid=?", vals).ExecuteNonQuery()
                End If
                Dim back As DataTable = AccessEngine.Load(AccessEngine.Command(db, "SELECT * FROM [" & source & "] WHERE rowid=?", {id}))
                For Each c As DataColumn In back.Columns
                    If back.Rows.Count > 0 AndAlso Table.Columns.Contains(c.ColumnName) Then r(c.ColumnName) = back.Rows(0)(c)
                Next
            End If
            r.AcceptChanges()
        End Sub
    End Class

    Public Class RecordsetClass
        Inherits Recordset
    End Class
End Namespace
