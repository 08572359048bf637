' Reads Windows registry entries for this plugin: the installed Outlook version from
' HKEY_CLASSES_ROOT, the Ghostscript install path from HKEY_LOCAL_MACHINE, and writable settings
' keys under HKCU\Software\Evlavel. The three settings getters share one open-or-create chain
' (Software, then Evlavel, then a leaf) and differ only in the leaf name. Each getter hands the
' open leaf key to its caller. Ghostscript is looked up once per process, and the result is cached
' in shared fields that GhostScriptPath reads through IsGhostscriptActive. Failures are swallowed
' and turned into 0, Nothing, False or an empty string.
Imports Microsoft.Win32
Imports System.Reflection

Class RegCode

    ''' <summary>
    ''' Set on the first IsGhostscriptActive call. After that the two fields below are served from
    ''' memory and the registry is not read again, even if Ghostscript is installed later.
    ''' </summary>
    Private Shared mbGhostScriptChecked As Boolean
    Private Shared mbGhostScriptActive As Boolean
    Private Shared msGhostScriptPath As String

    'Get the Outlook version
    Friend Shared Function GetOfficeVersion() As Integer

        ' Reads the default value of HKCR\Outlook.Application\CurVer, a ProgID such as
        ' "Outlook.Application.16", and returns the number after its last dot, here 16. A missing
        ' key or text that is not a number yields 0.
        Dim sVer As String

        Dim oOutLookKey As RegistryKey
        Try
            oOutLookKey = Registry.ClassesRoot.OpenSubKey("Outlook.Application", RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception
            Return 0
        End Try
        ' Outlook.Application is not registered, so no version can be read.
        If oOutLookKey Is Nothing Then
            Return 0
        End If

        Try
            ' The Using block disposes the parent Outlook.Application key once CurVer has been
            ' opened from it, and the same variable now holds the child key.
            Using oApplicationKey As RegistryKey = oOutLookKey
                oOutLookKey = oApplicationKey.OpenSubKey("CurVer", RegistryKeyPermissionCheck.ReadSubTree)
            End Using
        Catch ex As Exception
            Return 0
        End Try

        If oOutLookKey Is Nothing Then
            Return 0
        End If

        ' conversion au format version
        sVer = oOutLookKey.GetValue("", "0").ToString()
        oOutLookKey.Close()

        ' LastIndexOf returns -1 when there is no dot, so Substring(0) keeps the whole text. The
        ' default "0" from GetValue therefore passes through unchanged.
        Try
            sVer = sVer.Substring(sVer.LastIndexOf(".") + 1)
        Catch
        End Try

        Try
            ' Assigning text to the Integer result relies on implicit conversion. Text that is not
            ' numeric, such as "Outlook", throws; the Catch swallows it and execution falls
            ' through to Return 0.
            GetOfficeVersion = sVer
            Exit Function
        Catch
        End Try

        ' retourne zero si aucune version
        Return 0

    End Function

    'Get the registry key
    'Return Nothing if error
    Friend Shared Function GetAppRegistryKey() As RegistryKey
        ' Opens or creates HKCU\Software\Evlavel\<assembly simple name> with read-write access.
        ' Every failure returns Nothing, so callers must check the result before use.
        Dim oRootKey, oSoftwareKey, oKHWSKey As RegistryKey

        Dim sAppName As String = ""
        Try
            ' The full name looks like "Name, Version=..., Culture=..., PublicKeyToken=...", and
            ' cutting at the first comma keeps only the simple name. If there is no comma, IndexOf
            ' gives -1, Substring throws, and sAppName keeps the full text assigned here.
            sAppName = Assembly.GetExecutingAssembly().GetName().ToString
            sAppName = sAppName.Substring(0, sAppName.IndexOf(","))
        Catch ex As Exception

        End Try

        If String.IsNullOrEmpty(sAppName) Then sAppName = "Unknown"
        'Open or create the SOFTWARE key
        oSoftwareKey = Nothing
        Try
            ' Each level is opened first and created only when opening throws or returns Nothing.
            ' CreateSubKey also opens a key that already exists, so the second attempt works in
            ' both cases.
            oSoftwareKey = Registry.CurrentUser.OpenSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If oSoftwareKey Is Nothing Then
            Try
                oSoftwareKey = Registry.CurrentUser.CreateSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If

        If oSoftwareKey Is Nothing Then
            Return Nothing
        End If

        'Open or create the EVLAVEL KEY
        oKHWSKey = Nothing
        Try
            oKHWSKey = oSoftwareKey.OpenSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If oKHWSKey Is Nothing Then
            Try
                oKHWSKey = oSoftwareKey.CreateSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If

        If oKHWSKey Is Nothing Then
            Return Nothing
        End If
        'Open or create the registry ROOT key
        oRootKey = Nothing
        Try
            oRootKey = oKHWSKey.OpenSubKey(sAppName, RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If oRootKey Is Nothing Then
            Try
                oRootKey = oKHWSKey.CreateSubKey(sAppName, RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If

        If oRootKey Is Nothing Then
            Return Nothing
        End If

        ' Only the leaf is handed back, so the parent handles are closed here once the leaf is
        ' open.
        oKHWSKey.Close()
        oSoftwareKey.Close()
        ' The key is open for writing at HKCU\Software\Evlavel\<assembly name>, and the caller
        ' closes it.
        Return oRootKey

    End Function

    'Get the registry key
    'Return Nothing if error
    Friend Shared Function GetDesignRegistryKey() As RegistryKey
        ' Same open-or-create chain as GetAppRegistryKey, with a fixed leaf name in place of the
        ' assembly name.
        Dim oRootKey, oSoftwareKey, oKHWSKey As RegistryKey

        ' A fixed name gives HKCU\Software\Evlavel\KHDesign whichever assembly calls this.
        Dim sAppName As String = "KHDesign"
        'Open or create the SOFTWARE key
        oSoftwareKey = Nothing
        Try
            oSoftwareKey = Registry.CurrentUser.OpenSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If oSoftwareKey Is Nothing Then
            Try
                oSoftwareKey = Registry.CurrentUser.CreateSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If

        If oSoftwareKey Is Nothing Then
            Return Nothing
        End If

        'Open or create the EVLAVEL KEY
        oKHWSKey = Nothing
        Try
            oKHWSKey = oSoftwareKey.OpenSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If oKHWSKey Is Nothing Then
            Try
                oKHWSKey = oSoftwareKey.CreateSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If

        If oKHWSKey Is Nothing Then
            Return Nothing
        End If
        'Open or create the registry ROOT key
        oRootKey = Nothing
        Try
            oRootKey = oKHWSKey.OpenSubKey(sAppName, RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If oRootKey Is Nothing Then
            Try
                oRootKey = oKHWSKey.CreateSubKey(sAppName, RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If

        If oRootKey Is Nothing Then
            Return Nothing
        End If

        oKHWSKey.Close()
        oSoftwareKey.Close()
        Return oRootKey

    End Function


    ''' <summary>
    ''' Returns whether the GPL Ghostscript Lite uninstall entry exists under HKLM. The first call
    ''' also caches the executable path that GhostScriptPath returns.
    ''' </summary>
    Public Shared Function IsGhostscriptActive() As Boolean

        ' Determine existence of Ghostscript by searching in the Windows registry
        If Not mbGhostScriptChecked Then
            ' The flag is set before the lookup, so a missing key or an exception is cached too,
            ' and later calls return False without retrying.
            mbGhostScriptChecked = True
            Dim oGSRegistryKey As Microsoft.Win32.RegistryKey = Nothing
            Try
                ' Opened read-only (False), since HKLM is only inspected here.
                oGSRegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Uninstall\GPL Ghostscript Lite_is1", False)
            Catch ex As Exception
                oGSRegistryKey = Nothing
            End Try

            If Not oGSRegistryKey Is Nothing Then
                ' Determine Ghostscript executable path
                mbGhostScriptActive = True
                ' The Inno Setup app path is the install folder. Appending \gswin32c turns, for
                ' instance, C:\gs into C:\gs\gswin32c, with no extension added.
                Dim sGSPath As String = oGSRegistryKey.GetValue("Inno Setup: App Path", "").ToString()

                ' When the value is missing, Ghostscript still counts as active but the cached
                ' path is empty.
                If String.IsNullOrEmpty(sGSPath) Then
                    msGhostScriptPath = ""
                Else
                    msGhostScriptPath = sGSPath
                    msGhostScriptPath &= "\gswin32c"
                End If

                oGSRegistryKey.Dispose()
                oGSRegistryKey = Nothing

            End If
        End If

        Return mbGhostScriptActive
    End Function

    ''' <summary>
    ''' Triggers detection on first use through IsGhostscriptActive. It always returns a string: the
    ''' cached path, or "" when Ghostscript is absent or its path is unknown.
    ''' </summary>
    Public Shared Function GhostScriptPath() As String
        ' Return the path
        If Not IsGhostscriptActive() Then
            msGhostScriptPath = ""
            Return msGhostScriptPath
        End If

        ' An empty path here means the uninstall entry exists but had no app path value.
        If String.IsNullOrEmpty(msGhostScriptPath) Then
            Return ""
        Else
            Return msGhostScriptPath
        End If

    End Function

    'Get the registry key
    'Return Nothing if error
    Friend Shared Function GetEvlavelSkinRegistryKey() As RegistryKey
        ' Same open-or-create chain as the other two getters. On success the caller owns the
        ' returned key and must close it.
        Dim oRootKey, oSoftwareKey, oKHWSKey As RegistryKey

        ' Skin settings live at HKCU\Software\Evlavel\Skin.
        Dim sAppName As String = "Skin"
        'Open or create the SOFTWARE key
        oSoftwareKey = Nothing
        Try
            oSoftwareKey = Registry.CurrentUser.OpenSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If oSoftwareKey Is Nothing Then
            Try
                oSoftwareKey = Registry.CurrentUser.CreateSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If

        If oSoftwareKey Is Nothing Then
            Return Nothing
        End If

        'Open or create the EVLAVEL KEY
        oKHWSKey = Nothing
        Try
            oKHWSKey = oSoftwareKey.OpenSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If oKHWSKey Is Nothing Then
            Try
                oKHWSKey = oSoftwareKey.CreateSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If

        If oKHWSKey Is Nothing Then
            Return Nothing
        End If
        'Open or create the registry ROOT key
        oRootKey = Nothing
        Try
            oRootKey = oKHWSKey.OpenSubKey(sAppName, RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If oRootKey Is Nothing Then
            Try
                oRootKey = oKHWSKey.CreateSubKey(sAppName, RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If

        If oRootKey Is Nothing Then
            Return Nothing
        End If

        oKHWSKey.Close()
        oSoftwareKey.Close()
        Return oRootKey

    End Function


End Class
