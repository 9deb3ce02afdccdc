Imports System.Globalization

'What the user does on the page, each through the form as the program joins them.
Public Class PageTests
    Inherits FormTest

    <Fact>
    Public Sub FirstStartShowsThePageAndWritesTheDefaults()
        ' The constructor removed ct.pol, so this is a first start and the form writes its own
        ' default lists and an idle timer section.
        Dim form As ColdTurkey = Start()
        Assert.StartsWith("Distractions@@@facebook.com@twitter.com@", Section(0))
        Assert.Equal("null@@@null@@@false@@@false@@@null", Section(1))
        ' Stats holds seven "d M yyyy,count" entries joined by "@", oldest first: days(0) is six
        ' days ago and days(6) is today.
        Dim days As String() = IO.File.ReadAllText(Stats).Split("@"c)
        Assert.Equal(7, days.Length)
        Assert.Equal(DateTime.Now.AddDays(-6).ToString("d M yyyy") & ",0", days(0))
        Assert.Equal(DateTime.Now.ToString("d M yyyy") & ",0", days(6))
        Assert.Contains("Now 0", Shown(form, "CT_dashboard_chart"))
        Assert.Contains("Distractions: facebook.com, twitter.com", Shown(form, "CT_lists_view"))
    End Sub

    <Fact>
    Public Sub TheDashboardResetsAMalformedFileAndRefreshesEveryTenSeconds()
        ' A single entry instead of seven, which Start must replace with seven zero days, as the
        ' pattern checks.
        IO.File.WriteAllText(Stats, "1 1 2020,5")
        Dim form As ColdTurkey = Start()
        Assert.Matches("^(\d+ \d+ \d+,0@){6}\d+ \d+ \d+,0$", IO.File.ReadAllText(Stats))
        ' Entry i has count i*10, so today (i=6) is 60 and yesterday is 50. The file changes after
        ' Start, so the chart shows it only after the form's ten-second refresh; 12 seconds leaves
        ' some margin.
        IO.File.WriteAllText(Stats, String.Join("@", Enumerable.Range(0, 7).Select(Function(day) DateTime.Now.AddDays(day - 6).ToString("d M yyyy") & "," & (day * 10))))
        Pump(Function() Shown(form, "CT_dashboard_chart").Contains("Now 60"), 12)
        Dim yesterday As DateTime = DateTime.Now.AddDays(-1)
        ' Yesterday's label is the day number followed by the invariant three-letter month name.
        Assert.Contains(yesterday.Day & " " & yesterday.ToString("MMM", CultureInfo.InvariantCulture) & " 50", Shown(form, "CT_dashboard_chart"))
    End Sub

    <Fact>
    Public Sub ListsAreAddedEditedAndRemovedWithTheirTimers()
        ' Defaults holds one list, Distractions, with the single site a.com.
        IO.File.WriteAllText(Config, Defaults)
        Dim form As ColdTurkey = Start()
        Type(form, "CT_lists_name", "Games")
        ' One site per line; the sites are saved joined by "@" and shown joined by ", ".
        Type(form, "CT_lists_websites", "steam.com" & vbLf & "twitch.tv")
        Type(form, "CT_lists_apps", "C:/Games/steam.exe")
        Click(form, "CT_lists_add")
        ' The new list is appended after "@@@@", and an idle timer entry is appended to Section(1)
        ' in the same position, so lists and timers line up by index.
        Assert.Equal("Distractions@@@a.com@@@null@@@null@@@@Games@@@steam.com@twitch.tv@@@C:/Games/steam.exe@@@null", Section(0))
        Assert.Equal("null@@@null@@@false@@@false@@@null@@@@null@@@null@@@false@@@false@@@null", Section(1))
        Assert.Contains("Games: steam.com, twitch.tv | C:/Games/steam.exe", Shown(form, "CT_lists_view"))

        Type(form, "CT_lists_select", "1")
        Type(form, "CT_lists_name", "Play")
        ' Blank websites are saved as "null".
        Type(form, "CT_lists_websites", "")
        Click(form, "CT_lists_save")
        Assert.EndsWith("@@@@Play@@@null@@@C:/Games/steam.exe@@@null", Section(0))

        Type(form, "CT_lists_select", "0")
        ' Removing index 0 drops both the list and its timer, so the Play list is left alone.
        Click(form, "CT_lists_remove")
        Assert.Equal("Play@@@null@@@C:/Games/steam.exe@@@null", Section(0))
        Assert.Equal("null@@@null@@@false@@@false@@@null", Section(1))
        ' A second window built only from the saved file must show the same view.
        Assert.Equal(Shown(form, "CT_lists_view"), Shown(Start(), "CT_lists_view"))
    End Sub

    <Fact>
    Public Sub ATimerBlocksAListUntilTheChosenTime()
        IO.File.WriteAllText(Config, Defaults)
        Dim form As ColdTurkey = Start()
        Type(form, "CT_timers_list", "0")
        Type(form, "CT_timers_date", "2030-01-02")
        Type(form, "CT_timers_time", "13:05")
        Type(form, "CT_timers_pomodoro", "B")
        Dim now As DateTime = DateTime.Now
        Click(form, "CT_timers_start")
        Dim timer As String() = Section(1).Split({"@@@"}, StringSplitOptions.None)
        ' The end time is stored as yyyy@M@d@H@m without zero padding, followed by the pomodoro
        ' letter and two flags. Field 4 is the time the timer was started.
        Assert.Equal({"2030@1@2@13@5", "B", "false", "false"}, timer.Take(4))
        Assert.Equal(now.ToString("yyyy@M@d@H@m"), timer(4))
        ' The view shows the end as d/M/yyyy HH:mm.
        Assert.Equal("Distractions: blocked until 2/1/2030 13:05 (pomodoro B)", Shown(form, "CT_timers_view"))
        Assert.Equal(Shown(form, "CT_timers_view"), Shown(Start(), "CT_timers_view"))
    End Sub

    <Fact>
    Public Sub WeeklyBlocksAreAddedAndRemoved()
        IO.File.WriteAllText(Config, Defaults)
        Dim form As ColdTurkey = Start()
        ' A schedule entry is its position, start day@H@m, end day@H@m, list and pomodoro. Days
        ' are numbered as in DayOfWeek, so 1 to 5 is shown as Monday to Friday.
        Type(form, "CT_schedule_list", "Frozen Turkey")
        Type(form, "CT_schedule_startDay", "1")
        Type(form, "CT_schedule_startTime", "9:00")
        Type(form, "CT_schedule_endDay", "5")
        Type(form, "CT_schedule_endTime", "17:30")
        Type(form, "CT_schedule_pomodoro", "A")
        Click(form, "CT_schedule_add")
        Type(form, "CT_schedule_list", "Distractions")
        ' "null" means no pomodoro, as in the saved entry.
        Type(form, "CT_schedule_pomodoro", "null")
        Click(form, "CT_schedule_add")
        Assert.Equal("0@@@1@9@0@@@5@17@30@@@Frozen Turkey@@@A@@@@1@@@1@9@0@@@5@17@30@@@Distractions@@@null", Section(2))
        Assert.Contains("Frozen Turkey: Monday 9:00 to Friday 17:30 (pomodoro A)", Shown(form, "CT_schedule_view"))
        Assert.Equal(Shown(form, "CT_schedule_view"), Shown(Start(), "CT_schedule_view"))

        ' After the first removal, the second entry becomes index 0. An empty schedule is saved as
        ' "null" and shown as nothing.
        Click(form, "CT_schedule_remove_0")
        Click(form, "CT_schedule_remove_0")
        Assert.Equal("null", Section(2))
        Assert.Equal("", Shown(form, "CT_schedule_view"))
    End Sub

    <Fact>
    Public Sub PomodoroMinutesAndNotificationSwitchesAreSaved()
        IO.File.WriteAllText(Config, Defaults)
        Dim form As ColdTurkey = Start()
        ' "" and "x" are both saved as 0; the last field, false, is left as in Defaults.
        Dim minutes As String() = {"25", "5", "50", "10", "", "x"}
        For i As Integer = 0 To 5
            Type(form, "CT_advanced_" & i, minutes(i))
        Next
        Click(form, "CT_advanced_save")
        Assert.Equal("25@@@@5@@@@50@@@@10@@@@0@@@@0@@@@false", Section(3))

        ' Only the fifth settings field changes from Defaults, from true to false.
        Type(form, "CT_settings_4", "false")
        Click(form, "CT_settings_save")
        Assert.Equal("true@@@@false@@@@null@@@@true@@@@false@@@@true@@@@5", Section(4))

        Dim again As ColdTurkey = Start()
        ' Reading "value" gives the field's current value, so these reads show that the new window
        ' filled its fields from the file.
        Assert.Equal("50", Page(again, "CT_advanced_2").GetAttribute("value"))
        Assert.Equal("false", Page(again, "CT_settings_4").GetAttribute("value"))
    End Sub

    <Fact>
    Public Sub ACodeIsPastedAndOnlyTheLicenceServerCanPassIt()
        Dim form As ColdTurkey = Start()
        Clipboard.SetText("ABC!23")
        ' A mouse-down on the code field pastes the clipboard text.
        Page(form, "CT_upgrade_code").RaiseEvent("onmousedown")
        Assert.Equal("ABC!23", Page(form, "CT_upgrade_code").GetAttribute("value"))
        ' "ABC!23" is rejected, as is "abc123" below.
        Click(form, "CT_upgrade_activate")
        Assert.Equal("That code could not be activated.", Shown(form, "CT_upgrade_result"))

        'the right form, but the licence server cannot be reached here
        Type(form, "CT_upgrade_code", "abc123")
        Click(form, "CT_upgrade_activate")
        Assert.Equal("That code could not be activated.", Shown(form, "CT_upgrade_result"))
        ' No key file is written and the status stays Free when activation fails.
        Assert.False(IO.File.Exists(Path.Combine(Folder, "ctKey.pol")))
        Assert.Equal("Free", Shown(form, "CT_pro"))
    End Sub
End Class
