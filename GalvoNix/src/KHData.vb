Imports System.Data.OleDb
Imports System.IO
Imports System.Security.Permissions
Imports System.Windows.Forms

Partial Public Class KHData
    Implements IDisposable

#Region " Class Members "
    ''' <summary>
    ''' Read as an INI file by CurrentLogon and EvlavelExePath. EvlavelExePath fills it from
    ''' EvlavelConsole when it is empty, but EvlavelConsole only reads it as a cache and never
    ''' stores the path it finds here.
    ''' </summary>
    Private msEvlavelConsole As String
    ''' <summary>
    ''' When this holds text, EvlavelExePath returns it at once without checking for sam.ini. A
    ''' folder that EvlavelExePath finds by searching is returned but not stored here.
    ''' </summary>
    Private msExePath As String
    Private msEvlavelSAMIni As String
    Private msEvlavelServer As String
    Private msDatabase As String
    Private msEvlavelPort As String
    Private msDocumentNamingMethod As String
    Private msApplicationName As String
    Private msActiveLogon As String
    Private msIsolationLevel As String
    Private msCurrentHandlerCode As String
    Private mbWindowsLogon As Boolean
    ''' <summary>
    ''' msError and mnErrorCode are set together by SetKHError and reset by ClearKHError. The folder
    ''' searches below also append exception text to msError while keeping the code already set.
    ''' </summary>
    Private msError As String
    Private mnErrorCode As Integer
    ''' <summary>
    ''' ConnectionIsOpen reports False both when this is Nothing and when it exists but is not in
    ''' the Open state.
    ''' </summary>
    Private moConn As OleDbConnection
    Private moTable As DataTable
    Private moRow As DataRow
    Private mnTableRowIndex As Integer
    Private strPageUrl As String
    Private strInnerException As String
    Private strStackTrace As String
    Private intUserId As Integer
    Private disposedValue As Boolean

    ''' <summary>
    ''' The ANSI API writes into the caller's preallocated string and returns the number of
    ''' characters copied, not counting the terminating null. Callers must size the buffer first and
    ''' then trim it to that count.
    ''' </summary>
    Private Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpSectionName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Shared fields belong to the type, not to an instance. A call to ApplicationName on one
    ''' KHData object therefore changes the connection string for every instance in the process.
    ''' </summary>
    Private Shared msConnectionString As String = Nothing
    Private Shared msProvider As String = Nothing
