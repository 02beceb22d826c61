' Runs SQL Server commands and queries inside retry loops. Most of the functions sort errors by
' their message text: severe-error messages get a random pause, a dropped connection or a full
' pool gets a new connection, a named-parameter mismatch is tried again at once, and other errors
' are thrown. Two functions use a connection the caller passes ByRef, and the fill function may
' replace it in the caller's variable. Two others open their own connection through
' OpenConnection. Query results are copied into a new DataTable before the working table is
' disposed.
Namespace App.Reporting
    Partial Module ReportFormatter

        ''' <summary>
        ''' Runs a non-query on the caller's connection, retrying on any error, and returns the
        ''' affected row count. After the tenth failure it logs the error and throws.
        ''' </summary>
        Function ExecuteNonQueryWithRetry(ByVal commandString As Object, ByRef connection As System.Data.SqlClient.SqlConnection) As Integer
            ' The loop ends only when a call succeeds or when the tenth failure throws, so at most
            ' ten attempts are made.
            Dim success As Boolean = False
            Dim rows As Integer = 0
            Dim exceptionCount As Integer = 0
            Dim ex As Exception = Nothing
            Do Until success
                Try
                    ' A new SqlCommand is built on each attempt, so a retry runs the same text
                    ' again on the same connection.
                    rows = New System.Data.SqlClient.SqlCommand(CStr(commandString), connection).ExecuteNonQuery()
                    success = True
                Catch errException As Exception
                    ' Only the latest exception is kept. The log entry and the thrown wrapper
                    ' describe the last failure, not the first.
                    ex = errException
                    exceptionCount = exceptionCount + 1
                    ' The random pause comes before the count check, so the tenth failure also
                    ' sleeps before it logs and throws. Thread.Sleep reads the value as
                    ' milliseconds.
                    System.Threading.Thread.Sleep(CommonCore.GetRandom(0, 500))
                End Try
                If success Then
                    Exit Do
                ElseIf exceptionCount = 10 Then
                    ' The event log source is the assembly name. The entry holds the command text
                    ' and the last error's message and stack trace.
                    EventLog.WriteEntry(My.Application.Info.AssemblyName, "The following command failed repeatedly: " & CStr(commandString) & vbCrLf & ex.Message & vbCrLf & ex.StackTrace, EventLogEntryType.Error)
                    Throw New System.Exception("Unable to run the following command successfully:" & CStr(commandString), ex)
                End If
            Loop
            Return rows
        End Function

        ''' <summary>
        ''' Opens its own connection, runs the command, and after success or a thrown error closes and
        ''' disposes that connection.
        ''' </summary>
        Function ExecuteCommandWithReconnect(ByVal commandString As Object, ByVal connectionProvider As Object, ByVal server As Object, ByVal database As Object, ByVal applicationName As Object) As Integer
            Dim connection As System.Data.SqlClient.SqlConnection
            Dim success As Boolean
            Dim rows As Integer
            ' The arguments after the database and application name go to OpenConnection
            ' unchanged. Their meaning is set there.
            connection = OpenConnection(connectionProvider, "<credentials>", CStr(server), CStr(database), CStr(applicationName), 90, 500, "")
            ' OpenConnection's result is opened here only if it is not already open, so both
            ' outcomes end with an open connection.
            If connection.State <> ConnectionState.Open Then
                connection.Open()
            End If
            success = False
            rows = 0
            ' No attempt limit applies here. The loop ends only on success or when an unmatched
            ' error is rethrown.
            Do Until success
                Try
                    rows = New System.Data.SqlClient.SqlCommand(CStr(commandString), connection).ExecuteNonQuery()
                    success = True
                Catch errException As Exception
                    ' These two messages leave the connection as it is and retry after a random
                    ' pause.
                    If errException.Message.Contains("A severe error occurred on the current command.  The results, if any, should be discarded.") Or errException.Message.Contains("Could not repair this error.") Then
                        System.Threading.Thread.Sleep(CommonCore.GetRandom(0, 500))
                    ElseIf errException.Message.Contains("An existing connection was forcibly closed by the remote host.") Or errException.Message.Contains("All connections in the connection pool are in use and the maximum pool size has been reached.") Then
                        Try
                            connection.Close()
                        Catch ex As Exception
                        End Try
                        connection.Dispose()
                        connection = Nothing
                        connection = OpenConnection(connectionProvider, "<credentials>", CStr(server), CStr(database), CStr(applicationName), 90, 500, "")
                        If connection.State <> ConnectionState.Open Then
                            connection.Open()
                        End If
                    ElseIf Not errException.Message.Contains("Could not compile expression declaration because of a named parameter mismatch.") Then
                        connection.Dispose()
                        Throw errException
                    End If
                End Try
            Loop
            ' Close and Dispose each sit in their own Try, so an error from one does not block the
            ' other or the return of the row count.
            Try
                connection.Close()
            Catch ex As Exception
            End Try
            Try
                connection.Dispose()
                connection = Nothing
            Catch ex As Exception
            End Try
            Return rows
        End Function

        Function FillDataTableWithRetry(ByRef connection As System.Data.SqlClient.SqlConnection, ByVal commandString As Object) As System.Data.DataTable
            Dim result As System.Data.DataTable
            Dim table As System.Data.DataTable
            ' A missing connection returns Nothing instead of throwing, so callers must check the
            ' result.
            If connection Is Nothing Then
                Return Nothing
            End If
            ' Because the connection is ByRef, rebuilding it here also swaps the caller's variable
            ' for the new connection. Failures to open are ignored, and the loop below then
            ' reports any problem.
            If connection.State <> ConnectionState.Open Then
                Dim connectionString As String = connection.ConnectionString
                Dim databaseName As String = connection.Database
                Try
                    connection.Dispose()
                    connection = Nothing
                Catch ex As Exception
                End Try
                Try
                    connection = New System.Data.SqlClient.SqlConnection(connectionString)
                    connection.Open()
                    ' ChangeDatabase restores the database the old connection was using, which may
                    ' differ from the one named in its connection string.
                    connection.ChangeDatabase(databaseName)
                Catch ex As Exception
                End Try
            End If
            table = Nothing
            Try
                Dim success As Boolean = False
                Dim exceptionCount As Integer = 0
                Do Until success
                    Try
                        Dim command As New System.Data.SqlClient.SqlCommand(CStr(commandString), connection)
                        ' A CommandTimeout of 0 removes the time limit, so a long query waits
                        ' instead of failing.
                        command.CommandTimeout = 0
                        Dim adapter As New System.Data.SqlClient.SqlDataAdapter(command)
                        Dim ds As New System.Data.DataSet("Results")
                        adapter.Fill(ds)
                        ' Only the first result set is kept. Filling a DataSet names that table
                        ' "Table" by default.
                        table = ds.Tables(0)
                        table.TableName = ds.Tables(0).TableName
                        Try
                            command.Dispose()
                            command = Nothing
                            adapter.Dispose()
                            adapter = Nothing
                        Catch ex As Exception
                        End Try
                        success = True
                    Catch errException As Exception
                        ' Every failure is counted, including those from the retry branches. So
                        ' long runs of transient errors bring the 30 limit closer.
                        exceptionCount = exceptionCount + 1
                        If errException.Message.Contains("A severe error occurred on the current command.  The results, if any, should be discarded.") Or errException.Message.Contains("Could not repair this error.") Then
                            System.Threading.Thread.Sleep(CommonCore.GetRandom(0, 500))
                        ElseIf errException.Message.Contains("An existing connection was forcibly closed by the remote host.") Or errException.Message.Contains("All connections in the connection pool are in use and the maximum pool size has been reached.") Then
                            Dim connectionString As String = connection.ConnectionString
                            Dim databaseName As String = connection.Database
                            Try
                                connection.Dispose()
                                connection = Nothing
                            Catch ex As Exception
                            End Try
                            Try
                                connection = New System.Data.SqlClient.SqlConnection(connectionString)
                                connection.Open()
                                connection.ChangeDatabase(databaseName)
                            Catch ex As Exception
                            End Try
                        ElseIf Not errException.Message.Contains("Could not compile expression declaration because of a named parameter mismatch.") Then
                            ' Worked example: after 29 severe-error retries, a failure with an
                            ' inner "Table already exists." message makes the count 30, so it
                            ' throws instead of returning the empty table.
                            If exceptionCount >= 30 Then
                                Throw New System.Exception("Unable to run the following command successfully:" & commandString, errException)
                            Else
                                Dim handled As Boolean = False
                                ' An inner "Table already exists." error is not rethrown. An empty
                                ' table named "Table" is returned instead.
                                If errException.InnerException IsNot Nothing AndAlso errException.InnerException.Message.Contains("Table already exists.") Then
                                    handled = True
                                    table = New System.Data.DataTable()
                                    table.TableName = "Table"
                                    success = True
                                End If
                                If Not handled Then
                                    If errException IsNot Nothing Then
                                        Throw New System.Exception("Unable to run the following command successfully:" & commandString, errException)
                                    Else
                                        Throw New System.Exception("Unable to run the following command successfully:" & commandString)
                                    End If
                                End If
                            End If
                        End If
                    End Try
                Loop
            Catch ex As System.Data.SqlClient.SqlException
                ' Only SqlException is caught and rethrown here. The System.Exception wrappers
                ' thrown inside the loop pass through unchanged.
                Throw ex
            End Try
            ' The copy is returned and the working table disposed. The name is set again on the
            ' copy so callers see the same TableName.
            result = table.Copy()
            result.TableName = table.TableName
            Try
                table.Dispose()
                table = Nothing
            Catch ex As Exception
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Works like ExecuteCommandWithReconnect but returns the query's rows. It closes its own
        ''' connection once the result is copied, or disposes it when it throws.
        ''' </summary>
        Function QueryDataTableWithRetry(ByVal commandString As Object, ByVal connectionProvider As Object, ByVal server As Object, ByVal database As Object, ByVal applicationName As Object) As System.Data.DataTable
            Dim connection As System.Data.SqlClient.SqlConnection
            Dim table As System.Data.DataTable
            Dim result As System.Data.DataTable
            connection = OpenConnection(connectionProvider, "<credentials>", CStr(server), CStr(database), CStr(applicationName), 90, 500, "")
            If connection.State <> ConnectionState.Open Then
                connection.Open()
            End If
            table = Nothing
            Try
                Dim success As Boolean = False
                Do Until success
                    Try
                        Dim command As New System.Data.SqlClient.SqlCommand(CStr(commandString), connection)
                        command.CommandTimeout = 0
                        Dim adapter As New System.Data.SqlClient.SqlDataAdapter(command)
                        ' Each attempt fills a fresh DataTable, so rows from a failed attempt
                        ' never mix with a later one.
                        table = New System.Data.DataTable()
                        adapter.Fill(table)
                        Try
                            command.Dispose()
                            command = Nothing
                            adapter.Dispose()
                            adapter = Nothing
                        Catch ex As Exception
                        End Try
                        success = True
                    Catch errException As Exception
                        If errException.Message.Contains("A severe error occurred on the current command.  The results, if any, should be discarded.") Or errException.Message.Contains("Could not repair this error.") Then
                            System.Threading.Thread.Sleep(CommonCore.GetRandom(0, 500))
                        ElseIf errException.Message.Contains("An existing connection was forcibly closed by the remote host.") Or errException.Message.Contains("All connections in the connection pool are in use and the maximum pool size has been reached.") Then
                            Try
                                connection.Close()
                            Catch ex As Exception
                            End Try
                            connection.Dispose()
                            connection = Nothing
                            connection = OpenConnection(connectionProvider, "<credentials>", CStr(server), CStr(database), CStr(applicationName), 90, 500, "")
                            If connection.State <> ConnectionState.Open Then
                                connection.Open()
                            End If
                        ElseIf Not errException.Message.Contains("Could not compile expression declaration because of a named parameter mismatch.") Then
                            connection.Dispose()
                            Throw errException
                        End If
                    End Try
                Loop
            Catch ex As System.Data.SqlClient.SqlException
                Throw ex
            End Try
            ' The working table is copied, and the copy outlives the Dispose below.
            result = table.Copy()
            Try
                table.Dispose()
                table = Nothing
            Catch ex As Exception
            End Try
            Try
                connection.Close()
            Catch ex As Exception
            End Try
            Return result
        End Function

        Function GetFirstColumnValues(ByRef connection As System.Data.SqlClient.SqlConnection, ByVal commandString As Object) As String()
            Dim da As System.Data.SqlClient.SqlDataAdapter
            Dim dt As System.Data.DataTable
            Dim values As List(Of String)
            ' The adapter is given the connection directly. Fill opens a closed connection itself
            ' and closes it again afterward.
            da = New System.Data.SqlClient.SqlDataAdapter(CStr(commandString), connection)
            dt = New System.Data.DataTable
            values = New List(Of String)
            Try
                da.Fill(dt)
            Catch ex As System.Data.SqlClient.SqlException
                ' A SqlException is shown in a message box and swallowed, so the function goes on
                ' with whatever rows were filled, often none. Other exception types still reach
                ' the caller.
                MsgBox(ex.Message)
            End Try
            ' With zero rows the bound is -1, so the loop does not run and an empty array is
            ' returned.
            Dim i As Integer = dt.Rows.Count - 1
            For rOn As Integer = 0 To i
                ' Only the first column is read. For example, values " a " and DBNull become "a"
                ' and an empty string, because DBNull's ToString returns an empty string.
                values.Add(dt.Rows(rOn).Item(0).ToString().Trim())
            Next
            Return values.ToArray()
        End Function
    End Module
End Namespace
