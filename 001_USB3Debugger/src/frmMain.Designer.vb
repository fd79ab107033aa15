Partial Class FrmMain
    Inherits System.Windows.Forms.Form

    Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            CommandBuilder = Nothing
            If components IsNot Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Public ToolTip1 As ToolTip

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmMain))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.RichTextBox1 = New System.Windows.Forms.RichTextBox()
        Me.btnReceive = New System.Windows.Forms.Button()
        Me.txtSendBytes = New System.Windows.Forms.TextBox()
        Me.btnSend = New System.Windows.Forms.Button()
        Me.btnDisconnect = New System.Windows.Forms.Button()
        Me.btnConnect = New System.Windows.Forms.Button()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtFX3RegisterValue = New System.Windows.Forms.TextBox()
        Me.txtFX3Register = New System.Windows.Forms.TextBox()
        Me.btnSetFX3Register = New System.Windows.Forms.Button()
        Me.btnGetFX3Register = New System.Windows.Forms.Button()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.GroupBox12 = New System.Windows.Forms.GroupBox()
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.GroupBox14 = New System.Windows.Forms.GroupBox()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.lblDeviceState = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.lblVideoInputDetection = New System.Windows.Forms.Label()
        Me.Label22 = New System.Windows.Forms.Label()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.lblFX3Version = New System.Windows.Forms.Label()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.lblFPGAVersion = New System.Windows.Forms.Label()
        Me.lblEDIDVersion = New System.Windows.Forms.Label()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.Timer2 = New System.Windows.Forms.Timer(Me.components)
        Me.btnReset = New System.Windows.Forms.Button()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox12.SuspendLayout()
        Me.ContextMenuStrip1.SuspendLayout()
        Me.GroupBox14.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.Controls.Add(Me.RichTextBox1)
        Me.GroupBox1.Controls.Add(Me.btnReceive)
        Me.GroupBox1.Controls.Add(Me.txtSendBytes)
        Me.GroupBox1.Controls.Add(Me.btnSend)
        Me.GroupBox1.Location = New System.Drawing.Point(0, 266)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(658, 190)
        Me.GroupBox1.TabIndex = 14
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Terminal"
        '
        'RichTextBox1
        '
        Me.RichTextBox1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.RichTextBox1.Location = New System.Drawing.Point(6, 45)
        Me.RichTextBox1.Name = "RichTextBox1"
        Me.RichTextBox1.Size = New System.Drawing.Size(658, 145)
        Me.RichTextBox1.TabIndex = 15
        Me.RichTextBox1.Text = ""
        '
        'btnReceive
        '
        Me.btnReceive.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnReceive.BackColor = System.Drawing.SystemColors.Control
        Me.btnReceive.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnReceive.Enabled = False
        Me.btnReceive.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnReceive.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnReceive.Location = New System.Drawing.Point(586, 19)
        Me.btnReceive.Name = "btnReceive"
        Me.btnReceive.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnReceive.Size = New System.Drawing.Size(58, 20)
        Me.btnReceive.TabIndex = 14
        Me.btnReceive.Text = "RX"
        Me.btnReceive.UseVisualStyleBackColor = False
        '
        'txtSendBytes
        '
        Me.txtSendBytes.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSendBytes.Location = New System.Drawing.Point(6, 19)
        Me.txtSendBytes.Name = "txtSendBytes"
        Me.txtSendBytes.Size = New System.Drawing.Size(511, 20)
        Me.txtSendBytes.TabIndex = 12
        '
        'btnSend
        '
        Me.btnSend.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSend.BackColor = System.Drawing.SystemColors.Control
        Me.btnSend.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnSend.Enabled = False
        Me.btnSend.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSend.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnSend.Location = New System.Drawing.Point(523, 19)
        Me.btnSend.Name = "btnSend"
        Me.btnSend.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnSend.Size = New System.Drawing.Size(57, 20)
        Me.btnSend.TabIndex = 13
        Me.btnSend.Text = "TX"
        Me.btnSend.UseVisualStyleBackColor = False
        '
        'btnDisconnect
        '
        Me.btnDisconnect.Location = New System.Drawing.Point(12, 48)
        Me.btnDisconnect.Name = "btnDisconnect"
        Me.btnDisconnect.Size = New System.Drawing.Size(136, 30)
        Me.btnDisconnect.TabIndex = 16
        Me.btnDisconnect.Text = "Disconnect"
        '
        'btnConnect
        '
        Me.btnConnect.Location = New System.Drawing.Point(12, 12)
        Me.btnConnect.Name = "btnConnect"
        Me.btnConnect.Size = New System.Drawing.Size(136, 30)
        Me.btnConnect.TabIndex = 15
        Me.btnConnect.Text = "Connect"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.Label2)
        Me.GroupBox3.Controls.Add(Me.Label1)
        Me.GroupBox3.Controls.Add(Me.txtFX3RegisterValue)
        Me.GroupBox3.Controls.Add(Me.txtFX3Register)
        Me.GroupBox3.Controls.Add(Me.btnSetFX3Register)
        Me.GroupBox3.Controls.Add(Me.btnGetFX3Register)
        Me.GroupBox3.Location = New System.Drawing.Point(13, 19)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(129, 100)
        Me.GroupBox3.TabIndex = 16
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "FX3 Register"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(64, 25)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(34, 14)
        Me.Label2.TabIndex = 5
        Me.Label2.Text = "Value"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(11, 25)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(47, 14)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "Register"
        '
        'txtFX3RegisterValue
        '
        Me.txtFX3RegisterValue.Location = New System.Drawing.Point(64, 42)
        Me.txtFX3RegisterValue.MaxLength = 10
        Me.txtFX3RegisterValue.Name = "txtFX3RegisterValue"
        Me.txtFX3RegisterValue.Size = New System.Drawing.Size(45, 20)
        Me.txtFX3RegisterValue.TabIndex = 3
        '
        'txtFX3Register
        '
        Me.txtFX3Register.Location = New System.Drawing.Point(13, 42)
        Me.txtFX3Register.MaxLength = 2
        Me.txtFX3Register.Name = "txtFX3Register"
        Me.txtFX3Register.Size = New System.Drawing.Size(45, 20)
        Me.txtFX3Register.TabIndex = 10
        Me.txtFX3Register.Text = "00"
        '
        'btnSetFX3Register
        '
        Me.btnSetFX3Register.Enabled = False
        Me.btnSetFX3Register.Location = New System.Drawing.Point(64, 68)
        Me.btnSetFX3Register.Name = "btnSetFX3Register"
        Me.btnSetFX3Register.Size = New System.Drawing.Size(45, 23)
        Me.btnSetFX3Register.TabIndex = 1
        Me.btnSetFX3Register.Text = "Set"
        Me.btnSetFX3Register.UseVisualStyleBackColor = True
        '
        'btnGetFX3Register
        '
        Me.btnGetFX3Register.Enabled = False
        Me.btnGetFX3Register.Location = New System.Drawing.Point(13, 68)
        Me.btnGetFX3Register.Name = "btnGetFX3Register"
        Me.btnGetFX3Register.Size = New System.Drawing.Size(45, 23)
        Me.btnGetFX3Register.TabIndex = 0
        Me.btnGetFX3Register.Text = "Get"
        Me.btnGetFX3Register.UseVisualStyleBackColor = True
        '
        'Timer1
        '
        Me.Timer1.Interval = 500
        '
        'GroupBox12
        '
        Me.GroupBox12.Controls.Add(Me.GroupBox3)
        Me.GroupBox12.Location = New System.Drawing.Point(6, 132)
        Me.GroupBox12.Name = "GroupBox12"
        Me.GroupBox12.Size = New System.Drawing.Size(186, 128)
        Me.GroupBox12.TabIndex = 23
        Me.GroupBox12.TabStop = False
        Me.GroupBox12.Text = "Register Access"
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripMenuItem1, Me.ToolStripMenuItem2})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(190, 48)
        Me.ContextMenuStrip1.Text = "Program"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(189, 22)
        Me.ToolStripMenuItem1.Text = "Program RAM"
        '
        'ToolStripMenuItem2
        '
        Me.ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        Me.ToolStripMenuItem2.Size = New System.Drawing.Size(189, 22)
        Me.ToolStripMenuItem2.Text = "Program SPI EPPROM"
        '
        'GroupBox14
        '
        Me.GroupBox14.Controls.Add(Me.TableLayoutPanel1)
        Me.GroupBox14.Location = New System.Drawing.Point(173, 14)
        Me.GroupBox14.Name = "GroupBox14"
        Me.GroupBox14.Size = New System.Drawing.Size(330, 115)
        Me.GroupBox14.TabIndex = 25
        Me.GroupBox14.TabStop = False
        Me.GroupBox14.Text = "Device Info"
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.lblDeviceState, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Label3, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.lblVideoInputDetection, 1, 4)
        Me.TableLayoutPanel1.Controls.Add(Me.Label22, 0, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.Label16, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.lblFX3Version, 1, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.Label18, 0, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.lblFPGAVersion, 1, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.lblEDIDVersion, 1, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.Label20, 0, 4)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(3, 16)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 5
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(324, 96)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'lblDeviceState
        '
        Me.lblDeviceState.AutoSize = True
        Me.lblDeviceState.Location = New System.Drawing.Point(165, 0)
        Me.lblDeviceState.Name = "lblDeviceState"
        Me.lblDeviceState.Size = New System.Drawing.Size(105, 14)
        Me.lblDeviceState.TabIndex = 9
        Me.lblDeviceState.Text = "Device Not Detected"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(3, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(55, 14)
        Me.Label3.TabIndex = 8
        Me.Label3.Text = "Device ID:"
        '
        'lblVideoInputDetection
        '
        Me.lblVideoInputDetection.AutoSize = True
        Me.lblVideoInputDetection.Location = New System.Drawing.Point(165, 76)
        Me.lblVideoInputDetection.Name = "lblVideoInputDetection"
        Me.lblVideoInputDetection.Size = New System.Drawing.Size(105, 14)
        Me.lblVideoInputDetection.TabIndex = 7
        Me.lblVideoInputDetection.Text = "Device Not Detected"
        '
        'Label22
        '
        Me.Label22.AutoSize = True
        Me.Label22.Location = New System.Drawing.Point(3, 56)
        Me.Label22.Name = "Label22"
        Me.Label22.Size = New System.Drawing.Size(72, 14)
        Me.Label22.TabIndex = 6
        Me.Label22.Text = "EDID Version:"
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(3, 18)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(69, 14)
        Me.Label16.TabIndex = 0
        Me.Label16.Text = "FX3 Version:"
        '
        'lblFX3Version
        '
        Me.lblFX3Version.AutoSize = True
        Me.lblFX3Version.Location = New System.Drawing.Point(165, 18)
        Me.lblFX3Version.Name = "lblFX3Version"
        Me.lblFX3Version.Size = New System.Drawing.Size(105, 14)
        Me.lblFX3Version.TabIndex = 1
        Me.lblFX3Version.Text = "Device Not Detected"
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.Location = New System.Drawing.Point(3, 36)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(77, 14)
        Me.Label18.TabIndex = 2
        Me.Label18.Text = "FPGA Version:"
        '
        'lblFPGAVersion
        '
        Me.lblFPGAVersion.AutoSize = True
        Me.lblFPGAVersion.Location = New System.Drawing.Point(165, 36)
        Me.lblFPGAVersion.Name = "lblFPGAVersion"
        Me.lblFPGAVersion.Size = New System.Drawing.Size(105, 14)
        Me.lblFPGAVersion.TabIndex = 3
        Me.lblFPGAVersion.Text = "Device Not Detected"
        '
        'lblEDIDVersion
        '
        Me.lblEDIDVersion.AutoSize = True
        Me.lblEDIDVersion.Location = New System.Drawing.Point(165, 56)
        Me.lblEDIDVersion.Name = "lblEDIDVersion"
        Me.lblEDIDVersion.Size = New System.Drawing.Size(105, 14)
        Me.lblEDIDVersion.TabIndex = 5
        Me.lblEDIDVersion.Text = "Device Not Detected"
        '
        'Label20
        '
        Me.Label20.AutoSize = True
        Me.Label20.Location = New System.Drawing.Point(3, 76)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(64, 14)
        Me.Label20.TabIndex = 4
        Me.Label20.Text = "Video Input:"
        '
        'Timer2
        '
        Me.Timer2.Interval = 1000
        '
        'btnReset
        '
        Me.btnReset.Location = New System.Drawing.Point(12, 84)
        Me.btnReset.Name = "btnReset"
        Me.btnReset.Size = New System.Drawing.Size(136, 30)
        Me.btnReset.TabIndex = 26
        Me.btnReset.Text = "Reset"
        '
        'FrmMain
        '
        Me.ClientSize = New System.Drawing.Size(658, 456)
        Me.Controls.Add(Me.btnReset)
        Me.Controls.Add(Me.btnConnect)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.GroupBox14)
        Me.Controls.Add(Me.btnDisconnect)
        Me.Controls.Add(Me.GroupBox12)
        Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(21, 28)
        Me.Name = "FrmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Generic HID Tester"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox12.ResumeLayout(False)
        Me.ContextMenuStrip1.ResumeLayout(False)
        Me.GroupBox14.ResumeLayout(False)
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents RichTextBox1 As RichTextBox
    Public WithEvents btnReceive As Button
    Friend WithEvents txtSendBytes As TextBox
    Friend WithEvents btnDisconnect As Button
    Friend WithEvents btnConnect As Button
    Friend WithEvents GroupBox3 As GroupBox
    Friend WithEvents Label2 As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents txtFX3RegisterValue As TextBox
    Friend WithEvents txtFX3Register As TextBox
    Friend WithEvents btnSetFX3Register As Button
    Friend WithEvents btnGetFX3Register As Button
    Friend WithEvents Timer1 As Timer
    Friend WithEvents GroupBox12 As GroupBox
    Friend WithEvents ContextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem2 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents GroupBox14 As GroupBox
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents Label16 As Label
    Friend WithEvents lblFX3Version As Label
    Friend WithEvents Label18 As Label
    Friend WithEvents lblFPGAVersion As Label
    Friend WithEvents Label20 As Label
    Friend WithEvents lblEDIDVersion As Label
    Friend WithEvents Timer2 As Timer
    Friend WithEvents lblVideoInputDetection As Label
    Friend WithEvents Label22 As Label
    Friend WithEvents lblDeviceState As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents btnReset As Button
    Public WithEvents btnSend As Button
End Class
