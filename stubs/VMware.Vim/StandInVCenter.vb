' Stand-in for the vCenter server behind VMware's VMware.Vim library, written from this project's calls.
' A caller starts it from an inventory XML file under a host name; VimClientImpl.Connect(thatName, ...)
' reaches it in this process. Guest file systems live in a fresh temporary folder for each start, and
' guest file transfers go through an HttpListener on 127.0.0.1.
Imports System.Collections.Concurrent
Imports System.Collections.Specialized
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Xml.Serialization

''' <summary>
''' An in-process imitation of a vCenter server. The constructor deserialises an inventory file into
''' StandInInventory and seeds each guest's directories and files under a temporary folder, and
''' Start registers the server by host name so that Find can reach it. The managers and clients then
''' call its Friend methods, which read and change the inventory objects directly, record events and
''' serve guest file transfers through a loopback HttpListener. Stop sets Running to false so that
''' CheckRunning throws a connection failure, closes the listener and deletes the guest folder.
''' </summary>
<XmlRoot("Inventory")>
Public Class StandInInventory
    ''' <summary>The vCenter account that Login accepts.</summary>
    Public Property User As String
    Public Property Password As String
    <XmlArrayItem(GetType(Folder)), XmlArrayItem(GetType(Datacenter)), XmlArrayItem(GetType(ClusterComputeResource)),
     XmlArrayItem(GetType(HostSystem)), XmlArrayItem(GetType(Datastore)), XmlArrayItem(GetType(Network)),
     XmlArrayItem(GetType(VirtualMachine))>
    Public Property Entities As New List(Of EntityViewBase)
    Public Property Guests As New List(Of StandInGuest)
    Public Property DatastoreFiles As New List(Of StandInDatastoreFile)
    Public Property Events As New List(Of [Event])
    Public Property PerfCounters As New List(Of PerfCounterInfo)
    Public Property PerfSeries As New List(Of StandInPerfSeries)
End Class

''' <summary>A VM's guest: its account, its process table and the files it starts with.</summary>
Public Class StandInGuest
    <XmlAttribute> Public Property Vm As String
    Public Property User As String
    Public Property Domain As String
    Public Property Password As String
    Public Property Processes As New List(Of GuestProcessInfo)
    <XmlArrayItem("Directory")> Public Property Directories As New List(Of String)
    Public Property Files As New List(Of StandInGuestFile)
End Class

Public Class StandInGuestFile
    <XmlAttribute> Public Property Path As String
    <XmlText> Public Property Text As String
End Class

''' <summary>A file on a datastore; Path is relative to the datastore's root, with '/'.</summary>
Public Class StandInDatastoreFile
    <XmlAttribute> Public Property Datastore As String
    <XmlAttribute> Public Property Path As String
    <XmlAttribute> Public Property Size As Long
End Class

''' <summary>The samples of one counter and instance of an entity, oldest first.</summary>
Public Class StandInPerfSeries
    <XmlAttribute> Public Property Entity As String
    <XmlAttribute> Public Property CounterId As Integer
    <XmlAttribute> Public Property Instance As String
    Public Property Values As Long()
End Class

