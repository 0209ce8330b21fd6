Imports FGGeneral
Imports VMware.Vim
Imports Xunit

''' <summary>
''' Each test runs against its own StandIn inventory, and each query is also checked for its
''' not-found result.
''' </summary>
Public Class HostStorageTests
    ''' <summary>
    ''' Matches no host, so every host query is checked for its not-found result.
    ''' </summary>
    Private Const Unknown As String = "4c4c4544-0099-3510-8052-b1c04f4e3299"

    <Fact>
    Public Sub Hosts_are_described_from_the_inventory()
        Using s As New StandIn()
            ' Hosts come back in inventory order.
            Assert.Equal({"esx01.lab.local", "esx02.lab.local"}, s.Agent.getAllHosts().Select(Function(h) h.Name))
            Dim esx01 = s.Agent.getVMHostByUUID(StandIn.Esx01)
            Assert.Equal("host-21", esx01.vmMoref)
            Assert.Equal("10.0.0.21", esx01.IPAddress)
            Assert.Equal("VMware ESXi 7.0.3 21930508", esx01.ProductName & " " & esx01.ProductVersion & " " & esx01.ProductBuild)
            Assert.Equal(2400L, esx01.CPUMhz)
            Assert.Equal(16, esx01.CPUCores)
            Assert.Equal(2, esx01.CPUCount)
            ' vmHostRuntimeState carries the power state and vmHostState the overall status
            ' colour.
            Assert.Equal("poweredOn green", esx01.vmHostRuntimeState & " " & esx01.vmHostState)
            Assert.Equal(StandIn.Esx02, s.Agent.getVMHostByMoRef("host-22").vmUUID)
            Assert.Null(s.Agent.getVMHostByUUID(Unknown))
            Assert.Null(s.Agent.getVMHostByMoRef("host-99"))
            ' "host-2" is a prefix of host-21 and host-22 yet matches neither, so MoRef lookup is
            ' exact.
            Assert.Null(s.Agent.getVMHostByMoRef("host-2"))
        End Using
    End Sub

    <Fact>
    Public Sub getHostNetworks_gives_one_network_per_port_group()
        Using s As New StandIn()
            Dim networks = s.Agent.getHostNetworks(StandIn.Esx01)
            ' One entry per port group, each with its vSwitch and VLAN ID; two port groups share
            ' vSwitch0.
            Assert.Equal({"VM Network", "Management Network", "Backup"}, networks.Select(Function(n) n.Name))
            Assert.Equal({"vSwitch0", "vSwitch0", "vSwitch1"}, networks.Select(Function(n) n.VSwitchName))
            Assert.Equal({0, 10, 20}, networks.Select(Function(n) n.VlanId))
            ' An unknown host gives an empty list, not Nothing.
            Assert.Empty(s.Agent.getHostNetworks(Unknown))
        End Using
    End Sub

    <Fact>
    Public Sub Host_CPU_and_memory_usage_come_from_the_quick_stats()
        Using s As New StandIn()
            Dim cpu = s.Agent.getHostCPUPerf(StandIn.Esx01)
            ' Loss 0 means the quick stats were read; Loss 100 marks a host whose stats could not
            ' be read.
            Assert.Equal(0, cpu.Loss)
            ' 4800 MHz of 16 cores at 2.4 GHz is 12.5 %, rounded to even.
            Assert.Equal(12, cpu.avgval)
            Dim memory = s.Agent.getHostMemPerf(StandIn.Esx01)
            Assert.Equal(0, memory.Loss)
            ' Memory is in bytes: 32 GiB used and 96 GiB free, 128 GiB in all.
            Assert.Equal(34359738368L, memory.usedmemory)
            Assert.Equal(103079215104L, memory.freememory)
            ' 32 of 128 GiB is 25 % used and 96 of 128 is 75 % free; LastCheck is expected to be
            ' 25 as well.
            Assert.Equal({25, 75, 25}, {memory.usedmemoryPercent, memory.freememoryPercent, memory.LastCheck})
            Assert.Equal(100, s.Agent.getHostCPUPerf(Unknown).Loss)
            Assert.Equal(100, s.Agent.getHostMemPerf(Unknown).Loss)
            ' Esx02 exists but is disconnected, and its memory stats still count as lost.
            Assert.Equal(100, s.Agent.getHostMemPerf(StandIn.Esx02).Loss)
        End Using
    End Sub

    <Fact>
    Public Sub Host_availability_and_uptime()
        Using s As New StandIn()
            Dim available = s.Agent.getHostAvailabilityStatusByHostUUID(StandIn.Esx01)
            Assert.True(available.Status)
            Assert.Equal("OK", available.StatusText)
            ' An available host reports Value 1 with no data loss.
            Assert.Equal(1L, available.Value)
            Assert.Equal(0, available.DataLoss)
            Dim expected = (DateTime.Now - New DateTime(2026, 11, 30, 6, 0, 0, DateTimeKind.Utc).ToLocalTime()).TotalSeconds
            Assert.InRange(s.Agent.getHostSysUptimeByHostUUID(StandIn.Esx01), expected - 5, expected + 5)
            Dim disconnected = s.Agent.getHostAvailabilityStatusByHostUUID(StandIn.Esx02)
            Assert.False(disconnected.Status)
            Assert.Equal("Host Disconnected", disconnected.StatusText)
            ' A disconnected host reports Status False and DataLoss 100.
            Assert.Equal(100, disconnected.DataLoss)
            s.Host(StandIn.Esx02).Runtime.PowerState = HostSystemPowerState.standBy
            ' Esx02 is still disconnected, yet once it is on standby the power message wins, so
            ' power state is checked before connection state.
            Assert.Equal("Host not Powered On", s.Agent.getHostAvailabilityStatusByHostUUID(StandIn.Esx02).StatusText)
            ' Uptime falls back to 0 for a host that is not powered on and for an unknown host.
            Assert.Equal(0L, s.Agent.getHostSysUptimeByHostUUID(StandIn.Esx02))
            Assert.Equal("Could Not get Information about Host UUID : " & Unknown, s.Agent.getHostAvailabilityStatusByHostUUID(Unknown).StatusText)
            Assert.Equal(0L, s.Agent.getHostSysUptimeByHostUUID(Unknown))
        End Using
    End Sub

    <Fact>
    Public Sub Host_hardware_sensors_and_their_counts_by_state()
        Using s As New StandIn()
            Dim sensors = s.Agent.getHostHardwareHealthSensors(StandIn.Esx01)
            Assert.Equal(5, sensors.Count)
            ' sensors(1) is the second sensor; CurrentReading is compared as the raw reading.
            Assert.Equal("Processor 1 Temp|temperature|Green|Degrees C|4500", String.Join("|", sensors(1).Name, sensors(1).Category, sensors(1).State, sensors(1).BaseUnit, sensors(1).CurrentReading))
            Dim counts = s.Agent.getHostHardwareHealthSensorStatus(StandIn.Esx01)
            Assert.True(counts.Status)
            ' Counts come in the order Green, Yellow, Red, Unknown and add up to 5, one per
            ' sensor.
            Assert.Equal({"2", "1", "1", "1"}, counts.DataString)
            Assert.Equal("Green Status 2 Yellow Status 1 Red Status 1 Unknown Status 1", counts.StatusText)
            ' A host with no sensors gives four zeros rather than a failure.
            Assert.Equal({"0", "0", "0", "0"}, s.Agent.getHostHardwareHealthSensorStatus(StandIn.Esx02).DataString)
        End Using
    End Sub

    <Fact>
    Public Sub Physical_NICs_become_SNMP_interfaces()
        Using s As New StandIn()
            Dim nics = s.Agent.getPhysicalNicsFromHostByHostUUID(StandIn.Esx01)
            ' NodeIndex numbers the NICs from 0 in host order.
            Assert.Equal({0, 1, 2}, nics.Select(Function(n) n.NodeIndex))
            ' Speed is in bits per second: 10 Gb/s, 0 for the NIC with no link, and 1 Gb/s.
            Assert.Equal({10000000000L, 0L, 1000000000L}, nics.Select(Function(n) n.NodeSpeed))
            ' NodeOperStatus is 1 for up and 0 for the NIC whose speed is 0.
            Assert.Equal({1, 0, 1}, nics.Select(Function(n) n.NodeOperStatus))
            Assert.Equal("vmnic0 3c:fd:fe:01:00:00", nics(0).NodeIfName & " " & nics(0).NodePhysAddress)
            Assert.Equal(SNMP_InterfaceType.ethernetCsmacd, nics(0).InterfaceType)
            Assert.Empty(s.Agent.getPhysicalNicsFromHostByHostUUID(Unknown))
            ' The index is the number after "vmnic", so vmnic12 gives 12; a name without that
            ' prefix gives 0.
            Assert.Equal(12, s.Agent.getvmNICIfIndex("vmnic12"))
            Assert.Equal(0, s.Agent.getvmNICIfIndex("eth0"))
        End Using
    End Sub

    <Fact>
    Public Sub Datastores_their_usage_and_their_files()
        Using s As New StandIn()
            Dim stores = s.Agent.getDataStores()
            Assert.Equal({"datastore1", "datastore2"}, stores.Select(Function(d) d.Name))
            Assert.Equal("datastore-31 VMFS True", stores(0).vmID & " " & stores(0).DatastoreType & " " & stores(0).Accessable)
            ' Used storage is in bytes.
            Assert.Equal(670014898176L, stores(0).UsedStorage)
            Dim usage = s.Agent.getDatastoreData("datastore-32")
            Assert.Equal(0, usage.Loss)
            Assert.Equal(214748364800L, usage.usedstorage)
            Assert.Null(s.Agent.getDatastoreData("datastore-39"))
            ' "datastore-3" is a prefix of real IDs but matches none, so the lookup is exact.
            Assert.Null(s.Agent.getDatastoreData("datastore-3"))
            ' Files are listed under a folder given in bracketed datastore form; the third
            ' argument is left empty.
            Dim files = s.Agent.getDatastoreFiles("datastore1", "[datastore1] web01", "")
            Assert.True(files.Status)
            ' Only file names are returned, without the folder path.
            Assert.Equal({"web01.vmdk", "web01_1.vmdk", "web01-000001.vmdk", "web01-Snapshot1.vmsn", "web01-Snapshot2.vmsn"}, files.DataString)
            ' StatusText is the total size of the listed files: 40 GiB + 100 GiB + 1 GiB + two
            ' snapshot files of 26843545 bytes each.
            Assert.Equal((42949672960L + 107374182400L + 1073741824L + 2 * 26843545L).ToString(), files.StatusText)
            ' The optional pattern list takes * and ? wildcards; ? stands for one character, so
            ' both snapshot files match and the disks do not.
            Dim matched = s.Agent.getDatastoreFiles("datastore1", "[datastore1] web01", "", New List(Of String) From {"*-Snapshot?.vmsn"})
            Assert.Equal({"web01-Snapshot1.vmsn", "web01-Snapshot2.vmsn"}, matched.DataString)
            ' An unknown datastore gives Status False.
            Assert.False(s.Agent.getDatastoreFiles("datastore9", "[datastore9] web01", "").Status)
        End Using
    End Sub

    <Fact>
    Public Sub Datacenters_and_clusters()
        Using s As New StandIn()
            Dim datacenter = Assert.Single(s.Agent.getAllDatacenters())
            ' Object references are type-qualified, so the datacenter's is
            ' "Datacenter-datacenter-2" and its folders' start with "Folder-".
            Assert.Equal("Datacenter-datacenter-2 DC-Berlin Folder-group-h4 Folder-group-v3", String.Join(" ", datacenter.vmMoref, datacenter.Name, datacenter.HostFolder, datacenter.VMFolder))
            Assert.Equal("Datacenter-datacenter-2", s.Agent.getDatacenterByName("DC-Berlin").vmMoref)
            Assert.Null(s.Agent.getDatacenterByName("DC-Paris"))
            ' Names must match exactly; "DC" is not taken as a prefix of "DC-Berlin".
            Assert.Null(s.Agent.getDatacenterByName("DC"))
            Dim cluster = Assert.Single(s.Agent.getAllClusterComputeRessources())
            Assert.Equal("ClusterComputeResource-domain-c7 Cluster01", cluster.vmMoRef & " " & cluster.Name)
            ' EffectiveMemory is in bytes, the 118784 MB figure times 1024 * 1024.
            Assert.Equal(118784L * 1024 * 1024, cluster.EffectiveMemory)
            Assert.Equal({57600, 34000, 1}, {cluster.TotalCPU, cluster.EffectiveCPU, cluster.EffectiveHosts})
        End Using
    End Sub

    <Fact>
    Public Sub Rules_perf_counter_helpers_on_the_host_counters()
        Using s As New StandIn()
            ' A performance manager built from the agent's own client feeds real counter lists
            ' into the helper methods.
            Dim perfManager As New PerformanceManager(s.Agent.vmClient, s.Agent.vmClient.ServiceContent.PerfManager)
            ' Asks for host-21's metrics at interval 20 with no start or end time.
            Dim metrics = perfManager.QueryAvailablePerfMetric(New ManagedObjectReference("HostSystem", "host-21"), Nothing, Nothing, 20).ToList()
            ' Counters are queried by the metrics' counter IDs, so counters(i) pairs with
            ' metrics(i) when the maps are built below.
            Dim counters = perfManager.QueryPerfCounter(metrics.Select(Function(m) m.CounterId).ToArray()).ToList()
            ' Full names are group.name.unit.rollup; both matches have key 2, so duplicate
            ' counters are kept.
            Assert.Equal({2, 2}, s.Agent.getCounterFromPerfCounterListByCounterEntity("cpu.usage.percent.average", counters).Select(Function(c) c.Key))
            Assert.Empty(s.Agent.getCounterFromPerfCounterListByCounterEntity("cpu.usage.percent.maximum", counters))
            ' A partial name returns Nothing, while a full name with no match returns an empty
            ' list.
            Assert.Null(s.Agent.getCounterFromPerfCounterListByCounterEntity("cpu.usage", counters))
            ' For counter 143 the metric returned has an empty Instance; an unknown counter ID
            ' gives Nothing.
            Assert.Equal("", s.Agent.returnMetricIDFromList(metrics, 143).Instance)
            Assert.Null(s.Agent.returnMetricIDFromList(metrics, 999))
            ' The maps as getPerfHost builds them: one per metric, paired with its counter.
            Dim maps = metrics.Select(Function(m, i) New VMwareAgent.CounterMap With {.CounterMapID = i, .CounterID = m.CounterId, .Instance = m.Instance,
                .FullCounter = counters(i).GroupInfo.Key & "." & counters(i).NameInfo.Key & "." & counters(i).UnitInfo.Key & "." & counters(i).RollupType.ToString()}).ToList()
            ' The entity matches as a plain string prefix, so "cpu.usage" also finds cpu.usagemhz;
            ' the instance filter is exact, and "" keeps only maps whose Instance is empty.
            Assert.Equal({"cpu.usage.percent.average", "cpu.usagemhz.megaHertz.average"}, s.Agent.getCounterMapsByCounterEntity("cpu.usage", "", maps).Select(Function(m) m.FullCounter))
            ' With instance "0" only map 1 remains, the cpu.usage.percent entry for that instance.
            Assert.Equal({1}, s.Agent.getCounterMapsByCounterEntity("cpu.usage.percent", "0", maps).Select(Function(m) m.CounterMapID))
            ' Lookup needs both the counter ID and the instance; an unknown instance such as
            ' vmnic9 gives Nothing.
            Assert.Equal(5, s.Agent.getCounterMapByCounterIDAndInstance(143, "vmnic0", maps).CounterMapID)
            Assert.Null(s.Agent.getCounterMapByCounterIDAndInstance(143, "vmnic9", maps))
        End Using
    End Sub
End Class
