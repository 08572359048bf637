' Stand-in for SQL Server and its OLE DB provider, compiled into GalvoNix off Windows only.
' The OleDb client classes that KHData calls hand each statement to SQLite (Mono.Data.Sqlite):
' Server (or Data Source) names a folder on this machine, Database (or Initial Catalog) the
' database file in it, and a stored procedure is the SQL kept in "<name>.sql" in that folder.
Imports System.Data.Common
Imports System.IO
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Implements IDisposable

        Friend Sqlite As SqliteConnection
        Friend Folder As String
        Friend PendingTransaction As OleDbTransaction
        ' The handler text of the last SET CONTEXT_INFO batch, read back by CONTEXT_INFO().
        Friend ContextInfo As Object = DBNull.Value
        <ThreadStatic> Friend Shared Executing As OleDbConnection

        Public Property ConnectionString As String

        Shared Sub New()
            SqliteFunction.RegisterFunction(GetType(ContextInfoFunction))
        End Sub

        Public ReadOnly Property State As ConnectionState
            Get
                If Sqlite Is Nothing Then Return ConnectionState.Closed
                Return ConnectionState.Open
            End Get
        End Property

        ''' <summary>
        ''' A missing folder throws InvalidOperationException here, where the real provider throws
        ''' an OleDbException.
        ''' </summary>
        Public Sub Open()
            If Sqlite IsNot Nothing Then Throw New InvalidOperationException("The connection is already open.")
            Dim sDatabase As String = ""
            Folder = ""
            For Each sPart As String In ConnectionString.Split(";"c)
                Dim nEquals As Integer = sPart.IndexOf("="c)
                If nEquals < 0 Then Continue For
                Dim sValue As String = sPart.Substring(nEquals + 1).Trim()
                Select Case sPart.Substring(0, nEquals).Trim().ToLowerInvariant()
                    Case "server", "data source"
                        If sValue.Contains(",") Then sValue = sValue.Substring(0, sValue.LastIndexOf(","c))
                        Folder = sValue
                    Case "database", "initial catalog"
                        sDatabase = sValue
                End Select
            Next
            If Not Directory.Exists(Folder) Then Throw New InvalidOperationException("SQL Server does not exist or access denied: " & Folder)
            Dim oSqlite As New SqliteConnection("Data Source=" & Path.Combine(Folder, sDatabase))
            oSqlite.Open()
            Sqlite = oSqlite
        End Sub

        ''' <summary>
        ''' The isolation level is never applied, while the real connection passes it to the
        ''' provider.
        ''' </summary>
        Public Function BeginTransaction(ByVal isolationLevel As IsolationLevel) As OleDbTransaction
            ' SQLite has one isolation level, so every level asked for gets it.
            PendingTransaction = New OleDbTransaction(Me, Sqlite.BeginTransaction())
            Return PendingTransaction
        End Function

        Public Sub Close()
            If Sqlite Is Nothing Then Return
            Sqlite.Dispose()
            Sqlite = Nothing
            PendingTransaction = Nothing
            ContextInfo = DBNull.Value
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

    End Class

    <SqliteFunction(Name:="CONTEXT_INFO", Arguments:=0, FuncType:=FunctionType.Scalar)>
    Public Class ContextInfoFunction
        Inherits SqliteFunction

        Public Overrides Function Invoke(ByVal args() As Object) As Object
            If OleDbConnection.Executing Is Nothing Then Return DBNull.Value
            Return OleDbConnection.Executing.ContextInfo
        End Function
    End Class

    Public Class OleDbTransaction
        Implements IDisposable

        Private ReadOnly moConnection As OleDbConnection
        Private moSqlite As SqliteTransaction

        Friend Sub New(ByVal oConnection As OleDbConnection, ByVal oSqlite As SqliteTransaction)
            moConnection = oConnection
            moSqlite = oSqlite
        End Sub

        Public Sub Commit()
            moSqlite.Commit()
            [End]()
        End Sub

        Public Sub Rollback()
            moSqlite.Rollback()
            [End]()
        End Sub

        Private Sub [End]()
            If moConnection.PendingTransaction Is Me Then moConnection.PendingTransaction = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Try
                If moConnection.PendingTransaction Is Me AndAlso moConnection.Sqlite IsNot Nothing Then moSqlite.Rollback()
            Catch
            End Try
            [End]()
        End Sub

    End Class

    Public Class OleDbParameter
        Public Property ParameterName As String
        Public Property Value As Object
        Public Property Direction As ParameterDirection = ParameterDirection.Input

        Public Sub New(ByVal sName As String, ByVal oValue As Object)
            ParameterName = sName
            Value = oValue
        End Sub
    End Class

    Public Class OleDbParameterCollection
        Inherits Collections.ObjectModel.Collection(Of OleDbParameter)

        Public Sub AddRange(ByVal values() As OleDbParameter)
            For Each oParameter As OleDbParameter In values
                Add(oParameter)
            Next
        End Sub

        Default Public Overloads ReadOnly Property Item(ByVal sName As String) As OleDbParameter
            Get
                ' An unknown name throws InvalidOperationException from First, where the real
                ' collection throws IndexOutOfRangeException.
                Return Me.First(Function(p) String.Equals(p.ParameterName, sName, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property
    End Class

    Public Class OleDbCommand
        Implements IDisposable

        Public Property CommandText As String
        Public Property Connection As OleDbConnection
        Public Property CommandType As CommandType = CommandType.Text
        ''' <summary>
        ''' The timeout is kept but never applied, whereas the real command gives up after that many
        ''' seconds.
        ''' </summary>
        Public Property CommandTimeout As Integer
        Public Property Transaction As OleDbTransaction
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Public Sub New(ByVal sCommandText As String, ByVal oConnection As OleDbConnection)
            CommandText = sCommandText
            Connection = oConnection
        End Sub

        ' The text that SQLite runs: the command's, or the stored procedure's file.
        Private Function SqlText() As String
            If CommandType <> CommandType.StoredProcedure Then Return CommandText
            Dim sName As String = CommandText.Replace("[", "").Replace("]", "")
            sName = sName.Substring(sName.LastIndexOf("."c) + 1)
            Dim sFile As String = Path.Combine(Connection.Folder, sName & ".sql")
            If Not File.Exists(sFile) Then Throw New InvalidOperationException("Could not find stored procedure '" & sName & "'.")
            Return File.ReadAllText(sFile)
        End Function

        Friend Function CreateSqliteCommand() As SqliteCommand
            If Connection Is Nothing OrElse Connection.State <> ConnectionState.Open Then Throw New InvalidOperationException("The command needs an open connection.")
            If Connection.PendingTransaction IsNot Nothing AndAlso Transaction IsNot Connection.PendingTransaction Then
                Throw New InvalidOperationException("The command must have the transaction that is pending on its connection.")
            End If
            Dim oCommand As New SqliteCommand(SqlText(), Connection.Sqlite)
            For Each oParameter As OleDbParameter In Parameters
                If oParameter.Direction <> ParameterDirection.Output Then
                    ' Parameters are bound by name, whereas the real OleDb provider binds Text
                    ' commands by position to "?" marks and ignores their names.
                    oCommand.Parameters.AddWithValue(oParameter.ParameterName, If(oParameter.Value, DBNull.Value))
                End If
            Next
            OleDbConnection.Executing = Connection
            Return oCommand
        End Function

        ' Output and InputOutput parameters take the same-named column of the first row returned.
        Friend Sub SetOutputs(ByVal oRecord As IDataRecord)
            For Each oParameter As OleDbParameter In Parameters
                If oParameter.Direction = ParameterDirection.Output OrElse oParameter.Direction = ParameterDirection.InputOutput Then
                    For nColumn As Integer = 0 To oRecord.FieldCount - 1
                        If String.Equals(oRecord.GetName(nColumn), oParameter.ParameterName.TrimStart("@"c), StringComparison.OrdinalIgnoreCase) Then oParameter.Value = oRecord(nColumn)
                    Next
                End If
            Next
        End Sub

        Friend Sub SetOutputs(ByVal oTable As DataTable)
            Using oReader As DataTableReader = oTable.CreateDataReader()
                If oReader.Read() Then SetOutputs(oReader)
            End Using
        End Sub

        Public Function ExecuteNonQuery() As Integer
            Dim oContext As Match = Regex.Match(CommandText, "CONVERT\(BINARY\(128\), '((?:[^']|'')*)'\)\s*SET CONTEXT_INFO", RegexOptions.IgnoreCase)
            ' The batch is not run: only its quoted text is kept, for CONTEXT_INFO() to return
            ' later on this connection.
            If oContext.Success Then
                Connection.ContextInfo = oContext.Groups(1).Value.Replace("''", "'")
                Return -1
            End If
            Using oCommand As SqliteCommand = CreateSqliteCommand(), oReader As SqliteDataReader = oCommand.ExecuteReader()
                If oReader.FieldCount > 0 AndAlso oReader.Read() Then SetOutputs(oReader)
                oReader.Close()
                Return oReader.RecordsAffected
            End Using
        End Function

        Public Function ExecuteReader() As DbDataReader
            Dim oDataSet As New DataSet
            ' All rows are read before the reader is returned, so output parameters are set at
            ' once. With the real provider they only arrive once the reader is closed.
            Using oAdapter As New SqliteDataAdapter(CreateSqliteCommand())
                oAdapter.Fill(oDataSet)
            End Using
            If oDataSet.Tables.Count > 0 Then SetOutputs(oDataSet.Tables(0))
            Return oDataSet.CreateDataReader()
        End Function

        Public Function ExecuteScalar() As Object
            Using oReader As DbDataReader = ExecuteReader()
                If oReader.Read() Then Return oReader(0)
            End Using
            Return Nothing
        End Function

        ''' <summary>
        ''' Does nothing, where the real command releases its resources.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

    Public Class OleDbDataAdapter
        Implements IDisposable

        Public Property SelectCommand As OleDbCommand
        Public Property MissingSchemaAction As MissingSchemaAction = MissingSchemaAction.Add
        Public Property MissingMappingAction As MissingMappingAction = MissingMappingAction.Passthrough

        Public Sub New()
        End Sub

        Public Sub New(ByVal sSelectCommandText As String, ByVal oConnection As OleDbConnection)
            SelectCommand = New OleDbCommand(sSelectCommandText, oConnection)
        End Sub

        Private Function CreateSqliteAdapter() As SqliteDataAdapter
            Dim oAdapter As New SqliteDataAdapter(SelectCommand.CreateSqliteCommand())
            oAdapter.MissingSchemaAction = MissingSchemaAction
            oAdapter.MissingMappingAction = MissingMappingAction
            Return oAdapter
        End Function

        Public Function Fill(ByVal oDataSet As DataSet) As Integer
            Dim nTables As Integer = oDataSet.Tables.Count
            Using oAdapter As SqliteDataAdapter = CreateSqliteAdapter(), oSavepoint As New SqliteCommand("SAVEPOINT fill", SelectCommand.Connection.Sqlite)
                oSavepoint.ExecuteNonQuery()
                Try
                    Fill = oAdapter.Fill(oDataSet)
                Catch ex As NullReferenceException When MissingSchemaAction = MissingSchemaAction.AddWithKey
                    ' Mono.Data.Sqlite fails to read key information past the first result set:
                    ' the fill is undone and made again without it.
                    oSavepoint.CommandText = "ROLLBACK TO fill"
                    oSavepoint.ExecuteNonQuery()
                    Do While oDataSet.Tables.Count > nTables
                        oDataSet.Tables.RemoveAt(nTables)
                    Loop
                    oAdapter.MissingSchemaAction = MissingSchemaAction.Add
                    Fill = oAdapter.Fill(oDataSet)
                Finally
                    oSavepoint.CommandText = "RELEASE fill"
                    oSavepoint.ExecuteNonQuery()
                End Try
            End Using
            If oDataSet.Tables.Count > 0 Then SelectCommand.SetOutputs(oDataSet.Tables(0))
        End Function

        Public Function Fill(ByVal oTable As DataTable) As Integer
            Using oAdapter As SqliteDataAdapter = CreateSqliteAdapter()
                Fill = oAdapter.Fill(oTable)
            End Using
            SelectCommand.SetOutputs(oTable)
        End Function

        ''' <summary>
        ''' Does nothing, where the real adapter releases its resources.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

End Namespace
