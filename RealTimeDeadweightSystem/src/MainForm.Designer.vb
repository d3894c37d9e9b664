<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm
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
        Me.components = New System.ComponentModel.Container
        Dim PressurePane2 As DravoTec.WinForms.Pane = New DravoTec.WinForms.Pane
        Dim ZoomPane2 As DravoTec.WinForms.Pane = New DravoTec.WinForms.Pane
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainForm))
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip
        Me.mnuFile = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuExit = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuSetup = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuComSetup = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuChartWellInfo = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuRecording = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuStart = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuPause = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuReports = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuReportOptions = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuQuickView = New System.Windows.Forms.ToolStripMenuItem
        Me.lblAChannel = New System.Windows.Forms.Label
        Me.dpAReading = New DravoTec.WinForms.Gauge.DigitalPanel
        Me.lblASlope = New System.Windows.Forms.Label
        Me.dpASlope = New DravoTec.WinForms.Gauge.DigitalPanel
        Me.picASlope = New System.Windows.Forms.PictureBox
        Me.lblAdBm = New System.Windows.Forms.Label
        Me.lblBChannel = New System.Windows.Forms.Label
        Me.dpBReading = New DravoTec.WinForms.Gauge.DigitalPanel
        Me.lblBSlope = New System.Windows.Forms.Label
        Me.dpBSlope = New DravoTec.WinForms.Gauge.DigitalPanel
        Me.picBSlope = New System.Windows.Forms.PictureBox
        Me.lblBdBm = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.lblSampleRate = New System.Windows.Forms.Label
        Me.chtPressureChart = New DravoTec.WinForms.Chart
        Me.chtZoom = New DravoTec.WinForms.Chart
        Me.paStatus = New DravoTec.WinForms.Gauge.DigitalPanel
        Me.MasterPort = New System.IO.Ports.SerialPort(Me.components)
        Me.SaveChartWellInfo = New System.Windows.Forms.SaveFileDialog
        Me.tmrPoll = New System.Windows.Forms.Timer(Me.components)
        Me.MenuStrip1.SuspendLayout()
        CType(Me.picASlope, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picBSlope, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chtPressureChart, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chtZoom, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFile, Me.mnuSetup, Me.mnuRecording, Me.mnuReports})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(1016, 24)
        Me.MenuStrip1.TabIndex = 0
        '
        'mnuFile
        '
        Me.mnuFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuExit})
        Me.mnuFile.Name = "mnuFile"
        Me.mnuFile.Text = "&File"
        '
        'mnuExit
        '
        Me.mnuExit.Name = "mnuExit"
        Me.mnuExit.Text = "E&xit"
        '
        'mnuSetup
        '
        Me.mnuSetup.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuComSetup, Me.mnuChartWellInfo})
        Me.mnuSetup.Name = "mnuSetup"
        Me.mnuSetup.Text = "&Setup"
        '
        'mnuComSetup
        '
        Me.mnuComSetup.Name = "mnuComSetup"
        Me.mnuComSetup.Text = "&Communication Setup..."
        '
        'mnuChartWellInfo
        '
        Me.mnuChartWellInfo.Name = "mnuChartWellInfo"
        Me.mnuChartWellInfo.Text = "Chart/&Well Information..."
        '
        'mnuRecording
        '
        Me.mnuRecording.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuStart, Me.mnuPause})
        Me.mnuRecording.Name = "mnuRecording"
        Me.mnuRecording.Text = "&Recording"
        '
        'mnuStart
        '
        Me.mnuStart.Name = "mnuStart"
        Me.mnuStart.Text = "&Start Recording..."
        '
        'mnuPause
        '
        Me.mnuPause.Enabled = False
        Me.mnuPause.Name = "mnuPause"
        Me.mnuPause.Text = "&Pause Recording"
        '
        'mnuReports
        '
        Me.mnuReports.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuReportOptions, Me.mnuQuickView})
        Me.mnuReports.Name = "mnuReports"
        Me.mnuReports.Text = "Re&ports"
        '
        'mnuReportOptions
        '
        Me.mnuReportOptions.Name = "mnuReportOptions"
        Me.mnuReportOptions.Text = "&Report Options..."
        '
        'mnuQuickView
        '
        Me.mnuQuickView.Enabled = False
        Me.mnuQuickView.Name = "mnuQuickView"
        Me.mnuQuickView.Text = "&Quick View"
        '
        'lblAChannel
        '
        Me.lblAChannel.AutoSize = True
        Me.lblAChannel.Location = New System.Drawing.Point(12, 36)
        Me.lblAChannel.Name = "lblAChannel"
        Me.lblAChannel.Size = New System.Drawing.Size(56, 13)
        Me.lblAChannel.TabIndex = 1
        Me.lblAChannel.Text = "Channel A"
        '
        'dpAReading
        '
        Me.dpAReading.Location = New System.Drawing.Point(12, 54)
        Me.dpAReading.Name = "dpAReading"
        Me.dpAReading.Size = New System.Drawing.Size(220, 50)
        Me.dpAReading.TabIndex = 2
        '
        'lblASlope
        '
        Me.lblASlope.AutoSize = True
        Me.lblASlope.Location = New System.Drawing.Point(12, 112)
        Me.lblASlope.Name = "lblASlope"
        Me.lblASlope.Size = New System.Drawing.Size(44, 13)
        Me.lblASlope.TabIndex = 3
        Me.lblASlope.Text = "Slope A"
        '
        'dpASlope
        '
        Me.dpASlope.Location = New System.Drawing.Point(12, 130)
        Me.dpASlope.Name = "dpASlope"
        Me.dpASlope.Size = New System.Drawing.Size(180, 36)
        Me.dpASlope.TabIndex = 4
        '
        'picASlope
        '
        Me.picASlope.Location = New System.Drawing.Point(200, 136)
        Me.picASlope.Name = "picASlope"
        Me.picASlope.Size = New System.Drawing.Size(24, 24)
        Me.picASlope.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picASlope.TabIndex = 5
        Me.picASlope.TabStop = False
        '
        'lblAdBm
        '
        Me.lblAdBm.AutoSize = True
        Me.lblAdBm.Location = New System.Drawing.Point(12, 172)
        Me.lblAdBm.Name = "lblAdBm"
        Me.lblAdBm.Size = New System.Drawing.Size(28, 13)
        Me.lblAdBm.TabIndex = 6
        Me.lblAdBm.Text = "dBm"
        '
        'lblBChannel
        '
        Me.lblBChannel.AutoSize = True
        Me.lblBChannel.Location = New System.Drawing.Point(12, 206)
        Me.lblBChannel.Name = "lblBChannel"
        Me.lblBChannel.Size = New System.Drawing.Size(56, 13)
        Me.lblBChannel.TabIndex = 7
        Me.lblBChannel.Text = "Channel B"
        '
        'dpBReading
        '
        Me.dpBReading.Location = New System.Drawing.Point(12, 224)
        Me.dpBReading.Name = "dpBReading"
        Me.dpBReading.Size = New System.Drawing.Size(220, 50)
        Me.dpBReading.TabIndex = 8
        '
        'lblBSlope
        '
        Me.lblBSlope.AutoSize = True
        Me.lblBSlope.Location = New System.Drawing.Point(12, 282)
        Me.lblBSlope.Name = "lblBSlope"
        Me.lblBSlope.Size = New System.Drawing.Size(44, 13)
        Me.lblBSlope.TabIndex = 9
        Me.lblBSlope.Text = "Slope B"
        '
        'dpBSlope
        '
        Me.dpBSlope.Location = New System.Drawing.Point(12, 300)
        Me.dpBSlope.Name = "dpBSlope"
        Me.dpBSlope.Size = New System.Drawing.Size(180, 36)
        Me.dpBSlope.TabIndex = 10
        '
        'picBSlope
        '
        Me.picBSlope.Location = New System.Drawing.Point(200, 306)
        Me.picBSlope.Name = "picBSlope"
        Me.picBSlope.Size = New System.Drawing.Size(24, 24)
        Me.picBSlope.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picBSlope.TabIndex = 11
        Me.picBSlope.TabStop = False
        '
        'lblBdBm
        '
        Me.lblBdBm.AutoSize = True
        Me.lblBdBm.Location = New System.Drawing.Point(12, 342)
        Me.lblBdBm.Name = "lblBdBm"
        Me.lblBdBm.Size = New System.Drawing.Size(28, 13)
        Me.lblBdBm.TabIndex = 12
        Me.lblBdBm.Text = "dBm"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 380)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(71, 13)
        Me.Label1.TabIndex = 13
        Me.Label1.Text = "Sample Rate:"
        '
        'lblSampleRate
        '
        Me.lblSampleRate.AutoSize = True
        Me.lblSampleRate.Location = New System.Drawing.Point(90, 380)
        Me.lblSampleRate.Name = "lblSampleRate"
        Me.lblSampleRate.Size = New System.Drawing.Size(0, 13)
        Me.lblSampleRate.TabIndex = 14
        '
        'chtPressureChart
        '
        Me.chtPressureChart.AxisX.LabelAngle = 90
        Me.chtPressureChart.AxisX.Title.Text = "Time"
        Me.chtPressureChart.AxisY.LabelsFormat.Decimals = 2
        Me.chtPressureChart.AxisY.LabelsFormat.Format = DravoTec.WinForms.AxisFormat.Number
        Me.chtPressureChart.Border = New DravoTec.WinForms.Adornments.SimpleBorder(DravoTec.WinForms.Adornments.SimpleBorderType.Color, System.Drawing.Color.FromArgb(CType(CType(109, Byte), Integer), CType(CType(125, Byte), Integer), CType(CType(138, Byte), Integer)))
        Me.chtPressureChart.DataGrid.Visible = False
        Me.chtPressureChart.LegendBox.Dock = DravoTec.WinForms.DockArea.Top
        Me.chtPressureChart.Location = New System.Drawing.Point(244, 30)
        Me.chtPressureChart.Name = "chtPressureChart"
        PressurePane2.AxisY.LabelsFormat.Decimals = 2
        PressurePane2.AxisY.LabelsFormat.Format = DravoTec.WinForms.AxisFormat.Number
        Me.chtPressureChart.Panes.AddRange(New DravoTec.WinForms.Pane() {Me.chtPressureChart.MainPane, PressurePane2})
        Me.chtPressureChart.Size = New System.Drawing.Size(760, 420)
        Me.chtPressureChart.TabIndex = 15
        '
        'chtZoom
        '
        Me.chtZoom.AxisX.LabelAngle = 90
        Me.chtZoom.AxisX.Title.Text = "Zoom"
        Me.chtZoom.AxisY.LabelsFormat.Decimals = 2
        Me.chtZoom.AxisY.LabelsFormat.Format = DravoTec.WinForms.AxisFormat.Number
        Me.chtZoom.Border = New DravoTec.WinForms.Adornments.SimpleBorder(DravoTec.WinForms.Adornments.SimpleBorderType.Color, System.Drawing.Color.FromArgb(CType(CType(109, Byte), Integer), CType(CType(125, Byte), Integer), CType(CType(138, Byte), Integer)))
        Me.chtZoom.DataGrid.Visible = False
        Me.chtZoom.LegendBox.Visible = False
        Me.chtZoom.Location = New System.Drawing.Point(244, 456)
        Me.chtZoom.Name = "chtZoom"
        ZoomPane2.AxisY.LabelsFormat.Decimals = 2
        ZoomPane2.AxisY.LabelsFormat.Format = DravoTec.WinForms.AxisFormat.Number
        Me.chtZoom.Panes.AddRange(New DravoTec.WinForms.Pane() {Me.chtZoom.MainPane, ZoomPane2})
        Me.chtZoom.Size = New System.Drawing.Size(760, 240)
        Me.chtZoom.TabIndex = 16
        '
        'paStatus
        '
        Me.paStatus.Location = New System.Drawing.Point(12, 704)
        Me.paStatus.Name = "paStatus"
        Me.paStatus.Size = New System.Drawing.Size(992, 28)
        Me.paStatus.TabIndex = 17
        '
        'SaveChartWellInfo
        '
        Me.SaveChartWellInfo.DefaultExt = "DAT"
        Me.SaveChartWellInfo.Filter = "Report Files|*.dat"
        Me.SaveChartWellInfo.Title = "Save Recording As"
        '
        'tmrPoll
        '
        Me.tmrPoll.Interval = 100
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1016, 741)
        Me.Controls.Add(Me.paStatus)
        Me.Controls.Add(Me.chtZoom)
        Me.Controls.Add(Me.chtPressureChart)
        Me.Controls.Add(Me.lblSampleRate)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lblBdBm)
        Me.Controls.Add(Me.picBSlope)
        Me.Controls.Add(Me.dpBSlope)
        Me.Controls.Add(Me.lblBSlope)
        Me.Controls.Add(Me.dpBReading)
        Me.Controls.Add(Me.lblBChannel)
        Me.Controls.Add(Me.lblAdBm)
        Me.Controls.Add(Me.picASlope)
        Me.Controls.Add(Me.dpASlope)
        Me.Controls.Add(Me.lblASlope)
        Me.Controls.Add(Me.dpAReading)
        Me.Controls.Add(Me.lblAChannel)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "MainForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Real-Time Deadweight System"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        CType(Me.picASlope, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picBSlope, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chtPressureChart, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chtZoom, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents mnuFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSetup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuComSetup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuChartWellInfo As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRecording As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuStart As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPause As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuReports As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuReportOptions As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuQuickView As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lblAChannel As System.Windows.Forms.Label
    Friend WithEvents dpAReading As DravoTec.WinForms.Gauge.DigitalPanel
    Friend WithEvents lblASlope As System.Windows.Forms.Label
    Friend WithEvents dpASlope As DravoTec.WinForms.Gauge.DigitalPanel
    Friend WithEvents picASlope As System.Windows.Forms.PictureBox
    Friend WithEvents lblAdBm As System.Windows.Forms.Label
    Friend WithEvents lblBChannel As System.Windows.Forms.Label
    Friend WithEvents dpBReading As DravoTec.WinForms.Gauge.DigitalPanel
    Friend WithEvents lblBSlope As System.Windows.Forms.Label
    Friend WithEvents dpBSlope As DravoTec.WinForms.Gauge.DigitalPanel
    Friend WithEvents picBSlope As System.Windows.Forms.PictureBox
    Friend WithEvents lblBdBm As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lblSampleRate As System.Windows.Forms.Label
    Friend WithEvents chtPressureChart As DravoTec.WinForms.Chart
    Friend WithEvents chtZoom As DravoTec.WinForms.Chart
    Friend WithEvents paStatus As DravoTec.WinForms.Gauge.DigitalPanel
    Friend WithEvents MasterPort As System.IO.Ports.SerialPort
    Friend WithEvents SaveChartWellInfo As System.Windows.Forms.SaveFileDialog
    Friend WithEvents tmrPoll As System.Windows.Forms.Timer
End Class
