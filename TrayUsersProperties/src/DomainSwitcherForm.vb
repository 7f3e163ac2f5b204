Imports System.DirectoryServices.ActiveDirectory

''' <summary>
''' The program's form. It stays hidden: its tray icon's menu lists the locked-out accounts of the
''' current domain's first domain controller, and choosing one unlocks it.
''' </summary>
Public Class DomainSwitcherForm
    Inherits Form

    Public TrayIcon As New NotifyIcon
    Public IsReady As Boolean

    Private WithEvents m_Menu As New ContextMenuStrip
    Private WithEvents m_Timer As New Timer
    Private m_Manager As New AccountManager
    Private m_DC As DomainController
    ' Nothing until set through Options: the current login is used.
    Private m_szUser As String
    Private m_szPwd As String

    Public Shared Sub Main()
        Application.Run(New DomainSwitcherForm)
    End Sub

    Public Sub New()
        ' AccountManager.trayApp is set to this form before the RefreshMenu call below, so it
        ' already refers to this form during the first account lookup.
        AccountManager.trayApp = Me
        IsReady = True
        ' Fixed once here: every lookup and unlock goes to the first domain controller of the
        ' current domain, with m_szUser and m_szPwd as the credentials.
        m_DC = Domain.GetCurrentDomain().DomainControllers(0)

        TrayIcon.Icon = Me.Icon
        TrayIcon.Text = "Tray Users"
        TrayIcon.ContextMenuStrip = m_Menu
        TrayIcon.Visible = True
        ' Fills the menu once now; later the handles clause rebuilds it on every timer tick and
        ' every time the menu opens.
        RefreshMenu(Nothing, Nothing)

        ' 60000 ms makes the menu rebuild once a minute even while the menu stays closed.
        m_Timer.Interval = 60000
        m_Timer.Start()
    End Sub

    Protected Overrides Sub SetVisibleCore(ByVal value As Boolean)
        ' The value is always replaced by False, so Application.Run never shows the form and only
        ' the tray icon is seen.
        MyBase.SetVisibleCore(False)
    End Sub

    Private Sub RefreshMenu(ByVal sender As Object, ByVal e As EventArgs) Handles m_Timer.Tick, m_Menu.Opening
        m_Menu.Items.Clear()
        Dim names As String() = m_Manager.FindAccountNames(m_DC, m_szUser, m_szPwd)
        ' When FindAccountNames returns Nothing, the menu has only Options and Exit, with no
        ' separator.
        If names IsNot Nothing Then
            For Each name As String In names
                m_Menu.Items.Add(name, Nothing, AddressOf OnUnlock)
            Next
            m_Menu.Items.Add(New ToolStripSeparator)
        End If
        m_Menu.Items.Add("Options...", Nothing, AddressOf OnOptions)
        m_Menu.Items.Add("Exit", Nothing, AddressOf OnExit)
    End Sub

    Private Sub OnUnlock(ByVal sender As Object, ByVal e As EventArgs)
        ' The item's text is the account name, because RefreshMenu adds each item with the name as
        ' its text.
        Dim name As String = CType(sender, ToolStripItem).Text
        If m_Manager.UnlockAccount(m_DC, name, m_szUser, m_szPwd) Then
            TrayIcon.ShowBalloonTip(15, "Unlocked", name + " is unlocked.", ToolTipIcon.Info)
        Else
            TrayIcon.ShowBalloonTip(15, "Error", "Could not unlock " + name + ".", ToolTipIcon.Error)
        End If
    End Sub

    Private Sub OnOptions(ByVal sender As Object, ByVal e As EventArgs)
        Dim dlg As New CredentialsForm
        dlg.SetCredentials(m_szUser, m_szPwd)
        dlg.ShowDialog()
        ' Cancel leaves UserName as Nothing, so the old credentials stay; otherwise both are
        ' replaced and IsReady goes back to True.
        If dlg.UserName IsNot Nothing Then
            m_szUser = dlg.UserName
            m_szPwd = dlg.Password
            IsReady = True
        End If
    End Sub

    Private Sub OnExit(ByVal sender As Object, ByVal e As EventArgs)
        ' The icon is hidden before exiting so that it does not stay in the tray after the process
        ' ends.
        TrayIcon.Visible = False
        Application.Exit()
    End Sub

End Class
