Imports System.IO

''' <summary>
''' Plugin's public calls, with the callbacks that a host hands to Initialize.
''' </summary>
Public Class PluginTests
    Implements IDisposable

    ''' <summary>
    ''' Only RegisteredEventIsQueuedAndLoggedByTheWorker adds this log as a trace listener. The
    ''' other tests read only what the callbacks write.
    ''' </summary>
    Private ReadOnly Log As New PluginLog
    Private ReadOnly Monitor As New Plugin

    Public Sub Dispose() Implements IDisposable.Dispose
        ' In tests that never call Initialize, the stored message callback is Nothing. The call
        ' throws, ReportException handles it, and Shutdown returns False, so Dispose itself does
        ' not throw.
        Monitor.Shutdown()
        Trace.Listeners.Remove(Log)
    End Sub

    ''' <summary>
    ''' Starts the plugin with no delay and waits for the first scan's last event.
    ''' </summary>
    Private Sub StartAndScan(Optional ByVal Host As String = "sage", Optional ByVal LastEvent As String = "EVENT MESSAGE_")
        ' Both values must be set before Initialize, because Initialize copies them into the event
        ' manager only once.
        Monitor.SetStartupDelay(0)
        Monitor.SetPluginHost(Host)
        ' OnEvent logs each event as 'EVENT name=data', which is the form the WaitFor searches
        ' below look for.
        Assert.True(Monitor.Initialize(Log.OnMessage, Log.OnEvent))
        ' This call only sets the event manager's flag.
        ' RefreshDataRescansAndChangeEventsFollowTheSwitch shows that the CHANGE events depend on
        ' it.
        Monitor.StartFiringDiskUsageStatisticsChange()
        Assert.NotNull(Log.WaitFor(LastEvent))
    End Sub

    Private Function Rescan() As String
        ' Clearing before RefreshData means the line returned comes from the pushed rescan, not
        ' the startup scan.
        Log.Clear()
        Assert.True(Monitor.RefreshData())
        Return Log.WaitFor("EVENT MESSAGE_")
    End Function

    <Fact>
    Public Sub RegisteredEventIsQueuedAndLoggedByTheWorker()
        ' The worker's 'has been received' line is looked for on the trace, so this test attaches
        ' the log there.
        Trace.Listeners.Add(Log)
        StartAndScan()

        ' RegisterEvent never assigns its result, so it returns 0.
        Assert.Equal(0, Monitor.RegisterEvent("PING", "pong"))

        Assert.NotNull(Log.WaitFor("Event 'PING' with data of 'pong' has been received."))
    End Sub

    <Fact>
    Public Sub EnumerateMonitorsNumbersTheScreensFromOne()
        ' No Initialize is needed here, because EnumerateMonitors only reads Screen data.
        Monitor.EnumerateMonitors()

        Assert.Equal(Screen.AllScreens.Length, Monitor.MonitorCount)
        ' Screens are numbered from 1, so the first screen is at index 1 and index 0 stays empty.
        Assert.Equal(Screen.AllScreens(0).Bounds, Monitor.MonitorBounds(1))
        Assert.Equal(Screen.PrimaryScreen.Bounds, Monitor.MonitorBounds(Monitor.PrimaryMonitorIndex))
        Assert.Equal(Monitor.PrimaryMonitorIndex, Monitor.ActiveMonitor)
    End Sub

    <Fact>
    Public Sub MonitoredElementsListTheScanFromOne()
        SetSettings("", "100")
        Monitor.SetImageFile("diskusageimage.bmp")
        StartAndScan()
        Dim Drives As List(Of DriveInfo) = ListedDrives()
        ' There are 2 leading elements, 10 per drive and 3 at the end. For example, two drives
        ' give 2 + 20 + 3 = 25, and element 12 is the tenth of drive 1's ten elements.
        Dim Last As Integer = 2 + 10 * Drives.Count + 3
        Dim Name As String = Nothing, Value As String = Nothing

        Assert.True(Monitor.GetMonitoredElement(1, Name, Value))
        Assert.Equal("freeeeeespace.observation-time", Name)
        Assert.True(Monitor.GetMonitoredElement(2, Name, Value))
        Assert.Equal("FreeeeeeSpace", Value)
        Assert.True(Monitor.GetMonitoredElement(3, Name, Value))
        Assert.Equal("freeeeeespace.drive-1-name", Name)
        Assert.Equal(Drives(0).Name, Value)
        Assert.True(Monitor.GetMonitoredElement(12, Name, Value))
        Assert.Equal("freeeeeespace.drive-1-gb-used", Name)
        Assert.True(Monitor.GetMonitoredElement(Last - 2, Name, Value))
        Assert.Equal(Monitor.DrawDiskUsageStatisticsText(), Value)
        Assert.True(Monitor.GetMonitoredElement(Last, Name, Value))
        Assert.Equal("diskusageimage.bmp", Value)

        ' Index 0 and Last + 1 both return False with a blank Name and Value, rather than keeping
        ' the previous call's values.
        For Each Outside As Integer In {0, Last + 1}
            Assert.False(Monitor.GetMonitoredElement(Outside, Name, Value))
            Assert.Equal("", Name)
            Assert.Equal("", Value)
        Next
    End Sub

    <Fact>
    Public Sub DriveCountCountsTheListedDrives()
        SetSettings("", "100")
        StartAndScan()

        Assert.Equal("Total Disks:  " & ListedDrives().Count, Monitor.DrawDriveCount())
    End Sub

    <Fact>
    Public Sub RefreshDataRescansAndChangeEventsFollowTheSwitch()
        SetSettings("", "100")
        StartAndScan()

        Assert.NotNull(Rescan())
        Assert.NotNull(Log.WaitFor("EVENT DISKUSAGESTATISTICSGRAPHCHANGE", 0))
        Assert.NotNull(Log.WaitFor("EVENT DISKUSAGESTATISTICSTEXTCHANGE", 0))

        ' A rescan still ends with MESSAGE_ after this. The search for 'CHANGE' matches any event
        ' name containing it, so no such event may appear.
        Assert.True(Monitor.StopFiringDiskUsageStatisticsChange())
        Assert.NotNull(Rescan())
        Assert.Null(Log.WaitFor("CHANGE", 0))
    End Sub

    <Fact>
    Public Sub OtherHostGetsATableAndRecordMessages()
        SetSettings("", "100")
        ' With the 'mimic' host, the scan ends with a RECORD_MESSAGE event instead of MESSAGE_.
        StartAndScan("mimic", "EVENT RECORD_MESSAGE=The system monitor has determined that there is adequate free space")
        Dim Drive As DriveInfo = ListedDrives()(0)

        Dim Text As String = Monitor.DrawDiskUsageStatisticsText()

        Assert.StartsWith("Disk" & vbTab & "Free" & vbTab & vbTab & "Total" & vbTab & vbTab & "Usage" & vbCrLf & Drive.Name & vbTab, Text)
        ' Each row gives the total in whole MB and the percentage used, for example a tab, '476940
        ' MB', a tab, '37%' and a line break.
        Assert.Contains(vbTab & TotalMB(Drive) & " MB" & vbTab & PercentUsed(Drive) & "%" & vbCrLf, Text)
        Assert.Null(Log.WaitFor("EVENT MESSAGE_", 0))
    End Sub

    <Fact>
    Public Sub CpuUsageIsSentAsAWholePercentage()
        StartAndScan()

        ' Mono's processor counter sometimes gives a negative sample, so the average may carry a sign.
        Assert.Matches("^EVENT CPUUSAGECHANGE=CPU Usage:  -?\d+%$", Log.WaitFor("EVENT CPUUSAGECHANGE="))
    End Sub

    <Fact>
    Public Sub MimicQueryReturnsTheStoredValuesAndMimicTextStoresThem()
        ' No Initialize is needed. Both calls work on the registry values written by SetSettings.
        SetSettings("X,Y", "42")

        Assert.Equal("X,Y", Monitor.ExcludeListChanged("MIMIC_QUERY"))
        Assert.Equal("42", Monitor.AlarmLimitChanged("MIMIC_QUERY"))

        ' 'MIMIC_TEXT=50' stores the text after the equals sign as the new limit.
        Monitor.AlarmLimitChanged("MIMIC_TEXT=50")
        Assert.Equal("50", Setting("FREE_SPACE_ALARM_LIMIT"))
    End Sub

    <Fact>
    Public Sub AppearanceSettersShapeTheGraphAndTheText()
        SetSettings("", "100")
        Dim ImageFile As String = Path.Combine(Path.GetTempPath(), "appearance.bmp")
        ' Deleting the file first means File.Exists below proves that this scan wrote it.
        File.Delete(ImageFile)
        ' Each placeholder is filled per drive. [mbtotal] uses the ###0.00 format, so 476940
        ' becomes '476940.00'.
        Monitor.SetTextualMessage("[drivename]|[percentused]|[mbtotal]")
        Monitor.SetGraphItemBackgroundColor(Color.Blue)
        Monitor.SetOutlineColor(Color.Magenta)
        Monitor.SetBorderThickness(3)
        Monitor.SetImageFile(ImageFile)
        StartAndScan()
        Dim Drive As DriveInfo = ListedDrives()(0)

        Assert.StartsWith(Drive.Name & "|" & PercentUsed(Drive) & "|" & Format(TotalMB(Drive), "###0.00"), Monitor.DrawDiskUsageStatisticsText())
        Dim Graph As Bitmap = Monitor.DrawDiskUsageStatisticsGraph()
        Assert.True(Shows(Graph, Color.Blue))
        ' Pixel (300, 151) is expected on the 3-pixel outline. After borders are turned off, the
        ' same pixel shows the blue background.
        Assert.Equal(Color.Magenta.ToArgb, Graph.GetPixel(300, 151).ToArgb)
        Assert.True(File.Exists(ImageFile))

        Monitor.SetBorderDrawing(False)
        Rescan()
        Assert.Equal(Color.Blue.ToArgb, Monitor.DrawDiskUsageStatisticsGraph().GetPixel(300, 151).ToArgb)
    End Sub

    <Fact>
    Public Sub AlarmNeedsMoreThanTheLimitAndAnEmptyLimitKeepsTheLastOne()
        Dim MostUsed As Long = 0
        For Each Drive As DriveInfo In ListedDrives()
            MostUsed = Math.Max(MostUsed, PercentUsed(Drive))
        Next
        ' A limit equal to the highest usage still gives MESSAGE_OK, because the alarm needs usage
        ' above the limit.
        SetSettings("", CStr(MostUsed))
        StartAndScan(LastEvent:="EVENT MESSAGE_OK")

        ' For example, with the most-used drive at 82%, a limit of 81 raises MESSAGE_ALARM on the
        ' next rescan.
        SetSettings("", CStr(MostUsed - 1))
        Assert.StartsWith("EVENT MESSAGE_ALARM", Rescan())

        ' With an empty limit, the alarm stays, which the test takes as the last limit being kept.
        SetSettings("", "")
        Assert.StartsWith("EVENT MESSAGE_ALARM", Rescan())
    End Sub

    <Fact>
    Public Sub ShutdownBeforeInitializeAndInitializeWithoutCallbacksFail()
        Assert.False(Monitor.Shutdown())
        ' The Nothing callback throws before the callbacks are stored and before the worker
        ' starts, so Initialize returns False.
        Assert.False(Monitor.Initialize(Nothing, Nothing))
    End Sub

    <Fact>
    Public Sub Form1IsAnEmptyFormOfTheDesignersSize()
        Using Form As New Form1
            Assert.Equal(New Size(292, 262), Form.ClientSize)
            Assert.Empty(Form.Controls)
        End Using
    End Sub

End Class
