Imports FileChangeMonitor
Imports FileChgCtl

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' FileChangeMonitor (005) as the service control manager stand-in runs it, and FileChgCtl (004)
''' controlling it.
''' </summary>
Public Class ServiceTests
    Implements IDisposable

    ''' <summary>
    ''' Runs FileChangeMonitor as a real service and drives it through ServiceControlManager
    ''' commands and the FileChgCtl control screen, judging timed checks, summaries, custom
    ''' commands, pause and continue by the event log, the saved settings and received mail. xUnit
    ''' builds a new instance for each test, so each test gets its own ServiceRun folder, and
    ''' Dispose stops any host left running. Header builds settings whose SMTP server is the local
    ''' SmtpServer. IntervalRules covers the interval parsing and rescheduling that these timings
    ''' rest on.
    ''' </summary>
    Private ReadOnly Service As New ServiceRun

    Public Sub Dispose() Implements IDisposable.Dispose
        Service.Dispose()
    End Sub

    Private Function Header(ParamArray files() As MonitorFile) As MonitorHeader
        Return New MonitorHeader With {.SummaryAction = 1, .SummaryInterval = "1H", .NextSummary = Now.AddHours(1),
            .EmailToList = "ops@company.example", .EmailFrom = "ChgMon@company.example", .SMTPServer = "127.0.0.1", .Files = files}
    End Function

    <Fact> Public Sub InstallRecordsTheProjectInstallersNames()
        Assert.Equal("Installed ChangeMonitor (FileChangeMonitor)", Service.InstallOutput)
    End Sub

    ''' <summary>
    ''' No settings file exists before this Start, so the saved file shows the defaults: 15 s
    ''' monitoring, a 1M summary, and one file named like the exe with .txt, checked every 20S.
    ''' </summary>
    <Fact> Public Sub FirstStartWithoutSettingsSavesTheDefaultsOnStop()
        Service.Start()
        Service.Stop()
        Dim saved = Service.Settings
        Assert.Equal({15, 1}, {saved.MonitorIntervalSecs, saved.SummaryAction})
        Assert.Equal("1M", saved.SummaryInterval)
        Assert.Equal(Path.ChangeExtension(Service.Exe, ".txt"), saved.Files(0).Path)
        Assert.Equal("20S", saved.Files(0).CheckInterval)
    End Sub

    <Fact> Public Sub TimedCheckCountsAChangedFileAndRaisesTheAlarmForAnUnchangedOne()
        Dim written = Service.WatchedFile("written.txt")
        ' Backdating the recorded date by a minute makes the real write time differ, so this file
        ' counts as changed.
        written.LastFileDate = written.LastFileDate.AddMinutes(-1)
        Dim left = Service.WatchedFile("left.txt")
        ' Action 3 on the unchanged file is the one expected to both mail and log the alarm.
        left.AlarmAction = 3
        ' Both files fall due two seconds ahead, and a 1 s monitor interval picks them up within
        ' about a second.
        written.NextCheck = Now.AddSeconds(2)
        left.NextCheck = written.NextCheck
        Dim settings = Header(written, left)
        settings.MonitorIntervalSecs = 1
        Service.Settings = settings
        Using smtp As New SmtpServer
            Service.Start()
            ServiceRun.WaitFor(Function() smtp.Received().Contains("File not changed: left.txt"))
        End Using
        Service.Stop()
        Assert.Contains("File not changed: left.txt", Service.EventLog())
        ' A changed file leaves no log entry.
        Assert.DoesNotContain("written.txt", Service.EventLog())
        Dim files = Service.Settings.Files
        ' Expected counts: written succeeded once (1/0), left failed once (0/1).
        Assert.Equal({1, 0, 0, 1}, {files(0).SuccessCount, files(0).FailureCount, files(1).SuccessCount, files(1).FailureCount})
    End Sub

    <Fact> Public Sub TimedSummaryReportsEachFileThenResetsTheCounts()
        Dim watched = Service.WatchedFile("data.txt")
        watched.SuccessCount = 3
        watched.FailureCount = 2
        Dim settings = Header(watched)
        settings.MonitorIntervalSecs = 1
        settings.SummaryEnabled = True
        ' The summary falls due in two seconds and should log the 3/2 counts set above.
        settings.NextSummary = Now.AddSeconds(2)
        Service.Settings = settings
        Service.Start()
        ServiceRun.WaitFor(Function() Service.EventLog().Contains("File(1): data.txt, S/F: 3/2"))
        Service.Stop()
        Dim saved = Service.Settings
        Assert.Equal({0, 0}, {saved.Files(0).SuccessCount, saved.Files(0).FailureCount})
        ' After the summary NextSummary moves on by the 1H interval, so it lies more than 59
        ' minutes ahead.
        Assert.True(saved.NextSummary > Now.AddMinutes(59))
    End Sub

    <Fact> Public Sub CustomCommandsDoWhatOnCustomCommandSays()
        Dim watched = Service.WatchedFile("data.txt")
        watched.CheckInterval = "1S"
        ' An hour overdue with a 1S interval, so the unchanged file fails its checks at once.
        watched.NextCheck = Now.AddHours(-1)
        Service.Settings = Header(watched)
        Service.Start()
        Threading.Thread.Sleep(1100)
        ' Codes from 128 up are custom commands; the log expects them as CustomCommand 0 to 5.
        Service.Scm("128")
        Service.Scm("129")
        Service.Scm("129")
        ' Counts occurrences by splitting: two matches give three pieces, so 2. Both 129 summaries
        ' show 0/2, so a commanded summary leaves the counts alone.
        Assert.Equal(2, Service.EventLog().Split({"File(1): data.txt, S/F: 0/2"}, StringSplitOptions.None).Length - 1)
        Using smtp As New SmtpServer
            Service.Scm("130")
            ServiceRun.WaitFor(Function() smtp.Received().Contains("Check Email from CustomCommand=2"))
        End Using
        ' Absent until 131 is sent; the next 128 then logs this line.
        Assert.DoesNotContain("Checking 1 Files.", Service.EventLog())
        Service.Scm("131")
        Service.Scm("128")
        Assert.Contains("Checking 1 Files.", Service.EventLog())
        Service.Scm("132")
        Service.Scm("129")
        ' 132 is expected to clear the counts, so the following summary shows 0/0.
        Assert.Contains("File(1): data.txt, S/F: 0/0", Service.EventLog())
        Service.Settings = Header(Service.WatchedFile("other.txt"))
        ' 133 is expected to reload the settings rewritten just above, so the summary names
        ' other.txt.
        Service.Scm("133")
        Service.Scm("129")
        Assert.Contains("File(1): other.txt, S/F: 0/0", Service.EventLog())
        For i = 0 To 5
            Assert.Contains("Executed CustomCommand: " & i, Service.EventLog())
        Next
    End Sub

    <Fact> Public Sub PauseStopAndShutdownSaveTheSettingsAndContinueReloadsThem()
        Dim watched = Service.WatchedFile("data.txt")
        watched.NextCheck = Now.AddHours(-1)
        Service.Settings = Header(watched)
        Service.Start()
        ' Pausing saves the settings, which already hold the overdue check's failure.
        Assert.Equal("Paused", Service.Scm("pause"))
        Dim saved = Service.Settings
        Assert.Equal(1, saved.Files(0).FailureCount)
        saved.Files(0).NextCheck = Now.AddHours(-1)
        ' Due again and backdated, so the check after continue counts a success, proving continue
        ' reloaded the edited file.
        saved.Files(0).LastFileDate = saved.Files(0).LastFileDate.AddMinutes(-1)
        Service.Settings = saved
        Assert.Equal("Running", Service.Scm("continue"))
        Service.Stop()
        ' Stop saved both the earlier failure and the new success.
        Assert.Equal({1, 1}, {Service.Settings.Files(0).SuccessCount, Service.Settings.Files(0).FailureCount})
        Service.Start()
        Service.Scm("132")
        Assert.Equal("Stopped", Service.Scm("shutdown"))
        ' 132 cleared the counts, and shutdown saves them while leaving the service Stopped.
        Assert.Equal({0, 0}, {Service.Settings.Files(0).SuccessCount, Service.Settings.Files(0).FailureCount})
    End Sub

    ' The control screen as its Main creates it.
    Private Function OpenControlScreen() As frmControl
        Dim screen As New frmControl
        screen.Show()
        ' Lets pending window messages run, so the screen's load work fills its controls before
        ' tests read them.
        Application.DoEvents()
        Return screen
    End Function

    <Fact> Public Sub ControlScreenShowsTheServiceOnOpen()
        Service.Start()
        Using screen = OpenControlScreen()
            Assert.Equal("Service Name: ChangeMonitor" & vbCrLf & "Display Name: FileChangeMonitor" & vbCrLf & "Status: Running",
                         screen.Controls("lblControlInfo").Text)
        End Using
    End Sub

    <Fact> Public Sub RefreshStsFollowsTheServiceStopping()
        Service.Start()
        Using screen = OpenControlScreen()
            Service.Stop()
            ' The label keeps its old status until refresh is clicked.
            CType(screen.Controls("btnRefresh"), Button).PerformClick()
            Assert.EndsWith("Status: Stopped", screen.Controls("lblControlInfo").Text)
        End Using
    End Sub

    <Fact> Public Sub SendActionReachesTheRunningServiceOnly()
        Dim watched = Service.WatchedFile("data.txt")
        watched.SuccessCount = 3
        watched.FailureCount = 2
        Service.Settings = Header(watched)
        Service.Start()
        Using screen = OpenControlScreen()
            ' Item 4 is expected to act as 132 does: the 3/2 counts read 0/0 in the next summary.
            CType(screen.Controls("cboCommand"), ComboBox).SelectedIndex = 4
            CType(screen.Controls("btnAction"), Button).PerformClick()
            Service.Scm("129")
            Assert.Contains("Executed CustomCommand: 4", Service.EventLog())
            Assert.Contains("File(1): data.txt, S/F: 0/0", Service.EventLog())
            Service.Stop()
            Dim before = Service.EventLog()
            CType(screen.Controls("btnAction"), Button).PerformClick()
            ' With the service stopped, the click must add nothing to the log.
            Assert.Equal(before, Service.EventLog())
        End Using
    End Sub
End Class

''' <summary>
''' The interval rules that the checks and the summary rest on.
''' </summary>
Public Class IntervalRules
    <Fact> Public Sub ValidIntervalsGiveTheirTimeSpan()
        For Each interval In {("10S", New TimeSpan(0, 0, 10)), ("90M", New TimeSpan(1, 30, 0)), ("1H", New TimeSpan(1, 0, 0)), ("5D", New TimeSpan(5, 0, 0, 0))}
            Dim file As New MonitorFile With {.CheckInterval = interval.Item1}
            ' The text is kept as given, so 90M stays "90M" while its TimeSpan is 1 h 30 min.
            Assert.Equal(interval.Item1, file.CheckInterval)
            Assert.Equal(interval.Item2, file.CheckIntervalTimeSpan())
        Next
    End Sub

    <Fact> Public Sub BadIntervalsAreStoredEmptyAndGiveZero()
        ' Lowercase units, decimals, signs, blanks, a missing number, spaces and doubled units are
        ' all rejected.
        For Each interval In {"10s", "1.5H", "-5M", "", "H", "10 S", "10SS"}
            Dim settings As New MonitorHeader With {.SummaryInterval = interval}
            Assert.Equal("", settings.SummaryInterval)
            Assert.Equal(TimeSpan.Zero, settings.SummaryIntervalTimeSpan())
        Next
    End Sub

    <Fact> Public Sub NextCheckTimeKeepsTheScheduleOnTimeAndSkipsMissedChecksWhenLate()
        Dim monitor As New ChangeMonitor
        Dim last = Now.AddSeconds(-5)
        ' Five seconds after the last check and 20 s apart, the next check stays on schedule at
        ' last + 20 s.
        Assert.Equal(last.AddSeconds(20), monitor.NextCheckTime(last, TimeSpan.FromSeconds(20)))
        Dim late = monitor.NextCheckTime(Now.AddSeconds(-35), TimeSpan.FromSeconds(20))
        ' Starting 35 s late gives last + 20 = 15 s in the past, and keeping the old spacing would
        ' give 5 s ahead; the range instead expects about one interval from now, with missed
        ' checks skipped.
        Assert.InRange(late, Now.AddSeconds(19), Now.AddSeconds(20))
    End Sub
End Class
