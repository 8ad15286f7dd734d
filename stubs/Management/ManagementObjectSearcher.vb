' Stand-in for WMI's System.Management on Linux, where WMI can't be had: answers the two queries Module1 makes,
' SELECT * FROM Win32_DiskDrive and SELECT * FROM Win32_DiskPartition, from this machine's block devices.
Public Class ManagementObjectSearcher

    Private ReadOnly queryString As String

    Public Sub New(ByVal queryString As String)
        Me.queryString = queryString
    End Sub

    ' One Win32_DiskDrive per disk under /sys/block with a device entry, in name order, Index its position;
    ' one Win32_DiskPartition per partition of those disks, BootPartition where it holds the root file system.
    Public Function [Get]() As List(Of ManagementObject)
        Dim drives As New List(Of ManagementObject)
        Dim partitions As New List(Of ManagementObject)
        Dim rootDevice As String = File.ReadAllLines("/proc/self/mountinfo").Select(Function(l) l.Split(" "c)).Last(Function(f) f(4) = "/")(2)
        Dim disks As List(Of String) = Directory.GetDirectories("/sys/block").Where(Function(d) Directory.Exists(d & "/device")).OrderBy(Function(d) d, StringComparer.Ordinal).ToList()
        For index As Integer = 0 To disks.Count - 1
            Dim disk As String = disks(index)
            drives.Add(New ManagementObject From {{"Index", CUInt(index)}, {"SerialNumber", ReadText(disk & "/serial", disk & "/device/serial")},
                       {"Model", ReadText(disk & "/device/model")}, {"Size", CULng(ReadText(disk & "/size")) * 512UL}})
            For Each part As String In Directory.GetDirectories(disk).Where(Function(p) File.Exists(p & "/partition")).OrderBy(Function(p) p, StringComparer.Ordinal)
                partitions.Add(New ManagementObject From {{"DiskIndex", CUInt(index)}, {"BootPartition", ReadText(part & "/dev") = rootDevice}})
            Next
        Next
        Select Case queryString.Split(" "c).Last().ToLowerInvariant()
            Case "win32_diskdrive" : Return drives
            Case "win32_diskpartition" : Return partitions
            Case Else : Throw New NotSupportedException(queryString)
        End Select
    End Function

    ' The trimmed text of the first of files that exists, "" where none does.
    Private Shared Function ReadText(ByVal ParamArray files() As String) As String
        Dim found As String = files.FirstOrDefault(Function(f) File.Exists(f))
        Return If(found Is Nothing, "", File.ReadAllText(found).Trim())
    End Function

End Class

' A WMI object: its properties by name, whatever the letter case.
Public Class ManagementObject
    Inherits Dictionary(Of String, Object)

    Public Sub New()
        MyBase.New(StringComparer.OrdinalIgnoreCase)
    End Sub

End Class
