' Stand-in for WMI (System.Management), a Windows service that Mono lacks. It answers the one query
' the plug-in makes, the instances of Win32_LogicalDisk, from this machine's System.IO.DriveInfo.
Imports System.Collections
Imports System.Collections.Generic
Imports System.IO

Namespace System.Management

    Public Class ManagementClass

        Private ReadOnly ClassPath As String

        Public Sub New(ByVal path As String)
            ClassPath = path
        End Sub

        ''' <summary>
        ''' One object per drive. A drive that is not ready keeps its name and type, and its volume
        ''' name, size and free space are Nothing, as WMI leaves them null.
        ''' </summary>
        Public Function GetInstances() As ManagementObjectCollection
            If ClassPath <> "Win32_LogicalDisk" Then Throw New NotSupportedException("Only Win32_LogicalDisk is served: " & ClassPath)
            Dim Disks As New List(Of ManagementObject)
            For Each Drive As DriveInfo In DriveInfo.GetDrives()
                Dim Ready As Boolean = Drive.IsReady
                Dim Disk As New ManagementObject
                Disk.Properties.Add("DeviceID", Drive.Name)
                Disk.Properties.Add("DriveType", CUInt(Drive.DriveType))
                Disk.Properties.Add("VolumeName", If(Ready, Drive.VolumeLabel, Nothing))
                Disk.Properties.Add("Size", If(Ready, CType(CULng(Drive.TotalSize), Object), Nothing))
                Disk.Properties.Add("FreeSpace", If(Ready, CType(CULng(Drive.TotalFreeSpace), Object), Nothing))
                Disks.Add(Disk)
            Next
            Return New ManagementObjectCollection(Disks)
        End Function

    End Class

    Public Class ManagementObjectCollection
        Implements IEnumerable

        Private ReadOnly Items As List(Of ManagementObject)

        Friend Sub New(ByVal objects As List(Of ManagementObject))
            Items = objects
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function

    End Class

    Public Class ManagementObject

        Public ReadOnly Property Properties As New PropertyDataCollection

        Default Public ReadOnly Property Item(ByVal propertyName As String) As Object
            Get
                Return Properties(propertyName).Value
            End Get
        End Property

    End Class

    Public Class PropertyDataCollection
        Implements IEnumerable

        Private ReadOnly Items As New List(Of PropertyData)

        Friend Sub Add(ByVal name As String, ByVal value As Object)
            Items.Add(New PropertyData(name, value))
        End Sub

        ''' <summary>
        ''' Throws for a name the object lacks, as WMI does.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal propertyName As String) As PropertyData
            Get
                For Each Data As PropertyData In Items
                    If String.Equals(Data.Name, propertyName, StringComparison.OrdinalIgnoreCase) Then Return Data
                Next
                Throw New ArgumentException("Not found: " & propertyName)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function

    End Class

    Public Class PropertyData

        Public ReadOnly Property Name As String
        Public ReadOnly Property Value As Object

        Friend Sub New(ByVal propertyName As String, ByVal propertyValue As Object)
            Name = propertyName
            Value = propertyValue
        End Sub

    End Class

End Namespace
