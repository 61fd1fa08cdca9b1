Imports System.IO
Imports System.Net

Public Class TableTests

    <Fact>
    Sub RoutesArpAndBridgeTables()
        Dim info As New SNMP_Info
        ' /proc/net/route holds each destination as little-endian hex.
        Dim destinations = File.ReadAllLines("/proc/net/route").Skip(1).Select(Function(l) New IPAddress(Convert.ToUInt32(l.Split(ChrW(9))(1), 16)).ToString()).Distinct().OrderBy(Function(d) d)
        Dim routes = info.getSNMPipRoute(Ip, Read, 1)
        ' Distinct collapses routes that share a destination. Only ipRouteDest entries are
        ' compared, and both sides are sorted, so walk order does not matter.
        Assert.Equal(destinations, routes.Where(Function(w) w.OID.StartsWith("1.3.6.1.2.1.4.21.1.1.")).Select(Function(w) w.Value).OrderBy(Function(d) d))
        ' The fields used are the IP (0), flags (2) and hardware address (3). Rows whose flags are
        ' 0x0 are left out.
        Dim arp = File.ReadAllLines("/proc/net/arp").Skip(1).Select(Function(l) l.Split(" "c, StringSplitOptions.RemoveEmptyEntries)).Where(Function(f) f(2) <> "0x0")
        Dim table = info.getSNMPipNetToMediaTable(Ip, Read, 2)
        ' The MAC from /proc is upper-cased to match the agent's PhysAddress format.
        Assert.Equal(arp.Select(Function(f) f(0) & " " & f(3).ToUpperInvariant()).OrderBy(Function(e) e), table.Select(Function(e) e.IPAddress & " " & e.PhysAddress).OrderBy(Function(e) e))
        Assert.Equal({"1>1", "2>2"}, info.getSNMPdot1dBasePortIfIndex(Ip, Read, 1).Select(Function(p) p.dot1dBasePort & ">" & p.dot1dBasePortIfIndex))
        Dim bridge = info.getSNMPBridgeTable(Ip, Read, 2)
        ' Status 3 means learned in the bridge forwarding table.
        Assert.Equal({"00:1A:2B:3C:4D:5E 1 3", "00:1A:2B:3C:4D:5F 2 3"}, bridge.Select(Function(b) $"{b.dot1dTpFdbAddress} {b.dot1dTpFdbPort} {b.dot1dTpFdbStatus}"))
    End Sub

    <Fact>
    Sub LldpNeighbours()
        Dim info As New SNMP_Info
        Assert.Equal({"1 eth0 uplink", "2 eth1 servers"}, info.getLLDPLocal(Ip, Read, 1).Select(Function(p) $"{p.lldpLocPortNum} {p.lldpLocPortId} {p.lldpLocPortDesc}"))
        Dim expected = {"1 00:1A:2B:3C:4D:01 Gi1/0/24 GigabitEthernet1/0/24 core-sw1", "2 core-sw2.example 00:1A:2B:3C:4D:99 port 7 core-sw2"}
        Assert.Equal(expected, info.getLLDPRemote(Ip, Read, 2).Select(Function(r) $"{r.lldpRemLocalPortNum} {r.lldpRemChassisId} {r.lldpRemPortId} {r.lldpRemPortDesc} {r.lldpRemSysName}"))
        ' WalkToLLDP turns a raw walk of the remote-system subtree into remote records. Their
        ' chassis IDs and names match those from getLLDPRemote above.
        Dim walked = info.WalkToLLDP(info.WalkSubTree2(Ip, Read, 1, "1.0.8802.1.1.2.1.4.1", 3000))
        Assert.Equal({"00:1A:2B:3C:4D:01 core-sw1 Cisco IOS Software", "core-sw2.example core-sw2 Linux switch"}, walked.Select(Function(r) $"{r.lldpRemChassisId} {r.lldpRemSysName} {r.lldpRemSysdesc}"))
        ' Each management address carries its IP version (4) and an interface OID built from the
        ' ifIndex column plus the ifIndex.
        Assert.Equal({"1 192.0.2.10 4 10101 1.3.6.1.2.1.2.2.1.1.10101", "2 192.0.2.11 4 10102 1.3.6.1.2.1.2.2.1.1.10102"},
            info.getLLDPRemoteManAddr(Ip, Cred(2), 3000).Select(Function(m) $"{m.lldpRemLocalPortNum} {m.lldpRemManAddr} {m.IpVersion} {m.lldpRemManAddrIfId} {m.lldpRemManAddrOID}"))
    End Sub

End Class
