' Stand-in for VMware's VMware.Vim library and the vCenter server, written from this project's calls:
' the service managers (guest operations, events, performance, host networking, datastore browsing) and
' their data types. Each call is answered by the StandInVCenter behind the client.
#Region "Guest operations"
Public Class NamePasswordAuthentication
    Public Property Username As String
    Public Property Password As String
End Class

Public Class GuestOperationsManager
    Inherits ViewBase
    Public Property ProcessManager As ManagedObjectReference
    Public Property FileManager As ManagedObjectReference

    Public Sub New(client As VimClient, moRef As ManagedObjectReference)
        MyBase.New(client, moRef)
    End Sub

    Public Overrides Sub UpdateViewData()
        MyBase.UpdateViewData()
        ' These references are fixed values here, whereas the real manager reads them from the
        ' server.
        ProcessManager = New ManagedObjectReference("GuestProcessManager", "guestOperationsProcessManager")
        FileManager = New ManagedObjectReference("GuestFileManager", "guestOperationsFileManager")
    End Sub
End Class

Public Class GuestProgramSpec
    Public Property ProgramPath As String
    Public Property Arguments As String
    Public Property WorkingDirectory As String
End Class

Public Class GuestProcessInfo
    Public Property Name As String
    Public Property Pid As Long
    Public Property Owner As String
    Public Property CmdLine As String
    Public Property StartTime As DateTime
    Public Property EndTime As DateTime?
    Public Property ExitCode As Integer?
End Class

Public Class GuestProcessManager
    Inherits ViewBase

    Public Sub New(client As VimClient, moRef As ManagedObjectReference)
        MyBase.New(client, moRef)
    End Sub

    Public Function StartProgramInGuest(vm As ManagedObjectReference, auth As NamePasswordAuthentication, spec As GuestProgramSpec) As Long
        Return Client.Session().StartProgram(vm, auth, spec)
    End Function

    Public Function ListProcessesInGuest(vm As ManagedObjectReference, auth As NamePasswordAuthentication, pids As Long()) As GuestProcessInfo()
        Return Client.Session().Guest(vm, auth).Processes.Where(Function(p) pids Is Nothing OrElse pids.Contains(p.Pid)).ToArray()
    End Function

    Public Sub TerminateProcessInGuest(vm As ManagedObjectReference, auth As NamePasswordAuthentication, pid As Long)
        ' The process is dropped from the table at once, whereas vSphere keeps an ended process
        ' listed for a while with its end time and exit code.
        If Client.Session().Guest(vm, auth).Processes.RemoveAll(Function(p) p.Pid = pid) = 0 Then
            Throw New VimException("The process " & pid & " was not found in the guest.")
        End If
    End Sub
End Class

Public Enum GuestFileType
    file
    directory
End Enum

Public Class GuestFileInfo
    Public Property Path As String
    Public Property Type As String
    Public Property Size As Long
    Public Property ModificationTime As DateTime?
End Class

Public Class GuestListFileInfo
    Public Property Files As GuestFileInfo()
End Class

Public Class GuestFileAttributes
    Public Property ModificationTime As DateTime?
    Public Property AccessTime As DateTime?
End Class

Public Class FileTransferInformation
    Public Property Url As String
End Class

