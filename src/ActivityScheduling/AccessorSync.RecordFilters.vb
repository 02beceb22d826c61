' Turns caller-supplied search conditions into Criteria arrays, runs them through the company and
' contact lookups on ADM.Lookups, and returns the matching lists, or Nothing when the search
' fails. FilterCompanies reads several parallel arrays that share one index per condition: field
' names and values as Object(), and logical operators, group starts, group ends and compare
' operators as Byte(). Through the build it keeps the current step in msgString so its error
' dialog can report where it stopped. FilterContacts builds a single condition and converts the
' value to suit the field's type first.
#Region "Imports"

Imports System.ComponentModel

Imports Act.Framework.Companies
Imports Act.Framework.Contacts
Imports Act.Framework.Database
Imports Act.Framework.Lookups
Imports Act.Shared.Collections

#End Region

Namespace ActivityScheduling
  Partial Module AccessorSync

#Region "Company Relations"

#Region "FilterCompanies - Returns all Companies that meet the criteria specified."
    ''' <summary>
    ''' Returns all Companies that meet the criteria specified.
    ''' </summary>
    ''' <param name="fields">The name of the Company field associated with the criteria.</param>
    ''' <param name="values">The value for the criteria.</param>
    ''' <param name="LogicalOperators">The logical operator for the criteria.</param>
    ''' <param name="CompOp">The comparative operator for the criteria.</param>
    ''' <param name="GroupStarts">The start group for the criteria.</param>
    ''' <param name="GroupEnds">The end group for the criteria.</param>
    ''' <param name="sortCriteria">Sort Criteria</param>
    ''' <returns>A list of Companies.</returns>
    Public Function FilterCompanies(ByVal fields As Object, ByVal values As Object, ByVal LogicalOperators As Object, _
                                    ByVal CompOp As Object, ByVal GroupStarts As Object, ByVal GroupEnds As Object, Optional ByVal sortCriteria As SortCriteria() = Nothing) As CompanyList

      Dim msgString As String
      Dim crit As Criteria()
      Dim sMsg As String

      msgString = "Preparing the company search"
      ' fields must be an Array. Every other parallel array needs at least as many items, or the
      ' indexing below throws. This line runs outside the Try, so a failure here reaches the
      ' caller instead of the dialog.
      ReDim crit(DirectCast(fields, Array).Length - 1)
      sMsg = ""

      Try
        msgString = "Building the company criteria"

        For i As Integer = 0 To DirectCast(fields, Array).Length - 1

          msgString = "Reading field " & DirectCast(fields, Object())(i)

          ' An empty field name at any position ends the whole search with Nothing, even when
          ' earlier conditions were already built.
          If CStr(DirectCast(fields, Object())(i)) = "" Then
            Return Nothing
          End If

          'We need to determine what Criteriacolumn to pass to the criteria, So first 
          'examine the fextures
          Dim critCol As CriteriaColumn = Nothing

          ' The table and column lookup is tried first. Any exception is swallowed and leaves
          ' critCol as Nothing, which sends the code to the descriptor-based lookup below.
          Try
            Dim columnName As String
            columnName = GetFieldColumnName(DirectCast(fields, Object())(i), "Company", False, False, False)
            Dim tableName As String
            tableName = GetFieldTableName(DirectCast(fields, Object())(i), "Company", False, False, False)
            msgString = "Looking up criteria column " & tableName & "." & columnName & " (" & CStr(DirectCast(fields, Object())(i)) & ")"
            critCol = ADM.Lookups.GetCriteriaColumn(tableName, columnName, True)
          Catch ex As Exception
          End Try


          If critCol Is Nothing Then
            critCol = ADM.Lookups.GetCriteriaColumn(CType(GetFieldDescriptor(DirectCast(fields, Object())(i), "Company", False, True), CompanyFieldDescriptor))

          End If
          msgString = "Adding criteria (item " & CStr(i) & ")"


          Dim tmpValues As Object
          ' Operator codes 100 and 101, or an empty value, give a Null value. An empty value with
          ' any other operator has its code changed to 101. Because the Byte() is the caller's own
          ' array, that change is visible to the caller afterwards. For example, operator 0 with
          ' value "" becomes 101 with ValueEnum.Null.
          If DirectCast(CompOp, Byte())(i) = 100 _
            Or DirectCast(CompOp, Byte())(i) = 101 _
            Or CStr(DirectCast(values, Object())(i)) = "" Then
            tmpValues = ValueEnum.Null
            If DirectCast(CompOp, Byte())(i) <> 100 And DirectCast(CompOp, Byte())(i) <> 101 Then
              DirectCast(CompOp, Byte())(i) = 101
            End If
          Else
            tmpValues = DirectCast(values, Object())(i)
          End If

          Dim index As Integer = -1

          ' index stays -1 unless PrimaryIndex is positive. If reading it throws, for example
          ' because critCol is Nothing, the exception is ignored and the value is used whole.
          Try
            If critCol.Sources.PrimaryIndex > 0 Then
              index = critCol.Sources.PrimaryIndex
            End If
          Catch ex As Exception
          End Try

          ' With a positive PrimaryIndex, a value other than Null is cut to its first index
          ' characters. For example, an index of 3 turns "Smithson" into "Smi".
          If index > -1 And Not TypeOf tmpValues Is ValueEnum Then
            crit(i) = New Criteria(CType(DirectCast(LogicalOperators, Byte())(i), LogicalOperator), DirectCast(GroupStarts, Byte())(i), DirectCast(GroupEnds, Byte())(i), critCol, CType(DirectCast(CompOp, Byte())(i), OperatorEnum), Mid(CStr(tmpValues), 1, index))
          Else
            crit(i) = New Criteria(CType(DirectCast(LogicalOperators, Byte())(i), LogicalOperator), DirectCast(GroupStarts, Byte())(i), DirectCast(GroupEnds, Byte())(i), critCol, CType(DirectCast(CompOp, Byte())(i), OperatorEnum), tmpValues)
          End If
        Next

        ' The lookup runs only once every condition has been built, with all of them in a single
        ' call.
        msgString = "Getting companies from The Network"
        Dim theData As CompanyLookup = ADM.Lookups.LookupCompaniesReplace(crit)

        msgString = "Sorting data"
        If sortCriteria IsNot Nothing Then
          Return theData.GetCompanies(sortCriteria)
        Else
          ' With no sort given, results are sorted ascending on the Company field.
          Dim defaultSort As SortCriteria() = New SortCriteria() {New SortCriteria(CType(GetFieldDescriptor("Company", "Company", False, False), PropertyDescriptor), ListSortDirection.Ascending)}
          Return theData.GetCompanies(defaultSort)
        End If

      Catch ex As Exception
        ' The loop builds one summary line per condition from the raw inputs rather than from
        ' crit, so conditions that were never built still appear. crit.Length equals the number of
        ' fields.
        For index As Integer = 0 To crit.Length - 1
          Dim ValToSearch As String
          If Convert.ToString(DirectCast(values, Object())(index)) = "" Then
            ValToSearch = "(empty)"
          Else
            ValToSearch = Convert.ToString(DirectCast(values, Object())(index))
          End If
          sMsg = sMsg & "Item " & CStr(index) & " of the critseria. Got it = " & CType(DirectCast(LogicalOperators, Byte())(index), LogicalOperator).ToString() & ", " & CStr(DirectCast(GroupStarts, Byte())(index)) & ", " & CStr(DirectCast(GroupEnds, Byte())(index)) & ", " & CStr(DirectCast(fields, Object())(index)) & ", " & CType(DirectCast(CompOp, Byte())(index), OperatorEnum).ToString() & ", " & ValToSearch & ")" & vbCrLf
        Next
        ' The dialog shows the error description, the last recorded step and every condition
        ' before the function returns Nothing.
        MsgBox("The Company details can't be added." & vbCrLf & "There seems to be a communications problem. Please close down Memory Plus and check if The Network is running OK." & vbCrLf & "Contact support if this error continues." & vbCrLf & "Error details: " & Err.Description & vbCrLf & "Last step: " & msgString & vbCrLf & sMsg & vbCrLf & "Number of criteria: " & CStr(crit.Length) & ".", MsgBoxStyle.OkOnly, Nothing)
        Return Nothing
      End Try

    End Function

#End Region

#End Region

#Region "Contact Relations"

#Region "FilterContacts - Returns all Contacts that meet the criteria specified."
    ''' <summary>
    ''' Returns all Contacts that meet the criteria specified.
    ''' </summary>
    ''' <param name="field">The name of the Contact field associated with the criteria.</param>
    ''' <param name="value">The value for the criteria.</param>
    ''' <param name="compOp">The comparative operator for the criteria.</param>
    ''' <returns>A list of Contacts.</returns>
    Public Function FilterContacts(ByVal field As Object, ByVal value As Object, Optional ByVal compOp As OperatorEnum = OperatorEnum.Equals) As ContactList
      Try
        ' The field is first looked up as a column of TBL_CONTACT, then through its field
        ' descriptor if that finds nothing.
        Dim critCol As CriteriaColumn = ADM.Lookups.GetCriteriaColumn("TBL_CONTACT", field, False)
        Dim rawValue As Object
        Dim dateVal As Date

        If critCol Is Nothing Then
          critCol = ADM.Lookups.GetCriteriaColumn(GetFieldDescriptor(field, "Contact", False, False))
        End If

        ' Operators 100 and 101 ignore the supplied value and always compare against Null.
        If compOp = 100 Or compOp = 101 Then
          rawValue = ValueEnum.Null
        ElseIf CType(GetFieldDescriptor(field, "Contact", False, False), ContactFieldDescriptor).ACTFieldType = FieldDataType.Boolean Then
          If CBool(value) Then
            rawValue = ValueEnum.True
          Else
            rawValue = ValueEnum.False
          End If
          value = rawValue
        ElseIf TypeOf value Is Date Then
          dateVal = CDate(value)
          ' Dates are passed as text in year-month-day form, so 5 March 2024 becomes "2024-03-05".
          rawValue = dateVal.ToString("yyyy-MM-dd")
        ElseIf TypeOf value Is String Then
          rawValue = value
        Else
          ' A value of Nothing reaches this line and throws. The Catch swallows it, so the
          ' function returns Nothing.
          rawValue = value.ToString()
        End If

        ' The single condition uses And with no grouping, both group bytes being 0.
        Dim crit As Criteria() = {New Criteria(LogicalOperator.And, CType(0, Byte), CType(0, Byte), critCol, compOp, rawValue)}
        Return ADM.Lookups.LookupContactsReplace(crit, True, True).GetContacts(Nothing)
      Catch ex As Exception
      End Try
      ' Reached only after an exception. The caller gets Nothing and sees no message.
      Return Nothing
    End Function

#End Region

#End Region

  End Module
End Namespace
