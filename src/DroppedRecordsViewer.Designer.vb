Partial Class DroppedRecordsViewer
    Inherits System.Windows.Forms.Form

    ' UI Controls
    Private lblRecordNumber As Label
    Private txtRegistration As TextBox
    Private txtAircraft As TextBox
    Private txtDate As TextBox
    Private txtLocation As TextBox
    Private txtOperator As TextBox
    Private txtUnit As TextBox
    Private txtAcCode As TextBox
    Private txtTailCode As TextBox
    Private txtAircraftName As TextBox
    Private txtSpecialMarks As TextBox
    Private txtFalseReg As TextBox
    Private txtFleetNo As TextBox
    Private txtNotes As TextBox
    Private txtAircraftID As TextBox
    Private txtSerialNo As TextBox
    Private txtMpdo As TextBox
    Private txtDropReason As TextBox
    Private btnPrevious As Button
    Private btnNext As Button
    Private btnClose As Button
    Private btnClear As Button
    Private btnDelete As Button
    Private lblStatus As Label

    Private Sub InitializeComponent()
        Me.Text = "Discarded Records Viewer"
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
        lblRecordNumber.Text = "No dropped records found"
        lblRecordNumber.AutoSize = False
        lblRecordNumber.Dock = DockStyle.Fill
        lblRecordNumber.TextAlign = ContentAlignment.MiddleLeft
        mainPanel.SetColumnSpan(lblRecordNumber, 2)
        mainPanel.Controls.Add(lblRecordNumber, 0, 1)

        ' Aircraft ID
        mainPanel.Controls.Add(New Label() With {.Text = "Aircraft ID:", .AutoSize = False, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 2)
        txtAircraftID = New TextBox()
        txtAircraftID.ReadOnly = True
        txtAircraftID.Dock = DockStyle.Fill
        txtAircraftID.BackColor = Color.White
        mainPanel.Controls.Add(txtAircraftID, 1, 2)

        ' Registration
        mainPanel.Controls.Add(New Label() With {.Text = "Registration:", .AutoSize = False, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 3)
        txtRegistration = New TextBox()
        txtRegistration.ReadOnly = True
        txtRegistration.Dock = DockStyle.Fill
        txtRegistration.BackColor = Color.White
        mainPanel.Controls.Add(txtRegistration, 1, 3)

        ' Aircraft
        mainPanel.Controls.Add(New Label() With {.Text = "Aircraft:", .AutoSize = False, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 4)
        txtAircraft = New TextBox()
        txtAircraft.ReadOnly = True
        txtAircraft.Dock = DockStyle.Fill
        txtAircraft.BackColor = Color.White
        mainPanel.Controls.Add(txtAircraft, 1, 4)

        ' Date
        mainPanel.Controls.Add(New Label() With {.Text = "Date:", .AutoSize = False, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 5)
        txtDate = New TextBox()
        txtDate.ReadOnly = True
        txtDate.Dock = DockStyle.Fill
        txtDate.BackColor = Color.White
        mainPanel.Controls.Add(txtDate, 1, 5)

        ' Location
        mainPanel.Controls.Add(New Label() With {.Text = "Location:", .AutoSize = False, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 6)
        txtLocation = New TextBox()
        txtLocation.ReadOnly = True
        txtLocation.Dock = DockStyle.Fill
        txtLocation.BackColor = Color.White
        mainPanel.Controls.Add(txtLocation, 1, 6)

        ' Operator
        mainPanel.Controls.Add(New Label() With {.Text = "Operator:", .AutoSize = False, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 7)
        txtOperator = New TextBox()
        txtOperator.ReadOnly = True
        txtOperator.Dock = DockStyle.Fill
        txtOperator.BackColor = Color.White
        mainPanel.Controls.Add(txtOperator, 1, 7)

        ' Unit
        mainPanel.Controls.Add(New Label() With {.Text = "Unit:", .AutoSize = False, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 8)
        txtUnit = New TextBox()
        txtUnit.ReadOnly = True
        txtUnit.Dock = DockStyle.Fill
        txtUnit.BackColor = Color.White
        mainPanel.Controls.Add(txtUnit, 1, 8)

        ' AC Code
        mainPanel.Controls.Add(New Label() With {.Text = "AC Code:", .AutoSize = False, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 9)
        txtAcCode = New TextBox()
        txtAcCode.ReadOnly = True
        txtAcCode.Dock = DockStyle.Fill
        txtAcCode.BackColor = Color.White
        mainPanel.Controls.Add(txtAcCode, 1, 9)

        ' Tail Code
        mainPanel.Controls.Add(New Label() With {.Text = "Tail Code:", .AutoSize = False, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 10)
        txtTailCode = New TextBox()
        txtTailCode.ReadOnly = True
        txtTailCode.Dock = DockStyle.Fill
        txtTailCode.BackColor = Color.White
        mainPanel.Controls.Add(txtTailCode, 1, 10)

        ' Aircraft Name
        mainPanel.Controls.Add(New Label() With {.Text = "Aircraft Name:", .AutoSize = False, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 11)
        txtAircraftName = New TextBox()
        txtAircraftName.ReadOnly = True
        txtAircraftName.Dock = DockStyle.Fill
        txtAircraftName.BackColor = Color.White
        mainPanel.Controls.Add(txtAircraftName, 1, 11)

        ' Special Marks
        mainPanel.Controls.Add(New Label() With {.Text = "Special Marks:", .AutoSize = False, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 12)
        txtSpecialMarks = New TextBox()
        txtSpecialMarks.ReadOnly = True
        txtSpecialMarks.Dock = DockStyle.Fill
        txtSpecialMarks.BackColor = Color.White
        mainPanel.Controls.Add(txtSpecialMarks, 1, 12)

        ' False Reg
        mainPanel.Controls.Add(New Label() With {.Text = "False Reg:", .AutoSize = False, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 13)
        txtFalseReg = New TextBox()
        txtFalseReg.ReadOnly = True
        txtFalseReg.Dock = DockStyle.Fill
        txtFalseReg.BackColor = Color.White
        mainPanel.Controls.Add(txtFalseReg, 1, 13)

        ' Fleet No
        mainPanel.Controls.Add(New Label() With {.Text = "Fleet No:", .AutoSize = False, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 14)
        txtFleetNo = New TextBox()
        txtFleetNo.ReadOnly = True
        txtFleetNo.Dock = DockStyle.Fill
        txtFleetNo.BackColor = Color.White
        mainPanel.Controls.Add(txtFleetNo, 1, 14)

        ' Serial No
        mainPanel.Controls.Add(New Label() With {.Text = "Serial No:", .AutoSize = False, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 15)
        txtSerialNo = New TextBox()
        txtSerialNo.ReadOnly = True
        txtSerialNo.Dock = DockStyle.Fill
        txtSerialNo.BackColor = Color.White
        mainPanel.Controls.Add(txtSerialNo, 1, 15)

        ' MPDO
        mainPanel.Controls.Add(New Label() With {.Text = "MPDO:", .AutoSize = False, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 16)
        txtMpdo = New TextBox()
        txtMpdo.ReadOnly = True
        txtMpdo.Dock = DockStyle.Fill
        txtMpdo.BackColor = Color.White
        mainPanel.Controls.Add(txtMpdo, 1, 16)

        ' Notes (multiline)
        mainPanel.Controls.Add(New Label() With {.Text = "Notes:", .AutoSize = False, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 17)
        txtNotes = New TextBox()
        txtNotes.ReadOnly = True
        txtNotes.Dock = DockStyle.Fill
        txtNotes.Multiline = True
        txtNotes.Height = 60
        txtNotes.BackColor = Color.White
        mainPanel.Controls.Add(txtNotes, 1, 17)

        ' Drop Reason (highlighted)
        mainPanel.Controls.Add(New Label() With {.Text = "Drop Reason:", .AutoSize = False, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 18)
        txtDropReason = New TextBox()
        txtDropReason.ReadOnly = True
        txtDropReason.Dock = DockStyle.Fill
        txtDropReason.BackColor = Color.White
        txtDropReason.ForeColor = Color.DarkRed
        mainPanel.Controls.Add(txtDropReason, 1, 18)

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

        btnClear = New Button()
        btnClear.Text = "Clear All"
        btnClear.Size = New Size(100, 30)
        btnClear.BackColor = Color.Orange
        btnClear.ForeColor = Color.White
        AddHandler btnClear.Click, AddressOf btnClear_Click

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
        buttonPanel.Controls.Add(btnClear)
        buttonPanel.Controls.Add(btnDelete)
        buttonPanel.Controls.Add(btnNext)
        buttonPanel.Controls.Add(btnPrevious)

        Me.Controls.Add(mainPanel)
        Me.Controls.Add(buttonPanel)
    End Sub

End Class
