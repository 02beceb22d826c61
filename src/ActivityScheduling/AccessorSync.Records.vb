Namespace ActivityScheduling
    Partial Friend Module AccessorSync

        ''' <summary>The contact table, whose entity GetCriteriaColumns reads.</summary>
        Public Const CSTR_ContactTable As String = "TBL_CONTACT"

        ''' <summary>
        ''' Every criteria column of the contact table (GetCriteriaColumns keeps only two of them).
        ''' FindContacts and BuildCriteria pick "Description" and "UDV_" columns from here.
        ''' </summary>
        Public ReadOnly Property CriteriaColumns As Act.Framework.Lookups.CriteriaColumn()
            Get
                Return _AppRef.Lookups.GetCriteriaColumns(_AppRef.MetaData.GetEntityInfo(CSTR_ContactTable))
            End Get
        End Property

        ' ---------------- AccessorSync.OpportunitiesAndCompanies ----------------
        Public Function GetStages(ByVal process As Object) As Object
            Return DirectCast(process, Act.Framework.Opportunities.OpportunityProcess).GetStages()
        End Function
        Public Function GetProcesses(ByVal opportunityManager As Object) As Object
            Return DirectCast(opportunityManager, Act.Framework.OpportunityManager).GetProcesses()
        End Function
        Public Function GetOpportunityManager(ByVal framework As Object) As Object
            Return DirectCast(framework, Act.Framework.ActFramework).Opportunities
        End Function
        ''' <summary>The saved opportunities; their list's AddNew makes a new one.</summary>
        Public Function GetOpportunities(ByVal framework As Object) As Object
            Return DirectCast(framework, Act.Framework.ActFramework).Opportunities.GetOpportunities(Nothing)
        End Function
        Public Sub SetCompany(ByVal opportunity As Object, ByVal company As Object)
            DirectCast(opportunity, Act.Framework.Opportunities.Opportunity).CompanyID = DirectCast(company, Act.Framework.Companies.Company).ID
        End Sub
        Public Sub SetProbabilityLocked(ByVal opportunity As Object, ByVal locked As Boolean)
            DirectCast(opportunity, Act.Framework.Opportunities.Opportunity).ProbabilityLocked = locked
        End Sub
        ''' <summary>The same lookup as FindUser.</summary>
        Public Function GetUser(ByVal userManager As Object, ByVal userName As Object) As Object
            Return FindUser(userManager, userName)
        End Function
        ''' <summary>Saves the record. The security flag is not used.</summary>
        Public Sub Save(ByVal entity As Object, ByVal security As Object)
            DirectCast(entity, Act.Framework.MutableEntities.MutableEntity).Update()
        End Sub
        ''' <summary>Whether a save checks the user's access rights: always.</summary>
        Public Function CheckSecurity() As Object
            Return True
        End Function
        Public Function GetProperty(ByVal entity As Object, ByVal fieldName As Object, ByVal silent As Boolean, ByVal skipKeyCheck As Boolean, ByVal asText As Boolean) As Object
            Return ResolveFieldValue(entity, fieldName, silent, skipKeyCheck, asText)
        End Function
        Public Sub CommitChanges(ByVal entity As Object)
            DirectCast(entity, Act.Framework.MutableEntities.MutableEntity).Update()
        End Sub
        ''' <summary>GetFieldDescriptorByFieldName with the entity first.</summary>
        Public Function RelationshipFieldDescriptor(ByVal entityName As Object, ByVal fieldName As Object, ByVal byDisplayName As Boolean, ByVal ignoreCase As Boolean) As Object
            Return GetFieldDescriptorByFieldName(fieldName, entityName, byDisplayName, ignoreCase)
        End Function
        Public Function RelationshipColumn(ByVal companyManager As Object, ByVal descriptor As Object) As Object
            Return DirectCast(companyManager, Act.Framework.LookupManager).GetCriteriaColumn(descriptor)
        End Function
        ''' <summary>The manager that finds companies: the framework's lookups.</summary>
        Public Function GetCompanyManager(ByVal framework As Object) As Object
            Return DirectCast(framework, Act.Framework.ActFramework).Lookups
        End Function
        Public Function GetCompanyList(ByVal lookup As Object, ByVal sort As Object) As Object
            Return DirectCast(lookup, Act.Framework.Lookups.CompanyLookup).GetCompanies(DirectCast(sort, Act.Shared.Collections.SortCriteria()))
        End Function
        Public Function LookupCompanies(ByVal companyManager As Object, ByVal criteria As Object) As Object
            Return DirectCast(companyManager, Act.Framework.LookupManager).LookupCompaniesReplace(DirectCast(criteria, Act.Framework.Lookups.Criteria()))
        End Function

        ' ---------------- AccessorSync.RecordFilters, ContactCriteria and RecordQueries ----------------
        ''' <summary>The column name of the entity's field; throws when there is no such field.</summary>
        Public Function GetFieldColumnName(ByVal fieldName As Object, ByVal entityName As Object, ByVal byDisplayName As Boolean, ByVal ignoreCase As Boolean, ByVal flag3 As Boolean) As Object
            Return DirectCast(GetFieldDescriptor(fieldName, entityName, byDisplayName, ignoreCase), Act.Framework.MutableEntities.MutableEntityFieldDescriptor).ColumnName
        End Function
        ''' <summary>The table name of the entity's field; throws when there is no such field.</summary>
        Public Function GetFieldTableName(ByVal fieldName As Object, ByVal entityName As Object, ByVal byDisplayName As Boolean, ByVal ignoreCase As Boolean, ByVal flag3 As Boolean) As Object
            Return DirectCast(GetFieldDescriptor(fieldName, entityName, byDisplayName, ignoreCase), Act.Framework.MutableEntities.MutableEntityFieldDescriptor).TableName
        End Function
        Public Function GetFieldDescriptor(ByVal fieldName As Object, ByVal entityName As Object, ByVal byDisplayName As Boolean, ByVal ignoreCase As Boolean) As Object
            Return GetFieldDescriptorByFieldName(fieldName, entityName, byDisplayName, ignoreCase)
        End Function
        ''' <summary>A user-defined contact column is named as the field.</summary>
        Public Function ToUDCFieldName(ByVal fieldName As Object, ByVal flag As Boolean) As Object
            Return Convert.ToString(fieldName)
        End Function
        ''' <summary>User-defined contact columns are in the contact table.</summary>
        Public Function ToUDCFieldTable(ByVal fieldName As Object, ByVal flag As Boolean) As Object
            Return CSTR_ContactTable
        End Function
        Public Sub Criteria_SetLogicAtLine(ByVal criteria As Act.Framework.Lookups.Criteria, ByVal logic As Act.Framework.Lookups.LogicalOperator)
            criteria.LogicalOperator = logic
        End Sub
        Public Function Contacts_GetContacts(ByVal lookup As Act.Framework.Lookups.ContactLookup, ByVal sort As Act.Shared.Collections.SortCriteria()) As Act.Framework.Contacts.ContactList
            Return lookup.GetContacts(sort)
        End Function
        ''' <summary>Shows the value in DeveloperMode only.</summary>
        Public Sub ShowDebug(ByVal label As String, ByVal value As Object)
            If DeveloperMode Then
                MsgBox(label & ": " & Convert.ToString(value), MsgBoxStyle.OkOnly)
            End If
        End Sub
        ''' <summary>The column a "$this.COLUMN" expression names.</summary>
        Public Function EvaluateColumnName(ByVal instanceName As Object, ByVal expression As String, ByVal flag1 As Boolean, ByVal flag2 As Boolean, ByVal flag3 As Boolean) As Object
            Return Mid(expression, InStr(expression, ".") + 1)
        End Function
        ''' <summary>The table of the field whose column a "$this.COLUMN" expression names; "" when no field has that column.</summary>
        Public Function EvaluateTableName(ByVal instanceName As Object, ByVal expression As String, ByVal flag1 As Boolean, ByVal flag2 As Boolean, ByVal flag3 As Boolean) As Object
            Dim columnName As String = CStr(EvaluateColumnName(instanceName, expression, flag1, flag2, flag3))
            For Each field As Act.Framework.Database.FieldDescriptor In CurrentFramework.AllFields()
                If String.Equals(field.ColumnName, columnName, StringComparison.OrdinalIgnoreCase) Then Return field.TableName
            Next
            Return ""
        End Function
        Public Function TruncateValue(ByVal value As Object, ByVal start As Integer, ByVal length As Integer) As Object
            Return Mid(CStr(value), start, length)
        End Function
        ''' <summary>
        ''' The start time text kept apart from the activity's StartDateTime. The host's activities keep
        ''' date and time together in StartDateTime, so there is none.
        ''' </summary>
        Public Function GetStartTimeText(ByVal activity As Object) As Object
            Return ""
        End Function
        ''' <summary>The end time text kept apart from EndDateTime: none, as for GetStartTimeText.</summary>
        Public Function GetEndTimeText(ByVal activity As Object) As Object
            Return ""
        End Function
        Public Function EvaluatePropertiesFromString(ByVal entity As Object, ByVal fieldName As Object, ByVal silent As Boolean, ByVal skipKeyCheck As Boolean, ByVal asText As Boolean) As Object
            Return ResolveFieldValue(entity, fieldName, silent, skipKeyCheck, asText)
        End Function

        ''' <summary>The worker of CollectElements(Object, …): the collected elements as an array.</summary>
        Friend Function CollectElements(ByVal elements As ArrayList, ByVal firstOption As Boolean, ByVal secondOption As Boolean, ByVal thirdOption As Boolean) As Object
            Return elements.ToArray()
        End Function

    End Module
End Namespace
