Option Strict On
Option Explicit On

Imports System.Text.RegularExpressions

Partial Public Class ComSetup
    Private bPaused As Boolean = False
    Private ComPortName As String = Nothing
    Private ComPortNum As String = Nothing
    Private ComIndex As Integer
    Private bStopScan As Boolean = False

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Dim bOK As Boolean = True
        Dim sMsg As String = ""
        Dim sMessages() As String
        Dim index As Integer = 0
        Dim stat As Integer = 0
        Const MAX_NUM_DEVICES As Integer = 2
        sMessages = New String(MAX_NUM_DEVICES - 1) {}
        sMessages(0) = "Channel A: "
        sMessages(1) = "Channel B: "

        If ComPortNum = "" Then
            MessageBox.Show("You must select a Communication Port.", "Select Communication Port", MessageBoxButtons.OK, MessageBoxIcon.Error)
            lblMessage.Text = ""
            lblMessage.Refresh()
            Exit Sub
        End If

        ' This gives both entries fresh, unset fields, so addresses from an earlier OK attempt are
        ' not carried over.
        ReDim MyDevices(MAX_NUM_DEVICES - 1)
        'only allows Channel A
        If txtDLA.Text <> "" Then
            MyDevices(0).ID = "0120"
            ' Short addresses are zero-padded to 8 characters, so "1A2B" becomes "00001A2B".
            ' Writing the padded value back also updates the bound setting.
            MyDevices(0).DL = (txtDLA.Text).PadLeft(8, "0"c)
            txtDLA.Text = MyDevices(0).DL
            MyDevices(0).DH = My.Settings.myDHAddress1
            MyDevices(0).Address = MyDevices(0).DH & MyDevices(0).DL
        End If

        If txtDLB.Text <> "" Then
            MyDevices(1).ID = "0120"
            MyDevices(1).DL = (txtDLB.Text).PadLeft(8, "0"c)
            txtDLB.Text = MyDevices(1).DL
            MyDevices(1).DH = My.Settings.myDHAddress2
            MyDevices(1).Address = MyDevices(1).DH & MyDevices(1).DL
        End If

        ' An entry left unset by a blank box has a Nothing address, which VB compares equal to "".
        If MyDevices(0).Address = "" Then
            MessageBox.Show("Channel A must have a valid Modem Address.", "Enter Modem Address", MessageBoxButtons.OK, MessageBoxIcon.Error)
            lblMessage.Text = ""
            lblMessage.Refresh()
            Exit Sub
        End If

        ' Channel A is non-empty here, so a blank Channel B never matches it. Only identical DH
        ' and DL pairs are rejected.
        If MyDevices(0).Address = MyDevices(1).Address Then
            MessageBox.Show("Each Channel must have a different Modem Address.", "Invalid Modem Address", MessageBoxButtons.OK, MessageBoxIcon.Error)
            lblMessage.Text = ""
            lblMessage.Refresh()
            Exit Sub
        End If
        'NumUnits is used to process the Master Coordinator settings based on the Highest and Lowest Ranges of Remote Devices
        If MyDevices(1).Address <> "" Then
            NumUnits = 2
        Else
            NumUnits = 1
        End If
        lblMessage.Text = "Loading Master Coordinator Profile, please wait..."
        lblMessage.Refresh()
        'sending 0120 to the Masters DL address, read back 0121 from its DH address to configure the radio
        bOK = Load_Master_Coordinator_Profile()
        If Not bOK Then
            MessageBox.Show("Error loading Master Coordinator Profile", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            lblMessage.Text = ""
            lblMessage.Refresh()
            Exit Sub
        End If
        'Default to Table 49
        'at this point at least 1 Remote device has been found
        'reads the profile from the Master Coordinator node

        'update to get master coordinator profile from both devices
        bOK = Get_Current_Addresses()
        If Not bOK Then
            sMsg = "Error with Panther device on " & ComPortNum & "." & vbCr
            sMsg = sMsg & "Check if device is turned ON," & vbCr
            sMsg = sMsg & "or turn device OFF, wait 5 seconds and back ON," & vbCr
            sMsg = sMsg & "or select a different Com Port."
            MessageBox.Show(sMsg, "Panther Device Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            lblMessage.Text = ""
            lblMessage.Refresh()
            Exit Sub
        End If

        For index = 0 To NumUnits - 1
            lblMessage.Text = "Setting Master SP value, please wait..."
            lblMessage.Refresh()
            ' For each remote, the order is: coordinator SP to MasterSPValue, a 1 s wait, remote
            ' sleep off, SP to 00, pause, then profile load.
            bOK = Set_Coordinator_SP(MasterSPValue)

            If bOK Then
                System.Threading.Thread.Sleep(1000)
                lblMessage.Text = sMessages(index) & "Turning Sleep Mode OFF, please wait..."
                lblMessage.Refresh()
                bOK = Turn_Sleep_Mode_ON_OFF(MyDevices(index).Address, False)
            End If
            If bOK Then
                lblMessage.Text = "Setting Master SP=0, please wait..."
                lblMessage.Refresh()
                bOK = Set_Coordinator_SP("00")
            End If
            'this sets both Master and Selected DL Remote to Pause Sampling or the device won't load the profile information correctly
            If bOK Then
                lblMessage.Text = sMessages(index) & "Pausing sampling, please wait..."
                lblMessage.Refresh()
                ' A pause failure ends setup at once and shows its own message.
                bPaused = SendPauseSamplingCmd(MyDevices(index).Address)
                If Not bPaused Then
                    sMsg = sMessages(index) & "Error with Panther device on " & ComPortNum & "." & vbCr
                    sMsg = sMsg & "Check if device is turned ON," & vbCr
                    sMsg = sMsg & "or turn device OFF, wait 5 seconds and back ON," & vbCr
                    sMsg = sMsg & "or select a different Com Port."
                    MessageBox.Show(sMsg, "Panther Device Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    lblMessage.Text = ""
                    lblMessage.Refresh()
                    Exit Sub
                End If
            End If

            If bOK Then
                lblMessage.Text = sMessages(index) & "Loading Master Remote Profile, please wait..."
                lblMessage.Refresh()
                bOK = Load_Master_Remote_Profile(MyDevices(index).Address)
            End If
            If Not bOK Then
                sMsg = sMessages(index) & "Error with Panther device on " & ComPortNum & "." & vbCr
                sMsg = sMsg & "Check if device is turned ON," & vbCr
                sMsg = sMsg & "or turn device OFF, wait 5 seconds and back ON," & vbCr
                sMsg = sMsg & "or select a different Com Port."
                MessageBox.Show(sMsg, "Panther Device Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                lblMessage.Text = ""
                lblMessage.Refresh()
                Exit Sub
            End If

        Next

        'data logger version always get IFW 02 files for downloading from Remote to store in Logs folder
        For index = 0 To NumUnits - 1
            'Get firmware version to find out what kind of Remote device it is (DL)
            lblMessage.Text = sMessages(index) & "Getting Processor Firmware Version, please wait..."
            lblMessage.Refresh()
            ' Each pass waits 1 s and tries twice. Retry repeats the pass, Abort leaves setup, and
            ' Ignore continues without recording a version.
            Do
                System.Threading.Thread.Sleep(1000)
                bOK = Get_Processor_Version(MyDevices(index).Address)
                If Not bOK Then
                    bOK = Get_Processor_Version(MyDevices(index).Address)
                End If
                If Not bOK Then
                    stat = MessageBox.Show(sMessages(index) & "Error getting processor firmware version.", "Error", MessageBoxButtons.AbortRetryIgnore, MessageBoxIcon.Error)
                    If stat = System.Windows.Forms.DialogResult.Abort Then
                        lblMessage.Text = ""
                        lblMessage.Refresh()
                        Exit Sub
                    ElseIf stat = System.Windows.Forms.DialogResult.Ignore Then
                        bOK = True
                    Else
                        bOK = False
                    End If
                Else
                    MyDevices(index).Version = Version_1
                End If
            Loop Until bOK
            'replace CONST_READING_SIZE with 12 if using Pressure Only IFW
            Packet_Length_Per_Reading(index) = CONST_PACKET_SIZE_PRESSURE_ONLY

            'always get serial number in case user swaps out a Remote and user doesn't select 'NEW'
            lblMessage.Text = sMessages(index) & "Getting Serial Number, please wait..."
            lblMessage.Refresh()
            'goes to address 01FA-01FE to get Serial Number stored in Panther's eeprom
            sMsg = (Get_Serial_Number(MyDevices(index).Address)).Trim
            If sMsg = "" Then
                MessageBox.Show(sMessages(index) & "Error getting serial number.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                lblMessage.Text = ""
                lblMessage.Refresh()
                Exit Sub
            Else
                If index = 0 Then
                    SerialNumA = sMsg
                Else
                    SerialNumB = sMsg
                End If
                'Updates the Pressure Range dropdown box and Current Unit Type in the SelectSPDialog, MainForm and LoadProfile dialog
                sMsg = Get_Unit_Type(MyDevices(index).Address)
                ' An unrecognised code leaves myPressIndex unchanged. With two units, the second
                ' unit's code overrides the first.
                If sMsg = "00" Then '0 to 500 psia/g
                    My.Settings.myPressIndex = 1
                ElseIf sMsg = "01" Then  '0 to 1000 psia/g
                    My.Settings.myPressIndex = 3
                ElseIf sMsg = "10" Then '-30HG to 100 psig
                    My.Settings.myPressIndex = 0
                ElseIf sMsg = "11" Then ' -30HG to 300 psig
                    My.Settings.myPressIndex = 2
                End If
            End If
        Next index

        'write to nonvolatile ram
       
        bOK = True
        ' Sleep mode is turned back on before each nonvolatile write. After the first failure, bOK
        ' stays False and the remaining units are skipped.
        For index = 0 To NumUnits - 1
            If bOK Then bOK = Turn_Sleep_Mode_ON_OFF(MyDevices(index).Address, True)
            If bOK Then bOK = WriteToNonvolatile(MyDevices(index).Address)
        Next index

        If Not bOK Then
            MessageBox.Show("Error writing to Remote device.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            lblMessage.Text = ""
            lblMessage.Refresh()
            Exit Sub
        End If

        'Set Master back to last used Fixed Point reading
        Set_Coordinator_SP(MasterSPValue)

        'Write settings to Ini File
        My.Settings.myComPort = ComPortName
        ' When Channel B was left blank, these save no ID or address for it.
        My.Settings.myPanID1 = MyDevices(0).ID
        My.Settings.myPanID2 = MyDevices(1).ID
        My.Settings.myDLAddress1 = MyDevices(0).DL
        My.Settings.myDLAddress2 = MyDevices(1).DL

        ' Setting DialogResult on a modal form already closes it.
        DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub ComSetup_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim sSplitBuffer() As String
        Dim index As Short = 0
        Dim i As Integer
        Dim jStart As Short = 0
        Dim jEnd As Short = 0
        Dim Location As Short = 0
        Dim temp As String = ""
        Dim pattern1 As String = "(COM"
        'temporary
        Dim temp_ComPort As String = ""

        lblMessage.Text = ""

        GetSerialPorts()
        'display found com ports
        Location = 0
        index = 0
        temp = ""
        pattern1 = "(COM"
        cbComPort.Items.Clear()
        For index = 1 To NumSPFound
            Location = -1
            sSplitBuffer = Regex.Split(LTrim(MyPorts(index - 1).Name), splitPattern)
            jStart = CShort(sSplitBuffer.GetUpperBound(0))
            'this now saves the location where it is located to be stored in the ComPortName
            For jStart = CShort(sSplitBuffer.GetUpperBound(0)) To CShort(sSplitBuffer.GetLowerBound(0)) Step -1
                'must be capital COM
                If InStr(UCase(sSplitBuffer(jStart)), pattern1) = 1 Then
                    ' The scan runs from the last token to the first, so the earliest token
                    ' starting with "(COM" wins. For example, "(COM3)" becomes "COM3".
                    ComPortNum = UCase(sSplitBuffer(jStart)).Trim("("c).Trim(")"c)
                    Location = jStart
                End If
            Next

            'Code below creates the name being listed to the user
            ComPortName = ComPortNum & ":"
            'This will align the variables better
            For jStart = CShort(sSplitBuffer.GetLowerBound(0)) To CShort(sSplitBuffer.GetUpperBound(0))
                'skips the original position of the COM# string, to remove any duplicates
                If jStart <> Location Then
                    ComPortName = ComPortName & " " & sSplitBuffer(jStart)
                End If
            Next
            cbComPort.Items.Add(ComPortName)
        Next

        ' myComPort stores the whole display name, so a changed port description no longer
        ' matches.
        ComIndex = cbComPort.FindStringExact(My.Settings.myComPort)
        ' Setting a valid index raises SelectedIndexChanged, which opens the saved port. If the
        ' saved name is not found, the index stays -1 and no event fires.
        cbComPort.SelectedIndex = ComIndex

        ReDim MyDevices(1)
        ' At this point ComPortNum holds either the saved port, already opened by the change
        ' handler, or the last port listed when the saved one was not found. With no ports it is
        ' Nothing, which VB treats as equal to "", so nothing is opened.
        If ComPortNum <> "" Then
            ' These are the same 9600 8N1 settings that the cbComPort handler uses.
            If Not MainForm.MasterPort.IsOpen Then
                MainForm.MasterPort.PortName = ComPortNum
                MainForm.MasterPort.BaudRate = 9600
                MainForm.MasterPort.Parity = System.IO.Ports.Parity.None
                MainForm.MasterPort.DataBits = 8
                MainForm.MasterPort.StopBits = System.IO.Ports.StopBits.One
                Try
                    MainForm.MasterPort.Open()
                Catch ex As Exception
                    ComPortNum = ""
                    ComIndex = -1
                    cbComPort.SelectedIndex = ComIndex
                End Try
            End If
        End If

    End Sub

    Private Sub cbComPort_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbComPort.SelectedIndexChanged
        Dim index As Short = 0
        Dim strTempBuf As String = Nothing
        Dim StringArray() As String

        If cbComPort.SelectedIndex = -1 Then
            Exit Sub
        End If

        'retrieves the information from the ComPort dropdown list
        ComPortName = cbComPort.SelectedItem.ToString
        ComIndex = cbComPort.FindStringExact(ComPortName)
        cbComPort.SelectedIndex = ComIndex

        If ComPortName = "" Then
            MessageBox.Show("You must select a Communication Port.", "Select Communication Port", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        'Gets the com number only
        StringArray = Regex.Split(ComPortName, splitPattern)
        ' The first token is the "COM3:" part of the entry built in the Load handler, because that
        ' entry puts a space after the colon.
        ComPortNum = UCase(StringArray(0)).Trim(":"c)

        'open Com Port
        If MainForm.MasterPort.IsOpen Then
            MainForm.MasterPort.DiscardOutBuffer()
            MainForm.MasterPort.DiscardInBuffer()
            ' SerialPort refuses a new PortName while the port is open, so the port must be closed
            ' first.
            MainForm.MasterPort.Close() 'turn OFF RS232 port
        End If
        MainForm.MasterPort.PortName = ComPortNum
        MainForm.MasterPort.BaudRate = 9600
        MainForm.MasterPort.Parity = System.IO.Ports.Parity.None
        MainForm.MasterPort.DataBits = 8
        MainForm.MasterPort.StopBits = System.IO.Ports.StopBits.One
        Try
            MainForm.MasterPort.Open()
        Catch ex As Exception
            MessageBox.Show("No Panther device found at " & ComPortNum & "." & vbCr & "Please select a different Com Port.", "Panther Device not found", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ComPortNum = ""
            ComIndex = -1
            ' Setting the index to -1 re-enters this handler, which then exits at the -1 check.
            cbComPort.SelectedIndex = ComIndex
        End Try
    End Sub

    Private Sub HexKeysOnly(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtDLA.KeyPress, txtDLB.KeyPress
        'change lower case to upper case for Hex Characters
        e.KeyChar = CChar(OnlyHexChar(UCase(e.KeyChar)))
    End Sub

End Class
