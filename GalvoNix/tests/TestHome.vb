<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Points the special folders (under Mono: the XDG variables) at temporary folders, so that no
''' test reads or writes the real home folders, and writes the settings files that KHData reads.
''' </summary>
Public Module TestHome

    ' KHData keeps its connection string in Shared fields, fixed by the first KHData of the
    ' process, so every sam.ini of the tests names this one server folder and database.
    Public ReadOnly ServerFolder As String = Path.Combine(Path.GetTempPath(), "galvonix-server-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly DatabaseSettings As String = "server=" & ServerFolder & vbLf & "database=practice" & vbLf

    Public Function UseEmptyHome() As String
        Dim sHome As String = Path.Combine(Path.GetTempPath(), "galvonix-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sHome)
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(sHome, "data"))
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(sHome, "config"))
        Return sHome
    End Function

    ''' <summary>
    ''' Writes console.ini into the application-data folder's Evlavel, and sam.ini, with this
    ''' [database] section, into the folder that console.ini's ExePath names. Returns that folder.
    ''' </summary>
    Public Function UseSettings(ByVal sDatabaseSection As String) As String
        Dim sHome As String = UseEmptyHome()
        Dim sShare As String = Path.Combine(sHome, "share")
        Directory.CreateDirectory(Path.Combine(sHome, "config", "Evlavel"))
        Directory.CreateDirectory(sShare)
        File.WriteAllText(Path.Combine(sHome, "config", "Evlavel", "console.ini"), "[console]" & vbLf & "ExePath=" & sShare & vbLf & "CurrentLogon=jsmith" & vbLf)
        File.WriteAllText(Path.Combine(sShare, "sam.ini"), "[database]" & vbLf & sDatabaseSection & "[case]" & vbLf & "documentnamingmethod=T" & vbLf)
        Return sShare
    End Function

    ''' <summary>
    ''' Settings for a new, empty database in the server folder, with the stored procedures given
    ''' as name and SQL pairs. Returns a KHData on them.
    ''' </summary>
    Public Function UseDatabase(ParamArray vProcedures() As String) As KHData
        UseSettings(DatabaseSettings)
        Directory.CreateDirectory(ServerFolder)
        For Each sFile As String In Directory.GetFiles(ServerFolder)
            File.Delete(sFile)
        Next
        For nIndex As Integer = 0 To vProcedures.Length - 1 Step 2
            File.WriteAllText(Path.Combine(ServerFolder, vProcedures(nIndex) & ".sql"), vProcedures(nIndex + 1))
        Next
        Return New KHData
    End Function

End Module
