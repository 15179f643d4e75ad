Imports TelviVik

Public Class CredentialTests
    Private ReadOnly credentialFile As String

    Public Sub New()
        ResetData()
        credentialFile = Path.Combine(DataFolder, "credentials.dat")
        ' ResetData has just saved credentials, so the file is removed to show that the form alone
        ' writes it.
        File.Delete(credentialFile)
    End Sub

    Private Function Enter(userName As String, password As String) As CredentialForm
        Dim form As New CredentialForm()
        form.Show()
        Field(Of TextBox)(form, "txtUsername").Text = userName
        Field(Of TextBox)(form, "txtPassword").Text = password
        Field(Of Button)(form, "btnSave").PerformClick()
        Return form
    End Function

    <Fact>
    Public Sub Credentials_AreSavedEncryptedLoadedBackAndValidatedByThePortal()
        Using form As CredentialForm = Enter("member", "secret")
            Assert.Equal(DialogResult.OK, form.DialogResult)
        End Using
        ' The password must not appear as plain text in the file.
        Assert.DoesNotContain("secret", File.ReadAllText(credentialFile))
        ' Cleared so that the names shown after LoadExisting cannot come from what Save left in
        ' UploadFile.
        UploadFile.username = ""
        Using form As New CredentialForm()
            form.LoadExisting()
            Assert.Equal("member", Field(Of TextBox)(form, "txtUsername").Text)
            Assert.Equal("secret", Field(Of TextBox)(form, "txtPassword").Text)
        End Using
        Assert.True(UploadFile.ValidateUserCredentials())

        ' Saving a wrong password must make the next validation fail with the portal's 401, which
        ' is logged.
        Enter("member", "wrong").Dispose()
        Assert.False(UploadFile.ValidateUserCredentials())
        Assert.Contains("Credential validation failed: The remote server returned an error: (401) Unauthorized. (Response: 401)", LogText())
    End Sub

    <Fact>
    Public Sub Credentials_WithAnEmptyPassword_KeepTheDialogOpen()
        Using form As CredentialForm = Enter("member", "")
            Assert.True(form.Visible)
            Assert.Equal("Please enter both a user name and a password.", Field(Of Label)(form, "lblMessage").Text)
            Assert.False(File.Exists(credentialFile))
        End Using
    End Sub
End Class
