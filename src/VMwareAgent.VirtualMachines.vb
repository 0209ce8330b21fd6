' Looks up vSphere inventory objects through the shared vmClient and turns them into the program's
' own guest, state, disk, NIC and memory records. Lookups build a NameValueCollection filter keyed
' by a property path, pass it to FindEntityViews and take the first match. The guest builders read
' Summary, Config, Runtime and Guest properties off a VirtualMachine and derive capability flags
' by checking its disabled-method list. Entry points that take an instance UUID or a power state
' first call Login with _Server and _vmCredential when isConnected reports no session, then
' delegate to the lookup and builder methods. Errors are caught rather than thrown, and each
' method decides what a failure returns: Nothing, a partial list, or a result marked as failed.
Imports FGGeneral
Imports VMware.Vim
Imports System.Net
Partial Public Class VMwareAgent
    ''' <summary>
    ''' Finds the VM whose summary MoRef equals vmID as a whole literal string: Regex.Escape
    ''' neutralises characters such as '.' and the ^...$ anchors stop a partial hit, so 'vm-12'
    ''' cannot also match 'vm-123'. Only the first result is used. A Nothing result gives Nothing,
    ''' and an empty list throws on index 0, which is caught and also gives Nothing. No login is
    ''' attempted, so a session from an earlier Login must already exist on vmClient.
    ''' </summary>
    Public Function getVMByMoRef(ByVal vmID As String) As VirtualMachine
        Dim MyVMs As New List(Of EntityViewBase)
        Dim myFilter As New Specialized.NameValueCollection
        Try
            myFilter.Add("Summary.Vm", "^" & Regex.Escape(vmID) & "$")
            MyVMs = vmClient.FindEntityViews(GetType(VirtualMachine), Nothing, myFilter, Nothing)
            If Not IsNothing(MyVMs) Then
                Return MyVMs(0)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            ' The Return value is captured before Finally runs, so clearing the list here does not
            ' affect the VirtualMachine already handed back.
            If Not IsNothing(MyVMs) Then
                MyVMs.Clear()
                MyVMs = Nothing
            End If
            myFilter = Nothing
        End Try

    End Function
    Public Function getIPAddressesFromVM(ByVal VM As VirtualMachine) As String
        Try
            If Not IsNothing(VM) Then
                Dim a = VM.Network
            End If

        Catch ex As Exception

        Finally

        End Try
    End Function
    Public Function getHarddisksFromVM(ByVal VM As VirtualMachine)
        Try
            If Not IsNothing(VM) Then
                If Not IsNothing(VM.Guest.Disk) Then

                End If
            End If

        Catch ex As Exception

        Finally

        End Try
    End Function
    ''' <summary>
    ''' Chains getVMByInstanceUUID and getvmGuestFromVirtualMachine. A missing VM, a failed
    ''' conversion and any exception all collapse to Nothing, so callers cannot tell them apart.
    ''' Unlike the state and family lookups, it does not check isConnected first.
    ''' </summary>
    Public Function getvmGuestByInstanceUUID(ByVal vmInstanceUUID As String) As vmGuest

        Dim MyVM As VirtualMachine

        Try

            MyVM = getVMByInstanceUUID(vmInstanceUUID)
            If Not IsNothing(MyVM) Then
                Dim MyGuest = getvmGuestFromVirtualMachine(MyVM)
                If Not IsNothing(MyGuest) Then
                    Return MyGuest
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            MyVM = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Matches Summary.Config.InstanceUuid. Unlike the MoRef, name and network lookups, the value
    ''' is passed without Regex.Escape or ^...$ anchors, so it reaches the filter exactly as given.
    ''' The first match wins, and no match or an error yields Nothing.
    ''' </summary>
    Public Function getVMByInstanceUUID(ByVal vmInstaunceUUID As String) As VirtualMachine
        Dim MyVMs As New List(Of EntityViewBase)
        Dim myFilter As New Specialized.NameValueCollection
        Try
            myFilter.Add("Summary.Config.InstanceUuid", vmInstaunceUUID)
            MyVMs = vmClient.FindEntityViews(GetType(VirtualMachine), Nothing, myFilter, Nothing)
            If Not IsNothing(MyVMs) Then
                Return MyVMs(0)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            If Not IsNothing(MyVMs) Then
                MyVMs.Clear()
                MyVMs = Nothing
            End If
            myFilter = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Uses the same escaped, anchored exact-match pattern as getVMByMoRef, applied to Network
    ''' views through their summary's network reference; it returns the first match or Nothing.
    ''' </summary>
    Public Function getNetworkByNetworkMoref(ByVal vmNetworkMoref As String) As Network
        Dim MyNetworks As New List(Of EntityViewBase)
        Dim myFilter As New Specialized.NameValueCollection
        Try
            myFilter.Add("Summary.Network", "^" & Regex.Escape(vmNetworkMoref) & "$")
            MyNetworks = vmClient.FindEntityViews(GetType(Network), Nothing, myFilter, Nothing)
            If Not IsNothing(MyNetworks) Then
                Return MyNetworks(0)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            If Not IsNothing(MyNetworks) Then
                MyNetworks.Clear()
                MyNetworks = Nothing
            End If
            myFilter = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Resolves through getVMByHostname, so the lookup key is the VM's configured inventory name
    ''' rather than the Guest.HostName value later copied into the result.
    ''' </summary>
    Public Function getvmGuestByHostname(ByVal Hostname As String) As vmGuest

        Dim MyVM As VirtualMachine

        Try

            MyVM = getVMByHostname(Hostname)
            If Not IsNothing(MyVM) Then
                Dim myguest = getvmGuestFromVirtualMachine(MyVM)
                If Not IsNothing(myguest) Then
                    Return myguest
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            MyVM = Nothing

        End Try

    End Function
    ''' <summary>
    ''' Reconnects with the stored server and credential when needed, because the lookups it calls
    ''' do not. The body is identical to getvmGuestInfostateByInstanceUUID and returns the same
    ''' state record.
    ''' </summary>
    Public Function getvmGuestInfoOSTypeByInstanceUUID(ByVal InstanceUUID As String) As vmGuestInfoState
        Dim Myvm As VirtualMachine
        Try
            If Not isConnected() Then Login(_Server, _vmCredential)
            Myvm = getVMByInstanceUUID(InstanceUUID)
            If Not IsNothing(Myvm) Then
                Return getvmGuestInfoState(Myvm)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing

        Finally
            Myvm = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reports the guest family through VMActionResult. When the guest reports one, Status is True
    ''' and the family is in StatusText. When it does not, Status is False and the text is empty. An
    ''' exception sets Status False and puts the exception message in StatusText.
    ''' </summary>
    Public Function getvmguestFamilyByInstanceUUID(ByVal InstanceUUID As String) As VMActionResult
        Dim Result = New VMActionResult
        Dim Myvm As VirtualMachine
        Try
            If Not isConnected() Then Login(_Server, _vmCredential)
            Myvm = getVMByInstanceUUID(InstanceUUID)
            If Not IsNothing(Myvm) Then

                ' GuestFamily is part of the guest-reported info, so it can be empty even for a VM
                ' that exists.
                If Not String.IsNullOrEmpty(Myvm.Guest.GuestFamily) Then
                    Result.Status = True
                    Result.StatusText = Myvm.Guest.GuestFamily
                Else
                    Result.Status = False
                    Result.StatusText = ""
                End If


            End If
            ' This line is reached both after a match and when no VM was found; in the second case
            ' Status and StatusText were never assigned and keep whatever a new VMActionResult
            ' holds.
            Return Result
        Catch ex As Exception
            Result.Status = False
            Result.StatusText = ex.Message
            Return Result

        Finally
            Myvm = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Logs in if needed, resolves the VM by instance UUID and delegates to getvmGuestInfoState; an
    ''' unknown UUID or any error gives Nothing.
    ''' </summary>
    Public Function getvmGuestInfostateByInstanceUUID(ByVal InstanceUUID As String) As vmGuestInfoState
        Dim Myvm As VirtualMachine
        Try
            If Not isConnected() Then Login(_Server, _vmCredential)
            Myvm = getVMByInstanceUUID(InstanceUUID)
            If Not IsNothing(Myvm) Then
                Return getvmGuestInfoState(Myvm)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing

        Finally
            Myvm = Nothing
        End Try
    End Function
    Public Function getvmGuestNics(vm As VirtualMachine) As List(Of vmGuestNic)

    End Function
    ''' <summary>
    ''' Builds the lighter state record: power and tools state, tools version, configured hardware
    ''' version, a snapshot flag and six can* flags. Any exception while reading properties, such as
    ''' a Nothing Guest or Runtime, returns Nothing rather than a partly filled object.
    ''' </summary>
    Public Function getvmGuestInfoState(vm As VirtualMachine) As vmGuestInfoState
        Try
            Dim NewGuestInfoState As New vmGuestInfoState
            NewGuestInfoState.GuestState = vm.Guest.GuestState
            NewGuestInfoState.PowerState = vm.Runtime.PowerState.ToString()
            NewGuestInfoState.GuestToolState = vm.Guest.ToolsStatus.Value
            NewGuestInfoState.GuestToolsVersion = vm.Guest.ToolsVersion
            NewGuestInfoState.GuestVersion = vm.Config.Version
            ' Snapshot is set only when the VM has snapshots, so its presence alone drives the
            ' flag; otherwise vmSnapShot keeps its default.
            If Not IsNothing(vm.Snapshot) Then
                NewGuestInfoState.vmSnapShot = True
            End If
            ' Each flag is set True only when checkForDisabledMethod does not find the matching
            ' vSphere method name. For example, if DisabledMethod holds 'PowerOnVM_Task' and
            ' 'RebootGuest', canPowerOn and canRestart keep their defaults and the other four
            ' become True.
            If checkForDisabledMethod(vm, "PowerOnVM_Task") = False Then NewGuestInfoState.canPowerOn = True
            If checkForDisabledMethod(vm, "PowerOffVM_Task") = False Then NewGuestInfoState.canPowerOff = True
            If checkForDisabledMethod(vm, "RebootGuest") = False Then NewGuestInfoState.canRestart = True
            If checkForDisabledMethod(vm, "ShutdownGuest") = False Then NewGuestInfoState.canShutdown = True
            If checkForDisabledMethod(vm, "StandbyGuest") = False Then NewGuestInfoState.canStandby = True
            If checkForDisabledMethod(vm, "SuspendVM_Task") = False Then NewGuestInfoState.canSuspend = True
            Return NewGuestInfoState
        Catch ex As Exception
            Return Nothing
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Maps a VirtualMachine into the full vmGuest record used by the UUID, hostname and state
    ''' lookups. Identity fields come from Summary, power state and host from Runtime, tools and
    ''' guest-reported names from Guest, and hardware version and configured OS from Config. NIC
    ''' data comes from the three returnGuestNic helpers, and the capability flags follow the same
    ''' rule as getvmGuestInfoState. Any exception yields Nothing, which getVMsByState adds to its
    ''' list unchanged.
    ''' </summary>
    Public Function getvmGuestFromVirtualMachine(vm As VirtualMachine) As vmGuest
        Try
            Dim newGuest As New vmGuest
            newGuest.vmMoref = vm.Summary.Vm.Value
            newGuest.vmUUID = vm.Summary.Config.Uuid
            newGuest.vmInstanceUUID = vm.Summary.Config.InstanceUuid
            newGuest.GuestState = vm.Guest.GuestState
            newGuest.GuestVersion = vm.Config.Version.ToString
            newGuest.PowerState = vm.Runtime.PowerState.ToString()
            newGuest.GuestToolState = vm.Guest.ToolsStatus.Value
            ' A null or empty tools version becomes an empty string. RunningGuestOS and
            ' ConfiguredGuestOS below follow the same rule.
            If Not String.IsNullOrEmpty(vm.Guest.ToolsVersion) Then
                newGuest.GuestToolsVersion = vm.Guest.ToolsVersion
            Else
                newGuest.GuestToolsVersion = ""
            End If

            newGuest.GuestVersion = vm.Config.Version

            newGuest.vmPath = vm.Summary.Config.VmPathName

            newGuest.GuestHWVersion = getHWVersionInteger(vm.Config.Version)
            newGuest.Name = vm.Name

            newGuest.Hostname = vm.Guest.HostName()
            ' vmHostUUID is filled from the MoRef value of the host the VM is currently running
            ' on, taken from Runtime.Host.
            newGuest.vmHostUUID = vm.Runtime.Host.Value.ToString()
            ' GuestFamily is assigned only when reported; otherwise it keeps the default of a new
            ' vmGuest, unlike the OS name fields, which are forced to an empty string.
            If Not String.IsNullOrEmpty(vm.Guest.GuestFamily) Then newGuest.GuestFamily = vm.Guest.GuestFamily
            If Not String.IsNullOrEmpty(vm.Guest.GuestFullName) Then
                newGuest.RunningGuestOS = vm.Guest.GuestFullName
            Else
                newGuest.RunningGuestOS = ""
            End If
            ' Config.GuestFullName is the OS chosen in the VM's configuration, while
            ' Guest.GuestFullName above is what the running guest reports, so the two can differ.
            If Not String.IsNullOrEmpty(vm.Config.GuestFullName) Then
                newGuest.ConfiguredGuestOS = vm.Config.GuestFullName
            Else
                newGuest.ConfiguredGuestOS = ""
            End If

            ' IP and MAC addresses come from the guest-reported NIC list, while Nics comes from
            ' the configured virtual hardware. A NIC can therefore appear in Nics before its
            ' addresses are reported.
            newGuest.IPAddresses = returnGuestNicIPAddressFromVM(vm)
            newGuest.MACAddresses = returnGuestNicMacAddressFromVM(vm)
            newGuest.Nics = returnGuestNicFromVM(vm)
            If Not IsNothing(vm.Snapshot) Then
                newGuest.vmSnapshot = True
            End If
            If checkForDisabledMethod(vm, "PowerOnVM_Task") = False Then newGuest.canPowerOn = True
            If checkForDisabledMethod(vm, "PowerOffVM_Task") = False Then newGuest.canPowerOff = True
            If checkForDisabledMethod(vm, "RebootGuest") = False Then newGuest.canRestart = True
            If checkForDisabledMethod(vm, "ShutdownGuest") = False Then newGuest.canShutdown = True
            If checkForDisabledMethod(vm, "StandbyGuest") = False Then newGuest.canStandby = True
            If checkForDisabledMethod(vm, "SuspendVM_Task") = False Then newGuest.canSuspend = True

            Return newGuest
        Catch ex As Exception
            Return Nothing
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Returns True only when vm is not Nothing and DisableMethod equals one of the names in
    ''' vm.DisabledMethod, compared with VB '='. A Nothing vm returns False. Any exception also
    ''' returns False, including one from iterating a Nothing DisabledMethod. Callers read False as
    ''' allowed, so in those cases the matching capability flag is set True.
    ''' </summary>
    Public Function checkForDisabledMethod(vm As VirtualMachine, DisableMethod As String) As Boolean
        Try
            If Not IsNothing(vm) Then
                For Each st As String In vm.DisabledMethod
                    If DisableMethod = st Then
                        Return True
                    End If
                Next

            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Matches the VM's inventory name (Summary.Config.Name) through an escaped, anchored pattern;
    ''' for example, 'web.01' becomes 'web\.01', so the dot matches only a literal dot. Only the
    ''' first match is used, so when several VMs share a name, the one FindEntityViews lists first
    ''' is returned.
    ''' </summary>
    Public Function getVMByHostname(ByVal Hostname As String) As VirtualMachine
        Dim MyVMs As New List(Of EntityViewBase)
        Dim myFilter As New Specialized.NameValueCollection
        Try
            myFilter.Add("Summary.Config.Name", "^" & Regex.Escape(Hostname) & "$")
            MyVMs = vmClient.FindEntityViews(GetType(VirtualMachine), Nothing, myFilter, Nothing)
            If Not IsNothing(MyVMs) Then
                Return MyVMs(0)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            If Not IsNothing(MyVMs) Then
                MyVMs = Nothing

            End If
            myFilter = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Returns one vmGuest per VM whose Runtime.PowerState matches VMState, for example
    ''' 'poweredOn'; the value is passed without escaping or anchors. When nothing matches, the
    ''' result is an empty list, but any exception returns Nothing. An entry can be Nothing where
    ''' getvmGuestFromVirtualMachine failed for that VM.
    ''' </summary>
    Public Function getVMsByState(ByVal VMState As String) As List(Of vmGuest)
        Dim MyVMs As New List(Of EntityViewBase)
        Dim MyGuests As New List(Of vmGuest)
        Dim myFilter As New Specialized.NameValueCollection
        Try
            If Not isConnected() Then Login(_Server, _vmCredential)
            If Not String.IsNullOrEmpty(VMState) Then
                myFilter.Add("Runtime.PowerState", VMState)
            Else
                ' A Nothing filter makes FindEntityViews return every VirtualMachine view, so an
                ' empty or null VMState lists all VMs.
                myFilter = Nothing

            End If
            MyVMs = vmClient.FindEntityViews(GetType(VirtualMachine), Nothing, myFilter, Nothing)
            If Not IsNothing(MyVMs) Then
                ' Each EntityViewBase is cast to VirtualMachine here, since the views were
                ' requested by that type.
                For Each vm As VirtualMachine In MyVMs
                    MyGuests.Add(getvmGuestFromVirtualMachine(vm))
                Next
            Else
            End If
            ' MyGuests is evaluated for return before Finally sets the local to Nothing, so the
            ' caller still receives the list.
            Return MyGuests
        Catch ex As Exception
            Return Nothing
        Finally
            If Not IsNothing(MyVMs) Then
                MyVMs = Nothing
            End If
            If Not IsNothing(MyGuests) Then
                MyGuests = Nothing

            End If
            myFilter = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Lists each VirtualDisk in the VM's configured device list as an Asset_HW_PhysicalDisk with
    ''' its capacity in bytes and its device label; for example, a 40 GiB disk gives Size
    ''' 42949672960. An unknown UUID yields an empty list. An exception while reading any disk
    ''' yields Nothing, discarding the disks already collected.
    ''' </summary>
    Public Function getVMVirtualDiskInformation(ByVal vmInstanceUUID As String) As List(Of Asset_HW_PhysicalDisk)
        Dim Asset_Hw_PD As New List(Of Asset_HW_PhysicalDisk)
        Try
            If Not isConnected() Then Login(_Server, _vmCredential)
            Dim MyVM = getVMByInstanceUUID(vmInstanceUUID)
            If Not IsNothing(MyVM) Then
                For Each vmdevice In MyVM.Config.Hardware.Device
                    ' Only VirtualDisk devices pass; the other device types in the same list are
                    ' skipped.
                    If TypeOf vmdevice Is VirtualDisk Then
                        Dim vmdisk As VirtualDisk = vmdevice
                        If Not IsNothing(vmdisk) Then
                            Dim newVMDisk As New Asset_HW_PhysicalDisk
                            newVMDisk.Size = vmdisk.CapacityInBytes.Value
                            newVMDisk.Name = vmdisk.DeviceInfo.Label
                            Asset_Hw_PD.Add(newVMDisk)
                        End If

                    End If
                Next
            End If

            Return Asset_Hw_PD
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds a MemoryData snapshot for the host found by getHostByUUID, with LastCheck carrying
    ''' the used-memory percentage. Loss marks whether data was obtained: 0 when the figures were
    ''' computed, and 100 when the host is missing, either figure is not positive, or an exception
    ''' occurs.
    ''' </summary>
    Public Function getHostMemPerf(ByVal UUID As String) As MemoryData
        Dim MemResult As New MemoryData
        Try
            Dim Myhost As HostSystem
            Myhost = getHostByUUID(UUID)
            If Not IsNothing(Myhost) Then

                Dim TotalMem = Myhost.Hardware.MemorySize
                Dim UsedMem As Long
                Dim freeMem As Long
                ' QuickStats reports usage in megabytes while Hardware.MemorySize is in bytes, so
                ' the two multiplications by 1024 convert megabytes to bytes. For example, 2048 MB
                ' becomes 2,097,152 and then 2,147,483,648 bytes. With a total of 8,589,934,592
                ' bytes, free memory is 6,442,450,944 bytes and the percentages are 25 used and 75
                ' free.
                UsedMem = Myhost.Summary.QuickStats.OverallMemoryUsage * 1024
                ' Zero usage counts as no data and takes the Loss = 100 branch even when the total
                ' is known.
                If TotalMem > 0 And UsedMem > 0 Then
                    UsedMem = UsedMem * 1024
                    freeMem = TotalMem - UsedMem
                    MemResult.freememory = freeMem
                    MemResult.totalmemory = TotalMem
                    MemResult.usedmemory = UsedMem
                    ' Math.Round on a Double rounds halves to even, so 12.5 becomes 12 and 13.5
                    ' becomes 14 before the conversion to Integer.
                    Dim usedMemoryPercent As Integer = Math.Round((UsedMem / TotalMem) * 100)
                    Dim freeMemoryPercent As Integer = Math.Round((freeMem / TotalMem) * 100)
                    MemResult.usedmemoryPercent = usedMemoryPercent
                    MemResult.freememoryPercent = freeMemoryPercent

                    MemResult.LastCheck = usedMemoryPercent
                    MemResult.Loss = 0
                Else
                    MemResult.totalmemory = 0
                    MemResult.freememory = 0
                    MemResult.usedmemory = 0
                    MemResult.usedmemoryPercent = 0
                    MemResult.freememoryPercent = 0
                    MemResult.Loss = 100
                    MemResult.LastCheck = 0
                End If
                Return MemResult
            Else
                MemResult.Loss = 100
                Return MemResult
            End If
        Catch ex As Exception
            MemResult.Loss = 100
            Return MemResult
        Finally
            ' The Return value was already taken, so setting MemResult to Nothing here does not
            ' change the object the caller receives.
            MemResult = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Collects addresses the guest reports through VMware Tools (Guest.Net), not from the
    ''' configured hardware, so the list is empty when the guest reports no networking. An exception
    ''' returns the addresses gathered so far rather than Nothing.
    ''' </summary>
    Public Function returnGuestNicIPAddressFromVM(VM As VirtualMachine) As List(Of String)
        Dim MyIPAddress As New List(Of String)
        Try
            If Not IsNothing(VM) Then
                If Not IsNothing(VM.Network) Then
                    For Each macaddress In VM.Network
                    Next
                    For i As Integer = 0 To VM.Network.Count - 1
                    Next
                End If
                If Not IsNothing(VM.Guest.Net) Then
                    For i As Integer = 0 To VM.Guest.Net.Count - 1
                        Dim MyNIC = VM.Guest.Net(i)
                        If Not IsNothing(MyNIC) Then
                            If Not IsNothing(MyNIC.IpAddress) Then
                                For c As Integer = 0 To MyNIC.IpAddress.Count - 1
                                    If MyNIC.IpAddress(c).Contains(".") Then
                                        MyIPAddress.Add(MyNIC.IpAddress(c))
                                    End If

                                Next
                            End If
                        End If

                    Next
                Else

                End If
            End If
            Return MyIPAddress
        Catch ex As Exception
            Return MyIPAddress
        Finally
            ' Clearing the local after the Return value is taken leaves the caller's list intact.
            If Not IsNothing(MyIPAddress) Then
                MyIPAddress = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Gathers one MAC address per guest-reported NIC that has one, in the order the guest lists
    ''' them. NICs the guest does not report are absent even if they exist in the virtual hardware.
    ''' An exception returns the partial list.
    ''' </summary>
    Public Function returnGuestNicMacAddressFromVM(VM As VirtualMachine) As List(Of String)
        Dim MymacAddress As New List(Of String)
        Try
            If Not IsNothing(VM) Then

                'Count would be the number of NIC's 
                If Not IsNothing(VM.Guest.Net) Then
                    For i As Integer = 0 To VM.Guest.Net.Count - 1
                        Dim MyNIC = VM.Guest.Net(i)
                        If Not IsNothing(MyNIC) Then
                            If Not String.IsNullOrEmpty(MyNIC.MacAddress) Then
                                MymacAddress.Add(MyNIC.MacAddress)
                            End If
                        End If
                    Next
                Else

                End If
            End If
            Return MymacAddress
        Catch ex As Exception
            Return MymacAddress
        Finally
            If Not IsNothing(MymacAddress) Then
                MymacAddress = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Describes each VirtualEthernetCard in the VM's configured hardware, taking the device key as
    ''' ID, the connection state, the MAC address and the label. Null checks guard VM, Config and
    ''' Hardware, but a Nothing Connectable, DeviceInfo or Port raises an exception. That exception
    ''' returns the NICs collected so far.
    ''' </summary>
    Public Function returnGuestNicFromVM(VM As VirtualMachine) As List(Of vmGuestNic)
        Dim MyNICS As New List(Of vmGuestNic)
        Try
            If Not IsNothing(VM) Then
                If Not IsNothing(VM.Config) Then
                    If Not IsNothing(VM.Config.Hardware) Then
                        For Each vmdevice In VM.Config.Hardware.Device
                            If TypeOf vmdevice Is VirtualEthernetCard Then

                                Dim VirtualEthernetcard = CType(vmdevice, VirtualEthernetCard)
                                Dim myGuestNic = New vmGuestNic
                                myGuestNic.ID = VirtualEthernetcard.Key
                                myGuestNic.Connected = VirtualEthernetcard.Connectable.Connected
                                myGuestNic.MacAddress = VirtualEthernetcard.MacAddress
                                myGuestNic.Name = VirtualEthernetcard.DeviceInfo.Label

                                ' The backing type decides the network fields. A
                                ' distributed-switch port gives the portgroup key as NetworkName
                                ' plus the port key, and a standard network backing gives that
                                ' network's MoRef value. Any other backing leaves both fields
                                ' unset.
                                If TypeOf VirtualEthernetcard.Backing Is VirtualEthernetCardDistributedVirtualPortBackingInfo Then
                                    Dim DVSBackinginfo = CType(VirtualEthernetcard.Backing, VirtualEthernetCardDistributedVirtualPortBackingInfo)
                                    myGuestNic.NetworkName = DVSBackinginfo.Port.PortgroupKey
                                    myGuestNic.SwitchPort = DVSBackinginfo.Port.PortKey
                                ElseIf TypeOf VirtualEthernetcard.Backing Is VirtualEthernetCardNetworkBackingInfo Then
                                    Dim NetworkBackinginfo = CType(VirtualEthernetcard.Backing, VirtualEthernetCardNetworkBackingInfo)
                                    myGuestNic.NetworkName = NetworkBackinginfo.Network.Value.ToString()
                                End If
                                MyNICS.Add(myGuestNic)
                            End If
                        Next
                    End If
                End If
            End If
            Return MyNICS
        Catch ex As Exception
            Return MyNICS
        Finally
            If Not IsNothing(MyNICS) Then
                MyNICS = Nothing
            End If
        End Try
    End Function
End Class
