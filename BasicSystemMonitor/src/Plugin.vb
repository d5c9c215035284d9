' Wraps a BackgroundThreadClass instance, the event manager, behind the entry points a host
' program calls, and runs that manager on its own background thread. The host is expected to call
' SetStartupDelay and SetPluginHost first, then Initialize, which copies those values and both
' callbacks into the manager before starting the thread. After that, RegisterEvent feeds the
' manager's event queue, the Set… methods push display settings into it, and the Draw… methods
' return the text and graph it produces. Shutdown clears the manager's ProcessEvents flag, and
' nearly every method sends any exception to ReportException instead of rethrowing it.
Imports System.Threading
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Public Class Plugin

    Public MonitorCount As Integer
    ''' <summary>
    ''' EnumerateMonitors regrows this to MonitorCount + 1 elements so screens sit at indices 1
    ''' through MonitorCount.
    ''' </summary>
    Public MonitorBounds() As Rectangle
    ''' <summary>
    ''' PrimaryMonitorIndex and ActiveMonitor are 1-based positions into MonitorBounds, matching the
    ''' screen numbers written to the debug output.
    ''' </summary>
    Public PrimaryMonitorIndex As Integer
    Public ActiveMonitor As Integer
    Public HomeDirectory As String

    ''' <summary>
    ''' Set True by Initialize and back to False by Shutdown.
    ''' </summary>
    Private Initialized As Boolean
    ''' <summary>
    ''' Shutdown invokes the stored message callback, so it depends on Initialize having stored it
    ''' first; otherwise the call fails inside its Try and is only logged.
    ''' </summary>
    Private MyPluginMessageCallback As [Delegate]
    Private MyPluginEventCallback As [Delegate]
    Private EventManager As New BackgroundThreadClass
    ''' <summary>
    ''' The thread is bound to EventManager.Start when the Plugin is created but is not started
    ''' until Initialize; a Thread object can be started only once, so Initialize can succeed only
    ''' once per Plugin instance.
    ''' </summary>
    Private EventManagerThread As New Thread(AddressOf EventManager.Start)

    ''' <summary>
    ''' These values are only buffered here and are copied into the event manager by Initialize, so
    ''' changing them afterwards does not reach the running manager.
    ''' </summary>
    Private BaseStartupDelay As Long
    Private BaseHost As String

    ''' <summary>
    ''' When a Function ends up in its Catch block without a Return, VB gives back the type's
    ''' default value: 0 for Integer, Nothing for String or Bitmap, False for Boolean.
    ''' </summary>
    Public Function GetPluginVersion() As Integer
        Try
            Return 1
        Catch ex As Exception
            ReportException(ex)
        End Try
    End Function

    Public Function GetPluginTitle() As String
        Try
            Return "System Monitor"
        Catch ex As Exception
            ReportException(ex)
        End Try
    End Function

    Public Function GetPluginCategory() As String
        Try
            Return "SYSTEM MAINTENANCE"
        Catch ex As Exception
            ReportException(ex)
        End Try
    End Function

    Public Function GetPluginDescription() As String
        Try
            Return "This plugin reports the amount of disk space used/available on your computer.  " & _
                   "In addition to the basic textual information, it also displays clear and easy " & _
                   "to understand graph."
        Catch ex As Exception
            ReportException(ex)
        End Try
    End Function

    Public Function Initialize(ByVal MessageCallback As [Delegate], ByVal EventCallback As [Delegate]) As Boolean
        Try
            'Note that we're flagging the plugin as initialized
            Initialized = True

            'Simply relay a message through the callback to let the central
            'client know that this plugin has initialized itself successfully
            Dim Params As Object() = New Object(0) {}
            Params(0) = GetPluginTitle() & " plugin initializing."
            ' DynamicInvoke treats the array as the argument list, so the message callback must
            ' take exactly one parameter that accepts a String.
            MessageCallback.DynamicInvoke(Params)

            'Accept both callbacks for later access within the class
            MyPluginMessageCallback = MessageCallback
            ' The event callback is never invoked here; it is kept and passed on to the event
            ' manager.
            MyPluginEventCallback = EventCallback

            'Init the event manager with callbacks
            EventManager.MessageCallback = MessageCallback
            EventManager.EventCallback = EventCallback

            'These two parameters need to be set immediately before
            'the event manager thread is started
            EventManager.StartupDelay = BaseStartupDelay
            EventManager.PluginHost = BaseHost

            'Start up the event manager
            EventManagerThread.IsBackground = True
            ' As a background thread, the manager does not keep the process alive once the host's
            ' foreground threads end.
            EventManagerThread.Start()

            'Initialization was successful
            Return True
        Catch ex As Exception
            ' Any failure, including a second Start of the same thread, makes Initialize return
            ' False.
            ReportException(ex)
        End Try
    End Function

    Public Function Shutdown() As Boolean
        Try
            'Mark the plugin as uninitialized
            Initialized = False

            'For logging purposes, the plugin should
            'simply relay a message though the callback to let
            'the central client know that this plugin has
            'shutdown successfully
            Dim Params As Object() = New Object(0) {}
            Params(0) = GetPluginTitle() & " plugin shutting down."
            MyPluginMessageCallback.DynamicInvoke(Params)

            'Suspend the thread, ask the event queue management
            'loop to exit, wake it up, and then shut it down
            EventManagerThread.Suspend()
            ' Only the flag is cleared and the thread is not joined, so Shutdown can return before
            ' the manager's loop has actually stopped.
            EventManager.ProcessEvents = False
            EventManagerThread.Resume()

            'If successful...
            Return True
        Catch ex As Exception
            ReportException(ex)
        End Try
    End Function

    ''' <summary>
    ''' The event is queued from the caller's thread and is left for the event manager to handle.
    ''' The Integer result is never assigned, so callers receive 0.
    ''' </summary>
    Public Function RegisterEvent(ByVal EventName As String, ByVal EventData As String) As Integer
        Try
            'Create the event structure
            Dim ThisEvent As ExternalEvent
            ThisEvent.EventName = EventName
            ThisEvent.EventData = EventData

            'Enqueue it
            EventManager.EventQueue.Enqueue(ThisEvent)
            ' Debug.WriteLine calls are compiled in only when DEBUG is defined, so this trace
            ' disappears from release builds.
            Debug.WriteLine("Queued an event '" & EventName & _
                            "' with data of '" & EventData & "'")
        Catch ex As Exception
            ReportException(ex)
        End Try
    End Function

    ''' <summary>
    ''' Store the value only; it reaches the event manager when Initialize runs.
    ''' </summary>
    Public Function SetStartupDelay(ByVal theDelay As Long)
        BaseStartupDelay = theDelay
    End Function

    Public Function SetPluginHost(ByVal theHost As String)
        BaseHost = theHost
    End Function

    ''' <summary>
    ''' The results go only to the public monitor fields and to debug output; nothing is forwarded
    ''' to the event manager.
    ''' </summary>
    Public Function EnumerateMonitors()
        Try
            'Output the basics
            Debug.WriteLine("Monitor Count:  " & _
                            SystemInformation.MonitorCount.ToString)
            Debug.WriteLine("Monitor Arrangement:  " & _
                            SystemInformation.ArrangeDirection.ToString)
            Debug.WriteLine("Identical Monitor Display Format:  " & _
                            SystemInformation.MonitorsSameDisplayFormat.ToString)
            Debug.WriteLine("Total Virtual Desktop:  " & _
                            SystemInformation.VirtualScreen.ToString)

            'Enumerate the various screen
            ' Screens are numbered from 1. Index 0 of MonitorBounds is never filled.
            MonitorCount = 0
            For Each TheScreen As Screen In Screen.AllScreens
                MonitorCount += 1
                ' With two screens, the first pass makes indices 0 to 1 and the second makes 0 to
                ' 2, leaving bounds at 1 and 2.
                ReDim Preserve MonitorBounds(MonitorCount)
                ' If no screen reports itself as primary, PrimaryMonitorIndex keeps its previous
                ' value, which is 0 on a first call.
                If TheScreen.Primary = True Then PrimaryMonitorIndex = MonitorCount
                MonitorBounds(MonitorCount).X = TheScreen.Bounds.X
                MonitorBounds(MonitorCount).Y = TheScreen.Bounds.Y
                MonitorBounds(MonitorCount).Width = TheScreen.Bounds.Width
                MonitorBounds(MonitorCount).Height = TheScreen.Bounds.Height
                Debug.WriteLine("  Enumerating Screen #" & CStr(MonitorCount))
                Debug.WriteLine("      Bounds:  " & TheScreen.Bounds.ToString)
                Debug.WriteLine("      Working Area:  " & _
                                TheScreen.WorkingArea.ToString)
                Debug.WriteLine("      Primary:  " & _
                                TheScreen.Primary.ToString)
            Next

            'Initially set the active monitor to the primary one
            ActiveMonitor = PrimaryMonitorIndex
        Catch ex As Exception
            ReportException(ex)
        End Try
    End Function

    Public Function GetMonitoredElement(ByVal Index As Long, ByRef Name As String, ByRef Value As String) As Boolean
        Try
            ' Name and Value are passed ByRef straight through, so whatever the event manager
            ' writes into them reaches the caller.
            Return EventManager.GetMonitoredElement(Index, Name, Value)
        Catch ex As Exception
            ReportException(ex)
        End Try
    End Function

    Public Function SetBorderThickness(ByVal BorderThickness As Long)
        Try
            ' CType from Long to Integer throws OverflowException for values outside the Integer
            ' range; that is caught below and the manager's thickness stays unchanged.
            EventManager.BorderThickness = CType(BorderThickness, Integer)
        Catch ex As Exception
            ReportException(ex)
        End Try
    End Function

    Public Function SetOutlineColor(ByVal BorderColor As Color)
        Try
            EventManager.BorderColor = BorderColor
        Catch ex As Exception
            ReportException(ex)
        End Try
    End Function

    Public Function SetImageFile(ByVal theFile As String)
        ' Unlike the other setters, this one has no Try block, so any exception goes straight back
        ' to the caller.
        EventManager.SaveImageTo = theFile
    End Function

    Public Function SetTextColor(ByVal TextColor As Color)
        Try
            EventManager.TextColor = TextColor
        Catch ex As Exception
            ReportException(ex)
        End Try
    End Function

    Public Function SetLabelFontSize(ByVal TheSize As Single)
        Try
            EventManager.LabelFontSize = TheSize
        Catch ex As Exception
            ReportException(ex)
        End Try
    End Function

    Public Function SetGraphItemBackgroundColor(ByVal TheColor As Color)
        Try
            EventManager.GraphItemBackgroundColor = TheColor
        Catch ex As Exception
            ReportException(ex)
        End Try
    End Function

    Public Function SetGraphItemClearColor(ByVal TheColor As Color)
        Try
            EventManager.GraphItemClearColor = TheColor
        Catch ex As Exception
            ReportException(ex)
        End Try
    End Function

    Public Function SetGraphItemWarningColor(ByVal TheColor As Color)
        Try
            EventManager.GraphItemWarningColor = TheColor
        Catch ex As Exception
            ReportException(ex)
        End Try
    End Function

    Public Function SetGraphItemAlarmColor(ByVal TheColor As Color)
        Try
            EventManager.GraphItemAlarmColor = TheColor
        Catch ex As Exception
            ReportException(ex)
        End Try
    End Function

    Public Function SetBorderDrawing(ByVal YesNo As Boolean)
        Try
            EventManager.DrawBorders = YesNo
        Catch ex As Exception
            ReportException(ex)
        End Try
    End Function

    Public Function SetGraphTitle(ByVal theTitle As String)
        Try
            EventManager.GraphTitle = theTitle
        Catch ex As Exception
            ReportException(ex)
        End Try
    End Function

    Public Function SetTextualMessage(ByVal theMessage As String)
        Try
            EventManager.TextualMessage = theMessage
        Catch ex As Exception
            ReportException(ex)
        End Try
    End Function

    Public Function ExcludeListChanged(ByVal NewList As String) As String
        Try
            ' Returns whatever string the event manager produces for the new list, or Nothing if
            ' an exception is caught.
            Return EventManager.ExcludeListChanged(NewList)
        Catch ex As Exception
            ReportException(ex)
        End Try
    End Function

    Public Function AlarmLimitChanged(ByVal NewLimit As String) As String
        Try
            ' Same pattern as ExcludeListChanged: the manager's reply for the new limit, or
            ' Nothing if an exception is caught.
            Return EventManager.AlarmLimitChanged(NewLimit)
        Catch ex As Exception
            ReportException(ex)
        End Try
    End Function

    ''' <summary>
    ''' Trace output stays in builds that define TRACE even when DEBUG is off, so exception details
    ''' still reach the listeners the host has attached.
    ''' </summary>
    Public Function ReportException(ByVal ex As Exception)
        Try
            'Make the detailed exception information available in text
            'so that it can be sent by the control to the log
            Trace.WriteLine("Plugin (Base):  An exception has been thrown.  " & _
                            "Details:  " & ex.ToString)
        Catch InnerEx As Exception
            Trace.WriteLine("Plugin (Base):  An exception has been throwing while " & _
                            "processing an exception.")
            ReportException(InnerEx)
        End Try
    End Function

    Public Function DrawDiskUsageStatisticsText() As String
        Try
            'Get and return the text
            Return EventManager.DrawDiskUsageStatisticsText()
        Catch ex As Exception
            ReportException(ex)
        End Try
    End Function

    Public Function DrawDiskUsageStatisticsGraph() As Bitmap
        Try
            'Get and return the graph
            Dim NewGraph As Bitmap = EventManager.DrawDiskUsageStatisticsGraph()
            ' When the manager has no graph, the empty placeholder from GetEmptyGraph is returned
            ' instead, so the caller gets Nothing only if an exception was caught.
            If Not (NewGraph Is Nothing) Then
                Return NewGraph
            Else
                'Get the empty graph dummy
                Return EventManager.GetEmptyGraph()
            End If

        Catch ex As Exception
            ReportException(ex)
        End Try
    End Function

    Public Function DrawDriveCount() As String
        Try
            'Get and report the number of drives on the machine
            Return EventManager.DrawDriveCount()
        Catch ex As Exception
            ReportException(ex)
        End Try
    End Function


    Public Function RefreshData() As Boolean
        Try
            'Simply push notification to clients for an update
            EventManager.InitiateRefreshPush()
            Return True
        Catch ex As Exception
            ReportException(ex)
        End Try
    End Function

    Public Function StartFiringDiskUsageStatisticsChange() As Boolean
        Try
            ' This flag and the one in the Stop method below only switch the manager's change
            ' reporting on or off; both return True unless the assignment throws.
            EventManager.FireDiskUsageStatisticsChange = True
            Return True
        Catch ex As Exception
            ReportException(ex)
        End Try
    End Function

    Public Function StopFiringDiskUsageStatisticsChange() As Boolean
        Try
            EventManager.FireDiskUsageStatisticsChange = False
            Return True
        Catch ex As Exception
            ReportException(ex)
        End Try
    End Function
End Class
