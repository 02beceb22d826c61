' Normalizes phone number text and provisions a new numbered template with its tables over a
' direct SQL connection. NormalizePhoneNumber removes a trailing extension marker and returns
' early for numbers ending in an extension label. It passes the remaining text to the framework's
' phone tokenizer while the database is locked. ProvisionTemplate picks the lowest free numeric
' suffix among the names already in use, then runs a fixed sequence of SQL commands. A stage
' counter records which step was running, so any failure reports where it stopped. Both methods
' rely on the shared DB object for connection details, the current user and locking.
Imports Act.Framework
Imports Act.Framework.Database
Imports System.Data.SqlClient
Imports App.Reporting
Imports DataAccess

Namespace ActivityScheduling

    Partial Friend Module AccessorSync

        ''' <summary>
        ''' Processes a telephone number and tokenizes it in the database.
        ''' </summary>
        ''' <param name="telNumber">The telephone number. May contain an extension.</param>
        ''' <param name="tType">The type of telephone number this is.</param>
        ''' <returns>The telephone number without its extension marker, or an empty string for a number with an extension.</returns>
        ''' <remarks></remarks>
        Public Function NormalizePhoneNumber(ByVal telNumber As Object, ByVal tType As FieldKind) As String
            ' The conversion goes through the enum's underlying value, so each FieldKind maps to
            ' the RecordType member with the same number.
            Dim recType As RecordType = CType(tType, RecordType)

            '-- check for ext 
            Try
                ' Mid throws when the number is shorter than the five-character window, and the
                ' empty Catch then leaves the number unchanged.
                If Mid(telNumber, Len(telNumber) - 4, 5) = " x   " Then
                    ' Keeps everything before the five-character marker and trims spaces, so
                    ' "555-1234 x   " becomes "555-1234".
                    telNumber = Trim(Mid(telNumber, 1, Len(telNumber) - 5))
                End If
            Catch ex As Exception
            End Try

            Try
                ' This check runs on the already trimmed text, and its ten-character window throws
                ' for shorter numbers. The empty Catch turns that into "no label found".
                If Mid(telNumber, Len(telNumber) - 9, 10) = " Extension" Then
                    Return ""
                End If
            Catch ex As Exception
            End Try

            '-- Create a PhoneTemplate object to convert into a well formed phone number.

            Dim oPhone As New PhoneTemplate(CStr(telNumber), recType)

            ' The tokenizer runs inside the lock. Because its exceptions are swallowed, control
            ' always reaches UnlockDatabase below, and the lock is not left held by a failed
            ' tokenize.
            DB.Database.LockDatabase(CType(6, DatabaseLockReason))
            Try
                DB.Phones.TokenizePhoneNumber(oPhone)
            Catch ex As Exception
            End Try
            DB.Database.UnlockDatabase()

            ' Returns the possibly trimmed input text. The tokenizing call above works on oPhone
            ' and does not change this value.
            Return CStr(telNumber)
        End Function

        Private Sub ProvisionTemplate(ByVal kind As FieldKind)
            ' The connection is closed in the outer Finally, whichever stage succeeds or fails.
            Dim conn As SqlConnection = SqlHelper.OpenConnection(DB.ConnectionString, 30)
            conn.ChangeDatabase(DB.DatabaseName)
            Dim cmd As SqlCommand = Nothing
            Dim tableName As String = ""
            Dim entityName As String = ""
            Dim sql As String = ""
            ' These names are checked against each candidate suffix, so the new template does not
            ' reuse a display name already present.
            Dim existingNames() As String = ReportFormatter.GetExistingNames(conn, False)
            Dim i As Integer = 0
            Dim nameTaken As Boolean = True
            ' One identifier is created up front and shared by the registration rows, the
            ' conditional command and the scalar lookup. This ties every row written below to the
            ' same template.
            Dim templateId As Guid = Guid.NewGuid()
            Dim kindCode As String = ""
            Dim displayName As String = ""
            Dim kindTag As String = ""
            ' Each step sets this counter before it runs. The outer Catch puts the counter in its
            ' message, so a failure shows which step was reached.
            Dim stage As Integer = 0

            Try
                stage = 1
                Dim suffix As Integer
                Dim fieldName As String
                ' The four branches differ only in the kind code they store: 0 for Contact, 1 for
                ' Company, 2 for Group and 4 for Opportunity.
                Select Case kind
                    Case FieldKind.Contact
                        stage = 1
                        While nameTaken
                            ' Tries suffixes from 1 upward, resetting nameTaken for each one. For
                            ' example, if names built from 1 and 2 exist, suffix 3 is the first
                            ' that scans the whole list without a match.
                            For suffix = 1 To 999
                                nameTaken = False
                                For i = 0 To existingNames.Length - 1
                                    If existingNames(i).Equals("" & suffix) Then
                                        nameTaken = True
                                        Exit For
                                    End If
                                Next
                                If Not nameTaken Then
                                    ' The table name joins the suffix with text from the current
                                    ' time, while the display name uses only the suffix.
                                    tableName = "" & suffix & "" & Now.ToString("")
                                    entityName = ""
                                    kindCode = CStr(0)
                                    displayName = "" & suffix
                                    kindTag = ""
                                    ' Exit Select leaves both loops at once, keeping the first
                                    ' free suffix.
                                    Exit Select
                                End If
                            Next
                        End While
                    Case FieldKind.Company
                        stage = 1
                        While nameTaken
                            For suffix = 1 To 999
                                nameTaken = False
                                For i = 0 To existingNames.Length - 1
                                    If existingNames(i).Equals("" & suffix) Then
                                        nameTaken = True
                                        Exit For
                                    End If
                                Next
                                If Not nameTaken Then
                                    tableName = "" & suffix & "" & Now.ToString("")
                                    entityName = ""
                                    kindCode = CStr(1)
                                    displayName = "" & suffix
                                    kindTag = ""
                                    Exit Select
                                End If
                            Next
                        End While
                    Case FieldKind.Group
                        stage = 1
                        While nameTaken
                            For suffix = 1 To 999
                                nameTaken = False
                                For i = 0 To existingNames.Length - 1
                                    If existingNames(i).Equals("" & suffix) Then
                                        nameTaken = True
                                        Exit For
                                    End If
                                Next
                                If Not nameTaken Then
                                    tableName = "" & suffix & "" & Now.ToString("")
                                    entityName = ""
                                    kindCode = CStr(2)
                                    displayName = "" & suffix
                                    kindTag = ""
                                    Exit Select
                                End If
                            Next
                        End While
                    Case FieldKind.Opportunity
                        stage = 1
                        While nameTaken
                            For suffix = 1 To 999
                                nameTaken = False
                                For i = 0 To existingNames.Length - 1
                                    If existingNames(i).Equals("" & suffix) Then
                                        nameTaken = True
                                        Exit For
                                    End If
                                Next
                                If Not nameTaken Then
                                    tableName = "" & suffix & "" & Now.ToString("")
                                    entityName = ""
                                    kindCode = CStr(4)
                                    displayName = "" & suffix
                                    kindTag = ""
                                    Exit Select
                                End If
                            Next
                        End While
                End Select

                stage = 2
                ' The statement text is built from the chosen table and entity names by
                ' concatenation. Only the later registration commands use parameters.
                sql = "" & tableName & "" & tableName & "" & entityName & ""
                cmd = New SqlCommand(sql, conn)
                cmd.ExecuteNonQuery()
                cmd.Dispose()
                sql = ""

                stage = 3
                sql = ""
                cmd = New SqlCommand(sql, conn)
                ' Binds the template identifier, kind code, table name, display name, creating
                ' user's contact ID, current time and a constant 1, in that order.
                cmd.Parameters.Add(New SqlParameter("", templateId))
                cmd.Parameters.Add(New SqlParameter("", kindCode))
                cmd.Parameters.Add(New SqlParameter("", tableName))
                cmd.Parameters.Add(New SqlParameter("", displayName))
                cmd.Parameters.Add(New SqlParameter("", DB.CurrentUser.ContactID))
                cmd.Parameters.Add(New SqlParameter("", Now))
                cmd.Parameters.Add(New SqlParameter("", 1))
                cmd.ExecuteNonQuery()
                cmd.Dispose()
                sql = ""

                stage = 4
                sql = ""
                cmd = New SqlCommand(sql, conn)
                cmd.Parameters.Add(New SqlParameter("", templateId))
                cmd.Parameters.Add(New SqlParameter("", kindTag))
                cmd.ExecuteNonQuery()
                cmd.Dispose()
                sql = ""

                stage = 5
                sql = "" & tableName & "" & tableName & "" & entityName & "" & entityName & ""
                cmd = New SqlCommand(sql, conn)
                cmd.ExecuteNonQuery()
                cmd.Dispose()
                sql = ""

                stage = 6
                sql = "" & tableName & ""
                cmd = New SqlCommand(sql, conn)
                cmd.ExecuteNonQuery()
                cmd.Dispose()
                sql = ""

                ' Failures in the count query or the follow-up command are swallowed here, so
                ' provisioning continues to stage 9 either way.
                Try
                    stage = 7
                    sql = ""
                    cmd = New SqlCommand(sql, conn)
                    Dim existingCount As Integer = CInt(cmd.ExecuteScalar())
                    cmd.Dispose()
                    sql = ""
                    stage = 8
                    ' The parameterized command tied to templateId runs only when the count query
                    ' returns a positive number.
                    If existingCount > 0 Then
                        stage = 8
                        sql = ""
                        cmd = New SqlCommand(sql, conn)
                        cmd.Parameters.Add(New SqlParameter("", templateId))
                        cmd.ExecuteNonQuery()
                        cmd.Dispose()
                        sql = ""
                    End If
                Catch ex As Exception
                End Try

                stage = 9
                sql = ""
                cmd = New SqlCommand(sql, conn)
                cmd.ExecuteNonQuery()
                cmd.Dispose()
                sql = ""

                cmd = New SqlCommand("" & entityName & "" & templateId.ToString() & "", conn)
                sql = sql & "" & Replace(tableName, "", "") & ""
                sql = sql & "" & Replace(tableName, "", "") & ""
                sql = sql & ""
                sql = sql & "" & displayName & "" & entityName & ""
                sql = sql & ""
                sql = sql & ""
                sql = sql & ""
                sql = sql & ""
                sql = sql & "" & cmd.ExecuteScalar().ToString() & "" & Replace(tableName, "", "") & ""
                sql = sql & ""
                sql = sql & "" & tableName & "" & entityName & "" & displayName & "" & entityName & "" & tableName & ""
                ' The branch picks the closing clause according to kindTag. Only the first
                ' matching comparison contributes text.
                If kindTag = "" Then
                    sql = sql & "" & tableName & "" & entityName & ""
                ElseIf kindTag = "" Then
                    sql = sql & "" & tableName & "" & entityName & ""
                ElseIf kindTag = "" Then
                    sql = sql & "" & tableName & "" & entityName & ""
                ElseIf kindTag = "" Then
                    sql = sql & "" & tableName & "" & entityName & ""
                End If
                sql = sql & ""
                sql = sql & ""
                Try
                    cmd = New SqlCommand(sql, conn)
                    cmd.ExecuteNonQuery()
                    cmd.Dispose()
                Catch ex As Exception
                    ' The rethrown message adds the full statement text for diagnosis. The outer
                    ' Catch then prefixes stage 9, because the counter has not yet moved to 10.
                    Throw New Exception(ex.Message & "" & sql, ex)
                End Try
                sql = ""

                stage = 10
                ' The field name is derived from the display name after a replacement. Each of the
                ' six commands that follow is built around it.
                fieldName = "" & Replace(displayName, "", "")
                ' Each block appends to sql after it was reset to empty, so no text from earlier
                ' statements carries over.
                sql = sql & "" & fieldName & ""
                sql = sql & ""
                sql = sql & "" & Replace(tableName, "", "") & ""
                cmd = New SqlCommand(sql, conn)
                cmd.ExecuteNonQuery()
                cmd.Dispose()
                sql = ""

                sql = sql & "" & fieldName & ""
                cmd = New SqlCommand(sql, conn)
                cmd.ExecuteNonQuery()
                cmd.Dispose()
                sql = ""

                sql = sql & "" & fieldName & ""
                cmd = New SqlCommand(sql, conn)
                cmd.ExecuteNonQuery()
                cmd.Dispose()
                sql = ""

                sql = sql & "" & fieldName & ""
                cmd = New SqlCommand(sql, conn)
                cmd.ExecuteNonQuery()
                cmd.Dispose()
                sql = ""

                sql = sql & "" & fieldName & ""
                cmd = New SqlCommand(sql, conn)
                cmd.ExecuteNonQuery()
                cmd.Dispose()
                sql = ""

                sql = sql & "" & fieldName & ""
                cmd = New SqlCommand(sql, conn)
                cmd.ExecuteNonQuery()
                cmd.Dispose()
                sql = ""
            Catch ex As Exception
                ' Wraps any failure with the stage number. For example, an error in the stage 5
                ' command yields a message containing 5 followed by the original message, with the
                ' original exception kept as the inner exception.
                Throw New Exception("" & stage & "" & ex.Message, ex)
            Finally
                ' The connection is closed whether the steps finish or throw.
                conn.Close()
            End Try
        End Sub

    End Module

End Namespace