Public Class StandInVCenter
    Private Shared ReadOnly Servers As New Dictionary(Of String, StandInVCenter)(StringComparer.OrdinalIgnoreCase)

    Public ReadOnly Inventory As StandInInventory
    Friend ReadOnly Sessions As New Dictionary(Of String, String)
    Friend ReadOnly Collectors As New Dictionary(Of String, Integer)
    Private ReadOnly GuestRoot As String = Path.Combine(Path.GetTempPath(), "standin-vcenter-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Transfers As New ConcurrentDictionary(Of String, KeyValuePair(Of String, Boolean))
    Private Listener As HttpListener
    Private TransferPrefix As String
    Private Running As Boolean = True
    Private NextId As Integer = 1000

    ''' <summary>Starts a stand-in vCenter from an inventory file; clients reach it by hostName.</summary>
    Public Shared Function Start(hostName As String, inventoryFile As String) As StandInVCenter
        Dim server As New StandInVCenter(inventoryFile)
        SyncLock Servers
            Servers(hostName) = server
        End SyncLock
        Return server
    End Function

    Private Sub New(inventoryFile As String)
        Using reader = File.OpenRead(inventoryFile)
            Inventory = CType(New XmlSerializer(GetType(StandInInventory)).Deserialize(reader), StandInInventory)
        End Using
        For Each seed In Inventory.Guests
            For Each folder In seed.Directories
                Directory.CreateDirectory(LocalPath(seed.Vm, folder))
            Next
            For Each seedFile In seed.Files
                Dim target = LocalPath(seed.Vm, seedFile.Path)
                Directory.CreateDirectory(Path.GetDirectoryName(target))
                File.WriteAllText(target, seedFile.Text)
            Next
        Next
    End Sub

    ''' <summary>From now on every call fails as on an unreachable server.</summary>
    Public Sub [Stop]()
        Running = False
        If Listener IsNot Nothing Then Listener.Close()
        Listener = Nothing
        If Directory.Exists(GuestRoot) Then Directory.Delete(GuestRoot, True)
    End Sub

    ''' <summary>Ends every session, as a session timeout would.</summary>
    Public Sub EndSessions()
        Sessions.Clear()
    End Sub

    Friend Shared Function Find(hostName As String) As StandInVCenter
        SyncLock Servers
            If hostName Is Nothing OrElse Not Servers.ContainsKey(hostName) Then Throw New VimException("No vCenter server is known as " & hostName & ".")
            Return Servers(hostName)
        End SyncLock
    End Function

    Friend Sub CheckRunning()
        If Not Running Then Throw New WebException("Unable to connect to the remote server", WebExceptionStatus.ConnectFailure)
    End Sub

#Region "Sessions and lookups"
    Friend Function Connect() As ServiceContent
        CheckRunning()
        Return New ServiceContent With {
            .RootFolder = New ManagedObjectReference("Folder", "group-d1"),
            .SessionManager = New ManagedObjectReference("SessionManager", "SessionManager"),
            .EventManager = New ManagedObjectReference("EventManager", "EventManager"),
            .PerfManager = New ManagedObjectReference("PerformanceManager", "PerfMgr"),
            .GuestOperationsManager = New ManagedObjectReference("GuestOperationsManager", "guestOperationsManager")}
    End Function

    Friend Function Login(userName As String, password As String) As UserSession
        CheckRunning()
        ' Only the single account in the inventory can log in.
        If userName <> Inventory.User OrElse password <> Inventory.Password Then
            Throw New VimException("Cannot complete login due to an incorrect user name or password.")
        End If
        Dim newSession As New UserSession With {.Key = Guid.NewGuid().ToString()}
        Sessions(newSession.Key) = userName
        Record(userName, "User " & userName & " logged in")
        Return newSession
    End Function

    ''' <summary>Copies of the entities of that type whose every filter path's text matches its value as a regular expression.</summary>
    Friend Function FindEntityViews(client As VimClient, viewType As Type, filter As NameValueCollection) As List(Of EntityViewBase)
        Dim views As New List(Of EntityViewBase)
        For Each entity In Inventory.Entities.Where(Function(e) viewType.IsInstanceOfType(e))
            If filter Is Nothing OrElse filter.AllKeys.All(Function(key) Matches(PropertyText(entity, key), filter(key))) Then
                Dim serializer As New XmlSerializer(entity.GetType())
                Using buffer As New MemoryStream()
                    serializer.Serialize(buffer, entity)
                    buffer.Position = 0
                    Dim view = CType(serializer.Deserialize(buffer), EntityViewBase)
                    view.Client = client
                    views.Add(view)
                End Using
            End If
        Next
        Return views
    End Function

    Private Shared Function Matches(text As String, pattern As String) As Boolean
        Return text IsNot Nothing AndAlso Regex.IsMatch(text, pattern)
    End Function

    Private Shared Function PropertyText(target As Object, propertyPath As String) As String
        For Each name In propertyPath.Split("."c)
            Dim member = If(target Is Nothing, Nothing, target.GetType().GetProperty(name, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase))
            If member Is Nothing Then Return Nothing
            target = member.GetValue(target)
        Next
        If TypeOf target Is ManagedObjectReference Then Return CType(target, ManagedObjectReference).Value
        Return If(target Is Nothing, Nothing, target.ToString())
    End Function

    Private Function FindEntity(Of T As EntityViewBase)(reference As ManagedObjectReference) As T
        Dim found = Inventory.Entities.OfType(Of T).FirstOrDefault(Function(e) reference IsNot Nothing AndAlso e.MoRef.Value = reference.Value)
        If found Is Nothing Then Throw New VimException("The object " & If(reference Is Nothing, "", reference.Value) & " has already been deleted or has not been completely created.")
        Return found
    End Function
#End Region

#Region "Power, snapshots, tools, events"
    Friend Sub RunVmAction(client As VimClient, vmRef As ManagedObjectReference, action As String)
        Dim vm = FindEntity(Of VirtualMachine)(vmRef)
        Dim state = vm.Runtime.PowerState
        Dim isOn = state = VirtualMachinePowerState.poweredOn
        Dim tools = vm.Guest.ToolsStatus.GetValueOrDefault()
        Dim toolsRunning = isOn AndAlso (tools = VirtualMachineToolsStatus.toolsOk OrElse tools = VirtualMachineToolsStatus.toolsOld)
        Dim allowed As Boolean
        Dim newState = state
        Dim guestState = vm.Guest.GuestState
        Select Case action
            ' Every action takes effect before this returns; in vSphere, ShutdownGuest,
            ' StandbyGuest and RebootGuest only ask the guest and return before it changes state.
            Case "PowerOnVM"
                allowed = Not isOn
                newState = VirtualMachinePowerState.poweredOn
                guestState = "running"
            Case "PowerOffVM"
                allowed = state <> VirtualMachinePowerState.poweredOff
                newState = VirtualMachinePowerState.poweredOff
                guestState = "notRunning"
            Case "SuspendVM"
                allowed = isOn
                newState = VirtualMachinePowerState.suspended
                guestState = "notRunning"
            Case "ShutdownGuest"
                allowed = toolsRunning
                newState = VirtualMachinePowerState.poweredOff
                guestState = "notRunning"
            Case "StandbyGuest"
                allowed = toolsRunning
                newState = VirtualMachinePowerState.suspended
                guestState = "standby"
            Case "RebootGuest"
                allowed = toolsRunning
            Case "UpgradeTools"
                allowed = isOn AndAlso tools <> VirtualMachineToolsStatus.toolsNotInstalled
        End Select
        If Not allowed Then
            Throw New VimException("The operation " & action & " is not allowed in the current state of " & vm.Name & " (" & state.ToString() & ", " & tools.ToString() & ").")
        End If
        vm.Runtime.PowerState = newState
        vm.Guest.GuestState = guestState
        ' Tools status becomes toolsOk at once, with no install time in the guest.
        If action = "UpgradeTools" Then vm.Guest.ToolsStatus = VirtualMachineToolsStatus.toolsOk
        Record(client.UserName, action & " on " & vm.Name)
    End Sub

    ''' <summary>Adds a snapshot under the current one, or as a root, with its layout entries.</summary>
    Friend Function CreateSnapshot(client As VimClient, vmRef As ManagedObjectReference, name As String, description As String) As ManagedObjectReference
        Dim vm = FindEntity(Of VirtualMachine)(vmRef)
        NextId += 1
        Dim snapshotRef As New ManagedObjectReference("VirtualMachineSnapshot", "snapshot-" & NextId)
        Dim tree As New VirtualMachineSnapshotTree With {.Snapshot = snapshotRef, .Vm = vmRef, .Name = name, .Description = description,
            .Id = NextId, .CreateTime = DateTime.Now, .State = vm.Runtime.PowerState}
        If vm.Snapshot Is Nothing Then vm.Snapshot = New VirtualMachineSnapshotInfo
        Dim parent = FindSnapshot(vm.Snapshot.RootSnapshotList, vm.Snapshot.CurrentSnapshot)
        If parent Is Nothing Then vm.Snapshot.RootSnapshotList.Add(tree) Else parent.ChildSnapshotList.Add(tree)
        vm.Snapshot.CurrentSnapshot = snapshotRef

        ' The snapshot gets one .vmsn layout entry and, for each virtual disk, a one-unit chain
        ' with no files, while vSphere lists the new delta disk files.
        Dim fileName = "[" & vm.Summary.Config.VmPathName.Split("]"c)(0).TrimStart("["c) & "] " & vm.Name & "/" & vm.Name & "-Snapshot" & NextId & ".vmsn"
        vm.LayoutEx.File.Add(New VirtualMachineFileLayoutExFileInfo With {.Name = fileName, .Type = "snapshotData"})
        vm.Layout.Snapshot.Add(New VirtualMachineFileLayoutSnapshotLayout With {.Key = snapshotRef})
        Dim disks = vm.Config.Hardware.Device.OfType(Of VirtualDisk).Select(Function(d) New VirtualMachineFileLayoutExDiskLayout With {
            .Chain = New List(Of VirtualMachineFileLayoutExDiskUnit) From {New VirtualMachineFileLayoutExDiskUnit}})
        vm.LayoutEx.Snapshot.Add(New VirtualMachineFileLayoutExSnapshotLayout With {.Key = snapshotRef, .Disk = disks.ToList()})
        Record(client.UserName, "CreateSnapshot " & name & " on " & vm.Name)
        Return snapshotRef
    End Function

    Private Shared Function FindSnapshot(trees As List(Of VirtualMachineSnapshotTree), reference As ManagedObjectReference) As VirtualMachineSnapshotTree
        If reference Is Nothing Then Return Nothing
        For Each tree In trees
            Dim found = If(tree.Snapshot.Value = reference.Value, tree, FindSnapshot(tree.ChildSnapshotList, reference))
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    Private Sub Record(userName As String, message As String)
        Inventory.Events.Add(New [Event] With {.CreatedTime = DateTime.Now, .UserName = userName, .FullFormattedMessage = message})
    End Sub

    Friend Function CreateCollector() As ManagedObjectReference
        NextId += 1
        Dim collector As New ManagedObjectReference("EventHistoryCollector", "collector-" & NextId)
        ' New collectors start with a page size of 10.
        Collectors(collector.Value) = 10
        Return collector
    End Function

    Friend Function LatestPage(collector As ManagedObjectReference) As [Event]()
        If Not Collectors.ContainsKey(collector.Value) Then Throw New VimException("The collector " & collector.Value & " does not exist.")
        Return Inventory.Events.Skip(Math.Max(0, Inventory.Events.Count - Collectors(collector.Value))).ToArray()
    End Function
#End Region

#Region "Guests"
    ''' <summary>The VM's guest, once the VM is powered on and auth ("DOMAIN\user" or "user") fits its account.</summary>
    Friend Function Guest(vmRef As ManagedObjectReference, auth As NamePasswordAuthentication) As StandInGuest
        Dim vm = FindEntity(Of VirtualMachine)(vmRef)
        ' Only the power state is checked here; vSphere also needs VMware Tools running in the
        ' guest.
        If vm.Runtime.PowerState <> VirtualMachinePowerState.poweredOn Then Throw New VimException("The virtual machine " & vm.Name & " is not powered on.")
        Dim account = Inventory.Guests.FirstOrDefault(Function(g) g.Vm = vmRef.Value)
        If account Is Nothing OrElse auth Is Nothing OrElse auth.Password <> account.Password OrElse
            Not {account.User, account.Domain & "\" & account.User}.Contains(auth.Username, StringComparer.OrdinalIgnoreCase) Then
            Throw New VimException("Failed to authenticate with the guest operating system using the supplied credentials.")
        End If
        Return account
    End Function

    ''' <summary>Where a guest path lies in this start's folder; a drive letter is a folder, '\' and '/' both separate.</summary>
    Private Function LocalPath(vm As String, guestPath As String) As String
        Dim parts = guestPath.Split({"\"c, "/"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(part) part.TrimEnd(":"c))
        Return Path.Combine({GuestRoot, vm}.Concat(parts).ToArray())
    End Function

    Private Function GuestPath(vmRef As ManagedObjectReference, auth As NamePasswordAuthentication, guestFilePath As String) As String
        Guest(vmRef, auth)
        Return LocalPath(vmRef.Value, guestFilePath)
    End Function

    Friend Function StartProgram(vmRef As ManagedObjectReference, auth As NamePasswordAuthentication, spec As GuestProgramSpec) As Long
        Dim processes = Guest(vmRef, auth).Processes
        ' Pids are invented: four above the largest pid in the table, so 1004 for an empty one;
        ' the program never runs or exits.
        Dim pid = processes.Select(Function(p) p.Pid).DefaultIfEmpty(1000).Max() + 4
        processes.Add(New GuestProcessInfo With {.Pid = pid, .Name = spec.ProgramPath.Split("\"c, "/"c).Last(),
            .CmdLine = (spec.ProgramPath & " " & spec.Arguments).Trim(), .Owner = auth.Username, .StartTime = DateTime.Now})
        Return pid
    End Function

    Friend Function ListFiles(vmRef As ManagedObjectReference, auth As NamePasswordAuthentication, filePath As String, index As Integer?, maxResults As Integer?) As GuestListFileInfo
        Dim local = GuestPath(vmRef, auth, filePath)
        Dim entries As IEnumerable(Of FileSystemInfo)
        If Directory.Exists(local) Then
            entries = New DirectoryInfo(local).GetFileSystemInfos().OrderBy(Function(e) e.Name)
        ElseIf File.Exists(local) Then
            entries = {New FileInfo(local)}
        Else
            Throw New VimException("File " & filePath & " was not found.")
        End If
        Return New GuestListFileInfo With {.Files = entries.Skip(index.GetValueOrDefault()).Take(If(maxResults, Integer.MaxValue)).Select(
            Function(e) New GuestFileInfo With {.Path = e.Name, .ModificationTime = e.LastWriteTime,
                .Type = If(TypeOf e Is FileInfo, GuestFileType.file, GuestFileType.directory).ToString(),
                .Size = If(TypeOf e Is FileInfo, CType(e, FileInfo).Length, 0)}).ToArray()}
    End Function

    Friend Sub MakeDirectory(vmRef As ManagedObjectReference, auth As NamePasswordAuthentication, directoryPath As String, createParents As Boolean)
        Dim local = GuestPath(vmRef, auth, directoryPath)
        If Directory.Exists(local) OrElse File.Exists(local) Then Throw New VimException("The file " & directoryPath & " already exists.")
        If Not createParents AndAlso Not Directory.Exists(Path.GetDirectoryName(local)) Then Throw New VimException("The parent folder of " & directoryPath & " was not found.")
        Directory.CreateDirectory(local)
    End Sub

    Friend Sub DeleteDirectory(vmRef As ManagedObjectReference, auth As NamePasswordAuthentication, directoryPath As String, recursive As Boolean)
        Dim local = GuestPath(vmRef, auth, directoryPath)
        If Not Directory.Exists(local) Then Throw New VimException("File " & directoryPath & " was not found.")
        If Not recursive AndAlso Directory.EnumerateFileSystemEntries(local).Any() Then Throw New VimException("The directory " & directoryPath & " is not empty.")
        Directory.Delete(local, recursive)
    End Sub

    Friend Sub DeleteFile(vmRef As ManagedObjectReference, auth As NamePasswordAuthentication, filePath As String)
        Dim local = GuestPath(vmRef, auth, filePath)
        If Not File.Exists(local) Then Throw New VimException("File " & filePath & " was not found.")
        File.Delete(local)
    End Sub

    Friend Function TransferToGuest(vmRef As ManagedObjectReference, auth As NamePasswordAuthentication, guestFilePath As String, overwrite As Boolean) As String
        Dim local = GuestPath(vmRef, auth, guestFilePath)
        If Not Directory.Exists(Path.GetDirectoryName(local)) Then Throw New VimException("The folder of " & guestFilePath & " was not found.")
        If File.Exists(local) AndAlso Not overwrite Then Throw New VimException("The file " & guestFilePath & " already exists.")
        Return TransferUrl(local, overwrite)
    End Function

    Friend Function TransferFromGuest(vmRef As ManagedObjectReference, auth As NamePasswordAuthentication, guestFilePath As String) As FileTransferInformation
        Dim local = GuestPath(vmRef, auth, guestFilePath)
        If Not File.Exists(local) Then Throw New VimException("File " & guestFilePath & " was not found.")
        Return New FileTransferInformation With {.Url = TransferUrl(local, False)}
    End Function

    ''' <summary>A URL of this stand-in's HttpListener for that guest file; a PUT writes it, a GET reads it.</summary>
    Private Function TransferUrl(localFile As String, overwrite As Boolean) As String
        SyncLock Transfers
            If Listener Is Nothing Then
                Dim probe As New TcpListener(IPAddress.Loopback, 0)
                probe.Start()
                ' Uploads and downloads use plain HTTP on a free loopback port, found by briefly
                ' opening a TcpListener on port 0; vSphere's transfer URLs point at the ESXi host
                ' over HTTPS.
                TransferPrefix = "http://127.0.0.1:" & CType(probe.LocalEndpoint, IPEndPoint).Port & "/"
                probe.Stop()
                Listener = New HttpListener()
                Listener.Prefixes.Add(TransferPrefix)
                Listener.Start()
                Listener.BeginGetContext(AddressOf Serve, Nothing)
            End If
        End SyncLock
        Dim id = Guid.NewGuid().ToString("N")
        Transfers(id) = New KeyValuePair(Of String, Boolean)(localFile, overwrite)
        Return TransferPrefix & "guestFile?id=" & id
    End Function

    Private Sub Serve(result As IAsyncResult)
        Dim context As HttpListenerContext
        Try
            context = Listener.EndGetContext(result)
            Listener.BeginGetContext(AddressOf Serve, Nothing)
        Catch ex As Exception
            Return
        End Try
        Dim transfer As KeyValuePair(Of String, Boolean) = Nothing
        Try
            If Not Transfers.TryGetValue(If(context.Request.QueryString("id"), ""), transfer) Then
                context.Response.StatusCode = 404
            ElseIf context.Request.HttpMethod = "PUT" Then
                Using target = File.Open(transfer.Key, If(transfer.Value, FileMode.Create, FileMode.CreateNew))
                    context.Request.InputStream.CopyTo(target)
                End Using
            Else
                Dim data = File.ReadAllBytes(transfer.Key)
                context.Response.ContentLength64 = data.Length
                context.Response.OutputStream.Write(data, 0, data.Length)
            End If
        Catch ex As Exception
            context.Response.StatusCode = 500
        End Try
        context.Response.Close()
    End Sub
#End Region

#Region "Performance and storage"
    ''' <summary>One PerfEntityMetric per spec, holding the newest MaxSample values of each asked series.</summary>
    Friend Function QueryPerf(specs As PerfQuerySpec()) As PerfEntityMetricBase()
        Return specs.Select(Function(spec) New PerfEntityMetric With {.Value = spec.MetricId.Select(
            Function(id) As PerfMetricSeries
                Dim values = Inventory.PerfSeries.Where(Function(s) s.Entity = spec.Entity.Value AndAlso s.CounterId = id.CounterId AndAlso s.Instance = id.Instance).SelectMany(Function(s) s.Values).ToList()
                ' StartTime, EndTime, IntervalId and Format are ignored, and only MaxSample trims,
                ' keeping the newest values: 8 values with MaxSample 3 skip 5 and give the last 3.
                ' Series with the same entity, counter and instance are joined end to end.
                Return New PerfMetricIntSeries With {.Value = values.Skip(Math.Max(0, values.Count - If(spec.MaxSample, values.Count))).ToArray()}
            End Function).ToArray()}).ToArray()
    End Function

    ''' <summary>The datastore's files in that folder ("[name] folder") of the kinds asked and matching a MatchPattern.</summary>
    Friend Function SearchDatastore(browser As ManagedObjectReference, datastorePath As String, spec As HostDatastoreBrowserSearchSpec) As HostDatastoreBrowserSearchResults
        Dim store = Inventory.Entities.OfType(Of Datastore).FirstOrDefault(Function(d) d.Browser.Value = browser.Value)
        If store Is Nothing Then Throw New VimException("The datastore browser " & browser.Value & " was not found.")
        Dim folder = datastorePath.Substring(datastorePath.IndexOf("]"c) + 1).Trim().Trim("/"c)
        Dim kinds = If(spec.Query, {New FileQuery}).Select(Function(q) If(TypeOf q Is VmDiskFileQuery, ".vmdk", If(TypeOf q Is VmSnapshotFileQuery, ".vmsn", "")))
        Dim patterns = If(spec.MatchPattern, {"*"}).Select(Function(p) "^" & Regex.Escape(p).Replace("\*", ".*").Replace("\?", ".") & "$")
        Dim options = If(spec.SearchCaseInsensitive.GetValueOrDefault(), RegexOptions.IgnoreCase, RegexOptions.None)
        ' Details and SortFoldersFirst are ignored, so FileSize is always set, while vSphere fills
        ' it only when Details asks for it.
        Dim found = Inventory.DatastoreFiles.Where(Function(f) f.Datastore = store.MoRef.Value AndAlso
            f.Path.Substring(0, Math.Max(0, f.Path.LastIndexOf("/"c))) = folder).Select(
            Function(f) New DatastoreFileInfo With {.Path = f.Path.Substring(f.Path.LastIndexOf("/"c) + 1), .FileSize = f.Size}).Where(
            Function(f) kinds.Any(Function(k) f.Path.EndsWith(k, StringComparison.OrdinalIgnoreCase)) AndAlso patterns.Any(Function(p) Regex.IsMatch(f.Path, p, options))).ToArray()
        Return New HostDatastoreBrowserSearchResults With {.File = If(found.Length > 0, found, Nothing)}
    End Function
#End Region

End Class
