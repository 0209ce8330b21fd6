' Stand-in for VMware's VMware.Vim library and the vCenter server, written from this project's calls:
' the inventory's entities and their data, as the agent reads them. The stand-in's inventory.xml is read
' into these same classes.
Imports System.Xml.Serialization

''' <summary>
''' Data and entity types that the inventory is read into from XML; the action methods on
''' VirtualMachine and Datastore go through the client's Session, so they throw without a logged-in
''' client.
''' </summary>
Public Class Description
    <XmlAttribute> Public Property Label As String
End Class

Public Class ElementDescription
    Inherits Description
    <XmlAttribute> Public Property Key As String
End Class

Public Class Tag
    Public Property Key As String
End Class

''' <summary>
''' Only green and red exist here; VMware.Vim also has gray and yellow.
''' </summary>
Public Enum ManagedEntityStatus
    green
    red
End Enum

#Region "Virtual machines"
Public Enum VirtualMachinePowerState
    poweredOff
    poweredOn
    suspended
End Enum

Public Enum VirtualMachineToolsStatus
    toolsNotInstalled
    toolsNotRunning
    toolsOk
    toolsOld
End Enum

Public Class VirtualMachine
    Inherits EntityViewBase
    Public Property Summary As VirtualMachineSummary
    Public Property Config As VirtualMachineConfigInfo
    Public Property Runtime As VirtualMachineRuntimeInfo
    Public Property Guest As GuestInfo
    Public Property Network As ManagedObjectReference()
    Public Property DisabledMethod As String()
    Public Property Snapshot As VirtualMachineSnapshotInfo
    ''' <summary>
    ''' Layout and LayoutEx start as empty objects here rather than Nothing, while in VMware.Vim a
    ''' property that was not retrieved is Nothing.
    ''' </summary>
    Public Property Layout As New VirtualMachineFileLayout
    Public Property LayoutEx As New VirtualMachineFileLayoutEx

    ''' <summary>
    ''' The host argument is ignored here; in VMware.Vim it chooses the host to power the VM on.
    ''' </summary>
    Public Sub PowerOnVM(host As ManagedObjectReference)
        Client.Session().RunVmAction(Client, MoRef, "PowerOnVM")
    End Sub

    Public Sub PowerOffVM()
        Client.Session().RunVmAction(Client, MoRef, "PowerOffVM")
    End Sub

    Public Sub SuspendVM()
        Client.Session().RunVmAction(Client, MoRef, "SuspendVM")
    End Sub

    Public Sub ShutdownGuest()
        Client.Session().RunVmAction(Client, MoRef, "ShutdownGuest")
    End Sub

    Public Sub RebootGuest()
        Client.Session().RunVmAction(Client, MoRef, "RebootGuest")
    End Sub

    Public Sub StandbyGuest()
        Client.Session().RunVmAction(Client, MoRef, "StandbyGuest")
    End Sub

    ''' <summary>
    ''' installerOptions is ignored here, while VMware.Vim passes it to the Tools installer.
    ''' </summary>
    Public Sub UpgradeTools(installerOptions As String)
        Client.Session().RunVmAction(Client, MoRef, "UpgradeTools")
    End Sub

    ''' <summary>
    ''' memory and quiesce are ignored here; in VMware.Vim they decide whether the memory state is
    ''' saved and whether the guest file system is quiesced.
    ''' </summary>
    Public Function CreateSnapshot(name As String, description As String, memory As Boolean, quiesce As Boolean) As ManagedObjectReference
        Return Client.Session().CreateSnapshot(Client, MoRef, name, description)
    End Function
End Class

Public Class VirtualMachineSummary
    Public Property Vm As ManagedObjectReference
    Public Property Config As VirtualMachineConfigSummary
End Class

Public Class VirtualMachineConfigSummary
    Public Property Name As String
    Public Property VmPathName As String
    Public Property Uuid As String
    Public Property InstanceUuid As String
End Class

Public Class VirtualMachineConfigInfo
    Public Property Version As String
    Public Property InstanceUuid As String
    Public Property GuestFullName As String
    Public Property Files As VirtualMachineFileInfo
    Public Property Hardware As VirtualHardware
End Class

Public Class VirtualMachineFileInfo
    Public Property SnapshotDirectory As String
End Class

Public Class VirtualHardware
    Public Property Device As VirtualDevice()
End Class

<XmlInclude(GetType(VirtualDisk)), XmlInclude(GetType(VirtualEthernetCard))>
Public Class VirtualDevice
    Public Property Key As Integer
    Public Property DeviceInfo As Description
    Public Property Connectable As VirtualDeviceConnectInfo
    Public Property Backing As VirtualDeviceBackingInfo
End Class

Public Class VirtualDeviceConnectInfo
    Public Property Connected As Boolean
