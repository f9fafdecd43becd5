' Stand-in for the Access database engine (Provider=Microsoft.ACE.OLEDB.12.0), which cannot be had
' off Windows: the System.Data.OleDb members that the program and the class library call, handing on
' to SQLite through Mono.Data.Sqlite. Compiled in on non-Windows builds only.
' A database is a SQLite file with these tables, as the school administration stand-in creates them:
'   DatabasePassword (Password)             one row: the Jet OLEDB:Database Password that opens it
'   SchoolInformation (EmisNumber, DistrictName)
Imports System.Data.Common
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Friend Class OleDbConnection
        Friend ReadOnly Sqlite As SqliteConnection
        Private ReadOnly password As Object

        Sub New(ByVal connectionString As String)
            Dim settings As New DbConnectionStringBuilder With {.ConnectionString = connectionString}
            settings.TryGetValue("Jet OLEDB:Database Password", password)
            Sqlite = New SqliteConnection("Data Source=" & settings("Data Source").ToString() & ";FailIfMissing=True")
        End Sub

        ReadOnly Property State As ConnectionState
            Get
                Return Sqlite.State
            End Get
        End Property

        Sub Open()
            Sqlite.Open()
            Try
                If Not Equals(password, New SqliteCommand("SELECT Password FROM DatabasePassword", Sqlite).ExecuteScalar()) Then
                    Throw New InvalidOperationException("Not a valid password.")
                End If
            Catch
                Sqlite.Close()
                Throw
            End Try
        End Sub

        Sub Close()
            Sqlite.Close()
        End Sub
    End Class

    Friend Class OleDbCommand
        Property Connection As OleDbConnection
        Private ReadOnly commandText As String

        Sub New()
        End Sub

        Sub New(ByVal commandText As String, ByVal connection As OleDbConnection)
            Me.commandText = commandText
            Me.Connection = connection
        End Sub

        Function ExecuteScalar() As Object
            Return New SqliteCommand(commandText, Connection.Sqlite).ExecuteScalar()
        End Function

        Sub Dispose()
        End Sub
    End Class

End Namespace
