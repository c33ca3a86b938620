<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Main
  Inherits System.Windows.Forms.Form

  'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
  <System.Diagnostics.DebuggerNonUserCode()> _
  Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
    If Disposing Then
      If Not components Is Nothing Then
        components.Dispose()
      End If
    End If
    MyBase.Dispose(Disposing)
  End Sub

  ' Microsoft Windows Form デザイナで必要です。
  Private components As System.ComponentModel.IContainer

  Public WithEvents Timer1 As System.Windows.Forms.Timer
  Public WithEvents PortNumber As System.Windows.Forms.ComboBox
  Public WithEvents TimeOut As System.Windows.Forms.Timer
  Public WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
  Public WithEvents LabelMsg As System.Windows.Forms.Label
  Public WithEvents LabelPortSelect As System.Windows.Forms.Label
  '注意: 以下のプロシージャは Windows Form デザイナで必要です。
  'Windows Form デザイナを使って変更できます。  
  'コード エディタを使っては変更しないでください。
  <System.Diagnostics.DebuggerStepThrough()> _
  Private Sub InitializeComponent()
    Me.components = New System.ComponentModel.Container()
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Main))
    Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
    Me.PortNumber = New System.Windows.Forms.ComboBox()
    Me.TimeOut = New System.Windows.Forms.Timer(Me.components)
    Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
    Me.LabelMsg = New System.Windows.Forms.Label()
    Me.LabelPortSelect = New System.Windows.Forms.Label()
    Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog()
    Me.SerialPort1 = New System.IO.Ports.SerialPort(Me.components)
    Me.CheckBoxFPGA = New System.Windows.Forms.CheckBox()
    Me.CheckBoxDSP = New System.Windows.Forms.CheckBox()
    Me.CheckBoxEEPROM = New System.Windows.Forms.CheckBox()
    Me.CheckBoxCPU = New System.Windows.Forms.CheckBox()
    Me.ButtonGo = New System.Windows.Forms.Button()
    Me.ButtonExit = New System.Windows.Forms.Button()
    Me.ButtonRead = New System.Windows.Forms.Button()
    Me.TimerPortOpen = New System.Windows.Forms.Timer(Me.components)
    Me.gbxOptionBox = New System.Windows.Forms.GroupBox()
    Me.cbxContinue = New System.Windows.Forms.CheckBox()
    Me.gbxContinueOption = New System.Windows.Forms.GroupBox()
    Me.txtContinueDisplay = New System.Windows.Forms.TextBox()
    Me.ButtonReadVersion = New System.Windows.Forms.Button()
    Me.TimerSearchUSBComPort = New System.Windows.Forms.Timer(Me.components)
    Me.gbxOptionBox.SuspendLayout()
    Me.gbxContinueOption.SuspendLayout()
    Me.SuspendLayout()
    '
    'PortNumber
    '
    Me.PortNumber.BackColor = System.Drawing.SystemColors.Window
    Me.PortNumber.Cursor = System.Windows.Forms.Cursors.Default
    Me.PortNumber.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
    Me.PortNumber.ForeColor = System.Drawing.SystemColors.WindowText
    Me.PortNumber.Location = New System.Drawing.Point(13, 179)
    Me.PortNumber.Name = "PortNumber"
    Me.PortNumber.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.PortNumber.Size = New System.Drawing.Size(165, 23)
    Me.PortNumber.TabIndex = 7
    '
    'TimeOut
    '
    Me.TimeOut.Interval = 3000
    '
    'ProgressBar1
    '
    Me.ProgressBar1.Location = New System.Drawing.Point(22, 108)
    Me.ProgressBar1.MarqueeAnimationSpeed = 1
    Me.ProgressBar1.Name = "ProgressBar1"
    Me.ProgressBar1.Size = New System.Drawing.Size(310, 21)
    Me.ProgressBar1.TabIndex = 5
    '
    'LabelMsg
    '
    Me.LabelMsg.BackColor = System.Drawing.SystemColors.Control
    Me.LabelMsg.Cursor = System.Windows.Forms.Cursors.Default
    Me.LabelMsg.ForeColor = System.Drawing.SystemColors.ControlText
    Me.LabelMsg.Location = New System.Drawing.Point(22, 87)
    Me.LabelMsg.Name = "LabelMsg"
    Me.LabelMsg.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.LabelMsg.Size = New System.Drawing.Size(310, 18)
    Me.LabelMsg.TabIndex = 4
    '
    'LabelPortSelect
    '
    Me.LabelPortSelect.BackColor = System.Drawing.SystemColors.Control
    Me.LabelPortSelect.Cursor = System.Windows.Forms.Cursors.Default
    Me.LabelPortSelect.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
    Me.LabelPortSelect.ForeColor = System.Drawing.SystemColors.ControlText
    Me.LabelPortSelect.Location = New System.Drawing.Point(13, 154)
    Me.LabelPortSelect.Name = "LabelPortSelect"
    Me.LabelPortSelect.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.LabelPortSelect.Size = New System.Drawing.Size(165, 21)
    Me.LabelPortSelect.TabIndex = 6
    Me.LabelPortSelect.Text = "Port Select"
    '
    'FolderBrowserDialog1
    '
    Me.FolderBrowserDialog1.ShowNewFolderButton = False
    '
    'SerialPort1
    '
    Me.SerialPort1.BaudRate = 38400
    Me.SerialPort1.WriteTimeout = 3000
    '
    'CheckBoxFPGA
    '
    Me.CheckBoxFPGA.BackColor = System.Drawing.SystemColors.Control
    Me.CheckBoxFPGA.Cursor = System.Windows.Forms.Cursors.Default
    Me.CheckBoxFPGA.ForeColor = System.Drawing.SystemColors.ControlText
    Me.CheckBoxFPGA.Location = New System.Drawing.Point(12, 39)
    Me.CheckBoxFPGA.Name = "CheckBoxFPGA"
    Me.CheckBoxFPGA.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.CheckBoxFPGA.Size = New System.Drawing.Size(112, 22)
    Me.CheckBoxFPGA.TabIndex = 5
    Me.CheckBoxFPGA.Text = "FPGA FLASH"
    Me.CheckBoxFPGA.UseVisualStyleBackColor = False
    '
    'CheckBoxDSP
    '
    Me.CheckBoxDSP.BackColor = System.Drawing.SystemColors.Control
    Me.CheckBoxDSP.Cursor = System.Windows.Forms.Cursors.Default
    Me.CheckBoxDSP.ForeColor = System.Drawing.SystemColors.ControlText
    Me.CheckBoxDSP.Location = New System.Drawing.Point(12, 59)
    Me.CheckBoxDSP.Name = "CheckBoxDSP"
    Me.CheckBoxDSP.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.CheckBoxDSP.Size = New System.Drawing.Size(112, 22)
    Me.CheckBoxDSP.TabIndex = 6
    Me.CheckBoxDSP.Text = "DSP FLASH"
    Me.CheckBoxDSP.UseVisualStyleBackColor = False
    '
    'CheckBoxEEPROM
    '
    Me.CheckBoxEEPROM.BackColor = System.Drawing.SystemColors.Control
    Me.CheckBoxEEPROM.Cursor = System.Windows.Forms.Cursors.Default
    Me.CheckBoxEEPROM.Enabled = False
    Me.CheckBoxEEPROM.ForeColor = System.Drawing.SystemColors.ControlText
    Me.CheckBoxEEPROM.Location = New System.Drawing.Point(12, 79)
    Me.CheckBoxEEPROM.Name = "CheckBoxEEPROM"
    Me.CheckBoxEEPROM.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.CheckBoxEEPROM.Size = New System.Drawing.Size(112, 22)
    Me.CheckBoxEEPROM.TabIndex = 7
    Me.CheckBoxEEPROM.Text = "EEPROM"
    Me.CheckBoxEEPROM.UseVisualStyleBackColor = False
    '
    'CheckBoxCPU
    '
    Me.CheckBoxCPU.BackColor = System.Drawing.SystemColors.Control
    Me.CheckBoxCPU.Cursor = System.Windows.Forms.Cursors.Default
    Me.CheckBoxCPU.Enabled = False
    Me.CheckBoxCPU.ForeColor = System.Drawing.SystemColors.ControlText
    Me.CheckBoxCPU.Location = New System.Drawing.Point(12, 20)
    Me.CheckBoxCPU.Name = "CheckBoxCPU"
    Me.CheckBoxCPU.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.CheckBoxCPU.Size = New System.Drawing.Size(112, 22)
    Me.CheckBoxCPU.TabIndex = 4
    Me.CheckBoxCPU.Text = "CPU FLASH"
    Me.CheckBoxCPU.UseVisualStyleBackColor = False
    '
    'ButtonGo
    '
    Me.ButtonGo.Location = New System.Drawing.Point(22, 12)
    Me.ButtonGo.Name = "ButtonGo"
    Me.ButtonGo.Size = New System.Drawing.Size(140, 26)
    Me.ButtonGo.TabIndex = 0
    Me.ButtonGo.Text = "Write"
    Me.ButtonGo.UseVisualStyleBackColor = True
    '
    'ButtonExit
    '
    Me.ButtonExit.Location = New System.Drawing.Point(22, 50)
    Me.ButtonExit.Name = "ButtonExit"
    Me.ButtonExit.Size = New System.Drawing.Size(140, 26)
    Me.ButtonExit.TabIndex = 1
    Me.ButtonExit.Text = "Exit"
    Me.ButtonExit.UseVisualStyleBackColor = True
    '
    'ButtonRead
    '
    Me.ButtonRead.Location = New System.Drawing.Point(192, 50)
    Me.ButtonRead.Name = "ButtonRead"
    Me.ButtonRead.Size = New System.Drawing.Size(140, 26)
    Me.ButtonRead.TabIndex = 3
    Me.ButtonRead.Text = "Read"
    Me.ButtonRead.UseVisualStyleBackColor = True
    '
    'gbxOptionBox
    '
    Me.gbxOptionBox.Controls.Add(Me.CheckBoxCPU)
    Me.gbxOptionBox.Controls.Add(Me.CheckBoxEEPROM)
    Me.gbxOptionBox.Controls.Add(Me.CheckBoxDSP)
    Me.gbxOptionBox.Controls.Add(Me.CheckBoxFPGA)
    Me.gbxOptionBox.Location = New System.Drawing.Point(193, 154)
    Me.gbxOptionBox.Name = "gbxOptionBox"
    Me.gbxOptionBox.Size = New System.Drawing.Size(149, 108)
    Me.gbxOptionBox.TabIndex = 9
    Me.gbxOptionBox.TabStop = False
    Me.gbxOptionBox.Text = "Option"
    '
    'cbxContinue
    '
    Me.cbxContinue.AutoSize = True
    Me.cbxContinue.Location = New System.Drawing.Point(12, 19)
    Me.cbxContinue.Name = "cbxContinue"
    Me.cbxContinue.Size = New System.Drawing.Size(42, 19)
    Me.cbxContinue.TabIndex = 14
    Me.cbxContinue.Text = "On"
    Me.cbxContinue.UseVisualStyleBackColor = True
    '
    'gbxContinueOption
    '
    Me.gbxContinueOption.Controls.Add(Me.txtContinueDisplay)
    Me.gbxContinueOption.Controls.Add(Me.cbxContinue)
    Me.gbxContinueOption.Location = New System.Drawing.Point(8, 208)
    Me.gbxContinueOption.Name = "gbxContinueOption"
    Me.gbxContinueOption.Size = New System.Drawing.Size(170, 54)
    Me.gbxContinueOption.TabIndex = 8
    Me.gbxContinueOption.TabStop = False
    Me.gbxContinueOption.Text = "Continue"
    '
    'txtContinueDisplay
    '
    Me.txtContinueDisplay.Enabled = False
    Me.txtContinueDisplay.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.txtContinueDisplay.Location = New System.Drawing.Point(67, 19)
    Me.txtContinueDisplay.Name = "txtContinueDisplay"
    Me.txtContinueDisplay.Size = New System.Drawing.Size(93, 22)
    Me.txtContinueDisplay.TabIndex = 15
    Me.txtContinueDisplay.Text = "0"
    Me.txtContinueDisplay.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
    '
    'ButtonReadVersion
    '
    Me.ButtonReadVersion.Location = New System.Drawing.Point(193, 12)
    Me.ButtonReadVersion.Name = "ButtonReadVersion"
    Me.ButtonReadVersion.Size = New System.Drawing.Size(140, 26)
    Me.ButtonReadVersion.TabIndex = 2
    Me.ButtonReadVersion.Text = "Read Version"
    Me.ButtonReadVersion.UseVisualStyleBackColor = True
    '
    'TimerSearchUSBComPort
    '
    Me.TimerSearchUSBComPort.Interval = 1000
    '
    'Main
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.BackColor = System.Drawing.SystemColors.Control
    Me.ClientSize = New System.Drawing.Size(354, 283)
    Me.ControlBox = False
    Me.Controls.Add(Me.ButtonReadVersion)
    Me.Controls.Add(Me.gbxContinueOption)
    Me.Controls.Add(Me.gbxOptionBox)
    Me.Controls.Add(Me.ButtonRead)
    Me.Controls.Add(Me.ButtonExit)
    Me.Controls.Add(Me.ButtonGo)
    Me.Controls.Add(Me.PortNumber)
    Me.Controls.Add(Me.ProgressBar1)
    Me.Controls.Add(Me.LabelMsg)
    Me.Controls.Add(Me.LabelPortSelect)
    Me.Cursor = System.Windows.Forms.Cursors.Default
    Me.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
    Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
    Me.Location = New System.Drawing.Point(3, 22)
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.Name = "Main"
    Me.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
    Me.Text = "MELNEREX Flash Writer"
    Me.gbxOptionBox.ResumeLayout(False)
    Me.gbxContinueOption.ResumeLayout(False)
    Me.gbxContinueOption.PerformLayout()
    Me.ResumeLayout(False)

  End Sub
  Friend WithEvents FolderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog
  Friend WithEvents SerialPort1 As System.IO.Ports.SerialPort
  Public WithEvents CheckBoxFPGA As System.Windows.Forms.CheckBox
  Public WithEvents CheckBoxDSP As System.Windows.Forms.CheckBox
  Public WithEvents CheckBoxEEPROM As System.Windows.Forms.CheckBox
  Public WithEvents CheckBoxCPU As System.Windows.Forms.CheckBox
  Friend WithEvents ButtonGo As System.Windows.Forms.Button
  Friend WithEvents ButtonExit As System.Windows.Forms.Button
  Friend WithEvents ButtonRead As System.Windows.Forms.Button
  Friend WithEvents TimerPortOpen As System.Windows.Forms.Timer
  Friend WithEvents gbxOptionBox As System.Windows.Forms.GroupBox
  Friend WithEvents cbxContinue As System.Windows.Forms.CheckBox
  Friend WithEvents gbxContinueOption As System.Windows.Forms.GroupBox
  Friend WithEvents txtContinueDisplay As System.Windows.Forms.TextBox
  Friend WithEvents ButtonReadVersion As System.Windows.Forms.Button
  Friend WithEvents TimerSearchUSBComPort As System.Windows.Forms.Timer

End Class
