''' <summary>Companies, opportunities and lookups, run on records made in the host stand-in.</summary>
<Xunit.Collection("Framework")>
Public Class RecordTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts with an empty framework and
    ''' no fields or records.
    ''' </summary>
    Private ReadOnly fw As New Act.Framework.ActFramework()
    ''' <summary>
    ''' The field type code passed to Field for the text fields below.
    ''' </summary>
    Private Const Text As Integer = 1

    Public Sub New()
        ' Registering here, before any test body runs, makes AccessorSync's queries and writes
        ' work on this test's framework.
        ActivityScheduling.AccessorSync.RegisterFramework(fw)
    End Sub

    Private Function Field(ByVal name As String, ByVal kind As Act.Framework.Database.RecordType, ByVal type As Integer, Optional ByVal length As Integer = 0, Optional ByVal display As String = Nothing) As Act.Framework.Database.FieldDescriptor
        Dim fd As New Act.Framework.Database.FieldDescriptor(name, kind, CType(type, Act.Framework.Database.FieldDataType))
        ' A positive length replaces any LengthAttribute the descriptor starts with; a length of 0
        ' keeps its own attributes.
        If length > 0 Then
            fd.Attributes.RemoveAll(Function(a) TypeOf a Is Act.Framework.Database.LengthAttribute)
            fd.Attributes.Add(New Act.Framework.Database.LengthAttribute(length))
        End If
        ' The display name becomes the heading that GetCriteriaColumns reports.
        If display IsNot Nothing Then fd.DisplayName = display
        ' Saving the descriptor is what lets records and lookups use the field.
        fw.Fields.Save(fd)
        Return fd
    End Function

    ''' <summary>Sets the column/value pairs on the record and saves it.</summary>
    Private Shared Function Saved(Of T As Act.Framework.MutableEntities.MutableEntity)(ByVal record As T, ByVal ParamArray pairs() As Object) As T
        ' The pairs alternate column name and value, so the loop steps by two over an even-length
        ' list.
        For i As Integer = 0 To pairs.Length - 1 Step 2
            record.Fields(CStr(pairs(i))) = pairs(i + 1)
        Next
        ' Update commits the record, so the framework's record lists and queries include it.
        record.Update()
        Return record
    End Function

    Private Function Contact(ByVal name As String, ByVal city As String, ByVal vip As Boolean, ByVal ParamArray more() As Object) As Act.Framework.Contacts.Contact
        ' Name, City and VIP come first; any extra pairs are appended after them.
        Return Saved(New Act.Framework.Contacts.Contact(fw), New Object() {"Name", name, "City", city, "VIP", vip}.Concat(more).ToArray())
    End Function

    Private Function Names(ByVal records As IEnumerable) As String
        ' Names are joined in the order given, so every assertion on Names checks order as well as
        ' membership.
        Return String.Join(",", records.Cast(Of Act.Framework.MutableEntities.MutableEntity)().Select(Function(r) CStr(r.Fields("Name"))))
    End Function

    ''' <summary>Contact fields Name, City (3 characters), VIP (yes/no), Score (decimal, 3 characters); contacts Ann, Bob, Cy.</summary>
    Private Sub ThreeContacts()
        Field("Name", Act.Framework.Database.RecordType.Contact, Text, 20)
        ' City holds at most 4 characters, which the BuildCriteria test uses to cut "Romeo" to
        ' "Rome".
        Field("City", Act.Framework.Database.RecordType.Contact, Text, 4)
        Field("VIP", Act.Framework.Database.RecordType.Contact, 0)
        ' Score holds 3 characters, so a longer value such as "1234" is cut to "123" in a
        ' criterion.
        Field("Score", Act.Framework.Database.RecordType.Contact, 8, 3)
        Contact("Ann", "Rome", True, "Score", 123D)
        ' Only Bob gets a Nickname value, although no Nickname field is defined; the blank-value
        ' and no-descriptor tests rely on this.
        Contact("Bob", "Oslo", False, "Nickname", "B")
        Contact("Cy", "Rome", False)
    End Sub

    ''' <summary>Runs the action while a timer closes each message box it opens (Application.Exit ends the box's modal loop).</summary>
    Private Shared Sub ClosingMessageBoxes(ByVal action As Action)
        ' Every 20 ms Application.Exit ends the modal loop of whatever message box is open. Using
        ' stops and disposes the timer once the action returns.
        Using t As New System.Windows.Forms.Timer With {.Interval = 20}
            AddHandler t.Tick, Sub() System.Windows.Forms.Application.Exit()
            t.Start()
            action()
        End Using
    End Sub

    <Xunit.Fact>
    Public Sub CreateOpportunitySetsStageCompanyProductsUserAndSaves()
        ' Kept so the test can check that stage index 1 picks this second stage of the process.
        Dim won As New Act.Framework.Opportunities.Stage("Won")
        fw.Opportunities.AddProcess(New Act.Framework.Opportunities.OpportunityProcess("Sales", {New Act.Framework.Opportunities.Stage("Lead"), won}))
        Dim ann As New Act.Framework.Users.User With {.UserName = "ann", .DisplayName = "Ann"}
        fw.Users.Add(ann)
        Dim acme = Saved(New Act.Framework.Companies.Company(fw))
        Dim chair As New Act.Framework.Opportunities.Product With {.Name = "Chair", .ProductId = Guid.NewGuid(), .Price = 50}
        Dim desk As New Act.Framework.Opportunities.Product With {.Name = "Desk", .Price = 90}
        Dim due As Date = #6/30/2025#

        ' The passed values and their results, per the assertions below: stage 1 gives won; True
        ' locks the probability; 7.5 becomes the OpportunityReference. The prices 45 and 80
        ' replace the products' own 50 and 90, and "ann" is looked up by user name.
        Dim opp = ActivityScheduling.AccessorSync.CreateOpportunity(Nothing, acme, 0, due, True, 0, 1, 7.5, {chair, desk}, {45.0, 80.0}, "ann")

        Xunit.Assert.Same(opp, fw.GetRecords(Of Act.Framework.Opportunities.Opportunity)().Single())
        Xunit.Assert.Same(won, opp.Stage)
        Xunit.Assert.Equal(acme.ID, opp.CompanyID)
        Xunit.Assert.Equal(Act.Framework.Opportunities.OpportunityStatus.Open, opp.Status)
        Xunit.Assert.Equal(due, opp.ExpectedCloseDate)
        Xunit.Assert.True(opp.ProbabilityLocked)
        Xunit.Assert.Equal({"Chair 45", "Desk 80"}, opp.Products.Select(Function(p) p.Name & " " & p.Price))
        Xunit.Assert.Equal(chair.ProductId, opp.Products(0).ProductId)
        Xunit.Assert.Same(ann, opp.AssignedTo)
        Xunit.Assert.Equal(7.5, opp.OpportunityReference)
        ' An out-of-range stage throws before anything is created.
        Xunit.Assert.Throws(Of IndexOutOfRangeException)(Function() ActivityScheduling.AccessorSync.CreateOpportunity(Nothing, acme, 0, due, False, 0, 2, 0, Nothing, Nothing, ""))
        ' Still a single opportunity: the failed call saved nothing.
        Xunit.Assert.Single(fw.GetRecords(Of Act.Framework.Opportunities.Opportunity)())
    End Sub

    <Xunit.Fact>
    Public Sub PopulateCompanyDatesTheImportAndCommitsTheCompany()
        Field("Company", Act.Framework.Database.RecordType.Company, Text, 30)
        Dim acme As New Act.Framework.Companies.Company(fw)
        acme.Fields("Company") = "Acme"
        ' The Company field is also given "Other" in these values, so the unchanged "Acme" at the
        ' end shows that value was not applied.
        Dim values As New ActivityScheduling.ColumnValues With {.Name = "Acme Ltd", .Phone = "555", .FieldNames = {"Company"}, .FieldValues = {"Other"}}
        Dim result As Act.Framework.Companies.Company = Nothing

        ' Each field read goes through ResolveFieldValue, whose hidden member names end in a message box.
        ClosingMessageBoxes(Sub() result = ActivityScheduling.AccessorSync.PopulateCompany(acme, values))

        Xunit.Assert.Same(acme, result)
        ' PopulateCompany writes this LastModified text back into the values object it was given.
        Xunit.Assert.Equal("01/01/1900", values.LastModified)
        ' The same record is the only company in the framework, so the company was committed and
        ' not copied.
        Xunit.Assert.Same(acme, fw.GetRecords(Of Act.Framework.Companies.Company)().Single())
        ' The writes go through ApplyUpdate, whose record-kind Case labels are hidden: nothing is written.
        Xunit.Assert.Equal("Acme", acme.Fields("Company"))
    End Sub

    <Xunit.Fact>
    Public Sub FindCompanyReturnsTheFirstCompanyWithTheRating()
        Field("rating", Act.Framework.Database.RecordType.Company, Text, 5)
        Saved(New Act.Framework.Companies.Company(fw), "rating", "B")
        Dim first = Saved(New Act.Framework.Companies.Company(fw), "rating", "A")
        Saved(New Act.Framework.Companies.Company(fw), "rating", "A")

        ' The lowercase "a" matches rating "A", and of the two companies rated A the first one
        ' saved is returned.
        Xunit.Assert.Same(first, ActivityScheduling.AccessorSync.FindCompany("Company", "a"))
        ' No company matches, so the result is Nothing rather than an empty collection.
        Xunit.Assert.Null(ActivityScheduling.AccessorSync.FindCompany("Company", "Z"))
    End Sub

    <Xunit.Fact>
    Public Sub FilterCompaniesJoinsTheCriteriaAndSortsOnCompany()
        Field("Company", Act.Framework.Database.RecordType.Company, Text, 30)
        Field("City", Act.Framework.Database.RecordType.Company, Text, 10)
        Saved(New Act.Framework.Companies.Company(fw), "Company", "Zeta", "City", "Rome", "Name", "Zeta")
        Saved(New Act.Framework.Companies.Company(fw), "Company", "Beta", "City", "Oslo", "Name", "Beta")
        Saved(New Act.Framework.Companies.Company(fw), "Company", "Alfa", "City", "Rome", "Name", "Alfa")
        Saved(New Act.Framework.Companies.Company(fw), "Company", "Kappa", "City", "Paris", "Name", "Kappa")

        ' City = Rome Or City = Oslo, sorted on Company.
        Dim found = ActivityScheduling.AccessorSync.FilterCompanies(New Object() {"City", "City"}, New Object() {"Rome", "oslo"}, New Byte() {1, 0}, New Byte() {0, 0}, New Byte() {0, 0}, New Byte() {0, 0})

        ' Paris is left out, and the result is ordered by the Company field rather than by the
        ' order the companies were saved.
        Xunit.Assert.Equal("Alfa,Beta,Zeta", Names(found))
    End Sub

    <Xunit.Fact>
    Public Sub FilterContactsTestsOneFieldWithYesNoAndDateValues()
        ThreeContacts()
        Field("Birthday", Act.Framework.Database.RecordType.Contact, 10)
        ' Index 2 is Cy, the third contact made by ThreeContacts.
        fw.GetRecords(Of Act.Framework.Contacts.Contact)()(2).Fields("Birthday") = #3/4/1990 10:30:00 AM#

        Xunit.Assert.Equal("Ann", Names(ActivityScheduling.AccessorSync.FilterContacts("VIP", True)))
        Xunit.Assert.Equal("Bob,Cy", Names(ActivityScheduling.AccessorSync.FilterContacts("VIP", False)))
        ' A date with no time still matches Cy's birthday at 10:30, so only the date part is
        ' compared.
        Xunit.Assert.Equal("Cy", Names(ActivityScheduling.AccessorSync.FilterContacts("Birthday", #3/4/1990#)))
        ' Operator 101 with no value returns the contacts whose Birthday is empty.
        Xunit.Assert.Equal("Ann,Bob", Names(ActivityScheduling.AccessorSync.FilterContacts("Birthday", Nothing, CType(101, Act.Framework.Lookups.OperatorEnum))))
    End Sub

    <Xunit.Fact>
    Public Sub FindContactsGroupsTheCriteriaInParenthesesAndSorts()
        ThreeContacts()
        Dim values As Object() = {"Rome", "Oslo", False}
        ' Descending by Name, so Cy is listed before Bob.
        Dim sort = {New Act.Shared.Collections.SortCriteria(fw.Contacts.GetContactFieldDescriptor("Name", False, True), System.ComponentModel.ListSortDirection.Descending)}

        ' (City = Rome Or City = Oslo) And VIP = False, by Name descending.
        Dim found = ActivityScheduling.AccessorSync.FindContacts(New Object() {"City", "City", "VIP"}, values, New Object() {1, 0, 0}, New Object() {0, 0, 0}, New Object() {True, False, False}, New Object() {False, True, False}, sort)

        ' Ann fails the VIP = False test even though her city is Rome.
        Xunit.Assert.Equal("Cy,Bob", Names(found))
        ' FindContacts rewrites the caller's values array in place: False at index 2 becomes
        ' ValueEnum.False.
        Xunit.Assert.Equal(Act.Framework.Lookups.ValueEnum.False, values(2))
    End Sub

    <Xunit.Fact>
    Public Sub ACriterionWithoutADescriptorGetsItsOwnColumn()
        ThreeContacts()
        Dim fields As Object() = {"City", "Nickname"}
        ' Nickname has no field descriptor, yet a blank value still finds the contacts without
        ' one, Ann and Cy, next to City = Rome.
        Xunit.Assert.Equal("Ann,Cy", Names(ActivityScheduling.AccessorSync.FindContacts(fields, New Object() {"Rome", ""}, New Object() {0, 0}, New Object() {0, 0}, New Object() {0, 0}, New Object() {0, 0})))
        Dim crit = ActivityScheduling.AccessorSync.BuildCriteria(fields, New Object() {"Rome", ""}, New Object() {0, 0}, New Object() {0, 0}, New Object() {0, 0}, New Object() {0, 0})
        ' The criterion is built on a column named after the field itself.
        Xunit.Assert.Equal("Nickname", crit(1).Column.ColumnName)
        ' A "UDV_" field that no criteria column matches gets no criterion, not the previous field's column.
        fields = {"City", "UDV_None"}
        Xunit.Assert.Equal("Ann,Cy", Names(ActivityScheduling.AccessorSync.FindContacts(fields, New Object() {"Rome", "x"}, New Object() {0, 0}, New Object() {0, 0}, New Object() {0, 0}, New Object() {0, 0})))
        ' Element 1 is Nothing, and the query above is decided by City alone.
        Xunit.Assert.Null(ActivityScheduling.AccessorSync.BuildCriteria(fields, New Object() {"Rome", "x"}, New Object() {0, 0}, New Object() {0, 0}, New Object() {0, 0}, New Object() {0, 0})(1))
    End Sub

    <Xunit.Fact>
    Public Sub BuildCriteriaClearsTheLastLogicAndGetCriteriaColumnsKeepsTwoHeadings()
        ThreeContacts()
        ' Only these two fields get display names, and so only their headings are expected from
        ' GetCriteriaColumns.
        Field("Mail", Act.Framework.Database.RecordType.Contact, Text, 0, "Email")
        Field("Account", Act.Framework.Database.RecordType.Contact, Text, 0, "Account Name")

        ' Both criteria are passed the logic value 1, and City is given operator code 3.
        Dim crit = ActivityScheduling.AccessorSync.BuildCriteria(New Object() {"VIP", "City"}, New Object() {True, "Romeo"}, New Object() {1, 1}, New Object() {0, 3}, New Object() {0, 0}, New Object() {0, 0})

        ' True is turned into ValueEnum.True.
        Xunit.Assert.Equal(Act.Framework.Lookups.ValueEnum.True, crit(0).Value)
        ' "Romeo" is cut to City's 4 characters, giving "Rome".
        Xunit.Assert.Equal("Rome", crit(1).Value)
        ' Operator code 3 comes out as Contains.
        Xunit.Assert.Equal(Act.Framework.Lookups.OperatorEnum.Contains, crit(1).Operator)
        ' The last criterion's logic is cleared to None even though 1 was passed, because nothing
        ' follows it to join.
        Xunit.Assert.Equal(Act.Framework.Lookups.LogicalOperator.None, crit(1).LogicalOperator)
        ' The two display-named fields are the only headings returned, in the order they were
        ' made.
        Xunit.Assert.Equal({"Email", "Account Name"}, ActivityScheduling.AccessorSync.GetCriteriaColumns().Select(Function(c) c.CriteriaColumnHeading))
    End Sub

    <Xunit.Fact>
    Public Sub QueryGroupsFindsGroupsByName()
        Field("GroupName", Act.Framework.Database.RecordType.Group, Text, 20)
        Saved(New Act.Framework.Groups.Group(fw), "GroupName", "Staff", "Name", "Staff")
        Saved(New Act.Framework.Groups.Group(fw), "GroupName", "Clients", "Name", "Clients")
        Saved(New Act.Framework.Groups.Group(fw), "GroupName", "Suppliers", "Name", "Suppliers")

        ' The "Group" field name searches on group names; the lowercase "staff" matches Staff, Or
        ' joins the two criteria, and Clients is left out.
        Dim found = ActivityScheduling.AccessorSync.QueryGroups(New Object() {"Group", "Group"}, New Object() {"staff", "Suppliers"}, New Byte() {1, 0}, New Byte() {0, 0}, New Byte() {0, 0}, New Byte() {0, 0})

        Xunit.Assert.Equal("Staff,Suppliers", Names(found))
    End Sub

    Private Function Activity(ByVal regarding As String, ByVal start As Date, ByVal minutes As Integer) As Act.Framework.Activities.Activity
        ' The end time is the start plus the given minutes, so each activity spans a known window.
        Return Saved(New Act.Framework.Activities.Activity(fw) With {.Regarding = regarding, .StartDateTime = start, .EndDateTime = start.AddMinutes(minutes)})
    End Function

    Private Shared Function Regards(ByVal list As Act.Framework.Activities.ActivityList) As String
        ' Joins the Regarding texts in the list's own order, so each assertion also checks order.
        Return String.Join(",", Enumerable.Range(0, list.Count).Select(Function(i) list(i).Regarding))
    End Function

    <Xunit.Fact>
    Public Sub QueryActivitiesGivesTheWindowsOpenActivitiesInStartOrder()
        Dim nine As Date = #6/10/2025 9:00:00 AM#
        Activity("Lunch", nine.AddHours(3), 60)
        ' The activity given value 2 in field "40" is one the query leaves out, even though it
        ' falls inside the window.
        Activity("Done", nine.AddHours(1), 60).Fields("40") = 2
        Activity("Call", nine.AddHours(2), 30)
        ' This one starts the next day, outside the 9:00 to 17:00 window.
        Activity("Tomorrow", nine.AddDays(1), 30)

        ' Lunch was saved first, but the result is in start order: Call at 11:00, then Lunch at
        ' 12:00.
        Xunit.Assert.Equal("Call,Lunch", Regards(ActivityScheduling.AccessorSync.QueryActivities(nine, nine.AddHours(8))))
    End Sub

    <Xunit.Fact>
    Public Sub MatchOpportunitiesComparesThroughResolveFieldValue()
        Saved(New Act.Framework.Opportunities.Opportunity(fw))
        Saved(New Act.Framework.Opportunities.Opportunity(fw))
        Dim found As Act.Framework.Opportunities.Opportunity() = Nothing

        ' ResolveFieldValue reads through hidden member names: each read ends in a message box and
        ' gives Nothing, which equals only a blank value.
        ClosingMessageBoxes(Sub() found = ActivityScheduling.AccessorSync.MatchOpportunities(New Object() {"Name"}, New Object() {"Deal"}))
        Xunit.Assert.Empty(found)
        ClosingMessageBoxes(Sub() found = ActivityScheduling.AccessorSync.MatchOpportunities(New Object() {"Name"}, New Object() {""}))
        ' The blank value matches both opportunities, because each read gives Nothing.
        Xunit.Assert.Equal(2, found.Length)
    End Sub

    <Xunit.Fact>
    Public Sub CollectElementsReturnsTheElements()
        ' With all three flags False, the elements come back as given and in the same order.
        Xunit.Assert.Equal(New Object() {1, "a"}, ActivityScheduling.AccessorSync.CollectElements(New Object() {1, "a"}, False, False, False))
    End Sub

    ' ---------------- rules ----------------

    <Xunit.Fact>
    Public Sub ABlankFieldNameReturnsNothing()
        ThreeContacts()
        ' A blank field name makes the whole query return Nothing.
        Xunit.Assert.Null(ActivityScheduling.AccessorSync.FilterCompanies(New Object() {""}, New Object() {"x"}, New Byte() {0}, New Byte() {0}, New Byte() {0}, New Byte() {0}))
        ' A valid criterion before the blank one does not help; the result is still Nothing.
        Xunit.Assert.Null(ActivityScheduling.AccessorSync.FindContacts(New Object() {"City", ""}, New Object() {"Rome", "x"}, New Object() {0, 0}, New Object() {0, 0}, New Object() {0, 0}, New Object() {0, 0}))
        Xunit.Assert.Null(ActivityScheduling.AccessorSync.BuildCriteria(New Object() {""}, New Object() {"x"}, New Object() {0}, New Object() {0}, New Object() {0}, New Object() {0}))
    End Sub

    <Xunit.Fact>
    Public Sub BlankValuesTestForNoDataAndRewriteTheCallersOperator()
        ThreeContacts()
        Field("Company", Act.Framework.Database.RecordType.Company, Text, 30)
        Field("City", Act.Framework.Database.RecordType.Company, Text, 10)
        Saved(New Act.Framework.Companies.Company(fw), "Company", "Acme", "City", "Rome", "Name", "Acme")
        ' Bolt has no City, which makes it the company found by the no-data test.
        Saved(New Act.Framework.Companies.Company(fw), "Company", "Bolt", "Name", "Bolt")

        ' Companies: ValueEnum.Null; 0 becomes 101 (no data), 100 (has data) is kept.
        Dim ops As Byte() = {0}
        Xunit.Assert.Equal("Bolt", Names(ActivityScheduling.AccessorSync.FilterCompanies(New Object() {"City"}, New Object() {""}, New Byte() {0}, ops, New Byte() {0}, New Byte() {0})))
        ' The caller's operator array itself now holds 101.
        Xunit.Assert.Equal(101, ops(0))
        ops(0) = 100
        Xunit.Assert.Equal("Acme", Names(ActivityScheduling.AccessorSync.FilterCompanies(New Object() {"City"}, New Object() {""}, New Byte() {0}, ops, New Byte() {0}, New Byte() {0})))
        Xunit.Assert.Equal(100, ops(0))

        ' Contacts: ValueEnum.Empty, also on a user-defined column no field defines ("Nickname").
        Dim contactOps As Object() = {0}
        ' Ann and Cy have no Nickname, so the blank value finds them.
        Xunit.Assert.Equal("Ann,Cy", Names(ActivityScheduling.AccessorSync.FindContacts(New Object() {"Nickname"}, New Object() {""}, New Object() {0}, contactOps, New Object() {0}, New Object() {0})))
        Xunit.Assert.Equal(101, contactOps(0))
        ' With value "B" and operator 100, Bob is found by his Nickname.
        Xunit.Assert.Equal("Bob", Names(ActivityScheduling.AccessorSync.FindContacts(New Object() {"Nickname"}, New Object() {"B"}, New Object() {0}, New Object() {100}, New Object() {0}, New Object() {0})))

        ' Groups: value 100 with operator 101, or 100 when given.
        Field("GroupName", Act.Framework.Database.RecordType.Group, Text, 20)
        Saved(New Act.Framework.Groups.Group(fw), "GroupName", "Staff", "Name", "Staff")
        ' The unnamed group has no GroupName, so it is the one a blank value finds.
        Saved(New Act.Framework.Groups.Group(fw), "Name", "Unnamed")
        ' Operator 3 with a blank value is still replaced and finds the group that has no
        ' GroupName.
        Xunit.Assert.Equal("Unnamed", Names(ActivityScheduling.AccessorSync.QueryGroups(New Object() {"Group"}, New Object() {""}, New Byte() {0}, New Byte() {3}, New Byte() {0}, New Byte() {0})))
        Xunit.Assert.Equal("Staff", Names(ActivityScheduling.AccessorSync.QueryGroups(New Object() {"Group"}, New Object() {""}, New Byte() {0}, New Byte() {100}, New Byte() {0}, New Byte() {0})))
    End Sub

    <Xunit.Fact>
    Public Sub ValuesAreCutToTheColumnLengthOrPrimaryIndex()
        ThreeContacts()
        Field("City", Act.Framework.Database.RecordType.Company, Text, 10)
        Saved(New Act.Framework.Companies.Company(fw), "City", "Rome", "Name", "Acme")
        ' A primary index of 3 on the company City column cuts criterion values to 3 characters.
        fw.Lookups.GetCriteriaColumn("TBL_COMPANY", "City", False).Sources.PrimaryIndex = 3
        Field("GroupName", Act.Framework.Database.RecordType.Group, Text, 5)
        Saved(New Act.Framework.Groups.Group(fw), "GroupName", "Alpha", "Name", "Alpha")

        ' "Romania" is cut to "Rom" by the primary index, "1234" to the 3 characters of Score, "Alphabet" to the 5 of GroupName.
        Xunit.Assert.Equal("Acme", Names(ActivityScheduling.AccessorSync.FilterCompanies(New Object() {"City"}, New Object() {"Romania"}, New Byte() {0}, New Byte() {3}, New Byte() {0}, New Byte() {0})))
        ' The cut value "123" equals Ann's Score of 123.
        Xunit.Assert.Equal("Ann", Names(ActivityScheduling.AccessorSync.FindContacts(New Object() {"Score"}, New Object() {"1234"}, New Object() {0}, New Object() {0}, New Object() {0}, New Object() {0})))
        Xunit.Assert.Equal("Alpha", Names(ActivityScheduling.AccessorSync.QueryGroups(New Object() {"Group"}, New Object() {"Alphabet"}, New Byte() {0}, New Byte() {0}, New Byte() {0}, New Byte() {0})))
    End Sub

    <Xunit.Fact>
    Public Sub AccountIdLooksUpTheCompanysContacts()
        ThreeContacts()
        Dim acme = Saved(New Act.Framework.Companies.Company(fw))
        Dim ann = fw.GetRecords(Of Act.Framework.Contacts.Contact)()(0)
        ann.CompanyID = acme.ID
        ' Ann and Cy, indexes 0 and 2, now belong to acme; Bob belongs to no company.
        fw.GetRecords(Of Act.Framework.Contacts.Contact)()(2).CompanyID = acme.ID

        ' The company's ID as text finds its contacts, and Nothing in place of the four option
        ' arrays is accepted.
        Xunit.Assert.Equal("Ann,Cy", Names(ActivityScheduling.AccessorSync.FindContacts(New Object() {"AccountID"}, New Object() {acme.ID.ToString()}, Nothing, Nothing, Nothing, Nothing)))
        ' Text that is not a Guid gives Nothing rather than an empty result.
        Xunit.Assert.Null(ActivityScheduling.AccessorSync.FindContacts(New Object() {"AccountID"}, New Object() {"not a guid"}, Nothing, Nothing, Nothing, Nothing))
    End Sub

    <Xunit.Fact>
    Public Sub MatchOpportunitiesMatchesAllWhenEitherArrayIsNothing()
        Saved(New Act.Framework.Opportunities.Opportunity(fw))
        Saved(New Act.Framework.Opportunities.Opportunity(fw))

        ' With no field names, every opportunity is returned, in the framework's own order.
        Xunit.Assert.Equal(fw.GetRecords(Of Act.Framework.Opportunities.Opportunity)(), ActivityScheduling.AccessorSync.MatchOpportunities(Nothing, New Object() {"x"}))
        ' With no values, both opportunities match as well.
        Xunit.Assert.Equal(2, ActivityScheduling.AccessorSync.MatchOpportunities(New Object() {"Name"}, Nothing).Length)
    End Sub

    <Xunit.Fact>
    Public Sub QueryActivitiesKeepsActivitiesTouchingTheWindowEdges()
        Dim nine As Date = #6/10/2025 9:00:00 AM#
        ' This one starts at 17:00 exactly, touching the end of the window.
        Activity("After", nine.AddHours(8), 60)
        ' This one ends at 9:00 exactly, touching the start of the window.
        Activity("Before", nine.AddHours(-1), 60)
        ' Ending at 8:59, one minute before the window opens, leaves it out.
        Activity("Too early", nine.AddHours(-2), 59)
        Activity("Too late", nine.AddHours(8).AddMinutes(1), 60)

        ' Both edge cases are kept and listed by start time, so Before comes ahead of After.
        Xunit.Assert.Equal("Before,After", Regards(ActivityScheduling.AccessorSync.QueryActivities(nine, nine.AddHours(8))))
        ' A window with no activities gives an empty list rather than Nothing.
        Xunit.Assert.Equal(0, ActivityScheduling.AccessorSync.QueryActivities(nine.AddDays(5), nine.AddDays(6)).Count)
    End Sub
End Class
