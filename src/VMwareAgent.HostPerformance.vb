' Reads host and VM data from a vCenter or ESXi connection held in vmClient and turns it into the
' agent's own result types: CPU load, availability, host descriptions, port groups and raw
' performance samples. Hosts are located by searching HostSystem views on a summary field
' (hardware UUID or the managed object id), and most public methods build on those lookups. The
' performance paths all follow the same sequence against the PerformanceManager: take the server
' time, list available metrics for a window, resolve their counter definitions, pick counters by a
' "group.name.unit.rollup" string, then run QueryPerf. Most failures are swallowed and reported
' through a Nothing result, a 100 loss value or the ErrorMessage event.
Imports VMware.Vim
Imports PelbeVel

Partial Public Class VMwareAgent


#Region "Host Performance and Status related Functions"

    ''' <summary>
    ''' Computes whole-host CPU load as a percentage of total capacity; on success Loss is 0, and
    ''' when the host cannot be found or anything throws, Loss is 100 with avgval left unset.
    ''' </summary>
    Public Function getHostCPUPerf(UUID As String) As CPUData
        Dim vHost As HostSystem
        Dim FinalReturn As New CPUData

        Try
            vHost = getHostByUUID(UUID)
            If Not IsNothing(vHost) Then
                Dim cpuCore As Integer = vHost.Hardware.CpuInfo.NumCpuCores
                Dim cpuPackage As Integer = vHost.Hardware.CpuInfo.NumCpuPackages

                Dim cpuMhz As Long = vHost.Hardware.CpuInfo.Hz
                ' OverallCpuUsage is in MHz; the two multiplications by 1000 bring it to Hz so it
                ' matches CpuInfo.Hz.
                Dim cpuUsage As Long = vHost.Summary.QuickStats.OverallCpuUsage * 1000
                cpuUsage = cpuUsage * 1000

                ' Example: 4800 MHz in use becomes 4,800,000,000 Hz; with 8 cores at 2,400,000,000
                ' Hz the capacity is 19,200,000,000, so 0.25 * 100 = 25. A capacity of zero gives
                ' an infinite or undefined Double, and the conversion to Integer throws into the
                ' catch, giving Loss 100.
                Dim usagePercent As Integer = (cpuUsage / (cpuCore * cpuMhz)) * 100


                FinalReturn.avgval = usagePercent
                FinalReturn.Loss = 0
                Return FinalReturn
            Else
                FinalReturn.Loss = 100
                Return FinalReturn
            End If
        Catch ex As Exception
            FinalReturn.Loss = 100
            Return FinalReturn
        Finally
            ' Return has already taken the value, so clearing the locals here does not change what
            ' the caller receives.
            vHost = Nothing
            FinalReturn = Nothing
        End Try

    End Function


