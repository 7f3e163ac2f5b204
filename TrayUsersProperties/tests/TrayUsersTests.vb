Imports System.Collections.Generic
Imports System.DirectoryServices
Imports System.DirectoryServices.ActiveDirectory
Imports System.Linq
Imports System.Reflection
Imports System.Windows.Forms
Imports Tray_Users.Properties
Imports Xunit

' Runs against the stand-in domain EXAMPLE.TEST (stubs/ad-dc): alice, bob and dave are enabled
' users (dave's cn is Dave Jones), carol is disabled and locked out, and three wrong passwords lock
' an account.
Public Class TrayUsersTests

    ''' <summary>
    ''' Each value is Nothing when its environment variable is unset.
    ''' </summary>
    Private Shared ReadOnly Admin As String = Environment.GetEnvironmentVariable("AD_ADMIN")
    Private Shared ReadOnly AdminPassword As String = Environment.GetEnvironmentVariable("AD_PASSWORD")
    Private Shared ReadOnly UserPassword As String = Environment.GetEnvironmentVariable("AD_USER_PASSWORD")

    Private Shared Function CanLogOn(ByVal user As String, ByVal password As String) As Boolean
        Try
            ' Reading NativeObject forces a bind with these credentials, and any exception counts
            ' as a failed logon; "@example.test" is appended, so callers pass bare account names.
            Dim o As Object = New DirectoryEntry("LDAP://dc1.example.test", user + "@example.test", password).NativeObject
            Return True
        Catch
            Return False
        End Try
    End Function

    Private Shared Sub LockOut(ByVal user As String)
        ' Each failed bind counts toward the account's lockout.
        For i As Integer = 1 To 3
            CanLogOn(user, "wrong")
        Next
    End Sub

    ' Runs action, closing each message box and balloon tip that it shows; returns their texts.
    Private Shared Function MessagesShownBy(ByVal action As Action) As List(Of String)
        Dim shown As New List(Of String)
        Dim collect As Action = Sub()
                                    ' The list is copied first because closing a form while
                                    ' enumerating OpenForms would change that collection.
                                    For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                        ' Message boxes are found through a private msgbox_text
                                        ' field on their form type, and balloon tips by the window
                                        ' type name, whose text is the form's Text.
                                        Dim text As FieldInfo = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                                        If text IsNot Nothing OrElse f.GetType().Name = "BalloonWindow" Then
                                            shown.Add(If(text Is Nothing, f.Text, CStr(text.GetValue(f))))
                                            f.Close()
                                        End If
                                    Next
                                End Sub
        ' The timer's ticks run in the message loop of any modal box that action shows, so a
        ' blocking message box is collected and closed every 100 ms.
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub() collect()
        timer.Start()
        action()
        timer.Dispose()
        ' One last pass catches whatever is still open after action returns.
        collect()
        Return shown
    End Function

    <Fact>
    Public Sub TrayMenuListsLockedOutAccounts()
        Dim form As New DomainSwitcherForm
        Dim menu As ContextMenuStrip = form.TrayIcon.ContextMenuStrip
        Dim names As Func(Of String()) = Function() menu.Items.Cast(Of ToolStripItem)().Select(Function(i) i.Text).ToArray()
        ' The separator has the text "" and is skipped along with the fixed entries, so every
        ' account already locked is unlocked first and the menu starts with no accounts.
        For Each name As String In names().Where(Function(n) n <> "" AndAlso n <> "Options..." AndAlso n <> "Exit")
            Assert.True(New AccountManager().UnlockAccount(Domain.GetCurrentDomain().DomainControllers(0), name, Admin, AdminPassword))
        Next

        ' Show raises Opening, which runs RefreshMenu and rebuilds the items.
        menu.Show()
        menu.Close()
        Assert.Equal({"Options...", "Exit"}, names())

        LockOut("dave")
        LockOut("alice")
        menu.Show()
        menu.Close()
        ' Dave is locked first, but the expected menu lists alice before dave.
        Assert.Equal({"alice", "dave", "", "Options...", "Exit"}, names())
        ' Only the tray icon is disposed, so no icon stays in the tray after the test.
        form.TrayIcon.Dispose()
    End Sub

    <Fact>
    Public Sub UnlockAccountWorksOnlyWithAnAdministratorsCredentials()
        Dim dc As DomainController = Domain.GetCurrentDomain().DomainControllers(0)
        Dim manager As New AccountManager
        LockOut("bob")
        Assert.False(CanLogOn("bob", UserPassword))

        ' No credentials, unknown credentials and an unknown account each return False, and bob is
        ' still locked afterwards.
        Assert.False(manager.UnlockAccount(dc, "bob", Nothing, Nothing))
        Assert.False(manager.UnlockAccount(dc, "bob", "nobody@example.test", "wrong"))
        Assert.False(manager.UnlockAccount(dc, "nobody", Admin, AdminPassword))
        Assert.False(CanLogOn("bob", UserPassword))

        Assert.True(manager.UnlockAccount(dc, "bob", Admin, AdminPassword))
        Assert.True(CanLogOn("bob", UserPassword))
    End Sub

    <Fact>
    Public Sub WrongCredentialsAreToldOnceUntilNewOnesAreGiven()
        Dim form As New DomainSwitcherForm
        Dim dc As DomainController = Domain.GetCurrentDomain().DomainControllers(0)
        ' The value "not run" tells an action that never assigned names apart from one that
        ' returned Nothing.
        Dim names As String() = {"not run"}

        ' The policy lookup is the first to bind with the credentials given.
        Dim shown As List(Of String) = MessagesShownBy(Sub() names = New AccountManager().FindAccountNames(dc, "nobody@example.test", "wrong"))
        Assert.Null(names)
        Assert.Equal({"Error getting global policy for determining lockout conditions."}, shown)
        ' The constructor sets IsReady to True, yet after the failed lookup it is expected to be
        ' False.
        Assert.False(form.IsReady)

        ' A second lookup with the same wrong credentials shows no message: the error is shown
        ' once until new credentials are given.
        shown = MessagesShownBy(Sub() names = New AccountManager().FindAccountNames(dc, "nobody@example.test", "wrong"))
        Assert.Null(names)
        Assert.Empty(shown)
        form.TrayIcon.Dispose()
    End Sub

    <Fact>
    Public Sub CredentialsDialogRefusesBlanksAndHandsBackWhatWasEntered()
        Dim dlg As New CredentialsForm
        dlg.SetCredentials("alice", "old")
        dlg.Show()
        ' The label that sits between the user and password boxes, chosen by its Top, must read
        ' "Password".
        Assert.Equal("Password", dlg.Controls.Cast(Of Control)().Single(Function(c) TypeOf c Is Label AndAlso c.Top > dlg.Controls("txtUser").Top AndAlso c.Top < dlg.Controls("txtPwd").Top).Text)
        dlg.Controls("txtPwd").Text = ""
        Dim ok As Button = CType(dlg.Controls("btnOK"), Button)

        ' With a blank password the dialog stays open and Password keeps "old".
        Assert.Equal({"Username/password cannot be blank."}, MessagesShownBy(AddressOf ok.PerformClick))
        Assert.True(dlg.Visible)
        Assert.Equal("old", dlg.Password)

        dlg.Controls("txtPwd").Text = "new"
        ok.PerformClick()
        Assert.False(dlg.Visible)
        Assert.Equal("alice", dlg.UserName)
        Assert.Equal("new", dlg.Password)

        dlg.Show()
        CType(dlg.Controls("btnCancel"), Button).PerformClick()
        ' Cancel clears both values, which OnOptions reads as no change.
        Assert.Null(dlg.UserName)
        Assert.Null(dlg.Password)
    End Sub

    <Fact>
    Public Sub DomainPasswordPolicyReadsTheDomainRoot()
        Dim policy As New DomainPasswordPolicy(Domain.GetCurrentDomain().GetDirectoryEntry())
        ' A stored -36288000000000 ticks gives 42 days once Val drops the sign.
        Assert.Equal(TimeSpan.FromDays(42), policy.MaxPasswordAge)
        Assert.Equal(TimeSpan.FromMinutes(30), policy.LockoutDuration)
        Assert.Equal(PasswordProperties.PasswordComplex, policy.PasswordFlags)

        ' The CN=Users container is not a domainDNS object, so the base-scope search finds nothing
        ' and the constructor throws.
        Dim ex As ArgumentException = Assert.Throws(Of ArgumentException)(Function() New DomainPasswordPolicy(New DirectoryEntry("LDAP://dc1.example.test/CN=Users,DC=example,DC=test")))
        Assert.Equal(DirectoryAttributeNames.NotADomain, ex.Message)
    End Sub

End Class
