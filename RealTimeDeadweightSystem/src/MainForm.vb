Imports System.IO

Public Class MainForm

    '*************************************************************
    ' The main screen: opens each dialog, records the remotes'
    ' readings to a .DAT file, and shows them live in the digital
    ' panels and on the main and zoom charts.
    '*************************************************************

    ''' <summary>
    ''' The charted readings, oldest first: the time label and each channel in display units. At
    ''' most mySampleWindow are kept; the zoom chart shows the last myZoomWindow of them.
    ''' </summary>
    Private ChartTimes As New List(Of String)
    Private ChartA As New List(Of Double)
    Private ChartB As New List(Of Double)

    ''' <summary>
    ''' The latest reading of each channel in kPa gauge, as written to the .DAT, and the last
    ''' displayed value with its time, for the slope.
    ''' </summary>
    Private RawA As Double
    Private RawB As Double
    Private LastA As Double
    Private LastB As Double
    Private LastATime As Double = -1
    Private LastBTime As Double = -1
    Private RowCount As Integer = 0

    Private Sub MainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Mono writes every user setting not assigned in this run as an empty value on the first
        ' save, so each one is assigned to itself before it can be saved.
        For Each Setting As System.Configuration.SettingsProperty In My.Settings.Properties
            If Setting.Attributes.Contains(GetType(System.Configuration.UserScopedSettingAttribute)) Then My.Settings(Setting.Name) = My.Settings(Setting.Name)
        Next

        ' One entry per item of the sample rate lists (ChartWellInfo and ReportOptions).
        Dim Seconds() As Integer = {2, 4, 6, 8, 10, 20, 30, 60, 300, 600, 900, 1800}
        Array.Copy(Seconds, SampleSeconds, Seconds.Length)
        iSampleRate = SampleSeconds(My.Settings.mySampleIndex)
        ProgramDir = My.Application.Info.DirectoryPath
        LoadConstantsFromFile()

        ChartWellInfo.SetupChart()
        lblSampleRate.Text = ChartWellInfo.cboSampleRate.Text
        SetupLiveCharts()
        paStatus.Value = "Select Communication Setup, then Start Recording"
    End Sub

    Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If rtEnable Then StopRecording()
        If MasterPort.IsOpen Then MasterPort.Close()
    End Sub

#Region " Menu "

    Private Sub mnuComSetup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuComSetup.Click
        If ComSetup.ShowDialog() = DialogResult.OK Then
            ' The units found decide the channels and the pressure unit.
            ChartWellInfo.SetupChart()
            SetupLiveCharts()
            paStatus.Value = "Communication Setup complete: " & SerialNumA & " " & SerialNumB
        End If
    End Sub

    Private Sub mnuChartWellInfo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuChartWellInfo.Click
        If ChartWellInfo.ShowDialog() = DialogResult.OK Then
            SetupLiveCharts()
            paStatus.Value = "Chart/Well Information saved"
        End If
    End Sub

    Private Sub mnuStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuStart.Click
        StartRecording()
    End Sub

    Private Sub mnuPause_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPause.Click
        StopRecording()
    End Sub

    Private Sub mnuReportOptions_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuReportOptions.Click
        ReportOptions.ShowDialog()
    End Sub

    Private Sub mnuQuickView_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuQuickView.Click
        ReportOptions.QuickView = True
        ReportOptions.ShowDialog()
    End Sub

    Private Sub mnuExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExit.Click
        Me.Close()
    End Sub

#End Region

