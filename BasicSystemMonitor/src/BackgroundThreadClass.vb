Imports System
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Security.Cryptography
Imports System.Threading
Imports System.Threading.Thread
Imports System.Collections
Imports System.Collections.Queue
Imports System.Collections.Stack
Imports System.Management
Imports System.Windows.Forms
Imports Microsoft.Win32

''' <summary>
''' Start blocks in a loop until ProcessEvents is False. Each pass it empties the event queue and
''' samples the CPU, and it rescans drives hourly or on demand. Results are kept in fields that the
''' Draw functions and GetMonitoredElement return.
''' </summary>
Class BackgroundThreadClass

    'Entries for holding an event if the GUI thread is not available
    Friend EventQueue As New Queue, MessageCallback As System.Delegate, EventCallback As System.Delegate
    ''' <summary>
    ''' Setting ProcessEvents to False ends the loop in Start after the current pass. Change events
    ''' are sent only while FireDiskUsageStatisticsChange is True.
    ''' </summary>
    Friend ProcessEvents As Boolean = True, FireDiskUsageStatisticsChange As Boolean = False

    'Make global disk usage variables
    Friend DiskUsageGraph As Bitmap, DiskUsage As String, DiskUsageSingleLine As String
    Friend DiskCount As String, OldDiskCount As String
    ''' <summary>
    ''' In milliseconds.
    ''' </summary>
    Friend StartupDelay As Long = 20000

    'Create a state tracker for the data link support
    Friend PluginHost As String = "sage"

    ''' <summary>
    ''' Slots 0 to 32 hold at most 33 included drives, and DriveCount is the number of valid slots
    ''' counted from 0. A 34th included drive throws and the catch ends the scan.
    ''' </summary>
    Dim DriveCount As Integer = 0, DriveList(32) As DriveDetails
    Dim perfCounter As New PerformanceCounter, CPUUsage As String, OldCPUUsage As String

    'Create the monitoring thread variables
    Dim FloatingDate As Date, NextScan As Date
    ''' <summary>
    ''' AlarmLimit is a used percentage. It is replaced from the registry on each scan when a value
    ''' is stored there.
    ''' </summary>
    Dim AlarmCondition As Boolean = False, AlarmDevices As String = "", AlarmLimit As Integer = 85

    'Make Operational Properties
    Public BorderColor As Color = Color.White, TextColor As Color = Color.White
    Public GraphItemBackgroundColor As Color = System.Drawing.Color.DarkSlateGray
    Public GraphItemClearColor As Color = Color.Green
    Public GraphItemWarningColor As Color = Color.Yellow
    Public GraphItemAlarmColor As Color = Color.Red
    Public DrawBorders As Boolean = True
    Public BorderThickness As Integer = 1
    Public LabelFontSize As Single = 32.0!
    Public SaveImageTo As String = ""

    'Make a tracking variable for various items
    Public SystemMonitoringElementCount As Integer = 0
    Public SystemMonitoringElements() As SystemMonitoringElement

    'Read in the user-supplied disk usage statistics templates
    Friend GraphTitle As String = "", TextualMessage As String = ""

    'Make a private structure to hold the disk information
    Private Structure DriveDetails
        Public DriveName As String, DriveSize, DriveSpace As ULong, VolumeName As String
        Public ShowThisEntry As Boolean
    End Structure

    'Make a public structure to hold a monitored element
    Public Structure SystemMonitoringElement
        Public Name, Value As String
    End Structure

    Public Function FireExternalEvent(ByVal EventSource As String, ByVal EventName As String, ByVal EventData As String) As String
        Try

            'Return the response to the event call as a string
            Dim Params(2) As Object : Params(0) = EventSource : Params(1) = EventName : Params(2) = EventData
            ' EventCallback receives source, name and data as three arguments, and its result is
            ' converted to String. A missing callback or a failing handler is reported and the
            ' call returns Nothing, so the monitor loop keeps running.
            Return EventCallback.DynamicInvoke(Params)

        Catch ex As Exception
            'Report the exception
            ReportException(ex)
        End Try
    End Function

    ''' <summary>
    ''' Index is 1-based, matching the list built by CreateMonitoredElementList, where slot 0 stays
    ''' empty. Name and Value are cleared first, so a False result never leaves stale data in the
    ''' caller's variables.
    ''' </summary>
    Public Function GetMonitoredElement(ByVal Index As Long, ByRef Name As String, ByRef Value As String) As Boolean

        Try

            'Check for an empty list item
            Name = "" : Value = ""

            'Try to retrieve the item
            If Index >= 1 And Index <= SystemMonitoringElementCount Then
                Name = SystemMonitoringElements(Index).Name
                Value = SystemMonitoringElements(Index).Value
                Return True
            Else
                'Does NOT exist
                Return False
            End If

        Catch ex As Exception
            'Report the exception
            ReportException(ex)
        End Try

    End Function

    Public Function CreateMonitoredElementList()

        Try

            'Reset the monitored element list
            SystemMonitoringElementCount = 0
            ' Slot 0 is left unused so that element N sits at index N and
            ' SystemMonitoringElementCount is also the upper bound.
            ReDim SystemMonitoringElements(SystemMonitoringElementCount)

            'Make an entry to track the observation time and application name
            SystemMonitoringElementCount += 1
            ReDim Preserve SystemMonitoringElements(SystemMonitoringElementCount)
            SystemMonitoringElements(SystemMonitoringElementCount).Name = "freeeeeespace.observation-time"
            SystemMonitoringElements(SystemMonitoringElementCount).Value = Now.ToString

            'Make an entry for the reporting tool
            SystemMonitoringElementCount += 1
            ReDim Preserve SystemMonitoringElements(SystemMonitoringElementCount)
            SystemMonitoringElements(SystemMonitoringElementCount).Name = "freeeeeespace.observation-tool"
            SystemMonitoringElements(SystemMonitoringElementCount).Value = "FreeeeeeSpace"

        Catch ex As Exception
            'Report the exception
            ReportException(ex)
        End Try
    End Function

    'This routine is used to refresh the CPU usage data
    Public Function RefreshCPUUsage() As String
        Try

            'Make the local variables
            Dim NumberOfAverages As Integer = 10, sum As Single = 0.0

            'Make a series of measurements
            For i As Integer = 0 To NumberOfAverages - 1

                'Get a CPU measurement
                Dim value As Single = perfCounter.NextValue

                'Add the measurement to the sum
                sum += value
                ' NextValue reports the rate since the previous call, so this sleep sets each
                ' sample's interval. The ten samples block this thread for about 0.75 s. The
                ' function never assigns its return value, so callers read CPUUsage through
                ' DrawCPUUsage.
                Thread.Sleep(75)

            Next

            'Average the measurement
            sum /= NumberOfAverages

            'Make the string
            CPUUsage = sum.ToString
            ' Truncates rather than rounds, so an average of 37.8 becomes "37". The search is for
            ' ".", so where the current culture's decimal separator is a comma the full decimal
            ' text is kept.
            If CPUUsage.IndexOf(".") > 0 Then CPUUsage = CPUUsage.Substring(0, CPUUsage.IndexOf("."))
            CPUUsage = "CPU Usage:  " & CPUUsage & "%"

        Catch ex As Exception
            'Report the exception
            ReportException(ex)
        End Try
    End Function

    'This routine returns the CPU usage string data
    Public Function DrawCPUUsage() As String
        Try

            'Return the string
            Return CPUUsage

        Catch ex As Exception
            'Report the exception
            ReportException(ex)
        End Try
    End Function

    'This routine draws the drive count to the screen
    Public Function DrawDriveCount() As String
        Try

            'Return the string holding the drive count
            DrawDriveCount = DiskCount

        Catch ex As Exception
            'Report the exception
            ReportException(ex)
        End Try
    End Function

    'Use this function to push a refresh down the line
    ' (to refresh the disk detail data now)
    Public Function InitiateRefreshPush()

        'Force a refresh
        NextScan = Now

    End Function

    'Use this function to refresh the FreeeeeeSpace data now
    Public Function RefreshData() As Boolean
        Try

            'Query the disk space data
            QueryDiskSpace()

            'Build the disk usage statistics (text and graph)
            GetDiskUsageStatisticsText()
            ' The text must be built before the graph. The text build resets the monitored element
            ' list, and the graph then appends the image filename entry to it, so reversing the
            ' order would lose that entry. QueryDiskSpace runs first so that both read the fresh
            ' DriveList.
            GetDiskUsageStatisticsGraph()

            'Update the static information
            RefreshDriveCount()

            'Return success
            Return True

        Catch ex As Exception
            'Report the exception
            ReportException(ex)
        End Try
    End Function

    ''' <summary>
    ''' DriveCount counts only drives that were not excluded, so excluded drives never appear in
    ''' this total.
    ''' </summary>
    Public Function RefreshDriveCount()
        'Update the drive count
        Try

            'Update the drive count
            DiskCount = "Total Disks:  " & DriveCount

        Catch ex As Exception
            'Report the exception
            ReportException(ex)
        End Try
    End Function

    'Read the drive information
    Public Function QueryDiskSpace() As ULong

        'Make the needed local variables
        Dim objDisk As System.Management.ManagementObject
        Dim objDiskClass As System.Management.ManagementClass
        Dim objDiskColl As System.Management.ManagementObjectCollection
        Dim DriveName As String, Excludes As String
        Dim DriveSize, FreeSpace As ULong, VolumeName As String

        Try

            'Query the logical disks
            objDiskClass = New System.Management.ManagementClass("Win32_LogicalDisk")
            objDiskColl = objDiskClass.GetInstances

            'Reset the disk count
            DriveCount = 0
            ' Read on every scan, as is the alarm limit below, so changes apply at the next scan
            ' without a restart.
            Excludes = Me.Get_Registry_Value("registry.hkey_current_user.software\branovel.excluded_drives")

            'Update the alarm limit
            Dim AlarmState As String = Me.Get_Registry_Value("registry.hkey_current_user.software\branovel.free_space_alarm_limit")
            ' The stored limit must convert with CInt. A non-numeric value throws here after
            ' DriveCount was already reset to 0, so the scan ends with no drives listed. An empty
            ' value keeps the previous limit.
            If Not (AlarmState = "") Then AlarmLimit = CInt(AlarmState)
            Trace.WriteLine("Plugin (Base):  The drive exclusion list is defined as '" & Excludes & "'.")

            'Loop through the disk data in the collection
            For Each objDisk In objDiskColl

                'Make a holder for the drive type
                Dim tType As UInteger

                'Output the diagnostic information
                Dim DeviceIdProperty As System.Management.PropertyData
                DeviceIdProperty = objDisk.Properties("DeviceID")
                Debug.WriteLine("Itemizing properties for disk '" & DeviceIdProperty.Value & "'")
                For Each diskProperty As System.Management.PropertyData In objDisk.Properties
                    Debug.WriteLine("Property '" & diskProperty.Name & "' found.")
                Next

                'Collect the drive type
                tType = DirectCast(objDisk("DriveType"), UInteger)

                'Get the needed data
                If tType = 3 Or tType = 4 Then

                    'Make local variables to hold the current items
                    DriveName = CStr(DeviceIdProperty.Value)
                    ' Only DriveType 3 (local disk) and 4 (network drive) reach this point, so
                    ' removable and optical drives are skipped. DeviceID is the letter with a
                    ' colon, such as "C:", so its first character is the letter tested below.
                    VolumeName = CStr(objDisk("VolumeName"))
                    DriveSize = DirectCast(objDisk("Size"), ULong)
                    FreeSpace = DirectCast(objDisk("FreeSpace"), ULong)
                    Debug.WriteLine("Plugin (Base):  Checking if '" & UCase(DriveName.Substring(0, 1)) & "' should be excluded.")

                    ' Matches when the drive letter appears anywhere in the exclusion string,
                    ' ignoring case, so any separator works: "C,E" and "CE" both exclude C: and
                    ' E:.
                    If UCase(Excludes) Like "*" & UCase(DriveName.Substring(0, 1)) & "*" Then
                        'Exclude me
                        Trace.WriteLine("Plugin (Base):  Excluding drive " & DriveName & " from the system monitor display.")
                        ' An excluded drive only clears the flag in the slot at DriveCount. The
                        ' count does not advance, so the next included drive overwrites that slot,
                        ' and every entry below DriveCount ends up with ShowThisEntry True.
                        DriveList(DriveCount).ShowThisEntry = False
                    Else
                        'Place the information on the global queue
                        DriveList(DriveCount).DriveName = DriveName
                        DriveList(DriveCount).DriveSize = DriveSize
                        DriveList(DriveCount).DriveSpace = FreeSpace
                        DriveList(DriveCount).VolumeName = VolumeName
                        DriveList(DriveCount).ShowThisEntry = True
                        DriveCount += 1
                    End If

                End If

            Next

            'Return success
            Return FreeSpace

        Catch ex As Exception

            'Report the exception
            ReportException(ex)
        End Try
    End Function

    ''' <summary>
    ''' The name format is "registry.&lt;hive&gt;.&lt;subkey&gt;.&lt;value&gt;", split on ".". It
    ''' must give exactly four parts, so neither the subkey path nor the value name may contain a
    ''' dot. Only HKEY_CURRENT_USER and HKEY_LOCAL_MACHINE are accepted, and a name not starting
    ''' with "registry." returns "". The key is opened writable even for reading. Any failure,
    ''' including a missing or unwritable subkey, is reported and returns Nothing.
    ''' </summary>
    Public Function Get_Registry_Value(ByVal RegistryKeyName As String) As String
        'Use this function to read the users current correspondence registration information

        'Declare the values as required (do not declare these statically unless they are used throughout
        ' the system!!!!!
        Dim HereKey As RegistryKey

        Try
            'Convert the name to uppercase for easy comparison
            RegistryKeyName = UCase(RegistryKeyName)

            'Determine which key to obtain the subkey data from
            If RegistryKeyName Like "REGISTRY.*" Then
                'Split the registry.user.key_name into a preliminary identifier and further subkeys
                Dim SplitCharacters() As Char = ".".ToCharArray(), RegistryParts() As String = Nothing
                RegistryParts = RegistryKeyName.Split(SplitCharacters)

                'Make sure that there is a base, root key, and final item
                If RegistryParts.Length = 4 Then

                    'Valid registry reading request
                    Dim RegistryBase As String = UCase(RegistryParts(1)), RegistryRoot As String = UCase(RegistryParts(2)), RegistryTail As String
                    RegistryTail = UCase(RegistryParts(3))

                    'Open the key as required from the registry
                    If RegistryBase = "HKEY_CURRENT_USER" Then
                        'Open the key for reading
                        HereKey = Registry.CurrentUser.OpenSubKey(RegistryRoot, True)
                    Else
                        'This is the default class
                        If RegistryBase = "HKEY_LOCAL_MACHINE" Then
                            'Open the key for reading
                            HereKey = Registry.LocalMachine.OpenSubKey(RegistryRoot, True)
                        Else
                            'if this area is invoked, then the user is attempting to access
                            ' something outside the workbench root -- do not permit this action
                            Err.Raise(4000, , "A plugin has attempted to retrieve the value of a registry key outside the HKEY_CURRENT_USER or HKEY_LOCAL_MACHINE classes; this activity is explicitly disallowed.  The value of the '" & RegistryKeyName & "' registry key could not be determined.")
                        End If
                    End If

                    'Read the registry value
                    Dim RegKeyValue As String = ""
                    ' A missing value yields the "" default rather than Nothing.
                    RegKeyValue = CStr(HereKey.GetValue(RegistryTail, ""))
                    HereKey.Close()

                    'Return the valid registry key
                    Return RegKeyValue

                Else

                    'Erroneous request -- registry key unspecified
                    Err.Raise(4000, "A plugin has attempted to retrieve a registry key, but the request is malformed.  The value of the '" & RegistryKeyName & "' could not be determined.")

                End If

            Else

                'Default return value
                Return ""

            End If

        Catch ex As Exception
            'Report the exception
            ReportException(ex)
        End Try
    End Function

    ''' <summary>
    ''' Uses the same name format and hive rule as Get_Registry_Value. The subkey must already
    ''' exist, because it is not created, and a failure is only reported. The function never assigns
    ''' a return value, so it returns Nothing.
    ''' </summary>
    Public Function Set_Registry_Value(ByVal RegistryKeyName As String, ByVal ValueToSet As String) As String
        'Use this function to set the value of a registry string

        'Declare the values as required (do not declare these statically unless they are used throughout
        ' the system!!!!!
        Dim HereKey As RegistryKey

        Try
            'Convert the name to uppercase for easy comparison
            RegistryKeyName = UCase(RegistryKeyName)

            'Determine which key to obtain the subkey data from
            If RegistryKeyName Like "REGISTRY.*" Then

                'Split the registry.user.key_name into a preliminary identifier and further subkeys
                Dim SplitCharacters() As Char = ".".ToCharArray(), RegistryParts() As String = Nothing
                RegistryParts = RegistryKeyName.Split(SplitCharacters)

                'Make sure that there is a base, root key, and final item
                If RegistryParts.Length = 4 Then

                    'Valid registry writing request
                    Dim RegistryBase As String = UCase(RegistryParts(1)), RegistryRoot As String = UCase(RegistryParts(2)), RegistryTail As String
                    RegistryTail = UCase(RegistryParts(3))

                    'Open the key as required from the registry
                    If RegistryBase = "HKEY_CURRENT_USER" Then
                        'Open the key for writing
                        HereKey = Registry.CurrentUser.OpenSubKey(RegistryRoot, True)
                    Else
                        'This is the default class
                        If RegistryBase = "HKEY_LOCAL_MACHINE" Then
                            'Open the key for writing
                            HereKey = Registry.LocalMachine.OpenSubKey(RegistryRoot, True)
                        Else
                            'if this area is invoked, then the user is attempting to access
                            ' something outside the workbench root -- do not permit this action
                            Err.Raise(4000, , "A plugin has attempted to retrieve the value of a registry key outside the HKEY_CURRENT_USER or HKEY_LOCAL_MACHINE classes; this activity is explicitly disallowed.  The value of the '" & RegistryKeyName & "' registry key could not be determined.")
                        End If
                    End If

                    'Set the registry value
                    HereKey.SetValue(RegistryTail, ValueToSet)
                    HereKey.Close()

                Else

                    'Erroneous request -- registry key unspecified
                    Err.Raise(4000, "A plugin has attempted to retrieve a registry key, but the request is malformed.  The value of the '" & RegistryKeyName & "' could not be determined.")

                End If

            End If

        Catch ex As Exception
            'Report the exception
            ReportException(ex)
        End Try
    End Function

    'Use this public function to build the drive usage statistics
    Public Function GetDiskUsageStatisticsGraph()
        Try

            'Make the needed local variables
            Dim GraphWidth As Integer = 1024
            Dim GraphHeight As Integer = 750
            Dim HeightModifier As Integer = 7

            Dim GraphicalImage As Bitmap = New Bitmap(GraphWidth, GraphHeight)
            Dim GraphicsObjectGraph As Graphics = Graphics.FromImage(GraphicalImage)
            ' A new Bitmap of this size has an alpha channel, so clearing to Transparent leaves
            ' everything but the drawn parts see-through.
            GraphicsObjectGraph.Clear(Color.Transparent)

            'Make a holder for the current drawing location
            Dim CurrentLocation As PointF

            'Only process if the drives are known
            If DriveCount > 0 Then

                'Define the common point
                CurrentLocation = New PointF(535, 20)

                'Create a vertical string format
                Dim ContentFormat As New StringFormat
                ContentFormat.FormatFlags = StringFormatFlags.DirectionVertical

                'Draw the initial information
                If GraphTitle = "" Then
                    GraphicsObjectGraph.DrawString("Usage Summary @ " & Now.ToString, New Font("Tahoma", LabelFontSize), New SolidBrush(TextColor), New PointF(5, 5))
                Else
                    ' "[time]" in the user title is replaced by the current time. Without a title,
                    ' a default heading is drawn instead.
                    Dim TheTitle As String = GraphTitle.Replace("[time]", Now.ToString)
                    GraphicsObjectGraph.DrawString(TheTitle, New Font("Tahoma", LabelFontSize), New SolidBrush(TextColor), New PointF(5, 5))
                End If

                'Determine the graph unit size (based on the screen resolution)
                Dim GraphGridSize As Integer = CInt(GraphWidth / DriveCount)

                'Draw the usage statistics
                For i As Integer = 0 To DriveCount - 1

                    'Only draw if we should
                    If DriveList(i).ShowThisEntry Then

                        'Make the needed local variables
                        Dim FreeSpaceMB, TotalSpaceMB, DiskUsageStatistic, DiskSpaceBytes, DiskSizeBytes As Long

                        'Convert the items
                        DiskSpaceBytes = CLng(DriveList(i).DriveSpace) : DiskSizeBytes = CLng(DriveList(i).DriveSize)

                        'Convert from bytes --> KB --> MB
                        FreeSpaceMB = CLng(DiskSpaceBytes / 1024 / 1024)
                        ' A drive under half a megabyte rounds to 0 MB here. The division below
                        ' then gives a non-finite value, and its conversion to Long throws, ending
                        ' the whole graph before DiskUsageGraph is assigned.
                        TotalSpaceMB = CLng(DiskSizeBytes / 1024 / 1024)

                        'Build the disk usage statistic
                        DiskUsageStatistic = 100 - (FreeSpaceMB * 100) / TotalSpaceMB
                        ' DiskUsageStatistic now becomes the used percentage times 7, used as a
                        ' pixel height. Worked example: 60% used gives 420, so the bar spans Y 430
                        ' to 750 (height 320), and 100% used spans Y 150 to 750. At about 14% used
                        ' or less, the height is zero or below.
                        DiskUsageStatistic = DiskUsageStatistic * HeightModifier

                        'Clear the usage area
                        GraphicsObjectGraph.FillRectangle(New SolidBrush(GetColor(-1)), i * GraphGridSize + 5, 150, GraphGridSize - 20, GraphHeight - 100)

                        'Draw the box border
                        Dim GraphPen As Pen = New Pen(BorderColor, BorderThickness)
                        ' Columns are GraphWidth divided by DriveCount, rounded. Three drives give
                        ' 341 px columns, each box 321 px wide starting at x = i * 341 + 5. The
                        ' bar colour is GetColor of the used percentage, recovered by dividing by
                        ' HeightModifier.
                        If DrawBorders Then GraphicsObjectGraph.DrawRectangle(GraphPen, i * GraphGridSize + 5, 150, GraphGridSize - 20, GraphHeight - 100)

                        'Draw the disk usage statistics
                        GraphicsObjectGraph.FillRectangle(New SolidBrush(GetColor(CInt(DiskUsageStatistic / HeightModifier))), CSng(i * GraphGridSize + 5), CSng(GraphHeight - DiskUsageStatistic + 100), CSng(GraphGridSize - 20), CSng(DiskUsageStatistic - 100))

                        'Draw the disk usage statistics
                        If DrawBorders Then GraphicsObjectGraph.DrawRectangle(GraphPen, CSng(i * GraphGridSize + 5), CSng(GraphHeight + 100 - DiskUsageStatistic), CSng(GraphGridSize - 20), CSng(DiskUsageStatistic - 100))
                        GraphPen.Dispose()

                        'Draw the text
                        Dim LabelFont As New Font("Tahoma", LabelFontSize, FontStyle.Bold)
                        CurrentLocation = New PointF(i * GraphGridSize + 5, 150)
                        GraphicsObjectGraph.DrawString(DriveList(i).DriveName, LabelFont, New SolidBrush(TextColor), CurrentLocation)
                        ' The volume name is drawn vertically, 96 px below the drive name.
                        CurrentLocation.Y += 96
                        GraphicsObjectGraph.DrawString(DriveList(i).VolumeName, LabelFont, New SolidBrush(TextColor), CurrentLocation, ContentFormat)
                        LabelFont.Dispose()

                    End If

                Next

            Else

                'Warn the user that they are waiting for data
                GraphicsObjectGraph.DrawString("Checking Disk Usage...", New Font("Tahoma", LabelFontSize), New SolidBrush(TextColor), New PointF(5, 5))

            End If
            GraphicsObjectGraph.Dispose()

            'Save the graph
            DiskUsageGraph = GraphicalImage

            'Save the graph to disk, if requested
            If SaveImageTo <> "" Then

                'Get a clone of the image
                Dim GraphImage As Image = New Bitmap(GraphicalImage)
                ' DiskUsageGraph is assigned only after all drawing, so an exception while drawing
                ' leaves the previous graph in place. The file is written from a separate copy,
                ' and a failing save is reported after DiskUsageGraph has already been updated.
                GraphImage.Save(SaveImageTo)
                GraphImage.Dispose()

                'Add data to the system monitoring data list
                SystemMonitoringElementCount += 1
                ' Appended after the entries from the text build. Each graph build with
                ' SaveImageTo set adds one more entry unless the text build has reset the list in
                ' between.
                ReDim Preserve SystemMonitoringElements(SystemMonitoringElementCount)
                SystemMonitoringElements(SystemMonitoringElementCount).Name = "freeeeeespace.graphical-usage-report-filename"
                SystemMonitoringElements(SystemMonitoringElementCount).Value = SaveImageTo

            End If

        Catch ex As Exception
            'Report the exception
            ReportException(ex)
        End Try
    End Function

    ''' <summary>
    ''' A placeholder of the same 1024 by 750 size as the real graph. It returns Nothing if drawing
    ''' fails.
    ''' </summary>
    Public Function GetEmptyGraph() As Bitmap
        Try

            'Make the needed local variables
            Dim GraphWidth As Integer = 1024
            Dim GraphHeight As Integer = 750
            Dim GraphicalImage As Bitmap = New Bitmap(GraphWidth, GraphHeight)
            Dim GraphicsObjectGraph As Graphics = Graphics.FromImage(GraphicalImage)

            'Warn the user that they are waiting for data
            GraphicsObjectGraph.Clear(Color.Transparent)
            GraphicsObjectGraph.DrawString("Checking Disk Usage...", New Font("Tahoma", LabelFontSize), New SolidBrush(TextColor), New PointF(5, 5))
            GraphicsObjectGraph.Dispose()
            Return GraphicalImage

        Catch ex As Exception
            'Report the exception
            ReportException(ex)
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the monitored element list from scratch, starting at index 1. The order is:
    ''' observation time, tool name, ten entries per shown drive, the multi-line report, then the
    ''' single-line report. Two drives give 24 entries, and the graph may then add the image
    ''' filename as entry 25.
    ''' </summary>
    Public Function GetDiskUsageStatisticsText()
        'Use this public function to build the drive usage statistics
        Try

            'Make the tracking variables
            Dim TextBuff As String, FirstOutput As Boolean = True, DriveNumber As Integer = 0

            'Make the needed local variables
            Dim DiskGB As String, DiskUsageStatistic, DiskSpaceBytes, DiskSizeBytes, DiskUsedBytes As Long

            'Create the monitoring items
            CreateMonitoredElementList()

            'Describe the format of the information -- for meedio, the display is single line only
            Dim DiskInformationGBDisplay As String
            ' The host name match is case-sensitive. "meedio" and "sage" get one block per drive,
            ' from the template if one is set. Any other host gets a tab-separated table with a
            ' header line. Start uses the same test to choose its message events, so keep the two
            ' in step.
            If Not PluginHost = "meedio" And Not PluginHost = "sage" Then
                DiskInformationGBDisplay = "Disk" & ControlChars.Tab & "Free" & ControlChars.Tab & ControlChars.Tab & "Total" & ControlChars.Tab & ControlChars.Tab & "Usage" & ControlChars.CrLf
            Else
                DiskInformationGBDisplay = ""
            End If

            'Reset the alarm status
            AlarmCondition = False
            ' Cleared on every build, so a drive that falls back under the limit leaves the alarm
            ' list at the next scan.
            AlarmDevices = ""

            'Only process if the drives are known
            If DriveCount > 0 Then

                'Build the statistics for each drive
                For i As Integer = 0 To DriveCount - 1

                    'Only draw if we should
                    If DriveList(i).ShowThisEntry Then

                        'Convert the items
                        DiskSpaceBytes = CLng(DriveList(i).DriveSpace) : DiskSizeBytes = CLng(DriveList(i).DriveSize) : DiskUsedBytes = DiskSizeBytes - DiskSpaceBytes

                        'Convert from bytes --> KB --> MB
                        Dim FreeSpaceMB As Long = CLng(DiskSpaceBytes / 1024 / 1024)
                        ' A total of 0 MB makes the percentage below non-finite. Its conversion
                        ' throws, ending the text build before DiskUsage and the report entries
                        ' are stored.
                        Dim TotalSpaceMB As Long = CLng(DiskSizeBytes / 1024 / 1024)
                        Dim UsedSpaceMB As Long = CLng(DiskUsedBytes / 1024 / 1024)

                        'Convert from MB --> GB
                        Dim FreeSpaceGB As Single = CSng(FreeSpaceMB / 1024)
                        Dim TotalSpaceGBValue As Single = CSng(TotalSpaceMB / 1024)
                        Dim UsedSpaceGB As Single = CSng(UsedSpaceMB / 1024)

                        'Format the items
                        DiskGB = Format(FreeSpaceGB, "###0.00")
                        Dim TotalSpaceGB As String = Format(TotalSpaceGBValue, "###0.00")
                        Dim DiskUsedGB As String = Format(UsedSpaceGB, "###0.00")
                        Dim DiskMB As String = Format(FreeSpaceMB, "###0.00")
                        Dim TotalSpaceMBShort As String = Format(TotalSpaceMB, "###0.00")
                        ' Worked example: 122,880 MB free of 512,000 MB gives 120.00 GB free of
                        ' 500.00 GB, which is 24% free and 76% used. The MB values are whole
                        ' numbers and are formatted like "122880.00".
                        Dim DiskUsedMB As String = Format(UsedSpaceMB, "###0.00")

                        'Build the disk usage statistic
                        DiskUsageStatistic = CLng((FreeSpaceMB * 100) / TotalSpaceMB)

                        'if the disk usage is too high, then sound an alarm
                        If 100 - DiskUsageStatistic > AlarmLimit Then
                            ' DiskUsageStatistic here is the rounded percentage free, not the
                            ' scaled used value the graph uses. The test is strictly greater than:
                            ' with the default limit of 85, a drive that is 86% used raises the
                            ' alarm and one that is 85% used does not.
                            AlarmCondition = True
                            If FirstOutput Then
                                FirstOutput = False
                            Else
                                AlarmDevices &= ", "
                            End If
                            AlarmDevices &= DriveList(i).DriveName
                        End If

                        'Append the information
                        If Not PluginHost = "meedio" And Not PluginHost = "sage" Then

                            'Build the space structure (indexed by drive letter)
                            DiskInformationGBDisplay &= DriveList(i).DriveName & ControlChars.Tab & CStr(FreeSpaceMB) & " MB" & ControlChars.Tab & CStr(TotalSpaceMB) & " MB" & ControlChars.Tab & CStr(100 - DiskUsageStatistic) & "%" & ControlChars.CrLf

                        Else

                            'build the disk free/total statistic -- use the GB data!!!!
                            If i > 0 Then
                                ' Adds a blank line between drive blocks. Every slot below
                                ' DriveCount is shown, so only the first block has nothing before
                                ' it.
                                DiskInformationGBDisplay &= ControlChars.CrLf & ControlChars.CrLf
                            End If

                            'Use the user-supplied template, if any
                            If Not (TextualMessage = "") Then

                                'Create the resulting strings
                                Dim SingleLineDisplay As String
                                ' Placeholders are matched case-sensitively, and any the template
                                ' lacks are simply not inserted. [percentused] and
                                ' [percentremaining] always add up to 100.
                                SingleLineDisplay = TextualMessage
                                SingleLineDisplay = SingleLineDisplay.Replace("[drivename]", DriveList(i).DriveName)
                                SingleLineDisplay = SingleLineDisplay.Replace("[volumename]", DriveList(i).VolumeName)
                                SingleLineDisplay = SingleLineDisplay.Replace("[percentused]", CStr(100 - DiskUsageStatistic))
                                SingleLineDisplay = SingleLineDisplay.Replace("[percentremaining]", CStr(DiskUsageStatistic))
                                SingleLineDisplay = SingleLineDisplay.Replace("[gbremaining]", DiskGB)
                                SingleLineDisplay = SingleLineDisplay.Replace("[gbused]", DiskUsedGB)
                                SingleLineDisplay = SingleLineDisplay.Replace("[gbtotal]", TotalSpaceGB)
                                SingleLineDisplay = SingleLineDisplay.Replace("[mbremaining]", DiskMB)
                                SingleLineDisplay = SingleLineDisplay.Replace("[mbused]", DiskUsedMB)
                                SingleLineDisplay = SingleLineDisplay.Replace("[mbtotal]", TotalSpaceMBShort)
                                DiskInformationGBDisplay &= SingleLineDisplay
                            Else
                                DiskInformationGBDisplay &= DriveList(i).DriveName & " (" & DriveList(i).VolumeName & ") is at " & 100 - DiskUsageStatistic & "% usage (" & DiskUsageStatistic & "% remaining).  There are " & DiskGB & " GB available (of " & TotalSpaceGB & " GB)."
                            End If

                        End If

                        'Build a single-line text string
                        TextBuff &= DriveList(i).DriveName & " (" & DriveList(i).VolumeName & ") is at " & 100 - DiskUsageStatistic & "% usage (" & DiskUsageStatistic & "% remaining).  There are " & DiskGB & " GB available (of " & TotalSpaceGB & " GB)."

                        'Add the information to the system (monitoring drive name)
                        DriveNumber += 1
                        SystemMonitoringElementCount += 1
                        ReDim Preserve SystemMonitoringElements(SystemMonitoringElementCount)
                        SystemMonitoringElements(SystemMonitoringElementCount).Name = "freeeeeespace.drive-" & CStr(DriveNumber) & "-name"
                        SystemMonitoringElements(SystemMonitoringElementCount).Value = DriveList(i).DriveName

                        'Add the information to the system (monitoring volume name)
                        SystemMonitoringElementCount += 1
                        ReDim Preserve SystemMonitoringElements(SystemMonitoringElementCount)
                        SystemMonitoringElements(SystemMonitoringElementCount).Name = "freeeeeespace.drive-" & CStr(DriveNumber) & "-volume-name"
                        SystemMonitoringElements(SystemMonitoringElementCount).Value = DriveList(i).VolumeName

                        'Add the information to the system (monitoring return the free percent)
                        SystemMonitoringElementCount += 1
                        ReDim Preserve SystemMonitoringElements(SystemMonitoringElementCount)
                        SystemMonitoringElements(SystemMonitoringElementCount).Name = "freeeeeespace.drive-" & CStr(DriveNumber) & "-percent-used"
                        SystemMonitoringElements(SystemMonitoringElementCount).Value = CStr(100 - DiskUsageStatistic)
                        SystemMonitoringElementCount += 1
                        ReDim Preserve SystemMonitoringElements(SystemMonitoringElementCount)
                        SystemMonitoringElements(SystemMonitoringElementCount).Name = "freeeeeespace.drive-" & CStr(DriveNumber) & "-percent-free"
                        SystemMonitoringElements(SystemMonitoringElementCount).Value = CStr(DiskUsageStatistic)

                        'Add the information to the system (monitoring total space)
                        SystemMonitoringElementCount += 1
                        ReDim Preserve SystemMonitoringElements(SystemMonitoringElementCount)
                        SystemMonitoringElements(SystemMonitoringElementCount).Name = "freeeeeespace.drive-" & CStr(DriveNumber) & "-mb-total"
                        SystemMonitoringElements(SystemMonitoringElementCount).Value = TotalSpaceMBShort
                        SystemMonitoringElementCount += 1
                        ReDim Preserve SystemMonitoringElements(SystemMonitoringElementCount)
                        SystemMonitoringElements(SystemMonitoringElementCount).Name = "freeeeeespace.drive-" & CStr(DriveNumber) & "-mb-free"
                        SystemMonitoringElements(SystemMonitoringElementCount).Value = DiskMB
                        SystemMonitoringElementCount += 1
                        ReDim Preserve SystemMonitoringElements(SystemMonitoringElementCount)
                        SystemMonitoringElements(SystemMonitoringElementCount).Name = "freeeeeespace.drive-" & CStr(DriveNumber) & "-mb-used"
                        SystemMonitoringElements(SystemMonitoringElementCount).Value = DiskUsedMB
                        SystemMonitoringElementCount += 1
                        ReDim Preserve SystemMonitoringElements(SystemMonitoringElementCount)
                        SystemMonitoringElements(SystemMonitoringElementCount).Name = "freeeeeespace.drive-" & CStr(DriveNumber) & "-gb-total"
                        SystemMonitoringElements(SystemMonitoringElementCount).Value = TotalSpaceGB
                        SystemMonitoringElementCount += 1
                        ReDim Preserve SystemMonitoringElements(SystemMonitoringElementCount)
                        SystemMonitoringElements(SystemMonitoringElementCount).Name = "freeeeeespace.drive-" & CStr(DriveNumber) & "-gb-free"
                        SystemMonitoringElements(SystemMonitoringElementCount).Value = DiskGB
                        SystemMonitoringElementCount += 1
                        ReDim Preserve SystemMonitoringElements(SystemMonitoringElementCount)
                        SystemMonitoringElements(SystemMonitoringElementCount).Name = "freeeeeespace.drive-" & CStr(DriveNumber) & "-gb-used"
                        SystemMonitoringElements(SystemMonitoringElementCount).Value = DiskUsedGB

                    End If

                Next

            End If

            'Save the disk usage statistics
            DiskUsage = DiskInformationGBDisplay

            'Save the disk usage statistics
            DiskUsageSingleLine = TextBuff

            'Add the information to the system (monitoring return the multiline message)
            SystemMonitoringElementCount += 1
            ' These two entries are stored after the loop, so they always come after the drive
            ' entries from this build. An exception above skips them and leaves DiskUsage at its
            ' previous value.
            ReDim Preserve SystemMonitoringElements(SystemMonitoringElementCount)
            SystemMonitoringElements(SystemMonitoringElementCount).Name = "freeeeeespace.textual-usage-report"
            SystemMonitoringElements(SystemMonitoringElementCount).Value = DiskUsage

            'Add the information to the system (monitoring return the single line message)
            SystemMonitoringElementCount += 1
            ReDim Preserve SystemMonitoringElements(SystemMonitoringElementCount)
            SystemMonitoringElements(SystemMonitoringElementCount).Name = "freeeeeespace.textual-usage-report-single-line"
            SystemMonitoringElements(SystemMonitoringElementCount).Value = DiskUsageSingleLine

        Catch ex As Exception

            'Report the exception
            ReportException(ex)
        End Try

    End Function

    ''' <summary>
    ''' "MIMIC_QUERY" returns the stored list without changing it. Any other text is stored after
    ''' every "MIMIC_TEXT=" in it is removed. Setting NextScan to Now makes the next loop pass
    ''' rescan with the new list. The update path returns Nothing.
    ''' </summary>
    Public Function ExcludeListChanged(ByVal NewList As String) As String
        Try

            'Handle a query/update mimic
            If NewList = "MIMIC_QUERY" Then
                Return Me.Get_Registry_Value("registry.hkey_current_user.software\branovel.excluded_drives")
            End If

            'If not, handle an update mimic
            NewList = NewList.Replace("MIMIC_TEXT=", "")

            'Alert the user that the eventis being processed
            Trace.WriteLine("Plugin (Event Manager):  The drive exclusion list was changed to '" & NewList & "'.")

            'Update the registry value with the new list
            Me.Set_Registry_Value("registry.hkey_current_user.software\branovel.excluded_drives", NewList)

            'Next update will be immediate
            NextScan = Now

        Catch ex As Exception
            'Report the exception
            ReportException(ex)
        End Try
    End Function

    ''' <summary>
    ''' Uses the same query and update handling as ExcludeListChanged. The stored text is read with
    ''' CInt on every scan, so it must be numeric.
    ''' </summary>
    Public Function AlarmLimitChanged(ByVal NewLimit As String) As String
        Try

            'Handle a query/update mimic
            If NewLimit = "MIMIC_QUERY" Then
                Return Me.Get_Registry_Value("registry.hkey_current_user.software\branovel.free_space_alarm_limit")
            End If

            'If not, handle an update mimic
            NewLimit = NewLimit.Replace("MIMIC_TEXT=", "")

            'Alert the user that the eventis being processed
            Trace.WriteLine("Plugin (Event Manager):  The free space alarm limit was changed to '" & NewLimit & "'.")

            'Update the registry value with the new list
            Me.Set_Registry_Value("registry.hkey_current_user.software\branovel.free_space_alarm_limit", NewLimit)

            'Next update will be immediate
            NextScan = Now

        Catch ex As Exception
            'Report the exception
            ReportException(ex)
        End Try
    End Function

    Public Function DrawDiskUsageStatisticsText() As String
        Try

            'Return the data
            Return DiskUsage

        Catch ex As Exception
            'Report the exception
            ReportException(ex)
        End Try

    End Function

    Public Function DrawDiskUsageStatisticsGraph() As Bitmap
        Try

            'Return the data
            Return DiskUsageGraph

        Catch ex As Exception
            'Report the exception
            ReportException(ex)
        End Try

    End Function

    ''' <summary>
    ''' Takes a used percentage: 0 to 50 gives the clear colour, 51 to 75 the warning colour and 76
    ''' to 100 the alarm colour. -1 is reserved for the empty box background, and any other value
    ''' falls back to the alarm colour.
    ''' </summary>
    Private Function GetColor(ByVal UsedPercentage As Integer) As Color
        'This routine is used to determine the color of any usage statistics

        Try

            'Select the proper item based on the percentage
            Select Case UsedPercentage
                Case 0 To 50
                    Return GraphItemClearColor
                Case 51 To 75
                    Return GraphItemWarningColor
                Case 76 To 100
                    Return GraphItemAlarmColor
                Case -1
                    Return GraphItemBackgroundColor
                Case Else
                    Return GraphItemAlarmColor
            End Select

        Catch ex As Exception
            'Report the exception
            ReportException(ex)
        End Try

    End Function

    Private Function Dispatch_Event(ByVal EventDetails As ExternalEvent)
        'This routine dispatches any external events to the relevant event handlers

        'Notify the user
        Debug.WriteLine("Plugin (Event Manager):  Event '" & EventDetails.EventName & "' with data of '" & EventDetails.EventData & "' has been received.")

    End Function

    Public Sub Start()

        ' Sleeps for StartupDelay milliseconds (20 s by default) before the counter is set up, so
        ' that value must be set before Start is called.
        Try

            'Wait for the genie application to further process -- make sure that all objects are created
            System.Threading.Thread.Sleep(StartupDelay)

            'Initialize the CPU queries
            perfCounter.CategoryName = "Processor"
            perfCounter.CounterName = "% Processor Time"
            perfCounter.InstanceName = "_Total"

            'Take a pair of samples and throw them away because the answers
            ' will always be wrong
            perfCounter.NextValue()
            ' A rate counter's first NextValue has no earlier sample to compare with and returns
            ' 0.
            perfCounter.NextValue()

            'Read the initial data
            CPUUsage = "" : DiskCount = "" : OldDiskCount = "" : 'Bug (NULLREF)

            Try
                'Force an initial update
                GetDiskUsageStatisticsText()
                ' This runs before any QueryDiskSpace, so DriveCount is 0: the text holds no drive
                ' lines and the graph shows "Checking Disk Usage...". Setting NextScan equal to
                ' FloatingDate makes the first loop pass do the real scan.
                GetDiskUsageStatisticsGraph()

                'Initialize the date on which something was last read
                FloatingDate = Now

                'Next update will be immediately
                NextScan = FloatingDate
            Catch ex As Exception
                'Report the exception
                ReportException(ex)
            End Try

            'Loop forever
            Do While ProcessEvents

                'Track any changes to the display
                OldDiskCount = DiskCount : OldCPUUsage = CPUUsage

                'Process any pending events in the queue
                While EventQueue.Count > 0
                    ' Queued events are only logged by Dispatch_Event, and the queue is emptied on
                    ' every pass.
                    Dispatch_Event(CType(EventQueue.Dequeue(), ExternalEvent))
                End While

                'Perform any CPU monitoring
                Try
                    RefreshCPUUsage()
                Catch ex As Exception
                    'Report the exception
                    ReportException(ex)
                End Try

                'Update the disk usage statistics (once per hour)
                If FloatingDate >= NextScan Then

                    'Update the data
                    Try
                        ' NextScan advances 60 minutes from its scheduled value, not from Now. A
                        ' push that sets NextScan to Now takes effect within about one loop pass,
                        ' and the hour restarts from the push time. If the loop falls several
                        ' hours behind, consecutive passes keep scanning until NextScan passes
                        ' FloatingDate.
                        RefreshData()
                    Catch ex As Exception
                        'Report the exception
                        ReportException(ex)
                    End Try

                    'Update the display
                    If FireDiskUsageStatisticsChange Then
                        'Fire the event only if the data connected plugin(s) are loaded!
                        FireExternalEvent("System Monitor", "DISKUSAGESTATISTICSGRAPHCHANGE", "")
                        FireExternalEvent("System Monitor", "DISKUSAGESTATISTICSTEXTCHANGE", "")
                    End If

                    'Based on the host, display the appropriate information
                    If Not PluginHost = "meedio" And Not PluginHost = "sage" Then

                        'request a save
                        If Not AlarmCondition Then
                            FireExternalEvent("System Monitor", "RECORD_MESSAGE", "The system monitor has determined that there is adequate free space on all storage devices.;System Monitor Report")
                        Else
                            FireExternalEvent("System Monitor", "RECORD_MESSAGE", "The system monitor has determined that the following storage devices are dangerously low on free space:" & ControlChars.CrLf & ControlChars.CrLf & AlarmDevices & ";System Monitor Report")
                        End If

                    Else

                        'request a save
                        If Not AlarmCondition Then
                            FireExternalEvent("System Monitor", "MESSAGE_OK", "The system monitor has determined that there is adequate free space on all storage devices.")
                        Else
                            ' The payload is only the comma-separated drive names, such as "C:,
                            ' E:".
                            FireExternalEvent("System Monitor", "MESSAGE_ALARM", AlarmDevices)
                        End If

                    End If

                    'Increment the timer
                    NextScan = NextScan.AddMinutes(60)

                End If

                'Send a drive count message if the item changes
                If FireDiskUsageStatisticsChange Then
                    ' Both values are compared with the copies taken at the start of this pass, so
                    ' each change is sent once. CPUUsage holds a whole percentage, so only
                    ' whole-percent changes are sent, and DiskCount changes only when a scan runs.
                    If Not DiskCount = OldDiskCount Then
                        FireExternalEvent("System Monitor", "DRIVECOUNTCHANGE", DiskCount)
                    End If
                    If Not CPUUsage = OldCPUUsage Then
                        FireExternalEvent("System Monitor", "CPUUSAGECHANGE", CPUUsage)
                    End If
                End If

                'Pause the thread to be good to the CPU
                Thread.Sleep(2000)

                'Keep the current date
                FloatingDate = Now

            Loop

        Catch ex As Exception
            'Report the exception
            ReportException(ex)
        End Try
    End Sub

    Public Function ReportException(ByVal ex As Exception)
        'This function is used to report any exceptions that occur to the user

        Try

            'Trace the event
            Trace.WriteLine("Plugin (Event Manager):  An exception has been thrown.  Details:  " & ex.ToString)

        Catch ex2 As Exception
            'Report the exception
            Trace.WriteLine("Plugin (Event Manager):  An exception has been throwing while processing an exception.")
            ReportException(ex2)
        End Try

    End Function

End Class
