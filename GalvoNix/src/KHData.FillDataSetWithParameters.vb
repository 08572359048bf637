' Runs a stored procedure through OLE DB inside a transaction and loads its result sets into a new
' DataSet. If the transactional part fails, it retries once on a new connection. Control goes from
' EvlavelConnection to a command and adapter built around the caller's parameter array, then to a
' Fill that commits on success. Errors are recorded through SetKHError and LogError and then
' rethrown; errors from the retry reach the caller. The class fields moIsolationLevel and
' mnCommandTimeout shape each attempt, and the caller's parameters are detached from the first
' command so the retry can attach them again.
Option Explicit On

Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Xml.Serialization
Imports System.Security.Cryptography

Partial Public Class KHData
    Implements IDisposable

    ''' <summary>
    ''' Returns Nothing when no connection is available on either attempt, a filled DataSet on
    ''' success, and throws when both attempts fail. bKeepConnectionOpen only affects the success
    ''' path, because a failed fill disposes the connection either way.
    ''' </summary>
    Public Function FillDataSet(ByVal procedureName As String, ByVal parameters As OleDbParameter(), Optional ByVal bKeepConnectionOpen As Boolean = True) As DataSet
        Dim oDataSet As DataSet = Nothing
        Dim oConnection As OleDbConnection = EvlavelConnection()

        If oConnection Is Nothing Then
            Return Nothing
        End If

        Dim oCommand As OleDbCommand = Nothing
        Try
            oCommand = New OleDbCommand(procedureName, oConnection)
            oCommand.CommandType = CommandType.StoredProcedure
            ' This timeout is replaced by a fixed 120 seconds just before Fill, so
            ' mnCommandTimeout does not govern the query itself.
            oCommand.CommandTimeout = mnCommandTimeout
        Catch exCommand As Exception
            ' The failing command is disposed and the original exception is rethrown. Logging and
            ' the error code only happen here if that dispose itself fails.
            Try
                oCommand.Dispose()
            Catch exCommandDispose As Exception
                Try
                    LogError(exCommandDispose, procedureName + "(" + ListParameters(parameters) + ")")
                Catch
                End Try
                SetKHError(KHErrorCodes.CommandFailure, exCommandDispose.ToString() & vbCrLf & exCommandDispose.Message)
            End Try
            Throw exCommand
        End Try

        ' The parameter objects are attached directly, not copied. An OleDbParameter can belong to
        ' only one parameter collection at a time, which is why every cleanup path below empties
        ' the collection.
        If Not parameters Is Nothing Then oCommand.Parameters.AddRange(parameters)

        Dim oAdapter As OleDbDataAdapter = Nothing
        Try
            oAdapter = New OleDbDataAdapter()
            oAdapter.SelectCommand = oCommand
        Catch exAdapter As Exception
            Try
                LogError(exAdapter, procedureName + "(" + ListParameters(parameters) + ")")
            Catch
            End Try
            SetKHError(KHErrorCodes.CommandFailure, exAdapter.ToString() & vbCrLf & exAdapter.Message)
            Try
                ' Detaching the parameters before disposal leaves the caller's array free to be
                ' added to another command later.
                If Not oCommand Is Nothing Then
                    If Not oCommand.Parameters Is Nothing Then
                        Do While oCommand.Parameters.Count > 0
                            oCommand.Parameters.RemoveAt(0)
                        Loop
                    End If
                End If
            Catch
            End Try
            Try
                oCommand.Dispose()
            Catch exAdapterCommandDispose As Exception
            End Try
            oCommand = Nothing
            Try
                oAdapter.Dispose()
            Catch exAdapterDispose As Exception
            End Try
            Throw exAdapter
        End Try

        ' The open happens outside the retry Try, so a failure to open the first connection goes
        ' straight to the caller without a retry.
        If Not oConnection.State = ConnectionState.Open Then oConnection.Open()

        Try
            ' The transaction is disposed by Using when the block exits, including after the
            ' Return below.
            Using oTransaction As OleDbTransaction = oConnection.BeginTransaction(moIsolationLevel)
                Try
                    oAdapter.SelectCommand.Transaction = oTransaction
                    oAdapter.SelectCommand.CommandTimeout = 120
                    ' AddWithKey brings primary-key information into each new DataTable, so
                    ' Rows.Find and key constraints work on the result.
                    oAdapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
                    ' Passthrough keeps the source column names as the DataTable column names,
                    ' because no table mappings are defined.
                    oAdapter.MissingMappingAction = MissingMappingAction.Passthrough
                    oDataSet = New DataSet()
                    oAdapter.Fill(oDataSet)
                    oTransaction.Commit()
                Catch exFill As Exception
                    ' The error is recorded before the rollback, so a failing rollback does not
                    ' lose the cause.
                    SetKHError(KHErrorCodes.CommandFailure, exFill.ToString() & vbCrLf & exFill.Message)
                    Try
                        oTransaction.Rollback()
                    Catch
                    End Try
                    Try
                        LogError(exFill, procedureName + "(" + ListParameters(parameters) + ")")
                    Catch
                    End Try
                    Try
                        ' The half-filled DataSet is discarded so no partial result can escape.
                        oDataSet.Dispose()
                    Catch
                    End Try
                    oDataSet = Nothing
                    Try
                        If Not oCommand Is Nothing Then
                            If Not oCommand.Parameters Is Nothing Then
                                Do While oCommand.Parameters.Count > 0
                                    oCommand.Parameters.RemoveAt(0)
                                Loop
                            End If
                        End If
                    Catch
                    End Try
                    Try
                        oCommand.Dispose()
                    Catch exFillCommandDispose As Exception
                    End Try
                    oCommand = Nothing
                    Try
                        oAdapter.Dispose()
                    Catch exFillAdapterDispose As Exception
                    End Try
                    ' Disposing the connection here, whatever bKeepConnectionOpen says, gives the
                    ' retry path no reason to reuse a connection left in a failed state.
                    Try
                        oConnection.Dispose()
                    Catch exFillConnectionDispose As Exception
                    End Try
                    Throw exFill
                Finally
                    ' This Finally runs after the Catch as well. In the failure path oCommand is
                    ' already Nothing, so the remaining steps only matter on success.
                    If Not bKeepConnectionOpen Then
                        Try
                            If oConnection.State = ConnectionState.Open Then oConnection.Close()
                        Catch
                        End Try
                    End If
                    Try
                        If Not oCommand Is Nothing Then
                            If Not oCommand.Parameters Is Nothing Then
                                Do While oCommand.Parameters.Count > 0
                                    oCommand.Parameters.RemoveAt(0)
                                Loop
                            End If
                        End If
                    Catch
                    End Try
                    Try
                        oCommand.Dispose()
                    Catch
                    End Try
                    oCommand = Nothing
                    Try
                        oAdapter.Dispose()
                    Catch
                    End Try
                    ' When the caller keeps the connection open, it stays open for later calls;
                    ' otherwise it is closed above and disposed here.
                    If Not bKeepConnectionOpen Then
                        Try
                            oConnection.Dispose()
                        Catch
                        End Try
                    End If
                End Try
                ' The Finally has already run by this point. The DataSet is returned while the
                ' Using disposes the committed transaction.
                Return oDataSet
            End Using
        Catch
            ' This point is reached by any exception from BeginTransaction, Fill or cleanup in the
            ' first attempt. CloseConnection errors are ignored so the retry still runs.
            Try
                CloseConnection()
            Catch
            End Try

            ' The retry starts again from EvlavelConnection. A Nothing here returns Nothing, even
            ' though the first attempt threw.
            oConnection = EvlavelConnection()
            If oConnection Is Nothing Then
                Return Nothing
            End If

            ' If BeginTransaction itself threw, the first command still holds the caller's
            ' parameters. They must be released, or the AddRange below would throw because they
            ' already belong to another collection.
            If Not oCommand Is Nothing Then
                If Not oCommand.Parameters Is Nothing Then
                    Do While oCommand.Parameters.Count > 0
                        oCommand.Parameters.RemoveAt(0)
                    Loop
                End If
            End If
            oCommand = Nothing

            Try
                ' From here the code repeats the first attempt step by step. Exceptions are no
                ' longer caught around it, so any failure goes to the caller.
                oCommand = New OleDbCommand(procedureName, oConnection)
                oCommand.CommandType = CommandType.StoredProcedure
                oCommand.CommandTimeout = mnCommandTimeout
            Catch exRetryCommand As Exception
                Try
                    oCommand.Dispose()
                Catch exRetryCommandDispose As Exception
                    Try
                        LogError(exRetryCommandDispose, procedureName + "(" + ListParameters(parameters) + ")")
                    Catch
                    End Try
                    SetKHError(KHErrorCodes.CommandFailure, exRetryCommandDispose.ToString() & vbCrLf & exRetryCommandDispose.Message)
                End Try
                Throw exRetryCommand
            End Try

            ' This succeeds only because every earlier path emptied the first command's
            ' collection, so each parameter belongs to no collection at this point.
            If Not parameters Is Nothing Then oCommand.Parameters.AddRange(parameters)

            oAdapter = Nothing
            Try
                oAdapter = New OleDbDataAdapter()
                oAdapter.SelectCommand = oCommand
            Catch exRetryAdapter As Exception
                Try
                    LogError(exRetryAdapter, procedureName + "(" + ListParameters(parameters) + ")")
                Catch
                End Try
                SetKHError(KHErrorCodes.CommandFailure, exRetryAdapter.ToString() & vbCrLf & exRetryAdapter.Message)
                Try
                    If Not oCommand Is Nothing Then
                        If Not oCommand.Parameters Is Nothing Then
                            Do While oCommand.Parameters.Count > 0
                                oCommand.Parameters.RemoveAt(0)
                            Loop
                        End If
                    End If
                Catch
                End Try
                Try
                    oCommand.Dispose()
                Catch exRetryAdapterCommandDispose As Exception
                End Try
                oCommand = Nothing
                Try
                    oAdapter.Dispose()
                Catch exRetryAdapterDispose As Exception
                End Try
                Throw exRetryAdapter
            End Try

            ' A failure to open this second connection propagates directly to the caller.
            If Not oConnection.State = ConnectionState.Open Then oConnection.Open()

            Using oRetryTransaction As OleDbTransaction = oConnection.BeginTransaction(moIsolationLevel)
                Try
                    oAdapter.SelectCommand.Transaction = oRetryTransaction
                    ' Like the first attempt, the retry runs with a fixed 120-second timeout.
                    oAdapter.SelectCommand.CommandTimeout = 120
                    oAdapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
                    oAdapter.MissingMappingAction = MissingMappingAction.Passthrough
                    oDataSet = New DataSet()
                    oAdapter.Fill(oDataSet)
                    oRetryTransaction.Commit()
                Catch exRetryFill As Exception
                    ' A failure here is recorded, rolled back and logged the same way as in the
                    ' first attempt, but the rethrow below leaves the method.
                    SetKHError(KHErrorCodes.CommandFailure, exRetryFill.ToString() & vbCrLf & exRetryFill.Message)
                    Try
                        oRetryTransaction.Rollback()
                    Catch
                    End Try
                    Try
                        LogError(exRetryFill, procedureName + "(" + ListParameters(parameters) + ")")
                    Catch
                    End Try
                    Try
                        oDataSet.Dispose()
                    Catch
                    End Try
                    oDataSet = Nothing
                    Try
                        If Not oCommand Is Nothing Then
                            If Not oCommand.Parameters Is Nothing Then
                                Do While oCommand.Parameters.Count > 0
                                    oCommand.Parameters.RemoveAt(0)
                                Loop
                            End If
                        End If
                    Catch
                    End Try
                    Try
                        oCommand.Dispose()
                    Catch exRetryFillCommandDispose As Exception
                    End Try
                    oCommand = Nothing
                    Try
                        oAdapter.Dispose()
                    Catch exRetryFillAdapterDispose As Exception
                    End Try
                    ' The retry's connection is disposed on failure, whatever bKeepConnectionOpen
                    ' says.
                    Try
                        oConnection.Dispose()
                    Catch exRetryFillConnectionDispose As Exception
                    End Try
                    Throw exRetryFill
                Finally
                    ' The success-path rules match the first attempt: close and dispose the
                    ' connection only when the caller did not ask to keep it open.
                    If Not bKeepConnectionOpen Then
                        Try
                            If oConnection.State = ConnectionState.Open Then oConnection.Close()
                        Catch
                        End Try
                    End If
                    Try
                        If Not oCommand Is Nothing Then
                            If Not oCommand.Parameters Is Nothing Then
                                Do While oCommand.Parameters.Count > 0
                                    oCommand.Parameters.RemoveAt(0)
                                Loop
                            End If
                        End If
                    Catch
                    End Try
                    Try
                        oCommand.Dispose()
                    Catch
                    End Try
                    oCommand = Nothing
                    Try
                        oAdapter.Dispose()
                    Catch
                    End Try
                    If Not bKeepConnectionOpen Then
                        Try
                            oConnection.Dispose()
                        Catch
                        End Try
                    End If
                End Try
                ' On success after the retry, this returns the second DataSet. The first attempt's
                ' DataSet was already disposed and set to Nothing in its Catch.
                Return oDataSet
            End Using
        End Try
    End Function

End Class
