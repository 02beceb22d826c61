Namespace ActivityScheduling
    Partial Module AccessorSync
        ''' <summary>
        ''' Finds the value of one named field for an entity. Two special field names are answered
        ''' directly from entity properties. Otherwise the entity's key column and key value are
        ''' worked out, and for a mapped conversion a chain of database lookups fetches the value,
        ''' with the field accessor as a fallback. The result comes back as text or as the raw
        ''' object, depending on asText.
        ''' </summary>
        Public Function ResolveFieldValue(ByVal entity As Object, ByVal fieldName As Object, Optional ByVal silent As Boolean = False, Optional ByVal skipKeyCheck As Boolean = False, Optional ByVal asText As Boolean = True) As Object
            ' stage holds the last step reached, so the error message below can show where
            ' resolution stopped.
            Dim stage As String = ""
            Try
                stage = GetString(23014)
                InitializeLookups()
                stage = GetString(23070)
                ' The table name comes from the entity's runtime type, through GetTypeName and
                ' then GetTableName. Every Select Case below compares it against GetString
                ' results.
                Dim tableName As String = CStr(GetTableName(GetTypeName(entity.GetType())))
                stage = GetString(23176)
                Dim conversion As New LookupContainer.FieldConversion(DirectCast(fieldName, String), entity)
                Dim fields As String, values As String

                ' Unless skipKeyCheck is set, a field name equal to GetString(19388), either alone
                ' or prefixed with tableName, returns that property of the entity as text. The
                ' only exception is the GetString(18624) table, which reads GetString(23306)
                ' instead.
                If Not skipKeyCheck Then
                    stage = GetString(23222)
                    If CStr(fieldName) = GetString(19388) Or CStr(fieldName) = tableName & GetString(19388) Then
                        Select Case tableName
                            Case GetString(164)
                                Return CallByName(entity, GetString(19388), CallType.Get).ToString
                            Case GetString(182)
                                Return CallByName(entity, GetString(19388), CallType.Get).ToString
                            Case GetString(200)
                                Return CallByName(entity, GetString(19388), CallType.Get).ToString
                            Case GetString(18624)
                                Return CallByName(entity, GetString(23306), CallType.Get).ToString
                            Case GetString(18662)
                                Return CallByName(entity, GetString(19388), CallType.Get).ToString
                            Case GetString(18644)
                                Return CallByName(entity, GetString(19388), CallType.Get).ToString
                            Case GetString(12680)
                                Return CallByName(entity, GetString(19388), CallType.Get).ToString
                            Case GetString(18674), GetString(18692)
                                Return CallByName(entity, GetString(19388), CallType.Get).ToString
                            Case Else
                                Return CallByName(entity, GetString(19388), CallType.Get).ToString
                        End Select
                    End If
                End If

                ' This check runs even when skipKeyCheck is set. Depending on the table, it
                ' returns the property GetString(24084), GetString(24118) or GetString(24150).
                If CStr(fieldName) = GetString(24056) Then
                    Select Case tableName
                        Case GetString(164)
                            Return CallByName(entity, GetString(24084), CallType.Get).ToString
                        Case GetString(182)
                            Return CallByName(entity, GetString(24084), CallType.Get).ToString
                        Case GetString(200)
                            Return CallByName(entity, GetString(24084), CallType.Get).ToString
                        Case GetString(18624)
                            Return CallByName(entity, GetString(24118), CallType.Get).ToString
                        Case GetString(18662)
                            Return CallByName(entity, GetString(24150), CallType.Get).ToString
                        Case GetString(18644)
                            Return CallByName(entity, GetString(24150), CallType.Get).ToString
                        Case GetString(12680)
                            Return CallByName(entity, GetString(24084), CallType.Get).ToString
                        Case GetString(18674), GetString(18692)
                            Return CallByName(entity, GetString(24084), CallType.Get).ToString
                        Case Else
                            ' For any other table, GetString(24084) is tried and then
                            ' GetString(24150). If both throw, execution falls through to the
                            ' general path below instead of returning.
                            Try
                                Return CallByName(entity, GetString(24084), CallType.Get).ToString
                            Catch exFirst As Exception
                            End Try
                            Try
                                Return CallByName(entity, GetString(24150), CallType.Get).ToString
                            Catch exSecond As Exception
                            End Try
                    End Select
                End If

                ' For each table, fields gets the key column name and values gets the entity's key
                ' property as text. In Case Else the column name is tableName followed by
                ' GetString(19388). Both are used to build the final query and as the fallback for
                ' ownerValue.
                fields = ""
                values = ""
                Select Case tableName
                    Case GetString(164)
                        fields = GetString(11816)
                        values = CallByName(entity, GetString(19388), CallType.Get).ToString
                    Case GetString(182)
                        fields = GetString(14010)
                        values = CallByName(entity, GetString(19388), CallType.Get).ToString
                    Case GetString(200)
                        fields = GetString(14130)
                        values = CallByName(entity, GetString(19388), CallType.Get).ToString
                    Case GetString(18624)
                        fields = GetString(24178)
                        values = CallByName(entity, GetString(23306), CallType.Get).ToString
                    Case GetString(18662)
                        fields = GetString(24202)
                        values = CallByName(entity, GetString(19388), CallType.Get).ToString
                    Case GetString(18644)
                        fields = GetString(24218)
                        values = CallByName(entity, GetString(19388), CallType.Get).ToString
                    Case GetString(12680)
                        fields = GetString(14268)
                        values = CallByName(entity, GetString(19388), CallType.Get).ToString
                    Case GetString(18674), GetString(18692)
                        fields = GetString(24240)
                        values = CallByName(entity, GetString(19388), CallType.Get).ToString
                    Case Else
                        fields = tableName & GetString(19388)
                        values = CallByName(entity, GetString(19388), CallType.Get).ToString
                End Select

                stage = GetString(23330)
                ' Only a mapped conversion can produce a value. An unmapped one skips to the final
                ' Return Nothing, with no message.
                If IsMapped(conversion) Then
                    stage = GetString(23370)
                    conversion = ResolveConversion(conversion)

                    stage = GetString(23420)
                    Dim retValue As Object
                    ' fieldSource is used when the database path fails or finds nothing.
                    Dim fieldSource As Object = GetFieldAccessor(conversion.SourceTable, conversion.SourceField, False, False)
                    Dim firstValue As String = ""
                    Dim secondValue As String = ""
                    Dim linkKey As String = ""
                    Dim combined As String = ""
                    Dim suffix As String = ""
                    Dim filterKey As String = ""
                    Dim filterValue As String = ""
                    ' One connection serves the whole chain of scalar queries. Each result becomes
                    ' part of the next command's text, so the order of these steps matters.
                    Dim cnW As New System.Data.SqlClient.SqlConnection(GetConnectionString())
                    Dim tObj As Object = Nothing
                    Dim ownerValue As String = ""
                    Try
                        cnW.Open()
                        ' These two values are read for the conversion's source table, with
                        ' GetString(5556) in its name replaced by GetString(13440), against
                        ' tableName. NullToEmpty turns a missing result into text so that the
                        ' blank checks below work.
                        firstValue = NullToEmpty((New System.Data.SqlClient.SqlCommand(GetString(24262) & Replace(conversion.SourceTable, GetString(5556), GetString(13440)) & GetString(24482) & tableName & GetString(13760), cnW)).ExecuteScalar())
                        secondValue = NullToEmpty((New System.Data.SqlClient.SqlCommand(GetString(24834) & Replace(conversion.SourceTable, GetString(5556), GetString(13440)) & GetString(24482) & tableName & GetString(24954), cnW)).ExecuteScalar())
                        ' Only when both queried values are blank and the conversion has both a
                        ' DefaultKey and a DefaultLink are those defaults used, with certain
                        ' substrings stripped out.
                        If Len(Trim(NullToEmpty(firstValue))) = 0 And Len(Trim(NullToEmpty(secondValue))) = 0 And Len(Trim(NullToEmpty(conversion.DefaultKey))) > 0 And Len(Trim(NullToEmpty(conversion.DefaultLink))) > 0 Then
                            firstValue = Replace(Replace(Replace(conversion.DefaultKey, GetString(24962), ""), GetString(13246), ""), GetString(13252), "")
                            secondValue = Replace(Replace(conversion.DefaultLink, GetString(13246), ""), GetString(13252), "")
                        End If
                        ' linkKey comes from firstValue. Every later lookup is keyed on linkKey
                        ' together with secondValue.
                        linkKey = NullToEmpty((New System.Data.SqlClient.SqlCommand(GetString(24974) & firstValue & GetString(5556), cnW)).ExecuteScalar())
                        combined = NullToEmpty((New System.Data.SqlClient.SqlCommand(GetString(25082) & linkKey & GetString(25202) & secondValue & GetString(5556), cnW)).ExecuteScalar())
                        combined = Replace(combined, GetString(25246), "")
                        ' combined is split at its first GetString(158) separator. With "A", then
                        ' the separator, then "B", suffix becomes "B" and combined becomes "A". If
                        ' there is no separator, InStr gives 0, so suffix is the whole text and
                        ' combined becomes "".
                        suffix = Mid(combined, InStr(combined, GetString(158)) + 1, Len(combined))
                        combined = Replace(Mid(combined, 1, InStr(combined, GetString(158))), GetString(158), "")
                        filterKey = NullToEmpty((New System.Data.SqlClient.SqlCommand(GetString(25258) & linkKey & GetString(25202) & secondValue & GetString(5556), cnW)).ExecuteScalar())
                        filterValue = NullToEmpty((New System.Data.SqlClient.SqlCommand(GetString(25370) & linkKey & GetString(25202) & secondValue & GetString(5556), cnW)).ExecuteScalar())
                        ' The prefix GetString(25246), followed by combined and the separator, is
                        ' removed from filterValue and, below, from ownerValue.
                        filterValue = Replace(filterValue, GetString(25246) & combined & GetString(158), "")
                        ownerValue = NullToEmpty((New System.Data.SqlClient.SqlCommand(GetString(25490) & linkKey & GetString(25202) & secondValue & GetString(5556), cnW)).ExecuteScalar())
                        ownerValue = Replace(ownerValue, GetString(25246) & combined & GetString(158), "")

                        ' A blank ownerValue falls back to the key column name held in fields.
                        If Len(Trim(ownerValue)) = 0 Then ownerValue = fields

                        ' There are three query shapes. If filterKey is found, the query uses
                        ' suffix and combined with the key plus the filter pair. If not, and
                        ' combined is non-empty and differs from firstValue, it uses ownerValue in
                        ' place of fields. Otherwise it uses secondValue and firstValue directly.
                        If Len(filterKey) > 0 Then
                            tObj = (New System.Data.SqlClient.SqlCommand(GetString(23602) & suffix & GetString(23622) & combined & GetString(23642) & fields & GetString(23664) & values & GetString(23678) & filterValue & GetString(23664) & filterKey & GetString(5556), cnW)).ExecuteScalar()
                        ElseIf combined <> firstValue And Len(combined) > 0 Then
                            tObj = (New System.Data.SqlClient.SqlCommand(GetString(23602) & suffix & GetString(23622) & combined & GetString(23642) & ownerValue & GetString(23664) & values & GetString(5556), cnW)).ExecuteScalar()
                        Else
                            tObj = (New System.Data.SqlClient.SqlCommand(GetString(23602) & secondValue & GetString(23622) & firstValue & GetString(23642) & fields & GetString(23664) & values & GetString(5556), cnW)).ExecuteScalar()
                        End If

                        cnW.Close()
                        cnW.Dispose()
                        ' A DBNull result is turned into Nothing so that the accessor fallback
                        ' below runs.
                        If tObj Is DBNull.Value Then tObj = Nothing
                    Catch ex As Exception
                        ' Any database failure throws away the partial result and tries the
                        ' accessor's GetString(3264) method on the entity. A failure there is
                        ' ignored.
                        tObj = Nothing
                        Try
                            tObj = CallByName(fieldSource, GetString(3264), CallType.Method, entity)
                        Catch exOne As Exception
                        End Try
                    End Try
                    ' This runs whenever there is still no value. After a database failure, it can
                    ' call the accessor a second time.
                    If tObj Is Nothing And fieldSource IsNot Nothing Then
                        Try
                            tObj = CallByName(fieldSource, GetString(3264), CallType.Method, entity)
                        Catch exTwo As Exception
                        End Try
                    End If

                    retValue = tObj
                    stage = GetString(23696)
                    ' A field name containing GetString(23810) whose value is empty text gets
                    ' ResolveText(GetString(23822)) instead.
                    If retValue IsNot Nothing AndAlso (InStr(CStr(fieldName), GetString(23810)) > 0 And NullToEmpty(retValue) = "") Then retValue = ResolveText(GetString(23822))

                    stage = GetString(23866)
                    ' With asText, Nothing becomes "". For target data types 10 to 13, a value
                    ' equal to GetString(11990) also becomes "". Every other value uses ToString.
                    ' Without asText, the raw value is returned and may be Nothing.
                    If asText Then
                        If retValue IsNot Nothing Then
                            ' The target field's data type is read late-bound, through its
                            ' GetString(12706) property.
                            Select Case CType(CallByName(conversion.TargetField, GetString(12706), CallType.Get), Act.Framework.Database.FieldDataType)
                                Case 10 To 13
                                    If retValue.ToString = GetString(11990) Then
                                        Return ""
                                    Else
                                        Return retValue.ToString
                                    End If
                                Case Else
                                    Return retValue.ToString
                            End Select
                        Else
                            Return ""
                        End If
                    Else
                        Return retValue
                    End If
                End If

            Catch ex As Exception
                ' When not silent, a message shows the current item, the field name, the entity
                ' type and the last stage, and then execution reaches the final Return Nothing.
                ' Both branches give Nothing to the caller.
                If Not silent Then
                    MsgBox(GetString(23964) & DescribeItem(GetCurrentItem()) & GetString(23988) & DirectCast(fieldName, String) & GetString(24020) & entity.GetType().ToString & GetString(1464) & stage, MsgBoxStyle.OkOnly)
                Else
                    Return Nothing
                End If
            End Try

            ' Reached for unmapped conversions, after the error message, and when both property
            ' reads fail in the Case Else branch.
            Return Nothing
        End Function
    End Module
End Namespace
