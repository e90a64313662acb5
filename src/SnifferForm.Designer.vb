<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SnifferForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SnifferForm))
        Me.txtDetails = New System.Windows.Forms.TextBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cmbLocalIp = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.btnSaveCSV = New System.Windows.Forms.Button()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.btnClear = New System.Windows.Forms.Button()
        Me.lblListening = New System.Windows.Forms.Label()
        Me.numPort = New System.Windows.Forms.NumericUpDown()
        Me.lblLastInfo = New System.Windows.Forms.Label()
        Me.lblDrift = New System.Windows.Forms.Label()
        Me.lblVersion = New System.Windows.Forms.Label()
        Me.lblSystem = New System.Windows.Forms.Label()
        Me.lblDelta = New System.Windows.Forms.Label()
        Me.lblFps = New System.Windows.Forms.Label()
        Me.btnStart = New System.Windows.Forms.Button()
        Me.lblValid = New System.Windows.Forms.Label()
        Me.btnStop = New System.Windows.Forms.Button()
        Me.lblDrops = New System.Windows.Forms.Label()
        Me.lblSender = New System.Windows.Forms.Label()
        Me.lblFrame = New System.Windows.Forms.Label()
        Me.lblTrackers = New System.Windows.Forms.Label()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.lv = New DoubleBufferedListView()
        Me.Panel1.SuspendLayout()
        CType(Me.numPort, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'txtDetails
        '
        Me.txtDetails.BackColor = System.Drawing.Color.DarkGray
        Me.txtDetails.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.txtDetails.Location = New System.Drawing.Point(0, 522)
        Me.txtDetails.Multiline = True
        Me.txtDetails.Name = "txtDetails"
        Me.txtDetails.Size = New System.Drawing.Size(1047, 160)
        Me.txtDetails.TabIndex = 4
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.FromArgb(CType(CType(34, Byte), Integer), CType(CType(34, Byte), Integer), CType(CType(34, Byte), Integer))
        Me.Panel1.Controls.Add(Me.PictureBox1)
        Me.Panel1.Controls.Add(Me.Label3)
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Controls.Add(Me.cmbLocalIp)
        Me.Panel1.Controls.Add(Me.Label2)
        Me.Panel1.Controls.Add(Me.btnSaveCSV)
        Me.Panel1.Controls.Add(Me.btnSave)
        Me.Panel1.Controls.Add(Me.btnClear)
        Me.Panel1.Controls.Add(Me.lblListening)
        Me.Panel1.Controls.Add(Me.numPort)
        Me.Panel1.Controls.Add(Me.lblLastInfo)
        Me.Panel1.Controls.Add(Me.lblDrift)
        Me.Panel1.Controls.Add(Me.lblVersion)
        Me.Panel1.Controls.Add(Me.lblSystem)
        Me.Panel1.Controls.Add(Me.lblDelta)
        Me.Panel1.Controls.Add(Me.lblFps)
        Me.Panel1.Controls.Add(Me.btnStart)
        Me.Panel1.Controls.Add(Me.lblValid)
        Me.Panel1.Controls.Add(Me.btnStop)
        Me.Panel1.Controls.Add(Me.lblDrops)
        Me.Panel1.Controls.Add(Me.lblSender)
        Me.Panel1.Controls.Add(Me.lblFrame)
        Me.Panel1.Controls.Add(Me.lblTrackers)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(1047, 257)
        Me.Panel1.TabIndex = 10
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.ForeColor = System.Drawing.Color.SteelBlue
        Me.Label3.Location = New System.Drawing.Point(25, 15)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(51, 13)
        Me.Label3.TabIndex = 24
        Me.Label3.Text = "PSN Port"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.ForeColor = System.Drawing.Color.SteelBlue
        Me.Label1.Location = New System.Drawing.Point(25, 53)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(50, 13)
        Me.Label1.TabIndex = 23
        Me.Label1.Text = "Sniffer IP"
        '
        'cmbLocalIp
        '
        Me.cmbLocalIp.BackColor = System.Drawing.Color.DarkGray
        Me.cmbLocalIp.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbLocalIp.FormattingEnabled = True
        Me.cmbLocalIp.Location = New System.Drawing.Point(28, 69)
        Me.cmbLocalIp.Name = "cmbLocalIp"
        Me.cmbLocalIp.Size = New System.Drawing.Size(120, 21)
        Me.cmbLocalIp.TabIndex = 22
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.ForeColor = System.Drawing.Color.SteelBlue
        Me.Label2.Location = New System.Drawing.Point(933, 214)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(91, 13)
        Me.Label2.TabIndex = 21
        Me.Label2.Text = "OBDATIA Controls Ltd"
        '
        'btnSaveCSV
        '
        Me.btnSaveCSV.BackColor = System.Drawing.Color.SteelBlue
        Me.btnSaveCSV.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnSaveCSV.Location = New System.Drawing.Point(636, 205)
        Me.btnSaveCSV.Name = "btnSaveCSV"
        Me.btnSaveCSV.Size = New System.Drawing.Size(120, 30)
        Me.btnSaveCSV.TabIndex = 20
        Me.btnSaveCSV.Text = "Save Log CSV"
        Me.btnSaveCSV.UseVisualStyleBackColor = False
        '
        'btnSave
        '
        Me.btnSave.BackColor = System.Drawing.Color.SteelBlue
        Me.btnSave.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnSave.Location = New System.Drawing.Point(636, 158)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(120, 30)
        Me.btnSave.TabIndex = 19
        Me.btnSave.Text = "Save Log Txt"
        Me.btnSave.UseVisualStyleBackColor = False
        '
        'btnClear
        '
        Me.btnClear.BackColor = System.Drawing.Color.SteelBlue
        Me.btnClear.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnClear.Location = New System.Drawing.Point(28, 205)
        Me.btnClear.Name = "btnClear"
        Me.btnClear.Size = New System.Drawing.Size(120, 30)
        Me.btnClear.TabIndex = 18
        Me.btnClear.Text = "Clear"
        Me.btnClear.UseVisualStyleBackColor = False
        '
        'lblListening
        '
        Me.lblListening.BackColor = System.Drawing.Color.DarkGray
        Me.lblListening.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblListening.Location = New System.Drawing.Point(166, 31)
        Me.lblListening.Name = "lblListening"
        Me.lblListening.Size = New System.Drawing.Size(180, 20)
        Me.lblListening.TabIndex = 17
        Me.lblListening.Text = "Sniffing: -"
        Me.lblListening.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'numPort
        '
        Me.numPort.BackColor = System.Drawing.Color.DarkGray
        Me.numPort.Location = New System.Drawing.Point(28, 31)
        Me.numPort.Maximum = New Decimal(New Integer() {65535, 0, 0, 0})
        Me.numPort.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.numPort.Name = "numPort"
        Me.numPort.Size = New System.Drawing.Size(120, 20)
        Me.numPort.TabIndex = 15
        Me.numPort.Value = New Decimal(New Integer() {56565, 0, 0, 0})
        '
        'lblLastInfo
        '
        Me.lblLastInfo.BackColor = System.Drawing.Color.DarkGray
        Me.lblLastInfo.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblLastInfo.Location = New System.Drawing.Point(636, 31)
        Me.lblLastInfo.Name = "lblLastInfo"
        Me.lblLastInfo.Size = New System.Drawing.Size(120, 20)
        Me.lblLastInfo.TabIndex = 14
        Me.lblLastInfo.Text = "INFO: -"
        Me.lblLastInfo.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblDrift
        '
        Me.lblDrift.BackColor = System.Drawing.Color.DarkGray
        Me.lblDrift.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblDrift.Location = New System.Drawing.Point(363, 111)
        Me.lblDrift.Name = "lblDrift"
        Me.lblDrift.Size = New System.Drawing.Size(120, 20)
        Me.lblDrift.TabIndex = 13
        Me.lblDrift.Text = "Drift: -"
        Me.lblDrift.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblVersion
        '
        Me.lblVersion.BackColor = System.Drawing.Color.DarkGray
        Me.lblVersion.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblVersion.Location = New System.Drawing.Point(636, 70)
        Me.lblVersion.Name = "lblVersion"
        Me.lblVersion.Size = New System.Drawing.Size(120, 20)
        Me.lblVersion.TabIndex = 12
        Me.lblVersion.Text = "Ver: -"
        Me.lblVersion.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblSystem
        '
        Me.lblSystem.BackColor = System.Drawing.Color.DarkGray
        Me.lblSystem.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblSystem.Location = New System.Drawing.Point(166, 111)
        Me.lblSystem.Name = "lblSystem"
        Me.lblSystem.Size = New System.Drawing.Size(180, 20)
        Me.lblSystem.TabIndex = 11
        Me.lblSystem.Text = "System: -"
        Me.lblSystem.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblDelta
        '
        Me.lblDelta.BackColor = System.Drawing.Color.DarkGray
        Me.lblDelta.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblDelta.Location = New System.Drawing.Point(363, 70)
        Me.lblDelta.Name = "lblDelta"
        Me.lblDelta.Size = New System.Drawing.Size(120, 20)
        Me.lblDelta.TabIndex = 10
        Me.lblDelta.Text = "Δt: -"
        Me.lblDelta.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblFps
        '
        Me.lblFps.BackColor = System.Drawing.Color.DarkGray
        Me.lblFps.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblFps.Location = New System.Drawing.Point(363, 31)
        Me.lblFps.Name = "lblFps"
        Me.lblFps.Size = New System.Drawing.Size(120, 20)
        Me.lblFps.TabIndex = 9
        Me.lblFps.Text = "Rate: -"
        Me.lblFps.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnStart
        '
        Me.btnStart.BackColor = System.Drawing.Color.SteelBlue
        Me.btnStart.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnStart.Location = New System.Drawing.Point(28, 111)
        Me.btnStart.Name = "btnStart"
        Me.btnStart.Size = New System.Drawing.Size(120, 30)
        Me.btnStart.TabIndex = 0
        Me.btnStart.Text = "Start Sniffing"
        Me.btnStart.UseVisualStyleBackColor = False
        '
        'lblValid
        '
        Me.lblValid.BackColor = System.Drawing.Color.DarkGray
        Me.lblValid.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblValid.Location = New System.Drawing.Point(500, 70)
        Me.lblValid.Name = "lblValid"
        Me.lblValid.Size = New System.Drawing.Size(120, 20)
        Me.lblValid.TabIndex = 8
        Me.lblValid.Text = "Valid: -"
        Me.lblValid.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnStop
        '
        Me.btnStop.BackColor = System.Drawing.Color.SteelBlue
        Me.btnStop.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnStop.Location = New System.Drawing.Point(28, 158)
        Me.btnStop.Name = "btnStop"
        Me.btnStop.Size = New System.Drawing.Size(120, 30)
        Me.btnStop.TabIndex = 1
        Me.btnStop.Text = "Stop Sniffing"
        Me.btnStop.UseVisualStyleBackColor = False
        '
        'lblDrops
        '
        Me.lblDrops.BackColor = System.Drawing.Color.DarkGray
        Me.lblDrops.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblDrops.Location = New System.Drawing.Point(500, 111)
        Me.lblDrops.Name = "lblDrops"
        Me.lblDrops.Size = New System.Drawing.Size(120, 20)
        Me.lblDrops.TabIndex = 7
        Me.lblDrops.Text = "Drops: -"
        Me.lblDrops.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblSender
        '
        Me.lblSender.BackColor = System.Drawing.Color.DarkGray
        Me.lblSender.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblSender.Location = New System.Drawing.Point(166, 70)
        Me.lblSender.Name = "lblSender"
        Me.lblSender.Size = New System.Drawing.Size(180, 20)
        Me.lblSender.TabIndex = 4
        Me.lblSender.Text = "Sender: -"
        Me.lblSender.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblFrame
        '
        Me.lblFrame.BackColor = System.Drawing.Color.DarkGray
        Me.lblFrame.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblFrame.Location = New System.Drawing.Point(500, 31)
        Me.lblFrame.Name = "lblFrame"
        Me.lblFrame.Size = New System.Drawing.Size(120, 20)
        Me.lblFrame.TabIndex = 6
        Me.lblFrame.Text = "Frame: -"
        Me.lblFrame.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblTrackers
        '
        Me.lblTrackers.BackColor = System.Drawing.Color.DarkGray
        Me.lblTrackers.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblTrackers.Location = New System.Drawing.Point(636, 111)
        Me.lblTrackers.Name = "lblTrackers"
        Me.lblTrackers.Size = New System.Drawing.Size(120, 20)
        Me.lblTrackers.TabIndex = 5
        Me.lblTrackers.Text = "Trackers: -"
        Me.lblTrackers.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.InitialImage = CType(resources.GetObject("PictureBox1.InitialImage"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(777, 31)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(247, 130)
        Me.PictureBox1.TabIndex = 25
        Me.PictureBox1.TabStop = False
        '
        'lv
        '
        Me.lv.BackColor = System.Drawing.Color.DarkGray
        Me.lv.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lv.HideSelection = False
        Me.lv.Location = New System.Drawing.Point(0, 0)
        Me.lv.Name = "lv"
        Me.lv.Size = New System.Drawing.Size(1047, 682)
        Me.lv.TabIndex = 3
        Me.lv.UseCompatibleStateImageBehavior = False
        '
        'SnifferForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1047, 682)
        Me.Controls.Add(Me.lv)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.txtDetails)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "SnifferForm"
        Me.Text = "PSN Sniffer V1.0"
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.numPort, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtDetails As TextBox
    Friend WithEvents Panel1 As Panel
    Friend WithEvents btnSaveCSV As Button
    Friend WithEvents btnSave As Button
    Friend WithEvents btnClear As Button
    Friend WithEvents lblListening As Label
    Friend WithEvents numPort As NumericUpDown
    Friend WithEvents lblLastInfo As Label
    Friend WithEvents lblDrift As Label
    Friend WithEvents lblVersion As Label
    Friend WithEvents lblSystem As Label
    Friend WithEvents lblDelta As Label
    Friend WithEvents lblFps As Label
    Friend WithEvents btnStart As Button
    Friend WithEvents lblValid As Label
    Friend WithEvents btnStop As Button
    Friend WithEvents lblDrops As Label
    Friend WithEvents lblSender As Label
    Friend WithEvents lblFrame As Label
    Friend WithEvents lblTrackers As Label
    Friend WithEvents lv As DoubleBufferedListView
    Friend WithEvents Label2 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents cmbLocalIp As System.Windows.Forms.ComboBox
    Friend WithEvents PictureBox1 As PictureBox
End Class
