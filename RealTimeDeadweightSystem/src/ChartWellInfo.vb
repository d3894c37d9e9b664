''' <summary>
''' Dialog for chart and well settings: sample rate, main and zoom window sizes, pressure and
''' decimal formats, atmospheric pressure, the label and colors for each channel, chart options and
''' well description text. LoadPreferences fills the controls from My.Settings and shared globals.
''' The change handlers keep dependent controls consistent and write some values to My.Settings as
''' soon as they change: sample rate, pressure and decimal indexes, and absolute pressure. OK checks
''' the custom labels, calls SavePreferences, then calls SetupChart, which reloads the saved
''' settings and pushes labels, visibility and value formats onto MainForm; Cancel rolls back only
''' the sample rate. Each channel's Tubing, Casing and Custom boxes act as one exclusive choice, and
''' OK stays disabled while none of them is checked.
''' </summary>
Public Class ChartWellInfo
    ''' <summary>
    ''' Index of the sample-rate combo entry now chosen; set by LoadPreferences and by
    ''' cboSampleRate_SelectedIndexChanged, and stored as mySampleIndex by SavePreferences.
    ''' </summary>
    Private RateIndex As Integer = 0
    ''' <summary>
    ''' Rate index found the last time preferences were loaded; OK compares against it to detect a
    ''' rate change, and Cancel restores iSampleRate and mySampleIndex from it.
    ''' </summary>
    Private OrigRateIndex As Integer = 0
    ''' <summary>
    ''' Text of the chosen rate entry, set only by the rate combo's change handler; OK copies it to
    ''' MainForm's rate label when the index has changed.
    ''' </summary>
    Private SampRate As String = ""
    ''' <summary>
    ''' Rate text rebuilt from iSampleRate, used only to look up the matching combo entry.
    ''' </summary>
    Private OrigSampRate As String = ""