Public Class GuestFileManager
    Inherits ViewBase

    Public Sub New(client As VimClient, moRef As ManagedObjectReference)
        MyBase.New(client, moRef)
    End Sub

    Public Function ListFilesInGuest(vm As ManagedObjectReference, auth As NamePasswordAuthentication, filePath As String, index As Integer?, maxResults As Integer?, matchPattern As String) As GuestListFileInfo
        ' matchPattern is ignored, so every entry is listed; vSphere filters the listing by it.
        Return Client.Session().ListFiles(vm, auth, filePath, index, maxResults)
    End Function

    Public Sub MakeDirectoryInGuest(vm As ManagedObjectReference, auth As NamePasswordAuthentication, directoryPath As String, createParentDirectories As Boolean)
        Client.Session().MakeDirectory(vm, auth, directoryPath, createParentDirectories)
    End Sub

    Public Sub DeleteDirectoryInGuest(vm As ManagedObjectReference, auth As NamePasswordAuthentication, directoryPath As String, recursive As Boolean)
        Client.Session().DeleteDirectory(vm, auth, directoryPath, recursive)
    End Sub

    Public Sub DeleteFileInGuest(vm As ManagedObjectReference, auth As NamePasswordAuthentication, filePath As String)
        Client.Session().DeleteFile(vm, auth, filePath)
    End Sub

    Public Function InitiateFileTransferToGuest(vm As ManagedObjectReference, auth As NamePasswordAuthentication, guestFilePath As String, fileAttributes As GuestFileAttributes, fileSize As Long, overwrite As Boolean) As String
        ' fileAttributes and fileSize are ignored here; vSphere applies the attributes to the
        ' uploaded file.
        Return Client.Session().TransferToGuest(vm, auth, guestFilePath, overwrite)
    End Function

    Public Function InitiateFileTransferFromGuest(vm As ManagedObjectReference, auth As NamePasswordAuthentication, guestFilePath As String) As FileTransferInformation
        Return Client.Session().TransferFromGuest(vm, auth, guestFilePath)
    End Function
End Class
#End Region

#Region "Events"
Public Class [Event]
    Public Property CreatedTime As DateTime
    Public Property UserName As String
    Public Property FullFormattedMessage As String
End Class

Public Enum EventFilterSpecRecursionOption
    all
End Enum

Public Class EventFilterSpecByEntity
    Public Property Entity As ManagedObjectReference
    Public Property Recursion As EventFilterSpecRecursionOption
End Class

Public Class EventFilterSpec
    Public Property Entity As EventFilterSpecByEntity
End Class

Public Class EventManager
    Inherits ViewBase
    Public Property Description As Description

    Public Sub New(client As VimClient, moRef As ManagedObjectReference)
        MyBase.New(client, moRef)
    End Sub

    Public Function CreateCollectorForEvents(filter As EventFilterSpec) As ManagedObjectReference
        ' The filter is ignored, so pages hold events of every entity, unlike vSphere's collector.
        Return Client.Session().CreateCollector()
    End Function
End Class

