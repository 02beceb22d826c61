' Converts incoming values into the form a field expects, and assigns a record manager to an
' entity. ConvertToFieldValue works in two passes over the field's data type. A pre-check returns
' early for empty or unparsable input, and then a Select Case on the same type does the
' conversion. AssignRecordManager dispatches on the entity's runtime full type name and casts to
' the matching framework type. Both take Object parameters, so members such as FieldDataType,
' ColumnName and ID are resolved at run time.
Imports Act.Framework.MutableEntities
Imports Act.Framework.Opportunities
Imports System.Reflection
Imports Act.Framework.Embedded
Imports Act.Framework.Users
Imports Act.Framework.Contacts
Imports Act.Framework.Companies
Imports Act.Framework.Groups
Imports Act.Framework.Histories
Imports Act.Framework.Notes
Imports Act.Shared.Collections


Namespace ActivityScheduling
Partial Friend Module AccessorSync
    ''' <summary>
    ''' Converts a raw value into the value to store in the field described by field, choosing the
    ''' conversion by field.FieldDataType. Any exception that escapes the conversions below makes the
    ''' whole call return Nothing.
    ''' </summary>
    Public Function ConvertToFieldValue(ByVal field As Object, ByVal value As Object) As Object
        Try
            ' Any exception thrown inside this pre-check is swallowed here rather than by the
            ' outer Catch. Control then falls through to the Select Case with value unchanged
            ' instead of returning Nothing.
            Try
                ' For a type other than 0, 10, 12 and 13, a Nothing, DBNull or empty-string value
                ' ends the call with Nothing. Any other value goes on to the Select Case.
                If field.FieldDataType <> CType(0, Act.Framework.Database.FieldDataType) _
                     And field.FieldDataType <> CType(10, Act.Framework.Database.FieldDataType) _
                     And field.FieldDataType <> CType(12, Act.Framework.Database.FieldDataType) _
                     And field.FieldDataType <> CType(13, Act.Framework.Database.FieldDataType) Then
                    ' And evaluates both sides, so value = "" is evaluated even when value is not
                    ' a String. If that late-bound comparison throws, the inner Catch lets the
                    ' value reach the Select Case as it is.
                    If value Is Nothing OrElse TypeOf (value) Is DBNull OrElse (TypeOf (value) Is String And value = "") OrElse (TypeOf (value) Is String And value = String.Empty) Then
                        Return Nothing
                    End If
                ElseIf field.FieldDataType = CType(10, Act.Framework.Database.FieldDataType) _
                     Or field.FieldDataType = CType(12, Act.Framework.Database.FieldDataType) _
                     Or field.FieldDataType = CType(13, Act.Framework.Database.FieldDataType) Then
                    ' For types 10, 12 and 13, Nothing and a value that CDate cannot parse
                    ' return Nothing here, so the later date checks only see parsable values.
                    If value Is Nothing Then Return Nothing
                    ' testDate only probes whether CDate succeeds and is then discarded. The range
                    ' filter on the parsed date is applied again in the matching Case below.
                    Try
                        Dim testDate As Date = CDate(value)
                    Catch ex As Exception
                        Return Nothing
                    End Try
                ElseIf field.FieldDataType = CType(0, Act.Framework.Database.FieldDataType) Then
                    ' For type 0 the pre-check returns the result itself.
                    ' Convert.ToBoolean(Nothing) gives False, and text that is not a Boolean, such
                    ' as "abc", throws, so the Catch also gives False.
                    Try
                        Return Convert.ToBoolean(value)
                    Catch ex As Exception
                        Return False
                    End Try
                ElseIf DirectCast(field, MutableEntityFieldDescriptor).ColumnName = "Cycle_Status" And DirectCast(field, MutableEntityFieldDescriptor).TableName = "Cycle_Status" Then
                    If Convert.ToString(value).Equals("") Then
                        Return CType(0, OpportunityStatus)
                    ElseIf Convert.ToString(value).Equals("") Then
                        Return CType(1, OpportunityStatus)
                    ElseIf Convert.ToString(value).Equals("") Then
                        Return CType(2, OpportunityStatus)
                    ElseIf Convert.ToString(value).Equals("") Then
                        Return CType(3, OpportunityStatus)
                    End If
                Else
                    If value Is Nothing OrElse TypeOf (value) Is DBNull OrElse (TypeOf (value) Is String And value = "") OrElse (TypeOf (value) Is String And value = String.Empty) Then
                        Return Nothing
                    End If
                End If
            Catch ex As Exception
            End Try

            ' This conversion pass runs only when the pre-check did not return. For types 10, 12
            ' and 13 that means value is non-null and CDate can parse it.
            Select Case field.FieldDataType
                Case CType(13, Act.Framework.Database.FieldDataType)
                    Try
                        Dim aDate As Date = CDate(value)
                        ' And binds tighter than Or, so this reads as (day 1 And month 1 And year
                        ' 1900) Or year > 2200. A parsed 1900-01-01 therefore returns Nothing, as
                        ' does any year of 2201 or later. A date in the year 2200 is returned.
                        If aDate.Day = 1 And aDate.Month = 1 And aDate.Year = 1900 Or aDate.Year > 2200 Then
                            Return Nothing
                        Else
                            Return CDate(value)
                        End If
                    Catch ex As Exception
                        Return Nothing
                    End Try
                Case CType(1, Act.Framework.Database.FieldDataType)
                    Try
                        ' Every branch here, including the Catch, yields Convert.ToString(value).
                        ' So the table and column test does not change the result for type 1.
                        If DirectCast(field, MutableEntityFieldDescriptor).TableName = "HL7_Visit_Date" And DirectCast(field, MutableEntityFieldDescriptor).ColumnName = "HL7_Visit_Date" Then
                            Return Convert.ToString(value)
                        ElseIf DirectCast(field, MutableEntityFieldDescriptor).TableName = "HL7_Visit_Date" And DirectCast(field, MutableEntityFieldDescriptor).ColumnName = "" Then
                            Return Convert.ToString(value)
                        Else
                            Return Convert.ToString(value)
                        End If
                    Catch ex As Exception
                        Return Convert.ToString(value)
                    End Try
                Case CType(8, Act.Framework.Database.FieldDataType)
                    ' CDec throws on text that is not numeric, such as "abc". The outer Catch
                    ' turns that exception into a Nothing result.
                    Return CDec(value)
                Case CType(10, Act.Framework.Database.FieldDataType)
                    Try
                        Dim aDate As Date = CDate(value)
                        ' Types 10 and 12 apply the same 1900-01-01 and year-over-2200 filter as
                        ' type 13.
                        If aDate.Day = 1 And aDate.Month = 1 And aDate.Year = 1900 Or aDate.Year > 2200 Then
                            Return Nothing
                        Else
                            Return CDate(value)
                        End If
                    Catch ex As Exception
                        Return Nothing
                    End Try
                Case CType(12, Act.Framework.Database.FieldDataType)
                    Try
                        Dim aDate As Date = CDate(value)
                        If aDate.Day = 1 And aDate.Month = 1 And aDate.Year = 1900 Or aDate.Year > 2200 Then
                            Return Nothing
                        Else
                            Return CDate(value)
                        End If
                    Catch ex As Exception
                        Return Nothing
                    End Try
                Case CType(9, Act.Framework.Database.FieldDataType)
                    Return CDec(value)
                ' Types 16, 2, 3, 5, 17, 4 and 6, together with any unlisted type in Case Else,
                ' return the string form of value.
                Case CType(16, Act.Framework.Database.FieldDataType)
                    Return Convert.ToString(value)
                Case CType(2, Act.Framework.Database.FieldDataType)
                    Return Convert.ToString(value)
                Case CType(3, Act.Framework.Database.FieldDataType)
                    Return Convert.ToString(value)
                Case CType(5, Act.Framework.Database.FieldDataType)
                    Return Convert.ToString(value)
                Case CType(7, Act.Framework.Database.FieldDataType)
                    Try
                        If DirectCast(field, MutableEntityFieldDescriptor).ColumnName = "Cycle_Status" And DirectCast(field, MutableEntityFieldDescriptor).TableName = "Cycle_Status" Then
                            If Convert.ToString(value).Equals("") Then
                                Return CType(0, OpportunityStatus)
                            ElseIf Convert.ToString(value).Equals("") Then
                                Return CType(1, OpportunityStatus)
                            ElseIf Convert.ToString(value).Equals("") Then
                                Return CType(2, OpportunityStatus)
                            ElseIf Convert.ToString(value).Equals("") Then
                                Return CType(3, OpportunityStatus)
                            End If
                        Else
                            ' If CStr throws here, the Catch repeats the same CStr call. That call
                            ' throws again and reaches the outer Catch, so the call returns
                            ' Nothing.
                            Return CStr(value)
                        End If
                    Catch ex As Exception
                        Return CStr(value)
                    End Try
                Case CType(17, Act.Framework.Database.FieldDataType)
                    Return Convert.ToString(value)
                Case CType(11, Act.Framework.Database.FieldDataType)
                    ' Type 11 skips both the pre-check's parse probe and the date filter. A value
                    ' that CDate cannot parse throws to the outer Catch and gives Nothing.
                    Return CDate(value)
                Case CType(4, Act.Framework.Database.FieldDataType)
                    Return Convert.ToString(value)
                Case CType(6, Act.Framework.Database.FieldDataType)
                    Return Convert.ToString(value)
                Case CType(0, Act.Framework.Database.FieldDataType)
                    Return Convert.ToBoolean(value)
                Case Else
                    Return Convert.ToString(value)
            End Select
        Catch ex As Exception
            ' This Catch also covers failures outside the inner Try blocks, such as CDec or CDate
            ' throwing in a Case. It also catches a failed late-bound FieldDataType read.
            Return Nothing
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Sets the record manager of entity to the User in manager. Entities are matched by exact full
    ''' type name, so a type not listed is left untouched. manager must be a User, or CType throws.
    ''' The Note and History branches read user.ID and so need manager to be non-null.
    ''' </summary>
    Public Sub AssignRecordManager(ByRef entity As Object, ByVal manager As Object)
        ' Only the exact runtime type name is compared. A subclass of Note or History has a
        ' different FullName and falls through the Select without change.
        Dim entityTypeName As String = entity.GetType().FullName
        ' A Nothing manager gives a Nothing user. The ID reads in the Note and History branches
        ' then throw, and no Catch in this method handles them.
        Dim user As User = CType(manager, User)
        Dim opportunity As Opportunity
        Select Case entityTypeName
            Case ""
                DirectCast(entity, Contact).RecordManager = user
            Case ""
                DirectCast(entity, Company).RecordManager = user
            Case ""
                DirectCast(entity, Group).RecordManager = user
            Case "Act.Framework.Notes.Note"
                ' Note and History take the manager's ID, while the other branches take the User
                ' object itself.
                DirectCast(entity, Note).RecordManagerID = user.ID
            Case "Act.Framework.Histories.History"
                DirectCast(entity, History).RecordManagerID = user.ID
            Case ""
                opportunity = DirectCast(entity, Opportunity)
                Try
                    ' SetRecordManager is tried first, with today's date and the time part dropped
                    ' by Now.Date. If it throws, SetManager is tried instead. If SetManager also
                    ' throws, the failure is ignored and the Sub returns normally.
                    opportunity.SetRecordManager(user, Now.Date)
                Catch ex As Exception
                    Try
                        opportunity.SetManager(user)
                    Catch ex2 As Exception
                    End Try
                End Try
        End Select
    End Sub


End Module
End Namespace
