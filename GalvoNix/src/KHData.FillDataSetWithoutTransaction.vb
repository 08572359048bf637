' Runs a stored procedure through OleDb and returns its result sets as a disconnected DataSet,
' retrying once on a fresh connection if the fill fails. FillDataSetWithoutTransaction takes its
' connection from EvlavelConnection, wraps a stored-procedure command in a data adapter, opens the
' connection if needed and fills inside a ReadUncommitted transaction that is committed before
' returning. Errors are recorded through SetKHError and LogError, with LogError's own failures
' swallowed. Only a failure from BeginTransaction onward triggers the retry; failures while
' building the command or adapter, or while opening the connection, go straight to the caller.
Partial Public Class KHData
    Implements IDisposable

#Region " Private Declarations "
#End Region

#Region " Methods and Functions "

#Region "Fill DataSet Functions"

    ''' <summary>
    ''' Returns Nothing, without raising, when EvlavelConnection yields no connection, either at the
    ''' start or at the retry. bKeepConnectionOpen only matters on the success path: when False the
    ''' Finally blocks close and dispose the connection, which does not affect the caller because
    ''' the returned DataSet keeps no link to it.
    ''' </summary>
    Public Function FillDataSetWithoutTransaction(procedureName As String, Optional bKeepConnectionOpen As Boolean = True) As DataSet
        Dim fdsReturnValueDataSet As DataSet = Nothing

        Dim oleConnection As OleDb.OleDbConnection = EvlavelConnection()

        If oleConnection Is Nothing Then
            Return Nothing
        End If

        Dim selectCommand As OleDb.OleDbCommand = Nothing
        Try
            selectCommand = New OleDb.OleDbCommand(procedureName, oleConnection)
            selectCommand.CommandType = CommandType.StoredProcedure
            ' The fixed 120 seconds set just before Fill replaces this value, so mnCommandTimeout
            ' does not govern the query actually run.
            selectCommand.CommandTimeout = mnCommandTimeout
        Catch ex As Exception
            Try
                selectCommand.Dispose()
            Catch ex2 As Exception
                Try
                    LogError(ex2, procedureName)
                Catch inex As Exception

                End Try
                SetKHError(KHErrorCodes.CommandFailure, ex2.ToString() & vbNewLine & ex2.Message)
            End Try

            Throw ex
        End Try

        Dim dataAdapter As OleDb.OleDbDataAdapter = Nothing
        Try
            dataAdapter = New OleDb.OleDbDataAdapter()
            dataAdapter.SelectCommand = selectCommand
        Catch ex As Exception
            Try
                LogError(ex, procedureName)
            Catch inex As Exception

            End Try
            SetKHError(KHErrorCodes.CommandFailure, ex.ToString() & vbNewLine & ex.Message)
            Try
                selectCommand.Dispose()
            Catch exs As Exception

            End Try

            Try
                dataAdapter.Dispose()
            Catch exs As Exception

            End Try
            Throw ex
        End Try


        ' BeginTransaction needs an open connection, so a closed one is opened here. This call is
        ' outside the retrying Try, so a failure to open reaches the caller directly.
        If Not (oleConnection.State = ConnectionState.Open) Then
            oleConnection.Open()
        End If

        Try
            ' ReadUncommitted lets the read see rows other sessions have not yet committed and
            ' avoids waiting on their locks. The Using disposes the transaction only after the
            ' Finally has run.
            Using daTransaction As OleDb.OleDbTransaction = oleConnection.BeginTransaction(System.Data.IsolationLevel.ReadUncommitted)
                Try
                    ' OleDb refuses to execute a command on a connection with a pending
                    ' transaction unless the command is enlisted in it.
                    dataAdapter.SelectCommand.Transaction = daTransaction
                    dataAdapter.SelectCommand.CommandTimeout = 120
                    ' AddWithKey brings primary key and constraint schema into the new tables, and
                    ' Passthrough keeps each source column name. A procedure returning two result
                    ' sets, for example, yields tables named Table and Table1.
                    dataAdapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
                    dataAdapter.MissingMappingAction = MissingMappingAction.Passthrough

                    fdsReturnValueDataSet = New DataSet()

                    dataAdapter.Fill(fdsReturnValueDataSet)

                    ' Commit runs only after Fill has read every row into memory, so the
                    ' transaction ends before the data is handed back.
                    daTransaction.Commit()
                Catch ex As Exception
                    ' The error is recorded here even though the retry may still succeed. The
                    ' dataset, command, adapter and connection are then disposed whatever
                    ' bKeepConnectionOpen says, each in its own Try so one failed disposal does
                    ' not stop the next.
                    SetKHError(KHErrorCodes.CommandFailure, ex.ToString() & vbNewLine & ex.Message)
                    Try
                        daTransaction.Rollback()
                    Catch exr As Exception
                    End Try
                    Try
                        LogError(ex, procedureName)
                    Catch exx As Exception

                    End Try

                    Try
                        fdsReturnValueDataSet.Dispose()
                    Catch exd As Exception

                    End Try
                    fdsReturnValueDataSet = Nothing

                    Try
                        selectCommand.Dispose()
                    Catch ex2 As Exception
                    End Try

                    Try
                        dataAdapter.Dispose()
                    Catch ex2 As Exception

                    End Try

                    Try
                        ' The first connection is disposed before the retry, which works on the
                        ' connection returned by the second EvlavelConnection call.
                        oleConnection.Dispose()
                    Catch ex2 As Exception

                    End Try

                    ' Rethrowing leaves the Using and lands in the bare Catch below, which starts
                    ' the retry. The Finally runs first.
                    Throw ex

                Finally
                    ' Because Finally runs after the Return, closing and disposing here happen
                    ' before the caller receives the DataSet.
                    If Not bKeepConnectionOpen Then
                        Try
                            If (oleConnection.State = ConnectionState.Open) Then
                                oleConnection.Close()
                            End If
                        Catch ex2 As Exception

                        End Try
                    End If

                    Try
                        selectCommand.Dispose()
                    Catch ex2 As Exception

                    End Try

                    Try
                        dataAdapter.Dispose()
                    Catch ex2 As Exception

                    End Try
                    If Not bKeepConnectionOpen Then
                        Try
                            oleConnection.Dispose()
                        Catch ex2 As Exception

                        End Try
                    End If

                End Try

                ' The caller owns the returned DataSet. The command and adapter that filled it
                ' have already been disposed by the Finally.
                Return fdsReturnValueDataSet

            End Using

        Catch
            'the first attempt failed, so retry once on a fresh connection
            Try
                ' Exceptions from CloseConnection are swallowed so that they cannot stop the
                ' retry.
                CloseConnection()
            Catch exc As Exception

            End Try

            ' If no fresh connection is available, the first attempt's exception is not rethrown.
            ' The caller gets Nothing, and only the recorded error and log entry remain.
            oleConnection = EvlavelConnection()

            If oleConnection Is Nothing Then
                Return Nothing
            End If

            selectCommand = Nothing
            ' From here the steps mirror the first attempt but have no enclosing catch, so any
            ' failure during the retry reaches the caller.
            Try
                selectCommand = New OleDb.OleDbCommand(procedureName, oleConnection)
                selectCommand.CommandType = CommandType.StoredProcedure
                selectCommand.CommandTimeout = mnCommandTimeout
            Catch ex As Exception
                Try
                    selectCommand.Dispose()
                Catch ex2 As Exception
                    Try
                        LogError(ex2, procedureName)
                    Catch inex As Exception

                    End Try
                    SetKHError(KHErrorCodes.CommandFailure, ex2.ToString() & vbNewLine & ex2.Message)
                End Try

                Throw ex
            End Try

            dataAdapter = Nothing
            Try
                dataAdapter = New OleDb.OleDbDataAdapter()
                dataAdapter.SelectCommand = selectCommand
            Catch ex As Exception
                Try
                    LogError(ex, procedureName)
                Catch inex As Exception

                End Try
                SetKHError(KHErrorCodes.CommandFailure, ex.ToString() & vbNewLine & ex.Message)
                Try
                    selectCommand.Dispose()
                Catch exs As Exception

                End Try

                Try
                    dataAdapter.Dispose()
                Catch exs As Exception

                End Try
                Throw ex
            End Try

            If Not (oleConnection.State = ConnectionState.Open) Then
                oleConnection.Open()
            End If

            ' On failure, this Catch records, rolls back, logs and disposes exactly as the first
            ' attempt did, then rethrows.
            Using retryTransaction As OleDb.OleDbTransaction = oleConnection.BeginTransaction(System.Data.IsolationLevel.ReadUncommitted)
                Try
                    dataAdapter.SelectCommand.Transaction = retryTransaction
                    dataAdapter.SelectCommand.CommandTimeout = 120
                    dataAdapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
                    dataAdapter.MissingMappingAction = MissingMappingAction.Passthrough

                    fdsReturnValueDataSet = New DataSet()

                    dataAdapter.Fill(fdsReturnValueDataSet)

                    retryTransaction.Commit()
                Catch ex As Exception
                    SetKHError(KHErrorCodes.CommandFailure, ex.ToString() & vbNewLine & ex.Message)
                    Try
                        retryTransaction.Rollback()
                    Catch exr As Exception
                    End Try
                    Try
                        LogError(ex, procedureName)
                    Catch exx As Exception

                    End Try

                    Try
                        fdsReturnValueDataSet.Dispose()
                    Catch exd As Exception

                    End Try
                    fdsReturnValueDataSet = Nothing

                    Try
                        selectCommand.Dispose()
                    Catch ex2 As Exception
                    End Try

                    Try
                        dataAdapter.Dispose()
                    Catch ex2 As Exception

                    End Try

                    Try
                        oleConnection.Dispose()
                    Catch ex2 As Exception

                    End Try

                    ' This rethrow ends the method, because no third attempt is made.
                    Throw ex

                Finally
                    If Not bKeepConnectionOpen Then
                        Try
                            If (oleConnection.State = ConnectionState.Open) Then
                                oleConnection.Close()
                            End If
                        Catch ex2 As Exception

                        End Try
                    End If

                    Try
                        selectCommand.Dispose()
                    Catch ex2 As Exception

                    End Try

                    Try
                        dataAdapter.Dispose()
                    Catch ex2 As Exception

                    End Try
                    If Not bKeepConnectionOpen Then
                        Try
                            oleConnection.Dispose()
                        Catch ex2 As Exception

                        End Try
                    End If

                End Try

                ' Reached only when the retry's fill and commit both succeeded.
                Return fdsReturnValueDataSet

            End Using

        End Try

    End Function


#End Region


#End Region

End Class
