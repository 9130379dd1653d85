' Stand-in for the Microsoft Jet OLE DB provider (System.Data.OleDb), which Mono does not implement.
' Only the members this program calls. The work is done on SQLite through Mono.Data.Sqlite: the
' Data Source of a Jet connection string names the SQLite file. As in OleDb, parameters bind by
' position, and each value is converted to its parameter's OleDbType when the command runs.
Imports System.Collections.Generic
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace System.Data.OleDb

    Public Class OleDbConnection
        Implements IDisposable

        Friend ReadOnly Inner As SqliteConnection

        Public Sub New(ByVal connectionString As String)
            Dim file As String = Regex.Match(connectionString, "Data Source=([^;]*)", RegexOptions.IgnoreCase).Groups(1).Value
            ' WAL, so that a reader a page leaves open (a redirect before its Close) does not hold up
            ' another connection's write, as with Jet.
            Inner = New SqliteConnection("Data Source=" & file & ";FailIfMissing=True;Journal Mode=Wal")
        End Sub

        Public Sub Open()
            Inner.Open()
        End Sub

        Public Sub Close()
            Inner.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub
    End Class

    Public Class OleDbParameter
        Public Property ParameterName As String
        Public Property OleDbType As OleDbType
        Public Property Value As Object
        Public Property SourceColumn As String
        Public Property SourceVersion As DataRowVersion = DataRowVersion.Current

        Public Sub New(ByVal name As String, ByVal type As OleDbType)
            ParameterName = name
            OleDbType = type
        End Sub

        Public Sub New(ByVal name As String, ByVal value As Object)
            ParameterName = name
            Me.Value = value
        End Sub

        ' The value as Jet takes it for the parameter's type.
        Friend Function TypedValue() As Object
            If Value Is Nothing OrElse TypeOf Value Is DBNull Then Return DBNull.Value
            Select Case OleDbType
                Case OleDbType.Integer : Return Convert.ToInt32(Value)
                Case OleDbType.Boolean : Return Convert.ToBoolean(Value)
                Case OleDbType.Date : Return Convert.ToDateTime(Value)
                Case OleDbType.Char, OleDbType.VarChar, OleDbType.WChar, OleDbType.VarWChar : Return Convert.ToString(Value)
            End Select
            Return Value
        End Function
    End Class

    Public Class OleDbParameterCollection
        Friend ReadOnly Items As New List(Of OleDbParameter)

        Public Function Add(ByVal parameter As OleDbParameter) As OleDbParameter
            Items.Add(parameter)
            Return parameter
        End Function

        Public Function Add(ByVal name As String, ByVal type As OleDbType) As OleDbParameter
            Return Add(New OleDbParameter(name, type))
        End Function

        ''' <summary>
        ''' A name that is not in the collection gives Nothing here, where the OleDb collection
        ''' throws IndexOutOfRangeException.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal name As String) As OleDbParameter
            Get
                Return Items.Find(Function(p) p.ParameterName = name)
            End Get
        End Property
    End Class

    Public Class OleDbCommand
        Implements IDisposable

        Public Property CommandText As String
        ''' <summary>
        ''' CommandType is stored but never read when the command runs, unlike OleDb, which handles
        ''' StoredProcedure and TableDirect text differently from Text.
        ''' </summary>
        Public Property CommandType As CommandType = CommandType.Text
        Public Property Connection As OleDbConnection
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Public Sub New(ByVal commandText As String, ByVal connection As OleDbConnection)
            Me.CommandText = commandText
            Me.Connection = connection
        End Sub

        ' The same command for SQLite: Jet's @@IDENTITY, the last ID this connection inserted, is
        ' last_insert_rowid(); @name placeholders become ?, which SQLite binds by position.
        Friend Function ToSqlite() As SqliteCommand
            Dim command As New SqliteCommand(Regex.Replace(CommandText.Replace("@@IDENTITY", "last_insert_rowid()"), "@\w+", "?"), Connection.Inner)
            For Each p As OleDbParameter In Parameters.Items
                Dim sp As New SqliteParameter()
                sp.SourceColumn = p.SourceColumn
                sp.SourceVersion = p.SourceVersion
                sp.Value = p.TypedValue()
                command.Parameters.Add(sp)
            Next
            Return command
        End Function

        Public Function ExecuteNonQuery() As Integer
            Return ToSqlite().ExecuteNonQuery()
        End Function

        Public Function ExecuteScalar() As Object
            Return OleDbDataReader.JetValue(ToSqlite().ExecuteScalar())
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(ToSqlite().ExecuteReader())
        End Function

        ''' <summary>
        ''' Dispose does nothing here, unlike OleDb's command, which releases its provider
        ''' resources.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class OleDbDataReader
        Private ReadOnly Inner As SqliteDataReader

        Friend Sub New(ByVal reader As SqliteDataReader)
            Inner = reader
        End Sub

        ' Jet's whole numbers are 32-bit: SQLite's 64-bit integers come back as Integer.
        Friend Shared Function JetValue(ByVal value As Object) As Object
            If TypeOf value Is Long Then Return CInt(value)
            Return value
        End Function

        Public Function Read() As Boolean
            Return Inner.Read()
        End Function

        Public Function GetValue(ByVal i As Integer) As Object
            Return JetValue(Inner.GetValue(i))
        End Function

        Public Function IsDBNull(ByVal i As Integer) As Boolean
            Return Inner.IsDBNull(i)
        End Function

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return GetValue(Inner.GetOrdinal(name))
            End Get
        End Property

        Public Sub Close()
            Inner.Close()
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Implements IDisposable

        Private ReadOnly Inner As New SqliteDataAdapter()
        Public Property SelectCommand As OleDbCommand
        Public Property InsertCommand As OleDbCommand
        Public Property UpdateCommand As OleDbCommand
        Public Property DeleteCommand As OleDbCommand
        Public Property ContinueUpdateOnError As Boolean
        Public Property MissingMappingAction As MissingMappingAction = MissingMappingAction.Passthrough

        Public Sub New()
        End Sub

        Public Sub New(ByVal selectCommand As OleDbCommand)
            Me.SelectCommand = selectCommand
        End Sub

        Public Sub New(ByVal selectCommandText As String, ByVal connection As OleDbConnection)
            SelectCommand = New OleDbCommand(selectCommandText, connection)
        End Sub

        Public ReadOnly Property TableMappings As DataTableMappingCollection
            Get
                Return Inner.TableMappings
            End Get
        End Property

        ' Hands this adapter's commands and settings to the SQLite adapter that does the work.
        Private Function Prepared() As SqliteDataAdapter
            Inner.SelectCommand = If(SelectCommand Is Nothing, Nothing, SelectCommand.ToSqlite())
            Inner.InsertCommand = If(InsertCommand Is Nothing, Nothing, InsertCommand.ToSqlite())
            Inner.UpdateCommand = If(UpdateCommand Is Nothing, Nothing, UpdateCommand.ToSqlite())
            Inner.DeleteCommand = If(DeleteCommand Is Nothing, Nothing, DeleteCommand.ToSqlite())
            Inner.ContinueUpdateOnError = ContinueUpdateOnError
            Inner.MissingMappingAction = MissingMappingAction
            Return Inner
        End Function

        Public Function Fill(ByVal dataSet As DataSet, ByVal srcTable As String) As Integer
            Return Prepared().Fill(dataSet, srcTable)
        End Function

        Public Function Fill(ByVal dataSet As DataSet, ByVal startRecord As Integer, ByVal maxRecords As Integer, ByVal srcTable As String) As Integer
            Return Prepared().Fill(dataSet, startRecord, maxRecords, srcTable)
        End Function

        Public Function Update(ByVal dataSet As DataSet, ByVal srcTable As String) As Integer
            Return Prepared().Update(dataSet, srcTable)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub
    End Class

    ' Gives an adapter whose select reads one table the insert, update and delete commands for that
    ' table, finding its rows by the primary key.
    Public Class OleDbCommandBuilder
        ''' <summary>
        ''' The commands are built at once and replace any the adapter already had. The OleDb
        ''' builder instead supplies them during Update, and only where the adapter's own are unset.
        ''' By default its update and delete also compare the row's original values, not only the
        ''' key.
        ''' </summary>
        Public Sub New(ByVal adapter As OleDbDataAdapter)
            Dim connection As OleDbConnection = adapter.SelectCommand.Connection
            Dim table As String = Regex.Match(adapter.SelectCommand.CommandText, "from\s+(\w+)", RegexOptions.IgnoreCase).Groups(1).Value
            Dim columns As New List(Of String)
            Dim key As String = Nothing
            Dim wasOpen As Boolean = connection.Inner.State = ConnectionState.Open
            If Not wasOpen Then connection.Open()
            Using reader As SqliteDataReader = New SqliteCommand("PRAGMA table_info(" & table & ")", connection.Inner).ExecuteReader()
                While reader.Read()
                    If CInt(reader("pk")) = 1 Then key = reader("name") Else columns.Add(reader("name"))
                End While
            End Using
            If Not wasOpen Then connection.Close()
            Dim keyParameter As New OleDbParameter(key, CType(Nothing, Object))
            keyParameter.SourceColumn = key
            keyParameter.SourceVersion = DataRowVersion.Original
            adapter.InsertCommand = Build("INSERT INTO " & table & " (" & String.Join(",", columns) & ") VALUES (" & String.Join(",", columns.ConvertAll(Function(c) "?")) & ")", connection, columns, Nothing)
            adapter.UpdateCommand = Build("UPDATE " & table & " SET " & String.Join(",", columns.ConvertAll(Function(c) c & "=?")) & " WHERE " & key & "=?", connection, columns, keyParameter)
            adapter.DeleteCommand = Build("DELETE FROM " & table & " WHERE " & key & "=?", connection, New List(Of String), keyParameter)
        End Sub

        Private Shared Function Build(ByVal sql As String, ByVal connection As OleDbConnection, ByVal columns As List(Of String), ByVal keyParameter As OleDbParameter) As OleDbCommand
            Dim command As New OleDbCommand(sql, connection)
            For Each column As String In columns
                command.Parameters.Add(New OleDbParameter(column, CType(Nothing, Object))).SourceColumn = column
            Next
            If keyParameter IsNot Nothing Then command.Parameters.Add(keyParameter)
            Return command
        End Function
    End Class

End Namespace
