''' <summary>The mistakes the jobs check for: each ends in its documented failure value, not a crash.</summary>
Public Class FaultTests

    ''' <summary>
    ''' A short timeout and no retries keep each call against the silent address brief, since every
    ''' request there goes unanswered.
    ''' </summary>
    Private Shared Function Quick() As SNMP_Info
        Return New SNMP_Info With {.SNMP_TimeOut = 200, .SNMP_Retry = 0}
    End Function

    <Fact>
    Sub TargetThatDoesNotAnswer()
        Dim info = Quick()
        Dim errors As New List(Of String)
        Dim uptimeErrors = 0
        Dim inOutFailed As Boolean
        Dim counterText As String = Nothing
        ' The handlers only record what the events carry: error contexts are collected, uptime
        ' failures counted, and the in/out failed flag and counter text keep their last values.
        AddHandler info.ReturnError, Sub(context, message) errors.Add(context)
        AddHandler info.ReturnSNMPUptimeError, Sub() uptimeErrors += 1
        AddHandler info.ReturnSNMPInOut, Sub(time, ip, id, inOctets, outOctets, failed) inOutFailed = failed
        AddHandler info.ReturnSNMPInOutAllCounters, Sub(time, ip, id, inOctets, outOctets, inUcast, inNUcast, inDiscards, inErrors, unknownProtos, outUcast, outNUcast, outDiscards, outErrors, qLen, failed, newUptime, oldUptime, version, hcIn, hcInUcast, hcInNUcast, hcOut, hcOutUcast, hcOutNUcast, admin, oper, lastChange, text, type, speed) counterText = text
        ' An unanswered uptime read returns 0 and raises the uptime error event once, not once per
        ' attempt, since retries are 0.
        Assert.Equal(0L, info.get_snmpuptime(Silent, Read, Write, 200, 0))
        Assert.Equal(1, uptimeErrors)
        ' The WithResponse form reports the same failure as Status False with Value -1.
        Dim uptime = info.get_SNMPUptimeWithResponse(Silent, Read, Write, 200, 0)
        Assert.Equal({"False", "-1"}, {uptime.Status.ToString(), CStr(uptime.Value)})
        Dim descr = info.getSNMP_SysDescr(Silent, Read, Write)
        Assert.False(descr.Status)
        Assert.Contains("timed out", descr.StatusText)
        Assert.False(info.getSNMP_SysDescrV3(Silent, Read, Write, 3).Status)
        info.getSNMP_InOutBytes(Silent, Read, Write, 1)
        Assert.True(inOutFailed)
        ' With no answer, the all-counters event still fires, and its text starts with the
        ' configuration hint rather than an SNMP error.
        info.getSNMP_IfInterfaceCounter(Silent, Read, Write, 1, Date.Now, 1)
        Assert.StartsWith("Check the configuration for the device", counterText)
        ' Each reader below must end in its own failure value (Nothing, 0, an empty list or Status
        ' False) instead of throwing.
        Assert.Null(info.getSNMP_IfIndex(Silent, Read, Write))
        Assert.Null(info.WalkSubTree2(Silent, Read, 2, "1.3.6.1.2.1.1", 200))
        Assert.Equal(0L, info.getSNMPCiscoCPU5Min(Silent, Read, Write, ""))
        Assert.Null(info.DiscoverHostResoucesNetApp(Silent, Read, 2))
        Assert.Empty(info.getCiscoVlanAccessByIfIndex(Silent, Cred(1), 200))
        Assert.Null(info.getSNMP_rttMonCtrlAdminIndex(Silent, Read, 1))
        Assert.Null(info.getLLDPRemoteManAddr(Silent, Cred(2), 200))
        Assert.Null(info.getSNMPipNetToMediaTable(Silent, Read, 1))
        Assert.False(info.SNMPGetArray(Silent, Read, 1, New ArrayList From {New SNMP_Data_Value("1.3.6.1.2.1.1.5.0", SNMP_DataType.SNMP_STR)}, 200, 0).Status)
        ' The collected contexts come from all the calls above, and at least one must name
        ' getSNMP_InterfaceIndexNumber.
        Assert.Contains(errors, Function(e) e.StartsWith("getSNMP_InterfaceIndexNumber - SNMP"))
    End Sub

    <Fact>
    Sub WrongCommunity()
        Dim info = Quick()
        ' A wrong read community fails the read, even though the write community is correct.
        Assert.False(info.getSNMP_SysName(Ip, "wrong", Write).Status)
        ' The read community may not write: the agent answers with an error status.
        Dim written = info.WriteSNMPLocation(Ip, Read, Read, "nowhere")
        Assert.False(written.Status)
        Assert.Contains("SNMP error status", written.StatusText)
    End Sub

    <Fact>
    Sub OidWithNoObjectInV1AndV2c()
        Dim info = Quick()
        Const Missing As String = "1.3.6.1.4.1.99999.1.0"
        ' In SNMPv1 a missing object fails the whole request with error status 2 (noSuchName) for
        ' the first varbind.
        Dim v1 = info.getSNMP_Data(Ip, Read, Write, Missing, 1)
        Assert.Equal({"False", "SNMP error status 2 at index 1"}, {v1.Status.ToString(), v1.StatusText})
        ' In v2c the same OID comes back as a noSuchObject exception in the varbind, so the
        ' request succeeds with a Nothing value.
        Dim v2 = info.getSNMP_Data(Ip, Read, Write, Missing, 2)
        Assert.True(v2.Status)
        Assert.Null(v2.Value)
        Dim walkData = info.SNMPGetData(Ip, Read, 2, Missing)
        ' SNMPGetData keeps the exception's name as the data type and gives no value.
        Assert.Equal({"noSuchObject", Nothing}, {walkData.DataType, walkData.Value})
        ' The v1 error leaves SNMPGetData with Nothing and SNMPGet with an empty string.
        Assert.Null(info.SNMPGetData(Ip, Read, 1, Missing))
        Assert.Equal("", info.SNMPGet(Ip, Read, 1, Missing))
        Assert.Equal("Failed to get Dell iDrac CPU Health", info.getSNMPHWH_Dell_iDrac_CPU(Ip, Cred(1), "9.9").StatusText)
        ' ifIndex 999999 is not in the agent's interface table, so enabling it fails.
        Assert.False(info.EnableSNMPInterface(Ip, Write, 2, 999999).Status)
        Assert.False(info.CopyCiscoConfigToTFTPServer(Ip, Write, 1, "127.0.0.9", "router.cfg").Status)
        ' An absent probe, 99, reports Status False and 100 for data loss, counted as total loss.
        Dim probe = info.readLatestIPSLA_MonitorValue(Ip, Read, 1, 99)
        Assert.Equal({"False", "100"}, {probe.Status.ToString(), probe.DataLoss.ToString()})
        Assert.Null(info.getProcessInfo(Ip, Read, 2, "no-such-process"))
        Dim port As Object() = Nothing
        AddHandler info.ReturnSNMPInOutAllCounters, Sub(time, ip, id, inOctets, outOctets, inUcast, inNUcast, inDiscards, inErrors, unknownProtos, outUcast, outNUcast, outDiscards, outErrors, qLen, failed, newUptime, oldUptime, version, hcIn, hcInUcast, hcInNUcast, hcOut, hcOutUcast, hcOutNUcast, admin, oper, lastChange, text, type, speed) port = {id, failed, text}
        For Each counters As Action In {Sub() info.getSNMP_IfFibreChannelInterfaceCounter(Ip, Read, Write, 9, Date.Now), Sub() info.getSNMP_IfInterfaceCounter(Ip, Read, Write, 9, Date.Now, 1)}
            ' Clearing the capture before each call ensures the assert sees this call's event and
            ' not the previous one.
            port = Nothing
            counters()
            ' Both counter readers on the missing ifIndex 9 raise the event with the failed flag
            ' set, carrying the v1 error text.
            Assert.Equal({9, True}, port.Take(2))
            Assert.StartsWith("SNMP error status 2 at index", CStr(port(2)))
        Next
        Dim notWritable = info.SNMPSet(Ip, Write, 2, "1.3.6.1.2.1.1.1.0", "new description", SNMP_DataType.String)
        ' sysDescr is read-only, so the v2c set gets error status 17 (notWritable) even with the
        ' write community.
        Assert.Equal({"False", "SNMP error status 17 at index 1"}, {notWritable.Status.ToString(), notWritable.StatusText})
    End Sub

    <Fact>
    Sub VersionTheReaderRefuses()
        Dim info = Quick()
        ' Each reader here is asked for SNMPv1 and must refuse it with the same message rather
        ' than query.
        For Each refused In {info.getNetappHostRessourcesStorageUsed(Ip, Read, "1", 1), info.getEqullogicHostRessourcesStorageUsed(Ip, Read, "1", "1.1"),
                             info.getQNAPHostRessourcesStorageUsed(Ip, Read, "1", "1"), info.getSNMPSynologyMemoryUsed(Ip, Read, 1)}
            Assert.False(refused.Status)
            Assert.Contains("SNMP Version 2 or 3 Should be used instead of SNMP Version 1", refused.StatusText)
        Next
    End Sub

    <Fact>
    Sub SetArrayDropsABadValueWhereSetArray2SendsNothing()
        Dim info = Quick()
        Const Location As String = "1.3.6.1.2.1.1.6.0"
        ' The Integer value "up" is not a number: SNMPSetArray drops it and still writes the
        ' location as "first".
        Dim values As New ArrayList From {New SNMP_Data_Value("1.3.6.1.2.1.2.2.1.7.1000", SNMP_DataType.Integer, "up"), New SNMP_Data_Value(Location, SNMP_DataType.String, "first")}
        Assert.True(info.SNMPSetArray(Ip, Write, 1, values).Status)
        Assert.Equal("first", info.SNMPGet(Ip, Read, 1, Location))
        values(1) = New SNMP_Data_Value(Location, SNMP_DataType.String, "second")
        ' SNMPSetArray2 fails on the same bad value, and the unchanged "first" read back shows it
        ' sent none of the list.
        Assert.False(info.SNMPSetArray2(Ip, Write, 1, values).Status)
        Assert.Equal("first", info.SNMPGet(Ip, Read, 1, Location))
    End Sub

    <Fact>
    Sub EnterpriseNameUnknownEmptyAndTooShort()
        Dim info As New SNMP_Info
        ' An empty or unknown enterprise OID gives an empty name, while one shorter than the
        ' enterprises prefix 1.3.6.1.4.1 gives Nothing.
        Assert.Equal("", info.getOIDName(""))
        Assert.Equal("", info.getOIDName("1.3.6.1.4.1.99999.1"))
        Assert.Null(info.getOIDName("1.3.6.1"))
    End Sub

    <Fact>
    Sub QnapStorageUnits()
        Dim info As New SNMP_Info
        ' Units scale by powers of 1024 from KB up to TB, so "1.5 KB" gives 1.5 × 1024 = 1536;
        ' "PB" and a bare number both give 0.
        Assert.Equal({3L << 40, 3L << 30, 3L << 20, 3L << 10, 0L, 0L, 1536L}, {"3 TB", "3 GB", "3 MB", "3 KB", "3 PB", "3", "1.5 KB"}.Select(Function(v) info.QNAP_StorageValue(v)))
    End Sub

End Class