#End Region

    Public ReadOnly Property Evlavel() As String
        Get
            Return KDEncryption.Encrypt(msEvlavelUser)
        End Get
    End Property
    Public ReadOnly Property TDF() As String
        Get
            Return KDEncryption.Encrypt(msEvlavelPassword)
        End Get
    End Property
    ''' <summary>
    ''' The getter maps Nothing to "", so callers always get a string back.
    ''' </summary>
    Public Property CurrentHandlerCode() As String
        Get
            If String.IsNullOrEmpty(msCurrentHandlerCode) Then
                Return ""
            Else
                Return msCurrentHandlerCode
            End If
        End Get
        Set(value As String)
            ' The value is stored even when it is empty. For an empty value no statement runs, so
            ' any context info set earlier on the server session stays in place.
            msCurrentHandlerCode = value

            Dim sSql As String = ""
            If Not String.IsNullOrEmpty(value) Then
                ' Single quotes are doubled so the value stays inside the T-SQL literal; for
                ' example, O'Neil becomes 'O''Neil'. CONVERT to BINARY(128) matches the 128-byte
                ' size of CONTEXT_INFO. Longer text is truncated and shorter text is padded with
                ' zero bytes.
                sSql = "DECLARE @HandlerBin BINARY(128)" & vbCrLf &
                    "SET @HandlerBin = CONVERT(BINARY(128), '" & value.Replace("'", "''") & "')" & vbCrLf &
                    "SET CONTEXT_INFO @HandlerBin"
            End If

            If Not String.IsNullOrEmpty(sSql) Then
                ' CONTEXT_INFO belongs to the server session, so it only affects later statements
                ' that run on that same connection.
                ExecuteStatement(sSql, True)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The current connection is closed first so that the next connection is built from the
    ''' rewritten string. If the static string is empty, it is loaded before the Application Name
    ''' segment is replaced.
    ''' </summary>
    Public Sub ApplicationName(ByVal sName As String)
        Call CloseConnection()

        If String.IsNullOrEmpty(msConnectionString) Then msConnectionString = ""

        If msConnectionString = "" Then GetEvlavelConnectionString()

        Dim nIndex As Integer
        Dim sConnectionString As String

        Try
            ' Example: "Provider=P;Application Name=Old;" with sName "New" cuts at the last
            ' ";Application Name=" and keeps the semicolon, which gives "Provider=P;Application
            ' Name=New;". A match at index 0 is not cut because the check is nIndex > 0.
            nIndex = msConnectionString.LastIndexOf(";Application Name=")

            If nIndex > 0 Then
                sConnectionString = msConnectionString.Substring(0, nIndex + 1)
            Else
                sConnectionString = msConnectionString
            End If
        Catch ex As Exception
            ' If LastIndexOf throws, for instance because the string is still Nothing, the string
            ' is used as it is. The new segment is then simply appended.
            sConnectionString = msConnectionString
        End Try

        ' If there was no existing segment and the string does not end in ";", the new segment is
        ' joined directly to the last value.
        sConnectionString &= "Application Name=" & sName & ";"

        msConnectionString = sConnectionString
    End Sub
    Public Function KHErrorCode() As Integer
        Return mnErrorCode
    End Function
    Public Function KHError() As String
        If String.IsNullOrEmpty(msError) Then
            Return ""
        Else
            Return msError
        End If
    End Function
    ''' <summary>
    ''' Besides resetting the code and message, this replaces moExceptionList with a new empty list.
    ''' </summary>
    Private Sub ClearKHError()
        moExceptionList = New List(Of Exception)

        mnErrorCode = 0
        msError = ""
    End Sub
    Private Sub SetKHError(ByVal nCode As KHErrorCodes, ByVal sDesc As String)
        ' These placeholders are written before the Try. If the assignments below throw, the
        ' caller still sees -1 and this message instead of stale values.
        mnErrorCode = -1
        msError = "Cannot set error information"

        Try
            If String.IsNullOrEmpty(sDesc) Then
                msError = String.Empty
            Else
                msError = sDesc
            End If

            mnErrorCode = nCode
        Catch ex As Exception
        End Try
    End Sub
    Public Function ConnectionIsOpen() As Boolean
        If moConn Is Nothing Then
            Return False
        Else
            If moConn.State = ConnectionState.Open Then
                Return True
            Else
                Return False
            End If
        End If
    End Function
    Public Function EvlavelProvider() As String
        If String.IsNullOrEmpty(msProvider) Then
            Return ""
        Else
            Return msProvider
        End If
    End Function
    ''' <summary>
    ''' This accessor and the three that follow reset the error state as a side effect. Calling one
    ''' of them between a failing call and KHError loses that failure's details.
    ''' </summary>
    Public Function EvlavelServer() As String
        Call ClearKHError()

        If String.IsNullOrEmpty(msEvlavelServer) Then
            Return ""
        Else
            Return msEvlavelServer
        End If
    End Function
    Public Function Database() As String
        Call ClearKHError()

        If String.IsNullOrEmpty(msDatabase) Then
            Return ""
        Else
            Return msDatabase
        End If
    End Function
    Public Function EvlavelPort() As String
        Call ClearKHError()

        If String.IsNullOrEmpty(msEvlavelPort) Then
            Return ""
        Else
            Return msEvlavelPort
        End If
    End Function
    Public Function DocumentNamingMethod() As String
        Call ClearKHError()

        If String.IsNullOrEmpty(msDocumentNamingMethod) Then
            Return ""
        Else
            Return msDocumentNamingMethod
        End If
    End Function
    ''' <summary>
    ''' Unlike the other accessors, this can return Nothing because the stored value is not
    ''' normalised.
    ''' </summary>
    Public Property ActiveLogon() As String
        Get
            Return msActiveLogon
        End Get
        Set(ByVal sValue As String)
            msActiveLogon = sValue
        End Set
    End Property
    Public Function CurrentLogon() As String
        ' 6.4.9
#Region " CurrentLogon "
        ' This does not search for console.ini. If the path has not been filled in yet, it returns
        ' "".
        If String.IsNullOrEmpty(msEvlavelConsole) Then
            Return ""
        ElseIf msEvlavelConsole = "" Then
            Return ""
        Else
            Dim nCharacters As Integer

            Dim sData As String
            Dim lSize As Integer
            Dim sAppName As String
            Dim sKeyName As String
            Dim sDefault As String

            ' The API copies at most nSize - 1 characters plus a null into the buffer, so a longer
            ' CurrentLogon value comes back cut to 255 characters.
            sData = Space(256)
            lSize = 256
            sAppName = "console"
            sKeyName = "CurrentLogon"
            sDefault = ""
            nCharacters = GetPrivateProfileString(sAppName, sKeyName, sDefault, sData, lSize, msEvlavelConsole)

            ' Left trims the buffer to the returned count, which drops the padding spaces and the
            ' null. For example, a stored value "ABC" returns 3 and gives "ABC".
            sData = Left(sData, nCharacters)

            If String.IsNullOrEmpty(sData) Then
                sData = ""
            End If

            Return sData
        End If
#End Region

    End Function
    ''' <summary>
    ''' The lookup order is the cached msExePath, then the application's startup folder if it holds
    ''' sam.ini, then the ExePath key from console.ini if that folder holds sam.ini. Each stage sets
    ''' its error code beforehand, and finding a path clears it.
    ''' </summary>
    Public Function EvlavelExePath() As String
        ' 6.4.8
