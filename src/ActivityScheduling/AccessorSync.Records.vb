Namespace ActivityScheduling
    Partial Friend Module AccessorSync

        Public CriteriaColumns As Act.Framework.Lookups.CriteriaColumn()
        Public CSTR_ContactTable As Object
        ' ---------------- AccessorSync.4.vb (opportunity / company wrappers) ----------------
        Public Function GetStages(ByVal process As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function GetProcesses(ByVal opportunityManager As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function GetOpportunityManager(ByVal framework As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function GetOpportunities(ByVal framework As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Sub SetCompany(ByVal opportunity As Object, ByVal company As Object)
            Throw New NotImplementedException()
        End Sub
        Public Sub SetProbabilityLocked(ByVal opportunity As Object, ByVal locked As Boolean)
            Throw New NotImplementedException()
        End Sub
        Public Function GetUser(ByVal userManager As Object, ByVal userName As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Sub Save(ByVal entity As Object, ByVal security As Object)
            Throw New NotImplementedException()
        End Sub
        Public Function CheckSecurity() As Object
            Throw New NotImplementedException()
        End Function
        Public Function GetProperty(ByVal entity As Object, ByVal fieldName As Object, ByVal flag1 As Boolean, ByVal flag2 As Boolean, ByVal asText As Boolean) As Object
            Throw New NotImplementedException()
        End Function
        Public Sub CommitChanges(ByVal entity As Object)
            Throw New NotImplementedException()
        End Sub
        Public Function RelationshipFieldDescriptor(ByVal source As Object, ByVal fieldName As Object, ByVal flag1 As Boolean, ByVal flag2 As Boolean) As Object
            Throw New NotImplementedException()
        End Function
        Public Function RelationshipColumn(ByVal companyManager As Object, ByVal descriptor As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function GetCompanyManager(ByVal framework As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function GetCompanyList(ByVal lookup As Object, ByVal sort As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function LookupCompanies(ByVal companyManager As Object, ByVal criteria As Object) As Object
            Throw New NotImplementedException()
        End Function

        ' ---------------- AccessorSync.5/6/7.vb (lookups) ----------------
        Public Function GetFieldColumnName(ByVal fieldName As Object, ByVal entityName As Object, ByVal flag1 As Boolean, ByVal flag2 As Boolean, ByVal flag3 As Boolean) As Object
            Throw New NotImplementedException()
        End Function
        Public Function GetFieldTableName(ByVal fieldName As Object, ByVal entityName As Object, ByVal flag1 As Boolean, ByVal flag2 As Boolean, ByVal flag3 As Boolean) As Object
            Throw New NotImplementedException()
        End Function
        Public Function GetFieldDescriptor(ByVal fieldName As Object, ByVal entityName As Object, ByVal flag1 As Boolean, ByVal flag2 As Boolean) As Object
            Throw New NotImplementedException()
        End Function
        Public Function ToUDCFieldName(ByVal fieldName As Object, ByVal flag As Boolean) As Object
            Throw New NotImplementedException()
        End Function
        Public Function ToUDCFieldTable(ByVal fieldName As Object, ByVal flag As Boolean) As Object
            Throw New NotImplementedException()
        End Function
        Public Sub Criteria_SetLogicAtLine(ByVal criteria As Act.Framework.Lookups.Criteria, ByVal logic As Act.Framework.Lookups.LogicalOperator)
            Throw New NotImplementedException()
        End Sub
        Public Function Contacts_GetContacts(ByVal lookup As Act.Framework.Lookups.ContactLookup, ByVal sort As Act.Shared.Collections.SortCriteria()) As Act.Framework.Contacts.ContactList
            Throw New NotImplementedException()
        End Function
        Public Sub ShowDebug(ByVal label As String, ByVal value As Object)
            Throw New NotImplementedException()
        End Sub
        Public Function EvaluateColumnName(ByVal instanceName As Object, ByVal expression As String, ByVal flag1 As Boolean, ByVal flag2 As Boolean, ByVal flag3 As Boolean) As Object
            Throw New NotImplementedException()
        End Function
        Public Function EvaluateTableName(ByVal instanceName As Object, ByVal expression As String, ByVal flag1 As Boolean, ByVal flag2 As Boolean, ByVal flag3 As Boolean) As Object
            Throw New NotImplementedException()
        End Function
        Public Function TruncateValue(ByVal value As Object, ByVal start As Integer, ByVal length As Integer) As Object
            Throw New NotImplementedException()
        End Function
        Public Function GetStartTimeText(ByVal activity As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function GetEndTimeText(ByVal activity As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function EvaluatePropertiesFromString(ByVal entity As Object, ByVal fieldName As Object, ByVal flag1 As Boolean, ByVal flag2 As Boolean, ByVal asText As Boolean) As Object
            Throw New NotImplementedException()
        End Function


    End Module
End Namespace
