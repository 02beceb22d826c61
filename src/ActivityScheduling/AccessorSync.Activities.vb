Namespace ActivityScheduling
    Partial Friend Module AccessorSync

        ' ---------------- AccessorSync.3.vb (activity template wrappers) ----------------
        Public Function GetActivityManager(ByVal framework As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function CreateActivityTemplate(ByVal activityManager As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function GetLength(ByVal text As Object) As Integer
            Throw New NotImplementedException()
        End Function
        Public Function FileExists(ByVal path As Object) As Boolean
            Throw New NotImplementedException()
        End Function
        Public Function CreateAttachment(ByVal attachmentManager As Object, ByVal mate As Act.Framework.SupplementalFiles.AttachmentMate, ByVal path As Object, ByVal displayName As Object, ByVal flag As Boolean) As Object
            Throw New NotImplementedException()
        End Function
        Public Function GetAttachmentManager(ByVal framework As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function GetFileName(ByVal path As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function GetWorkFolder() As Object
            Throw New NotImplementedException()
        End Function
        Public Function ReplaceText(ByVal text As Object, ByVal find As Object, ByVal replacement As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function GetExtension(ByVal path As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function MidText(ByVal text As Object, ByVal start As Integer, ByVal length As Integer) As Object
            Throw New NotImplementedException()
        End Function
        Public Function GetDirectoryName(ByVal path As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Sub AddAttachment(ByVal template As Object, ByVal attachment As Object)
            Throw New NotImplementedException()
        End Sub
        Public Sub SetNotes(ByVal template As Object, ByVal notes As String)
            Throw New NotImplementedException()
        End Sub
        Public Sub SetStartTime(ByVal template As Object, ByVal value As Date)
            Throw New NotImplementedException()
        End Sub
        Public Sub SetEndTime(ByVal template As Object, ByVal value As Date)
            Throw New NotImplementedException()
        End Sub
        Public Sub SetActivityType(ByVal template As Object, ByVal activityType As Object)
            Throw New NotImplementedException()
        End Sub
        Public Function GetActivityType(ByVal template As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function GetStandardActivityType(ByVal activityManager As Object, ByVal kind As Act.Framework.Activities.StandardActivityType) As Object
            Throw New NotImplementedException()
        End Function
        Public Sub SetAutoFollowup(ByVal template As Object, ByVal value As Boolean)
            Throw New NotImplementedException()
        End Sub
        Public Sub SetNoSkipWeekend(ByVal template As Object, ByVal value As Boolean)
            Throw New NotImplementedException()
        End Sub
        Public Sub SetNextDays(ByVal template As Object, ByVal days As Integer)
            Throw New NotImplementedException()
        End Sub
        Public Function GetUserName(ByVal user As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function FindUser(ByVal userManager As Object, ByVal name As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function GetUserManager(ByVal framework As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function ContainsText(ByVal text As Object, ByVal find As Object) As Boolean
            Throw New NotImplementedException()
        End Function
        Public Function SplitText(ByVal text As Object, ByVal separators As Char()) As Object
            Throw New NotImplementedException()
        End Function
        Public Function FindUserByKey(ByVal key As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function GetCurrentUser(ByVal framework As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function GetAllUsers(ByVal userManager As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function GetItem(ByVal list As Object, ByVal index As Integer) As Object
            Throw New NotImplementedException()
        End Function
        Public Function GetContactsByID(ByVal contactManager As Object, ByVal sort As Object, ByVal ids As Guid()) As Object
            Throw New NotImplementedException()
        End Function
        Public Function GetContactManager(ByVal framework As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function GetContactId(ByVal user As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function LowerText(ByVal text As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function TrimText(ByVal text As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function GetDisplayName(ByVal user As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function GetUserId(ByVal user As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function GetContactName(ByVal contact As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function FindContactByField(ByVal fieldName As Object, ByVal value As Object, ByVal op As Act.Framework.Lookups.OperatorEnum) As Act.Framework.Contacts.Contact
            Throw New NotImplementedException()
        End Function
        Public Function GetCount(ByVal list As Object) As Integer
            Throw New NotImplementedException()
        End Function
        Public Function GetId(ByVal item As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Sub AddContact(ByVal contacts As Object, ByVal contact As Object)
            Throw New NotImplementedException()
        End Sub
        Public Function GetTemplateContacts(ByVal template As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function GetPriority(ByVal activityManager As Object, ByVal priorityName As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function GetGrantor(ByVal calendarDelegateManager As Object, ByVal userId As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function GetCalendarDelegateManager(ByVal framework As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Sub SetScheduledBy(ByVal template As Object, ByVal grantor As Object)
            Throw New NotImplementedException()
        End Sub
        Public Sub SetScheduledFor(ByVal template As Object, ByVal userId As Guid)
            Throw New NotImplementedException()
        End Sub
        Public Sub SetPriority(ByVal template As Object, ByVal priority As Object)
            Throw New NotImplementedException()
        End Sub
        Public Sub SetFollowupNotes(ByVal template As Object, ByVal notes As String)
            Throw New NotImplementedException()
        End Sub
        Public Sub SetUseLastConnectedPC(ByVal template As Object, ByVal value As Boolean)
            Throw New NotImplementedException()
        End Sub
        Public Sub SetUsers(ByVal template As Object, ByVal users As Object)
            Throw New NotImplementedException()
        End Sub
        Public Sub SetRegarding(ByVal template As Object, ByVal regarding As Object)
            Throw New NotImplementedException()
        End Sub
        Public Sub SetAttachFileName(ByVal template As Object, ByVal fileName As String)
            Throw New NotImplementedException()
        End Sub
        Public Function GetCollectionCount(ByVal collection As Object) As Integer
            Throw New NotImplementedException()
        End Function
        Public Function GetGrantorContactId(ByVal grantor As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Sub SaveTemplate(ByVal template As Object)
            Throw New NotImplementedException()
        End Sub
        Public Function GetMessage(ByVal ex As Exception) As String
            Throw New NotImplementedException()
        End Function
        Public Function GetStackTrace(ByVal ex As Exception) As String
            Throw New NotImplementedException()
        End Function
        Public Function GetRegardingItem(ByVal list As Object, ByVal index As Integer) As Object
            Throw New NotImplementedException()
        End Function
        Public Function GetUserItem(ByVal list As Object, ByVal index As Integer) As Object
            Throw New NotImplementedException()
        End Function
        Public Function GetOpportunityItem(ByVal list As Object, ByVal index As Integer) As Object
            Throw New NotImplementedException()
        End Function
        Public Function GetOpportunityId(ByVal opportunity As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function CreateActivityRecord(ByVal contactIds As Object, ByVal regardingIds As Object, ByVal userIds As Object,
                                             ByVal startDate As DateTime, ByVal dueDate As DateTime, ByVal subject As Object,
                                             ByVal notes As Object, ByVal flag8 As Boolean, ByVal flag9 As Boolean, ByVal count10 As Integer,
                                             ByVal attachFileName As String, ByVal followupSubject As String,
                                             ByVal activityDelegate As String, ByVal useLastConnectedPC As Boolean,
                                             ByVal followupNotes As String, ByVal priority As String,
                                             ByVal grantorDelegate As Act.Framework.Users.User, ByVal grantor As Act.Framework.Users.User,
                                             ByVal opportunityList As Act.Framework.Opportunities.OpportunityList,
                                             ByVal attachFromAttachmentIdWithFileName As String) As Act.Framework.Activities.Activity
            Throw New NotImplementedException()
        End Function


    End Module
End Namespace
