' Stand-in for the OLE DB provider and SQL Server, which can't be had here: the members of
' System.Data.OleDb that the page calls, handing the SQL unchanged to SQLite through Mono.Data.Sqlite.
Imports Mono.Data.Sqlite

Namespace System.Data.OleDb

    Public Class OleDbConnection
        Implements IDisposable

        Friend ReadOnly Connection As SqliteConnection

        ' The "Provider=...;" part names the OLE DB provider; SQLite takes the rest.
        Public Sub New(ByVal ConnectionString As String)
            Connection = New SqliteConnection(Text.RegularExpressions.Regex.Replace(ConnectionString, "^\s*Provider=[^;]*;", ""))
        End Sub

        Public Sub Open()
            Connection.Open()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Connection.Dispose()
        End Sub
    End Class

    Public Class OleDbCommand
        Implements IDisposable

        Private ReadOnly Command As SqliteCommand

        Public ReadOnly Property Parameters As OleDbParameterCollection

        Public Sub New(ByVal CommandText As String, ByVal Connection As OleDbConnection)
            Command = New SqliteCommand(CommandText, Connection.Connection)
            Parameters = New OleDbParameterCollection(Command)
        End Sub

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(Command.ExecuteReader())
        End Function

        Public Function ExecuteNonQuery() As Integer
            Return Command.ExecuteNonQuery()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Command.Dispose()
        End Sub
    End Class

    Public Class OleDbParameterCollection

        Private ReadOnly Command As SqliteCommand

        Friend Sub New(ByVal Command As SqliteCommand)
            Me.Command = Command
        End Sub

        ' As with OLE DB, the name is ignored: values bind to the ? markers by position.
        Public Sub AddWithValue(ByVal ParameterName As String, ByVal Value As Object)
            Command.Parameters.Add(New SqliteParameter With {.Value = Value})
        End Sub
    End Class

    Public Class OleDbDataReader
        Implements IDisposable

        Private ReadOnly Reader As SqliteDataReader

        Friend Sub New(ByVal Reader As SqliteDataReader)
            Me.Reader = Reader
        End Sub

        Public ReadOnly Property HasRows As Boolean
            Get
                Return Reader.HasRows
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Name As String) As Object
            Get
                Return Reader(Name)
            End Get
        End Property

        Public Function Read() As Boolean
            Return Reader.Read()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Reader.Dispose()
        End Sub
    End Class

End Namespace
