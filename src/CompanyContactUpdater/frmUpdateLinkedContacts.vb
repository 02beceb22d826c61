Namespace CompanyContactUpdater
    ''' <summary>
    ''' The manual update: copies the values of each company's linked fields to the contacts linked
    ''' to that company.
    ''' </summary>
    Public Class frmUpdateLinkedContacts

        ''' <summary>
        ''' Set by the caller before the form is shown. It only adds a suffix to the title in Load.
        ''' </summary>
        Public Property TrialMode As Boolean
        ''' <summary>
        ''' When True, the Update button only reports the expiry and writes nothing.
        ''' </summary>
        Public Property Expired As Boolean

        Private Sub frmUpdateLinkedContacts_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
            If TrialMode Then Me.Text &= " (Trial)"
        End Sub

        Private Sub btnUpdate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUpdate.Click
            If Expired Then
                lblStatus.Text = "The licence has expired; no contacts were updated."
                Return
            End If
            ' The update runs on the UI thread, so the form stays unresponsive until every company
            ' has been processed.
            lblStatus.Text = UpdateLinkedContacts() & " contact(s) updated."
        End Sub

        Private Sub btnClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnClose.Click
            Me.Close()
        End Sub

        ''' <summary>
        ''' For every company of the open database, writes the values of its linked fields into the
        ''' contacts linked to it and saves them. Returns the number of contacts saved.
        ''' </summary>
        Friend Function UpdateLinkedContacts() As Integer
            Dim fw As Act.Framework.ActFramework = ActivityScheduling.AccessorSync.GetFramework()
            Dim companyFields As Act.Framework.Database.FieldDescriptorCollection = fw.Fields.GetFields(Act.Framework.Database.RecordType.Company)
            Dim contactFields As Act.Framework.Database.FieldDescriptorCollection = fw.Fields.GetFields(Act.Framework.Database.RecordType.Contact)
            Dim updated As Integer = 0

            For Each company As Act.Framework.Companies.Company In fw.GetRecords(Of Act.Framework.Companies.Company)()
                ' Contacts are found by matching their AccountID field against the company's ID as
                ' text.
                Dim contacts As Act.Framework.Contacts.ContactList = ActivityScheduling.AccessorSync.FindContacts(New Object() {"AccountID"}, New Object() {company.ID.ToString()}, New Object() {0}, New Object() {0}, New Object() {False}, New Object() {False})

                For Each contact As Act.Framework.Contacts.Contact In contacts
                    For i As Integer = 0 To companyFields.Count - 1
                        Dim companyField As Act.Framework.Database.FieldDescriptor = companyFields(i)
                        ' Company fields with no linked contact field are skipped, so only linked
                        ' fields are copied.
                        If String.IsNullOrEmpty(companyField.LinkedField) Then Continue For
                        ' The contact field is looked up by the name held in the company field's
                        ' LinkedField.
                        Dim contactField As Act.Framework.Database.FieldDescriptor = contactFields(companyField.LinkedField)

                        Dim value As Object = New Act.Framework.Companies.CompanyFieldDescriptor(companyField).GetValue(company)
                        ' The value is read from the company through a company descriptor and
                        ' written to the contact through a contact descriptor, both wrapping the
                        ' matched fields.
                        ActivityScheduling.AccessorSync.ApplyFieldValue(contact, New Act.Framework.Contacts.ContactFieldDescriptor(contactField), value)
                    Next
                    ' Every contact returned by the search is saved and counted once, even when no
                    ' company field is linked.
                    contact.Update()
                    updated += 1
                Next
            Next

            Return updated
        End Function
    End Class
End Namespace
