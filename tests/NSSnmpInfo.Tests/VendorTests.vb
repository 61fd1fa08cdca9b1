Imports System.IO

Public Class VendorTests

    <Fact>
    Sub CpuAndMemoryPerVendor()
        Dim info As New SNMP_Info
        ' Each getter reads one value and returns it as Long. The literals are compared in call
        ' order, so swapping two calls breaks the test even if both values are right.
        Assert.Equal({17L, 23L, 31L, 1048576L, 524288L}, {info.getSNMPCiscoCPU5Min(Ip, Read, Write, ""), info.getSNMPCiscoOldCPU5Min(Ip, Read, Write, ""),
            info.getSNMPCiscoWLC_CPU(Ip, Read, 1), info.getSNMPCiscoWLC_TotalMem(Ip, Read, 2), info.getSNMPCiscoWLC_FreeMem(Ip, Read, 1)})
        ' Memory getters return bytes: 41943040 is 40 MiB and 125829120 is 120 MiB.
        Assert.Equal({41943040L, 125829120L, 2097152L, 8388608L}, {info.getSNMPCiscoMemUsed(Ip, Read, Write, ""), info.getSNMPCiscoMemFree(Ip, Read, Write, ""),
            info.getSNMPCiscoOldMemFree(Ip, Read, Write, ""), info.getSNMPCiscoOldMemTotal(Ip, Read, Write, "")})
        ' getSNMPNetappCPU's result goes through CLng so that the array holds only Long values.
        Assert.Equal({9L, 14L}, {info.getSNMPFortinetCPU(Ip, Read, Write, ""), CLng(info.getSNMPNetappCPU(Ip, Read, 1))})
        ' Total, free and used agree: 67108864 − 25165824 = 41943040, that is 64 MiB minus 24 MiB
        ' gives 40 MiB.
        Assert.Equal({6L, 67108864L, 25165824L, 41943040L}, {info.getSNMPHpCPU(Ip, Read, 1), info.getSNMPHpMemTotal(Ip, Read, 1), info.getSNMPHpMemFree(Ip, Read, 2), info.getSNMPHpMemUsed(Ip, Read, 1)})
        Assert.Equal(12, info.getSNMPQNAPCPUUsage(Ip, Read, Write, ""))
        ' The expected byte counts are written as MiB times 1048576: 2048 MiB is 2147483648 bytes
        ' and 512 MiB is 536870912.
        Assert.Equal({2048L * 1048576, 512L * 1048576}, {info.getSNMPQNAPMemTotal(Ip, Read, Write, ""), info.getSNMPQNAPMemFree(Ip, Read, Write, "")})
        ' UCD laLoadInt.2 is the 5-minute load average times 100.
        Dim load5 = Double.Parse(File.ReadAllText("/proc/loadavg").Split(" "c)(1), Globalization.CultureInfo.InvariantCulture)
        ' The agent and /proc/loadavg are read at different moments, so ±50 allows a drift of 0.5
        ' in load. For example, a load of 0.73 accepts 23 to 123.
        Assert.InRange(info.getSNMPSynology_CPU_Load5(Ip, Read, 1), CLng(load5 * 100) - 50, CLng(load5 * 100) + 50)
        ' The result is an ArrayList whose item 0 is total memory in kB, and item 2 is item 0
        ' minus item 1.
        Dim memory = CType(info.getSNMPSynologyMemoryUsed(Ip, Read, 2).Value, ArrayList)
        Assert.Equal(MemInfoKb("MemTotal"), CLng(memory(0)))
        Assert.Equal(CLng(memory(0)) - CLng(memory(1)), CLng(memory(2)))
        Dim loads = info.getHostRessources_CPU_OIDS(Ip, Read, 2).Select(Function(w) CLng(w.Value)).ToList()
        Assert.NotEmpty(loads)
        ' The 1-minute value must equal the per-CPU average rounded by CLng, which rounds halves
        ' to even. Loads 3 and 4 give 3.5 and thus 4, while loads 2 and 3 give 2.5 and thus 2.
        Assert.Equal(CLng(loads.Average()), info.getSNMPWindowsCPU1Min(Ip, Read, Write, 1))
        ' MemTotal in /proc/meminfo is in kB, but both totals are expected in bytes, hence the
        ' factor 1024.
        Assert.Equal(MemInfoKb("MemTotal") * 1024, info.getSNMPWindowsMemTotal(Ip, Read, Write, 1))
        Assert.Equal(MemInfoKb("MemTotal") * 1024, info.getHostRessourcesTotalMem(Ip, Read, 2))
        Dim perProcess = info.getHostRessourcesMemForProc(Ip, Read, 1)
        Assert.NotEmpty(perProcess)
        ' Only a loose range is checked: at least 1024 bytes, and at most total memory times the
        ' number of processes listed.
        Assert.InRange(info.getSNMPWindowsMemUsed(Ip, Read, Write, 1), 1024L, MemInfoKb("MemTotal") * 1024 * perProcess.Count)
    End Sub

    <Fact>
    Sub StorageAndDhcpUsage()
        Dim info As New SNMP_Info
        ' Storage index "1" is the physical-memory row; in MonitorDiscovery that row's OID is "1".
        Dim memory = info.getHostRessourcesStorageUsed(Ip, Read, "1", 1)
        Assert.True(memory.Status, memory.StatusText)
        ' The first two items are the allocation unit (1024 bytes) and the size in units, which
        ' therefore equals MemTotal in kB.
        Assert.Equal({"1024", MemInfoKb("MemTotal").ToString()}, CType(memory.Value, ArrayList).Cast(Of String)().Take(2))
        Assert.Equal({"400000", "600000", "4000000000"}, CType(info.getNetappHostRessourcesStorageUsed(Ip, Read, "2", 1).Value, ArrayList).Cast(Of String)())
        ' The values are boxed, so each is turned into a string. 153600 is 204800 minus 51200.
        Assert.Equal({"204800", "51200", "153600"}, CType(info.getEqullogicHostRessourcesStorageUsed(Ip, Read, "2", "1.1").Value, ArrayList).Cast(Of Object)().Select(Function(v) CStr(v)))
        Dim tb = 1024L * 1024 * 1024 * 1024
        ' This getter yields Long byte counts, here 2 TiB followed by two items of 1 TiB each.
        Assert.Equal({2 * tb, tb, tb}, CType(info.getQNAPHostRessourcesStorageUsed(Ip, Read, "2", "1").Value, ArrayList).Cast(Of Long)())
        ' QNAP_StorageValue scales by powers of 1024, so 500 GB becomes 500 × 1073741824 =
        ' 536870912000.
        Assert.Equal(500L * 1024 * 1024 * 1024, info.QNAP_StorageValue("500 GB"))
        Assert.Equal({"30", "170", "0"}, CType(info.getWindowsDHCPUsage(Ip, Read, "1", "198.51.100.0").Value, ArrayList).Cast(Of String)())
    End Sub

    <Fact>
    Sub MonitorDiscovery()
        Dim info As New SNMP_Info
        Dim host = info.DiscoverHostResouces(Ip, Read, 1).Cast(Of SNMPMonitorConfiguration)().ToList()
        Dim cpus = info.getHostRessources_CPU_OIDS(Ip, Read, 1).Count
        ' CPU entries lead the discovered list and are numbered from 0, one for each entry
        ' getHostRessources_CPU_OIDS returns.
        Assert.Equal(Enumerable.Range(0, cpus).Select(Function(n) "CPU " & n), host.Take(cpus).Select(Function(m) m.Description))
        ' Only fixed disks (hrStorageFixedDisk) start active.
        Dim physical = host.Single(Function(m) m.Description = "Physical memory")
        Assert.Equal({"1", "False", "True"}, {physical.OID, physical.Active.ToString(), host.Single(Function(m) m.Description = "/").Active.ToString()})
        Assert.Equal(MonitorType._PercentMulti, physical.MonType)
        Dim netapp = info.DiscoverHostResoucesNetApp(Ip, Read, 2).Cast(Of SNMPMonitorConfiguration)()
        ' The first entry's OID is a full scalar OID, while the volume entries use their path as
        ' the OID.
        Assert.Equal({"1.3.6.1.4.1.789.1.2.1.3.0", "/vol/vol0/", "/vol/data/"}, netapp.Select(Function(m) m.OID))
        Dim dhcp = info.DiscoverHostResoucesSNMPWindowsDHCP(Ip, Read, 1).Cast(Of SNMPMonitorConfiguration)()
        Assert.Equal({"DHCP Scope - 192.0.2.0", "DHCP Scope - 198.51.100.0"}, dhcp.Select(Function(m) m.Description))
        Dim eql = info.DiscoverHostResoucesEquallogic(Ip, Read, 2).Cast(Of SNMPMonitorConfiguration)()
        ' Here OID holds a two-part table index rather than a full OID.
        Assert.Equal({"1.1|vol-data", "1.2|vol-logs"}, eql.Select(Function(m) m.OID & "|" & m.Description))
        Dim qnap = info.DiscoverHostResoucesQNAP(Ip, Read, 1).Cast(Of SNMPMonitorConfiguration)()
        Assert.Equal({"1|DataVol1", "2|DataVol2"}, qnap.Select(Function(m) m.OID & "|" & m.Description))
    End Sub

    <Fact>
    Sub Processes()
        Dim info As New SNMP_Info
        ' Processes come and go (snmpd forks too): a process is matched by its pid, the agent and pid 1.
        Dim snmpd = Process.GetProcessesByName("snmpd").Select(Function(p) p.Id).ToList()
        Dim processes = info.getHostRessourcesProcesses(Ip, Read, 2)
        ' Contains with a predicate passes if any listed row matches, so extra forks do not break
        ' the check.
        Assert.Contains(processes, Function(p) p.ProcessName = "snmpd" AndAlso snmpd.Contains(p.ProcessID))
        Assert.Equal(Process.GetProcessById(1).ProcessName, processes.Single(Function(p) p.ProcessID = 1).ProcessName)
        Assert.Contains(info.getProcessInfo(Ip, Read, 1, "snmpd").ProcessID, snmpd)
    End Sub

    <Fact>
    Sub HardwareHealthAndInventory()
        Dim info As New SNMP_Info
        Dim c = Cred(1)
        ' These health getters take the credential object c and a row index string, which may be
        ' dotted as in "1.1". This set returns numeric states, compared as strings.
        Assert.Equal({"3", "3", "4", "3", "4", "3", "3"}, {info.getSNMPHWH_Dell_iDrac_CPU(Ip, c, "1.1").Value, info.getSNMPHWH_Dell_iDrac_Mem(Ip, c, "2").Value,
            info.getSNMPHWH_Dell_iDrac_Disk(Ip, c, "2").Value, info.getSNMPHWH_Dell_iDrac_PSU(Ip, c, "1").Value, info.getSNMPHWH_Dell_iDrac_Temp(Ip, c, "2").Value,
            info.getSNMPHWH_Dell_iDrac_FAN(Ip, c, "1").Value, info.getSNMPHWH_Dell_iDrac_Voltage(Ip, c, "2").Value}.Select(Function(v) CStr(v)))
        ' This set returns text states, except the temperature reading "-5".
        Assert.Equal({"Normal", "Warning", "Normal", "Warning", "-5", "Warning"}, {info.getSNMPHWH_IBM_IMM_Mem(Ip, c, "1").Value, info.getSNMPHWH_IBM_IMM_Disk(Ip, c, "2").Value,
            info.getSNMPHWH_IBM_IMM_PSU(Ip, c, "1").Value, info.getSNMPHWH_IBM_IMM_Fan(Ip, c, "2").Value, info.getSNMPHWH_IBM_IMM_Temp(Ip, c, "2").Value,
            info.getSNMPHWH_IBM_IMM_Voltage(Ip, c, "2").Value}.Select(Function(v) CStr(v)))
        ' The device record is built in memory rather than discovered, with the agent's own
        ' sysObjectID.
        Dim device As New DeviceSettings With {.IPAddress = Ip, .Status = DeviceStatus.Reachable, .CredentialSNMP = c, .SNMP_SysObjectID = "1.3.6.1.4.1.8072.3.2.10"}
        Dim hw = info.HWInventoryNetscaler(device)
        ' DeviceVendor matches the name getOIDName gives for this sysObjectID in SystemTests.
        Assert.Equal({"VPX 1000", "SN-4711-0815", "NS13.0: Build 58.30", "Net-SNMP"}, {hw.DeviceModel, hw.SerialNumber, hw.SoftwareVersion, hw.DeviceVendor})
    End Sub

    <Fact>
    Sub CiscoConfiguration()
        Dim info As New SNMP_Info
        ' These timestamps are TimeTicks values; for example, 180000 ticks is 30 minutes.
        Assert.Equal({180000L, 360000L, 90000L}, {info.getSNMPCiscoRunningLastSaved(Ip, Read, 1), info.getSNMPCiscoRunningLastChanged(Ip, Read, 2), info.getSNMPCiscoStartupLastChanged(Ip, Read, 1)})
        ' Column 55, indexed by the server address, holds the file name of the last copy to that
        ' server. The TFTP and FTP copies both write it.
        Const ToServer As String = "1.3.6.1.4.1.9.2.1.55.127.0.0.1"
        Assert.True(info.CopyCiscoConfigToTFTPServer(Ip, Write, 1, "127.0.0.1", "router-1.cfg").Status)
        Assert.Equal("router-1.cfg", info.SNMPGet(Ip, Read, 1, ToServer))
        ' The FTP copy takes full credential objects instead of separate Read and Write values.
        Assert.True(info.CopyCiscoConfigToFTPServer(Ip, Cred(2), Cred(2), "127.0.0.1", "router-2.cfg").Status)
        Assert.Equal("router-2.cfg", info.SNMPGet(Ip, Read, 1, ToServer))
        Assert.True(info.CopyCiscoConfigFromTFTPServer(Ip, Write, 1, "127.0.0.1", "restore.cfg").Status)
        Assert.Equal("restore.cfg", info.SNMPGet(Ip, Read, 1, "1.3.6.1.4.1.9.2.1.50.127.0.0.1"))
        ' The copy table keeps what earlier saves wrote: clear it, so that one row shows this save.
        Const Copy As String = "1.3.6.1.4.1.9.9.96.1.1.1.1."
        ' Rows whose column 3 is 4 get 0 written, so after the save exactly one row holds 4.
        For Each written In info.WalkSubTree2(Ip, Read, 2, Copy & "3", 3000).Where(Function(w) w.Value = "4")
            info.SNMPSet(Ip, Write, 1, written.OID, 0, SNMP_DataType.SNMP_INT)
        Next
        ' The failed attempt with Read as the write credential must add no row, or the Single
        ' below would throw.
        Assert.False(info.CiscoSaveRunningConfig(Ip, Read, Read, 1))
        Assert.True(info.CiscoSaveRunningConfig(Ip, Read, Write, 1))
        ' The row index is the last arc of the matching OID.
        Dim row = info.WalkSubTree2(Ip, Read, 2, Copy & "3", 3000).Single(Function(w) w.Value = "4").OID.Split("."c).Last()
        Assert.Equal({"3", "1"}, {info.SNMPGet(Ip, Read, 1, Copy & "4." & row), info.SNMPGet(Ip, Read, 1, Copy & "14." & row)})
    End Sub

    <Fact>
    Sub CiscoVlans()
        Dim info As New SNMP_Info
        Dim vlans = info.getSNMP_CiscoTrunkVLANS(Ip, Cred(2), 10101, 3000)
        ' Each bitmap is 128 bytes, or 1024 bits, so the four together cover 4096 VLAN IDs.
        Assert.Equal({128, 128, 128, 128}, {vlans.VLANS.Length, vlans.VLANS2K.Length, vlans.VLANS3K.Length, vlans.VLANS4K.Length})
        ' The spot checks cover both ends of the first bitmap, the middle of the second and both
        ' ends of the last.
        Assert.Equal({&H7F, &HFF, 0, &HFF, &H80, 1}, {vlans.VLANS(0), vlans.VLANS(127), vlans.VLANS2K(63), vlans.VLANS2K(64), vlans.VLANS3K(0), vlans.VLANS4K(127)}.Select(Function(b) CInt(b)))
        Assert.Equal({"10102=10", "10103=20"}, info.getCiscoVlanAccessByIfIndex(Ip, Cred(1), 3000).Select(Function(a) a.IfIndex & "=" & a.VlaNId))
        ' The states are compared in the order the agent lists the interfaces.
        Assert.Equal({Interface_TrunkState.Trunking, Interface_TrunkState.NotTrunking, Interface_TrunkState.NotTrunking}, info.getCiscoVlanTrunkStatusByIfIndex(Ip, Cred(2), 3000).Select(Function(t) t.TrunkState))
        Dim security = info.getCiscoPortSecurityStatus(Ip, Read, 1)
        ' The list joins entries from two OID subtrees, and only the first two of the six are
        ' checked by value.
        Assert.Equal({"1.3.6.1.4.1.9.9.46.1.6.1.1.14.10101=1", "1.3.6.1.4.1.9.9.68.1.2.2.1.1.10102=1"}, security.Take(2).Select(Function(w) w.OID & "=" & w.Value))
        Assert.Equal(6, security.Count)
        Assert.Equal(2, info.getCiscoVlanMemberShipUntagged(Ip, Read, 2).Count)
        Assert.Equal(3, info.getCiscoVlanTrunkStatus(Ip, Read, 1).Count)
    End Sub

    <Fact>
    Sub IpSlaProbes()
        Dim info As New SNMP_Info
        Dim admin = info.getSNMP_rttMonCtrlAdminIndex(Ip, Read, 1).Cast(Of SNMP_rttMonCtrlAdminTable)().ToList()
        ' TruthValue 2 is false.
        Assert.Equal({"1 noc ping-gw 60 False False", "2 ops dns-check 300 True True"}, admin.Select(Function(r) $"{r.rttMonCtrlAdminIndex} {r.rttMonCtrlAdminOwner} {r.rttMonCtrlAdminTag} {r.rttMonCtrlAdminFrequency} {r.rttMonCtrlAdminVerifyData} {r.rttMonCtrlAdminNvgen}"))
        Assert.Equal(2, info.getSNMP_rttMonCtrilAdminTable(Ip, Read, Write).Count)
        Dim probes = info.getSNMP_rttMonCtrlAdminIndex2(Ip, Read, 2)
        Assert.Equal({"ping-gw", "dns-check"}, probes.Select(Function(p) p.rttMonCtrlAdminTag))
        Assert.Equal({"False False", "True True"}, probes.Select(Function(p) $"{p.rttMonCtrlAdminVerifyData} {p.rttMonCtrlAdminNvgen}"))
        Dim latest = info.readLatestIPSLA_MonitorValue(Ip, Read, 1, 1)
        Assert.Equal({"True", "12"}, {latest.Status.ToString(), CStr(latest.Value)})
        ' Rows 1 and 2 exist, so the next free index is 3.
        Assert.Equal(3, info.getNextIPSLAIndex(Ip, Read, 1))
        Dim probe As New SNMP_rttMonitor With {.rttMonEchoAdminProtocol = IPSLA_RTT_Monitor_Protocols.ICMP_Echo_AKA_Ping, .rttMonCtrlAdminRttType = 1,
            .rttMonEchoAdminTartgetAddress = "198.51.100.200", .rttMonCtrlAdminTag = "probe-3", .rttMonScheduleAdminRttStartTime = 1}
        ' setSNMP_IPSLA_Monitor picks the next free index itself and reports it in IPSLAIndex.
        Dim created = info.setSNMP_IPSLA_Monitor(Ip, Read, Write, 1, probe)
        Assert.True(created.Status, created.StatusText)
        Assert.Equal(3, created.IPSLAIndex)
        ' The IPv4 target is stored as four raw address bytes, read through Raw.
        Assert.Equal({198, 51, 100, 200}, info.SNMPGetData(Ip, Read, 2, "1.3.6.1.4.1.9.9.42.1.2.2.1.2.3").Raw.Select(Function(b) CInt(b)))
        Assert.Equal({"1", "probe-3"}, {info.SNMPGet(Ip, Read, 1, "1.3.6.1.4.1.9.9.42.1.2.1.1.9.3"), info.SNMPGet(Ip, Read, 1, "1.3.6.1.4.1.9.9.42.1.2.1.1.3.3")})
        Assert.Equal(4, info.getNextIPSLAIndex(Ip, Read, 2))
        Dim dns As New SNMP_rttMonitor With {.rttMonEchoAdminProtocol = IPSLA_RTT_Monitor_Protocols.DNS_Lookup_Query, .rttMonCtrlAdminRttType = 8,
            .rttMonEchoAdminTartgetAddressString = "www.example.org", .rttMonCtrlAdminTag = "dns-4", .rttMonCtrlAdminFrequency = 60}
        ' A DNS probe uses the string target field instead of the address bytes.
        Assert.Equal(4, info.setSNMP_IPSLA_Monitor(Ip, Read, Write, 2, dns).IPSLAIndex)
        Assert.Equal({"dns-4", "www.example.org"}, {info.SNMPGet(Ip, Read, 1, "1.3.6.1.4.1.9.9.42.1.2.1.1.3.4"), info.SNMPGet(Ip, Read, 1, "1.3.6.1.4.1.9.9.42.1.2.2.1.11.4")})
        ' The read community may not destroy the row.
        Assert.False(info.clearSNMP_IPSLA_Monitor(Ip, Read, Read, 1, 4))
        ' Rows are removed newest first. Afterwards the next index is 3 again, leaving only the
        ' two original rows.
        Assert.True(info.clearSNMP_IPSLA_Monitor(Ip, Read, Write, 1, 4))
        Assert.True(info.clearSNMP_IPSLA_Monitor(Ip, Read, Write, 1, 3))
        Assert.Equal(3, info.getNextIPSLAIndex(Ip, Read, 1))
    End Sub

End Class
