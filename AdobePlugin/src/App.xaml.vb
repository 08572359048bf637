' Acts as the startup handler for a WPF tool that receives a PDF location as its first
' command-line argument and files that PDF into a case folder. App_Startup parses the argument
' into a file path, file name and optional window title. When a title is present it first brings
' the matching PDF viewer window to the front with ActivateReaderWindow, then calls
' SaveDocumentToCase. SaveDocumentToCase looks up the current handler, lets the user pick a
' matter, works out the storage folder from system configuration, creates a diary entry, copies
' the PDF there under a new track reference and records the attachment. MakeFilePathSafe supplies
' the file-name parts, and msDocumentTitle is shared state written by both App_Startup and
' ActivateReaderWindow.
Imports System.IO
Imports System.Windows

Imports GalvoNix
Imports KHWPFMatSearch


''' <summary>
''' Application class whose Startup handler does all the work; the window never matters because each
''' path either saves and returns or calls Shutdown.
''' </summary>
Class Application
    ' Application-level events, such as Startup, Exit, and DispatcherUnhandledException
    ' can be handled in this file.
    Public Shared Property HasFramework As Boolean

    Private Shared mnHasFramework As Integer = -1

    ''' <summary>
    ''' Title of the PDF without its ".pdf"/".PDF" text, taken from the file name or from the title
    ''' passed after the marker.
    ''' </summary>
    Private msDocumentTitle As String

    ''' <summary>
    ''' Builds a fresh AssemblyInfo for the executing assembly on every access rather than caching
    ''' one.
    ''' </summary>
    Friend ReadOnly Property Info As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <DebuggerHidden()>
        Get
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property

    ''' <summary>
    ''' Three argument shapes are handled: no "%25|Next" marker means a bare path, the OpenForm
    ''' prefix immediately followed by the marker means there is nothing to open, and any other
    ''' marker form carries a path and a window title.
    ''' </summary>
    Private Sub App_Startup(ByVal sender As Object, ByVal e As StartupEventArgs)

        ' With no argument there is no document to save, so the user is told and the application
        ' shuts down.
        If e.Args.Length <> 0 Then

            ' Any exception from parsing, window activation or saving is only shown in a message
            ' box; the application is not shut down here.
            Try
                ' Bare-path form: "|" stands for a space and the leading character is dropped
                ' before a colon goes after the drive letter, e.g. "/C/Docs/My|Report.pdf" becomes
                ' "C:/Docs/My Report.pdf", giving folder "C:/Docs/", file "My Report.pdf" and
                ' title "My Report".
                If Not (e.Args(0).Contains("%25|Next")) Then
                    Dim sPart1 As String
                    Dim sFileName As String
                    Dim filepath As String

                    Dim sArgument As String = e.Args(0)
                    sArgument = sArgument.Replace("|", " ")
                    ' Substring(1) drops the first character; the Insert at index 1 then assumes
                    ' the next character is a single drive letter.
                    sPart1 = sArgument.Substring(1, sArgument.Length - 1)
                    sPart1 = sPart1.Insert(1, ":")

                    filepath = sPart1.Substring(0, sPart1.LastIndexOf("/") + 1)
                    sFileName = sPart1.Replace(filepath, "")
                    ' Replace removes ".pdf" wherever it occurs in the name, not only at the end.
                    msDocumentTitle = sFileName.Replace(".pdf", "")
                    msDocumentTitle = msDocumentTitle.Replace(".PDF", "")
                    SaveDocumentToCase(sPart1, sFileName)

                ElseIf e.Args(0).Contains("keyhouse:OpenForm?id=%25|Next") Then
                    ' The marker directly after the OpenForm prefix leaves no path to take, so the
                    ' application closes.
                    Shutdown()

                Else

                    ' Marker form: after "%20" becomes a space and the prefix is removed,
                    ' "/C/Docs/a.pdf%25|NextMy Title" splits at the last marker into the path
                    ' "/C/Docs/a.pdf" and the title "My Title".
                    Dim sArgument As String = e.Args(0)
                    sArgument = sArgument.Replace("%20", " ")
                    sArgument = sArgument.Replace("keyhouse:OpenForm?id=", "")

                    Dim sPart1 As String = sArgument.Substring(0, sArgument.LastIndexOf("%25|Next"))
                    ' Removing the path text from the whole argument leaves the marker plus the
                    ' title, and the marker is then stripped.
                    Dim sPart2 As String = sArgument.Replace(sPart1, "")
                    sPart2 = sPart2.Replace("%25|Next", "")
                    sPart1 = sPart1.Substring(1, sPart1.Length - 1)
                    ' A colon is added only when "/" is the second character, so "C/Docs/a.pdf"
                    ' becomes "C:/Docs/a.pdf" while "server/share/a.pdf" is left for
                    ' SaveDocumentToCase to prefix with "//".
                    If sPart1.IndexOf("/") = 1 Then
                        sPart1 = sPart1.Insert(1, ":")
                    End If

                    Dim filepath As String = sPart1.Substring(0, sPart1.LastIndexOf("/") + 1)
                    Dim sFileName As String = sPart1.Replace(filepath, "")
                    ' Activation runs first; if every window guess fails, its exception skips
                    ' SaveDocumentToCase and lands in the Catch below.
                    ActivateReaderWindow(sFileName, sPart2.Replace("%20", " "))
                    SaveDocumentToCase(sPart1, sFileName)
                End If


            Catch Ex As Exception
                MessageBox.Show(Ex.Message)
            End Try
        Else
            MsgBox("Please open a PDF document first.")
            Shutdown()
            Exit Sub
        End If

    End Sub


    ''' <summary>
    ''' Brings the PDF viewer window to the front by guessing its exact caption and sets
    ''' msDocumentTitle to the title that was tried or to the file name without ".pdf". No value is
    ''' returned on any path.
    ''' </summary>
    Public Function ActivateReaderWindow(File_Name As String, TitleName As String) As Object

        Dim sNewFileName As String = String.Empty
        Dim txtname As String = TitleName.Replace("%20", " ")
        ' The passed title is recorded before any attempt, so it stays as the document title when
        ' the first guess succeeds.
        msDocumentTitle = txtname
        Try
            ' AppActivate throws when no window has this exact caption, and each Catch moves on to
            ' the next guess: title, then file name, each with two viewer caption suffixes, and
            ' finally the file name followed by "(SECURED)".
            AppActivate(String.Format(txtname & " - Adobe Reader"))

        Catch Ex As Exception

            Try
                AppActivate(String.Format(txtname & " - Adobe Acrobat Reader DC"))
            Catch ex3 As Exception
                Try
                    AppActivate(String.Format(File_Name & " - Adobe Reader"))
                Catch ex1 As Exception

                    Try
                        AppActivate(String.Format(File_Name & " - Adobe Acrobat Reader DC"))
                    Catch ex2 As Exception
                        Try
                            AppActivate(String.Format(File_Name & " {0} - Adobe Reader", "(SECURED)"))

                        Catch ex5 As Exception
                            ' The last guess has no handler, so its failure leaves the method
                            ' through Finally and is shown by App_Startup's Catch.
                            AppActivate(String.Format(File_Name & " {0} - Adobe Acrobat Reader DC", "(SECURED)"))

                        End Try
                    End Try
                End Try
            End Try
            ' Reached only when the first guess failed, so the window was found, if at all, by its
            ' file name, and the title follows the file name.
            msDocumentTitle = File_Name.Replace(".pdf", "")
            msDocumentTitle = msDocumentTitle.Replace(".PDF", "")

        Finally
            ' Finally covers a title that arrived empty: it is replaced by the file name without
            ' ".pdf".
            If msDocumentTitle = "" Then

                msDocumentTitle = File_Name.Replace(".pdf", "")
                msDocumentTitle = msDocumentTitle.Replace(".PDF", "")

            End If
        End Try

    End Function

    ''' <summary>
    ''' Files the PDF at oDoc, named sPDocName, into a matter chosen by the user. It returns 0 on
    ''' success or cancel, a KHData error code for database failures, or 1, 11, 15, 16, 18, 19 or 20
    ''' for the checks below. Each failure path closes the KHData connection before returning.
    ''' </summary>
    Private Function SaveDocumentToCase(oDoc As Object, sPDocName As String, Optional sSaveType As String = "") As Integer
        Dim sComments As String = ""
        Dim sFilepath As String = ""
        Dim sSuggestedplace As String = ""

        Dim sSaveDocDetails As String = ""

        Dim iVersion As Integer = 0

        ' SQL texts are read from the assembly's "AdobePlugin.SQL" resources by name; their {p...}
        ' placeholders are filled with values whose single quotes are doubled.
        Dim oResource As System.Resources.ResourceManager = New System.Resources.ResourceManager("AdobePlugin.SQL", System.Reflection.Assembly.GetExecutingAssembly())
        Dim sCommand As String

        Dim oKHData As GalvoNix.KHData
        oKHData = New GalvoNix.KHData
        oKHData.ApplicationName("Save Document To Case")
        ' On any database failure the code and message are read before CloseConnection, because
        ' the object is released straight after.
        If oKHData.KHErrorCode > 0 Then
            Dim iErr As Integer = oKHData.KHErrorCode
            Dim sErrorString As String = oKHData.KHErrorCode.ToString & " - " & oKHData.KHError
            oKHData.CloseConnection()
            oKHData = Nothing
            MsgBox(sErrorString)
            Return iErr
        End If


        If HasFramework Then
            ComponentLogon.LogonHandler.LogonToKeyhouse("KHFramework")
            sCommand = "select RTRIM(ISNULL(han.[code], '')) AS [code], RTRIM(ISNULL(han.[team], '')) AS [team] from handlers han where han.[code] = '{pCode}'"
            ' Doubling quotes keeps a handler such as O'Neil ("O''Neil") inside the SQL literal.
            sCommand = sCommand.Replace("{pCode}", ComponentLogon.LogonHandler.sHandler.Replace("'", "''"))
        Else
            sCommand = "select RTRIM(ISNULL(han.[code], '')) AS [code], RTRIM(ISNULL(han.[team], '')) AS [team] from handlers han where han.[logon] = '{pLogon}'"
            sCommand = sCommand.Replace("{pLogon}", oKHData.CurrentLogon.Replace("'", "''"))
        End If


        If Not (oKHData.GetSQLTable(sCommand)) Then
            Dim iErr As Integer = oKHData.KHErrorCode
            Dim sErrorString As String = oKHData.KHErrorCode.ToString & " - " & oKHData.KHError
            oKHData.CloseConnection()
            oKHData = Nothing
            MsgBox(sErrorString)
            Return iErr
        End If
        If Not (oKHData.ReadFirst) Then
            Dim iErr As Integer = oKHData.KHErrorCode
            Dim sErrorString As String = oKHData.KHErrorCode.ToString & " - " & oKHData.KHError
            oKHData.CloseConnection()
            oKHData = Nothing
            MsgBox(sErrorString)
            Return iErr

        End If
        Dim sFullName As String = ""
        Dim sTeam As String = ""
        sFullName = oKHData.RowItemString("code")
        sTeam = oKHData.RowItemString("team")

        ' An empty code means the handler lookup matched nothing usable, so the user is told to
        ' log on first and 1 is returned.
        If String.IsNullOrEmpty(sFullName) Then
            MsgBox("Login to Keyhouse failed." & vbNewLine & vbNewLine _
                        & "Please log on the the main Keyhouse application before you use this functionality." & vbNewLine & vbNewLine _
                        & "Please Note: If Keyhouse gives you the option to link your login to your Windows ID, please check this option before using the Outlook Integration.", MsgBoxStyle.Exclamation, "Cannot login to Keyhouse")
            oKHData.CloseConnection()
            oKHData = Nothing
            Return 1
        End If

        ' Any exception from fetching or running the template-action script is swallowed, so the
        ' save continues either way.
        Try
            sCommand = oResource.GetString("CreateSaveDocumentTemplateAction")
            oKHData.RunSQLCommand(sCommand)
        Catch ex2 As Exception
        End Try


        Dim sTrackRef As String = ""
        Dim iTrackRef As Integer = 0

        Try
            sTrackRef = sPDocName
        Catch ex As Exception
            sTrackRef = ""
            iTrackRef = 0

        End Try

        ' A name ending in "_digits" before its extension gives a track reference only if the
        ' digits round-trip: "Letter_1234.pdf" gives 1234, while "Letter_0012.pdf" ("0012" versus
        ' "12") or a name with no "." (Substring throws) leaves 0.
        Try
            sTrackRef = sTrackRef.Substring(0, sTrackRef.LastIndexOf("."))

            If sTrackRef.LastIndexOf("_") > -1 Then
                sTrackRef = sTrackRef.Substring(sTrackRef.LastIndexOf("_") + 1)
                If CInt(Val(sTrackRef)).ToString = sTrackRef Then
                    iTrackRef = CInt(Val(sTrackRef))
                End If
            End If

        Catch ex As Exception
        End Try

        Dim isExistingDoc As Integer = 0
        ' isExistingDoc records only whether GetExistingCaseDoc returns a row for that reference.
        If Not (iTrackRef = 0) Then
            sCommand = oResource.GetString("GetExistingCaseDoc")
            sCommand = sCommand.Replace("{pTrackRef}", iTrackRef.ToString)
            If oKHData.GetSQLTable(sCommand) Then
                If oKHData.ReadFirst Then
                    isExistingDoc = 1  ' The document in the case record already
                End If
            End If
        End If

        Dim iAddFile As Integer = 0
        Dim bNewDocument As Boolean = False
        oKHData.GetSQLTable("select * from [dbo].[control]")


        Dim sFileName As String
        ' bNewDocument is False here and nothing below sets it, so the non-new branches run
        ' throughout: sFileName is the PDF name and the matter comes from the search dialog.
        If bNewDocument Then
            sFileName = sFilepath
        Else
            sFileName = sPDocName
        End If

        Dim sDocCls As String = "GEN"

        Dim sAlias As String

        Dim sCode As String = sPDocName

        ' An empty name falls back to the document name without its extension; a name without "."
        ' makes Substring throw, and the name is kept as is.
        If String.IsNullOrEmpty(sFileName) Then ' If no name use the name of the open document
            Try
                sFileName = sCode
                sFileName = sFileName.Substring(0, sFileName.LastIndexOf("."))
            Catch ex As Exception
            End Try
        End If

        ' sCode is the safe name without extension, e.g. "My Report (v2).pdf" becomes "My Report
        ' _v2_.pdf" and then "My Report _v2_".
        sCode = MakeFilePathSafe(sCode)
        Try
            sCode = sCode.Substring(0, sCode.LastIndexOf("."))
        Catch ex As Exception
        End Try

        Dim sClientCodeIfAny As String = ""
        Dim sMatter As String = ""
        Dim sActionCode As String = ""

        Dim NewCase As Boolean

        If bNewDocument Then
            NewCase = False
            sClientCodeIfAny = sSuggestedplace ' Suggested place from urn prompt form
            sMatter = sSaveDocDetails          ' Suggested docname from urn promt form

        Else
            ' NewCase is set True before the matter dialog; if it is still True afterwards the
            ' user is treated as having cancelled and 0 is returned without saving.
            NewCase = True
            sMatter = ""
            Dim sTempVariable As String = ""
            sActionCode = ""
            Dim oMatSearch As New KHWPFMatSearch.MatSearch
            oMatSearch.oConn = oKHData

            Dim oEntry As KHWPFMatSearch.MatterListEntry = Nothing
            Dim oElementData As System.Xml.XmlDocument = Nothing

            oMatSearch.SelectMatterForSaveToCase(Me, sFullName, sTeam, NewCase, sFileName, sDocCls, sActionCode, sTempVariable, oEntry, oElementData)
            oMatSearch = Nothing
            If NewCase Then
                oKHData.CloseConnection()
                oKHData = Nothing
                Return 0
            End If
            ' Matter and client code come from the entry the dialog chose; the client code later
            ' picks the client folder under storage method "C".
            sMatter = oEntry.Matter
            sClientCodeIfAny = oEntry.ClientCode
            oEntry = Nothing

        End If

        If NewCase Then 'cancel btn disable
            oKHData.CloseConnection()
            oKHData = Nothing
            Return 0
        End If


        ' A non-empty file name replaces sCode with its safe form, extension included; when that
        ' comes out empty (e.g. a name of only spaces) sCode is kept, or set to "Document1" if it
        ' is empty too.
        If Not (sFileName = "") Then
            Dim sTemp As String = MakeFilePathSafe(sFileName)
            If Not (sTemp = "") Then ' Sometimes, you can't make a valid filename from this.
                sCode = sTemp
            Else
                If sCode = "" Then
                    sCode = "Document1"
                End If
            End If
        End If

        Dim sExt As String = ""
        Dim sDocType As String = ""

        ' sDocType is empty at this point, so Substring gives "", sExt stays empty and the
        ' document type becomes "PDF".
        Try
            sExt = sDocType.Substring(sDocType.LastIndexOf(".") + 1)
        Catch ex As Exception
            sExt = ""
        End Try
        If Not (sExt = "") Then
            sDocType = sExt.ToUpper
            Try
                sDocType = sDocType.Substring(0, 3)
            Catch ex As Exception
            End Try
        Else
            sDocType = "PDF"
        End If


        'This Will adjust the path if it leads to a UNC path. Then check it exists.
        sCommand = "SELECT RTRIM(ISNULL([SCWPFolder], '')) AS [SCWPFolder], RTRIM(ISNULL([STORAGEMETHOD], '')) AS [STORAGEMETHOD] FROM [dbo].[SystemConfig]"

        If Not (oKHData.GetSQLTable(sCommand)) Then
            Dim iErr As Integer = oKHData.KHErrorCode
            Dim sErrorString As String = oKHData.KHErrorCode.ToString & " - " & oKHData.KHError
            oKHData.CloseConnection()
            oKHData = Nothing
            MsgBox(sErrorString)
            Return iErr
        End If
        If Not (oKHData.ReadFirst) Then
            Dim iErr As Integer = oKHData.KHErrorCode
            Dim sErrorString As String = oKHData.KHErrorCode.ToString & " - " & oKHData.KHError
            oKHData.CloseConnection()
            oKHData = Nothing
            MsgBox(sErrorString)
            Return iErr
        End If

        Dim sTempPath As String = oKHData.RowItemString("SCWPFolder")
        Dim sStorageMethod As String = oKHData.RowItemString("STORAGEMETHOD")

        ' A second character of ":" marks a drive-letter path; a path shorter than two characters
        ' makes Substring throw and leaves sFirst empty.
        Dim sFirst As String = ""
        Try
            sFirst = sTempPath.Substring(1, 1)
        Catch ex As Exception
        End Try

        Dim sDevice As String = ""
        Dim sUNC As String = ""

        ' A drive letter with a UNCAlias row is swapped for its UNC root, e.g. "F:\Docs" with
        ' alias root R gives R & "\Docs". sDevice ("F:\") and sUNC (R with a trailing "\") are
        ' kept so the stored path can be mapped back to the drive later.
        If sFirst = ":" Then
            sFirst = sTempPath.Substring(0, 1).ToUpper
            sCommand = "SELECT AL.[UNC]"
            sCommand = sCommand & vbNewLine & "  FROM [dbo].[UNCAlias] AL"
            sCommand = sCommand & vbNewLine & " WHERE AL.[Drive] = '" & sFirst.Replace("'", "''") & "'"
            sAlias = ""


            If Not (oKHData.GetSQLTable(sCommand)) Then
                Dim iErr As Integer = oKHData.KHErrorCode
                Dim sErrorString As String = oKHData.KHErrorCode.ToString & " - " & oKHData.KHError
                oKHData.CloseConnection()
                oKHData = Nothing
                MsgBox(sErrorString)
                Return iErr
            End If

            Dim sTempUNC As String = ""
            Try
                If oKHData.ReadFirst Then
                    sTempUNC = oKHData.RowItemString("UNC")
                End If
            Catch ex As Exception
            End Try
            If Not (sTempUNC = "") Then
                sDevice = sFirst & ":\"
                sUNC = sTempUNC
                If Right(sUNC, 1) <> "\" Then sUNC = sUNC & "\"
                sTempPath = sTempUNC & sTempPath.Substring(2)
            End If
        End If


        ' The base folder is created if missing; if it still does not exist the user is told and
        ' 11 is returned.
        If Not (System.IO.Directory.Exists(sTempPath)) Then
            Try
                System.IO.Directory.CreateDirectory(sTempPath)
            Catch ex As Exception
            End Try
            If Not (System.IO.Directory.Exists(sTempPath)) Then
                MessageBox.Show("Unable to add this file, " & sTempPath & " - Path not exist", "Error", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                oKHData.CloseConnection()
                oKHData = Nothing
                Return 11
            End If
        End If


        Dim sPath As String = ""
        Dim sCasePath As String = ""

        ' "D" stores by year and month under the base folder; "C" stores by client and then
        ' matter; any other method returns 20.
        Select Case sStorageMethod
            Case "D"
                sPath = sTempPath
                If Right(sPath, 1) <> "\" Then sPath = sPath & "\"
                sPath = sPath & Year(Today).ToString
                ' Adding 100 keeps two digits for the month: month 3 gives "103", whose right two
                ' characters are "03", appended after the four-digit year.
                sPath = sPath & Right((100 + Month(Today)).ToString, 2)
            Case "C"
                sCommand = "SELECT RTRIM(ISNULL(LCL.[DCOUMENTFOLDER], '')) AS [DocumentFolder]"
                sCommand = sCommand & vbNewLine & "  FROM [dbo].[client] LCL"
                sCommand = sCommand & vbNewLine & " WHERE(LCL.CLCODE = '" & sClientCodeIfAny.Replace("'", "''") & "')"
                sAlias = ""
                If Not (oKHData.GetSQLTable(sCommand)) Then
                    Dim iErr As Integer = oKHData.KHErrorCode
                    Dim sErrorString As String = oKHData.KHErrorCode.ToString & " - " & oKHData.KHError
                    oKHData.CloseConnection()
                    oKHData = Nothing
                    MsgBox(sErrorString)
                    Return iErr
                End If
                Dim sTempDocumentFolder As String = ""

                If Not (oKHData.ReadFirst) Then
                    Dim iErr As Integer = oKHData.KHErrorCode
                    Dim sErrorString As String = oKHData.KHErrorCode.ToString & " - " & oKHData.KHError
                    oKHData.CloseConnection()
                    oKHData = Nothing
                    MsgBox(sErrorString)
                    Return iErr
                End If

                Try
                    sTempDocumentFolder = oKHData.RowItemString("DocumentFolder")
                Catch ex As Exception
                End Try
                ' A client with no stored folder gets base\clientcode, and that path is written
                ' back to the client row so later saves reuse it; a failed update returns 16.
                If sTempDocumentFolder = "" Then
                    sPath = sTempPath
                    If Right(sPath, 1) <> "\" Then sPath = sPath & "\"
                    sPath = sPath & sClientCodeIfAny
                    sCommand = "UPDATE CLT"
                    sCommand = sCommand & vbNewLine & "   SET CLT.[DcoumentFolder] = '" & sPath.Replace("'", "''") & "'"
                    sCommand = sCommand & vbNewLine & "  FROM [dbo].[client] CLT"
                    sCommand = sCommand & vbNewLine & " WHERE CLT.[CLCODE] = '" & sClientCodeIfAny.Replace("'", "''") & "'"
                    sAlias = ""
                    If Not (oKHData.RunSQLCommand(sCommand)) Then
                        oKHData.CloseConnection()
                        oKHData = Nothing
                        Return 16
                    End If
                Else
                    sPath = sTempDocumentFolder
                End If
            Case Else
                oKHData.CloseConnection()
                oKHData = Nothing
                Return 20
        End Select

        ' An empty folder returns 15; otherwise the folder gets the same drive-to-UNC mapping as
        ' the base path, but sDevice and sUNC are not updated.
        If sPath = "" Then
            oKHData.CloseConnection()
            oKHData = Nothing
            Return 15
        Else
            sFirst = ""

            Try
                sFirst = sPath.Substring(1, 1)
            Catch ex As Exception
            End Try

            If sFirst = ":" Then
                sFirst = sPath.Substring(0, 1).ToUpper
                sCommand = "SELECT AL.[UNC]"
                sCommand = sCommand & vbNewLine & "  FROM [dbo].[UNCAlias] AL"
                sCommand = sCommand & vbNewLine & " WHERE AL.[Drive] = '" & sFirst.Replace("'", "''") & "'"
                sAlias = ""
                If Not (oKHData.GetSQLTable(sCommand)) Then
                    Dim iErr As Integer = oKHData.KHErrorCode
                    Dim sErrorString As String = oKHData.KHErrorCode.ToString & " - " & oKHData.KHError
                    oKHData.CloseConnection()
                    oKHData = Nothing
                    MsgBox(sErrorString)
                    Return iErr
                End If
                Dim sTempUNC As String = ""
                Try
                    If oKHData.ReadFirst Then
                        sTempUNC = oKHData.RowItemString("UNC")
                    End If
                Catch ex As Exception
                End Try
                If Not (sTempUNC = "") Then
                    sPath = sTempUNC & sPath.Substring(2)
                End If
            End If

            ' Unlike the base folder, a folder that cannot be created returns 18 with no message.
            If Not (System.IO.Directory.Exists(sPath)) Then
                Try
                    System.IO.Directory.CreateDirectory(sPath)
                Catch ex As Exception
                End Try
                If Not (System.IO.Directory.Exists(sPath)) Then
                    oKHData.CloseConnection()
                    oKHData = Nothing
                    Return 18
                End If
            End If
        End If


        If sStorageMethod = "C" Then
            ' The matter code is the text after the last "/" of the matter, e.g. "ABC/0042" gives
            ' "0042", and becomes a subfolder; if it cannot be created 19 is returned.
            Dim sMatCode As String = sMatter.Substring(sMatter.LastIndexOf("/") + 1).Trim
            If Not (Right(sPath, 1) = "\") Then sPath = sPath & "\"
            sPath = sPath & sMatCode
            If Not (System.IO.Directory.Exists(sPath)) Then
                Try
                    System.IO.Directory.CreateDirectory(sPath)
                Catch ex As Exception
                End Try
                If Not (System.IO.Directory.Exists(sPath)) Then
                    oKHData.CloseConnection()
                    oKHData = Nothing
                    Return 19
                End If
            End If
            sCasePath = sPath
            If Not (Right(sCasePath, 1) = "\") Then sCasePath = sCasePath & "\"
            ' The file-name template holds tokens filled in per attempt: naming method "T" uses
            ' only the new track reference, otherwise the document name, "_" and the track
            ' reference; storage "D" always uses the latter.
            If oKHData.DocumentNamingMethod = "T" Then
                sCasePath = sCasePath & "{NewTrackRef}"
            Else
                sCasePath = sCasePath & "{DocumentName}_{NewTrackRef}"
            End If
        Else
            sCasePath = sPath
            If Not (Right(sCasePath, 1) = "\") Then sCasePath = sCasePath & "\"
            sCasePath = sCasePath & "{DocumentName}_{NewTrackRef}"
        End If


        Dim icount As Integer
        Dim bRan As Boolean
        If bNewDocument Then
            iAddFile = iVersion
        Else
            ' The diary ID is MAX(ACTIONID)+1 and is retried if the insert fails, e.g. when
            ' another session took that ID. icount rises twice per failed pass, so the sixth
            ' failure (icount 11, then 12) stops with the error code.
            icount = 0
            bRan = False
            Do While Not bRan
                icount = icount + 1
                sCommand = "SELECT ISNULL(MAX(D.[ACTIONID]), 0) + 1 AS [NewDiaryID] FROM [dbo].[diary] D"
                If Not (oKHData.GetSQLTable(sCommand)) Then
                    Dim iErr As Integer = oKHData.KHErrorCode
                    Dim sErrorString As String = oKHData.KHErrorCode.ToString & " - " & oKHData.KHError
                    oKHData.CloseConnection()
                    oKHData = Nothing
                    MsgBox(sErrorString)
                    Return iErr
                End If
                If Not (oKHData.ReadFirst) Then
                    Dim iErr As Integer = oKHData.KHErrorCode
                    Dim sErrorString As String = oKHData.KHErrorCode.ToString & " - " & oKHData.KHError
                    oKHData.CloseConnection()
                    oKHData = Nothing
                    MsgBox(sErrorString)
                    Return iErr
                End If
                ' iAddFile keeps the diary ID that succeeded; the attachment row links to it, and
                ' it is deleted if the attachment loop gives up.
                iAddFile = CInt(Val(oKHData.RowItemString("NewDiaryID")))
                sCommand = oResource.GetString("CreateDiaryStep")
                sCommand = sCommand.Replace("{pActionID}", iAddFile.ToString)
                sCommand = sCommand.Replace("{pFN}", sFullName.Replace("'", "''"))
                sCommand = sCommand.Replace("{pTeam}", sTeam.Replace("'", "''"))
                sCommand = sCommand.Replace("{pDocument}", sFileName.Replace("'", "''"))
                sCommand = sCommand.Replace("{pMatter}", sMatter.Replace("'", "''"))
                sCommand = sCommand.Replace("{pActionCode}", sActionCode.Replace("'", "''"))
                bRan = oKHData.RunSQLCommand(sCommand)

                If bRan Then Exit Do

                icount = icount + 1
                If icount > 10 Then 'stop eternal loop
                    Dim iErr As Integer = oKHData.KHErrorCode
                    Dim sErrorString As String = oKHData.KHErrorCode.ToString & " - " & oKHData.KHError
                    oKHData.CloseConnection()
                    oKHData = Nothing
                    MsgBox(sErrorString)
                    Return iErr
                End If
            Loop
        End If

        icount = 0
        bRan = False
        Dim iTrackRef2 As Integer

        ' The template is kept apart because sCasePath is rebuilt from it on every retry with a
        ' new track reference.
        Dim sCasePathTemplate As String = sCasePath
        Do While Not bRan

            icount = icount + 1

            If Not (bNewDocument) Then
                ' Each pass takes MAX(TrackReference)+1 afresh, so a retry after a failed insert
                ' tries the next free number.
                sCommand = "SELECT ISNULL(MAX([TrackReference]), 0) + 1 AS [NextTrackReference]"
                sCommand = sCommand & vbNewLine & "  FROM [dbo].[diaryattachments]"
                sAlias = ""

                If Not (oKHData.GetSQLTable(sCommand)) Then
                    Dim iErr As Integer = oKHData.KHErrorCode
                    Dim sErrorString As String = oKHData.KHErrorCode.ToString & " - " & oKHData.KHError
                    oKHData.CloseConnection()
                    oKHData = Nothing
                    MsgBox(sErrorString)
                    Return iErr
                End If
                If Not (oKHData.ReadFirst) Then
                    Dim iErr As Integer = oKHData.KHErrorCode
                    Dim sErrorString As String = oKHData.KHErrorCode.ToString & " - " & oKHData.KHError
                    oKHData.CloseConnection()
                    oKHData = Nothing
                    MsgBox(sErrorString)
                    Return iErr
                End If
                iTrackRef2 = CInt(Val(oKHData.RowItemString("NextTrackReference")))
            Else 'new Document
                iTrackRef2 = iTrackRef
            End If
            bRan = False
            Try
                If bNewDocument Then
                    Dim TmpFlNameExist As String = String.Concat(sPDocName.Substring(0, sPDocName.LastIndexOf(".")), "_V", iVersion.ToString, ".", sExt)
                    File.Copy(sPDocName, TmpFlNameExist)

                    sCommand = oResource.GetString("SaveDocVersion")
                    sCommand = sCommand.Replace("{pHandler}", ComponentLogon.LogonHandler.sHandler.Replace("'", "''"))
                    sCommand = sCommand.Replace("{pVersion}", iVersion.ToString)
                    sCommand = sCommand.Replace("{pFilepath}", TmpFlNameExist.Replace("'", "''"))
                    sCommand = sCommand.Replace("{pComments}", sComments.Replace("'", "''"))
                    sCommand = sCommand.Replace("{pTrackReference}", iTrackRef.ToString)
                End If

                ' Tokens are filled and ".PDF" appended, e.g. document "My Report.pdf" with track
                ' reference 57 gives "...\0042\My Report_57.PDF" under storage "C" with the
                ' non-"T" naming method.
                sCasePath = sCasePathTemplate.Replace("{DocumentName}", MakeFilePathSafe(sPDocName.Substring(0, sPDocName.LastIndexOf("."))))
                sCasePath = sCasePath.Replace("{NewTrackRef}", iTrackRef2) & ".PDF"

                ' A source path without "/" at index 2 gets "//" in front, so "server/share/a.pdf"
                ' becomes "//server/share/a.pdf" while "C:/Docs/a.pdf" is unchanged.
                If oDoc.IndexOf("/") <> 2 Then
                    oDoc = "//" + oDoc
                End If

                Dim FileToCopy As New System.IO.FileInfo(oDoc)
                ' The copy overwrites an existing file of that name; any exception is shown and
                ' leaves bRan False, so the loop tries again.
                FileToCopy.CopyTo(sCasePath, True)
                bRan = True

            Catch ex As Exception
                MsgBox(ex.ToString & " - " & ex.Message)
            End Try

            If bRan Then
                If Not (bNewDocument) Then
                    bRan = False
                    sCommand = oResource.GetString("CreateDiaryAttachment")
                    sCommand = sCommand.Replace("{pDiaryID}", iAddFile.ToString)
                    sCommand = sCommand.Replace("{pTrackRef}", iTrackRef2.ToString)
                    sCommand = sCommand.Replace("{pMatter}", sMatter.Replace("'", "''"))
                    sCommand = sCommand.Replace("{pHandler}", sFullName.Replace("'", "''"))
                    sCommand = sCommand.Replace("{pTeam}", sTeam.Replace("'", "''"))
                    sCommand = sCommand.Replace("{pDateEntered}", "getDate()")
                    sCommand = sCommand.Replace("{pLastAccessBy}", sFullName.Replace("'", "''"))
                    sCommand = sCommand.Replace("{pLastAccessDate}", "getDate()")
                    sCommand = sCommand.Replace("{pDocClass}", sDocCls.Replace("'", "''"))
                    sCommand = sCommand.Replace("{pDocType}", sDocType.Replace("'", "''"))
                    sCommand = sCommand.Replace("{pFileName}", sFileName.Replace("'", "''"))

                    ' The stored path maps the UNC root back to its drive: with sUNC "R\" and
                    ' sDevice "F:\", "R\Docs\x.PDF" is saved as "F:\Docs\x.PDF", compared
                    ' case-insensitively.
                    Dim sSavetopath As String = sCasePath
                    If Not (sUNC = "") Then
                        If sSavetopath.ToLower.Substring(0, sUNC.Length) = sUNC.ToLower Then
                            sSavetopath = sDevice & sSavetopath.Substring(sUNC.Length)
                        End If
                    End If

                    sCommand = sCommand.Replace("{pDocPath}", sSavetopath.Replace("{NewTrackRef}", iTrackRef2.ToString).Replace("{DocumentName}", MakeFilePathSafe(sCode).Replace(".", "_")).Replace("'", "''"))
                    bRan = oKHData.RunSQLCommand(sCommand)
                    ' Success ends the loop; on failure the copied file is deleted so the next
                    ' track reference does not leave a stray copy.
                    If bRan Then Exit Do

                    'only if fail delete the created file

                    Try
                        File.Delete(sCasePath.Replace("{NewTrackRef}", iTrackRef2.ToString).Replace("{DocumentName}", MakeFilePathSafe(sCode).Replace(".", "_")))

                    Catch ex As Exception
                    End Try

                End If
            End If

            ' Two increments per pass again allow six attempts; the last failure removes the diary
            ' row and its delegations for iAddFile before returning the error code.
            icount = icount + 1
            If icount > 10 Then 'stop eternal loop
                Dim iErr As Integer = oKHData.KHErrorCode
                Dim sErrorString As String = oKHData.KHErrorCode.ToString & " - " & oKHData.KHError
                sCommand = "DELETE [dbo].[DiaryDelegations] WHERE [ACTIONID] = " & iAddFile.ToString
                oKHData.RunSQLCommand(sCommand)
                sCommand = "DELETE [dbo].[diary] WHERE [ACTIONID] = " & iAddFile.ToString
                oKHData.RunSQLCommand(sCommand)
                oKHData.CloseConnection()
                oKHData = Nothing
                MsgBox(sErrorString)
                Return iErr
            End If
        Loop

        ' After a successful save the matter is added to the handler's recent matter list; its
        ' result is not checked.
        sCommand = "EXEC [dbo].[ky_UpdateRecentMatterList] '{pHandler}', '{pMatter}'"
        sCommand = sCommand.Replace("{pHandler}", sFullName.Replace("'", "''"))
        sCommand = sCommand.Replace("{pMatter}", sMatter.Replace("'", "''"))
        oKHData.RunSQLCommand(sCommand)
        oKHData.CloseConnection()
        oKHData = Nothing

        Return 0

    End Function


    ''' <summary>
    ''' Builds a name using only characters in the ranges a–z, A–Z and 0–9, plus "#", "$", "@",
    ''' space and "."; every other character becomes "_" and outer spaces are trimmed, e.g.
    ''' "Smith/Jones: v2.pdf" gives "Smith_Jones_ v2.pdf".
    ''' </summary>
    Private Function MakeFilePathSafe(sOrg As String) As String
        Dim iLen As Integer = sOrg.Length
        Dim sMid As String
        Dim sRes As String = ""
        For i As Integer = 1 To iLen
            sMid = sOrg.Substring(i - 1, 1)
            Select Case True
                Case sMid >= "a" And sMid <= "z"
                    sRes = sRes & sMid
                Case sMid >= "A" And sMid <= "Z"
                    sRes = sRes & sMid
                Case sMid >= "0" And sMid <= "9"
                    sRes = sRes & sMid
                Case sMid = "#"
                    sRes = sRes & sMid
                Case sMid = "$"
                    sRes = sRes & sMid
                Case sMid = "@"
                    sRes = sRes & sMid
                Case sMid = " "
                    sRes = sRes & sMid
                Case sMid = "."
                    sRes = sRes & sMid
                Case Else
                    sRes = sRes & "_"
            End Select
        Next

        ' Trimming means input of only spaces returns "", which callers check before using the
        ' result.
        Return sRes.Trim
    End Function

End Class
