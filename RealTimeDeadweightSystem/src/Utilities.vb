' Talks to a radio modem on MainForm.MasterPort, both in framed API mode and in its text command
' mode, and also loads constants and modem profiles from files. Create_API_Packet builds outgoing
' frames into the shared API_TX_Packet. SendCommand or TX_RX_API_Packet sends them. Replies come
' back either as hex strings in the shared API_RX_Packet (through RX_API_Packet) or as one ByRef
' hex string (through GetResponse and GetCmdResponse). AddressString, CmdString, API_TX_Packet and
' API_RX_Packet are shared globals that each command routine resets with ReDim and rebuilds, so
' command calls must not overlap. The rest of the module parses sample frames into readings,
' converts units, times two remote modems and writes a session log.
Imports System.Management
Imports System.IO
Imports System.Text
Imports System.Threading

Module Utilities
    Dim myTimerFired As Boolean = False
    ''' <summary>
    ''' Milliseconds to pause before each +++ attempt in EnterCommandMode and before the version
    ''' query in GetFirmwareVersion.
    ''' </summary>
    Dim NodeDeviceSleepFor As Integer = 20
    Dim FoundNodeDevice As Boolean = False

    ''' <summary>
    ''' Enumerates WMI instances of the class named by CONST_MGTCLASS. It keeps those whose
    ''' CONST_MGTOBJECT property, upper-cased, contains CONST_PNPDEVICEID, copies their properties
    ''' into the shared MyPorts array and stores the count in NumSPFound. SetConstantValues sets
    ''' these three names, so LoadConstantsFromFile has to run first for file values to apply. When
    ''' nothing matches, NumSPFound becomes 0 but MyPorts keeps whatever it held before.
    ''' </summary>
    Sub GetSerialPorts()
        Dim TotalPorts As Integer
        Dim MyPortsQuery As ManagementClass
        Dim MyPortsQuery_Object As ManagementObject
        Dim MyS As String = ""

        TotalPorts = 0
        MyPortsQuery = New ManagementClass(CONST_MGTCLASS)

        For Each MyPortsQuery_Object In MyPortsQuery.GetInstances()
            'Make sure it is a Serial PNP device.
            MyS = UCase(MyPortsQuery_Object(CONST_MGTOBJECT))
            If InStr(MyS, CONST_PNPDEVICEID) > 0 Then
                ReDim Preserve MyPorts(TotalPorts)  ' makes room for the new serial port found.
                MyPorts(TotalPorts).Caption = MyPortsQuery_Object("Caption")
                MyPorts(TotalPorts).ClassGuid = MyPortsQuery_Object("ClassGuid")
                MyPorts(TotalPorts).ConfigManagerErrorCode = MyPortsQuery_Object("ConfigManagerErrorCode")
                MyPorts(TotalPorts).ConfigManagerUserConfig = MyPortsQuery_Object("ConfigManagerUserConfig")
                MyPorts(TotalPorts).CreationClassName = MyPortsQuery_Object("CreationClassName")
                MyPorts(TotalPorts).Description = MyPortsQuery_Object("Description")
                MyPorts(TotalPorts).DeviceID = MyPortsQuery_Object("DeviceID")
                MyPorts(TotalPorts).ErrorCleared = MyPortsQuery_Object("ErrorCleared")
                MyPorts(TotalPorts).ErrorDescription = MyPortsQuery_Object("ErrorDescription")
                MyPorts(TotalPorts).InstallDate = MyPortsQuery_Object("InstallDate")
                MyPorts(TotalPorts).LastErrorCode = MyPortsQuery_Object("LastErrorCode")
                MyPorts(TotalPorts).Manufacturer = MyPortsQuery_Object("Manufacturer")
                MyPorts(TotalPorts).Name = MyPortsQuery_Object("Name")
                MyPorts(TotalPorts).PNPDeviceID = MyPortsQuery_Object("PNPDeviceID")
                MyPorts(TotalPorts).PowerManagementSupported = MyPortsQuery_Object("PowerManagementSupported")
                MyPorts(TotalPorts).Service = MyPortsQuery_Object("Service")
                MyPorts(TotalPorts).Status = MyPortsQuery_Object("Status")
                MyPorts(TotalPorts).StatusInfo = MyPortsQuery_Object("StatusInfo")
                MyPorts(TotalPorts).SystemCreationClassName = MyPortsQuery_Object("SystemCreationClassName")
                MyPorts(TotalPorts).SystemName = MyPortsQuery_Object("SystemName")

                TotalPorts = TotalPorts + 1
            End If
        Next

        NumSPFound = TotalPorts
    End Sub

    ''' <summary>
    ''' Reads name/value lines from Constants.Dat in ProgramDir and hands each pair to
    ''' SetConstantValues. Only non-empty lines whose first character is '{' are used, and all other
    ''' lines are skipped. If the file cannot be opened, the method returns quietly and every
    ''' constant keeps its current value. Example: the line {const_low_time},1.5 becomes the name
    ''' CONST_LOW_TIME and the value 1.5.
    ''' </summary>
    Sub LoadConstantsFromFile()
        Dim ConstantsFileName As String
        Dim LoadedLine As String
        Dim LoadString() As String

        ConstantsFileName = "\Constants.Dat"
        LoadedLine = ""
        ' FreeFile gives the next unused file number, which is kept in the shared FileNumber that
        ' the profile loaders also reuse.
        FileNumber = FreeFile()
        LoadedLine = ProgramDir & ConstantsFileName
        Try
            FileOpen(FileNumber, LoadedLine, OpenMode.Input)
        Catch ex As System.Exception
            Exit Sub
        End Try

        Do While Not EOF(FileNumber)
            LoadedLine = LineInput(FileNumber)
            If LoadedLine <> "" Then
                If LoadedLine.Substring(0, 1) = "{" Then
                    ' The name is field 0, with both braces removed and upper-cased. The value is
                    ' field 1. Anything after a second comma is ignored.
                    LoadString = LoadedLine.Split(",")
                    LoadString(0) = LoadString(0).Replace("{", "")
                    LoadString(0) = LoadString(0).Replace("}", "")
                    LoadString(0) = LoadString(0).ToUpper()
                    SetConstantValues(LoadString(0), LoadString(1))
                End If
            End If
        Loop

    End Sub

    ''' <summary>
    ''' Assigns one loaded value to the global of the same name. The parameters are untyped, so the
    ''' name is matched as text. Int16 targets are parsed in base 10 and Double targets with the
    ''' current culture. String targets receive the text after the first comma exactly, spaces
    ''' included. Unknown names fall through with no effect. A value that does not parse throws, and
    ''' LoadConstantsFromFile does not catch it.
    ''' </summary>
    Sub SetConstantValues(ConstantName, ConstantValue)
        Select Case ConstantName
            Case "CONST_MODEM_FIRMWARE"
                CONST_MODEM_FIRMWARE = ConstantValue
            Case "CONST_PROCESSOR_VERSION_1"
                CONST_PROCESSOR_VERSION_1 = ConstantValue
            Case "CONST_BYTES_PER_READING"
                CONST_BYTES_PER_READING = Convert.ToInt16(ConstantValue, 10)
            Case "CONST_WAIT_FOR_CMDWINDOW"
                CONST_WAIT_FOR_CMDWINDOW = Convert.ToDouble(ConstantValue)
            Case "CONST_WAIT_FOR_SAMPLE"
                CONST_WAIT_FOR_SAMPLE = Convert.ToInt16(ConstantValue, 10)
            Case "CONST_SAMPLE_WINDOW_MAX"
                CONST_SAMPLE_WINDOW_MAX = Convert.ToInt16(ConstantValue, 10)
            Case "CONST_ZOOM_WINDOW_MAX"
                CONST_ZOOM_WINDOW_MAX = Convert.ToInt16(ConstantValue, 10)
            Case "CONST_MIN_PANID"
                CONST_MIN_PANID = ConstantValue
            Case "CONST_MAX_PANID"
                CONST_MAX_PANID = ConstantValue
            Case "CONST_LOW_TIME"
                CONST_LOW_TIME = Convert.ToDouble(ConstantValue)
            Case "CONST_HI_TIME"
                CONST_HI_TIME = Convert.ToDouble(ConstantValue)
            Case "CONST_GAP_INCREASE"
                CONST_GAP_INCREASE = Convert.ToDouble(ConstantValue)
            Case "CONST_SAME_LOW_TIME"
                CONST_SAME_LOW_TIME = Convert.ToDouble(ConstantValue)
            Case "CONST_SAME_HI_TIME"
                CONST_SAME_HI_TIME = Convert.ToDouble(ConstantValue)
            Case "CONST_SAME_GAP_INCREASE"
                CONST_SAME_GAP_INCREASE = Convert.ToDouble(ConstantValue)
            Case "CONST_PSI"
                CONST_PSI = Convert.ToDouble(ConstantValue)
            Case "CONST_KPA"
                CONST_KPA = Convert.ToDouble(ConstantValue)
            Case "CONST_ABSOLUTE"
                CONST_ABSOLUTE = Convert.ToDouble(ConstantValue)
            Case "CONST_GAUGE"
                CONST_GAUGE = Convert.ToDouble(ConstantValue)
            Case "CONST_BAR"
                CONST_BAR = Convert.ToDouble(ConstantValue)
            Case "CONST_MGTCLASS"
                CONST_MGTCLASS = ConstantValue
            Case "CONST_MGTOBJECT"
                CONST_MGTOBJECT = ConstantValue
            Case "CONST_PNPDEVICEID"
                CONST_PNPDEVICEID = ConstantValue
        End Select
    End Sub

    ''' <summary>
    ''' Sends the start-sampling command to one remote modem and waits for its data stream to begin.
    ''' Each pass flushes input, sends the frame through TX_RX_API_Packet expecting two valid reply
    ''' frames, then waits up to 2.5 seconds for any further byte. It returns False only when the
    ''' command gets no valid reply. While the modem acknowledges but sends nothing in that window,
    ''' the whole pass repeats with no limit.
    ''' </summary>
    Public Function SendStartSamplingCmd(ByVal Modem_64Bit_Address As String) As Boolean
        While True
            Dim TotalBytes As Integer
            Dim TimeOutPeriod As Double
            Dim WeTimedOut As Boolean = False
            ' Input left from earlier traffic is dropped so that the byte check after the exchange
            ' sees only new data.
            MainForm.MasterPort.DiscardInBuffer()
            AddressString = Modem_64Bit_Address
            ReDim API_TX_Packet(115)      'message length plus 8 header bytes
            ReDim API_RX_Packet(0)
            CmdString = "00000000010075"
            Create_API_Packet(CmdString, 0, 1, AddressString)
            If Not TX_RX_API_Packet(2) Then Return False

            TimeOutPeriod = DateAndTime.Timer + 2.5
            TotalBytes = 0
            Do While TotalBytes = 0
                TotalBytes = MainForm.MasterPort.BytesToRead
                If DateAndTime.Timer >= TimeOutPeriod Then
                    WeTimedOut = True
                    Exit Do
                End If
            Loop
            ' Only a timed-out wait repeats the loop, and the repeat redoes everything from the
            ' flush onward.
            If WeTimedOut = False Then Exit While
        End While
        Return True
    End Function

    ''' <summary>
    ''' Stops a remote modem's sampling by repeating the pause command until its frames stop
    ''' arriving. Each round first listens for 2.1 seconds. If no frame containing the modem's
    ''' address is seen, sampling counts as stopped and True is returned, with the elapsed time left
    ''' in DebugTotalTime. Otherwise the round sleeps, sends the pause frame once and waits a
    ''' second. After ten sends without a quiet listen, or after a failed send, it shows an error
    ''' and returns False.
    ''' </summary>
    Public Function SendPauseSamplingCmd(ByVal Modem_64Bit_Address As String) As Boolean
        Dim API_Identifier As Byte
        Dim ReturnedBoolValue As Boolean = True
        Dim TimeOutPeriod As Double
        Dim FrameID As Byte
        Dim SampleTime As Double
        Dim TX_Packet
        Dim OKtoSend As Boolean
        Dim SleepTimer As UInt32
        Dim SuccessCounter As Integer = 0
        Dim NumTries As Integer = 25

        FrameID = 3
        API_Identifier = 0
        OKtoSend = True
        SleepTimer = 2500
        TimeOutPeriod = 0
        SampleTime = 0

        AddressString = Modem_64Bit_Address
        ReDim API_TX_Packet(115)      'message length plus 8 header bytes
        ReDim API_RX_Packet(0)
        CmdString = "00000000010070"
        Create_API_Packet(CmdString, 0, FrameID, AddressString)
        TX_Packet = API_TX_Packet
        DebugStartTime = DateAndTime.Timer

        'NOTE: as long as the remote keeps sending packets it is still sampling,
        'so keep sending the Pause Sampling command.
        While SuccessCounter < 10

            OKtoSend = True

            'Empty the port buffer
            Do While MainForm.MasterPort.BytesToRead > 0
                ' DiscardInBuffer can run while bytes are still arriving, so the flush repeats
                ' until the count reads zero.
                MainForm.MasterPort.DiscardInBuffer()
            Loop

            TimeOutPeriod = DateAndTime.Timer + 2.1

            Do While DateAndTime.Timer < TimeOutPeriod
                Application.DoEvents()

                'If we can see bytes in the serial port,
                'the remote modem may still be sending packets
                If MainForm.MasterPort.BytesToRead > 0 Then

                    'Get the very latest response
                    Dim ResponseString As String
                    Dim ApiID As Byte = 0
                    Dim ResponseFrameID As Byte = 0
                    ResponseString = ""
                    ' GetResponse waits up to 1000 ms for one frame and returns it as upper-case
                    ' hex. The address must therefore also be upper-case hex for InStr, which uses
                    ' binary comparison by default, to find it.
                    GetResponse(ResponseString, ApiID, ResponseFrameID, 1000)

                    'Can we see the serial number of this modem being polled in the latest response?
                    If InStr(ResponseString, AddressString) > 0 Then
                        OKtoSend = False
                        SampleTime = DateAndTime.Timer
                        Exit Do
                    End If

                End If

            Loop

            'No packet from this modem, so the remote has already stopped sampling.
            If OKtoSend = True Then
                DebugEndTime = DateAndTime.Timer
                DebugTotalTime = DebugEndTime - DebugStartTime
                Return True
            End If

            Debug.WriteLine("    ** Sleep in Send PAUSE Command")
            ' A round lasts at most about 5.1 seconds: up to 2.1 seconds listening, 1.97 seconds
            ' sleeping and 1 second waiting after the send.
            System.Threading.Thread.Sleep(1970)

            ReturnedBoolValue = SendCommand(API_TX_Packet)           'Pause sampling from Master

            If ReturnedBoolValue = False Then
                OKtoSend = False
                Exit While
            End If

            'Wait for one second
            TimeOutPeriod = DateAndTime.Timer + 1
            ' Pumps window messages so the form stays responsive during the busy wait.
            Do While DateAndTime.Timer < TimeOutPeriod
                Application.DoEvents()
            Loop

            SuccessCounter = SuccessCounter + 1
            If SuccessCounter = 10 Then
                OKtoSend = False
                Exit While
            End If

        End While

        If OKtoSend = False Then
            MessageBox.Show("Error sending pause sampling command.", "Error", _
                       MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
        MainForm.MasterPort.DiscardInBuffer()
        Return OKtoSend

    End Function

    ''' <summary>
    ''' Variant of SendPauseSamplingCmd that treats any byte at all as a sign of sampling, rather
    ''' than a frame carrying the modem's address, and uses frame ID 1. It first waits 2.5 seconds
    ''' and returns True if nothing arrived. Otherwise, up to ten times, it writes the pause frame,
    ''' waits one second, flushes, and waits 2.1 more seconds. It succeeds as soon as a window ends
    ''' with an empty buffer.
    ''' </summary>
    Public Function OLD_SendPauseSamplingCmd(ByVal Modem_64Bit_Address As String) As Boolean
        Dim TimeOutPeriod As Double
        Dim TX_Packet
        Dim OKtoSend As Boolean = False
        Dim Z As Double
        Dim SuccessCounter As Integer = 0
        Dim NumTries As Integer = 25

        AddressString = Modem_64Bit_Address
        ReDim API_TX_Packet(115)  'message length plus 8 header bytes
        ReDim API_RX_Packet(0)
        CmdString = "00000000010070"
        Create_API_Packet(CmdString, 0, 1, AddressString)
        TX_Packet = API_TX_Packet
        Z = 0
        TimeOutPeriod = DateAndTime.Timer + 2.5
        While (MainForm.MasterPort.BytesToRead > 0)
            MainForm.MasterPort.DiscardInBuffer()
        End While

        DebugStartTime = DateAndTime.Timer
        While (DateAndTime.Timer < TimeOutPeriod)
            Application.DoEvents()
        End While

        'If we can see bytes in the serial port, then the remote
        'modem is still sending packets even though STOPPED command
        'is sent.  Else if no data at port it is perhaps that the remote
        'modem already stopped sending the packets.
        If (MainForm.MasterPort.BytesToRead = 0) Then
            OKtoSend = True
            Return OKtoSend
        End If

        While (SuccessCounter < 10)
            MainForm.MasterPort.DiscardInBuffer()
            ' Written straight to the port rather than through SendCommand; the flush on the line
            ' above plays the same role.
            MainForm.MasterPort.Write(TX_Packet, 0, TX_Packet.Length)            'Pause sampling from Master
            SuccessCounter += 1

            Z = DateAndTime.Timer
            TimeOutPeriod = Z + 1
            While (DateAndTime.Timer < TimeOutPeriod)
                Application.DoEvents()
            End While
            While (MainForm.MasterPort.BytesToRead > 0)
                MainForm.MasterPort.DiscardInBuffer()
            End While

            'Check for existence of PAUSE Response.
            Z = DateAndTime.Timer
            TimeOutPeriod = Z + 2.1
            While (DateAndTime.Timer < TimeOutPeriod)
                Application.DoEvents()
            End While

            If (MainForm.MasterPort.BytesToRead = 0) Then
                OKtoSend = True
                DebugEndTime = DateAndTime.Timer
                DebugTotalTime = DebugEndTime - DebugStartTime
                Exit While
            End If

        End While

        If (OKtoSend = False) Then
            MessageBox.Show("Error sending pause sampling command.", "Error", _
                       MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
        MainForm.MasterPort.DiscardInBuffer()
        Return OKtoSend
    End Function

    ''' <summary>
    ''' Elapsed handler for a System.Timers.Timer. It only sets myTimerFired to True and never
    ''' clears it.
    ''' </summary>
    Sub myTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        myTimerFired = True
    End Sub

    ''' <summary>
    ''' Converts a hex string two characters at a time into bytes, so "7E0A" gives {&amp;H7E,
    ''' &amp;H0A}. Any exception, such as Substring running past an odd final character, stops the
    ''' conversion and returns the bytes gathered so far, so "7E0" gives just {&amp;H7E}. Val
    ''' returns 0 for text that is not hex, so such a pair becomes a 0 byte rather than an error.
    ''' </summary>
    Function HexToBytes(ByVal Hex As String) As Byte()
        Dim result As New ArrayList

        Try
            For i As Integer = 0 To Hex.Length - 1 Step 2
                Dim byteHex As String = Hex.ToLower().Substring(i, 2)
                Dim b As Byte = CByte(Val("&h" & byteHex))
                result.Add(b)
            Next
        Catch
        End Try
        Return DirectCast(result.ToArray(GetType(Byte)), Byte())
    End Function

    ''' <summary>
    ''' Formats each byte as two upper-case hex digits with no separators, so {&amp;H7E, &amp;H0A}
    ''' gives "7E0A" and an empty array gives an empty string. Every received frame is stored and
    ''' compared in this form.
    ''' </summary>
    Function BytesToHex(ByVal arr() As Byte) As String
        Dim sb As New System.Text.StringBuilder()
        sb.Capacity = 25
        For Each b As Byte In arr
            sb.AppendFormat("{0:X2}", b)
        Next
        Return sb.ToString()
    End Function

    '//**************************************************************
    '//  Send a packet out of the master port
    '//**************************************************************
    Public Function SendCommand(ByVal Packet() As Byte) As Boolean

        ' Pending input is dropped before writing so that the next read sees only replies to this
        ' packet. A write exception is not caught here and reaches the caller.
        While (MainForm.MasterPort.BytesToRead > 0)
            MainForm.MasterPort.DiscardInBuffer()
        End While
        MainForm.MasterPort.Write(Packet, 0, Packet.Length)

        Return True
    End Function

    ''' <summary>
    ''' Adjusts the timing of the two remote modems in MyDevices until consecutive readings arrive a
    ''' suitable gap apart. Each pass timestamps two readings with ModemTime and takes the gap
    ''' between them. A gap below the low limit triggers PushModemTime(1), and a gap above the high
    ''' limit triggers PushModemTime(0); each happens only on even passes and is followed by a 500
    ''' ms sleep. A gap inside the limits ends the method. It gives up after 21 passes (J from 0 to
    ''' 20).
    ''' </summary>
    Sub SetModemTiming(ByVal rtEnable As Boolean)
        Dim SlowTimeNow As Double = 0
        Dim SlowTimeBefore As Double = 0
        Dim DeltaTime As Double = 0
        Dim ModemSamples As Integer
        Dim TempBooleanRealTimeMode As Boolean
        Dim LowTimeLimit As Double
        Dim HiTimeLimit As Double
        Dim GapIncreaseValue As Double
        Dim J As Integer = 0
        Dim CycleCount As Double
        Dim CycleTimeout As Double

        LowTimeLimit = LowTime
        HiTimeLimit = HiTime
        GapIncreaseValue = GapIncrease
        TempBooleanRealTimeMode = rtEnable
        ModemSamples = 0
        CycleTimeout = 0
        CycleCount = 0
        ' rtEnable is a ByVal parameter here, so clearing it and restoring it at NowTimed changes
        ' only this local copy.
        rtEnable = False

        If (SamePanID = True) Then
            LowTimeLimit = SameLowTime
            HiTimeLimit = SameHiTime
            GapIncreaseValue = SameGapIncrease
        End If

Timing:
        MainForm.MasterPort.DiscardInBuffer()
        SlowTimeNow = ModemTime()
        ' On every fifth pass (J = 0, 5, 10, 15, 20), modem 0 is pushed between the two
        ' timestamps, and CycleCount records how long that push took.
        If ((J / 5) = Int(J / 5)) Then
            CycleTimeout = DateAndTime.Timer
            PushModemTime(0)
            CycleCount = DateAndTime.Timer - CycleTimeout
        End If
        SlowTimeBefore = ModemTime()
        DeltaTime = SlowTimeBefore - SlowTimeNow
        ' A gap above 2 seconds is shown and compared with 2 subtracted, so 2.7 s counts as 0.7 s.
        ' A gap of 2 s or less is used as it is.
        If (DeltaTime > 2) Then
            DeltaTime = DeltaTime - 2
        End If
        MainForm.dpBSlope.Value = DeltaTime

        MainForm.dpBSlope.Update()

        ' Without a shared PAN ID, the limits are re-read from LowTime and HiTime on every pass.
        If (SamePanID = False) Then
            LowTimeLimit = LowTime
            HiTimeLimit = HiTime
        End If

        ' Worked case with limits 0.5 and 1.0: a gap of 0.3 pushes modem 1 on even passes, 1.4
        ' pushes modem 0, and 0.8 jumps to NowTimed. On odd passes, a gap outside the limits only
        ' advances J.
        If (DeltaTime < LowTimeLimit) Then
            If ((J / 2) = Int(J / 2)) Then
                PushModemTime(1)
                System.Threading.Thread.Sleep(500)
            End If
        Else
            If (DeltaTime > HiTimeLimit) Then
                If ((J / 2) = Int(J / 2)) Then
                    PushModemTime(0)
                    System.Threading.Thread.Sleep(500)
                End If
            Else
                GoTo NowTimed
            End If
        End If

        J = J + 1
        MainForm.dpASlope.Value = J
        MainForm.dpASlope.Update()

        If (J <= 20) Then GoTo Timing
NowTimed:
        rtEnable = TempBooleanRealTimeMode
    End Sub

    ''' <summary>
    ''' Blocks with no timeout until CONST_BYTES_PER_READING bytes are buffered. It then reads and
    ''' discards exactly that many and returns the arrival time in DateAndTime.Timer seconds since
    ''' midnight. Only the timing is used by SetModemTiming, not the bytes.
    ''' </summary>
    Function ModemTime() As Double

        Do While (MainForm.MasterPort.BytesToRead < CONST_BYTES_PER_READING)
        Loop

        Dim tempRX_Packet(CONST_BYTES_PER_READING) As Byte
        MainForm.MasterPort.Read(tempRX_Packet, 0, CONST_BYTES_PER_READING)
        ModemTime = DateAndTime.Timer
    End Function

    ''' <summary>
    ''' Sends the command string to MyDevices(ThisOne) in ten rounds. Each round flushes input,
    ''' writes the same frame five times 50 ms apart, blocks until at least three bytes arrive, then
    ''' reads whole frames out of the buffer. A round ends when the buffer is empty or when a
    ''' 13-byte frame body ends in 119. All ten rounds always run.
    ''' </summary>
    Sub PushModemTime(ByVal ThisOne As Integer)
        Dim trimmedString As String = ""
        Dim Retry As Integer = 0
        Dim Counter As Integer
        Dim Tries As Integer = 0
        Dim tempRX2_Packet() As Byte
        Dim TX_Packet

        Counter = 0
        CmdString = "00000000010077"
        AddressString = MyDevices(ThisOne).Address
        ReDim API_TX_Packet(115)  'message length plus 8 header bytes
        ReDim API_RX_Packet(0)
        Create_API_Packet(CmdString, 0, 1, AddressString)
        TX_Packet = API_TX_Packet

        For Retry = 0 To 9
            MainForm.MasterPort.DiscardInBuffer()
            Tries = 1
            Do
                MainForm.MasterPort.Write(TX_Packet, 0, TX_Packet.length)
                System.Threading.Thread.Sleep(50)
                Tries = Tries + 1
            Loop Until Tries > 5

            ' This wait has no timeout, so a modem that never answers keeps the loop spinning.
            Do While (MainForm.MasterPort.BytesToRead < 3)
            Loop
            ' The labels form an inner loop: StillGoing jumps back to GetStillGoing while bytes
            ' remain, and Continue For leaves that loop for the next round.
            GoTo StillGoing

GetStillGoing:
            Do While (MainForm.MasterPort.BytesToRead < 3)
            Loop
            ReDim tempRX2_Packet(2)
            MainForm.MasterPort.Read(tempRX2_Packet, 0, 3)    'Start Packet Of Three Bytes
            ' Counter is the frame length taken from the two length bytes, plus one for the
            ' checksum. A header of 7E 00 0C therefore gives 13 bytes to read.
            Counter = (tempRX2_Packet(1) * 256) + tempRX2_Packet(2) + 1                                'Data Length + 1
            ReDim tempRX2_Packet(Counter - 1)                                                           'Data Length
            MainForm.MasterPort.Read(tempRX2_Packet, 0, Counter)                                        'Get The Data
            trimmedString = BytesToHex(tempRX2_Packet)
            If (Counter = 13) Then
                If (tempRX2_Packet(Counter - 1) = 119) Then             'TX Status
                    Continue For
                End If
            End If
StillGoing:
            If (MainForm.MasterPort.BytesToRead > 0) Then
                GoTo GetStillGoing
            End If

        Next

    End Sub

    ''' <summary>
    ''' Decodes one sample frame into the modem address, a reading, a second value returned through
    ''' Temperature, and the signal level. Bytes 4 to 11 are the source address, byte 12 is the
    ''' signal byte, and bytes 14 to 22 hold the reading as text. Bytes 23 to 32 may hold the second
    ''' value as text, and one flag byte follows the text fields. The flag byte and the sender's
    ''' version decide whether the reading is scaled by myPSI and whether myAbsolute is subtracted.
    ''' </summary>
    Sub ParseReading( _
                    ByVal bytes As Array, _
                    ByRef ModemID As String, _
                    ByRef Reading As Double, _
                    ByRef Temperature As Double, _
                    ByRef dBm As Integer)

        Dim AbsolutePressureOK As Boolean

        Dim Flags As Byte
        Dim tempushort As UShort

        Dim restxt As String = ""
        Dim counter As Integer = 0
        Dim TempST As UShort

        Dim BPressureOK As Boolean
        Dim BArray(7) As Byte
        Dim ModemSTM As Double
        Dim BTVal As Double
        Dim ParseBPressure As Boolean

        ParseBPressure = False
        Flags = 0

        'Parse the Modem Value
        tempushort = 23
        ' The length bytes decide the layout. A length above 21 means the second text field is
        ' present, and the flag byte then moves from index 23 to 33.
        If ((bytes(1) * 255) + bytes(2) > 21) Then
            ParseBPressure = True
            tempushort = 33
        End If

        For counter = 0 To 7
            BArray(counter) = bytes(counter + 4)
        Next

        ModemID = BytesToHex(BArray)

        ' Version_1 is taken from whichever of the two known devices sent the frame. A frame from
        ' any other address leaves Version_1 as it was.
        If (ModemID = MyDevices(0).Address) Then
            Version_1 = MyDevices(0).Version
        ElseIf (ModemID = MyDevices(1).Address) Then
            Version_1 = MyDevices(1).Version
        End If

        ' The signal byte arrives positive and is returned negated, so 40 gives -40.
        dBm = bytes(12)

        If dBm > 0 Then
            dBm = dBm * -1
        End If

        For counter = 14 To 22
            restxt = restxt & Chr(bytes(counter))
        Next
        ' Val ignores blanks and stops at the first character that cannot be part of a number. A
        ' field of "226.3827 " therefore yields 226.3827, and text with no leading number gives 0.
        Reading = Val(restxt)     'return a number like 226.3827


        ' Starting from "0" makes the second value 0 when its field is absent. When the field is
        ' present, Val ignores the blanks, so "0" & "  21.50" gives 21.5.
        restxt = "0"
        If ParseBPressure = True Then
            For counter = 23 To 32
                restxt = restxt & Chr(bytes(counter))
            Next
        End If

        Temperature = Val(restxt)

        Flags = 0

        Flags = bytes(tempushort)

        TempST = 0

        ModemSTM = 1
        BTVal = 0

        BPressureOK = True
        AbsolutePressureOK = True

        ' The flag tests depend on Version_1. For version 1, BPressureOK holds for flag 0 or 1 and
        ' AbsolutePressureOK for 0 or 16. Otherwise, BPressureOK holds for 0 or 16 and
        ' AbsolutePressureOK for 16 or 17. Example for the non-version-1 case: flag 0 passes only
        ' the first test, so myAbsolute is subtracted. Flag 17 passes only the second, so the
        ' reading is multiplied by myPSI and kept. Flag 2 fails both, so the reading is multiplied
        ' and then reduced.
        If (Version_1 = True) Then
            BPressureOK = ((Flags = 0) Or (Flags = 1))
            AbsolutePressureOK = ((Flags = 0) Or (Flags = 16))
        Else
            BPressureOK = ((Flags = 0) Or (Flags = 16))
            AbsolutePressureOK = ((Flags = 16) Or (Flags = 17))
        End If

        If BPressureOK = True Then
            'PRESSURE
            If AbsolutePressureOK = False Then
                'REMOVE THE ABSOLUTE AMOUNT
                Reading -= Convert.ToDouble(My.Settings.myAbsolute)
            End If
        Else

            'HOLDING PRESSURE IN PSI, OR IN ABS
            Reading *= My.Settings.myPSI              'CONVERT PRESSURE TO PSI...
            If AbsolutePressureOK = False Then 'PRES SHOWS IN PSI
                'REMOVE ABSOLUTE
                Reading -= Convert.ToDouble(My.Settings.myAbsolute)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Converts a value into the unit chosen by cTo. Code 0 returns it unchanged. Codes 1, 3 and 5
    ''' first add Absolute; codes 4 and 5 then divide by myBAR; codes 2 and 3 divide by myPSI.
    ''' Example: cTo 3 gives (pTC + Absolute) / myPSI. Dividing by myPSI undoes the multiplication
    ''' ParseReading applies when BPressureOK is false. Any other code returns pTC unchanged.
    ''' </summary>
    Function ConvertReading(ByVal pTC As Double, ByVal cTo As UInt16, ByVal Absolute As Decimal) As Double
        If (cTo = 0) Then
            Return pTC
        End If
        If (cTo = 1 Or cTo = 3 Or cTo = 5) Then
            'ADD THE ABSOLUTE AMOUNT
            pTC = pTC + Convert.ToDouble(Absolute)
        End If
        If (cTo = 4 Or cTo = 5) Then
            'BAR
            pTC = pTC / My.Settings.myBAR
        End If
        If (cTo = 2 Or cTo = 3) Then
            'PSI
            pTC = pTC / My.Settings.myPSI
        End If
        Return pTC
    End Function

    ''' <summary>
    ''' Reads the local modem's version text in command mode. It enters command mode, writes the
    ''' query ending in a carriage return, blocks until at least five bytes arrive, and returns the
    ''' characters before the first carriage return. It updates the ComSetup label and the MainForm
    ''' status panel before starting and leaves command mode before returning.
    ''' </summary>
    Function GetFirmwareVersion() As String
        Dim ResponseChar As Byte
        Dim tempRX_Packet() As Byte
        Dim tempString As String = ""
        Dim tempString2 As String
        Dim counter As Integer = 0

        ComSetup.lblMessage.Text = "Checking current firmware version, please wait..."
        ComSetup.lblMessage.Update()
        MainForm.paStatus.Value = ComSetup.lblMessage.Text
        MainForm.paStatus.Update()

        EnterCommandMode()
        System.Threading.Thread.Sleep(NodeDeviceSleepFor)
        tempString = "AT"
        tempString = tempString & "VR" & Chr(13)
        MainForm.MasterPort.Write(tempString, 0, tempString.Length)
        Do While (MainForm.MasterPort.BytesToRead < 5)
        Loop

        ' The reply is taken from whatever is buffered at this moment, and the scan below runs up
        ' to the first carriage return in it.
        ReDim tempRX_Packet(MainForm.MasterPort.BytesToRead - 1)
        MainForm.MasterPort.Read(tempRX_Packet, 0, MainForm.MasterPort.BytesToRead)    'Get The Data

        tempString2 = ""
        counter = 0
        While (ResponseChar <> 13)
            ResponseChar = tempRX_Packet(counter)
            If ResponseChar <> 13 Then
                tempString2 = tempString2 + Chr(ResponseChar)
            End If
            counter += 1
        End While

        'Result Should be Like AT13 , We Need To Look For A [CR]
        ExitCommandMode()
        Return tempString2
    End Function

    ''' <summary>
    ''' Switches the local modem into command mode by sending +++ and waiting up to one second for a
    ''' reply. Any reply byte counts as success, and the reply is discarded. With no reply, it sends
    ''' the leave-command-mode string and tries again with no limit, pausing NodeDeviceSleepFor ms
    ''' before each attempt.
    ''' </summary>
    Sub EnterCommandMode()

GetCommandMode:

        System.Threading.Thread.Sleep(NodeDeviceSleepFor)
        ' Enter Command Mode
        MainForm.MasterPort.DiscardInBuffer()
        Dim ThreeSeconds As Double = DateAndTime.Timer + 1
        MainForm.MasterPort.Write("+++", 0, "+++".Length)
        Do While MainForm.MasterPort.BytesToRead < 3 And DateAndTime.Timer < ThreeSeconds
        Loop
        Dim Bytes As Integer = MainForm.MasterPort.BytesToRead
        MainForm.MasterPort.DiscardInBuffer()
        If Bytes = 0 Then
            ExitCommandMode()
            GoTo GetCommandMode
        Else
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Sends ATCN with a carriage return, waits up to one second for three reply bytes, and
    ''' discards whatever arrived. It reports nothing about success.
    ''' </summary>
    Sub ExitCommandMode()
        Dim CommandChar As String
        Dim ThreeSeconds As Double = DateAndTime.Timer + 1
        CommandChar = "ATCN" & Chr(13) 'Exit Command Mode
        MainForm.MasterPort.Write(CommandChar, 0, CommandChar.Length)
        Do While MainForm.MasterPort.BytesToRead < 3 And DateAndTime.Timer < ThreeSeconds
        Loop
        MainForm.MasterPort.DiscardInBuffer()
    End Sub

    ''' <summary>
    ''' Turns a sample window length into a day/hour/minute/second label. The seconds per sample
    ''' come from SampleSeconds at the index selected in ChartWellInfo.cboSampleRate, and the global
    ''' iSampleRate is set as a side effect. Example: 3 s per sample and a window of 30000 give
    ''' 90000 s. That is 86400 s for one day plus 3600 s for one hour, shown as 1d 1h 0m 0s.
    ''' </summary>
    Function CalculateWindowTime(ByVal SampleWindow As Integer) As String
        Dim tempS As Integer
        Dim tempSecs As Long
        Dim iDay As Integer
        Dim iHour As Integer
        Dim iMinute As Integer
        Dim iSecond As Integer
        Dim tempString As String = ""

        tempS = ChartWellInfo.cboSampleRate.SelectedIndex
        iSampleRate = SampleSeconds(tempS)
        tempSecs = iSampleRate * SampleWindow

        iDay = 0
        iHour = 0
        iMinute = 0
        iSecond = 0
        While (tempSecs >= 86400)
            tempSecs = tempSecs - 86400
            iDay = iDay + 1
        End While

        While (tempSecs >= 3600)
            tempSecs = tempSecs - 3600
            iHour = iHour + 1
        End While

        While (tempSecs >= 60)
            tempSecs = tempSecs - 60
            iMinute = iMinute + 1
        End While

        iSecond = tempSecs

        tempString = iDay.ToString() + "d " + iHour.ToString() + "h " + iMinute.ToString() + "m " + iSecond.ToString() + "s"
        CalculateWindowTime = tempString
    End Function

    ''' <summary>
    ''' Computes the frame checksum. The data bytes tmp(3) to tmp(Max+2) are summed, only the low
    ''' byte of the sum is kept, and the result is 255 minus that byte. Max comes from the length
    ''' bytes, and when tmp(1) is 0 it is simply tmp(2). The checksum slot itself is not summed, so
    ''' the same function serves both built and received frames. Example: for 08 02 49 44 the sum is
    ''' 151, giving 104; a sum of 419 (hex 1A3) keeps A3 = 163, giving 92. If Max exceeds the array
    ''' length, 0 is returned.
    ''' </summary>
    Function Generate_API_CheckSum(ByVal tmp As Array) As Byte
        Dim i As Integer = 0
        Dim Max As Integer
        Dim API_CheckSum As Integer
        Dim Scrap As String
        Dim CheckSumByte As Byte                                    ' has to be >=0 and <= 255

        API_CheckSum = 0
        Scrap = ""
        Max = (tmp(1) * 255) + tmp(2)
        CheckSumByte = 0
        If (Max <= tmp.Length) Then
            For i = 1 To Max
                API_CheckSum = API_CheckSum + tmp(i + 2)
            Next
            If (API_CheckSum > 255) Then
                Scrap = Hex(API_CheckSum).PadLeft(4, "0")
                API_CheckSum = Convert.ToInt16(Scrap.Substring(2, 2), 16)
            End If
            CheckSumByte = 255 - API_CheckSum
        End If
        Return CheckSumByte
    End Function

    ''' <summary>
    ''' Recomputes the checksum and compares it with the byte right after the data, at index Max+3.
    ''' A length of 4, for example, puts the received checksum at index 7.
    ''' </summary>
    Function Valid_API_CheckSum(ByVal tmp As Array) As Boolean
        Dim Max As Integer = 0
        Dim Checksum_Received As Byte = 0
        Dim Checksum_Calculated As Byte = 0
        Dim Temp As Boolean = False

        Max = (tmp(1) * 255) + tmp(2)
        Checksum_Calculated = Generate_API_CheckSum(tmp)
        Checksum_Received = tmp(Max + 3)
        If (Checksum_Received = Checksum_Calculated) Then
            Temp = True
        End If
        Return Temp
    End Function

    ''' <summary>
    ''' Only sends when the requested PAN ID differs from CurrentPanID. It sends once more after a
    ''' missing reply, giving two tries in all, and records the ID as current only on a reply.
    ''' </summary>
    Function Set_PanID(ByVal tmp As String) As Boolean
        Dim OKtoSend As Boolean = True
        Dim ResponseString As String = ""
        Dim ErrCounter As UInt16 = 0

        If (tmp = CurrentPanID) Then
            'This panID is already set.
        Else
            ' Real-time mode is switched off while the command and its reply are exchanged, and it
            ' is restored afterwards whatever the outcome.
            Dim HoldRealTime As Boolean = rtEnable
            Dim FrameID As Byte
            Dim API_ID As Byte

            FrameID = 2
            API_ID = 136

            rtEnable = False
            AddressString = ""                                                                              'NO 64 BIT ADDRESS NEEDED
            ReDim API_TX_Packet(115)
            ReDim API_RX_Packet(0)
            ' The new ID is padded to four hex digits after the ID code, so "1A" is sent as
            ' 4944001A. It goes as a local command (API ID 8) with frame ID 2, and the awaited
            ' reply must carry API ID 136 and that same frame ID.
            CmdString = "4944" & tmp.PadLeft(4, "0")
            Create_API_Packet(CmdString, 8, FrameID, AddressString)
            OKtoSend = False
            While ((OKtoSend = False) And (ErrCounter < 2))
                'Ready, Send
                OKtoSend = SendCommand(API_TX_Packet)
                If (OKtoSend = False) Then Exit While

                If (OKtoSend = True) Then
                    OKtoSend = GetCmdResponse(ResponseString, API_ID, FrameID, 1000)
                    If (OKtoSend = False) Then ErrCounter += 1
                End If
            End While
            If (OKtoSend = True) Then CurrentPanID = tmp
            rtEnable = HoldRealTime
        End If
        Return OKtoSend
    End Function

    ''' <summary>
    ''' Queries a remote unit's type byte. It sends the command through TX_RX_API_Packet expecting
    ''' two reply frames and returns "" unless both arrive valid. The value is byte 14 of the second
    ''' frame, the first byte after the 14 bytes that Stripped_Packet also drops. It is returned as
    ''' two hex digits, so 10 gives "0A".
    ''' </summary>
    Function Get_Unit_Type(ByVal Modem_64Bit_Address As String) As String
        'We need to check if this unit is a CD100 or CD200.
        CmdString = "00000000010017"
        Dim ByteCounter As Integer = 0
        Dim PacketsBack As Integer = 0
        Dim UnitTypeNumber As String = ""

        AddressString = Modem_64Bit_Address
        ReDim API_TX_Packet(115)  'message length plus 8 header bytes
        ReDim API_RX_Packet(0)
        Create_API_Packet(CmdString, 0, 1, AddressString)

        If TX_RX_API_Packet(2) = False Then
            Return ""
        End If

        Dim tempRX3_Packet() As Byte
        tempRX3_Packet = HexToBytes(API_RX_Packet(1))

        'API_RX_Packet(1)       holds the second packet coming from the remote modem
        'tempRX3_Packet(14)     holds the 15th value of the continuous stream
        UnitTypeNumber = Hex(tempRX3_Packet(14)).PadLeft(2, "0")

        Return UnitTypeNumber
    End Function

    ''' <summary>
    ''' Sends a unit type to a remote modem and waits for a reply with API ID 137 and frame ID 2.
    ''' The wait is CurrentSPValue read as hex, times 25 ms, so an SP of 0064 (100) allows 2500 ms.
    ''' CurrentSPValue must therefore already hold a hex value, as Get_Current_Addresses sets it.
    ''' </summary>
    Function Set_Unit_Type(ByVal Modem_64Bit_Address As String, ByVal UnitType As String) As Boolean
        'We need to set either as CD100 or CD200.
        CmdString = "00000000020007" & UnitType

        Dim API_ID As Byte = 137
        Dim FrameID As Byte = 2
        Dim OKtoSend As Boolean = False
        Dim ResponseString As String = ""
        Dim StampedTimer1 As UInt32
        StampedTimer1 = Convert.ToUInt32(CurrentSPValue, 16) * 25

        AddressString = Modem_64Bit_Address
        ReDim API_TX_Packet(115)  'message length plus 8 header bytes
        ReDim API_RX_Packet(0)
        Create_API_Packet(CmdString, 0, FrameID, AddressString)

        'Ready, Send
        OKtoSend = SendCommand(API_TX_Packet)
        If OKtoSend = False Then
            Return OKtoSend
        End If

        OKtoSend = GetCmdResponse(ResponseString, API_ID, FrameID, StampedTimer1)

        Return OKtoSend
    End Function

    ''' <summary>
    ''' Reads a remote unit's serial text from the second reply frame. It takes ASCII characters
    ''' from byte 14 up to byte 29 at most and stops at the first 0 or 255 byte. The last character
    ''' gathered is then dropped when there are at least two, so bytes spelling ABC12X yield ABC12.
    ''' A failed exchange returns "".
    ''' </summary>
    Function Get_Serial_Number(ByVal Modem_64Bit_Address As String) As String
        CmdString = "0000000002000A00"
        Dim ByteCounter As Integer = 0
        Dim PacketsBack As Integer = 0
        Dim SerialStr As String = "N/A"

        AddressString = Modem_64Bit_Address
        ReDim API_TX_Packet(115)  'message length plus 8 header bytes
        ReDim API_RX_Packet(0)
        Create_API_Packet(CmdString, 0, 1, AddressString)

        If (TX_RX_API_Packet(2) = False) Then
            Return ""
        End If

        Dim temp_RX3_Packet() As Byte
        temp_RX3_Packet = HexToBytes(API_RX_Packet(1))
        SerialStr = ""
        ByteCounter = 14
        While (ByteCounter <= 29)
            If (temp_RX3_Packet(ByteCounter) = 255) Or (temp_RX3_Packet(ByteCounter) = 0) Then
                Exit While
            End If
            SerialStr = SerialStr & Chr(temp_RX3_Packet(ByteCounter))
            ByteCounter += 1
        End While

        If (SerialStr.Length > 1) Then
            SerialStr = SerialStr.Substring(0, SerialStr.Length - 1)
        End If
        Return SerialStr
    End Function

    ''' <summary>
    ''' Asks a remote modem for its version with an API ID 23 frame and stores the result in
    ''' ModemVersion. On success it keeps the four hex digits just before the checksum of the first
    ''' reply, so a reply ending 10A5C3 gives 10A5. On failure it stores CONST_MODEM_FIRMWARE and
    ''' returns False.
    ''' </summary>
    Function Get_Modem_Version(ByVal Modem_64Bit_Address As String) As Boolean
        CmdString = "FFFE005652"

        AddressString = Modem_64Bit_Address
        ReDim API_TX_Packet(115)                                                                 '8 header bytes
        ReDim API_RX_Packet(0)
        Create_API_Packet(CmdString, 23, 1, AddressString)
        If (TX_RX_API_Packet(1) = False) Then
            ModemVersion = CONST_MODEM_FIRMWARE
            Return False
        Else
            ModemVersion = API_RX_Packet(0).Substring(API_RX_Packet(0).Length - 6, 4)                               'get current modem version
        End If
        Return True
    End Function

    ''' <summary>
    ''' Reads the processor version from the second reply frame the same way, with
    ''' CONST_PROCESSOR_VERSION_1 as the default. The page layout is then chosen by value: exactly
    ''' CONST_PROCESSOR_VERSION_1 selects the version 1 set, and any other value selects the version
    ''' 2 set. A failed query therefore also ends with the version 1 set. The return value says only
    ''' whether a reply was read.
    ''' </summary>
    Function Get_Processor_Version(ByVal Modem_64Bit_Address As String) As Boolean
        CmdString = "00000000010030"
        ProcessorVersion = CONST_PROCESSOR_VERSION_1                                                     'Set up a default value
        Dim Retreived As Boolean = False

        AddressString = Modem_64Bit_Address
        ReDim API_TX_Packet(115)                                                                 '8 header bytes
        ReDim API_RX_Packet(0)
        Create_API_Packet(CmdString, 0, 1, AddressString)
        If (TX_RX_API_Packet(2) = True) Then
            ProcessorVersion = API_RX_Packet(1).Substring(API_RX_Packet(1).Length - 6, 4)                               'get current processor version
            Retreived = True
        End If
        If (ProcessorVersion = CONST_PROCESSOR_VERSION_1) Then
            Setup_Processor_Version_1()
        Else
            Setup_Processor_Version_2()
        End If
        Return Retreived
    End Function

    ''' <summary>
    ''' Sets Version_1 together with the page size and the page and command codes for the version 1
    ''' processor. ParseReading also consults Version_1 when decoding flags.
    ''' </summary>
    Private Sub Setup_Processor_Version_1()
        Version_1 = True
        Dim tempString As String = ""
        TOOLPAGESIZE = 511
        CALIBRATION_PAGE = "0000"
        SERIAL_NUM_PAGE = "0600"
        SCHEDULE_PAGE = "1000"
        WRITE_FIRST_HALF = "04018000"
        WRITE_SECOND_HALF = "04018001"
        READ_PAGE = "030000"
        ERASE_PAGES = "030060"
    End Sub


    ''' <summary>
    ''' Fills the same fields for any other processor version. WRITE_SECOND_HALF and ERASE_PAGES
    ''' keep the same values as in the version 1 set.
    ''' </summary>
    Private Sub Setup_Processor_Version_2()
        Version_1 = False
        Dim tempString As String = ""
        TOOLPAGESIZE = 255
        CALIBRATION_PAGE = "000000"
        SERIAL_NUM_PAGE = "00000C"
        SCHEDULE_PAGE = "000100"
        WRITE_FIRST_HALF = "030180"
        WRITE_SECOND_HALF = "04018001"
        READ_PAGE = "040000"
        ERASE_PAGES = "030060"
    End Sub

    ''' <summary>
    ''' Sends the init command to a remote modem and returns True only if two valid reply frames
    ''' arrive within TX_RX_API_Packet's two tries.
    ''' </summary>
    Function Send_Init_Command(ByVal Modem_64Bit_Address As String) As Boolean
        CmdString = "00000000010001"
        AddressString = Modem_64Bit_Address
        ReDim API_TX_Packet(115)  'message length plus 8 header bytes
        ReDim API_RX_Packet(0)
        Create_API_Packet(CmdString, 0, 1, AddressString)
        'Ready, Send
        If (TX_RX_API_Packet(2) = False) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Switches the local modem's API setting through text command mode. It drains input, sends +++
    ''' and waits for three bytes. It then sends the timeout and guard-time settings and waits for
    ''' six bytes. Finally it sends the AP setting with WR and CN and waits for six more. None of
    ''' these waits has a timeout. API_Enabled records the requested mode, and True is returned
    ''' whenever the method finishes.
    ''' </summary>
    Function Set_API_Mode_ON_OFF(ByVal TurnON As Boolean) As Boolean
        Dim tempRX3_Packet() As Byte = New Byte(0) {}
        Dim SpecialString As String = ""

        If (MainForm.MasterPort.BytesToRead > 0) Then
            ReDim tempRX3_Packet(MainForm.MasterPort.BytesToRead - 1)
            MainForm.MasterPort.Read(tempRX3_Packet, 0, MainForm.MasterPort.BytesToRead)            'empty the buffer
        End If

        MainForm.MasterPort.DiscardInBuffer()
        MainForm.MasterPort.Write("+++", 0, "+++".Length)                                              ' Enter Command Mode
        Do While (MainForm.MasterPort.BytesToRead < 3)
        Loop

        SpecialString = ""
        ReDim tempRX3_Packet(MainForm.MasterPort.BytesToRead - 1)
        MainForm.MasterPort.Read(tempRX3_Packet, 0, MainForm.MasterPort.BytesToRead)            'empty the buffer
        MainForm.MasterPort.DiscardInBuffer()
        SpecialString = "ATCT 2,GT 2" & Chr(13)
        MainForm.MasterPort.Write(SpecialString, 0, SpecialString.Length)                       ' INCREASE COMMAND TIMEOUT AND GUARD TIME
        Do While (MainForm.MasterPort.BytesToRead < 6)
        Loop

        SpecialString = ""
        ReDim tempRX3_Packet(MainForm.MasterPort.BytesToRead - 1)
        MainForm.MasterPort.Read(tempRX3_Packet, 0, MainForm.MasterPort.BytesToRead)            'empty the buffer
        MainForm.MasterPort.DiscardInBuffer()
        If (TurnON = True) Then
            SpecialString = "ATAP 1" + ",WR,CN" & Chr(13)
        Else
            SpecialString = "ATAP 0" + ",WR,CN" & Chr(13)
        End If

        MainForm.MasterPort.Write(SpecialString, 0, SpecialString.Length)
        Do While (MainForm.MasterPort.BytesToRead < 6)
            Debug.WriteLine("SET_API_MODE - NOT COMING BACK RIGHT")
        Loop

        ReDim tempRX3_Packet(MainForm.MasterPort.BytesToRead - 1)
        MainForm.MasterPort.Read(tempRX3_Packet, 0, MainForm.MasterPort.BytesToRead)
        If (TurnON = True) Then
            API_Enabled = True
        Else
            API_Enabled = False
        End If
        ' Bytes arriving during this 200 ms pause are removed by the final flush.
        System.Threading.Thread.Sleep(200)
        MainForm.MasterPort.DiscardInBuffer()
        Return True
    End Function

    ''' <summary>
    ''' Waits up to WaitTime ms for a frame whose API ID and frame ID both match. It reads frames
    ''' one after another with GetResponse and skips any that differ or fail. The deadline is only
    ''' checked between frames, so a call can run up to about a second past WaitTime. ResponseString
    ''' holds the hex of the last attempt, whether or not it matched.
    ''' </summary>
    Function GetCmdResponse(ByRef ResponseString As String, ByVal APIID As Byte, ByVal FrameID As Byte, ByVal WaitTime As UInt32) As Boolean

        Dim Ready As Boolean
        Dim APIidback As Byte = 0
        Dim FrameIDBack As Byte = 0
        Dim WaitTimeEnds As Double

        Ready = False
        WaitTimeEnds = DateAndTime.Timer + (WaitTime / 1000)
        Do While (DateAndTime.Timer < WaitTimeEnds)
            If (GetResponse(ResponseString, APIidback, FrameIDBack, 1000) = True) Then
                If (APIidback = APIID) And (FrameIDBack = FrameID) Then
                    Ready = True
                    Exit Do
                End If
            End If
        Loop
        Return Ready
    End Function

    ''' <summary>
    ''' Reads one API frame byte by byte and returns it as upper-case hex in ResponseString, along
    ''' with its API ID (byte 3) and frame ID (byte 4). It first waits up to WaitTime ms for any
    ''' byte, then reads with a 500 ms timeout per read. A read timeout, a first byte other than 7E,
    ''' or a checksum mismatch is caught, and then input is flushed and False is returned. On exit
    ''' the read timeout is set back to infinite (-1).
    ''' </summary>
    Function GetResponse(ByRef ResponseString As String, ByRef APIID As Byte, ByRef FrameID As Byte, ByVal WaitTime As UInt32) As Boolean
        Dim tempPacket() As Byte = {0}
        Dim tempRX_Packet() As Byte = {0}
        Dim tempReceivedChkSum As Byte = 0
        Dim WaitTimeEnds As Double
        Dim byteCount As Integer = 0
        Dim tempCount As Integer = 0
        Dim tempReturnValue As Boolean = False
        Dim tempbyte As Integer

        ' Resets the shared API_RX_Packet to a single slot; tempbyte is still 0 at this point.
        ReDim API_RX_Packet(tempbyte)
        tempbyte = 0
        ResponseString = ""
        APIID = 0
        FrameID = 0
        WaitTimeEnds = DateAndTime.Timer + (WaitTime / 1000)                             'calculate time remaining

        MainForm.MasterPort.ReadTimeout = 500
        Do While ((DateAndTime.Timer < WaitTimeEnds) And (MainForm.MasterPort.BytesToRead = 0))
            Application.DoEvents()
        Loop

        Try
            ReDim Preserve API_RX_Packet(tempbyte)
            ReDim tempRX_Packet(2)                                          'expect 3 bytes coming next
            ' If the wait above ended with no data, this Read still waits for the 500 ms
            ' ReadTimeout and then throws, and the Catch turns that into False.
            MainForm.MasterPort.Read(tempPacket, 0, 1)                      'we should get 0x7E
            tempRX_Packet(0) = tempPacket(0)
            ResponseString = BytesToHex(tempPacket)
            If tempPacket(0) <> &H7E Then Throw New System.Exception("API_DELIMITER Error")
            '==========================================================================
            For byteCount = 1 To 2
                MainForm.MasterPort.Read(tempPacket, 0, 1)                              'get the data
                tempRX_Packet(byteCount) = tempPacket(0)
                ResponseString = ResponseString & BytesToHex(tempPacket)
            Next
            ' tempCount is the number of bytes before the checksum: 3 header bytes plus the
            ' length. With length bytes 00 0A, tempCount is 13, bytes 3 to 12 are read, and the
            ' checksum lands at index 13, where the loop counter stops.
            tempCount = (tempRX_Packet(1) * 255) + tempRX_Packet(2) + 3
            ReDim Preserve tempRX_Packet(tempCount)
            '==========================================================================
            For byteCount = 3 To (tempCount - 1)
                MainForm.MasterPort.Read(tempPacket, 0, 1)                              'get the data
                tempRX_Packet(byteCount) = tempPacket(0)
                ResponseString = ResponseString & BytesToHex(tempPacket)
            Next
            MainForm.MasterPort.Read(tempPacket, 0, 1)              'get the data
            tempReceivedChkSum = tempPacket(0)
            tempRX_Packet(byteCount) = tempReceivedChkSum
            ResponseString = ResponseString & BytesToHex(tempPacket)                    'return the whole packet in response string

            APIID = tempRX_Packet(3)
            FrameID = tempRX_Packet(4)
            ' Generate_API_CheckSum takes the length from this buffer and sums only the data
            ' bytes, so the received checksum stored in the last slot does not affect the
            ' comparison.
            If (tempReceivedChkSum <> Generate_API_CheckSum(tempRX_Packet)) Then Throw New System.Exception("API CheckSum Error")

            tempReturnValue = True
        Catch myerror As System.Exception
            MainForm.MasterPort.DiscardInBuffer()
            tempReturnValue = False
        End Try

        MainForm.MasterPort.ReadTimeout = -1
        Return tempReturnValue
    End Function

    ''' <summary>
    ''' Queries six settings from the local modem in turn, using the ID, DH, DL, SP, SH and SL codes
    ''' named in the comments. Each query is a local command with its own frame ID from 2 to 7 and a
    ''' 1000 ms wait for an API ID 136 reply. The distinct frame IDs keep a late reply to one query
    ''' from being taken for the next. The first failure returns False and leaves the remaining
    ''' Current* values unchanged.
    ''' </summary>
    Function Get_Current_Addresses() As Boolean

        AddressString = ""

        Dim APIid As Byte
        Dim FrameID As Byte
        Dim RcvdBytes(115) As Byte
        Dim ResponseString As String
        Dim newR As Boolean
        Dim OKtoSend As Boolean

        APIid = 136
        FrameID = 2
        ResponseString = ""
        OKtoSend = False

        'Stamped Timer 1 (actually a timer)
        Dim StampedTimer1 As UInt32
        StampedTimer1 = 1000

        ReDim API_TX_Packet(115)
        ReDim API_RX_Packet(0)

        'get the AT value for ID
        CmdString = "4944"
        FrameID = 2
        Create_API_Packet(CmdString, 8, FrameID, AddressString)
        OKtoSend = SendCommand(API_TX_Packet)

        If (OKtoSend = False) Then
            Return OKtoSend
        End If

        newR = GetCmdResponse(ResponseString, APIid, FrameID, StampedTimer1)        'Response OK?
        If (newR = False) Then
            Return newR
        End If
        ' Two-byte values are the four hex digits before the two checksum digits, so a reply
        ' ending 1234AB gives 1234.
        CurrentPanID = ResponseString.Substring(ResponseString.Length - 6, 4)


        'get the AT value for DH
        ReDim API_TX_Packet(115)
        ReDim API_RX_Packet(0)
        CmdString = "4448"
        FrameID = 3
        Create_API_Packet(CmdString, 8, FrameID, AddressString)
        OKtoSend = SendCommand(API_TX_Packet)

        If (OKtoSend = False) Then
            Return OKtoSend
        End If

        newR = GetCmdResponse(ResponseString, APIid, FrameID, StampedTimer1)        'Response OK?
        If (newR = False) Then
            Return newR
        End If
        ' Four-byte values are the eight hex digits before the checksum.
        CurrentDHAddress = ResponseString.Substring(ResponseString.Length - 10, 8)

        'get the AT value for DL
        ReDim API_TX_Packet(115)
        ReDim API_RX_Packet(0)
        CmdString = "444C"
        FrameID = 4
        Create_API_Packet(CmdString, 8, FrameID, AddressString)
        OKtoSend = SendCommand(API_TX_Packet)

        If (OKtoSend = False) Then
            Return OKtoSend
        End If

        newR = GetCmdResponse(ResponseString, APIid, FrameID, StampedTimer1)        'Response OK?
        If (newR = False) Then
            Return newR
        End If
        CurrentDLAddress = ResponseString.Substring(ResponseString.Length - 10, 8)

        'get the AT value for SP
        ReDim API_TX_Packet(115)
        ReDim API_RX_Packet(0)
        CmdString = "5350"
        FrameID = 5
        Create_API_Packet(CmdString, 8, FrameID, AddressString)
        OKtoSend = SendCommand(API_TX_Packet)

        If (OKtoSend = False) Then
            Return OKtoSend
        End If

        newR = GetCmdResponse(ResponseString, APIid, FrameID, StampedTimer1)        'Response OK?
        If (newR = False) Then
            Return newR
        End If
        CurrentSPValue = ResponseString.Substring(ResponseString.Length - 6, 4)

        'get the AT value for SH
        ReDim API_TX_Packet(115)
        ReDim API_RX_Packet(0)
        CmdString = "5348"
        FrameID = 6
        Create_API_Packet(CmdString, 8, FrameID, AddressString)
        OKtoSend = SendCommand(API_TX_Packet)

        If (OKtoSend = False) Then
            Return OKtoSend
        End If

        newR = GetCmdResponse(ResponseString, APIid, FrameID, StampedTimer1)        'Response OK?
        If (newR = False) Then
            Return newR
        End If
        CurrentSHAddress = ResponseString.Substring(ResponseString.Length - 10, 8)

        'get the AT value for SL
        ReDim API_TX_Packet(115)
        ReDim API_RX_Packet(0)
        CmdString = "534C"
        FrameID = 7
        Create_API_Packet(CmdString, 8, FrameID, AddressString)
        OKtoSend = SendCommand(API_TX_Packet)

        If (OKtoSend = False) Then
            Return OKtoSend
        End If

        newR = GetCmdResponse(ResponseString, APIid, FrameID, StampedTimer1)        'Response OK?
        If (newR = False) Then
            Return newR
        End If
        CurrentSLAddress = ResponseString.Substring(ResponseString.Length - 10, 8)

        Return OKtoSend

    End Function

    ''' <summary>
    ''' Points a remote modem at this coordinator with two remote command frames. The first uses the
    ''' DH code from Get_Current_Addresses followed by CurrentSHAddress, and the second uses the DL
    ''' code followed by CurrentSLAddress. Get_Current_Addresses must therefore have filled those
    ''' values first. Each frame needs one valid reply, and the first failure returns False.
    ''' </summary>
    Function SetRemoteToCoordinator(ByVal Modem_64Bit_Address As String) As Boolean
        CmdString = "FFFE02444" & "8" & CurrentSHAddress
        AddressString = Modem_64Bit_Address
        ReDim API_TX_Packet(115)  'message length plus 8 header bytes
        ReDim API_RX_Packet(0)
        Create_API_Packet(CmdString, 23, 1, AddressString)
        If (TX_RX_API_Packet(1) = False) Then
            Return False
        End If

        CmdString = "FFFE02444" & "C" & CurrentSLAddress
        AddressString = Modem_64Bit_Address
        ReDim API_TX_Packet(115)  'message length plus 8 header bytes
        ReDim API_RX_Packet(0)
        Create_API_Packet(CmdString, 23, 1, AddressString)
        If (TX_RX_API_Packet(1) = False) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Builds a complete frame in the shared API_TX_Packet, which callers must have sized to at
    ''' least 116 bytes. The layout is 7E, two length bytes, the API ID and the frame ID. For API
    ''' IDs 0 and 23 the address bytes come next, with one extra 0 byte for API ID 0. The command
    ''' bytes follow, then the checksum, and the array is finally trimmed to that size. Example: API
    ''' ID 8, frame 2 and command 4944 give 7E 00 04 08 02 49 44 68.
    ''' </summary>
    Sub Create_API_Packet(ByVal CmdString As String, ByVal API_Identifier As Byte, ByVal FrameID As Byte, ByVal AddressString As String)
        'First of all, the API_TX_Packet is made
        'Secondly, the checksum is calculated
        Dim tempString As String
        Dim pntr As Integer = 0
        Dim byteCounter As Integer = 0

        API_TX_Packet(0) = &H7E                                                                                     'start byte
        API_TX_Packet(1) = 0                                                                                        'Byte count placeholder
        API_TX_Packet(2) = 0                                                                                        'MSB always 0
        pntr = 3
        API_TX_Packet(pntr) = API_Identifier

        pntr = pntr + 1
        API_TX_Packet(pntr) = FrameID

        ' The address string must have an even number of hex digits, normally 16 for a 64-bit
        ' address, and each pair becomes one byte.
        If (API_Identifier = 0 Or API_Identifier = 23) Then              ' 64bit address transmission
            For byteCounter = 1 To AddressString.Length Step 2
                pntr = pntr + 1
                API_TX_Packet(pntr) = Convert.ToInt16(Mid(AddressString, byteCounter, 2), 16)
            Next
            If (API_Identifier = 0) Then
                pntr = pntr + 1
                API_TX_Packet(pntr) = 0
            End If
        End If

        For byteCounter = 1 To Len(CmdString) Step 2
            pntr = pntr + 1
            API_TX_Packet(pntr) = Convert.ToInt16(Mid(CmdString, byteCounter, 2), 16)
        Next

        ' The length counts every byte from the API ID to the last command byte. That is pntr - 2,
        ' because the API ID sits at index 3; in the example, pntr is 6 and the length is 4.
        tempString = Hex(pntr - 2).PadLeft(4, "0")
        API_TX_Packet(1) = Convert.ToInt16(Mid(tempString, 1, 2), 16)
        API_TX_Packet(2) = Convert.ToInt16(Mid(tempString, 3, 2), 16)
        pntr = pntr + 1
        ' The length bytes must be filled before this call because Generate_API_CheckSum takes its
        ' byte count from them.
        API_TX_Packet(pntr) = Generate_API_CheckSum(API_TX_Packet)
        ReDim Preserve API_TX_Packet(pntr)
    End Sub

    ''' <summary>
    ''' Sends API_TX_Packet and waits for NumPackets valid reply frames, opening the port first if
    ''' it is closed. Each try allows up to 2 seconds per expected frame, and there are 100 ms
    ''' between tries. A True result leaves the replies as hex strings in API_RX_Packet.
    ''' </summary>
    Function TX_RX_API_Packet(ByVal NumPackets As Integer) As Boolean
        Dim TX_Packet
        Dim tempS() As Byte = New Byte(0) {}
        TX_Packet = API_TX_Packet
        Dim y1 As Integer = 0
        If Not MainForm.MasterPort.IsOpen Then MainForm.MasterPort.Open()
        ' y1 takes only the values 0 and 1, so the packet is written at most twice.
        Do While y1 <= 1
            MainForm.MasterPort.Write(TX_Packet, 0, TX_Packet.Length)
            If (RX_API_Packet(NumPackets, 2) = True) Then
                Return (True)
            Else
                y1 = y1 + 1
                Thread.Sleep(100)
            End If
        Loop
        Return False
    End Function

    ''' <summary>
    ''' Collects at least NumPackets frames into API_RX_Packet as upper-case hex strings, starting
    ''' at index 0. For each expected frame it waits up to SecondsToWait for a first byte, then
    ''' reads every frame already buffered, so more frames than requested can be stored. No byte in
    ''' time, a bad start byte or a bad checksum flushes input and returns False. On success,
    ''' leftover input is flushed.
    ''' </summary>
    Function RX_API_Packet(ByVal NumPackets As Integer, ByVal SecondsToWait As Integer) As Boolean
        Dim tempRX_Packet() As Byte = New Byte(0) {}
        Dim tempPacket() As Byte = {0}
        Dim ReceivedCheckSum As Byte = 0
        Dim WaitTimeEnds As Double
        Dim byteCount As Integer = 0
        Dim ByteCounter2 As Integer = 0
        Dim MessageCounter As Integer = 0
        Dim StartTime As Double = 0

        ReDim API_RX_Packet(0)
        WaitTimeEnds = 0
        While (MessageCounter < NumPackets)
            StartTime = DateAndTime.Timer
            WaitTimeEnds = StartTime + SecondsToWait
            Do While MainForm.MasterPort.BytesToRead = 0
                If (DateAndTime.Timer >= WaitTimeEnds) Then
                    MainForm.MasterPort.DiscardInBuffer()
                    MainForm.MasterPort.DiscardOutBuffer()
                    Return False
                End If
            Loop

            Do While MainForm.MasterPort.BytesToRead > 0
                ReDim Preserve API_RX_Packet(MessageCounter)

                ReDim tempRX_Packet(2)
                MainForm.MasterPort.Read(tempPacket, 0, 1)              'we should get 0x7E
                tempRX_Packet(0) = tempPacket(0)
                If (tempPacket(0) <> &H7E) Then
                    MainForm.MasterPort.DiscardInBuffer()
                    Return False
                End If

                For byteCount = 1 To 2
                    MainForm.MasterPort.Read(tempPacket, 0, 1)              'length bytes
                    tempRX_Packet(byteCount) = tempPacket(0)
                Next

                ' Same length arithmetic as GetResponse: 3 header bytes plus the length, with the
                ' checksum stored at the next index.
                ByteCounter2 = (tempRX_Packet(1) * 255) + tempRX_Packet(2) + 3
                ReDim Preserve tempRX_Packet(ByteCounter2)

                For byteCount = 3 To (ByteCounter2 - 1)
                    MainForm.MasterPort.Read(tempPacket, 0, 1)              'frame data
                    tempRX_Packet(byteCount) = tempPacket(0)
                Next

                MainForm.MasterPort.Read(tempPacket, 0, 1)              'checksum byte
                ReceivedCheckSum = tempPacket(0)
                tempRX_Packet(byteCount) = ReceivedCheckSum
                API_RX_Packet(MessageCounter) = BytesToHex(tempRX_Packet)

                If (ReceivedCheckSum <> Generate_API_CheckSum(tempRX_Packet)) Then
                    MainForm.MasterPort.DiscardInBuffer()
                    Return False
                End If
                MessageCounter += 1
            Loop
        End While

        MainForm.MasterPort.DiscardInBuffer()
        Return True

    End Function

    ''' <summary>
    ''' Joins the data parts of the reply frames from index 1 onward; the frame at index 0 is left
    ''' out. From each frame it drops the first 28 hex digits (14 bytes) and the last 2 (the
    ''' checksum). A frame of 40 hex digits therefore contributes the 10 digits at positions 28 to
    ''' 37.
    ''' </summary>
    Function Stripped_Packet() As String
        Dim tempString As String = ""
        Dim byteCounter As Integer = 0, byteCounter2 As Integer = 0
        Stripped_Packet = ""

        For byteCounter = 1 To API_RX_Packet.Length - 1
            tempString = API_RX_Packet(byteCounter)
            Stripped_Packet = Stripped_Packet & tempString.Substring(28, tempString.Length - 30)
        Next

    End Function

    ''' <summary>
    ''' Sends a command to MyDevices(0) and returns all reply frames joined into one hex string. On
    ''' failure it shows a message box and returns text starting with "Error sending command: ".
    ''' Callers can only tell that result apart from data by this prefix.
    ''' </summary>
    Function Send_API_Command(ByVal CmdString As String, ByVal PacketsBack As Integer) As String
        Dim tempString As String = ""
        Dim counter As Integer = 0

        AddressString = MyDevices(0).Address
        ReDim API_TX_Packet(115)  'message length plus 8 header bytes
        ReDim API_RX_Packet(0)
        Create_API_Packet(CmdString, 0, 1, AddressString)

        If (TX_RX_API_Packet(PacketsBack) = True) Then
            counter = 0
            tempString = ""
            For counter = 0 To API_RX_Packet.Length - 1
                tempString = tempString & API_RX_Packet(counter)
            Next
        Else
            MessageBox.Show("Error sending command: " & CmdString, "Error", _
                       MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return "Error sending command: " & CmdString
        End If
        Return tempString
    End Function

    Public Sub GetColors(ByVal colors As System.Windows.Forms.ComboBox)
        ' Get an array of strings containing the names of all the
        ' members of the KnownColor enumerated type.
        Dim cnames() As String = [Enum].GetNames(GetType(KnownColor))

        ' Iterate through the array of color names and convert
        ' each name to its corresponding value in the KnownColor
        ' enumeration. Discard the values up to Transparent, which
        ' specify transparent and system color values, then add the rest
        ' to the ComboBox.
        Dim name As String
        Dim kc As KnownColor
        For Each name In cnames
            kc = DirectCast([Enum].Parse(GetType(KnownColor), name), KnownColor)
            If kc > KnownColor.Transparent Then
                colors.Items.Add(name)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reads a remote modem's SM setting and returns True once the reply shows 534D00. A 534D04
    ''' reply sets the coordinator's SP to 00 through Set_Coordinator_SP before asking again, and
    ''' any other reply is simply retried. No reply at all, a failed SP change, or eleven attempts
    ''' without 534D00 return False.
    ''' </summary>
    Public Function Get_Sleep_Mode(ByVal Modem_64Bit_Address As String) As Boolean

        Dim GOOD As Boolean = True
        Dim tempString As String
        Dim counter As UInt16

        counter = 0

        While GOOD = True
            'GET the SM Value from the Remote Modem
            CmdString = "FFFE00534D"
            AddressString = Modem_64Bit_Address
            ReDim API_TX_Packet(115)  'message length plus 8 header bytes
            ReDim API_RX_Packet(0)
            Create_API_Packet(CmdString, 23, 1, AddressString)

            If (TX_RX_API_Packet(1) = False) Then
                Return False
            End If

            tempString = API_RX_Packet(0)
            ' Substring(Length - 10, 6) takes the three bytes that sit just before the last two
            ' bytes of the reply.
            Select Case tempString.Substring(tempString.Length - 10, 6)

                Case "534D00"
                    Return True
                Case "534D04"
                    If Set_Coordinator_SP("00") = False Then
                        Return False
                    End If
            End Select

            counter = counter + 1
            If (counter > 10) Then
                Return False
            End If

        End While
        Return False
    End Function

    'Returns True if it finds a SM=0
    'Returns False if it fails to get a response at all, OR
    '       if it has to do a SET SP=0 on Coordinator and fails
    Public Function OLD_Turn_Sleep_Mode_ON_OFF(ByVal Modem_64Bit_Address As String, ByVal SleepMode As Boolean) As Boolean

        Dim GOOD As Boolean = True
        Dim tempString As String
        Dim tempString2 As String
        Dim tempString3 As String
        Dim counter As UInt16

        counter = 0
        tempString2 = "00"
        tempString3 = "00"
        If SleepMode = True Then
            tempString2 = "05"
            tempString3 = CurrentSPValue
        End If
        ' Each pass sleeps one second, flushes input and writes SM 05 (sleep requested) or 00
        ' through a remote command frame. No reply on the first pass sets the coordinator's SP to
        ' 00 and waits two seconds; no reply on a later pass returns False. A reply is examined
        ' only when its API ID is 97 hex. From the fourth pass on, a 534D04 result also sets the
        ' coordinator's SP to 00. After eleven passes the function gives up.
        While GOOD = True
            System.Threading.Thread.Sleep(1000)
            Do While MainForm.MasterPort.BytesToRead > 0
                MainForm.MasterPort.DiscardInBuffer()
            Loop
            'Set the SM Value of the Remote Modem
            CmdString = "FFFE02" & "534D" & tempString2
            AddressString = Modem_64Bit_Address
            ReDim API_TX_Packet(115)  'message length plus 8 header bytes
            ReDim API_RX_Packet(0)
            Create_API_Packet(CmdString, 23, 1, AddressString)

            'If no response comes back, waking the remote modem through
            'the coordinator brings everything back to work

            If (TX_RX_API_Packet(1) = False) Then
                'Turn on the remote modem
                If (counter = 0) Then
                    If (Set_Coordinator_SP("00") = False) Then
                        Return False
                    End If
                    Thread.Sleep(2000)
                Else
                    Return False
                End If
            Else
                tempString = API_RX_Packet(0)

                ' Hex characters 6 and 7 are byte 3 of the frame, which is the API ID.
                If (tempString.Substring(6, 2) = "97") Then
                    Select Case tempString.Substring(tempString.Length - 8, 6)

                        Case "534D00"
                            Return True
                        Case "534D04"
                            If counter > 2 Then
                                If Set_Coordinator_SP("00") = False Then
                                    Return False
                                End If
                            End If
                    End Select
                End If
            End If

            counter = counter + 1
            If (counter > 10) Then
                Return False
            End If

        End While
        Return False
    End Function

    ''' <summary>
    ''' Sets a remote modem's SM value, 05 when SleepMode is True and otherwise 00. It then waits
    ''' for a reply frame with API ID 151, which is 97 hex, and frame ID 2. The reply wait is
    ''' CurrentSPValue read as hex, times 25 ms. Each of up to eleven passes begins with a
    ''' one-second busy wait. Only a reply whose three bytes before the checksum read 534D00 returns
    ''' True. A 534D04 reply sets the coordinator's SP to 00 and waits two seconds before the next
    ''' pass.
    ''' </summary>
    Public Function Turn_Sleep_Mode_ON_OFF(ByVal Modem_64Bit_Address As String, ByVal SleepMode As Boolean) As Boolean
        Dim API_ID As Byte = 151
        Dim Ready As Boolean
        Dim WaitTimeEnds As Double

        Dim GOOD As Boolean = True
        Dim tempString As String = ""
        Dim tempString2 As String
        Dim tempString3 As String
        Dim tempBytes As Byte = 0
        Dim FrameID As Byte = 2
        Dim tempFrameID As Byte = 0
        Dim WaitTime As UInt32
        WaitTime = Convert.ToUInt32(CurrentSPValue, 16) * 25

        Dim counter As UInt16 = 0

        Ready = True
        WaitTimeEnds = 0
        tempString2 = "00"
        tempString3 = "00"

        If SleepMode = True Then
            tempString2 = "05"
            tempString3 = CurrentSPValue
        End If
        While GOOD = True

            WaitTimeEnds = DateAndTime.Timer + 1
            Do While DateAndTime.Timer < WaitTimeEnds
            Loop

            'Set the SM Value of the Remote Modem
            CmdString = "FFFE02" & "534D" & tempString2
            AddressString = Modem_64Bit_Address
            ReDim API_TX_Packet(115)  'message length plus 8 header bytes
            ReDim API_RX_Packet(0)
            FrameID = 2
            Create_API_Packet(CmdString, 23, FrameID, AddressString)
            Ready = SendCommand(API_TX_Packet)
            If Ready = False Then
                GoTo Leave_This
            End If
            Ready = GetCmdResponse(tempString, API_ID, FrameID, WaitTime)
            ' A missing reply on the first pass is answered by setting the coordinator's SP to 00
            ' and waiting two seconds. A missing reply on any later pass returns False.
            If Ready = False Then
                If counter = 0 Then
                    If (Set_Coordinator_SP("00") = False) Then
                        Return False
                    End If
                    WaitTimeEnds = DateAndTime.Timer + 2
                    Do While DateAndTime.Timer < WaitTimeEnds
                    Loop
                Else
                    Return False
                End If
            Else
                ' Replies of 15 hex digits or fewer are not examined and the pass simply repeats.
                If tempString.Length > 15 Then
                    Select Case tempString.Substring(tempString.Length - 8, 6)
                        Case "534D00" 'Switched back to the Active Mode
                            Return True
                        Case "534D04"
                            If Set_Coordinator_SP("00") = False Then
                                Return False
                            End If
                            WaitTimeEnds = DateAndTime.Timer + 2
                            Do While DateAndTime.Timer < WaitTimeEnds
                            Loop
                    End Select
                End If
            End If

            counter = counter + 1
            If (counter > 10) Then
                Return False
            End If

        End While
Leave_This:
        Return False

    End Function

    ''' <summary>
    ''' Sets the local modem's SP with a local command (API ID 8, frame 2). The value is padded to
    ''' four hex digits, so "00" is sent as 53500000. True needs a matching reply with API ID 136
    ''' within 1000 ms.
    ''' </summary>
    Public Function Set_Coordinator_SP(ByVal SP_Value As String) As Boolean
        Dim API_ID As Byte
        Dim Ready As Boolean = True
        Dim ResponseString As String = ""
        Dim FrameID As Byte
        FrameID = 2
        API_ID = 136
        'no 64 bit address needed
        AddressString = ""
        ReDim API_TX_Packet(115)  'message length plus 8 header bytes
        ReDim API_RX_Packet(0)
        CmdString = "5350" & SP_Value.PadLeft(4, "0")
        Create_API_Packet(CmdString, 8, FrameID, AddressString)
        Ready = SendCommand(API_TX_Packet)
        If Ready = True Then
            Ready = GetCmdResponse(ResponseString, API_ID, FrameID, 1000)
        End If
        Return Ready
    End Function

    ''' <summary>
    ''' Applies Master_Coordinator.Pro from the program folder to the local modem. Each field that
    ''' starts with [A] and has at least five characters becomes one command. The command is the hex
    ''' character codes of characters 3 and 4, then the value from character 6 on, left-padded with
    ''' zeros to 2, 4, 8 or 16 digits according to its length. Each command needs one valid reply,
    ''' and the first failure stops reading and returns False. A missing file returns False.
    ''' </summary>
    Function Load_Master_Coordinator_Profile() As Boolean
        Dim ModemSetting As Boolean = True
        Dim MyKey, MyKeyValue As String
        Dim varLoadedLine As String
        Dim num As Integer
        Dim PathString As String
        Dim tempString As String = ""
        Dim tempString2 As String = ""
        Dim FoundSomething As Boolean = False

        PathString = My.Application.Info.DirectoryPath & "\Master_Coordinator.Pro"

        If (FileIO.FileSystem.FileExists(PathString)) Then
            FileNumber = FreeFile()
            FileOpen(FileNumber, PathString, OpenMode.Input)

            varLoadedLine = ""
            num = 0

            MyKey = ""
            MyKeyValue = ""

            FoundSomething = False
            ModemSetting = True

            Do While Not EOF(FileNumber)
                ' Input reads comma-delimited fields, so a line containing commas yields several
                ' fields, and each one is checked separately.
                Input(FileNumber, varLoadedLine)
                If (varLoadedLine.Length >= 5) Then
                    If (varLoadedLine.Substring(0, 3) = "[A]") Then
                        ' Example: the field [A]XY 1F3 gives the code 5859, from the character
                        ' codes of X and Y, and the value 01F3, so the command sent is 585901F3.
                        tempString = Hex(Asc(varLoadedLine.Substring(3, 1))) + Hex(Asc(varLoadedLine.Substring(4, 1)))
                        tempString2 = varLoadedLine.Substring(6, varLoadedLine.Length - 6)
                        If (tempString2 = "") Then
                            tempString2 = ""
                        ElseIf (tempString2.Length <= 2) Then
                            tempString2 = tempString2.PadLeft(2, "0")
                        ElseIf (tempString2.Length <= 4) Then
                            tempString2 = tempString2.PadLeft(4, "0")
                        ElseIf (tempString2.Length <= 8) Then
                            tempString2 = tempString2.PadLeft(8, "0")
                        ElseIf (tempString2.Length <= 16) Then
                            tempString2 = tempString2.PadLeft(16, "0")
                        End If

                        ' An SP setting is also remembered in MasterSPValue, which
                        ' Load_Master_Remote_Profile may raise later.
                        If (tempString = "5350") Then
                            MasterSPValue = tempString2
                        End If

                        MyKey = tempString & tempString2

                        AddressString = ""                                                                          'NO 64 BIT ADDRESS NEEDED
                        ReDim API_TX_Packet(115)                                        ' message length plus 8 header bytes
                        ReDim API_RX_Packet(0)
                        'Sends the command from the tool, see if we can get a response back
                        Create_API_Packet(MyKey, 8, 1, AddressString)
                        If (TX_RX_API_Packet(1) = False) Then
                            'We did not get a response from this modem.
                            'This may affect the communication from this modem onwards,
                            'so stop sending the remaining commands.
                            ModemSetting = False
                            GoTo LeaveNow
                        Else

                            'successful sent at least one setting to Modem so declaring
                            'that we actually changed the modem settings before exiting this sub
                            FoundSomething = True
                        End If

                    End If
                End If

            Loop
LeaveNow:
            FileClose(FileNumber)

            ' The closing 4143 command is sent only when at least one setting was sent and none
            ' failed, and its failure also makes the result False. A profile with no usable fields
            ' returns True without sending anything.
            If (FoundSomething = True) And (ModemSetting = True) Then
                MyKey = "4143"
                MyKeyValue = ""
                AddressString = ""                                                                          'NO 64 BIT ADDRESS NEEDED
                ReDim API_TX_Packet(115)                                            'message length plus 8 header bytes
                ReDim API_RX_Packet(0)
                Create_API_Packet(MyKey, 8, 1, AddressString)
                If (TX_RX_API_Packet(1) = False) Then
                    'We did not get a response from this modem.
                    ModemSetting = False
                End If
            End If
        Else
            Return False
        End If
        Return ModemSetting
    End Function

    ''' <summary>
    ''' Follows the same procedure for Master_Remote.Pro, sending to one remote modem as API ID 23
    ''' frames. FFFE00 goes before each setting's code, and FFFE02 before the closing 4143 command.
    ''' </summary>
    Function Load_Master_Remote_Profile(ByVal Modem_64Bit_Address As String) As Boolean

        Dim ModemSetting As Boolean = True
        Dim MyKey, MyKeyValue As String
        Dim varLoadedLine As String
        Dim num As Integer
        Dim PathString As String
        Dim tempString As String = ""
        Dim tempString2 As String = ""
        Dim FoundSomething As Boolean = False

        Dim FILENAME_MASTER_RPROFILE As String
        FILENAME_MASTER_RPROFILE = "\Master_Remote.Pro"

        PathString = My.Application.Info.DirectoryPath & FILENAME_MASTER_RPROFILE

        If (FileIO.FileSystem.FileExists(PathString)) Then
            FileNumber = FreeFile()
            FileOpen(FileNumber, PathString, OpenMode.Input)

            varLoadedLine = ""
            num = 0

            MyKey = ""
            MyKeyValue = ""

            FoundSomething = False
            ModemSetting = True

            Do While Not EOF(FileNumber)
                Input(FileNumber, varLoadedLine)
                If (varLoadedLine.Length >= 5) Then
                    If (varLoadedLine.Substring(0, 3) = "[A]") Then
                        tempString = Hex(Asc(varLoadedLine.Substring(3, 1))) + Hex(Asc(varLoadedLine.Substring(4, 1)))
                        tempString2 = varLoadedLine.Substring(6, varLoadedLine.Length - 6)
                        If (tempString2 = "") Then
                            tempString2 = ""
                        ElseIf (tempString2.Length <= 2) Then
                            tempString2 = tempString2.PadLeft(2, "0")
                        ElseIf (tempString2.Length <= 4) Then
                            tempString2 = tempString2.PadLeft(4, "0")
                        ElseIf (tempString2.Length <= 8) Then
                            tempString2 = tempString2.PadLeft(8, "0")
                        ElseIf (tempString2.Length <= 16) Then
                            tempString2 = tempString2.PadLeft(16, "0")
                        End If

                        ' An SM value from the file is always replaced by 00. An SP value replaces
                        ' MasterSPValue only when it is larger as a hex number, so 0200 replaces
                        ' 0100.
                        If (tempString = "534D") Then
                            tempString2 = "00"
                        ElseIf (tempString = "5350") Then
                            If (Val("&H" & tempString2) > Val("&H" & MasterSPValue)) Then
                                MasterSPValue = tempString2
                            End If
                        End If

                        MyKey = "FFFE00" + tempString + tempString2
                        AddressString = Modem_64Bit_Address
                        ReDim API_TX_Packet(115)                                        ' message length plus 8 header bytes
                        ReDim API_RX_Packet(0)
                        'Sends the command from the tool, see if we can get a response back
                        Create_API_Packet(MyKey, 23, 1, AddressString)
                        If (TX_RX_API_Packet(1) = False) Then
                            'We did not get a response from this modem.
                            'This may affect the communication from this modem onwards,
                            'so stop sending the remaining commands.
                            ModemSetting = False
                            GoTo LeaveNow
                        Else

                            'successful sent at least one setting to Modem so declaring
                            'that we actually changed the modem settings before exiting this sub
                            FoundSomething = True
                        End If

                    End If
                End If

            Loop
LeaveNow:
            FileClose(FileNumber)

            If (FoundSomething = True) And (ModemSetting = True) Then
                MyKey = "4143"
                MyKeyValue = ""
                MyKey = "FFFE02" + MyKey
                AddressString = Modem_64Bit_Address
                ReDim API_TX_Packet(115)                                            'message length plus 8 header bytes
                ReDim API_RX_Packet(0)
                Create_API_Packet(MyKey, 23, 1, AddressString)
                If (TX_RX_API_Packet(1) = False) Then
                    'We did not get a response from this modem.
                    ModemSetting = False
                End If
            End If
        Else
            Return False
        End If
        Return ModemSetting
    End Function

    ''' <summary>
    ''' Sends only the closing 4143 command that the remote profile loader ends with, as a remote
    ''' frame prefixed FFFE02, and returns whether one valid reply came back.
    ''' </summary>
    Function WriteToNonvolatile(ByVal Modem_64Bit_Address As String) As Boolean
        Dim ModemSetting As Boolean = True
        CmdString = "4143"
        CmdString = "FFFE02" + CmdString
        AddressString = Modem_64Bit_Address
        ReDim API_TX_Packet(115)                                            'message length plus 8 header bytes
        ReDim API_RX_Packet(0)
        Create_API_Packet(CmdString, 23, 1, AddressString)
        If (TX_RX_API_Packet(1) = False) Then
            'We did not get a response from this modem.
            ModemSetting = False
        End If
        Return ModemSetting
    End Function

    ''' <summary>
    ''' Applies Master_Remote.Pro to a remote modem without the [A] check. After the first ten
    ''' fields, every remaining field is decoded as in the other loaders, and fields with code 4944
    ''' are not sent. A missing reply closes the file and returns False. The closing 4143 command
    ''' here is prefixed FFFE00 rather than FFFE02.
    ''' </summary>
    Function Load_Master_RemoteDevice_Profile(ByVal Modem_64Bit_Address As String) As Boolean
        Dim varLoadedLine As String
        Dim fileCounter As Integer = 0
        Dim PathString As String
        Dim tempString As String = ""
        Dim tempString2 As String = ""

        Dim FILENAME_MASTER_RPROFILE As String
        FILENAME_MASTER_RPROFILE = "\Master_Remote.Pro"

        PathString = My.Application.Info.DirectoryPath & FILENAME_MASTER_RPROFILE

        If (FileIO.FileSystem.FileExists(PathString)) Then
            FileNumber = FreeFile()
            FileOpen(FileNumber, PathString, OpenMode.Input)

            varLoadedLine = ""

            ' The first ten fields, read in two loops of six and four, are skipped without being
            ' looked at.
            For fileCounter = 1 To 6
                Input(FileNumber, varLoadedLine)
            Next

            For fileCounter = 1 To 4
                Input(FileNumber, varLoadedLine)
            Next

            Do While Not EOF(FileNumber)
                Input(FileNumber, varLoadedLine)
                tempString = Hex(Asc(varLoadedLine.Substring(3, 1))) + Hex(Asc(varLoadedLine.Substring(4, 1)))
                ' 4944 is the code Get_Current_Addresses uses for its ID query; fields with this
                ' code are passed over.
                If (tempString <> "4944") Then
                    tempString2 = varLoadedLine.Substring(6, varLoadedLine.Length - 6)
                    If (tempString2 = "") Then
                        tempString2 = ""
                    ElseIf (tempString2.Length <= 2) Then
                        tempString2 = tempString2.PadLeft(2, "0")
                    ElseIf (tempString2.Length <= 4) Then
                        tempString2 = tempString2.PadLeft(4, "0")
                    ElseIf (tempString2.Length <= 8) Then
                        tempString2 = tempString2.PadLeft(8, "0")
                    ElseIf (tempString2.Length <= 16) Then
                        tempString2 = tempString2.PadLeft(16, "0")
                    End If

                    tempString = "FFFE00" + tempString + tempString2
                    AddressString = Modem_64Bit_Address
                    ReDim API_TX_Packet(115)                                        ' message length plus 8 header bytes
                    ReDim API_RX_Packet(0)
                    'Sends the command from the tool, see if we can get a response back
                    Create_API_Packet(tempString, 23, 1, AddressString)
                    If (TX_RX_API_Packet(1) = False) Then
                        'We did not get a response from this modem,
                        'so stop sending the remaining commands.
                        FileClose(FileNumber)
                        Return False
                    End If
                End If

            Loop

            tempString = "4143"
            tempString2 = ""
            tempString = "FFFE00" + tempString
            AddressString = Modem_64Bit_Address
            ReDim API_TX_Packet(115)                                            'message length plus 8 header bytes
            ReDim API_RX_Packet(0)
            Create_API_Packet(tempString, 23, 1, AddressString)
            If (TX_RX_API_Packet(1) = False) Then
                'We did not get a response from this modem.
                FileClose(FileNumber)
                Return False
            End If

            FileClose(FileNumber)
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Writes the UTF-8 bytes of value at the stream's current position. GetBytes does not emit a
    ''' byte-order mark, so repeated calls add no extra marks. Write errors are shown in a message
    ''' box and not rethrown.
    ''' </summary>
    Sub AddText(ByVal fstmp As FileStream, ByVal value As String)
        Dim info As Byte() = New UTF8Encoding(True).GetBytes(value)
        Try
            fstmp.Write(info, 0, info.Length)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Writes a session start or end entry to Real-Time.log in the all-users application data
    ''' folder, first creating the file with a header if it is missing. A start entry adds a
    ''' separator, a timestamp formatted with datetimeFmts(0), the COM port, channel A details,
    ''' channel B details only when SerialNumB is not empty, and the data file path. An end entry
    ''' reopens the shared Log_fs if it can no longer write. The stream is closed at the end in both
    ''' cases, and any error from that close is ignored.
    ''' </summary>
    Sub SessionLogFile(ByVal StartingSession As Boolean)

        'SET FILENAME, CREATE IF NECESSARY
        Dim Log_Str As String = ""
        Dim Log_Str2 As String
        Dim Log_Stamp As String

        Log_Str2 = "======================================================================"

        Log_Path = My.Computer.FileSystem.SpecialDirectories.AllUsersApplicationData & "\Real-Time.log"

        Log_Stamp = Now.ToString(datetimeFmts(0)) & " "


        'OPEN THE FILE, PUT THE STR IN, CLOSE FILE
        If Not System.IO.File.Exists(Log_Path) Then
            Log_fs = System.IO.File.Create(Log_Path)
            Log_Str = "Real-Time Deadweight System Log Report" & System.Environment.NewLine
            AddText(Log_fs, Log_Str)
            Log_Str = "If asked, please send this report file to support@vendor.example"
            Log_Str = Log_Str & System.Environment.NewLine & System.Environment.NewLine
            AddText(Log_fs, Log_Str)
            Log_fs.Close()
        End If

        If StartingSession = True Then
            Log_fs = System.IO.File.Open(Log_Path, FileMode.Append, FileAccess.Write)
            Log_Str = Log_Str2 & System.Environment.NewLine & Log_Stamp & "Session Start"
            Log_Str = Log_Str & " on " & My.Settings.myComPort & System.Environment.NewLine
            AddText(Log_fs, Log_Str)
            Log_Str = "Channel A Serial#: " & SerialNumA
            Log_Str = Log_Str & "  PanID: " & My.Settings.myPanID1
            Log_Str = Log_Str & "  DH: " & My.Settings.myDHAddress1
            Log_Str = Log_Str & "  DL: " & My.Settings.myDLAddress1
            Log_Str = Log_Str & System.Environment.NewLine
            If SerialNumB <> "" Then
                Log_Str = Log_Str & "Channel B Serial#: " & SerialNumB
                Log_Str = Log_Str & "  PanID: " & My.Settings.myPanID2
                Log_Str = Log_Str & "  DH: " & My.Settings.myDHAddress2
                Log_Str = Log_Str & "  DL: " & My.Settings.myDLAddress2
                Log_Str = Log_Str & System.Environment.NewLine
            End If
            AddText(Log_fs, Log_Str)
            Log_Str = "Dat File: " & Dat_Path & System.Environment.NewLine
            AddText(Log_fs, Log_Str)
        Else
            Try
                ' A closed FileStream reports CanWrite as False, so this reopens the log after the
                ' start entry has closed it.
                If Log_fs.CanWrite = False Then
                    Log_fs = System.IO.File.Open(Log_Path, FileMode.Append, FileAccess.Write)
                End If
                Log_Str = Log_Stamp & "Session End" & System.Environment.NewLine & Log_Str2 & System.Environment.NewLine

                AddText(Log_fs, Log_Str)
            Catch ex As System.Exception
            End Try
        End If

        Try
            Log_fs.Close()
        Catch ex As System.Exception
        End Try
    End Sub

    ''' <summary>
    ''' Filters one key for hex entry. Backspace and the characters 0-9 and A-F pass through;
    ''' anything else comes back as an empty string. With the default binary comparison, lower-case
    ''' a-f fall outside the "A" to "F" range and are rejected.
    ''' </summary>
    Public Function OnlyHexChar(ByVal KeyPressed As String) As String
        Dim chrTmp

        If KeyPressed <> ControlChars.Back Then
            If (KeyPressed >= "0" And KeyPressed <= "9") Or (KeyPressed >= "A" And KeyPressed <= "F") Then
                'success: OK to go on
            Else
                KeyPressed = ""             '//when false it doesn't display keypressed
            End If
        End If
        chrTmp = KeyPressed

        Return chrTmp

    End Function


End Module
