Imports System.IO
Imports System.Management
Imports System.Xml
Imports ClientService.Worker.KeyScanner
Imports Xunit

Public Class KeyScannerTests

    Public Sub New()
        Environment.SetEnvironmentVariable("WMI_REPOSITORY", SamplePath("wmi", "repository.xml"))
    End Sub

    Private Shared Function Scan(ByVal wmiClass As String, ByVal properties As String, Optional ByVal scanner As WMIScanner = Nothing) As List(Of String)
        Dim seen As New List(Of String)
        scanner = If(scanner, New WMIScanner())
        ' Records each raised property as class.name=value, in the order raised.
        AddHandler scanner.OnProperty, Sub(doc, className, name, value) seen.Add(className & "." & name & "=" & CStr(value))
        scanner.Scan(New XmlDocument, wmiClass, properties)
        Return seen
    End Function

    <Fact>
    Public Sub ScanRaisesEachPropertyOfEachInstance()
        ' Properties come instance by instance, with Model before SerialNumber within each.
        Assert.Equal({"Win32_DiskDrive.Model=WD Blue 1TB", "Win32_DiskDrive.SerialNumber=WD-123456", "Win32_DiskDrive.Model=Samsung 870", "Win32_DiskDrive.SerialNumber=S5Y1NX0"}, Scan("Win32_DiskDrive", "Model,SerialNumber"))
    End Sub

    <Fact>
    Public Sub TheFilterKeepsMatchingInstances()
        ' A name=value item keeps only instances whose property has that value; with no match,
        ' nothing is raised.
        Assert.Equal({"Win32_DiskDrive.Model=Samsung 870", "Win32_DiskDrive.SerialNumber=S5Y1NX0"}, Scan("Win32_DiskDrive", "Model,SerialNumber=S5Y1NX0"))
        Assert.Empty(Scan("Win32_DiskDrive", "Model,SerialNumber=none"))
    End Sub

    <Fact>
    Public Sub DatePropertiesAreConverted()
        ' InstallDate must come out as 09:30 at UTC+1, converted to local time.
        Assert.Equal({"Win32_OperatingSystem.InstallDate=" & New DateTimeOffset(2024, 3, 15, 9, 30, 0, TimeSpan.FromHours(1)).LocalDateTime.ToString(), "Win32_OperatingSystem.LastBootUpDate=" & New Date(2026, 12, 1).ToString()}, Scan("Win32_OperatingSystem", "InstallDate,LastBootUpDate"))
        ' ReleaseDate of Win32_BIOS makes the scan throw InvalidCastException.
        Assert.Throws(Of InvalidCastException)(Function() Scan("Win32_BIOS", "ReleaseDate"))
    End Sub

    <Fact>
    Public Sub NamespacesClassesAndRemoteHosts()
        Assert.Equal({"CIMV2", "WMI", "SecurityCenter2"}, New WMIScanner().GetNamespaces())
        Assert.Equal({"Win32_OperatingSystem", "Win32_DiskDrive", "Win32_BIOS"}, WMIScanner.GetClasses("root\CIMV2"))
        ' An unknown namespace gives an empty list rather than an exception.
        Assert.Empty(WMIScanner.GetClasses("root\Nowhere"))
        Assert.Throws(Of ManagementException)(Function() Scan("Win32_BIOS", "Manufacturer", New WMIScanner("otherhost", "u", "p")))
        ' Another host fails with ManagementException, while this machine's name in upper case is
        ' accepted, because the host check ignores case.
        Assert.Equal({"Win32_BIOS.Manufacturer=Example Inc."}, Scan("Win32_BIOS", "Manufacturer", New WMIScanner(Environment.MachineName.ToUpper(), "u", "p")))
    End Sub

End Class
