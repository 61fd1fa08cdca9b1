' Reads a device's interface table over SNMP and, through two further methods, per-interface VLAN
' membership and trunk state. getSNMP_IfIndex first gets the interface index list and the ifNumber
' scalar, then sends one Get per column per interface. getSNMP_IfIndex2 instead walks whole
' columns with WalkSubTree2 and merges the name, alias and high-speed columns onto the interfaces
' by the last OID arc, which is the ifIndex. Both interface methods assign the SnmpTarget defaults
' from _GlobalTimeout and _GlobalRetries first and report failures through the ReturnError event
' rather than throwing. The two VLAN methods raise no event and return whatever rows they built
' before any failure.
Imports System.Net
Imports Org.Snmp
Imports Org.Snmp.Snmp_pp
Imports FGGeneral
Partial Public Class SNMP_Info

    ''' <summary>
    ''' Builds one SNMP_IfIndexOperationalStatus per index returned by getSNMP_IfIndexNumber and
    ''' returns them in that order, or Nothing on any failure or when the device reports no
    ''' interfaces.
    ''' </summary>
    Public Function getSNMP_IfIndex(ByVal ipaddress As String, ByVal readcommunity As String, ByVal writeCommunity As String, Optional ByVal Version As Integer = 1) As ArrayList
        Try
            'Get Defaults into 
            SnmpTarget.DefaultTimeout = _GlobalTimeout
            SnmpTarget.DefaultRetries = _GlobalRetries
            Dim s1 As Snmp_pp.Snmp = Nothing
            Dim interfaces As ArrayList = Nothing
            Dim ifIndexes As ArrayList = New ArrayList()

            Try

                'Get all interfaces
                ifIndexes = Me.getSNMP_InterfaceIndexNumber(ipaddress, readcommunity, writeCommunity, Version)
                ' ReturnError is raised in both branches, here only to report the index count. A
                ' Nothing list does not stop the method: it fails at ifIndexes.Count in the loop
                ' below and ends in the outer Catch.
                If IsNothing(ifIndexes) = True Then
                    RaiseEvent ReturnError("getSNMP_IfIndex - InterfaceNumbers", "NoInterface Numbers")
                Else
                    RaiseEvent ReturnError("getSNMP_IfIndex - InterfaceNumbers", "Interfaces " & ifIndexes.Count)
                End If

                ' Each entry is a column OID to which the interface's index is appended, so every
                ' interface costs 12 Gets. The ifHighSpeed column must stay after the ifSpeed
                ' column, because its Case may overwrite NodeSpeed set earlier.
                Dim arr_ItfStatus As New ArrayList
                arr_ItfStatus.Add("1.3.6.1.2.1.2.2.1.1")
                arr_ItfStatus.Add("1.3.6.1.2.1.2.2.1.2")
                arr_ItfStatus.Add("1.3.6.1.2.1.2.2.1.3")
                arr_ItfStatus.Add("1.3.6.1.2.1.2.2.1.4")
                arr_ItfStatus.Add("1.3.6.1.2.1.2.2.1.5")
                arr_ItfStatus.Add("1.3.6.1.2.1.2.2.1.6")
                arr_ItfStatus.Add("1.3.6.1.2.1.2.2.1.7")
                arr_ItfStatus.Add("1.3.6.1.2.1.2.2.1.8")
                arr_ItfStatus.Add("1.3.6.1.2.1.2.2.1.9")
                arr_ItfStatus.Add("1.3.6.1.2.1.31.1.1.1.1")
                arr_ItfStatus.Add("1.3.6.1.2.1.31.1.1.1.18")
                arr_ItfStatus.Add("1.3.6.1.2.1.31.1.1.1.15")

                'Snmp 
                'Get Object to SNMP
                s1 = New Snmp_pp.Snmp(False)
                Dim a1 As New Snmp_pp.UdpAddress(ipaddress)
                ' Any Version other than 2, including 3, is sent as SNMP v1.
                Dim v1 As Snmp_pp.SnmpVersion

                'Check Version
                Select Case Version
                    Case 1
                        v1 = Snmp_pp.SnmpVersion.Ver1
                    Case 2
                        v1 = Snmp_pp.SnmpVersion.Ver2
                    Case Else
                        v1 = Snmp_pp.SnmpVersion.Ver1
                End Select 'version

                'Set Target
                Dim t As New Snmp_pp.CTarget(a1, v1, readcommunity, writeCommunity)

                ' Gets the ifNumber scalar, which only decides whether the per-interface loop runs
                ' at all.
                Dim oid1 As New Snmp_pp.Oid("1.3.6.1.2.1.2.1.0")
                Dim p1 As New Snmp_pp.Pdu(Snmp_pp.PduType.Get, oid1)
                Dim SnmpResult1 As Snmp_pp.Pdu = Nothing
                Try
                    SnmpResult1 = s1.Invoke(p1, t)
                Catch ex1 As Exception
                    RaiseEvent ReturnError("getSNMP_IfIndex - snmpget", ex1.Message)
                End Try

                ' If the Get above failed, SnmpResult1 is still Nothing, so this line throws and
                ' the outer Catch returns Nothing.
                Dim ifNumberVb As Snmp_pp.Vb = SnmpResult1.Vbs(0)
                Dim ifNumberSyntax As Snmp_pp.SnmpSyntax = ifNumberVb.Value
                ' The loop count comes from ifIndexes, not from this value. When ifNumber is 0,
                ' interfaces stays Nothing and Nothing is returned.
                Dim ifNumber As Snmp_pp.SnmpInt32 = ifNumberSyntax
                'If NoInterfaces > 0 then get an array of names
                If ifNumber.Value > 0 Then
                    interfaces = New ArrayList

                    For i = 0 To ifIndexes.Count - 1
                        Dim u As New SNMP_IfIndexOperationalStatus
                        u.InterfaceType = SNMP_InterfaceType.SNMPLegacy
                        Dim intNum As Integer = ifIndexes.Item(i)
                        For j = 0 To arr_ItfStatus.Count - 1
                            ' For ifIndex 3 and the ifDescr column this requests
                            ' "1.3.6.1.2.1.2.2.1.2.3".
                            Dim val As String = arr_ItfStatus(j) & "." & intNum
                            Dim oid As New Snmp_pp.Oid(val)
                            Dim p As New Snmp_pp.Pdu(Snmp_pp.PduType.Get, oid)
                            Dim SnmpResult As Snmp_pp.Pdu
                            Dim vv As Object = Nothing
                            Try
                                SnmpResult = s1.Invoke(p, t)
                                Dim resultVb As Snmp_pp.Vb = SnmpResult.Vbs(0)
                                Dim syntax As Snmp_pp.SnmpSyntax = resultVb.Value
                                ' Counters, gauges and time ticks become Int64, Integer syntax
                                ' becomes Int32, and addresses and strings become text, so the
                                ' assignments below can convert vv.
                                Select Case syntax.SmiSyntax
                                    Case Snmp_pp.SmiSyntax.Counter32
                                        Dim i32 As Snmp_pp.Counter32 = syntax
                                        vv = i32.ValueAsInt64
                                    Case Snmp_pp.SmiSyntax.Counter64
                                        Dim i64 As Snmp_pp.Counter64 = syntax
                                        vv = i64.ValueAsInt64
                                    Case Snmp_pp.SmiSyntax.Gauge32
                                        Dim i32 As Snmp_pp.Gauge32 = syntax
                                        vv = i32.ValueAsInt64
                                    Case Snmp_pp.SmiSyntax.Integer
                                        Dim i32 As Snmp_pp.SnmpInt32 = syntax
                                        vv = i32.Value
                                    Case Snmp_pp.SmiSyntax.IpAddress
                                        Dim ip As Snmp_pp.IpAddress = syntax
                                        vv = ip.ToString
                                    Case Snmp_pp.SmiSyntax.OctetString
                                        Dim s As Snmp_pp.OctetStr = syntax
                                        ' Only the physical-address column is formatted as
                                        ' colon-separated hex. Hex omits the leading zero, so
                                        ' bytes 0, 26, 43 give "0", "1A", "2B", padded to
                                        ' "00:1A:2B".
                                        If arr_ItfStatus(j) = "1.3.6.1.2.1.2.2.1.6" Then
                                            Dim addr As Byte() = s.Bytes
                                            vv = ""
                                            Dim octet As String = ""
                                            If addr.Length > 0 Then
                                                For k As Integer = 0 To addr.Length - 1
                                                    octet = Hex(addr(k))
                                                    If octet.Length <> 2 Then
                                                        octet = "0" & octet
                                                    End If
                                                    vv = vv & octet & ":"
                                                Next
                                                ' Drops the colon left after the last octet.
                                                vv = Left(vv, Len(vv) - 1)
                                            Else
                                                vv = ""
                                            End If
                                        Else
                                            vv = s.ToString
                                        End If

                                    Case Snmp_pp.SmiSyntax.TimeTicks
                                        Dim ticks As Snmp_pp.TimeTicks = syntax
                                        vv = ticks.ValueAsInt64
                                    ' Opaque, NsapAddress and any other syntax leave vv as
                                    ' Nothing, so that column gets 0, Nothing or an empty name.
                                    Case Snmp_pp.SmiSyntax.Opaque
                                    Case Snmp_pp.SmiSyntax.NsapAddress
                                    Case Else

                                End Select
                            Catch ex1 As Exception
                                ' After a failed Get, vv is Nothing. Numeric columns then convert
                                ' it to 0 and text columns to Nothing, so the interface is kept.
                                vv = Nothing
                            End Try
                            ' Maps the result to a field by the column OID, not by position in the
                            ' list.
                            Select Case CStr(arr_ItfStatus(j))
                                Case "1.3.6.1.2.1.2.2.1.1"
                                    u.NodeIndex = CType(vv, Long)
                                Case "1.3.6.1.2.1.2.2.1.2"
                                    u.NodeDescr = CStr(vv)
                                Case "1.3.6.1.2.1.2.2.1.3"
                                    u.NodeType = CType(vv, Integer)
                                Case "1.3.6.1.2.1.2.2.1.4"
                                    u.NodeMTU = CType(vv, Integer)
                                Case "1.3.6.1.2.1.2.2.1.5"
                                    u.NodeSpeed = CType(vv, Long)
                                Case "1.3.6.1.2.1.2.2.1.6"
                                    u.NodePhysAddress = CStr(vv)

                                Case "1.3.6.1.2.1.2.2.1.7"
                                    u.NodeAdminStatus = CType(vv, Integer)
                                Case "1.3.6.1.2.1.2.2.1.8"
                                    u.NodeOperStatus = CType(vv, Integer)
                                Case "1.3.6.1.2.1.2.2.1.9"
                                    ' The time ticks value is stored as its decimal text.
                                    u.NodeLastChange = CStr(vv)
                                Case "1.3.6.1.2.1.31.1.1.1.1"
                                    If IsNothing(vv) = False Then
                                        u.NodeIfName = CType(vv, String)
                                    Else
                                        u.NodeIfName = ""
                                    End If
                                Case "1.3.6.1.2.1.31.1.1.1.18"
                                    If IsNothing(vv) = False Then
                                        u.NodeIfAlias = CType(vv, String)
                                    Else
                                        u.NodeIfAlias = ""
                                    End If
                                Case "1.3.6.1.2.1.31.1.1.1.15"
                                    ' ifHighSpeed is in Mbit/s. Below 100, including Nothing,
                                    ' which converts to 0, the ifSpeed value is kept. Otherwise
                                    ' 1000 becomes 1,000,000,000 bit/s.
                                    If CType(vv, Long) < 100 Then
                                    Else
                                        u.NodeSpeed = CType(vv, Long) * 1000000
                                    End If
                                Case Else
                            End Select
                            ' Cleared so no value can carry over into the next column's Get.
                            vv = Nothing
                        Next
                        interfaces.Add(u)
                    Next
                End If
                p1 = Nothing
                SnmpResult1 = Nothing
                ifNumberVb = Nothing
                ifNumberSyntax = Nothing
                ' The Finally block still runs after this Return and disposes s1.
                Return interfaces
            Catch ex As Exception
                RaiseEvent ReturnError("Error in getSNMP_IfIndex - SNMP " & ipaddress, ex.Message)
                ' s1 is set to Nothing here, so the Finally block does not dispose it a second
                ' time.
                If IsNothing(s1) = False Then
                    s1.Dispose()
                    s1 = Nothing
                End If
            Finally
                If IsNothing(s1) = False Then
                    s1.Dispose()
                    s1 = Nothing
                End If
            End Try
            ' Reached only after the inner Catch has handled an exception.
            Return Nothing
        Catch ex As Exception
            RaiseEvent ReturnError("Error in getSNMP_IfIndex - Generel " & ipaddress, ex.Message)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Builds the interface list from walked columns. It returns an empty list when the ifEntry
    ''' walk gives Nothing, and Nothing only when WalkToInterface does or an error escapes the inner
    ''' Try blocks.
    ''' </summary>
    Public Function getSNMP_IfIndex2(ByVal ipaddress As String, ByVal readcommunity As String, ByVal writeCommunity As String, Optional ByVal Version As Integer = 1) As List(Of SNMP_IfIndexOperationalStatus)

        Dim list_IfInterfaces As New List(Of SNMP_IfIndexOperationalStatus)
        Dim list_IfEntry As New List(Of SNMP_Walk_Data)
        Dim list_IfName As New List(Of SNMP_Walk_Data)
        Dim list_IfAlias As New List(Of SNMP_Walk_Data)
        Dim list_IfHighSpeed As New List(Of SNMP_Walk_Data)

        Try
            'Get Defaults into 
            SnmpTarget.DefaultTimeout = _GlobalTimeout
            SnmpTarget.DefaultRetries = _GlobalRetries

            ' list_IfEntry holds the whole ifEntry table walk (all columns), which WalkToInterface
            ' turns into the interface objects. When this walk returns Nothing, the result stays
            ' the empty list created above.
            list_IfEntry = WalkSubTree2(ipaddress, readcommunity, Version, "1.3.6.1.2.1.2.2.1", 5000, 161)

            ' Each of these walks may return Nothing independently, and each later pass checks its
            ' own list. The write community is not passed to the walks.
            list_IfName = WalkSubTree2(ipaddress, readcommunity, Version, "1.3.6.1.2.1.31.1.1.1.1", 5000, 161)
            list_IfHighSpeed = WalkSubTree2(ipaddress, readcommunity, Version, "1.3.6.1.2.1.31.1.1.1.15", 5000, 161)
            list_IfAlias = WalkSubTree2(ipaddress, readcommunity, Version, "1.3.6.1.2.1.31.1.1.1.18", 5000, 161)

            ' WalkToInterface must run first, since the name, alias and speed passes only update
            ' interfaces already in list_IfInterfaces.
            If Not IsNothing(list_IfEntry) Then
                list_IfInterfaces = WalkToInterface(list_IfEntry)
                If IsNothing(list_IfInterfaces) = True Then
                    RaiseEvent ReturnError("Error in getSNMP_IfIndex2 - IfInterfaces " & ipaddress, " no data in IfInterfaces")
                    Return Nothing
                End If
            End If
            Try
                If Not IsNothing(list_IfName) Then
                    list_IfInterfaces = WalkIfNameToInterface(list_IfInterfaces, list_IfName)
                Else
                    ' Without an ifName walk, the trimmed ifDescr stands in as the name.
                    ' Interfaces with an empty description keep whatever name WalkToInterface gave
                    ' them.
                    For Each oInterface In list_IfInterfaces
                        If Not String.IsNullOrEmpty(oInterface.NodeDescr) Then
                            oInterface.NodeIfName = oInterface.NodeDescr.Trim
                        End If
                    Next
                End If
            Catch ex As Exception
                RaiseEvent ReturnError("Error in getSNMP_IfIndex2 - WalkIfName " & ipaddress, ex.Message)
            End Try
            Try
                If Not IsNothing(list_IfAlias) Then
                    For Each oItf In list_IfAlias
                        ' The ifIndex is the last arc of the returned OID, so
                        ' ".1.3.6.1.2.1.31.1.1.1.18.5" updates the interface whose NodeIndex is 5.
                        ' Rows with no matching interface are ignored.
                        Dim OID() As String = Split(oItf.OID, ".")
                        Dim IfIndex2 As Long = CLng(OID(OID.Length - 1))
                        Dim oSNMP_IfIndexOperationalStatus = list_IfInterfaces.Find(Function(oStatus) oStatus.NodeIndex = IfIndex2)
                        If Not IsNothing(oSNMP_IfIndexOperationalStatus) Then
                            ' A row whose Value is Nothing throws here. That ends the alias pass,
                            ' but aliases set so far are kept and the method still returns the
                            ' list.
                            If Not String.IsNullOrEmpty(oItf.Value.ToString) Then
                                oSNMP_IfIndexOperationalStatus.NodeIfAlias = oItf.Value.ToString
                            Else
                                oSNMP_IfIndexOperationalStatus.NodeIfAlias = ""
                            End If
                        End If
                    Next
                End If
            Catch ex As Exception
                RaiseEvent ReturnError("Error in getSNMP_IfIndex2 - WalkIfAlias " & ipaddress, ex.Message)
            End Try


            Try
                If Not IsNothing(list_IfHighSpeed) Then
                    For Each oItf In list_IfHighSpeed
                        Dim OID() As String = Split(oItf.OID, ".")
                        Dim IfIndex2 As Long = CLng(OID(OID.Length - 1))
                        ' A row with no matching interface is skipped.
                        Dim oSNMP_IfIndexOperationalStatus = list_IfInterfaces.Find(Function(oStatus) oStatus.NodeIndex = IfIndex2)


                        ' OrElse makes sure the value is only converted when a matching interface
                        ' exists. The 100 threshold and Mbit/s scaling are the same as in
                        ' getSNMP_IfIndex.
                        If IsNothing(oSNMP_IfIndexOperationalStatus) OrElse CType(oItf.Value, Long) < 100 Then
                        Else
                            oSNMP_IfIndexOperationalStatus.NodeSpeed = CType(oItf.Value, Long) * 1000000
                        End If
                    Next
                End If
            Catch ex As Exception
                RaiseEvent ReturnError("Error in getSNMP_IfIndex2 - WalkHighSpeed " & ipaddress, ex.Message)
            End Try
            ' Each merge pass has its own Try, so a failure in one still returns the list with the
            ' other passes applied.
            Return list_IfInterfaces
        Catch ex As Exception
            RaiseEvent ReturnError("Error in getSNMP_IfIndex2 - Generel " & ipaddress, ex.Message)
            Return Nothing
        Finally
            ' Only the walk lists are cleared. The returned list_IfInterfaces is left intact.
            If Not IsNothing(list_IfEntry) Then list_IfEntry.Clear()
            list_IfEntry = Nothing

            If Not IsNothing(list_IfAlias) Then list_IfAlias.Clear()
            list_IfAlias = Nothing

            If Not IsNothing(list_IfHighSpeed) Then list_IfHighSpeed.Clear()
            list_IfHighSpeed = Nothing

            If Not IsNothing(list_IfName) Then list_IfName.Clear()
            list_IfName = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Walks one column and returns one SNMP_InterfaceAccess per row, with IfIndex from the OID's
    ''' last arc and the VLAN id from the value. On any error it returns the rows collected so far.
    ''' </summary>
    Public Function getCiscoVlanAccessByIfIndex(ByVal ip As String, ByVal Cred As DeviceCredential, ByVal Timeout As Integer) As List(Of FGGeneral.SNMP_InterfaceAccess)
        'Init
        Dim oOIDList As New List(Of SNMP_Walk_Data)
        Dim oList As New List(Of SNMP_InterfaceAccess)
        Try

            ' The Timeout argument and port 161 go to WalkSubTree2, and only the read community of
            ' Cred is used.
            oOIDList = WalkSubTree2(ip, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.9.9.68.1.2.2.1.2", Timeout, 161)

            ' If the walk returns Nothing, this loop throws, and the Catch returns the still-empty
            ' list.
            For Each OID In oOIDList

                Dim oVlanItf As New FGGeneral.SNMP_InterfaceAccess

                ' Strips a leading dot from the OID stored in the walk row itself, so the row is
                ' changed in place.
                If OID.OID.StartsWith(".") = True Then OID.OID = Right(OID.OID, OID.OID.Length - 1)

                Dim arr As String() = Split(OID.OID, ".")

                ' The index is parsed as Long and then narrowed to Integer. A non-numeric arc or
                ' one beyond Integer range throws and ends the loop with the partial list.
                Dim lngIndex As Long = CType(arr(arr.Length - 1), Long)

                oVlanItf.IfIndex = CType(lngIndex, Integer)
                ' The walked value must convert to Integer. Otherwise the loop stops there and
                ' earlier rows are returned.
                oVlanItf.VlaNId = CType(OID.Value, Integer)

                oList.Add(oVlanItf)
            Next

            Return oList
        Catch ex As Exception

            ' No event is raised, so callers cannot tell a failed walk from an empty one.
            Return oList
        Finally
            ' Clearing oList here does not affect the caller, because the Return value was already
            ' taken.
            oOIDList = Nothing
            oList = Nothing
        End Try


    End Function

    ''' <summary>
    ''' Walks one column and returns one SNMP_InterfaceTrunkState per row, keyed by the OID's last
    ''' arc. It handles errors like getCiscoVlanAccessByIfIndex.
    ''' </summary>
    Public Function getCiscoVlanTrunkStatusByIfIndex(ByVal ip As String, ByVal Cred As DeviceCredential, ByVal Timeout As Integer) As List(Of FGGeneral.SNMP_InterfaceTrunkState)
        'Init
        Dim oOIDList As New List(Of SNMP_Walk_Data)
        Dim oList As New List(Of SNMP_InterfaceTrunkState)
        Try

            oOIDList = WalkSubTree2(ip, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.9.9.46.1.6.1.1.14", Timeout, 161)

            For Each OID In oOIDList

                Dim oVlanItf As New SNMP_InterfaceTrunkState

                If OID.OID.StartsWith(".") = True Then OID.OID = Right(OID.OID, OID.OID.Length - 1)

                Dim arr As String() = Split(OID.OID, ".")

                ' Parsed straight to Integer, so an index outside Integer range throws and returns
                ' the rows collected so far.
                Dim intIndex As Integer = CType(arr(arr.Length - 1), Integer)

                oVlanItf.IfIndex = intIndex

                ' Only values equal to Trunking or NotTrunking keep their meaning. Every other
                ' number maps to Undefined, and a value that does not convert to Integer throws.
                Select Case CType(OID.Value, Integer)
                    Case FGGeneral.Interface_TrunkState.Trunking
                        oVlanItf.TrunkState = FGGeneral.Interface_TrunkState.Trunking
                    Case FGGeneral.Interface_TrunkState.NotTrunking
                        oVlanItf.TrunkState = FGGeneral.Interface_TrunkState.NotTrunking
                    Case Else
                        oVlanItf.TrunkState = FGGeneral.Interface_TrunkState.Undefined
                End Select

                oList.Add(oVlanItf)
            Next

            Return oList
        Catch ex As Exception

            Return oList
        Finally
            oOIDList = Nothing
            oList = Nothing
        End Try


    End Function



End Class
