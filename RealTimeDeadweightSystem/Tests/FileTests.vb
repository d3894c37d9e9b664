Imports Program = RealTimeDeadweightSystem.My.MyProject
Imports Settings = RealTimeDeadweightSystem.My.MySettings

''' <summary>
''' The program's files: Constants.Dat read at start, and the text report written from a .DAT.
''' </summary>
Public Class FileTests

    ''' <summary>
    ''' The ten header lines that open every .DAT the program records.
    ''' </summary>
    Private Shared ReadOnly Header() As String = {"Company: Acme", "Well Name: W-1", "Well Location: L", "Well License: 1", "Field: F", "Pool: P",
        "KB Elevation (m): 1", "CF Elevation (m): 2", "Technician: T", "Comments: C"}

    <Fact>
    Public Sub ConstantsDatChangesTheNamedConstantsWhateverTheirCase()
        Dim SavedDir As String = ProgramDir, SavedPsi As Double = CONST_PSI, SavedBar As Double = CONST_BAR
        ProgramDir = Path.Combine(Path.GetTempPath(), "rtds-constants-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(ProgramDir)
        ' The same name LoadConstantsFromFile builds (a backslash join, mapped by MONO_IOMAP=all).
        File.WriteAllLines(ProgramDir & "\Constants.Dat", {"Comment line", "{CONST_PSI},6.9", "{const_bar},50"})
        Try
            LoadConstantsFromFile()
            Assert.Equal(6.9, CONST_PSI)
            Assert.Equal(50.0, CONST_BAR)
        Finally
            CONST_PSI = SavedPsi
            CONST_BAR = SavedBar
            ProgramDir = SavedDir
        End Try
    End Sub

    ''' <summary>
    ''' View Report on a two-channel .DAT at a 4 s report rate: every second row, converted to
    ''' PSIG with two decimals, the checked header line with its colon at column 25.
    ''' </summary>
    <Fact>
    Public Sub ViewReportWritesTheChosenHeaderAndEverySecondRowInTheReportUnit()
        Dim Folder As String = Path.Combine(Path.GetTempPath(), "rtds-report-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)
        Dim DatFile As String = Path.Combine(Folder, "sample.DAT")
        File.WriteAllLines(DatFile, Header)
        File.AppendAllLines(DatFile, {"1", "2", "2", "PX2041,Tubing", "PX3187,Casing",
            "2026/12/15 10:00:00,689.4757,100,", "2026/12/15 10:00:02,700,110,", "2026/12/15 10:00:04,1378.9514,0,first", "2026/12/15 10:00:06,1,1,"})

        Program.Forms.MainForm.Show()       ' its Load fills SampleSeconds, as at the program's start
        Settings.Default.mySavePath = Folder
        Program.Forms.ReportOptions.txtReportFile.Text = DatFile
        Program.Forms.ReportOptions.Show()  ' its Load reads the file's header
        Program.Forms.ReportOptions.chkHeader2.Checked = True

        ' The report's SaveFileDialog takes its proposed name; the Notepad call after the file is
        ' written is not part of this test.
        Dim Accept As New Timer With {.Interval = 300}
        AddHandler Accept.Tick, Sub()
                                    Dim Open(Application.OpenForms.Count - 1) As Form
                                    CType(Application.OpenForms, System.Collections.ICollection).CopyTo(Open, 0)
                                    For Each Dialog As Form In Open
                                        If Dialog.AcceptButton IsNot Nothing And Not TypeOf Dialog Is ReportOptions Then Dialog.AcceptButton.PerformClick()
                                    Next
                                End Sub
        Accept.Start()
        Try
            Program.Forms.ReportOptions.btnViewReport.PerformClick()
        Catch ex As Exception When TypeOf ex Is FileNotFoundException Or TypeOf ex Is ArgumentException
        Finally
            Accept.Stop()
            Program.Forms.ReportOptions.Dispose()
            Program.Forms.MainForm.Close()
        End Try

        Dim Report() As String = File.ReadAllLines(Path.Combine(Folder, "PX2041_PX3187_" & Now.ToString("yyyyMMdd") & ".TXT"))
        Assert.Equal({"               Well Name: W-1",
                      "",
                      "Date/Time             Tubing(PSIG)  Casing(PSIG)     Comments",
                      "2026/12/15 10:00:00         100.00         14.50     ",
                      "2026/12/15 10:00:04         200.00          0.00     first"}, Report)
    End Sub

    ''' <summary>
    ''' A .DAT that fails to parse is closed again, so it can be moved or written while the
    ''' program runs: a bad index line in the header, then a bad pressure in a data row.
    ''' </summary>
    <Fact>
    Public Sub ReportFileIsReleasedWhenReadingItFails()
        Dim Folder As String = Path.Combine(Path.GetTempPath(), "rtds-badreport-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)
        Dim DatFile As String = Path.Combine(Folder, "bad.DAT")

        Program.Forms.MainForm.Show()       ' its Load fills SampleSeconds, as at the program's start
        Program.Forms.ReportOptions.txtReportFile.Text = DatFile
        Try
            File.WriteAllLines(DatFile, Header)
            File.AppendAllLines(DatFile, {"two", "2", "2", "PX2041,Tubing", "", "2026/12/15 10:00:00,689.4757,"})
            Assert.Throws(Of FormatException)(Sub() Program.Forms.ReportOptions.GetFileInfo())
            File.Open(DatFile, FileMode.Open, FileAccess.ReadWrite, FileShare.None).Close()

            ' The chart reads the rows that View Chart shows.
            File.WriteAllLines(DatFile, Header)
            File.AppendAllLines(DatFile, {"0", "2", "2", "PX2041,Tubing", "", "2026/12/15 10:00:00,high,"})
            Program.Forms.ReportOptions.GetFileInfo()
            Assert.Throws(Of FormatException)(Sub() Program.Forms.Report_Viewer.OpenFile())
            File.Open(DatFile, FileMode.Open, FileAccess.ReadWrite, FileShare.None).Close()
        Finally
            Program.Forms.Report_Viewer.Dispose()
            Program.Forms.ReportOptions.Dispose()
            Program.Forms.MainForm.Close()
        End Try
    End Sub

End Class
