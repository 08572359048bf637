''' <summary>
''' Tests how KHData finds and writes its settings: a console.ini and a SAM ini that TestHome lays
''' out under a temporary home, plus further ini files placed next to either of them or at an
''' absolute path. Each test prepares the home first and only then creates a KHData, because the
''' assertions expect the values and error codes to be present right after construction. Written
''' values are checked both on the same instance and on a fresh one. A fresh instance can only see
''' them if they were saved to disk.
''' </summary>
Public Class SettingsTests

    <Fact>
    Public Sub NoConsoleIsReported()
        TestHome.UseEmptyHome()
        Dim oData As New KHData
        ' With no console file at all, construction alone sets this code and the fixed message.
        Assert.Equal(3, oData.KHErrorCode)
        Assert.Equal("No console found on system. No other errors.", oData.KHError)
    End Sub

    <Fact>
    Public Sub SettingsComeFromConsoleAndSamIni()
        ' The port line is appended to the shared database settings, so EvlavelPort can return
        ' "1433" while the other values stay the defaults.
        Dim sShare As String = TestHome.UseSettings(TestHome.DatabaseSettings & "port=1433" & vbLf)
        Dim oData As New KHData
        Assert.EndsWith("console.ini", oData.EvlavelConsole())
        Assert.True(File.Exists(oData.EvlavelConsole()))
        Assert.Equal(sShare, oData.EvlavelExePath())
        Assert.Equal(TestHome.ServerFolder, oData.EvlavelServer())
        Assert.Equal("practice", oData.Database())
        Assert.Equal("1433", oData.EvlavelPort())
        Assert.Equal("T", oData.DocumentNamingMethod())
        Assert.Equal("jsmith", oData.CurrentLogon())
    End Sub

    <Fact>
    Public Sub CredentialsAreKeptEncrypted()
        TestHome.UseSettings(TestHome.DatabaseSettings & "evlavel=" & KDEncryption.Encrypt("sa") & vbLf & "tdf=" & KDEncryption.Encrypt("secret") & vbLf)
        Dim oData As New KHData
        ' The login is held as ciphertext, so only KDEncryption.Decrypt gives back the plain
        ' value.
        Assert.NotEqual("sa", oData.Evlavel)
        Assert.Equal("sa", KDEncryption.Decrypt(oData.Evlavel))
        Assert.Equal("secret", KDEncryption.Decrypt(oData.TDF))
        ' Text that was never encrypted decrypts to "" rather than raising.
        Assert.Equal("", KDEncryption.Decrypt("not encrypted"))
    End Sub

    <Fact>
    Public Sub SamIniWithoutServerHasNoConnectionInfo()
        TestHome.UseSettings("database=practice" & vbLf)
        Dim oData As New KHData
        ' A SAM ini that names a database but no server still constructs, but it leaves this code
        ' set.
        Assert.Equal(4, oData.KHErrorCode)
    End Sub

    <Fact>
    Public Sub ConsoleAndSamValuesAreWrittenAndRead()
        Dim sShare As String = TestHome.UseSettings(TestHome.DatabaseSettings)
        Dim oData As New KHData
        Assert.True(oData.SetConsoleValue("console", "CurrentLogon", "adoe"))
        Assert.True(oData.SetSAMValue("Printers", "Default", "Laser 1"))
        ' A new KHData reads the logon written above, which shows that SetConsoleValue saved it to
        ' the file.
        Assert.Equal("adoe", New KHData().CurrentLogon())
        ' Section and key lookups ignore case, because they were written as
        ' "console"/"CurrentLogon".
        Assert.Equal("adoe", oData.GetConsoleValue("CONSOLE", "currentlogon"))
        Assert.Equal("Laser 1", oData.GetSAMValue("printers", "default"))
        Assert.Equal("", oData.GetSAMValue("printers", "missing"))
        Assert.Equal(TestHome.ServerFolder, oData.GetSAMValue("database", "server"))
    End Sub

    <Fact>
    Public Sub IniFilesBesideTheSettingsFiles()
        Dim sShare As String = TestHome.UseSettings(TestHome.DatabaseSettings)
        Dim oData As New KHData
        ' A bare name gets ".ini" appended ("Sales" becomes Sales.ini), while "Sales.ini.bak" is
        ' kept exactly as given.
        Assert.Equal(KHData.SetIniErrors.Success, oData.SetINIValue(KHData.INIFileLocations.ExePath, "Sales", "totals", "year", "2026"))
        Assert.True(File.Exists(Path.Combine(sShare, "Sales.ini")))
        Assert.Equal("2026", oData.GetINIValue(KHData.INIFileLocations.ExePath, "Sales.ini", "Totals", "Year"))
        Assert.Equal(KHData.SetIniErrors.Success, oData.SetINIValue(KHData.INIFileLocations.ExePath, "Sales.ini.bak", "totals", "year", "2025"))
        Assert.True(File.Exists(Path.Combine(sShare, "Sales.ini.bak")))

        ' The console's folder is the console path up to its last backslash.
        Dim sConsole As String = oData.EvlavelConsole()
        ' The console path uses backslashes, so they are turned into forward slashes before
        ' File.Exists checks the derived Local.ini.
        Dim sLocal As String = sConsole.Substring(0, sConsole.LastIndexOf("\") + 1).Replace("\", "/") & "Local.ini"
        Assert.Equal(KHData.SetIniErrors.Success, oData.SetINIValue(KHData.INIFileLocations.ConsolePath, "Local", "window", "left", "10"))
        Assert.True(File.Exists(sLocal))
        Assert.Equal("10", oData.GetINIValue(KHData.INIFileLocations.ConsolePath, "Local", "window", "left"))

        Dim sAbsolute As String = Path.Combine(sShare, "absolute.cfg")
        Assert.Equal(KHData.SetIniErrors.Success, oData.SetINIValue(KHData.INIFileLocations.AbsolutePath, sAbsolute, "a", "b", "c"))
        Assert.Equal("c", oData.GetINIValue(KHData.INIFileLocations.AbsolutePath, sAbsolute, "a", "b"))
        ' A missing ini file reads as "", not an error.
        Assert.Equal("", oData.GetINIValue(KHData.INIFileLocations.ExePath, "Missing", "a", "b"))
    End Sub

    <Fact>
    Public Sub SetIniValueNeedsItsSettingsFile()
        TestHome.UseEmptyHome()
        Dim oData As New KHData
        ' With an empty home, each location reports its own missing settings file instead of
        ' writing anywhere.
        Assert.Equal(KHData.SetIniErrors.SAMIniNotSet, oData.SetINIValue(KHData.INIFileLocations.ExePath, "Sales", "a", "b", "c"))
        Assert.Equal(KHData.SetIniErrors.ConsoleIniNotSet, oData.SetINIValue(KHData.INIFileLocations.ConsolePath, "Local", "a", "b", "c"))
    End Sub

End Class
