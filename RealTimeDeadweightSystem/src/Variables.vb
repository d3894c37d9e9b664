Imports System.IO
Module Variables
    ''' <summary>
    ''' Field names match the properties of the WMI class named in CONST_MGTCLASS, so query results
    ''' can be copied across by name.
    ''' </summary>
    Public Structure MyClassStruct
        Dim Caption As String
        Dim ClassGuid As String
        Dim ConfigManagerErrorCode As UInt32
        Dim ConfigManagerUserConfig As Boolean
        Dim CreationClassName As String
        Dim Description As String
        Dim DeviceID As String
        Dim ErrorCleared As Boolean
        Dim ErrorDescription As String
        Dim InstallDate As DateTime
        Dim LastErrorCode As UInt32
        Dim Manufacturer As String
        Dim Name As String
        Dim PNPDeviceID As String
        Dim PowerManagementSupported As Boolean
        Dim Service As String
        Dim Status As String
        Dim StatusInfo As UInt16
        Dim SystemCreationClassName As String
        Dim SystemName As String

    End Structure
    Public Structure MyDeviceStructure
        Dim ID As String     'Stores the Network ID
        Dim DH As String     'Stores the Destination Address High
        Dim DL As String     'Stores the Destination Address Low
        Dim Address As String     'Stores the Address of comport
        Dim Version As Boolean
    End Structure

    'Added to Print Real Time Data May 2023
    Public iSampleRate As Integer

    ''' <summary>
    ''' Timer gives seconds since midnight, so an interval that crosses midnight comes out negative.
    ''' </summary>
    Public DebugStartTime As Object = DateAndTime.Timer
    Public DebugEndTime As Object = DateAndTime.Timer
    Public DebugTotalTime As Double = 0


    Public Const API_DELIMITER As Byte = 126    'Constant that is used to START Each Commmand String
    Public Const API_FRAME_ID As Byte = 1
    Public Const API_OPTION_BYTE As Byte = 0
    Public Const API_AT_COMMAND As Byte = &H8
    Public Const API_TX_64BIT_COMMAND As Byte = &H0
    Public Const API_TX_16BIT_COMMAND As Byte = &H1
    Public Const API_RX_64BIT_COMMAND As Byte = &H80
    Public Const API_RX_16BIT_COMMAND As Byte = &H81
    Public Const API_REMOTE_AT_COMMAND_REQUEST As Byte = &H17
    Public Const API_REMOTE_AT_COMMAND_OPTIONS As String = "02"           'Apply changes option for sending AT Commands
    ''' <summary>
    ''' String constants in this group are hex text with two characters per byte. For example,
    ''' "FFFE" is two bytes.
    ''' </summary>
    Public Const API_16BIT_DESTINATION_NETWORK_ADDRESS As String = "FFFE"

    Public Const MODEMVERSIONCOMMAND As String = "5652"
    Public Const PSENLOW As String = "443104"
    Public Const RESETCMD As String = "4430"
    Public Const SLEEPMODECMD As String = "534D"
    Public Const INTERCOMMAND As String = "215A00A6000000"
    Public Const ERASECOMMAND As String = "070E0143BC"
    Public Const DISBLOADCOMMAND As String = "070E0246FFB9"
    ''' <summary>
    ''' It starts and ends with CR+LF, so the asterisk line always sits on a line of its own.
    ''' </summary>
    Public Const Splat As String = Chr(13) + Chr(10) + "**********" + Chr(13) + Chr(10)
    Public Const TX As String = "TX: "
    Public Const RX As String = "RX: "

    Public Const ZEROS As String = "00000000"
    Public Const PROCESSOR_FIRMWARE_VERSION As String = "010030"    'STANDARD COMMAND TO RETURNVERISON OF PROCESSOR FIRMWARE
    Public Const START_SAMPLING As String = "010075"                'COMMAND WHICH STARTS SAMPLING
    Public Const PAUSE_SAMPLING As String = "010070"                'COMMAND WHICH STOPS SAMPLING
    Public Const PUSH_TIME As String = "010077"                     'BOD COMMAND WHICH SYNCRONIZES SAMPLINE BETWEEN DGH AND TOOL(DO NOT KNOW WHY NOT 76)
    Public Const REAL_TIME As String = "050003"                     'COMMAND FOR REAL TIME SAMPLING (SINGLE VALUE)
    Public Const GET_SERIALNUM As String = "02000A00"               'SERIAL NUMBER OF CALIBRATIONL
    Public Const GET_UNITTYPE As String = "010017"                  'UNITTYEE CANNOT REMEMBER IF THIS IS TOOL OR TEST COT
    Public Const SET_UNITTYPE As String = "020007"                  'SETS UNITTYPE
    Public Const ERASE_DATA As String = "010009"                    'COMMAND TO ERASE DATA

    'Enhanced Set Gain command 4/6/18
    Public Const SET_GAIN As String = "030005"                      'CHANGES GAIN OF BOD (BOTH UNIT CAN ONLY BE CHANGED AT 1)

    'Command to flash to XRAM 3/29/18
    Public Const FLASH_TO_XRAM As String = "010001"                 'LOADS XRAM FROM FLASH, LOAD BOD FROM FLASH

    'Response Strings (examines first byte of response)
    Public Const RESPONSE_BLANK As String = ""                      'Blank return when standard processor command is received
    Public Const RESPONSE_WRITE_PAGE As String = "80"               'WRITING A PAGE 
    Public Const RESPONSE_REAL_TIME As String = "03"

    'This is where return strings have been added to switch the return string to the correct command
    Public Const RESPONSE_ERASE_PAGE As String = "60"
    Public Const RESPONSE_ERASE_DATA As String = "09"
    ''' <summary>
    ''' Both XRAM responses share the value "01", so the first response byte alone cannot tell which
    ''' of the two commands was answered.
    ''' </summary>
    Public Const RESPONSE_LOAD_XRAM As String = "01"
    Public Const RESPONSE_FLASH_TO_XRAM As String = "01"

    'End additions of return strings
    Public Const RESPONSE_SET_GAIN As String = "05"
    Public Const RESPONSE_START_SAMPLING As String = "75"
    Public Const RESPONSE_PAUSE_SAMPLING As String = "70"
    Public Const RESPONSE_PUSH_TIME As String = "7777"

    Public Const CALIBRATION_PAGE_1 As String = "0000"
    Public Const SERIAL_NUM_PAGE_1 As String = "0600"
    Public Const SCHEDULE_PAGE_1 As String = "1000"
    Public Const WRITE_FIRST_HALF_1 As String = "04018000"
    Public Const WRITE_SECOND_HALF_1 As String = "04018001"
    Public Const READ_PAGE_1 As String = "030000"
    Public Const ERASE_PAGES_1 As String = "030060"
    ''' <summary>
    ''' The upper bound is inclusive, so the page size is 512 bytes here and 256 bytes for
    ''' TOOLPAGESIZE_2.
    ''' </summary>
    Public Const TOOLPAGESIZE_1 As Integer = 511
    Public Const CALIBRATION_PAGE_2 As String = "000000"
    Public Const SERIAL_NUM_PAGE_2 As String = "00000C"
    Public Const SCHEDULE_PAGE_2 As String = "000100"
    Public Const WRITE_FIRST_HALF_2 As String = "030180"
    Public Const WRITE_SECOND_HALF_2 As String = "04018001"
    Public Const READ_PAGE_2 As String = "040000"
    Public Const ERASE_PAGES_2 As String = "030060"
    Public Const TOOLPAGESIZE_2 As Integer = 255
    Public Const GAIN8 As String = "0404"
    Public Const GAIN16 As String = "0303"
    Public Const SET_ON As Boolean = True
    Public Const SET_OFF As Boolean = False

    'Variables and Constants for Modem Relocated from Transmitter
    Public Const ENTER_COMMAND_MODE As String = "+++"
    Public Const COMMAND_AT As String = "AT"
    Public Const COMMAND_AP_MODE As String = "AP 1"
    Public Const COMMAND_TRANSPARENT_MODE As String = "AP 0"
    Public Const COMMAND_ID As String = "4944"
    Public Const COMMAND_DH As String = "4448"
    Public Const COMMAND_DL As String = "444C"                     'LSB
    Public Const COMMAND_SH As String = "5348"                     'MSB
    Public Const COMMAND_SL As String = "534C"                     'LSB
    Public Const COMMAND_SP As String = "5350"
    Public Const COMMAND_CT As String = "CT 2"
    Public Const COMMAND_GT As String = "GT 2"
    Public Const COMMAND_WR As String = "WR"
    Public Const COMMAND_CN As String = "CN"
    Public Const COMMAND_DB As String = "DB"
    Public Const COMMAND_VR As String = "VR"
    Public Const COMMAND_ND As String = "4E44"      'Added 10/22/19
    Public Const COMMAND_NT As String = "NT 1"      'Added 10/24/19

    Public Const TWO_SECOND_INTERVAL As String = "0002000000FFFFFF"

    'Variables Relating to the api modem string
    Public AddressString As String = ""
    Public ModemDefaultString As String

    Public TransducerA As Boolean       'Boolean if Transducer A Is Set
    Public TransducerB As Boolean       'Boolean if Transducer B Is Set

    'Variables added May 2023
    Public Dat_fs As FileStream
    Public Log_fs As FileStream
    Public Dat_Path As String
    Public Log_Path As String
    Public PressureSelect As Double
    Public AtmPress As Double
    Public rtEnable As Boolean

    Public CmdString As String = ""
    Public CONST_MODEM_FIRMWARE As String = "10A1" 'Modem Firmware version as a string 8/30/18
    Public CONST_PROCESSOR_VERSION_1 As String = "4708"   'Processor firmware version as a string 8/30/18
    Public CONST_BYTES_PER_READING As Integer = 25        '23 -> 25 Changed 10/23/19
    ''' <summary>
    ''' Both packet sizes are currently 21.
    ''' </summary>
    Public CONST_PACKET_SIZE_PRESSURE_ONLY As Integer = 21
    Public CONST_PACKET_SIZE_PRESSURE_TEMPERATURE As Integer = 21
    Public CONST_WAIT_FOR_CMDWINDOW As Integer = 1430
    Public CONST_WAIT_FOR_SAMPLE As Integer = 3000
    Public CONST_SAMPLE_WINDOW_MAX As Integer = 1800
    Public CONST_ZOOM_WINDOW_MAX As Integer = 300
    ''' <summary>
    ''' The PAN ID limits are held as text. A plain string comparison orders them correctly only
    ''' when both values have the same number of digits.
    ''' </summary>
    Public CONST_MIN_PANID As String = "100"
    Public CONST_MAX_PANID As String = "150"
    Public CONST_LOW_TIME As Double = 0.8
    Public CONST_HI_TIME As Double = 1.2
    Public CONST_GAP_INCREASE As Double = 0.0
    Public CONST_SAME_LOW_TIME As Double = 0.2
    Public CONST_SAME_HI_TIME As Double = 0.6
    Public CONST_SAME_GAP_INCREASE As Double = 0.2
    ''' <summary>
    ''' These factors convert to kPa. For example, 100 psi * 6.894757 = 689.4757 kPa, and 2 bar *
    ''' 100 = 200 kPa.
    ''' </summary>
    Public CONST_PSI As Double = 6.894757
    Public CONST_KPA As Double = 1.0
    Public CONST_BAR As Double = 100.0
    Public CONST_ABSOLUTE As Double = 97.0
    Public CONST_GAUGE As Double = 0.0
    Public CONST_MGTCLASS As String = "WIN32_PnPEntity"
    Public CONST_MGTOBJECT As String = "PNPDeviceID"
    ''' <summary>
    ''' VB string literals have no escape sequences, so the backslash here is a single character.
    ''' </summary>
    Public CONST_PNPDEVICEID As String = "FTDIBUS\VID_0403"

    ''' <summary>
    ''' Each of these holds two entries, indexes 0 and 1.
    ''' </summary>
    Public PanID(1) As String
    Public DHAddress(1) As String
    Public DLAddress(1) As String
    Public ModemVersion As String = CONST_MODEM_FIRMWARE
    Public ProcessorVersion As String = CONST_PROCESSOR_VERSION_1
    Public Version_1 As Boolean = True

    Public CurrentPanID As String = ""
    Public CurrentDHAddress As String = ""
    Public CurrentDLAddress As String = ""
    Public CurrentSHAddress As String = ""
    Public CurrentSLAddress As String = ""
    Public CurrentSPValue As String = ""
    Public MasterSPValue As String = ""
    Public Modem_64Bit_Address(1) As String

    ''' <summary>
    ''' Both arrays have no bounds and stay Nothing until they are ReDim'd.
    ''' </summary>
    Public MyDevices() As MyDeviceStructure
    Public MyPorts() As MyClassStruct
    ''' <summary>
    ''' 116 bytes, indexes 0 to 115.
    ''' </summary>
    Public API_TX_Packet(115) As Byte
    Public API_RX_Packet(0) As String
    Public NumSPFound As Short

    ''' <summary>
    ''' AllCalPages is declared with this value as its upper bound, so it has 3073 entries. Changing
    ''' this value at run time does not resize it.
    ''' </summary>
    Public CAL_PAGE_LENGTH As Integer = 3072
    ''' <summary>
    ''' These working values start out equal to the _1 set, matching Version_1 = True. They are
    ''' variables so they can be replaced with the _2 set at run time.
    ''' </summary>
    Public CALIBRATION_PAGE As String = "0000"
    Public SERIAL_NUM_PAGE As String = "0600"
    Public SCHEDULE_PAGE As String = "1000"               'Defines where Calibration3 Version variables are stored in flash
    Public WRITE_FIRST_HALF As String = "04018000"        'Gives the int value for X address during txfr to flash
    Public WRITE_SECOND_HALF As String = "04018001"       'Gives the int value for X address during txfr to flash
    Public READ_PAGE As String = "030000"                 'Leads to "read page" position in page command structure
    Public ERASE_PAGES As String = "030060"
    Public TOOLPAGESIZE As Integer = 511                  'Defines how many pages to read and write for various items
    ''' <summary>
    ''' These working copies start at the same values as the CONST_ timing limits above.
    ''' </summary>
    Public LowTime As Double = 0.8
    Public HiTime As Double = 1.2
    Public GapIncrease As Double = 0.0
    Public SameLowTime As Double = 0.2
    Public SameHiTime As Double = 0.6
    Public SameGapIncrease As Double = 0.2
    Public TenthOrder As Integer = 10
    Public FourthOrder As Integer = 4
    Public ZERO As Integer = 0
    Public ONE As Integer = 1
    Public FOUR As Integer = 4
    Public FIVE As Integer = 5
    Public SEVEN As Integer = 7
    Public EIGHT As Integer = 8
    Public TEN As Integer = 10
    Public ELEVEN As Integer = 11
    Public SIXTEEN As Integer = 16
    Public TWENTYFIVE As Integer = 25
    Public ONETWENTYONE As Integer = 121
    Public MAXLEN As Integer = 1000
    Public Tscale As Double = 0.01
    Public CFF_EXT As String = ".CFF"
    Public CFT_EXT As String = ".CFT"
    Public OUT_EXT As String = ".OUT"
    Public DAT_EXT As String = ".DAT"
    ''' <summary>
    ''' It shares the ".DAT" extension with DAT_EXT. Only UPDATE_PREFIX sets these files apart by
    ''' name.
    ''' </summary>
    Public UPDATE_EXT As String = ".DAT"
    Public CAL_EXT As String = ".CAL"
    Public UPDATE_PREFIX As String = "ACTIVE"
    ''' <summary>
    ''' Sized once from the starting value of TOOLPAGESIZE, so it holds 512 bytes (0 to 511).
    ''' Changing TOOLPAGESIZE later does not resize it, and the smaller 255 page size still fits.
    ''' </summary>
    Public RPage(TOOLPAGESIZE) As Byte
    Public AllCalPages(CAL_PAGE_LENGTH) As String
    Public Model As String = ""
    Public CalDate As String = ""
    Public CalTime As String = ""
    Public Plabel As String = ""
    Public Tlabel As String = ""
    Public FPlabel As String = ""
    Public FTlabel As String = ""
    Public Pid As String = ""
    Public Tid As String = ""
    Public FPid As String = ""
    Public FTid As String = ""
    Public Punit As String = ""
    Public Tunit As String = ""
    Public FPunit As String = ""
    Public FTunit As String = ""
    Public Packet_Length_Per_Reading(1) As Integer
    Public Gain As Integer = 0
    Public FileNumber As Integer = 0
    Public NumberOfPoints As Integer = 0
    Public n As Integer = 0
    Public CheckFlag As Integer = 0
    Public NumCals As Integer = 0
    Public NumTCoef As Integer = 0
    Public Range As Integer = 0
    Public NumCP As Integer = 0
    Public NumCT As Integer = 0
    ''' <summary>
    ''' 122 entries each (0 to 121); ONETWENTYONE matches this upper bound.
    ''' </summary>
    Public cp(121) As Single
    Public ct(121) As Single
    Public X1 As Single = 0.0F
    Public X2 As Single = 0.0F
    ''' <summary>
    ''' These four arrays and Resid are sized from MAXLEN when the module loads, giving 1001 entries
    ''' each. Changing MAXLEN afterwards has no effect on their length.
    ''' </summary>
    Public Pres(MAXLEN) As Double
    Public Temp(MAXLEN) As Double
    Public FPres(MAXLEN) As Double
    Public FTemp(MAXLEN) As Double
    Public Resid(MAXLEN) As Double
    Public fp0 As Double = 0.0F
    Public ft0 As Double = 0.0F
    Public r1 As Double = 0.0F
    Public r2 As Double = 0.0F
    Public r3 As Double = 0.0F
    Public r4 As Double = 0.0F
    Public TMin As Double = 0.0F
    Public TMax As Double = 0.0F
    Public PMin As Double = 0.0F
    Public PMax As Double = 0.0F
    Public Min As Double = 0.0F
    Public Max As Double = 0.0F
    Public JustLaunched As Boolean = True

    ''' <summary>
    ''' Both upper bounds are inclusive, so the second dimension spans 512 bytes per page.
    ''' </summary>
    Public CalPageBytes(6, 511) As Byte         '6 Toolpages, 512 bytes/Toolpage (0 thru 511)
    Public DualTransducer As Boolean = False    'Boolean value to indicate we are interrogating a tool with two sets of calibration coefficients
    Public NumUnits As Integer = 1              '1 Set of coefficients for most tools, 2 sets of coefficients for DGH tools

    Public SerialNumA As String = ""     'Stores the SerialNumber for the first slope of a DGH tool
    Public SerialNumB As String = ""     'Stores the SerialNumber for the second slope of a DGH tool
    Public CalADate As String = ""       'Stores the Calibration Date for the first slope of a DGH tool
    Public CalBDate As String = ""       'Stores the Calibration Date for the second slope of a DGH tool

    Public StoppedSampling As Boolean = False   'Boolean Value to indicate pause condition
    ''' <summary>
    ''' 13 entries, indexes 0 to 12.
    ''' </summary>
    Public SampleSeconds(12) As Integer     'Stores the times for the zoom window buttons

    Public DecimalIndex As Integer = 0
    Public DecValueFormat As String = ""
    Public Series1 As String = ""
    Public Series2 As String = ""
    Public PressureFormat As String = ""
    Public PressureIndex As Integer = 0 'Stores the pressure conversion index
    Public LabelA As String = ""
    Public LabelB As String = ""

    Public CurrentDL As String = ""
    Public ProgramDir As String = ""
    Public DLAddressSetupString(1) As String
    Public PanIDSetupString(1) As String
    Public CurrentPanIDString As String = ""
    Public CurrentDLAddressString As String = ""

    ''' <summary>
    ''' Each array holds up to ten entries (0 to 9).
    ''' </summary>
    Public DeviceID(9) As String
    Public DeviceSH(9) As String
    Public DeviceSL(9) As String
    Public DeviceDB(9) As String
    Public DeviceCnt As Integer = 0
    Public SamePanID As Boolean = False 'Used to determine if the two DGHs on a test stand are using the same panID

    Public GetRightOut As Boolean = False
    Public ChannelATrans As Boolean = True  'Stores if Channel A is a transducer or a thermocoupler
    Public ChannelBTrans As Boolean = True  'Stores if Channel B is a transducer or a thermocoupler
    Public SlopeALabel As String = ""       'Stores the Slope Label for Channel A
    Public SlopeBLabel As String = ""       'Stores the Slope Label for Channel B
    Public ChannelALabel As String = ""     'Stores the Channel A Label
    Public ChannelBLabel As String = ""     'Stores the Channel B Label

    Public API_Enabled As Boolean = False

    'added 627
    Public datetimeFmts() As String = {"yyyy/MM/dd HH:mm:ss", "yyyy/MM/dd", "HH:mm:ss"}
    ''' <summary>
    ''' This regex treats a run of whitespace as one separator, so repeated spaces give no empty
    ''' fields. Leading whitespace still yields an empty first element.
    ''' </summary>
    Public splitPattern As String = "\s+"


End Module
