Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Timers
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Environment
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

''' <summary>
''' The form hosts an HTML interface in a browser control and keeps the blocking configuration in
''' memory as lists, timers, schedule, advanced and settings. Load reads the key file, the stats
''' file and the config file. The first DocumentCompleted pushes that state into page scripts, and
''' the page calls back through ObjectForScripting into saveConfig and checkCode. Timer handlers
''' keep a software clock, poll the feedback, stats and process files, and raise tray balloon
''' alerts.
''' </summary>
Public Class ColdTurkey

    ''' <summary>
    ''' Bound by ordinal rather than by name. With PreserveSig False, a failing HRESULT is raised as
    ''' an exception instead of being returned.
    ''' </summary>
    <DllImport("shell32", EntryPoint:="#261", CharSet:=CharSet.Unicode, PreserveSig:=False)> _
    Public Shared Sub GetUserTilePath(ByVal username As String, ByVal whatever As UInteger, ByVal picpath As StringBuilder, ByVal maxLength As Integer)

    End Sub

    ''' <summary>
    ''' Returns the system's connected state. The flags written to Description are discarded by
    ''' checkConnection, which only uses the Boolean result.
    ''' </summary>
    <DllImport("wininet.dll", EntryPoint:="InternetGetConnectedState")> _
    Private Shared Function InternetGetConnectedState(ByRef Description As Integer, ByVal ReservedValue As Integer) As Boolean

    End Function

    Dim formMaximized As Boolean
    Dim formDragging As Boolean
    Dim formCursorDragPoint As Point
    Dim formPoint As Point

    Dim profileName As String
    Dim profilePicture As Image
    ''' <summary>
    ''' Set during Load when the key file holds a matching code, and later turned into a CT_setPro
    ''' call on the page.
    ''' </summary>
    Dim isPro As Boolean = False

    ''' <summary>
    ''' DocumentCompleted can fire more than once, so this flag limits the bulk push of state into
    ''' the page to the first complete document.
    ''' </summary>
    Private completedFlag As Boolean

    Private webVariables As Object

    ''' <summary>
    ''' Each entry is a record split on "@@@". Index 0 is the group name used in alerts, index 2
    ''' holds process entries joined by "@@", and saveConfigFile and DocumentCompleted both read
    ''' indices 0 to 3, so every record needs at least four fields.
    ''' </summary>
    Private lists As List(Of String())
    ''' <summary>
    ''' Each record has five fields. Index 0 is the end time and index 4 the start time, both as
    ''' "year@month@day@hour@minute", and index 1 is a letter A, B or C choosing a pomodoro pair in
    ''' advanced. alertTimer pairs each timer with the list at the same position.
    ''' </summary>
    Private timers As List(Of String())
    ''' <summary>
    ''' Each record has five fields. Indices 1 and 2 are start and end as "weekday@hour@minute" with
    ''' the weekday counted from Sunday as 0, index 3 is the group name, and index 4 is a pomodoro
    ''' letter or "null".
    ''' </summary>
    Private schedule As List(Of String())
    ''' <summary>
    ''' Seven values. Pairs 0/1, 2/3 and 4/5 are work and break minutes for pomodoro letters A, B
    ''' and C, and loadConfig turns a blank in the first six into "0".
    ''' </summary>
    Private advanced As String()
    ''' <summary>
    ''' Seven values. Index 4 equal to "true" enables block start and end alerts, index 5 equal to
    ''' "true" enables pomodoro alerts, and a blank index 6 is loaded as "0".
    ''' </summary>
    Private settings As String()
    ''' <summary>
    ''' Seven rows by two columns. Row 0 is six days ago and row 6 is today; column 0 holds the date
    ''' as "d M yyyy" and column 1 holds that day's count as text.
    ''' </summary>
    Private dashboardStats(6, 1) As String

    ''' <summary>
    ''' Last time read from getTime, kept with its sub-second part.
    ''' </summary>
    Private timeNowExact As DateTime
    ''' <summary>
    ''' Software clock truncated to whole seconds and advanced one second per alertTimer tick.
    ''' Schedule moments are built with zero seconds, so exact equality tests against them only work
    ''' because this value has no fraction.
    ''' </summary>
    Private timeNow As DateTime

    Private Sub ColdTurkey_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' SystemEvents is static and keeps a reference to this handler, so it is removed when the
        ' form closes.
        RemoveHandler Microsoft.Win32.SystemEvents.PowerModeChanged, AddressOf SystemEvents_PowerModeChanged

    End Sub

    ''' <summary>
    ''' While the machine sleeps, alertTimer stops adding seconds, so on resume the clock is re-read
    ''' from the time source.
    ''' </summary>
    Private Sub SystemEvents_PowerModeChanged(ByVal sender As Object, ByVal e As PowerModeChangedEventArgs)
        If e.Mode = PowerModes.Resume Then
            timeWatchdog_Elapsed(sender, Nothing)
        End If
    End Sub

    Private Sub timeWatchdog_Elapsed(ByVal sender As Object, ByVal e As ElapsedEventArgs) Handles timeWatchdog.Elapsed
        timeNowExact = getTime()
        ' Drops the fraction of a second: 12:30:45.678 loses 6,780,000 ticks (the remainder modulo
        ' TicksPerSecond) and becomes 12:30:45.000.
        timeNow = timeNowExact.AddTicks(-(timeNowExact.Ticks Mod TimeSpan.TicksPerSecond))
    End Sub

    Private Sub ColdTurkey_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        ' Only a close initiated by the user hides the window to the tray and cancels the close;
        ' other reasons such as system shutdown let the form close.
        If e.CloseReason = CloseReason.UserClosing Then
            Visible = False
            ShowInTaskbar = False
            tray.Visible = True
            e.Cancel = True
        End If

    End Sub

    Private Sub ColdTurkey_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        AddHandler Microsoft.Win32.SystemEvents.PowerModeChanged, AddressOf SystemEvents_PowerModeChanged
        ' Fills timeNow before anything else, because resetStatsFile below builds its dates from
        ' it.
        timeWatchdog_Elapsed(Me, Nothing)

        ' The form stays hidden until DocumentCompleted makes it visible, so the user does not see
        ' an empty browser area.
        Visible = False
        tray.Visible = False

        ' Major version 6 with a nonzero minor and a browser control below version 10 offers a
        ' download and then ends the process. Major 6 minor 0, or older, only shows a message and
        ' loading continues. Newer majors with an old control also only show a message. Any
        ' exception during these checks is swallowed, so a failed version query does not stop
        ' startup.
        Try
            'Browser control checking
            If (OSVersion.Version.Major = 6 And OSVersion.Version.Minor <> 0 And web.Version.Major < 10) Then
                Dim upgrade As MsgBoxResult = MsgBox("Sorry, you need to install Internet Explorer 10 or later to display Cold Turkey properly. Would you like to download the latest version now?", MsgBoxStyle.YesNo, "Cold Turkey")
                If upgrade = MsgBoxResult.Yes Then
                    Diagnostics.Process.Start("https://blocker.example/support/Version-IE/")
                End If
                End
            ElseIf OSVersion.Version.Major = 6 And OSVersion.Version.Minor = 0 Or OSVersion.Version.Major < 6 Then 'Windows Vista and older (not supported)
                MsgBox("Sorry, Cold Turkey does not support this version of Windows.", MsgBoxStyle.OkOnly, "Cold Turkey")
            ElseIf OSVersion.Version.Major > 6 And web.Version.Major < 10 Then
                MsgBox("Sorry, you need to install Internet Explorer 10 or later to display Cold Turkey properly. Please download it from the Microsoft website for your version of Windows.", MsgBoxStyle.OkOnly, "Cold Turkey")
            End If
        Catch ex As Exception
        End Try

        ' Waits while either migration marker file exists. The loop runs at most 10 rounds with
        ' 500 ms between them, about five seconds, and shows the notice only once; after the last
        ' round it continues whether or not the markers are gone. Any exception here ends the
        ' process.
        Try
            Dim migrationDone As Boolean = False
            Dim migrationNotified As Boolean = False
            Dim tries As Integer = 0
            While Not migrationDone And tries < 10
                Dim retry As Boolean = False
                tries += 1
                If IO.File.Exists("C:\ProgramData\Cold Turkey\ct.old.v1") Then
                    If Not migrationNotified Then
                        migrationNotified = True
                        MsgBox("Please wait while Cold Turkey migrates your settings to the new version...")
                    End If
                    retry = True
                End If
                If IO.File.Exists("C:\Windows\Temp\ct.old.v2") Then
                    If Not migrationNotified Then
                        migrationNotified = True
                        MsgBox("Please wait while Cold Turkey migrates your settings to the new version...")
                    End If
                    retry = True
                End If
                If retry = False Then
                    migrationDone = True
                Else
                    Thread.Sleep(500)
                End If
            End While
        Catch ex As Exception
            End
        End Try

        ' The key file is the one checkCode writes after a successful activation.
        If IO.File.Exists(GetFolderPath(SpecialFolder.CommonApplicationData) & "\Cold Turkey\ctKey.pol") Then
            Dim key As String = IO.File.ReadAllText(GetFolderPath(SpecialFolder.CommonApplicationData) & "\Cold Turkey\ctKey.pol")
            ' The patterns are unanchored, so the test passes when the file contains such a run of
            ' characters anywhere in its text.
            If Regex.IsMatch(key, "[A-Z0-9]{24}") Or Regex.IsMatch(key, "[A-Z0-9]{6}") Then
                isPro = True
            End If
        End If

        'load stats file
        If System.IO.File.Exists(Path.GetDirectoryName(System.Reflection.Assembly.GetEntryAssembly.Location) & "\web\stats.pol") Then


            Dim statsData As String = ""
            Dim statIndex As Integer = 0

            'loads into memory the report file
            Using fileStream As New FileStream(Path.GetDirectoryName(System.Reflection.Assembly.GetEntryAssembly.Location) & "\web\stats.pol", FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Using streamReader As New StreamReader(fileStream)
                    statsData = streamReader.ReadToEnd
                End Using
            End Using

            ' The text must contain seven date,count entries in sequence. If it does not, the file
            ' is rewritten with seven zero-count days ending today.
            If Regex.IsMatch(statsData, "[0-9\s]+,\d+@[0-9\s]+,\d+@[0-9\s]+,\d+@[0-9\s]+,\d+@[0-9\s]+,\d+@[0-9\s]+,\d+@[0-9\s]+,\d+") Then

                ' Each "@"-separated piece fills one row, the date part before the comma and the
                ' count after it.
                For Each day As String In Tools.Split(statsData, New String() {"@"})
                    dashboardStats(statIndex, 0) = Tools.Split(day, New String() {","})(0)
                    dashboardStats(statIndex, 1) = Tools.Split(day, New String() {","})(1)
                    statIndex += 1
                Next
            Else
                resetStatsFile()
            End If
        Else
            resetStatsFile()
        End If

        ' Passing feedback as False means a missing config file is replaced by defaults, which are
        ' also written to disk.
        loadConfig(GetFolderPath(SpecialFolder.CommonApplicationData) & "\Cold Turkey\ct.pol", False)


        web.Navigate(Path.GetDirectoryName(System.Reflection.Assembly.GetEntryAssembly.Location) & "\web\index.html")

        ' Exposes this form's public members, such as saveConfig and checkCode, to the page's
        ' script through window.external.
        web.ObjectForScripting = Me

    End Sub

    ''' <summary>
    ''' Builds seven zero-count entries for today and the six days before it, in that oldest-first
    ''' order. The entries are chained by concatenation, each string extending the previous one, so
    ''' dayfinal holds all seven. AddDays crosses month and year boundaries, so near the start of a
    ''' month the earlier entries carry the previous month and possibly the previous year.
    ''' </summary>
    Private Sub resetStatsFile()
        Dim dataDaySix, dataDayFive, dataDayFour, dataDayThree, dataDayTwo, dataDayOne, dayfinal As String
        dataDaySix = timeNow.AddDays(-6).Day.ToString() & " " & timeNow.AddDays(-6).Month.ToString() & " " & timeNow.AddDays(-6).Year.ToString() & ",0@"
        dataDayFive = dataDaySix & timeNow.AddDays(-5).Day.ToString() & " " & timeNow.AddDays(-5).Month.ToString() & " " & timeNow.AddDays(-5).Year.ToString() & ",0@"
        dataDayFour = dataDayFive & timeNow.AddDays(-4).Day.ToString() & " " & timeNow.AddDays(-4).Month.ToString() & " " & timeNow.AddDays(-4).Year.ToString() & ",0@"
        dataDayThree = dataDayFour & timeNow.AddDays(-3).Day.ToString() & " " & timeNow.AddDays(-3).Month.ToString() & " " & timeNow.AddDays(-3).Year.ToString() & ",0@"
        dataDayTwo = dataDayThree & timeNow.AddDays(-2).Day.ToString() & " " & timeNow.AddDays(-2).Month.ToString() & " " & timeNow.AddDays(-2).Year.ToString() & ",0@"
        dataDayOne = dataDayTwo & timeNow.AddDays(-1).Day.ToString() & " " & timeNow.AddDays(-1).Month.ToString() & " " & timeNow.AddDays(-1).Year.ToString() & ",0@"
        dayfinal = dataDayOne & timeNow.Day.ToString() & " " & timeNow.Month.ToString() & " " & timeNow.Year.ToString() & ",0"
        IO.File.WriteAllText(AppDomain.CurrentDomain.BaseDirectory & "\web\stats.pol", dayfinal)
        For statIndex As Integer = 0 To 6
            ' The "d M yyyy" format yields the same unpadded day, month and year separated by
            ' spaces that the concatenation above produces, so memory and file agree.
            dashboardStats(statIndex, 0) = timeNow.AddDays(statIndex - 6).ToString("d M yyyy")
            dashboardStats(statIndex, 1) = "0"
        Next

    End Sub

    ''' <summary>
    ''' Parses the config text: five sections joined by "@@@@@". Sections 0 to 2 are records joined
    ''' by "@@@@" whose fields are joined by "@@@", with "null" marking an empty section; sections 3
    ''' and 4 are flat values joined by "@@@@". Returns True only when the file existed and parsed.
    ''' With feedback False and no file, defaults are installed and saved; with feedback True and no
    ''' file, nothing changes. Exceptions are logged and False is returned, even if some sections
    ''' were already replaced.
    ''' </summary>
    Private Function loadConfig(settingFile As String, feedback As Boolean) As Boolean
        Try
            If IO.File.Exists(settingFile) Then

                Dim configString As String = ""

                Using fileStream As New FileStream(settingFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    Using streamReader As New StreamReader(fileStream)
                        configString = streamReader.ReadToEnd

                    End Using
                End Using


                ' Text with fewer than five sections makes a later mainList index throw, which the
                ' Catch below logs.
                Dim mainList As List(Of String) = Tools.Split(configString, New String() {"@@@@@"}).ToList

                lists = New List(Of String())
                Dim listsList As List(Of String) = Tools.Split(mainList(0), New String() {"@@@@"}).ToList

                ' A first record of "null" is how saveConfigFile writes an empty section, so it
                ' leaves the list empty rather than adding a one-field record.
                If listsList.Count > 0 And Not StrComp(listsList.FirstOrDefault, "null") = 0 Then
                    For Each item As String In listsList
                        lists.Add(Tools.Split(item, New String() {"@@@"}))
                    Next
                End If


                timers = New List(Of String())
                Dim timersList As List(Of String) = Tools.Split(mainList(1), New String() {"@@@@"}).ToList

                If timersList.Count > 0 And Not StrComp(timersList.FirstOrDefault, "null") = 0 Then
                    For Each item As String In timersList
                        timers.Add(Tools.Split(item, New String() {"@@@"}))
                    Next
                End If

                schedule = New List(Of String())
                Dim scheduleList As List(Of String) = Tools.Split(mainList(2), New String() {"@@@@"}).ToList

                If scheduleList.Count > 0 And Not StrComp(scheduleList.FirstOrDefault, "null") = 0 Then
                    For Each item As String In scheduleList
                        schedule.Add(Tools.Split(item, New String() {"@@@"}))
                    Next
                End If

                advanced = Tools.Split(mainList(3), New String() {"@@@@"}).ToArray

                settings = Tools.Split(mainList(4), New String() {"@@@@"}).ToArray

                ' Assumes at least seven settings; a shorter array throws here and is logged.
                If StrComp(settings(6), "") = 0 Then
                    settings(6) = "0"
                End If

                ' Only the first six advanced values, the work and break minutes, are defaulted to
                ' "0". The seventh keeps whatever text it had. Assigning array elements during For
                ' Each is allowed for arrays.
                Dim count As Integer
                count = 0
                For Each item As String In advanced
                    If StrComp(item, "") = 0 And count < 6 Then
                        advanced(count) = "0"
                    End If
                    count = count + 1
                Next


                Return True
            End If

            ' A missing main file leads to defaults, while a missing feedback file simply means
            ' there is nothing to apply.
            If Not feedback Then
                'no settings file yet, so start with the defaults
                lists = New List(Of String())
                timers = New List(Of String())
                schedule = New List(Of String())

                ' A single default group: its name, its websites joined by "@", and "null" for the
                ' process and fourth fields.
                lists.Add(New String() {"Distractions", "facebook.com@twitter.com@netflix.com@collegehumor.com@imgur.com@youtube.com@vimeo.com@buzzfeed.com@mashable.com@ebay.com@amazon.com@9gag.com@4chan.org@reddit.com@tumblr.com@pinterest.com@instagram.com@flickr.com@deviantart.com@stumbleupon.com@myspace.com@tagged.com@orkut.com@delicious.com", "null", "null"})
                ' Both time fields are "null", so alertTimer skips this default timer.
                timers.Add(New String() {"null", "null", "false", "false", "null"})
                ' Index 4 and index 5 are "true", so block alerts and pomodoro alerts start
                ' enabled.
                settings = New String() {"true", "false", "null", "true", "true", "true", "5"}
                advanced = New String() {"0", "0", "0", "0", "0", "0", "false"}

                If StrComp(settings(6), "") = 0 Then
                    settings(6) = "0"
                End If

                Dim defaultCount As Integer
                defaultCount = 0
                For Each item As String In advanced
                    If StrComp(item, "") = 0 And defaultCount < 6 Then
                        advanced(defaultCount) = "0"
                    End If
                    defaultCount = defaultCount + 1
                Next

                ' Writes the defaults so the next start reads a file instead of rebuilding them.
                saveConfigFile()

                ' Returns False even though defaults are now in place, so a True result always
                ' means a file was read.
                Return False
            End If

        Catch ex As Exception
            writeError(ex)
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Attached to the page's store element and opens the upgrade page in the default browser.
    ''' </summary>
    Private Sub web_StoreButton()
        Diagnostics.Process.Start("https://blocker.example/support/upgrade/")
    End Sub

    ''' <summary>
    ''' Runs on mousedown in the page's code field and hands the clipboard text to the page's paste
    ''' handler.
    ''' </summary>
    Private Sub web_CodeText()
        Dim code As String = Clipboard.GetText
        web.Document.InvokeScript("CT_upgrade_paste", New Object() {code})
    End Sub

    ''' <summary>
    ''' Called from page script. The code must be 24 or 6 characters long and contain only A-Z and
    ''' 0-9 after uppercasing, and only then is the activation server asked. Any response containing
    ''' "true" stores the uppercased key and reports pass to the page. If GetHTML fails it returns
    ''' "NULL", which does not contain lowercase "true", so the page is told fail. An exception
    ''' inside the Try sends the page no callback at all.
    ''' </summary>
    Public Sub checkCode(code As String)
        If (code.Length = 24 Or code.Length = 6) And isValid(code.ToUpper) Then
            Try
                Dim html As String
                html = GetHTML("https://blocker.example/activate/activate.php?v=pro&key=" & code.ToUpper)

                If html.Contains("true") Then
                    If Not Directory.Exists(GetFolderPath(SpecialFolder.CommonApplicationData) & "\Cold Turkey") Then
                        Directory.CreateDirectory(GetFolderPath(SpecialFolder.CommonApplicationData) & "\Cold Turkey")
                    End If
                    ' The key is stored uppercased so the Load-time pattern, which only accepts
                    ' A-Z and 0-9, recognises it.
                    IO.File.WriteAllText(GetFolderPath(SpecialFolder.CommonApplicationData) & "\Cold Turkey\ctKey.pol", code.ToUpper)
                    web.Document.InvokeScript("CT_upgrade", New Object() {"pass"})
                Else
                    web.Document.InvokeScript("CT_upgrade", New Object() {"fail"})
                End If
            Catch ex As Exception
            End Try
        Else
            web.Document.InvokeScript("CT_upgrade", New Object() {"fail"})
        End If


    End Sub

    ''' <summary>
    ''' Each character is checked against the allowed set. An empty string passes because the loop
    ''' never runs, so callers check the length first.
    ''' </summary>
    Public Shared Function isValid(code As String) As Boolean
        'a key may only contain upper case letters and digits
        Dim validKey As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789"

        Dim str As String

        ' With str declared as String, For Each over the code yields each Char converted to a
        ' one-character string.
        For Each str In code
            If Not validKey.Contains(str) Then
                Return False
            End If

        Next

        Return True


    End Function

    ''' <summary>
    ''' Returns the whole response body as text. It returns "NULL" when creating the request,
    ''' getting the response or reading it fails; a non-success HTTP status raises WebException from
    ''' GetResponse and also lands there.
    ''' </summary>
    Function GetHTML(ByVal strPage As String) As String

        Dim sHTML As String = "NULL"

        Try
            Dim wReq As HttpWebRequest = DirectCast(HttpWebRequest.Create(strPage), HttpWebRequest)
            Dim wResp As HttpWebResponse = DirectCast(wReq.GetResponse(), HttpWebResponse)
            Dim sIStream As StreamReader = New StreamReader(wResp.GetResponseStream())
            sHTML = sIStream.ReadToEnd()
        Catch e As Exception
        End Try

        Return sHTML

    End Function

    ''' <summary>
    ''' DocumentCompleted can fire for more than one document. The one-time setup sits behind
    ''' completedFlag, while Visible is set before the readiness check so the window appears on the
    ''' first completion.
    ''' </summary>
    Private Sub web_DocumentCompleted(ByVal sender As System.Object, ByVal e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Handles web.DocumentCompleted
        Try

            If completedFlag = True Then
                Exit Sub
            End If


            Visible = True

            'Anything after this line will only execute once when the form loads
            If web.Document IsNot Nothing And web.ReadyState = WebBrowserReadyState.Complete Then

                ' GetElementById returns Nothing when an element is missing. The resulting
                ' exception is logged below and completedFlag stays False, so a later completion
                ' event retries the setup.
                web.Document.GetElementById("CT_upgrade_store").AttachEventHandler("onclick", AddressOf web_StoreButton)
                web.Document.GetElementById("CT_upgrade_code").AttachEventHandler("onmousedown", AddressOf web_CodeText)

                If isPro Then
                    web.Document.InvokeScript("CT_setPro")

                End If

                Dim statIndex As Integer

                ' Each row's label is the day number with a three-letter month name in the
                ' invariant culture, so "5 11 yyyy" becomes "5 Nov". The row matching today's date
                ' on the system clock is labelled "Now". The current year is used only to build
                ' the month name.
                For statIndex = 0 To 6

                    Dim dayNumber As Integer = Integer.Parse(Tools.Split(dashboardStats(statIndex, 0), New String() {" "})(0))
                    Dim monthName As String = New DateTime(DateTime.Now.Year, CInt(Tools.Split(dashboardStats(statIndex, 0), New String() {" "})(1)), 1).ToString("MMM", System.Globalization.CultureInfo.InvariantCulture)
                    Dim dayMonth As String = dayNumber.ToString & " " & monthName

                    If (dayNumber = DateTime.Now.Day) And (Integer.Parse(Tools.Split(dashboardStats(statIndex, 0), New String() {" "})(1)) = DateTime.Now.Month) And Integer.Parse(Tools.Split(dashboardStats(statIndex, 0), New String() {" "})(2)) = DateTime.Now.Year Then
                        dayMonth = "Now"
                    End If

                    web.Document.InvokeScript("CT_dashboardSetChartData", New String() {statIndex.ToString, dayMonth, dashboardStats(statIndex, 1)})
                Next

                For Each item As String() In lists
                    ' Arrays compare by reference, so IndexOf gives each record its own position.
                    ' Each record needs at least four fields.
                    web.Document.InvokeScript("CT_listsSetData", New String() {CStr(lists.IndexOf(item)), item(0), item(1), item(2), item(3)})
                Next

                For Each item As String() In timers
                    web.Document.InvokeScript("CT_timersSetData", New String() {CStr(timers.IndexOf(item)), item(0), item(1), item(2), item(3), item(4)})
                Next

                For Each item As String() In schedule
                    ' Schedule records are sent without an index, and each needs at least five
                    ' fields.
                    web.Document.InvokeScript("CT_scheduleSetData", New String() {item(0), item(1), item(2), item(3), item(4)})
                Next


                web.Document.InvokeScript("CT_advancedSetData", New String() {advanced(0), advanced(1), advanced(2), advanced(3), advanced(4), advanced(5), advanced(6)})


                web.Document.InvokeScript("CT_settingsSetData", New String() {settings(0), settings(1), settings(2), settings(3), settings(4), settings(5), settings(6)})

                ' Set before the remaining calls, so an exception in them is logged without
                ' repeating the bulk push. In that case the draw calls that follow are skipped.
                completedFlag = True

                ' Applies any feedback file that appeared before the page was ready.
                feedback()

                updateStats()

                updateProcess()

                web.Document.InvokeScript("CT_dashboardDraw")
                web.Document.InvokeScript("CT_scheduleDraw")

            End If

        Catch ex As Exception
            writeError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Called from page script with a section number from 0 to 4 and that section's serialized text
    ''' in the same format as the config file. It replaces the in-memory section, asks the page to
    ''' refresh the views that depend on it, then rewrites the whole file. Any other index leaves
    ''' memory unchanged and just saves it again.
    ''' </summary>
    Public Sub saveConfig(index As Integer, webVariables As String)


        Select Case index
            Case 0  'lists
                Dim mainList As List(Of String) = Tools.Split(webVariables, New String() {"@@@@"}).ToList


                lists = New List(Of String())

                If mainList.Count > 0 And Not StrComp(mainList.FirstOrDefault, "null") = 0 Then
                    For Each item As String In mainList
                        lists.Add(Tools.Split(item, New String() {"@@@"}))
                    Next
                End If
                web.Document.InvokeScript("updateLists")
            Case 1
                'timers
                Dim mainList As List(Of String) = Tools.Split(webVariables, New String() {"@@@@"}).ToList


                timers = New List(Of String())

                If mainList.Count > 0 And Not StrComp(mainList.FirstOrDefault, "null") = 0 Then
                    For Each item As String In mainList
                        timers.Add(Tools.Split(item, New String() {"@@@"}))
                    Next
                End If

                ' Timer changes also refresh the advanced view, as schedule and advanced changes
                ' do.
                web.Document.InvokeScript("updateTimers")
                web.Document.InvokeScript("updateAdvanced")
            Case 2
                'schedule
                Dim mainList As List(Of String) = Tools.Split(webVariables, New String() {"@@@@"}).ToList
                schedule = New List(Of String())

                If mainList.Count > 0 And Not StrComp(mainList.FirstOrDefault, "null") = 0 Then
                    For Each item As String In mainList
                        schedule.Add(Tools.Split(item, New String() {"@@@"}))
                    Next
                End If

                web.Document.InvokeScript("updateAdvanced")
            Case 3
                'advanced
                advanced = Tools.Split(webVariables, New String() {"@@@@"}).ToArray
                web.Document.InvokeScript("updateAdvanced")
            Case 4
                'settings
                settings = Tools.Split(webVariables, New String() {"@@@@"}).ToArray
                ' Settings affect the dashboard, schedule, advanced and settings views, so all
                ' four are refreshed.
                web.Document.InvokeScript("updateDashboard")
                web.Document.InvokeScript("updateSchedule")
                web.Document.InvokeScript("updateAdvanced")
                web.Document.InvokeScript("updateSettings")
        End Select

        saveConfigFile()


    End Sub

    ''' <summary>
    ''' Serializes state in the exact layout loadConfig parses, writing "null" for an empty record
    ''' section. Records need at least four list fields and five timer or schedule fields, and
    ''' advanced and settings need seven values. Anything shorter throws before WriteAllText, so the
    ''' error is logged and the file is left as it was.
    ''' </summary>
    Public Sub saveConfigFile()
        Try
            Dim configPOL As String = ""
            If lists.Count > 0 Then
                For Each list As String() In lists
                    configPOL &= list(0) & "@@@" & list(1) & "@@@" & list(2) & "@@@" & list(3)
                    ' IndexOf compares arrays by reference, so "@@@@" is placed between records
                    ' but not after the last. Two groups therefore serialize as "first
                    ' record@@@@second record".
                    If lists.IndexOf(list) + 1 < lists.Count Then
                        configPOL &= "@@@@"
                    End If
                Next
            Else
                configPOL &= "null"
            End If

            configPOL &= "@@@@@" 'for list end ------------------------------------------------

            If timers.Count > 0 Then
                For Each timer As String() In timers
                    configPOL &= timer(0) & "@@@" & timer(1) & "@@@" & timer(2) & "@@@" & timer(3) & "@@@" & timer(4)
                    If timers.IndexOf(timer) + 1 < timers.Count Then
                        configPOL &= "@@@@"
                    End If
                Next
            Else
                configPOL &= "null"
            End If

            configPOL &= "@@@@@" 'for timer end ------------------------------------------------

            If schedule.Count > 0 Then
                For Each item As String() In schedule
                    configPOL &= item(0) & "@@@" & item(1) & "@@@" & item(2) & "@@@" & item(3) & "@@@" & item(4)
                    If schedule.IndexOf(item) + 1 < schedule.Count Then
                        configPOL &= "@@@@"
                    End If
                Next
            Else
                configPOL &= "null"
            End If


            configPOL &= "@@@@@" 'for schedule end ------------------------------------------------

            configPOL &= advanced(0) & "@@@@" & advanced(1) & "@@@@" & advanced(2) & "@@@@" & advanced(3) & "@@@@" & advanced(4) & "@@@@" & advanced(5) & "@@@@" & advanced(6)

            configPOL &= "@@@@@" 'for advanced end ------------------------------------------------


            configPOL &= settings(0) & "@@@@" & settings(1) & "@@@@" & settings(2) & "@@@@" & settings(3) & "@@@@" & settings(4) & "@@@@" & settings(5) & "@@@@" & settings(6)

            ' The whole file is replaced on every save. The folder is not created here, so a
            ' missing folder makes WriteAllText throw and the error is logged.
            IO.File.WriteAllText(GetFolderPath(SpecialFolder.CommonApplicationData) & "\Cold Turkey\ct.pol", configPOL)
        Catch ex As Exception
            writeError(ex)
        End Try


    End Sub

#Region "Systray Form Window"

    ''' <summary>
    ''' A right click only enables the context menu. A left click restores the window and takes the
    ''' icon out of the tray.
    ''' </summary>
    Private Sub tray_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tray.MouseClick
        If e.Button = Windows.Forms.MouseButtons.Right Then
            trayMenu.Enabled = True
        ElseIf e.Button = Windows.Forms.MouseButtons.Left Then
            tray.Visible = False
            Me.Visible = True
            Me.ShowInTaskbar = True
        End If

    End Sub
    ''' <summary>
    ''' End terminates the process without running FormClosing, which would otherwise cancel a user
    ''' close. Hiding the icon first removes it from the notification area.
    ''' </summary>
    Private Sub trayExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles trayExit.Click
        tray.Visible = False
        End
    End Sub

    Private Sub trayAbout_Click(sender As Object, e As EventArgs) Handles trayAbout.Click
        showInfo()
    End Sub

    Private Sub trayOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles trayOpen.Click
        tray.Visible = False
        Me.Visible = True
        Me.ShowInTaskbar = True
    End Sub
#End Region

    ''' <summary>
    ''' Uses the seconds of the software clock. Feedback is checked in the first three seconds of
    ''' each minute, stats on multiples of 10 seconds, and the process marker on multiples of 3
    ''' seconds.
    ''' </summary>
    Private Sub feedbackTimer_Elapsed(ByVal sender As Object, ByVal e As ElapsedEventArgs) Handles feedbackTimer.Elapsed

        Try
            If timeNow.Second >= 0 And timeNow.Second <= 2 Then
                feedback()
            End If

            If timeNow.Second Mod 10 = 0 Then
                ' updateStats pushes rows into the page without checking readiness itself, so the
                ' check is made here.
                If web.Document IsNot Nothing And web.ReadyState = WebBrowserReadyState.Complete Then
                    updateStats()
                End If
            End If

            If timeNow.Second Mod 3 = 0 Then
                updateProcess()
            End If
        Catch ex As Exception
            writeError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' When the feedback file parses, its contents replace all five in-memory sections. The page's
    ''' timer and settings views are then refreshed, and the file is deleted and merged into the
    ''' main config. An end-of-block alert follows when block alerts are enabled.
    ''' </summary>
    Private Sub feedback()

        If loadConfig(GetFolderPath(SpecialFolder.CommonApplicationData) & "\Cold Turkey\ctFeedback.pol", True) Then

            If web.Document IsNot Nothing And web.ReadyState = WebBrowserReadyState.Complete Then
                For Each timer As String() In timers
                    web.Document.InvokeScript("CT_timersSetData", New String() {CStr(timers.IndexOf(timer)), timer(0), timer(1), timer(2), timer(3), timer(4)})
                Next
                web.Document.InvokeScript("CT_settingsSetData", New String() {settings(0), settings(1), settings(2), settings(3), settings(4), settings(5), settings(6)})

                web.Document.InvokeScript("updateTimers")
                web.Document.InvokeScript("updateSettings")
                web.Document.InvokeScript("updateAdvanced")
            End If

            'The user is unblocked from the found block
            IO.File.Delete(GetFolderPath(SpecialFolder.CommonApplicationData) & "\Cold Turkey\ctFeedback.pol")
            saveConfigFile()

            If StrComp(settings(4), "true") = 0 Then
                alertEnd()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Re-reads the stats file using the same validation and reset rules as Load, then sends all
    ''' seven rows to the dashboard. Callers must make sure the document is ready before calling.
    ''' </summary>
    Private Sub updateStats()

        If System.IO.File.Exists(Path.GetDirectoryName(System.Reflection.Assembly.GetEntryAssembly.Location) & "\web\stats.pol") Then


            Dim statsData As String = ""
            Dim statIndex As Integer = 0

            'loads into memory the report file
            Using fileStream As New FileStream(Path.GetDirectoryName(System.Reflection.Assembly.GetEntryAssembly.Location) & "\web\stats.pol", FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Using streamReader As New StreamReader(fileStream)
                    statsData = streamReader.ReadToEnd
                End Using
            End Using

            If Regex.IsMatch(statsData, "[0-9\s]+,\d+@[0-9\s]+,\d+@[0-9\s]+,\d+@[0-9\s]+,\d+@[0-9\s]+,\d+@[0-9\s]+,\d+@[0-9\s]+,\d+") Then

                For Each day As String In Tools.Split(statsData, New String() {"@"})
                    dashboardStats(statIndex, 0) = Tools.Split(day, New String() {","})(0)
                    dashboardStats(statIndex, 1) = Tools.Split(day, New String() {","})(1)
                    statIndex += 1
                Next
            Else
                resetStatsFile()
            End If

        Else
            resetStatsFile()

        End If

        'update the dashboard graph

        For statIndex As Integer = 0 To 6

            ' The labels are built the same way as in DocumentCompleted, so the chart looks the
            ' same on its first draw and on refreshes.
            Dim dayNumber As Integer = Integer.Parse(Tools.Split(dashboardStats(statIndex, 0), New String() {" "})(0))
            Dim monthName As String = New DateTime(DateTime.Now.Year, CInt(Tools.Split(dashboardStats(statIndex, 0), New String() {" "})(1)), 1).ToString("MMM", System.Globalization.CultureInfo.InvariantCulture)
            Dim dayMonth As String = dayNumber.ToString & " " & monthName

            If (dayNumber = DateTime.Now.Day) And (Integer.Parse(Tools.Split(dashboardStats(statIndex, 0), New String() {" "})(1)) = DateTime.Now.Month) And Integer.Parse(Tools.Split(dashboardStats(statIndex, 0), New String() {" "})(2)) = DateTime.Now.Year Then
                dayMonth = "Now"
            End If

            web.Document.InvokeScript("CT_dashboardSetChartData", New String() {statIndex.ToString, dayMonth, dashboardStats(statIndex, 1)})
        Next


    End Sub

    ''' <summary>
    ''' The marker file holds a Unix time in seconds. An alert is shown only when the marker is at
    ''' most 11 seconds old; for example, written at 1000.0 and read at 1008.5 gives 8.5, which
    ''' alerts, while a read at 1012.0 does not. The file is then deleted, so each marker produces
    ''' at most one alert.
    ''' </summary>
    Private Sub updateProcess()
        If IO.File.Exists(GetFolderPath(SpecialFolder.CommonApplicationData) & "\Cold Turkey\process") Then
            'if this file exists, an app from process blocker has already been shut down
            'we need to create an alert in the system tray but only to the user once per app
            'shut down

            Dim lastHB As Double = 0.0
            ' Seconds since 1970-01-01 UTC, on the same scale as the value in the file.
            Dim nowHB As Double = (DateTime.UtcNow - New DateTime(1970, 1, 1, 0, 0, 0, 0)).TotalSeconds

            Using fs As New FileStream(GetFolderPath(SpecialFolder.CommonApplicationData) & "\Cold Turkey\process", FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Using sr As New StreamReader(fs)
                    lastHB = Double.Parse(sr.ReadToEnd)
                End Using
            End Using

            If nowHB - lastHB <= 11.0 Then
                alertApp()
            End If

            Try
                ' A failed delete is ignored, so the same marker can be seen again on the next
                ' poll.
                IO.File.Delete(GetFolderPath(SpecialFolder.CommonApplicationData) & "\Cold Turkey\process")
            Catch ex As Exception
            End Try

        End If
    End Sub

    Private Sub showInfo()
        MsgBox("Cold Turkey Blocker" & vbNewLine & "Version 2.1.4" & vbNewLine & "blocker.example" & vbNewLine & vbNewLine & "Use Cold Turkey to temporarily block websites and applications to get work done." & vbNewLine & vbNewLine & "Copyright (c) 2017. Example Vendor Ltd.")
    End Sub

    ''' <summary>
    ''' Every alert method fills the balloon title, text and icon and shows it for 6000 ms. The tray
    ''' icon must be visible for a balloon to appear, so it stays visible afterward, even alongside
    ''' an open window.
    ''' </summary>
    Private Sub alertApp()
        Dim message As String = "Cold Turkey blocked you from running an application because it was in your block list."

        '  Display an Info icon.
        tray.BalloonTipTitle = "Application Blocked!"
        tray.BalloonTipText = message
        tray.BalloonTipIcon = ToolTipIcon.Info

        '  Make the tray visible so the icons can be seen.
        tray.Visible = True

        tray.ShowBalloonTip(6000)

    End Sub

    ''' <summary>
    ''' Raised after a feedback file is applied, when settings index 4 is "true".
    ''' </summary>
    Private Sub alertEnd()
        Dim message As String = "Cold Turkey has unblocked you from a timer or locked schedule. You may need to restart your browser window for changes to take effect."

        '  Display an Info icon.
        tray.BalloonTipTitle = "Congratulations!"
        tray.BalloonTipText = message
        tray.BalloonTipIcon = ToolTipIcon.Info

        '  Make the tray visible so the icons can be seen.
        tray.Visible = True

        tray.ShowBalloonTip(6000)

    End Sub

    ''' <summary>
    ''' The group name is placed inside quotes in the message. The message is raised when the
    ''' pomodoro cycle reaches the break point.
    ''' </summary>
    Private Sub alertBreak(group As String)
        Dim message As String = "Cold Turkey has unblocked you from """ & group & """ for your pomodoro break period. You may need to restart your browser window for changes to take effect."

        '  Display an Info icon.
        tray.BalloonTipTitle = "Break time!"
        tray.BalloonTipText = message
        tray.BalloonTipIcon = ToolTipIcon.Info

        '  Make the tray visible so the icons can be seen.
        tray.Visible = True

        tray.ShowBalloonTip(6000)

    End Sub

    ''' <summary>
    ''' The counterpart of alertBreak, raised when the pomodoro cycle reaches its start point.
    ''' </summary>
    Private Sub alertWork(group As String)
        Dim message As String = "Cold Turkey has blocked you from """ & group & """ for your pomodoro work period."

        '  Display an Info icon.
        tray.BalloonTipTitle = "Time to start working!"
        tray.BalloonTipText = message
        tray.BalloonTipIcon = ToolTipIcon.Info

        '  Make the tray visible so the icons can be seen.
        tray.Visible = True

        tray.ShowBalloonTip(6000)

    End Sub

    Private Sub alertStartScheduledBlock(group As String)
        Dim message As String = "Cold Turkey has blocked you from """ & group & """ because your scheduled block period started. You may need to restart your browser window for changes to take effect."

        '  Display an Info icon.
        tray.BalloonTipTitle = "Your block started!"
        tray.BalloonTipText = message
        tray.BalloonTipIcon = ToolTipIcon.Info

        '  Make the tray visible so the icons can be seen.
        tray.Visible = True

        tray.ShowBalloonTip(6000)

    End Sub

    Private Sub alertEndScheduledBlock(group As String)
        Dim message As String = "Cold Turkey has unblocked you from """ & group & """ because your scheduled block period has ended. You may need to restart your browser window for changes to take effect."

        '  Display an Info icon.
        tray.BalloonTipTitle = "Congratulations!"
        tray.BalloonTipText = message
        tray.BalloonTipIcon = ToolTipIcon.Info

        '  Make the tray visible so the icons can be seen.
        tray.Visible = True

        tray.ShowBalloonTip(6000)

    End Sub

    ''' <summary>
    ''' Raised two minutes before a scheduled block when a process in the group's list is running.
    ''' </summary>
    Private Sub alertAppStarting(group As String)
        Dim message As String = "Cold Turkey will force quit an application you currently have open in group """ & group & "."" Please save your work."

        '  Display an Info icon.
        tray.BalloonTipTitle = "Two minute warning!"
        tray.BalloonTipText = message
        tray.BalloonTipIcon = ToolTipIcon.Info

        '  Make the tray visible so the icons can be seen.
        tray.Visible = True

        tray.ShowBalloonTip(6000)

    End Sub

    ''' <summary>
    ''' Raised two minutes before a block whose group name is the special frozen name.
    ''' </summary>
    Private Sub alertFrozen()
        Dim message As String = "Cold Turkey will automatically lock you out of your computer to enter ""Frozen Turkey"" mode in 2 mintues. Please save your work."

        '  Display an Info icon.
        tray.BalloonTipTitle = "Two minute warning!"
        tray.BalloonTipText = message
        tray.BalloonTipIcon = ToolTipIcon.Info

        '  Make the tray visible so the icons can be seen.
        tray.Visible = True

        tray.ShowBalloonTip(6000)

    End Sub

    ''' <summary>
    ''' Lets getTime skip the network query when the system reports no connection.
    ''' </summary>
    Private Function checkConnection() As Boolean

        Dim dwFlags As Integer

        Return InternetGetConnectedState(dwFlags, 0)

    End Function

    ''' <summary>
    ''' Asks an NTP server over UDP for the time, with a 48-byte request and a 2-second receive
    ''' timeout. It falls back to the local clock when offline or on any failure, such as DNS, a
    ''' timeout or a malformed reply.
    ''' </summary>
    Private Function getTime() As DateTime
        Dim ntpData(47) As Byte
        'LeapIndicator = 0 (no warning), VersionNum = 3 (IPv4 only), Mode = 3 (Client Mode)
        ntpData(0) = 27

        Try
            If checkConnection() Then

                ' Only the first resolved address is tried. The socket is IPv4, so a non-IPv4
                ' first address throws and the local clock is used.
                Dim addresses() As System.Net.IPAddress = System.Net.Dns.GetHostEntry("pool.ntp.org").AddressList
                Dim ipEndPoint As New System.Net.IPEndPoint(addresses(0), 123)

                Using socket As New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)

                    socket.ReceiveTimeout = 2000

                    socket.Connect(ipEndPoint)
                    socket.Send(ntpData)
                    socket.Receive(ntpData)
                    socket.Close()
                End Using

                ' Bytes 40 to 47 are the transmit timestamp in big-endian order: 32 bits of
                ' seconds since 1900, then a 32-bit fraction of a second.
                Dim intPart As ULong = CType(ntpData(40), ULong) << &H18 Or CType(ntpData(41), ULong) << &H10 Or CType(ntpData(42), ULong) << &H8 Or CType(ntpData(43), ULong)
                Dim fractPart As ULong = CType(ntpData(44), ULong) << &H18 Or CType(ntpData(45), ULong) << &H10 Or CType(ntpData(46), ULong) << &H8 Or CType(ntpData(47), ULong)

                ' Decimal keeps seconds times 1000 from overflowing. The fraction is scaled by
                ' 1000 over 2^32, so a fraction of 0x80000000 adds 500 ms.
                Dim milliseconds As Decimal = (intPart * CDec(1000)) + (fractPart * CDec(1000)) / CDec(&H100000000L)
                ' This DateTime has Unspecified kind, and ToLocalTime treats Unspecified as UTC,
                ' so the result is converted to local time.
                Dim networkTime As New DateTime(1900, 1, 1)
                networkTime = networkTime.AddMilliseconds(CLng(milliseconds))
                getTime = networkTime.ToLocalTime()

            Else
                Return DateTime.Now

            End If
        Catch ex As Exception
            Return DateTime.Now

        End Try

    End Function

    ''' <summary>
    ''' Advances the software clock by one second per tick and runs all the checks only when the
    ''' seconds reach 0, about once per clock minute.
    ''' </summary>
    Private Sub alertTimer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles alertTimer.Elapsed
        timeNow = timeNow.AddSeconds(1)
        If timeNow.Second = 0 Then

            Try
                'for each timer, notify when a pomodoro break or work period starts

                If timers.Count > 0 Then
                    Dim count = 0
                    For Each Timer As String() In timers

                        ' Only timers with both end and start times set are checked.
                        If Not StrComp(Timer(0), "null") = 0 And Not StrComp(Timer(4), "null") = 0 Then

                            Dim timeEndCurrent As String() = Tools.Split(Timer(0), New String() {"@"})
                            Dim timeStartCurrent As String() = Tools.Split(Timer(4), New String() {"@"})
                            Dim timeEnd As New DateTime(Integer.Parse(timeEndCurrent(0)), Integer.Parse(timeEndCurrent(1)), Integer.Parse(timeEndCurrent(2)), Integer.Parse(timeEndCurrent(3)), Integer.Parse(timeEndCurrent(4)), 0, 0)
                            Dim timeStart As New DateTime(Integer.Parse(timeStartCurrent(0)), Integer.Parse(timeStartCurrent(1)), Integer.Parse(timeStartCurrent(2)), Integer.Parse(timeStartCurrent(3)), Integer.Parse(timeStartCurrent(4)), 0, 0)

                            ' Pomodoro alerts apply only while the timer is still running.
                            If timeNow < timeEnd Then

                                If Not StrComp(Timer(1), "null") = 0 Then
                                    Select Case Timer(1)

                                        Case "A"
                                            ' Both durations must be nonzero for a cycle to exist.
                                            ' Position in the cycle is taken as a floored
                                            ' percentage. With 25 work and 5 break minutes, the
                                            ' total is 30; minute 25 gives floor(25/30*100) = 83,
                                            ' which equals the work share of 83, so a break alert
                                            ' fires. Minute 30 gives 0, so a work alert fires;
                                            ' this also happens at minute 0.
                                            If Not StrComp(advanced(0), "0") = 0 And Not StrComp(advanced(1), "0") = 0 Then
                                                Dim workTime As Integer = Integer.Parse(advanced(0))
                                                Dim breakTime As Integer = Integer.Parse(advanced(1))
                                                Dim totalTime As Integer = workTime + breakTime
                                                Dim minutesDifference As Integer = Convert.ToInt32(DateDiff(DateInterval.Minute, timeStart, timeNow))
                                                Dim moduloResult As Double = Math.Floor((minutesDifference Mod totalTime) / totalTime * 100)
                                                If moduloResult = Math.Floor(workTime / totalTime * 100) And StrComp(settings(5), "true") = 0 Then
                                                    ' Uses the list at the same position as this timer
                                                    ' for the group name, which assumes timers line up
                                                    ' with lists.
                                                    alertBreak(lists(count)(0))
                                                ElseIf moduloResult = 0 And StrComp(settings(5), "true") = 0 Then
                                                    alertWork(lists(count)(0))
                                                End If
                                            End If
                                        Case "B"
                                            If Not StrComp(advanced(2), "0") = 0 And Not StrComp(advanced(3), "0") = 0 Then
                                                Dim workTime As Integer = Integer.Parse(advanced(2))
                                                Dim breakTime As Integer = Integer.Parse(advanced(3))
                                                Dim totalTime As Integer = workTime + breakTime
                                                Dim minutesDifference As Integer = Convert.ToInt32(DateDiff(DateInterval.Minute, timeStart, timeNow))
                                                Dim moduloResult As Double = Math.Floor((minutesDifference Mod totalTime) / totalTime * 100)
                                                If moduloResult = Math.Floor(workTime / totalTime * 100) And StrComp(settings(5), "true") = 0 Then
                                                    alertBreak(lists(count)(0))
                                                ElseIf moduloResult = 0 And StrComp(settings(5), "true") = 0 Then
                                                    alertWork(lists(count)(0))
                                                End If
                                            End If
                                        Case "C"
                                            If Not StrComp(advanced(4), "0") = 0 And Not StrComp(advanced(5), "0") = 0 Then
                                                Dim workTime As Integer = Integer.Parse(advanced(4))
                                                Dim breakTime As Integer = Integer.Parse(advanced(5))
                                                Dim totalTime As Integer = workTime + breakTime
                                                Dim minutesDifference As Integer = Convert.ToInt32(DateDiff(DateInterval.Minute, timeStart, timeNow))
                                                Dim moduloResult As Double = Math.Floor((minutesDifference Mod totalTime) / totalTime * 100)
                                                If moduloResult = Math.Floor(workTime / totalTime * 100) And StrComp(settings(5), "true") = 0 Then
                                                    alertBreak(lists(count)(0))
                                                ElseIf moduloResult = 0 And StrComp(settings(5), "true") = 0 Then
                                                    alertWork(lists(count)(0))
                                                End If
                                            End If
                                    End Select
                                End If

                            End If
                        End If
                        count += 1
                    Next
                End If


                'for each scheduled block, check if it is equal to now and if it is, notify that it has been activated

                If schedule.Count > 0 Then
                    For Each item As String() In schedule

                        ' Schedule records without both start and end are ignored.
                        If Not StrComp(item(1), "null") = 0 And Not StrComp(item(2), "null") = 0 Then

                            Dim startTimeData As String() = Tools.Split(item(1), New String() {"@"})
                            Dim endTimeData As String() = Tools.Split(item(2), New String() {"@"})

                            ' Goes back to Sunday of the current week using DayOfWeek (Sunday is
                            ' 0), then forward by the stored weekday. On a Wednesday (3), a stored
                            ' 1 gives the Monday two days earlier.
                            Dim timeStart As DateTime = DateTime.Now.AddDays(0 - DateTime.Now.DayOfWeek).AddDays(Integer.Parse(startTimeData(0)))
                            Dim timeEnd As DateTime = DateTime.Now.AddDays(0 - DateTime.Now.DayOfWeek).AddDays(Integer.Parse(endTimeData(0)))
                            Dim timeStartExact As New DateTime(timeStart.Year, timeStart.Month, timeStart.Day, Integer.Parse(startTimeData(1)), Integer.Parse(startTimeData(2)), 0, 0)
                            Dim timeEndExact As New DateTime(timeEnd.Year, timeEnd.Month, timeEnd.Day, Integer.Parse(endTimeData(1)), Integer.Parse(endTimeData(2)), 0, 0)

                            ' Inside the block, the only checks are the start alert and pomodoro
                            ' alerts.
                            If timeNow >= timeStartExact And timeNow < timeEndExact Then

                                ' At the exact start minute, the start alert is shown and Exit For
                                ' stops checking any further schedule records this minute.
                                If timeNow = timeStartExact And StrComp(settings(4), "true") = 0 Then
                                    alertStartScheduledBlock(item(3))
                                    Exit For
                                End If

                                If Not StrComp(item(4), "null") = 0 Then

                                    Select Case item(4)

                                        Case "A"
                                            If Not StrComp(advanced(0), "0") = 0 And Not StrComp(advanced(1), "0") = 0 Then
                                                Dim workTime As Integer = Integer.Parse(advanced(0))
                                                Dim breakTime As Integer = Integer.Parse(advanced(1))
                                                Dim totalTime As Integer = workTime + breakTime
                                                ' Here the pomodoro cycle is counted from the
                                                ' block's start rather than from a timer's start,
                                                ' using the same percentage rule as the timers.
                                                Dim minutesDifference As Integer = Convert.ToInt32(DateDiff(DateInterval.Minute, timeStartExact, timeNow))
                                                Dim moduloResult As Double = Math.Floor((minutesDifference Mod totalTime) / totalTime * 100)
                                                If moduloResult = Math.Floor(workTime / totalTime * 100) And StrComp(settings(5), "true") = 0 Then
                                                    alertBreak(item(3))
                                                ElseIf moduloResult = 0 And StrComp(settings(5), "true") = 0 Then
                                                    alertWork(item(3))
                                                End If
                                            End If

                                        Case "B"
                                            If Not StrComp(advanced(2), "0") = 0 And Not StrComp(advanced(3), "0") = 0 Then
                                                Dim workTime As Integer = Integer.Parse(advanced(2))
                                                Dim breakTime As Integer = Integer.Parse(advanced(3))
                                                Dim totalTime As Integer = workTime + breakTime
                                                Dim minutesDifference As Integer = Convert.ToInt32(DateDiff(DateInterval.Minute, timeStartExact, timeNow))
                                                Dim moduloResult As Double = Math.Floor((minutesDifference Mod totalTime) / totalTime * 100)
                                                If moduloResult = Math.Floor(workTime / totalTime * 100) And StrComp(settings(5), "true") = 0 Then
                                                    alertBreak(item(3))
                                                ElseIf moduloResult = 0 And StrComp(settings(5), "true") = 0 Then
                                                    alertWork(item(3))
                                                End If
                                            End If
                                        Case "C"
                                            If Not StrComp(advanced(4), "0") = 0 And Not StrComp(advanced(5), "0") = 0 Then
                                                Dim workTime As Integer = Integer.Parse(advanced(4))
                                                Dim breakTime As Integer = Integer.Parse(advanced(5))
                                                Dim totalTime As Integer = workTime + breakTime
                                                Dim minutesDifference As Integer = Convert.ToInt32(DateDiff(DateInterval.Minute, timeStartExact, timeNow))
                                                Dim moduloResult As Double = Math.Floor((minutesDifference Mod totalTime) / totalTime * 100)
                                                If moduloResult = Math.Floor(workTime / totalTime * 100) And StrComp(settings(5), "true") = 0 Then
                                                    alertBreak(item(3))
                                                ElseIf moduloResult = 0 And StrComp(settings(5), "true") = 0 Then
                                                    alertWork(item(3))
                                                End If
                                            End If
                                    End Select
                                End If
                            ElseIf timeNow.AddMinutes(2) = timeStartExact Then
                                Dim groupCounter = 0
                                If Not StrComp(item(3), "Frozen Turkey") = 0 Then
                                    ' Finds the group's index by name. If no name matches,
                                    ' groupCounter equals lists.Count, and the indexing below
                                    ' throws and is logged.
                                    For Each group As String() In lists
                                        If StrComp(item(3), group(0)) = 0 Then
                                            Exit For
                                        Else
                                            groupCounter += 1
                                        End If
                                    Next
                                    ' Process entries are joined by "@@", and the first
                                    ' "@"-separated part of each entry is an executable path.
                                    Dim processList As List(Of String) = Tools.Split(lists(groupCounter)(2), New String() {"@@"}).ToList

                                    If Not StrComp(processList.FirstOrDefault, "null") = 0 Then

                                        Dim processes() As System.Diagnostics.Process = System.Diagnostics.Process.GetProcesses()

                                        For Each process As System.Diagnostics.Process In processes

                                            For Each programData As String In processList

                                                Dim programSplit() As String = Tools.Split(programData, New String() {"@"})

                                                ' A process matches when its name plus ".exe" ends
                                                ' the stored path, ignoring case, so a path ending
                                                ' "game.exe" matches a process named "game". Exit
                                                ' For only leaves the inner loop, so each matching
                                                ' running process raises its own alert.
                                                If programSplit(0).EndsWith(process.ProcessName & ".exe", System.StringComparison.CurrentCultureIgnoreCase) Then

                                                    alertAppStarting(item(3))
                                                    Exit For

                                                End If

                                            Next

                                        Next

                                    End If

                                Else
                                    alertFrozen()
                                End If
                            ElseIf timeNow = timeEndExact Then
                                If StrComp(settings(4), "true") = 0 Then
                                    alertEndScheduledBlock(item(3))
                                    Exit For
                                End If
                            End If

                        End If

                    Next
                End If

            Catch ex As Exception
                writeError(ex)
            End Try

        End If
    End Sub


    ''' <summary>
    ''' Appends a time-stamped entry to error.log in a logs folder under the base directory,
    ''' creating the folder if needed. If writing fails, the logging failure is printed to the
    ''' console instead.
    ''' </summary>
    Private Sub writeError(e As Exception)
        Try
            If Directory.Exists(AppDomain.CurrentDomain.BaseDirectory & "\logs") Then
                Using writer As New StreamWriter(AppDomain.CurrentDomain.BaseDirectory() & "\logs\error.log", True)
                    writer.WriteLine("Cold Turkey [" & Now & "]" & ControlChars.NewLine & e.ToString)
                End Using
            Else
                Directory.CreateDirectory(AppDomain.CurrentDomain.BaseDirectory & "\logs")
                Using writer As New StreamWriter(AppDomain.CurrentDomain.BaseDirectory() & "\logs\error.log", True)
                    writer.WriteLine("Cold Turkey [" & Now & "]" & ControlChars.NewLine & e.ToString)
                End Using
            End If
        Catch ex As Exception
            Console.WriteLine("Cold Turkey [" & Now & "]" & ControlChars.NewLine & ex.ToString)
        End Try
    End Sub

End Class
