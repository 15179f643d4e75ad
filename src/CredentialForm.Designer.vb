Partial Class CredentialForm
    Inherits System.Windows.Forms.Form

    ' UI Controls
    Private lblMessage As Label
    Private txtUsername As TextBox
    Private txtPassword As TextBox
    Private btnSave As Button
    Private btnCancel As Button

    Private Sub InitializeComponent()
        Me.Text = "CYNOREN Credentials"
        Me.Size = New Size(420, 220)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent

        ' Create main table layout
        Dim mainPanel As New TableLayoutPanel()
        mainPanel.Dock = DockStyle.Fill
        mainPanel.ColumnCount = 2
        mainPanel.RowCount = 3
        mainPanel.Padding = New Padding(10)
        mainPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 100))
        mainPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        mainPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 50))

        ' Message label (full width)
        lblMessage = New Label()
        lblMessage.Text = "Please enter your CYNOREN portal user name and password."
        lblMessage.AutoSize = False
        lblMessage.Dock = DockStyle.Fill
        lblMessage.TextAlign = ContentAlignment.MiddleLeft
        mainPanel.SetColumnSpan(lblMessage, 2)
        mainPanel.Controls.Add(lblMessage, 0, 0)

        ' User name
        mainPanel.Controls.Add(New Label() With {.Text = "User name:", .AutoSize = False, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 1)
        txtUsername = New TextBox()
        txtUsername.Dock = DockStyle.Fill
        mainPanel.Controls.Add(txtUsername, 1, 1)

        ' Password (masked)
        mainPanel.Controls.Add(New Label() With {.Text = "Password:", .AutoSize = False, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 2)
        txtPassword = New TextBox()
        txtPassword.Dock = DockStyle.Fill
        txtPassword.UseSystemPasswordChar = True
        mainPanel.Controls.Add(txtPassword, 1, 2)

        ' Button panel
        Dim buttonPanel As New FlowLayoutPanel()
        buttonPanel.Dock = DockStyle.Bottom
        buttonPanel.FlowDirection = FlowDirection.RightToLeft
        buttonPanel.Padding = New Padding(10)
        buttonPanel.Height = 50

        btnCancel = New Button()
        btnCancel.Text = "Cancel"
        btnCancel.Size = New Size(100, 30)
        AddHandler btnCancel.Click, AddressOf btnCancel_Click

        btnSave = New Button()
        btnSave.Text = "Save"
        btnSave.Size = New Size(100, 30)
        btnSave.BackColor = Color.FromArgb(40, 167, 69)
        btnSave.ForeColor = Color.White
        AddHandler btnSave.Click, AddressOf btnSave_Click

        buttonPanel.Controls.Add(btnCancel)
        buttonPanel.Controls.Add(btnSave)

        Me.AcceptButton = btnSave
        Me.CancelButton = btnCancel
        Me.Controls.Add(mainPanel)
        Me.Controls.Add(buttonPanel)
    End Sub

End Class
