' Runs named stored procedures through OleDb on a connection taken from EvlavelConnection, either
' filling a DataSet under a read-uncommitted transaction or reading one scalar under the isolation
' level in moIsolationLevel. Both methods follow the same path: build a stored-procedure command
' with mnCommandTimeout, open the connection if needed, wrap the call in a transaction, and commit
' on success. On failure they roll back, log through LogError, record a CommandFailure through
' SetKHError, dispose what they created and rethrow. An exception from the transaction phase leads
' to CloseConnection and one retry on a newly requested connection, and a failure during that
' retry propagates to the caller.
Partial Public Class KHData
    Implements IDisposable

#Region " FillDataSetWithoutTransaction "
    ''' <summary>
    ''' Returns a DataSet filled from procedureName, or Nothing when EvlavelConnection yields no
    ''' connection, either at the start or for the retry. The caller's parameter objects are
    ''' attached to the command and removed again before it is disposed. ADO.NET lets an
    ''' OleDbParameter belong to only one OleDbParameterCollection at a time, so this removal is
    ''' what allows the same objects to be reused by the retry and by later calls. With
    ''' bKeepConnectionOpen True, a successful call leaves the connection open; a failed attempt
    ''' disposes it either way.
    ''' </summary>
    Public Function FillDataSetWithoutTransaction(ByVal procedureName As String, ByVal parameters() As OleDb.OleDbParameter, Optional ByVal bKeepConnectionOpen As Boolean = True) As DataSet

        '******************************************************************
        'added method for faster execution.  just a quick set of data read with a read uncommitted transaction
        '*******************************************************************

        Dim ds As DataSet = Nothing

        ' No exception is raised when no connection is available, so callers must test the result
        ' for Nothing.
        Dim conn As OleDb.OleDbConnection = EvlavelConnection()
        If conn Is Nothing Then Return Nothing

        'Create the command object
        Dim command As OleDb.OleDbCommand = Nothing
        ' The mnCommandTimeout set here is later replaced by the fixed value set through
        ' adapter.SelectCommand, which is this same command object.
        Try
            command = New OleDb.OleDbCommand(procedureName, conn)
            command.CommandType = CommandType.StoredProcedure
            command.CommandTimeout = mnCommandTimeout

        Catch ex As Exception
            ' When the constructor itself failed, command is still Nothing, so Dispose throws a
            ' NullReferenceException. That exception is the one logged and recorded, and the
            ' original exception is rethrown in every case.
            Try
                command.Dispose()
            Catch exCommand As Exception
                Try
                    LogError(exCommand, procedureName & "(" & ListParameters(parameters) & ")")
                Catch
                End Try
                SetKHError(KHErrorCodes.CommandFailure, exCommand.ToString & vbCrLf & exCommand.Message)
            End Try
            Throw ex
        End Try
        ' The caller's own parameter objects go into this collection and stay there until one of
        ' the removal loops below takes them out.
        If Not parameters Is Nothing Then command.Parameters.AddRange(parameters)

        'Create a DataAdapter to dump the results into a DataSet
        Dim adapter As OleDb.OleDbDataAdapter = Nothing
        ' The adapter holds a reference to command rather than a copy, so anything set later
        ' through adapter.SelectCommand changes command too.
        Try
            adapter = New OleDb.OleDbDataAdapter()
            adapter.SelectCommand = command
        Catch ex As Exception
            Try
                LogError(ex, procedureName & "(" & ListParameters(parameters) & ")")
            Catch
            End Try
            SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbCrLf & ex.Message)
            ' Parameters are removed before the command is disposed so the caller's array is not
            ' left bound to a discarded collection.
            Try
                If Not command Is Nothing Then
                    If Not command.Parameters Is Nothing Then
                        While command.Parameters.Count > 0
                            command.Parameters.RemoveAt(0)
                        End While
                    End If
                End If
            Catch
            End Try
            Try
                command.Dispose()
            Catch ex3 As Exception
            End Try
            command = Nothing
            Try
                adapter.Dispose()
            Catch ex4 As Exception
            End Try
            Throw ex
        End Try

        ' The open happens outside the retry handler, so a failure to open reaches the caller
        ' directly with no second attempt.
        If Not conn.State = ConnectionState.Open Then conn.Open()

        'Execute the command in a transaction
        Dim oTransaction As OleDb.OleDbTransaction = Nothing
        Try
            ' Read uncommitted lets the fill proceed without waiting on locks held by other
            ' writers, at the cost of possibly reading rows that those writers later roll back.
            oTransaction = conn.BeginTransaction(IsolationLevel.ReadUncommitted)
            Try
                Try

                    adapter.SelectCommand.Transaction = oTransaction
                    ' Because SelectCommand is command, this value replaces mnCommandTimeout for
                    ' the fill; if mnCommandTimeout were 30, the procedure would still get 120
                    ' seconds.
                    adapter.SelectCommand.CommandTimeout = 120
                    ' AddWithKey copies primary-key information from the result schema into the
                    ' new tables. Passthrough gives unmapped result sets and columns their source
                    ' names, so a procedure returning two result sets yields tables Table and
                    ' Table1.
                    adapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
                    adapter.MissingMappingAction = MissingMappingAction.Passthrough
                    ds = New DataSet
                    adapter.Fill(ds)
                    ' Commit follows Fill so that a successful read ends its transaction before
                    ' the connection is closed or handed back.
                    oTransaction.Commit()

                Catch oEx As Exception
                    ' Each cleanup step below is wrapped on its own so a failing Rollback or
                    ' Dispose cannot skip the rest. The final rethrow is caught by the outer
                    ' handler, which starts the retry.
                    SetKHError(KHErrorCodes.CommandFailure, oEx.ToString & vbCrLf & oEx.Message)

                    Try
                        oTransaction.Rollback()
                    Catch
                    End Try
                    Try
                        LogError(oEx, procedureName & "(" & ListParameters(parameters) & ")")
                    Catch
                    End Try
                    Try
                        ' ds is still Nothing if the failure came before New DataSet, for example
                        ' when assigning the transaction; the empty Catch absorbs the resulting
                        ' exception.
                        ds.Dispose()
                    Catch
                    End Try
                    ds = Nothing
                    Try
                        If Not command Is Nothing Then
                            If Not command.Parameters Is Nothing Then
                                While command.Parameters.Count > 0
                                    command.Parameters.RemoveAt(0)
                                End While
                            End If
                        End If
                    Catch
                    End Try
                    Try
                        command.Dispose()
                    Catch ex3 As Exception
                    End Try
                    command = Nothing
                    Try
                        adapter.Dispose()
                    Catch ex4 As Exception
                    End Try
                    Try
                        ' The connection is disposed on failure regardless of bKeepConnectionOpen.
                        ' The retry then asks EvlavelConnection for a new one.
                        conn.Dispose()
                    Catch ex5 As Exception
                    End Try
                    Throw oEx

                Finally
                    ' This Finally runs after both success and the rethrow above, so it may repeat
                    ' steps already taken. The Nothing checks and empty Catch blocks let those
                    ' repeats pass without raising.
                    If bKeepConnectionOpen = False Then
                        Try
                            If conn.State = ConnectionState.Open Then conn.Close()
                        Catch : End Try
                    End If

                    ' Removing the parameters on the success path is what lets the caller pass the
                    ' same array into another call.
                    Try
                        If Not command Is Nothing Then
                            If Not command.Parameters Is Nothing Then
                                While command.Parameters.Count > 0
                                    command.Parameters.RemoveAt(0)
                                End While
                            End If
                        End If
                    Catch
                    End Try
                    Try
                        command.Dispose()
                    Catch
                    End Try
                    command = Nothing
                    Try
                        adapter.Dispose()
                    Catch
                    End Try
                    ' With bKeepConnectionOpen True, the open connection is left as it is and not
                    ' disposed.
                    If bKeepConnectionOpen = False Then
                        Try
                            conn.Dispose()
                        Catch : End Try
                    End If
                End Try

                ' The transaction is disposed by the Finally below after the return value is
                ' captured, and ds itself is handed to the caller undisposed.
                Return ds
            Finally
                If Not oTransaction Is Nothing Then
                    oTransaction.Dispose()
                End If
            End Try
        Catch exOuter As Exception

            '******************************************************************
            'If the execute fails, this handler will capture it and possibly reset the order of connection 
            'objects queued with connection pooling.
            'May not be the right place for this logic, but adding it for debugging purposes to see if there is any effect.
            '******************************************************************

            Try
                ' Drops the failed connection so the next EvlavelConnection call hands back a
                ' fresh one for the retry.
                CloseConnection()
            Catch : End Try

            'try the execute one more time
            'if it fails, couldn't reset order of connection objects, throw exception
            conn = EvlavelConnection()
            ' If no replacement connection is available, the first failure is not rethrown and the
            ' caller receives Nothing.
            If conn Is Nothing Then Return Nothing

            'Create the command object
            If Not command Is Nothing Then
                ' command is still set here only when the failure happened before the inner
                ' Finally ran, such as in BeginTransaction. Its parameters are removed so they can
                ' be added to the new command below.
                If Not command.Parameters Is Nothing Then
                    While command.Parameters.Count > 0
                        command.Parameters.RemoveAt(0)
                    End While
                End If
                command.Dispose()
                adapter.Dispose()
            End If
            command = Nothing
            Try
                ' The retry rebuilds the command and adapter from scratch on the new connection,
                ' with the same procedure name and timeout.
                command = New OleDb.OleDbCommand(procedureName, conn)
                command.CommandType = CommandType.StoredProcedure
                command.CommandTimeout = mnCommandTimeout

            Catch ex As Exception

                Try
                    command.Dispose()
                Catch exCommand As Exception
                    Try
                        LogError(exCommand, procedureName & "(" & ListParameters(parameters) & ")")
                    Catch
                    End Try
                    SetKHError(KHErrorCodes.CommandFailure, exCommand.ToString & vbCrLf & exCommand.Message)
                End Try
                Throw ex
            End Try
            If Not parameters Is Nothing Then
                ' Adding the parameters one at a time has the same effect as AddRange. It succeeds
                ' because every parameter was removed from the previous command.
                For Each parm As OleDb.OleDbParameter In parameters
                    command.Parameters.Add(parm)
                Next
            End If

            'create the data adapter
            adapter = Nothing
            Try
                adapter = New OleDb.OleDbDataAdapter()
                adapter.SelectCommand = command

            Catch ex As Exception
                Try
                    LogError(ex, procedureName & "(" & ListParameters(parameters) & ")")
                Catch
                End Try
                SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbCrLf & ex.Message)
                Try
                    If Not command Is Nothing Then
                        If Not command.Parameters Is Nothing Then
                            While command.Parameters.Count > 0
                                command.Parameters.RemoveAt(0)
                            End While
                        End If
                    End If
                Catch
                End Try
                Try
                    command.Dispose()
                Catch ex3 As Exception
                End Try
                command = Nothing
                Try
                    adapter.Dispose()
                Catch ex4 As Exception
                End Try
                Throw ex
            End Try

            ' No handler surrounds this second attempt. An exception from the open or from
            ' BeginTransaction, which sits outside the Try below, reaches the caller without
            ' running this attempt's cleanup.
            If Not conn.State = ConnectionState.Open Then conn.Open()
            'Execute the command in a transaction
            oTransaction = conn.BeginTransaction(IsolationLevel.ReadUncommitted)
            Try
                Try
                    adapter.SelectCommand.Transaction = oTransaction
                    adapter.SelectCommand.CommandTimeout = 120
                    adapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
                    adapter.MissingMappingAction = MissingMappingAction.Passthrough
                    ds = New DataSet
                    adapter.Fill(ds)
                    oTransaction.Commit()

                Catch oEx As Exception
                    SetKHError(KHErrorCodes.CommandFailure, oEx.ToString & vbCrLf & oEx.Message)
                    Try
                        oTransaction.Rollback()
                    Catch
                    End Try
                    Try
                        LogError(oEx, procedureName & "(" & ListParameters(parameters) & ")")
                    Catch
                    End Try
                    Try
                        ds.Dispose()
                    Catch
                    End Try
                    ds = Nothing
                    Try
                        If Not command Is Nothing Then
                            If Not command.Parameters Is Nothing Then
                                While command.Parameters.Count > 0
                                    command.Parameters.RemoveAt(0)
                                End While
                            End If
                        End If
                    Catch
                    End Try
                    Try
                        command.Dispose()
                    Catch ex3 As Exception
                    End Try
                    command = Nothing
                    Try
                        adapter.Dispose()
                    Catch ex4 As Exception
                    End Try
                    Try
                        conn.Dispose()
                    Catch ex5 As Exception
                    End Try
                    ' This rethrow leaves the method, since no further retry exists.
                    Throw oEx

                Finally
                    If bKeepConnectionOpen = False Then
                        Try
                            If conn.State = ConnectionState.Open Then conn.Close()
                        Catch : End Try
                    End If
                    Try
                        If Not command Is Nothing Then
                            If Not command.Parameters Is Nothing Then
                                While command.Parameters.Count > 0
                                    command.Parameters.RemoveAt(0)
                                End While
                            End If
                        End If
                    Catch
                    End Try
                    Try
                        command.Dispose()
                    Catch
                    End Try
                    command = Nothing
                    Try
                        adapter.Dispose()
                    Catch
                    End Try
                    If bKeepConnectionOpen = False Then
                        Try
                            conn.Dispose()
                        Catch
                        End Try
                    End If
                End Try
                ' Reached only when the retry committed; ds comes from the second fill.
                Return ds
            Finally
                If Not oTransaction Is Nothing Then
                    oTransaction.Dispose()
                End If
            End Try
        End Try
    End Function
#End Region

#Region " ExecuteScalar "


    ''' <summary>
    ''' Runs procedureName with no parameters and returns ExecuteScalar's value: the first column of
    ''' the first row of the result set. That value is Nothing for an empty result and DBNull.Value
    ''' for a null field, and the method also returns Nothing when no connection can be obtained. No
    ''' adapter is involved, so mnCommandTimeout stays in force. Retry and cleanup mirror
    ''' FillDataSetWithoutTransaction, apart from the parameter handling.
    ''' </summary>
    Public Function ExecuteScalar(ByVal procedureName As String, Optional ByVal bKeepConnectionOpen As Boolean = True) As Object

        'first, open a connection, start a transaction, and start a command

        Dim conn As OleDb.OleDbConnection = EvlavelConnection()
        If conn Is Nothing Then Return Nothing

        'Create the command object
        Dim command As OleDb.OleDbCommand = Nothing
        Try
            command = New OleDb.OleDbCommand(procedureName, conn)
            command.CommandType = CommandType.StoredProcedure
            command.CommandTimeout = mnCommandTimeout

        Catch ex As Exception

            ' Logging and the error code happen only when this Dispose throws, as when command is
            ' still Nothing. The log entry carries the procedure name alone, since this method has
            ' no parameters.
            Try
                command.Dispose()
            Catch exCommand As Exception
                Try
                    LogError(exCommand, procedureName)
                Catch
                End Try

                SetKHError(KHErrorCodes.CommandFailure, exCommand.ToString & vbCrLf & exCommand.Message)
            End Try
            Throw ex
        End Try

        ' As in the fill method, the open sits outside the retry handler.
        If Not conn.State = ConnectionState.Open Then conn.Open()

        'Execute the command in a transaction
        Dim oTransaction As OleDb.OleDbTransaction = Nothing
        ' Every path that skips assigning result leaves by exception or by Return Nothing, so the
        ' Return statements never see an unassigned value.
        Dim result As Object
        Try
            ' The isolation level comes from the instance field moIsolationLevel rather than being
            ' fixed to read uncommitted as in the fill method.
            oTransaction = conn.BeginTransaction(moIsolationLevel)
            Try
                Try
                    command.Transaction = oTransaction
                    result = command.ExecuteScalar()
                    oTransaction.Commit()

                Catch ex As Exception
                    SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbCrLf & ex.Message)

                    Try
                        oTransaction.Rollback()
                    Catch : End Try

                    Try
                        LogError(ex, procedureName)
                    Catch
                    End Try
                    Try
                        command.Dispose()
                    Catch
                    End Try
                    ' A failed execute disposes the connection regardless of bKeepConnectionOpen.
                    ' The outer handler then calls CloseConnection and asks EvlavelConnection for
                    ' another.
                    Try
                        conn.Dispose()
                    Catch
                    End Try
                    Throw ex

                Finally
                    If bKeepConnectionOpen = False Then
                        Try
                            If conn.State = ConnectionState.Open Then conn.Close()
                        Catch : End Try
                    End If
                    ' The command is disposed on every path through this Finally, including
                    ' success. Unlike the fill method it is not set to Nothing; the retry simply
                    ' assigns a new one.
                    Try
                        command.Dispose()
                    Catch : End Try
                    If bKeepConnectionOpen = False Then
                        Try
                            conn.Dispose()
                        Catch : End Try
                    End If
                End Try
            Finally
                If Not oTransaction Is Nothing Then
                    oTransaction.Dispose()
                End If
            End Try

            ' Reached only when the first attempt committed.
            Return result

        Catch oex As Exception

            '******************************************************************
            'If the execute fails, this handler will capture it and possibly reset the order of connection 
            'objects queued with connection pooling.
            'May not be the right place for this logic, but adding it for debugging purposes to see if there is any effect.
            '******************************************************************

            Try
                CloseConnection()
            Catch : End Try

            'try the execute one more time
            'if it fails, couldn't reset order of connection objects, throw exception
            conn = EvlavelConnection()
            ' A missing replacement connection swallows the first failure, and the caller gets
            ' Nothing.
            If conn Is Nothing Then Return Nothing

            'Create the command object
            command = Nothing
            ' command is rebuilt on the new connection. The old one was already disposed by the
            ' Finally above, so no extra cleanup is needed before replacing it.
            Try
                command = New OleDb.OleDbCommand(procedureName, conn)
                command.CommandType = CommandType.StoredProcedure
                command.CommandTimeout = mnCommandTimeout

            Catch ex As Exception

                Try
                    command.Dispose()
                Catch exCommand As Exception
                    Try
                        LogError(exCommand, procedureName)
                    Catch
                    End Try
                    SetKHError(KHErrorCodes.CommandFailure, exCommand.ToString & vbCrLf & exCommand.Message)
                End Try
                Throw ex
            End Try

            If Not conn.State = ConnectionState.Open Then conn.Open()
            'Execute the command in a transaction
            oTransaction = conn.BeginTransaction(moIsolationLevel)
            ' BeginTransaction on the previous line sits outside this Try, so a failure there
            ' skips the cleanup below and reaches the caller.
            Try
                Try
                    command.Transaction = oTransaction
                    result = command.ExecuteScalar()
                    oTransaction.Commit()

                Catch ex As Exception
                    SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbCrLf & ex.Message)

                    Try
                        oTransaction.Rollback()
                    Catch
                    End Try
                    Try
                        LogError(ex, procedureName)
                    Catch
                    End Try
                    Try
                        command.Dispose()
                    Catch
                    End Try
                    Try
                        conn.Dispose()
                    Catch
                    End Try
                    ' Leaves the method, because no handler surrounds the retry.
                    Throw ex

                Finally
                    If bKeepConnectionOpen = False Then
                        Try
                            If conn.State = ConnectionState.Open Then conn.Close()
                        Catch : End Try
                    End If
                    Try
                        command.Dispose()
                    Catch
                    End Try
                    If bKeepConnectionOpen = False Then
                        Try
                            conn.Dispose()
                        Catch
                        End Try
                    End If
                End Try
            Finally
                If Not oTransaction Is Nothing Then
                    oTransaction.Dispose()
                End If
            End Try
            ' result here comes from the retry's ExecuteScalar, which committed successfully.
            Return result

        End Try

    End Function

#End Region

End Class
