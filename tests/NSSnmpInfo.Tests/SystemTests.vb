Imports System.IO

Public Class SystemTests

    <Fact>
    Sub UptimeWithRoundTripTime()
        Dim info As New SNMP_Info
        ' -1 marks that the uptime event was never raised, since a real uptime is positive.
        Dim raised As Long = -1
        Dim rtt As String = Nothing
        ' The handlers are attached before the call because get_snmpuptime raises both events
        ' while it runs.
        AddHandler info.ReturnSNMPUptime, Sub(t) raised = t
        ' The round-trip time arrives through ReturnError under its own context string, not as a
        ' return value.
        AddHandler info.ReturnError, Sub(context, message) If context = "RTT SNMP Availability" Then rtt = message
        Dim uptime = info.get_snmpuptime(Ip, Read, Write)
        Assert.True(uptime > 0)
        Assert.Equal(uptime, raised)
        Assert.Matches("^Rtt from IP : 127\.0\.0\.1 \d+ ms$", rtt)
        Dim data = info.get_SNMPUptimeWithResponse(Ip, Read, Write)
        Assert.True(data.Status)
        Assert.Equal("TimeTicks", data.DataType)
        ' TimeTicks count hundredths of a second, so the later read may run at most 6000 ticks (60
        ' s) past the first.
        Assert.InRange(CLng(data.Value), uptime, uptime + 6000)
    End Sub

    <Fact>
    Sub SystemStrings()
        Dim info As New SNMP_Info
        Dim descr = info.getSNMP_SysDescr(Ip, Read, Write)
        Assert.True(descr.Status)
        Assert.Contains(File.ReadAllText("/proc/sys/kernel/osrelease").Trim(), CStr(descr.Value))
        Assert.Equal("1.3.6.1.4.1.8072.3.2.10", CStr(info.getSNMP_SysObjectID(Ip, Read, Write, 2).Value))
        Assert.Equal(File.ReadAllText("/proc/sys/kernel/hostname").Trim(), CStr(info.getSNMP_SysName(Ip, Read, Write).Value))
        Assert.Equal("OctetString", info.getSNMP_Syscontact(Ip, Read, Write).DataType)
        Assert.True(info.getSNMP_SysLocation(Ip, Read, Write).Status)
    End Sub

    <Fact>
    Sub SysDescrOverSnmpV3AuthPriv()
        Dim info As New SNMP_Info
        Dim v3 = info.getSNMP_SysDescrV3(Ip, Read, Write, 3)
        Assert.True(v3.Status, v3.StatusText)
        Assert.Equal(CStr(info.getSNMP_SysDescr(Ip, Read, Write).Value), CStr(v3.Value))
        Dim wrongPassword As New SNMP_Info With {.SNMP_V3AuthPassword = "not-the-password", .SNMP_TimeOut = 500, .SNMP_Retry = 0}
        ' Status must be False when the auth password does not match the agent's user.
        Assert.False(wrongPassword.getSNMP_SysDescrV3(Ip, Read, Write, 3).Status)
    End Sub

    <Fact>
    Sub VendorFromSysObjectId()
        Dim info As New SNMP_Info
        ' getOIDName turns a sysObjectID into a vendor name, whether the ID is read from the agent
        ' or given as a literal.
        Assert.Equal("Net-SNMP", info.getOIDName(CStr(info.getSNMP_SysObjectID(Ip, Read, Write, 1).Value)))
        Assert.Equal("Cisco", info.getOIDName("1.3.6.1.4.1.9.1.516"))
    End Sub

    <Fact>
    Sub WriteLocationContactAndName()
        Dim info As New SNMP_Info
        ' The current name is saved first so that Finally can restore it, which keeps
        ' SystemStrings comparing sysName with the host name.
        Dim name = CStr(CStr(info.getSNMP_SysName(Ip, Read, Write).Value))
        Try
            ' Each writer takes both Read and Write, and the values are checked only after all
            ' three sets.
            Assert.True(info.WriteSNMPLocation(Ip, Read, Write, "Rack 7, row B").Status)
            Assert.True(info.WriteSNMPContact(Ip, Read, Write, "noc@example.org").Status)
            Assert.True(info.WriteSNMPSysName(Ip, Read, Write, "stand-in-switch").Status)
            Assert.Equal("Rack 7, row B", CStr(info.getSNMP_SysLocation(Ip, Read, Write).Value))
            Assert.Equal("noc@example.org", CStr(info.getSNMP_Syscontact(Ip, Read, Write).Value))
            Assert.Equal("stand-in-switch", CStr(info.getSNMP_SysName(Ip, Read, Write).Value))
        Finally
            info.WriteSNMPSysName(Ip, Read, Write, name)
        End Try
    End Sub

End Class