#Region "PerfVM"
    ''' <summary>
    ''' Without a declared type this returns Object: the first integer series of the VM's
    ''' net.usage.kiloBytesPerSecond.average counter, or Nothing after an exception has been raised
    ''' as ErrorMessage.
    ''' </summary>
    Public Function getPerfVM(Moref As String)
        Try

            Dim vm = getVMByMoRef(Moref)
            Dim siMoRef As New ManagedObjectReference
            siMoRef.Type = "ServiceInstance"
            siMoRef.Value = "ServiceInstance"
            Dim vSI As New ServiceInstance(vmClient, siMoRef)
            ' The server's clock, not the local one, anchors every time window, so queries line up
            ' with the sample timestamps vCenter keeps.
            Dim vTime = vSI.CurrentTime()
            Dim perfMgrRef As ManagedObjectReference = vmClient.ServiceContent.PerfManager

            Dim vPerfMgr As New PerformanceManager(vmClient, perfMgrRef)
            vPerfMgr.QueryPerfProviderSummary(vm.MoRef)

            'Displays the metrics available for the entity
            Dim perfMetrics As List(Of PerfMetricId)
            ' Lists metrics that have data at the 20-second interval over the last minute; only
            ' counters found here can be queried below.
            perfMetrics = vPerfMgr.QueryAvailablePerfMetric(vm.MoRef, vTime.AddMinutes(-1), vTime, 20).ToList()
            For Each metric In perfMetrics
                Dim currentMetric = metric
            Next

            ' The ids keep the order and duplicates of perfMetrics, one per metric instance.
            Dim pcIDs = (From pid In perfMetrics Select pid.CounterId).ToList()

            'Displays the performance counter data that corresponds to the metric set selected from the previous steps
            Dim perfCounters As New List(Of PerfCounterInfo)

            perfCounters = vPerfMgr.QueryPerfCounter(pcIDs.ToArray()).ToList()

            Console.WriteLine("")

            For Each pc In perfCounters
                Select Case pc.GroupInfo.Key
                    Case "cpu"

                End Select
            Next

            For Each pc In perfCounters
                Select Case pc.GroupInfo.Key
                    Case "net"
                End Select
            Next

            getCounterFromPerfCounterListByCounterEntity("cpu.usage.percent.average", perfCounters)

            ' Matches all four parts exactly, so only this rollup of the net usage counter
            ' qualifies.
            Dim counters = getCounterFromPerfCounterListByCounterEntity("net.usage.kiloBytesPerSecond.average", perfCounters)
            ' Throws when no net counter matched; the catch reports it. Only the first metric
            ' with that counter id is used, whatever its instance.
            Dim metricID As PerfMetricId = returnMetricIDFromList(perfMetrics, counters(0).Key)

            ' A single spec asks for at most one sample from the last five minutes; format
            ' "normal" makes the result come back as typed series rather than CSV text.
            Dim pqSpec As PerfQuerySpec() = New PerfQuerySpec() {New PerfQuerySpec()}
            pqSpec(0).Entity = vm.MoRef
            pqSpec(0).MetricId = {metricID}
            pqSpec(0).MaxSample = 1
            pqSpec(0).StartTime = vTime.AddMinutes(-5)
            pqSpec(0).EndTime = vTime
            pqSpec(0).IntervalId = 20 'variable in seconds, look at docs
            pqSpec(0).Format = "normal"

            Dim perfEntityMetrics As List(Of PerfEntityMetricBase)
            perfEntityMetrics = vPerfMgr.QueryPerf(pqSpec).ToList()

            ' Reads the first series of the first entity. A non-integer series makes the cast
            ' throw, and the catch reports it.
            Dim values = CType(CType(perfEntityMetrics(0), PerfEntityMetric).Value(0), PerfMetricIntSeries)
            Return values
        Catch ex As Exception
            RaiseEvent ErrorMessage(ex.Message)
        End Try
    End Function
#End Region

#Region "PerfHost"
    ''' <summary>
    ''' Collects the host's samples for every counter whose full name starts with MetricEntity and
    ''' whose instance equals Instance, over the last Minuttes minutes at IntervalID seconds, capped
    ''' at Samples values per counter. There is no Return, so callers receive Nothing; failures are
    ''' passed to ErrorMessage.
    ''' </summary>
    Public Function getPerfHost(Moref As String, MetricEntity As String, Instance As String, Minuttes As Integer, IntervalID As Integer, Samples As Integer, Job As String)
        Try

            Dim vHost As HostSystem
            vHost = getHostByMoRef(Moref)
            Dim siMoRef As New ManagedObjectReference
            siMoRef.Type = "ServiceInstance"
            siMoRef.Value = "ServiceInstance"
            Dim vSI As New ServiceInstance(vmClient, siMoRef)
            Dim vTime = vSI.CurrentTime()
            Dim perfMgrRef As ManagedObjectReference = vmClient.ServiceContent.PerfManager

            Dim vPerfMgr As New PerformanceManager(vmClient, perfMgrRef)

            'Displays the metrics available for the entity
            Dim perfMetrics As List(Of PerfMetricId)
            ' Availability is always checked over the last 30 minutes, regardless of Minuttes.
            perfMetrics = vPerfMgr.QueryAvailablePerfMetric(vHost.MoRef, vTime.AddMinutes(-30), vTime, IntervalID).ToList()

            'Create List with CounterIDs to get Debug Data
            Dim pcIDs = (From pid In perfMetrics Select pid.CounterId).ToList()

            'Displays the performance counter data that corresponds to the metric set selected from the previous steps
            Dim perfCounters As New List(Of PerfCounterInfo)
            perfCounters = vPerfMgr.QueryPerfCounter(pcIDs.ToArray()).ToList()

            Dim CounterMapByIndex As New List(Of CounterMap)
            Dim CounterMapByEntity As New List(Of CounterMap)

            ' Pairs perfMetrics(i) with perfCounters(i) by position, so the counter list must have
            ' the same order and at least the same length; a shorter list makes the index throw
            ' into the catch.
            For i = 0 To perfMetrics.Count - 1
                Dim CounterMapItem As New CounterMap
                CounterMapItem.CounterMapID = i
                CounterMapItem.Instance = perfMetrics(i).Instance
                ' Builds names such as "cpu.usage.percent.average" from group, name, unit and
                ' rollup keys.
                CounterMapItem.FullCounter = perfCounters(i).GroupInfo.Key & "." & perfCounters(i).NameInfo.Key & "." & perfCounters(i).UnitInfo.Key & "." & perfCounters(i).RollupType.ToString()
                CounterMapItem.CounterID = perfMetrics(i).CounterId
                CounterMapByIndex.Add(CounterMapItem)
            Next


            ' ********     GetCounterMapsByEntity
            CounterMapByEntity = getCounterMapsByCounterEntity(MetricEntity, Instance, CounterMapByIndex)

            ' One spec per matched counter, so results come back in the same order as
            ' CounterMapByEntity and can be mapped back by position.
            Dim pqSpec As New List(Of PerfQuerySpec)
            For Each CounterMapItem In CounterMapByEntity
                Dim pm As New PerfMetricId()
                pm.CounterId = CounterMapItem.CounterID
                pm.Instance = CounterMapItem.Instance

                Dim singleQuerySpec As New PerfQuerySpec()
                singleQuerySpec.Entity = vHost.MoRef
                singleQuerySpec.MetricId = {pm}
                singleQuerySpec.MaxSample = Samples
                ' Minuttes is negated to reach back from the server time, e.g. 60 gives a window
                ' of the past hour.
                singleQuerySpec.StartTime = vTime.AddMinutes(-Minuttes)
                singleQuerySpec.EndTime = vTime
                singleQuerySpec.IntervalId = IntervalID 'variable in seconds, look at docs 300 = 5 minutes
                singleQuerySpec.Format = "normal"
                pqSpec.Add(singleQuerySpec)
            Next


            Dim perfEntityMetrics As List(Of PerfEntityMetricBase)
            perfEntityMetrics = vPerfMgr.QueryPerf(pqSpec.ToArray()).ToList()

            For Each tmpData In perfEntityMetrics
                ' Only the first series of each result is read; a non-integer series makes the
                ' cast throw into the catch.
                For i = 0 To (CType(CType(tmpData, PerfEntityMetric).Value(0), PerfMetricIntSeries).Value.Count() - 1)
                    ' IndexOf recovers the position of the result, which equals the position of
                    ' its spec and so of its CounterMap.
                    Dim ActualCounter = CounterMapByEntity(perfEntityMetrics.IndexOf(tmpData))
                Next
            Next

        Catch ex As Exception
            RaiseEvent ErrorMessage(ex.Message)

        End Try
    End Function

    ''' <summary>
    ''' Keeps the maps whose full name begins with CounterEntity and whose instance is exactly
    ''' Instance. A prefix such as "cpu.usage" also matches "cpu.usagemhz.megaHertz.average", since
    ''' StartsWith does not stop at the dot.
    ''' </summary>
    Public Function getCounterMapsByCounterEntity(CounterEntity As String, Instance As String, CounterMapList As List(Of CounterMap)) As List(Of CounterMap)
        Dim ReturnCounterMapList As New List(Of CounterMap)
        Try


            For Each CounterMapItem In CounterMapList
                ' And evaluates both sides; a map with no FullCounter throws, and the catch
                ' returns whatever was collected up to that point.
                If CounterMapItem.FullCounter.StartsWith(CounterEntity) And CounterMapItem.Instance = Instance Then
                    ReturnCounterMapList.Add(CounterMapItem)
                End If
            Next

            Return ReturnCounterMapList

        Catch ex As Exception
            Return ReturnCounterMapList

        End Try

    End Function

    ''' <summary>
    ''' Returns the first map with both the counter id and the instance, or Nothing when none
    ''' matches.
    ''' </summary>
    Public Function getCounterMapByCounterIDAndInstance(CounterID As Integer, Instance As String, CounterMapList As List(Of CounterMap)) As CounterMap
        Try
            For Each CounterMapItem In CounterMapList
                If CounterMapItem.CounterID = CounterID And CounterMapItem.Instance = Instance Then
                    Return CounterMapItem
                End If
            Next
        Catch ex As Exception

        End Try

    End Function

