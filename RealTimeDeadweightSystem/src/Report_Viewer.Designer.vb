<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Report_Viewer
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
        Dim Pane2 As DravoTec.WinForms.Pane = New DravoTec.WinForms.Pane
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Report_Viewer))
        Dim TitleDockable1 As DravoTec.WinForms.TitleDockable = New DravoTec.WinForms.TitleDockable
        Me.chtReportChart = New DravoTec.WinForms.Chart
        Me.btnPrint = New System.Windows.Forms.Button
        Me.btnExit = New System.Windows.Forms.Button
        CType(Me.chtReportChart, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'chtReportChart
        '
        Me.chtReportChart.AxisX.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chtReportChart.AxisX.LabelAngle = 90
        Me.chtReportChart.AxisX.Title.Text = "Date-Time"
        Me.chtReportChart.AxisY.ForceZero = False
        Me.chtReportChart.AxisY.LabelsFormat.Decimals = 2
        Me.chtReportChart.AxisY.LabelsFormat.Format = DravoTec.WinForms.AxisFormat.Number
        Me.chtReportChart.AxisY.Title.Text = "Pressure"
        Me.chtReportChart.Border = New DravoTec.WinForms.Adornments.SimpleBorder(DravoTec.WinForms.Adornments.SimpleBorderType.Color, System.Drawing.Color.FromArgb(CType(CType(109, Byte), Integer), CType(CType(125, Byte), Integer), CType(CType(138, Byte), Integer)))
        Me.chtReportChart.DataGrid.Visible = True
        Me.chtReportChart.LegendBox.Visible = False
        Me.chtReportChart.Location = New System.Drawing.Point(12, 12)
        Me.chtReportChart.Name = "chtReportChart"
        Pane2.AxisY.ForceZero = False
        Pane2.AxisY.LabelsFormat.Decimals = 2
        Pane2.AxisY.LabelsFormat.Format = DravoTec.WinForms.AxisFormat.Number
        Pane2.AxisY.Title.Text = "Pressure"
        Me.chtReportChart.Panes.AddRange(New DravoTec.WinForms.Pane() {Me.chtReportChart.MainPane, Pane2})
        Me.chtReportChart.RandomData.Points = 1
        Me.chtReportChart.RandomData.Series = 2
        Me.chtReportChart.Size = New System.Drawing.Size(992, 710)
        Me.chtReportChart.TabIndex = 22
        TitleDockable1.Text = "Header Title"
        Me.chtReportChart.Titles.AddRange(New DravoTec.WinForms.TitleDockable() {TitleDockable1})
        Me.chtReportChart.ToolBar.Visible = True
        '
        'btnPrint
        '
        Me.btnPrint.Location = New System.Drawing.Point(12, 736)
        Me.btnPrint.Name = "btnPrint"
        Me.btnPrint.Size = New System.Drawing.Size(75, 23)
        Me.btnPrint.TabIndex = 23
        Me.btnPrint.Text = "Print Graph"
        Me.btnPrint.UseVisualStyleBackColor = True
        '
        'btnExit
        '
        Me.btnExit.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnExit.Location = New System.Drawing.Point(929, 736)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(75, 23)
        Me.btnExit.TabIndex = 24
        Me.btnExit.Text = "Exit"
        Me.btnExit.UseVisualStyleBackColor = True
        '
        'Report_Viewer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.CancelButton = Me.btnExit
        Me.ClientSize = New System.Drawing.Size(1016, 771)
        Me.Controls.Add(Me.btnExit)
        Me.Controls.Add(Me.btnPrint)
        Me.Controls.Add(Me.chtReportChart)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Name = "Report_Viewer"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Report Viewer"
        CType(Me.chtReportChart, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents chtReportChart As DravoTec.WinForms.Chart
    Friend WithEvents btnPrint As System.Windows.Forms.Button
    Friend WithEvents btnExit As System.Windows.Forms.Button
End Class