End Class

Public Class VirtualDisk
    Inherits VirtualDevice
    Public Property CapacityInBytes As Long?
End Class

Public Class VirtualEthernetCard
    Inherits VirtualDevice
    Public Property MacAddress As String
End Class

<XmlInclude(GetType(VirtualEthernetCardNetworkBackingInfo)), XmlInclude(GetType(VirtualEthernetCardDistributedVirtualPortBackingInfo))>
Public Class VirtualDeviceBackingInfo
End Class

Public Class VirtualEthernetCardNetworkBackingInfo
    Inherits VirtualDeviceBackingInfo
    Public Property Network As ManagedObjectReference
End Class

Public Class VirtualEthernetCardDistributedVirtualPortBackingInfo
    Inherits VirtualDeviceBackingInfo
    Public Property Port As DistributedVirtualSwitchPortConnection
End Class

Public Class DistributedVirtualSwitchPortConnection
    Public Property PortgroupKey As String
    Public Property PortKey As String
End Class

Public Class VirtualMachineRuntimeInfo
    Public Property Host As ManagedObjectReference
    Public Property PowerState As VirtualMachinePowerState
End Class

Public Class GuestInfo
    Public Property GuestState As String
    Public Property ToolsStatus As VirtualMachineToolsStatus?
    Public Property ToolsVersion As String
    Public Property GuestFamily As String
    Public Property GuestFullName As String
    Public Property HostName As String
    Public Property Net As GuestNicInfo()
    Public Property Disk As GuestDiskInfo()
End Class

Public Class GuestNicInfo
    Public Property MacAddress As String
    Public Property IpAddress As String()
End Class

Public Class GuestDiskInfo
End Class

Public Class VirtualMachineSnapshotInfo
    Public Property CurrentSnapshot As ManagedObjectReference
    Public Property RootSnapshotList As New List(Of VirtualMachineSnapshotTree)
End Class

Public Class VirtualMachineSnapshotTree
    Public Property Snapshot As ManagedObjectReference
    Public Property Vm As ManagedObjectReference
    Public Property Name As String
    Public Property Description As String
    Public Property Id As Integer
    Public Property CreateTime As DateTime
    Public Property State As VirtualMachinePowerState
    Public Property ChildSnapshotList As New List(Of VirtualMachineSnapshotTree)
End Class

Public Class VirtualMachineSnapshot
    Inherits ViewBase
End Class

Public Class VirtualMachineFileLayout
    Public Property Snapshot As New List(Of VirtualMachineFileLayoutSnapshotLayout)
End Class

Public Class VirtualMachineFileLayoutSnapshotLayout
    Public Property Key As ManagedObjectReference
End Class

Public Class VirtualMachineFileLayoutEx
    Public Property File As New List(Of VirtualMachineFileLayoutExFileInfo)
    Public Property Snapshot As New List(Of VirtualMachineFileLayoutExSnapshotLayout)
End Class

Public Class VirtualMachineFileLayoutExFileInfo
    Public Property Name As String
    Public Property Type As String
    Public Property Size As Long
End Class

Public Class VirtualMachineFileLayoutExSnapshotLayout
    Public Property Key As ManagedObjectReference
    Public Property Disk As New List(Of VirtualMachineFileLayoutExDiskLayout)
End Class

Public Class VirtualMachineFileLayoutExDiskLayout
    Public Property Chain As New List(Of VirtualMachineFileLayoutExDiskUnit)
End Class

Public Class VirtualMachineFileLayoutExDiskUnit
End Class
#End Region

#Region "Hosts"
''' <summary>
''' poweredOff and unknown are absent here, unlike VMware.Vim.
''' </summary>
Public Enum HostSystemPowerState
    poweredOn
    standBy
End Enum

''' <summary>
''' notResponding is absent here, unlike VMware.Vim.
''' </summary>
Public Enum HostSystemConnectionState
    connected
    disconnected
End Enum

Public Class HostSystem
    Inherits EntityViewBase
    Public Property OverallStatus As ManagedEntityStatus
    Public Property Summary As HostListSummary
    Public Property Hardware As HostHardwareInfo
    Public Property Runtime As HostRuntimeInfo
    Public Property Config As HostConfigInfo
    Public Property ConfigManager As HostConfigManager
End Class

Public Class HostListSummary
    Public Property Host As ManagedObjectReference
    Public Property Hardware As HostHardwareSummary
    Public Property QuickStats As HostListSummaryQuickStats
    Public Property OverallStatus As ManagedEntityStatus
End Class

Public Class HostHardwareSummary
    Public Property Uuid As String
End Class

Public Class HostListSummaryQuickStats
    ''' <summary>MHz</summary>
    Public Property OverallCpuUsage As Integer
    ''' <summary>MB</summary>
    Public Property OverallMemoryUsage As Integer
