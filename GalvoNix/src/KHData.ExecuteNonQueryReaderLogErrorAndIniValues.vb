' Gives the KHData class its stored-procedure execution, error logging and INI value access over
' OleDb. ExecuteNonQuery and ExecuteReader each build a command on the connection from
' EvlavelConnection and run it inside a transaction at moIsolationLevel. When that part fails,
' they close the connection with CloseConnection and try once more on a fresh one. Failures are
' recorded through SetKHError and passed to LogError, which writes to the spInsertErrorLog
' procedure through ExecuteNonQuery and falls back to a text file when that fails. The Get/Set
' value methods read and write keys in the INI files named by msEvlavelConsole and
' msEvlavelSAMIni, or in another INI file beside either of them.
Option Explicit On

Imports EvlavelCommon.Common
Imports GalvoNix.KHData
Imports EvlavelCommon.EvlavelUserValidationAuthentication
Imports System.Data
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports System.IO
Imports System.Runtime.InteropServices

Partial Public Class KHData
    Implements IDisposable

#Region " Member Variables "
#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Returns the row count from OleDbCommand.ExecuteNonQuery, or -1 when EvlavelConnection yields
    ''' no connection on either attempt. With bKeepConnectionOpen True, the default, a successful
    ''' call leaves the connection open; with False it is closed and disposed in the Finally blocks.
    ''' </summary>
    Public Function ExecuteNonQuery(ByVal procedureName As String, ByVal parameters() As OleDbParameter, Optional ByVal bKeepConnectionOpen As Boolean = True) As Integer
        Dim con As OleDbConnection = EvlavelConnection()
        If con Is Nothing Then Return -1

        Dim nReturn As Integer
        Dim cmd As OleDbCommand = Nothing
        Try
            cmd = New OleDbCommand(procedureName, con)
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandTimeout = mnCommandTimeout
        Catch ex As Exception

            ' If the constructor threw, cmd is still Nothing, so this Dispose throws and the
            ' nested handler is what logs and records the failure before the original exception is
            ' rethrown.
            Try
                cmd.Dispose()

            Catch exNested As Exception
                Try
                    ' The check on spInsertErrorLog stops recursion: LogError itself calls
                    ' ExecuteNonQuery with that procedure, so a failing log write would otherwise
                    ' try to log itself again.
                    If procedureName <> "spInsertErrorLog" Then LogError(exNested, procedureName + "(" + ListParameters(parameters) + ")")

                Catch
                End Try
                SetKHError(KHErrorCodes.CommandFailure, exNested.ToString() + ControlChars.CrLf + exNested.Message)
            End Try

            Throw ex

        End Try


        ' The connection is opened outside the retry Try, so a failure to open it here goes
        ' straight to the caller without a second attempt.
        If Not con.State = ConnectionState.Open Then con.Open()

        Try
            ' Each call is its own unit of work: the statement runs in a new transaction that is
            ' committed as soon as ExecuteNonQuery succeeds.
            Using trans As OleDbTransaction = con.BeginTransaction(moIsolationLevel)
                Try
                    If Not parameters Is Nothing Then cmd.Parameters.AddRange(parameters)
                    cmd.Transaction = trans
                    nReturn = cmd.ExecuteNonQuery()
                    trans.Commit()
                Catch exSQL As Exception
                    ' On failure the error is recorded, the transaction rolled back and the error
                    ' logged. The command and connection are then torn down before the exception
                    ' is rethrown into the outer Catch, which makes the retry.
                    SetKHError(KHErrorCodes.CommandFailure, exSQL.ToString() + ControlChars.CrLf + exSQL.Message)

                    Try
                        trans.Rollback()
                    Catch

                    End Try

                    Try
                        If procedureName <> "spInsertErrorLog" Then LogError(exSQL, procedureName + "(" + ListParameters(parameters) + ")")
                    Catch

                    End Try

                    Try

                        If Not cmd Is Nothing Then

                            If Not cmd.Parameters Is Nothing Then

                                ' Parameters are detached because an OleDbParameter can belong to
                                ' only one parameter collection. The retry adds the same
                                ' caller-owned array to a new command, and that would fail while
                                ' they are still attached here.
                                Do While cmd.Parameters.Count > 0
                                    cmd.Parameters.RemoveAt(0)
                                Loop
                            End If
                        End If
                    Catch
                    End Try

                    Try

                        cmd.Dispose()

                    Catch exNested As Exception

                    End Try
                    cmd = Nothing

                    Try
                        ' The connection is disposed even when bKeepConnectionOpen is True, since
                        ' the retry asks EvlavelConnection for a fresh one.
                        con.Dispose()

                    Catch exNested As Exception

                    End Try

                    Throw exSQL
                Finally
                    ' Runs after both success and the Catch above; on success this is where the
                    ' connection is closed and disposed when the caller asked not to keep it open.
                    If Not bKeepConnectionOpen Then

                        Try

                            If con.State = ConnectionState.Open Then

                                con.Close()

                            End If
                        Catch

                        End Try
                    End If

                    Try

                        If Not cmd Is Nothing Then

                            If Not cmd.Parameters Is Nothing Then

                                Do While cmd.Parameters.Count > 0
                                    cmd.Parameters.RemoveAt(0)

                                Loop
                            End If
                        End If
                    Catch
                    End Try

                    Try

                        cmd.Dispose()
                    Catch

                    End Try
                    cmd = Nothing

                    If Not bKeepConnectionOpen Then

                        Try
                            con.Dispose()

                        Catch

                        End Try
                    End If
                End Try
            End Using

        Catch
            ' Retry path: the failed connection is closed so that EvlavelConnection can supply a
            ' new one.
            Try
                CloseConnection()

            Catch

            End Try

            con = EvlavelConnection()

            If con Is Nothing Then Return -1

            ' The first attempt's Catch normally leaves cmd as Nothing. This covers failures that
            ' arrive with the command still set, such as BeginTransaction throwing, and frees the
            ' caller's parameters for reuse on the new command.
            If Not cmd Is Nothing Then

                If Not cmd.Parameters Is Nothing Then

                    Do While cmd.Parameters.Count > 0
                        cmd.Parameters.RemoveAt(0)

                    Loop
                End If
                cmd.Dispose()
            End If

            cmd = Nothing

            Try
                cmd = New OleDbCommand(procedureName, con)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandTimeout = mnCommandTimeout

            Catch ex As Exception

                Try
                    cmd.Dispose()

                Catch exNested As Exception

                    Try
                        If procedureName <> "spInsertErrorLog" Then LogError(exNested, procedureName + "(" + ListParameters(parameters) + ")")

                    Catch
                    End Try

                    SetKHError(KHErrorCodes.CommandFailure, exNested.ToString() + ControlChars.CrLf + exNested.Message)

                End Try

                Throw ex

            End Try


            If Not con.State = ConnectionState.Open Then

                con.Open()

            End If

            ' The second attempt repeats the first, but no Catch surrounds it, so an exception
            ' rethrown from here reaches the caller.
            Using trans As OleDbTransaction = con.BeginTransaction(moIsolationLevel)
                Try

                    If Not parameters Is Nothing Then

                        cmd.Parameters.AddRange(parameters)

                    End If

                    cmd.Transaction = trans

                    nReturn = cmd.ExecuteNonQuery()

                    trans.Commit()

                Catch exSQL As Exception
                    SetKHError(KHErrorCodes.CommandFailure, exSQL.ToString() + ControlChars.CrLf + exSQL.Message)

                    Try
                        trans.Rollback()

                    Catch

                    End Try

                    Try
                        If procedureName <> "spInsertErrorLog" Then LogError(exSQL, procedureName + "(" + ListParameters(parameters) + ")")

                    Catch


                    End Try

                    Try

                        If Not cmd Is Nothing Then

                            If Not cmd.Parameters Is Nothing Then

                                Do While cmd.Parameters.Count > 0
                                    cmd.Parameters.RemoveAt(0)

                                Loop
                            End If
                        End If
                    Catch

                    End Try

                    Try

                        cmd.Dispose()

                    Catch exNested As Exception


                    End Try
                    cmd = Nothing

                    Try
                        con.Dispose()

                    Catch exNested As Exception

                    End Try

                    Throw exSQL
                Finally
                    If Not bKeepConnectionOpen Then

                        Try

                            If con.State = ConnectionState.Open Then
                                con.Close()

                            End If
                        Catch

                        End Try
                    End If

                    Try

                        If Not cmd Is Nothing Then

                            If Not cmd.Parameters Is Nothing Then

                                Do While cmd.Parameters.Count > 0
                                    cmd.Parameters.RemoveAt(0)

                                Loop
                            End If
                        End If

                    Catch

                    End Try
                    Try

                        cmd.Dispose()

                    Catch

                    End Try
                    cmd = Nothing

                    If Not bKeepConnectionOpen Then

                        Try
                            con.Dispose()

                        Catch

                        End Try
                    End If
                End Try
            End Using
        End Try

        ' Reached only when one of the two attempts committed; nReturn is the row count from that
        ' attempt.
        Return nReturn
    End Function

    Public Function ExecuteReader(ByVal procedureName As String, ByVal parameters() As OleDbParameter, Optional ByVal bKeepConnectionOpen As Boolean = True) As String
        Dim IsLogoChanged As String = String.Empty
        Dim con As OleDbConnection = EvlavelConnection()
        If con Is Nothing Then Return Nothing
        Dim cmd As OleDbCommand = Nothing

        Try
            cmd = New OleDbCommand(procedureName, con)
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandTimeout = mnCommandTimeout

        Catch ex As Exception

            Try
                cmd.Dispose()

            Catch exNested As Exception

                Try
                    LogError(exNested, procedureName + "(" + ListParameters(parameters) + ")")

                Catch

                End Try

                SetKHError(KHErrorCodes.CommandFailure, exNested.ToString() + ControlChars.CrLf + exNested.Message)

            End Try

            Throw ex

        End Try

        If Not con.State = ConnectionState.Open Then

            con.Open()

        End If

        Try
            Using trans As OleDbTransaction = con.BeginTransaction(moIsolationLevel)
                Try


                    If Not parameters Is Nothing Then cmd.Parameters.AddRange(parameters)
                    cmd.Transaction = trans
                    ' The reader is closed unread because OleDb fills output parameters only once
                    ' the reader is closed.
                    cmd.ExecuteReader().Close()
                    IsLogoChanged = cmd.Parameters("@IsLogoChanged").Value.ToString

                    Return IsLogoChanged

                Finally
                    ' Unlike ExecuteNonQuery there is no Catch here, so failures, including a
                    ' missing @IsLogoChanged, pass straight to the outer Catch and its retry
                    ' without SetKHError or LogError.
                    If Not bKeepConnectionOpen Then

                        Try

                            If con.State = ConnectionState.Open Then con.Close()

                        Catch

                        End Try
                    End If

                    Try
                        cmd.Dispose()

                    Catch


                    End Try
                    If Not bKeepConnectionOpen Then
                        Try
                            con.Dispose()

                        Catch


                        End Try

                    End If
                End Try
            End Using

        Catch
            Try
                CloseConnection()

            Catch

            End Try

            con = EvlavelConnection()

            If con Is Nothing Then Return Nothing

            cmd = Nothing

            Try
                ' The retry reuses the same parameter array, and it logs only the procedure name
                ' if the command cannot be created.
                cmd = New OleDbCommand(procedureName, con)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandTimeout = mnCommandTimeout

            Catch ex As Exception

                Try
                    cmd.Dispose()

                Catch exNested As Exception

                    Try
                        LogError(exNested, procedureName)

                    Catch

                    End Try

                    SetKHError(KHErrorCodes.CommandFailure, exNested.ToString() + ControlChars.CrLf + exNested.Message)

                End Try

                Throw ex

            End Try

            If Not con.State = ConnectionState.Open Then

                con.Open()

            End If

            Using trans As OleDbTransaction = con.BeginTransaction(moIsolationLevel)
                Try

                    If Not parameters Is Nothing Then cmd.Parameters.AddRange(parameters)
                    cmd.Transaction = trans
                    cmd.ExecuteReader().Close()
                    IsLogoChanged = cmd.Parameters("@IsLogoChanged").Value.ToString

                    Return IsLogoChanged

                Finally
                    If Not bKeepConnectionOpen Then

                        Try

                            If con.State = ConnectionState.Open Then con.Close()

                        Catch

                        End Try
                    End If

                    Try
                        cmd.Dispose()

                    Catch

                    End Try
                    If Not bKeepConnectionOpen Then
                        Try
                            con.Dispose()

                        Catch

                        End Try

                    End If
                End Try
            End Using
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns "OK" when the row reached spInsertErrorLog, the text file's path when it fell back
    ''' to writing one, or "FAIL" when neither worked. Any exception on the database path, including
    ''' the one thrown below, leads to the file fallback.
    ''' </summary>
    Public Function LogError(ByVal objEx As System.Exception, ByVal sMethod As String) As String

        ' Five slots, indices 0 to 4; OleDb binds stored-procedure parameters by position, so this
        ' order must match the procedure's parameter list.
        Dim parameters(4) As OleDbParameter
        Dim sLogFileLocation As String
        Dim sHandlerLogFileLocation As String

        Try
            If Not String.IsNullOrEmpty(CurrentHandlerCode) Then
                parameters(0) = New OleDbParameter("@CurrentLogOn", CurrentHandlerCode)
            Else
                parameters(0) = New OleDbParameter("@CurrentLogOn", "")
            End If

            Try
                parameters(1) = New OleDbParameter("@ExceptionMessage", objEx.ToString)

            Catch

            End Try
            parameters(2) = New OleDbParameter("@Source", objEx.Source)

            ' The caller's method text wins; otherwise the exception's TargetSite describes the
            ' failing method, or an empty string is sent when there is none.
            If String.IsNullOrEmpty(sMethod) Then

                If Not objEx.TargetSite Is Nothing Then

                    parameters(3) = New OleDbParameter("@MethodName", objEx.TargetSite.ToString)

                Else

                    parameters(3) = New OleDbParameter("@MethodName", String.Empty)
                End If
            Else

                parameters(3) = New OleDbParameter("@MethodName", sMethod)
            End If

            parameters(4) = New OleDbParameter("@StackTrace", objEx.StackTrace)

            ' ExecuteNonQuery rethrows when both of its attempts fail, and returns -1 with the
            ' connection failure recorded when it gets no connection. Both go to the file fallback
            ' below.
            If ExecuteNonQuery("spInsertErrorLog", parameters) = -1 AndAlso KHErrorCode() = KHErrorCodes.ConnectionFailure Then
                Throw New InvalidOperationException(KHError())
            End If

            Return "OK"
        Catch

            Try

                ' The first choice is %APPDATA%\Evlavel\Errors\. Each folder level is created if
                ' it is missing.
                sLogFileLocation = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)

                ' GetFolderPath normally returns no trailing backslash, so one is added; a folder
                ' ending in \Roaming becomes ...\Roaming\Evlavel\Errors\ after the steps below.
                If Right(sLogFileLocation, 1) <> "\" Then

                    sLogFileLocation += "\"

                End If

                sLogFileLocation += "Evlavel"

                If IO.Directory.Exists(sLogFileLocation) = False Then

                    System.IO.Directory.CreateDirectory(sLogFileLocation)

                End If

                sLogFileLocation += "\Errors"

                If IO.Directory.Exists(sLogFileLocation) = False Then

                    System.IO.Directory.CreateDirectory(sLogFileLocation)

                End If

                sLogFileLocation += "\"

            Catch ee As Exception

                sLogFileLocation = ""

                ' Leaving with an empty location is what selects the temp folder below.
                Exit Try

            End Try

            ' If the application data folder cannot be used, the same Evlavel\Errors layout is
            ' built under the temp folder.
            If sLogFileLocation = "" Then

                Try


                    sLogFileLocation = System.IO.Path.GetTempPath()

                    ' GetTempPath already ends in a backslash, so this check normally adds none.
                    If Right(sLogFileLocation, 1) <> "\" Then

                        sLogFileLocation += "\"

                    End If

                    sLogFileLocation += "Evlavel"

                    If IO.Directory.Exists(sLogFileLocation) = False Then

                        IO.Directory.CreateDirectory(sLogFileLocation)

                    End If

                    sLogFileLocation += "\Errors"

                    If IO.Directory.Exists(sLogFileLocation) = False Then

                        IO.Directory.CreateDirectory(sLogFileLocation)

                    End If

                    sLogFileLocation += "\"

                Catch
                    sLogFileLocation = ""
                    ' With no folder to write to, the error is shown to the user as the last
                    ' resort.
                    MsgBox("Unable to log error" + ControlChars.CrLf + ControlChars.CrLf + objEx.ToString)
                    Return "FAIL"

                End Try
            End If

            ' One file per handler: with CurrentHandlerCode "AB" the name is LOGHandlerAB.txt, and
            ' with no handler code it is LOGHandler.txt.
            sHandlerLogFileLocation = sLogFileLocation + "LOGHandler" + CurrentHandlerCode + ".txt"


            Try

                If File.Exists(sHandlerLogFileLocation) = False Then

                    ' The handle from File.Create is closed at once so the StreamWriter can open
                    ' the same file.
                    File.Create(sHandlerLogFileLocation).Close()

                End If

                ' The file is opened in append mode, so each error adds a block after earlier
                ' ones. The block holds the time, intUserId, message, source, target site and
                ' stack trace under headings.
                Using w As IO.StreamWriter = New IO.StreamWriter(sHandlerLogFileLocation, True)

                    w.WriteLine("")
                    w.WriteLine("")
                    w.WriteLine("This is the current Error Logged Time : ")
                    w.WriteLine("---------------------------------------------")
                    w.WriteLine(DateTime.Now)
                    w.WriteLine()
                    w.WriteLine()
                    w.WriteLine("This is the current Logged UserID : ")
                    w.WriteLine("-------------------------------------------")
                    w.WriteLine(intUserId.ToString)
                    w.WriteLine()
                    w.WriteLine()
                    w.WriteLine("This is the current Error Message : ")
                    w.WriteLine("--------------------------------------------")
                    w.Write(objEx.Message.ToString)
                    w.WriteLine()
                    w.WriteLine()
                    w.WriteLine("This is the current Source Error Log : ")
                    w.WriteLine("-------------------------------------------")
                    w.WriteLine(objEx.Source.ToString)
                    w.WriteLine()
                    w.WriteLine()
                    w.WriteLine("This is the current TargetSite Error Log : ")
                    w.WriteLine("-----------------------------------------------")
                    w.WriteLine(objEx.TargetSite.ToString)
                    w.WriteLine()
                    w.WriteLine()
                    w.WriteLine("This is the current StackTrace Error Log : ")
                    w.WriteLine("-----------------------------------------------")
                    w.Write(objEx.StackTrace.ToString)

                End Using

            Catch

                Return "FAIL"

            End Try

            Return sHandlerLogFileLocation

        End Try

    End Function


    ''' <summary>
    ''' Reads key sValue of section sSection from the file at msEvlavelConsole through
    ''' GetPrivateProfileString. Returns "" when no path is set or the key is absent, since "" is
    ''' passed as the default.
    ''' </summary>
    Public Function GetConsoleValue(ByVal sSection As String, ByVal sValue As String) As String
        'now get section from inifile

        Dim Temp As String
        Dim nLength As Integer
        Dim Result As Int32


        If String.IsNullOrEmpty(msEvlavelConsole) Then Return ""
        If msEvlavelConsole = "" Then Return ""

        ' A 256-character buffer of spaces receives the value, and the call returns the count of
        ' characters copied. Left cuts off the padding: a value COM3 gives Result 4 and "COM3".
        ' Values longer than the buffer come back cut short.
        Temp = Space(256)
        nLength = 256

        Result = GetPrivateProfileString(sSection, sValue, "", Temp, nLength, Me.msEvlavelConsole)
        Temp = Left(Temp, Result)

        If String.IsNullOrEmpty(Temp) Then Temp = ""

        Return Temp

    End Function

    ''' <summary>
    ''' Writes sContent under sSection and sValue in the msEvlavelConsole file, first creating that
    ''' file empty if it does not exist. Returns the profile API's success flag, or False when no
    ''' path is set.
    ''' </summary>
    Public Function SetConsoleValue(ByVal sSection As String, ByVal sValue As String, ByVal sContent As String) As Boolean

        If String.IsNullOrEmpty(msEvlavelConsole) Then Return False
        If msEvlavelConsole = "" Then Return False

        If Not System.IO.File.Exists(msEvlavelConsole) Then

            System.IO.File.WriteAllText(msEvlavelConsole, "")


        End If

        Return WritePrivateProfileString(sSection, sValue, sContent, msEvlavelConsole)

    End Function

    ''' <summary>
    ''' Works like GetConsoleValue, but against the msEvlavelSAMIni file.
    ''' </summary>
    Public Function GetSAMValue(ByVal sSection As String, ByVal sValue As String) As String
        'now get section from inifile

        Dim Temp As String
        Dim nLength As Integer
        Dim Result As Int32

        If String.IsNullOrEmpty(msEvlavelSAMIni) Then Return ""
        If msEvlavelSAMIni = "" Then Return ""

        Temp = Space(256)
        nLength = 256

        Result = GetPrivateProfileString(sSection, sValue, "", Temp, nLength, Me.msEvlavelSAMIni)
        Temp = Left(Temp, Result)

        If String.IsNullOrEmpty(Temp) Then Temp = ""

        Return Temp

    End Function

    ''' <summary>
    ''' Works like SetConsoleValue, but against the msEvlavelSAMIni file.
    ''' </summary>
    Public Function SetSAMValue(ByVal sSection As String, ByVal sValue As String, ByVal sContent As String) As Boolean

        If String.IsNullOrEmpty(msEvlavelSAMIni) Then Return False
        If msEvlavelSAMIni = "" Then Return False

        If Not System.IO.File.Exists(msEvlavelSAMIni) Then

            System.IO.File.WriteAllText(msEvlavelSAMIni, "")


        End If

        Return WritePrivateProfileString(sSection, sValue, sContent, msEvlavelSAMIni)

    End Function

    ''' <summary>
    ''' Reads a key from an INI file beside one of the two known files. ExePath puts IniFile in the
    ''' folder of msEvlavelSAMIni, ConsolePath in the folder of msEvlavelConsole, and any other
    ''' location uses IniFile as given. Returns "" when the chosen base path is unset or the final
    ''' file does not exist.
    ''' </summary>
    Public Function GetINIValue(Where as INIFileLocations,IniFile As String, ByVal sSection As String, ByVal sValue As String) As String



        Dim Temp As String
        Dim nLength As Integer
        Dim Result As Int32

        Select Case Where
            
            Case INIFileLocations.ExePath

                If String.IsNullOrEmpty(msEvlavelSAMIni) Then Return ""

                Try

                    ' The .ini extension is added only when the name contains it nowhere, case
                    ' ignored: Printer becomes Printer.ini, while PRINTER.INI is kept.
                    If IniFile.IndexOf(".ini", StringComparison.CurrentCultureIgnoreCase) < 0 Then

                        IniFile = IniFile & ".ini"

                    End If

                    ' Keeps the SAM file path up to and including its last backslash and puts the
                    ' name after it. With a path holding no backslash, LastIndexOf gives -1, the
                    ' prefix is empty and IniFile is used alone.
                    IniFile = msEvlavelSAMIni.Substring(0, msEvlavelSAMIni.LastIndexOf("\") + 1) + IniFile


                Catch

                End Try

                

            Case INIFileLocations.ConsolePath

                If String.IsNullOrEmpty(msEvlavelConsole) Then Return ""

                If IniFile.IndexOf(".ini", StringComparison.CurrentCultureIgnoreCase) < 0 Then

                    IniFile = IniFile & ".ini"

                End If

                ' Same folder logic as above, based on the console file's path.
                IniFile = msEvlavelConsole.Substring(0, msEvlavelConsole.LastIndexOf("\") + 1) + IniFile

        End Select

        ' A missing or unreachable file gives "" without calling the profile API.
        Try

            If Not IO.File.Exists(IniFile) Then

                Return ""
            End If
        Catch
            Return ""
        End Try
        

        Temp = Space(256)
        nLength = 256

        Result = GetPrivateProfileString(sSection, sValue, "", Temp, nLength, IniFile)
        Temp = Left(Temp, Result)


        If String.IsNullOrEmpty(Temp) Then Temp = ""
        Return Temp

    End Function

#End Region

End Class
