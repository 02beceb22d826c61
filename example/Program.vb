''' <summary>
''' The host's part: a small sample database in the stand-in framework, the application, then the
''' plug-in loaded, a logon, the Tools menu command run as its menu item would, a logoff and the unload.
''' </summary>
Module Program
    Sub Main()
        Dim fw As New Act.Framework.ActFramework() With {.DatabaseName = "Sample"}
        ' Company fields Industry and Region are linked to the contact fields of the same names.
        For Each rt In {Act.Framework.Database.RecordType.Company, Act.Framework.Database.RecordType.Contact}
            For Each name In {"Industry", "Region"}
                Dim fd As New Act.Framework.Database.FieldDescriptor(name, rt, CType(1, Act.Framework.Database.FieldDataType))
                fd.Attributes(0) = New Act.Framework.Database.LengthAttribute(50) ' a new text field starts with its LengthAttribute
                If rt = Act.Framework.Database.RecordType.Company Then fd.LinkedField = name
                fw.Fields.Save(fd)
            Next
        Next
        For Each sample In {({"Software", "North", "Ann", "Bob"}), ({"Farming", "South", "Cid", "Dee"})}
            Dim company As New Act.Framework.Companies.Company(fw)
            company.Fields("Industry") = sample(0) : company.Fields("Region") = sample(1)
            company.Update()
            For Each person In sample.Skip(2)
                Dim contact As New Act.Framework.Contacts.Contact(fw) With {.CompanyID = company.ID, .FullName = person}
                contact.Update()
            Next
        Next
        Dim owner As Act.Framework.Contacts.Contact = fw.GetRecords(Of Act.Framework.Contacts.Contact)()(0)
        fw.Users.Add(New Act.Framework.Users.User With {.UserName = "ann", .DisplayName = "Ann", .ContactID = owner.ID})
        fw.CurrentUser = fw.Users.GetAllUsers()(0)

        Dim app As New Act.UI.ActApplication(fw)
        Dim plugin As New CompanyContactUpdater.CompanyContactUpdater()
        plugin.OnLoad(app)
        Console.WriteLine("Plug-in loaded.")

        app.Logon()
        Dim tools As Act.UI.CommandBarControl = app.Explorer.CommandBarCollection(Act.UI.ActApplication.MenuBarName).ControlCollection(Act.UI.ActApplication.ToolsMenuName)
        Console.WriteLine("Logged on as " & fw.CurrentUser.DisplayName & ". Tools menu: " & String.Join(", ", tools.SubItems.Select(Function(c) c.Text)))

        ' With the licence refused, the plug-in's own Application.Exit() cancels this modal dialog.
        app.RunCommand(CompanyContactUpdater.CompanyContactUpdater.MenuName)
        Console.WriteLine("Ran the Tools menu command " & CompanyContactUpdater.CompanyContactUpdater.MenuName & ".")
        For Each contact In fw.GetRecords(Of Act.Framework.Contacts.Contact)()
            Console.WriteLine("  " & contact.FullName & ": Industry=" & CStr(contact.Fields("Industry")) & ", Region=" & CStr(contact.Fields("Region")))
        Next

        app.Logoff()
        Console.WriteLine("Logged off. Tools menu items: " & tools.SubItems.Count)
        plugin.OnUnLoad()
        Console.WriteLine("Plug-in unloaded.")
    End Sub
End Module
