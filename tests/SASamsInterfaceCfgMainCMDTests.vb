' The program keeps its state in the registry, one data folder and module fields: these tests share
' one class, so that xunit runs them one after another. Runs and tests need MONO_IOMAP=all.
Public Class SASamsInterfaceCfgMainCMDTests

    Shared ReadOnly appData As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\DepartmentOfBasicEducation\SASAMSInterface\SASAMSInterfaceSchool"
    Shared ReadOnly sysConfig As String = appData & "\ControlSchoolInterface"
    Shared ReadOnly logPath As String = sysConfig & "\SASAMSInterfaceSystem.log"
    Shared ReadOnly mivatiaEmisKeyName As String = "Software\VB and VBA Program Settings\MivatiaEmis"
    Shared ReadOnly interfaceKeyName As String = mivatiaEmisKeyName & "\LURITSInterface"
    Shared ReadOnly databasePath As String = Path.Combine(Path.GetTempPath(), "SASAMSSchool.mdb")

    ''' <summary>
    ''' Deleting the log first means the returned text comes from this run alone, or is Nothing when
    ''' the run writes no log.
    ''' </summary>
    Private Function run(ParamArray args As String()) As String
        File.Delete(logPath)
        ' each run starts as a new process does, with the module's fields unset
        For Each field As Reflection.FieldInfo In GetType(SASAMSInterfaceCfgCMDPrj.SASamsInterfaceCfgMainCMD).GetFields(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
            field.SetValue(Nothing, Nothing)
        Next
        SASAMSInterfaceCfgCMDPrj.SASamsInterfaceCfgMainCMD.Main(args)
        If Not File.Exists(logPath) Then Return Nothing
        Return File.ReadAllText(logPath)
    End Function

    Private Function interfaceSetting(ByVal name As String) As String
        ' CreateSubKey opens the key or makes it, so a missing key yields Nothing rather than an
        ' exception.
        Return Registry.CurrentUser.CreateSubKey(interfaceKeyName).GetValue(name)
    End Function

    Private Function decrypted(ByVal fileName As String) As XmlDocument
        Dim document As New XmlDocument()
        document.Load(fileName)
        ' Registers RijndaelManaged for the AES-256 URL so that EncryptedXml can build the cipher
        ' named in each EncryptionMethod.
        CryptoConfig.AddAlgorithm(GetType(RijndaelManaged), EncryptedXml.XmlEncAES256Url)
        Dim encrypted As New EncryptedXml(document)
        ' Maps the key name that encryptXML writes into KeyInfo to the persisted sasams container,
        ' whose RSA key unwraps the session key.
        encrypted.AddKeyNameMapping("sasams", New RSACryptoServiceProvider(New CspParameters With {.KeyContainerName = "sasams"}))
        encrypted.DecryptDocument()
        Return document
    End Function

    <Fact>
    Sub SlashSRecordsOnlyWhereTheInterfaceConfigurationLives()
        ' before the school administration program has made its registry key
        Registry.CurrentUser.DeleteSubKeyTree(mivatiaEmisKeyName, False)

        ' The argument has spaces around it; the run writes no log but still records
        ' InterfaceConfig in the registry.
        Assert.Null(run(" /s "))
        Assert.Equal(sysConfig & "\SASAMSInterfaceConfiguration.xml", interfaceSetting("InterfaceConfig"))
    End Sub

    <Fact>
    Sub DefaultRunCreatesTheEncryptedSystemConfigurationThenMissesTheDatabase()
        ' Creating and then deleting the database leaves the registry's Startup value pointing at
        ' a file that does not exist.
        SchoolAdministration.CreateSchoolDatabase(databasePath, "700123456", "Johannesburg North East", "<database-password-2>")
        File.Delete(databasePath)

        Dim log As String = run()
        Assert.Contains("LURITS/SASAMS keys created successfully", log)
        Assert.Contains("Interface configuration file creation ended successfully", log)
        Assert.Contains("ERROR Cannot find the SASAMS database", log)
        Dim document As XmlDocument = decrypted(sysConfig & "\SASAMSInterfaceConfiguration.xml")
        ' The decrypted configuration must hold the same path that the run stored as ConfigPath.
        Assert.Equal(interfaceSetting("ConfigPath"), document.SelectSingleNode("/SASAMSInterfaceConfiguration/ConfigurationPath").InnerText)
        Assert.True(File.Exists(sysConfig & "\SASAMSInterfaceControlSchool.mdb"))
        Assert.True(Directory.Exists(appData & "\backup"))

        ' With the Startup key gone there is no database path at all, and the same error is
        ' expected.
        Registry.CurrentUser.DeleteSubKeyTree(mivatiaEmisKeyName & "\Startup")
        Assert.Contains("ERROR Cannot find the SASAMS database", run())
    End Sub

    <Fact>
    Sub DefaultRunRegistersTheSchoolDatabase()
        ' The district name holds a double space, and the log expects Johannesburg_North_East, so
        ' a run of spaces turns into one underscore.
        SchoolAdministration.CreateSchoolDatabase(databasePath, "700123456", "Johannesburg  North East", "<database-password-2>")

        Dim log As String = run()
        Assert.Contains("Registration of database '" & databasePath & "' ended successfully", log)
        Assert.Contains("Configuration processing ended for EMIS '700123456', district 'Johannesburg_North_East'", log)
        Assert.True(Directory.Exists(appData & "\SASAMSInterfaceSchoolFiles\Gauteng\700123456"))
        Assert.Equal(appData & "\SASAMSInterfaceSchoolFiles", interfaceSetting("InterfacePath"))
        ' The per-school configuration file is named from the province and EMIS number, like the
        ' school files folder above.
        Dim settings As XmlNode = decrypted(appData & "\SASAMSInterfaceSchoolConfigurations\SASAMSInterfaceConfiguration_Gauteng_700123456.xml").DocumentElement
        Assert.Equal(databasePath, settings("DatabasePath").InnerText)
        ' Admin is expected as the username although none was given to CreateSchoolDatabase, while
        ' the passwords come through as stored.
        Assert.Equal("Admin", settings("DatabaseUsername").InnerText)
        Assert.Equal("<database-password-2>", settings("DatabasePassword").InnerText)
        Assert.Equal("<transmission-password>", settings("TransmissionPassword").InnerText)
    End Sub

    <Fact>
    Sub DefaultRunNamesWhatIsWrongWithTheSchoolDatabase()
        ' The database password here is not one the program knows, so opening the database must
        ' fail with this error.
        SchoolAdministration.CreateSchoolDatabase(databasePath, "700123456", "Johannesburg North East", "another password")
        Assert.Contains("ERROR Cannot open the SASAMS database with a known password", run())

        ' A known password with an empty district name gets past Open but fails the EMIS/District
        ' check.
        SchoolAdministration.CreateSchoolDatabase(databasePath, "700123456", "", "<database-password-1>")
        Assert.Contains("ERROR Database '" & databasePath & "' contains no EMIS/District data", run())
    End Sub

End Class
