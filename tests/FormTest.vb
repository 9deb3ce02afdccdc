<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

'Starts the form the way the program does and leaves the data folder and web\stats.pol as it found them.
Public MustInherit Class FormTest
    Implements IDisposable

    ''' <summary>
    ''' The data folder is shared by the whole machine, so the constructor empties it and Dispose
    ''' puts its files back; each test starts with no settings file unless it writes one itself.
    ''' </summary>
    Protected Shared ReadOnly Folder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Cold Turkey")
    Protected Shared ReadOnly Config As String = Path.Combine(Folder, "ct.pol")
    Protected Shared ReadOnly Stats As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "web", "stats.pol")
    ''' <summary>
    ''' A complete settings file that tests write before Start, so the form reads known sections
    ''' instead of writing its own first-start values; sections are joined by five @ signs.
    ''' </summary>
    Protected Const Defaults As String = "Distractions@@@a.com@@@null@@@null@@@@@null@@@null@@@false@@@false@@@null@@@@@null@@@@@0@@@@0@@@@0@@@@0@@@@0@@@@0@@@@false@@@@@true@@@@false@@@@null@@@@true@@@@true@@@@true@@@@5"
    ''' <summary>
    ''' The bytes of each file that existed before the test, keyed by path, written back in Dispose.
    ''' </summary>
    Private ReadOnly kept As New Dictionary(Of String, Byte())
    ''' <summary>
    ''' Every window that Start opens, so that Dispose can stop and dispose all of them.
    ''' </summary>
    Private ReadOnly forms As New List(Of ColdTurkey)

    Protected Sub New()
        Directory.CreateDirectory(Folder)
        ' Stats lies outside Folder, so it is added to the list. Missing files are skipped, so
        ' kept holds only files that existed.
        For Each file As String In Directory.GetFiles(Folder).Concat({Stats})
            If IO.File.Exists(file) Then
                kept(file) = IO.File.ReadAllBytes(file)
                IO.File.Delete(file)
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each form As ColdTurkey In forms
            ' The timers and the tray icon are turned off before Dispose, so nothing from this
            ' window keeps running or stays in the tray.
            form.feedbackTimer.Enabled = False
            form.alertTimer.Enabled = False
            form.timeWatchdog.Enabled = False
            form.tray.Visible = False
            form.Dispose()
        Next
        ' Everything the test wrote is deleted, Stats included, and then kept is written back; a
        ' file that was absent before stays absent.
        For Each file As String In Directory.GetFiles(Folder).Concat({Stats})
            IO.File.Delete(file)
        Next
        For Each pair As KeyValuePair(Of String, Byte()) In kept
            IO.File.WriteAllBytes(pair.Key, pair.Value)
        Next
    End Sub

    'a new window, once its page has loaded
    Protected Function Start() As ColdTurkey
        Dim form As New ColdTurkey()
        forms.Add(form)
        form.Show()
        ' The stub engine opens the page through BeginInvoke, so the page loads only while Pump
        ' runs DoEvents.
        Pump(Function() form.Visible And form.web.ReadyState = WebBrowserReadyState.Complete)
        Return form
    End Function

    ''' <summary>
    ''' Messages are processed every 20 ms until done is true or time runs out; the final assertion
    ''' fails the test on a timeout.
    ''' </summary>
    Protected Shared Sub Pump(done As Func(Of Boolean), Optional seconds As Integer = 10)
        Dim until As DateTime = DateTime.Now.AddSeconds(seconds)
        While Not done() And DateTime.Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Assert.True(done())
    End Sub

    Protected Shared Function Page(form As ColdTurkey, id As String) As HtmlElement
        Return form.web.Document.GetElementById(id)
    End Function

    Protected Shared Sub Type(form As ColdTurkey, id As String, value As String)
        ' For "value", the stub's Element.SetAttribute sets the field's current value rather than
        ' the attribute.
        Page(form, id).SetAttribute("value", value)
    End Sub

    Protected Shared Sub Click(form As ColdTurkey, id As String)
        ' FireEvent drops the "on" prefix, points window.external at the control's
        ' ObjectForScripting and dispatches a bubbling event, so the page's handler can call into
        ' the form.
        Page(form, id).RaiseEvent("onclick")
    End Sub

    Protected Shared Function Shown(form As ColdTurkey, id As String) As String
        Return Page(form, id).InnerText
    End Function

    'one section of ct.pol: 0 lists, 1 timers, 2 schedule, 3 advanced, 4 settings
    Protected Shared Function Section(index As Integer) As String
        ' An index past the last section throws, so a file with fewer sections fails the test
        ' here.
        Return IO.File.ReadAllText(Config).Split({"@@@@@"}, StringSplitOptions.None)(index)
    End Function
End Class
