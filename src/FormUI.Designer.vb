<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormUI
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormUI))
        Me.ofdBackupFileName = New System.Windows.Forms.OpenFileDialog()
        Me.SerialPort1 = New System.IO.Ports.SerialPort(Me.components)
        Me.lblComMessage = New System.Windows.Forms.Label()
        Me.ProgressBar = New System.Windows.Forms.ProgressBar()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.sfdBackupFileName = New System.Windows.Forms.SaveFileDialog()
        Me.lblPocketScreen = New System.Windows.Forms.Label()
        Me.nudStep = New System.Windows.Forms.NumericUpDown()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.nudX = New System.Windows.Forms.NumericUpDown()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.nudY = New System.Windows.Forms.NumericUpDown()
        Me.btnAddStepAfter = New System.Windows.Forms.Button()
        Me.btnDeleteStep = New System.Windows.Forms.Button()
        Me.lblXmouse = New System.Windows.Forms.Label()
        Me.lblYmouse = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtbShapeName = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.sfdSaveShapeFileName = New System.Windows.Forms.SaveFileDialog()
        Me.ofdShapeFileName = New System.Windows.Forms.OpenFileDialog()
        Me.ofdDownloadFileName = New System.Windows.Forms.OpenFileDialog()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.FileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FullBackupToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FullRestoreToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RestorePatternToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.cbbRestorePattern = New System.Windows.Forms.ToolStripComboBox()
        Me.RestorePatternOk = New System.Windows.Forms.ToolStripMenuItem()
        Me.RestoreShapeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.cbbRestoreShape = New System.Windows.Forms.ToolStripComboBox()
        Me.RestoreShapeOk = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.SaveShapeToDiskToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LoadShapeFromFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.cbbLoadShape = New System.Windows.Forms.ToolStripComboBox()
        Me.LoadShapeFromFileOk = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.UploadShapeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.cbbUploadShape = New System.Windows.Forms.ToolStripComboBox()
        Me.UploadShapeFromSweepOk = New System.Windows.Forms.ToolStripMenuItem()
        Me.DownloadShapeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.cbbDownloadShape = New System.Windows.Forms.ToolStripComboBox()
        Me.DownloadShapeToSweepOk = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.UpdateSweepSoftware = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.COMToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.COMPORTToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.cbbToolStripCOMports = New System.Windows.Forms.ToolStripComboBox()
        Me.FindPortsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ConnectToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AboutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.lblInfoMessage = New System.Windows.Forms.Label()
        Me.btnClearShape = New System.Windows.Forms.Button()
        Me.RBvelocity = New System.Windows.Forms.RadioButton()
        Me.RBdwell = New System.Windows.Forms.RadioButton()
        CType(Me.nudStep, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudX, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudY, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'ofdBackupFileName
        '
        Me.ofdBackupFileName.DefaultExt = "backup"
        Me.ofdBackupFileName.Filter = "Backup files (*.backup)|*.backup"
        '
        'SerialPort1
        '
        Me.SerialPort1.BaudRate = 115200
        '
        'lblComMessage
        '
        Me.lblComMessage.BackColor = System.Drawing.SystemColors.Window
        Me.lblComMessage.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblComMessage.Location = New System.Drawing.Point(8, 508)
        Me.lblComMessage.Name = "lblComMessage"
        Me.lblComMessage.Size = New System.Drawing.Size(203, 21)
        Me.lblComMessage.TabIndex = 123
        Me.lblComMessage.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ProgressBar
        '
        Me.ProgressBar.Location = New System.Drawing.Point(8, 440)
        Me.ProgressBar.Name = "ProgressBar"
        Me.ProgressBar.Size = New System.Drawing.Size(404, 21)
        Me.ProgressBar.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.ProgressBar.TabIndex = 133
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(418, 444)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(48, 13)
        Me.Label4.TabIndex = 138
        Me.Label4.Text = "Progress"
        '
        'sfdBackupFileName
        '
        Me.sfdBackupFileName.AutoUpgradeEnabled = False
        Me.sfdBackupFileName.DefaultExt = "backup"
        Me.sfdBackupFileName.Filter = "Backup files (*.backup)|*.backup"
        '
        'lblPocketScreen
        '
        Me.lblPocketScreen.BackColor = System.Drawing.Color.White
        Me.lblPocketScreen.Location = New System.Drawing.Point(8, 24)
        Me.lblPocketScreen.Name = "lblPocketScreen"
        Me.lblPocketScreen.Size = New System.Drawing.Size(404, 404)
        Me.lblPocketScreen.TabIndex = 146
        '
        'nudStep
        '
        Me.nudStep.Location = New System.Drawing.Point(424, 24)
        Me.nudStep.Maximum = New Decimal(New Integer() {0, 0, 0, 0})
        Me.nudStep.Name = "nudStep"
        Me.nudStep.Size = New System.Drawing.Size(66, 20)
        Me.nudStep.TabIndex = 147
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(492, 28)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(29, 13)
        Me.Label2.TabIndex = 148
        Me.Label2.Text = "Step"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(492, 54)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(22, 13)
        Me.Label3.TabIndex = 156
        Me.Label3.Text = "Lat"
        '
        'nudX
        '
        Me.nudX.Location = New System.Drawing.Point(424, 50)
        Me.nudX.Maximum = New Decimal(New Integer() {200, 0, 0, 0})
        Me.nudX.Minimum = New Decimal(New Integer() {200, 0, 0, -2147483648})
        Me.nudX.Name = "nudX"
        Me.nudX.Size = New System.Drawing.Size(66, 20)
        Me.nudX.TabIndex = 155
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(492, 80)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(31, 13)
        Me.Label5.TabIndex = 158
        Me.Label5.Text = "Long"
        '
        'nudY
        '
        Me.nudY.Location = New System.Drawing.Point(424, 76)
        Me.nudY.Maximum = New Decimal(New Integer() {200, 0, 0, 0})
        Me.nudY.Minimum = New Decimal(New Integer() {200, 0, 0, -2147483648})
        Me.nudY.Name = "nudY"
        Me.nudY.Size = New System.Drawing.Size(66, 20)
        Me.nudY.TabIndex = 157
        '
        'btnAddStepAfter
        '
        Me.btnAddStepAfter.Location = New System.Drawing.Point(424, 102)
        Me.btnAddStepAfter.Name = "btnAddStepAfter"
        Me.btnAddStepAfter.Size = New System.Drawing.Size(96, 37)
        Me.btnAddStepAfter.TabIndex = 159
        Me.btnAddStepAfter.Text = "Add Step" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "After"
        Me.btnAddStepAfter.UseVisualStyleBackColor = True
        '
        'btnDeleteStep
        '
        Me.btnDeleteStep.Location = New System.Drawing.Point(424, 145)
        Me.btnDeleteStep.Name = "btnDeleteStep"
        Me.btnDeleteStep.Size = New System.Drawing.Size(97, 37)
        Me.btnDeleteStep.TabIndex = 160
        Me.btnDeleteStep.Text = "Delete Step"
        Me.btnDeleteStep.UseVisualStyleBackColor = True
        '
        'lblXmouse
        '
        Me.lblXmouse.AutoSize = True
        Me.lblXmouse.Location = New System.Drawing.Point(418, 416)
        Me.lblXmouse.Name = "lblXmouse"
        Me.lblXmouse.Size = New System.Drawing.Size(13, 13)
        Me.lblXmouse.TabIndex = 161
        Me.lblXmouse.Tag = ""
        Me.lblXmouse.Text = "0"
        '
        'lblYmouse
        '
        Me.lblYmouse.AutoSize = True
        Me.lblYmouse.Location = New System.Drawing.Point(480, 416)
        Me.lblYmouse.Name = "lblYmouse"
        Me.lblYmouse.Size = New System.Drawing.Size(13, 13)
        Me.lblYmouse.TabIndex = 162
        Me.lblYmouse.Text = "0"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(418, 403)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(22, 13)
        Me.Label6.TabIndex = 163
        Me.Label6.Text = "Lat"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(480, 403)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(31, 13)
        Me.Label7.TabIndex = 164
        Me.Label7.Text = "Long"
        '
        'txtbShapeName
        '
        Me.txtbShapeName.AcceptsReturn = True
        Me.txtbShapeName.Location = New System.Drawing.Point(8, 473)
        Me.txtbShapeName.MaxLength = 128
        Me.txtbShapeName.Name = "txtbShapeName"
        Me.txtbShapeName.Size = New System.Drawing.Size(404, 20)
        Me.txtbShapeName.TabIndex = 170
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(418, 476)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(69, 13)
        Me.Label8.TabIndex = 171
        Me.Label8.Text = "Shape Name"
        '
        'sfdSaveShapeFileName
        '
        Me.sfdSaveShapeFileName.AutoUpgradeEnabled = False
        Me.sfdSaveShapeFileName.DefaultExt = "shape"
        Me.sfdSaveShapeFileName.Filter = "Shape files (*.shape)|*.shape|CSV files (*.csv)|*.csv"
        '
        'ofdShapeFileName
        '
        Me.ofdShapeFileName.DefaultExt = "shape"
        Me.ofdShapeFileName.Filter = "Shape files (*.shape)|*.shape|CSV files (*.csv)|*.csv|Backup files (*.backup)|*.b" & _
    "ackup"
        '
        'ofdDownloadFileName
        '
        Me.ofdDownloadFileName.DefaultExt = "shape"
        Me.ofdDownloadFileName.Filter = "Hex files (*.hex)|*.hex"
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem, Me.COMToolStripMenuItem, Me.AboutToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(527, 24)
        Me.MenuStrip1.TabIndex = 174
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'FileToolStripMenuItem
        '
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FullBackupToolStripMenuItem, Me.FullRestoreToolStripMenuItem, Me.RestorePatternToolStripMenuItem, Me.RestoreShapeToolStripMenuItem, Me.ToolStripSeparator1, Me.SaveShapeToDiskToolStripMenuItem, Me.LoadShapeFromFile, Me.ToolStripSeparator2, Me.UploadShapeToolStripMenuItem, Me.DownloadShapeToolStripMenuItem, Me.ToolStripSeparator3, Me.UpdateSweepSoftware, Me.ExitToolStripMenuItem})
        Me.FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        Me.FileToolStripMenuItem.Size = New System.Drawing.Size(37, 20)
        Me.FileToolStripMenuItem.Text = "File"
        '
        'FullBackupToolStripMenuItem
        '
        Me.FullBackupToolStripMenuItem.Name = "FullBackupToolStripMenuItem"
        Me.FullBackupToolStripMenuItem.Size = New System.Drawing.Size(214, 22)
        Me.FullBackupToolStripMenuItem.Text = "Full Backup"
        '
        'FullRestoreToolStripMenuItem
        '
        Me.FullRestoreToolStripMenuItem.Name = "FullRestoreToolStripMenuItem"
        Me.FullRestoreToolStripMenuItem.Size = New System.Drawing.Size(214, 22)
        Me.FullRestoreToolStripMenuItem.Text = "Full Restore"
        '
        'RestorePatternToolStripMenuItem
        '
        Me.RestorePatternToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.cbbRestorePattern, Me.RestorePatternOk})
        Me.RestorePatternToolStripMenuItem.Name = "RestorePatternToolStripMenuItem"
        Me.RestorePatternToolStripMenuItem.Size = New System.Drawing.Size(214, 22)
        Me.RestorePatternToolStripMenuItem.Text = "Restore Pattern"
        '
        'cbbRestorePattern
        '
        Me.cbbRestorePattern.Name = "cbbRestorePattern"
        Me.cbbRestorePattern.Size = New System.Drawing.Size(75, 23)
        Me.cbbRestorePattern.Text = "ALL"
        '
        'RestorePatternOk
        '
        Me.RestorePatternOk.Name = "RestorePatternOk"
        Me.RestorePatternOk.Size = New System.Drawing.Size(135, 22)
        Me.RestorePatternOk.Text = "Ok"
        '
        'RestoreShapeToolStripMenuItem
        '
        Me.RestoreShapeToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.cbbRestoreShape, Me.RestoreShapeOk})
        Me.RestoreShapeToolStripMenuItem.Name = "RestoreShapeToolStripMenuItem"
        Me.RestoreShapeToolStripMenuItem.Size = New System.Drawing.Size(214, 22)
        Me.RestoreShapeToolStripMenuItem.Text = "Restore Shape"
        '
        'cbbRestoreShape
        '
        Me.cbbRestoreShape.Name = "cbbRestoreShape"
        Me.cbbRestoreShape.Size = New System.Drawing.Size(75, 23)
        Me.cbbRestoreShape.Text = "ALL"
        '
        'RestoreShapeOk
        '
        Me.RestoreShapeOk.Name = "RestoreShapeOk"
        Me.RestoreShapeOk.Size = New System.Drawing.Size(135, 22)
        Me.RestoreShapeOk.Text = "Ok"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(211, 6)
        '
        'SaveShapeToDiskToolStripMenuItem
        '
        Me.SaveShapeToDiskToolStripMenuItem.Name = "SaveShapeToDiskToolStripMenuItem"
        Me.SaveShapeToDiskToolStripMenuItem.Size = New System.Drawing.Size(214, 22)
        Me.SaveShapeToDiskToolStripMenuItem.Text = "Save Shape to File"
        '
        'LoadShapeFromFile
        '
        Me.LoadShapeFromFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.cbbLoadShape, Me.LoadShapeFromFileOk})
        Me.LoadShapeFromFile.Name = "LoadShapeFromFile"
        Me.LoadShapeFromFile.Size = New System.Drawing.Size(214, 22)
        Me.LoadShapeFromFile.Text = "Load Shape from File"
        '
        'cbbLoadShape
        '
        Me.cbbLoadShape.Name = "cbbLoadShape"
        Me.cbbLoadShape.Size = New System.Drawing.Size(75, 23)
        Me.cbbLoadShape.Text = "1"
        '
        'LoadShapeFromFileOk
        '
        Me.LoadShapeFromFileOk.Name = "LoadShapeFromFileOk"
        Me.LoadShapeFromFileOk.Size = New System.Drawing.Size(135, 22)
        Me.LoadShapeFromFileOk.Text = "Ok"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(211, 6)
        '
        'UploadShapeToolStripMenuItem
        '
        Me.UploadShapeToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.cbbUploadShape, Me.UploadShapeFromSweepOk})
        Me.UploadShapeToolStripMenuItem.Name = "UploadShapeToolStripMenuItem"
        Me.UploadShapeToolStripMenuItem.Size = New System.Drawing.Size(214, 22)
        Me.UploadShapeToolStripMenuItem.Text = "Upload Shape from Sweep"
        '
        'cbbUploadShape
        '
        Me.cbbUploadShape.Name = "cbbUploadShape"
        Me.cbbUploadShape.Size = New System.Drawing.Size(75, 23)
        Me.cbbUploadShape.Text = "1"
        '
        'UploadShapeFromSweepOk
        '
        Me.UploadShapeFromSweepOk.Name = "UploadShapeFromSweepOk"
        Me.UploadShapeFromSweepOk.Size = New System.Drawing.Size(135, 22)
        Me.UploadShapeFromSweepOk.Text = "Ok"
        '
        'DownloadShapeToolStripMenuItem
        '
        Me.DownloadShapeToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.cbbDownloadShape, Me.DownloadShapeToSweepOk})
        Me.DownloadShapeToolStripMenuItem.Name = "DownloadShapeToolStripMenuItem"
        Me.DownloadShapeToolStripMenuItem.Size = New System.Drawing.Size(214, 22)
        Me.DownloadShapeToolStripMenuItem.Text = "Download Shape to Sweep"
        '
        'cbbDownloadShape
        '
        Me.cbbDownloadShape.Name = "cbbDownloadShape"
        Me.cbbDownloadShape.Size = New System.Drawing.Size(75, 23)
        Me.cbbDownloadShape.Text = "1"
        '
        'DownloadShapeToSweepOk
        '
        Me.DownloadShapeToSweepOk.Name = "DownloadShapeToSweepOk"
        Me.DownloadShapeToSweepOk.Size = New System.Drawing.Size(135, 22)
        Me.DownloadShapeToSweepOk.Text = "Ok"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(211, 6)
        '
        'UpdateSweepSoftware
        '
        Me.UpdateSweepSoftware.Name = "UpdateSweepSoftware"
        Me.UpdateSweepSoftware.Size = New System.Drawing.Size(214, 22)
        Me.UpdateSweepSoftware.Text = "Update Sweep Software"
        '
        'ExitToolStripMenuItem
        '
        Me.ExitToolStripMenuItem.Name = "ExitToolStripMenuItem"
        Me.ExitToolStripMenuItem.Size = New System.Drawing.Size(214, 22)
        Me.ExitToolStripMenuItem.Text = "Exit"
        '
        'COMToolStripMenuItem
        '
        Me.COMToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.COMPORTToolStripMenuItem, Me.FindPortsToolStripMenuItem, Me.ConnectToolStripMenuItem})
        Me.COMToolStripMenuItem.Name = "COMToolStripMenuItem"
        Me.COMToolStripMenuItem.Size = New System.Drawing.Size(81, 20)
        Me.COMToolStripMenuItem.Text = "Connection"
        '
        'COMPORTToolStripMenuItem
        '
        Me.COMPORTToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.cbbToolStripCOMports})
        Me.COMPORTToolStripMenuItem.Name = "COMPORTToolStripMenuItem"
        Me.COMPORTToolStripMenuItem.Size = New System.Drawing.Size(133, 22)
        Me.COMPORTToolStripMenuItem.Text = "COM PORT"
        '
        'cbbToolStripCOMports
        '
        Me.cbbToolStripCOMports.Name = "cbbToolStripCOMports"
        Me.cbbToolStripCOMports.Size = New System.Drawing.Size(121, 23)
        Me.cbbToolStripCOMports.Text = My.MySettings.Default.cbbToolStripCOMport
        '
        'FindPortsToolStripMenuItem
        '
        Me.FindPortsToolStripMenuItem.Name = "FindPortsToolStripMenuItem"
        Me.FindPortsToolStripMenuItem.Size = New System.Drawing.Size(133, 22)
        Me.FindPortsToolStripMenuItem.Text = "Find Ports"
        '
        'ConnectToolStripMenuItem
        '
        Me.ConnectToolStripMenuItem.Name = "ConnectToolStripMenuItem"
        Me.ConnectToolStripMenuItem.Size = New System.Drawing.Size(133, 22)
        Me.ConnectToolStripMenuItem.Text = "Connect"
        '
        'AboutToolStripMenuItem
        '
        Me.AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
        Me.AboutToolStripMenuItem.Size = New System.Drawing.Size(52, 20)
        Me.AboutToolStripMenuItem.Text = "About"
        '
        'lblInfoMessage
        '
        Me.lblInfoMessage.BackColor = System.Drawing.SystemColors.Window
        Me.lblInfoMessage.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblInfoMessage.Location = New System.Drawing.Point(217, 508)
        Me.lblInfoMessage.Name = "lblInfoMessage"
        Me.lblInfoMessage.Size = New System.Drawing.Size(303, 21)
        Me.lblInfoMessage.TabIndex = 175
        Me.lblInfoMessage.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnClearShape
        '
        Me.btnClearShape.Location = New System.Drawing.Point(424, 242)
        Me.btnClearShape.Name = "btnClearShape"
        Me.btnClearShape.Size = New System.Drawing.Size(97, 37)
        Me.btnClearShape.TabIndex = 176
        Me.btnClearShape.Text = "Clear Shape"
        Me.btnClearShape.UseVisualStyleBackColor = True
        '
        'RBvelocity
        '
        Me.RBvelocity.AutoSize = True
        Me.RBvelocity.Checked = True
        Me.RBvelocity.Location = New System.Drawing.Point(424, 325)
        Me.RBvelocity.Name = "RBvelocity"
        Me.RBvelocity.Size = New System.Drawing.Size(107, 17)
        Me.RBvelocity.TabIndex = 177
        Me.RBvelocity.TabStop = True
        Me.RBvelocity.Text = "Constant Velocity"
        Me.RBvelocity.UseVisualStyleBackColor = True
        '
        'RBdwell
        '
        Me.RBdwell.AutoSize = True
        Me.RBdwell.Location = New System.Drawing.Point(424, 348)
        Me.RBdwell.Name = "RBdwell"
        Me.RBdwell.Size = New System.Drawing.Size(96, 17)
        Me.RBdwell.TabIndex = 178
        Me.RBdwell.Text = "Constant Dwell"
        Me.RBdwell.UseVisualStyleBackColor = True
        '
        'FormUI
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(527, 539)
        Me.Controls.Add(Me.RBdwell)
        Me.Controls.Add(Me.RBvelocity)
        Me.Controls.Add(Me.btnClearShape)
        Me.Controls.Add(Me.lblInfoMessage)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.txtbShapeName)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.lblYmouse)
        Me.Controls.Add(Me.lblXmouse)
        Me.Controls.Add(Me.btnDeleteStep)
        Me.Controls.Add(Me.btnAddStepAfter)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.nudY)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.nudX)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.nudStep)
        Me.Controls.Add(Me.lblPocketScreen)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.ProgressBar)
        Me.Controls.Add(Me.lblComMessage)
        Me.Controls.Add(Me.MenuStrip1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.MaximizeBox = False
        Me.Name = "FormUI"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "STM Programmable Sweep Editor"
        CType(Me.nudStep, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudX, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudY, System.ComponentModel.ISupportInitialize).EndInit()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ofdBackupFileName As System.Windows.Forms.OpenFileDialog
    Friend WithEvents SerialPort1 As System.IO.Ports.SerialPort
    Friend WithEvents lblComMessage As System.Windows.Forms.Label
    Friend WithEvents ProgressBar As System.Windows.Forms.ProgressBar
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents sfdBackupFileName As System.Windows.Forms.SaveFileDialog
    Friend WithEvents lblPocketScreen As System.Windows.Forms.Label
    Friend WithEvents nudStep As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents nudX As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents nudY As System.Windows.Forms.NumericUpDown
    Friend WithEvents btnAddStepAfter As System.Windows.Forms.Button
    Friend WithEvents btnDeleteStep As System.Windows.Forms.Button
    Friend WithEvents lblXmouse As System.Windows.Forms.Label
    Friend WithEvents lblYmouse As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents txtbShapeName As System.Windows.Forms.TextBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents sfdSaveShapeFileName As System.Windows.Forms.SaveFileDialog
    Friend WithEvents ofdShapeFileName As System.Windows.Forms.OpenFileDialog
    Friend WithEvents ofdDownloadFileName As System.Windows.Forms.OpenFileDialog
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents FileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents COMToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FindPortsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ConnectToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents COMPORTToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cbbToolStripCOMports As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents FullBackupToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FullRestoreToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RestorePatternToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RestoreShapeToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cbbRestorePattern As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents cbbRestoreShape As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents lblInfoMessage As System.Windows.Forms.Label
    Friend WithEvents LoadShapeFromFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents UploadShapeToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cbbUploadShape As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents DownloadShapeToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cbbDownloadShape As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents SaveShapeToDiskToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cbbLoadShape As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents AboutToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnClearShape As System.Windows.Forms.Button
    Friend WithEvents ExitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RestorePatternOk As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RestoreShapeOk As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LoadShapeFromFileOk As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents UploadShapeFromSweepOk As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DownloadShapeToSweepOk As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents UpdateSweepSoftware As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents RBvelocity As System.Windows.Forms.RadioButton
    Friend WithEvents RBdwell As System.Windows.Forms.RadioButton

End Class
