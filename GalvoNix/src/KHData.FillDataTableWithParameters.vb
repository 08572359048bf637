' Fetches the rows returned by one stored procedure into a DataTable, running the fill inside a
' transaction and retrying once after calling CloseConnection. The caller's OleDbParameter array
' is attached to each command it builds and removed again during cleanup, so the same parameter
' objects can be attached again by the retry. Errors are recorded through SetKHError and LogError
' before being rethrown, and failures inside LogError are swallowed so they never replace the
' original exception. This method disposes cnNew only when bKeepConnectionOpen is False or a fill
' fails.
Imports System.Data.OleDb

Partial Public Class KHData
    Implements IDisposable

	'Members ----------------------------------------------------------------------------------------------------------------------------
	'Parameters

	''' <summary>
	''' Runs the stored procedure inside a transaction on the connection from EvlavelConnection and
	''' returns the filled table. If the first attempt fails after the command is built, it retries
	''' once on a fresh connection. A failure in the retry reaches the caller. Returns Nothing when
	''' no connection can be had.
	''' </summary>
	Public Function FillDataTable(ByVal procedureName As String, ByVal parameters() As OleDbParameter, Optional ByVal bKeepConnectionOpen As Boolean = True) As DataTable
		Dim dt As DataTable = Nothing
		Dim cnNew As OleDbConnection = EvlavelConnection()
		If cnNew Is Nothing Then Return Nothing
		Dim cm As OleDbCommand = Nothing
		Try
			' Command construction sits outside the retrying Try below, so a failure here is
			' logged and rethrown with no second attempt.
			cm = New OleDbCommand(procedureName, cnNew)
			cm.CommandType = CommandType.StoredProcedure
			cm.CommandTimeout = mnCommandTimeout
		Catch ex As Exception
			Try
				cm.Dispose()
			Catch ex2 As Exception
				SetKHError(KHErrorCodes.CommandFailure, ex2.ToString & vbCrLf & ex2.Message)
			End Try
			Try
				LogError(ex, procedureName & "(" + ListParameters(parameters) + ")")
			Catch
			End Try
			Throw ex
		End Try
		If Not parameters Is Nothing Then
			' An OleDbParameter can belong to only one parameter collection at a time, so these
			' objects must be removed from cm before another command can add them; every cleanup
			' path below does that.
			cm.Parameters.AddRange(parameters)
		End If
		Dim da As OleDbDataAdapter = Nothing
		Try
			da = New OleDbDataAdapter
			da.SelectCommand = cm
		Catch ex As Exception
			Try
				LogError(ex, procedureName & "(" + ListParameters(parameters) + ")")
			Catch
			End Try
			SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbCrLf & ex.Message)
			Try
				If Not cm Is Nothing Then
					If Not cm.Parameters Is Nothing Then
						' Removing index 0 until Count reaches zero empties the collection; with
						' three parameters the loop runs three times.
						Do While (cm.Parameters.Count > 0)
							cm.Parameters.RemoveAt(0)
						Loop
					End If
				End If
			Catch
			End Try
			Try
				cm.Dispose()
			Catch ex2 As Exception
			End Try
			cm = Nothing
			Try
				da.Dispose()
			Catch ex2 As Exception
			End Try
			Throw ex
		End Try
		' Open sits outside the retrying Try, so a failure to open the connection is not retried.
		If cnNew.State <> ConnectionState.Open Then cnNew.Open()

		Try
			Using transaction As OleDbTransaction = cnNew.BeginTransaction(moIsolationLevel)
				Try
					da.SelectCommand.Transaction = transaction
					' This replaces the mnCommandTimeout value set when the command was built, so
					' the fill runs with a 120-second limit.
					da.SelectCommand.CommandTimeout = 120
					' AddWithKey copies primary key and constraint information into dt, and
					' Passthrough keeps the column names the procedure returns.
					da.MissingSchemaAction = MissingSchemaAction.AddWithKey
					da.MissingMappingAction = MissingMappingAction.Passthrough
					dt = New DataTable()
					da.Fill(dt)
					transaction.Commit()
				Catch ex As Exception
					SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbCrLf & ex.Message)
					Try
						transaction.Rollback()
					Catch
					End Try
					Try
						LogError(ex, procedureName & "(" + ListParameters(parameters) + ")")
					Catch
					End Try
					Try
						dt.Dispose()
					Catch
					End Try
					dt = Nothing
					Try
						If Not cm Is Nothing Then
							If Not cm.Parameters Is Nothing Then
								Do While (cm.Parameters.Count > 0)
									cm.Parameters.RemoveAt(0)
								Loop
							End If
						End If
					Catch
					End Try
					Try
						cm.Dispose()
					Catch ex2 As Exception
					End Try
					cm = Nothing
					Try
						da.Dispose()
					Catch ex2 As Exception
					End Try
					Try
						cnNew.Dispose()
					Catch ex2 As Exception
					End Try
					' The rethrown exception leaves the Using block, which disposes the
					' transaction, and is caught by the outer Catch that starts the retry.
					Throw ex
				Finally
					' This block runs after both success and failure; dt survives and is returned,
					' while the command and adapter are released.
					If bKeepConnectionOpen = False Then
						Try
							If cnNew.State = ConnectionState.Open Then cnNew.Close()
						Catch
						End Try
					End If
					Try
						If Not cm Is Nothing Then
							If Not cm.Parameters Is Nothing Then
								Do While (cm.Parameters.Count > 0)
									cm.Parameters.RemoveAt(0)
								Loop
							End If
						End If
					Catch
					End Try
					Try
						cm.Dispose()
					Catch
					End Try
					cm = Nothing
					Try
						da.Dispose()
					Catch
					End Try
					If bKeepConnectionOpen = False Then
						Try
							cnNew.Dispose()
						Catch
						End Try
					End If
				End Try
			End Using
			Return dt
		Catch
			Try
				CloseConnection()
			Catch
			End Try
			cnNew = EvlavelConnection()
			If cnNew Is Nothing Then Return Nothing
			' The Finally above normally leaves cm as Nothing, so this clearing matters only if
			' cleanup stopped early; it keeps AddRange below from meeting parameters still owned
			' by the old command.
			If Not cm Is Nothing Then
				If Not cm.Parameters Is Nothing Then
					Do While (cm.Parameters.Count > 0)
						cm.Parameters.RemoveAt(0)
					Loop
				End If
			End If
			cm = Nothing
			Try
				cm = New OleDbCommand(procedureName, cnNew)
				cm.CommandType = CommandType.StoredProcedure
				cm.CommandTimeout = mnCommandTimeout
			Catch ex As Exception
				Try
					cm.Dispose()
				Catch ex2 As Exception
					SetKHError(KHErrorCodes.CommandFailure, ex2.ToString & vbCrLf & ex2.Message)
				End Try
				Try
					LogError(ex, procedureName & "(" + ListParameters(parameters) + ")")
				Catch
				End Try
				Throw ex
			End Try
			If Not parameters Is Nothing Then
				cm.Parameters.AddRange(parameters)
			End If
			da = Nothing
			Try
				da = New OleDbDataAdapter
				da.SelectCommand = cm
			Catch ex As Exception
				Try
					LogError(ex, procedureName & "(" + ListParameters(parameters) + ")")
				Catch
				End Try
				SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbCrLf & ex.Message)
				Try
					If Not cm Is Nothing Then
						If Not cm.Parameters Is Nothing Then
							Do While (cm.Parameters.Count > 0)
								cm.Parameters.RemoveAt(0)
							Loop
						End If
					End If
				Catch
				End Try
				Try
					cm.Dispose()
				Catch ex2 As Exception
				End Try
				cm = Nothing
				Try
					da.Dispose()
				Catch ex2 As Exception
				End Try
				Throw ex
			End Try
			' The second attempt repeats the first step for step, and its Catch and Finally do the
			' same rollback, logging and cleanup before the exception leaves the function.
			If cnNew.State <> ConnectionState.Open Then cnNew.Open()
			Using transaction As OleDbTransaction = cnNew.BeginTransaction(moIsolationLevel)
				Try
					da.SelectCommand.Transaction = transaction
					da.SelectCommand.CommandTimeout = 120
					da.MissingSchemaAction = MissingSchemaAction.AddWithKey
					da.MissingMappingAction = MissingMappingAction.Passthrough
					dt = New DataTable()
					da.Fill(dt)
					transaction.Commit()
				Catch ex As Exception
					SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbCrLf & ex.Message)
					Try
						transaction.Rollback()
					Catch
					End Try
					Try
						LogError(ex, procedureName & "(" + ListParameters(parameters) + ")")
					Catch
					End Try
					Try
						dt.Dispose()
					Catch
					End Try
					dt = Nothing
					Try
						If Not cm Is Nothing Then
							If Not cm.Parameters Is Nothing Then
								Do While (cm.Parameters.Count > 0)
									cm.Parameters.RemoveAt(0)
								Loop
							End If
						End If
					Catch
					End Try
					Try
						cm.Dispose()
					Catch ex2 As Exception
					End Try
					cm = Nothing
					Try
						da.Dispose()
					Catch ex2 As Exception
					End Try
					Try
						cnNew.Dispose()
					Catch ex2 As Exception
					End Try
					Throw ex
				Finally
					If bKeepConnectionOpen = False Then
						Try
							If cnNew.State = ConnectionState.Open Then cnNew.Close()
						Catch
						End Try
					End If
					Try
						If Not cm Is Nothing Then
							If Not cm.Parameters Is Nothing Then
								Do While (cm.Parameters.Count > 0)
									cm.Parameters.RemoveAt(0)
								Loop
							End If
						End If
					Catch
					End Try
					Try
						cm.Dispose()
					Catch
					End Try
					cm = Nothing
					Try
						da.Dispose()
					Catch
					End Try
					If bKeepConnectionOpen = False Then
						Try
							cnNew.Dispose()
						Catch
						End Try
					End If
				End Try
			End Using
			' When bKeepConnectionOpen is True, cnNew is left open after a successful fill.
			Return dt
		End Try
	End Function

End Class
