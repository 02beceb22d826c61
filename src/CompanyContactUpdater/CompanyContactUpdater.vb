' Adds a Tools menu command to the Act host that opens a form for updating company linked
' contacts. OnLoad stores the application in ApplicationHost, registers its framework with
' AccessorSync and subscribes to the logon and logoff events. After each logon the license manager
' is initialized, then the menu command and a database-lock handler are registered. Before logoff
' both are removed, so the command exists only during a logged-on session. The command opens
' frmUpdateLinkedContacts as a modal dialog, passing it the trial and expired flags.
Imports System.Windows.Forms
Imports Act.Framework
Imports Act.Framework.Database
Imports Act.UI
Imports Act.UI.Core
Imports Host
Imports ActivityScheduling

Namespace CompanyContactUpdater
    Public Class CompanyContactUpdater
        Implements Act.UI.IPlugin

        ''' <summary>
        ''' This string is both the command name and the menu path. The text before its last slash
        ''' names the parent menu that the button is added under.
        ''' </summary>
        Public Const MenuName As String = "act-ui://com.act/application/menu/tools/updatelinkedcontacts"
        Public Const DisplayName As String = "Update Company Linked Contacts..."

        ''' <summary>
        ''' Copied onto each form that StartUpdate opens, as is _expired.
        ''' </summary>
        Private _TrialMode As Boolean = False

        Private _expired As Boolean = False

        Public Sub OnLoad(ByVal App As Act.UI.ActApplication) Implements Act.UI.IPlugin.OnLoad
            Try
                ' This has to run first, because every later call reaches the application through
                ' ApplicationHost.GetApplicationInstance.
                ApplicationHost.SetApplication(App)
                AccessorSync.RegisterFramework(ApplicationHost.GetApplicationInstance().ActFramework)

                AddHandler ApplicationHost.GetApplicationInstance().AfterLogon, AddressOf ac_AfterLogon

                AddHandler ApplicationHost.GetApplicationInstance().BeforeLogoff, AddressOf OnBeforeLogoff
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' RevokeCommand catches its own errors, so this outer Try only guards the call itself.
        ''' </summary>
        Public Sub OnUnLoad() Implements Act.UI.IPlugin.OnUnLoad
            Try
                ' clean up the menu
                RevokeCommand(MenuName)
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Runs on every logon. OnBeforeLogoff removes the command and the lock handler, so each
        ''' session registers them again.
        ''' </summary>
        Private Sub ac_AfterLogon(ByVal e As Object, ByVal o As EventArgs)
            Try
                Dim m = QLicenseManager.GetInstance
                m.Initialize()

                ' Application.Exit requests shutdown but then returns, so the registration below
                ' still runs in this call.
                If Not m.IsActivated Then Application.Exit()

                ' add a command handler for the non-grid menu
                RegisterCommandAction(MenuName, DisplayName, AddressOf StartUpdate)

                ' RemoveHandler in OnBeforeLogoff undoes this, using the same cast path.
                AddHandler DirectCast(ApplicationHost.GetApplicationInstance().ActFramework, ActFramework).Database.BeforeDatabaseLock, AddressOf OnDatabaseLock

            Catch ex As Exception
                ' Logon errors are shown to the user, as are the update command's; the other
                ' handlers ignore them.
                MessageBox.Show(ex.Message)
            End Try
        End Sub

        Private Sub OnBeforeLogoff(ByVal sender As Object, ByVal e As EventArgs)
            RevokeCommand(MenuName)
            RemoveHandler DirectCast(ApplicationHost.GetApplicationInstance().ActFramework, ActFramework).Database.BeforeDatabaseLock, AddressOf OnDatabaseLock
        End Sub

#Region "User Interface"

        Private Sub RegisterCommandAction(ByVal name As String, ByVal display As String, ByVal method As CommandHandler)
            Dim parent = ApplicationHost.GetApplicationInstance().Explorer.CommandBarCollection("act-ui://com.act/application/menu").ControlCollection(GetCommandBarParent(name))
            ' The button is given name, the same string under which the command is registered on
            ' the next line.
            Dim m As New CommandBarButton(display, display, Nothing, name, Nothing, Nothing)
            ApplicationHost.GetApplicationInstance().RegisterCommand(name, method, RegisterType.MenuItem)

            DirectCast(parent, CommandBarControl).AddSubItem(m)
        End Sub

        Private Function NotFound(ByVal name As String) As Boolean
            Return ApplicationHost.GetApplicationInstance().Explorer.CommandBarCollection("act-ui://com.act/application/menu").ControlCollection(name) Is Nothing
        End Function

        Private Function GetCommandBarParent(ByVal name As String) As String
            ' For example, "a/b/c" yields "a/b". A name with no slash makes LastIndexOf return -1,
            ' and Substring then throws.
            Return name.Substring(0, name.LastIndexOf("/"))
        End Function

        ''' <summary>
        ''' Revokes the host command, detaches the button from its parent menu, then removes it from
        ''' the command bar collection. Any failure is swallowed, so a later call finds the items
        ''' already gone and ends quietly.
        ''' </summary>
        Private Sub RevokeCommand(ByVal name As String)
            Try
                ApplicationHost.GetApplicationInstance().RevokeCommand(name)

                Dim mc As CommandBarControl = ApplicationHost.GetApplicationInstance().Explorer.CommandBarCollection("act-ui://com.act/application/menu").ControlCollection(name)
                DirectCast(ApplicationHost.GetApplicationInstance().Explorer.CommandBarCollection("act-ui://com.act/application/menu").ControlCollection(GetCommandBarParent(name)), CommandBarControl).RemoveSubItem(mc)

                Dim button As CommandBarButton = DirectCast(ApplicationHost.GetApplicationInstance().Explorer.CommandBarCollection("act-ui://com.act/application/menu").ControlCollection(name), CommandBarButton)
                ApplicationHost.GetApplicationInstance().Explorer.CommandBarCollection.Remove(button)
            Catch ex As Exception
            End Try
        End Sub

        Private Sub OnDatabaseLock(ByVal sender As Object, ByVal e As DatabaseLockInformation)

        End Sub

        ''' <summary>
        ''' Start a manual update
        ''' </summary>
        Private Sub StartUpdate(ByVal commandName As String)
            Try
                Dim u As New frmUpdateLinkedContacts()

                u.TrialMode = _TrialMode
                u.Expired = _expired

                ' ShowDialog blocks until the form closes. A form shown modally is not disposed on
                ' close, so it is disposed here.
                u.ShowDialog()
                u.Dispose()

            Catch ex As Exception
                MessageBox.Show(ex.Message)
            End Try
        End Sub

#End Region

    End Class
End Namespace
