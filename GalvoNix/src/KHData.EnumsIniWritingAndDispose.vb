' Writes values into INI files, and defines the error codes and file-location choices that go with
' that. SetINIValue works out the target path from the chosen location, creates the file if it is
' missing, and then writes one key through the Win32 ANSI profile API. It reports each failure
' stage with its own SetIniErrors code rather than throwing. Dispose releases the moTable and
' moConn fields of the class. ListParameters turns an OleDb parameter array into readable text.
Imports System.IO


Partial Public Class KHData : Implements IDisposable

#Region "Enums"

    ''' <summary>
    ''' Numbering starts at 1, so the remaining members run from 2 to 9 in declaration order.
    ''' </summary>
    Private Enum KHErrorCodes
        NoSamOnExePath = 1
        NoSamOnConsoleExePath
        NoConsole
        NoConnectionInfo
        UnableToBuildConnectionString
        ConnectionFailure
        DataError
        CommandFailure
        UnableToLocateConsole
    End Enum

    ''' <summary>
    ''' Success is 0, and each later member marks the stage of SetINIValue that failed.
    ''' </summary>
    Public Enum SetIniErrors
        Success = 0
        SAMIniNotSet
        CannotDetermineIniFileOnSAMPath
        ConsoleIniNotSet
        CannotDetermineIniFileOnConsolePath
        IniFileDoesNotExist
        CannotDetermineIniFileExistence
        WriteFailureFalse
        WriteFailureCatch
    End Enum

    ''' <summary>
    ''' ExePath and ConsolePath place IniFile in the folder of the matching stored path.
    ''' AbsolutePath matches no Case, so IniFile is used unchanged.
    ''' </summary>
    Public Enum INIFileLocations
        ExePath
        ConsolePath
        AbsolutePath
    End Enum

#End Region


#Region "API"

#Region " API Declares for Retrieving Info from INI Files "

    ''' <summary>
    ''' This is the ANSI variant, and it returns True when the write succeeds.
    ''' </summary>
    Private Declare Function WritePrivateProfileString Lib "kernel32" _
        Alias "WritePrivateProfileStringA" _
           (ByVal sSection As String, _
            ByVal sKeyName As String, _
            ByVal lpString As String, _
            ByVal lpFileName As String) As Boolean

#End Region

#End Region


#Region "Properties"
#End Region
	

#Region "Privates"
#End Region


#Region "Public methods"

    ''' <summary>
    ''' Here sValue is the key name and sContent is the text stored under it in section sSection.
    ''' </summary>
    Public Function SetINIValue(ByVal Where As INIFileLocations, ByVal IniFile As String, ByVal sSection As String, ByVal sValue As String, ByVal sContent As String) As SetIniErrors
        Select Case Where
            Case INIFileLocations.ExePath
                If String.IsNullOrEmpty(msEvlavelSAMIni) Then
                    Return SetIniErrors.SAMIniNotSet
                End If
                Try
                    ' ".ini" is appended only when it appears nowhere in the name, compared
                    ' case-insensitively. For example, "settings" becomes "settings.ini", while
                    ' "a.ini.bak" is left unchanged.
                    If IniFile.IndexOf(".ini", StringComparison.CurrentCultureIgnoreCase) < 0 Then IniFile &= ".ini"
                    ' This keeps the folder up to and including its last backslash. For example,
                    ' "C:\App\sam.exe" with "settings.ini" gives "C:\App\settings.ini". With no
                    ' backslash, LastIndexOf returns -1, so only the file name remains.
                    IniFile = msEvlavelSAMIni.Substring(0, msEvlavelSAMIni.LastIndexOf("\") + 1) & IniFile
                Catch
                    Return SetIniErrors.CannotDetermineIniFileOnSAMPath
                End Try
            Case INIFileLocations.ConsolePath
                If String.IsNullOrEmpty(msEvlavelConsole) Then
                    Return SetIniErrors.ConsoleIniNotSet
                End If
                Try
                    If IniFile.IndexOf(".ini", StringComparison.CurrentCultureIgnoreCase) < 0 Then IniFile &= ".ini"
                    IniFile = msEvlavelConsole.Substring(0, msEvlavelConsole.LastIndexOf("\") + 1) & IniFile
                Catch
                    Return SetIniErrors.CannotDetermineIniFileOnConsolePath
                End Try
        End Select

        Try
            ' An empty file is created first, so the write goes into a file that already exists.
            If Not File.Exists(IniFile) Then
                File.WriteAllText(IniFile, "")
            End If
        Catch
            Return SetIniErrors.CannotDetermineIniFileExistence
        End Try

        Try
            ' This re-checks the file after the creation attempt, separating a file that is still
            ' absent from an exception.
            If Not File.Exists(IniFile) Then
                Return SetIniErrors.IniFileDoesNotExist
            End If
        Catch
            Return SetIniErrors.CannotDetermineIniFileExistence
        End Try

        Try
            If WritePrivateProfileString(sSection, sValue, sContent, IniFile) Then
                Return SetIniErrors.Success
            End If
            Return SetIniErrors.WriteFailureFalse
        Catch
            Return SetIniErrors.WriteFailureCatch
        End Try

    End Function

#End Region

#Region "Private members"

    ' IDisposable

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Each resource is disposed inside its own Try, so a failure in one still lets the others
        ' be released.
        If Not Me.disposedValue Then
            If disposing Then
                If moTable IsNot Nothing Then
                    Try
                        moTable.Dispose()
                    Catch ex As Exception
                    End Try
                    moTable = Nothing
                End If
                If moConn IsNot Nothing Then
                    Try
                        ' The connection is closed before it is disposed. Each step's exceptions
                        ' are ignored.
                        moConn.Close()
                    Catch ex As Exception
                    End Try
                    Try
                        moConn.Dispose()
                    Catch ex As Exception
                    End Try
                    moConn = Nothing
                End If
            End If
        End If
        ' This is set outside the disposing check, so Dispose(False) also marks the object as
        ' disposed.
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub


    ''' <summary>
    ''' Returns comma-separated text built from the values. Nothing and DBNull become "null", and a
    ''' value that fails to convert becomes "unknown". For example, 5, DBNull and "x" give "5, null,
    ''' x".
    ''' </summary>
    Private Function ListParameters(ByVal parameters() As OleDb.OleDbParameter) As Object
        Try
            If parameters Is Nothing Then Return String.Empty
        Catch
            Return String.Empty
        End Try
        Try
            If parameters.Count() = 0 Then Return String.Empty
        Catch ex As Exception
            Return String.Empty
        End Try

        Dim sRetVal As String = String.Empty
        Dim bFirst As Boolean = True
        Try
            For Each param As OleDb.OleDbParameter In parameters
                If Not bFirst Then sRetVal &= ", "
                bFirst = False
                Try
                    If param Is Nothing Then
                        sRetVal &= "null"
                    Else
                        Try
                            If param.Value Is Nothing Then
                                sRetVal &= "null"
                            ElseIf IsDBNull(param.Value) Then
                                sRetVal &= "null"
                            Else
                                sRetVal &= param.Value.ToString()
                            End If
                        Catch
                            sRetVal &= "unknown"
                        End Try
                    End If
                Catch ex As Exception
                    sRetVal &= "unknown"
                End Try
            Next
        Catch
            ' If enumeration fails partway, the text built so far is kept and "etc" is appended.
            sRetVal &= "etc"
        End Try
        Return sRetVal
    End Function

#End Region

End Class
