Public Class GetSetTests

    Private Const CiscoCpu As String = "1.3.6.1.4.1.9.9.109.1.1.1.1.5.1"
    ''' <summary>
    ''' Served as 360000 TimeTicks, that is 3600 seconds or one hour in hundredths of a second; the
    ''' reads below return this raw number, not a formatted duration.
    ''' </summary>
    Private Const RunningLastChanged As String = "1.3.6.1.4.1.9.9.43.1.1.1.0"

    <Fact>
    Sub TypedGetAndGetNext()
        Dim info As New SNMP_Info
        Dim ifNumber = info.getSNMP_Data(Ip, Read, Write, "1.3.6.1.2.1.2.1.0")
        ' ifNumber must equal the count of interfaces under /sys/class/net.
        Assert.Equal(Interfaces().Count, CInt(ifNumber.Value))
        Assert.Equal("Integer", ifNumber.DataType)
        Dim cpu = info.getSNMP_Data(Ip, Read, Write, CiscoCpu, 2)
        Assert.Equal(17L, cpu.Value)
        Assert.Equal("Gauge32", cpu.DataType)
        ' A getnext on the column OID lands on its first instance, .0, and reports the instance's
        ' OID.
        Dim nextValue = info.getNextSNMP_Data(Ip, Read, Write, "1.3.6.1.4.1.9.9.43.1.1.1")
        Assert.Equal({"360000", "TimeTicks", "1.3.6.1.4.1.9.9.43.1.1.1.0"}, {CStr(nextValue.Value), nextValue.DataType, nextValue.OID})
        ' SNMPv1 has no Counter64, so only version 2 reaches ifHCInOctets.
        Dim hcIn = info.getNextSNMP_Data(Ip, Read, Write, "1.3.6.1.2.1.31.1.1.1.6", 2)
        ' The getnext lands on the lowest ifIndex, which is the first key of the sorted interface
        ' map.
        Assert.Equal({"Counter64", "1.3.6.1.2.1.31.1.1.1.6." & Interfaces().Keys.First()}, {hcIn.DataType, hcIn.OID})
        Assert.Equal("23", info.SNMPGet(Ip, Read, 1, "1.3.6.1.4.1.9.2.1.58.0"))
        Dim data = info.SNMPGetData(Ip, Read, 2, "1.3.6.1.4.1.24681.1.2.2.0")
        ' The QNAP size comes back as the agent's text, unit included, with no conversion.
        Assert.Equal("2048.4 MB", data.Value)
        Assert.Equal("OctetString", data.DataType)
        Assert.Equal(360000L, info.SNMPGetTimeticks(Ip, Read, 1, RunningLastChanged))
    End Sub

    <Fact>
    Sub ManyOidsInOneGetAndColumnsByGetNext()
        Dim info As New SNMP_Info
        Dim values As New ArrayList From {
            New SNMP_Data_Value("1.3.6.1.2.1.1.5.0", SNMP_DataType.SNMP_STR),
            New SNMP_Data_Value(CiscoCpu, SNMP_DataType.SNMP_INT),
            New SNMP_Data_Value(RunningLastChanged, SNMP_DataType.SNMP_TIME, 0)}
        ' All three OIDs go in one v2c get and come back as three varbinds.
        Dim data = info.SNMPGetArray(Ip, Read, 2, values)
        Assert.True(data.Status, data.StatusText)
        Dim vbs As Org.Snmp.Snmp_pp.Vb() = data.Value
        Assert.Equal(3, vbs.Length)
        Dim walk = info.SNMPGetArrayToWalkData(Ip, Read, 1, values)
        ' The same list read with v1 gives each value as text, the TimeTicks as the raw 360000.
        Assert.Equal({Environment.MachineName, "17", "360000"}, walk.Select(Function(w) w.Value))
        Assert.Equal({"OctetString", "Gauge32", "TimeTicks"}, info.SNMPValToWalkData(vbs).Select(Function(w) w.DataType))
        Dim columns As New ArrayList From {
            New SNMP_Data_Value("1.3.6.1.4.1.1588.2.1.1.1.6.2.1.1", SNMP_DataType.SNMP_INT),
            New SNMP_Data_Value("1.3.6.1.4.1.1588.2.1.1.1.6.2.1.12", SNMP_DataType.SNMP_INT)}
        Dim rows = info.SNMPGetNextArray(Ip, Read, 1, columns)
        Assert.Equal(2, rows.Count)
        Assert.Equal("4000000", CType(rows(1), Org.Snmp.Snmp_pp.Vb())(1).Value.ToString())
    End Sub

    <Fact>
    Sub Walks()
        Dim info As New SNMP_Info
        Dim names = Interfaces().Values.ToList()
        ' ifDescr and ifName are both expected to equal the interface names in ifIndex order.
        Assert.Equal(names, info.WalkSubTree(Ip, Read, 1, "1.3.6.1.2.1.2.2.1.2").Select(Function(w) w.Value))
        Assert.Equal(names, info.WalkSubTree2(Ip, Read, 2, "1.3.6.1.2.1.31.1.1.1.1", 3000).Select(Function(w) w.Value))
        Dim whole = info.Walk(Ip, Read, 2)
        Assert.Contains(whole, Function(w) w.OID = "1.3.6.1.2.1.1.2.0" AndAlso w.Value = "1.3.6.1.4.1.8072.3.2.10")
        Assert.Contains(whole, Function(w) w.OID = "1.3.6.1.4.1.9.9.43.1.1.3.0" AndAlso w.Value = "90000")
        ' This machine's objects change between two whole walks: each walk runs to the end of the view
        ' and names each object once, and both give the stand-in's fixed vendor objects alike.
        Dim walked = info.Walk2(Ip, Read, "1.3.6", 2, 3000)
        For Each walk As List(Of SNMP_Walk_Data) In {whole, walked}
            ' Each walk ends with an endOfMibView entry; distinct OIDs number one fewer than
            ' entries because that entry repeats the last object's OID.
            Assert.Equal("endOfMibView", walk.Last().DataType)
            Assert.Equal(walk.Count - 1, walk.Select(Function(w) w.OID).Distinct().Count())
        Next
        Dim vendor = Function(walk As List(Of SNMP_Walk_Data)) walk.Where(Function(w) w.OID.StartsWith("1.3.6.1.4.1.") AndAlso
            Not w.OID.StartsWith("1.3.6.1.4.1.2021.") AndAlso Not w.OID.StartsWith("1.3.6.1.4.1.8072.")).Select(Function(w) w.OID & " " & w.Value).ToList()
        Assert.Equal(vendor(whole), vendor(walked))
        ' A walk from the system group's root stops at the end of that subtree and never reaches
        ' the enterprises branch.
        Dim systemGroup = info.Walk2(Ip, Read, "1.3.6.1.2.1.1", 1, 3000)
        Assert.Contains(systemGroup, Function(w) w.OID = "1.3.6.1.2.1.1.5.0")
        Assert.DoesNotContain(systemGroup, Function(w) w.OID.StartsWith("1.3.6.1.4.1."))
        Dim system = info.WalkToSystemInformation(info.WalkSubTree2(Ip, Read, 1, "1.3.6.1.2.1.1", 3000))
        Assert.Equal("1.3.6.1.4.1.8072.3.2.10", system.SysObjectID)
        Assert.Equal(Environment.MachineName, system.SysName)
    End Sub

    <Fact>
    Sub SetsOfAnyOid()
        Dim info As New SNMP_Info
        Const AdminStatus As String = "1.3.6.1.2.1.2.2.1.7.1000"
        Dim ifAlias = "1.3.6.1.2.1.31.1.1.1.18." & LoopbackIndex()
        Assert.True(info.SNMPSet(Ip, Write, 1, "1.3.6.1.2.1.1.6.0", "Lab 1", SNMP_DataType.String).Status)
        Assert.Equal("Lab 1", info.SNMPGet(Ip, Read, 1, "1.3.6.1.2.1.1.6.0"))
        ' Two values of different types go in one set: an alias string and an integer status.
        Dim pair As New ArrayList From {New SNMP_Data_Value(ifAlias, SNMP_DataType.String, "loop"), New SNMP_Data_Value(AdminStatus, SNMP_DataType.Integer, 2)}
        Assert.True(info.SNMPSetArray(Ip, Write, 2, pair).Status)
        Assert.Equal({"loop", "2"}, {info.SNMPGet(Ip, Read, 2, ifAlias), info.SNMPGet(Ip, Read, 2, AdminStatus)})
        ' A negative Integer32 is accepted in a v1 set and read back as the same integer.
        Dim negative As New ArrayList From {New SNMP_Data_Value(AdminStatus, SNMP_DataType.SNMP_INTEGER32, -70000)}
        Assert.True(info.SNMPSetArray2(Ip, Write, 1, negative).Status)
        Assert.Equal(-70000, info.getSNMP_Data(Ip, Read, Write, AdminStatus).Value)
        ' An empty string is a valid value and clears the alias.
        Dim list As New List(Of SNMP_Data_Value) From {New SNMP_Data_Value(AdminStatus, SNMP_DataType.Int32, 1), New SNMP_Data_Value(ifAlias, SNMP_DataType.String, "")}
        Assert.True(info.SNMPSetArrayList(Ip, list, Cred(2), 3000).Status)
        Assert.Equal({"1", ""}, {info.SNMPGet(Ip, Read, 1, AdminStatus), info.SNMPGet(Ip, Read, 1, ifAlias)})
        ' A refused first value is not hidden by a later one that succeeds.
        list.Insert(0, New SNMP_Data_Value("1.3.6.1.2.1.1.1.0", SNMP_DataType.String, "read-only"))
        ' With the read-only sysDescr first in the list, the whole list set reports failure.
        Assert.False(info.SNMPSetArrayList(Ip, list, Cred(1), 3000).Status)
        Const Speed As String = "1.3.6.1.2.1.2.2.1.5.1000"
        ' A Gauge32 set to 100000000 reads back as that number in text.
        Assert.True(info.SNMPSetArray(Ip, Write, 2, New ArrayList From {New SNMP_Data_Value(Speed, SNMP_DataType.SNMP_GUAGE32, 100000000)}).Status)
        Assert.Equal("100000000", info.SNMPGet(Ip, Read, 1, Speed))
    End Sub

End Class
