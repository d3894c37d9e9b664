<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ReportOptions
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ReportOptions))
        Me.btnViewChart = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.txtReportFile = New System.Windows.Forms.TextBox
        Me.btnBrowse = New System.Windows.Forms.Button
        Me.OFD = New System.Windows.Forms.OpenFileDialog
        Me.chkHeader1 = New System.Windows.Forms.CheckBox
        Me.chkHeader2 = New System.Windows.Forms.CheckBox
        Me.chkHeader3 = New System.Windows.Forms.CheckBox
        Me.chkHeader4 = New System.Windows.Forms.CheckBox
        Me.chkHeader5 = New System.Windows.Forms.CheckBox
        Me.chkHeader6 = New System.Windows.Forms.CheckBox
        Me.chkHeader7 = New System.Windows.Forms.CheckBox
        Me.chkHeader8 = New System.Windows.Forms.CheckBox
        Me.chkHeader9 = New System.Windows.Forms.CheckBox
        Me.chkHeader10 = New System.Windows.Forms.CheckBox
        Me.grpHeader = New System.Windows.Forms.GroupBox
        Me.btnDeselectAll = New System.Windows.Forms.Button
        Me.btnSelectAll = New System.Windows.Forms.Button
        Me.lblStart = New System.Windows.Forms.Label
        Me.grpChartOptions = New System.Windows.Forms.GroupBox
        Me.chkForceZero = New System.Windows.Forms.CheckBox
        Me.radBOnly = New System.Windows.Forms.RadioButton
        Me.radAOnly = New System.Windows.Forms.RadioButton
        Me.radBothSeparate = New System.Windows.Forms.RadioButton
        Me.radBothSingle = New System.Windows.Forms.RadioButton
        Me.cboSampleRate = New System.Windows.Forms.ComboBox
        Me.grpReportSampleRate = New System.Windows.Forms.GroupBox
        Me.btnViewReport = New System.Windows.Forms.Button
        Me.SavePrintOutFileDialog = New System.Windows.Forms.SaveFileDialog
        Me.chkIncludeSlope = New System.Windows.Forms.CheckBox
        Me.cboPressureFormat = New System.Windows.Forms.ComboBox
        Me.grpPressure = New System.Windows.Forms.GroupBox
        Me.cboDecimalFormat = New System.Windows.Forms.ComboBox
        Me.grpDecimal = New System.Windows.Forms.GroupBox
        Me.grpAbsolute = New System.Windows.Forms.GroupBox
        Me.nudAbsolute = New System.Windows.Forms.NumericUpDown
        Me.grpHeader.SuspendLayout()
        Me.grpChartOptions.SuspendLayout()
        Me.grpReportSampleRate.SuspendLayout()
        Me.grpPressure.SuspendLayout()
        Me.grpDecimal.SuspendLayout()
        Me.grpAbsolute.SuspendLayout()
        CType(Me.nudAbsolute, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnViewChart
        '
        Me.btnViewChart.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnViewChart.Location = New System.Drawing.Point(12, 346)
        Me.btnViewChart.Name = "btnViewChart"
        Me.btnViewChart.Size = New System.Drawing.Size(80, 23)
        Me.btnViewChart.TabIndex = 8
        Me.btnViewChart.Text = "View Chart"
        Me.btnViewChart.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(426, 346)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(80, 23)
        Me.btnCancel.TabIndex = 10
        Me.btnCancel.Text = "Exit"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(94, 13)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Select Report File:"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'txtReportFile
        '
        Me.txtReportFile.Location = New System.Drawing.Point(12, 25)
        Me.txtReportFile.Name = "txtReportFile"
        Me.txtReportFile.ReadOnly = True
        Me.txtReportFile.Size = New System.Drawing.Size(408, 20)
        Me.txtReportFile.TabIndex = 3
        Me.txtReportFile.TabStop = False
        '
        'btnBrowse
        '
        Me.btnBrowse.Location = New System.Drawing.Point(426, 23)
        Me.btnBrowse.Name = "btnBrowse"
        Me.btnBrowse.Size = New System.Drawing.Size(80, 23)
        Me.btnBrowse.TabIndex = 0
        Me.btnBrowse.Text = "Browse"
        Me.btnBrowse.UseVisualStyleBackColor = True
        '
        'OFD
        '
        Me.OFD.DefaultExt = "DAT"
        Me.OFD.Filter = "Report Files|*.dat|All files|*.*"
        '
        'chkHeader1
        '
        Me.chkHeader1.AutoSize = True
        Me.chkHeader1.Location = New System.Drawing.Point(6, 19)
        Me.chkHeader1.Name = "chkHeader1"
        Me.chkHeader1.Size = New System.Drawing.Size(70, 17)
        Me.chkHeader1.TabIndex = 0
        Me.chkHeader1.Text = "Company"
        Me.chkHeader1.UseVisualStyleBackColor = True
        '
        'chkHeader2
        '
        Me.chkHeader2.AutoSize = True
        Me.chkHeader2.Location = New System.Drawing.Point(6, 42)
        Me.chkHeader2.Name = "chkHeader2"
        Me.chkHeader2.Size = New System.Drawing.Size(78, 17)
        Me.chkHeader2.TabIndex = 1
        Me.chkHeader2.Text = "Well Name"
        Me.chkHeader2.UseVisualStyleBackColor = True
        '
        'chkHeader3
        '
        Me.chkHeader3.AutoSize = True
        Me.chkHeader3.Location = New System.Drawing.Point(6, 65)
        Me.chkHeader3.Name = "chkHeader3"
        Me.chkHeader3.Size = New System.Drawing.Size(91, 17)
        Me.chkHeader3.TabIndex = 2
        Me.chkHeader3.Text = "Well Location"
        Me.chkHeader3.UseVisualStyleBackColor = True
        '
        'chkHeader4
        '
        Me.chkHeader4.AutoSize = True
        Me.chkHeader4.Location = New System.Drawing.Point(6, 88)
        Me.chkHeader4.Name = "chkHeader4"
        Me.chkHeader4.Size = New System.Drawing.Size(87, 17)
        Me.chkHeader4.TabIndex = 3
        Me.chkHeader4.Text = "Well License"
        Me.chkHeader4.UseVisualStyleBackColor = True
        '
        'chkHeader5
        '
        Me.chkHeader5.AutoSize = True
        Me.chkHeader5.Location = New System.Drawing.Point(99, 19)
        Me.chkHeader5.Name = "chkHeader5"
        Me.chkHeader5.Size = New System.Drawing.Size(48, 17)
        Me.chkHeader5.TabIndex = 4
        Me.chkHeader5.Text = "Field"
        Me.chkHeader5.UseVisualStyleBackColor = True
        '
        'chkHeader6
        '
        Me.chkHeader6.AutoSize = True
        Me.chkHeader6.Location = New System.Drawing.Point(99, 42)
        Me.chkHeader6.Name = "chkHeader6"
        Me.chkHeader6.Size = New System.Drawing.Size(47, 17)
        Me.chkHeader6.TabIndex = 5
        Me.chkHeader6.Text = "Pool"
        Me.chkHeader6.UseVisualStyleBackColor = True
        '
        'chkHeader7
        '
        Me.chkHeader7.AutoSize = True
        Me.chkHeader7.Location = New System.Drawing.Point(99, 65)
        Me.chkHeader7.Name = "chkHeader7"
        Me.chkHeader7.Size = New System.Drawing.Size(104, 17)
        Me.chkHeader7.TabIndex = 6
        Me.chkHeader7.Text = "KB Elevation (m)"
        Me.chkHeader7.UseVisualStyleBackColor = True
        '
        'chkHeader8
        '
        Me.chkHeader8.AutoSize = True
        Me.chkHeader8.Location = New System.Drawing.Point(99, 88)
        Me.chkHeader8.Name = "chkHeader8"
        Me.chkHeader8.Size = New System.Drawing.Size(103, 17)
        Me.chkHeader8.TabIndex = 7
        Me.chkHeader8.Text = "CF Elevation (m)"
        Me.chkHeader8.UseVisualStyleBackColor = True
        '
        'chkHeader9
        '
        Me.chkHeader9.AutoSize = True
        Me.chkHeader9.Location = New System.Drawing.Point(208, 20)
        Me.chkHeader9.Name = "chkHeader9"
        Me.chkHeader9.Size = New System.Drawing.Size(79, 17)
        Me.chkHeader9.TabIndex = 8
        Me.chkHeader9.Text = "Technician"
        Me.chkHeader9.UseVisualStyleBackColor = True
        '
        'chkHeader10
        '
        Me.chkHeader10.AutoSize = True
        Me.chkHeader10.Location = New System.Drawing.Point(208, 43)
        Me.chkHeader10.Name = "chkHeader10"
        Me.chkHeader10.Size = New System.Drawing.Size(75, 17)
        Me.chkHeader10.TabIndex = 9
        Me.chkHeader10.Text = "Comments"
        Me.chkHeader10.UseVisualStyleBackColor = True
        '
        'grpHeader
        '
        Me.grpHeader.Controls.Add(Me.btnDeselectAll)
        Me.grpHeader.Controls.Add(Me.btnSelectAll)
        Me.grpHeader.Controls.Add(Me.chkHeader5)
        Me.grpHeader.Controls.Add(Me.chkHeader10)
        Me.grpHeader.Controls.Add(Me.chkHeader1)
        Me.grpHeader.Controls.Add(Me.chkHeader9)
        Me.grpHeader.Controls.Add(Me.chkHeader2)
        Me.grpHeader.Controls.Add(Me.chkHeader8)
        Me.grpHeader.Controls.Add(Me.chkHeader3)
        Me.grpHeader.Controls.Add(Me.chkHeader7)
        Me.grpHeader.Controls.Add(Me.chkHeader4)
        Me.grpHeader.Controls.Add(Me.chkHeader6)
        Me.grpHeader.Location = New System.Drawing.Point(202, 119)
        Me.grpHeader.Name = "grpHeader"
        Me.grpHeader.Size = New System.Drawing.Size(304, 114)
        Me.grpHeader.TabIndex = 4
        Me.grpHeader.TabStop = False
        Me.grpHeader.Text = "Select Headings to include"
        '
        'btnDeselectAll
        '
        Me.btnDeselectAll.Location = New System.Drawing.Point(208, 85)
        Me.btnDeselectAll.Name = "btnDeselectAll"
        Me.btnDeselectAll.Size = New System.Drawing.Size(80, 23)
        Me.btnDeselectAll.TabIndex = 11
        Me.btnDeselectAll.Text = "Deselect All"
        Me.btnDeselectAll.UseVisualStyleBackColor = True
        '
        'btnSelectAll
        '
        Me.btnSelectAll.Location = New System.Drawing.Point(208, 61)
        Me.btnSelectAll.Name = "btnSelectAll"
        Me.btnSelectAll.Size = New System.Drawing.Size(80, 23)
        Me.btnSelectAll.TabIndex = 10
        Me.btnSelectAll.Text = "Select All"
        Me.btnSelectAll.UseVisualStyleBackColor = True
        '
        'lblStart
        '
        Me.lblStart.AutoSize = True
        Me.lblStart.Location = New System.Drawing.Point(12, 48)
        Me.lblStart.Name = "lblStart"
        Me.lblStart.Size = New System.Drawing.Size(86, 13)
        Me.lblStart.TabIndex = 20
        Me.lblStart.Text = "Start Date/Time:"
        '
        'grpChartOptions
        '
        Me.grpChartOptions.Controls.Add(Me.chkForceZero)
        Me.grpChartOptions.Controls.Add(Me.radBOnly)
        Me.grpChartOptions.Controls.Add(Me.radAOnly)
        Me.grpChartOptions.Controls.Add(Me.radBothSeparate)
        Me.grpChartOptions.Controls.Add(Me.radBothSingle)
        Me.grpChartOptions.Location = New System.Drawing.Point(12, 119)
        Me.grpChartOptions.Name = "grpChartOptions"
        Me.grpChartOptions.Size = New System.Drawing.Size(149, 134)
        Me.grpChartOptions.TabIndex = 3
        Me.grpChartOptions.TabStop = False
        Me.grpChartOptions.Text = "Select Chart Options"
        '
        'chkForceZero
        '
        Me.chkForceZero.AutoSize = True
        Me.chkForceZero.Location = New System.Drawing.Point(6, 110)
        Me.chkForceZero.Name = "chkForceZero"
        Me.chkForceZero.Size = New System.Drawing.Size(135, 17)
        Me.chkForceZero.TabIndex = 4
        Me.chkForceZero.Text = "Force Charts to show 0"
        Me.chkForceZero.UseVisualStyleBackColor = True
        '
        'radBOnly
        '
        Me.radBOnly.AutoSize = True
        Me.radBOnly.Location = New System.Drawing.Point(6, 41)
        Me.radBOnly.Name = "radBOnly"
        Me.radBOnly.Size = New System.Drawing.Size(98, 17)
        Me.radBOnly.TabIndex = 1
        Me.radBOnly.TabStop = True
        Me.radBOnly.Text = "Channel B Only"
        Me.radBOnly.UseVisualStyleBackColor = True
        '
        'radAOnly
        '
        Me.radAOnly.AutoSize = True
        Me.radAOnly.Location = New System.Drawing.Point(6, 18)
        Me.radAOnly.Name = "radAOnly"
        Me.radAOnly.Size = New System.Drawing.Size(98, 17)
        Me.radAOnly.TabIndex = 0
        Me.radAOnly.TabStop = True
        Me.radAOnly.Text = "Channel A Only"
        Me.radAOnly.UseVisualStyleBackColor = True
        '
        'radBothSeparate
        '
        Me.radBothSeparate.AutoSize = True
        Me.radBothSeparate.Location = New System.Drawing.Point(6, 87)
        Me.radBothSeparate.Name = "radBothSeparate"
        Me.radBothSeparate.Size = New System.Drawing.Size(132, 17)
        Me.radBothSeparate.TabIndex = 3
        Me.radBothSeparate.TabStop = True
        Me.radBothSeparate.Text = "Both - Separate Charts"
        Me.radBothSeparate.UseVisualStyleBackColor = True
        '
        'radBothSingle
        '
        Me.radBothSingle.AutoSize = True
        Me.radBothSingle.Location = New System.Drawing.Point(6, 64)
        Me.radBothSingle.Name = "radBothSingle"
        Me.radBothSingle.Size = New System.Drawing.Size(113, 17)
        Me.radBothSingle.TabIndex = 2
        Me.radBothSingle.TabStop = True
        Me.radBothSingle.Text = "Both - Single Chart"
        Me.radBothSingle.UseVisualStyleBackColor = True
        '
        'cboSampleRate
        '
        Me.cboSampleRate.FormattingEnabled = True
        Me.cboSampleRate.Items.AddRange(New Object() {"2 Seconds", "4 Seconds", "6 Seconds", "8 Seconds", "10 Seconds", "20 Seconds", "30 Seconds", "1 Minute", "5 Minute", "10 Minute", "15 Minute", "30 Minute"})
        Me.cboSampleRate.Location = New System.Drawing.Point(6, 19)
        Me.cboSampleRate.Name = "cboSampleRate"
        Me.cboSampleRate.Size = New System.Drawing.Size(121, 21)
        Me.cboSampleRate.TabIndex = 0
        '
        'grpReportSampleRate
        '
        Me.grpReportSampleRate.Controls.Add(Me.cboSampleRate)
        Me.grpReportSampleRate.Location = New System.Drawing.Point(12, 64)
        Me.grpReportSampleRate.Name = "grpReportSampleRate"
        Me.grpReportSampleRate.Size = New System.Drawing.Size(149, 49)
        Me.grpReportSampleRate.TabIndex = 1
        Me.grpReportSampleRate.TabStop = False
        Me.grpReportSampleRate.Text = "Report Sample Rate:"
        '
        'btnViewReport
        '
        Me.btnViewReport.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnViewReport.Location = New System.Drawing.Point(219, 346)
        Me.btnViewReport.Name = "btnViewReport"
        Me.btnViewReport.Size = New System.Drawing.Size(80, 23)
        Me.btnViewReport.TabIndex = 9
        Me.btnViewReport.Text = "View Report"
        Me.btnViewReport.UseVisualStyleBackColor = True
        '
        'SavePrintOutFileDialog
        '
        Me.SavePrintOutFileDialog.DefaultExt = "TXT"
        '
        'chkIncludeSlope
        '
        Me.chkIncludeSlope.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.chkIncludeSlope.AutoSize = True
        Me.chkIncludeSlope.Location = New System.Drawing.Point(208, 323)
        Me.chkIncludeSlope.Name = "chkIncludeSlope"
        Me.chkIncludeSlope.Size = New System.Drawing.Size(242, 17)
        Me.chkIncludeSlope.TabIndex = 7
        Me.chkIncludeSlope.Text = "Include Slope Calculations (View Report Only)"
        Me.chkIncludeSlope.UseVisualStyleBackColor = True
        '
        'cboPressureFormat
        '
        Me.cboPressureFormat.FormattingEnabled = True
        Me.cboPressureFormat.Items.AddRange(New Object() {"KPAG", "KPAA", "PSIG", "PSIA", "BARG", "BARA"})
        Me.cboPressureFormat.Location = New System.Drawing.Point(6, 19)
        Me.cboPressureFormat.Name = "cboPressureFormat"
        Me.cboPressureFormat.Size = New System.Drawing.Size(121, 21)
        Me.cboPressureFormat.TabIndex = 0
        '
        'grpPressure
        '
        Me.grpPressure.Controls.Add(Me.cboPressureFormat)
        Me.grpPressure.Location = New System.Drawing.Point(12, 259)
        Me.grpPressure.Name = "grpPressure"
        Me.grpPressure.Size = New System.Drawing.Size(149, 51)
        Me.grpPressure.TabIndex = 5
        Me.grpPressure.TabStop = False
        Me.grpPressure.Text = "Pressure Format"
        '
        'cboDecimalFormat
        '
        Me.cboDecimalFormat.FormattingEnabled = True
        Me.cboDecimalFormat.Items.AddRange(New Object() {"###,##0", "###,##0.0", "###,##0.00"})
        Me.cboDecimalFormat.Location = New System.Drawing.Point(6, 19)
        Me.cboDecimalFormat.Name = "cboDecimalFormat"
        Me.cboDecimalFormat.Size = New System.Drawing.Size(121, 21)
        Me.cboDecimalFormat.TabIndex = 0
        '
        'grpDecimal
        '
        Me.grpDecimal.Controls.Add(Me.cboDecimalFormat)
        Me.grpDecimal.Location = New System.Drawing.Point(202, 64)
        Me.grpDecimal.Name = "grpDecimal"
        Me.grpDecimal.Size = New System.Drawing.Size(149, 51)
        Me.grpDecimal.TabIndex = 2
        Me.grpDecimal.TabStop = False
        Me.grpDecimal.Text = "Decimal Format"
        '
        'grpAbsolute
        '
        Me.grpAbsolute.Controls.Add(Me.nudAbsolute)
        Me.grpAbsolute.Location = New System.Drawing.Point(202, 259)
        Me.grpAbsolute.Name = "grpAbsolute"
        Me.grpAbsolute.Size = New System.Drawing.Size(149, 51)
        Me.grpAbsolute.TabIndex = 6
        Me.grpAbsolute.TabStop = False
        Me.grpAbsolute.Text = "Absolute Pressure"
        '
        'nudAbsolute
        '
        Me.nudAbsolute.DecimalPlaces = 2
        Me.nudAbsolute.Location = New System.Drawing.Point(6, 20)
        Me.nudAbsolute.Name = "nudAbsolute"
        Me.nudAbsolute.Size = New System.Drawing.Size(82, 20)
        Me.nudAbsolute.TabIndex = 21
        '
        'ReportOptions
        '
        Me.AcceptButton = Me.btnViewChart
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(518, 381)
        Me.Controls.Add(Me.grpAbsolute)
        Me.Controls.Add(Me.grpDecimal)
        Me.Controls.Add(Me.grpPressure)
        Me.Controls.Add(Me.chkIncludeSlope)
        Me.Controls.Add(Me.btnViewReport)
        Me.Controls.Add(Me.grpReportSampleRate)
        Me.Controls.Add(Me.grpChartOptions)
        Me.Controls.Add(Me.lblStart)
        Me.Controls.Add(Me.grpHeader)
        Me.Controls.Add(Me.btnBrowse)
        Me.Controls.Add(Me.txtReportFile)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnViewChart)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ReportOptions"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Report Options"
        Me.grpHeader.ResumeLayout(False)
        Me.grpHeader.PerformLayout()
        Me.grpChartOptions.ResumeLayout(False)
        Me.grpChartOptions.PerformLayout()
        Me.grpReportSampleRate.ResumeLayout(False)
        Me.grpPressure.ResumeLayout(False)
        Me.grpDecimal.ResumeLayout(False)
        Me.grpAbsolute.ResumeLayout(False)
        CType(Me.nudAbsolute, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnViewChart As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtReportFile As System.Windows.Forms.TextBox
    Friend WithEvents btnBrowse As System.Windows.Forms.Button
    Friend WithEvents OFD As System.Windows.Forms.OpenFileDialog
    Friend WithEvents chkHeader1 As System.Windows.Forms.CheckBox
    Friend WithEvents chkHeader2 As System.Windows.Forms.CheckBox
    Friend WithEvents chkHeader3 As System.Windows.Forms.CheckBox
    Friend WithEvents chkHeader4 As System.Windows.Forms.CheckBox
    Friend WithEvents chkHeader5 As System.Windows.Forms.CheckBox
    Friend WithEvents chkHeader6 As System.Windows.Forms.CheckBox
    Friend WithEvents chkHeader7 As System.Windows.Forms.CheckBox
    Friend WithEvents chkHeader8 As System.Windows.Forms.CheckBox
    Friend WithEvents chkHeader9 As System.Windows.Forms.CheckBox
    Friend WithEvents chkHeader10 As System.Windows.Forms.CheckBox
    Friend WithEvents grpHeader As System.Windows.Forms.GroupBox
    Friend WithEvents btnDeselectAll As System.Windows.Forms.Button
    Friend WithEvents btnSelectAll As System.Windows.Forms.Button
    Friend WithEvents lblStart As System.Windows.Forms.Label
    Friend WithEvents grpChartOptions As System.Windows.Forms.GroupBox
    Friend WithEvents radBothSeparate As System.Windows.Forms.RadioButton
    Friend WithEvents radBothSingle As System.Windows.Forms.RadioButton
    Friend WithEvents radBOnly As System.Windows.Forms.RadioButton
    Friend WithEvents radAOnly As System.Windows.Forms.RadioButton
    Friend WithEvents cboSampleRate As System.Windows.Forms.ComboBox
    Friend WithEvents grpReportSampleRate As System.Windows.Forms.GroupBox
    Friend WithEvents btnViewReport As System.Windows.Forms.Button
    Friend WithEvents SavePrintOutFileDialog As System.Windows.Forms.SaveFileDialog
    Friend WithEvents chkIncludeSlope As System.Windows.Forms.CheckBox
    Friend WithEvents cboPressureFormat As System.Windows.Forms.ComboBox
    Friend WithEvents grpPressure As System.Windows.Forms.GroupBox
    Friend WithEvents cboDecimalFormat As System.Windows.Forms.ComboBox
    Friend WithEvents grpDecimal As System.Windows.Forms.GroupBox
    Friend WithEvents chkForceZero As System.Windows.Forms.CheckBox
    Friend WithEvents nudAbsolute As System.Windows.Forms.NumericUpDown
    Friend WithEvents grpAbsolute As System.Windows.Forms.GroupBox
End Class
