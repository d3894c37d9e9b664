Imports System.Diagnostics
Imports System.Threading
Imports Program = RealTimeDeadweightSystem.My.MyProject
Imports Settings = RealTimeDeadweightSystem.My.MySettings

''' <summary>
''' Communication Setup against the device stand-in (stubs/start-device.sh) on COM3 in a fresh
''' working folder, as the program opens it: ComSetup's Load lists and opens the port into
''' MainForm.MasterPort, and its OK runs the modem setup sequence with the
''' Master_*.Pro files of the program's folder. The process must run with the pseudo-terminal
''' shim in LD_PRELOAD (.ci/run does so).
''' </summary>
Public Class ComSetupTests

    <Fact>
    Public Sub OkConfiguresCoordinatorAndBothRemotes()
        Dim Captions As New List(Of String)
        Dim Result As DialogResult = RunComSetup("40A1C410", "40A1C7B2", Captions)

        Assert.True(Result = DialogResult.OK, "ComSetup returned " & Result.ToString() & "; messages: " & String.Join(" | ", Captions))
        Assert.Empty(Captions)
        Assert.Equal(2, NumUnits)
        Assert.Equal("0013A20040A1C410", MyDevices(0).Address)
        Assert.Equal("0013A20040A1C7B2", MyDevices(1).Address)
        Assert.True(MyDevices(0).Version)     ' firmware 4708: first page layout
        Assert.False(MyDevices(1).Version)
        Assert.Equal("PX2041", SerialNumA)
        Assert.Equal("PX3187", SerialNumB)
        Assert.Equal("64", MasterSPValue)
        Assert.Equal(2, Settings.Default.myPressIndex)   ' unit type 11 of the second unit
        Assert.StartsWith("COM3:", Settings.Default.myComPort)
        Assert.Equal("0120", Settings.Default.myPanID2)
        Assert.Equal("40A1C410", Settings.Default.myDLAddress1)
        Assert.Equal("40A1C7B2", Settings.Default.myDLAddress2)
    End Sub

    <Fact>
    Public Sub BlankChannelAShowsItsMessageAndKeepsTheDialogOpen()
        Dim Captions As New List(Of String)
        Dim Result As DialogResult = RunComSetup("", "40A1C7B2", Captions)

        Assert.Equal({"Enter Modem Address"}, Captions)
        Assert.Equal(DialogResult.Cancel, Result)
    End Sub

    ''' <summary>
    ''' A port where nothing answers: both tries of Set_PanID go unanswered, so the PAN ID the modem
    ''' had stays the current one and the next call sends again.
    ''' </summary>
    <Fact>
    Public Sub PanIdThatGetsNoReplyIsNotTakenAsSet()
        Dim Folder As String = Path.Combine(Path.GetTempPath(), "rtds-silent-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)
        Dim SavedDir As String = Directory.GetCurrentDirectory()
        Dim Silent As Process = Process.Start(New ProcessStartInfo("socat", "PTY,link=COM3,raw,echo=0 SYSTEM:""cat >/dev/null""") With {.UseShellExecute = False, .WorkingDirectory = Folder})
        Try
            Do Until File.Exists(Path.Combine(Folder, "COM3")) Or Silent.HasExited
                Thread.Sleep(50)
            Loop
            Directory.SetCurrentDirectory(Folder)
            Program.Forms.MainForm.MasterPort.PortName = "COM3"
            Program.Forms.MainForm.MasterPort.Open()
            CurrentPanID = "0120"

            Assert.False(Set_PanID("0121"))
            Assert.Equal("0120", CurrentPanID)
        Finally
            Directory.SetCurrentDirectory(SavedDir)
            Program.Forms.MainForm.MasterPort.Close()
            Program.Forms.MainForm = Nothing
            If Not Silent.HasExited Then Silent.Kill()
            Silent.WaitForExit()
            Directory.Delete(Folder, True)
        End Try
    End Sub

    ''' <summary>
    ''' Starts the device, then on a thread of its own shows ComSetup modally as MainForm does,
    ''' enters the two addresses and clicks OK. A message box is noted by its caption and closed;
    ''' once OK has returned with the dialog still open, Cancel closes it. The protocol's waits have
    ''' no time limit, so the whole run is bounded here.
    ''' </summary>
    Private Shared Function RunComSetup(ByVal DLA As String, ByVal DLB As String, ByVal Captions As List(Of String)) As DialogResult
        Dim Folder As String = Path.Combine(Path.GetTempPath(), "rtds-comsetup-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)
        Dim SavedDir As String = Directory.GetCurrentDirectory()
        Dim Result As DialogResult = DialogResult.None, Failure As Exception = Nothing
        Try
            Run("bash", """" & Path.Combine(FindStubs(), "start-device.sh") & """ """ & Folder & """ COM3")
            Directory.SetCurrentDirectory(Folder)
            Dim Runner As New Thread(Sub()
                                         Try
                                             Result = ShowAndClick(DLA, DLB, Captions)
                                         Catch ex As Exception
                                             Failure = ex
                                         End Try
                                     End Sub) With {.IsBackground = True}
            Runner.SetApartmentState(ApartmentState.STA)
            Runner.Start()
            Assert.True(Runner.Join(TimeSpan.FromSeconds(90)), "ComSetup did not finish in 90 s; messages: " & String.Join(" | ", Captions))
        Finally
            Directory.SetCurrentDirectory(SavedDir)
            Dim PidFile As String = Path.Combine(Folder, ".COM3.pid")
            If File.Exists(PidFile) Then Run("kill", File.ReadAllText(PidFile).Trim())
            ' The device removes its port link as it stops.
            For Wait As Integer = 1 To 50
                If Not File.Exists(Path.Combine(Folder, "COM3")) Then Exit For
                Thread.Sleep(100)
            Next
            Try
                Directory.Delete(Folder, True)
            Catch ex As IOException
            End Try
        End Try
        If Failure IsNot Nothing Then Throw New Exception("ComSetup failed", Failure)
        Return Result
    End Function

    Private Shared Function ShowAndClick(ByVal DLA As String, ByVal DLB As String, ByVal Captions As List(Of String)) As DialogResult
        Dim Dialog As ComSetup = Program.Forms.ComSetup
        Dim Clicked As Boolean = False, Returned As Boolean = False
        ' Mono holds back a timer's ticks while its own Tick runs, so a second timer closes the
        ' message boxes that OK shows.
        Dim Driver As New System.Windows.Forms.Timer With {.Interval = 200}
        Dim Closer As New System.Windows.Forms.Timer With {.Interval = 200}
        AddHandler Closer.Tick, Sub()
                                    Dim Open(Application.OpenForms.Count - 1) As Form
                                    CType(Application.OpenForms, System.Collections.ICollection).CopyTo(Open, 0)
                                    For Each Other As Form In Open
                                        If Other IsNot Dialog And Other IsNot Program.Forms.MainForm Then
                                            Captions.Add(Other.Text)
                                            Other.Close()
                                        End If
                                    Next
                                End Sub
        AddHandler Driver.Tick, Sub()
                                    If Not Clicked Then
                                        Clicked = True
                                        Dialog.txtDLA.Text = DLA
                                        Dialog.txtDLB.Text = DLB
                                        Dialog.OK_Button.PerformClick()
                                        Returned = True
                                    ElseIf Returned And Dialog.Visible Then
                                        Dialog.Cancel_Button.PerformClick()
                                    End If
                                End Sub
        Closer.Start()
        Driver.Start()
        Try
            Return Dialog.ShowDialog()
        Finally
            Driver.Dispose()
            Closer.Dispose()
            Program.Forms.MainForm.MasterPort.Close()
            Program.Forms.ComSetup = Nothing
            Program.Forms.MainForm = Nothing
        End Try
    End Function

    Private Shared Function FindStubs() As String
        Dim Dir As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until Dir Is Nothing OrElse File.Exists(Path.Combine(Dir.FullName, "stubs", "start-device.sh"))
            Dir = Dir.Parent
        Loop
        If Dir Is Nothing Then Throw New FileNotFoundException("stubs/start-device.sh not found above " & AppDomain.CurrentDomain.BaseDirectory)
        Return Path.Combine(Dir.FullName, "stubs")
    End Function

    Private Shared Sub Run(ByVal FileName As String, ByVal Arguments As String)
        Using Child As Process = Process.Start(New ProcessStartInfo(FileName, Arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Child.StandardOutput.ReadToEnd()
            Child.WaitForExit()
            Assert.True(Child.ExitCode = 0, FileName & " " & Arguments & " failed with exit code " & Child.ExitCode)
        End Using
    End Sub

End Class
