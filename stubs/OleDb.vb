' Stand-in for System.Data.OleDb, which Mono does not implement ("OleDb is not implemented").
' Only the members the service calls; the work is handed on to SQLite through Mono.Data.Sqlite.
' The database file is the connection string's Data Source, whatever its Provider. The SQL stays
' as the service writes it: only the T-SQL words SQLite lacks (TOP n, GETDATE()) are translated.
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Friend ReadOnly Connection As SqliteConnection

        Public Sub New(ByVal connectionString As String)
            Dim builder As New DbConnectionStringBuilder()
            builder.ConnectionString = connectionString
            Dim dataSource As String = builder("Data Source").ToString().Replace("\", "/")
            Connection = New SqliteConnection("Data Source=" & dataSource)
        End Sub

        Public ReadOnly Property State As ConnectionState
            Get
                Return Connection.State
            End Get
        End Property

        Public Sub Open()
            Connection.Open()
        End Sub

        Public Sub Close()
            Connection.Close()
        End Sub
    End Class

    Public Class OleDbCommand
        Private ReadOnly Command As SqliteCommand

        Public Sub New(ByVal sql As String, ByVal connection As OleDbConnection)
            sql = Regex.Replace(sql, "GETDATE\(\)", "CURRENT_TIMESTAMP", RegexOptions.IgnoreCase)
            Dim top As Match = Regex.Match(sql, "^\s*SELECT\s+TOP\s+(\d+)\s+", RegexOptions.IgnoreCase)
            If top.Success Then
                sql = "SELECT " & sql.Substring(top.Length).TrimEnd().TrimEnd(";"c) & " LIMIT " & top.Groups(1).Value
            End If
            Command = New SqliteCommand(sql, connection.Connection)
        End Sub

        Public Property CommandTimeout As Integer
            Get
                Return Command.CommandTimeout
            End Get
            Set(ByVal value As Integer)
                Command.CommandTimeout = value
            End Set
        End Property

        Public Function ExecuteScalar() As Object
            Return Command.ExecuteScalar()
        End Function

        Public Function ExecuteNonQuery() As Integer
            Return Command.ExecuteNonQuery()
        End Function
    End Class

End Namespace
