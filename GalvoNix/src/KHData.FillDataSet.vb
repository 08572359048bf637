' Runs a named stored procedure through an OleDbDataAdapter inside a transaction and returns the
' filled DataSet, or Nothing when EvlavelConnection yields no connection. The command, adapter and
' transaction are built on the connection from EvlavelConnection, with moIsolationLevel and
' mnCommandTimeout read from class state. If anything in the first transactional fill throws, the
' connection is closed through CloseConnection, a new one is requested and the whole
' build-and-fill sequence runs once more. A failure on that second pass goes to the caller.
' Failures are recorded through SetKHError and LogError, and errors raised while logging are
' swallowed.
Option Explicit On
Option Strict On
Imports System.Data.OleDb

Partial Public Class KHData
    Implements IDisposable

#Region " Methods "

#Region " Public Methods "

    ''' <summary>
    ''' bKeepConnectionOpen defaults to True, so the connection stays open for later calls unless
    ''' the caller passes False, in which case it is closed and disposed once the fill finishes or
    ''' fails.
    ''' </summary>
    Public Function FillDataSet(ByVal procedureName As String, Optional ByVal bKeepConnectionOpen As Boolean = True) As DataSet
        Dim ds As DataSet
        ds = Nothing
        ' A Nothing connection ends the call with Nothing and no exception from here, so callers
        ' must check the result.
        Dim cn As OleDbConnection = EvlavelConnection()
        If cn Is Nothing Then
            Return Nothing
        End If
        Dim cmd As OleDbCommand = Nothing
        Try
            cmd = New OleDbCommand(procedureName, cn)
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandTimeout = mnCommandTimeout
        Catch ex As Exception
            ' Cleanup sits in its own Try so that a failed Dispose is logged and recorded while
            ' the construction exception is still the one rethrown.
            Try
                cmd.Dispose()
            Catch ex2 As Exception
                Try
                    LogError(ex2, procedureName)
                Catch
                End Try
                SetKHError(KHErrorCodes.CommandFailure, ex2.ToString & vbCrLf & ex2.Message)
            End Try
            Throw ex
        End Try

        Dim da As OleDbDataAdapter = Nothing
        Try
            da = New OleDbDataAdapter
            da.SelectCommand = cmd
        Catch ex As Exception
            Try
                LogError(ex, procedureName)
            Catch
            End Try
            SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbCrLf & ex.Message)
            Try
                cmd.Dispose()
            Catch ex2 As Exception

            End Try
            Try
                da.Dispose()
            Catch ex2 As Exception
            End Try
            Throw ex
        End Try

        ' A connection kept open by an earlier call is reused as is, and opening only when not
        ' Open avoids opening it twice; this Open sits outside the retry Try, so a failure to open
        ' propagates without a second attempt.
        If Not cn.State = ConnectionState.Open Then
            cn.Open()
        End If
        Try
            Using txEvlavel As OleDbTransaction = cn.BeginTransaction(moIsolationLevel)
                Try

                    ' OleDb requires a command on a connection with a pending local transaction to
                    ' carry that transaction, so it is attached before Fill.
                    da.SelectCommand.Transaction = txEvlavel
                    ' This replaces the mnCommandTimeout value set when the command was built, so
                    ' every fill runs with a 120 second limit.
                    da.SelectCommand.CommandTimeout = 120 '120  seconds is just too high
                    ' AddWithKey brings primary key information into the new tables, and
                    ' Passthrough keeps source table and column names without any mappings.
                    da.MissingSchemaAction = MissingSchemaAction.AddWithKey
                    da.MissingMappingAction = MissingMappingAction.Passthrough

                    ds = New DataSet
                    da.Fill(ds)
                    ' Commit runs only after Fill has returned, so a failed fill is rolled back in
                    ' the Catch and never committed.
                    txEvlavel.Commit()


                Catch ex As Exception
                    ' After recording, rolling back and logging, this path disposes the DataSet,
                    ' command, adapter and connection and rethrows, which hands control to the
                    ' outer Catch and its retry.
                    SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbCrLf & ex.Message)
                    Try
                        txEvlavel.Rollback()
                    Catch
                    End Try
                    Try
                        LogError(ex, procedureName)
                    Catch
                    End Try
                    Try
                        ds.Dispose()
                    Catch
                    End Try
                    ds = Nothing
                    Try
                        cmd.Dispose()
                    Catch ex2 As Exception

                    End Try
                    Try
                        da.Dispose()
                    Catch ex2 As Exception

                    End Try
                    Try
                        cn.Dispose()
                    Catch ex2 As Exception

                    End Try
                    Throw ex
                Finally
                    ' This Finally runs on success and on failure: the command and adapter are
                    ' disposed on both paths, while the connection is closed and disposed only
                    ' when bKeepConnectionOpen is False.
                    If Not bKeepConnectionOpen Then
                        Try
                            If cn.State = ConnectionState.Open Then
                                cn.Close()
                            End If
                        Catch
                        End Try
                    End If
                    Try
                        cmd.Dispose()
                    Catch

                    End Try
                    Try
                        da.Dispose()
                    Catch

                    End Try
                    If Not bKeepConnectionOpen Then
                        Try
                            cn.Dispose()
                        Catch
                        End Try
                    End If
                End Try
                ' Reached only when Fill and Commit succeeded, since the Catch rethrows; leaving
                ' the Using disposes the committed transaction.
                Return ds
            End Using
        Catch ex As Exception
            ' do again if the first time through has a data change error
            Try
                ' Any exception from the first transactional attempt lands here, including one
                ' from BeginTransaction, whatever its kind; the connection is closed before a new
                ' one is requested.
                CloseConnection()
            Catch
            End Try
            ' If no connection comes back, the retry returns Nothing and the first exception is
            ' dropped.
            cn = EvlavelConnection()
            If cn Is Nothing Then
                Return Nothing
            End If

            cmd = Nothing
            Try
                cmd = New OleDbCommand(procedureName, cn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandTimeout = mnCommandTimeout
            Catch ex2 As Exception
                Try
                    cmd.Dispose()
                Catch ex4 As Exception
                    Try
                        LogError(ex4, procedureName)
                    Catch
                    End Try
                    SetKHError(KHErrorCodes.CommandFailure, ex4.ToString & vbCrLf & ex4.Message)
                End Try
                Throw ex2
            End Try

            da = Nothing
            Try
                da = New OleDbDataAdapter
                da.SelectCommand = cmd
            Catch ex2 As Exception

                Try
                    LogError(ex2, procedureName)
                Catch
                End Try
                SetKHError(KHErrorCodes.CommandFailure, ex2.ToString & vbCrLf & ex2.Message)

                Try
                    cmd.Dispose()
                Catch ex3 As Exception

                End Try
                Try
                    da.Dispose()
                Catch ex3 As Exception

                End Try

                Throw ex2
            End Try

            If Not cn.State = ConnectionState.Open Then
                cn.Open()
            End If
            ' The second pass repeats the first step for step, but nothing follows it, so an
            ' exception here reaches the caller after the same rollback and disposal.
            Using txEvlavel As OleDbTransaction = cn.BeginTransaction(moIsolationLevel)
                Try
                    da.SelectCommand.Transaction = txEvlavel
                    da.SelectCommand.CommandTimeout = 120    '120 seconds is just too high
                    da.MissingSchemaAction = MissingSchemaAction.AddWithKey
                    da.MissingMappingAction = MissingMappingAction.Passthrough

                    ds = New DataSet
                    da.Fill(ds)
                    txEvlavel.Commit()
                Catch ex2 As Exception
                    SetKHError(KHErrorCodes.CommandFailure, ex2.ToString & vbCrLf & ex2.Message)
                    Try
                        txEvlavel.Rollback()
                    Catch
                    End Try
                    Try
                        LogError(ex2, procedureName)
                    Catch
                    End Try
                    Try
                        ds.Dispose()
                    Catch
                    End Try
                    ds = Nothing
                    Try
                        cmd.Dispose()
                    Catch ex3 As Exception

                    End Try
                    Try
                        da.Dispose()
                    Catch ex3 As Exception

                    End Try
                    Try
                        cn.Dispose()
                    Catch ex3 As Exception

                    End Try
                    Throw ex2
                Finally
                    ' The same cleanup rules as the first pass apply: the connection is only
                    ' closed and disposed when the caller asked not to keep it open.
                    If Not bKeepConnectionOpen Then
                        Try
                            If cn.State = ConnectionState.Open Then
                                cn.Close()
                            End If
                        Catch
                        End Try
                    End If
                    Try
                        cmd.Dispose()
                    Catch

                    End Try
                    Try
                        da.Dispose()
                    Catch

                    End Try
                    If Not bKeepConnectionOpen Then
                        Try
                            cn.Dispose()
                        Catch
                        End Try
                    End If
                End Try
                ' The DataSet returned here is new and was filled only on the retried connection.
                Return ds
            End Using
        End Try
    End Function

#End Region
#End Region ' Methods

End Class
