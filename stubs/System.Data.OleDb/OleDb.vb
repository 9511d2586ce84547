' Stands in for SQL Server's OLE DB provider (System.Data.OleDb, which Mono does not implement),
' handing the work on to SQLite through Mono.Data.Sqlite. Only the members the library uses exist.
' The library compiles this file into itself; a type in the compilation's own source wins over
' the System.Data.OleDb types of the referenced System.Data assembly.
Imports System.Collections.Generic
Imports System.Data.Common
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    ''' <summary>The two OleDbType values the library names (with the real enum's numbers).</summary>
    Public Enum OleDbType
        [Integer] = 3
        VarChar = 200
    End Enum

    ''' <summary>
    ''' Wraps one SqliteConnection. Of the OLE DB connection string only Data Source is used: it names
    ''' the SQLite file. Provider, Initial Catalog, User ID, Network Library and the rest are ignored.
    ''' </summary>
    Public Class OleDbConnection
        Friend ReadOnly Sqlite As SqliteConnection

        Public Sub New(connectionString As String)
            Dim given As New DbConnectionStringBuilder()
            given.ConnectionString = connectionString
            Dim file As Object = Nothing
            given.TryGetValue("Data Source", file)
            Dim target As New SqliteConnectionStringBuilder()
            target.DataSource = If(file, "").ToString()
            target.BinaryGUID = False   ' bound Guids are stored as lowercase text, like the quoted literals
            target.FailIfMissing = True ' a missing file fails like an unreachable server
            Sqlite = New SqliteConnection(target.ConnectionString)
        End Sub

        Public ReadOnly Property State As ConnectionState
            Get
                Return Sqlite.State
            End Get
        End Property

        Public Sub Open()
            Sqlite.Open()
        End Sub

        Public Function CreateCommand() As OleDbCommand
            Return New OleDbCommand(Me)
        End Function
    End Class

    ''' <summary>Only used as a parameter and property type; nothing creates one.</summary>
    Public NotInheritable Class OleDbTransaction
        Private Sub New()
        End Sub
    End Class

    Public Class OleDbParameter
        Public Property Value As Object

        Public Sub New()
        End Sub

        ''' <summary>Name and type are ignored: OLE DB binds by position, as this stand-in does.</summary>
        Public Sub New(name As String, dataType As OleDbType)
        End Sub
    End Class

    Public Class OleDbParameterCollection
        Friend ReadOnly Items As New List(Of OleDbParameter)

        Public Function Add(value As OleDbParameter) As OleDbParameter
            Items.Add(value)
            Return value
        End Function

        Public Sub Clear()
            Items.Clear()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Holds text and parameters; each execution builds a fresh SqliteCommand from the rewritten
    ''' text (SqlRewriter) with the values bound to its ? markers in order.
    ''' </summary>
    Public Class OleDbCommand
        Private ReadOnly _connection As OleDbConnection
        Private ReadOnly _parameters As New OleDbParameterCollection()

        Public Property CommandText As String
        Public Property CommandType As CommandType = CommandType.Text
        Public Property Transaction As OleDbTransaction

        Friend Sub New(connection As OleDbConnection)
            _connection = connection
        End Sub

        Public ReadOnly Property Parameters As OleDbParameterCollection
            Get
                Return _parameters
            End Get
        End Property

        ''' <summary>Nothing when there is no row, DBNull.Value for a NULL, as ADO.NET does.</summary>
        Public Function ExecuteScalar() As Object
            Using cmd As SqliteCommand = ToSqlite()
                Return cmd.ExecuteScalar()
            End Using
        End Function

        Public Function ExecuteNonQuery() As Integer
            Using cmd As SqliteCommand = ToSqlite()
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Friend Function ToSqlite() As SqliteCommand
            Dim cmd As SqliteCommand = _connection.Sqlite.CreateCommand()
            cmd.CommandText = SqlRewriter.Rewrite(CommandText)
            For Each p As OleDbParameter In _parameters.Items
                Dim v As Object = p.Value
                If v Is Nothing Then
                    v = DBNull.Value
                ElseIf TypeOf v Is TimeSpan Then
                    v = DirectCast(v, TimeSpan).ToString("hh\:mm\:ss")
                End If
                Dim sp As New SqliteParameter()
                sp.Value = v
                cmd.Parameters.Add(sp)
            Next
            Return cmd
        End Function
    End Class

    ''' <summary>
    ''' Fills through SqliteDataAdapter, so columns are typed from the declared column types and
    ''' duplicate names are renamed the DbDataAdapter way (sort_order1).
    ''' </summary>
    Public Class OleDbDataAdapter
        Private ReadOnly _command As OleDbCommand

        Public Sub New(selectCommand As OleDbCommand)
            _command = selectCommand
        End Sub

        Public Function Fill(dataTable As DataTable) As Integer
            Using cmd As SqliteCommand = _command.ToSqlite()
                Using adapter As New SqliteDataAdapter(cmd)
                    Return adapter.Fill(dataTable)
                End Using
            End Using
        End Function
    End Class

End Namespace
