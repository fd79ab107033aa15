Partial Class FrmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            CommandBuilder = Nothing
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmMain))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnStop = New System.Windows.Forms.Button()
        Me.btnPlay = New System.Windows.Forms.Button()
        Me.cbxDevice = New System.Windows.Forms.ComboBox()
        Me.cbxCaps = New System.Windows.Forms.ComboBox()
        Me.GroupBox17 = New System.Windows.Forms.GroupBox()
        Me.Label27 = New System.Windows.Forms.Label()
        Me.Label28 = New System.Windows.Forms.Label()
        Me.Label25 = New System.Windows.Forms.Label()
        Me.Label26 = New System.Windows.Forms.Label()
        Me.Label24 = New System.Windows.Forms.Label()
        Me.Label23 = New System.Windows.Forms.Label()
        Me.Timer3 = New System.Windows.Forms.Timer(Me.components)
        Me.cbxUseanalyser = New System.Windows.Forms.CheckBox()
        Me.cbxFrameRate = New System.Windows.Forms.ComboBox()
        Me.btnRefresh = New System.Windows.Forms.Button()
        Me.GroupBox16 = New System.Windows.Forms.GroupBox()
        Me.pbxCapture = New System.Windows.Forms.PictureBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.lblDevSyncOffset = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.lblSyncOffset = New System.Windows.Forms.Label()
        Me.lblAverageSyncOffset = New System.Windows.Forms.Label()
        Me.lblJitter = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.lblFrameDropped = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lblFrameDisplayed = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.lblAverageFrameRate = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.btnPlayAudio = New System.Windows.Forms.Button()
        Me.cbxDeviceAudio = New System.Windows.Forms.ComboBox()
        Me.btnStopAudio = New System.Windows.Forms.Button()
        Me.btnRefreshAudioDevice = New System.Windows.Forms.Button()
        Me.ContextMenuStrip1.SuspendLayout()
        Me.GroupBox17.SuspendLayout()
        Me.GroupBox16.SuspendLayout()
        CType(Me.pbxCapture, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.SuspendLayout()
        '
        'Timer1
        '
        Me.Timer1.Interval = 500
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
        'btnStop
        '
        Me.btnStop.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnStop.Location = New System.Drawing.Point(632, 19)
        Me.btnStop.Name = "btnStop"
        Me.btnStop.Size = New System.Drawing.Size(41, 23)
        Me.btnStop.TabIndex = 43
        Me.btnStop.Text = "stop"
        Me.btnStop.UseVisualStyleBackColor = True
        '
        'btnPlay
        '
        Me.btnPlay.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnPlay.Location = New System.Drawing.Point(155, 19)
        Me.btnPlay.Name = "btnPlay"
        Me.btnPlay.Size = New System.Drawing.Size(40, 23)
        Me.btnPlay.TabIndex = 42
        Me.btnPlay.Text = "Play"
        Me.btnPlay.UseVisualStyleBackColor = True
        '
        'cbxDevice
        '
        Me.cbxDevice.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cbxDevice.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbxDevice.FormattingEnabled = True
        Me.cbxDevice.Location = New System.Drawing.Point(197, 19)
        Me.cbxDevice.Name = "cbxDevice"
        Me.cbxDevice.Size = New System.Drawing.Size(135, 22)
        Me.cbxDevice.TabIndex = 44
        '
        'cbxCaps
        '
        Me.cbxCaps.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cbxCaps.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbxCaps.FormattingEnabled = True
        Me.cbxCaps.Location = New System.Drawing.Point(372, 19)
        Me.cbxCaps.Name = "cbxCaps"
        Me.cbxCaps.Size = New System.Drawing.Size(184, 22)
        Me.cbxCaps.TabIndex = 45
        '
        'GroupBox17
        '
        Me.GroupBox17.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox17.Controls.Add(Me.Label27)
        Me.GroupBox17.Controls.Add(Me.Label28)
        Me.GroupBox17.Controls.Add(Me.Label25)
        Me.GroupBox17.Controls.Add(Me.Label26)
        Me.GroupBox17.Controls.Add(Me.Label24)
        Me.GroupBox17.Controls.Add(Me.Label23)
        Me.GroupBox17.Location = New System.Drawing.Point(494, 312)
        Me.GroupBox17.Name = "GroupBox17"
        Me.GroupBox17.Size = New System.Drawing.Size(473, 67)
        Me.GroupBox17.TabIndex = 56
        Me.GroupBox17.TabStop = False
        Me.GroupBox17.Text = "Video Intermediary Filter Info"
        '
        'Label27
        '
        Me.Label27.AutoSize = True
        Me.Label27.Location = New System.Drawing.Point(179, 50)
        Me.Label27.Name = "Label27"
        Me.Label27.Size = New System.Drawing.Size(90, 14)
        Me.Label27.TabIndex = 5
        Me.Label27.Text = "No PTS Detected!"
        '
        'Label28
        '
        Me.Label28.AutoSize = True
        Me.Label28.Location = New System.Drawing.Point(9, 50)
        Me.Label28.Name = "Label28"
        Me.Label28.Size = New System.Drawing.Size(170, 14)
        Me.Label28.TabIndex = 4
        Me.Label28.Text = "Presentation Time Stamp Length : "
        '
        'Label25
        '
        Me.Label25.AutoSize = True
        Me.Label25.Location = New System.Drawing.Point(179, 33)
        Me.Label25.Name = "Label25"
        Me.Label25.Size = New System.Drawing.Size(90, 14)
        Me.Label25.TabIndex = 3
        Me.Label25.Text = "No PTS Detected!"
        '
        'Label26
        '
        Me.Label26.AutoSize = True
        Me.Label26.Location = New System.Drawing.Point(9, 33)
        Me.Label26.Name = "Label26"
        Me.Label26.Size = New System.Drawing.Size(134, 14)
        Me.Label26.TabIndex = 2
        Me.Label26.Text = "Presentation Time Stamp : "
        '
        'Label24
        '
        Me.Label24.AutoSize = True
        Me.Label24.Location = New System.Drawing.Point(179, 17)
        Me.Label24.Name = "Label24"
        Me.Label24.Size = New System.Drawing.Size(104, 14)
        Me.Label24.TabIndex = 1
        Me.Label24.Text = "No Format Detected!"
        '
        'Label23
        '
        Me.Label23.AutoSize = True
        Me.Label23.Location = New System.Drawing.Point(8, 17)
        Me.Label23.Name = "Label23"
        Me.Label23.Size = New System.Drawing.Size(44, 14)
        Me.Label23.TabIndex = 0
        Me.Label23.Text = "Video : "
        '
        'cbxUseanalyser
        '
        Me.cbxUseanalyser.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbxUseanalyser.AutoSize = True
        Me.cbxUseanalyser.Location = New System.Drawing.Point(6, 42)
        Me.cbxUseanalyser.Name = "cbxUseanalyser"
        Me.cbxUseanalyser.Size = New System.Drawing.Size(179, 18)
        Me.cbxUseanalyser.TabIndex = 57
        Me.cbxUseanalyser.Text = "Use Intermediary Filter Analyzer"
        Me.cbxUseanalyser.UseVisualStyleBackColor = True
        '
        'cbxFrameRate
        '
        Me.cbxFrameRate.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cbxFrameRate.FormattingEnabled = True
        Me.cbxFrameRate.Location = New System.Drawing.Point(562, 19)
        Me.cbxFrameRate.Name = "cbxFrameRate"
        Me.cbxFrameRate.Size = New System.Drawing.Size(65, 22)
        Me.cbxFrameRate.TabIndex = 58
        '
        'btnRefresh
        '
        Me.btnRefresh.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnRefresh.BackgroundImage = CType(My.Resources.PNG_Refresh_png_256x256, System.Drawing.Image)
        Me.btnRefresh.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.btnRefresh.Location = New System.Drawing.Point(338, 18)
        Me.btnRefresh.Name = "btnRefresh"
        Me.btnRefresh.Size = New System.Drawing.Size(28, 23)
        Me.btnRefresh.TabIndex = 59
        Me.btnRefresh.UseVisualStyleBackColor = True
        '
        'GroupBox16
        '
        Me.GroupBox16.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox16.Controls.Add(Me.pbxCapture)
        Me.GroupBox16.Location = New System.Drawing.Point(2, 1)
        Me.GroupBox16.Name = "GroupBox16"
        Me.GroupBox16.Size = New System.Drawing.Size(968, 241)
        Me.GroupBox16.TabIndex = 60
        Me.GroupBox16.TabStop = False
        Me.GroupBox16.Text = "Video"
        '
        'pbxCapture
        '
        Me.pbxCapture.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pbxCapture.Location = New System.Drawing.Point(3, 16)
        Me.pbxCapture.Name = "pbxCapture"
        Me.pbxCapture.Size = New System.Drawing.Size(962, 222)
        Me.pbxCapture.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.pbxCapture.TabIndex = 30
        Me.pbxCapture.TabStop = False
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.Controls.Add(Me.cbxFrameRate)
        Me.GroupBox1.Controls.Add(Me.cbxCaps)
        Me.GroupBox1.Controls.Add(Me.btnPlay)
        Me.GroupBox1.Controls.Add(Me.cbxUseanalyser)
        Me.GroupBox1.Controls.Add(Me.cbxDevice)
        Me.GroupBox1.Controls.Add(Me.btnStop)
        Me.GroupBox1.Controls.Add(Me.btnRefresh)
        Me.GroupBox1.Location = New System.Drawing.Point(5, 245)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(962, 61)
        Me.GroupBox1.TabIndex = 61
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Video Control"
        '
        'GroupBox2
        '
        Me.GroupBox2.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.GroupBox2.Controls.Add(Me.lblDevSyncOffset)
        Me.GroupBox2.Controls.Add(Me.Label3)
        Me.GroupBox2.Controls.Add(Me.lblSyncOffset)
        Me.GroupBox2.Controls.Add(Me.lblAverageSyncOffset)
        Me.GroupBox2.Controls.Add(Me.lblJitter)
        Me.GroupBox2.Controls.Add(Me.Label9)
        Me.GroupBox2.Controls.Add(Me.lblFrameDropped)
        Me.GroupBox2.Controls.Add(Me.Label2)
        Me.GroupBox2.Controls.Add(Me.lblFrameDisplayed)
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Controls.Add(Me.lblAverageFrameRate)
        Me.GroupBox2.Controls.Add(Me.Label6)
        Me.GroupBox2.Location = New System.Drawing.Point(5, 312)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(473, 67)
        Me.GroupBox2.TabIndex = 62
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Video Renderer Info"
        '
        'lblDevSyncOffset
        '
        Me.lblDevSyncOffset.AutoSize = True
        Me.lblDevSyncOffset.Location = New System.Drawing.Point(444, 50)
        Me.lblDevSyncOffset.Name = "lblDevSyncOffset"
        Me.lblDevSyncOffset.Size = New System.Drawing.Size(13, 14)
        Me.lblDevSyncOffset.TabIndex = 11
        Me.lblDevSyncOffset.Text = "0"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(223, 50)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(206, 14)
        Me.Label3.TabIndex = 10
        Me.Label3.Text = "Standard Deviation Sync Offset (msec) : "
        '
        'lblSyncOffset
        '
        Me.lblSyncOffset.AutoSize = True
        Me.lblSyncOffset.Location = New System.Drawing.Point(444, 33)
        Me.lblSyncOffset.Name = "lblSyncOffset"
        Me.lblSyncOffset.Size = New System.Drawing.Size(13, 14)
        Me.lblSyncOffset.TabIndex = 9
        Me.lblSyncOffset.Text = "0"
        '
        'lblAverageSyncOffset
        '
        Me.lblAverageSyncOffset.AutoSize = True
        Me.lblAverageSyncOffset.Location = New System.Drawing.Point(223, 33)
        Me.lblAverageSyncOffset.Name = "lblAverageSyncOffset"
        Me.lblAverageSyncOffset.Size = New System.Drawing.Size(157, 14)
        Me.lblAverageSyncOffset.TabIndex = 8
        Me.lblAverageSyncOffset.Text = "Average Sync Offset (msec) : "
        '
        'lblJitter
        '
        Me.lblJitter.AutoSize = True
        Me.lblJitter.Location = New System.Drawing.Point(444, 17)
        Me.lblJitter.Name = "lblJitter"
        Me.lblJitter.Size = New System.Drawing.Size(13, 14)
        Me.lblJitter.TabIndex = 7
        Me.lblJitter.Text = "0"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(222, 17)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(76, 14)
        Me.Label9.TabIndex = 6
        Me.Label9.Text = "Jitter (msec) : "
        '
        'lblFrameDropped
        '
        Me.lblFrameDropped.AutoSize = True
        Me.lblFrameDropped.Location = New System.Drawing.Point(179, 50)
        Me.lblFrameDropped.Name = "lblFrameDropped"
        Me.lblFrameDropped.Size = New System.Drawing.Size(13, 14)
        Me.lblFrameDropped.TabIndex = 5
        Me.lblFrameDropped.Text = "0"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(9, 50)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(96, 14)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Frames Dropped : "
        '
        'lblFrameDisplayed
        '
        Me.lblFrameDisplayed.AutoSize = True
        Me.lblFrameDisplayed.Location = New System.Drawing.Point(179, 33)
        Me.lblFrameDisplayed.Name = "lblFrameDisplayed"
        Me.lblFrameDisplayed.Size = New System.Drawing.Size(13, 14)
        Me.lblFrameDisplayed.TabIndex = 3
        Me.lblFrameDisplayed.Text = "0"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(9, 33)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(102, 14)
        Me.Label4.TabIndex = 2
        Me.Label4.Text = "Frames Displayed : "
        '
        'lblAverageFrameRate
        '
        Me.lblAverageFrameRate.AutoSize = True
        Me.lblAverageFrameRate.Location = New System.Drawing.Point(179, 17)
        Me.lblAverageFrameRate.Name = "lblAverageFrameRate"
        Me.lblAverageFrameRate.Size = New System.Drawing.Size(28, 14)
        Me.lblAverageFrameRate.TabIndex = 1
        Me.lblAverageFrameRate.Text = "0.00"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(8, 17)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(116, 14)
        Me.Label6.TabIndex = 0
        Me.Label6.Text = "Average Frame Rate : "
        '
        'GroupBox3
        '
        Me.GroupBox3.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox3.Controls.Add(Me.btnPlayAudio)
        Me.GroupBox3.Controls.Add(Me.cbxDeviceAudio)
        Me.GroupBox3.Controls.Add(Me.btnStopAudio)
        Me.GroupBox3.Controls.Add(Me.btnRefreshAudioDevice)
        Me.GroupBox3.Location = New System.Drawing.Point(5, 387)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(962, 61)
        Me.GroupBox3.TabIndex = 63
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Audio Control"
        '
        'btnPlayAudio
        '
        Me.btnPlayAudio.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnPlayAudio.Location = New System.Drawing.Point(155, 19)
        Me.btnPlayAudio.Name = "btnPlayAudio"
        Me.btnPlayAudio.Size = New System.Drawing.Size(40, 23)
        Me.btnPlayAudio.TabIndex = 42
        Me.btnPlayAudio.Text = "Play"
        Me.btnPlayAudio.UseVisualStyleBackColor = True
        '
        'cbxDeviceAudio
        '
        Me.cbxDeviceAudio.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cbxDeviceAudio.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbxDeviceAudio.FormattingEnabled = True
        Me.cbxDeviceAudio.Location = New System.Drawing.Point(197, 19)
        Me.cbxDeviceAudio.Name = "cbxDeviceAudio"
        Me.cbxDeviceAudio.Size = New System.Drawing.Size(395, 22)
        Me.cbxDeviceAudio.TabIndex = 44
        '
        'btnStopAudio
        '
        Me.btnStopAudio.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnStopAudio.Location = New System.Drawing.Point(632, 19)
        Me.btnStopAudio.Name = "btnStopAudio"
        Me.btnStopAudio.Size = New System.Drawing.Size(41, 23)
        Me.btnStopAudio.TabIndex = 43
        Me.btnStopAudio.Text = "stop"
        Me.btnStopAudio.UseVisualStyleBackColor = True
        '
        'btnRefreshAudioDevice
        '
        Me.btnRefreshAudioDevice.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnRefreshAudioDevice.BackgroundImage = CType(My.Resources.PNG_Refresh_png_256x256, System.Drawing.Image)
        Me.btnRefreshAudioDevice.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.btnRefreshAudioDevice.Location = New System.Drawing.Point(598, 18)
        Me.btnRefreshAudioDevice.Name = "btnRefreshAudioDevice"
        Me.btnRefreshAudioDevice.Size = New System.Drawing.Size(28, 23)
        Me.btnRefreshAudioDevice.TabIndex = 59
        Me.btnRefreshAudioDevice.UseVisualStyleBackColor = True
        '
        'FrmMain
        '
        Me.ClientSize = New System.Drawing.Size(972, 460)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox16)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.GroupBox17)
        Me.Controls.Add(Me.GroupBox2)
        Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(21, 28)
        Me.Name = "FrmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Generic HID Tester"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ContextMenuStrip1.ResumeLayout(False)
        Me.GroupBox17.ResumeLayout(False)
        Me.GroupBox17.PerformLayout()
        Me.GroupBox16.ResumeLayout(False)
        Me.GroupBox16.PerformLayout()
        CType(Me.pbxCapture, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Public ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents ContextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem2 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnStop As System.Windows.Forms.Button
    Friend WithEvents btnPlay As System.Windows.Forms.Button
    Friend WithEvents cbxDevice As System.Windows.Forms.ComboBox
    Friend WithEvents cbxCaps As System.Windows.Forms.ComboBox
    Friend WithEvents GroupBox17 As System.Windows.Forms.GroupBox
    Friend WithEvents Label27 As System.Windows.Forms.Label
    Friend WithEvents Label28 As System.Windows.Forms.Label
    Friend WithEvents Label25 As System.Windows.Forms.Label
    Friend WithEvents Label26 As System.Windows.Forms.Label
    Friend WithEvents Label24 As System.Windows.Forms.Label
    Friend WithEvents Label23 As System.Windows.Forms.Label
    Friend WithEvents Timer3 As System.Windows.Forms.Timer
    Friend WithEvents cbxUseanalyser As System.Windows.Forms.CheckBox
    Friend WithEvents cbxFrameRate As System.Windows.Forms.ComboBox
    Friend WithEvents GroupBox16 As System.Windows.Forms.GroupBox
    Friend WithEvents pbxCapture As System.Windows.Forms.PictureBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents lblDevSyncOffset As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents lblSyncOffset As System.Windows.Forms.Label
    Friend WithEvents lblAverageSyncOffset As System.Windows.Forms.Label
    Friend WithEvents lblJitter As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents lblFrameDropped As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents lblFrameDisplayed As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents lblAverageFrameRate As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents btnPlayAudio As System.Windows.Forms.Button
    Friend WithEvents cbxDeviceAudio As System.Windows.Forms.ComboBox
    Friend WithEvents btnStopAudio As System.Windows.Forms.Button
    Friend WithEvents btnRefreshAudioDevice As System.Windows.Forms.Button
    Friend WithEvents btnRefresh As System.Windows.Forms.Button
End Class