Public Class EventHistoryCollector
    Inherits ViewBase

    Public Sub New(client As VimClient, moRef As ManagedObjectReference)
        MyBase.New(client, moRef)
    End Sub

    Public Sub SetCollectorPageSize(maxCount As Integer)
        Client.Session().Collectors(MoRef.Value) = maxCount
    End Sub

    Public Sub DestroyCollector()
        Client.Session().Collectors.Remove(MoRef.Value)
    End Sub

    ''' <summary>The newest events, at most the page size, read from the server on each access.</summary>
    Public ReadOnly Property LatestPage As [Event]()
        Get
            Return Client.Session().LatestPage(MoRef)
        End Get
    End Property
End Class
#End Region

#Region "Performance"
Public Enum PerfSummaryType
    average
End Enum

Public Class PerfCounterInfo
    Public Property Key As Integer
    Public Property GroupInfo As ElementDescription
    Public Property NameInfo As ElementDescription
    Public Property UnitInfo As ElementDescription
    Public Property RollupType As PerfSummaryType
End Class

Public Class PerfMetricId
    Public Property CounterId As Integer
    Public Property Instance As String
End Class

Public Class PerfProviderSummary
End Class

Public Class PerfQuerySpec
    Public Property Entity As ManagedObjectReference
    Public Property StartTime As DateTime?
    Public Property EndTime As DateTime?
    Public Property MaxSample As Integer?
    Public Property MetricId As PerfMetricId()
    Public Property IntervalId As Integer?
    Public Property Format As String
End Class

Public Class PerfEntityMetricBase
End Class

Public Class PerfEntityMetric
    Inherits PerfEntityMetricBase
    Public Property Value As PerfMetricSeries()
End Class

Public Class PerfMetricSeries
End Class

Public Class PerfMetricIntSeries
    Inherits PerfMetricSeries
    Public Property Value As Long()
End Class

Public Class PerformanceManager
    Inherits ViewBase

    Public Sub New(client As VimClient, moRef As ManagedObjectReference)
        MyBase.New(client, moRef)
    End Sub

    Public Function QueryPerfProviderSummary(entity As ManagedObjectReference) As PerfProviderSummary
        Client.Session()
        ' The summary comes back with nothing set, unlike vSphere's, which gives the entity's
        ' refresh rate and supported intervals.
        Return New PerfProviderSummary
    End Function

    Public Function QueryAvailablePerfMetric(entity As ManagedObjectReference, beginTime As DateTime?, endTime As DateTime?, intervalId As Integer?) As PerfMetricId()
        ' beginTime, endTime and intervalId are ignored here.
        Return Client.Session().Inventory.PerfSeries.Where(Function(s) s.Entity = entity.Value).Select(Function(s) New PerfMetricId With {.CounterId = s.CounterId, .Instance = s.Instance}).ToArray()
    End Function

    Public Function QueryPerfCounter(counterId As Integer()) As PerfCounterInfo()
        Dim counters = Client.Session().Inventory.PerfCounters
        Return counterId.Select(Function(id) counters.FirstOrDefault(Function(c) c.Key = id)).ToArray()
    End Function

    Public Function QueryPerf(querySpec As PerfQuerySpec()) As PerfEntityMetricBase()
        Return Client.Session().QueryPerf(querySpec)
    End Function
End Class
#End Region

#Region "Host networking and datastore browsing"
Public Class PhysicalNicHintInfo
    Public Property Device As String
End Class

Public Class HostNetworkSystem
    Inherits ViewBase

    Public Sub New(client As VimClient, moRef As ManagedObjectReference)
        MyBase.New(client, moRef)
    End Sub

    Public Function QueryNetworkHint(device As String()) As PhysicalNicHintInfo()
        Dim host = Client.Session().Inventory.Entities.OfType(Of HostSystem).First(Function(h) h.ConfigManager.NetworkSystem.Value = MoRef.Value)
        Return host.Config.Network.Pnic.Where(Function(p) device Is Nothing OrElse device.Contains(p.Device)).Select(Function(p) New PhysicalNicHintInfo With {.Device = p.Device}).ToArray()
    End Function
End Class

Public Class FileQueryFlags
    Public Property FileType As Boolean
    Public Property FileSize As Boolean
    Public Property Modification As Boolean
End Class

Public Class FileQuery
End Class

Public Class VmDiskFileQuery
    Inherits FileQuery
End Class

Public Class VmSnapshotFileQuery
    Inherits FileQuery
End Class

Public Class HostDatastoreBrowserSearchSpec
    Public Property Query As FileQuery()
    Public Property Details As FileQueryFlags
    Public Property SearchCaseInsensitive As Boolean?
    Public Property SortFoldersFirst As Boolean?
    Public Property MatchPattern As String()
End Class

Public Class DatastoreFileInfo
    Public Property Path As String
    Public Property FileSize As Long?
End Class

Public Class HostDatastoreBrowserSearchResults
    ''' <summary>Nothing when no file matched.</summary>
    Public Property File As DatastoreFileInfo()
End Class

Public Class HostDatastoreBrowser
    Inherits ViewBase

    Public Sub New(client As VimClient, moRef As ManagedObjectReference)
        MyBase.New(client, moRef)
    End Sub

    Public Function SearchDatastore(datastorePath As String, searchSpec As HostDatastoreBrowserSearchSpec) As HostDatastoreBrowserSearchResults
        Return Client.Session().SearchDatastore(MoRef, datastorePath, searchSpec)
    End Function
End Class
#End Region
