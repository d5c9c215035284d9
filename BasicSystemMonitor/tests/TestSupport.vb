Imports System.Collections.Generic
Imports System.IO
Imports Microsoft.Win32

' The worker threads, the registry and diskusageimage.bmp are shared: tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Collects what a plugin sends: through the callbacks handed to Plugin.Initialize, and as a
''' trace listener for what InLibraryIntermediary writes to the trace log.
''' </summary>
Public Class PluginLog
    Inherits TraceListener

    Private ReadOnly Lines As New List(Of String)

    Public Delegate Function MessageHandler(ByVal Message As Object) As Object
    Public Delegate Function EventHandler(ByVal Source As Object, ByVal Name As Object, ByVal Data As Object) As Object

    Public ReadOnly OnMessage As New MessageHandler(AddressOf Message)
    Public ReadOnly OnEvent As New EventHandler(AddressOf PluginEvent)

    Private Function Message(ByVal Text As Object) As Object
        WriteLine(CStr(Text))
        Return Nothing
    End Function

    Private Function PluginEvent(ByVal Source As Object, ByVal Name As Object, ByVal Data As Object) As Object
        WriteLine("EVENT " & CStr(Name) & "=" & CStr(Data))
        Return ""
    End Function

    Public Overrides Sub Write(ByVal Text As String)
        WriteLine(Text)
    End Sub

    Public Overrides Sub WriteLine(ByVal Text As String)
        SyncLock Lines
            Lines.Add(Text)
        End SyncLock
    End Sub

    Public Sub Clear()
        SyncLock Lines
            Lines.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' The first line holding Text, waited for up to Seconds; Nothing if none came.
    ''' </summary>
    Public Function WaitFor(ByVal Text As String, Optional ByVal Seconds As Integer = 15) As String
        Dim Deadline As Date = Now.AddSeconds(Seconds)
        Do
            SyncLock Lines
                For Each Line As String In Lines
                    If Line IsNot Nothing AndAlso Line.Contains(Text) Then Return Line
                Next
            End SyncLock
            If Now > Deadline Then Return Nothing
            Threading.Thread.Sleep(100)
        Loop
    End Function

End Class

''' <summary>
''' The plugin's settings key, and this machine's drives as the plugin measures them.
''' </summary>
Public Module Machine

    Public Sub SetSettings(ByVal ExcludedDrives As String, ByVal AlarmLimit As String)
        Using Key As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Branovel")
            Key.SetValue("EXCLUDED_DRIVES", ExcludedDrives)
            Key.SetValue("FREE_SPACE_ALARM_LIMIT", AlarmLimit)
        End Using
    End Sub

    Public Function Setting(ByVal Name As String) As String
        Using Key As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Branovel")
            Return CStr(Key.GetValue(Name))
        End Using
    End Function

    ''' <summary>
    ''' The local and network drives, which the plugin lists.
    ''' </summary>
    Public Function ListedDrives() As List(Of DriveInfo)
        Dim Drives As New List(Of DriveInfo)
        For Each Drive As DriveInfo In DriveInfo.GetDrives()
            If Drive.DriveType = DriveType.Fixed Or Drive.DriveType = DriveType.Network Then Drives.Add(Drive)
        Next
        Return Drives
    End Function

    Public Function FreeMB(ByVal Drive As DriveInfo) As Long
        Return CLng(Drive.TotalFreeSpace / 1024 / 1024)
    End Function

    Public Function TotalMB(ByVal Drive As DriveInfo) As Long
        Return CLng(Drive.TotalSize / 1024 / 1024)
    End Function

    Public Function PercentUsed(ByVal Drive As DriveInfo) As Long
        Return 100 - CLng(FreeMB(Drive) * 100 / TotalMB(Drive))
    End Function

    ''' <summary>
    ''' Whether any pixel on an 8-pixel grid has the colour.
    ''' </summary>
    Public Function Shows(ByVal Graph As Bitmap, ByVal Colour As Color) As Boolean
        For X As Integer = 0 To Graph.Width - 1 Step 8
            For Y As Integer = 0 To Graph.Height - 1 Step 8
                If Graph.GetPixel(X, Y).ToArgb = Colour.ToArgb Then Return True
            Next
        Next
        Return False
    End Function

End Module
