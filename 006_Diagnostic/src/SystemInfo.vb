Imports System.Management

''' <summary>
''' Facts about this PC for PCInfo.txt of the support package (createSystemAndUserInfoFile), read
''' through WMI (Win32_ComputerSystem and Win32_OperatingSystem) when the object is built.
''' </summary>
Public Class SystemInfo
    ''' <summary>
    ''' Reads this PC's details when the object is built. The fields start from defaults or
    ''' Environment values, then WMI values from Win32_ComputerSystem and Win32_OperatingSystem
    ''' overwrite them. If a query returns several instances, the last one wins. If it returns none,
    ''' the earlier values stay, such as TotalPhysicalMemory "0".
    ''' </summary>
    Public ComputerName As String = ""
    Public Manufacturer As String = ""
    Public Model As String = ""
    Public SystemType As String = ""
    Public TotalPhysicalMemory As String = "0"
    Public OsName As String = ""
    Public OSVersion As String = ""
    Public WindowsDirectory As String = ""

    Public Sub New()
        ComputerName = Environment.MachineName
        OSVersion = Environment.OSVersion.VersionString
        For Each cs As ManagementObject In New ManagementObjectSearcher("SELECT * FROM Win32_ComputerSystem").Get()
            ' Concatenating with "" turns a Nothing property into "" and a numeric value, such as
            ' TotalPhysicalMemory, into its decimal text.
            ComputerName = "" & cs("Name")
            Manufacturer = "" & cs("Manufacturer")
            Model = "" & cs("Model")
            SystemType = "" & cs("SystemType")
            TotalPhysicalMemory = "" & cs("TotalPhysicalMemory")
        Next
        For Each os As ManagementObject In New ManagementObjectSearcher("SELECT * FROM Win32_OperatingSystem").Get()
            OsName = "" & os("Caption")
            ' This replaces the Environment version string with WMI's bare version number.
            OSVersion = "" & os("Version")
            WindowsDirectory = "" & os("WindowsDirectory")
        Next
    End Sub
End Class
