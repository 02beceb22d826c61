' Builds and runs queries against the framework for groups, activities and opportunities, turning
' loosely typed parallel arrays from callers into the framework's criteria objects. QueryGroups
' turns each index of its parallel arrays into one lookup criterion on a group-name column and
' passes them all to the group lookup. QueryActivities fetches activities in a widened date
' window, narrows them to an exact overlap using time-of-day text, and rewraps them in a sorted
' list. MatchOpportunities loads every opportunity and keeps those whose evaluated fields equal
' the given values. All three read CurrentFramework, and arguments typed as Object must really be
' Object() or Byte() arrays of matching length, or the DirectCasts throw.
#Region " Imports "

Imports System.ComponentModel

Imports Act
Imports Act.[Shared].Collections

#End Region

Namespace ActivityScheduling

    Partial Friend Module AccessorSync

#Region " Act Framework methods "

        ''' <summary>
        ''' Copies each item of an Object() into an ArrayList in index order and passes that list,
        ''' with the three options unchanged, to CollectElements. The DirectCast to Object() throws
        ''' unless elements is an array of a reference type; an empty array yields an empty list.
        ''' </summary>
        Friend Function CollectElements(ByVal elements As Object, ByVal firstOption As Boolean, ByVal secondOption As Boolean, ByVal thirdOption As Boolean) As Object

            Dim elementList As ArrayList
            Dim i As Integer

            elementList = New ArrayList()

            For i = 0 To DirectCast(elements, Array).Length - 1
                elementList.Add(DirectCast(elements, Object())(i))
            Next

            Return CollectElements(elementList, firstOption, secondOption, thirdOption)

        End Function

        '---------------------------------------------------------------------------------------------------------------------------------------------
        ' Groups
        '---------------------------------------------------------------------------------------------------------------------------------------------

        Public Function QueryGroups(ByVal instanceNames As Object, ByVal values As Object, ByVal logicalOperators As Object, _
          ByVal operators As Object, ByVal openParentheses As Object, ByVal closeParentheses As Object, _
          Optional ByVal sortCriteria As SortCriteria() = Nothing) As Framework.Groups.GroupList

            ' instanceNames drives the loop, and values, logicalOperators, operators,
            ' openParentheses and closeParentheses are read at the same index, so each must be at
            ' least as long; all but values must be Byte() arrays. One Criteria is built per
            ' index, in order, so parentheses and logical operators combine exactly as the caller
            ' lays them out. An empty instanceNames gives an empty criteria array.
            Dim groupList As Framework.Groups.GroupList
            Dim groupLookup As Framework.Lookups.GroupLookup
            Dim criteriaColumn As Framework.Lookups.CriteriaColumn
            Dim lookupCriteria() As Framework.Lookups.Criteria
            Dim columnName As String
            Dim tableName As String
            Dim i As Integer
            Dim maxLength As Integer

            'Define lookup criteria:

            ReDim lookupCriteria(DirectCast(instanceNames, Array).Length - 1)

            For i = 0 To DirectCast(instanceNames, Array).Length - 1

                ShowDebug("groupName", DirectCast(instanceNames, Object())(i))

                ' Column and table are both resolved from the same "$this.GROUPNAME" expression
                ' for this instance name, so every criterion targets the group-name column of
                ' whatever table that instance maps to.
                columnName = EvaluateColumnName(DirectCast(instanceNames, Object())(i), _
                                   "$this.GROUPNAME", False, False, False)

                tableName = EvaluateTableName(DirectCast(instanceNames, Object())(i), _
                                   "$this.GROUPNAME", False, False, False)

                criteriaColumn = CurrentFramework.Lookups.GetCriteriaColumn(tableName, columnName, True)

                ' CStr of Nothing is also an empty string, so missing values take the Else branch
                ' below.
                If CStr(DirectCast(values, Object())(i)) <> "" Then

                    maxLength = -1

                    ' Any exception while reading the field length, such as a column without a
                    ' descriptor, is swallowed and leaves maxLength at -1, so the value is used
                    ' untruncated.
                    Try
                        If criteriaColumn.FieldDescriptor.Length > 0 Then
                            maxLength = criteriaColumn.FieldDescriptor.Length
                        End If
                    Catch ex As Exception
                    End Try

                    If maxLength <= -1 Then

                        lookupCriteria(i) = New Framework.Lookups.Criteria( _
                          CType(DirectCast(logicalOperators, Byte())(i), Framework.Lookups.LogicalOperator), _
                          DirectCast(openParentheses, Byte())(i), _
                          DirectCast(closeParentheses, Byte())(i), _
                          criteriaColumn, _
                          CType(DirectCast(operators, Byte())(i), Framework.Lookups.OperatorEnum), _
                          DirectCast(values, Object())(i))

                    Else

                        ' A positive field length sends the value through TruncateValue with a
                        ' start of 1 and that length as the limit.
                        lookupCriteria(i) = New Framework.Lookups.Criteria( _
                          CType(DirectCast(logicalOperators, Byte())(i), Framework.Lookups.LogicalOperator), _
                          DirectCast(openParentheses, Byte())(i), _
                          DirectCast(closeParentheses, Byte())(i), _
                          criteriaColumn, _
                          CType(DirectCast(operators, Byte())(i), Framework.Lookups.OperatorEnum), _
                          TruncateValue(DirectCast(values, Object())(i), 1, maxLength))

                    End If

                Else

                    ' With no value, the caller's operator byte only selects between two cases:
                    ' 100 is kept as the operator, and any other byte is replaced by operator 101.
                    ' Both pair with value enum 100 instead of a literal value.
                    If DirectCast(operators, Byte())(i) = 100 Then

                        lookupCriteria(i) = New Framework.Lookups.Criteria( _
                          CType(DirectCast(logicalOperators, Byte())(i), Framework.Lookups.LogicalOperator), _
                          DirectCast(openParentheses, Byte())(i), _
                          DirectCast(closeParentheses, Byte())(i), _
                          criteriaColumn, _
                          CType(100, Framework.Lookups.OperatorEnum), _
                          CType(100, Framework.Lookups.ValueEnum))

                    Else

                        lookupCriteria(i) = New Framework.Lookups.Criteria( _
                          CType(DirectCast(logicalOperators, Byte())(i), Framework.Lookups.LogicalOperator), _
                          DirectCast(openParentheses, Byte())(i), _
                          DirectCast(closeParentheses, Byte())(i), _
                          criteriaColumn, _
                          CType(101, Framework.Lookups.OperatorEnum), _
                          CType(100, Framework.Lookups.ValueEnum))

                    End If

                End If

            Next

            ' All criteria go to a single lookup; sortCriteria, when given, orders the returned
            ' list.
            groupLookup = CurrentFramework.Lookups.LookupGroups(lookupCriteria)

            If sortCriteria Is Nothing Then
                groupList = groupLookup.GetGroups(Nothing)
            Else
                groupList = groupLookup.GetGroups(sortCriteria)
            End If

            Return groupList

        End Function

        '---------------------------------------------------------------------------------------------------------------------------------------------
        ' Activities
        '---------------------------------------------------------------------------------------------------------------------------------------------

        Public Function QueryActivities(ByVal startDate As DateTime, ByVal endDate As DateTime, _
          Optional ByVal filterFields As Framework.Activities.ActivityField() = Nothing, _
          Optional ByVal filterValues As Object() = Nothing) As Framework.Activities.ActivityList

            Dim result As Framework.Activities.ActivityList
            Dim i As Integer
            Dim activityList As Framework.Activities.ActivityList
            Dim field As Framework.Activities.ActivityField
            Dim activity As Framework.Activities.Activity
            Dim sortDescriptor As Framework.Activities.ActivityFieldDescriptor
            Dim activitySort As Framework.Activities.ActivitySortCriteria
            Dim candidates() As Framework.Activities.Activity
            Dim candidateCount As Integer
            Dim results() As Framework.Activities.Activity
            Dim statusDescriptor As Framework.Activities.ActivityFieldDescriptor
            Dim defaultStatusDescriptor As Framework.Activities.ActivityFieldDescriptor
            Dim startTimeText As String
            Dim endTimeText As String
            Dim activityStart As DateTime
            Dim activityEnd As DateTime
            Dim previousResults() As Framework.Activities.Activity

            ' Any exception below, including a failed cast of filterValues or a failed CDate
            ' parse, is caught and makes the method return Nothing.
            Try

                Dim fieldDescriptors() As Framework.Activities.ActivityFieldDescriptor = Nothing
                Dim filterCriteria() As Framework.Activities.ActivityInFilterCriteria = Nothing

                ' Without filter fields, the only filter is field 40 restricted to the byte values
                ' 0 and 1. The same criterion is appended after the caller's filters when filters
                ' are given.
                If filterFields Is Nothing Then

                    ReDim filterCriteria(0)
                    defaultStatusDescriptor = New Framework.Activities.ActivityFieldDescriptor(CType(40, Framework.Activities.ActivityField))
                    filterCriteria(0) = New Framework.Activities.ActivityInFilterCriteria(defaultStatusDescriptor, New Byte() {0, 1})

                Else

                    ' i is still 0 here, so the For Each fills the descriptors in filterFields
                    ' order.
                    ReDim fieldDescriptors(filterFields.Length - 1)

                    For Each field In filterFields
                        fieldDescriptors(i) = New Framework.Activities.ActivityFieldDescriptor(field)
                        i += 1
                    Next

                    ' ReDim takes an upper bound, so filterCriteria gets one slot more than there
                    ' are fields. With two fields it has slots 0 to 2: the loop fills 0 and 1 from
                    ' filterValues(0) and filterValues(1), which must each be an array, and leaves
                    ' i at 2.
                    ReDim filterCriteria(fieldDescriptors.Length)

                    For i = 0 To filterCriteria.Length - 2
                        filterCriteria(i) = New Framework.Activities.ActivityInFilterCriteria(fieldDescriptors(i), CType(filterValues(i), Array))
                    Next

                    statusDescriptor = New Framework.Activities.ActivityFieldDescriptor(CType(40, Framework.Activities.ActivityField))
                    ' i now indexes the spare last slot, which receives the field-40 criterion.
                    ' With an empty filterFields array the loop does not run and slot 0 gets it.
                    filterCriteria(i) = New Framework.Activities.ActivityInFilterCriteria(statusDescriptor, New Byte() {0, 1})

                End If

                ' Fetched activities come back ascending by field 46, and the same descriptor and
                ' direction are given to the final list.
                sortDescriptor = New Framework.Activities.ActivityFieldDescriptor(CType(46, Framework.Activities.ActivityField))
                activitySort = New Framework.Activities.ActivitySortCriteria(sortDescriptor, ListSortDirection.Ascending)

                ' The fetch window is two days wider on each side than requested; the loop below
                ' then applies the exact boundaries using date and time together.
                activityList = CurrentFramework.Activities.GetActivities(activitySort, filterCriteria, startDate.AddDays(-2), endDate.AddDays(2))

                ' candidates has room for every fetched activity, but only the first
                ' candidateCount slots get filled; the remaining slots stay Nothing and the
                ' compaction loop skips them.
                ReDim candidates(activityList.Count - 1)

                For i = 0 To activityList.Count - 1

                    ' When the start time text is blank, both time texts are dropped, so start and
                    ' end are parsed from the date values alone.
                    If Trim(GetStartTimeText(activityList(i))) <> "" Then
                        startTimeText = GetStartTimeText(activityList(i))
                        endTimeText = GetEndTimeText(activityList(i))
                    Else
                        startTimeText = ""
                        endTimeText = ""
                    End If

                    ' The formatted date text and the time text are joined and parsed with CDate
                    ' under the current culture. Text that fails to parse throws, and the whole
                    ' query returns Nothing.
                    activityStart = CDate(Format(activityList(i).StartDateTime, "") & "" & startTimeText)
                    activityEnd = CDate(Format(activityList(i).EndDateTime, "") & "" & endTimeText)

                    ' Inclusive overlap test: an activity from 09:00 to 10:00 is kept for a range
                    ' starting at 10:00, because 10:00 >= 10:00, but dropped for a range starting
                    ' at 10:01.
                    If activityEnd >= startDate AndAlso activityStart <= endDate Then
                        candidates(candidateCount) = activityList(i)
                        candidateCount += 1
                    End If

                Next

                ' results begins as one empty slot. The first activity fills it, and each later
                ' one grows the array by one, copying the earlier entries, so fetch order is kept.
                ' With no matches, results stays a one-element array holding Nothing.
                ReDim results(0)
                results(0) = Nothing

                If candidates Is Nothing Then Return Nothing

                For Each activity In candidates

                    If activity IsNot Nothing Then

                        If results.Length = 1 And results(0) Is Nothing Then
                            results(0) = activity
                        Else
                            previousResults = results
                            ReDim results(previousResults.Length)

                            For i = 0 To previousResults.Length - 1
                                results(i) = previousResults(i)
                            Next

                            ' After the copy loop, i equals previousResults.Length, which is the
                            ' new last index.
                            results(i) = activity
                        End If

                    End If

                Next

                result = New Framework.Activities.ActivityList(results, sortDescriptor, ListSortDirection.Ascending)

            Catch ex As Exception
                result = Nothing
            End Try

            Return result

        End Function

        '---------------------------------------------------------------------------------------------------------------------------------------------
        ' Opportunities
        '---------------------------------------------------------------------------------------------------------------------------------------------

        Public Function MatchOpportunities(ByVal fieldNames As Object, ByVal fieldValues As Object) As Framework.Opportunities.Opportunity()

            ' Loads every opportunity, since GetOpportunities is called with Nothing, and keeps
            ' those where the property evaluated from fieldNames(i) equals fieldValues(i) at every
            ' index. All pairs must match, and if either argument is Nothing, every opportunity
            ' matches.
            Dim matchList As ArrayList
            Dim opportunityList As Framework.Opportunities.OpportunityList
            Dim opportunity As Framework.Opportunities.Opportunity
            Dim isMatch As Boolean
            Dim i As Integer
            Dim matches() As Framework.Opportunities.Opportunity

            matchList = New ArrayList()

            opportunityList = CurrentFramework.Opportunities.GetOpportunities(Nothing)

            isMatch = True

            For Each opportunity In opportunityList

                ' Reset for each opportunity so that a mismatch on one does not exclude the next.
                ' The inner loop does not stop at the first mismatch, so every field is still
                ' evaluated.
                isMatch = True

                If fieldNames IsNot Nothing And fieldValues IsNot Nothing Then

                    For i = 0 To DirectCast(fieldNames, Array).Length - 1
                        ' The comparison uses VB's late-bound = on Object values, and fieldValues
                        ' needs at least as many entries as fieldNames.
                        If Not EvaluatePropertiesFromString(opportunity, DirectCast(fieldNames, Object())(i), False, False, True) = DirectCast(fieldValues, Object())(i) Then
                            isMatch = False
                        End If
                    Next

                End If

                If isMatch Then
                    matchList.Add(opportunity)
                End If

            Next

            ' Copies the matches into a typed array in match order; with no matches, ReDim to -1
            ' gives an empty array, not Nothing.
            ReDim matches(matchList.Count - 1)

            For i = 0 To matchList.Count - 1
                matches(i) = CType(matchList(i), Framework.Opportunities.Opportunity)
            Next

            Return matches

        End Function

#End Region

    End Module

End Namespace
