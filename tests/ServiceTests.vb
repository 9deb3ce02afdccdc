'What the form's timers and the blocking service's files drive.
Public Class ServiceTests
    Inherits FormTest

    ''' <summary>
    ''' Two lists, Distractions at index 0 and Tools at index 1; Tools blocks only an application.
    ''' </summary>
    Private Const Lists As String = "Distractions@@@a.com@@@null@@@null@@@@Tools@@@null@@@C:/bin/sleep.exe@@@null"
    ''' <summary>
    ''' One idle timer entry: no end, no pomodoro, both flags false.
    ''' </summary>
    Private Const Idle As String = "null@@@null@@@false@@@false@@@null"

    ''' <summary>
    ''' The unpadded format the timer fields use.
    ''' </summary>
    Private Shared Function Stamp(time As DateTime) As String
        Return time.ToString("yyyy@M@d@H@m")
    End Function

    ''' <summary>
    ''' One schedule entry at position 0, for example a block from Monday 9:05 starts with "1@9@5".
    ''' </summary>
    Private Shared Function Block(start As DateTime, finish As DateTime, group As String, pomodoro As String) As String
        Return String.Join("@@@", "0", CInt(start.DayOfWeek) & start.ToString("@H@m"), CInt(finish.DayOfWeek) & finish.ToString("@H@m"), group, pomodoro)
    End Function

    <Fact>
    Public Sub AFeedbackFileIsLoadedShownSavedAndDeleted()
        ' The idle timer section is replaced by a timer that runs until 2030, so the first view
        ' shows a block.
        IO.File.WriteAllText(Config, Defaults.Replace("@@@@@" & Idle, "@@@@@2030@1@2@13@5@@@null@@@false@@@false@@@2026@1@1@1@1"))
        Dim form As ColdTurkey = Start()
        Assert.Contains("blocked until", Shown(form, "CT_timers_view"))
        Dim feedback As String = Path.Combine(Folder, "ctFeedback.pol")
        IO.File.WriteAllText(feedback, Defaults)
        ' The form reads ctFeedback.pol on its feedback timer, copies it over ct.pol and deletes
        ' it; 65 seconds leaves time for one tick.
        Pump(Function() Not IO.File.Exists(feedback), 65)
        Assert.Equal(Defaults, IO.File.ReadAllText(Config))
        Assert.Equal("Distractions: not blocked", Shown(form, "CT_timers_view"))
        Assert.Equal("Congratulations!", form.tray.BalloonTipTitle)
    End Sub

    <Fact>
    Public Sub OnlyAFreshHeartbeatShowsTheBlockedApplicationAlert()
        Dim form As ColdTurkey = Start()
        Dim heartbeat As String = Path.Combine(Folder, "process")
        ' Unix seconds, the format the heartbeat file carries.
        Dim unixNow As Long = CLng((DateTime.UtcNow - New DateTime(1970, 1, 1)).TotalSeconds)
        ' A heartbeat that is a minute old is deleted without an alert; only the current one below
        ' raises the balloon.
        IO.File.WriteAllText(heartbeat, CStr(unixNow - 60))
        Pump(Function() Not IO.File.Exists(heartbeat))
        Assert.Equal("", form.tray.BalloonTipTitle)
        IO.File.WriteAllText(heartbeat, CStr(unixNow))
        Pump(Function() Not IO.File.Exists(heartbeat))
        Assert.Equal("Application Blocked!", form.tray.BalloonTipTitle)
    End Sub

    <Fact>
    Public Sub EachMinuteAlertsTheBlocksThatStartEndOrChangePeriod()
        Dim now As DateTime = DateTime.Now
        ' The start of the next minute, or of the minute after it if fewer than 20 seconds remain,
        ' so that all six windows are open before target.
        Dim target As DateTime = now.Date.AddHours(now.Hour).AddMinutes(now.Minute + 1)
        If (target - now).TotalSeconds < 20 Then target = target.AddMinutes(1)
        Dim later As DateTime = target.AddHours(1)
        'timers, schedule, the alert's title and the group it names; A and B are one minute of work and one of break
        Dim cases As String()() = {
            New String() {Idle & "@@@@" & Idle, Block(target, later, "Distractions", "null"), "Your block started!", "Distractions"},
            New String() {Idle & "@@@@" & Idle, Block(target.AddHours(-1), target, "Tools", "null"), "Congratulations!", "Tools"},
            New String() {Stamp(later) & "@@@A@@@false@@@false@@@" & Stamp(target.AddMinutes(-1)) & "@@@@" & Idle, "null", "Break time!", "Distractions"},
            New String() {Idle & "@@@@" & Idle, Block(target.AddMinutes(-2), later, "Tools", "B"), "Time to start working!", "Tools"},
            New String() {Idle & "@@@@" & Idle, Block(target.AddMinutes(2), later, "Tools", "null"), "Two minute warning!", "Tools"},
            New String() {Idle & "@@@@" & Idle, Block(target.AddMinutes(2), later, "Frozen Turkey", "null"), "Two minute warning!", "Frozen Turkey"}}
        ' A sleep process runs for the whole test and is killed in Finally, even when an assertion
        ' fails.
        Dim sleeper As Process = Process.Start("sleep", "300")
        Try
            Dim forms As New List(Of ColdTurkey)
            For Each item As String() In cases
                ' Each window gets its own file, written just before its Start: the lists, the
                ' case's timers and schedule, one-minute pomodoro periods and the settings.
                IO.File.WriteAllText(Config, String.Join("@@@@@", Lists, item(0), item(1), "1@@@@1@@@@1@@@@1@@@@0@@@@0@@@@false", "true@@@@false@@@@null@@@@true@@@@true@@@@true@@@@5"))
                forms.Add(Start())
            Next
            ' Three seconds past target, each window's last balloon is compared with its case by
            ' index.
            Pump(Function() DateTime.Now > target.AddSeconds(3), 90)
            For i As Integer = 0 To cases.Length - 1
                Assert.Equal(cases(i)(2), forms(i).tray.BalloonTipTitle)
                Assert.Contains(cases(i)(3), forms(i).tray.BalloonTipText)
            Next
        Finally
            sleeper.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub ClosingHidesTheWindowInTheTrayOpenShowsItAgainAndAboutShowsABox()
        Dim form As ColdTurkey = Start()
        ' Closing hides the window in the tray instead of ending it.
        form.Close()
        Assert.False(form.Visible)
        Assert.True(form.tray.Visible)
        form.trayOpen.PerformClick()
        Assert.True(form.Visible)
        Assert.False(form.tray.Visible)

        Dim box As Form = Nothing
        ' The About box is modal, so PerformClick does not return until the box closes; this timer
        ' runs on the same message loop and closes the first open form other than the main window.
        Dim closer As New Timer With {.Interval = 200, .Enabled = True}
        AddHandler closer.Tick, Sub()
                                    box = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(open) open IsNot form)
                                    If box IsNot Nothing Then box.Close()
                                End Sub
        form.trayAbout.PerformClick()
        closer.Dispose()
        Assert.NotNull(box)

        'a close that the user did not ask for, as at logoff or shutdown, is not cancelled
        Dim exiting As New ComponentModel.CancelEventArgs()
        ' Exit sends a close that the user did not ask for; the form must not cancel it and must
        ' end up disposed.
        Application.Exit(exiting)
        Assert.False(exiting.Cancel)
        Assert.True(form.IsDisposed)
    End Sub

    <Fact>
    Public Sub AMalformedSettingsFileIsWrittenToTheErrorLog()
        ' The log is deleted first, so only the error from this Start can match.
        Dim log As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "logs", "error.log")
        If IO.File.Exists(log) Then IO.File.Delete(log)
        ' "broken" has no section separators. Start still gets a window with a loaded page, and
        ' the exception's type is written to the log.
        IO.File.WriteAllText(Config, "broken")
        Start()
        Assert.Contains("ArgumentOutOfRangeException", IO.File.ReadAllText(log))
    End Sub
End Class
