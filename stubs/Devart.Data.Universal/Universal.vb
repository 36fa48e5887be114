' Stand-in for Devart dotConnect Universal (Devart.Data.Universal), which cannot be had here.
' Only the members that HelpersBrileVia's SQL2 calls. The "provider=" key of the connection string
' picks the engine: MySQL hands on to MySqlConnector, SQLite to Mono.Data.Sqlite; MS Access keeps
' its string only (SQL2.OleDB opens Jet itself through System.Data.OleDb).
Imports System.Data
Imports System.Data.Common
Imports Mono.Data.Sqlite
Imports MySqlConnector

Namespace Devart.Data.Universal

    Public Class UniConnection
        Implements IDisposable

        Private ReadOnly _connectionString As String
        Friend ReadOnly Provider As String
        Friend ReadOnly Inner As DbConnection

        Public Sub New(connectionString As String)
            _connectionString = connectionString
            Dim builder As New DbConnectionStringBuilder()
            builder.ConnectionString = connectionString
            Provider = If(builder.ContainsKey("provider"), CStr(builder("provider")), "")
            builder.Remove("provider")
            Select Case Provider.ToLowerInvariant()
                Case "mysql"
                    ' dotConnect's Unicode key is removed because MySqlConnector rejects
                    ' connection-string keys it does not know.
                    builder.Remove("Unicode")
                    Inner = New MySqlConnection(builder.ConnectionString)
                Case "sqlite"
                    Inner = New SqliteConnection(builder.ConnectionString)
            End Select
        End Sub

        Public ReadOnly Property ConnectionString As String
            Get
                Return _connectionString
            End Get
        End Property

        Public ReadOnly Property Database As String
            Get
                Return If(Inner Is Nothing, "", Inner.Database)
            End Get
        End Property

        Public ReadOnly Property ServerVersion As String
            Get
                Return Inner.ServerVersion
            End Get
        End Property

        Public ReadOnly Property State As ConnectionState
            Get
                Return If(Inner Is Nothing, ConnectionState.Closed, Inner.State)
            End Get
        End Property

        Public Sub Open()
            ' A provider other than mysql or sqlite leaves Inner as Nothing. Open then throws
            ' here, Database gives "" and State gives Closed. dotConnect Universal would open an
            ' "MS Access" connection through its own provider instead.
            If Inner Is Nothing Then Throw New NotSupportedException("provider " & Provider & " is opened by its own driver")
            Inner.Open()
        End Sub

        Public Sub Close()
            If Inner IsNot Nothing Then Inner.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If Inner IsNot Nothing Then Inner.Dispose()
        End Sub
    End Class

    Public Class UniCommand
        Implements IDisposable

        Friend ReadOnly Inner As DbCommand

        Public Sub New(commandText As String, connection As UniConnection)
            Inner = connection.Inner.CreateCommand()
            Inner.CommandText = commandText
        End Sub

        Friend Sub New(inner As DbCommand)
            Me.Inner = inner
        End Sub

        Public Property CommandText As String
            Get
                Return Inner.CommandText
            End Get
            Set(value As String)
                Inner.CommandText = value
            End Set
        End Property

        Public Function ExecuteScalar() As Object
            Return Inner.ExecuteScalar()
        End Function

        Public Function ExecuteNonQuery() As Integer
            Return Inner.ExecuteNonQuery()
        End Function

        Public Function ExecuteReader() As UniDataReader
            Return New UniDataReader(Inner.ExecuteReader())
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub
    End Class

    Public Class UniDataReader
        Private ReadOnly _inner As DbDataReader

        Friend Sub New(inner As DbDataReader)
            _inner = inner
        End Sub

        Public Function Read() As Boolean
            Return _inner.Read()
        End Function

        Public Function GetValue(i As Integer) As Object
            Return _inner.GetValue(i)
        End Function

        Public Sub Close()
            _inner.Close()
        End Sub
    End Class

    Public Class UniDataAdapter
        Implements IDisposable

        Friend ReadOnly Inner As DbDataAdapter
        Private _insert, _update, _delete As UniCommand

        Public Sub New(selectCommandText As String, connection As UniConnection)
            If TypeOf connection.Inner Is MySqlConnection Then
                Inner = New MySqlDataAdapter(selectCommandText, DirectCast(connection.Inner, MySqlConnection))
            Else
                Inner = New SqliteDataAdapter(selectCommandText, DirectCast(connection.Inner, SqliteConnection))
            End If
        End Sub

        Public Property ContinueUpdateOnError As Boolean
            Get
                Return Inner.ContinueUpdateOnError
            End Get
            Set(value As Boolean)
                Inner.ContinueUpdateOnError = value
            End Set
        End Property

        Public Property InsertCommand As UniCommand
            Get
                Return _insert
            End Get
            Set(value As UniCommand)
                _insert = value
                Inner.InsertCommand = value.Inner
            End Set
        End Property

        Public Property UpdateCommand As UniCommand
            Get
                Return _update
            End Get
            Set(value As UniCommand)
                _update = value
                Inner.UpdateCommand = value.Inner
            End Set
        End Property

        Public Property DeleteCommand As UniCommand
            Get
                Return _delete
            End Get
            Set(value As UniCommand)
                _delete = value
                Inner.DeleteCommand = value.Inner
            End Set
        End Property

        Public Function Fill(dataSet As DataSet) As Integer
            Return Inner.Fill(dataSet)
        End Function

        Public Function Fill(dataTable As DataTable) As Integer
            Return Inner.Fill(dataTable)
        End Function

        Public Function FillSchema(dataTable As DataTable, schemaType As SchemaType) As DataTable
            Return Inner.FillSchema(dataTable, schemaType)
        End Function

        Public Function Update(dataTable As DataTable) As Integer
            Return Inner.Update(dataTable)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub
    End Class

    Public Class UniCommandBuilder
        Implements IDisposable

        Private ReadOnly _inner As DbCommandBuilder

        Public Sub New(adapter As UniDataAdapter)
            If TypeOf adapter.Inner Is MySqlDataAdapter Then
                _inner = New MySqlCommandBuilder(DirectCast(adapter.Inner, MySqlDataAdapter))
            Else
                _inner = New SqliteCommandBuilder(DirectCast(adapter.Inner, SqliteDataAdapter))
            End If
        End Sub

        Public Property SetAllValues As Boolean
            Get
                Return _inner.SetAllValues
            End Get
            Set(value As Boolean)
                _inner.SetAllValues = value
            End Set
        End Property

        Public Function GetInsertCommand() As UniCommand
            Return New UniCommand(_inner.GetInsertCommand())
        End Function

        Public Function GetUpdateCommand() As UniCommand
            Return New UniCommand(_inner.GetUpdateCommand())
        End Function

        Public Function GetDeleteCommand() As UniCommand
            Return New UniCommand(_inner.GetDeleteCommand())
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _inner.Dispose()
        End Sub
    End Class
End Namespace
