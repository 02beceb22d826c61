' Creates opportunities and merges or looks up company records, mostly through late-bound helper
' calls on the default connection. CreateOpportunity resolves a stage by process and stage index,
' then creates an opportunity and sets its company, status, stage, close date, probability lock,
' products, assignee and reference. Each of those steps sits in its own Try, so a failing step is
' skipped silently and the rest still run; the opportunity is then saved and returned.
' PopulateCompany copies non-blank incoming values onto an existing company, gated by emptiness
' and edit dates, then commits once. FindCompany returns the first company whose rating field
' equals a given value.
Imports Act.Framework.Companies
Imports Act.Framework.Lookups
Imports Act.Framework.Opportunities
Imports Act.Framework.Users

Namespace ActivityScheduling
Partial Module AccessorSync

    ''' <summary>
    ''' products and prices are parallel arrays, with prices(i) used for products(i), so prices must
    ''' be at least as long as products whenever products is given. The result can be Nothing if
    ''' AddNew fails, and a returned object may be unsaved because every error is swallowed.
    ''' </summary>
    Public Function CreateOpportunity(owner As Object, targetCompany As Object, opportunityType As Integer, closeDate As Date, probabilityLocked As Boolean, processIndex As Integer, stageIndex As Integer, reference As Double, Optional products() As Act.Framework.Opportunities.Product = Nothing, Optional prices() As Double = Nothing, Optional userName As String = "") As Act.Framework.Opportunities.Opportunity

        Dim newOpportunity As Act.Framework.Opportunities.Opportunity = Nothing

        Dim item As Object

        Dim currentProduct As Act.Framework.Opportunities.Product

        ' get the list of stages
        Dim selectedStage As Act.Framework.Opportunities.Stage = CType(CType(GetStages(CType(GetProcesses(GetOpportunityManager(GetDefaultConnection())), Object())(processIndex)), Object())(stageIndex), Act.Framework.Opportunities.Stage)

        ' create a new opp
        Try
            ' The stage lookup above runs outside any Try, so an out-of-range processIndex or
            ' stageIndex throws out of the method before any opportunity is created.
            newOpportunity = CType(GetOpportunities(GetDefaultConnection()).AddNew, Act.Framework.Opportunities.Opportunity)
        Catch ex As Exception
        End Try

        ' set the company
        Try
            ' If AddNew failed, newOpportunity is Nothing here and each later step fails inside
            ' its own Try instead of stopping the method.
            SetCompany(newOpportunity, targetCompany)
        Catch ex As Exception
        End Try

        ' open
        ' status
        Try
            CObj(newOpportunity).Status = OpportunityStatus.Open
        Catch ex As Exception
        End Try
        ' stage
        Try
            CObj(newOpportunity).Stage = selectedStage
        Catch ex As Exception
        End Try
        ' expected close date
        Try
            CObj(newOpportunity).ExpectedCloseDate = closeDate
        Catch ex As Exception
        End Try

        ' probability
        Try
            SetProbabilityLocked(newOpportunity, probabilityLocked)
        Catch ex As Exception
        End Try
        Try
            CObj(newOpportunity).AddNewChild()
        Catch ex As Exception
        End Try

        ' opportunity items
        ' 'products' array should be a map to the items as well
        Try

            ' When products is Nothing this block does nothing and no fallback runs; when prices
            ' is Nothing but products is not, both this path and the fallback fail, so no items
            ' are added.
            If Not (products Is Nothing) Then
                For i As Integer = 0 To products.Length - 1

                    currentProduct = products(i)

                    CObj(newOpportunity).AddOpportunityProduct(currentProduct, prices(i))

                Next
            End If


        Catch ex As Exception

            ' Fallback taken when AddOpportunityProduct throws for any product; it rebuilds items
            ' for every product from index 0, not only from the one that failed.
            Try

                Dim items As New List(Of Object)

                ' Items come from a child collection fetched by name from the connection's
                ' Details, then are filled from the matching product.
                Dim productItems As Object = GetDefaultConnection().Details.GetChildren(Of OpportunityProduct)("OpportunityItems")

                For j As Integer = 0 To products.Length - 1

                    item = productItems.AddNew
                    item.Name = products(j).Name
                    item.ProductId = products(j).ProductId
                    ' UnitCost takes the price passed in for this product, while Price below keeps
                    ' the product's own price.
                    item.UnitCost = prices(j)
                    item.ConfigurationNamespace = products(j).ConfigurationNamespace
                    item.Price = products(j).Price

                    items.Add(item)

                Next

                ' All built items are handed over in one ParameterEdit call once the loop has
                ' finished.
                CObj(newOpportunity).ParameterEdit(items.ToArray(), Nothing)

            Catch ex2 As Exception
            End Try

        End Try

        ' contact id
        Try
            ' The nested Try means a failed user lookup skips assignment entirely, while a failed
            ' SetAssignedTo is caught on its own.
            Dim assignee = CType(GetUser(GetUserManager(GetDefaultConnection()), userName), User)
            Try
                CObj(newOpportunity).SetAssignedTo(assignee, GetCurrentUser(GetDefaultConnection()))
            Catch ex As Exception
            End Try
        Catch ex As Exception
        End Try

        Try
            CObj(newOpportunity).OpportunityReference = reference
        Catch ex As Exception
        End Try

        Try
            ' Save errors are swallowed, so the caller cannot tell whether the opportunity was
            ' stored.
            Save(newOpportunity, CheckSecurity())
        Catch ex As Exception
        End Try

        Return newOpportunity

    End Function

#Region "Merging Company"

#Region " Sectors "
    Public Function PopulateCompany(target As Object, values As ColumnValues) As Act.Framework.Companies.Company

        ' A blank date is replaced so the CDate calls below do not fail; with 01/01/1900, any
        ' target EditDate after that day makes the target count as newer.
        If values.LastModified = "" Then
            values.LastModified = "01/01/1900"
        End If

        ' Name is not gated on dates. It is replaced whenever it differs from target.ToString.
        If Trim(values.Name) <> "" And target.ToString <> values.Name Then
            ApplyUpdate(target, "Name", values.Name, False, False, False)
        End If

        ' Each standard field is overwritten only when the incoming value is non-blank and either
        ' the target field is empty or LastModified is later than the target's EditDate. For
        ' example, incoming Fax "X" onto an empty target Fax is applied whatever the dates are.
        If Trim(values.Classification) <> "" And (GetProperty(target, "CompanyClassification", False, False, True) = "" Or CDate(values.LastModified) > GetProperty(target, "EditDate", False, False, True)) Then
            ApplyUpdate(target, "CompanyClassification", values.Classification, False, False, False)
        End If

        If Trim(values.Notes) <> "" And (GetProperty(target, "Notes", False, False, True) = "" Or CDate(values.LastModified) > GetProperty(target, "EditDate", False, False, True)) Then
            ApplyUpdate(target, "Notes", values.Notes, False, False, False)
        End If

        If Trim(values.CallStatus) <> "" And (GetProperty(target, "CallStatus", False, False, True) = "" Or CDate(values.LastModified) > GetProperty(target, "EditDate", False, False, True)) Then
            ApplyUpdate(target, "CallStatus", values.CallStatus, False, False, False)
        End If

        If Trim(values.Address) <> "" And (GetProperty(target, "Address", False, False, True) = "" Or CDate(values.LastModified) > GetProperty(target, "EditDate", False, False, True)) Then
            ApplyUpdate(target, "Address", values.Address, False, False, False)
        End If

        If Trim(values.Fax) <> "" And (GetProperty(target, "Fax", False, False, True) = "" Or CDate(values.LastModified) > GetProperty(target, "EditDate", False, False, True)) Then
            ApplyUpdate(target, "Fax", values.Fax, False, False, False)
        End If

        If Trim(values.Website) <> "" And (GetProperty(target, "Website", False, False, True) = "" Or CDate(values.LastModified) > GetProperty(target, "EditDate", False, False, True)) Then
            ApplyUpdate(target, "Website", values.Website, False, False, False)
        End If

        If Trim(values.Email) <> "" And (GetProperty(target, "Email", False, False, True) = "" Or CDate(values.LastModified) > GetProperty(target, "EditDate", False, False, True)) Then
            ApplyUpdate(target, "Email", values.Email, False, False, False)
        End If

        If Trim(values.Phone) <> "" And (GetProperty(target, "TelephoneNumber", False, False, True) = "" Or CDate(values.LastModified) > GetProperty(target, "EditDate", False, False, True)) Then
            ApplyUpdate(target, "TelephoneNumber", values.Phone, False, False, False)
        End If

        ' Custom fields are paired by index, FieldNames(i) with FieldValues(i), and FieldCount
        ' sets how many pairs are read.
        If values.FieldNames IsNot Nothing Then

            For i As Integer = 0 To values.FieldCount() - 1

                If values.LastModified = "" Then
                    If values.FieldValues(i) <> "" And GetProperty(target, values.FieldNames(i), False, False, True) = "" Then
                        ApplyUpdate(target, values.FieldNames(i), values.FieldValues(i), False, False, False)
                    End If
                Else
                    ' Custom fields follow the same rule as the standard fields, comparing against
                    ' the same EditDate.
                    If values.FieldValues(i) <> "" And (GetProperty(target, values.FieldNames(i), False, False, True) = "" Or CDate(values.LastModified) > GetProperty(target, "EditDate", False, False, True)) Then
                        ApplyUpdate(target, values.FieldNames(i), values.FieldValues(i), False, False, False)
                    End If
                End If

            Next

        End If

        ' All updates applied above are committed together in one call.
        CommitChanges(target)

        ' The cast throws if target is not a Company.
        Return CType(target, Act.Framework.Companies.Company)

    End Function
#End Region

#End Region

#Region "Fix Ratings"


    Public Function FindCompany(entityName As Object, ratingValue As Object) As Act.Framework.Companies.Company


        Dim ratingField As Act.Framework.Companies.CompanyFieldDescriptor

        ' The rating descriptor is looked up with the last flag False first, and with it True only
        ' when that first lookup returns Nothing.
        ratingField = CType(RelationshipFieldDescriptor(entityName, "rating", False, False), Act.Framework.Companies.CompanyFieldDescriptor)


        If ratingField Is Nothing Then
            ratingField = CType(RelationshipFieldDescriptor(entityName, "rating", False, True), Act.Framework.Companies.CompanyFieldDescriptor)
        End If


        Dim ratingColumn = CType(RelationshipColumn(GetCompanyManager(GetDefaultConnection()), ratingField), CriteriaColumn)


        ' A single criterion matches companies whose rating column equals ratingValue exactly.
        Dim criteria() As Act.Framework.Lookups.Criteria = _
                New Act.Framework.Lookups.Criteria() _
                    {New Act.Framework.Lookups.Criteria(Act.Framework.Lookups.LogicalOperator.And, False, False, ratingColumn, Act.Framework.Lookups.OperatorEnum.EqualTo, ratingValue)}

        Dim companies = CType(GetCompanyList(LookupCompanies(GetCompanyManager(GetDefaultConnection()), criteria), Nothing), CompanyList)

        ' Several companies may match; only the first in the returned list is used, and Nothing is
        ' returned when the list is Nothing or empty.
        If companies IsNot Nothing AndAlso companies.Count > 0 Then

            Return companies(0)

        Else

            Return Nothing

        End If


    End Function

#End Region

End Module
End Namespace
