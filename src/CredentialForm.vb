''' <summary>
''' The dialog in which the member enters the portal user name and password. UploadFile stores them
''' encrypted, validates them with the portal and sends them with every upload.
''' </summary>
Public Class CredentialForm

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub SetMessage(message As String)
        lblMessage.Text = message
    End Sub

    ''' <summary>
    ''' Shows the stored credentials, so that the member can correct them.
    ''' </summary>
    Public Sub LoadExisting()
        UploadFile.LoadCredentials()
        txtUsername.Text = UploadFile.username
        txtPassword.Text = UploadFile.password
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs)
        ' Both are needed; the dialog stays open until they are given or it is cancelled.
        If String.IsNullOrWhiteSpace(txtUsername.Text) OrElse String.IsNullOrEmpty(txtPassword.Text) Then
            SetMessage("Please enter both a user name and a password.")
            Return
        End If

        UploadFile.SaveCredentials(txtUsername.Text.Trim(), txtPassword.Text)
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs)
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

End Class
