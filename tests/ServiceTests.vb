' All tests that use wmi.xml, serv.lic and the event log are in this class, so none run in parallel.
Public Class ServiceTests
    Implements IDisposable

    ' two processors, a base board, and two disks: "C:" on the first, "/" on the second
    Private Const Machine As String =
        "<machine>" &
        "<Win32_Processor ProcessorID='CPU-A' /><Win32_Processor ProcessorID='CPU-B' />" &
        "<Win32_BaseBoard SerialNumber='BOARD-1' />" &
        "<Win32_DiskDrive DeviceID='\\.\PHYSICALDRIVE0' PNPDeviceID='SCSI\DISK&amp;VEN_A\4&amp;0' SerialNumber='DISK-0' />" &
        "<Win32_DiskDrive DeviceID='\\.\PHYSICALDRIVE1' PNPDeviceID=""SCSI\DISK&amp;VEN_B\it's"" SerialNumber='DISK-1' />" &
        "<Win32_DiskPartition DeviceID='Disk #0, Partition #0' /><Win32_DiskPartition DeviceID='Disk #1, Partition #0' />" &
        "<Win32_LogicalDisk DeviceID='C:' /><Win32_LogicalDisk DeviceID='/' />" &
        "<Win32_DiskDriveToDiskPartition Antecedent='\\.\PHYSICALDRIVE0' Dependent='Disk #0, Partition #0' />" &
        "<Win32_DiskDriveToDiskPartition Antecedent='\\.\PHYSICALDRIVE1' Dependent='Disk #1, Partition #0' />" &
        "<Win32_LogicalDiskToPartition Antecedent='Disk #0, Partition #0' Dependent='C:' />" &
        "<Win32_LogicalDiskToPartition Antecedent='Disk #1, Partition #0' Dependent='/' />" &
        "</machine>"

    ''' <summary>
    ''' Each test gets its own folder under the temp path for the event log, and Dispose deletes it
    ''' with everything in it.
    ''' </summary>
    Private ReadOnly logFolder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ' the service's folder: under Mono, that of the mono binary
    Private ReadOnly licence As String = Path.Combine(Path.GetDirectoryName(Process.GetCurrentProcess.MainModule.FileName), "serv.lic")
    ''' <summary>
    ''' This is created only after the constructor has written wmi.xml and redirected the event log,
    ''' so the service sees both.
    ''' </summary>
    Private ReadOnly service As HostedService

    ' OnStart and OnStop, called as the host calls them
    Private Class HostedService
        Inherits SES3LicencingService

        Public Sub StartAndStop()
            ' OnStart gets an empty argument array, and OnStop follows it.
            OnStart(New String() {})
            OnStop()
        End Sub
    End Class

    Public Sub New()
        File.WriteAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "wmi.xml"), Machine)
        ' With a "local:" value, Mono keeps event logs as files under the given folder instead of
        ' the system log.
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & logFolder)
        service = New HostedService
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' File.Delete does not fail when the file is absent, so tests that never write a licence
        ' still dispose cleanly.
        File.Delete(licence)
        Directory.Delete(logFolder, True)
    End Sub

    Private Function Logged() As String
        ' The messages of all entries in SES3Log are joined by line feeds, so Contains can find
        ' text in any one of them.
        Return String.Join(vbLf, New EventLog("SES3Log").Entries.Cast(Of EventLogEntry).Select(Function(entry) entry.Message))
    End Function

    <Fact>
    Public Sub StartsAndStopsWithoutLicence()
        service.StartAndStop()

        Assert.DoesNotContain("access granted", Logged())
    End Sub

    <Fact>
    Public Sub RefusesLicenceThatTheDiskKeyDoesNotOpen()
        File.WriteAllText(licence, "not a licence")

        service.StartAndStop()

        Dim log As String = Logged()
        Assert.Contains("Retrieving licence data (scenario 1)", log)
        Assert.Contains("Retrieving licence data (scenario 1.1: ******)", log)
        Assert.Contains("Error checking licence", log)
        Assert.DoesNotContain("access granted", log)
    End Sub

    <Fact>
    Public Sub GetOnlyDateTakesBothForms()
        Assert.Equal("2026.12.31", service.GetOnlyDate("2026-12-31"))
        Assert.Equal("31.12.2026", service.GetOnlyDate("31.12.2026"))
        Assert.Equal("", service.GetOnlyDate(""))
    End Sub

    <Fact>
    Public Sub ReadsTheHardwareIdentity()
        ' Both ProcessorID values are expected in their Machine order, joined by "|".
        Assert.Equal("CPU-A|CPU-B", service.GetCPUID())
        Assert.Equal("BOARD-1", service.GetBIOSId())
        ' In Machine, "/" links through partition "Disk #1, Partition #0" to PHYSICALDRIVE1, whose
        ' SerialNumber is DISK-1. "Q" matches no logical disk.
        Assert.Equal("DISK-1", service.GettHDDId_byLetter("/"))
        Assert.Equal("", service.GettHDDId_byLetter("Q"))
    End Sub
End Class
