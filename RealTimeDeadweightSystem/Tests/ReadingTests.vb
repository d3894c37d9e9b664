Imports Program = RealTimeDeadweightSystem.My.MyProject
Imports Settings = RealTimeDeadweightSystem.My.MySettings

''' <summary>
''' A reading frame as a remote streams it, parsed and converted by the
''' program's ParseReading and ConvertReading.
''' </summary>
Public Class ReadingTests

    ''' <summary>
    ''' The 16 hex digits of each remote's address, as Frame writes them into the source field and
    ''' TwoRemotes registers them.
    ''' </summary>
    Private Const RemoteA As String = "0013A20040A1C410"
    Private Const RemoteB As String = "0013A20040A1C7B2"

    ''' <summary>7E 00 15 80, source address, RSSI, options, 9 ASCII characters, flags, checksum.</summary>
    Private Shared Function Frame(ByVal Address As String, ByVal Rssi As Byte, ByVal Pressure As String, ByVal Flags As Byte) As Byte()
        ' The length byte &H15 (21) counts the API byte, the 8 address bytes, RSSI, options, 9
        ' characters and flags, so the frame is 25 bytes long.
        Dim Bytes As New List(Of Byte) From {&H7E, &H0, &H15, &H80}
        Bytes.AddRange(HexToBytes(Address))
        Bytes.Add(Rssi)
        Bytes.Add(0)
        ' Right-aligns the pressure text in its 9-character field, so "226.3827" gets one leading
        ' space.
        Bytes.AddRange(System.Text.Encoding.ASCII.GetBytes(Pressure.PadLeft(9)))
        Bytes.Add(Flags)
        ' The checksum slot is filled with 0 first so the array reaches its full 25 bytes; index
        ' 24, the last byte, then takes the computed value.
        Bytes.Add(0)
        Dim Result() As Byte = Bytes.ToArray()
        Result(24) = Generate_API_CheckSum(Result)
        Return Result
    End Function

    Private Shared Sub TwoRemotes(ByVal VersionA As Boolean, ByVal VersionB As Boolean)
        ' Two entries; each remote's Version is what the parse reports in Version_1 for frames
        ' from that address.
        ReDim MyDevices(1)
        MyDevices(0).Address = RemoteA
        MyDevices(0).Version = VersionA
        MyDevices(1).Address = RemoteB
        MyDevices(1).Version = VersionB
    End Sub

    <Fact>
    Public Sub GaugeReadingFromSecondGenerationRemoteLosesAtmosphereAndConvertsToPsia()
        TwoRemotes(True, False)
        Dim ModemID As String = "", Reading, Temperature As Double, dBm As Integer

        ' RSSI 40 is expected back as -40 dBm.
        ParseReading(Frame(RemoteB, 40, "226.3827", 0), ModemID, Reading, Temperature, dBm)

        Dim Atmosphere As Double = CDbl(Settings.Default.myAbsolute)
        Assert.Equal(RemoteB, ModemID)
        Assert.Equal(-40, dBm)
        Assert.False(Version_1)
        Assert.Equal(226.3827 - Atmosphere, Reading, 6)
        ' Index 3 is PSIA: the atmosphere goes back on, then kPa to psi.
        Assert.Equal(226.3827 / Settings.Default.myPSI, ConvertReading(Reading, 3, Settings.Default.myAbsolute), 6)
        Assert.Equal(Reading / Settings.Default.myBAR, ConvertReading(Reading, 4, Settings.Default.myAbsolute), 6)
    End Sub

    <Fact>
    Public Sub PsiFlagOnFirstGenerationRemoteIsTakenAsAbsolutePsi()
        TwoRemotes(True, False)
        Dim ModemID As String = "", Reading, Temperature As Double, dBm As Integer

        ' RSSI 0 gives 0 dBm, and flag value 16 marks the text as PSI.
        ParseReading(Frame(RemoteA, 0, "30.5", 16), ModemID, Reading, Temperature, dBm)

        Assert.True(Version_1)
        Assert.Equal(0, dBm)
        Assert.Equal(30.5 * Settings.Default.myPSI, Reading, 6)
        Assert.Equal(Reading, ConvertReading(Reading, 0, Settings.Default.myAbsolute))
    End Sub

End Class
