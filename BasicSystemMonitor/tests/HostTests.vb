''' <summary>
''' The host's calls, through InLibraryIntermediary as the bridge hands it to the host.
''' </summary>
Public Class HostTests
    Implements IDisposable

    ''' <summary>
    ''' Added to the trace in the constructor, so these tests read trace lines such as the host's 'A
    ''' plugin has sent the following message' and 'has fired the' lines.
    ''' </summary>
    Private ReadOnly Log As New PluginLog
    Private ReadOnly Host As New InLibraryIntermediary

    Public Sub New()
        Trace.Listeners.Add(Log)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' This runs before the listener is removed, so its lines still reach this test's log. It
        ' also runs in tests that never call Startup.
        Host.Shutdown()
        Trace.Listeners.Remove(Log)
    End Sub

    ''' <summary>
    ''' Starts the plugin and waits for the first scan's last event.
    ''' </summary>
    Private Sub StartAndScan(ByVal ExcludedDrives As String, ByVal AlarmLimit As String)
        SetSettings(ExcludedDrives, AlarmLimit)
        Host.Startup()
        ' 'MESSAGE_ matches both MESSAGE_OK and MESSAGE_ALARM, so the wait ends on the scan's last
        ' event whichever way the limit falls.
        Assert.NotNull(Log.WaitFor("'MESSAGE_"))
    End Sub

    <Fact>
    Public Sub StartupInitializesAndFiresChangeEvents()
        ' No drive can be more than 100% used, so a limit of 100 makes the scan end in MESSAGE_OK.
        StartAndScan("", "100")

        ' A wait of 0 seconds only searches lines already logged, and StartAndScan has already
        ' waited for the scan to end.
        Assert.NotNull(Log.WaitFor("A plugin has sent the following message:  'System Monitor plugin initializing.'", 0))
        Assert.NotNull(Log.WaitFor("Monitor Count:  " & Screen.AllScreens.Length, 0))
        Assert.NotNull(Log.WaitFor("The plugin 'System Monitor' has fired the 'DISKUSAGESTATISTICSGRAPHCHANGE' event", 0))
        Assert.NotNull(Log.WaitFor("The plugin 'System Monitor' has fired the 'DISKUSAGESTATISTICSTEXTCHANGE' event", 0))
        Assert.NotNull(Log.WaitFor("'MESSAGE_OK'", 0))
    End Sub

    <Fact>
    Public Sub DiskUsageTextDescribesThisMachinesDrives()
        StartAndScan("", "100")
        Dim Drive As IO.DriveInfo = ListedDrives()(0)
        Dim Used As Long = PercentUsed(Drive)

        Dim Text As String = Host.GetDiskUsageText()

        ' For a drive at 37% used, the sentence reads 'is at 37% of capacity (63% remaining).
        ' There are '.
        Dim Sentence As String = "The " & Drive.Name & " drive (" & Drive.VolumeLabel & ") is at " & Used & "% of capacity (" & (100 - Used) & "% remaining).  There are "
        Assert.Contains(Sentence, Text)
        ' After a split on spaces, Figures(0) is the free space in GB, and Figures(3) and
        ' Figures(4) are '(of' and the total. For example, 476940 MB gives '(of 465.76'.
        Dim Figures As String() = Text.Substring(Text.IndexOf(Sentence) + Sentence.Length).Split(" "c)
        ' The 0.1 GB margin allows for rounding and for free space changing between the scan and
        ' this read.
        Assert.InRange(CDbl(Figures(0)), FreeMB(Drive) / 1024 - 0.1, FreeMB(Drive) / 1024 + 0.1)
        Assert.Equal("(of " & Format(CSng(TotalMB(Drive) / 1024), "###0.00"), Figures(3) & " " & Figures(4))
    End Sub

    <Fact>
    Public Sub DiskUsageGraphWaitsForTheScanThenShowsTheDrivesAndIsSaved()
        SetSettings("", "100")
        Host.Startup()

        ' This is read before the first scan ends, so a 1024x750 white placeholder is expected,
        ' with no DarkSlateGray in it.
        Dim Placeholder As Bitmap = Host.GetDiskUsageGraph()
        Assert.Equal(New Size(1024, 750), Placeholder.Size)
        Assert.True(Shows(Placeholder, Color.White))
        Assert.False(Shows(Placeholder, Color.DarkSlateGray))

        Assert.NotNull(Log.WaitFor("'MESSAGE_"))
        Dim Graph As Bitmap = Host.GetDiskUsageGraph()
        Assert.Equal(New Size(1024, 750), Graph.Size)
        Assert.True(Shows(Graph, Color.DarkSlateGray))
        Using Saved As New Bitmap("diskusageimage.bmp")
            Assert.Equal(Graph.Size, Saved.Size)
            Assert.True(Shows(Saved, Color.DarkSlateGray))
        End Using
    End Sub

    <Fact>
    Public Sub ExcludedDriveLeavesTextGraphAndCount()
        StartAndScan("", "100")
        Dim Drive As IO.DriveInfo = ListedDrives()(0)
        ' If the first drive is 'D:\', the list is 'C,D'. The test expects no listed drive to
        ' remain after this, so the count falls to 0.
        Dim List As String = "C," & Drive.Name.Substring(0, 1)
        ' Clearing the log means the waits below see only the rescan that the new list brings.
        Log.Clear()

        Host.SetExcludeList(List)

        Assert.NotNull(Log.WaitFor("'DRIVECOUNTCHANGE' event, and supplied event data of 'Total Disks:  0'"))
        Assert.Equal(List, Setting("EXCLUDED_DRIVES"))
        Assert.DoesNotContain("The " & Drive.Name & " drive", Host.GetDiskUsageText())
        Assert.False(Shows(Host.GetDiskUsageGraph(), Color.DarkSlateGray))
    End Sub

    <Fact>
    Public Sub AlarmLimitIsStoredAsTheLimitAndRaisesTheAlarm()
        StartAndScan("Q", "100")
        Log.Clear()

        ' With a limit of 0, any drive with space in use is over the limit. The alarm's data
        ' begins with the first listed drive's name.
        Host.SetAlarmLimit(0)
        Assert.Contains("supplied event data of '" & ListedDrives()(0).Name, Log.WaitFor("'MESSAGE_ALARM'"))

        Log.Clear()
        Host.SetAlarmLimit(100)
        Assert.NotNull(Log.WaitFor("'MESSAGE_OK'"))
        Assert.Equal("100", Setting("FREE_SPACE_ALARM_LIMIT"))
        Assert.Equal("Q", Setting("EXCLUDED_DRIVES"))
    End Sub

    <Fact>
    Public Sub DispatchWritesMessagesAndEventsToTheTrace()
        Host.Dispatch_PluginMessage("hello")
        Assert.Equal("", Host.Dispatch_PluginEvent("src", "TEST", "data"))
        Host.Dispatch_PluginEvent("src", "OTHER", "more")
        ' A bare Object as the message is expected to be traced as 'An exception has been thrown.'
        ' rather than fail the test.
        Host.Dispatch_PluginMessage(New Object)

        Assert.NotNull(Log.WaitFor("A plugin has sent the following message:  'hello'", 0))
        Assert.NotNull(Log.WaitFor("The plugin 'src' has fired the 'TEST' event, and supplied event data of 'data'", 0))
        Assert.NotNull(Log.WaitFor("Test!", 0))
        Assert.NotNull(Log.WaitFor("The event was not recognized.", 0))
        Assert.NotNull(Log.WaitFor("An exception has been thrown.", 0))
    End Sub

    <Fact>
    Public Sub ShutdownEndsTheWorker()
        StartAndScan("", "100")

        Host.Shutdown()
        Assert.NotNull(Log.WaitFor("A plugin has sent the following message:  'System Monitor plugin shutting down.'", 0))

        ' Once the current pass is over, a pushed rescan no longer comes.
        Threading.Thread.Sleep(3000)
        ' After the sleep, clearing the log drops any line from a pass that was still running.
        Log.Clear()
        Host.SetAlarmLimit(0)
        ' While the worker runs, SetAlarmLimit brings a MESSAGE_ event. Five seconds with none
        ' show the worker has stopped.
        Assert.Null(Log.WaitFor("'MESSAGE_", 5))
    End Sub

End Class
