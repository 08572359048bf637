' Runs SQL through OleDb and keeps a single-table, forward-only cursor over the result.
' GetSQLTable fills moTable and places moRow on row 0. ReadFirst and ReadNext move
' mnTableRowIndex, and RowItemString reads columns of the current row as strings. RunSQLCommand
' executes statements that return no rows. On a failure, both entry points call CloseConnection,
' get a new connection from EvlavelConnection and retry once. When the cursor runs off the end,
' the table is disposed and cleared, so further reads return False or "" until GetSQLTable runs
' again.
Imports System.Data.OleDb
Imports System.Data
Imports System.Data.Common

Partial Public Class KHData
    Implements IDisposable

#Region " Declarations "


#End Region

#Region " Public Functions "

    ''' <summary>
    ''' Returns True on success even when the query returns zero rows, in which case moRow stays
    ''' Nothing. It returns False when no connection is available, when both attempts fail, or when
    ''' no table comes back. The previous cursor is always discarded first, so a failed call never
    ''' leaves a stale table readable.
    ''' </summary>
    Public Function GetSQLTable(ByVal strSQL As String) As Boolean

        If Not moRow Is Nothing Then
            Try
                moRow = Nothing
            Catch ex As Exception
            End Try
        End If
        If Not moTable Is Nothing Then
            Try
                moTable.Dispose()
                moTable = Nothing
            Catch ex As Exception
            End Try
        End If
        mnTableRowIndex = 0

        Dim conn As OleDbConnection
        conn = EvlavelConnection()
        If (conn Is Nothing) Then
            Return False
        End If

        Dim da As OleDbDataAdapter = Nothing
        Dim oDS As DataSet = Nothing

        ' The message is set before the risky step and cleared only at the end, so any early
        ' return False leaves the error describing the last step reached.
        SetKHError(KHErrorCodes.DataError, "Unable to run query")
        Try
            da = New OleDbDataAdapter(strSQL, conn)
            oDS = New DataSet
        Catch exOne As Exception

            ' If creating the adapter fails, the connection is closed and fetched again, and
            ' creation is tried one more time before giving up.
            Try
                CloseConnection()
            Catch
            End Try
            conn = Nothing
            Try
                conn = EvlavelConnection()
            Catch
            End Try
            If (conn Is Nothing) Then
                Return False
            End If

            Try
                da = New OleDbDataAdapter(strSQL, conn)
                oDS = New DataSet
            Catch ex As Exception
                ' The message records the first exception together with the SQL text that caused
                ' it.
                msError = msError & vbNewLine & exOne.ToString & " - " & exOne.Message & vbNewLine & vbNewLine & strSQL

                Try
                    oDS.Dispose()
                Catch
                End Try
                Try
                    da.Dispose()
                Catch
                End Try

                da = Nothing
                oDS = Nothing
                Return False

            End Try

        End Try

        ' This guard covers the adapter being left unset after the retry block.
        If (da Is Nothing) Then
            Try
                oDS.Dispose()
            Catch
            End Try
            oDS = Nothing
            Return False
        End If

        SetKHError(KHErrorCodes.DataError, "Unable to retrieve data")
        ' AddWithKey copies primary-key information into the filled table's schema. Passthrough
        ' keeps the column names exactly as the source returns them.
        Try
            'Transfer to local table from dataset
            da.MissingSchemaAction = MissingSchemaAction.AddWithKey
            da.MissingMappingAction = MissingMappingAction.Passthrough
            da.Fill(oDS)
        Catch exOne As Exception

            ' If the fill fails, the whole sequence is repeated once on a new connection: rebuild
            ' the adapter (with its own single retry), then fill again. A second fill failure is
            ' final.
            Try
                CloseConnection()
            Catch
            End Try
            conn = EvlavelConnection()
            If (conn Is Nothing) Then
                Return False
            End If

            ' This resets the message, because the earlier "Unable to retrieve data" error would
            ' otherwise describe the wrong step.
            SetKHError(KHErrorCodes.DataError, "Unable to run query")
            Try
                da = New OleDbDataAdapter(strSQL, conn)
                oDS = New DataSet
            Catch ex As Exception

                Try
                    CloseConnection()
                Catch
                End Try
                conn = Nothing
                Try
                    conn = EvlavelConnection()
                Catch
                End Try
                If (conn Is Nothing) Then
                    Return False
                End If

                Try
                    da = New OleDbDataAdapter(strSQL, conn)
                    oDS = New DataSet
                Catch ex1 As Exception
                    msError = msError & vbNewLine & exOne.ToString & " - " & exOne.Message & vbNewLine & vbNewLine & strSQL

                    Try
                        oDS.Dispose()
                    Catch
                    End Try
                    Try
                        da.Dispose()
                    Catch
                    End Try

                    da = Nothing
                    oDS = Nothing
                    Return False

                End Try

            End Try

            If (da Is Nothing) Then
                Try
                    oDS.Dispose()
                Catch
                End Try
                oDS = Nothing
                Return False
            End If

            Try
                'Transfer to local table from dataset
                da.MissingSchemaAction = MissingSchemaAction.AddWithKey
                da.MissingMappingAction = MissingMappingAction.Passthrough
                da.Fill(oDS)
            Catch exTwo As Exception
                msError = msError & vbNewLine & exTwo.ToString & " - " & exTwo.Message & vbNewLine & vbNewLine & strSQL

                oDS = Nothing
                da.Dispose()
                da = Nothing
                Return False
            End Try

        End Try

        ' The adapter is no longer needed once oDS holds the data.
        da.Dispose()
        da = Nothing

        If (oDS.Tables().Count() = 0) Then
            SetKHError(KHErrorCodes.DataError, "No tables returned")
            oDS.Dispose()
            Return False
        Else
            ' Only the first table is used; any further result sets in oDS are dropped.
            moTable = oDS.Tables(0)
            mnTableRowIndex = 0
            If (moTable.Rows.Count > 0) Then
                Try
                    moRow = moTable.Rows(0)
                Catch ex As Exception
                End Try
            End If
        End If

        oDS.Dispose()

        ' Reaching this point means the query ran, so the error state set by the earlier steps is
        ' cleared.
        ClearKHError()
        Return True

    End Function

    ''' <summary>
    ''' Moves the cursor back to row 0. If the table has no rows, the table is disposed and False is
    ''' returned, so later reads also fail.
    ''' </summary>
    Public Function ReadFirst() As Boolean

        moRow = Nothing

        If moTable Is Nothing Then
            mnTableRowIndex = 0
            Return False
        End If

        Dim nCount As Integer = 0
        Try
            nCount = moTable.Rows.Count
        Catch ex As Exception

        End Try

        If nCount = 0 Then
            Try
                moTable.Dispose()
                moTable = Nothing

                mnTableRowIndex = 0
            Catch ex As Exception
            End Try
            Return False
        End If

        mnTableRowIndex = 0
        moRow = moTable.Rows(mnTableRowIndex)

        Return True

    End Function

    ''' <summary>
    ''' Advances one row. For example, with 3 rows and the cursor on index 2, the index becomes 3,
    ''' which is &gt;= 3, so the table is disposed and False is returned. A later ReadFirst also
    ''' returns False.
    ''' </summary>
    Public Function ReadNext()

        moRow = Nothing

        If moTable Is Nothing Then
            mnTableRowIndex = 0
            Return False
        End If

        Dim nCount As Integer = 0
        Try
            nCount = moTable.Rows.Count
        Catch ex As Exception

        End Try

        mnTableRowIndex = mnTableRowIndex + 1
        If mnTableRowIndex >= nCount Then
            Try
                moTable.Dispose()
                moTable = Nothing

                mnTableRowIndex = 0
            Catch ex As Exception
            End Try
            Return False
        End If

        moRow = moTable.Rows(mnTableRowIndex)
        Return True

    End Function

    ''' <summary>
    ''' When a current row exists, DBNull becomes "" and DateTime becomes a fixed 17-digit
    ''' yyyyMMddHHmmssfff string that sorts correctly as text. If moRow is Nothing or the lookup
    ''' throws (for example, an unknown column), the fallback below reads by mnTableRowIndex with
    ''' plain ToString and no date formatting. Every failure yields "".
    ''' </summary>
    Public Function RowItemString(ByVal sItemName As String)

        If Not moRow Is Nothing Then
            Try
                Dim strReturn As String = ""
                Dim strType As String = moRow.Item(sItemName).GetType.ToString()

                If strType = "System.DBNull" Then
                    strReturn = ""
                ElseIf strType = "System.DateTime" Then
                    Dim dtDate As DateTime = CDate(moRow.Item(sItemName))
                    strReturn = dtDate.ToString("yyyyMMddHHmmssfff")
                Else
                    strReturn = moRow.Item(sItemName).ToString()
                End If

                Return strReturn
            Catch ex As Exception
            End Try
        End If

        If moTable Is Nothing Then
            mnTableRowIndex = 0
            Return ""
        End If

        Dim nCount As Integer = 0
        Try
            nCount = moTable.Rows.Count
        Catch ex As Exception

        End Try

        ' If the cursor is past the end, the table is discarded here in the same way as in
        ' ReadNext.
        If mnTableRowIndex >= nCount Then
            Try
                moTable.Dispose()
                moTable = Nothing

                mnTableRowIndex = 0
            Catch ex As Exception
            End Try
            Return ""
        End If

        Dim sReturn As String = ""
        Try
            sReturn = moTable.Rows(mnTableRowIndex).Item(sItemName).ToString()
        Catch ex As Exception
        End Try

        Return sReturn

    End Function

    ''' <summary>
    ''' Unlike GetSQLTable, this method rethrows exceptions after logging them. It returns False
    ''' only when EvlavelConnection gives no connection.
    ''' </summary>
    Public Function RunSQLCommand(ByVal strSQL As String) As Boolean

        Dim conn As OleDbConnection

        conn = EvlavelConnection()
        If (conn Is Nothing) Then
            Return False
        End If

        Dim cmd As OleDbCommand

        SetKHError(KHErrorCodes.CommandFailure, "Failed to create command object")
        Try
            ' If the command object cannot be created, the failure is logged and thrown
            ' immediately, with no retry.
            cmd = New OleDbCommand(strSQL, conn)
        Catch exOne As Exception
            Try
                LogError(exOne, strSQL)
            Catch
            End Try

            msError = msError & vbNewLine & exOne.ToString & " - " & exOne.Message
            cmd = Nothing
            Throw exOne
        End Try

        SetKHError(KHErrorCodes.CommandFailure, "Failed to execute command")
        Try
            ' Each attempt uses the timeout held in mnCommandTimeout.
            cmd.CommandTimeout = mnCommandTimeout
            cmd.ExecuteNonQuery()
        Catch exOne As Exception
            Try
                ' CloseConnection also drops any open query cursor, so a failed command
                ' invalidates results still being read.
                CloseConnection()
            Catch

            End Try
            conn = EvlavelConnection()
            If (conn Is Nothing) Then
                Return False
            End If

            SetKHError(KHErrorCodes.CommandFailure, "Failed to create command object")

            ' The old command is disposed before it is replaced so it does not stay alive.
            cmd.Dispose()
            Try
                cmd = New OleDbCommand(strSQL, conn)
            Catch exTwo As Exception

                Try
                    LogError(exTwo, strSQL)
                Catch

                End Try

                msError = msError & vbNewLine & exOne.ToString & " - " & exTwo.Message
                cmd = Nothing
                Throw exTwo
            End Try

            Try
                cmd.CommandTimeout = mnCommandTimeout
                ' This is the second and last attempt; its failure is logged, appended to msError
                ' and thrown.
                cmd.ExecuteNonQuery()
            Catch exThree As Exception

                Try
                    LogError(exThree, strSQL)
                Catch
                End Try

                msError = msError & vbNewLine & exThree.ToString & " - " & exThree.Message
                cmd.Dispose()
                cmd = Nothing
                Throw exThree
            End Try

        End Try

        cmd.Dispose()
        cmd = Nothing

        ' Clearing the error here means callers see no error after a successful execution.
        ClearKHError()
        Return True

    End Function

    ''' <summary>
    ''' Clears the cursor, then closes and disposes moConn. Each step has its own Try, so a failing
    ''' Close still reaches Dispose, and moConn always ends as Nothing.
    ''' </summary>
    Public Sub CloseConnection()

        moRow = Nothing

        If Not moTable Is Nothing Then
            Try
                moTable.Dispose()
            Catch ex As Exception
            End Try
            Try
                moTable = Nothing
            Catch ex As Exception
            End Try
        End If

        If Not moConn Is Nothing Then
            Try
                moConn.Close()
            Catch ex As Exception
            End Try

            Try
                moConn.Dispose()
            Catch ex As Exception
            End Try

            moConn = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Never returns Nothing. When moExceptionList is unset, it returns a new empty list that is
    ''' not stored, so anything added to that list is lost.
    ''' </summary>
    Public Function ExceptionList() As List(Of System.Exception)

        If moExceptionList Is Nothing Then
            Return New List(Of System.Exception)
        Else
            Return moExceptionList
        End If

    End Function

#End Region

End Class
