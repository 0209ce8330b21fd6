' Data types of the monitoring product's FGGeneral namespace that the agent fills and reads.
Namespace Global.FGGeneral

    ''' <summary>
    ''' The agent sends "Domain\Username" when Domain is not empty and Username alone otherwise. A
    ''' Nothing credential leaves both name and password unset in the guest authentication.
    ''' </summary>
    Public Class DeviceCredential
        Public Username As String
        Public Password As String
        Public Domain As String
    End Class

    Public Class VMActionResult
        Public Status As Boolean
        Public StatusText As String
        ''' <summary>
        ''' Created together with the object, so callers can Add to it without a null check. The
        ''' process check puts one entry here per matching process, holding that process ID as text.
        ''' </summary>
        Public DataString As New List(Of String)
    End Class

    Public Class vmProcessInfo
        Public ProcessName As String
        ''' <summary>
        ''' Declared as Int64, but the agent fills it by converting the guest's Pid with CInt, so
        ''' only values in the Int32 range ever arrive here.
        ''' </summary>
        Public ProcessID As Int64
        Public Owner As String
        ''' <summary>
        ''' Stays 0 for a process that is still running, so 0 alone cannot tell that case from a
        ''' process that exited with code 0. EndTime keeps the DateTime default while the process
        ''' runs.
        ''' </summary>
        Public ExitCode As Integer
        Public StartTime As DateTime
        Public EndTime As DateTime
        ''' <summary>
        ''' The agent stores an empty string, not Nothing, when the guest reports no command line.
        ''' </summary>
        Public CmdLine As String
    End Class

    Public Class RemoteFileInfo
        ''' <summary>
        ''' Set to the path the caller asked for, not to a path read back from the guest.
        ''' </summary>
        Public FullPath As String
        Public Size As Long
        ''' <summary>
        ''' Filled with GetValueOrDefault, so a time the guest does not report reads as the DateTime
        ''' default.
        ''' </summary>
        Public ModificationTime As DateTime
    End Class

    Public Class vmGuestInfoState
        Public GuestState As String
        Public PowerState As String
        Public GuestToolState As Integer
        Public GuestToolsVersion As String
        Public GuestVersion As String
        Public vmSnapShot As Boolean
        Public canPowerOn As Boolean
        Public canPowerOff As Boolean
        Public canRestart As Boolean
        Public canShutdown As Boolean
        Public canStandby As Boolean
        Public canSuspend As Boolean
    End Class

    Public Class vmGuest
        Public vmMoref As String
        Public vmUUID As String
        Public vmInstanceUUID As String
        Public vmHostUUID As String
        Public vmPath As String
        Public Name As String
        Public Hostname As String
        Public GuestState As String
        Public GuestVersion As String
        Public GuestHWVersion As Integer
        Public PowerState As String
        Public GuestToolState As Integer
        Public GuestToolsVersion As String
        Public GuestFamily As String
        Public RunningGuestOS As String
        Public ConfiguredGuestOS As String
        ''' <summary>
        ''' These lists start as Nothing, unlike VMActionResult.DataString, so whatever fills a
        ''' vmGuest has to create each one before adding to it.
        ''' </summary>
        Public IPAddresses As List(Of String)
        Public MACAddresses As List(Of String)
        Public Nics As List(Of vmGuestNic)
        Public vmSnapshot As Boolean
        Public canPowerOn As Boolean
        Public canPowerOff As Boolean
        Public canRestart As Boolean
        Public canShutdown As Boolean
        Public canStandby As Boolean
        Public canSuspend As Boolean
    End Class

    Public Class vmGuestNic
        Public ID As Integer
        Public Name As String
        Public Connected As Boolean
        Public MacAddress As String
        Public NetworkName As String
        Public SwitchPort As String
    End Class

    Public Class Asset_HW_PhysicalDisk
        Public Name As String
        Public Size As Long
    End Class

    Public Class MemoryData
        Public totalmemory As Long
        Public freememory As Long
        Public usedmemory As Long
        ''' <summary>
        ''' Whole-number percentages, since an Integer holds no fraction.
        ''' </summary>
        Public usedmemoryPercent As Integer
        Public freememoryPercent As Integer
        Public LastCheck As Integer
        Public Loss As Integer
    End Class

    Public Class vmHostHardwareHealthSensor
        Public Name As String
        Public Category As String
        Public State As String
        Public BaseUnit As String
        Public CurrentReading As Long
    End Class

    Public Enum SNMP_InterfaceType
        ''' <summary>
        ''' The only member. Any other number cast into this enum keeps its value but has no name.
        ''' </summary>
        ethernetCsmacd = 6
    End Enum

    Public Class SNMP_IfIndexOperationalStatus
        Public NodeIndex As Integer
        Public NodeDescr As String
        Public NodeIfName As String
        Public NodeType As Integer
        Public NodeSpeed As Long
        Public NodePhysAddress As String
        Public NodeAdminStatus As Integer
        Public NodeOperStatus As Integer
        Public InterfaceType As SNMP_InterfaceType
    End Class

    Public Class vmSnapshotInfo
        Public Id As Integer
        Public Name As String
        Public Description As String
        Public SnapshotMoref As String
        Public ParrentSnapshotMoref As String
        Public vmMoref As String
        Public vmUUID As String
        Public vmName As String
        Public Createtime As DateTime
        Public State As String
        ''' <summary>
        ''' Each snapshot holds its children as the same type, so a snapshot and everything below it
        ''' form a tree. The parent is named separately through ParrentSnapshotMoref.
        ''' </summary>
        Public ChildSnapshots As List(Of vmSnapshotInfo)
    End Class

    Public Class vmDatacenter
        Public vmMoref As String
        Public Name As String
        Public HostFolder As String
        Public VMFolder As String
    End Class

    Public Class vmCluster
        Public vmMoRef As String
        Public Name As String
        Public TotalCPU As Integer
        Public TotalMemory As Long
        Public EffectiveCPU As Integer
        Public EffectiveMemory As Long
        Public EffectiveHosts As Integer
    End Class

End Namespace
