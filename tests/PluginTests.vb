Imports Xunit

''' <summary>The plug-in as the host drives it: load, logon, the Tools menu command, the dialog, logoff, unload.</summary>
<Collection("Framework")>
Public Class PluginTests
    Private Const ToolsMenu As String = "act-ui://com.act/application/menu/tools"
    Private ReadOnly fw As New Act.Framework.ActFramework()
    Private ReadOnly app As Act.UI.ActApplication
    Private ReadOnly plugin As New CompanyContactUpdater.CompanyContactUpdater()
    Private ReadOnly companyA, companyB As Act.Framework.Companies.Company
    Private ReadOnly loose As Act.Framework.Contacts.Contact

    ''' <summary>
    ''' Sample database: company fields Industry and Region are linked to the contact fields of the
    ''' same names, Notes is not; A has two contacts, B one, and one contact belongs to no company.
    ''' </summary>
    Public Sub New()
        For Each rt In {Act.Framework.Database.RecordType.Company, Act.Framework.Database.RecordType.Contact}
            For Each name In {"Industry", "Region", "Notes"}
                Dim fd As New Act.Framework.Database.FieldDescriptor(name, rt, CType(1, Act.Framework.Database.FieldDataType))
                fd.Attributes(0) = New Act.Framework.Database.LengthAttribute(50) ' a new text field starts with its LengthAttribute
                If rt = Act.Framework.Database.RecordType.Company AndAlso name <> "Notes" Then fd.LinkedField = name
                fw.Fields.Save(fd)
            Next
        Next
        companyA = NewCompany("Software", "North")
        companyB = NewCompany("Farming", "South")
        NewContact(companyA.ID) : NewContact(companyA.ID) : NewContact(companyB.ID)
        loose = NewContact(Guid.Empty)
        app = New Act.UI.ActApplication(fw)
    End Sub

    Private Function NewCompany(ByVal industry As String, ByVal region As String) As Act.Framework.Companies.Company
        Dim c As New Act.Framework.Companies.Company(fw)
        c.Fields("Industry") = industry : c.Fields("Region") = region : c.Fields("Notes") = "company note"
        c.Update()
        Return c
    End Function

    Private Function NewContact(ByVal companyId As Guid) As Act.Framework.Contacts.Contact
        Dim c As New Act.Framework.Contacts.Contact(fw) With {.CompanyID = companyId}
        c.Fields("Industry") = "old" : c.Fields("Region") = "old" : c.Fields("Notes") = "old"
        c.Update()
        Return c
    End Function

    Private Function MenuItem() As Act.UI.CommandBarControl
        Return app.Explorer.CommandBarCollection("act-ui://com.act/application/menu").ControlCollection(CompanyContactUpdater.CompanyContactUpdater.MenuName)
    End Function

    Private Function ContactValues() As String()
        Return fw.GetRecords(Of Act.Framework.Contacts.Contact)().Select(Function(c) CStr(c.Fields("Industry") & "/" & c.Fields("Region") & "/" & c.Fields("Notes"))).ToArray()
    End Function

    <Fact>
    Public Sub MenuItemExistsOnlyWhileLoggedOn()
        plugin.OnLoad(app)
        Assert.Same(app, Host.ApplicationHost.GetApplicationInstance())
        Assert.Null(MenuItem())

        app.Logon()
        Dim item As Act.UI.CommandBarControl = MenuItem()
        Assert.IsType(Of Act.UI.CommandBarButton)(item)
        Assert.Equal("Update Company Linked Contacts...", item.Text)
        Assert.Contains(item, app.Explorer.CommandBarCollection("act-ui://com.act/application/menu").ControlCollection(ToolsMenu).SubItems)
        Assert.True(app.IsCommandRegistered(CompanyContactUpdater.CompanyContactUpdater.MenuName))

        app.Logoff()
        Assert.Null(MenuItem())
        Assert.False(app.IsCommandRegistered(CompanyContactUpdater.CompanyContactUpdater.MenuName))
        Assert.NotNull(app.Explorer.CommandBarCollection("act-ui://com.act/application/menu").ControlCollection(ToolsMenu))
        app.Logoff()

        app.Logon()
        Assert.NotNull(MenuItem())
        plugin.OnUnLoad()
        Assert.Null(MenuItem())
        Assert.False(app.IsCommandRegistered(CompanyContactUpdater.CompanyContactUpdater.MenuName))
        plugin.OnUnLoad()
        app.Logoff()
        Assert.Throws(Of InvalidOperationException)(Sub() app.RunCommand(CompanyContactUpdater.CompanyContactUpdater.MenuName))
    End Sub

    ''' <summary>
    ''' The licence stand-in refuses; the plug-in calls Application.Exit() and still registers the
    ''' command, so the dialog the command opens is cancelled at once instead of waiting for the user.
    ''' A timer closes whatever dialog waits.
    ''' </summary>
    <Fact>
    Public Sub LicenceRefusalCancelsTheDialog()
        Dim licence = CompanyContactUpdater.QLicenseManager.GetInstance
        licence.Initialize()
        Assert.False(licence.IsActivated)

        Dim ticks As Integer = 0
        Using t As New System.Windows.Forms.Timer With {.Interval = 500}
            AddHandler t.Tick, Sub(sender, e)
                                   ticks += 1
                                   For Each f In System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form)().ToList()
                                       f.Close()
                                   Next
                               End Sub
            t.Start()
            ' Each Application.Exit() cancels one later modal loop of its thread: use up those left
            ' by earlier logons on this thread, until a dialog waits for the timer.
            Dim showProbe = Sub()
                                Using probe As New System.Windows.Forms.Form()
                                    probe.ShowDialog()
                                End Using
                            End Sub
            Do
                showProbe()
            Loop While ticks = 0

            plugin.OnLoad(app)
            app.Logon()
            Assert.NotNull(MenuItem())
            ticks = 0
            app.RunCommand(CompanyContactUpdater.CompanyContactUpdater.MenuName)
            Assert.Equal(0, ticks)
            ' The dialog used up the cancellation: the next modal loop waits until the timer closes it.
            showProbe()
            Assert.Equal(1, ticks)
        End Using
        Assert.Equal({"old/old/old", "old/old/old", "old/old/old", "old/old/old"}, ContactValues())
        plugin.OnUnLoad()
    End Sub

    ''' <summary>Behind the licence check: the dialog's Update copies each company's linked values to its contacts.</summary>
    <Fact>
    Public Sub DialogUpdateCopiesLinkedCompanyValues()
        plugin.OnLoad(app)
        app.Logon()
        Dim f As New CompanyContactUpdater.frmUpdateLinkedContacts()
        f.Show()
        Assert.Equal("Update Company Linked Contacts", f.Text)
        f.btnUpdate.PerformClick()
        Assert.Equal({"Software/North/old", "Software/North/old", "Farming/South/old", "old/old/old"}, ContactValues())
        Assert.Equal("3 contact(s) updated.", f.lblStatus.Text)
        f.btnClose.PerformClick()
        Assert.True(f.IsDisposed)
        plugin.OnUnLoad()
    End Sub

    ''' <summary>When Expired is set the update is refused with a message and nothing changes; TrialMode shows in the caption.</summary>
    <Fact>
    Public Sub DialogRefusesUpdateWhenExpired()
        plugin.OnLoad(app)
        app.Logon()
        Dim f As New CompanyContactUpdater.frmUpdateLinkedContacts With {.TrialMode = True, .Expired = True}
        f.Show()
        Assert.Equal("Update Company Linked Contacts (Trial)", f.Text)
        f.btnUpdate.PerformClick()
        Assert.Equal("The licence has expired; no contacts were updated.", f.lblStatus.Text)
        Assert.Equal({"old/old/old", "old/old/old", "old/old/old", "old/old/old"}, ContactValues())
        f.Close()
        Assert.True(f.IsDisposed)
        plugin.OnUnLoad()
    End Sub
End Class
