Partial Public Class KHData
    Implements IDisposable

    ''' <summary>
    ''' Stays ReadUncommitted unless the constructor maps a recognised ISOLATION_LEVEL value from
    ''' sam.ini onto another level.
    ''' </summary>
    Private moIsolationLevel As System.Data.IsolationLevel = Data.IsolationLevel.ReadUncommitted
    ''' <summary>
    ''' Seconds given to the stored procedure command in EvlavelConnection. The value 0 is kept for
    ''' missing, non-positive or unparseable settings, and it lets an OleDbCommand wait without
    ''' limit.
    ''' </summary>
    Private mnCommandTimeout As Integer = 0

    ''' <summary>
    ''' Decrypted from sam.ini's evlavel and tdf keys, and put into the connection string only when
    ''' Windows logon is off.
    ''' </summary>
    Private msEvlavelUser As String = String.Empty
    Private msEvlavelPassword As String = String.Empty


    ''' <summary>
    ''' Exceptions from closing, disposing or opening connections in EvlavelConnection are added
    ''' here instead of being thrown to the caller.
    ''' </summary>
    Private moExceptionList As New List(Of Exception)

    ''' <summary>
    ''' Locates the console and the sam.ini beside the exe path, reads the [database] and [case]
    ''' settings, and builds the connection string. The outcome is left in the error code and
    ''' message; no connection is opened here.
    ''' </summary>
    Sub New()

        ClearKHError()
        msError = ""



        'get Evlavel console
        msEvlavelConsole = EvlavelConsole()

        ' Stops if the console lookup itself recorded an error.
        If mnErrorCode <> 0 Then Exit Sub

        ' An empty console records UnableToLocateConsole without exiting at once. The nonzero code
        ' then ends construction at the next check, so the exe path is never used.
        If String.IsNullOrEmpty(msEvlavelConsole) Then
            msEvlavelConsole = ""
            mnErrorCode = KHErrorCodes.UnableToLocateConsole
            msError = "Cannot locate Console"
        End If

        msExePath = EvlavelExePath()

        ' Reached with a nonzero code either from the exe path lookup or from the missing console
        ' above.
        If mnErrorCode <> 0 Then Exit Sub

        If String.IsNullOrEmpty(msExePath) Then msExePath = ""

        ' Builds the settings path from the exe folder, adding a backslash only when it is
        ' missing: "C:\App" and "C:\App\" both give "C:\App\sam.ini". A file that does not exist
        ' counts the same as having no exe path.
        If msExePath = "" Then
            msEvlavelSAMIni = ""
        Else
            msEvlavelSAMIni = msExePath
            If Right$(msEvlavelSAMIni, 1) <> "\" Then
                msEvlavelSAMIni = msEvlavelSAMIni & "\"
            End If
            msEvlavelSAMIni = msEvlavelSAMIni & "sam.ini"

            If Not IO.File.Exists(msEvlavelSAMIni) Then msEvlavelSAMIni = ""
        End If

        mbWindowsLogon = False
        ' Without sam.ini every setting falls back to empty or default, no connection string is
        ' built and no error is recorded here.
        If msEvlavelSAMIni = "" Then

            msEvlavelServer = ""
            msDatabase = ""
            msEvlavelPort = ""
            msDocumentNamingMethod = ""
            ' Only the text is set here; moIsolationLevel keeps its field default, which is the
            ' same level.
            msIsolationLevel = "READ UNCOMMITTED"
            mnCommandTimeout = 0
            mbWindowsLogon = False
        Else   'have sam.ini
            Dim snResult As String = "0"

            ' Each read below first records NoConnectionInfo with a message naming the step. An
            ' Exit Sub inside that step therefore leaves that record as the constructor's result.
            SetKHError(KHErrorCodes.NoConnectionInfo, "Check Windows Logon Setting")
            Try
                snResult = Space$(256)
                Dim lnSize As Integer = 256
                Dim ret As Integer
                Dim sSectionName As String = "database"
                Dim sKey As String = "WindowsLogon"
                Dim sDefault As String = ""
                ' GetPrivateProfileString fills the 256-space buffer and returns the count of
                ' characters copied, so Left$ drops the padding: a stored value of "1" returns 1
                ' and leaves "1".
                ret = GetPrivateProfileString(sSectionName, sKey, sDefault, snResult, lnSize, msEvlavelSAMIni)
                snResult = Left$(snResult, ret)

            Catch ex As Exception
                snResult = "0"
            End Try
            ' Only the exact text "1" turns Windows logon on; a missing key, a read failure or any
            ' other value leaves it off.
            If snResult = "1" Then mbWindowsLogon = True


            SetKHError(KHErrorCodes.NoConnectionInfo, "Check Evlavel User")
            Dim sKHUser As String
            Try
                sKHUser = Space$(256)
                Dim lnSize As Integer = 256
                Dim ret As Integer
                Dim sSectionName As String = "database"
                Dim sKey As String = "evlavel"
                Dim sDefault As String = ""
                ret = GetPrivateProfileString(sSectionName, sKey, sDefault, sKHUser, lnSize, msEvlavelSAMIni)
                sKHUser = Left$(sKHUser, ret)

            Catch ex As Exception
                sKHUser = String.Empty
            End Try
            If String.IsNullOrEmpty(sKHUser) Then
                'use default
                msEvlavelUser = KDEncryption.Decrypt("")
            Else
                ' The value must be Encrypt's output. Decrypt returns an empty string for text it
                ' cannot decode or decrypt, so a plain-text user here becomes empty.
                msEvlavelUser = KDEncryption.Decrypt(sKHUser)
            End If


            SetKHError(KHErrorCodes.NoConnectionInfo, "Check TDF")
            Dim sTDF As String
            Try
                sTDF = Space$(256)
                Dim lnSize As Integer = 256
                Dim ret As Integer
                Dim sSectionName As String = "database"
                Dim sKey As String = "tdf"
                Dim sDefault As String = ""
                ret = GetPrivateProfileString(sSectionName, sKey, sDefault, sTDF, lnSize, msEvlavelSAMIni)
                sTDF = Left$(sTDF, ret)

            Catch ex As Exception
                sTDF = String.Empty
            End Try
            If String.IsNullOrEmpty(sTDF) Then
                'use default
                msEvlavelPassword = KDEncryption.Decrypt("<encrypted-default-password>")
            Else
                ' Same rule as for the user: a tdf value that Decrypt cannot handle gives an empty
                ' password.
                msEvlavelPassword = KDEncryption.Decrypt(sTDF)
            End If


            SetKHError(KHErrorCodes.NoConnectionInfo, "Trying to read Server")
            Try
                msEvlavelServer = Space$(256)
                Dim lnSize As Integer = 256
                Dim ret As Integer
                Dim sSectionName As String = "database"
                Dim sKey As String = "server"
                Dim sDefault As String = ""
                ret = GetPrivateProfileString(sSectionName, sKey, sDefault, msEvlavelServer, lnSize, msEvlavelSAMIni)
                msEvlavelServer = Left$(msEvlavelServer, ret)

            Catch ex As Exception
                ' A read failure appends the exception to the message and ends construction with
                ' the "Trying to read Server" record, so no connection string is built.
                msError &= vbCrLf & ex.ToString & " - " & ex.Message
                msEvlavelServer = ""
                Exit Sub
            End Try

            ' The server is required: an empty value ends construction before the database, port
            ' and later keys are read. The note is appended to the existing message with no line
            ' break.
            If msEvlavelServer = "" Then
                msError &= "Read was not successful. No error returned."
                Exit Sub
            End If

            SetKHError(KHErrorCodes.NoConnectionInfo, "Trying to read Database")
            Try
                msDatabase = Space$(256)
                Dim lnSize As Integer = 256
                Dim ret As Integer
                Dim sSectionName As String = "database"
                Dim sKey As String = "database"
                Dim sDefault As String = ""
                ret = GetPrivateProfileString(sSectionName, sKey, sDefault, msDatabase, lnSize, msEvlavelSAMIni)
                msDatabase = Left$(msDatabase, ret)

            Catch ex As Exception
                msError &= vbCrLf & ex.ToString & " - " & ex.Message
                msDatabase = ""
                Exit Sub
            End Try
            ' The database is required in the same way as the server, with the same early exit.
            If msDatabase = "" Then
                msError &= "Read was not successful. No error returned."
                Exit Sub
            End If

            SetKHError(KHErrorCodes.NoConnectionInfo, "Trying to read Port")
            Try
                msEvlavelPort = Space$(256)
                Dim lnSize As Integer = 256
                Dim ret As Integer
                Dim sSectionName As String = "database"
                Dim sKey As String = "port"
                Dim sDefault As String = ""
                ret = GetPrivateProfileString(sSectionName, sKey, sDefault, msEvlavelPort, lnSize, msEvlavelSAMIni)
                msEvlavelPort = Left$(msEvlavelPort, ret)
            Catch ex As Exception
                ' The port is optional; a failure leaves it empty, and the connection string then
                ' carries the server name alone.
                msEvlavelPort = ""
            End Try


            '' Read the document naming method preference

            SetKHError(KHErrorCodes.NoConnectionInfo, "Trying to read Document Naming Method")
            Try
                Dim lnSize As Integer = 256
                Dim ret As Integer
                msDocumentNamingMethod = Space$(256)
                Dim sSectionName As String = "case"
                Dim sKey As String = "documentnamingmethod"
                Dim sDefault As String = ""
                ret = GetPrivateProfileString(sSectionName, sKey, sDefault, msDocumentNamingMethod, lnSize, msEvlavelSAMIni)
                msDocumentNamingMethod = Left$(msDocumentNamingMethod, ret)

            Catch ex As Exception
                ' Unlike a port failure, a failed naming-method read ends construction before the
                ' connection string is built.
                msError &= vbCrLf & ex.ToString & " - " & ex.Message
                msDocumentNamingMethod = ""
                Exit Sub
            End Try

            ' These keep every part non-Nothing before GetEvlavelConnectionString concatenates
            ' them.
            If String.IsNullOrEmpty(msEvlavelServer) Then msEvlavelServer = ""
            If String.IsNullOrEmpty(msDatabase) Then msDatabase = ""
            If String.IsNullOrEmpty(msEvlavelPort) Then msEvlavelPort = ""
            If String.IsNullOrEmpty(msDocumentNamingMethod) Then msDocumentNamingMethod = ""

            Dim blSavedValues As Boolean = False
            ' The connection string is built here, before the isolation level and timeout are
            ' read, because it uses neither of them. Its result is kept in blSavedValues because
            ' the reads below set the error again.
            If GetEvlavelConnectionString() Then
                blSavedValues = True
                ClearKHError()
            End If


            SetKHError(KHErrorCodes.NoConnectionInfo, "Trying to read Isolation Level")
            Try
                msIsolationLevel = Space$(256)
                Dim lnSize As Integer = 256
                Dim ret As Integer
                Dim sSectionName As String = "database"
                Dim sKey As String = "ISOLATION_LEVEL"
                ' The default applies when the key is missing, so an absent ISOLATION_LEVEL gives
                ' READ UNCOMMITTED.
                Dim sDefault As String = "READ UNCOMMITTED"
                ret = GetPrivateProfileString(sSectionName, sKey, sDefault, msIsolationLevel, lnSize, msEvlavelSAMIni)
                msIsolationLevel = Left$(msIsolationLevel, ret)
            Catch ex As Exception
                msError &= vbCrLf & ex.ToString & " - " & ex.Message
                msIsolationLevel = "READ UNCOMMITTED"
            End Try

            ' Upper-casing lets "read committed" match. Any unknown text, such as "CHAOS", falls
            ' to Case Else, which resets both the text and the level to READ UNCOMMITTED.
            msIsolationLevel = msIsolationLevel.ToUpper

            Select Case msIsolationLevel
                Case "READ COMMITTED"
                    moIsolationLevel = IsolationLevel.ReadCommitted
                Case "READ UNCOMMITTED"
                    moIsolationLevel = IsolationLevel.ReadUncommitted
                Case "REPEATABLE READ"
                    moIsolationLevel = IsolationLevel.RepeatableRead
                Case "SERIALIZABLE"
                    moIsolationLevel = IsolationLevel.Serializable
                Case "SNAPSHOT"
                    moIsolationLevel = IsolationLevel.Snapshot
                Case Else
                    msIsolationLevel = "READ UNCOMMITTED"
                    moIsolationLevel = IsolationLevel.ReadUncommitted
            End Select

            'Evlavel command timeout value, read from the lock timeout setting.
            SetKHError(KHErrorCodes.NoConnectionInfo, "Trying to read Lock Timeout")
            ' The command timeout comes from the LockTimeOut key, with "0" when the key is missing
            ' or the read fails.
            Dim snCommandTimeout As String = "0"
            Try
                snCommandTimeout = Space$(256)
                Dim lnSize As Integer = 256
                Dim ret As Integer
                Dim sSectionName As String = "database"
                Dim sKey As String = "LockTimeOut"
                Dim sDefault As String = "0"
                ret = GetPrivateProfileString(sSectionName, sKey, sDefault, snCommandTimeout, lnSize, msEvlavelSAMIni)
                snCommandTimeout = Left$(snCommandTimeout, ret)
            Catch ex As Exception
                msError &= vbCrLf & ex.ToString & " - " & ex.Message
                snCommandTimeout = "0"
            End Try
            Try
                ' CInt parses the text: "30" gives 30, "2.6" rounds to 3, and "-5" is raised to 0.
                ' Text that cannot be converted throws, is ignored, and leaves the timeout at its
                ' earlier value.
                mnCommandTimeout = CInt(snCommandTimeout)
                If mnCommandTimeout <= 0 Then mnCommandTimeout = 0
            Catch
            End Try

            ' The final state depends only on whether a connection string was built. Success
            ' clears the records left by the isolation and timeout reads; failure replaces them
            ' with UnableToBuildConnectionString.
            If blSavedValues Then
                ClearKHError()
            Else
                SetKHError(KHErrorCodes.UnableToBuildConnectionString, "Unable to build connection string")
            End If
        End If  'End sam.ini exists

    End Sub

    ''' <summary>
    ''' Builds msConnectionString for the first OLE DB provider whose key exists under
    ''' HKEY_CLASSES_ROOT, trying SQLNCLI12, SQLNCLI11, SQLNCLI10, SQLNCLI9, SQLNCLI and SQLOLEDB in
    ''' that order. Suppose only SQLNCLI11 is present, with server SRV, port 1433, database DB and
    ''' SQL logon. That gives "Provider=SQLNCLI11;Server=SRV,1433;Database=DB;Uid=user;Pwd=pass;".
    ''' </summary>
    Private Function GetEvlavelConnectionString() As Boolean
        ' A string already built is kept, so later calls neither probe the registry again nor pick
        ' up changed settings.
        If Not String.IsNullOrEmpty(msConnectionString) Then Return True


        Dim oRegistryKey As Microsoft.Win32.RegistryKey = Nothing
        Try
            ' The key is opened only to test that the provider is registered; it is closed at
            ' once.
            oRegistryKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("SQLNCLI12", Microsoft.Win32.RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception
            oRegistryKey = Nothing
        End Try
        If Not oRegistryKey Is Nothing Then
            oRegistryKey.Close()
            ClearKHError()
            msConnectionString = "Provider=SQLNCLI12;Server=" & msEvlavelServer
            ' A port is appended after a comma, the server,port form that SQL Server clients
            ' accept.
            If Not String.IsNullOrEmpty(msEvlavelPort) Then
                msConnectionString = msConnectionString & "," & msEvlavelPort
            End If
            msConnectionString = msConnectionString & ";Database=" & msDatabase & ";"
            ' Windows logon uses Trusted_Connection and leaves the decrypted user and password out
            ' of the string.
            If mbWindowsLogon Then
                msConnectionString = msConnectionString & "Trusted_Connection=Yes;"
            Else
                msConnectionString = msConnectionString & "Uid=" & msEvlavelUser & ";" & "Pwd=" & msEvlavelPassword & ";"
            End If
            msProvider = "SQLNCLI12"
            Return True
        Else
            Try
                oRegistryKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("SQLNCLI11", Microsoft.Win32.RegistryKeyPermissionCheck.ReadSubTree)
            Catch ex As Exception
                oRegistryKey = Nothing
            End Try
            If Not oRegistryKey Is Nothing Then
                oRegistryKey.Close()
                ClearKHError()
                msConnectionString = "Provider=SQLNCLI11;Server=" & msEvlavelServer
                If Not String.IsNullOrEmpty(msEvlavelPort) Then
                    msConnectionString = msConnectionString & "," & msEvlavelPort
                End If
                msConnectionString = msConnectionString & ";Database=" & msDatabase & ";"
                If mbWindowsLogon Then
                    msConnectionString = msConnectionString & "Trusted_Connection=Yes;"
                Else
                    msConnectionString = msConnectionString & "Uid=" & msEvlavelUser & ";" & "Pwd=" & msEvlavelPassword & ";"
                End If
                msProvider = "SQLNCLI11"
                Return True
            Else

                Try
                    oRegistryKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("SQLNCLI10", Microsoft.Win32.RegistryKeyPermissionCheck.ReadSubTree)
                Catch ex As Exception
                    oRegistryKey = Nothing
                End Try
                If Not oRegistryKey Is Nothing Then
                    oRegistryKey.Close()
                    ClearKHError()
                    msConnectionString = "Provider=SQLNCLI10;Server=" & msEvlavelServer
                    If Not String.IsNullOrEmpty(msEvlavelPort) Then
                        msConnectionString = msConnectionString & "," & msEvlavelPort
                    End If
                    msConnectionString = msConnectionString & ";Database=" & msDatabase & ";"
                    If mbWindowsLogon Then
                        msConnectionString = msConnectionString & "Trusted_Connection=Yes;"
                    Else
                        msConnectionString = msConnectionString & "Uid=" & msEvlavelUser & ";" & "Pwd=" & msEvlavelPassword & ";"
                    End If
                    msProvider = "SQLNCLI10"
                    Return True
                Else
                    Try
                        oRegistryKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("SQLNCLI9", Microsoft.Win32.RegistryKeyPermissionCheck.ReadSubTree)
                    Catch ex As Exception
                        oRegistryKey = Nothing
                    End Try
                    If Not oRegistryKey Is Nothing Then
                        oRegistryKey.Close()
                        ClearKHError()
                        ' A SQLNCLI9 key still yields the provider name SQLNCLI, both in the
                        ' string and in msProvider.
                        msConnectionString = "Provider=SQLNCLI;Server=" & msEvlavelServer
                        If Not String.IsNullOrEmpty(msEvlavelPort) Then
                            msConnectionString = msConnectionString & "," & msEvlavelPort
                        End If
                        msConnectionString = msConnectionString & ";Database=" & msDatabase & ";"
                        If mbWindowsLogon Then
                            msConnectionString = msConnectionString & "Trusted_Connection=Yes;"
                        Else
                            msConnectionString = msConnectionString & "Uid=" & msEvlavelUser & ";" & "Pwd=" & msEvlavelPassword & ";"
                        End If
                        msProvider = "SQLNCLI"
                        Return True
                    Else

                        Try
                            oRegistryKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("SQLNCLI", Microsoft.Win32.RegistryKeyPermissionCheck.ReadSubTree)
                        Catch ex As Exception
                            oRegistryKey = Nothing
                        End Try
                        If Not oRegistryKey Is Nothing Then
                            oRegistryKey.Close()
                            ClearKHError()
                            msConnectionString = "Provider=SQLNCLI;Server=" & msEvlavelServer
                            If Not String.IsNullOrEmpty(msEvlavelPort) Then
                                msConnectionString = msConnectionString & "," & msEvlavelPort
                            End If
                            msConnectionString = msConnectionString & ";Database=" & msDatabase & ";"
                            If mbWindowsLogon Then
                                msConnectionString = msConnectionString & "Trusted_Connection=Yes;"
                            Else
                                msConnectionString = msConnectionString & "Uid=" & msEvlavelUser & ";" & "Pwd=" & msEvlavelPassword & ";"
                            End If
                            msProvider = "SQLNCLI"
                            Return True
                        Else
                            Try
                                oRegistryKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("SQLOLEDB", Microsoft.Win32.RegistryKeyPermissionCheck.ReadSubTree)
                            Catch ex As Exception
                                oRegistryKey = Nothing
                            End Try
                            If Not oRegistryKey Is Nothing Then
                                oRegistryKey.Close()
                                ClearKHError()
                                ' SQLOLEDB uses the Data Source, Initial Catalog, User Id and
                                ' Password keywords in place of Server, Database, Uid and Pwd.
                                msConnectionString = "Provider=SQLOLEDB;Data Source=" & msEvlavelServer
                                If Not String.IsNullOrEmpty(msEvlavelPort) Then
                                    msConnectionString = msConnectionString & "," & msEvlavelPort
                                End If
                                msConnectionString = msConnectionString & ";Initial Catalog=" & msDatabase & ";"
                                If mbWindowsLogon Then
                                    msConnectionString = msConnectionString & "Trusted_Connection=Yes;"
                                Else
                                    msConnectionString = msConnectionString & "User Id=" & msEvlavelUser & ";" & "Password=" & msEvlavelPassword & ";"
                                End If
                                msProvider = "SQLOLEDB"
                                Return True
                            Else
                                ' With no provider registered, msConnectionString stays unset and
                                ' the error records why.
                                SetKHError(KHErrorCodes.UnableToBuildConnectionString, "Unable to build connection string")

                                Return False
                            End If

                        End If

                    End If

                End If

            End If

        End If

    End Function
    ''' <summary>
    ''' Returns the cached connection while it is open. Otherwise it discards a closed or broken
    ''' one, opens a fresh one from msConnectionString, runs the stored procedure once on it and
    ''' caches it. It returns Nothing when there is no connection string or Open fails, with the
    ''' error and moExceptionList holding the cause.
    ''' </summary>
    Public Function EvlavelConnection() As OleDb.OleDbConnection

        If Not moConn Is Nothing Then
            If moConn.State = ConnectionState.Open Then
                ClearKHError()
                Return moConn
            Else    'I can rebuild a lost connection
                ' A cached connection that is no longer open is closed, disposed and dropped. Each
                ' step is caught separately, so one failure does not stop the others.
                SetKHError(KHErrorCodes.ConnectionFailure, "Connection closed or broken")
                Try
                    moConn.Close()
                Catch ex As Exception
                    moExceptionList.Add(ex)
                End Try
                Try
                    moConn.Dispose()
                Catch ex As Exception
                    moExceptionList.Add(ex)
                End Try
                Try
                    moConn = Nothing
                Catch ex As Exception
                    moExceptionList.Add(ex)
                End Try
            End If
        Else
            ' This record remains only if the check below finds no connection string; otherwise a
            ' later step replaces or clears it.
            SetKHError(KHErrorCodes.ConnectionFailure, "Invalid connection string")
        End If
        ' Without a connection string there is nothing to open, so the caller gets Nothing along
        ' with the error set above.
        If String.IsNullOrEmpty(msConnectionString) Then Return Nothing


        Dim oConn As OleDb.OleDbConnection = Nothing
        Dim bContinue As Boolean = False
        Try
            ' Set before Open, so that a failure leaves a message naming the provider, server and
            ' database. Success clears it further down.
            SetKHError(KHErrorCodes.ConnectionFailure, "Connection failed: " & msProvider & " " & msEvlavelServer & " " & msDatabase)
            oConn = New OleDb.OleDbConnection
            oConn.ConnectionString = msConnectionString
            oConn.Open()
        Catch ex As Exception
            moExceptionList.Add(ex)
            bContinue = True
        End Try
        ' A connection that failed to open is closed if needed and disposed, so a half-opened
        ' object is never cached.
        If bContinue Then
            Try
                If Not oConn Is Nothing Then
                    If oConn.State = ConnectionState.Open Then
                        oConn.Close()
                    End If
                    oConn.Dispose()
                End If
            Catch ex As Exception
            End Try
            oConn = Nothing
        End If
        If oConn Is Nothing Then Return Nothing

        ' Each newly opened connection runs [dbo].[ky_NETSPRemoveBlockers] once with the
        ' configured timeout. Every failure in building, running or disposing the command is
        ' swallowed, so the connection is returned either way.
        Try
            If oConn.State = ConnectionState.Open Then
                Dim oCmd As OleDb.OleDbCommand = Nothing
                Try
                    oCmd = New OleDb.OleDbCommand("[dbo].[ky_NETSPRemoveBlockers]", oConn)
                    oCmd.CommandType = CommandType.StoredProcedure
                    oCmd.CommandTimeout = mnCommandTimeout
                Catch ex As Exception
                    Try
                        oCmd.Dispose()
                        oCmd = Nothing
                    Catch ex2 As Exception
                    End Try
                End Try
                If Not oCmd Is Nothing Then
                    Try
                        oCmd.ExecuteNonQuery()
                    Catch
                    End Try
                    Try
                        oCmd.Dispose()
                    Catch
                    End Try
                    oCmd = Nothing
                End If
            End If
        Catch
        End Try

        ' Reached only with an open connection, which is cached so the next call returns it
        ' without reopening.
        ClearKHError()
        moConn = oConn
        Return oConn

    End Function

End Class
