Imports System.IO
Imports Xunit

' Jobs 1 to 3: start-up, its refusals, the window and the tray.
Public Class StartUpTests
    <Fact>
    Public Sub StartUpReadsTheConfigFilesAndGoesToTheTray()
        ' The expected sender, password, server and trade name are the values Reset prepares.
        ' mInterval is 900000 while the timer ticks every 600000, so the report interval and the
        ' tick period are separate settings.
        Reset("ELNOREL", "")
        Dim lForm = NewForm()
        Assert.Equal("sender@example.com", GetField(lForm, "mSendFrom"))
        Assert.Equal("secret", GetField(lForm, "mSendPwd"))
        Assert.Equal("smtp.gmail.com", GetField(lForm, "mMailType"))
        Assert.Equal("ELNOREL", GetField(lForm, "mTradeName"))
        Assert.Equal(900000, GetField(lForm, "mInterval"))
        Assert.Equal(18, GetField(lForm, "mMailTime"))
        Assert.Equal(600000, lForm.Timer.Interval)
        Assert.True(Directory.Exists(Folder & "/ErrLog"))
        Assert.Equal(FormWindowState.Minimized, lForm.WindowState)
        Assert.Equal("DorreTra " & gAppName & " is running !!!", lForm.NotifyIcon.BalloonTipText)
        lForm.Close()
    End Sub

    <Fact>
    Public Sub IntervalFileGivesHoursOfAtLeastOneAndTheMailHour()
        Reset("ELNOREL")
        ' Interval.txt holds the hours between attachment runs, then the mail hour. A zero
        ' interval comes back as 1, so the interval is raised to at least one hour, and the 9 is
        ' kept as the mail hour.
        File.WriteAllLines(Folder & "/Interval.txt", {"0", "9"})
        Dim lForm = NewForm()
        Assert.Equal(1, GetField(lForm, "mInterval"))
        Assert.Equal(9, GetField(lForm, "mMailTime"))
        lForm.Close()
    End Sub

    <Fact>
    Public Sub ServerDetailsSavesWhatConnectReadsAndConnectFailsWithNoServer()
        Reset("ELNOREL")
        ' With no saved file, everything asserted afterwards comes only from the four text boxes.
        File.Delete(Folder & "/ServerDetail.txt")
        Dim lDialog As New ServerDetails
        lDialog.Show()
        lDialog.txtServer.Text = "127.0.0.1"
        lDialog.txtDatabase.Text = "DayEnd"
        lDialog.txtUser.Text = "sa"
        lDialog.txtPassword.Text = "pw"
        lDialog.btnSave.PerformClick()
        ' Save writes one value per line, in the order server, database, user, password.
        Assert.Equal({"127.0.0.1", "DayEnd", "sa", "pw"}, File.ReadAllLines(Folder & "/ServerDetail.txt"))
        Assert.True(Connect())
        ' Port 1 on the loopback address has nothing listening, so Connect must report False
        ' rather than throw.
        File.WriteAllLines(Folder & "/ServerDetail.txt", {"127.0.0.1,1", "DayEnd", "sa", "pw"})
        Assert.False(Connect())
    End Sub

    ' The program itself, in a process of its own; Return answers any message box it shows.
    Private Function RunProgram(Optional lProxy As String = "") As Integer
        ' UseShellExecute must be False for EnvironmentVariables to reach the child process.
        Dim lStart As New ProcessStartInfo("mono", "DayEndMail.exe") With {.WorkingDirectory = Folder, .UseShellExecute = False}
        If lProxy <> "" Then lStart.EnvironmentVariables("http_proxy") = lProxy
        Using lProcess = Process.Start(lStart)
            ' Polls for up to 30 seconds. Each second the program is still running, a Return
            ' keypress dismisses whatever message box is open. A program that never exits is
            ' killed and gives -1, which can never match the 0 the tests expect.
            For i = 1 To 30
                If lProcess.WaitForExit(1000) Then Return lProcess.ExitCode
                Process.Start("xdotool", "key Return").WaitForExit()
            Next
            lProcess.Kill()
            Return -1
        End Using
    End Function

    <Fact>
    Public Sub StartUpEndsWithNoInternet()
        Reset("ELNOREL")
        ' A proxy on port 9 of the loopback address makes the connectivity check fail. The program
        ' must then log the message and exit normally with 0.
        Assert.Equal(0, RunProgram("http://127.0.0.1:9"))
        Assert.Equal("No Internet Connectivity !!!", File.ReadAllText(Folder & "/ErrLog/Errlog.txt"))
    End Sub

    <Fact>
    Public Sub StartUpRefusesAnEmptySenderOrPassword()
        Reset("ELNOREL")
        ' Sender.txt lines are sender, password and mail type. First the sender is blank, then the
        ' password, and each run must end on its own with code 0.
        File.WriteAllLines(Folder & "/Sender.txt", {"", "secret", "outlook"})
        Assert.Equal(0, RunProgram())
        File.WriteAllLines(Folder & "/Sender.txt", {"sender@example.com", "", "outlook"})
        Assert.Equal(0, RunProgram())
    End Sub

    <Fact>
    Public Sub WindowAndTray()
        Reset("ELNOREL")
        Dim lForm = NewForm()
        ' Run calls the private handler by name, with a left-button double click (2 clicks).
        Run(lForm, "NotifyIcon_MouseDoubleClick", lForm.NotifyIcon, New MouseEventArgs(MouseButtons.Left, 2, 0, 0, 0))
        Settle()
        Assert.Equal(FormWindowState.Normal, lForm.WindowState)
        ' Clearing the text first proves that minimizing sets the balloon text again.
        lForm.NotifyIcon.BalloonTipText = ""
        lForm.btnMinimize.PerformClick()
        Settle()
        Assert.Equal(FormWindowState.Minimized, lForm.WindowState)
        Assert.Equal("DorreTra " & gAppName & " is running !!!", lForm.NotifyIcon.BalloonTipText)
        lForm.btnCancel.PerformClick()
        Assert.True(lForm.IsDisposed)
        ' A fresh form is needed because Cancel disposed the first. The tray menu's first item
        ' must close this one the same way.
        lForm = NewForm()
        lForm.NotifyIcon.ContextMenu.MenuItems(0).PerformClick()
        Assert.True(lForm.IsDisposed)
    End Sub
End Class
