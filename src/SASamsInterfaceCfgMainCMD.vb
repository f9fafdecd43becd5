Imports System.IO
Imports Microsoft.Win32
Imports System.Data.OleDb
Imports System

Module SASamsInterfaceCfgMainCMD

    Dim rootNode, childNode As Object
    Dim dateNow, luritsKey, sasamsKey, errorMessage As String
    Dim systemRoot, configurationBase, configurationFilePath, configurationFileNameSystem As String
    Dim databaseName, databasePath, interfaceFilesDirectory, interfaceFilesPath, directoryIndex As String
    Dim emisNumber, districtName, sasamsPassword As String
    Dim dbConnection As OleDbConnection
    Dim writestreamSystem As StreamWriter
    Dim interfaceProcessor As SASAMSInterfaceCLBPrj.SASamsInterfaceProcessor
    Dim xmlp As SASAMSInterfaceCLBPrj.SASamsInterfaceXMLProcessor
    Dim MivatiaEmisKey, LuritsInterfaceKey As RegistryKey

    ''' <summary>
    ''' With a "/S" argument in any position (compared after trimming and upper-casing, so " /s "
    ''' matches), Main only records the system configuration file path under the "LURITSInterface"
    ''' registry group and returns. It creates no folders and writes no log in that case. Otherwise
    ''' it prepares the folders, opens the log, runs the registration and always closes the log in
    ''' the Finally block, even if registration throws.
    ''' </summary>
    Sub Main(ByVal cmdArgs As String())
        For Each param As String In cmdArgs
            If param.ToUpper().Trim().Equals("/S") Then
                setAppSetting("LURITSInterface", "InterfaceConfig", getSysConfigPath() & "\SASAMSInterfaceConfiguration.xml")
                Exit Sub
            End If
        Next

        ' The backup folder sits under the application-data folder, so that folder is created
        ' first. The system-configuration folder is one level below it.
        Dim dirInfoAppdata As New DirectoryInfo(getAppDataPath())
        Dim dirInfoSysconfig As New DirectoryInfo(getSysConfigPath())
        Dim dirInfoBackup As New DirectoryInfo(getAppDataPath() & "\backup")

        If Not dirInfoAppdata.Exists Then dirInfoAppdata.Create()
        If Not dirInfoSysconfig.Exists Then dirInfoSysconfig.Create()

        Dim fileInfoBase As New FileInfo(dirInfoSysconfig.FullName & "\SASAMSInterfaceControlSchool.mdb")
        ' The database file is copied from the executable's folder only when no copy exists yet,
        ' so an existing copy is never overwritten. This runs before the log is opened and outside
        ' the Try, so a failed copy ends the program without any log entry.
        If Not fileInfoBase.Exists Then My.Computer.FileSystem.CopyFile(getExecutionPath() & "\SASAMSInterfaceControlSchool.mdb", dirInfoSysconfig.FullName & "\SASAMSInterfaceControlSchool.mdb")

        If Not dirInfoBackup.Exists Then dirInfoBackup.Create()

        ' Append mode (True) keeps the log from earlier runs. The writer is module-level because
        ' every later method writes to it, so it must be open before registerSASAMSDatabase is
        ' called.
        writestreamSystem = New StreamWriter(getSysConfigPath() & "\SASAMSInterfaceSystem.log", True)
        dateNow = Format(DateTime.Now, "yyyy/MM/dd HH:mm")
        writestreamSystem.WriteLine(dateNow & "  INFO  Configuration processing started")

        Try
            registerSASAMSDatabase()

            dateNow = Format(DateTime.Now, "yyyy/MM/dd HH:mm")
            ' This line is written whether registration succeeded or not. EMIS and district then
            ' show as empty strings when registration stopped before reading them.
            writestreamSystem.WriteLine(dateNow & "  INFO  Configuration processing ended for EMIS '" & emisNumber & "', district '" & districtName & "', environment 's'")
        Finally
            writestreamSystem.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Registration runs in a fixed order: rebuild the system configuration file, find the database
    ''' path in the registry, open the database with one of two known passwords, read the EMIS
    ''' number and district, create the per-school files folder, then write the per-school
    ''' configuration. Each failure logs an ERROR plus an "ended with errors" line and stops the
    ''' rest.
    ''' </summary>
    Private Sub registerSASAMSDatabase()
        If Not createSystemConfigurationFile() Then Exit Sub

        interfaceFilesDirectory = configurationBase & "\SASAMSInterfaceSchoolFiles"

        interfaceProcessor = New SASAMSInterfaceCLBPrj.SASamsInterfaceProcessor
        ' These are reset so the closing log line in Main reflects only this run.
        emisNumber = ""
        districtName = ""

        databasePath = getAppSetting("Startup", "Database", "")
        ' LastIndexOf returns -1 when there is no backslash, so Substring(0) yields the whole
        ' string. For example, "C:\Data\School.mdb" gives "School.mdb", and an empty registry
        ' value gives "".
        databaseName = databasePath.Substring(databasePath.LastIndexOf("\") + 1)
        dateNow = Format(DateTime.Now, "yyyy/MM/dd HH:mm")
        writestreamSystem.WriteLine(dateNow & "  INFO  Registration of database '" & databaseName & "' started")

        dateNow = Format(DateTime.Now, "yyyy/MM/dd HH:mm")
        writestreamSystem.WriteLine(dateNow & "  INFO  Using path '" & databasePath & "' specified in registry")

        ' An empty registry value ends here, because no file exists at the path "".
        If (Not My.Computer.FileSystem.FileExists(databasePath)) Then
            dateNow = Format(DateTime.Now, "yyyy/MM/dd HH:mm")
            writestreamSystem.WriteLine(dateNow & "  ERROR Cannot find the SASAMS database")
            dateNow = Format(DateTime.Now, "yyyy/MM/dd HH:mm")
            writestreamSystem.WriteLine(dateNow & "  INFO  Registration of database '" & databaseName & "' ended with errors")
            Exit Sub
        End If

        ' The two passwords are tried in order, and the first one that opens the file is kept in
        ' sasamsPassword. Later calls use that value for the EMIS and district reads, and it is
        ' written into the per-school configuration.
        If (CanEstablishConnection(databasePath, "Admin", "<database-password-1>")) Then
            sasamsPassword = "<database-password-1>"
        ElseIf (CanEstablishConnection(databasePath, "Admin", "<database-password-2>")) Then
            sasamsPassword = "<database-password-2>"
        Else
            dateNow = Format(DateTime.Now, "yyyy/MM/dd HH:mm")
            writestreamSystem.WriteLine(dateNow & "  ERROR Cannot open the SASAMS database with a known password")
            dateNow = Format(DateTime.Now, "yyyy/MM/dd HH:mm")
            writestreamSystem.WriteLine(dateNow & "  INFO  Registration of database '" & databaseName & "' ended with errors")
            Exit Sub
        End If

        If interfaceProcessor.retrieveEmisNumber(databasePath, "Admin", sasamsPassword) Then
            emisNumber = interfaceProcessor.getEmisNumber
            ' A Nothing result becomes "", so the Length test and the Substring call below cannot
            ' hit a null string.
            If emisNumber Is Nothing Then emisNumber = "" Else emisNumber = emisNumber.Trim()

            ' The first character of the EMIS number picks the regional folder. For example,
            ' "700123456" gives "7", which maps to "Gauteng". An empty number, or one starting
            ' with "0" or a non-digit, falls to "National".
            If emisNumber.Length > 0 Then directoryIndex = emisNumber.Substring(0, 1) Else directoryIndex = ""

            Select Case directoryIndex
                Case "1" : directoryIndex = "WesternCape"
                Case "2" : directoryIndex = "EasternCape"
                Case "3" : directoryIndex = "NorthernCape"
                Case "4" : directoryIndex = "FreeState"
                Case "5" : directoryIndex = "KwazuluNatal"
                Case "6" : directoryIndex = "NorthWest"
                Case "7" : directoryIndex = "Gauteng"
                Case "8" : directoryIndex = "Mpumalanga"
                Case "9" : directoryIndex = "Limpopo"
                Case Else : directoryIndex = "National"
            End Select

            If interfaceProcessor.retrieveDistrictName(databasePath, "Admin", sasamsPassword) Then
                districtName = interfaceProcessor.getDistrictName
                If districtName Is Nothing Then districtName = "" Else districtName = districtName.Trim()

                ' Both values must be non-empty after trimming before any folder or file is
                ' written.
                If emisNumber <> "" And districtName <> "" Then
                    ' Replacing two spaces with one repeats until no pair is left. For example,
                    ' three spaces become two, then one. The next loop turns the remaining single
                    ' spaces into underscores, so "East   London" ends as "East_London". The
                    ' result is used only in the closing log line in Main.
                    Do While districtName.Contains("  ")
                        districtName = districtName.Replace("  ", " ")
                    Loop

                    Do While districtName.Contains(" ")
                        districtName = districtName.Replace(" ", "_")
                    Loop

                    ' An example result is "<app
                    ' data>\SASAMSInterfaceSchoolFiles\Gauteng\700123456". DirectoryInfo.Create
                    ' below also creates the missing region folder.
                    interfaceFilesPath = interfaceFilesDirectory & "\" & directoryIndex & "\" & emisNumber

                    Dim dirInfoFiles As DirectoryInfo
                    dirInfoFiles = New DirectoryInfo(interfaceFilesPath)
                    If (Not dirInfoFiles.Exists) Then dirInfoFiles.Create()

                    ' The registry receives the shared files root, not the per-school folder. The
                    ' per-school path goes into the XML written by saveConfigurationSettings.
                    setAppSetting("LURITSInterface", "InterfacePath", interfaceFilesDirectory)

                    If (Not saveConfigurationSettings()) Then
                        dateNow = Format(DateTime.Now, "yyyy/MM/dd HH:mm")
                        writestreamSystem.WriteLine(dateNow & "  INFO  Registration of database '" & databaseName & "' ended with errors")
                    Else
                        dateNow = Format(DateTime.Now, "yyyy/MM/dd HH:mm")
                        writestreamSystem.WriteLine(dateNow & "  INFO  Registration of database '" & databaseName & "' ended successfully")
                    End If
                Else
                    dateNow = Format(DateTime.Now, "yyyy/MM/dd HH:mm")
                    writestreamSystem.WriteLine(dateNow & "  ERROR Database '" & databaseName & "' contains no EMIS/District data")
                    dateNow = Format(DateTime.Now, "yyyy/MM/dd HH:mm")
                    writestreamSystem.WriteLine(dateNow & "  INFO  Registration of database '" & databaseName & "' ended with errors")
                End If
            Else
                dateNow = Format(DateTime.Now, "yyyy/MM/dd HH:mm")
                writestreamSystem.WriteLine(dateNow & "  ERROR Database '" & databaseName & "' contains unretrievable district data")
                dateNow = Format(DateTime.Now, "yyyy/MM/dd HH:mm")
                writestreamSystem.WriteLine(dateNow & "  INFO  Registration of database '" & databaseName & "' ended with errors")
            End If
        Else
            dateNow = Format(DateTime.Now, "yyyy/MM/dd HH:mm")
            writestreamSystem.WriteLine(dateNow & "  ERROR Database '" & databaseName & "' contains unretrievable EMIS data")
            dateNow = Format(DateTime.Now, "yyyy/MM/dd HH:mm")
            writestreamSystem.WriteLine(dateNow & "  INFO  Registration of database '" & databaseName & "' ended with errors")
        End If
    End Sub

    ''' <summary>
    ''' This rebuilds the system configuration file from scratch. It stores the
    ''' school-configurations folder in the registry and creates that folder, then starts a new XML
    ''' document. It clears and reloads the two named keys, adds a ConfigurationPath element,
    ''' encrypts it with the "sasams" key and saves it. Any exception is logged and returns False,
    ''' which stops registerSASAMSDatabase before any database work.
    ''' </summary>
    Private Function createSystemConfigurationFile() As Boolean
        configurationFileNameSystem = getSysConfigPath() & "\SASAMSInterfaceConfiguration.xml"
        Try
            systemRoot = getAppDataPath()

            dateNow = Format(DateTime.Now, "yyyy/MM/dd HH:mm")
            writestreamSystem.WriteLine(dateNow & "  INFO  Validation for '" & systemRoot & "' configuration root started")
            dateNow = Format(DateTime.Now, "yyyy/MM/dd HH:mm")
            writestreamSystem.WriteLine(dateNow & "  INFO  Validation ended successfully")

            configurationBase = getAppDataPath()
            ' This collapses doubled backslashes in the application-data path before it is used in
            ' stored paths.
            configurationBase = configurationBase.Replace("\\", "\")

            configurationFilePath = configurationBase & "\SASAMSInterfaceSchoolConfigurations"
            ' The registry value is set before the folder exists. saveConfigurationSettings later
            ' deletes and recreates this same folder.
            setAppSetting("LURITSInterface", "ConfigPath", configurationFilePath)

            Dim dirInfoFiles As DirectoryInfo
            dirInfoFiles = New DirectoryInfo(configurationFilePath)
            If (Not dirInfoFiles.Exists) Then dirInfoFiles.Create()

            dateNow = Format(DateTime.Now, "yyyy/MM/dd HH:mm")
            writestreamSystem.WriteLine(dateNow & "  INFO  Interface configuration file creation started")

            xmlp = New SASAMSInterfaceCLBPrj.SASamsInterfaceXMLProcessor()
            xmlp.createDocument()

            ' Once this delete runs, an exception before saveDocument leaves no system
            ' configuration file on disk.
            If My.Computer.FileSystem.FileExists(getSysConfigPath() & "\SASAMSInterfaceConfiguration.xml") Then My.Computer.FileSystem.DeleteFile(getSysConfigPath() & "\SASAMSInterfaceConfiguration.xml")

            ' Each key deletion has its own Try, so a failed delete is only logged at INFO level
            ' and the rebuild continues.
            Try
                xmlp.deleteKey("lurits")
                dateNow = Format(DateTime.Now, "yyyy/MM/dd HH:mm")
                writestreamSystem.WriteLine(dateNow & "  INFO  LURITS key deleted successfully")
            Catch ex As Exception
                dateNow = Format(DateTime.Now, "yyyy/MM/dd HH:mm")
                writestreamSystem.WriteLine(dateNow & "  INFO  LURITS key could not be deleted - " & ex.Message)
            End Try

            Try
                xmlp.deleteKey("sasams")
                dateNow = Format(DateTime.Now, "yyyy/MM/dd HH:mm")
                writestreamSystem.WriteLine(dateNow & "  INFO  SASAMS key deleted successfully")
            Catch ex As Exception
                dateNow = Format(DateTime.Now, "yyyy/MM/dd HH:mm")
                writestreamSystem.WriteLine(dateNow & "  INFO  SASAMS key could not be deleted - " & ex.Message)
            End Try

            ' Both key strings are built from fragments and set through updateKeys before
            ' encryptXML runs below.
            luritsKey = "<RSAKeyValue><Modulus>tMftkYkPiwmTQFHJfxHH9Ta065YYzoh2lQvsP8vlCXr6lXA7LQ9tjiRsE9dwfU+OzrkBvQZ"
            luritsKey = luritsKey & "s3GUGC3EoVDIVQ/zsLvfvD3CudRJwXdJcpuvs/1osaZ6n0KJ8ioqqucrZmClJVL9/SfEEFCNoHsr2PVaVksMjXBVLO8D5ds7Cwj0=</Modulus>"
            luritsKey = luritsKey & "<Exponent>AQAB</Exponent></RSAKeyValue>"

            sasamsKey = "<RSAKeyValue><Modulus>r34XqNt5II3qpUUUpDw3kHAcu+JIFswC6KpdVKfKkkL9BJ8q8Lpy7Hj/nPhHGXfhw/WkY/iQbBu8iLJ2fIwD5vap1B"
            sasamsKey = sasamsKey & "QjBM7fqMjxx8UBRZIo/ibSEsMNIAgdRGdpLCiAZmSLtWmipCvaTz25UXAvrXRoMkAFrZ/v56RK73g/Cns=</Modulus>"
            sasamsKey = sasamsKey & "<Exponent>AQAB</Exponent>"
            sasamsKey = sasamsKey & "<P>2gkj2alr3aE+xHVO8OMTi1GkoRHDK0HK3SzdKITQNzJVCILl7y9bg8SzvXwWYZbAJyEXZ0xb0M1H6y0neWiLuw==</P>"
            sasamsKey = sasamsKey & "<Q>zgybbvI6LxG9ezXMhgwUr92RyPfpwXDNISWjOj7mgiRSDYQSws9uFgBNnlIg0HeabZI2lzD2J9/3BAnReDmwQQ==</Q>"
            sasamsKey = sasamsKey & "<DP>UUGmwq+JK4e0RLMTQGLgHcPHft+HxM84M0VNBpS4pFl1pz5hQsp7aJgeBDgCf0wXQH3souqqLR7T9qlVVMHJkQ==</DP>"
            sasamsKey = sasamsKey & "<DQ>l6BZZTxlKqwQVrHRTrdnJb+T/2LIJqx+lyzeQAd3kz9tDjspnygL567Tb3UaZq4M+yLEf1/tVIyQdu1Osv0owQ==</DQ>"
            sasamsKey = sasamsKey & "<InverseQ>YSmOXoe+bLVF0Vrfyu202XNzp0kgncLxyJ6Hk1tl8il59Bnrc0D69t+6zb9edYp+WPA4oBC3+aOA1M7ioff4cQ==</InverseQ>"
            sasamsKey = sasamsKey & "<D>AK1u7/Lw88Q4fKzYmI229TLJmZwVBSmCdV17AMGpEYl6qpLmuoktumX5LqTyuVFyKKyBFvW1sQUmZCy0MmTj+vWjsrTab+419/CLukyO21gjnLbI20PJk67d/oW6Ecr9EUT/VC8tTcG0nVla6/4DaOt+KkdqfFgX9MjGK/R3FIE=</D></RSAKeyValue>"

            xmlp.updateKeys(luritsKey, sasamsKey)

            dateNow = Format(DateTime.Now, "yyyy/MM/dd HH:mm")
            writestreamSystem.WriteLine(dateNow & "  INFO  LURITS/SASAMS keys created successfully")

            ' encryptXML finds its element by tag name, so the ConfigurationPath element must be
            ' added before it is called.
            rootNode = xmlp.addChildOfRoot("SASAMSInterfaceConfiguration", Nothing, Nothing, Nothing)
            childNode = xmlp.addChildOfChild(rootNode, "ConfigurationPath", Nothing, Nothing, configurationFilePath)
            xmlp.encryptXML("ConfigurationPath", "sasams")
            xmlp.saveDocument(configurationFileNameSystem)

            dateNow = Format(DateTime.Now, "yyyy/MM/dd HH:mm")
            writestreamSystem.WriteLine(dateNow & "  INFO  Interface configuration file creation ended successfully")

            Return True
        Catch ex As Exception
            dateNow = Format(DateTime.Now, "yyyy/MM/dd HH:mm")
            writestreamSystem.WriteLine(dateNow & "  ERROR Could not create interface configuration file - " & ex.Message)
            dateNow = Format(DateTime.Now, "yyyy/MM/dd HH:mm")
            writestreamSystem.WriteLine(dateNow & "  INFO  Creation of interface configuration file ended with errors")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' This writes the per-school configuration file, using the module fields filled earlier. Those
    ''' are databasePath and sasamsPassword, interfaceFilesPath, directoryIndex and emisNumber from
    ''' registerSASAMSDatabase, and configurationFilePath from createSystemConfigurationFile. It
    ''' returns False after logging any exception. It starts a fresh document instead of reusing the
    ''' system one.
    ''' </summary>
    Private Function saveConfigurationSettings() As Boolean
        Try
            xmlp = New SASAMSInterfaceCLBPrj.SASamsInterfaceXMLProcessor()
            xmlp.createDocument()
            rootNode = xmlp.addChildOfRoot("SASAMSInterfaceConfiguration", Nothing, Nothing, Nothing)
            ' The "s" value matches the environment named in Main's closing log line.
            childNode = xmlp.addChildOfChild(rootNode, "ProcessingEnvironment", Nothing, Nothing, "s")
            childNode = xmlp.addChildOfChild(rootNode, "DatabasePath", Nothing, Nothing, databasePath)
            childNode = xmlp.addChildOfChild(rootNode, "DatabaseUsername", Nothing, Nothing, "Admin")
            childNode = xmlp.addChildOfChild(rootNode, "DatabasePassword", Nothing, Nothing, sasamsPassword)
            childNode = xmlp.addChildOfChild(rootNode, "InterfaceFilesPath", Nothing, Nothing, interfaceFilesPath)
            childNode = xmlp.addChildOfChild(rootNode, "TransmissionMedium", Nothing, Nothing, "http")
            childNode = xmlp.addChildOfChild(rootNode, "TransmissionHostURL", Nothing, Nothing, "http://www.lurits.sim.doe.gov.za")
            childNode = xmlp.addChildOfChild(rootNode, "TransmissionPort", Nothing, Nothing, "")
            childNode = xmlp.addChildOfChild(rootNode, "TransmissionFTPDirectory", Nothing, Nothing, "")
            childNode = xmlp.addChildOfChild(rootNode, "TransmissionUsername", Nothing, Nothing, "lurits")
            childNode = xmlp.addChildOfChild(rootNode, "TransmissionPassword", Nothing, Nothing, "<transmission-password>")
            ' The whole school-configurations folder is deleted and recreated, so only the file
            ' saved below remains in it.
            If My.Computer.FileSystem.DirectoryExists(configurationFilePath) Then My.Computer.FileSystem.DeleteDirectory(configurationFilePath, FileIO.DeleteDirectoryOption.DeleteAllContents)
            My.Computer.FileSystem.CreateDirectory(configurationFilePath)
            ' Only these two elements are passed to encryptXML. Each must already exist in the
            ' document when it is called.
            xmlp.encryptXML("DatabasePassword", "sasams")
            xmlp.encryptXML("TransmissionPassword", "sasams")
            ' An example file name is "SASAMSInterfaceConfiguration_Gauteng_700123456.xml".
            xmlp.saveDocument(configurationFilePath & "\SASAMSInterfaceConfiguration_" & directoryIndex & "_" & emisNumber & ".xml")
            Return True
        Catch ex As Exception
            dateNow = Format(DateTime.Now, "yyyy/MM/dd HH:mm")
            writestreamSystem.WriteLine(dateNow & "  ERROR Could not create interface configuration file - " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The folder lives under the machine-wide CommonApplicationData folder, so every user of the
    ''' computer shares these files.
    ''' </summary>
    Private Function getAppDataPath() As String
        Return Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\DepartmentOfBasicEducation\SASAMSInterface\SASAMSInterfaceSchool"
    End Function

    ''' <summary>
    ''' The system configuration folder, the control database and the log all live here, one level
    ''' below the application-data folder.
    ''' </summary>
    Private Function getSysConfigPath() As String
        Return getAppDataPath() & "\ControlSchoolInterface"
    End Function

    Private Function getExecutionPath() As String
        Return Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
    End Function

    ''' <summary>
    ''' The default is returned when the root key or the group is missing. GetValue also returns it
    ''' when the value itself is absent.
    ''' </summary>
    Private Function getAppSetting(ByVal group As String, ByVal key As String, ByVal def As String) As String
        Dim k As RegistryKey = getAppRootKey()
        If k IsNot Nothing Then k = k.OpenSubKey(group)
        If k Is Nothing Then Return def
        Return k.GetValue(key, def)
    End Function

    Private Sub setAppSetting(ByVal group As String, ByVal key As String, ByVal value As String)
        ' A missing root key under HKEY_CURRENT_USER is created and cached directly in
        ' MivatiaEmisKey. The getAppRootKey calls below then return it without a new lookup.
        If getAppRootKey() Is Nothing Then MivatiaEmisKey = Registry.CurrentUser.CreateSubKey("Software\VB and VBA Program Settings\MivatiaEmis")
        ' The group is opened writable, or created if absent, before the value is set.
        Dim k As RegistryKey = getAppRootKey.OpenSubKey(group, True)
        If k Is Nothing Then
            k = getAppRootKey.CreateSubKey(group)
        End If
        k.SetValue(key, value)
    End Sub

    ''' <summary>
    ''' Returns the cached root key once it is found. While the key is missing it returns Nothing
    ''' and leaves the cache empty, so each later call looks again until setAppSetting creates it.
    ''' Both branches and the Catch open the same writable path under HKEY_CURRENT_USER.
    ''' </summary>
    Private Function getAppRootKey() As RegistryKey
        ' We need to store config info in MivatiaEmis under CurrentUser
        If MivatiaEmisKey IsNot Nothing Then Return MivatiaEmisKey
        Try
            If Environment.Is64BitOperatingSystem Then
                RegistryKey.OpenBaseKey(RegistryHive.CurrentUser, RegistryView.Registry64)
                MivatiaEmisKey = Registry.CurrentUser.OpenSubKey("Software\VB and VBA Program Settings\MivatiaEmis", True)
            Else
                MivatiaEmisKey = Registry.CurrentUser.OpenSubKey("Software\VB and VBA Program Settings\MivatiaEmis", True)
            End If
        Catch ex As Exception
            MivatiaEmisKey = Registry.CurrentUser.OpenSubKey("Software\VB and VBA Program Settings\MivatiaEmis", True)
        End Try
        Return MivatiaEmisKey
    End Function

    ''' <summary>
    ''' Writes a message to the console, then blocks until the user presses Enter.
    ''' </summary>
    Private Sub message(ByVal msg As String)
        Console.WriteLine(msg)
        Console.ReadLine()
    End Sub

    ''' <summary>
    ''' This only builds the connection with the ACE OLE DB provider and does not open it. The path,
    ''' user and password are concatenated into the connection string unchanged. Each call replaces
    ''' the shared dbConnection.
    ''' </summary>
    Private Sub requestConnection(ByVal databasePath As String, ByVal databaseUserId As String, ByVal databasePassword As String)
        dbConnection = New OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & databasePath & ";User Id=" & databaseUserId & ";Jet OLEDB:Database Password=" & databasePassword)
    End Sub

    ''' <summary>
    ''' Returns True only when a fresh connection opens and then closes without error. Any
    ''' exception, such as a wrong password, gives False. Each attempt creates its own connection
    ''' through requestConnection, so the two password checks in registerSASAMSDatabase do not
    ''' affect each other.
    ''' </summary>
    Private Function CanEstablishConnection(ByVal databasePath As String, ByVal databaseUserId As String, ByVal databasePassword As String) As Boolean
        Dim result As Boolean = False
        requestConnection(databasePath, databaseUserId, databasePassword)
        Dim dbCommand As New OleDbCommand
        Try
            dbCommand.Connection = dbConnection
            If dbCommand.Connection.State <> ConnectionState.Open Then
                dbCommand.Connection.Open()
                dbCommand.Connection.Close()
                result = True
            End If
        Catch ex As Exception
            result = False
            dbCommand.Dispose()
        End Try
        dbCommand.Dispose()
        Return result
    End Function

End Module