End Class

Public Class HostHardwareInfo
    Public Property MemorySize As Long
    Public Property CpuInfo As HostCpuInfo
End Class

Public Class HostCpuInfo
    Public Property NumCpuPackages As Short
    Public Property NumCpuCores As Short
    Public Property Hz As Long
End Class

Public Class HostRuntimeInfo
    Public Property PowerState As HostSystemPowerState
    Public Property ConnectionState As HostSystemConnectionState
    Public Property BootTime As DateTime?
    Public Property HealthSystemRuntime As HealthSystemRuntime
End Class

Public Class HealthSystemRuntime
    Public Property SystemHealthInfo As HostSystemHealthInfo
    Public Property HardwareStatusInfo As HostHardwareStatusInfo
End Class

Public Class HostSystemHealthInfo
    Public Property NumericSensorInfo As HostNumericSensorInfo()
End Class

Public Class HostNumericSensorInfo
    Public Property Name As String
    Public Property HealthState As ElementDescription
    Public Property CurrentReading As Long
    Public Property BaseUnits As String
    Public Property SensorType As String
End Class

Public Class HostHardwareStatusInfo
    Public Property MemoryStatusInfo As HostHardwareElementInfo()
    Public Property CpuStatusInfo As HostHardwareElementInfo()
    Public Property StorageStatusInfo As HostStorageElementInfo()
End Class

<XmlInclude(GetType(HostStorageElementInfo))>
Public Class HostHardwareElementInfo
End Class

Public Class HostStorageElementInfo
    Inherits HostHardwareElementInfo
End Class

Public Class HostConfigInfo
    Public Property Product As AboutInfo
    Public Property Network As HostNetworkInfo
End Class

Public Class AboutInfo
    Public Property Name As String
    Public Property Version As String
    Public Property Build As String
End Class

Public Class HostNetworkInfo
    Public Property Vswitch As HostVirtualSwitch()
    Public Property Portgroup As HostPortGroup()
    Public Property Pnic As PhysicalNic()
    Public Property Vnic As List(Of HostVirtualNic)
End Class

Public Class HostVirtualSwitch
End Class

Public Class HostPortGroup
    Public Property Spec As HostPortGroupSpec
End Class

Public Class HostPortGroupSpec
    Public Property Name As String
    Public Property VlanId As Integer
    Public Property VswitchName As String
End Class

Public Class PhysicalNic
    Public Property Device As String
    Public Property Mac As String
    ''' <summary>Nothing while the link is down.</summary>
    Public Property LinkSpeed As PhysicalNicLinkInfo
End Class

Public Class PhysicalNicLinkInfo
    Public Property SpeedMb As Integer
End Class

Public Class HostVirtualNic
    Public Property Spec As HostVirtualNicSpec
End Class

Public Class HostVirtualNicSpec
    Public Property Ip As HostIpConfig
End Class

Public Class HostIpConfig
    Public Property IpAddress As String
End Class

Public Class HostConfigManager
    Public Property NetworkSystem As ManagedObjectReference
End Class
#End Region

#Region "Storage, networks, datacenters, clusters, folders"
Public Class Datastore
    Inherits EntityViewBase
    Public Property Summary As DatastoreSummary
    Public Property Browser As ManagedObjectReference

    ''' <summary>
    ''' Only checks the session and refreshes nothing, while VMware.Vim refreshes the datastore's
    ''' capacity and free-space data.
    ''' </summary>
    Public Sub RefreshDatastore()
        Client.Session()
    End Sub
End Class

Public Class DatastoreSummary
    Public Property Datastore As ManagedObjectReference
    Public Property Url As String
    Public Property Capacity As Long
    Public Property FreeSpace As Long
    Public Property Accessible As Boolean
    Public Property Type As String
End Class

Public Class Network
    Inherits EntityViewBase
    Public Property Summary As NetworkSummary
End Class

Public Class NetworkSummary
    Public Property Network As ManagedObjectReference
End Class

Public Class Datacenter
    Inherits EntityViewBase
    Public Property VmFolder As ManagedObjectReference
    Public Property HostFolder As ManagedObjectReference
End Class

Public Class ClusterComputeResource
    Inherits EntityViewBase
    Public Property Summary As ClusterComputeResourceSummary
End Class

Public Class ClusterComputeResourceSummary
    ''' <summary>MHz</summary>
    Public Property TotalCpu As Integer
    ''' <summary>bytes</summary>
    Public Property TotalMemory As Long
    ''' <summary>MHz</summary>
    Public Property EffectiveCpu As Integer
    ''' <summary>MB</summary>
    Public Property EffectiveMemory As Long
    Public Property NumEffectiveHosts As Integer
End Class

Public Class Folder
    Inherits EntityViewBase
End Class
#End Region
