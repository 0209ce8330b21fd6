' Reads a vSphere connection for host uptime, hardware sensor health, physical NICs, recent
' events, snapshot trees, datastore files and datacenters, and creates VM snapshots. It relies on
' the class's shared vmClient and vmContent and on lookup helpers such as getHostByUUID,
' getVMByInstanceUUID and getVMByMoRef. Results are turned into flat records or into a
' VMActionResult whose Status, StatusText and DataString carry the outcome. Snapshot data flows
' from getAllSnapshots or the UUID and moref lookups through getCurrentSnapshotsFromVM into the
' recursive SnapshotToSnapshotInfo, and the existence check walks that tree with
' checkSnapshotMoref. Each method wraps its work in Try, so it returns a default, partial or
' Nothing value instead of throwing.
Imports VMware.Vim
Imports System.Collections.Specialized
Imports FGGeneral
Partial Public Class VMwareAgent


    ''' <summary>
    ''' Returns seconds since the host booted, or 0 when the host is not found, is not powered on,
    ''' or any step throws (including reading a boot time that has no value).
    ''' </summary>
    Public Function getHostSysUptimeByHostUUID(HostUUID As String) As Long
        Dim vmUptime As Long = 0

        Dim HostSystem As HostSystem
        Try
            HostSystem = getHostByUUID(HostUUID)
            If Not IsNothing(HostSystem) Then
                If HostSystem.Runtime.PowerState = HostSystemPowerState.poweredOn Then
                    Dim vmBootTime As DateTime
                    vmBootTime = HostSystem.Runtime.BootTime.Value
                    ' DateDiff counts whole seconds between boot and the local clock; a boot at
                    ' 10:00:00 read at 10:05:30 gives 330.
                    vmUptime = DateDiff(DateInterval.Second, vmBootTime, Date.Now)
                    Return vmUptime
                Else

                    Return vmUptime
                End If
            Else

                Return vmUptime
            End If
        Catch ex As Exception

            Return vmUptime
        Finally
            HostSystem = Nothing

        End Try
    End Function

    ''' <summary>
    ''' Counts the host's sensors by health label and reports the four totals both as text and as
    ''' DataString entries, in the order green, yellow, red, unknown.
    ''' </summary>
    Public Function getHostHardwareHealthSensorStatus(HostUUID As String) As VMActionResult
        Dim myVMActionResult As VMActionResult
        myVMActionResult = New VMActionResult
        Dim sensorList As List(Of vmHostHardwareHealthSensor)
        Dim countGreen As Integer = 0
        Dim countRed As Integer = 0
        Dim countYellow As Integer = 0
        Dim countUnknown As Integer = 0


        Try
            sensorList = getHostHardwareHealthSensors(HostUUID)
            If Not IsNothing(sensorList) Then
                For Each sensor As vmHostHardwareHealthSensor In sensorList
                    ' Labels are compared exactly and case-sensitively, so any label other than
                    ' these three, including a differently cased one, is counted as unknown.
                    Select Case sensor.State
                        Case "Green" ' ok
                            countGreen += 1
                        Case "Red" '' Critical
                            countRed += 1
                        Case "Yellow" '' Warning
                            countYellow += 1
                        Case Else '' Unknown
                            countUnknown += 1
                    End Select
                Next
                myVMActionResult.Status = True
                ' With sensors labelled Green, Green and Unknown this reads "Green Status 2 Yellow
                ' Status 0 Red Status 0 Unknown Status 1".
                myVMActionResult.StatusText = "Green Status " & countGreen & " Yellow Status " & countYellow & " Red Status " & countRed & " Unknown Status " & countUnknown
                ' Callers that read DataString by position depend on this order matching the
                ' StatusText order.
                myVMActionResult.DataString.Add(countGreen)
                myVMActionResult.DataString.Add(countYellow)
                myVMActionResult.DataString.Add(countRed)
                myVMActionResult.DataString.Add(countUnknown)
            Else
                myVMActionResult.Status = False
                myVMActionResult.StatusText = "Could not get Host Hardware Health Status"
            End If

            Return myVMActionResult
        Catch ex As Exception
            myVMActionResult.Status = False
            myVMActionResult.StatusText = "Error in getHostStatusSensorStatus " & ex.Message
            Return myVMActionResult
        Finally
            sensorList = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Copies each numeric sensor of the host into a vmHostHardwareHealthSensor, storing the health
    ''' state's label, which the status summary then counts.
    ''' </summary>
    Public Function getHostHardwareHealthSensors(HostUUID As String) As List(Of vmHostHardwareHealthSensor)
        Dim mySensors As List(Of vmHostHardwareHealthSensor)
        mySensors = New List(Of vmHostHardwareHealthSensor)
        Dim HostSystem As HostSystem
        Try
            ' An unknown host or a host with no health runtime gives an empty list, not Nothing.
            HostSystem = getHostByUUID(HostUUID)
            If Not IsNothing(HostSystem) Then
                If Not IsNothing(HostSystem.Runtime.HealthSystemRuntime) Then
                    For Each myHostNumericSensor As HostNumericSensorInfo In HostSystem.Runtime.HealthSystemRuntime.SystemHealthInfo.NumericSensorInfo
                        Dim myHealthSensor As vmHostHardwareHealthSensor
                        myHealthSensor = New vmHostHardwareHealthSensor
                        myHealthSensor.Name = myHostNumericSensor.Name
                        myHealthSensor.Category = myHostNumericSensor.SensorType
                        myHealthSensor.State = myHostNumericSensor.HealthState.Label
                        myHealthSensor.BaseUnit = myHostNumericSensor.BaseUnits
                        myHealthSensor.CurrentReading = myHostNumericSensor.CurrentReading
                        mySensors.Add(myHealthSensor)
                    Next
                End If
            End If
            Return mySensors
        Catch ex As Exception

            ' The list is filled in place, so an exception partway through returns the sensors
            ' already copied.
            Return mySensors
        Finally
            HostSystem = Nothing

        End Try
    End Function

    ''' <summary>
    ''' Describes each physical NIC of the host as an SNMP interface-table row, so host ports can be
    ''' handled like SNMP interfaces.
    ''' </summary>
    Public Function getPhysicalNicsFromHostByHostUUID(HostUUID As String) As List(Of SNMP_IfIndexOperationalStatus)
        Dim myPnics As List(Of SNMP_IfIndexOperationalStatus) = New List(Of SNMP_IfIndexOperationalStatus)
        Dim VMHostSystem As HostSystem
        Try
            VMHostSystem = getHostByUUID(HostUUID)


            If Not IsNothing(VMHostSystem) Then



                ' The host's network system is bound to the shared vmClient through its managed
                ' object reference from ConfigManager.
                Dim netMgr As ManagedObjectReference = VMHostSystem.ConfigManager.NetworkSystem
                Dim netSys As HostNetworkSystem = New HostNetworkSystem(vmClient, netMgr)
                If Not IsNothing(VMHostSystem.Config.Network.Pnic) Then

                    For Each Pnic As PhysicalNic In VMHostSystem.Config.Network.Pnic

                        netSys.QueryNetworkHint({Pnic.Device.ToString})

                        Dim myPnic As SNMP_IfIndexOperationalStatus = New SNMP_IfIndexOperationalStatus

                        myPnic.NodeDescr = Pnic.Device
                        myPnic.NodeIfName = Pnic.Device
                        ' A NIC without LinkSpeed is reported as down with speed 0; one with a
                        ' link is reported as up (1).
                        If Not IsNothing(Pnic.LinkSpeed) Then
                            ' SNMP speed is in bits per second; CLng comes first so that, for
                            ' 10000 Mb, 10000 * 1000000 = 10,000,000,000 is computed as Long and
                            ' does not overflow Integer.
                            myPnic.NodeSpeed = CLng(Pnic.LinkSpeed.SpeedMb) * 1000000
                            myPnic.NodeOperStatus = 1
                        Else
                            myPnic.NodeSpeed = 0
                            myPnic.NodeOperStatus = 0
                        End If

                        ' The interface index comes from the digits after the device name's
                        ' five-character prefix.
                        myPnic.NodeIndex = getvmNICIfIndex(Pnic.Device)
                        myPnic.NodeAdminStatus = 1
                        myPnic.NodeType = 3
                        myPnic.NodePhysAddress = Pnic.Mac.ToString
                        myPnic.InterfaceType = SNMP_InterfaceType.ethernetCsmacd

                        myPnics.Add(myPnic)

                    Next
                End If
            End If

            Return myPnics
        Catch ex As Exception

            ' An exception returns the rows built so far.
            Return myPnics
        End Try

    End Function
    ''' <summary>
    ''' Drops the first five characters and lets the remainder convert to Integer, so "vmnic3"
    ''' becomes "3" and then 3; if the remove or conversion throws, the function ends with no Return
    ''' and yields 0.
    ''' </summary>
    Public Function getvmNICIfIndex(vmNIC As String) As Integer


        Try


            Return vmNIC.Remove(0, 5)
        Catch ex As Exception
        End Try

    End Function





    ''' <summary>
    ''' Strips the "vmx-" prefix and converts the rest to Integer; a null, empty or differently
    ''' prefixed string, or a non-numeric remainder, returns 0.
    ''' </summary>
    Public Function getHWVersionInteger(GuestConfigVersion As String) As Integer
        ' "vmx-13"
        Try
            If Not String.IsNullOrEmpty(GuestConfigVersion) Then
                If GuestConfigVersion.StartsWith("vmx-") Then
                    GuestConfigVersion = GuestConfigVersion.Remove(0, 4)
                    ' The returned string is converted implicitly to Integer here, so "vmx-13"
                    ' yields 13.
                    Return GuestConfigVersion
                Else

                    Return 0
                End If

            Else
                Return 0
            End If
        Catch ex As Exception
            Return 0
        End Try
    End Function


    ''' <summary>
    ''' Reads one page of the most recent events with an empty filter and returns their formatted
    ''' messages; on any exception it ends with no Return and yields Nothing.
    ''' </summary>
    Public Function getLatestEvents() As List(Of String)

        Try

            Dim filterSpec As EventFilterSpec = New EventFilterSpec()
            Dim eventManagerMorRef As ManagedObjectReference = vmContent.EventManager
            Dim evtManager As EventManager = New EventManager(vmClient, eventManagerMorRef)
            ' The collector is a server-side object created per call from the event manager.
            Dim myCollectorMoRef As ManagedObjectReference = evtManager.CreateCollectorForEvents(filterSpec)
            Dim historyCollector As EventHistoryCollector = New EventHistoryCollector(vmClient, myCollectorMoRef)
            ' Page size caps how many events LatestPage returns, here at most 1000.
            historyCollector.SetCollectorPageSize(1000)
            Dim events() As [Event] = historyCollector.LatestPage
            ' The page is read into a local array before the collector is destroyed, because the
            ' collector cannot be queried afterwards.
            historyCollector.DestroyCollector()
            Dim eventTexts As New List(Of String)
            For Each MyEvent As [Event] In events
                eventTexts.Add(MyEvent.FullFormattedMessage)
            Next
            Return eventTexts



        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Collects snapshot trees for every guest returned by getVMsByState("") whose vmSnapshot flag
    ''' is set, one root entry per VM.
    ''' </summary>
    Public Function getAllSnapshots() As List(Of vmSnapshotInfo)
        Dim myGuests As List(Of vmGuest) = New List(Of vmGuest)
        Dim mySnapshots As List(Of vmSnapshotInfo) = New List(Of vmSnapshotInfo)
        Try
            myGuests = getVMsByState("")
            For Each guest As vmGuest In myGuests
                ' Guests without the flag are skipped, which avoids a snapshot lookup for each of
                ' them.
                If guest.vmSnapshot = True Then
                    ' A VM whose lookup gives Nothing adds no snapshots, and the loop goes on.
                    Dim vmSnapshots As List(Of vmSnapshotInfo) = getCurrentSnapshotsByvmID(guest.vmMoref.ToString)
                    If Not IsNothing(vmSnapshots) Then
                        mySnapshots.AddRange(vmSnapshots)
                    End If
                End If
            Next
            Return mySnapshots
        Catch ex As Exception
            ' An exception returns the snapshots gathered before it.
            Return mySnapshots
        Finally
            myGuests = Nothing
        End Try


    End Function


    ''' <summary>
    ''' Resolves a VM by managed object reference and returns its snapshot tree; Nothing means the
    ''' VM was not found, it has no snapshots, or an error occurred.
    ''' </summary>
    Public Function getCurrentSnapshotsByvmID(vmID As String) As List(Of vmSnapshotInfo)
        Dim Guest As VirtualMachine
        Try
            Guest = getVMByMoRef(vmID)

            If Not IsNothing(Guest) Then
                Return getCurrentSnapshotsFromVM(Guest)
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Return Nothing
        Finally
            Guest = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same as the moref lookup but finds the VM by instance UUID; callers treat Nothing as having
    ''' no snapshots.
    ''' </summary>
    Public Function getCurrentSnapshotByVMUUID(UUID As String) As List(Of vmSnapshotInfo)
        Dim Guest As VirtualMachine
        Try
            Guest = getVMByInstanceUUID(UUID)

            If Not IsNothing(Guest) Then
                Return getCurrentSnapshotsFromVM(Guest)
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Return Nothing
        Finally
            Guest = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reports whether a snapshot moref occurs anywhere in a VM's snapshot tree: Status True with
    ''' "TRUE" means found, Status True with "FALSE" means not found, and Status False means missing
    ''' input or an error.
    ''' </summary>
    Public Function checkIfSnapshotExistInGuestByVMUUID(VMUUID As String, vmSnapshotMoref As String) As VMActionResult
        Dim result As VMActionResult = New VMActionResult
        Try
            If String.IsNullOrEmpty(VMUUID) Then
                result.Status = False
                result.StatusText = "Missing VMUUID"
                Return result
            End If

            If String.IsNullOrEmpty(vmSnapshotMoref) Then
                result.Status = False
                result.StatusText = "Missing Snaphot vmMoref"
                Return result
            End If
            Dim mySnapshots As List(Of vmSnapshotInfo)
            mySnapshots = getCurrentSnapshotByVMUUID(VMUUID)
            If Not IsNothing(mySnapshots) Then
                For Each Snapshot As vmSnapshotInfo In mySnapshots
                    ' Each root entry is searched depth-first; a Nothing result means the moref
                    ' was not found under that root.
                    Dim rootResult As VMActionResult = checkSnapshotMoref(Snapshot, vmSnapshotMoref)

                    If Not IsNothing(rootResult) Then
                        ' Both flags are checked so that only a confirmed match stops the loop.
                        If rootResult.Status And rootResult.StatusText = "TRUE" Then
                            Return rootResult
                        End If

                    End If

                Next
                result.Status = True
                result.StatusText = "FALSE"
                Return result

            Else

                ' A VM with no snapshots, or one that cannot be found, is reported the same way as
                ' "not found".
                result.Status = True
                result.StatusText = "FALSE"
                Return result
            End If


        Catch ex As Exception
            result.Status = False
            result.StatusText = "FALSE"
            Return result
        End Try
    End Function
    ''' <summary>
    ''' Depth-first search: returns Status True with "TRUE" as soon as this node or any descendant
    ''' has the given moref; otherwise the function reaches its end with no Return and yields
    ''' Nothing.
    ''' </summary>
    Private Function checkSnapshotMoref(Snapshot As vmSnapshotInfo, vmSnapshotMoref As String) As VMActionResult
        Dim result As VMActionResult = New VMActionResult
        Try

            If Snapshot.SnapshotMoref = vmSnapshotMoref Then
                result.Status = True
                result.StatusText = "TRUE"
                Return result
            End If

            If Not IsNothing(Snapshot.ChildSnapshots) Then
                If Snapshot.ChildSnapshots.Count > 0 Then
                    For Each myChild As vmSnapshotInfo In Snapshot.ChildSnapshots

                        Dim childResult As VMActionResult = checkSnapshotMoref(myChild, vmSnapshotMoref)
                        ' The first matching child ends the search, so later siblings are not
                        ' visited.
                        If Not IsNothing(childResult) AndAlso childResult.Status Then
                            Return childResult
                        End If
                    Next
                End If

            End If

        Catch ex As Exception

        End Try

    End Function
    ''' <summary>
    ''' Wraps the converted snapshot tree in a one-element list, or returns Nothing when the guest
    ''' is Nothing, has no snapshot information, or conversion throws.
    ''' </summary>
    Public Function getCurrentSnapshotsFromVM(Guest As VirtualMachine) As List(Of vmSnapshotInfo)

        Dim mySnapshotTree() As VirtualMachineSnapshotTree
        Dim mySnapshots As List(Of vmSnapshotInfo) = New List(Of vmSnapshotInfo)

        Try
            If Not IsNothing(Guest) AndAlso Not IsNothing(Guest.Snapshot) Then
                mySnapshotTree = Guest.Snapshot.RootSnapshotList.ToArray
                ' SnapshotToSnapshotInfo returns inside its loop, so only the first root in
                ' RootSnapshotList and its descendants end up in this entry.
                mySnapshots.Add(SnapshotToSnapshotInfo(Guest, mySnapshotTree))
                Return mySnapshots
            End If

            Return Nothing
        Catch ex As Exception
            Return Nothing
        Finally
            mySnapshotTree = Nothing
            ' Clearing the local in Finally does not affect the caller, because the list reference
            ' has already been taken as the return value.
            mySnapshots = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Converts a snapshot tree node into vmSnapshotInfo, recursing into children; it returns
    ''' during the first loop pass, so only SnapshotTree(0) is converted, and an empty array ends
    ''' with no Return and yields Nothing.
    ''' </summary>
    Public Function SnapshotToSnapshotInfo(guest As VirtualMachine, SnapshotTree() As VirtualMachineSnapshotTree, Optional ParrentSnapshot As String = "") As vmSnapshotInfo
        Try

            Dim i As Integer = 0
            Dim VMTotalSnapshotSize As Long
            For i = 0 To SnapshotTree.Count - 1

                Dim mySnapshot As vmSnapshotInfo = New vmSnapshotInfo
                mySnapshot.Name = SnapshotTree(i).Name
                mySnapshot.Description = SnapshotTree(i).Description
                ' Snapshot and VM references are stored by their Value strings, which the moref
                ' search and child parent links compare against.
                mySnapshot.SnapshotMoref = SnapshotTree(i).Snapshot.Value
                mySnapshot.vmMoref = SnapshotTree(i).Vm.Value
                mySnapshot.Createtime = SnapshotTree(i).CreateTime
                mySnapshot.State = SnapshotTree(i).State
                mySnapshot.Id = SnapshotTree(i).Id
                mySnapshot.vmUUID = guest.Config.InstanceUuid.ToString
                mySnapshot.vmName = guest.Name

                Dim mylayoutEx As VirtualMachineFileLayoutEx
                mylayoutEx = guest.LayoutEx

                If Not IsNothing(guest.LayoutEx.File) Then
                    For Each layoutFile In guest.LayoutEx.File
                        If layoutFile.Type = "snapshotData" Then
                            VMTotalSnapshotSize = VMTotalSnapshotSize + layoutFile.Size
                        End If
                        If layoutFile.Name.Contains("00000") Then
                            VMTotalSnapshotSize = VMTotalSnapshotSize + layoutFile.Size
                        End If
                    Next
                End If

                For Each layout In guest.Layout.Snapshot

                Next

                If Not IsNothing(mylayoutEx) Then
                    For Each layoutSnapshot In mylayoutEx.Snapshot
                        If layoutSnapshot.Key.Value = mySnapshot.SnapshotMoref Then

                            For Each myDisk In layoutSnapshot.Disk
                                For Each Chain In myDisk.Chain

                                Next
                            Next
                            Dim myVMDir As String = guest.Config.Files.SnapshotDirectory
                        End If
                    Next
                End If

                ' Only recursive calls pass a parent, so roots keep the default parent moref; for
                ' a root A with child B and grandchild C, B records A's moref and C records B's.
                If String.IsNullOrEmpty(ParrentSnapshot) = False Then
                    mySnapshot.ParrentSnapshotMoref = ParrentSnapshot
                End If
                If Not IsNothing(SnapshotTree(i).ChildSnapshotList) Then
                    If SnapshotTree(i).ChildSnapshotList.Count > 0 Then

                        mySnapshot.ChildSnapshots = New List(Of vmSnapshotInfo)
                        For z As Integer = 0 To SnapshotTree(i).ChildSnapshotList.Count - 1
                            ' Each child is passed as a one-element array, so the recursive call
                            ' converts exactly that child.
                            mySnapshot.ChildSnapshots.Add(SnapshotToSnapshotInfo(guest, {SnapshotTree(i).ChildSnapshotList(z)}, mySnapshot.SnapshotMoref))
                        Next
                    End If

                End If

                Return mySnapshot
            Next
        Catch ex As Exception

            ' Any exception in this node or a descendant discards the whole subtree and returns
            ' Nothing.
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Searches a named datastore under Path for snapshot and disk files, returning their paths in
    ''' DataString and the sum of their sizes in bytes as StatusText.
    ''' </summary>
    Public Function getDatastoreFiles(DatastoreName As String, Path As String, DatastorePath As String, Optional Files As List(Of String) = Nothing) As VMActionResult
        Dim myDatastoreFiles As VMActionResult = New VMActionResult
        Dim EntityViews As List(Of EntityViewBase) = New List(Of EntityViewBase)
        Dim filterMap As NameValueCollection = New NameValueCollection()
        Try
            filterMap.Add("Name", DatastoreName)
            EntityViews = vmClient.FindEntityViews(GetType(Datastore), Nothing, filterMap, Nothing)
            Dim myDatastore As Datastore

            For Each Entity As Datastore In EntityViews

                ' Only an entity whose name equals DatastoreName exactly is used; if none matches,
                ' myDatastore stays Nothing and the Browser access below throws, which ends in the
                ' catch with Status False.
                If Entity.Name = DatastoreName Then
                    myDatastore = Entity
                    Exit For
                End If
                Continue For

            Next
            Dim hostDsBrowserMoRef As ManagedObjectReference = myDatastore.Browser
            Dim hostDsBrowser As HostDatastoreBrowser = New HostDatastoreBrowser(vmClient, hostDsBrowserMoRef)
            Dim spec As HostDatastoreBrowserSearchSpec = New HostDatastoreBrowserSearchSpec()

            ' Set details to include file size, last modified time and file type.
            Dim details As FileQueryFlags = New FileQueryFlags()
            details.FileSize = True
            details.Modification = True
            details.FileType = True
            ' Only VM snapshot and virtual disk files are matched by these queries.
            spec.Query = New FileQuery() {New VmSnapshotFileQuery(), New VmDiskFileQuery()}
            spec.Details = details

            ' Set to false (the default) for case-sensitive file searches.
            spec.SortFoldersFirst = True
            spec.SearchCaseInsensitive = False

            ' Specify file name query. ( For specified files on demand)
            If Not IsNothing(Files) Then
                ' When file names are given, the search is limited to those patterns; otherwise
                ' every file the queries match is returned.
                spec.MatchPattern = Files.ToArray
            End If


            ' Path is a datastore path that the browser searches on the host side.
            Dim searchRes As HostDatastoreBrowserSearchResults = hostDsBrowser.SearchDatastore(Path, spec)

            Dim myDatastoreSize As Long
            For Each dsFile In searchRes.File
                myDatastoreSize = myDatastoreSize + dsFile.FileSize
                myDatastoreFiles.DataString.Add(dsFile.Path)
            Next
            myDatastoreFiles.Status = True
            myDatastoreFiles.StatusText = myDatastoreSize.ToString
            Return myDatastoreFiles
        Catch ex As Exception
            ' On failure StatusText carries the exception message instead of a size, so callers
            ' should check Status before parsing it.
            myDatastoreFiles.Status = False
            myDatastoreFiles.StatusText = ex.Message
            Return myDatastoreFiles
        End Try

    End Function

    ' ' ' ' ' ' ' ' ' CREATE Actions ' ' ' ' ' ' ' ' ' ' ' 
    Public Function CreateSnapshotByvmUUID(UUID As String, Name As String, Description As String, Memory As Boolean, Quisce As Boolean)
        ' Returns a VMActionResult whose StatusText is the new snapshot's moref value on success,
        ' or an explanation with Status False.
        Dim Guest As VirtualMachine
        Dim result As VMActionResult = New VMActionResult
        Try
            If String.IsNullOrEmpty(UUID) Then
                result.Status = False
                result.StatusText = "No VMware Guest UUID applied."
                Return result
            End If
            If String.IsNullOrEmpty(Name) Then
                result.Status = False
                result.StatusText = "No Snapshot Name applied."
                Return result
            End If
            Guest = getVMByInstanceUUID(UUID)

            If Not IsNothing(Guest) Then
                ' Memory and Quisce are passed to CreateSnapshot as its memory and quiesce
                ' options, which decide whether guest memory is captured and whether the guest
                ' file system is quiesced first.
                Dim myGuestSnapshot As ManagedObjectReference = Guest.CreateSnapshot(Name, Description, Memory, Quisce)

                Dim mySnapshots As List(Of vmSnapshotInfo) = New List(Of vmSnapshotInfo)
                Dim mySnapshotID As String = myGuestSnapshot.Value.ToString
                mySnapshots = getCurrentSnapshotByVMUUID(UUID)
                result.Status = True
                result.StatusText = mySnapshotID
                Return result

            Else
                result.Status = False
                result.StatusText = "Could not find Virtual Machine by InstanceUUID " & UUID
                Return result
            End If

        Catch ex As Exception
            result.Status = False
            result.StatusText = "Error in CreateSnapshotByvmUUID " & ex.Message
            Return result
        Finally
            Guest = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Lists every datacenter with its moref, name and host and VM folder references as strings; no
    ''' datacenters gives an empty list, while an exception gives Nothing.
    ''' </summary>
    Public Function getAllDatacenters() As List(Of vmDatacenter)
        Dim EntityViews As List(Of EntityViewBase) = New List(Of EntityViewBase)
        Dim myDatacenter As List(Of vmDatacenter) = New List(Of vmDatacenter)
        Try

            EntityViews = vmClient.FindEntityViews(GetType(Datacenter), Nothing, Nothing, Nothing)

            If Not IsNothing(EntityViews) Then
                For Each dcEntity As Datacenter In EntityViews
                    Dim myDatacenterItem As vmDatacenter = New vmDatacenter
                    myDatacenterItem.vmMoref = dcEntity.MoRef.ToString
                    myDatacenterItem.Name = dcEntity.Name
                    myDatacenterItem.HostFolder = dcEntity.HostFolder.ToString
                    myDatacenterItem.VMFolder = dcEntity.VmFolder.ToString
                    myDatacenter.Add(myDatacenterItem)
                Next
            End If

            Return myDatacenter
        Catch ex As Exception

            Return Nothing
        Finally
            ' The found views are cleared whatever happens, after their data has been copied into
            ' the result items.
            If Not IsNothing(EntityViews) Then
                EntityViews.Clear()
            End If
            EntityViews = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns True on the first tag whose Key equals TagKey; if no key matches it returns False,
    ''' and when tags is Nothing it ends with no Return and yields the Boolean default False.
    ''' </summary>
    Public Function checkIfTagExist(TagKey As String, tags As Tag()) As Boolean
        Try
            If Not IsNothing(tags) Then
                For Each tag In tags
                    If tag.Key = TagKey Then
                        Return True
                    End If
                Next
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
