' Stand-in for the school administration program that the interface is configured for: it creates a
' school database of the kind the database engine's stand-in (stubs/OleDb.vb) reads, and records its
' path in the registry as that program does.
' Usage: SchoolAdministration.exe <database path> <EMIS number> <district name> <database password>
Imports Microsoft.Win32
Imports Mono.Data.Sqlite

Public Module SchoolAdministration

    Sub Main(ByVal args As String())
        CreateSchoolDatabase(args(0), args(1), args(2), args(3))
    End Sub

    Public Sub CreateSchoolDatabase(ByVal databasePath As String, ByVal emisNumber As String, ByVal districtName As String, ByVal password As String)
        SqliteConnection.CreateFile(databasePath)
        Using connection As New SqliteConnection("Data Source=" & databasePath)
            connection.Open()
            Dim command As New SqliteCommand("CREATE TABLE DatabasePassword (Password TEXT); CREATE TABLE SchoolInformation (EmisNumber TEXT, DistrictName TEXT); " &
                                             "INSERT INTO DatabasePassword VALUES (@password); INSERT INTO SchoolInformation VALUES (@emisNumber, @districtName)", connection)
            command.Parameters.AddWithValue("@password", password)
            command.Parameters.AddWithValue("@emisNumber", emisNumber)
            command.Parameters.AddWithValue("@districtName", districtName)
            command.ExecuteNonQuery()
        End Using
        Registry.CurrentUser.CreateSubKey("Software\VB and VBA Program Settings\MivatiaEmis\Startup").SetValue("Database", databasePath)
    End Sub

End Module
