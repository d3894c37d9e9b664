' Loads a comma-separated report file chosen on the ReportOptions form and plots its one or two
' pressure columns on a two-pane chart. Report_Viewer_Load sets up the chart and keeps it hidden,
' then calls OpenFile. OpenFile reads the header and data rows into the form's lists and min/max
' fields, then calls load_chart_info. load_chart_info picks the layout from the ReportOptions
' radio buttons, copies the lists into the chart and only then makes it visible. The P key and the
' print button both open a landscape print preview.
Imports System.IO
Public Class Report_Viewer

    Dim TA As ArrayList
    Dim PA As ArrayList
    Dim TB As ArrayList
    Dim PB As ArrayList

    Dim SA As ArrayList
    Dim SB As ArrayList
    Dim series As ArrayList
    Dim comment As ArrayList
    Dim dt As ArrayList

    Dim myDataSet As New DataSet()

    Dim PressureA As Double
    Dim PressureB As Double
    ''' <summary>
    ''' Axis limits for the two panes: OpenFile sets them from the kept readings and widens them by
    ''' 2%, and load_chart_info may merge, clamp or swap them before applying them.
    ''' </summary>
    Dim ChartAMinPress As Double
    Dim ChartAMaxPress As Double
    Dim ChartBMinPress As Double
    Dim ChartBMaxPress As Double
    
    ''' <summary>
    ''' Holds the last converted reading as formatted text; the comparisons against the Double limit
    ''' fields convert it back to a number.
    ''' </summary>
    Dim tmp As String = ""

    ''' <summary>
    ''' Both values are read once, when the form instance is created, and apply to every reading
    ''' plotted.
    ''' </summary>
    Dim DecValueFormat As String = ReportOptions.ReportDecValueFormat
    Dim DecValue As Integer = My.Settings.myReportDecimalIndex
 
    ''' <summary>
    ''' Fills the per-row lists from the report file and computes each series' min and max, then
    ''' hands off to load_chart_info; it must run before that method because the chart is built
    ''' entirely from these lists.
    ''' </summary>
    Public Sub OpenFile()
        Dim i, k As Integer
        Dim tmparr As New ArrayList

        Dim PressureUnit As Integer = 1
        Dim ReportFile As String
        Dim IsFirstSeries As Boolean
        Dim ln As StreamReader
        Dim tmpstring As String
        Dim index As Integer = 0
        comment = New ArrayList
        TA = New ArrayList
        PA = New ArrayList
        TB = New ArrayList
        PB = New ArrayList
        SA = New ArrayList
        SB = New ArrayList
        dt = New ArrayList
        series = New ArrayList




        ReportFile = ReportOptions.txtReportFile.Text
        k = 0
        Dim sDateTime As String = ""
        Dim sHeader As String = ""
        Dim arrHeader(10) As String
        ' The reader is opened outside the Try, but the Finally still closes it if parsing a row
        ' throws.
        ln = New StreamReader(ReportFile)
        Try
        'Write the report header at the top of the chart
        For i = 1 To 10
            arrHeader(i) = ln.ReadLine
        Next
        sHeader = ""
        If ReportOptions.chkHeader1.Checked = True Then sHeader = sHeader + arrHeader(1) + ControlChars.CrLf
        If ReportOptions.chkHeader2.Checked = True Then sHeader = sHeader + arrHeader(2) + ControlChars.CrLf
        If ReportOptions.chkHeader3.Checked = True Then sHeader = sHeader + arrHeader(3) + ControlChars.CrLf
        If ReportOptions.chkHeader4.Checked = True Then sHeader = sHeader + arrHeader(4) + ControlChars.CrLf
        If ReportOptions.chkHeader5.Checked = True Then sHeader = sHeader + arrHeader(5) + ControlChars.CrLf
        If ReportOptions.chkHeader6.Checked = True Then sHeader = sHeader + arrHeader(6) + ControlChars.CrLf
        If ReportOptions.chkHeader7.Checked = True Then sHeader = sHeader + arrHeader(7) + ControlChars.CrLf
        If ReportOptions.chkHeader8.Checked = True Then sHeader = sHeader + arrHeader(8) + ControlChars.CrLf
        If ReportOptions.chkHeader9.Checked = True Then sHeader = sHeader + arrHeader(9) + ControlChars.CrLf
        If ReportOptions.chkHeader10.Checked = True Then sHeader = sHeader + arrHeader(10) + ControlChars.CrLf
        ' sHeader starts as "", so this test always passes and a blank separator line always ends
        ' the title.
        If sHeader IsNot Nothing Then sHeader = sHeader + ControlChars.CrLf
        chtReportChart.Titles(0).Text = sHeader
        For i = 11 To 15
            sDateTime = ln.ReadLine
        Next
        series.Add(ReportOptions.SeriesA)
        ' A non-empty SeriesB name switches the column layout: with PressureUnit 2, column 2 is
        ' pressure B and column 3 is the comment; with 1, column 2 is the comment.
        If ReportOptions.SeriesB <> "" Then
            series.Add(ReportOptions.SeriesB)
            PressureUnit = 2
        End If
        IsFirstSeries = True
        i = 0
        k = 0
        sDateTime = ln.ReadLine
        While sDateTime <> Nothing
            Dim strArray() As String = sDateTime.Split(",")
            Dim strItem As String
            ' Keeps only rows whose index is a whole multiple of half the sample rate; with a rate
            ' of 4, rows 0, 2, 4 are kept, and with a rate of 1 the divisor is 0.5, so every row
            ' is kept.
            If ((i / (ReportOptions.ReportSampleRate / 2)) = Int(i / (ReportOptions.ReportSampleRate / 2))) Then
                For Each strItem In strArray
                    ' k is the column index within the current row and is reset to 0 after each
                    ' kept row.
                    If k = 0 Then
                        Dim dateArr() As String = strItem.Split(" ")
                        ' The second space-separated token of the date-time field becomes the
                        ' x-axis label; a field without a space throws here.
                        dt.Add(dateArr(1))
                        ' IsFirstSeries is true only for the first kept row, so only that row's
                        ' timestamp goes into the x-axis title.
                        If IsFirstSeries = True Then
                            tmpstring = "Start Date/Time: " + strItem + ", Sample Rate: " + ReportOptions.cboSampleRate.SelectedItem.ToString()
                            tmpstring = tmpstring + ControlChars.CrLf
                            tmpstring = tmpstring + "File Name: " + ReportFile
                            chtReportChart.AxisX.Title.Text = tmpstring
                        End If
                    End If
                    If k = 1 Then
                        PressureA = Double.Parse(strItem)
                        ' The raw reading is converted using the report pressure-unit and absolute
                        ' settings, rounded to DecValue digits and stored as formatted text.
                        tmp = Math.Round(Utilities.ConvertReading(PressureA, My.Settings.myReportPressureIndex, My.Settings.myReportAbsolute), DecValue).ToString(DecValueFormat)
                        PA.Add(tmp)
                        If IsFirstSeries = True Then
                            ' The first kept row seeds both limits so later rows can only widen
                            ' them.
                            ChartAMinPress = tmp
                            ChartAMaxPress = tmp
                        Else
                            If tmp < ChartAMinPress Then ChartAMinPress = tmp
                            If tmp > ChartAMaxPress Then ChartAMaxPress = tmp
                        End If
                    End If
                    If k = 2 And PressureUnit = 2 Then
                        PressureB = Double.Parse(strItem)
                        tmp = Math.Round(Utilities.ConvertReading(PressureB, My.Settings.myReportPressureIndex, My.Settings.myReportAbsolute), DecValue).ToString(DecValueFormat)
                        PB.Add(tmp)
                        If IsFirstSeries = True Then
                            ChartBMinPress = tmp
                            ChartBMaxPress = tmp
                        Else
                            If tmp < ChartBMinPress Then ChartBMinPress = tmp
                            If tmp > ChartBMaxPress Then ChartBMaxPress = tmp
                        End If
                    End If
                    ' The comment column is gathered but not plotted by load_chart_info.
                    If k = 3 Or (k = 2 And PressureUnit = 1) Then comment.Add(strItem)
                    k = k + 1
                Next
                k = 0
                index = index + 1
                IsFirstSeries = False
            End If
            i = i + 1
            sDateTime = ln.ReadLine
        End While
        Finally
        ln.Close()
        End Try

        Dim buffer As Double = 0
        ' Adds 2% of the range on each side; with a min of 10 and a max of 20 the buffer is 0.2,
        ' giving 9.8 to 20.2.
        buffer = Math.Abs(ChartAMaxPress - ChartAMinPress) * 0.02
        ChartAMinPress = ChartAMinPress - buffer
        ChartAMaxPress = ChartAMaxPress + buffer

        ' With no B column the B limits keep their zero default, so the buffer is 0.
        buffer = Math.Abs(ChartBMaxPress - ChartBMinPress) * 0.02
        ChartBMinPress = ChartBMinPress - buffer
        ChartBMaxPress = ChartBMaxPress + buffer

        load_chart_info()

    End Sub
    ''' <summary>
    ''' Disposing the form here frees the chart and its data once the window has closed.
    ''' </summary>
    Private Sub Report_Viewer_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Dispose(True)
        Me.Close()
    End Sub

    ''' <summary>
    ''' The chart stays hidden while it is configured and filled; load_chart_info shows it only
    ''' after all data is in place.
    ''' </summary>
    Private Sub Report_Viewer_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        chtReportChart.DataGrid.UseRawData = True
        chtReportChart.AxisY.AutoScale = True
        chtReportChart.DataGrid.AutoSize = True
        ' Caps the docked data grid at 30% of the chart area.
        chtReportChart.DataGrid.MaxSizePercentage = 30
        chtReportChart.DataGrid.Dock = DravoTec.WinForms.DockArea.Bottom
        ' Quick view drops the data grid and moves the legend to the top.
        If ReportOptions.QuickView Then
            chtReportChart.DataGrid.Visible = False
            chtReportChart.LegendBox.Dock = DravoTec.WinForms.DockArea.Top
        End If
        chtReportChart.Crosshairs = True
        chtReportChart.Visible = False

        Dim page As System.Drawing.Printing.Margins
        ' Margins are in hundredths of an inch: half an inch on the left, right and bottom, and
        ' three quarters at the top.
        page = New System.Drawing.Printing.Margins(50, 50, 75, 50)
        chtReportChart.Printer.Margins = page

        chtReportChart.AxisX.Title.Font = New Font("Microsoft Sans Serif", 7)

        OpenFile()


    End Sub


    ''' <summary>
    ''' Chooses among A only, B only, both in one pane and both in separate panes, then adjusts the
    ''' axis limits and writes the points; it reads the lists, limits and series names left by
    ''' OpenFile.
    ''' </summary>
    Sub load_chart_info()
        Try

            Dim i, index, n, cnt As Integer
            Dim PlotSeriesA, PlotSeriesB, PlotBothSingle, PlotBothSeparate As Boolean
            Dim TmpSeriesA, TmpSeriesB As String


            n = series.Count
            cnt = PA.Count
            index = 0
            chtReportChart.Data.Clear()

            ' Two series are always allocated with PA.Count points; PB has the same count when
            ' present because every kept row adds to both lists.
            chtReportChart.Data.Series = 2
            chtReportChart.Data.Points = cnt
            chtReportChart.Series(0).MarkerSize = 1

            chtReportChart.Panes(0).AxisY.ForceZero = ReportOptions.chkForceZero.Checked
            chtReportChart.Panes(1).AxisY.ForceZero = ReportOptions.chkForceZero.Checked


            chtReportChart.Series(0).Pane = chtReportChart.Panes(0)
            chtReportChart.Series(0).Color = MainForm.chtPressureChart.Series(0).Color
            chtReportChart.Series(0).MarkerShape = DravoTec.WinForms.MarkerShape.None
            chtReportChart.Series(1).Pane = chtReportChart.Panes(1)
            chtReportChart.Series(1).Color = MainForm.chtPressureChart.Series(1).Color
            chtReportChart.Series(1).MarkerShape = DravoTec.WinForms.MarkerShape.None
           

            'If Series A only, hide Series B chart
            'if series b only, hide series A chart
            PlotSeriesA = ReportOptions.radAOnly.Checked
            PlotSeriesB = ReportOptions.radBOnly.Checked
            PlotBothSingle = ReportOptions.radBothSingle.Checked
            PlotBothSeparate = ReportOptions.radBothSeparate.Checked
            If PlotBothSingle = True Or PlotBothSeparate = True Then
                PlotSeriesA = True
                PlotSeriesB = True
                If PlotBothSingle = True Then
                    ' In single-pane mode pane 0 must cover both series, so its limits become the
                    ' union of the A and B ranges.
                    If ChartBMinPress < ChartAMinPress Then ChartAMinPress = ChartBMinPress
                    If ChartBMaxPress > ChartAMaxPress Then ChartAMaxPress = ChartBMaxPress
                End If
            End If
            If ReportOptions.chkForceZero.Checked Then
                ' Force zero only lowers a positive minimum; a negative minimum is kept.
                If ChartAMinPress > 0 Then ChartAMinPress = 0
                If ChartBMinPress > 0 Then ChartBMinPress = 0
            End If
            ' When only B is shown it is drawn as series 0 in pane 0, so pane 0 takes B's limits
            ' and colour.
            If PlotSeriesA = False Then
                ChartAMinPress = ChartBMinPress
                ChartAMaxPress = ChartBMaxPress
                chtReportChart.Series(0).Color = MainForm.chtPressureChart.Series(1).Color
            End If
            chtReportChart.Panes(0).AxisY.Min = ChartAMinPress
            chtReportChart.Panes(0).AxisY.Max = ChartAMaxPress
            chtReportChart.Panes(1).AxisY.Min = ChartBMinPress
            chtReportChart.Panes(1).AxisY.Max = ChartBMaxPress

            i = 0
            TmpSeriesA = ""
            TmpSeriesB = ""

            If PlotBothSeparate Then
                chtReportChart.Series(1).MarkerSize = 1
            Else
                ' Pane 1 is used only in separate-pane mode; otherwise it is hidden.
                chtReportChart.Panes(1).Visible = False
            End If

            TmpSeriesA = series(0)
            If series.Count > 1 Then
                TmpSeriesB = series(1)
            End If

            If PlotSeriesA Then
                If Not PlotSeriesB Then chtReportChart.Panes(0).Title.Text = TmpSeriesA
                chtReportChart.Series(0).Text = TmpSeriesA
                For index = 0 To PA.Count - 1
                    chtReportChart.Data(i, index) = PA.Item(index)
                Next
            End If
            If PlotSeriesB Then
                ' B goes into series 0 when A is hidden, and into series 1 when both are shown.
                If Not PlotSeriesA Then
                    i = 0
                    chtReportChart.Panes(0).Title.Text = TmpSeriesB
                Else
                    i = 1
                End If
                chtReportChart.Series(i).Text = TmpSeriesB
                For index = 0 To PB.Count - 1
                    chtReportChart.Data(i, index) = PB.Item(index)
                Next
            End If

            If PlotBothSingle Then
                ' Single-pane mode moves series 1 into pane 0 and shows the legend to tell the two
                ' lines apart.
                chtReportChart.Series(1).Pane = chtReportChart.Panes(0)
                chtReportChart.LegendBox.Visible = True
            End If

            If PlotBothSeparate Then
                chtReportChart.Series(0).Pane = chtReportChart.Panes(0)
                chtReportChart.Series(1).Pane = chtReportChart.Panes(1)
                chtReportChart.Panes(0).Title.Text = TmpSeriesA
                chtReportChart.Panes(1).Title.Text = TmpSeriesB
            End If


            ' Adds one x label per point, taken from the kept rows' time tokens in the same order
            ' as PA.
            For index = 0 To PA.Count - 1
                chtReportChart.Data.Labels.Add(dt.Item(index))
            Next

            chtReportChart.Visible = True

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try


    End Sub
    ''' <summary>
    ''' Opens a print preview in landscape; Compress is set on the chart's printer before
    ''' previewing.
    ''' </summary>
    Private Sub PrintReport()
        chtReportChart.Printer.Orientation = DravoTec.WinForms.PageOrientation.Landscape
        chtReportChart.Printer.Compress = True
        chtReportChart.Printer.PrintPreview()
    End Sub
    Private Sub Report_Viewer_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Try
            ' Compares the released key's code with P, so P opens the print preview just like the
            ' print button.
            If e.KeyValue = Keys.P Then
                PrintReport()
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

    End Sub

    Private Sub btnPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPrint.Click
        PrintReport()
    End Sub

    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        ' Disposes the form and closes it, the same steps FormClosed performs.
        Dispose(True)
        Me.Close()
    End Sub
End Class