#Region " Recording "

    ''' <summary>
    ''' Picks the .DAT, writes its 15 header lines, wakes and starts each remote and then polls
    ''' the port for readings.
    ''' </summary>
    Private Sub StartRecording()
        If MyDevices Is Nothing OrElse MyDevices(0).Address = "" Or Not MasterPort.IsOpen Then
            MessageBox.Show("Run Communication Setup first.", "Start Recording", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
        SaveChartWellInfo.InitialDirectory = My.Settings.mySavePath
        SaveChartWellInfo.FileName = SerialNumA & "_" & Now.ToString("yyyyMMdd") & DAT_EXT
        If SaveChartWellInfo.ShowDialog() <> DialogResult.OK Then Exit Sub
        Dat_Path = SaveChartWellInfo.FileName
        My.Settings.mySavePath = Path.GetDirectoryName(Dat_Path)

        ' Shared for reading, so QuickView can open the file while it is recorded.
        Dat_fs = New FileStream(Dat_Path, FileMode.Create, FileAccess.Write, FileShare.Read)
        AddText(Dat_fs, "Company: " & My.Settings.myCompany & vbCrLf)
        AddText(Dat_fs, "Well Name: " & My.Settings.myWellName & vbCrLf)
        AddText(Dat_fs, "Well Location: " & My.Settings.myWellLocation & vbCrLf)
        AddText(Dat_fs, "Well License: " & My.Settings.myWellLicense & vbCrLf)
        AddText(Dat_fs, "Field: " & My.Settings.myField & vbCrLf)
        AddText(Dat_fs, "Pool: " & My.Settings.myPool & vbCrLf)
        AddText(Dat_fs, "KB Elevation (m): " & My.Settings.myKBElevation & vbCrLf)
        AddText(Dat_fs, "CF Elevation (m): " & My.Settings.myCFElevation & vbCrLf)
        AddText(Dat_fs, "Technician: " & My.Settings.myTechnician & vbCrLf)
        AddText(Dat_fs, "Comments: " & My.Settings.myComments & vbCrLf)
        AddText(Dat_fs, My.Settings.mySampleIndex & vbCrLf)
        AddText(Dat_fs, My.Settings.myPressIndex & vbCrLf)
        AddText(Dat_fs, My.Settings.myDecIndex & vbCrLf)
        AddText(Dat_fs, SerialNumA & "," & LabelA & vbCrLf)
        If NumUnits > 1 Then
            AddText(Dat_fs, SerialNumB & "," & LabelB & vbCrLf)
        Else
            AddText(Dat_fs, vbCrLf)
        End If
        Dat_fs.Flush()
        SessionLogFile(True)

        mnuStart.Enabled = False
        mnuComSetup.Enabled = False
        ChartTimes.Clear()
        ChartA.Clear()
        ChartB.Clear()
        RowCount = 0
        LastATime = -1
        LastBTime = -1

        ' ComSetup leaves the remotes asleep (SM=05).
        For i As Integer = 0 To NumUnits - 1
            paStatus.Value = "Waking remote " & MyDevices(i).Address & ", please wait..."
            paStatus.Update()
            Turn_Sleep_Mode_ON_OFF(MyDevices(i).Address, False)
        Next
        For i As Integer = 0 To NumUnits - 1
            paStatus.Value = "Starting remote " & MyDevices(i).Address & ", please wait..."
            paStatus.Update()
            SendStartSamplingCmd(MyDevices(i).Address)
        Next
        If NumUnits > 1 Then
            paStatus.Value = "Timing the two remotes, please wait..."
            paStatus.Update()
            SetModemTiming(rtEnable)
        End If
        MasterPort.DiscardInBuffer()
        rtEnable = True
        StoppedSampling = False
        mnuPause.Enabled = True
        mnuQuickView.Enabled = True
        paStatus.Value = "Recording to " & Dat_Path
        tmrPoll.Start()
    End Sub

    ''' <summary>
    ''' Pauses sampling on each remote, then closes the .DAT and the session log.
    ''' </summary>
    Private Sub StopRecording()
        tmrPoll.Stop()
        rtEnable = False
        paStatus.Value = "Pausing sampling, please wait..."
        paStatus.Update()
        For i As Integer = 0 To NumUnits - 1
            SendPauseSamplingCmd(MyDevices(i).Address)
        Next
        StoppedSampling = True
        Dat_fs.Close()
        SessionLogFile(False)
        mnuPause.Enabled = False
        mnuStart.Enabled = True
        mnuComSetup.Enabled = True
        paStatus.Value = "Recording paused: " & Dat_Path
    End Sub

    ''' <summary>
    ''' DataReceived does not fire under Mono, so the port is polled for whole frames.
    ''' </summary>
    Private Sub tmrPoll_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrPoll.Tick
        Dim Header(2) As Byte
        Do While rtEnable AndAlso MasterPort.BytesToRead >= 3
            MasterPort.Read(Header, 0, 1)
            If Header(0) <> API_DELIMITER Then Continue Do
            ReadBytes(Header, 1, 2)
            Dim Frame((Header(1) * 256) + Header(2) + 3) As Byte
            Array.Copy(Header, Frame, 3)
            ReadBytes(Frame, 3, Frame.Length - 3)
            If Frame(3) = API_RX_64BIT_COMMAND And Frame.Length >= CONST_BYTES_PER_READING Then ShowReading(Frame)
        Loop
    End Sub

    Private Sub ReadBytes(ByVal Buffer() As Byte, ByVal Offset As Integer, ByVal Count As Integer)
        Do While Count > 0
            Dim Got As Integer = MasterPort.Read(Buffer, Offset, Count)
            Offset += Got
            Count -= Got
        Loop
    End Sub

    ''' <summary>
    ''' One reading frame: shown on its channel; a reading of channel A also writes a .DAT row
    ''' (the remotes send every 2 s), and every iSampleRate seconds a chart point.
    ''' </summary>
    Private Sub ShowReading(ByVal Frame() As Byte)
        Dim ModemID As String = ""
        Dim Reading As Double
        Dim Temperature As Double
        Dim dBm As Integer

        ParseReading(Frame, ModemID, Reading, Temperature, dBm)
        Dim Value As Double = ConvertReading(Reading, My.Settings.myPressIndex, My.Settings.myAbsolute)
        If ModemID = MyDevices(0).Address Then
            RawA = Reading
            ShowChannel(dpAReading, dpASlope, picASlope, lblAdBm, Value, dBm, LastA, LastATime)
            WriteRow()
        ElseIf NumUnits > 1 AndAlso ModemID = MyDevices(1).Address Then
            RawB = Reading
            ShowChannel(dpBReading, dpBSlope, picBSlope, lblBdBm, Value, dBm, LastB, LastBTime)
        End If
    End Sub

    Private Sub ShowChannel(ByVal Reading As DravoTec.WinForms.Gauge.DigitalPanel, ByVal Slope As DravoTec.WinForms.Gauge.DigitalPanel, ByVal Arrow As PictureBox, ByVal Signal As Label, _
                            ByVal Value As Double, ByVal dBm As Integer, ByRef LastValue As Double, ByRef LastTime As Double)
        Dim SlopeValue As Double = 0
        Dim TimeNow As Double = DateAndTime.Timer
        If LastTime >= 0 AndAlso TimeNow > LastTime Then SlopeValue = (Value - LastValue) / (TimeNow - LastTime)
        LastValue = Value
        LastTime = TimeNow

        Reading.Value = Value
        Slope.Value = SlopeValue
        If Math.Round(SlopeValue, My.Settings.myDecIndex) > 0 Then
            Arrow.Image = My.Resources.UpArrow
        ElseIf Math.Round(SlopeValue, My.Settings.myDecIndex) < 0 Then
            Arrow.Image = My.Resources.DownArrow
        Else
            Arrow.Image = My.Resources.SameArrow
        End If
        Signal.Text = dBm & " dBm"
    End Sub

    ''' <summary>
    ''' Appends "yyyy/MM/dd HH:mm:ss,A[,B]," (kPa gauge, empty comment) to the .DAT.
    ''' </summary>
    Private Sub WriteRow()
        ' With two units, rows start once channel B has been heard from.
        If NumUnits > 1 And LastBTime < 0 Then Exit Sub
        Dim Stamp As DateTime = Now
        Dim Row As String = Stamp.ToString(datetimeFmts(0)) & "," & RawA.ToString()
        If NumUnits > 1 Then Row = Row & "," & RawB.ToString()
        AddText(Dat_fs, Row & "," & vbCrLf)
        Dat_fs.Flush()

        ' Rows are 2 s apart, as the report and the chart viewer count them.
        If RowCount Mod Math.Max(1, iSampleRate \ 2) = 0 Then
            ChartTimes.Add(Stamp.ToString(datetimeFmts(2)))
            ChartA.Add(ConvertReading(RawA, My.Settings.myPressIndex, My.Settings.myAbsolute))
            ChartB.Add(ConvertReading(RawB, My.Settings.myPressIndex, My.Settings.myAbsolute))
            If ChartTimes.Count > My.Settings.mySampleWindow Then
                ChartTimes.RemoveAt(0)
                ChartA.RemoveAt(0)
                ChartB.RemoveAt(0)
            End If
            FillCharts()
        End If
        RowCount = RowCount + 1
    End Sub

#End Region

#Region " Charts "

    ''' <summary>
    ''' Series, panes and colours of both charts from the chart settings.
    ''' </summary>
    Private Sub SetupLiveCharts()
        For Each Chart As DravoTec.WinForms.Chart In New DravoTec.WinForms.Chart() {chtPressureChart, chtZoom}
            Chart.Series(0).Text = Series1
            Chart.Series(1).Text = Series2
            Chart.Series(0).Color = My.Settings.myPressAColor
            Chart.Series(1).Color = My.Settings.myPressBColor
            Chart.Series(0).MarkerShape = DravoTec.WinForms.MarkerShape.None
            Chart.Series(1).MarkerShape = DravoTec.WinForms.MarkerShape.None
            Chart.Series(0).Pane = Chart.Panes(0)
            If My.Settings.mySingleChart Then
                Chart.Series(1).Pane = Chart.Panes(0)
                Chart.Panes(0).Title.Text = ""
            Else
                Chart.Series(1).Pane = Chart.Panes(1)
                Chart.Panes(0).Title.Text = Series1
                Chart.Panes(1).Title.Text = Series2
            End If
            Chart.Panes(1).Visible = Not My.Settings.mySingleChart And My.Settings.myChartBP And NumUnits > 1
            Chart.Panes(0).AxisY.ForceZero = My.Settings.myForceZero
            Chart.Panes(1).AxisY.ForceZero = My.Settings.myForceZero
            Chart.AxisY.LabelsFormat.Decimals = My.Settings.myDecIndex
            Chart.Panes(1).AxisY.LabelsFormat.Decimals = My.Settings.myDecIndex
        Next
        FillCharts()
    End Sub

    ''' <summary>
    ''' Redraws both charts from the kept readings: the main chart holds all of them, the zoom
    ''' chart the last myZoomWindow. Linked channel scaling gives both panes one Y range; linked
    ''' window scaling gives the zoom chart the main chart's ranges.
    ''' </summary>
    Private Sub FillCharts()
        Dim First As Integer = 0
        Dim ZoomFirst As Integer = Math.Max(0, ChartTimes.Count - My.Settings.myZoomWindow)
        FillChart(chtPressureChart, First, First)
        FillChart(chtZoom, ZoomFirst, If(My.Settings.myLinkWindowScaling, First, ZoomFirst))
    End Sub

    Private Sub FillChart(ByVal Chart As DravoTec.WinForms.Chart, ByVal First As Integer, ByVal ScaleFirst As Integer)
        Dim PlotA As Boolean = My.Settings.myChartAP
        Dim PlotB As Boolean = My.Settings.myChartBP And NumUnits > 1
        Chart.Data.Clear()
        Chart.Data.Series = 2
        Chart.Data.Points = ChartTimes.Count - First
        For i As Integer = First To ChartTimes.Count - 1
            If PlotA Then Chart.Data(0, i - First) = ChartA(i)
            If PlotB Then Chart.Data(1, i - First) = ChartB(i)
            Chart.Data.Labels.Add(ChartTimes(i))
        Next

        Dim MinA As Double = Double.NaN, MaxA As Double = Double.NaN
        Dim MinB As Double = Double.NaN, MaxB As Double = Double.NaN
        Dim Linked As Boolean = My.Settings.myLinkChannelScaling Or My.Settings.mySingleChart
        For i As Integer = ScaleFirst To ChartTimes.Count - 1
            If PlotA Then Widen(MinA, MaxA, ChartA(i))
            If PlotA And Linked Then Widen(MinB, MaxB, ChartA(i))
            If PlotB Then Widen(MinB, MaxB, ChartB(i))
            If PlotB And Linked Then Widen(MinA, MaxA, ChartB(i))
        Next
        Chart.Panes(0).AxisY.Min = MinA
        Chart.Panes(0).AxisY.Max = MaxA
        Chart.Panes(1).AxisY.Min = MinB
        Chart.Panes(1).AxisY.Max = MaxB
        Chart.Invalidate()
    End Sub

    Private Shared Sub Widen(ByRef Min As Double, ByRef Max As Double, ByVal Value As Double)
        If Not (Value >= Min) Then Min = Value
        If Not (Value <= Max) Then Max = Value
    End Sub

#End Region

End Class