#Region " EvlavelExePath "
        Call ClearKHError()

        Dim sPath As String
        Dim sFolderPath As String
        Dim sCheckPath As String

        If String.IsNullOrEmpty(msExePath) Then
            sPath = ""
        Else
            sPath = msExePath
        End If

        If Not (sPath = "") Then
            ' We have the path in memory
            Return sPath
        End If

        SetKHError(KHErrorCodes.NoSamOnExePath, "Failed to retrieve sam.ini from Exe Path")

        sPath = ""

        If (sPath = "") Then
            ' Try app start up path. If that contains a sam.ini just go with that
            Try
                sFolderPath = Application.StartupPath

                If String.IsNullOrEmpty(sFolderPath) Then
                    sFolderPath = ""
                End If

                If Not (sFolderPath = "") Then
                    sCheckPath = sFolderPath

                    ' The backslash is added only to the probe path; for example, "C:\App" is
                    ' probed as "C:\App\sam.ini". The returned folder keeps its original form
                    ' without the trailing backslash.
                    If Not (Right(sCheckPath, 1) = "\") Then
                        sCheckPath &= "\"
                    End If

                    If File.Exists(sCheckPath & "sam.ini") Then
                        ' The path exists... so the sam.ini might procede it. If not it's not our
                        ' problem, we will fall back to using the Console.ini path in place of the
                        ' exe path
                        sPath = sFolderPath
                    End If
                End If
            Catch ex As Exception
                msError &= vbCrLf & ex.ToString & " - " & ex.Message
            End Try
        End If

        If (sPath = "") Then
            ' The first attempt at exe path lookup did not have the sam.ini
            SetKHError(KHErrorCodes.NoSamOnConsoleExePath, "Failed to retrieve sam.ini from Console Exe Path")

            Try
                If String.IsNullOrEmpty(msEvlavelConsole) Then
                    ' EvlavelConsole resets the error state and clears it again on success. After
                    ' that call, the NoSamOnConsoleExePath code set above no longer stands, and a
                    ' miss on sam.ini below returns "" with code 0. The console path found is
                    ' stored in msEvlavelConsole for later calls.
                    msEvlavelConsole = Me.EvlavelConsole()
                End If

                If Not String.IsNullOrEmpty(msEvlavelConsole) Then
                    Dim lCount As Integer
                    Dim nSize As Integer
                    Dim sAppName As String
                    Dim sKeyName As String
                    Dim sDefault As String

                    sFolderPath = Space(256)
                    nSize = 256
                    sAppName = "console"
                    sKeyName = "ExePath"
                    sDefault = ""
                    ' This uses the same 256-character buffer and trimming as CurrentLogon, here
                    ' reading the ExePath key of the console section.
                    lCount = GetPrivateProfileString(sAppName, sKeyName, sDefault, sFolderPath, nSize, msEvlavelConsole)
                    sFolderPath = Left(sFolderPath, lCount)
                    If String.IsNullOrEmpty(sFolderPath) Then
                        sFolderPath = ""
                    End If
                    If Not (sFolderPath = "") Then
                        sCheckPath = sFolderPath
                        If Not (Right(sCheckPath, 1) = "\") Then
                            sCheckPath &= "\"
                        End If
                        If File.Exists(sCheckPath & "sam.ini") Then
                            sPath = sFolderPath
                        End If
                    End If
                End If
            Catch ex As Exception
                msError &= vbCrLf & ex.ToString & " - " & ex.Message
            End Try
        End If

        ' Clears the codes set by the earlier stages, so a successful lookup leaves no error
        ' behind.
        If Not (sPath = "") Then
            Call ClearKHError()
        End If

        Return sPath
#End Region

    End Function
    ''' <summary>
    ''' The search order is LocalAppData\VirtualStore\Windows, UserProfile\Windows, the Windows
    ''' folder, AppData\Evlavel, and LocalAppData\Microsoft\Windows. The first match wins. Only the
    ''' first two locations are searched recursively when no top-level file exists.
    ''' </summary>
    Public Function EvlavelConsole() As String
        ' 6.4.8
#Region " EvlavelConsole "
        Call ClearKHError()

        Dim sEvlavelConsole As String

        Dim vFiles As String()

        Dim sPath As String
        Dim sLocalAppDataPath As String
        Dim sAppDataRoamingPath As String
        Dim sUserProfilePath As String
        Dim sWindowsPath As String

        If String.IsNullOrEmpty(msEvlavelConsole) Then
            sEvlavelConsole = ""
        Else
            sEvlavelConsole = msEvlavelConsole
        End If

        ' Assigning to the function name and then calling Exit Function returns the cached path,
        ' after ClearKHError has already run.
        If Not (sEvlavelConsole = "") Then
            EvlavelConsole = sEvlavelConsole
            Exit Function
        End If

        ' START: O/S-Independent 
        ' START: CSIDL_LOCAL_APPDATA Search
        SetKHError(KHErrorCodes.NoConsole, "Error locating Local App Data")

        Try
            sLocalAppDataPath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        Catch ex As Exception
            msError &= vbCrLf & ex.ToString & " - " & ex.Message
            Return ""
        End Try

        sPath = sLocalAppDataPath

        ' If the folder lookup returns "", sPath stays "". Directory.Exists("") is False, so this
        ' location is skipped.
        If Not (sPath = "") Then
            If Not (Right(sPath, 1) = "\") Then
                sPath &= "\"
            End If
            sPath &= "VirtualStore\Windows"
        End If

        ' Look in local app data
        SetKHError(KHErrorCodes.NoConsole, "Error searching Local App Data")

        Try
            If Directory.Exists(sPath) Then
                ' The top-level search runs first so that a direct hit avoids a full recursive
                ' walk. With AllDirectories, vFiles(0) is simply the first file the file system
                ' lists.
                vFiles = Directory.GetFiles(sPath, "console.ini", SearchOption.TopDirectoryOnly)
                If vFiles.Count = 0 Then
                    vFiles = Directory.GetFiles(sPath, "console.ini", SearchOption.AllDirectories)
                End If
                If vFiles.Count > 0 Then
                    sEvlavelConsole = vFiles(0)
                End If
            End If
        Catch ex As Exception
            ' Any exception here, such as an access error raised during the recursive walk,
            ' returns "" at once. The remaining locations are then never searched.
            msError &= vbCrLf & ex.ToString & " - " & ex.Message
            Return ""
        End Try

        ' END:   CSIDL_LOCAL_APPDATA Search

        ' START: CSIDL_USERPROFILE Search
        If (sEvlavelConsole = "") Then
            SetKHError(KHErrorCodes.NoConsole, "Error locating UserProfile folder")

            Try
                sPath = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
            Catch ex As Exception
                msError &= vbCrLf & ex.ToString & " - " & ex.Message
                Return ""
            End Try

            sUserProfilePath = sPath

            If Not (sUserProfilePath = "") Then
                If Not (Right(sUserProfilePath, 1) = "\") Then
                    sUserProfilePath &= "\"
                End If
                sUserProfilePath &= "Windows"
            End If

            ' Look in user profile
            SetKHError(KHErrorCodes.NoConsole, "Error searching UserProfile folder")
            Try
                If Directory.Exists(sUserProfilePath) Then
                    vFiles = Directory.GetFiles(sUserProfilePath, "console.ini", SearchOption.TopDirectoryOnly)
                    If vFiles.Count = 0 Then
                        vFiles = Directory.GetFiles(sUserProfilePath, "console.ini", SearchOption.AllDirectories)
                    End If
                    If vFiles.Count > 0 Then
                        sEvlavelConsole = vFiles(0)
                    End If
                End If
            Catch ex As Exception
                msError &= vbCrLf & ex.ToString & " - " & ex.Message
                Return ""
            End Try
        End If

        ' END:   CSIDL_USERPROFILE Search

        ' START: CSIDL_WINDOWS Search
        If (sEvlavelConsole = "") Then
            SetKHError(KHErrorCodes.NoConsole, "Error locating Windows folder")
            Try
                sPath = Environment.GetFolderPath(Environment.SpecialFolder.Windows)
            Catch ex As Exception
                msError &= vbCrLf & ex.ToString & " - " & ex.Message
                Return ""
            End Try

            ' Nothing is appended here, because console.ini is searched directly in the Windows
            ' folder itself.
            sWindowsPath = sPath

            ' Look in windows                     
            SetKHError(KHErrorCodes.NoConsole, "Error searching Windows folder")
            Try
                If Directory.Exists(sWindowsPath) Then
                    vFiles = Directory.GetFiles(sWindowsPath, "console.ini", SearchOption.TopDirectoryOnly)
                    If vFiles.Count > 0 Then
                        sEvlavelConsole = vFiles(0)
                    End If
                End If
            Catch ex As Exception
                msError &= vbCrLf & ex.ToString & " - " & ex.Message
                Return ""
            End Try
        End If

        ' END:   CSIDL_WINDOWS Search

        ' START: CSIDL_APPDATA Search
        If (sEvlavelConsole = "") Then
            SetKHError(KHErrorCodes.NoConsole, "Error locating AppData roaming folder")
            Try
                sPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
            Catch ex As Exception
                msError &= vbCrLf & ex.ToString & " - " & ex.Message
                Return ""
            End Try

            sAppDataRoamingPath = sPath

            If Not (sAppDataRoamingPath = "") Then
                If Not (Right(sAppDataRoamingPath, 1) = "\") Then
                    sAppDataRoamingPath &= "\"
                End If
                sAppDataRoamingPath &= "Evlavel"
            End If

            ' Look in appdata
            SetKHError(KHErrorCodes.NoConsole, "Error searching AppData roaming folder")
            Try
                If Directory.Exists(sAppDataRoamingPath) Then
                    vFiles = Directory.GetFiles(sAppDataRoamingPath, "console.ini", SearchOption.TopDirectoryOnly)
                    If vFiles.Count > 0 Then
                        sEvlavelConsole = vFiles(0)
                    End If
                End If
            Catch ex As Exception
                msError &= vbCrLf & ex.ToString & " - " & ex.Message
                Return ""
            End Try
        End If

        ' END:   CSIDL_APPDATA Search

        ' START: CSIDL_LOCALAPPDATA Search
        If (sEvlavelConsole = "") Then
            ' This reuses the LocalAppData path read in the first step instead of asking the
            ' system for it again.
            sPath = sLocalAppDataPath

            If Not (sPath = "") Then
                If Not (Right(sPath, 1) = "\") Then
                    sPath &= "\"
                End If
                sPath &= "Microsoft\Windows"
            End If

            SetKHError(KHErrorCodes.NoConsole, "Error searching Local App Data ""Microsoft\Windows"" folder")
            Try
                If Directory.Exists(sPath) Then
                    vFiles = Directory.GetFiles(sPath, "console.ini", SearchOption.TopDirectoryOnly)
                    If vFiles.Count > 0 Then
                        sEvlavelConsole = vFiles(0)
                    End If
                End If
            Catch ex As Exception
                msError &= vbCrLf & ex.ToString & " - " & ex.Message
                Return ""
            End Try
        End If

        ' END:   CSIDL_LOCALAPPDATA Search

        If (sEvlavelConsole = "") Then
            ' On failure the NoConsole code remains with this message. On success all error state
            ' set by the earlier steps is cleared.
            SetKHError(KHErrorCodes.NoConsole, "No console found on system. No other errors.")
        Else
            Call ClearKHError()
        End If

        Return sEvlavelConsole

        ' END: O/S-Independent 
#End Region

    End Function
End Class
