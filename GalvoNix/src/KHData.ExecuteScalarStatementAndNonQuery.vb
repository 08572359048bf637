Imports System.Data.SqlClient
Imports System.Text.Encoding
Imports System.Data.OleDb


Partial Public Class KHData : Implements IDisposable

	' // execute a stored procedure with parameters and return its scalar result. We need three parts to the
	' //		SQL statement plus an array of OleDbParameter objects - one for each replaceable parameter in the query:
	' //		1.procedureName is the SQL command to be excecuted against the database.
	' //		2. Parameters are replacement values in the SQL statements, similar to stored procedures
	' //		3. bKeepConnectionOpen (default = true) flag to denote whether connection is to be held opened. Defaults to TRUE 
	' //			unless specifically set to FALSE (ie: close connection).
	' // This routine will execute scalars (aggregations) only - not update operations since we have interest in 
	' // the returned value - specifically, the ID value
	Public Function ExecuteScalar(ByVal procedureName As String, ByVal parameters() As OleDbParameter, Optional ByVal bKeepConnectionOpen As Boolean = True) As Object

		' Returns Nothing when no connection can be had, on the first try or on the retry.
		' Otherwise it returns what ExecuteScalar yields: the first column of the first row,
		' Nothing when no row comes back, or DBNull.Value when that column is null.
		Dim oValue As Object
		Dim oCommand As OleDbCommand
		Dim ceaError As Exception
		' // first, make sure we have a valid connection to the database
		Dim oConn As OleDbConnection = EvlavelConnection()
		If oConn Is Nothing Then Return Nothing

		' // create the command
		oCommand = Nothing
		' Failures here, and in opening the connection just below, happen outside the retry block,
		' so they reach the caller with no second attempt.
		Try
			oCommand = New OleDbCommand(procedureName, oConn)
			oCommand.CommandType = CommandType.StoredProcedure
			oCommand.CommandTimeout = mnCommandTimeout

		Catch oEx As Exception
			Try
				oCommand.Dispose()
			Catch oEx2 As Exception
				' // log error and set error message for command creation
				Try
					' The log entry takes the form procedureName(text from ListParameters), so the
					' failing call can be matched to its arguments.
					LogError(oEx2, procedureName & "(" & ListParameters(parameters) & ")")
				Catch

				End Try
				SetKHError(KHErrorCodes.CommandFailure, oEx2.ToString & vbCrLf & oEx2.Message)

			End Try
			' //move on - no need to ccontinue until command set up is successful
			Throw oEx

		End Try

		' // at this point, we have a valid connection and valid command. Next, is to establish a transaction and execute the command
		If oConn.State <> ConnectionState.Open Then oConn.Open()

		' // try using the connection - exceptions will be thrown if networking, MSSQL or application server issue arises
		Try
			' // build a transaction for this command execution
			Using oTrans As OleDbTransaction = oConn.BeginTransaction(moIsolationLevel)
				Try
					' // add parameters (if any) and execute the command within the transaction scope
					If Not parameters Is Nothing Then
						' OLE DB binds these by position, not by name, so the order of the array
						' must match the procedure's parameter list. An OleDbParameter can belong
						' to only one parameter collection at a time, which is why every exit path
						' removes them from this command again.
						oCommand.Parameters.AddRange(parameters)
					End If
					oCommand.Transaction = oTrans

					' Commit sits inside the same Try, so a failed commit is handled like a failed
					' execution: rolled back, logged and retried.
					oValue = oCommand.ExecuteScalar
					' // if we reach this point, the transaction was successful (no exceptions thrown) so commit the changes
					oTrans.Commit()

				Catch oEx As Exception	' // if, at this point, an error occurs - ROLLBACK the transaction
						' The error code is set before the rollback and the logging, so it is
						' recorded even if both of those fail.
						SetKHError(KHErrorCodes.CommandFailure, oEx.ToString & vbCrLf & oEx.Message)

						' // ROLL BACK transaction
						Try
							oTrans.Rollback()

						Catch oExRollback As Exception
						End Try

						Try
							LogError(oEx, procedureName & "(" & ListParameters(parameters) & ")")

						Catch oExLog As Exception
						End Try

						' // no results returned
						Try
							If Not oCommand Is Nothing Then
								' // first, dereference params since associated to connection
								If Not oCommand.Parameters Is Nothing Then
									' Emptying the collection detaches the caller's parameter
									' objects, so the retry below can add the same array to a new
									' command without it being refused as already owned by another
									' collection.
									While oCommand.Parameters.Count > 0
										oCommand.Parameters.RemoveAt(0)
									End While
								End If

							End If

						Catch

						End Try
						Try
							Call oCommand.Dispose()

						Catch oExDispose As Exception
						End Try
						oCommand = Nothing


						' // now dispose of the connection - only issue is invalid close but useful in
						' // situations where connection resets are not working (by IIS)
						Try
							' On failure the connection is disposed whatever bKeepConnectionOpen
							' says, so the retry has to get a new one from EvlavelConnection
							' rather than reuse oConn.
							oConn.Dispose()
						Catch oExDispose As Exception

						End Try

						' // now throw exception to end of block
						Throw oEx
				Finally
					' // close connection if requested
					If bKeepConnectionOpen = False Then
						' With the flag left True, the connection stays open after success for
						' later calls. Only a False flag closes and disposes it here.
						Try
							If oConn.State = ConnectionState.Open Then
								oConn.Close()
							End If

						Catch

						End Try
					End If

					' // having problems with connection reset so making sure all elements disposed
					Try
						If Not oCommand Is Nothing Then
							If Not oCommand.Parameters Is Nothing Then
								While oCommand.Parameters.Count > 0
									oCommand.Parameters.RemoveAt(0)
								End While
							End If
						End If

					Catch

					End Try
					' // okay, we're done with the command - dispose of it (and release it)
					Try
						Call oCommand.Dispose()

					Catch
					End Try
					oCommand = Nothing


					' // now dispose of the connection - only issue is invalid close but useful in
					' // situations where connection resets are not working (by IIS)
					If bKeepConnectionOpen = False Then
						Try
							oConn.Dispose()
						Catch oExDispose As Exception

						End Try
					End If

				End Try

			End Using


			' // default return value here would be no connection
			Return oValue

		Catch ceaError

			' Any failure in the first attempt ends up here, including the execution error
			' rethrown from the inner catch. The command is then built and run exactly once more,
			' and a second failure goes to the caller without another retry.
			Try
				CloseConnection()
			Catch
			End Try

			' // failure to execute indicates problem with connection - try again and see if connection still valid
			oConn = EvlavelConnection()
			' If no new connection can be had, the caller gets Nothing instead of an exception.
			' The only trace of the first failure is then the error code and the log entry set
			' above.
			If oConn Is Nothing Then
				Return Nothing
			End If

			' // assuming success, we must re-create the command object and re-try the execution
			If Not oCommand Is Nothing Then
				If Not oCommand.Parameters Is Nothing Then
					While oCommand.Parameters.Count > 0
						oCommand.Parameters.RemoveAt(0)
					End While
				End If
			End If
			oCommand = Nothing


			' // try using the connection - exceptions will be thrown if networking, MSSQL or application server issue arises
			Try
				oCommand = New OleDbCommand(procedureName, oConn)
				oCommand.CommandType = CommandType.StoredProcedure
				oCommand.CommandTimeout = mnCommandTimeout

			Catch oEx As Exception
				Try
					oCommand.Dispose()
				Catch oEx2 As Exception
					' // log error and set error message for command creation
					Try
						LogError(oEx2, procedureName & "(" & ListParameters(parameters) & ")")
					Catch

					End Try
					SetKHError(KHErrorCodes.CommandFailure, oEx2.ToString & vbCrLf & oEx2.Message)

				End Try
				' // move on - no need to ccontinue until command set up is successful
				Throw oEx

			End Try

			' // cannot show scope identity due to connection closure making that value void
			' // at this point, we have a valid connection and valid command. Next, is to establish a transaction and execute the command
			If oConn.State <> ConnectionState.Open Then oConn.Open()

			' // build a transaction for this command execution
			Using oTrans As OleDbTransaction = oConn.BeginTransaction(moIsolationLevel)
				Try
					' // add parameters (if any) and execute the command within the transaction scope
					If Not parameters Is Nothing Then
						' This works only because every path out of the first attempt removed
						' these parameters from the earlier command.
						oCommand.Parameters.AddRange(parameters)
					End If
					oCommand.Transaction = oTrans

					oValue = oCommand.ExecuteScalar
					' // if we reach this point, the transaction was successful (no exceptions thrown) so commit the changes
					oTrans.Commit()

				Catch oEx As Exception
					' // if, at this point, an error occurs - ROLLBACK the transaction
					SetKHError(KHErrorCodes.CommandFailure, oEx.ToString & vbCrLf & oEx.Message)

					' // ROLL BACK transaction
					Try
						oTrans.Rollback()

					Catch oExRollback As Exception
					End Try

					Try
						' // log error
						LogError(oEx, procedureName & "(" & ListParameters(parameters) & ")")

					Catch oExLog As Exception
					End Try

					' // no results returned
					Try
						If Not oCommand Is Nothing Then
							' // first, dereference params since associated to connection
							If Not oCommand.Parameters Is Nothing Then
								While oCommand.Parameters.Count > 0
									oCommand.Parameters.RemoveAt(0)
								End While
							End If

						End If

					Catch

					End Try
					Try
						Call oCommand.Dispose()

					Catch oExDispose As Exception
					End Try
					oCommand = Nothing


					' // now dispose of the connection - only issue is invalid close but useful in
					' // situations where connection resets are not working (by IIS)
					Try
						oConn.Dispose()
					Catch oExDispose As Exception

					End Try

					' // now throw exception to end of block
					Throw oEx

				Finally

					' // close connection if requested
					If bKeepConnectionOpen = False Then
						Try
							If oConn.State = ConnectionState.Open Then
								oConn.Close()
							End If

						Catch

						End Try
					End If

					' // having problems with connection reset so making sure all elements disposed
					Try
						If Not oCommand Is Nothing Then
							If Not oCommand.Parameters Is Nothing Then
								While oCommand.Parameters.Count > 0
									oCommand.Parameters.RemoveAt(0)
								End While
							End If
						End If

					Catch

					End Try
					' // okay, we're done with the command - dispose of it (and release it)
					Try
						Call oCommand.Dispose()

					Catch
					End Try
					oCommand = Nothing


					' // now dispose of the connection - only issue is invalid close but useful in
					' // situations where connection resets are not working (by IIS)
					If bKeepConnectionOpen = False Then
						Try
							oConn.Dispose()
						Catch oExDispose As Exception

						End Try
					End If

				End Try

			End Using


			' // default return value here would be no connection
			Return oValue

		End Try


	End Function


	' // executes non queries (UPDATES, DELETES, INSERTS) - We need two parts: 1.command is the SQL command to
	' //		be excecuted against the database. 2. bKeepConnectionOpen denotes whether the connection is to be held opened.
	Public Function ExecuteStatement(ByVal sStatement As String, Optional ByVal bKeepConnectionOpen As Boolean = True) As Integer

		' Returns -1 when no connection can be had. ExecuteNonQuery also returns -1 for statements
		' other than INSERT, UPDATE and DELETE, so -1 alone does not show that nothing ran.
		Dim nRowsAffected As Integer
		Dim oCommand As OleDbCommand

		' // first, make sure we have a valid connection to the database
		Dim oConn As OleDbConnection = EvlavelConnection()
		If oConn Is Nothing Then Return -1

		' // create the command
		oCommand = Nothing
		Try
			' The statement runs as plain text (CommandType stays Text) with no parameters, so any
			' values must already be written into sStatement.
			oCommand = New OleDbCommand(sStatement, oConn)
			oCommand.CommandTimeout = mnCommandTimeout


		Catch oEx As Exception
			Try
				oCommand.Dispose()
			Catch oEx2 As Exception
				' // log error and set error message for command creation
				Try
					LogError(oEx2, sStatement)
				Catch

				End Try
				SetKHError(KHErrorCodes.CommandFailure, oEx2.ToString & vbCrLf & oEx2.Message)

			End Try
			' //move on - no need to ccontinue until command set up is successful
			Throw oEx

		End Try

		' // at this point, we have a valid connection and valid command. Next, is to establish a transaction and execute the command
		If oConn.State <> ConnectionState.Open Then oConn.Open()

		' // try using the connection - exceptions will be thrown if networking, MSSQL or application server issue arises
		Try
			' // build a transaction for this command execution
			Using oTrans As OleDbTransaction = oConn.BeginTransaction(moIsolationLevel)
				Try
					oCommand.Transaction = oTrans

					' Rows are counted only for INSERT, UPDATE and DELETE. For example, an UPDATE
					' touching 3 rows gives 3, while other statements give -1.
					nRowsAffected = oCommand.ExecuteNonQuery
					' // if we reach this point, the transaction was successful (no exceptions thrown) so commit the changes
					oTrans.Commit()

				Catch oEx As Exception	' // if, at this point, an error occurs - ROLLBACK the transaction
						SetKHError(KHErrorCodes.CommandFailure, oEx.ToString & vbCrLf & oEx.Message)

						' // ROLL BACK transaction
						Try
							oTrans.Rollback()

						Catch oExRollback As Exception
						End Try

						' // log error
						Try
							LogError(oEx, sStatement)

						Catch
						End Try

						' // no results returned
						Try
							Call oCommand.Dispose()
						Catch oExDispose As Exception
						End Try
						Try
							Call oConn.Dispose()
						Catch oExDispose As Exception
						End Try
						Throw oEx
				Finally
					' // close connection if requested
					If bKeepConnectionOpen = False Then
						Try
							If oConn.State = ConnectionState.Open Then
								oConn.Close()
							End If

						Catch

						End Try
					End If

					' // having problems with connection reset so making sure all elements disposed
					' // okay, we're done with the command - dispose of it (and release it)
					Try
						Call oCommand.Dispose()

					Catch

					End Try


					' // now dispose of the connection - only issue is invalid close but useful in
					' // situations where connection resets are not working (by IIS)
					If bKeepConnectionOpen = False Then
						Try
							Call oConn.Dispose()
						Catch
						End Try
					End If

				End Try

			End Using


		Catch oEx As Exception
			Try
				' One more attempt is made on a new connection. A second failure is thrown to the
				' caller.
				CloseConnection()
			Catch
			End Try

			' // failure to execute indicates problem with connection - try again and see if connection still valid
			oConn = EvlavelConnection()
			If oConn Is Nothing Then
				Return -1
			End If

			' // assuming success, we must re-create the command object and re-try the execution
			oCommand = Nothing

			' // try using the connection - exceptions will be thrown if networking, MSSQL or application server issue arises
			' // execution failures are returned as error codes
			Try
				' // cannot show scope identity due to connection closure making that value void
				oCommand = New OleDbCommand(sStatement, oConn)
				oCommand.CommandTimeout = mnCommandTimeout

			Catch oEx2 As Exception
				Try
					oCommand.Dispose()
				Catch oEx3 As Exception
					' // log error and set error message for command creation
					Try
						LogError(oEx3, sStatement)
					Catch

					End Try
					SetKHError(KHErrorCodes.CommandFailure, oEx3.ToString & vbCrLf & oEx3.Message)

				End Try
				' // move on - no need to ccontinue until command set up is successful
				Throw oEx2

			End Try

			' // at this point, we have a valid connection and valid command. Next, is to establish a transaction and execute the command

			' // build a transaction for this command execution
			Using oTrans As OleDbTransaction = oConn.BeginTransaction(moIsolationLevel)
				Try
					oCommand.Transaction = oTrans

					nRowsAffected = oCommand.ExecuteNonQuery
					' // if we reach this point, the transaction was successful (no exceptions thrown) so commit the changes
					oTrans.Commit()

				Catch oEx4 As Exception
					' // if, at this point, an error occurs - ROLLBACK the transaction
					SetKHError(KHErrorCodes.CommandFailure, oEx4.ToString & vbCrLf & oEx4.Message)

					' // ROLL BACK transaction
					Try
						oTrans.Rollback()

					Catch oExRollback As Exception
					End Try

					' // log error
					Try
						LogError(oEx4, sStatement)

					Catch
					End Try

					' // no results 
					Try
						Call oCommand.Dispose()

					Catch oExDispose As Exception
					End Try

					Try
						Call oConn.Dispose()
					Catch oExDispose As Exception
					End Try

					Throw oEx4
				Finally
					' // close connection if requested
					If bKeepConnectionOpen = False Then
						Try
							If oConn.State = ConnectionState.Open Then
								oConn.Close()
							End If

						Catch

						End Try
					End If


					' // okay, we're done with the command - dispose of it (and release it)
					Try
						Call oCommand.Dispose()

					Catch

					End Try

					' // now dispose of the connection - only issue is invalid close but useful in
					' // situations where connection resets are not working (by IIS)
					If bKeepConnectionOpen = False Then
						Try
							Call oConn.Dispose()
						Catch

						End Try
					End If

				End Try

			End Using


		End Try

		' // default return value here would be no connection
		Return nRowsAffected

	End Function


	' // IMPORTANT NOTE ABOUT EXECUTE NON QUERY: scope identity does not return a value here re
	' //		id's because inserts not included in a batch. Therefore, use the function ExecuteScalar
	' // executes non queries (stored procedures) - We need two parts: 1.command is the SQL command to
	' //		be excecuted against the database. 2. bKeepConnectionOpen denotes whether the connection is to be held opened.
	Public Function ExecuteNonQuery(ByVal procedureName As String, Optional ByVal bKeepConnectionOpen As Boolean = True) As Integer

		' Same return rule as ExecuteStatement: -1 means either no connection or a command that
		' reports no row count. The procedure is called without parameters.
		Dim nRowsAffected As Integer
		Dim oCommand As OleDbCommand

		' // first, make sure we have a valid connection to the database
		Dim oConn As OleDbConnection = EvlavelConnection()
		If oConn Is Nothing Then Return -1

		' // create the command
		oCommand = Nothing
		Try
			oCommand = New OleDbCommand(procedureName, oConn)
			oCommand.CommandType = CommandType.StoredProcedure
			oCommand.CommandTimeout = mnCommandTimeout

		Catch oEx As Exception
			Try
				oCommand.Dispose()
			Catch oEx2 As Exception
				' // log error and set error message for command creation
				Try
					LogError(oEx2, procedureName)
				Catch

				End Try
				SetKHError(KHErrorCodes.CommandFailure, oEx2.ToString & vbCrLf & oEx2.Message)

			End Try
			' //move on - no need to ccontinue until command set up is successful
			Throw oEx

		End Try

		' // at this point, we have a valid connection and valid command. Next, is to establish a transaction and execute the command
		If oConn.State <> ConnectionState.Open Then oConn.Open()

		' // try using the connection - exceptions will be thrown if networking, MSSQL or application server issue arises
		Try
			' // build a transaction for this command execution
			Using oTrans As OleDbTransaction = oConn.BeginTransaction(moIsolationLevel)
				Try
					oCommand.Transaction = oTrans

					nRowsAffected = oCommand.ExecuteNonQuery
					' // if we reach this point, the transaction was successful (no exceptions thrown) so commit the changes
					oTrans.Commit()

				Catch oEx As Exception	' // if, at this point, an error occurs - ROLLBACK the transaction
						SetKHError(KHErrorCodes.CommandFailure, oEx.ToString & vbCrLf & oEx.Message)

						' // ROLL BACK transaction
						Try
							oTrans.Rollback()

						Catch oExRollback As Exception
						End Try

						' // log error
						Try
							LogError(oEx, procedureName)

						Catch

						End Try

						' // no results returned
						Try
							Call oCommand.Dispose()
						Catch oExDispose As Exception
						End Try
						Try
							Call oConn.Dispose()
						Catch oExDispose As Exception
						End Try
						Throw oEx
				Finally
					' // close connection if requested
					If bKeepConnectionOpen = False Then
						Try
							If oConn.State = ConnectionState.Open Then
								oConn.Close()
							End If

						Catch

						End Try
					End If

					' // having problems with connection reset so making sure all elements disposed
					' // okay, we're done with the command - dispose of it (and release it)
					Try
						Call oCommand.Dispose()

					Catch

					End Try

					' // now dispose of the connection - only issue is invalid close but useful in
					' // situations where connection resets are not working (by IIS)
					If bKeepConnectionOpen = False Then
						Try
							Call oConn.Dispose()
						Catch

						End Try
					End If

				End Try

			End Using


		Catch oEx As Exception
			' One more attempt is made on a new connection. A second failure is thrown to the
			' caller.
			Try
				CloseConnection()
			Catch
			End Try

			' // failure to execute indicates problem with connection - try again and see if connection still valid
			oConn = EvlavelConnection()
			If oConn Is Nothing Then
				Return -1
			End If

			' // assuming success, we must re-create the command object and re-try the execution
			oCommand = Nothing

			' // try using the connection - exceptions will be thrown if networking, MSSQL or application server issue arises
			' // execution failures are returned as error codes
			Try
				' // cannot show scope identity due to connection closure making that value void
				oCommand = New OleDbCommand(procedureName, oConn)
				oCommand.CommandType = CommandType.StoredProcedure
				oCommand.CommandTimeout = mnCommandTimeout


			Catch oEx2 As Exception
				Try
					oCommand.Dispose()
				Catch oEx3 As Exception
					' // log error and set error message for command creation
					Try
						LogError(oEx3, procedureName)
					Catch

					End Try
					SetKHError(KHErrorCodes.CommandFailure, oEx3.ToString & vbCrLf & oEx3.Message)

				End Try
				' // move on - no need to ccontinue until command set up is successful
				Throw oEx2

			End Try


			' // at this point, we have a valid connection and valid command. Next, is to establish a transaction and execute the command
			If oConn.State <> ConnectionState.Open Then oConn.Open()

			' // build a transaction for this command execution
			Using oTrans As OleDbTransaction = oConn.BeginTransaction(moIsolationLevel)
				Try
					oCommand.Transaction = oTrans

					nRowsAffected = oCommand.ExecuteNonQuery
					' // if we reach this point, the transaction was successful (no exceptions thrown) so commit the changes
					oTrans.Commit()

				Catch oEx4 As Exception
					' // if, at this point, an error occurs - ROLLBACK the transaction
					SetKHError(KHErrorCodes.CommandFailure, oEx4.ToString & vbCrLf & oEx4.Message)

					' // ROLL BACK transaction
					Try
						oTrans.Rollback()

					Catch oExRollback As Exception
					End Try

					' // log error
					Try
						LogError(oEx4, procedureName)

					Catch

					End Try

					' // no results returned
					Try
						oCommand.Dispose()

					Catch oExDispose As Exception
					End Try
					Try
						oConn.Dispose()

					Catch oExDispose As Exception
					End Try
					' // now throw exception to end of block
					Throw oEx4

				Finally
					' // close connection if requested
					If bKeepConnectionOpen = False Then
						Try
							If oConn.State = ConnectionState.Open Then
								oConn.Close()
							End If

						Catch

						End Try
					End If


					' // okay, we're done with the command - dispose of it (and release it)
					Try
						Call oCommand.Dispose()

					Catch

					End Try

					' // now dispose of the connection - only issue is invalid close but useful in
					' // situations where connection resets are not working (by IIS)
					If bKeepConnectionOpen = False Then
						Try
							Call oConn.Dispose()
						Catch

						End Try
					End If

				End Try

			End Using


		End Try

		' // default return value here would be no connection
		Return nRowsAffected

	End Function

End Class
