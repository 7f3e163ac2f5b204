''' <summary>
''' Shows a dialog that collects a user name and password. SetCredentials preloads the boxes and the
''' stored values. OK stores the text only when both boxes are filled, and Cancel resets both values
''' to Nothing. Both only hide the form, so the caller can read UserName and Password afterwards.
''' </summary>
Public Class CredentialsForm

    Private m_szUser As String
    Private m_szPwd As String

#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

#End Region

    Public Sub SetCredentials(ByVal szUser As String, ByVal szPwd As String)
        m_szUser = szUser
        m_szPwd = szPwd
        txtUser.Text = m_szUser
        txtPwd.Text = szPwd
    End Sub

    Public ReadOnly Property UserName() As String
        Get
            Return m_szUser
        End Get
    End Property

    Public ReadOnly Property Password() As String
        Get
            Return m_szPwd
        End Get
    End Property

    Private Sub OnCancel(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Nothing lets the caller tell a cancel apart from entered credentials.
        m_szUser = Nothing
        m_szPwd = Nothing
        Me.Hide()
    End Sub

    Private Sub OnOK(ByVal sender As System.Object, ByVal e As System.EventArgs)

        If (Me.txtUser.Text = "" _
                OrElse Me.txtPwd.Text = "") Then

            MessageBox.Show("Username/password cannot be blank.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            ' Returning keeps the dialog open and the earlier values unchanged.
            Return
        End If

        m_szUser = txtUser.Text
        m_szPwd = txtPwd.Text

        Me.Hide()
    End Sub

End Class
