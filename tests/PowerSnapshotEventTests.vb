Imports VMware.Vim
Imports Xunit

Public Class PowerSnapshotEventTests
    ''' <summary>
    ''' An instance UUID in the same format as the inventory's VM UUIDs that matches no VM, so every
    ''' lookup through it fails (power-on returns False, tools update returns False, snapshot
    ''' creation reports it by name).
    ''' </summary>
    Private Const Unknown As String = "5011aa09-2b3c-4d5e-9f60-718293a4b109"

    ''' <summary>
    ''' Each call asks the server again, so an assertion after an action sees the state that action
    ''' left behind rather than a cached value.
    ''' </summary>
    Private Shared Function PowerState(s As StandIn, uuid As String) As String
        Return s.Agent.getvmGuestInfostateByInstanceUUID(uuid).PowerState
    End Function

    <Fact>
    Public Sub Power_actions_by_moref_change_the_VM_state()
        Using s As New StandIn()
            ' web01 starts poweredOn, as the inventory test in VirtualMachineTests shows, so a
            ' restart is allowed and leaves it poweredOn.
            Assert.True(s.Agent.RestartGuest("vm-101"))
            Assert.Equal("poweredOn", PowerState(s, StandIn.Web01))
            ' Standby changes two fields differently: the power state reads suspended while the
            ' guest state reads standby.
            Assert.True(s.Agent.StandbyGuest("vm-101"))
            Assert.Equal("suspended", PowerState(s, StandIn.Web01))
            Assert.Equal("standby", s.Agent.getvmGuestInfostateByInstanceUUID(StandIn.Web01).GuestState)
            ' From suspended, power-on succeeds, which in turn makes the following shutdown legal;
            ' the shutdown ends in poweredOff.
            Assert.True(s.Agent.PowerOnGuestByMoref("vm-101"))
            Assert.True(s.Agent.ShutdownGuestByMoref("vm-101"))
            Assert.Equal("poweredOff", PowerState(s, StandIn.Web01))
            ' app01 starts poweredOff, so it has to be powered on before PowerOffGuest can return
            ' True.
            Assert.True(s.Agent.PowerOnGuestByMoref("vm-102"))
            Assert.True(s.Agent.PowerOffGuest("vm-102"))
            Assert.Equal("poweredOff", PowerState(s, StandIn.App01))
        End Using
    End Sub

    <Fact>
    Public Sub Power_actions_by_InstanceUUID_change_the_VM_state()
        Using s As New StandIn()
            ' The same sequence as the moref test, run through the InstanceUUID variants: restart
            ' and suspend from poweredOn, then power-off from suspended.
            Assert.True(s.Agent.RestartGuestByInstanceUUID(StandIn.Web01))
            Assert.True(s.Agent.SuspendGuestByInstanceUUID(StandIn.Web01))
            Assert.Equal("suspended", PowerState(s, StandIn.Web01))
            Assert.True(s.Agent.PowerOffGuestByInstanceUUID(StandIn.Web01))
            Assert.Equal("poweredOff", PowerState(s, StandIn.Web01))
            Assert.True(s.Agent.PowerOnGuestByInstanceUUID(StandIn.Web01))
            ' After a power-on the guest state reads running, not the standby left by an earlier
            ' standby.
            Assert.Equal("running", s.Agent.getvmGuestInfostateByInstanceUUID(StandIn.Web01).GuestState)
            Assert.True(s.Agent.ShutdownGuestByInstannceUUID(StandIn.Web01))
            Assert.Equal("poweredOff", PowerState(s, StandIn.Web01))
        End Using
    End Sub

    <Fact>
    Public Sub Power_actions_from_the_wrong_state_or_on_an_unknown_VM_are_False()
        Using s As New StandIn()
            ' Each refused action returns False instead of throwing: web01 is already on, app01 is
            ' already off and cannot be shut down.
            Assert.False(s.Agent.PowerOnGuestByMoref("vm-101"))
            Assert.False(s.Agent.PowerOffGuest("vm-102"))
            Assert.False(s.Agent.ShutdownGuestByInstannceUUID(StandIn.App01))
            ' test01 starts off, so suspend is refused and power-on succeeds, yet a restart
            ' straight after that power-on is still refused for this VM.
            Assert.False(s.Agent.SuspendGuestByInstanceUUID(StandIn.Test01))
            Assert.True(s.Agent.PowerOnGuestByInstanceUUID(StandIn.Test01))
            Assert.False(s.Agent.RestartGuestByInstanceUUID(StandIn.Test01))
            ' An unknown moref and an unknown instance UUID are both answered with False.
            Assert.False(s.Agent.StandbyGuest("vm-999"))
            Assert.False(s.Agent.PowerOnGuestByInstanceUUID(Unknown))
            ' Refused calls leave the VM's state untouched.
            Assert.Equal("poweredOff", PowerState(s, StandIn.App01))
        End Using
    End Sub

    <Fact>
    Public Sub Snapshots_are_read_as_a_tree_with_parent_morefs()
        Using s As New StandIn()
            ' The result is a list of root snapshots; web01 has exactly one root and each node
            ' holds its children, so the tree is root snapshot-1 with child snapshot-2.
            Dim root = Assert.Single(s.Agent.getCurrentSnapshotByVMUUID(StandIn.Web01))
            Assert.Equal("snapshot-1", root.SnapshotMoref)
            Assert.Equal("Before patch", root.Name)
            Assert.Equal(StandIn.Web01, root.vmUUID)
            Assert.Equal("web01", root.vmName)
            ' A root has no parent moref (Nothing); a child carries its parent's moref, here
            ' snapshot-1.
            Assert.Null(root.ParrentSnapshotMoref)
            Dim child = Assert.Single(root.ChildSnapshots)
            Assert.Equal("snapshot-2", child.SnapshotMoref)
            Assert.Equal("snapshot-1", child.ParrentSnapshotMoref)
            ' Looking up by VM moref gives the same tree as looking up by instance UUID.
            Assert.Equal("snapshot-1", Assert.Single(s.Agent.getCurrentSnapshotsByvmID("vm-101")).SnapshotMoref)
            ' A VM with no snapshots gives Nothing, not an empty list.
            Assert.Null(s.Agent.getCurrentSnapshotsByvmID("vm-102"))
            ' Only roots are listed: snapshot-2 is a child and does not appear beside snapshot-1.
            Assert.Equal({"snapshot-1"}, s.Agent.getAllSnapshots().Select(Function(x) x.SnapshotMoref))
        End Using
    End Sub

    <Fact>
    Public Sub checkIfSnapshotExist_searches_roots_and_children()
        Using s As New StandIn()
            Assert.Equal("TRUE", s.Agent.checkIfSnapshotExistInGuestByVMUUID(StandIn.Web01, "snapshot-1").StatusText)
            ' The search descends into children, so the nested snapshot-2 is found as well as the
            ' root.
            Assert.Equal("TRUE", s.Agent.checkIfSnapshotExistInGuestByVMUUID(StandIn.Web01, "snapshot-2").StatusText)
            Dim absent = s.Agent.checkIfSnapshotExistInGuestByVMUUID(StandIn.Web01, "snapshot-3")
            ' Status only says that the check ran; the answer is in StatusText, so a missing
            ' snapshot is Status True with text FALSE.
            Assert.True(absent.Status)
            Assert.Equal("FALSE", absent.StatusText)
            ' A VM without any snapshots gives FALSE rather than an error.
            Assert.Equal("FALSE", s.Agent.checkIfSnapshotExistInGuestByVMUUID(StandIn.App01, "snapshot-1").StatusText)
            ' Both arguments are checked before any lookup, and each failure has its own text.
            Assert.Equal("Missing VMUUID", s.Agent.checkIfSnapshotExistInGuestByVMUUID("", "snapshot-1").StatusText)
            Assert.Equal("Missing Snaphot vmMoref", s.Agent.checkIfSnapshotExistInGuestByVMUUID(StandIn.Web01, Nothing).StatusText)
        End Using
    End Sub

    <Fact>
    Public Sub CreateSnapshot_adds_under_the_current_snapshot_or_as_a_root()
        Using s As New StandIn()
            ' On success StatusText carries the new snapshot's moref, which the next line feeds
            ' back into the existence check.
            Dim created = s.Agent.CreateSnapshotByvmUUID(StandIn.Web01, "Before upgrade", "tools", False, False)
            Assert.True(created.Status)
            Assert.Equal("TRUE", s.Agent.checkIfSnapshotExistInGuestByVMUUID(StandIn.Web01, created.StatusText).StatusText)
            ' The new snapshot goes under the current one, snapshot-2, so the path is root(0),
            ' then its child(0), then that child's only child.
            Dim newest = s.Agent.getCurrentSnapshotByVMUUID(StandIn.Web01)(0).ChildSnapshots(0).ChildSnapshots.Single()
            Assert.Equal("Before upgrade", newest.Name)
            Assert.Equal("snapshot-2", newest.ParrentSnapshotMoref)
            Dim first = s.Agent.CreateSnapshotByvmUUID(StandIn.App01, "first", "", False, False)
            ' A VM without snapshots gets the new one as its only root.
            Assert.Equal(first.StatusText, Assert.Single(s.Agent.getCurrentSnapshotByVMUUID(StandIn.App01)).SnapshotMoref)
            ' The checks run in this order: missing UUID, missing name, then an unknown VM, whose
            ' message includes the UUID that was searched for.
            Assert.Equal("No VMware Guest UUID applied.", s.Agent.CreateSnapshotByvmUUID("", "x", "", False, False).StatusText)
            Assert.Equal("No Snapshot Name applied.", s.Agent.CreateSnapshotByvmUUID(StandIn.Web01, "", "", False, False).StatusText)
            Assert.Equal("Could not find Virtual Machine by InstanceUUID " & Unknown, s.Agent.CreateSnapshotByvmUUID(Unknown, "x", "", False, False).StatusText)
        End Using
    End Sub

    <Fact>
    Public Sub UpdateTools_upgrades_a_running_guest_and_refuses_one_that_is_off()
        Using s As New StandIn()
            ' web01's tools start as toolsOld; after the update the server reports toolsOk.
            Assert.True(s.Agent.UpdatevVMwareToolsByvmguestUUID(StandIn.Web01))
            Assert.Equal(VirtualMachineToolsStatus.toolsOk, CType(s.Agent.getvmGuestInfostateByInstanceUUID(StandIn.Web01).GuestToolState, VirtualMachineToolsStatus))
            ' app01 is powered off, so the update is refused; the unknown UUID is refused too.
            Assert.False(s.Agent.UpdatevVMwareToolsByvmguestUUID(StandIn.App01))
            Assert.False(s.Agent.UpdatevVMwareToolsByvmguestUUID(Unknown))
        End Using
    End Sub

    <Fact>
    Public Sub getLatestEvents_gives_the_texts_of_the_newest_events()
        Using s As New StandIn()
            Assert.True(s.Agent.PowerOnGuestByMoref("vm-102"))
            s.Agent.CreateSnapshotByvmUUID(StandIn.App01, "first", "", False, False)
            ' Texts come oldest first: index 0 is an event already in the inventory, and the last
            ' three are the constructor's login followed by the two actions in the order they ran.
            Dim events = s.Agent.getLatestEvents()
            Assert.Equal("Host esx02.lab.local in DC-Berlin is not responding", events(0))
            Assert.Equal({"User monitor@vsphere.local logged in", "PowerOnVM on app01", "CreateSnapshot first on app01"}, events.Skip(events.Count - 3))
        End Using
    End Sub
End Class
