Imports System.Management
Imports System.Text
Imports System.Security.Cryptography
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.ServiceProcess
Imports System.Timers


''' <summary>
''' Runs as a Windows service that checks a hardware-bound licence file beside its executable at
''' start-up, then answers licence requests through files in the same folder. OnStart builds a
''' Simple3DES from a machine value and passes the text of serv.lic to its DecryptData. The machine
''' value is the exe drive's disk serial, else the first network interface's physical address, else
''' the processor ID. The licence is accepted only when the result's first two lines match the
''' current processor IDs and baseboard serials. On success it stores the company and two dates in
''' fields and starts a 5-second timer, whose OnTimer turns each request.dat into an answer.dat
''' built from those fields. Every step writes to a custom event log, with eventID growing after
''' each entry.
''' </summary>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class SES3LicencingService
    Inherits System.ServiceProcess.ServiceBase

    'some work to be able to install as a service
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure ServiceStatus
        Public dwServiceType As Long
        Public dwCurrentState As ServiceState
        Public dwControlsAccepted As Long
        Public dwWin32ExitCode As Long
        Public dwServiceSpecificExitCode As Long
        Public dwCheckPoint As Long
        Public dwWaitHint As Long
    End Structure
    ''' <summary>
    ''' Values follow the Win32 service state codes, from 1 for stopped to 7 for paused, so they can
    ''' be passed straight to SetServiceStatus.
    ''' </summary>
    Public Enum ServiceState
        SERVICE_STOPPED = &H1
        SERVICE_START_PENDING = &H2
        SERVICE_STOP_PENDING = &H3
        SERVICE_RUNNING = &H4
        SERVICE_CONTINUE_PENDING = &H5
        SERVICE_PAUSE_PENDING = &H6
        SERVICE_PAUSED = &H7
    End Enum
    ''' <summary>
    ''' Lets OnStart and OnStop report state changes to the service control manager through
    ''' ServiceBase.ServiceHandle.
    ''' </summary>
    Declare Auto Function SetServiceStatus Lib "advapi32.dll" (ByVal handle As System.IntPtr, ByRef serviceStatus As ServiceStatus) As Boolean

#Region " Component Designer generated code "

    ''' <summary>
    ''' InitializeComponent must run first because it sets ServiceName. The EventLog it creates is
    ''' then replaced here by a second instance bound to the custom source and log.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'docs say it should be this format
        InitializeComponent()

        'code to hook up to event log
        EventLog1 = New System.Diagnostics.EventLog
        ' The source is created only when missing, because registering it again for an existing
        ' source would fail. Source and Log are set afterwards so every later WriteEntry lands in
        ' SES3Log.
        If Not (System.Diagnostics.EventLog.SourceExists("SES3Source")) Then
            System.Diagnostics.EventLog.CreateEventSource("SES3Source", "SES3Log")
        End If
        EventLog1.Source = "SES3Source"
        EventLog1.Log = "SES3Log"

    End Sub

    'UserService overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one user Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New SES3LicencingService}

        ' Run blocks and hands control to the service control manager, which then calls OnStart
        ' and OnStop on the instance above.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  Do not modify it
    ' using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.EventLog1 = New System.Diagnostics.EventLog
        CType(Me.EventLog1, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'SES3LicencingService
        '
        Me.ServiceName = "SES3LicencingService"
        CType(Me.EventLog1, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

#End Region

    Friend WithEvents EventLog1 As System.Diagnostics.EventLog
    ''' <summary>
    ''' Shared counter used as the event ID of every log entry. Each writer increments it right
    ''' after writing, so entries carry 0, 1, 2 and so on in the order they were written.
    ''' </summary>
    Dim eventID As Integer = 0
    ''' <summary>
    ''' Company and the two dates stay empty unless OnStart accepts the licence. They are written
    ''' only there, before the timer exists, so OnTimer only ever reads accepted values.
    ''' </summary>
    Dim Company As String = ""
    Dim licDate1 As String = ""
    Dim licDate2 As String = ""


    'code to run when the service is started
    'the code here checks the licence and, if it is valid, starts a timer
    Protected Overrides Sub OnStart(ByVal args() As String)

        ' Only dwCurrentState and dwWaitHint are set. The wait hint of 100000 ms gives the slow
        ' WMI queries below time to finish before the service manager gives up on the start.
        Dim status As New ServiceStatus()
        status.dwCurrentState = ServiceState.SERVICE_START_PENDING
        status.dwWaitHint = 100000
        SetServiceStatus(Me.ServiceHandle, status)

        Dim AllOk As Boolean = False

        ' The licence and request files are looked up in the executable's own folder, not the
        ' working directory, which for a service is usually elsewhere.
        Dim Fullexe As String = System.Diagnostics.Process.GetCurrentProcess.MainModule.FileName
        Dim File As String = System.IO.Path.GetDirectoryName(Fullexe)

        If My.Computer.FileSystem.FileExists(File & "\serv.lic") Then
            Try
                EventLog1.WriteEntry("Retrieving netcard info", EventLogEntryType.Information, eventID)
                eventID += 1

                Dim NICs() As System.Net.NetworkInformation.NetworkInterface = _
                System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
                ' enka is the physical address of the first interface returned. It is only used as
                ' the key when the disk serial below comes back blank.
                Dim enka As String = NICs(0).GetPhysicalAddress().ToString()

                EventLog1.WriteEntry("Reading licence (" & File & ")", EventLogEntryType.Information, eventID)
                eventID += 1

                Dim lic As String = My.Computer.FileSystem.ReadAllText(File & "\serv.lic")

                EventLog1.WriteEntry("Licence read", EventLogEntryType.Information, eventID)
                eventID += 1

                ' The first character of the exe folder is taken as its drive letter, e.g. "C"
                ' from a folder under C:\, and upper-cased to match the letters WMI reports.
                If Trim(GettHDDId_byLetter(UCase(Strings.Left(File, 1)))) <> "" Then

                    EventLog1.WriteEntry("Retrieving licence data (scenario 1)", EventLogEntryType.Information, eventID)
                    eventID += 1

                    Dim slaptazodis As String = GettHDDId_byLetter(UCase(Strings.Left(File, 1)))
                    EventLog1.WriteEntry("Retrieving licence data (scenario 1.1: " & MaskValue(slaptazodis) & ")", EventLogEntryType.Information, eventID)
                    eventID += 1

                    Dim simple3a As New Simple3DES(GettHDDId_byLetter(UCase(Strings.Left(File, 1))))

                    EventLog1.WriteEntry("Test signal 1: " & MaskValue(GettHDDId_byLetter(UCase(Strings.Left(File, 1)))), EventLogEntryType.Information, eventID)
                    eventID += 1

                    EventLog1.WriteEntry("Test signal 2: " & lic, EventLogEntryType.Information, eventID)
                    eventID += 1

                    Dim readText1 = simple3a.DecryptData(lic)
                    ' Replace is not repeated, so each pair of spaces shrinks once; four spaces
                    ' become two, not one.
                    readText1 = Replace(readText1, "  ", " ")

                    EventLog1.WriteEntry("Test signal 3: " & readText1, EventLogEntryType.Information, eventID)
                    eventID += 1

                    EventLog1.WriteEntry("Retrieving licence data (scenario 1.2: " & readText1 & ")", EventLogEntryType.Information, eventID)
                    eventID += 1

                    If Split(readText1, vbLf)(0) = GetCPUID() Then
                        If Replace(Split(readText1, vbLf)(1), " ", "") = Replace(GetBIOSId(), " ", "") Then
                            Company = Split(readText1, vbLf)(3)
                            licDate1 = GetOnlyDate(Split(readText1, vbLf)(5))
                            licDate2 = GetOnlyDate(Split(readText1, vbLf)(6))
                            AllOk = True
                            EventLog1.WriteEntry("Licence checked, access granted (" & Company & ";" & licDate1 & ";" & licDate2 & ")", EventLogEntryType.Information, eventID)
                            eventID += 1
                        End If
                    End If
                Else
                    ' Second choice of key, used only when no disk serial was found for the exe
                    ' drive.
                    If Trim(enka) <> "" Then
                        Dim simple3b As New Simple3DES(enka)

                        Dim readText1 = simple3b.DecryptData(lic)
                        readText1 = Replace(readText1, "  ", " ")

                        If Split(readText1, vbLf)(0) = GetCPUID() Then
                            If Replace(Split(readText1, vbLf)(1), " ", "") = Replace(GetBIOSId(), " ", "") Then
                                Company = Split(readText1, vbLf)(3)
                                licDate1 = GetOnlyDate(Split(readText1, vbLf)(5))
                                licDate2 = GetOnlyDate(Split(readText1, vbLf)(6))
                                AllOk = True
                            End If
                        End If
                    Else
                        If GetCPUID() <> "" Then
                            Dim simple3c As New Simple3DES(GetCPUID())

                            Dim readText1 = simple3c.DecryptData(lic)
                            readText1 = Replace(readText1, "  ", " ")

                            If Split(readText1, vbLf)(0) = GetCPUID() Then
                                If Replace(Split(readText1, vbLf)(1), " ", "") = Replace(GetBIOSId(), " ", "") Then
                                    Company = Split(readText1, vbLf)(3)
                                    licDate1 = GetOnlyDate(Split(readText1, vbLf)(5))
                                    licDate2 = GetOnlyDate(Split(readText1, vbLf)(6))
                                    AllOk = True
                                End If
                            End If
                        Else
                            EventLog1.WriteEntry("Impossible to check the licence", EventLogEntryType.Information, eventID)
                            eventID += 1
                        End If
                    End If
                End If

            Catch ex As Exception
                ' Any failure while reading, decrypting or splitting the licence is logged and
                ' leaves AllOk False, so the service still starts but never serves requests.
                EventLog1.WriteEntry("Error checking licence: " & ex.Message, EventLogEntryType.Information, eventID)
                eventID += 1
            End Try
        End If

        ' The timer is started only after a licence has been accepted. Without it, request.dat is
        ' never answered.
        If AllOk Then
            Dim checkTimer As New Timer
            checkTimer.Interval = 5000
            AddHandler checkTimer.Elapsed, AddressOf OnTimer
            checkTimer.Start()
        End If

        ' RUNNING is reported whether or not the licence passed, so a failed check shows only in
        ' the event log.
        status.dwCurrentState = ServiceState.SERVICE_RUNNING
        SetServiceStatus(Me.ServiceHandle, status)
    End Sub

    ''' <summary>
    ''' Returns one asterisk per character, so logs show only the length of a value, e.g. "AB12"
    ''' becomes "****". Concatenating with "" turns Nothing into an empty string, giving "".
    ''' </summary>
    Private Function MaskValue(ByVal value As Object) As String
        Dim text As String = CStr(value & "")
        Return New String("*"c, text.Length)
    End Function

    ''' <summary>
    ''' Turns the first three dash-separated parts, or else the first three dot-separated parts,
    ''' into dot-separated text. For example "aa-bb-cc dd" gives "aa.bb.cc dd", and with dots any
    ''' fourth part is dropped. The input needs at least three parts; an empty input gives "".
    ''' </summary>
    Public Function GetOnlyDate(dt As String) As String
        If dt <> "" Then
            If InStr(dt, "-") > 0 Then
                GetOnlyDate = Split(dt, "-")(0) & "." & Split(dt, "-")(1) & "." & Split(dt, "-")(2)
            Else
                GetOnlyDate = Split(dt, ".")(0) & "." & Split(dt, ".")(1) & "." & Split(dt, ".")(2)
            End If
        Else
            GetOnlyDate = ""
        End If
    End Function
    ''' <summary>
    ''' Joins the ProcessorID of every processor WMI reports with "|" and strips the final
    ''' separator, e.g. two processors A and B give "A|B". A lone "|" is returned as it is.
    ''' </summary>
    Public Function GetCPUID() As String
        Dim objManagement As Management.ManagementObjectSearcher
        Dim mo As System.Management.ManagementObject = Nothing
        Dim objManagementCollection As System.Management.ManagementObjectCollection
        objManagement = New Management.ManagementObjectSearcher("Select ProcessorID From Win32_Processor")
        objManagementCollection = objManagement.Get()
        Dim sCpu As String = ""
        For Each mo In objManagementCollection
            sCpu &= mo("ProcessorID") & "|"
        Next

        objManagement.Dispose()
        objManagement = Nothing
        mo.Dispose()
        mo = Nothing

        If sCpu <> "|" Then
            GetCPUID = Strings.Left(sCpu, Len(sCpu) - 1)
        Else
            GetCPUID = sCpu
        End If
    End Function
    ''' <summary>
    ''' Queries Win32_BaseBoard through late-bound COM and joins every board's SerialNumber with
    ''' "|". The trailing separator is removed unless the result is empty or only "|". Errors show a
    ''' message box and return whatever had been gathered so far.
    ''' </summary>
    Public Function GetBIOSId() As String
        Dim objWMiVar As System.Object
        Dim oEntry As System.Object
        Dim tmpId As String = ""
        Try
            ' gaunam visas motinines platas
            objWMiVar = GetObject("WinMgmts:")
            Dim s As Object = objWMiVar.InstancesOf("Win32_BaseBoard")
            For Each oEntry In s
                tmpId = tmpId & oEntry.SerialNumber & "|"
            Next
        Catch exc As System.Exception
            MsgBox("Klaida gaunant Motininės plokštės ID: " & exc.Message)
        End Try
        If (tmpId <> "|" And tmpId <> "") Then
            GetBIOSId = Strings.Left(tmpId, Len(tmpId) - 1)
        Else
            GetBIOSId = tmpId
        End If
    End Function
    ''' <summary>
    ''' Maps a disk's PNPDeviceID to the letters of its volumes by walking disk drive, then
    ''' partitions, then logical disks. It returns them concatenated, e.g. "C:D:", or an empty
    ''' string after logging any error.
    ''' </summary>
    Private Function instanceNameToDriveLetter(ByVal Instancename As String) As String
        Dim sretval As String = String.Empty
        Dim searchDiskToPartsS As System.Management.ManagementObjectSearcher
        Dim sbRetVal As System.Text.StringBuilder
        Dim searchPartToLogiS As System.Management.ManagementObjectSearcher
        Dim findRequiredS As System.Management.ManagementObjectSearcher
        Dim thisHDisk As System.Management.ManagementObject
        Dim thisPart As System.Management.ManagementObject
        Dim thisLogI As System.Management.ManagementBaseObject

        Try
            sbRetVal = New System.Text.StringBuilder()
            ' Backslashes and single quotes are escaped so the PNPDeviceID can sit inside a WQL
            ' string literal.
            findRequiredS = New System.Management.ManagementObjectSearcher("\root\cimv2", _
                                                                           "Select PNPDeviceID, DeviceID from Win32_DiskDrive where PNPDeviceID = '" & _
                                                                           Instancename.Replace("\", "\\").Replace("'", "\'") & "'")
            For Each thisHDisk In findRequiredS.Get()
                searchDiskToPartsS = New System.Management.ManagementObjectSearcher("\root\cimv2", _
                                                                                    "ASSOCIATORS OF {Win32_DiskDrive.DeviceID='" _
                                                                                    & thisHDisk.GetPropertyValue("DeviceID") _
                                                                                    & "'} WHERE AssocClass = " _
                                                                                    & "Win32_DiskDriveToDiskPartition")
                For Each thisPart In searchDiskToPartsS.Get()
                    searchPartToLogiS = New System.Management.ManagementObjectSearcher("\root\cimv2", _
                                                                                       "ASSOCIATORS OF {Win32_DiskPartition.DeviceID='" _
                                                                                       & thisPart.GetPropertyValue("DeviceID") _
                                                                                       & "'} WHERE AssocClass = " _
                                                                                       & "Win32_LogicalDiskToPartition")
                    For Each thisLogI In searchPartToLogiS.Get()
                        sbRetVal.Append(thisLogI.GetPropertyValue("DeviceID"))
                    Next
                Next
            Next
            Return sbRetVal.ToString()
        Catch ex As Exception
            ' log and return string.Empty
            EventLog1.WriteEntry("Error retrieving HDD id (in step 2): " & ex.Message, EventLogEntryType.Information, eventID)
            eventID += 1
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Returns the SerialNumber of the first physical disk whose volume letters contain
    ''' DriveLetter, or "" when none matches or WMI fails. OnStart calls it several times in a row,
    ''' and each call repeats the full WMI walk.
    ''' </summary>
    Public Function GettHDDId_byLetter(DriveLetter As String) As String
        Dim objManagement As Management.ManagementObjectSearcher
        Try
            EventLog1.WriteEntry("Retrieving HDD (" & DriveLetter & ") id", EventLogEntryType.Information, eventID)
            eventID += 1
            objManagement = New Management.ManagementObjectSearcher("SELECT SerialNumber, PNPDeviceID FROM Win32_DiskDrive")
            EventLog1.WriteEntry("Retrieving HDD id (step 1 done)", EventLogEntryType.Information, eventID)
            eventID += 1

            For Each mo As Management.ManagementObject In objManagement.Get
                Dim drLetter As String = instanceNameToDriveLetter(CType(mo("PNPDeviceID"), String))
                EventLog1.WriteEntry("Retrieving HDD id (" & mo("PNPDeviceID") & "): " & drLetter, EventLogEntryType.Information, eventID)
                eventID += 1
                ' InStr does a substring test on the concatenated list, so "C" matches a disk
                ' whose letters are "C:D:".
                If InStr(drLetter, DriveLetter) > 0 Then
                    EventLog1.WriteEntry("Retrieving HDD id (step 2 done)", EventLogEntryType.Information, eventID)
                    eventID += 1
                    EventLog1.WriteEntry("Test signal 0: " & MaskValue(mo("SerialNumber")), EventLogEntryType.Information, eventID)
                    eventID += 1
                    Return CType(mo("SerialNumber"), String)
                End If
            Next
        Catch ex As Exception
            EventLog1.WriteEntry("Retrieving HDD id faled: " & ex.Message, EventLogEntryType.Information, eventID)
            eventID += 1
        End Try
        EventLog1.WriteEntry("Retrieving HDD id (step 2 unexpected end)", EventLogEntryType.Information, eventID)
        eventID += 1
        GettHDDId_byLetter = ""
    End Function

    'this code is executed every time the timer raises its event
    Private Sub OnTimer(sender As Object, e As System.Timers.ElapsedEventArgs)
        ' The handler runs on a timer thread every 5000 ms for as long as the service lives. It
        ' only reads the licence fields set in OnStart.
        Dim Fullexe As String = System.Diagnostics.Process.GetCurrentProcess.MainModule.FileName
        Dim File As String = System.IO.Path.GetDirectoryName(Fullexe)

        ' Each request.dat yields one answer. The first line names the requesting computer,
        ' answer.dat is overwritten with "Company|date1|date2", and the request is deleted so the
        ' next tick does not answer it again.
        If My.Computer.FileSystem.FileExists(File & "\request.dat") Then
            Dim tf As StreamReader = New StreamReader(File & "\request.dat")
            Dim computer As String = tf.ReadLine()
            tf.Close()

            Dim sw As StreamWriter = New StreamWriter(File & "\answer.dat")
            sw.WriteLine(Company & "|" & licDate1 & "|" & licDate2)
            sw.Close()

            Kill(File & "\request.dat")
            EventLog1.WriteEntry("Access granted to " & computer, EventLogEntryType.Information, eventID)
            eventID += 1
        End If
    End Sub

    'handles the OnStop event
    Protected Overrides Sub OnStop()

        ' Both states are reported back to back because stopping has no work to wait for.
        Dim status As New ServiceStatus()
        status.dwCurrentState = ServiceState.SERVICE_STOP_PENDING
        SetServiceStatus(Me.ServiceHandle, status)
        status.dwCurrentState = ServiceState.SERVICE_STOPPED
        SetServiceStatus(Me.ServiceHandle, status)
    End Sub

End Class
