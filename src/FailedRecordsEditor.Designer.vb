Partial Class FailedRecordsEditor
    Inherits System.Windows.Forms.Form

    ' The labels of the record keys that Process Logs loads, in the order DroppedRecordsViewer shows them
    Private ReadOnly FieldKeys As String() = LogLoad.RecordKeys
    Private ReadOnly FieldLabels As String() = {"Aircraft ID:", "Registration:", "Aircraft:", "Date:", "Location:", "Operator:", "Unit:", "AC Code:",
        "Tail Code:", "Aircraft Name:", "Special Marks:", "False Reg:", "Fleet No:", "Serial No:", "MPDO:", "Notes:"}

    ' UI Controls
    Private lblRecordNumber As Label
    Private fieldBoxes As New Dictionary(Of String, TextBox)()
    Private txtFailReason As TextBox
    Private btnPrevious As Button
    Private btnNext As Button
    Private btnClose As Button
    Private btnSave As Button
    Private btnDelete As Button
    Private lblStatus As Label

    Private Sub InitializeComponent()
        Me.Text = "Failed Records Editor"
        Me.Size = New Size(800, 700)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent

        ' Create main table layout
        Dim mainPanel As New TableLayoutPanel()
        mainPanel.Dock = DockStyle.Fill
        mainPanel.ColumnCount = 2
        mainPanel.RowCount = 19
        mainPanel.Padding = New Padding(10)
        mainPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 120))
        mainPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

        ' Status label (full width)
        lblStatus = New Label()
        lblStatus.Text = ""
        lblStatus.AutoSize = False
        lblStatus.Dock = DockStyle.Fill
        lblStatus.TextAlign = ContentAlignment.MiddleCenter
        lblStatus.Font = New Font(lblStatus.Font.FontFamily, 9, FontStyle.Bold)
        mainPanel.SetColumnSpan(lblStatus, 2)
        mainPanel.Controls.Add(lblStatus, 0, 0)

        ' Record number label (full width)
        lblRecordNumber = New Label()
        lblRecordNumber.Text = "No failed records found"
        lblRecordNumber.AutoSize = False
        lblRecordNumber.Dock = DockStyle.Fill
        lblRecordNumber.TextAlign = ContentAlignment.MiddleLeft
        mainPanel.SetColumnSpan(lblRecordNumber, 2)
        mainPanel.Controls.Add(lblRecordNumber, 0, 1)

        ' One editable box per record key
        For i As Integer = 0 To FieldKeys.Length - 1
            mainPanel.Controls.Add(New Label() With {.Text = FieldLabels(i), .AutoSize = False, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, i + 2)
            Dim box As New TextBox()
            box.Dock = DockStyle.Fill
            box.BackColor = Color.White
            fieldBoxes(FieldKeys(i)) = box
            mainPanel.Controls.Add(box, 1, i + 2)
        Next

        ' Fail Reason (read-only, highlighted)
        mainPanel.Controls.Add(New Label() With {.Text = "Fail Reason:", .AutoSize = False, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 18)
        txtFailReason = New TextBox()
        txtFailReason.ReadOnly = True
        txtFailReason.Dock = DockStyle.Fill
        txtFailReason.BackColor = Color.White
        txtFailReason.ForeColor = Color.DarkRed
        mainPanel.Controls.Add(txtFailReason, 1, 18)

        ' Button panel
        Dim buttonPanel As New FlowLayoutPanel()
        buttonPanel.Dock = DockStyle.Bottom
        buttonPanel.FlowDirection = FlowDirection.RightToLeft
        buttonPanel.Padding = New Padding(10)

        btnDelete = New Button()
        btnDelete.Text = "Delete"
        btnDelete.Size = New Size(100, 30)
        btnDelete.BackColor = Color.Red
        btnDelete.ForeColor = Color.White
        AddHandler btnDelete.Click, AddressOf btnDelete_Click

        btnSave = New Button()
        btnSave.Text = "Save"
        btnSave.Size = New Size(100, 30)
        btnSave.BackColor = Color.FromArgb(40, 167, 69)
        btnSave.ForeColor = Color.White
        AddHandler btnSave.Click, AddressOf btnSave_Click

        btnClose = New Button()
        btnClose.Text = "Close"
        btnClose.Size = New Size(100, 30)
        AddHandler btnClose.Click, AddressOf btnClose_Click

        btnNext = New Button()
        btnNext.Text = "Next >"
        btnNext.Size = New Size(80, 30)
        AddHandler btnNext.Click, AddressOf btnNext_Click

        btnPrevious = New Button()
        btnPrevious.Text = "< Previous"
        btnPrevious.Size = New Size(80, 30)
        AddHandler btnPrevious.Click, AddressOf btnPrevious_Click

        buttonPanel.Controls.Add(btnClose)
        buttonPanel.Controls.Add(btnSave)
        buttonPanel.Controls.Add(btnDelete)
        buttonPanel.Controls.Add(btnNext)
        buttonPanel.Controls.Add(btnPrevious)

        Me.Controls.Add(mainPanel)
        Me.Controls.Add(buttonPanel)
    End Sub

End Class
