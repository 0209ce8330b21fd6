Imports VMware.Vim
Imports Xunit

Public Class VirtualMachineTests

    <Fact>
    Public Sub Lookups_find_VMs_and_networks_or_give_Nothing()
        Using s As New StandIn()
            ' The same VM can be found by instance UUID, moref or hostname, and a network can be
            ' found by its moref.
            Assert.Equal("web01", s.Agent.getVMByInstanceUUID(StandIn.Web01).Name)
            Assert.Equal("app01", s.Agent.getVMByMoRef("vm-102").Name)
            Assert.Equal(StandIn.Test01, s.Agent.getVMByHostname("test01").Summary.Config.InstanceUuid)
            Assert.Equal("DPortGroup-Prod", s.Agent.getNetworkByNetworkMoref("dvportgroup-12").Name)
            ' Each lookup that finds nothing gives Nothing rather than throwing.
            Assert.Null(s.Agent.getVMByInstanceUUID("5011aa09-0000-0000-0000-000000000000"))
            Assert.Null(s.Agent.getVMByMoRef("vm-999"))
            Assert.Null(s.Agent.getVMByHostname("db01"))
            Assert.Null(s.Agent.getNetworkByNetworkMoref("network-99"))
            ' A reference or name that only begins another one finds nothing.
            Assert.Null(s.Agent.getVMByMoRef("vm-10"))
            Assert.Null(s.Agent.getVMByHostname("web"))
            Assert.Null(s.Agent.getNetworkByNetworkMoref("network-1"))
        End Using
    End Sub

    <Fact>
    Public Sub getvmGuestByInstanceUUID_describes_the_VM_from_the_inventory()
        Using s As New StandIn()
            Dim guest = s.Agent.getvmGuestByInstanceUUID(StandIn.Web01)
            Assert.Equal("vm-101", guest.vmMoref)
            ' vmUUID and vmInstanceUUID are two different UUIDs of the same VM.
            Assert.Equal("4211a2b3-c4d5-4e6f-8a9b-0c1d2e3f0101", guest.vmUUID)
            Assert.Equal(StandIn.Web01, guest.vmInstanceUUID)
            Assert.Equal("web01", guest.Name)
            Assert.Equal("web01.lab.local", guest.Hostname)
            Assert.Equal("poweredOn", guest.PowerState)
            Assert.Equal(VirtualMachineToolsStatus.toolsOld, CType(guest.GuestToolState, VirtualMachineToolsStatus))
            ' 13 comes from the vmx-13 version string through the same parsing as
            ' getHWVersionInteger.
            Assert.Equal(13, guest.GuestHWVersion)
            ' IP and MAC lists follow NIC order, and each NIC's NetworkName holds a network moref
            ' rather than a display name.
            Assert.Equal({"10.0.10.21", "192.168.50.21"}, guest.IPAddresses)
            Assert.Equal({"00:50:56:a1:01:01", "00:50:56:a1:01:02"}, guest.MACAddresses)
            Assert.Equal({"network-11", "dvportgroup-12"}, guest.Nics.Select(Function(n) n.NetworkName))
            ' The second NIC, on the distributed port group, reports switch port 17 and is not
            ' connected.
            Assert.Equal("17", guest.Nics(1).SwitchPort)
            Assert.False(guest.Nics(1).Connected)
            Assert.True(guest.vmSnapshot)
            Assert.True(guest.canPowerOff And guest.canSuspend And guest.canShutdown)
        End Using
    End Sub

    <Fact>
    Public Sub getvmGuestByHostname_sets_no_can_flag_for_a_disabled_method()
        Using s As New StandIn()
            Dim guest = s.Agent.getvmGuestByHostname("app01")
            Assert.Equal(StandIn.App01, guest.vmInstanceUUID)
            ' app01 is off, so power-on is possible; power-off and suspend are false because those
            ' methods are disabled on this VM, as checkForDisabledMethod shows below.
            Assert.True(guest.canPowerOn)
            Assert.False(guest.canPowerOff)
            Assert.False(guest.canSuspend)
            Assert.False(guest.vmSnapshot)
            ' A VM that is off has an empty address list, not Nothing.
            Assert.Empty(guest.IPAddresses)
            Assert.Null(s.Agent.getvmGuestByHostname("db01"))
        End Using
    End Sub

    <Fact>
    Public Sub Guest_state_OS_type_and_family()
        Using s As New StandIn()
            Dim state = s.Agent.getvmGuestInfostateByInstanceUUID(StandIn.App01)
            Assert.Equal("poweredOff", state.PowerState)
            Assert.Equal("notRunning", state.GuestState)
            ' app01 reports vmx-15, web01 reports vmx-13.
            Assert.Equal("vmx-15", state.GuestVersion)
            Assert.False(state.canPowerOff)
            Assert.Equal("vmx-13", s.Agent.getvmGuestInfoOSTypeByInstanceUUID(StandIn.Web01).GuestVersion)
            Dim family = s.Agent.getvmguestFamilyByInstanceUUID(StandIn.Web01)
            Assert.True(family.Status)
            Assert.Equal("windowsGuest", family.StatusText)
            family = s.Agent.getvmguestFamilyByInstanceUUID(StandIn.Test01)
            ' A VM without a guest family gives Status False and an empty text.
            Assert.False(family.Status)
            Assert.Equal("", family.StatusText)
        End Using
    End Sub

    <Fact>
    Public Sub getVMsByState_filters_on_the_power_state_or_takes_all()
        Using s As New StandIn()
            ' The filter compares the power state exactly; an empty filter returns every VM in
            ' inventory order.
            Assert.Equal({"web01"}, s.Agent.getVMsByState("poweredOn").Select(Function(g) g.Name))
            Assert.Equal({"web01", "app01", "test01"}, s.Agent.getVMsByState("").Select(Function(g) g.Name))
        End Using
    End Sub

    <Fact>
    Public Sub getVMVirtualDiskInformation_lists_label_and_bytes_per_disk()
        Using s As New StandIn()
            Dim disks = s.Agent.getVMVirtualDiskInformation(StandIn.Web01)
            Assert.Equal({"Hard disk 1", "Hard disk 2"}, disks.Select(Function(d) d.Name))
            ' Sizes are in bytes: 40 × 1073741824 = 42949672960 (40 GiB) and 100 × 1073741824 =
            ' 107374182400 (100 GiB).
            Assert.Equal({42949672960L, 107374182400L}, disks.Select(Function(d) d.Size))
        End Using
    End Sub

    <Fact>
    Public Sub Rules_HW_version_tags_and_disabled_methods()
        Dim agent As New VMwareAgent
        Assert.Equal(13, agent.getHWVersionInteger("vmx-13"))
        ' The vmx- prefix is case-sensitive, and an empty or non-numeric version gives 0 instead
        ' of throwing.
        Assert.Equal(0, agent.getHWVersionInteger("VMX-13"))
        Assert.Equal(0, agent.getHWVersionInteger(""))
        Assert.Equal(0, agent.getHWVersionInteger("vmx-x"))
        ' Tag keys must match exactly, so a prefix such as back does not match, and a Nothing
        ' array gives False.
        Assert.True(agent.checkIfTagExist("backup", {New Tag With {.Key = "prod"}, New Tag With {.Key = "backup"}}))
        Assert.False(agent.checkIfTagExist("back", {New Tag With {.Key = "backup"}}))
        Assert.False(agent.checkIfTagExist("backup", Nothing))
        Using s As New StandIn()
            Dim app01 = s.Agent.getVMByInstanceUUID(StandIn.App01)
            ' True only when the named method is in the VM's disabled list; a Nothing VM gives
            ' False.
            Assert.True(s.Agent.checkForDisabledMethod(app01, "SuspendVM_Task"))
            Assert.False(s.Agent.checkForDisabledMethod(app01, "PowerOnVM_Task"))
            Assert.False(s.Agent.checkForDisabledMethod(Nothing, "SuspendVM_Task"))
        End Using
    End Sub
End Class