#End Region

    ''' <summary>
    ''' Returns the first metric with the given counter id, whatever its instance; no match or an
    ''' error yields Nothing.
    ''' </summary>
    Public Function returnMetricIDFromList(PerfCounters As List(Of PerfMetricId), CounterID As Integer) As PerfMetricId
        Try
            For Each pmi As PerfMetricId In PerfCounters
                If pmi.CounterId = CounterID Then
                    Return pmi
                End If
            Next
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Splits the entity on dots and requires all four parts to match exactly. An entity with fewer
    ''' than four parts, or a counter missing one of the infos, throws, and the function then
    ''' returns Nothing rather than an empty list.
    ''' </summary>
    Public Function getCounterFromPerfCounterListByCounterEntity(CounterEntity As String, PerfCounterList As List(Of PerfCounterInfo)) As List(Of PerfCounterInfo)
        Try
            Dim ReturnPerfCounter As New List(Of PerfCounterInfo)
            Dim cEntityParts As String() = Split(CounterEntity, ".")
            For Each PerfCounterItem As PerfCounterInfo In PerfCounterList
                ' RollupType.ToString gives the enum member name, such as "average", which is why
                ' the last part must be written that way.
                If PerfCounterItem.GroupInfo.Key = cEntityParts(0) And PerfCounterItem.NameInfo.Key = cEntityParts(1) And PerfCounterItem.UnitInfo.Key = cEntityParts(2) And PerfCounterItem.RollupType.ToString = cEntityParts(3) Then
                    ReturnPerfCounter.Add(PerfCounterItem)
                End If
            Next
            Return ReturnPerfCounter
        Catch ex As Exception

        End Try
    End Function


    ''' <summary>
    ''' Finds a host by its managed object id, e.g. "host-12".
    ''' </summary>
    Private Function getHostByMoRef(HostID As String) As HostSystem
        Dim HostCollection As New List(Of EntityViewBase)
        Dim searchFilter As New Specialized.NameValueCollection
        Try
            ' The search value is a regular expression; escaping and anchoring make it an exact
            ' match, so "host-1" does not also select "host-12".
            searchFilter.Add("Summary.Host", "^" & Regex.Escape(HostID) & "$")
            HostCollection = vmClient.FindEntityViews(GetType(HostSystem), Nothing, searchFilter, Nothing)
            If Not IsNothing(HostCollection) Then
                ' An empty result makes the index throw; like a Nothing result, it ends in
                ' Nothing.
                Return HostCollection(0)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            HostCollection = Nothing
            searchFilter = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Finds a host by hardware UUID and returns the first match, or Nothing when none is found or
    ''' the search fails.
    ''' </summary>
    Private Function getHostByUUID(UUID As String) As HostSystem
        Dim HostCollection As New List(Of EntityViewBase)
        Dim searchFilter As New Specialized.NameValueCollection
        Try
            ' The UUID goes in unescaped and unanchored, so it is read as a pattern and can match
            ' part of a longer UUID.
            searchFilter.Add("Summary.Hardware.Uuid", UUID)
            HostCollection = vmClient.FindEntityViews(GetType(HostSystem), Nothing, searchFilter, Nothing)
            If Not IsNothing(HostCollection) Then
                Return HostCollection(0)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            HostCollection = Nothing
            searchFilter = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks the host up by UUID and converts it to the agent's vmHost; any failure gives Nothing.
    ''' </summary>
    Public Function getVMHostByUUID(HostUUID As String) As vmHost

        Try
            Dim FoundHost As HostSystem
            FoundHost = getHostByUUID(HostUUID)
            If Not IsNothing(FoundHost) Then
                Return HostSystemToVMHost(FoundHost)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same as getVMHostByUUID, but looks the host up by managed object id through the anchored
    ''' search.
    ''' </summary>
    Public Function getVMHostByMoRef(HostMoRef As String) As vmHost

        Try
            Dim FoundHost As HostSystem
            FoundHost = getHostByMoRef(HostMoRef)
            If Not IsNothing(FoundHost) Then
                Return HostSystemToVMHost(FoundHost)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' HostID has no effect: the search has no filter, so the result is whichever host the server
    ''' lists first.
    ''' </summary>
    Private Function getHostDirect(HostID As String) As HostSystem
        Dim HostCollection As New List(Of EntityViewBase)

        Try
            HostCollection = vmClient.FindEntityViews(GetType(HostSystem), Nothing, Nothing, Nothing)
            If Not IsNothing(HostCollection) Then
                Return HostCollection(0)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            HostCollection = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns one vmNetwork per port group with its name, vSwitch and VLAN id. A missing host
    ''' gives an empty list; an error, such as a host without Config, gives Nothing.
    ''' </summary>
    Public Function getHostNetworks(HostUUID As String) As List(Of vmNetwork)
        Try

            Dim CurrentHost As HostSystem
            Dim hostNetworks As New List(Of vmNetwork)
            CurrentHost = getHostByUUID(HostUUID)
            If Not IsNothing(CurrentHost) Then
                For Each vS As HostVirtualSwitch In CurrentHost.Config.Network.Vswitch

                Next
                For Each pG As HostPortGroup In CurrentHost.Config.Network.Portgroup
                    hostNetworks.Add(New vmNetwork With {.Name = pG.Spec.Name, .VSwitchName = pG.Spec.VswitchName, .VlanId = pG.Spec.VlanId})
                Next


            End If
            Return hostNetworks
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Converts every host on the connection; hosts whose conversion returns Nothing are left out,
    ''' while a failure of the search itself returns Nothing rather than an empty list.
    ''' </summary>
    Public Function getAllHosts() As List(Of vmHost)
        Dim Hosts As New List(Of EntityViewBase)
        Dim fHosts As New List(Of vmHost)
        Try
            Hosts = vmClient.FindEntityViews(GetType(HostSystem), Nothing, Nothing, Nothing)
            If Not IsNothing(Hosts) Then
                For Each h As HostSystem In Hosts
                    Dim tmpHost As vmHost = HostSystemToVMHost(h)
                    If Not IsNothing(tmpHost) Then
                        fHosts.Add(tmpHost)
                    End If
                Next
            End If
            Return fHosts
        Catch ex As Exception
            Return Nothing
        Finally
            Hosts = Nothing
            If Not IsNothing(fHosts) Then
                fHosts = Nothing
            End If

        End Try
    End Function


    ''' <summary>
    ''' Maps a HostSystem onto vmHost. Any exception, such as a host with no virtual NICs, makes the
    ''' whole conversion return Nothing.
    ''' </summary>
    Private Function HostSystemToVMHost(Host As HostSystem) As vmHost
        Try
            If Not IsNothing(Host) Then
                Dim vmh As New vmHost
                vmh.vmMoref = Host.Summary.Host.Value
                vmh.vmUUID = Host.Summary.Hardware.Uuid
                If Not IsNothing(Host.Config) Then
                    ' The IP address comes from the first VMkernel NIC only.
                    vmh.IPAddress = Host.Config.Network.Vnic.Item(0).Spec.Ip.IpAddress.ToString
                Else
                    vmh.IPAddress = ""
                End If
                vmh.vmHostRuntimeState = Host.Runtime.PowerState.ToString
                vmh.vmHostState = Host.OverallStatus.ToString
                vmh.Name = Host.Name
                vmh.Hostname = Host.Name


                ' Product fields stay unset when Config is missing, while the IP address becomes
                ' an empty string.
                If Not IsNothing(Host.Config) Then
                    vmh.ProductBuild = Host.Config.Product.Build
                    vmh.ProductVersion = Host.Config.Product.Version
                    vmh.ProductName = Host.Config.Product.Name
                End If
                ' Converts Hz to MHz, e.g. 2,400,000,000 becomes 2400; CPUCount takes the socket
                ' count and CPUCores the total core count.
                vmh.CPUMhz = Host.Hardware.CpuInfo.Hz / 1000000
                vmh.CPUCores = Host.Hardware.CpuInfo.NumCpuCores
                vmh.CPUCount = Host.Hardware.CpuInfo.NumCpuPackages
                Return vmh
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Walks the host's hardware and sensor health information when the host is found; it has no
    ''' declared type or Return, so callers receive Nothing.
    ''' </summary>
    Public Function getHostStatusByHostUUID(HostUUID As String)
        Try
            Dim FoundHost As HostSystem
            FoundHost = getHostByUUID(HostUUID)
            If Not IsNothing(FoundHost) Then
                Dim AvailabilityStatus = FoundHost.Summary.OverallStatus 'Gelb, Rot oder Grün bei Red,Yellow or Green

                ' Each health list is checked for Nothing first because a host may not report that
                ' category.
                If Not IsNothing(FoundHost.Runtime.HealthSystemRuntime.HardwareStatusInfo.CpuStatusInfo) Then
                    For Each cPuStatus In FoundHost.Runtime.HealthSystemRuntime.HardwareStatusInfo.CpuStatusInfo
                    Next
                End If
                If Not IsNothing(FoundHost.Runtime.HealthSystemRuntime.HardwareStatusInfo.MemoryStatusInfo) Then
                    For Each cPuStatus In FoundHost.Runtime.HealthSystemRuntime.HardwareStatusInfo.MemoryStatusInfo
                    Next
                End If
                If Not IsNothing(FoundHost.Runtime.HealthSystemRuntime.HardwareStatusInfo.StorageStatusInfo) Then
                    For Each sT As HostStorageElementInfo In FoundHost.Runtime.HealthSystemRuntime.HardwareStatusInfo.StorageStatusInfo
                        Dim sT1 = sT
                    Next
                End If
                If Not IsNothing(FoundHost.Runtime.HealthSystemRuntime) Then
                    For Each nSI As HostNumericSensorInfo In FoundHost.Runtime.HealthSystemRuntime.SystemHealthInfo.NumericSensorInfo
                        Dim sensorInfo = nSI
                    Next
                End If
            End If

        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Reports the host as up only when it is powered on and connected. ResponseTime is the time
    ''' taken by the host lookup and state checks, in milliseconds.
    ''' </summary>
    Public Function getHostAvailabilityStatusByHostUUID(HostUUID As String) As SNMP_Data
        Dim FoundHost As HostSystem
        Dim RetValue As New SNMP_Data
        Dim sw As New Stopwatch
        Try
            sw.Start()
            FoundHost = getHostByUUID(HostUUID)
            If Not IsNothing(FoundHost) Then
                ' Power state is tested before connection state, so a powered-off host reports
                ' "Host not Powered On" whatever its connection state.
                If FoundHost.Runtime.PowerState = HostSystemPowerState.poweredOn Then
                    If FoundHost.Runtime.ConnectionState = HostSystemConnectionState.connected Then
                        sw.Stop()
                        RetValue.Status = True
                        RetValue.StatusText = "OK"
                        ' Value 1 with DataLoss 0 means available; each failure branch below uses
                        ' Value 0 with DataLoss 100.
                        RetValue.Value = 1
                        RetValue.ResponseTime = sw.ElapsedMilliseconds
                        RetValue.DataLoss = 0
                    Else
                        sw.Stop()
                        RetValue.Status = False
                        RetValue.StatusText = "Host Disconnected"
                        RetValue.Value = 0
                        RetValue.ResponseTime = sw.ElapsedMilliseconds
                        RetValue.DataLoss = 100
                    End If
                Else
                    sw.Stop()
                    RetValue.Status = False
                    RetValue.StatusText = "Host not Powered On"
                    RetValue.Value = 0
                    RetValue.ResponseTime = sw.ElapsedMilliseconds
                    RetValue.DataLoss = 100
                End If
            Else
                sw.Stop()
                RetValue.Status = False
                RetValue.StatusText = "Could Not get Information about Host UUID : " & HostUUID
                RetValue.Value = 0
                RetValue.ResponseTime = sw.ElapsedMilliseconds
                RetValue.DataLoss = 100
            End If
            Return RetValue
        Catch ex As Exception
            ' After an exception, ResponseTime is 0 instead of the elapsed time, and the message
            ' is attached to StatusText.
            RetValue.Status = False
            RetValue.StatusText = "Error in getHostAvailabilityStatusByHostUUID " & ex.Message
            RetValue.Value = 0
            RetValue.ResponseTime = 0
            RetValue.DataLoss = 100
            Return RetValue
        Finally
            FoundHost = Nothing
        End Try
    End Function
#End Region

End Class
