Imports System.IO

''' <summary>
''' Each test asks the agent at Ip for interface data and checks it against Interfaces(),
''' LoopbackIndex() or the kernel files under /sys/class/net, so the agent must run on this same
''' host.
''' </summary>
Public Class InterfaceTests

    <Fact>
    Sub InterfaceCountAndIndexes()
        Dim info As New SNMP_Info
        ' The count must equal the highest index, not the number of keys, so gaps in the index
        ' numbering would still pass this check.
        Assert.Equal(Interfaces().Keys.Max(), info.getSNMP_InterfaceCount(Ip, Read, Write))
        ' Index numbers come back untyped and are cast to Integer; the comparison is ordered, so
        ' the agent must list them in the same order as Interfaces().Keys.
        Assert.Equal(Interfaces().Keys, info.getSNMP_InterfaceIndexNumber(Ip, Read, Write, 2).Cast(Of Integer)())
    End Sub

    <Fact>
    Sub InterfaceInventory()
        Dim info As New SNMP_Info
        Dim names = Interfaces()
        Dim lo = LoopbackIndex()
        Dim all = info.getSNMP_IfIndexAll(Ip, Read, Write, 1)
        ' Three different list methods must give the same result: identical indexes and
        ' descriptions, in identical order.
        For Each list In {info.getSNMP_IfIndex(Ip, Read, Write, 2), info.getSNMP_FiberIfIndex(Ip, Read, Write, 1), all}
            Dim rows = list.Cast(Of SNMP_IfIndexOperationalStatus)()
            Assert.Equal(names.Keys.Select(Function(k) CLng(k)), rows.Select(Function(r) r.NodeIndex))
            Assert.Equal(names.Values, rows.Select(Function(r) r.NodeDescr))
        Next
        ' The two lists format NodeLastChange differently: the fiber list turns ticks into a day
        ' and time string, while the full list keeps the raw digits.
        Assert.Matches("^\d+ days \d+:\d\d:\d\d\.\d\d$", CType(info.getSNMP_FiberIfIndex(Ip, Read, Write, 1)(0), SNMP_IfIndexOperationalStatus).NodeLastChange)
        Assert.Matches("^\d+$", CType(all(0), SNMP_IfIndexOperationalStatus).NodeLastChange)
        Dim walked = info.getSNMP_IfIndex2(Ip, Read, Write, 2)
        Assert.Equal(names.Values, walked.Select(Function(r) r.NodeIfName))
        Dim loopback = walked.Single(Function(r) r.NodeIndex = lo)
        Assert.Equal(CInt(File.ReadAllText("/sys/class/net/lo/mtu")), loopback.NodeMTU)
        ' 24 is the IANA ifType for a software loopback, and ifOperStatus 1 below means up.
        Assert.Equal(24, loopback.NodeType)
        Dim status = info.getSNMP_IfIndexStatus(Ip, Read, 1, lo)
        Assert.Equal("lo", status.NodeIfName)
        Assert.Equal(1, status.NodeOperStatus)
        Assert.True(info.getSNMP_IfHighSpeed(Ip, Read, 2, lo, 3000).Status)
        ' 9012345 hundredths of a second is 90123.45 s. One day (86400 s) leaves 3723.45 s, which
        ' is 1 h, 2 min and 3.45 s.
        Assert.Equal("1 days 1:02:03.45", info.convertSysuptimeToStr(9012345))
    End Sub

    <Fact>
    Sub TrafficCountersByEvents()
        Dim info As New SNMP_Info
        Dim lo = LoopbackIndex()
        Dim all As New List(Of Object())
        Dim inOut As New List(Of Object())
        ' Only the fields asserted below are kept, in this order: ip, id, inOctets, failed,
        ' version, hcIn, oper, text. Indexes 0 to 7 in all(n) refer to this order.
        AddHandler info.ReturnSNMPInOutAllCounters, Sub(time, ip, id, inOctets, outOctets, inUcast, inNUcast, inDiscards, inErrors, unknownProtos, outUcast, outNUcast, outDiscards, outErrors, qLen, failed, newUptime, oldUptime, version, hcIn, hcInUcast, hcInNUcast, hcOut, hcOutUcast, hcOutNUcast, admin, oper, lastChange, text, type, speed) all.Add({ip, id, inOctets, failed, version, hcIn, oper, text})
        ' inOut ends with exactly one entry, so only one of the four calls below raises this
        ' event.
        AddHandler info.ReturnSNMPInOut, Sub(time, ip, id, inOctets, outOctets, failed) inOut.Add({ip, id, inOctets, failed})
        info.getSNMP_IfInterfaceCounter(Ip, Read, Write, lo, Date.Now, 1)
        info.getSNMP_IfInterfaceHighPerfCounter(Ip, Read, Write, lo, Date.Now)
        info.getSNMP_InOutBytes(Ip, Read, Write, lo)
        ' The supplied status object, failure flag and text reach the event unchanged. They form
        ' the third entry of all: inOctets 42, failed True, text "agent down".
        info.ReturnSNMPInOutAllCountersNetworkAgent(Ip, lo, Date.Now, New SNMP_IfIndexOperationalStatus With {.NodeIfInOctets = 42, .NodeOperStatus = 1}, True, 0, "agent down")
        ' snmpd caches the counters for a few seconds, so they lie between 1 and what lo counts now.
        Dim received = CLng(File.ReadAllText("/sys/class/net/lo/statistics/rx_bytes"))
        Assert.Equal(3, all.Count)
        ' The first call's version field echoes the trailing argument 1 passed to
        ' getSNMP_IfInterfaceCounter.
        Assert.Equal({Ip, lo, False, 1, 1, "Ok"}, {all(0)(0), all(0)(1), all(0)(3), all(0)(4), all(0)(6), all(0)(7)})
        Assert.InRange(CLng(all(0)(2)), 1L, received)
        Assert.Equal({False, 2, "Ok"}, {all(1)(3), all(1)(4), all(1)(7)})
        ' hcIn is checked as ULong, the high-capacity counter type.
        Assert.InRange(CULng(all(1)(5)), 1UL, CULng(received))
        Assert.Equal({42L, True, "agent down"}, {all(2)(2), all(2)(3), all(2)(7)})
        Assert.Single(inOut)
        Assert.Equal({Ip, lo, False}, {inOut(0)(0), inOut(0)(1), inOut(0)(3)})
        Assert.InRange(CLng(inOut(0)(2)), 1L, received)
    End Sub

    <Fact>
    Sub AliasEnableDisable()
        Dim info As New SNMP_Info
        Dim lo = LoopbackIndex()
        ' Reading ifAlias back with the Read credential shows that the set reached the agent, not
        ' just that the set call reported success.
        Assert.True(info.WriteInterfaceAlias(Ip, Write, 2, lo, "loopback uplink").Status)
        Assert.Equal("loopback uplink", info.SNMPGet(Ip, Read, 1, "1.3.6.1.2.1.31.1.1.1.18." & lo))
        ' Disable and enable both target index 1000. ifAdminStatus reads 2 after disabling and 1
        ' after enabling, so the test ends with the interface enabled.
        Assert.True(info.DisableSNMPInterface(Ip, Write, 1, 1000).Status)
        Assert.Equal("2", info.SNMPGet(Ip, Read, 1, "1.3.6.1.2.1.2.2.1.7.1000"))
        Assert.True(info.EnableSNMPInterface(Ip, Write, 2, 1000).Status)
        Assert.Equal("1", info.SNMPGet(Ip, Read, 1, "1.3.6.1.2.1.2.2.1.7.1000"))
    End Sub

    <Fact>
    Sub FibreChannelPorts()
        Dim info As New SNMP_Info
        Dim counters As Object() = Nothing
        ' The array is replaced on each raise, so only the last event is kept.
        AddHandler info.ReturnSNMPInOutAllCounters, Sub(time, ip, id, inOctets, outOctets, inUcast, inNUcast, inDiscards, inErrors, unknownProtos, outUcast, outNUcast, outDiscards, outErrors, qLen, failed, newUptime, oldUptime, version, hcIn, hcInUcast, hcInNUcast, hcOut, hcOutUcast, hcOutNUcast, admin, oper, lastChange, text, type, speed) counters = {id, inOctets, outOctets, inNUcast, outNUcast, failed, oper, admin, text, type}
        info.getSNMP_IfFibreChannelInterfaceCounter(Ip, Read, Write, 2, Date.Now)
        ' 3000000002 needs a Long literal because it exceeds the Integer range.
        Assert.Equal({2, 4000000L, 3000000002L, 10000L, 14000L, False, 2, 1, "OK", 1}, counters)
        Dim ports = info.DiscoverFibreChanelPorts(Ip, Read, 1).Cast(Of SNMP_IfIndexOperationalStatus)().ToList()
        Assert.Equal({"Data Port-1", "Data Port-2"}, ports.Select(Function(p) p.NodeDescr))
        ' The physical address is expected as upper-case, colon-separated hex.
        Assert.Equal("10:00:00:05:1E:01:A2:B2", ports(1).NodePhysAddress)
        Assert.Equal(SNMP_InterfaceType.FiberChannel, ports(1).InterfaceType)
    End Sub

End Class
