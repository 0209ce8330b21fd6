' Adds vSphere operations to the agent: upgrading guest tools on a VM found by instance UUID, and
' querying inventory entities (folders, snapshots, clusters, datacenters) through
' vmClient.FindEntityViews. Cluster and datacenter results are copied into the agent's own
' vmCluster and vmDatacenter objects. Exceptions are swallowed, except in the tools upgrade, which
' reports them through the ErrorMessage event. Each query clears its view list in a Finally block.
Imports System.Collections.Specialized
Imports FGGeneral
Imports VMware.Vim

Partial Public Class VMwareAgent

    ''' <summary>
    ''' Signature for the ErrorMessage event, which the tools upgrade raises with an exception's
    ''' message text.
    ''' </summary>
    Public Delegate Sub ErrorMessageEventHandler(Message As String)

    Public Class CounterMap
        Public CounterMapID As Integer
        Public FullCounter As String
        Public CounterID As Integer
        Public Instance As String
    End Class

    ''' <summary>
    ''' Returns True once UpgradeTools returns without throwing. It returns False if no VM matches
    ''' the UUID or any step throws, and a thrown message is also raised through ErrorMessage.
    ''' </summary>
    Public Function UpdatevVMwareToolsByvmguestUUID(UUID As String) As Boolean

        Dim Result As Boolean
        Dim vm As VirtualMachine
        Try

            vm = getVMByInstanceUUID(UUID)
            If Not IsNothing(vm) Then
                ' These are installer switches for the guest: /S runs setup silently, and /v hands
                ' "/qn REBOOT=R" to the MSI for a quiet install without an automatic reboot.
                Dim options As String = "/S /v""/qn REBOOT=R"""
                vm.UpgradeTools(options)
                Result = True
                ' The VM view holds property values from when it was fetched, so it is fetched
                ' again to read the guest tools state after the upgrade.
                vm = getVMByInstanceUUID(UUID)

                If vm.Guest.ToolsStatus = "2" Then
                End If
            End If

        Catch ex As Exception
            RaiseEvent ErrorMessage(ex.Message)
        Finally
            vm = Nothing
        End Try
        Return Result
    End Function

    Public Function getAllFolders()
        Dim namevaluecollection As New NameValueCollection
        Dim vmMoRefs As New List(Of EntityViewBase)
        Try
            ' With no filter, every Folder in the inventory is returned.
            vmMoRefs = vmClient.FindEntityViews(GetType(Folder), Nothing, Nothing, Nothing)
        Catch ex As Exception
        End Try
    End Function

    Public Function getFolderByFolderID(FolderID As String)
        Dim namevaluecollection As New NameValueCollection
        Dim vmMoRefs As New List(Of EntityViewBase)
        Try
            ' Filters on the managed object reference value, so at most the folder with that ID
            ' matches.
            namevaluecollection.Add("MoRef.Value", FolderID)
            vmMoRefs = vmClient.FindEntityViews(GetType(Folder), Nothing, namevaluecollection, Nothing)
        Catch ex As Exception
        End Try
    End Function

    Public Function getAllVirtualMachineSnapshots()
        Dim namevaluecollection As New NameValueCollection
        Dim vmMoRefs As New List(Of EntityViewBase)
        Try

            vmMoRefs = vmClient.FindEntityViews(GetType(VirtualMachineSnapshot), Nothing, Nothing, Nothing)
        Catch ex As Exception
        End Try
    End Function

    Public Function getAllClusterComputeRessources() As List(Of vmCluster)
        Dim Rvalue As List(Of vmCluster)
        Dim vmMoRefs As New List(Of EntityViewBase)
        Dim vmclusters As New List(Of vmCluster)
        Try
            vmMoRefs = vmClient.FindEntityViews(GetType(ClusterComputeResource), Nothing, Nothing, Nothing)
            If Not IsNothing(vmMoRefs) Then
                Dim clusterResource As ClusterComputeResource
                ' The typed loop variable casts each EntityViewBase to ClusterComputeResource,
                ' which holds because the query asked only for that type.
                For Each clusterResource In vmMoRefs
                    Dim vmcluster As New vmCluster
                    vmcluster.vmMoRef = clusterResource.MoRef.ToString()
                    vmcluster.Name = clusterResource.Name
                    vmcluster.TotalCPU = clusterResource.Summary.TotalCpu
                    vmcluster.TotalMemory = clusterResource.Summary.TotalMemory
                    vmcluster.EffectiveCPU = clusterResource.Summary.EffectiveCpu                              'MhZ
                    ' EffectiveMemory arrives in MB and is scaled to bytes, for example 2048 MB
                    ' becomes 2,147,483,648. TotalMemory is copied unchanged.
                    vmcluster.EffectiveMemory = clusterResource.Summary.EffectiveMemory * 1024 * 1024          'MB (in Byte)
                    vmcluster.EffectiveHosts = clusterResource.Summary.NumEffectiveHosts
                    vmclusters.Add(vmcluster)
                Next
            End If

            ' If anything above throws, Rvalue stays Nothing, so callers get Nothing rather than a
            ' partial list.
            Rvalue = vmclusters
        Catch ex As Exception
        Finally
            If Not IsNothing(vmMoRefs) Then
                vmMoRefs.Clear()
            End If
            vmMoRefs = Nothing
        End Try
        Return Rvalue
    End Function

    Public Function getDatacenterByName(Name As String) As vmDatacenter
        Dim Result As vmDatacenter
        Dim vmMoRefs As New List(Of EntityViewBase)
        Dim vmDatacenters As New List(Of vmDatacenter)
        Dim namevaluecollection As New NameValueCollection
        Try
            ' The name filter is treated as a regular expression, so Name is escaped and anchored
            ' for an exact match. For example, "DC.1" becomes "^DC\.1$", which matches neither
            ' "DCx1" nor "DC.10".
            namevaluecollection.Add("name", "^" & Regex.Escape(Name) & "$")
            vmMoRefs = vmClient.FindEntityViews(GetType(Datacenter), Nothing, namevaluecollection, Nothing)
            If Not IsNothing(vmMoRefs) Then
                Dim vmdatacenter As Datacenter
                For Each vmdatacenter In vmMoRefs
                    Dim vmDts As New vmDatacenter
                    vmDts.vmMoref = vmdatacenter.MoRef.ToString
                    vmDts.Name = vmdatacenter.Name
                    vmDts.HostFolder = vmdatacenter.HostFolder.ToString
                    vmDts.VMFolder = vmdatacenter.VmFolder.ToString
                    vmDatacenters.Add(vmDts)
                Next
            End If

            ' Takes the first match. With no match the index throws, and the Catch block turns
            ' that into a Nothing result.
            Result = vmDatacenters(0)
        Catch ex As Exception
            Result = Nothing
        Finally
            If Not IsNothing(vmMoRefs) Then
                vmMoRefs.Clear()
            End If
            vmMoRefs = Nothing
        End Try
        Return Result
    End Function

    Public Function getClusters()
        Dim namevaluecollection As New NameValueCollection
        Dim vmMoRefs As New List(Of EntityViewBase)
        Try

            ' The collection is empty, so no filter applies and every Datacenter is returned.
            vmMoRefs = vmClient.FindEntityViews(GetType(Datacenter), Nothing, namevaluecollection, Nothing)
            If Not IsNothing(vmMoRefs) Then
                Dim vmdatacenter As Datacenter
                For Each vmdatacenter In vmMoRefs
                Next
            End If

        Catch ex As Exception
        Finally
            If Not IsNothing(vmMoRefs) Then
                vmMoRefs.Clear()
            End If
            vmMoRefs = Nothing
        End Try
    End Function


End Class
