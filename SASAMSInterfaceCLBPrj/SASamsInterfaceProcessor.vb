''' <summary>
''' Reads the school's EMIS number and district name from a password-protected Access database over
''' OLE DB and caches each one in a field. Each retrieve call opens its own connection, runs one
''' single-value query and reports success as a Boolean. The matching get call returns the cached
''' string, which is Nothing before any successful retrieve.
''' </summary>
Public Class SASamsInterfaceProcessor

    ''' <summary>
    ''' Written only through readValue's ByRef argument, so a failed read keeps the previous value.
    ''' </summary>
    Dim emisNumber, districtName As String

    Public Function retrieveEmisNumber(ByVal databasePath As String, ByVal databaseUserId As String, ByVal databasePassword As String) As Boolean
        Return readValue(databasePath, databaseUserId, databasePassword, "SELECT EmisNumber FROM SchoolInformation", emisNumber)
    End Function

    Public Function retrieveDistrictName(ByVal databasePath As String, ByVal databaseUserId As String, ByVal databasePassword As String) As Boolean
        Return readValue(databasePath, databaseUserId, databasePassword, "SELECT DistrictName FROM SchoolInformation", districtName)
    End Function

    Public Function getEmisNumber() As String
        Return emisNumber
    End Function

    Public Function getDistrictName() As String
        Return districtName
    End Function

    ' True when the database could be read; value is Nothing when the table holds none
    Private Function readValue(ByVal databasePath As String, ByVal databaseUserId As String, ByVal databasePassword As String, ByVal query As String, ByRef value As String) As Boolean
        Dim dbConnection As New OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & databasePath & ";User Id=" & databaseUserId & ";Jet OLEDB:Database Password=" & databasePassword)
        Try
            dbConnection.Open()
            ' ExecuteScalar takes the first column of the first row and ignores any further rows.
            Dim result As Object = New OleDbCommand(query, dbConnection).ExecuteScalar()
            value = If(IsDBNull(result), Nothing, result)
            Return True
        Catch ex As Exception
            ' Any failure, such as a missing file or a wrong password at Open, returns here with
            ' value unassigned.
            Return False
        Finally
            dbConnection.Close()
        End Try
    End Function

End Class
