<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ChartWellInfo
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ChartWellInfo))
    Me.chkChartAP = New System.Windows.Forms.CheckBox
    Me.chkChartBP = New System.Windows.Forms.CheckBox
    Me.OK_Button = New System.Windows.Forms.Button
    Me.btnCancel = New System.Windows.Forms.Button
    Me.chkTubingA = New System.Windows.Forms.CheckBox
    Me.chkCasingB = New System.Windows.Forms.CheckBox
    Me.chkTubingB = New System.Windows.Forms.CheckBox
    Me.chkCasingA = New System.Windows.Forms.CheckBox
    Me.chkCustomB = New System.Windows.Forms.CheckBox
    Me.chkCustomA = New System.Windows.Forms.CheckBox
    Me.txtCustomA = New System.Windows.Forms.TextBox
    Me.txtCustomB = New System.Windows.Forms.TextBox
    Me.grpChannelA = New System.Windows.Forms.GroupBox
    Me.grpChannelALabel = New System.Windows.Forms.GroupBox
    Me.grpChannelAColors = New System.Windows.Forms.GroupBox
    Me.btnTempAColor = New System.Windows.Forms.Button
    Me.btnPressAColor = New System.Windows.Forms.Button
    Me.grpChannelB = New System.Windows.Forms.GroupBox
    Me.grpChannelBColors = New System.Windows.Forms.GroupBox
    Me.btnTempBColor = New System.Windows.Forms.Button
    Me.btnPressBColor = New System.Windows.Forms.Button
    Me.grpChannelBLabel = New System.Windows.Forms.GroupBox
    Me.grpPressure = New System.Windows.Forms.GroupBox
    Me.cboPressureFormat = New System.Windows.Forms.ComboBox
    Me.grpDecimal = New System.Windows.Forms.GroupBox
    Me.cboDecimalFormat = New System.Windows.Forms.ComboBox
    Me.chkSingleChart = New System.Windows.Forms.CheckBox
    Me.grpChartInfo = New System.Windows.Forms.GroupBox
    Me.grpAbsolute = New System.Windows.Forms.GroupBox
    Me.nudAbsolute = New System.Windows.Forms.NumericUpDown
    Me.chkForceZero = New System.Windows.Forms.CheckBox
    Me.grpWellInfo = New System.Windows.Forms.GroupBox
    Me.txtCompany = New System.Windows.Forms.TextBox
    Me.Label9 = New System.Windows.Forms.Label
    Me.txtPool = New System.Windows.Forms.ComboBox
    Me.Label1 = New System.Windows.Forms.Label
    Me.txtField = New System.Windows.Forms.ComboBox
    Me.Label2 = New System.Windows.Forms.Label
    Me.Label11 = New System.Windows.Forms.Label
    Me.Label3 = New System.Windows.Forms.Label
    Me.Label10 = New System.Windows.Forms.Label
    Me.Label4 = New System.Windows.Forms.Label
    Me.txtCFElevation = New System.Windows.Forms.TextBox
    Me.Label5 = New System.Windows.Forms.Label
    Me.txtKBElevation = New System.Windows.Forms.TextBox
    Me.Label6 = New System.Windows.Forms.Label
    Me.txtTechnician = New System.Windows.Forms.TextBox
    Me.txtWellName = New System.Windows.Forms.TextBox
    Me.txtWellLocation = New System.Windows.Forms.TextBox
    Me.txtComments = New System.Windows.Forms.TextBox
    Me.txtWellLicense = New System.Windows.Forms.TextBox
    Me.Label8 = New System.Windows.Forms.Label
    Me.cboSampleRate = New System.Windows.Forms.ComboBox
    Me.grpSampleRate = New System.Windows.Forms.GroupBox
    Me.lblStatus = New System.Windows.Forms.Label
    Me.grpSampleWindow = New System.Windows.Forms.GroupBox
    Me.lblSampleWindowTime = New System.Windows.Forms.Label
    Me.intSampleWindow = New System.Windows.Forms.NumericUpDown
    Me.grpZoomWindow = New System.Windows.Forms.GroupBox
    Me.chkLinkWindowScaling = New System.Windows.Forms.CheckBox
    Me.lblZoomWindowTime = New System.Windows.Forms.Label
    Me.intZoomWindow = New System.Windows.Forms.NumericUpDown
    Me.chkLinkChannelScaling = New System.Windows.Forms.CheckBox
    Me.grpChannelA.SuspendLayout()
    Me.grpChannelALabel.SuspendLayout()
    Me.grpChannelAColors.SuspendLayout()
    Me.grpChannelB.SuspendLayout()
    Me.grpChannelBColors.SuspendLayout()
    Me.grpChannelBLabel.SuspendLayout()
    Me.grpPressure.SuspendLayout()
    Me.grpDecimal.SuspendLayout()
    Me.grpChartInfo.SuspendLayout()
    Me.grpAbsolute.SuspendLayout()
    CType(Me.nudAbsolute, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.grpWellInfo.SuspendLayout()
    Me.grpSampleRate.SuspendLayout()
    Me.grpSampleWindow.SuspendLayout()
    CType(Me.intSampleWindow, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.grpZoomWindow.SuspendLayout()
    CType(Me.intZoomWindow, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.SuspendLayout()
    '
    'chkChartAP
    '
    Me.chkChartAP.AutoSize = True
    Me.chkChartAP.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.chkChartAP.Location = New System.Drawing.Point(5, 17)
    Me.chkChartAP.Margin = New System.Windows.Forms.Padding(2)
    Me.chkChartAP.Name = "chkChartAP"
    Me.chkChartAP.Size = New System.Drawing.Size(75, 17)
    Me.chkChartAP.TabIndex = 0
    Me.chkChartAP.Text = "A Channel"
    Me.chkChartAP.UseVisualStyleBackColor = True
    '
    'chkChartBP
    '
    Me.chkChartBP.AutoSize = True
    Me.chkChartBP.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.chkChartBP.Location = New System.Drawing.Point(5, 17)
    Me.chkChartBP.Margin = New System.Windows.Forms.Padding(2)
    Me.chkChartBP.Name = "chkChartBP"
    Me.chkChartBP.Size = New System.Drawing.Size(75, 17)
    Me.chkChartBP.TabIndex = 0
    Me.chkChartBP.Text = "B Channel"
    Me.chkChartBP.UseVisualStyleBackColor = True
    '
    'OK_Button
    '
    Me.OK_Button.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
    Me.OK_Button.DialogResult = System.Windows.Forms.DialogResult.OK
    Me.OK_Button.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.OK_Button.Location = New System.Drawing.Point(9, 423)
    Me.OK_Button.Margin = New System.Windows.Forms.Padding(2)
    Me.OK_Button.Name = "OK_Button"
    Me.OK_Button.Size = New System.Drawing.Size(100, 25)
    Me.OK_Button.TabIndex = 0
    Me.OK_Button.Text = "Set Information"
    Me.OK_Button.UseVisualStyleBackColor = True
    '
    'btnCancel
    '
    Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
    Me.btnCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.btnCancel.Location = New System.Drawing.Point(472, 423)
    Me.btnCancel.Margin = New System.Windows.Forms.Padding(2)
    Me.btnCancel.Name = "btnCancel"
    Me.btnCancel.Size = New System.Drawing.Size(100, 25)
    Me.btnCancel.TabIndex = 1
    Me.btnCancel.Text = "Cancel"
    Me.btnCancel.UseVisualStyleBackColor = True
    '
    'chkTubingA
    '
    Me.chkTubingA.AutoSize = True
    Me.chkTubingA.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.chkTubingA.Location = New System.Drawing.Point(4, 17)
    Me.chkTubingA.Margin = New System.Windows.Forms.Padding(2)
    Me.chkTubingA.Name = "chkTubingA"
    Me.chkTubingA.Size = New System.Drawing.Size(59, 17)
    Me.chkTubingA.TabIndex = 0
    Me.chkTubingA.Text = "Tubing"
    Me.chkTubingA.UseVisualStyleBackColor = True
    '
    'chkCasingB
    '
    Me.chkCasingB.AutoSize = True
    Me.chkCasingB.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.chkCasingB.Location = New System.Drawing.Point(4, 32)
    Me.chkCasingB.Margin = New System.Windows.Forms.Padding(2)
    Me.chkCasingB.Name = "chkCasingB"
    Me.chkCasingB.Size = New System.Drawing.Size(58, 17)
    Me.chkCasingB.TabIndex = 1
    Me.chkCasingB.Text = "Casing"
    Me.chkCasingB.UseVisualStyleBackColor = True
    '
    'chkTubingB
    '
    Me.chkTubingB.AutoSize = True
    Me.chkTubingB.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.chkTubingB.Location = New System.Drawing.Point(4, 15)
    Me.chkTubingB.Margin = New System.Windows.Forms.Padding(2)
    Me.chkTubingB.Name = "chkTubingB"
    Me.chkTubingB.Size = New System.Drawing.Size(59, 17)
    Me.chkTubingB.TabIndex = 0
    Me.chkTubingB.Text = "Tubing"
    Me.chkTubingB.UseVisualStyleBackColor = True
    '
    'chkCasingA
    '
    Me.chkCasingA.AutoSize = True
    Me.chkCasingA.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.chkCasingA.Location = New System.Drawing.Point(4, 34)
    Me.chkCasingA.Margin = New System.Windows.Forms.Padding(2)
    Me.chkCasingA.Name = "chkCasingA"
    Me.chkCasingA.Size = New System.Drawing.Size(58, 17)
    Me.chkCasingA.TabIndex = 1
    Me.chkCasingA.Text = "Casing"
    Me.chkCasingA.UseVisualStyleBackColor = True
    '
    'chkCustomB
    '
    Me.chkCustomB.AutoSize = True
    Me.chkCustomB.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.chkCustomB.Location = New System.Drawing.Point(4, 51)
    Me.chkCustomB.Margin = New System.Windows.Forms.Padding(2)
    Me.chkCustomB.Name = "chkCustomB"
    Me.chkCustomB.Size = New System.Drawing.Size(15, 14)
    Me.chkCustomB.TabIndex = 2
    Me.chkCustomB.UseVisualStyleBackColor = True
    '
    'chkCustomA
    '
    Me.chkCustomA.AutoSize = True
    Me.chkCustomA.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.chkCustomA.Location = New System.Drawing.Point(4, 53)
    Me.chkCustomA.Margin = New System.Windows.Forms.Padding(2)
    Me.chkCustomA.Name = "chkCustomA"
    Me.chkCustomA.Size = New System.Drawing.Size(15, 14)
    Me.chkCustomA.TabIndex = 2
    Me.chkCustomA.UseVisualStyleBackColor = True
    '
    'txtCustomA
    '
    Me.txtCustomA.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.txtCustomA.Location = New System.Drawing.Point(20, 51)
    Me.txtCustomA.Margin = New System.Windows.Forms.Padding(2)
    Me.txtCustomA.Name = "txtCustomA"
    Me.txtCustomA.Size = New System.Drawing.Size(90, 20)
    Me.txtCustomA.TabIndex = 3
    '
    'txtCustomB
    '
    Me.txtCustomB.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.txtCustomB.Location = New System.Drawing.Point(20, 49)
    Me.txtCustomB.Margin = New System.Windows.Forms.Padding(2)
    Me.txtCustomB.Name = "txtCustomB"
    Me.txtCustomB.Size = New System.Drawing.Size(90, 20)
    Me.txtCustomB.TabIndex = 3
    '
    'grpChannelA
    '
    Me.grpChannelA.Controls.Add(Me.grpChannelALabel)
    Me.grpChannelA.Controls.Add(Me.chkChartAP)
    Me.grpChannelA.Controls.Add(Me.grpChannelAColors)
    Me.grpChannelA.Location = New System.Drawing.Point(4, 15)
    Me.grpChannelA.Margin = New System.Windows.Forms.Padding(2)
    Me.grpChannelA.Name = "grpChannelA"
    Me.grpChannelA.Padding = New System.Windows.Forms.Padding(2)
    Me.grpChannelA.Size = New System.Drawing.Size(218, 119)
    Me.grpChannelA.TabIndex = 0
    Me.grpChannelA.TabStop = False
    Me.grpChannelA.Text = "Channel A"
    '
    'grpChannelALabel
    '
    Me.grpChannelALabel.Controls.Add(Me.chkTubingA)
    Me.grpChannelALabel.Controls.Add(Me.chkCasingA)
    Me.grpChannelALabel.Controls.Add(Me.txtCustomA)
    Me.grpChannelALabel.Controls.Add(Me.chkCustomA)
    Me.grpChannelALabel.Location = New System.Drawing.Point(10, 38)
    Me.grpChannelALabel.Margin = New System.Windows.Forms.Padding(2)
    Me.grpChannelALabel.Name = "grpChannelALabel"
    Me.grpChannelALabel.Padding = New System.Windows.Forms.Padding(2)
    Me.grpChannelALabel.Size = New System.Drawing.Size(112, 76)
    Me.grpChannelALabel.TabIndex = 1
    Me.grpChannelALabel.TabStop = False
    Me.grpChannelALabel.Text = "Labels"
    '
    'grpChannelAColors
    '
    Me.grpChannelAColors.Controls.Add(Me.btnTempAColor)
    Me.grpChannelAColors.Controls.Add(Me.btnPressAColor)
    Me.grpChannelAColors.Location = New System.Drawing.Point(128, 38)
    Me.grpChannelAColors.Name = "grpChannelAColors"
    Me.grpChannelAColors.Size = New System.Drawing.Size(85, 76)
    Me.grpChannelAColors.TabIndex = 2
    Me.grpChannelAColors.TabStop = False
    Me.grpChannelAColors.Text = "Colours"
    '
    'btnTempAColor
    '
    Me.btnTempAColor.Location = New System.Drawing.Point(6, 46)
    Me.btnTempAColor.Name = "btnTempAColor"
    Me.btnTempAColor.Size = New System.Drawing.Size(75, 21)
    Me.btnTempAColor.TabIndex = 2
    Me.btnTempAColor.Text = "Temperature"
    Me.btnTempAColor.UseVisualStyleBackColor = True
    Me.btnTempAColor.Visible = False
    '
    'btnPressAColor
    '
    Me.btnPressAColor.Location = New System.Drawing.Point(6, 19)
    Me.btnPressAColor.Name = "btnPressAColor"
    Me.btnPressAColor.Size = New System.Drawing.Size(75, 21)
    Me.btnPressAColor.TabIndex = 1
    Me.btnPressAColor.Text = "Pressure"
    Me.btnPressAColor.UseVisualStyleBackColor = True
    '
    'grpChannelB
    '
    Me.grpChannelB.Controls.Add(Me.grpChannelBColors)
    Me.grpChannelB.Controls.Add(Me.grpChannelBLabel)
    Me.grpChannelB.Controls.Add(Me.chkChartBP)
    Me.grpChannelB.Location = New System.Drawing.Point(4, 137)
    Me.grpChannelB.Margin = New System.Windows.Forms.Padding(2)
    Me.grpChannelB.Name = "grpChannelB"
    Me.grpChannelB.Padding = New System.Windows.Forms.Padding(2)
    Me.grpChannelB.Size = New System.Drawing.Size(218, 110)
    Me.grpChannelB.TabIndex = 1
    Me.grpChannelB.TabStop = False
    Me.grpChannelB.Text = "Channel B"
    '
    'grpChannelBColors
    '
    Me.grpChannelBColors.Controls.Add(Me.btnTempBColor)
    Me.grpChannelBColors.Controls.Add(Me.btnPressBColor)
    Me.grpChannelBColors.Location = New System.Drawing.Point(128, 34)
    Me.grpChannelBColors.Name = "grpChannelBColors"
    Me.grpChannelBColors.Size = New System.Drawing.Size(85, 76)
    Me.grpChannelBColors.TabIndex = 3
    Me.grpChannelBColors.TabStop = False
    Me.grpChannelBColors.Text = "Colours"
    '
    'btnTempBColor
    '
    Me.btnTempBColor.Location = New System.Drawing.Point(6, 46)
    Me.btnTempBColor.Name = "btnTempBColor"
    Me.btnTempBColor.Size = New System.Drawing.Size(75, 21)
    Me.btnTempBColor.TabIndex = 2
    Me.btnTempBColor.Text = "Temperature"
    Me.btnTempBColor.UseVisualStyleBackColor = True
    Me.btnTempBColor.Visible = False
    '
    'btnPressBColor
    '
    Me.btnPressBColor.Location = New System.Drawing.Point(6, 19)
    Me.btnPressBColor.Name = "btnPressBColor"
    Me.btnPressBColor.Size = New System.Drawing.Size(75, 21)
    Me.btnPressBColor.TabIndex = 1
    Me.btnPressBColor.Text = "Pressure"
    Me.btnPressBColor.UseVisualStyleBackColor = True
    '
    'grpChannelBLabel
    '
    Me.grpChannelBLabel.Controls.Add(Me.chkTubingB)
    Me.grpChannelBLabel.Controls.Add(Me.chkCasingB)
    Me.grpChannelBLabel.Controls.Add(Me.chkCustomB)
    Me.grpChannelBLabel.Controls.Add(Me.txtCustomB)
    Me.grpChannelBLabel.Location = New System.Drawing.Point(14, 34)
    Me.grpChannelBLabel.Margin = New System.Windows.Forms.Padding(2)
    Me.grpChannelBLabel.Name = "grpChannelBLabel"
    Me.grpChannelBLabel.Padding = New System.Windows.Forms.Padding(2)
    Me.grpChannelBLabel.Size = New System.Drawing.Size(112, 69)
    Me.grpChannelBLabel.TabIndex = 1
    Me.grpChannelBLabel.TabStop = False
    Me.grpChannelBLabel.Text = "Labels"
    '
    'grpPressure
    '
    Me.grpPressure.Controls.Add(Me.cboPressureFormat)
    Me.grpPressure.Location = New System.Drawing.Point(4, 309)
    Me.grpPressure.Margin = New System.Windows.Forms.Padding(2)
    Me.grpPressure.Name = "grpPressure"
    Me.grpPressure.Padding = New System.Windows.Forms.Padding(2)
    Me.grpPressure.Size = New System.Drawing.Size(101, 39)
    Me.grpPressure.TabIndex = 5
    Me.grpPressure.TabStop = False
    Me.grpPressure.Text = "Pressure Format"
    '
    'cboPressureFormat
    '
    Me.cboPressureFormat.FormattingEnabled = True
    Me.cboPressureFormat.Items.AddRange(New Object() {"KPAG", "KPAA", "PSIG", "PSIA", "BARG", "BARA"})
    Me.cboPressureFormat.Location = New System.Drawing.Point(4, 15)
    Me.cboPressureFormat.Margin = New System.Windows.Forms.Padding(2)
    Me.cboPressureFormat.Name = "cboPressureFormat"
    Me.cboPressureFormat.Size = New System.Drawing.Size(92, 21)
    Me.cboPressureFormat.TabIndex = 0
    '
    'grpDecimal
    '
    Me.grpDecimal.Controls.Add(Me.cboDecimalFormat)
    Me.grpDecimal.Location = New System.Drawing.Point(121, 9)
    Me.grpDecimal.Margin = New System.Windows.Forms.Padding(2)
    Me.grpDecimal.Name = "grpDecimal"
    Me.grpDecimal.Padding = New System.Windows.Forms.Padding(2)
    Me.grpDecimal.Size = New System.Drawing.Size(101, 40)
    Me.grpDecimal.TabIndex = 2
    Me.grpDecimal.TabStop = False
    Me.grpDecimal.Text = "Decimal Format"
    '
    'cboDecimalFormat
    '
    Me.cboDecimalFormat.FormattingEnabled = True
    Me.cboDecimalFormat.Items.AddRange(New Object() {"###,##0", "###,##0.0", "###,##0.00"})
    Me.cboDecimalFormat.Location = New System.Drawing.Point(4, 15)
    Me.cboDecimalFormat.Margin = New System.Windows.Forms.Padding(2)
    Me.cboDecimalFormat.Name = "cboDecimalFormat"
    Me.cboDecimalFormat.Size = New System.Drawing.Size(92, 21)
    Me.cboDecimalFormat.TabIndex = 0
    '
    'chkSingleChart
    '
    Me.chkSingleChart.AutoSize = True
    Me.chkSingleChart.Location = New System.Drawing.Point(9, 256)
    Me.chkSingleChart.Margin = New System.Windows.Forms.Padding(2)
    Me.chkSingleChart.Name = "chkSingleChart"
    Me.chkSingleChart.Size = New System.Drawing.Size(170, 17)
    Me.chkSingleChart.TabIndex = 2
    Me.chkSingleChart.Text = "Both Channels on Single Chart"
    Me.chkSingleChart.UseVisualStyleBackColor = True
    '
    'grpChartInfo
    '
    Me.grpChartInfo.Controls.Add(Me.chkLinkChannelScaling)
    Me.grpChartInfo.Controls.Add(Me.grpAbsolute)
    Me.grpChartInfo.Controls.Add(Me.chkForceZero)
    Me.grpChartInfo.Controls.Add(Me.grpChannelA)
    Me.grpChartInfo.Controls.Add(Me.chkSingleChart)
    Me.grpChartInfo.Controls.Add(Me.grpChannelB)
    Me.grpChartInfo.Controls.Add(Me.grpPressure)
    Me.grpChartInfo.Location = New System.Drawing.Point(9, 55)
    Me.grpChartInfo.Margin = New System.Windows.Forms.Padding(2)
    Me.grpChartInfo.Name = "grpChartInfo"
    Me.grpChartInfo.Padding = New System.Windows.Forms.Padding(2)
    Me.grpChartInfo.Size = New System.Drawing.Size(226, 353)
    Me.grpChartInfo.TabIndex = 3
    Me.grpChartInfo.TabStop = False
    Me.grpChartInfo.Text = "Chart Information"
    '
    'grpAbsolute
    '
    Me.grpAbsolute.Controls.Add(Me.nudAbsolute)
    Me.grpAbsolute.Location = New System.Drawing.Point(122, 309)
    Me.grpAbsolute.Name = "grpAbsolute"
    Me.grpAbsolute.Size = New System.Drawing.Size(91, 39)
    Me.grpAbsolute.TabIndex = 6
    Me.grpAbsolute.TabStop = False
    Me.grpAbsolute.Text = "Absolute Press"
    '
    'nudAbsolute
    '
    Me.nudAbsolute.DecimalPlaces = 2
    Me.nudAbsolute.Location = New System.Drawing.Point(6, 16)
    Me.nudAbsolute.Name = "nudAbsolute"
    Me.nudAbsolute.Size = New System.Drawing.Size(80, 20)
    Me.nudAbsolute.TabIndex = 0
    Me.nudAbsolute.Value = New Decimal(New Integer() {97, 0, 0, 0})
    '
    'chkForceZero
    '
    Me.chkForceZero.AutoSize = True
    Me.chkForceZero.Location = New System.Drawing.Point(9, 290)
    Me.chkForceZero.Margin = New System.Windows.Forms.Padding(2)
    Me.chkForceZero.Name = "chkForceZero"
    Me.chkForceZero.Size = New System.Drawing.Size(135, 17)
    Me.chkForceZero.TabIndex = 4
    Me.chkForceZero.Text = "Force Charts to show 0"
    Me.chkForceZero.UseVisualStyleBackColor = True
    '
    'grpWellInfo
    '
    Me.grpWellInfo.Controls.Add(Me.txtCompany)
    Me.grpWellInfo.Controls.Add(Me.Label9)
    Me.grpWellInfo.Controls.Add(Me.txtPool)
    Me.grpWellInfo.Controls.Add(Me.Label1)
    Me.grpWellInfo.Controls.Add(Me.txtField)
    Me.grpWellInfo.Controls.Add(Me.Label2)
    Me.grpWellInfo.Controls.Add(Me.Label11)
    Me.grpWellInfo.Controls.Add(Me.Label3)
    Me.grpWellInfo.Controls.Add(Me.Label10)
    Me.grpWellInfo.Controls.Add(Me.Label4)
    Me.grpWellInfo.Controls.Add(Me.txtCFElevation)
    Me.grpWellInfo.Controls.Add(Me.Label5)
    Me.grpWellInfo.Controls.Add(Me.txtKBElevation)
    Me.grpWellInfo.Controls.Add(Me.Label6)
    Me.grpWellInfo.Controls.Add(Me.txtTechnician)
    Me.grpWellInfo.Controls.Add(Me.txtWellName)
    Me.grpWellInfo.Controls.Add(Me.txtWellLocation)
    Me.grpWellInfo.Controls.Add(Me.txtComments)
    Me.grpWellInfo.Controls.Add(Me.txtWellLicense)
    Me.grpWellInfo.Controls.Add(Me.Label8)
    Me.grpWellInfo.Location = New System.Drawing.Point(243, 102)
    Me.grpWellInfo.Margin = New System.Windows.Forms.Padding(2)
    Me.grpWellInfo.Name = "grpWellInfo"
    Me.grpWellInfo.Padding = New System.Windows.Forms.Padding(2)
    Me.grpWellInfo.Size = New System.Drawing.Size(329, 306)
    Me.grpWellInfo.TabIndex = 6
    Me.grpWellInfo.TabStop = False
    Me.grpWellInfo.Text = "Well Information"
    '
    'txtCompany
    '
    Me.txtCompany.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.txtCompany.Location = New System.Drawing.Point(91, 31)
    Me.txtCompany.Margin = New System.Windows.Forms.Padding(2)
    Me.txtCompany.MaxLength = 50
    Me.txtCompany.Name = "txtCompany"
    Me.txtCompany.Size = New System.Drawing.Size(234, 20)
    Me.txtCompany.TabIndex = 1
    '
    'Label9
    '
    Me.Label9.AutoSize = True
    Me.Label9.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.Label9.Location = New System.Drawing.Point(4, 15)
    Me.Label9.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
    Me.Label9.Name = "Label9"
    Me.Label9.Size = New System.Drawing.Size(60, 13)
    Me.Label9.TabIndex = 40
    Me.Label9.Text = "Technician"
    '
    'txtPool
    '
    Me.txtPool.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.txtPool.FormattingEnabled = True
    Me.txtPool.Items.AddRange(New Object() {"Arcs", "Bakken", "Baldonnel", "Barons", "Basal Colorado", "Basal Mannville", "Basal Quartz", "Beaverhill Lake", "Belloy", "Belly River", "Blackstone", "Blairmore", "Blueridge", "Bluesky", "Boundary", "Bow Island", "C Cardium", "Cadomin", "Cadotte", "Camrose", "Cardium", "Charlie Lake", "Chinook", "Colony", "Colorado", "Cooking Lake", "Cummings", "Cutbank", "D-1", "D-2", "D-3", "Debolt", "Detrital", "Devonian", "Dina", "Doe Creek", "Doig", "Dunvegan", "Elkton", "Ekton-Shunda", "Ellerslie", "Ellis", "Fish Scale", "General Petroleum", "Gething", "Gilwood", "Glauconitic", "Grand Rapids", "Granite Wash", "Halfway", "Ireton", "Jefferson", "Jumping Pound", "Jurassic", "Keg River", "Kiskatinaw", "Lea Park", "Leduc", "Livingstone", "Lloydminster", "Lower Mannville", "Lower Viking", "Main Cardium", "Mannville", "Mclaren", "Mcmurray", "Middle Viking", "Milk River", "Mississippian", "Montney", "Moulton", "Muskeg", "Nikanassin", "Nisku", "Nordegg", "Nordegg-Banff", "Notikewin", "Ostracod", "Pekisko", "Rex", "Rock Creek", "Rundle", "Sawtooth", "Second White Specks", "Shunda", "Slave Point", "Sparky", "Sulphur Point", "Sunburst", "Swift", "Taber", "Taylor Flat", "Triassic", "Turner Valley", "Upper Mannville", "Upper Viking", "Viking", "Wabamun", "Wainwright", "Waseca", "Winnipegosis", "Winterburn", "Woodbend", "Banff"})
    Me.txtPool.Location = New System.Drawing.Point(91, 128)
    Me.txtPool.Margin = New System.Windows.Forms.Padding(2)
    Me.txtPool.Name = "txtPool"
    Me.txtPool.Size = New System.Drawing.Size(234, 21)
    Me.txtPool.TabIndex = 6
    '
    'Label1
    '
    Me.Label1.AutoSize = True
    Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.Label1.Location = New System.Drawing.Point(4, 34)
    Me.Label1.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
    Me.Label1.Name = "Label1"
    Me.Label1.Size = New System.Drawing.Size(51, 13)
    Me.Label1.TabIndex = 23
    Me.Label1.Text = "Company"
    '
    'txtField
    '
    Me.txtField.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.txtField.FormattingEnabled = True
    Me.txtField.Items.AddRange(New Object() {"Acheson", "Acheson East", "Adams", "Aden", "Aerial", "Albright", "Alderson", "Alexander", "Alexis", "Alix", "Alliance", "Alsask", "Alsike", "Altario", "Amber", "Amelia", "Amigo", "Ante Creek", "Ante Creek North", "Antelope", "Ardenode", "Armada", "Armisie", "Arneson", "Astotin", "Atikamik", "Atim", "Atlee-Buffalo", "Auburndale", "Badger", "Balsam", "Bantry", "Barons", "Barrhead", "Bartman", "Bashaw", "Bassano", "Battle", "Battle North", "Baxter Lake", "Beaton", "Beauvallon", "Beaverhill Lake", "Beaverlodge", "Belloy", "Bellshill Lake", "Benton", "Berland River", "Berry", "Bezanson", "Bigoray", "Bigstone", "Bilawchuk", "Bilbo", "Bindloss", "Birch", "Bittern lake", "Black", "Black Butte", "Blackfoot", "Blood", "Blueberry", "Blueridge", "Bolloque", "Bonanza", "Bonnie Glen", "Bonnyville", "Border", "Boundary Lake South", "Bow Island", "Brant", "Brazeau River", "Briker", "Bronson", "Brooks", "Brown Creek", "Bruce", "Buffalo Lake", "Byemoor", "Calais", "Campbell-Namao", "Capron", "Carbon", "Cardiff", "Caribou", "Carmangay", "Caroline", "Carrot Creek", "Carson Creek North", "Carstairs", "Carvel", "Cavalier", "Cecil", "Centron", "Cereal", "Cessford", "Chain", "Chamberlain", "Charlie", "Chauvin", "Chauvin South", "Chedderville", "Cherhill", "Cherry", "Chickadee", "Chicken", "Chigwell", "Chigwell North", "Chin Coulee", "Chinchaga", "Chinchaga North", "Chip Lake", "Cindy", "Clair", "Claresholm", "Clear Hills", "Clear Prairie", "Clive", "Colorado", "Columbia", "Compeer", "Connemara", "Connorsville", "Conrad", "Corbett", "Cordel", "Cornwall", "Countess", "Coutts", "Coyote", "Craigend", "Craigmyle", "Cranberry", "Crossfield", "Crossfield East", "Crystal", "Culp", "Cygnet", "Cyn-Pem", "Davey", "Dawson", "Deer", "Del Bonita", "Delia", "Dimsdale", "Dina", "Doe", "Dolcy", "Donalda", "Doris", "Doucette", "Dowling Lake", "Driftpile", "Drumheller", "Duhamel", "Dunvegan", "Dyberg", "Eaglesham", "Eaglesham North", "Earring", "Edberg", "Edgerton", "Edson", "Ellerslie", "Elmworth", "Elnora", "Enchant", "Ensign", "Entice", "Entwistle", "Equisetum", "Erskine", "Esther", "Estuary", "Ethel", "Evi", "Ewing Lake", "Excelsior", "Expanse", "Eyremore", "Fairydell-Bon Accord", "Farrell", "Farrow", "Fenn West", "Fenn-Big Valley", "Ferguson", "Ferrier", "Fincastle", "Fir", "Fire", "Flood", "Foley Lake", "Fort Assiniboine", "Fort Kent", "Fox Creek", "Gadsby", "Galahad", "Garden Plains", "Garrington", "Gartley", "Gayford", "Genesee", "George", "Ghost Pine", "Gift", "Gilby", "Gilwood", "Giroux Lake", "Girouxville East", "Gladys", "Gleichen", "Glen Park", "Glenevis", "Gold Creek", "Golden", "Golden Spike", "Goodwin", "Goose River", "Gordondale", "Graindale", "Grand Forks", "Grande Prairie", "Greencourt", "Greencourt East", "Grizzly", "Groat", "Grouard", "Gunn", "Hairy Hill", "Halkirk", "Halkirk East", "Hamburg", "Hamelin Creek", "Hanlan", "Hanna", "Harmattan East", "Harmattan-Elkton", "Haro", "Hartell", "Haynes", "Hays", "Hayter", "Heathdale", "Hector", "Hercules", "Herronton", "High Prairie", "High River", "Highvale", "Holburn", "Homeglen-Rimbey", "Honeysuckle", "Hooker", "Horsefly Lake", "Hotchkiss", "Hussar", "Hutch", "Huxley", "Hythe", "Innisfail", "Iosegun", "Iron Springs", "Irricana", "Islay", "Jayar", "Jenner", "Joan", "Joarcam", "Joffre", "Johnson", "Josephine", "Judy Creek", "Judy Creek South", "Jumpbush", "Jumping Pound", "Kakut", "Kakwa", "Karr", "Kaybob", "Kaybob South", "Keho", "Kelsey", "Kidney", "Killam", "Killam North", "Kim", "Kipp", "Kirkwall", "Kitty", "Knappen", "Kneller", "Knopcik", "La Glace", "Lacombe", "Lait", "Lanaway", "Lanfine", "Larne", "Lathom", "Lator", "Latornell", "Leahurst", "Leaman", "Leckie", "Leduc-Woodbend", "Legal", "Leland", "leo", "Lessard", "Liege", "Little Bow", "Little Horse", "Little Smoky", "Lloydminster", "Lochend", "Lomond", "Lone Pine Creek", "Long Coulee", "Loon", "Lubicon", "Lunnford", "Majeau", "Majorville", "Malmo", "Manir", "Manito", "Mannville", "Manola", "Manyberries", "Markerville", "Marlowe", "Marsh", "Marwayne", "Matziwan", "Mckinley", "Mcleans Creek", "Mcleod", "Medicine Hat", "Medicine River", "Meekwap", "Mellowdale", "Michichi", "Mikwan", "Milo", "Minehead", "Minnehik-Buck Lake", "Mirage", "Mitsue", "Montag", "Montgomery", "Mooney", "Morgan", "Morinville", "Morningside", "Mossleigh", "Mulligan", "Musreau", "Neerlandia", "Nelson", "Nevis", "New Norway", "Newbrook", "Ninastoko", "Niobe", "Nipisi", "Niton", "Normandville", "Norris", "Northville", "Oberlin", "Ogston", "Okotoks", "Oldman", "Omega", "Opabin", "Orchid", "Orion", "Osborn", "Otter", "Owlseye", "Oyen", "Paddle River", "Pageant", "Pakowski Lake", "Palliser", "Panny", "Panther River", "Paradise", "Parflesh", "Parker", "Parkland", "Parkland Northeast", "Paxon", "Peace Riv OS Area 1", "Peace Riv OS Area 2", "Peacock", "Peak", "Pearce", "Pearl", "Peavey", "Peco", "Pedigree", "Peerless", "Peigan", "Pelican", "Pembina", "Pendant D'oreille", "Penhold", "Penny", "Peoria", "Peppers", "Perryvale", "Peter", "Petitot", "Philomena", "Philp", "Phoenix", "Pica", "Pincher Creek", "Pine Creek", "Pinedale", "Pinehurst", "Pingel", "Pinto", "Placid", "Plain", "Pleasant", "Pollockville", "Ponoka", "Porcupine Hills", "Portage", "Pouce Coupe", "Pouce Coupe South", "Prevo", "Princess", "Pritchard", "Progress", "Province", "Provost", "Puskwaskau", "Pyramid", "Queenstown", "Quigley", "Quirk Creek", "Racost", "Radway", "Rainbow", "Rainbow South", "Rainier", "Ram", "Rambling", "Randell", "Ranfurly", "Ratz", "Reagan", "Red Earth", "Red Rock", "Red Willow", "Redfish", "Redland", "Redwater", "Reita", "Resdelin", "Resthaven", "Retlaw", "Ribstone", "Rich", "Richdale", "Richmond", "Ricinus", "Ricinus West", "Rings", "Rivercourse", "Riviere", "Robin", "Rochester", "Rockyford", "Rolla", "Romeo", "Ronalane", "Rosevear", "Rossbear", "Route", "Rowley", "Roxana", "Royal", "Royce", "Rumsey", "Rycroft", "Saddle Hills", "Sakwatamau", "Saleski", "Salt Creek", "Salter", "Samson", "Sand", "Sandy", "Sangudo", "Sarah", "Sarcee", "Saunders", "Savanna Creek", "Sawdy", "Sawn Lake", "Saxon", "Scandia", "Seal", "Sedalia", "Sedgewick", "Seiu Lake", "Senex", "Shadow", "Shane", "Shannon", "Shaw", "Shekilie", "Shekelie West", "Sheldon", "Shetland", "Shoal", "Shouldice", "Sibbald", "Siler", "Silver", "Simonette", "Simonette North", "Sinclair", "Skaro", "Slace", "Smith", "Smith Coulee", "Smoky", "Snipe Lake", "Snowfall", "Solomon", "Sounding", "Sousa", "Spencer", "Spiers", "Spirit River", "Spring Coulee", "Spruce Grove", "Spur", "St Albert-Big Lake", "St Anne", "St Paul", "Standard", "Standoff", "Stanmore", "Steele", "Steen", "Stettler", "Stettler North", "Steve", "Stewart", "Stirling", "Stolberg", "Stowe", "Strachan", "Strathmore", "Strome", "Stry", "Stump", "Sturgeon Lake", "Sturgeon Lake South", "Suffield", "Sugden", "Sullivan Lake", "Sunchild", "Sundance", "Sunnynook", "Sunset", "Superba", "Sutton", "Swalwell", "Swan Hills", "Swan Hills South", "Sweetgrass", "Swimming", "Sylvan Lake", "Taber", "Taber North", "Taber South", "Taber Southeast", "Talbot Lake", "Tangent", "Tanghe", "Tar", "Tate", "Tawatinaw", "Teepee", "Telfordville", "Templeton", "Therien", "Thorhild", "Thornbury", "Thorsby", "Three Hills Creek", "Thunder", "Timberwolf", "Timeu", "Tindastoll", "Tofield", "Tomahawk", "Tomato", "Tony Creek North", "Tracy", "Travers", "Trochu", "Trout", "Tucker Lake", "Turin", "Turner Valley", "Tweedie", "Twining", "Two Creek", "Ukalta", "Unwin", "Utikuma lake", "Valhalla", "Vauxhall", "Vega", "Ventre", "Venus", "Verger", "Vermilion", "Viking-Kinsella", "Virginia Hills", "Virgo", "Voyager", "Vulcan", "Wainwright", "Wanyandle", "Wapiti", "Wappau", "Warner", "Warspite", "Warwick", "Waskahigan", "Watelet", "Waterton", "Watts", "Wavy Lake", "Wayne-Rosedale", "Weasel", "Webster", "Wellburn", "Wembley", "West Cove", "West Drumheller", "West Prairie", "Westerose", "Westerose South", "Westlock", "Westpem", "Wetaskiwan", "Whiskey", "Whitecourt", "Whitehorse", "Whitelaw", "Whitemud", "Whitford", "Widewater", "Wild River", "Wildcat Hills", "Wildhay", "Wildhorse Creek", "Wildmere", "Wildunn Creek", "Wildwood", "Willesden Green", "Willingdon", "Willow", "Wilson Creek", "Wimborne", "Winagami", "Winchell Coulee", "Windfall", "Windy", "Wintering Hills", "Wizard Lake", "Woking", "Wolf South", "Wolverine", "Wood River", "Woodenhouse", "Woodland", "Workman", "Worsley", "Wrentham", "Yekau Lake"})
    Me.txtField.Location = New System.Drawing.Point(91, 109)
    Me.txtField.Margin = New System.Windows.Forms.Padding(2)
    Me.txtField.Name = "txtField"
    Me.txtField.Size = New System.Drawing.Size(234, 21)
    Me.txtField.TabIndex = 5
    '
    'Label2
    '
    Me.Label2.AutoSize = True
    Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.Label2.Location = New System.Drawing.Point(4, 53)
    Me.Label2.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
    Me.Label2.Name = "Label2"
    Me.Label2.Size = New System.Drawing.Size(59, 13)
    Me.Label2.TabIndex = 25
    Me.Label2.Text = "Well Name"
    '
    'Label11
    '
    Me.Label11.AutoSize = True
    Me.Label11.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.Label11.Location = New System.Drawing.Point(4, 168)
    Me.Label11.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
    Me.Label11.Name = "Label11"
    Me.Label11.Size = New System.Drawing.Size(84, 13)
    Me.Label11.TabIndex = 42
    Me.Label11.Text = "CF Elevation (m)"
    '
    'Label3
    '
    Me.Label3.AutoSize = True
    Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.Label3.Location = New System.Drawing.Point(4, 73)
    Me.Label3.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
    Me.Label3.Name = "Label3"
    Me.Label3.Size = New System.Drawing.Size(72, 13)
    Me.Label3.TabIndex = 26
    Me.Label3.Text = "Well Location"
    '
    'Label10
    '
    Me.Label10.AutoSize = True
    Me.Label10.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.Label10.Location = New System.Drawing.Point(4, 150)
    Me.Label10.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
    Me.Label10.Name = "Label10"
    Me.Label10.Size = New System.Drawing.Size(85, 13)
    Me.Label10.TabIndex = 41
    Me.Label10.Text = "KB Elevation (m)"
    '
    'Label4
    '
    Me.Label4.AutoSize = True
    Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.Label4.Location = New System.Drawing.Point(4, 93)
    Me.Label4.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
    Me.Label4.Name = "Label4"
    Me.Label4.Size = New System.Drawing.Size(68, 13)
    Me.Label4.TabIndex = 29
    Me.Label4.Text = "Well License"
    '
    'txtCFElevation
    '
    Me.txtCFElevation.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.txtCFElevation.Location = New System.Drawing.Point(91, 166)
    Me.txtCFElevation.Margin = New System.Windows.Forms.Padding(2)
    Me.txtCFElevation.MaxLength = 50
    Me.txtCFElevation.Name = "txtCFElevation"
    Me.txtCFElevation.Size = New System.Drawing.Size(234, 20)
    Me.txtCFElevation.TabIndex = 8
    '
    'Label5
    '
    Me.Label5.AutoSize = True
    Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.Label5.Location = New System.Drawing.Point(4, 115)
    Me.Label5.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
    Me.Label5.Name = "Label5"
    Me.Label5.Size = New System.Drawing.Size(29, 13)
    Me.Label5.TabIndex = 31
    Me.Label5.Text = "Field"
    '
    'txtKBElevation
    '
    Me.txtKBElevation.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.txtKBElevation.Location = New System.Drawing.Point(91, 148)
    Me.txtKBElevation.Margin = New System.Windows.Forms.Padding(2)
    Me.txtKBElevation.MaxLength = 50
    Me.txtKBElevation.Name = "txtKBElevation"
    Me.txtKBElevation.Size = New System.Drawing.Size(234, 20)
    Me.txtKBElevation.TabIndex = 7
    '
    'Label6
    '
    Me.Label6.AutoSize = True
    Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.Label6.Location = New System.Drawing.Point(4, 131)
    Me.Label6.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
    Me.Label6.Name = "Label6"
    Me.Label6.Size = New System.Drawing.Size(28, 13)
    Me.Label6.TabIndex = 32
    Me.Label6.Text = "Pool"
    '
    'txtTechnician
    '
    Me.txtTechnician.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.txtTechnician.Location = New System.Drawing.Point(91, 12)
    Me.txtTechnician.Margin = New System.Windows.Forms.Padding(2)
    Me.txtTechnician.MaxLength = 50
    Me.txtTechnician.Name = "txtTechnician"
    Me.txtTechnician.Size = New System.Drawing.Size(234, 20)
    Me.txtTechnician.TabIndex = 0
    '
    'txtWellName
    '
    Me.txtWellName.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.txtWellName.Location = New System.Drawing.Point(91, 50)
    Me.txtWellName.Margin = New System.Windows.Forms.Padding(2)
    Me.txtWellName.MaxLength = 50
    Me.txtWellName.Name = "txtWellName"
    Me.txtWellName.Size = New System.Drawing.Size(234, 20)
    Me.txtWellName.TabIndex = 2
    '
    'txtWellLocation
    '
    Me.txtWellLocation.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.txtWellLocation.Location = New System.Drawing.Point(91, 70)
    Me.txtWellLocation.Margin = New System.Windows.Forms.Padding(2)
    Me.txtWellLocation.MaxLength = 50
    Me.txtWellLocation.Name = "txtWellLocation"
    Me.txtWellLocation.Size = New System.Drawing.Size(234, 20)
    Me.txtWellLocation.TabIndex = 3
    '
    'txtComments
    '
    Me.txtComments.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.txtComments.Location = New System.Drawing.Point(91, 185)
    Me.txtComments.Margin = New System.Windows.Forms.Padding(2)
    Me.txtComments.Multiline = True
    Me.txtComments.Name = "txtComments"
    Me.txtComments.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
    Me.txtComments.Size = New System.Drawing.Size(234, 96)
    Me.txtComments.TabIndex = 9
    '
    'txtWellLicense
    '
    Me.txtWellLicense.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.txtWellLicense.Location = New System.Drawing.Point(91, 90)
    Me.txtWellLicense.Margin = New System.Windows.Forms.Padding(2)
    Me.txtWellLicense.MaxLength = 50
    Me.txtWellLicense.Name = "txtWellLicense"
    Me.txtWellLicense.Size = New System.Drawing.Size(234, 20)
    Me.txtWellLicense.TabIndex = 4
    '
    'Label8
    '
    Me.Label8.AutoSize = True
    Me.Label8.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.Label8.Location = New System.Drawing.Point(4, 187)
    Me.Label8.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
    Me.Label8.Name = "Label8"
    Me.Label8.Size = New System.Drawing.Size(56, 13)
    Me.Label8.TabIndex = 39
    Me.Label8.Text = "Comments"
    '
    'cboSampleRate
    '
    Me.cboSampleRate.FormattingEnabled = True
    Me.cboSampleRate.Items.AddRange(New Object() {"2 Seconds", "4 Seconds", "6 Seconds", "8 Seconds", "10 Seconds", "20 Seconds", "30 Seconds", "1 Minute", "5 Minute", "10 Minute", "15 Minute", "30 Minute"})
    Me.cboSampleRate.Location = New System.Drawing.Point(4, 15)
    Me.cboSampleRate.Margin = New System.Windows.Forms.Padding(2)
    Me.cboSampleRate.Name = "cboSampleRate"
    Me.cboSampleRate.Size = New System.Drawing.Size(92, 21)
    Me.cboSampleRate.TabIndex = 0
    '
    'grpSampleRate
    '
    Me.grpSampleRate.Controls.Add(Me.cboSampleRate)
    Me.grpSampleRate.Location = New System.Drawing.Point(13, 9)
    Me.grpSampleRate.Margin = New System.Windows.Forms.Padding(2)
    Me.grpSampleRate.Name = "grpSampleRate"
    Me.grpSampleRate.Padding = New System.Windows.Forms.Padding(2)
    Me.grpSampleRate.Size = New System.Drawing.Size(101, 40)
    Me.grpSampleRate.TabIndex = 1
    Me.grpSampleRate.TabStop = False
    Me.grpSampleRate.Text = "Sample Rate"
    '
    'lblStatus
    '
    Me.lblStatus.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.lblStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.lblStatus.Location = New System.Drawing.Point(113, 425)
    Me.lblStatus.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
    Me.lblStatus.Name = "lblStatus"
    Me.lblStatus.Size = New System.Drawing.Size(355, 21)
    Me.lblStatus.TabIndex = 19
    Me.lblStatus.Text = "lblStatus"
    Me.lblStatus.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
    '
    'grpSampleWindow
    '
    Me.grpSampleWindow.Controls.Add(Me.lblSampleWindowTime)
    Me.grpSampleWindow.Controls.Add(Me.intSampleWindow)
    Me.grpSampleWindow.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.grpSampleWindow.Location = New System.Drawing.Point(243, 9)
    Me.grpSampleWindow.Margin = New System.Windows.Forms.Padding(2)
    Me.grpSampleWindow.Name = "grpSampleWindow"
    Me.grpSampleWindow.Padding = New System.Windows.Forms.Padding(2)
    Me.grpSampleWindow.Size = New System.Drawing.Size(329, 40)
    Me.grpSampleWindow.TabIndex = 4
    Me.grpSampleWindow.TabStop = False
    Me.grpSampleWindow.Text = "Samples in Main Window (Min 10 - Max 1800)"
    '
    'lblSampleWindowTime
    '
    Me.lblSampleWindowTime.Location = New System.Drawing.Point(62, 17)
    Me.lblSampleWindowTime.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
    Me.lblSampleWindowTime.Name = "lblSampleWindowTime"
    Me.lblSampleWindowTime.Size = New System.Drawing.Size(176, 13)
    Me.lblSampleWindowTime.TabIndex = 1
    Me.lblSampleWindowTime.Text = "lblSampleWindowTime"
    Me.lblSampleWindowTime.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
    '
    'intSampleWindow
    '
    Me.intSampleWindow.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.intSampleWindow.Location = New System.Drawing.Point(6, 15)
    Me.intSampleWindow.Margin = New System.Windows.Forms.Padding(2)
    Me.intSampleWindow.Maximum = New Decimal(New Integer() {1800, 0, 0, 0})
    Me.intSampleWindow.Name = "intSampleWindow"
    Me.intSampleWindow.Size = New System.Drawing.Size(52, 20)
    Me.intSampleWindow.TabIndex = 0
    '
    'grpZoomWindow
    '
    Me.grpZoomWindow.Controls.Add(Me.chkLinkWindowScaling)
    Me.grpZoomWindow.Controls.Add(Me.lblZoomWindowTime)
    Me.grpZoomWindow.Controls.Add(Me.intZoomWindow)
    Me.grpZoomWindow.Location = New System.Drawing.Point(243, 55)
    Me.grpZoomWindow.Margin = New System.Windows.Forms.Padding(2)
    Me.grpZoomWindow.Name = "grpZoomWindow"
    Me.grpZoomWindow.Padding = New System.Windows.Forms.Padding(2)
    Me.grpZoomWindow.Size = New System.Drawing.Size(329, 40)
    Me.grpZoomWindow.TabIndex = 5
    Me.grpZoomWindow.TabStop = False
    Me.grpZoomWindow.Text = "Samples in Zoom Window (Min 10 - Max 300)"
    '
    'chkLinkWindowScaling
    '
    Me.chkLinkWindowScaling.AutoSize = True
    Me.chkLinkWindowScaling.Location = New System.Drawing.Point(242, 16)
    Me.chkLinkWindowScaling.Name = "chkLinkWindowScaling"
    Me.chkLinkWindowScaling.Size = New System.Drawing.Size(84, 17)
    Me.chkLinkWindowScaling.TabIndex = 2
    Me.chkLinkWindowScaling.Text = "Link Scaling"
    Me.chkLinkWindowScaling.UseVisualStyleBackColor = True
    '
    'lblZoomWindowTime
    '
    Me.lblZoomWindowTime.Location = New System.Drawing.Point(62, 17)
    Me.lblZoomWindowTime.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
    Me.lblZoomWindowTime.Name = "lblZoomWindowTime"
    Me.lblZoomWindowTime.Size = New System.Drawing.Size(176, 13)
    Me.lblZoomWindowTime.TabIndex = 1
    Me.lblZoomWindowTime.Text = "lblZoomWindowTime"
    Me.lblZoomWindowTime.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
    '
    'intZoomWindow
    '
    Me.intZoomWindow.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.intZoomWindow.Location = New System.Drawing.Point(6, 15)
    Me.intZoomWindow.Margin = New System.Windows.Forms.Padding(2)
    Me.intZoomWindow.Maximum = New Decimal(New Integer() {300, 0, 0, 0})
    Me.intZoomWindow.Name = "intZoomWindow"
    Me.intZoomWindow.Size = New System.Drawing.Size(52, 20)
    Me.intZoomWindow.TabIndex = 0
    '
    'chkLinkChannelScaling
    '
    Me.chkLinkChannelScaling.AutoSize = True
    Me.chkLinkChannelScaling.Location = New System.Drawing.Point(9, 273)
    Me.chkLinkChannelScaling.Margin = New System.Windows.Forms.Padding(2)
    Me.chkLinkChannelScaling.Name = "chkLinkChannelScaling"
    Me.chkLinkChannelScaling.Size = New System.Drawing.Size(170, 17)
    Me.chkLinkChannelScaling.TabIndex = 3
    Me.chkLinkChannelScaling.Text = "Link Scaling on both Channels"
    Me.chkLinkChannelScaling.UseVisualStyleBackColor = True
    '
    'ChartWellInfo
    '
    Me.AcceptButton = Me.OK_Button
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.CancelButton = Me.btnCancel
    Me.ClientSize = New System.Drawing.Size(580, 452)
    Me.Controls.Add(Me.grpZoomWindow)
    Me.Controls.Add(Me.grpDecimal)
    Me.Controls.Add(Me.grpSampleWindow)
    Me.Controls.Add(Me.lblStatus)
    Me.Controls.Add(Me.grpSampleRate)
    Me.Controls.Add(Me.grpWellInfo)
    Me.Controls.Add(Me.grpChartInfo)
    Me.Controls.Add(Me.btnCancel)
    Me.Controls.Add(Me.OK_Button)
    Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
    Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
    Me.Margin = New System.Windows.Forms.Padding(2)
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.Name = "ChartWellInfo"
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
    Me.Text = "Set Chart/Well Information"
    Me.grpChannelA.ResumeLayout(False)
    Me.grpChannelA.PerformLayout()
    Me.grpChannelALabel.ResumeLayout(False)
    Me.grpChannelALabel.PerformLayout()
    Me.grpChannelAColors.ResumeLayout(False)
    Me.grpChannelB.ResumeLayout(False)
    Me.grpChannelB.PerformLayout()
    Me.grpChannelBColors.ResumeLayout(False)
    Me.grpChannelBLabel.ResumeLayout(False)
    Me.grpChannelBLabel.PerformLayout()
    Me.grpPressure.ResumeLayout(False)
    Me.grpDecimal.ResumeLayout(False)
    Me.grpChartInfo.ResumeLayout(False)
    Me.grpChartInfo.PerformLayout()
    Me.grpAbsolute.ResumeLayout(False)
    CType(Me.nudAbsolute, System.ComponentModel.ISupportInitialize).EndInit()
    Me.grpWellInfo.ResumeLayout(False)
    Me.grpWellInfo.PerformLayout()
    Me.grpSampleRate.ResumeLayout(False)
    Me.grpSampleWindow.ResumeLayout(False)
    CType(Me.intSampleWindow, System.ComponentModel.ISupportInitialize).EndInit()
    Me.grpZoomWindow.ResumeLayout(False)
    Me.grpZoomWindow.PerformLayout()
    CType(Me.intZoomWindow, System.ComponentModel.ISupportInitialize).EndInit()
    Me.ResumeLayout(False)

  End Sub
  Friend WithEvents chkChartAP As System.Windows.Forms.CheckBox
  Friend WithEvents chkChartBP As System.Windows.Forms.CheckBox
  Friend WithEvents OK_Button As System.Windows.Forms.Button
  Friend WithEvents btnCancel As System.Windows.Forms.Button
  Friend WithEvents chkTubingA As System.Windows.Forms.CheckBox
  Friend WithEvents chkCasingB As System.Windows.Forms.CheckBox
  Friend WithEvents chkTubingB As System.Windows.Forms.CheckBox
  Friend WithEvents chkCasingA As System.Windows.Forms.CheckBox
  Friend WithEvents chkCustomB As System.Windows.Forms.CheckBox
  Friend WithEvents chkCustomA As System.Windows.Forms.CheckBox
  Friend WithEvents txtCustomA As System.Windows.Forms.TextBox
  Friend WithEvents txtCustomB As System.Windows.Forms.TextBox
  Friend WithEvents grpChannelA As System.Windows.Forms.GroupBox
  Friend WithEvents grpChannelALabel As System.Windows.Forms.GroupBox
  Friend WithEvents grpChannelB As System.Windows.Forms.GroupBox
  Friend WithEvents grpChannelBLabel As System.Windows.Forms.GroupBox
  Friend WithEvents grpPressure As System.Windows.Forms.GroupBox
  Friend WithEvents grpDecimal As System.Windows.Forms.GroupBox
  Friend WithEvents chkSingleChart As System.Windows.Forms.CheckBox
  Friend WithEvents grpChartInfo As System.Windows.Forms.GroupBox
  Friend WithEvents grpWellInfo As System.Windows.Forms.GroupBox
  Friend WithEvents txtCompany As System.Windows.Forms.TextBox
  Friend WithEvents Label9 As System.Windows.Forms.Label
  Friend WithEvents txtPool As System.Windows.Forms.ComboBox
  Friend WithEvents Label1 As System.Windows.Forms.Label
  Friend WithEvents txtField As System.Windows.Forms.ComboBox
  Friend WithEvents Label2 As System.Windows.Forms.Label
  Friend WithEvents Label11 As System.Windows.Forms.Label
  Friend WithEvents Label3 As System.Windows.Forms.Label
  Friend WithEvents Label10 As System.Windows.Forms.Label
  Friend WithEvents Label4 As System.Windows.Forms.Label
  Friend WithEvents txtCFElevation As System.Windows.Forms.TextBox
  Friend WithEvents Label5 As System.Windows.Forms.Label
  Friend WithEvents txtKBElevation As System.Windows.Forms.TextBox
  Friend WithEvents Label6 As System.Windows.Forms.Label
  Friend WithEvents txtTechnician As System.Windows.Forms.TextBox
  Friend WithEvents txtWellName As System.Windows.Forms.TextBox
  Friend WithEvents txtWellLocation As System.Windows.Forms.TextBox
  Friend WithEvents txtComments As System.Windows.Forms.TextBox
  Friend WithEvents txtWellLicense As System.Windows.Forms.TextBox
  Friend WithEvents Label8 As System.Windows.Forms.Label
  Friend WithEvents cboSampleRate As System.Windows.Forms.ComboBox
  Friend WithEvents grpSampleRate As System.Windows.Forms.GroupBox
  Friend WithEvents lblStatus As System.Windows.Forms.Label
  Friend WithEvents cboPressureFormat As System.Windows.Forms.ComboBox
  Friend WithEvents cboDecimalFormat As System.Windows.Forms.ComboBox
  Friend WithEvents chkForceZero As System.Windows.Forms.CheckBox
  Friend WithEvents grpSampleWindow As System.Windows.Forms.GroupBox
  Friend WithEvents lblSampleWindowTime As System.Windows.Forms.Label
  Friend WithEvents intSampleWindow As System.Windows.Forms.NumericUpDown
  Friend WithEvents grpZoomWindow As System.Windows.Forms.GroupBox
  Friend WithEvents lblZoomWindowTime As System.Windows.Forms.Label
  Friend WithEvents intZoomWindow As System.Windows.Forms.NumericUpDown
  Friend WithEvents grpChannelAColors As System.Windows.Forms.GroupBox
  Friend WithEvents btnPressAColor As System.Windows.Forms.Button
  Friend WithEvents btnTempAColor As System.Windows.Forms.Button
  Friend WithEvents grpChannelBColors As System.Windows.Forms.GroupBox
  Friend WithEvents btnTempBColor As System.Windows.Forms.Button
  Friend WithEvents btnPressBColor As System.Windows.Forms.Button
  Friend WithEvents chkLinkWindowScaling As System.Windows.Forms.CheckBox
  Friend WithEvents nudAbsolute As System.Windows.Forms.NumericUpDown
  Friend WithEvents grpAbsolute As System.Windows.Forms.GroupBox
  Friend WithEvents chkLinkChannelScaling As System.Windows.Forms.CheckBox
End Class
