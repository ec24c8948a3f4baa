''' <summary>
''' Stand-in for the OLE DB provider, which Mono does not implement: a small working replacement
''' with only the members that the project calls. It hands the work on to SQLite through
''' Mono.Data.Sqlite, dropping the connection string's Provider part.
''' </summary>
Namespace Global.System.Data.OleDb
    Public Class OleDbConnection
        Friend ReadOnly Sqlite As Mono.Data.Sqlite.SqliteConnection

        Public Sub New(ByVal connectionString As String)
            Me.ConnectionString = connectionString
            Dim builder As New Common.DbConnectionStringBuilder()
            builder.ConnectionString = connectionString
            builder.Remove("Provider")
            Sqlite = New Mono.Data.Sqlite.SqliteConnection(builder.ConnectionString)
        End Sub

        Public ReadOnly Property ConnectionString As String

        Public ReadOnly Property State As ConnectionState
            Get
                Return Sqlite.State
            End Get
        End Property

        Public Sub Open()
            Sqlite.Open()
        End Sub
    End Class

    ''' <summary>
    ''' Fills through the base class, which opens a closed connection for the fill and closes it
    ''' again.
    ''' </summary>
    Public Class OleDbDataAdapter
        Inherits Common.DbDataAdapter

        Public Sub New(ByVal sql As String, ByVal connection As OleDbConnection)
            SelectCommand = New Mono.Data.Sqlite.SqliteCommand(sql, connection.Sqlite)
        End Sub
    End Class

    Public Class OleDbCommand
        Private ReadOnly command As Mono.Data.Sqlite.SqliteCommand

        Public Sub New(ByVal sql As String, ByVal connection As OleDbConnection)
            command = New Mono.Data.Sqlite.SqliteCommand(sql, connection.Sqlite)
        End Sub

        Public Function ExecuteNonQuery() As Integer
            Return command.ExecuteNonQuery()
        End Function
    End Class
End Namespace