#Region " Form Events "

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Dim iSampWin As Integer

        iSampWin = CInt(Me.intSampleWindow.Value)

        ' Custom text is required only when that channel's Custom box is checked; returning here
        ' leaves the dialog open with focus on the empty box.
        If chkCustomA.Checked And txtCustomA.Text = "" Then
            MessageBox.Show("Channel A Custom Label must be entered.", "Invalid Entry", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtCustomA.Focus()
            Return
        End If
        If chkCustomB.Checked And txtCustomB.Text = "" Then
            MessageBox.Show("Channel B Custom Label must be entered.", "Invalid Entry", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtCustomB.Focus()
            Return
        End If

        ' The global rate and the MainForm label are updated only on a real change; SampRate is
        ' filled by then, because changing the index ran cboSampleRate_SelectedIndexChanged.
        If Me.OrigRateIndex <> Me.RateIndex Then
            iSampleRate = SampleSeconds(Me.RateIndex)
            MainForm.lblSampleRate.Text = SampRate
            MainForm.lblSampleRate.Refresh()
        End If
        ' Saving must come first: SetupChart calls LoadPreferences, which refills the controls
        ' from My.Settings, so unsaved edits would be overwritten before the labels are built.
        Call SavePreferences()
        Call SetupChart()
        Call MainForm.Refresh()

        DialogResult = DialogResult.OK
        Close()

    End Sub
    ''' <summary>
    ''' Builds channel labels and series names from this dialog's controls and applies them to
    ''' MainForm. It first reloads preferences into the controls, so it applies the saved state. It
    ''' sets the shared globals LabelA/B, Series1/2, PressureFormat, DecValueFormat, ChannelA/BLabel
    ''' and SlopeA/BLabel.
    ''' </summary>
    Public Sub SetupChart()
        LabelA = ""
        LabelB = ""
        Call LoadPreferences()

        ' Series names are cleared so a channel that is not charted ends with an empty series
        ' name.
        Series1 = ""
        Series2 = ""

        PressureFormat = Me.cboPressureFormat.SelectedItem.ToString

        ' For each channel at most one of the three boxes is checked; with none checked the label
        ' stays empty.
        If chkTubingA.Checked Then
            LabelA = "Tubing"
        ElseIf chkCasingA.Checked Then
            LabelA = "Casing"
        ElseIf chkCustomA.Checked Then
            LabelA = Me.txtCustomA.Text
        End If
        If Me.chkTubingB.Checked Then
            LabelB = "Tubing"
        ElseIf Me.chkCasingB.Checked Then
            LabelB = "Casing"
        ElseIf Me.chkCustomB.Checked Then
            LabelB = Me.txtCustomB.Text
        End If
        ' A charted channel shows its reading, slope and related MainForm controls; an uncharted
        ' one hides them and gets an empty ChannelALabel.
        If Me.chkChartAP.Checked = True Then
            MainForm.lblAChannel.Visible = True
            MainForm.dpAReading.Visible = True
            MainForm.lblASlope.Visible = True
            MainForm.dpASlope.Visible = True
            MainForm.picASlope.Visible = True
            MainForm.lblAdBm.Visible = True

            Series1 = LabelA & " (" & PressureFormat & ")"
            ' The slope label drops the last character of the unit and appends /sec; for example,
            ' label Tubing with format psia gives Tubing (psi/sec).
            MainForm.lblASlope.Text = LabelA & " (" & PressureFormat.Substring(0, PressureFormat.Length - 1) & "/sec)"
            MainForm.lblAChannel.Text = LabelA & " (" & PressureFormat & ")"
            ChannelALabel = MainForm.lblAChannel.Text
        Else
            MainForm.lblAChannel.Visible = False
            MainForm.dpAReading.Visible = False
            MainForm.lblASlope.Visible = False
            MainForm.dpASlope.Visible = False
            MainForm.picASlope.Visible = False
            MainForm.lblAdBm.Visible = False

            ChannelALabel = ""
        End If
        If Me.chkChartBP.Checked = True Then
            MainForm.lblBChannel.Visible = True
            MainForm.dpBReading.Visible = True
            MainForm.lblBSlope.Visible = True
            MainForm.dpBSlope.Visible = True
            MainForm.picBSlope.Visible = True
            MainForm.lblBdBm.Visible = True

            Series2 = LabelB & " (" & PressureFormat & ")"
            MainForm.lblBSlope.Text = LabelB & " (" & PressureFormat.Substring(0, PressureFormat.Length - 1) & "/sec)"
            MainForm.lblBChannel.Text = LabelB & " (" & PressureFormat & ")"
            ChannelBLabel = MainForm.lblBChannel.Text
        Else
            MainForm.lblBChannel.Visible = False
            MainForm.dpBReading.Visible = False
            MainForm.lblBSlope.Visible = False
            MainForm.dpBSlope.Visible = False
            MainForm.picBSlope.Visible = False
            MainForm.lblBdBm.Visible = False

            ChannelBLabel = ""
        End If

        ' The decimal format is applied to all four readouts, whether or not their channel is
        ' visible.
        DecValueFormat = Me.cboDecimalFormat.SelectedItem.ToString
        MainForm.dpAReading.ValueFormat = DecValueFormat
        MainForm.dpBReading.ValueFormat = DecValueFormat
        MainForm.dpASlope.ValueFormat = DecValueFormat
        MainForm.dpBSlope.ValueFormat = DecValueFormat

        ' These copy whatever the slope labels hold, which for an uncharted channel is text left
        ' from an earlier call.
        SlopeALabel = MainForm.lblASlope.Text
        SlopeBLabel = MainForm.lblBSlope.Text

    End Sub
    ''' <summary>
    ''' The rate combo writes iSampleRate and mySampleIndex as soon as it changes, so both are put
    ''' back from OrigRateIndex. Pressure index, decimal index and absolute pressure written by
    ''' their handlers stay in My.Settings, though Save is not called here.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        DialogResult = DialogResult.Cancel
        iSampleRate = SampleSeconds(Me.OrigRateIndex)
        My.Settings.mySampleIndex = Me.OrigRateIndex
        MainForm.paStatus.Value = "Chart/Well Setup Cancelled"
        Close()
    End Sub
    ''' <summary>
    ''' Sets the range captions and fills the controls from settings. OK is enabled only if some
    ''' channel label box ended up checked, which LoadPreferences does only for a charted channel.
    ''' </summary>
    Private Sub ChartInfo_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        grpSampleWindow.Text = "Samples in Main Window (Min 10 - Max " & CONST_SAMPLE_WINDOW_MAX.ToString & ")"
        grpZoomWindow.Text = "Samples in Zoom Window (Min 10 - Max " & CONST_ZOOM_WINDOW_MAX.ToString & ")"

        Call LoadPreferences()

        If chkTubingA.Checked = False And chkTubingB.Checked = False And chkCasingA.Checked = False And chkCasingB.Checked = False And Me.chkCustomA.Checked = False And Me.chkCustomB.Checked = False Then
            OK_Button.Enabled = False
        Else
            OK_Button.Enabled = True
        End If

    End Sub
    ''' <summary>
    ''' The CheckBox has already toggled itself when Click fires, so setting Checked to True again
    ''' stops a second click from unchecking it. The other two boxes are cleared so the three act
    ''' like radio buttons, and the custom text is cleared and locked.
    ''' </summary>
    Private Sub cbTubingA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkTubingA.Click
        chkTubingA.Checked = True
        chkCasingA.Checked = False
        Me.chkCustomA.Checked = False
        Me.txtCustomA.Text = ""
        Me.txtCustomA.Enabled = False
    End Sub
    ''' <summary>
    ''' Same exclusive choice as cbTubingA_Click, selecting Casing for channel A.
    ''' </summary>
    Private Sub cbCasingA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkCasingA.Click
        chkTubingA.Checked = False
        chkCasingA.Checked = True
        Me.chkCustomA.Checked = False
        Me.txtCustomA.Text = ""
        Me.txtCustomA.Enabled = False
    End Sub
    ''' <summary>
    ''' Selecting Custom enables the text box but keeps any text already in it.
    ''' </summary>
    Private Sub cbACustom_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkCustomA.Click
        chkTubingA.Checked = False
        chkCasingA.Checked = False
        Me.chkCustomA.Checked = True
        Me.txtCustomA.Enabled = True
    End Sub
    ''' <summary>
    ''' Channel B counterpart of cbTubingA_Click.
    ''' </summary>
    Private Sub cbTubingB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkTubingB.Click
        chkTubingB.Checked = True
        chkCasingB.Checked = False
        Me.chkCustomB.Checked = False
        Me.txtCustomB.Text = ""
        Me.txtCustomB.Enabled = False
    End Sub
    ''' <summary>
    ''' Channel B counterpart of cbCasingA_Click.
    ''' </summary>
    Private Sub cbCasingB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkCasingB.Click
        chkTubingB.Checked = False
        chkCasingB.Checked = True
        Me.chkCustomB.Checked = False
        Me.txtCustomB.Text = ""
        Me.txtCustomB.Enabled = False
    End Sub
    ''' <summary>
    ''' Channel B counterpart of cbACustom_Click.
    ''' </summary>
    Private Sub cbCustomB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkCustomB.Click
        chkTubingB.Checked = False
        chkCasingB.Checked = False
        Me.chkCustomB.Checked = True
        Me.txtCustomB.Enabled = True
    End Sub

#End Region

#Region " Form Functions "

    ''' <summary>
    ''' Fills every control from My.Settings and globals, pulling out-of-range stored values back
    ''' into range as it goes. It runs on form load and again from SetupChart, so RateIndex and
    ''' OrigRateIndex are reset each time.
    ''' </summary>
    Private Sub LoadPreferences()
        lblStatus.Text = ""

        ' Rebuilds the combo text from seconds: 30 gives "30 Seconds" and 120 gives "2 Minute".
        If iSampleRate < 60 Then
            OrigSampRate = iSampleRate.ToString & " Seconds"
        Else
            OrigSampRate = (iSampleRate / 60).ToString & " Minute"
        End If

        ' FindStringExact matches the whole entry text without regard to case, and iSampleRate is
        ' then re-read from SampleSeconds so it agrees with the selected entry. Setting
        ' SelectedIndex fires cboSampleRate_SelectedIndexChanged when the index differs from the
        ' current one.
        RateIndex = Me.cboSampleRate.FindStringExact(OrigSampRate)
        OrigRateIndex = RateIndex
        Me.cboSampleRate.SelectedIndex = RateIndex
        iSampleRate = SampleSeconds(RateIndex)

        Me.lblSampleWindowTime.Text = ""
        With Me.intSampleWindow
            .Minimum = 10
            .Maximum = CONST_SAMPLE_WINDOW_MAX
            ' A stored size above the maximum is clamped in settings first, because a
            ' NumericUpDown rejects a Value outside Minimum..Maximum.
            If My.Settings.mySampleWindow > CONST_SAMPLE_WINDOW_MAX Then My.Settings.mySampleWindow = CONST_SAMPLE_WINDOW_MAX
            .Value = My.Settings.mySampleWindow
            If Me.intSampleWindow.Value > CONST_SAMPLE_WINDOW_MAX Or Me.intSampleWindow.Value < 10 Then
                Me.intSampleWindow.Value = CONST_SAMPLE_WINDOW_MAX
            End If
            If Me.intSampleWindow.Value < 10 Then Me.intSampleWindow.Value = 10
        End With
        Me.lblSampleWindowTime.Text = "Sample Window Size: " & Utilities.CalculateWindowTime(CInt(Me.intSampleWindow.Value))

        Me.lblZoomWindowTime.Text = ""
        With Me.intZoomWindow
            .Minimum = 10
            .Maximum = CONST_ZOOM_WINDOW_MAX
            ' The zoom window gets the same clamping as the sample window, against its own
            ' maximum.
            If My.Settings.myZoomWindow > CONST_ZOOM_WINDOW_MAX Then My.Settings.myZoomWindow = CONST_ZOOM_WINDOW_MAX
            .Value = My.Settings.myZoomWindow
            If Me.intZoomWindow.Value > CONST_ZOOM_WINDOW_MAX Or Me.intZoomWindow.Value < 10 Then
                Me.intZoomWindow.Value = CONST_ZOOM_WINDOW_MAX
            End If
            If Me.intZoomWindow.Value < 10 Then Me.intZoomWindow.Value = 10
        End With
        Me.lblZoomWindowTime.Text = "Zoom Window Size: " & Utilities.CalculateWindowTime(CInt(Me.intZoomWindow.Value))

        ' Stored indexes past the expected range fall back to 0 before being applied to the
        ' combos: above 5 for pressure, above 2 for decimals.
        If My.Settings.myPressIndex > 5 Then My.Settings.myPressIndex = 0
        Me.cboPressureFormat.SelectedIndex = My.Settings.myPressIndex

        PressureFormat = Me.cboPressureFormat.SelectedItem.ToString

        If My.Settings.myDecIndex > 2 Then My.Settings.myDecIndex = 0
        Me.cboDecimalFormat.SelectedIndex = My.Settings.myDecIndex

        'xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx
        'xxxx set atmospheric/absolute press based on current unit of measure xx
        'xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx
        SetAbsolutePressure()

        ' More than one unit means two transducers; channel B and the options that need both
        ' channels can be used only then.
        If NumUnits > 1 Then
            DualTransducer = True
        Else
            DualTransducer = False
        End If

        chkChartAP.Checked = My.Settings.myChartAP

        ' All label boxes are cleared before the saved choice is applied, so a charted channel
        ' ends with exactly one checked: code 2 is Casing, 3 is Custom, and any other code is
        ' Tubing.
        chkTubingA.Checked = False
        chkCasingA.Checked = False
        chkCustomA.Checked = False
        txtCustomA.Text = ""
        txtCustomA.Enabled = False
        If chkChartAP.Checked = True Then
            grpChannelALabel.Enabled = True
            Select Case My.Settings.myChartALabel
                Case 2
                    chkCasingA.Checked = True
                Case 3
                    chkCustomA.Checked = True
                    txtCustomA.Enabled = True
                    txtCustomA.Text = My.Settings.myCustomALabel
                Case Else
                    chkTubingA.Checked = True
            End Select
        Else
            grpChannelALabel.Enabled = False
        End If

        chkChartBP.Checked = My.Settings.myChartBP
        chkTubingB.Checked = False
        chkCasingB.Checked = False
        chkCustomB.Checked = False
        txtCustomB.Text = ""
        txtCustomB.Enabled = False

        ' Without a second transducer, channel B is forced off and its group disabled, whatever
        ' myChartBP holds.
        If DualTransducer = True Then
            grpChannelB.Enabled = True
            If chkChartBP.Checked = True Then
                grpChannelBLabel.Enabled = True
                Select Case My.Settings.myChartBLabel
                    Case 2
                        chkCasingB.Checked = True
                    Case 3
                        chkCustomB.Checked = True
                        txtCustomB.Enabled = True
                        txtCustomB.Text = My.Settings.myCustomBLabel
                    Case Else
                        chkTubingB.Checked = True
                End Select
            Else
                grpChannelBLabel.Enabled = False
            End If
        Else
            chkChartBP.Checked = False
            grpChannelB.Enabled = False
        End If

        ' Single chart and linked scaling are offered only with two transducers and both channels
        ' charted; otherwise they are cleared and disabled.
        If DualTransducer = True And chkChartAP.Checked = True And chkChartBP.Checked = True Then
            chkSingleChart.Enabled = True
            chkSingleChart.Checked = My.Settings.mySingleChart
            chkLinkChannelScaling.Enabled = True
            chkLinkChannelScaling.Checked = My.Settings.myLinkChannelScaling
        Else
            chkSingleChart.Checked = False
            chkSingleChart.Enabled = False
            chkLinkChannelScaling.Checked = False
            chkLinkChannelScaling.Enabled = False
        End If

        chkForceZero.Checked = My.Settings.myForceZero

        txtCompany.Text = My.Settings.myCompany
        txtWellName.Text = My.Settings.myWellName
        txtWellLocation.Text = My.Settings.myWellLocation
        txtWellLicense.Text = My.Settings.myWellLicense
        txtField.Text = My.Settings.myField
        txtPool.Text = My.Settings.myPool
        txtKBElevation.Text = My.Settings.myKBElevation
        txtCFElevation.Text = My.Settings.myCFElevation
        txtTechnician.Text = My.Settings.myTechnician
        txtComments.Text = My.Settings.myComments

        ' Colors are kept in the buttons' ForeColor, which SavePreferences reads back; the
        ' pressure colors also go straight to series 0 and 1 of both MainForm charts.
        btnPressAColor.ForeColor = My.Settings.myPressAColor
        btnPressBColor.ForeColor = My.Settings.myPressBColor
        btnTempAColor.ForeColor = My.Settings.myTempAColor
        btnTempBColor.ForeColor = My.Settings.myTempBColor

        MainForm.chtPressureChart.Series(0).Color = My.Settings.myPressAColor
        MainForm.chtPressureChart.Series(1).Color = My.Settings.myPressBColor

        MainForm.chtZoom.Series(0).Color = My.Settings.myPressAColor
        MainForm.chtZoom.Series(1).Color = My.Settings.myPressBColor

        chkLinkWindowScaling.Checked = My.Settings.myLinkWindowScaling

    End Sub
    ''' <summary>
    ''' Keeps the stored absolute pressure within 90% to 110% of CONST_ABSOLUTE, then shows it and
    ''' that band in the unit chosen by myPressIndex. The stored value stays in CONST_ABSOLUTE's
    ''' unit: indexes above 3 divide by CONST_BAR, 2 and 3 divide by CONST_PSI, and 0 and 1 show it
    ''' unchanged. AtmPress receives the converted value.
    ''' </summary>
    Private Sub SetAbsolutePressure()
        Dim decAbsmin As Decimal
        Dim decAbsmax As Decimal

        decAbsmin = CONST_ABSOLUTE * 0.9
        decAbsmax = CONST_ABSOLUTE * 1.1

        ' A stored value outside the band is replaced by CONST_ABSOLUTE itself.
        If My.Settings.myAbsolute < decAbsmin Or My.Settings.myAbsolute > decAbsmax Then
            My.Settings.myAbsolute = CONST_ABSOLUTE
        End If

        AtmPress = CDbl(My.Settings.myAbsolute)
        nudAbsolute.DecimalPlaces = 2
        If My.Settings.myPressIndex > 3 Then    'barg,bara
            AtmPress = AtmPress / CONST_BAR
            decAbsmin = decAbsmin / CONST_BAR
            decAbsmax = decAbsmax / CONST_BAR
            nudAbsolute.DecimalPlaces = 4
        ElseIf My.Settings.myPressIndex > 1 Then    'psi,psia
            AtmPress = AtmPress / CONST_PSI
            decAbsmin = decAbsmin / CONST_PSI
            decAbsmax = decAbsmax / CONST_PSI
        End If

        ' Minimum and Maximum are set before Value so the new value falls inside the range. If the
        ' new range excludes the old Value, the control moves it, which fires
        ' nudAbsolute_ValueChanged and writes myAbsolute back using the current unit.
        nudAbsolute.Minimum = decAbsmin
        nudAbsolute.Maximum = decAbsmax

        nudAbsolute.Value = CDec(AtmPress)

    End Sub
    ''' <summary>
    ''' Writes every dialog value back to My.Settings, persists them with Save, then closes the
    ''' form; OK calls it before SetupChart reloads from these settings.
    ''' </summary>
    Private Sub SavePreferences()
        Dim iSampWin As Integer
        Dim iZoomWin As Integer

        My.Settings.mySampleIndex = Me.RateIndex

        iSampWin = CInt(Me.intSampleWindow.Value)
        My.Settings.mySampleWindow = iSampWin
        iZoomWin = CInt(Me.intZoomWindow.Value)
        My.Settings.myZoomWindow = iZoomWin

        My.Settings.myPressIndex = Me.cboPressureFormat.SelectedIndex
        My.Settings.myDecIndex = Me.cboDecimalFormat.SelectedIndex

        My.Settings.myChartAP = Me.chkChartAP.Checked
        ' Label choices are stored as codes, 1 Tubing, 2 Casing and 3 Custom, matching what
        ' LoadPreferences reads; the custom text is kept only with code 3.
        If Me.chkCasingA.Checked = True Then
            My.Settings.myChartALabel = 2
            My.Settings.myCustomALabel = ""
        ElseIf Me.chkCustomA.Checked = True Then
            My.Settings.myChartALabel = 3
            My.Settings.myCustomALabel = Me.txtCustomA.Text
        Else
            My.Settings.myChartALabel = 1
            My.Settings.myCustomALabel = ""
        End If

        ' With one transducer, channel B is stored as off with code 0. LoadPreferences treats code
        ' 0 as Tubing, and chkChartBP_Click treats it as the case that picks the label opposite to
        ' channel A.
        If DualTransducer = True Then
            My.Settings.myChartBP = Me.chkChartBP.Checked
            If Me.chkCasingB.Checked = True Then
                My.Settings.myChartBLabel = 2
                My.Settings.myCustomBLabel = ""
            ElseIf Me.chkCustomB.Checked = True Then
                My.Settings.myChartBLabel = 3
                My.Settings.myCustomBLabel = Me.txtCustomB.Text
            Else
                My.Settings.myChartBLabel = 1
                My.Settings.myCustomBLabel = ""
            End If
        Else
            My.Settings.myChartBP = False
            My.Settings.myChartBLabel = 0
            My.Settings.myCustomBLabel = ""
        End If

        My.Settings.mySingleChart = Me.chkSingleChart.Checked
        My.Settings.myLinkChannelScaling = Me.chkLinkChannelScaling.Checked
        My.Settings.myForceZero = chkForceZero.Checked

        My.Settings.myPressAColor = btnPressAColor.ForeColor
        My.Settings.myPressBColor = btnPressBColor.ForeColor
        My.Settings.myTempAColor = btnTempAColor.ForeColor
        My.Settings.myTempBColor = btnTempBColor.ForeColor

        My.Settings.myCompany = txtCompany.Text
        My.Settings.myWellName = txtWellName.Text
        My.Settings.myWellLocation = txtWellLocation.Text
        My.Settings.myWellLicense = txtWellLicense.Text
        My.Settings.myField = txtField.Text
        My.Settings.myPool = txtPool.Text
        My.Settings.myKBElevation = txtKBElevation.Text
        My.Settings.myCFElevation = txtCFElevation.Text
        My.Settings.myComments = txtComments.Text
        My.Settings.myTechnician = txtTechnician.Text

        My.Settings.myLinkWindowScaling = chkLinkWindowScaling.Checked

        My.Settings.Save()

        Me.Close()

    End Sub
#End Region

    ''' <summary>
    ''' Turning channel A on restores the label choice held in My.Settings, not one picked earlier
    ''' in this session. Turning it off clears and locks all of channel A's label controls. The
    ''' boxes need no clearing before the Select, because the off branch or LoadPreferences has
    ''' already cleared them.
    ''' </summary>
    Private Sub chkChartAP_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkChartAP.Click
        If chkChartAP.Checked = True Then
            grpChannelALabel.Enabled = True
            Select Case My.Settings.myChartALabel
                Case 2
                    chkCasingA.Checked = True
                Case 3
                    chkCustomA.Checked = True
                    txtCustomA.Enabled = True
                    txtCustomA.Text = My.Settings.myCustomALabel
                Case Else
                    chkTubingA.Checked = True
            End Select
        Else
            chkTubingA.Checked = False
            chkCasingA.Checked = False
            chkCustomA.Checked = False
            txtCustomA.Text = ""
            txtCustomA.Enabled = False
            grpChannelALabel.Enabled = False
        End If

        If chkChartAP.Checked = True And chkChartBP.Checked = True Then
            chkSingleChart.Enabled = True
            chkLinkChannelScaling.Enabled = True
        Else
            chkSingleChart.Checked = False
            chkLinkChannelScaling.Checked = False
            chkSingleChart.Enabled = False
            chkLinkChannelScaling.Enabled = False
        End If

        ' OK stays enabled only while some channel label box is checked, which means at least one
        ' channel is charted.
        If chkTubingA.Checked = False And chkTubingB.Checked = False And chkCasingA.Checked = False And chkCasingB.Checked = False And Me.chkCustomA.Checked = False And Me.chkCustomB.Checked = False Then
            OK_Button.Enabled = False
        Else
            OK_Button.Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' Channel B can be turned on only with two transducers; otherwise the click is undone, and
    ''' everything that depends on B is cleared and disabled.
    ''' </summary>
    Private Sub chkChartBP_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkChartBP.Click
        If DualTransducer = True And chkChartBP.Checked = True Then
            grpChannelBLabel.Enabled = True
            Select Case My.Settings.myChartBLabel
                Case 1
                    chkTubingB.Checked = True
                Case 2
                    chkCasingB.Checked = True
                Case 3
                    chkCustomB.Checked = True
                    txtCustomB.Enabled = True
                    txtCustomB.Text = My.Settings.myCustomBLabel
                ' Code 0, stored when there was only one transducer, or any unknown code picks the
                ' label channel A is not using: Casing if A is Tubing, otherwise Tubing.
                Case Else
                    If chkTubingA.Checked Then
                        chkCasingB.Checked = True
                    Else
                        chkTubingB.Checked = True
                    End If
            End Select
            chkSingleChart.Enabled = True
            chkLinkChannelScaling.Enabled = True
        Else
            chkChartBP.Checked = False
            chkTubingB.Checked = False
            chkCasingB.Checked = False
            chkCustomB.Checked = False
            txtCustomB.Text = ""
            txtCustomB.Enabled = False
            grpChannelBLabel.Enabled = False
            chkSingleChart.Checked = False
            chkLinkChannelScaling.Checked = False
            chkSingleChart.Enabled = False
            chkLinkChannelScaling.Enabled = False
        End If

        If chkTubingA.Checked = False And chkTubingB.Checked = False And chkCasingA.Checked = False And chkCasingB.Checked = False And Me.chkCustomA.Checked = False And Me.chkCustomB.Checked = False Then
            OK_Button.Enabled = False
        Else
            OK_Button.Enabled = True
        End If

    End Sub
    ''' <summary>
    ''' Writes the new rate straight to mySampleIndex and iSampleRate before OK is pressed, which is
    ''' why Cancel has to restore them. The window-time captions are refreshed here after
    ''' iSampleRate changes.
    ''' </summary>
    Private Sub cboSampleRate_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboSampleRate.SelectedIndexChanged
        My.Settings.mySampleIndex = Me.cboSampleRate.SelectedIndex
        RateIndex = Me.cboSampleRate.SelectedIndex
        SampRate = Me.cboSampleRate.SelectedItem.ToString
        iSampleRate = SampleSeconds(RateIndex)
        lblSampleWindowTime.Text = "Sample Window Size: " & Utilities.CalculateWindowTime(CInt(Me.intSampleWindow.Value))
        lblZoomWindowTime.Text = "Zoom Window Size: " & Utilities.CalculateWindowTime(CInt(Me.intZoomWindow.Value))
    End Sub

#Region "Scaling Control"
    ''' <summary>
    ''' The index must be stored before SetAbsolutePressure runs, because it reads myPressIndex to
    ''' pick the display unit and range.
    ''' </summary>
    Private Sub cboPressureFormat_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboPressureFormat.SelectedIndexChanged
        My.Settings.myPressIndex = Me.cboPressureFormat.SelectedIndex
        PressureFormat = Me.cboPressureFormat.SelectedItem.ToString
        Call SetAbsolutePressure()
    End Sub
    ''' <summary>
    ''' Stored at once; SetupChart still reads DecValueFormat again from the combo.
    ''' </summary>
    Private Sub cboDecimalFormat_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboDecimalFormat.SelectedIndexChanged
        My.Settings.myDecIndex = Me.cboDecimalFormat.SelectedIndex
        DecValueFormat = Me.cboDecimalFormat.SelectedItem.ToString
    End Sub
#End Region

    ''' <summary>
    ''' Captions update only when the size box loses focus, not on every value change.
    ''' </summary>
    Private Sub intSampleWindow_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles intSampleWindow.LostFocus
        lblSampleWindowTime.Text = "Sample Window Size: " & Utilities.CalculateWindowTime(CInt(Me.intSampleWindow.Value))
    End Sub
    Private Sub intZoomWindow_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles intZoomWindow.LostFocus
        lblZoomWindowTime.Text = "Zoom Window Size: " & Utilities.CalculateWindowTime(CInt(Me.intZoomWindow.Value))
    End Sub

    ''' <summary>
    ''' With AllowFullOpen False the dialog offers only the basic palette, with no custom colors;
    ''' the chosen color stays on the button until SavePreferences stores it.
    ''' </summary>
    Private Sub btnPressAColor_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPressAColor.Click
        Dim ColPressA As New ColorDialog

        ColPressA.AllowFullOpen = False
        ColPressA.ShowHelp = True

        ' Sets the initial color select to the current text color.
        ColPressA.Color = btnPressAColor.ForeColor

        ' Update the text box color if the user clicks OK 
        If (ColPressA.ShowDialog() = DialogResult.OK) Then
            btnPressAColor.ForeColor = ColPressA.Color
        End If

    End Sub

    ''' <summary>
    ''' Same color picking as btnPressAColor_Click, for the channel A temperature color.
    ''' </summary>
    Private Sub btnTempAColor_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTempAColor.Click
        Dim ColTempA As New ColorDialog

        ColTempA.AllowFullOpen = False
        ColTempA.ShowHelp = True

        ' Sets the initial color select to the current text color.
        ColTempA.Color = btnTempAColor.ForeColor

        ' Update the text box color if the user clicks OK 
        If (ColTempA.ShowDialog() = DialogResult.OK) Then
            btnTempAColor.ForeColor = ColTempA.Color
        End If
    End Sub
    ''' <summary>
    ''' Same color picking as btnPressAColor_Click, for the channel B pressure color.
    ''' </summary>
    Private Sub btnPressBColor_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPressBColor.Click
        Dim ColPressB As New ColorDialog

        ColPressB.AllowFullOpen = False
        ColPressB.ShowHelp = True

        ' Sets the initial color select to the current text color.
        ColPressB.Color = btnPressBColor.ForeColor

        ' Update the text box color if the user clicks OK 
        If (ColPressB.ShowDialog() = DialogResult.OK) Then
            btnPressBColor.ForeColor = ColPressB.Color
        End If
    End Sub

    ''' <summary>
    ''' Same color picking as btnPressAColor_Click, for the channel B temperature color.
    ''' </summary>
    Private Sub btnTempBColor_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTempBColor.Click
        Dim ColTempB As New ColorDialog

        ColTempB.AllowFullOpen = False
        ColTempB.ShowHelp = True

        ' Sets the initial color select to the current text color.
        ColTempB.Color = btnTempBColor.ForeColor

        ' Update the text box color if the user clicks OK 
        If (ColTempB.ShowDialog() = DialogResult.OK) Then
            btnTempBColor.ForeColor = ColTempB.Color
        End If
    End Sub

    ''' <summary>
    ''' Converts the displayed value back to CONST_ABSOLUTE's unit, the reverse of
    ''' SetAbsolutePressure: bar indexes multiply by CONST_BAR, psi indexes by CONST_PSI, and 0 and
    ''' 1 store the value as shown.
    ''' </summary>
    Private Sub nudAbsolute_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles nudAbsolute.ValueChanged
        My.Settings.myAbsolute = Me.nudAbsolute.Value
        If My.Settings.myPressIndex > 3 Then    'barg,bara
            My.Settings.myAbsolute = Me.nudAbsolute.Value * CONST_BAR
        ElseIf My.Settings.myPressIndex > 1 Then    'psi,psia
            My.Settings.myAbsolute = Me.nudAbsolute.Value * CONST_PSI
        End If
    End Sub

    ''' <summary>
    ''' Applies the same dual-channel rule as the Click handlers, but it also runs on changes made
    ''' in code, such as LoadPreferences setting chkChartAP.Checked.
    ''' </summary>
    Private Sub chkChartAP_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkChartAP.CheckedChanged
        If chkChartAP.Checked = True And chkChartBP.Checked = True Then
            chkSingleChart.Enabled = True
            chkLinkChannelScaling.Enabled = True
        Else
            chkSingleChart.Checked = False
            chkLinkChannelScaling.Checked = False
            chkSingleChart.Enabled = False
            chkLinkChannelScaling.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Channel B counterpart of chkChartAP_CheckedChanged.
    ''' </summary>
    Private Sub chkChartBP_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkChartBP.CheckedChanged
        If chkChartAP.Checked = True And chkChartBP.Checked = True Then
            chkSingleChart.Enabled = True
            chkLinkChannelScaling.Enabled = True
        Else
            chkSingleChart.Checked = False
            chkLinkChannelScaling.Checked = False
            chkSingleChart.Enabled = False
            chkLinkChannelScaling.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' A single chart forces linked channel scaling on and locks it; clearing single chart only
    ''' unlocks linked scaling and leaves it checked or unchecked as it was.
    ''' </summary>
    Private Sub chkSingleChart_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkSingleChart.CheckedChanged
        If chkSingleChart.Checked = True Then
            chkLinkChannelScaling.Checked = True
            chkLinkChannelScaling.Enabled = False
        Else
            chkLinkChannelScaling.Enabled = True
        End If
    End Sub
End Class
