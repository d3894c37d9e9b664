Imports System.IO

Public Class ReportOptions

    '*************************************************************
    ' This form handles all of the report generation for either
    ' a text printout or a graphical chart.
    '*************************************************************

    '*************************************************************
    ' QuickView -           This boolean is set by clicking
    '                       the quickview (magnifying) icon on
    '                       the main screen
    '
    ' ReportDual -          If true, 2 channels where selected
    '                       when the datalogging was started
    '
    ' NumChannels -         This is a one or two (1 = single
    '                       channel, 2 = dual channel)
    '
    ' ReportSampleRate -    Integer - Upon opening the file and
    '                       reading all of the parameters, used
    '                       to determine how many samples will
    '                       be on the screen
    '
    ' ReportPressureFormat - KPAG, KPAA, PSIG, PSIA,
    '                       BARG, BARA, taken from the report
    '                       file when opening that particular
    '                       file
    '
    ' ReportDecValueFormat - ######, ######.#, ######.##
    '                       This decimal value (zero, one or
    '                       two decimal places will be displayed
    '
    ' *** PLEASE SEE PUBLIC DECLARATIONS, 
    ' *** ChannelAName,
    ' *** ChannelBName,
    ' *** SeriesA,
    ' *** SeriesB -
    '                       Used to set the name 
    '                       e.g. ChannelA(KPAG) for chart
    '                       series for the chart - *** See chart
    '                       creation to see how it reacts
    '
    '*************************************************************

    Public QuickView As Boolean = False
    Public ReportDual As Boolean = False
    Public ReportSampleRate As Integer = 0   '(how many seconds at the first pressure index stored
    Private ReportPressureFormat As String = "" ' KPAG,KPAA,PSIG,PSIA,BARG,BARA
    Friend ReportDecValueFormat As String = "" ' ###,##0    or  ###,##0.0   ###,##0.00
    Private LastAPressure As Double
    Private ThisAPressure As Double
    Private LastBPressure As Double
    Private ThisBPressure As Double
    Private NumChannels As Integer = 1
    Private SerialNumA As String = ""
    Private SerialNumB As String = ""
    Public ChannelAName As String = ""
    Public ChannelBName As String = ""
    Public SeriesA As String = ""
    Public SeriesB As String = ""
    Private PressureA As Double = 0.0
    Private PressureB As Double = 0.0
    Private SlopeA As Double = 0.0
    Private SlopeB As Double = 0.0

    Private SampleCount As Integer = 0
    Private i As Integer = 0
    Private str As String = ""
    Private strLine As String = ""
    ''' <summary>
    ''' Eleven slots: index 0 is unused and 1-10 hold the header lines in file order, so chkHeaderN
    ''' prints strHeader(N).
    ''' </summary>
    Private strHeader() As String = New String(10) {}
    Private objStreamreader As StreamReader

    Friend WithEvents PrintPreviewControl1 As System.Windows.Forms.PrintPreviewControl
    Private WithEvents docToPrint As System.Drawing.Printing.PrintDocument = New System.Drawing.Printing.PrintDocument


    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click

        '*************************************************************
        ' This exits the form, but ensures that the form is closed
        '*************************************************************

        MyBase.Dispose(True)
        Me.Close()

    End Sub

    Private Sub btnBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowse.Click

        '*************************************************************
        ' If a file is selected, then .text is updated on the screen
        ' If the filename then contains * then NO FILE WAS SELECTED
        '  and this would cause the opening of ALL FILES.  Given the
        ' potential size of these, this code detects this action and
        ' diables most of the buttons until a file is actually
        ' selected.
        '
        '   *** THIS IS VERY IMPORTANT TO KEEP TAKING THIS ACTION
        '   RESULTS IN THE SYSTEM ABORTING !!!
        '
        '*************************************************************
        If OFD.ShowDialog() = DialogResult.OK Then
            txtReportFile.Text = OFD.FileName 'Display selected file receiving values
            txtReportFile.Update()
            GetFileInfo()

        Else

            ' *** this ensures that the wild card file name isn't returned to the text
            ' *** and consequently opened !!!
            grpReportSampleRate.Enabled = False
            ' On cancel, all options are disabled even if a file was loaded before, and the text
            ' box keeps the old name. Only GetFileInfo enables them again.
            grpChartOptions.Enabled = False
            grpHeader.Enabled = False
            btnViewChart.Enabled = False
            chkIncludeSlope.Enabled = False
            btnViewReport.Enabled = False
            grpPressure.Enabled = False
            grpDecimal.Enabled = False
            grpAbsolute.Enabled = False

        End If

    End Sub

    Private Sub ReportOptions_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

    End Sub

    Public Sub ReportOptions_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        '*************************************************************
        ' Upon Loading, IF a file is loaded via quickview or in some
        ' cases, skipping any GUI and straight to the chart, start
        ' this process too.  If a file is selected, then process that
        ' file and return its contents to the screen OR off to a
        ' chart.
        '*************************************************************

        ' *** WAS A FILE ALREADY SELECTED through quick view?
        ' *** yes, send it to the chart

        If QuickView = True Then
            ' QuickView takes the file name from MainForm.SaveChartWellInfo instead of the browse
            ' dialog.
            txtReportFile.Text = MainForm.SaveChartWellInfo.FileName
        End If

        ' *** NOTHING IS SELECTED, SO CLEAR THE VALUES TO ZERO
        ' *** THERE IS NO FILE SELECTED FROM THE BROWSE BUTTON
        If txtReportFile.Text = "" Then             'Text file is empty so disable run buttons
            grpReportSampleRate.Enabled = False
            grpHeader.Enabled = False
            grpChartOptions.Enabled = False
            chkIncludeSlope.Enabled = False
            lblStart.Text = ""                      ' clear start date/time field

            btnViewChart.Enabled = False
            btnViewReport.Enabled = False
            grpPressure.Enabled = False
            grpDecimal.Enabled = False
            grpAbsolute.Enabled = False

        Else
            GetFileInfo()                       'Go to the subroutine to extract file information that is specific
        End If                                  'For printing, saving or charting the file

        ' *** IF THIS IS REQUESTED FROM QUICK VIEW, SKIPS GUI AND GOES STRAIGHT TO
        ' *** CHART.
        If QuickView = True Then
            radBothSingle.Checked = ChartWellInfo.chkSingleChart.Checked

            ' The chart opens modally, so the Exit click runs only after the chart is closed, and
            ' then closes this dialog too, once it is shown (disposing it inside Load would make
            ' ShowDialog fail).
            btnViewChart.PerformClick()
            BeginInvoke(New MethodInvoker(AddressOf btnCancel.PerformClick))
            QuickView = False

        End If

    End Sub

    Private Sub btnSelectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelectAll.Click

        '*************************************************************
        ' Selects all of the headings to include in the report
        '*************************************************************

        chkHeader1.Checked = True
        chkHeader2.Checked = True
        chkHeader3.Checked = True
        chkHeader4.Checked = True
        chkHeader5.Checked = True
        chkHeader6.Checked = True
        chkHeader7.Checked = True
        chkHeader8.Checked = True
        chkHeader9.Checked = True
        chkHeader10.Checked = True

    End Sub

    Private Sub btnDeselectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDeselectAll.Click

        '*************************************************************
        ' Deselects all of the headings to include in the report
        '*************************************************************

        chkHeader1.Checked = False
        chkHeader2.Checked = False
        chkHeader3.Checked = False
        chkHeader4.Checked = False
        chkHeader5.Checked = False
        chkHeader6.Checked = False
        chkHeader7.Checked = False
        chkHeader8.Checked = False
        chkHeader9.Checked = False
        chkHeader10.Checked = False

    End Sub

    Public Sub btnViewChart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnViewChart.Click

        '*************************************************************
        ' SeriesA/B - Upon displaying the chart, in particular when
        '           adding points to the LineSeries of the chart,
        '           these strings were defined in this form, and
        '           defined in the chart form.  This saves keeping
        '           properties between forms
        '*************************************************************

        SeriesA = ChannelAName & "(" & ReportPressureFormat & ")"    'Series name
        ' Names take the form ChannelAName(PSIG). SeriesB stays empty for single-channel files.
        If ChannelBName <> "" Then
            SeriesB = ChannelBName & "(" & ReportPressureFormat & ")"
        Else
            SeriesB = ""
        End If

        Report_Viewer.ShowDialog()

    End Sub

    Public Sub GetFileInfo()

        '*************************************************************
        ' This method uses a StreamReader to open the text file which
        ' INCLUDES ALL parameter information, live settings...
        ' Once the file is opened, the header information (10 lines)
        ' and the report settings are read, followed by the
        ' start date/time
        '*************************************************************

        objStreamreader = New StreamReader(txtReportFile.Text)
        Try

        For i = 1 To 10            'Read header only into array
            strHeader(i) = CType(objStreamreader.ReadLine(), String)
        Next

        strLine = CType(objStreamreader.ReadLine(), String)      'First read is sample rate index

        If strLine = "" Then
            My.Settings.myReportSampleIndex = CUShort(0)
        Else
            My.Settings.myReportSampleIndex = CUShort(Integer.Parse(strLine))
        End If
        ReportSampleRate = SampleSeconds(CType(My.Settings.myReportSampleIndex, Integer))

        strLine = CType(objStreamreader.ReadLine(), String)      'Second read is report pressure index
        If strLine = "" Then
            My.Settings.myReportPressureIndex = CUShort(0)
        Else
            My.Settings.myReportPressureIndex = CUShort(Integer.Parse(strLine))
        End If

        strLine = CType(objStreamreader.ReadLine(), String)  'Third read is report decimal index
        If strLine = "" Then
            My.Settings.myReportDecimalIndex = CUShort(0)
        Else
            My.Settings.myReportDecimalIndex = CUShort(Integer.Parse(strLine))
        End If

        ' Each file open resets the reference to myAbsolute, discarding any value set in
        ' nudAbsolute for the previous file.
        My.Settings.myReportAbsolute = My.Settings.myAbsolute

        strLine = CType(objStreamreader.ReadLine(), String)
        Dim SerA As String()        'Split the line to obtain the serial number for each channel
        SerA = strLine.Split(","c)
        SerialNumA = SerA(0)
        ChannelAName = SerA(1)
        Erase SerA

        strLine = CType(objStreamreader.ReadLine(), String)
        ' Fewer than 3 characters means no channel B. The "_" prefix makes the default report name
        ' SerialA_SerialB_date.
        If strLine.Length() >= 3 Then
            Dim SerB As String()
            SerB = strLine.Split(","c)
            SerialNumB = "_" & SerB(0)
            ChannelBName = SerB(1)
            NumChannels = 2                         ' *** THIS IS AN IMPORTANT VARIABLE USED ELSEWHERE IN THE FILE *** 2= DUAL CHANNEL
            Erase SerB
        Else
            SerialNumB = ""
            ChannelBName = ""
            NumChannels = 1                         ' *** THIS IS AN IMPORTANT VARIABLE USED ELSEWHERE IN THE FILE *** 1 = SINGLE CHANNEL
        End If

        ' The default applies only when no option is checked, so a choice made for an earlier dual
        ' file survives opening another one. Single-channel files always force Channel A Only.
        If (NumChannels > 1) Then
            ReportDual = True                       ' *** REPORT DUAL GIVEN A TRUE VALUE
            ' *** THIS ONLY RAN UPON STARTUP AS BOTH WOULD SCREW UP THE
            ' *** INTERFACE IF CHANGED.
            If radAOnly.Checked = False And radBOnly.Checked = False And _
                        radBothSingle.Checked = False And radBothSeparate.Checked = False Then

                radBothSeparate.Checked = True       'Default
            End If
        Else
            ReportDual = False
            radAOnly.Checked = True
        End If

        'SET VISIBILITY ON RADIO BUTTONS GOVERNED BY ReportDUAL
        radBOnly.Enabled = ReportDual               ' *** DUAL OPTIONS ONLY AVAILABLE FOR DUAL CHANNEL FILES
        radBothSingle.Enabled = ReportDual
        radBothSeparate.Enabled = ReportDual

        'Set combo box entries to parameters in file unless the user changes them
        cboPressureFormat.SelectedIndex = CInt(My.Settings.myReportPressureIndex)  'Store report pressure index
        cboDecimalFormat.SelectedIndex = CInt(My.Settings.myReportDecimalIndex) 'Store report decimal index
        cboSampleRate.SelectedIndex = CInt(My.Settings.myReportSampleIndex)

        ' Called again because the pressure handler does not fire when the index is unchanged, and
        ' myReportAbsolute was just reset from myAbsolute.
        SetAbsolutePressure()

        strLine = CType(objStreamreader.ReadLine(), String)
        Dim Start As String()
        Start = strLine.Split(","c)
        lblStart.Text = "Start Date/Time: " & Start(0)

        Erase Start
        Finally
            objStreamreader.Close()
        End Try

        grpReportSampleRate.Enabled = True
        grpChartOptions.Enabled = True
        grpHeader.Enabled = True
        btnViewChart.Enabled = True
        chkIncludeSlope.Enabled = True
        btnViewReport.Enabled = True
        grpPressure.Enabled = True
        grpDecimal.Enabled = True
        grpAbsolute.Enabled = True

    End Sub

    Private Sub cboSampleRate_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboSampleRate.SelectedIndexChanged

        '*************************************************************
        ' This combo box is updated based on the user being forced
        ' to change a default value.  This updated value is the
        ' interval in which the times updated/the points move
        ' across the screen in both the report and chart
        '*************************************************************

        My.Settings.myReportSampleIndex = CUShort(cboSampleRate.SelectedIndex)
        ReportSampleRate = SampleSeconds(CType(My.Settings.myReportSampleIndex, Integer))
        ' Assigning the index it already holds does not raise this handler again.
        cboSampleRate.SelectedIndex = CInt(My.Settings.myReportSampleIndex)

    End Sub

    Private Sub btnViewReport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnViewReport.Click

        '*************************************************************
        ' SeriesA/B - Upon displaying the chart, in particular when
        '           adding points to the LineSeries of the chart,
        '           these strings were defined in this form, and
        '           defined in the chart form.  This saves keeping
        '           properties between forms
        '*************************************************************

        SeriesA = ChannelAName & "(" & ReportPressureFormat & ")"    'Series name
        If ChannelBName <> "" Then
            SeriesB = ChannelBName & "(" & ReportPressureFormat & ")"
        Else
            SeriesB = ""
        End If

        Dim FileNum As Integer
        Dim FileName As String
        Dim NotePadProcessId As Integer

        ' *** DEFAULT LOCATION AND NAME FOR THIS REPORT FILE
        'SERIALA_SERIALB_DATE.TXT
        Dim ReportFilePath As String = My.Settings.mySavePath
        Dim Pos As Integer

        Dim SampleAPressure As String
        Dim SampleBPressure As String
        Dim SampleAslope As String
        Dim SampleBslope As String
        Dim DateNow As DateTime = Now
        Dim strDate As String = DateNow.ToString("yyyyMMdd")

        SavePrintOutFileDialog.AddExtension = True
        SavePrintOutFileDialog.DefaultExt = "txt"
        SavePrintOutFileDialog.Filter = "Text files|*.TXT|All files|*.*"
        ' Serials "123" and "456" give "123_456_" followed by the date as yyyyMMdd and ".TXT". A
        ' single-channel file gives "123_" followed by the date.
        SavePrintOutFileDialog.FileName = SerialNumA & SerialNumB & "_" & strDate & ".TXT"
        SavePrintOutFileDialog.InitialDirectory = ReportFilePath

        If SavePrintOutFileDialog.ShowDialog() = DialogResult.Cancel Then Exit Sub

        FileNum = FreeFile()
        FileName = SavePrintOutFileDialog.FileName
        ' OpenMode.Output replaces any existing file of that name.
        FileOpen(FileNum, FileName, OpenMode.Output)
        Try

        objStreamreader = New StreamReader(txtReportFile.Text)

        ' These 15 lines match the 10 headers, 3 index lines and 2 channel lines that GetFileInfo
        ' reads. Both counts must change together if the file layout changes.
        For i = 1 To 15
            'Skip the header and channel info
            strLine = CType(objStreamreader.ReadLine(), String)
        Next

        ' *** OUTPUT HEADER TO REPORT FILE
        strLine = ""

        Pos = 0
        ' *** DYNAMIC REPORT FORMAT CALCULATES SPACING OF THE ":" SO THIS
        ' *** CHAUNTS UP THE FILE READ ARRAY UNTIL THE COLON IS FOUND, 25 CHARACTERS IS THE MAX LENGTH
        ' *** WHICH CONSITDS OF 25 - THE LENGTH OF THE STRING WHERE THE COLON
        ' *** IS LOCATED AND PREFIXES SPACES, ALIGNING ALL OF THE COLONS
        If chkHeader1.Checked = True Then
            ' InStr is 1-based and returns 0 when there is no colon. "Well Name: X" has the colon
            ' at 10, so 15 spaces put it at column 25; a line with no colon gets 25 spaces. A
            ' colon past column 25 gives Space a negative count, which throws ArgumentException.
            Pos = InStr(strHeader(1), ":")
            PrintLine(FileNum, Space(25 - Pos) & strHeader(1))
        End If
        If chkHeader2.Checked = True Then
            Pos = InStr(strHeader(2), ":")
            PrintLine(FileNum, Space(25 - Pos) & strHeader(2))
        End If
        If chkHeader3.Checked = True Then
            Pos = InStr(strHeader(3), ":")
            PrintLine(FileNum, Space(25 - Pos) & strHeader(3))
        End If
        If chkHeader4.Checked = True Then
            Pos = InStr(strHeader(4), ":")
            PrintLine(FileNum, Space(25 - Pos) & strHeader(4))
        End If
        If chkHeader5.Checked = True Then
            Pos = InStr(strHeader(5), ":")
            PrintLine(FileNum, Space(25 - Pos) & strHeader(5))
        End If
        If chkHeader6.Checked = True Then
            Pos = InStr(strHeader(6), ":")
            PrintLine(FileNum, Space(25 - Pos) & strHeader(6))
        End If
        If chkHeader7.Checked = True Then
            Pos = InStr(strHeader(7), ":")
            PrintLine(FileNum, Space(25 - Pos) & strHeader(7))
        End If
        If chkHeader8.Checked = True Then
            Pos = InStr(strHeader(8), ":")
            PrintLine(FileNum, Space(25 - Pos) & strHeader(8))
        End If
        If chkHeader9.Checked = True Then
            Pos = InStr(strHeader(9), ":")
            PrintLine(FileNum, Space(25 - Pos) & strHeader(9))
        End If
        If chkHeader10.Checked = True Then
            Pos = InStr(strHeader(10), ":")
            PrintLine(FileNum, Space(25 - Pos) & strHeader(10))
        End If
        PrintLine(FileNum)

        str = ""
        strLine = "Date/Time"
        str &= strLine.PadRight(20)
        strLine = ChannelAName & "(" & ReportPressureFormat & ")"
        str &= strLine.PadLeft(14)
        If chkIncludeSlope.Checked = True Then      'Add column for slope
            strLine = ReportPressureFormat
            ' Drops the last letter of the unit, so "KPAG" becomes "(KPA/sec)". The widths 20, 14
            ' and 11 must match the ones used for each data row below.
            strLine = strLine.Substring(0, strLine.Length - 1)
            strLine = "(" & strLine & "/sec)"
            str &= strLine.PadLeft(11)
        End If
        If NumChannels = 2 Then
            strLine = ChannelBName & "(" & ReportPressureFormat & ")"
            str &= strLine.PadLeft(14)
            If chkIncludeSlope.Checked = True Then      'Add column for slope
                strLine = ReportPressureFormat
                strLine = strLine.Substring(0, strLine.Length - 1)
                strLine = "(" & strLine & "/sec)"
                str &= strLine.PadLeft(11)
            End If
        End If
        strLine = "Comments"
        str &= Space(5) & strLine

        PrintLine(FileNum, str)


        strLine = CType(objStreamreader.ReadLine(), String)         'Pressure data follows the 15th line

        SampleCount = 0
        SampleAPressure = ""
        ' *** ASSIGNMENT IS UNTIL THE ENTIRE FILE IS READ, THE LOOP SHOULD
        ' *** EXIT WITH NO PROBLEMS

        Dim Pressures As String()

        While Not strLine Is Nothing        ' *** FILE FAILS IF THERE IS NO DATA FROM LINE 16 ONWARDS

            Pressures = strLine.Split(","c)

            str = ""
            ' *** echo the report rate back the the reporting file
            ' *** IT THINKS that each interval is now 1 second; reported
            ' *** the user choice

            If (SampleCount / (ReportSampleRate / 2)) = Int(SampleCount / (ReportSampleRate / 2)) Then

                str &= Pressures(0).PadRight(20)        ' Date/Time string
                ' *** WATCHING THE NEXT LINE, IT TAKES THE STRING VALUE OF SAMPLE
                ' *** A/B OUT OF THE ARRAY AND CONVERTS IT TO DOUBLE USING UTILIES

                ' *** THE CONVERTER FEEDS THE CONSTANTS + CHANNEL INFO TO GENERATE A NON SCIENTIFIC NOTATION

                PressureA = ConvertReading(Double.Parse(Pressures(1)), My.Settings.myReportPressureIndex, My.Settings.myReportAbsolute)
                ' PressureB changes only for dual files. Otherwise it keeps its last value, and
                ' SlopeB is computed but never printed.
                If (NumChannels = 2) Then PressureB = ConvertReading(Double.Parse(Pressures(2)), My.Settings.myReportPressureIndex, My.Settings.myReportAbsolute)

                SlopeCalc()

                ' The decimal index 0 to 2 doubles as the number of places to round to, matching
                ' the three entries of cboDecimalFormat.
                SampleAPressure = CStr(Math.Round(PressureA, CInt(My.Settings.myReportDecimalIndex)).ToString(ReportDecValueFormat))
                str &= SampleAPressure.PadLeft(14)
                If chkIncludeSlope.Checked = True Then
                    SampleAslope = CStr(SlopeA.ToString(ReportDecValueFormat))
                    str &= SampleAslope.PadLeft(11)
                End If
                If (NumChannels = 2) Then
                    SampleBPressure = CStr(Math.Round(PressureB, CInt(My.Settings.myReportDecimalIndex)).ToString(ReportDecValueFormat))
                    str &= SampleBPressure.PadLeft(14)
                    If chkIncludeSlope.Checked = True Then
                        SampleBslope = CStr(SlopeB.ToString(ReportDecValueFormat))
                        str &= SampleBslope.PadLeft(11)
                    End If
                End If

                ' Data fields are date, A, B, comment for dual files and date, A, comment for
                ' single ones. A line with fewer fields throws IndexOutOfRangeException.
                If (NumChannels = 2) Then
                    ' *** COMMENT FIELD
                    str &= Space(5) & Pressures(3)
                Else
                    str &= Space(5) & Pressures(2)
                End If

                PrintLine(FileNum, str)



            End If
            ' Counts every data line, written or not, so the sample-rate test works on lines read.
            SampleCount = SampleCount + 1
            ' *** NEXT LINE
            strLine = CType(objStreamreader.ReadLine(), String)

        End While

        Finally
            objStreamreader.Close()
            FileClose(FileNum)
        End Try

        ' *** OPEN NOTEPAD TO VIEW THE FINALIZED REPORTING FILE
        NotePadProcessId = Shell("NotePad.EXE """ & FileName & """", AppWinStyle.MaximizedFocus)
        AppActivate(NotePadProcessId)


    End Sub

    ''' <summary>
    ''' Slope is the change between two written rows, not two data lines, because this runs only for
    ''' rows that pass the sample-rate test. Pressures are rounded to 2 places before the
    ''' difference. On the first row (SampleCount 0) Last equals This, so both slopes are 0.
    ''' Example: 100.00 then 103.00 with a divisor of 10 gives 0.3. The Last values are fields, so
    ''' only the SampleCount 0 reset keeps a previous report's values out.
    ''' </summary>
    Public Sub SlopeCalc()

        '*************************************************************
        ' *** CALCULATES THE SLOPE OF EACH CHANNEL'S PRESSURE PER SECOND
        '*************************************************************

        ThisAPressure = Math.Round(PressureA, 2)
        ThisBPressure = Math.Round(PressureB, 2)
        If SampleCount = 0 Then
            LastAPressure = ThisAPressure
            LastBPressure = ThisBPressure
        End If
        SlopeA = Math.Round((ThisAPressure - LastAPressure) / iSampleRate, CInt(My.Settings.myReportDecimalIndex))
        SlopeB = Math.Round((ThisBPressure - LastBPressure) / iSampleRate, CInt(My.Settings.myReportDecimalIndex))
        LastAPressure = ThisAPressure
        LastBPressure = ThisBPressure
    End Sub

    Private Sub cboPressureFormat_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboPressureFormat.SelectedIndexChanged

        '*************************************************************
        ' User selects what kind of pressure format is necessary.  
        ' PSI can be used for KPA and BAR etc.
        '*************************************************************

        My.Settings.myReportPressureIndex = CUShort(cboPressureFormat.SelectedIndex)
        ReportPressureFormat = cboPressureFormat.SelectedItem.ToString

        SeriesA = ChannelAName & "(" & ReportPressureFormat & ")"    'Series name
        If ChannelBName <> "" Then
            SeriesB = ChannelBName & "(" & ReportPressureFormat & ")"
        Else
            SeriesB = ""
        End If

        SetAbsolutePressure()

    End Sub

    ''' <summary>
    ''' Bounds are CONST_ABSOLUTE plus or minus 10% in the stored unit; a stored value outside them
    ''' is replaced by CONST_ABSOLUTE. Indexes 0-1 (KPAG, KPAA) show the value as stored, 2-3 divide
    ''' by CONST_PSI and 4-5 by CONST_BAR.
    ''' </summary>
    Private Sub SetAbsolutePressure()

        '*************************************************************
        ' Sets Atmospheric Pressure in PSI, BAR,
        ' use parameters to first check that it is in range 
        ' then determine unit to display
        '*************************************************************

        Dim MaxBound As Decimal
        Dim MinBound As Decimal

        ' *** BOUNDS ACCEPTED FOR THE ATMOSPHERIC PRESSURE
        MinBound = CType(CONST_ABSOLUTE * 0.9, Decimal)
        MaxBound = CType(CONST_ABSOLUTE * 1.1, Decimal)

        If My.Settings.myReportAbsolute < MinBound Or My.Settings.myReportAbsolute > MaxBound Then
            My.Settings.myReportAbsolute = CType(CONST_ABSOLUTE, Decimal)
        End If
        AtmPress = Convert.ToDouble(My.Settings.myReportAbsolute)
        nudAbsolute.DecimalPlaces = 2
        If My.Settings.myReportPressureIndex > 3 Then ' BAR
            AtmPress = AtmPress / CONST_BAR
            MinBound = CType(Convert.ToDouble(MinBound) / CONST_BAR, Decimal)
            MaxBound = CType(Convert.ToDouble(MaxBound) / CONST_BAR, Decimal)
            nudAbsolute.DecimalPlaces = 4
        ElseIf My.Settings.myReportPressureIndex > 1 Then 'PSI
            AtmPress = AtmPress / CONST_PSI
            MinBound = CType(Convert.ToDouble(MinBound) / CONST_PSI, Decimal)
            MaxBound = CType(Convert.ToDouble(MaxBound) / CONST_PSI, Decimal)
        End If
        ' Changing Minimum or Maximum can clamp Value and raise nudAbsolute_ValueChanged with an
        ' in-between number. The Value assignment that follows sets myReportAbsolute back in line
        ' with AtmPress.
        nudAbsolute.Minimum = MinBound
        nudAbsolute.Maximum = MaxBound
        nudAbsolute.Value = CType(AtmPress, Decimal)

    End Sub

    Private Sub cboDecimalFormat_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboDecimalFormat.SelectedIndexChanged

        '*************************************************************
        ' Set decimal format to 0, 1 or 2 decimal places
        ' Set the current form value - ReportDecValueFormat, not the
        ' global Settings setting
        '*************************************************************

        My.Settings.myReportDecimalIndex = CUShort(cboDecimalFormat.SelectedIndex)
        ReportDecValueFormat = cboDecimalFormat.SelectedItem.ToString

    End Sub

    ''' <summary>
    ''' Stores the reference back in the unit of indexes 0-1: entered as is for those, multiplied by
    ''' CONST_PSI or CONST_BAR otherwise. This is the inverse of the division in
    ''' SetAbsolutePressure.
    ''' </summary>
    Private Sub nudAbsolute_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles nudAbsolute.ValueChanged

        '*************************************************************
        ' Set absolute pressure, AtmPress is in whatever PressureIndex is set
        ' convert between PSI and BAR here by comparing My.Settings.PressureIndex
        ' update absolute pressure in KPAG
        '*************************************************************

        My.Settings.myReportAbsolute = nudAbsolute.Value
        If My.Settings.myReportPressureIndex > 3 Then
            ' BAR--- stored absolute in kpag
            My.Settings.myReportAbsolute = CDec(Convert.ToDouble(nudAbsolute.Value) * CONST_BAR)
        ElseIf My.Settings.myReportPressureIndex > 1 Then
            ' PSI--- stored absolute in kpag
            My.Settings.myReportAbsolute = CDec(Convert.ToDouble(nudAbsolute.Value) * CONST_PSI)
        End If

    End Sub

End Class
