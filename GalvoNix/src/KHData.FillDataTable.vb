' Runs a named stored procedure over OLE DB and returns its result set as a DataTable, with one
' retry. The method builds a command and adapter, runs Fill inside a transaction that uses the
' class-level isolation level, and commits only after the fill succeeds. If any step of that
' transactional attempt fails, the outer handler calls CloseConnection, gets a new connection from
' EvlavelConnection and repeats the same steps once; a second failure goes to the caller. Errors
' are recorded through SetKHError and LogError, and the calls to them are wrapped so they cannot
' hide the original exception.
Imports System, System.Collections.Generic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports Microsoft.Win32.Registry
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Data.OleDb

Partial Public Class KHData
    Implements IDisposable

    ''' <summary>
    ''' Returns Nothing only when EvlavelConnection yields no connection; otherwise it returns a
    ''' filled table or throws. bKeepConnectionOpen controls whether the Finally blocks close and
    ''' dispose the connection after a successful fill.
    ''' </summary>
    Public Function FillDataTable(ByVal procedureName As String, Optional ByVal bKeepConnectionOpen As Boolean = True) As DataTable
        Dim dt As DataTable = Nothing
        ' When no connection is available, the method returns without calling SetKHError or
        ' LogError.
        Dim cn As OleDbConnection = EvlavelConnection()
        If cn Is Nothing Then
            Return Nothing
        End If
        Dim cmd As OleDbCommand = Nothing
        Try
            cmd = New OleDbCommand(procedureName, cn)
            cmd.CommandType = CommandType.StoredProcedure
            ' This timeout only lasts until the transactional block, which replaces it with a
            ' fixed 120 seconds.
            cmd.CommandTimeout = mnCommandTimeout
        Catch expCommand As Exception
            Try
                ' If the constructor threw, cmd is still Nothing, so this Dispose throws too, and
                ' that secondary failure is what gets passed to SetKHError.
                cmd.Dispose()
            Catch expDispose As Exception
                Call SetKHError(KHErrorCodes.CommandFailure, expDispose.ToString & vbCrLf & expDispose.Message)
            End Try
            Try
                Call LogError(expCommand, procedureName)
            Catch

            End Try
            Throw expCommand
        End Try

        Dim sqlDa As OleDbDataAdapter = Nothing
        Try
            sqlDa = New OleDbDataAdapter
            sqlDa.SelectCommand = cmd
        Catch expSqlDa As Exception
            Try
                Call LogError(expSqlDa, procedureName)
            Catch

            End Try
            Call SetKHError(KHData.KHErrorCodes.CommandFailure, expSqlDa.ToString & vbCrLf & expSqlDa.Message)
            Try
                cmd.Dispose()
            Catch
            End Try
            Try
                sqlDa.Dispose()
            Catch
            End Try
            Throw expSqlDa
        End Try
        Try
            ' A failure here, as well as any exception rethrown from the inner Catch, is caught by
            ' the outer Catch, which starts the single retry.
            Using sqlTran As OleDbTransaction = cn.BeginTransaction(moIsolationLevel)
                Try
                    sqlDa.SelectCommand.Transaction = sqlTran
                    ' This overrides mnCommandTimeout, so the fill waits up to 120 seconds
                    ' whatever that field holds.
                    sqlDa.SelectCommand.CommandTimeout = 120
                    ' AddWithKey copies the primary key schema into the new table along with the
                    ' columns, and Passthrough keeps source column names as they are.
                    sqlDa.MissingSchemaAction = MissingSchemaAction.AddWithKey
                    sqlDa.MissingMappingAction = MissingMappingAction.Passthrough
                    dt = New DataTable
                    sqlDa.Fill(dt)
                    ' The commit only happens after Fill returns, so a fill that fails partway is
                    ' rolled back below rather than committed.
                    sqlTran.Commit()
                Catch expSql As Exception
                    Call SetKHError(KHData.KHErrorCodes.CommandFailure, expSql.ToString & vbCrLf & expSql.Message)
                    Try
                        sqlTran.Rollback()
                    Catch

                    End Try
                    Try
                        Call LogError(expSql, procedureName)
                    Catch

                    End Try
                    Try
                        ' If the failure happened before dt was created, dt is Nothing; the
                        ' resulting exception is swallowed.
                        dt.Dispose()
                    Catch

                    End Try
                    dt = Nothing
                    Try
                        cmd.Dispose()
                    Catch expCommand As Exception
                    End Try
                    Try
                        sqlDa.Dispose()
                    Catch expDA As Exception
                    End Try
                    Try
                        ' On failure the connection is disposed whatever bKeepConnectionOpen says,
                        ' because the retry gets its own connection anyway.
                        cn.Dispose()
                    Catch expConn As Exception
                    End Try
                    ' This rethrow does not reach the caller; it is caught by the outer Catch,
                    ' which retries once.
                    Throw expSql
                Finally
                    ' Finally runs on both success and failure, so on failure the command, adapter
                    ' and connection get disposed a second time; each call is wrapped in its own
                    ' Try.
                    If bKeepConnectionOpen = False Then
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
                        sqlDa.Dispose()
                    Catch
                    End Try
                    ' When the caller keeps the connection open, only the command and adapter are
                    ' released here and the connection stays open after return.
                    If bKeepConnectionOpen = False Then
                        Try
                            cn.Dispose()
                        Catch

                        End Try
                    End If
                End Try
            End Using
        Catch expSql2 As Exception
            Try
                ' The old connection is discarded before a new one is requested, so the retry does
                ' not reuse the connection that failed.
                CloseConnection()
            Catch

            End Try
            ' A Nothing result here makes the method return Nothing even though the first attempt
            ' threw.
            cn = EvlavelConnection()
            If cn Is Nothing Then
                Return Nothing
            End If
            cmd = Nothing
            Try
                cmd = New OleDbCommand(procedureName, cn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandTimeout = mnCommandTimeout
            Catch expCommand As Exception
                Try
                    cmd.Dispose()
                Catch expDispose As Exception
                    Call SetKHError(KHData.KHErrorCodes.CommandFailure, expDispose.ToString & vbCrLf & expDispose.Message)
                End Try
                Try
                    Call LogError(expCommand, procedureName)
                Catch

                End Try
                Throw expCommand
            End Try

            sqlDa = Nothing
            Try
                sqlDa = New OleDbDataAdapter
                sqlDa.SelectCommand = cmd
            Catch expSqlDa As Exception
                Try
                    LogError(expSqlDa, procedureName)
                Catch

                End Try
                Call SetKHError(KHData.KHErrorCodes.CommandFailure, expSqlDa.ToString & vbCrLf & expSqlDa.Message)
                Try
                    cmd.Dispose()
                Catch
                End Try
                Try
                    sqlDa.Dispose()
                Catch
                End Try
                Throw expSqlDa
            End Try

            ' The retry repeats the first attempt step for step, but nothing outer catches it, so
            ' any failure here reaches the caller.
            Using sqlTran As OleDbTransaction = cn.BeginTransaction(moIsolationLevel)
                Try
                    sqlDa.SelectCommand.Transaction = sqlTran
                    sqlDa.SelectCommand.CommandTimeout = 120
                    sqlDa.MissingSchemaAction = MissingSchemaAction.AddWithKey
                    sqlDa.MissingMappingAction = MissingMappingAction.Passthrough
                    dt = New DataTable
                    sqlDa.Fill(dt)
                    sqlTran.Commit()
                Catch expSql2Inner As Exception
                    Call SetKHError(KHData.KHErrorCodes.CommandFailure, expSql2Inner.ToString & vbCrLf & expSql2Inner.Message)
                    Try
                        sqlTran.Rollback()
                    Catch

                    End Try
                    Try
                        Call LogError(expSql2Inner, procedureName)
                    Catch

                    End Try
                    Try
                        dt.Dispose()
                    Catch

                    End Try
                    dt = Nothing
                    Try
                        cmd.Dispose()
                    Catch expCommand As Exception
                    End Try
                    Try
                        sqlDa.Dispose()
                    Catch expDA As Exception
                    End Try
                    Try
                        cn.Dispose()
                    Catch expConn As Exception
                    End Try
                    ' This is the final failure path: the exception goes to the caller after the
                    ' error has been recorded and resources released.
                    Throw expSql2Inner
                Finally
                    If bKeepConnectionOpen = False Then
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
                        sqlDa.Dispose()
                    Catch
                    End Try
                    If bKeepConnectionOpen = False Then
                        Try
                            cn.Dispose()
                        Catch

                        End Try
                    End If
                End Try
            End Using

        End Try
        ' dt is a filled table from whichever attempt succeeded; both failure paths throw before
        ' reaching here.
        Return dt
    End Function

End Class
