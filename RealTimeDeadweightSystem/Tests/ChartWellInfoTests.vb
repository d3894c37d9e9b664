Imports Program = RealTimeDeadweightSystem.My.MyProject
Imports Settings = RealTimeDeadweightSystem.My.MySettings

''' <summary>
''' Chart/Well Setup opened from the main form, as the program shows it.
''' </summary>
Public Class ChartWellInfoTests

    <Fact>
    Public Sub CancelPutsBackTheSampleRateChosenInTheDialog()
        Program.Forms.MainForm.Show()       ' its Load fills SampleSeconds and the live rate
        Dim OpenIndex As Integer = Settings.Default.mySampleIndex
        Dim OpenRate As Integer = iSampleRate
        Try
            Program.Forms.ChartWellInfo.Show()
            Program.Forms.ChartWellInfo.cboSampleRate.SelectedIndex = (OpenIndex + 1) Mod Program.Forms.ChartWellInfo.cboSampleRate.Items.Count
            Assert.NotEqual(OpenRate, iSampleRate)
            Program.Forms.ChartWellInfo.btnCancel.PerformClick()

            Assert.Equal(OpenRate, iSampleRate)
            Assert.Equal(OpenIndex, Settings.Default.mySampleIndex)
        Finally
            Program.Forms.MainForm.Close()
        End Try
    End Sub

End Class
