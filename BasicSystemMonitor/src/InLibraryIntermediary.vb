''' <summary>
''' Wraps a single Plugin instance for a host that wants disk usage output. Startup configures the
''' module in a fixed order, and Shutdown hands control back to it. The setters forward caller
''' values as prefixed strings, and the getters return the module's drawn bitmap or text. Two
''' delegate fields bound to Dispatch_PluginMessage and Dispatch_PluginEvent are passed to
''' Initialize, so the module can call back into this class, which writes what it receives to Trace.
''' Every public method catches its own exceptions and routes them to ReportException, so a failure
''' yields Nothing instead of propagating.
''' </summary>
Public Class InLibraryIntermediary

    Private SystemMonitorModule As New Plugin

    ''' <summary>
    ''' Created when the object is constructed, so the delegate exists before Startup passes it to
    ''' Initialize.
    ''' </summary>
    Private PluginMessageServer As New The_Callback(AddressOf Dispatch_PluginMessage)

    Private PluginEventServer As New TheEvent_Callback(AddressOf Dispatch_PluginEvent)

    ''' <summary>
    ''' Parameters declared without As are Object, so the module may pass any value;
    ''' Dispatch_PluginEvent converts each to String.
    ''' </summary>
    Public Delegate Function TheEvent_Callback(ByVal EventSource, ByVal EventName, ByVal EventData) As Object

    Public Delegate Function The_Callback(ByVal TheEvent) As Object

    Sub New()

    End Sub

    Public Function Startup() As Object

        Try

            SystemMonitorModule.SetStartupDelay(1000)

            SystemMonitorModule.SetPluginHost("sage")

            ' Callbacks are registered before EnumerateMonitors, and
            ' StartFiringDiskUsageStatisticsChange comes last, so all display settings below are
            ' applied before firing starts.
            SystemMonitorModule.Initialize(PluginMessageServer, PluginEventServer)

            SystemMonitorModule.EnumerateMonitors()

            SystemMonitorModule.SetImageFile("diskusageimage.bmp")
            SystemMonitorModule.SetBorderDrawing(True)
            SystemMonitorModule.SetBorderThickness(1)
            SystemMonitorModule.SetOutlineColor(Color.White)
            SystemMonitorModule.SetTextColor(Color.White)

            SystemMonitorModule.SetGraphTitle("Disk Utilization")
            SystemMonitorModule.SetTextualMessage("The [drivename] drive ([volumename]) is at [percentused]% of capacity ([percentremaining]% remaining).  There are [gbremaining] GB available (of [gbtotal] GB).")

            SystemMonitorModule.SetLabelFontSize(32)

            SystemMonitorModule.SetGraphItemBackgroundColor(System.Drawing.Color.DarkSlateGray)
            SystemMonitorModule.SetGraphItemClearColor(System.Drawing.Color.Green)
            SystemMonitorModule.SetGraphItemWarningColor(System.Drawing.Color.Yellow)
            SystemMonitorModule.SetGraphItemAlarmColor(System.Drawing.Color.Red)

            SystemMonitorModule.StartFiringDiskUsageStatisticsChange()

        Catch ex As Exception

            ReportException(ex)

        End Try

    End Function

    Public Function Shutdown() As Object

        Try

            SystemMonitorModule.Shutdown()

        Catch ex As Exception

            ReportException(ex)

        End Try

    End Function

    Public Function SetExcludeList(ByVal ExcludeList As String) As Object

        Try

            ' The value travels as one string; in SetAlarmLimit, for example, a limit of 90
            ' becomes "MIMIC_TEXT=90".
            SystemMonitorModule.ExcludeListChanged("MIMIC_TEXT=" + ExcludeList)

        Catch ex As Exception

            ReportException(ex)

        End Try

    End Function

    Public Function SetAlarmLimit(ByVal AlarmLimit As Integer) As Object

        Try

            SystemMonitorModule.AlarmLimitChanged("MIMIC_TEXT=" + AlarmLimit.ToString)

        Catch ex As Exception

            ReportException(ex)

        End Try

    End Function

    Public Function GetDiskUsageGraph() As System.Drawing.Bitmap

        Try

            ' If the draw call throws, the function result keeps its default, so callers receive
            ' Nothing and must check for it.
            GetDiskUsageGraph = SystemMonitorModule.DrawDiskUsageStatisticsGraph

        Catch ex As Exception

            ReportException(ex)

        End Try

    End Function

    Public Function GetDiskUsageText() As String

        Try

            GetDiskUsageText = SystemMonitorModule.DrawDiskUsageStatisticsText

        Catch ex As Exception

            ReportException(ex)

        End Try

    End Function

    Public Function Dispatch_PluginMessage(ByVal MimicEvent) As Object

        Try

            Dim EventData As String

            ' Assigning the Object to a String converts it, and a value that cannot be converted
            ' throws; that exception is only traced.
            EventData = MimicEvent

            Trace.WriteLine("A plugin has sent the following message:  '" + EventData + "'")

        Catch ex As Exception

            ReportException(ex)

        End Try

    End Function

    Public Function Dispatch_PluginEvent(ByVal EventSource, ByVal EventName, ByVal EventData) As Object

        Dim ReturnValue

        Try

            Dim OurEventSourceName As String

            OurEventSourceName = EventSource

            Dim OurEventName As String

            OurEventName = EventName

            Dim OurEventData As String

            OurEventData = EventData

            Trace.WriteLine("The plugin '" + OurEventSourceName + "' has fired the '" + OurEventName + "' event, and supplied event data of '" + OurEventData + "' at '" + Now + "'.")

            ' Each event that gets this far, recognized or not, returns the empty string; only an
            ' exception leaves the result as Nothing.
            ReturnValue = ""

            Select Case OurEventName

                Case "TEST"

                    Trace.WriteLine("Test!")

                Case Else

                    Trace.WriteLine("The event was not recognized.")

            End Select

            Dispatch_PluginEvent = ReturnValue

        Catch ex As Exception

            ReportException(ex)

        End Try

    End Function

    ''' <summary>
    ''' No return type is declared, so it returns Object, and no path here assigns a result.
    ''' </summary>
    Public Function ReportException(ByVal ex As Exception)

        Try

            Trace.WriteLine("Plugin (Event Manager):  An exception has been thrown.  Details:  " + ex.ToString)

        Catch exx As Exception

            Trace.WriteLine("Plugin (Event Manager):  An exception has been throwing while processing an exception.")

            ReportException(exx)

        End Try

    End Function

End Class
