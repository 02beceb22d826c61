Namespace ActivityScheduling
''' <summary>Field definitions, field values and record access (AccessorSync) on the stand-in.</summary>
<Xunit.Collection("Framework")>
Public Class FieldTests
    ''' <summary>
    ''' xUnit builds a new instance of the class for each fact, so every fact gets its own framework
    ''' and contact. The Collection attribute keeps facts in the "Framework" collection from running
    ''' in parallel with each other, which matters because AccessorSync is reached through its type
    ''' name and its state is shared.
    ''' </summary>
    Private ReadOnly fw As New Act.Framework.ActFramework()
    Private ReadOnly contact As New Act.Framework.Contacts.Contact(fw)

    ''' <summary>
    ''' Resets AccessorSync's shared state before each fact so that a flag or conversion list set by
    ''' one fact cannot change the result of the next. The framework is registered first, before any
    ''' other AccessorSync call in the fact.
    ''' </summary>
    Public Sub New()
        AccessorSync.RegisterFramework(fw)
        AccessorSync.DeveloperMode = False
        AccessorSync.CaseModeFailed = False
        AccessorSync.SourceRecords = Nothing
        contact.Update()
    End Sub

    ''' <summary>Saves a field of the record type with the data type code and attributes.</summary>
    Private Function AddField(ByVal name As String, ByVal kind As FieldKind, ByVal code As Integer, ByVal ParamArray attrs As Attribute()) As Act.Framework.Database.FieldDescriptor
        ' Both enum casts go by numeric value, so each FieldKind member must have the same number
        ' as the RecordType it stands for, and code is taken as a raw FieldDataType number.
        Dim fd As New Act.Framework.Database.FieldDescriptor(name, CType(kind, Act.Framework.Database.RecordType), CType(code, Act.Framework.Database.FieldDataType))
        ' A given LengthAttribute takes the place of the one a new text field starts with.
        If attrs.OfType(Of Act.Framework.Database.LengthAttribute)().Any() Then fd.Attributes.RemoveAll(Function(a) TypeOf a Is Act.Framework.Database.LengthAttribute)
        fd.Attributes.AddRange(attrs)
        ' The field is saved before it is returned, so AccessorSync can find it by name through
        ' fw.Fields straight away.
        fw.Fields.Save(fd)
        Return fd
    End Function

    Private Function Field(ByVal name As String, ByVal kind As FieldKind) As Act.Framework.Database.FieldDescriptor
        Return fw.Fields.GetFields(CType(kind, Act.Framework.Database.RecordType))(name)
    End Function

    ''' <summary>
    ''' Wraps a descriptor in the contact form that ApplyFieldValue, ConvertToFieldValue and
    ''' MapToClrType take.
    ''' </summary>
    Private Function Accessor(ByVal fd As Act.Framework.Database.FieldDescriptor) As Act.Framework.Contacts.ContactFieldDescriptor
        Return New Act.Framework.Contacts.ContactFieldDescriptor(fd)
    End Function

    ' ---------------- field definitions ----------------

    <Xunit.Fact>
    Public Sub FieldDefinitionIsReadAndChanged()
        ' The pick list's name is what GetPickListLabel returns, and its two entries are what
        ' GetPickListItems returns, in the same order.
        Dim states As New Act.Framework.PickLists.PickList("States", "Open", "Closed")
        fw.PickLists.Add(states)
        ' Code 3 with five attributes, so each setter below has an existing attribute to replace.
        Dim fd = AddField("Status", FieldKind.Contact, 3, New Act.Framework.Database.PickListAttribute(states.ID), New Act.Framework.Database.LengthAttribute(10),
                          New Act.Framework.Database.MaskAttribute("###"), New Act.Framework.Database.DecimalPrecisionAttribute(8, 2), New Act.Framework.Database.DefaultValueAttribute("A"))
        Dim k = FieldKind.Contact
        Xunit.Assert.Equal("States", AccessorSync.GetPickListLabel("Status", k))
        Xunit.Assert.Equal({"Open", "Closed"}, AccessorSync.GetPickListItems("Status", k))
        ' SetFieldLength returns the new length and also writes it through to MaximumLength on the
        ' same descriptor object the test holds.
        Xunit.Assert.Equal(25, AccessorSync.SetFieldLength("Status", k, 25))
        Xunit.Assert.Equal(25, fd.MaximumLength)
        Xunit.Assert.Equal("(###)", AccessorSync.SetFieldMask("Status", k, "(###)"))
        Xunit.Assert.Equal("(###)", AccessorSync.GetFieldMask("Status", k))
        ' DecimalPrecisionAttribute(8, 2) is read as precision 8 and scale 2. After the set,
        ' precision 10 and scale 3 are both read back.
        Xunit.Assert.Equal(8, AccessorSync.GetDecimalPrecision("Status", k))
        Xunit.Assert.Equal(10, AccessorSync.SetDecimalPrecision("Status", k, 10, 3))
        Xunit.Assert.Equal(10, AccessorSync.GetDecimalPrecision("Status", k))
        Xunit.Assert.Equal(3, AccessorSync.GetDecimalScale("Status", k))
        Xunit.Assert.Equal("B", AccessorSync.SetDefaultValue("Status", k, "B"))
        Xunit.Assert.Equal("B", fd.Attributes.OfType(Of Act.Framework.Database.DefaultValueAttribute)().Single().Value)
        ' The attribute's type name is compared with a hidden string, so no default is read.
        Xunit.Assert.Equal("", AccessorSync.ReadDefaultValue("Status", k))
        ' Still five attributes after four setters: each one replaced its attribute instead of
        ' adding a second.
        Xunit.Assert.Equal(5, fd.Attributes.Count)
        Xunit.Assert.False(fw.Database.IsLocked)
        ' The field removed by another user as the lock is taken: the save fails, the lock is released.
        AddHandler fw.Database.BeforeDatabaseLock, Sub() fw.Fields.Delete(fd)
        For Each change In New Action() {Sub() AccessorSync.SetFieldLength("Status", k, 5), Sub() AccessorSync.SetFieldMask("Status", k, "#"),
                                        Sub() AccessorSync.SetDecimalPrecision("Status", k, 9, 1), Sub() AccessorSync.SetDefaultValue("Status", k, "C")}
            ' Saving again restores the field that the previous round's handler deleted, so each
            ' setter starts with the field in place.
            fw.Fields.Save(fd)
            Xunit.Assert.Throws(Of InvalidOperationException)(change)
            ' Even though the save failed, the lock must be released by the time the exception
            ' reaches the test.
            Xunit.Assert.False(fw.Database.IsLocked)
        Next
    End Sub

    <Xunit.Fact>
    Public Sub AttributesAreReplacedOnlyWhereOneExists()
        Dim fd = AddField("Plain", FieldKind.Company, 8)
        Dim k = FieldKind.Company
        ' The setters still return the value they were given, such as 40 and "#", but with no
        ' matching attribute nothing is stored: MaximumLength stays 0 and the mask reads "".
        Xunit.Assert.Equal(40, AccessorSync.SetFieldLength("Plain", k, 40))
        Xunit.Assert.Equal("#", AccessorSync.SetFieldMask("Plain", k, "#"))
        AccessorSync.SetDecimalPrecision("Plain", k, 9, 1)
        AccessorSync.SetDefaultValue("Plain", k, "x")
        Xunit.Assert.Empty(fd.Attributes)
        Xunit.Assert.Equal(0, fd.MaximumLength)
        Xunit.Assert.Equal("", AccessorSync.GetFieldMask("Plain", k))
        Xunit.Assert.Equal(0, AccessorSync.GetDecimalPrecision("Plain", k))
        Xunit.Assert.Equal(0, AccessorSync.GetDecimalScale("Plain", k))
        Xunit.Assert.False(fw.Database.IsLocked)
        ' No pick list, an unknown pick list, an empty one, an unknown field.
        Dim empty As New Act.Framework.PickLists.PickList("Empty")
        fw.PickLists.Add(empty)
        ' A fresh Guid matches no pick list, so this field points at a list that does not exist.
        AddField("Gone", FieldKind.Company, 3, New Act.Framework.Database.PickListAttribute(Guid.NewGuid()))
        AddField("None", FieldKind.Company, 3, New Act.Framework.Database.PickListAttribute(empty.ID))
        ' A field with no pick list, a field whose list is unknown, and a field that does not
        ' exist all give an empty label and Nothing for the items.
        For Each name In {"Plain", "Gone", "Missing"}
            Xunit.Assert.Equal("", AccessorSync.GetPickListLabel(name, k))
            Xunit.Assert.Null(AccessorSync.GetPickListItems(name, k))
        Next
        ' A list that exists but has no entries gives its name and an empty collection, not
        ' Nothing. This separates it from the cases above.
        Xunit.Assert.Equal("Empty", AccessorSync.GetPickListLabel("None", k))
        Xunit.Assert.Empty(AccessorSync.GetPickListItems("None", k))
    End Sub

    ' ---------------- fields and templates ----------------

    <Xunit.Fact>
    Public Sub RecordFieldsAndTemplatesAreCreated()
        ' The arguments after the data kind are four flags, the map, the length, the upper-case
        ' map, the last-name map and two numbers. The asserts below show where each one is stored,
        ' and the call returns True on success.
        Xunit.Assert.True(AccessorSync.PersistRecordField("Nickname", FieldKind.Contact, FieldDataKind.Text, True, False, True, True, "m1", 40, "up", "ln", 1, 2))
        Dim fd = Field("Nickname", FieldKind.Contact)
        Xunit.Assert.Equal(CType(3, Act.Framework.Database.FieldDataType), fd.FieldDataType)
        Xunit.Assert.Equal(40, AccessorSync.ResolveFieldLength("Nickname", FieldKind.Contact))
        ' Mappings are keyed by the pair of record kind and field name.
        Dim m = AccessorSync.FieldMappings(Tuple.Create(FieldKind.Contact, "Nickname"))
        Xunit.Assert.Equal({True, False, True}, {m.FirstName, m.LastName, m.LastName2})
        Xunit.Assert.Equal(New Object() {"m1", "up", "ln"}, {m.Map, m.MapToUpper, m.LastNameMap})
        Xunit.Assert.Equal({40, 1, 2}, {m.MapLength, m.RegexFirst, m.RegexSecond})
        ' Without the map flag, with no upper-case or last-name map, a zero length is stored as 1.
        AccessorSync.PersistRecordField("Alias", FieldKind.Company, FieldDataKind.Memo, False, False, False, False, "m2", 0, "", Nothing, 0, 0)
        m = AccessorSync.FieldMappings(Tuple.Create(FieldKind.Company, "Alias"))
        Xunit.Assert.Null(m.Map) : Xunit.Assert.Null(m.MapToUpper) : Xunit.Assert.Null(m.LastNameMap)
        Xunit.Assert.Equal(1, m.MapLength)
        ' A second field of the same name is refused and the lock released.
        Dim ex = Xunit.Assert.Throws(Of Exception)(Function() AccessorSync.PersistRecordField("Nickname", FieldKind.Contact, FieldDataKind.Text, False, False, False, False, Nothing, 5, "", "", 0, 0))
        Xunit.Assert.Contains("already exists", ex.Message)
        Xunit.Assert.False(fw.Database.IsLocked)
        ' Templates: no field, no mapping.
        Xunit.Assert.True(AccessorSync.PersistRecordField("Home", FieldKind.Contact, FieldDataKind.PhoneTemplate, True, True, True, True, "m", 5, "u", "l", 1, 1))
        Xunit.Assert.True(AccessorSync.PersistRecordField("Postal", FieldKind.Group, FieldDataKind.AddressTemplate, True, True, True, True, "m", 5, "u", "l", 1, 1))
        Xunit.Assert.Equal("Work", AccessorSync.BuildAddressTemplate("Work", FieldKind.Company))
        ' fw.Templates holds the templates in the order they were created: Home, Postal, then Work
        ' from BuildAddressTemplate.
        Dim phone = DirectCast(fw.Templates(0), Act.Framework.Database.PhoneTemplate)
        Dim postal = DirectCast(fw.Templates(1), Act.Framework.Database.AddressTemplate)
        Dim work = DirectCast(fw.Templates(2), Act.Framework.Database.AddressTemplate)
        ' A phone template carries its name in Text, while an address template carries it in Name.
        Xunit.Assert.Equal({"Home", "Postal", "Work"}, {phone.Text, postal.Name, work.Name})
        Xunit.Assert.Equal({Act.Framework.Database.RecordType.Contact, Act.Framework.Database.RecordType.Group, Act.Framework.Database.RecordType.Company}, {phone.RecordType, postal.RecordType, work.RecordType})
        Xunit.Assert.Null(Field("Home", FieldKind.Contact))
        Xunit.Assert.False(AccessorSync.FieldMappings.ContainsKey(Tuple.Create(FieldKind.Group, "Postal")))
        Xunit.Assert.False(fw.Database.IsLocked)
        ' A template name the record type already has is refused, and the lock released.
        Xunit.Assert.Throws(Of InvalidOperationException)(Function() AccessorSync.BuildAddressTemplate("Postal", FieldKind.Group))
        Xunit.Assert.False(fw.Database.IsLocked)
        Xunit.Assert.Throws(Of InvalidOperationException)(Function() AccessorSync.PersistRecordField("Work", FieldKind.Company, FieldDataKind.AddressTemplate, False, False, False, False, Nothing, 0, "", "", 0, 0))
        Xunit.Assert.False(fw.Database.IsLocked)
        ' Renaming the display name, the field found by name or by display name.
        Xunit.Assert.Equal("Nick name", AccessorSync.SetFieldDisplayName("Nickname", "Nick name", FieldKind.Contact))
        Xunit.Assert.Equal("Alias name", AccessorSync.SetFieldDisplayName("Nick name", "Alias name", FieldKind.Contact))
        Xunit.Assert.Equal("Alias name", fd.DisplayName)
        ' An unknown field is not an error: the result is "".
        Xunit.Assert.Equal("", AccessorSync.SetFieldDisplayName("Unknown", "x", FieldKind.Contact))
        ' A failure returns its message, and the lock is released.
        Xunit.Assert.Contains("String", AccessorSync.SetFieldDisplayName("Nickname", New Object(), FieldKind.Contact))
        Xunit.Assert.False(fw.Database.IsLocked)
    End Sub

    <Xunit.Fact>
    Public Sub EachFieldDataKindMapsToItsDataType()
        ' Expected FieldDataType number for each FieldDataKind. Phone, Password and WholeNumber
        ' all map to 0.
        Dim table As New Dictionary(Of FieldDataKind, Integer) From {
            {FieldDataKind.ShortText, 8}, {FieldDataKind.Money, 11}, {FieldDataKind.Number, 16}, {FieldDataKind.Date, 6},
            {FieldDataKind.Address, 10}, {FieldDataKind.TrueFalse, 12}, {FieldDataKind.Currency, 13}, {FieldDataKind.Phone, 0},
            {FieldDataKind.Time, 9}, {FieldDataKind.LongText, 5}, {FieldDataKind.Percentage, 4}, {FieldDataKind.Memo, 1},
            {FieldDataKind.Text, 3}, {FieldDataKind.Decimal, 14}, {FieldDataKind.Link, 7}, {FieldDataKind.File, 2},
            {FieldDataKind.Password, 0}, {FieldDataKind.WholeNumber, 0}}
        For Each pair In table
            ' Gives each field a distinct name, such as "FMoney", so that all 18 can live under
            ' the Opportunity kind at once.
            Dim name = "F" & pair.Key.ToString()
            AccessorSync.PersistRecordField(name, FieldKind.Opportunity, pair.Key, False, False, False, False, Nothing, 10, "", "", 0, 0)
            Xunit.Assert.Equal(CType(pair.Value, Act.Framework.Database.FieldDataType), Field(name, FieldKind.Opportunity).FieldDataType)
        Next
    End Sub

    ' ---------------- phone numbers ----------------

    <Xunit.Fact>
    Public Sub PhoneNumberIsNormalized()
        ' "555-1234 x   " keeps only the number, and "555-1234 Extension" gives "". A formatted
        ' number and a two-digit number come back as they were passed.
        Xunit.Assert.Equal("555-1234", AccessorSync.NormalizePhoneNumber("555-1234 x   ", FieldKind.Contact))
        Xunit.Assert.Equal("", AccessorSync.NormalizePhoneNumber("555-1234 Extension", FieldKind.Contact))
        Xunit.Assert.Equal("(555) 123-4567", AccessorSync.NormalizePhoneNumber("(555) 123-4567", FieldKind.Company))
        Xunit.Assert.Equal("12", AccessorSync.NormalizePhoneNumber("12", FieldKind.Contact))
        Xunit.Assert.False(fw.Database.IsLocked)
    End Sub

    ' ---------------- length and .NET type ----------------

    <Xunit.Fact>
    Public Sub FieldLengthIsResolved()
        Dim notes = AddField("Notes", FieldKind.Contact, 1, New Act.Framework.Database.LengthAttribute(50))
        notes.DisplayName = "Remarks"
        AddField("Code", FieldKind.Contact, 3, New Act.Framework.Database.StringSizeAttribute(12))
        AddField("Region", FieldKind.Company, 1, New Act.Framework.Database.LengthAttribute(20))
        AddField("Subject", FieldKind.Activity, 1, New Act.Framework.Database.LengthAttribute(30))
        Xunit.Assert.Equal(50, AccessorSync.ResolveFieldLength("Notes", FieldKind.Contact))
        Xunit.Assert.Equal(20, AccessorSync.ResolveFieldLength("Region", FieldKind.Company))
        Xunit.Assert.Equal(30, AccessorSync.ResolveFieldLength("Subject", FieldKind.Activity))
        Xunit.Assert.Equal(0, AccessorSync.ResolveFieldLength("Unknown", FieldKind.Contact))
        ' No length: the database query fallback (its text hidden) fails and gives 0, and releases
        ' the pool's one connection.
        fw.ConnectionString = "Data Source=localhost," & Environment.GetEnvironmentVariable("TDS_STANDIN_PORT") & ";Initial Catalog=f;User ID=t;Password=t;Max Pool Size=1;Connect Timeout=2"
        Xunit.Assert.Equal(0, AccessorSync.ResolveFieldLength("Code", FieldKind.Contact))
        ' Opening a connection here proves the fallback returned the pool's only connection.
        Using c As New System.Data.SqlClient.SqlConnection(fw.ConnectionString)
            c.Open()
        End Using
        ' While the database is locked the descriptor lookup fails: contacts use their field
        ' accessors (by name, by display name, the string size), other kinds give 0.
        fw.Database.LockDatabase(Act.Framework.Database.DatabaseLockReason.None)
        Xunit.Assert.Equal(50, AccessorSync.ResolveFieldLength("Notes", FieldKind.Contact))
        Xunit.Assert.Equal(50, AccessorSync.ResolveFieldLength("Remarks", FieldKind.Contact))
        Xunit.Assert.Equal(12, AccessorSync.ResolveFieldLength("Code", FieldKind.Contact))
        Xunit.Assert.Equal(0, AccessorSync.ResolveFieldLength("Unknown", FieldKind.Contact))
        Xunit.Assert.Equal(0, AccessorSync.ResolveFieldLength("Region", FieldKind.Company))
        ' Unlocks again so that the rest of the fact runs with the database as before.
        fw.Database.UnlockDatabase()
        ' MapToClrType reads a property named by a hidden placeholder, which no field has.
        Xunit.Assert.Throws(Of MissingMemberException)(Function() AccessorSync.MapToClrType(Accessor(notes)))
    End Sub

    ' ---------------- field values ----------------

    <Xunit.Fact>
    Public Sub FieldValueIsWrittenConverted()
        AddField("Amount", FieldKind.Contact, 8)
        AddField("Visited", FieldKind.Contact, 10)
        ' The record type is passed by name as a string here, rather than as a FieldKind.
        Dim amount = AccessorSync.GetFieldDescriptorByFieldName("Amount", "contact", False, False)
        Dim visited = AccessorSync.GetFieldDescriptorByFieldName("Visited", "contact", False, False)
        ' The string "12.50" is converted to the Decimal 12.5 before it is stored.
        AccessorSync.ApplyFieldValue(contact, amount, "12.50")
        Xunit.Assert.Equal(12.5D, CDec(contact.Fields("Amount")))
        AccessorSync.ApplyFieldValue(contact, visited, #3/4/2020#)
        Xunit.Assert.Equal(#3/4/2020#, contact.Fields("Visited"))
        AccessorSync.ApplyFieldValue(contact, visited, #1/1/1900#)
        Xunit.Assert.Null(contact.Fields("Visited"))
        ' The case-mode write fails on this record, sets CaseModeFailed and falls back to SetValue.
        amount.AutoCaseMode = "Normal" : amount.EncryptionEnabled = True
        AccessorSync.ApplyFieldValue(contact, amount, "7")
        Xunit.Assert.Equal(7D, contact.Fields("Amount"))
        Xunit.Assert.True(AccessorSync.CaseModeFailed)
    End Sub

    <Xunit.Fact>
    Public Sub EachDataTypeHasItsClearValue()
        ' For each data type code 0 to 17: code 0 clears to False, codes 1–6, 16 and 17 clear to
        ' "", and every other code clears to Nothing.
        For code = 0 To 17
            Dim fd = Accessor(AddField("C" & code, FieldKind.Contact, code))
            Dim expected As Object = Nothing
            If code = 0 Then expected = False Else If {1, 2, 3, 4, 5, 6, 16, 17}.Contains(code) Then expected = ""
            ' "*", "" and Nothing all act as clear requests and give the same result.
            For Each clear In {"*", "", Nothing}
                ' Setting "x" first makes sure each clear is seen replacing a real value.
                contact.Fields("C" & code) = "x"
                AccessorSync.ApplyFieldValue(contact, fd, clear)
                Xunit.Assert.Equal(expected, contact.Fields("C" & code))
            Next
        Next
    End Sub

    <Xunit.Fact>
    Public Sub ValuesAreConvertedPerDataType()
        ' Builds an unsaved descriptor named "V" for any data type code, so the conversions can be
        ' tested without adding fields.
        Dim d = Function(code As Integer) Accessor(New Act.Framework.Database.FieldDescriptor("V", Act.Framework.Database.RecordType.Contact, CType(code, Act.Framework.Database.FieldDataType)))
        ' Dates 10, 12, 13: 1 Jan 1900 and years after 2200 are placeholders; 11 is not filtered.
        For Each code In {10, 12, 13}
            Xunit.Assert.Null(AccessorSync.ConvertToFieldValue(d(code), Nothing))
            Xunit.Assert.Null(AccessorSync.ConvertToFieldValue(d(code), #1/1/1900#))
            Xunit.Assert.Null(AccessorSync.ConvertToFieldValue(d(code), #3/5/2201#))
            Xunit.Assert.Null(AccessorSync.ConvertToFieldValue(d(code), "abc"))
            Xunit.Assert.Equal(#1/2/1900#, AccessorSync.ConvertToFieldValue(d(code), #1/2/1900#))
            ' Only 1 Jan 1900 is filtered, not the days around it, and 31 Dec 2200 still passes.
            ' Both limits are exact.
            Xunit.Assert.Equal(#12/31/2200#, AccessorSync.ConvertToFieldValue(d(code), #12/31/2200#))
        Next
        Xunit.Assert.Equal(#1/1/1900#, AccessorSync.ConvertToFieldValue(d(11), #1/1/1900#))
        Xunit.Assert.Null(AccessorSync.ConvertToFieldValue(d(11), "abc"))
        ' For code 0, text that does not parse as a Boolean and DBNull both give False, never
        ' Nothing.
        Xunit.Assert.Equal(True, AccessorSync.ConvertToFieldValue(d(0), "true"))
        Xunit.Assert.Equal(False, AccessorSync.ConvertToFieldValue(d(0), "abc"))
        Xunit.Assert.Equal(False, AccessorSync.ConvertToFieldValue(d(0), DBNull.Value))
        ' For code 9, a Double of 12.5 comes back as the Decimal 12.5.
        Xunit.Assert.Equal(12.5D, AccessorSync.ConvertToFieldValue(d(9), 12.5))
        Xunit.Assert.Null(AccessorSync.ConvertToFieldValue(d(8), "abc"))
        Xunit.Assert.Null(AccessorSync.ConvertToFieldValue(d(3), ""))
        Xunit.Assert.Null(AccessorSync.ConvertToFieldValue(d(7), DBNull.Value))
        Xunit.Assert.Equal("5", AccessorSync.ConvertToFieldValue(d(3), 5))
        Xunit.Assert.Equal("x", AccessorSync.ConvertToFieldValue(d(7), "x"))
        Xunit.Assert.Equal("5", AccessorSync.ConvertToFieldValue(d(15), 5))
    End Sub

    <Xunit.Fact>
    Public Sub RefusedWritesFallBack()
        ' A code 7 field, used to test writes that fail and fall back.
        Dim age = Accessor(AddField("Age", FieldKind.Contact, 7))
        ' Not a whole number: with no conversion mapped for the field the cut text is "" and the
        ' numeric fallback writes the leading number; a mapped conversion cuts to its length.
        AccessorSync.ApplyFieldValue(contact, age, "12abc", True)
        Xunit.Assert.Equal(12, contact.Fields("Age"))
        ' Too big for that fallback: with rethrow the caller hears of it.
        Xunit.Assert.Throws(Of FormatException)(Sub() AccessorSync.ApplyFieldValue(contact, age, "99999999999", True))
        ' The conversion list is matched by the data type code text "7" and "Contact". Its
        ' MaxLength of 2 cuts "34abc" to "34", which is stored as a String and not a number.
        AccessorSync.SourceRecords = New LookupContainer.FieldConversion() {New LookupContainer.FieldConversion("7", "Contact") With {.MaxLength = 2}}
        AccessorSync.ApplyFieldValue(contact, age, "34abc", True)
        Xunit.Assert.Equal("34", contact.Fields("Age"))
        ' Too long: the kind of the value is registered and the text cut to the field's length.
        Dim name = Accessor(AddField("Name", FieldKind.Contact, 3, New Act.Framework.Database.LengthAttribute(3)))
        ' This list replaces the earlier one, so only the code "3" conversion applies here.
        AccessorSync.SourceRecords = New LookupContainer.FieldConversion() {New LookupContainer.FieldConversion("3", "Contact") With {.MaxLength = 3}}
        AccessorSync.ApplyFieldValue(contact, name, "abcdef", True)
        Xunit.Assert.Equal("abc", contact.Fields("Name"))
        ' The refused write records the kind of the value under the data type code "3".
        Xunit.Assert.Equal(FieldKind.Text, AccessorSync.FieldKinds("3"))
        ' A failure while clearing is rethrown.
        Xunit.Assert.Throws(Of InvalidCastException)(Sub() AccessorSync.ApplyFieldValue(New Object(), name, "*", True))
    End Sub

    <Xunit.Fact>
    Public Sub RecordManagerIsAssigned()
        Dim user As New Act.Framework.Users.User With {.UserName = "ann"}
        Dim note As Object = New Act.Framework.Notes.Note(fw)
        ' For a note, the manager is recorded as the user's ID.
        AccessorSync.AssignRecordManager(note, user)
        Xunit.Assert.Equal(user.ID, DirectCast(note, Act.Framework.Notes.Note).RecordManagerID)
        ' The contact's Case label is emptied: contacts are left as they are.
        Dim c As Object = contact
        AccessorSync.AssignRecordManager(c, user)
        Xunit.Assert.Null(contact.RecordManager)
        ' A history is handled like a note and gets the user's ID as well.
        Dim history As Object = New Act.Framework.Histories.History(fw)
        AccessorSync.AssignRecordManager(history, user)
        Xunit.Assert.Equal(user.ID, DirectCast(history, Act.Framework.Histories.History).RecordManagerID)
        ' The manager has to be a User object: a user name given as a string fails the cast.
        Xunit.Assert.Throws(Of InvalidCastException)(Sub() AccessorSync.AssignRecordManager(note, "ann"))
    End Sub

    <Xunit.Fact>
    Public Sub UpdateAndReadByNameRunIntoHiddenNames()
        AddField("Phone", FieldKind.Contact, 3)
        contact.Fields("Phone") = "old"
        ' Every entity case of ApplyUpdate is an emptied label: the value is not written.
        AccessorSync.ApplyUpdate(contact, "Phone", "555", False, False, False)
        AccessorSync.ApplyUpdate(contact, " ", "555", False, False, False)
        Xunit.Assert.Equal("old", contact.Fields("Phone"))
        Dim ex = Xunit.Assert.Throws(Of Exception)(Sub() AccessorSync.ApplyUpdate(contact, Nothing, "555", False, True, False))
        Xunit.Assert.StartsWith("UpdateEntity failed at", ex.Message)
        AccessorSync.ApplyUpdate(contact, Nothing, "555", False, False, False)
        ' ResolveFieldValue reads members named by hidden strings: Nothing, silently or after a message.
        Xunit.Assert.Null(AccessorSync.ResolveFieldValue(contact, "Phone", True))
        System.Windows.Forms.Application.Exit()
        Xunit.Assert.Null(AccessorSync.ResolveFieldValue(contact, "Phone"))
    End Sub

    <Xunit.Fact>
    Public Sub TypesAndValuesAreCategorized()
        ' The type names are compared with hidden strings, so every type is Text.
        For Each t In {GetType(String), GetType(Integer), GetType(Double), GetType(Date), GetType(Boolean), GetType(Guid)}
            ' Each of the six types, from String to Guid, comes back as Text.
            Xunit.Assert.Equal(FieldDataKind.Text, AccessorSync.GetTypeCategory(t))
        Next
        Xunit.Assert.Equal(FieldDataKind.Text, AccessorSync.GetValueCategory("a"))
        ' Values are categorized by their runtime type: Integer, Double, Date and Boolean each get
        ' their own kind, while Long and Nothing fall back to Text.
        Xunit.Assert.Equal(FieldDataKind.WholeNumber, AccessorSync.GetValueCategory(1))
        Xunit.Assert.Equal(FieldDataKind.Number, AccessorSync.GetValueCategory(1.5))
        Xunit.Assert.Equal(FieldDataKind.DateValue, AccessorSync.GetValueCategory(Now))
        Xunit.Assert.Equal(FieldDataKind.Flag, AccessorSync.GetValueCategory(True))
        Xunit.Assert.Equal(FieldDataKind.Text, AccessorSync.GetValueCategory(1L))
        Xunit.Assert.Equal(FieldDataKind.Text, AccessorSync.GetValueCategory(Nothing))
    End Sub

    ' ---------------- record access ----------------

    <Xunit.Fact>
    Public Sub AccessorsAreMatchedButNotStored()
        ' Two accessors, one of each kind, so that the sync has entries to match names against.
        fw.Accessors.Add(New Act.Framework.Contacts.Accessor With {.Name = "Sales", .Kind = "Team"})
        fw.Accessors.Add(New Act.Framework.Contacts.Accessor With {.Name = "Ann", .Kind = "User"})
        ' An empty Object() array of names goes through without error.
        AccessorSync.SyncContactAccessors(New Object() {}, contact)
        ' The names must come as an Object() array once there are accessors to match.
        Xunit.Assert.Throws(Of InvalidCastException)(Sub() AccessorSync.SyncContactAccessors("Sales", contact, False, True, False))
        Xunit.Assert.Throws(Of InvalidCastException)(Sub() AccessorSync.SyncContactAccessors(New Integer() {1}, contact, False, True, False))
    End Sub
End Class
End Namespace
