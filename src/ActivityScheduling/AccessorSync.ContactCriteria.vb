' Turns parallel arrays of contact field names, values, logical and comparison operators and
' parenthesis flags into Act.Framework lookup criteria. FindContacts runs the criteria as a
' contact lookup, and BuildCriteria returns the criteria array. Element i of each array describes
' the i-th criterion, so every array is read by the same index and must be at least as long as
' fieldNames. Each name is resolved to a CriteriaColumn through its contact field descriptor, a
' user-defined column fallback, or the module's CriteriaColumns list, and its value is converted
' for that column. On an error both builders show the input rows and the stage reached in a
' message box and return Nothing. GetCriteriaColumns supplies a filtered set of contact table
' columns.
Imports System.ComponentModel
Imports Act.Framework
Imports Act.Framework.MetaData
Imports Act.Framework.Lookups
Imports Act.UI.Controls

Namespace ActivityScheduling
Partial Friend Module AccessorSync


#Region " Contact List Query "

	''' <summary>
	''' The arguments are late-bound Objects indexed as arrays. Entries in fieldValues and
	''' compareOperators can be overwritten during the build, so the caller's arrays see those
	''' changes. Returns Nothing when a field name is empty, when an AccountID value is not a Guid,
	''' or after an error has been shown.
	''' </summary>
	Public Function FindContacts(ByVal fieldNames As Object, ByVal fieldValues As Object, ByVal logicalOperators As Object, ByVal compareOperators As Object, ByVal openParens As Object, ByVal closeParens As Object, Optional ByVal sortCriteria As Act.Shared.Collections.SortCriteria() = Nothing) As Act.Framework.Contacts.ContactList

		' Stage marker that is updated before each step, so the error message can say where the
		' build stopped.
		Dim progress As String
		Dim foundContacts As Act.Framework.Contacts.ContactList
		Dim column As Act.Framework.Lookups.CriteriaColumn
		' Sized before the Try, with one slot per field name. A slot whose field cannot be
		' resolved stays Nothing and is still passed to the lookup.
		Dim criteriaItems(fieldNames.Length - 1) As Act.Framework.Lookups.Criteria
		Dim criteriaText As String = ""


		Try

			' A lone AccountID criterion skips criteria building and asks for the account's
			' contacts directly.
			If fieldNames.Length = 1 AndAlso Convert.ToString(fieldNames(0)) = "AccountID" Then

				Dim accountId As Guid = Nothing
				Dim isValidId As Boolean = False
				Try
					' A string that is not a Guid throws here and the exception is swallowed.
					' isValidId then stays False, so foundContacts is returned unassigned
					' (Nothing) with no message.
					accountId = New Guid(Convert.ToString(fieldValues(0)))
					isValidId = True
				Catch ex As Exception

				End Try

				If isValidId Then
					foundContacts = _AppRef.Contacts.GetContactsByAccount(Nothing, accountId)
				End If

			Else

				progress = "Building Criteria"

				Dim index As Int32 = 0
				For index = 0 To fieldNames.Length - 1
					progress = String.Concat("Building Criteria:", fieldNames(index))
					column = Nothing

					' An empty name ends the whole query with Nothing, even when earlier criteria
					' were already built.
					If Convert.ToString(fieldNames(index)) = "" Then
						Return Nothing
					End If

					'check for Guid and convert
					If fieldValues(index).GetType Is GetType(Guid) Then
						' The Guid is stored back as a string, so the Convert.ToString, CStr and
						' Mid calls below treat it as text.
						fieldValues(index) = Convert.ToString(fieldValues(index))
					End If

					Dim value As Object

					' Description and names starting with UDV_ skip the descriptor lookup and are
					' matched against CriteriaColumns in the Else branch below.
					If Not Convert.ToString(fieldNames(index)) = "Description" And Mid(Convert.ToString(fieldNames(index)), 1, 4) <> "UDV_" Then

						Dim descriptor As Act.Framework.Contacts.ContactFieldDescriptor
						' The descriptor is kept for the type checks below. When it is Nothing,
						' the column comes from the user-defined fallback instead.
						descriptor = _AppRef.Contacts.GetContactFieldDescriptor(Convert.ToString(fieldNames(index)), False, True)
						If Not descriptor Is Nothing Then
							column = _AppRef.Lookups.GetContactUDCriteriaColumn(descriptor)
						End If

						' Fallback: derive a table and a field name from the given name and
						' request that user-defined criteria column directly.
						If column Is Nothing Then
							Dim udcFieldName As String
							Dim udcFieldTable As String
							udcFieldName = Convert.ToString(ToUDCFieldName(fieldNames(index), False))
							udcFieldTable = Convert.ToString(ToUDCFieldTable(fieldNames(index), False))
							progress = Convert.ToString("Creating Criteria Manually:" & fieldNames(index) & ">>User Defined:" & udcFieldName & "." & udcFieldTable)
							column = _AppRef.Lookups.GetContactUDCriteriaColumn(udcFieldTable, udcFieldName, True)
						End If

						progress = Convert.ToString("Creating Contact Criteria:" & fieldNames(index))

						' For operator codes 100 and 101 the supplied value is ignored and
						' ValueEnum.Empty is used.
						If compareOperators(index) = 100 Or compareOperators(index) = 101 Then
							value = ValueEnum.Empty
						Else
							' A blank value is also sent as ValueEnum.Empty. This branch only runs
							' when the operator is neither 100 nor 101, so the operator is
							' rewritten to 101 in the caller's array. For example, operator 5 with
							' value "" becomes operator 101 with Empty.
							If fieldValues(index).ToString = "" Then
								value = ValueEnum.Empty
								If Not compareOperators(index) = 100 Then
									compareOperators(index) = 101
								End If
							Else
								If Not descriptor Is Nothing Then

									' Boolean fields become ValueEnum.True or ValueEnum.False
									' through CBool. So True, "True" or a non-zero number all give
									' ValueEnum.True.
									If descriptor.FieldDataType = Act.Framework.Database.FieldDataType.Boolean Then
										If CBool(fieldValues(index)) Then
											value = ValueEnum.True
										Else
											value = ValueEnum.False
										End If
										' Writes the enum back into the caller's array, so any
										' criteria text built later shows the converted value. A
										' failure to store it is ignored.
										Try
											fieldValues(index) = value
										Catch ex As Exception

										End Try
									ElseIf descriptor.FieldDataType = Act.Framework.Database.FieldDataType.DecimalNumber Or descriptor.FieldDataType = Act.Framework.Database.FieldDataType.DoubleNumber Then
										' Decimal and double fields: dates become their string
										' form. Strings and other values are cut to the column's
										' field length when that length is positive, so
										' "123456.78" with length 6 gives "123456".
										If TypeOf fieldValues(index) Is Date Or TypeOf fieldValues(index) Is DateTime Then
											'For Dates
											value = CType(fieldValues(index), Date).ToString
										ElseIf TypeOf fieldValues(index) Is String Then
											If column.FieldDescriptor.Length > 0 Then
												value = Mid(CStr(fieldValues(index)), 1, column.FieldDescriptor.Length)
											Else
												value = CStr(fieldValues(index))
											End If
										Else
											If column.FieldDescriptor.Length > 0 Then
												value = Mid(CStr(fieldValues(index)), 1, column.FieldDescriptor.Length)
											Else
												value = Convert.ToString(fieldValues(index))
											End If
										End If
									Else
										' Every other descriptor type passes the value as its
										' string form, without truncation.
										value = Convert.ToString(fieldValues(index))
									End If
								Else
									' Without a descriptor the column came from the user-defined
									' fallback. A non-empty value is marked "Invalid" so no
									' criterion is built, while operator 100/101 or a blank value
									' still builds one with ValueEnum.Empty.
									value = "Invalid"
								End If
							End If
						End If
					Else

						' The first column whose heading or column name equals the field name is
						' used. With no match, column stays Nothing and the criterion is dropped.
						For Each candidate As Act.Framework.Lookups.CriteriaColumn In CriteriaColumns
							If candidate.CriteriaColumnHeading = Convert.ToString(fieldNames(index)) Or candidate.ColumnName = Convert.ToString(fieldNames(index)) Then
								column = candidate
								Exit For
							End If
						Next
						value = Convert.ToString(fieldValues(index))

					End If

					' A skipped criterion leaves a Nothing slot rather than shrinking the array,
					' so indexes still line up with the input arrays.
					If Not column Is Nothing AndAlso Not Convert.ToString(value) = "Invalid" Then
						criteriaItems(index) = New Act.Framework.Lookups.Criteria(CType(logicalOperators(index), Act.Framework.Lookups.LogicalOperator), _
						CBool(openParens(index)), CBool(closeParens(index)), _
						column, _
						CType(compareOperators(index), OperatorEnum), _
						value)
					End If
				Next

				' The last criterion gets no trailing logical operator. If that slot is Nothing or
				' the array is empty, the resulting exception is ignored.
				Try
					Criteria_SetLogicAtLine(criteriaItems(criteriaItems.Length - 1), LogicalOperator.None)
				Catch ex As Exception

				End Try

				progress = "BuildLookup"

				Dim contactLookup As Act.Framework.Lookups.ContactLookup
				' The whole array, Nothing slots included, is handed to the lookup.
				contactLookup = _AppRef.Lookups.GetContactLookup(criteriaItems, True, True)


				progress = "Returning Contact List"
				If Not sortCriteria Is Nothing Then
					foundContacts = Contacts_GetContacts(contactLookup, sortCriteria)
				Else
					foundContacts = Contacts_GetContacts(contactLookup, Nothing)
				End If

				For index = 0 To criteriaItems.Length - 1
					criteriaText &= "" _
					& "<Criteria id=""" & index & """ logic=""" & logicalOperators(index).ToString() & """ cp1=""" & CStr(openParens(index)) & """ cp2=""" & CStr(closeParens(index)) & """> " _
						& "<ContactField Name=""" & fieldNames(index) & """>" _
						& "<Operator name=""" & compareOperators(index).ToString() & """>" _
						& fieldValues(index) _
						& "</Operator>" _
					& "</ContactField>" _
					& "</Criteria>" & ControlChars.CrLf
				Next

			End If

			Return foundContacts

		Catch ex As Exception
			'not really ignoring this exception. We just want to build the criteria line string
			'obviously there has been an error...
			Dim index As Int32 = 0
			' Renders each input row (not the built criteria) as an XML-like line for the message.
			' Each line holds the index, logic, parenthesis flags, field name, operator and value.
			For index = 0 To criteriaItems.Length - 1
				criteriaText &= "" _
				& "<Criteria id=""" & index & """ logic=""" & logicalOperators(index).ToString() & """ cp1=""" & CStr(openParens(index)) & """ cp2=""" & CStr(closeParens(index)) & """> " _
					& "<ContactField Name=""" & fieldNames(index) & """>" _
					& "<Operator name=""" & compareOperators(index).ToString() & """>" _
					& fieldValues(index) _
					& "</Operator>" _
				& "</ContactField>" _
				& "</Criteria>" & ControlChars.CrLf
			Next

			' If the message box itself fails, the original exception is rethrown instead of
			' returning Nothing.
			Try
				MsgBox("" _
					& "The following error was encountered while building the query:" _
					& ex.ToString() & ControlChars.CrLf & ControlChars.CrLf _
					& "The error occured at Point in code marked:" & progress & ControlChars.CrLf _
					& "This information can be useful to ACT! support directly or indirectly..." & ControlChars.CrLf & ControlChars.CrLf _
					& "The Criteria Fields were:" & criteriaText & ControlChars.CrLf _
					& "The Number of Criteria Fields were:" & criteriaItems.Length & ControlChars.CrLf _
					& Convert.ToString(ex), MsgBoxStyle.OkOnly)
			Catch ex1 As Exception
				'just respins the Exception.....
				'the error has already been addressed.....
				Throw ex
			End Try
			' Once the message has been shown, the caller receives only Nothing, not the
			' exception.
			Return Nothing
		End Try

	End Function

	''' <summary>
	''' Uses the same field resolution and value conversion as FindContacts, but without the
	''' AccountID shortcut, the Guid-to-string step or running the lookup. Returns the criteria
	''' array, which may contain Nothing slots.
	''' </summary>
	Public Function BuildCriteria(ByVal fieldNames As Object, ByVal fieldValues As Object, ByVal logicalOperators As Object, ByVal compareOperators As Object, ByVal openParens As Object, ByVal closeParens As Object, Optional ByVal sortCriteria As Act.Shared.Collections.SortCriteria() = Nothing) As Act.Framework.Lookups.Criteria()

		Dim progress As String
		Dim column As Act.Framework.Lookups.CriteriaColumn
		Dim criteriaItems(fieldNames.Length - 1) As Act.Framework.Lookups.Criteria
		Dim criteriaText As String = ""

		Try

			progress = "Building Criteria"

			Dim index As Int32 = 0
			For index = 0 To fieldNames.Length - 1
				progress = "Building Criteria:" & fieldNames(index)
				column = Nothing

				If Convert.ToString(fieldNames(index)) = "" Then
					Return Nothing
				End If

				Dim value As Object

				' Description and UDV_ names are matched against CriteriaColumns in the Else
				' branch; all other names go through the descriptor lookup and its user-defined
				' fallback.
				If Not Convert.ToString(fieldNames(index)) = "Description" And Mid(Convert.ToString(fieldNames(index)), 1, 4) <> "UDV_" Then

					Dim descriptor As Act.Framework.Contacts.ContactFieldDescriptor
					descriptor = _AppRef.Contacts.GetContactFieldDescriptor(Convert.ToString(fieldNames(index)), False, True)
					If Not descriptor Is Nothing Then
						column = _AppRef.Lookups.GetContactUDCriteriaColumn(descriptor)
					End If

					If column Is Nothing Then
						Dim udcFieldName As String
						Dim udcFieldTable As String
						udcFieldName = Convert.ToString(ToUDCFieldName(fieldNames(index), False))
						udcFieldTable = Convert.ToString(ToUDCFieldTable(fieldNames(index), False))
						progress = Convert.ToString("Creating Criteria Manually:" & fieldNames(index) & ">>User Defined:" & udcFieldName & "." & udcFieldTable)
						column = _AppRef.Lookups.GetContactUDCriteriaColumn(udcFieldTable, udcFieldName, True)
					End If

					progress = Convert.ToString("Creating Contact Criteria:" & fieldNames(index))

					' Operator codes 100 and 101 ignore the supplied value. A blank value
					' otherwise becomes ValueEnum.Empty with the caller's operator rewritten to
					' 101.
					If compareOperators(index) = 100 Or compareOperators(index) = 101 Then
						value = ValueEnum.Empty
					Else
						If fieldValues(index).ToString = "" Then
							value = ValueEnum.Empty
							If Not compareOperators(index) = 100 Then
								compareOperators(index) = 101
							End If
						Else
							If Not descriptor Is Nothing Then
								If descriptor.FieldDataType = Act.Framework.Database.FieldDataType.Boolean Then
									If CBool(fieldValues(index)) Then
										value = ValueEnum.True
									Else
										value = ValueEnum.False
									End If
									Try
										fieldValues(index) = value
									Catch ex As Exception

									End Try
								Else
									' Unlike FindContacts, the date and truncation handling
									' applies to every non-Boolean descriptor type, not only
									' decimal and double fields. For example, a 10-character field
									' given "ABCDEFGHIJKL" receives "ABCDEFGHIJ".
									If TypeOf fieldValues(index) Is Date Or TypeOf fieldValues(index) Is DateTime Then
										'For Dates
										value = CType(fieldValues(index), Date).ToString
									ElseIf TypeOf fieldValues(index) Is String Then
										If column.FieldDescriptor.Length > 0 Then
											value = Mid(CStr(fieldValues(index)), 1, column.FieldDescriptor.Length)
										Else
											value = CStr(fieldValues(index))
										End If
									Else
										If column.FieldDescriptor.Length > 0 Then
											value = Mid(CStr(fieldValues(index)), 1, column.FieldDescriptor.Length)
										Else
											value = Convert.ToString(fieldValues(index))
										End If
									End If
								End If
							Else
								' No descriptor and a non-empty value: the criterion is skipped
								' and its slot stays Nothing.
								value = "Invalid"
							End If
						End If
					End If
				Else

					For Each candidate As Act.Framework.Lookups.CriteriaColumn In CriteriaColumns
						If candidate.CriteriaColumnHeading = Convert.ToString(fieldNames(index)) Or candidate.ColumnName = Convert.ToString(fieldNames(index)) Then
							column = candidate
							Exit For
						End If
					Next
					value = Convert.ToString(fieldValues(index))

				End If

				' As in FindContacts, a criterion is built only when a column was found and the
				' value is not "Invalid". Otherwise its slot stays Nothing.
				If Not column Is Nothing AndAlso Not Convert.ToString(value) = "Invalid" Then
					criteriaItems(index) = New Act.Framework.Lookups.Criteria(CType(logicalOperators(index), Act.Framework.Lookups.LogicalOperator), _
					CBool(openParens(index)), CBool(closeParens(index)), _
					column, _
					CType(compareOperators(index), OperatorEnum), _
					value)
				End If
			Next

			Try
				' As in FindContacts, the last criterion's logical operator is set to None, and a
				' failure here is ignored.
				Criteria_SetLogicAtLine(criteriaItems(criteriaItems.Length - 1), LogicalOperator.None)
			Catch ex As Exception

			End Try

			' The caller receives the array with any Nothing slots in place.
			Return criteriaItems

		Catch ex As Exception
			'not really ignoring this exception. We just want to build the criteria line string
			'obviously there has been an error...
			Dim index As Int32 = 0
			For index = 0 To criteriaItems.Length - 1
				criteriaText &= "" _
					& "<Criteria id=""" & index & """ logic=""" & logicalOperators(index).ToString() & """ cp1=""" & CStr(openParens(index)) & """ cp2=""" & CStr(closeParens(index)) & """> " _
						& "<ContactField Name=""" & fieldNames(index) & """>" _
						& "<Operator name=""" & compareOperators(index).ToString() & """>" _
						& fieldValues(index) _
						& "</Operator>" _
					& "</ContactField>" _
					& "</Criteria>" & ControlChars.CrLf
			Next

			Try
				MsgBox("" _
					& "The following error was encountered while building the query:" _
					& ex.ToString() & ControlChars.CrLf & ControlChars.CrLf _
					& "The error occured at Point in code marked:" & progress & ControlChars.CrLf _
					& "This information can be useful to ACT! support directly or indirectly..." & ControlChars.CrLf & ControlChars.CrLf _
					& "The Criteria Fields were:" & criteriaText & ControlChars.CrLf _
					& "The Number of Criteria Fields were:" & criteriaItems.Length & ControlChars.CrLf _
					& Convert.ToString(ex), MsgBoxStyle.OkOnly)
			Catch ex1 As Exception
				'just respins the Exception.....
				'the error has already been addressed.....
				Throw ex
			End Try

			' After the message has been shown, the caller receives only Nothing.
			Return Nothing
		End Try

	End Function

#End Region

#Region " Contact List Query Helper Function "



#Region " Build Available Fields List "

	''' <summary>
	''' Returns the contact table's criteria columns whose heading is "Account Name" or "Email", in
	''' the order the lookup service lists them. The result is empty when neither heading exists.
	''' </summary>
	Public Function GetCriteriaColumns() As Act.Framework.Lookups.CriteriaColumn()

		Dim entityInfo As Entity
		Dim columns As Act.Framework.Lookups.CriteriaColumn()

		' CSTR_ContactTable selects the entity whose criteria columns are read.
		entityInfo = _AppRef.MetaData.GetEntityInfo(CSTR_ContactTable)
		'contact table
		columns = _AppRef.Lookups.GetCriteriaColumns(entityInfo)

		Dim selectedColumns As List(Of Act.Framework.Lookups.CriteriaColumn)

		selectedColumns = New List(Of Act.Framework.Lookups.CriteriaColumn)

		Dim lastIndex As Int32 = columns.Length - 1
		Dim index As Int32 = 0

		For index = 0 To lastIndex
			' Any column with another heading is skipped, so at most the two named headings
			' survive, plus any duplicates of them.
			If Not (columns(index).CriteriaColumnHeading = "Account Name" Or columns(index).CriteriaColumnHeading = "Email") Then
				Continue For
			End If
			selectedColumns.Add(columns(index))
		Next
		Return selectedColumns.ToArray()

	End Function
#End Region

#End Region


End Module
End Namespace
