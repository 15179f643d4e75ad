<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CYNORENMobileDBBuild
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
    Friend WithEvents btnBuildDatabase As Button
    Friend WithEvents btnExit As Button
    Friend WithEvents btnProcessLogs As Button
    Friend WithEvents btnEditCredentials As Button
    Friend WithEvents btnFailedRecords As Button
    Friend WithEvents btnDroppedRecords As Button
    Friend WithEvents ProgressBar1 As ProgressBar
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents lblStatus As Label
    Friend WithEvents picStatusImage As PictureBox
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents FlowLayoutPanel1 As FlowLayoutPanel
    Friend WithEvents bgWorker As System.ComponentModel.BackgroundWorker

    ' Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(CYNORENMobileDBBuild))
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.picStatusImage = New System.Windows.Forms.PictureBox()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel()
        Me.btnBuildDatabase = New System.Windows.Forms.Button()
        Me.btnProcessLogs = New System.Windows.Forms.Button()
        Me.btnExit = New System.Windows.Forms.Button()
        Me.btnEditCredentials = New System.Windows.Forms.Button()
        Me.btnFailedRecords = New System.Windows.Forms.Button()
        Me.btnDroppedRecords = New System.Windows.Forms.Button()
        Me.bgWorker = New System.ComponentModel.BackgroundWorker()
        Me.TableLayoutPanel1.SuspendLayout()
        CType(Me.picStatusImage, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.FlowLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Timer1
        '
        Me.Timer1.Interval = 50
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 65.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 35.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.lblStatus, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.picStatusImage, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.ProgressBar1, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.FlowLayoutPanel1, 0, 2)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(10, 10)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 3
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 40.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 40.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(464, 241)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'lblStatus
        '
        Me.lblStatus.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblStatus.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.lblStatus.Location = New System.Drawing.Point(3, 0)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(300, 96)
        Me.lblStatus.TabIndex = 0
        Me.lblStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'picStatusImage
        '
        Me.picStatusImage.Dock = System.Windows.Forms.DockStyle.Fill
        Me.picStatusImage.Image = CType(resources.GetObject("picStatusImage.Image"), System.Drawing.Image)
        Me.picStatusImage.Location = New System.Drawing.Point(309, 3)
        Me.picStatusImage.Name = "picStatusImage"
        Me.picStatusImage.Size = New System.Drawing.Size(152, 96)
        Me.picStatusImage.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picStatusImage.TabIndex = 1
        Me.picStatusImage.TabStop = False
        '
        'ProgressBar1
        '
        Me.TableLayoutPanel1.SetColumnSpan(Me.ProgressBar1, 2)
        Me.ProgressBar1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ProgressBar1.Location = New System.Drawing.Point(3, 99)
        Me.ProgressBar1.MarqueeAnimationSpeed = 30
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(458, 42)
        Me.ProgressBar1.Style = System.Windows.Forms.ProgressBarStyle.Marquee
        Me.ProgressBar1.TabIndex = 1
        Me.ProgressBar1.Visible = False
        '
        'FlowLayoutPanel1
        '
        Me.TableLayoutPanel1.SetColumnSpan(Me.FlowLayoutPanel1, 2)
        Me.FlowLayoutPanel1.Controls.Add(Me.btnBuildDatabase)
        Me.FlowLayoutPanel1.Controls.Add(Me.btnProcessLogs)
        Me.FlowLayoutPanel1.Controls.Add(Me.btnExit)
        Me.FlowLayoutPanel1.Controls.Add(Me.btnEditCredentials)
        Me.FlowLayoutPanel1.Controls.Add(Me.btnFailedRecords)
        Me.FlowLayoutPanel1.Controls.Add(Me.btnDroppedRecords)
        Me.FlowLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FlowLayoutPanel1.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft
        Me.FlowLayoutPanel1.Location = New System.Drawing.Point(3, 147)
        Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        Me.FlowLayoutPanel1.Padding = New System.Windows.Forms.Padding(0, 10, 0, 0)
        Me.FlowLayoutPanel1.Size = New System.Drawing.Size(458, 214)
        Me.FlowLayoutPanel1.TabIndex = 2
        '
        'btnBuildDatabase
        '
        Me.btnBuildDatabase.Location = New System.Drawing.Point(280, 13)
        Me.btnBuildDatabase.Name = "btnBuildDatabase"
        Me.btnBuildDatabase.Size = New System.Drawing.Size(150, 30)
        Me.btnBuildDatabase.TabIndex = 0
        Me.btnBuildDatabase.Text = "Build Database"
        Me.btnBuildDatabase.UseVisualStyleBackColor = True
        Me.btnBuildDatabase.FlatStyle = FlatStyle.Flat
        Me.btnBuildDatabase.BackColor = Color.FromArgb(0, 122, 204)  ' Bootstrap primary blue
        Me.btnBuildDatabase.ForeColor = Color.White

        Me.btnBuildDatabase.Font = New Font("Segoe UI", 9, FontStyle.Regular)
        '
        'btnProcessLogs
        '
        Me.btnProcessLogs.Location = New System.Drawing.Point(99, 13)
        Me.btnProcessLogs.Name = "btnProcessLogs"
        Me.btnProcessLogs.Size = New System.Drawing.Size(150, 30)
        Me.btnProcessLogs.TabIndex = 2
        Me.btnProcessLogs.Text = "Process Logs"
        Me.btnProcessLogs.UseVisualStyleBackColor = True
        Me.btnProcessLogs.FlatStyle = FlatStyle.Flat
        Me.btnProcessLogs.BackColor = Color.FromArgb(0, 122, 204)  ' Bootstrap primary blue
        Me.btnProcessLogs.ForeColor = Color.White

        Me.btnProcessLogs.Font = New Font("Segoe UI", 9, FontStyle.Regular)
        '
        'btnExit
        '
        Me.btnExit.Location = New System.Drawing.Point(280, 54)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(150, 30)
        Me.btnExit.TabIndex = 1
        Me.btnExit.Text = "Exit"
        Me.btnExit.UseVisualStyleBackColor = True
        Me.btnExit.FlatStyle = FlatStyle.Flat
        Me.btnExit.BackColor = Color.FromArgb(220, 53, 69)  ' Bootstrap danger red
        Me.btnExit.ForeColor = Color.White
        Me.btnExit.Font = New Font("Segoe UI", 9, FontStyle.Regular)
        '
        'btnEditCredentials
        '
        Me.btnEditCredentials.Location = New System.Drawing.Point(99, 54)
        Me.btnEditCredentials.Name = "btnEditCredentials"
        Me.btnEditCredentials.Size = New System.Drawing.Size(150, 30)
        Me.btnEditCredentials.TabIndex = 3
        Me.btnEditCredentials.Text = "Edit Credentials"
        Me.btnEditCredentials.UseVisualStyleBackColor = True
        Me.btnEditCredentials.FlatStyle = FlatStyle.Flat
        Me.btnEditCredentials.BackColor = Color.FromArgb(40, 167, 69)  ' Bootstrap success green
        Me.btnEditCredentials.ForeColor = Color.White
        Me.btnEditCredentials.Font = New Font("Segoe UI", 9, FontStyle.Regular)
        '
        'btnFailedRecords
        '
        Me.btnFailedRecords.Location = New System.Drawing.Point(0, 0)
        Me.btnFailedRecords.Name = "btnFailedRecords"
        Me.btnFailedRecords.Size = New System.Drawing.Size(150, 30)
        Me.btnFailedRecords.TabIndex = 4
        Me.btnFailedRecords.Text = "Edit Failed Records"
        Me.btnFailedRecords.UseVisualStyleBackColor = True
        Me.btnFailedRecords.FlatStyle = FlatStyle.Flat
        Me.btnFailedRecords.BackColor = Color.FromArgb(220, 53, 69)  ' Bootstrap danger red
        Me.btnFailedRecords.ForeColor = Color.White
        Me.btnFailedRecords.Font = New Font("Segoe UI", 9, FontStyle.Regular)
        Me.btnFailedRecords.Visible = False
        Me.btnFailedRecords.Enabled = False
        '
        'btnDroppedRecords
        '
        Me.btnDroppedRecords.Location = New System.Drawing.Point(0, 0)
        Me.btnDroppedRecords.Name = "btnDroppedRecords"
        Me.btnDroppedRecords.Size = New System.Drawing.Size(150, 30)
        Me.btnDroppedRecords.TabIndex = 5
        Me.btnDroppedRecords.Text = "View Discarded Records"
        Me.btnDroppedRecords.UseVisualStyleBackColor = True
        Me.btnDroppedRecords.FlatStyle = FlatStyle.Flat
        Me.btnDroppedRecords.BackColor = Color.Black
        Me.btnDroppedRecords.ForeColor = Color.White
        Me.btnDroppedRecords.Font = New Font("Segoe UI", 9, FontStyle.Regular)
        Me.btnDroppedRecords.Visible = False
        Me.btnDroppedRecords.Enabled = False
        '
        'bgWorker
        '
        Me.bgWorker.WorkerReportsProgress = True
        Me.bgWorker.WorkerSupportsCancellation = True
        '
        'CYNORENMobileDBBuild
        '
        Me.ClientSize = New System.Drawing.Size(484, 381)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.Name = "CYNORENMobileDBBuild"
        Me.Padding = New System.Windows.Forms.Padding(10)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "CYNOREN Mobile Database Builder"
        Me.TableLayoutPanel1.ResumeLayout(False)
        CType(Me.picStatusImage, System.ComponentModel.ISupportInitialize).EndInit()
        Me.FlowLayoutPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
