' Reads per-interface data from a network device over SNMP, appending the caller's interface index
' to every OID it queries. getSNMP_CiscoTrunkVLANS and getSNMP_IfHighSpeed go through the class
' helpers SNMPGetArrayToWalkData and SNMPGetData, while getSNMP_IfIndexStatus opens its own Snmp
' agent and issues one Get per OID. Failures are absorbed rather than thrown: the trunk query
' yields Nothing, the speed query returns an SNMP_Data with Status False, and the status query
' raises ReturnError and returns Nothing. The status query also overwrites the class-level
' SnmpTarget timeout and retry defaults from _GlobalTimeout and _GlobalRetries on every call.
Imports Org.Snmp
Imports Org.Snmp.Snmp_pp

Imports FGGeneral

Partial Public Class SNMP_Info

    ''' <summary>
    ''' Fetches four OctetString values for one interface in a single helper call and copies their
    ''' raw contents into the VLANS, VLANS2K, VLANS3K and VLANS4K fields of the result.
    ''' </summary>
    Public Function getSNMP_CiscoTrunkVLANS(ByVal Ipaddress As String, ByVal Cred As DeviceCredential, ByVal IfInterface As Integer, ByVal timeout As Integer) As SNMP_TrunkVLANS
        '.1.3.6.1.4.1.9.9.46.1.6.1.1.4
        '.1.3.6.1.4.1.9.9.46.1.6.1.1.17
        '.1.3.6.1.4.1.9.9.46.1.6.1.1.18
        '.1.3.6.1.4.1.9.9.46.1.6.1.1.19
        Dim FINALCiscoVLANS As New SNMP_TrunkVLANS
        ' Any exception is swallowed by the empty Catch, and because no Return runs on that path
        ' the function yields Nothing.
        Try

            Dim CiscoVLANS As SNMP_Data_Value
            Dim CiscoString As New ArrayList
            ' The order of the four Add calls fixes the positions 0 to 3 that are read back from
            ' CiscoWalk below.
            CiscoVLANS = New SNMP_Data_Value("1.3.6.1.4.1.9.9.46.1.6.1.1.4." & IfInterface, SNMP_DataType.sNMPString, Nothing)
            CiscoString.Add(CiscoVLANS)
            CiscoVLANS = New SNMP_Data_Value("1.3.6.1.4.1.9.9.46.1.6.1.1.17." & IfInterface, SNMP_DataType.sNMPString, Nothing)
            CiscoString.Add(CiscoVLANS)
            CiscoVLANS = New SNMP_Data_Value("1.3.6.1.4.1.9.9.46.1.6.1.1.18." & IfInterface, SNMP_DataType.sNMPString, Nothing)
            CiscoString.Add(CiscoVLANS)
            CiscoVLANS = New SNMP_Data_Value("1.3.6.1.4.1.9.9.46.1.6.1.1.19." & IfInterface, SNMP_DataType.sNMPString, Nothing)
            CiscoString.Add(CiscoVLANS)

            Dim CiscoWalk As List(Of SNMP_Walk_Data)

            ' Community and protocol version come from Cred, so the caller's credential object
            ' selects how the device is queried.
            CiscoWalk = SNMPGetArrayToWalkData(Ipaddress, Cred.CommunityRead, Cred.ProtocolVersion, CiscoString, timeout, 3)

            If Not IsNothing(CiscoWalk) Then
                ' The indexing assumes the helper returned at least four entries in request order.
                ' With fewer entries the indexing throws and the call returns Nothing through the
                ' Catch.
                FINALCiscoVLANS.VLANS = CiscoWalk(0).Raw
                FINALCiscoVLANS.VLANS2K = CiscoWalk(1).Raw
                FINALCiscoVLANS.VLANS3K = CiscoWalk(2).Raw
                FINALCiscoVLANS.VLANS4K = CiscoWalk(3).Raw
            End If

            ' The returned reference is taken before Finally runs, so clearing the local in
            ' Finally does not affect what the caller receives.
            Return FINALCiscoVLANS
        Catch ex As Exception

        Finally
            FINALCiscoVLANS = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads one Gauge32 value for the interface and wraps it in SNMP_Data. On success Status is
    ''' True and Value holds the reading.
    ''' </summary>
    Public Function getSNMP_IfHighSpeed(ByVal ipaddress As String, ByVal readcommunity As String, ByVal version As Integer, ByVal IfInterface As Integer, ByVal timeout As Integer) As SNMP_Data
        Dim Returnvalue As New SNMP_Data
        Dim Cisco_IfHighSpeed As SNMP_Walk_Data

        Try
            Dim IfHighSpeedOID As String = "1.3.6.1.2.1.31.1.1.1.15." & IfInterface
            ' The OID is the fixed column plus the index, e.g. IfInterface 12 gives
            ' "1.3.6.1.2.1.31.1.1.1.15.12".
            Cisco_IfHighSpeed = SNMPGetData(ipaddress, readcommunity, version, IfHighSpeedOID, timeout)

            If Not IsNothing(Cisco_IfHighSpeed) Then
                ' The type is compared as text, so any reply whose DataType string is not exactly
                ' "Gauge32" is treated as a failure.
                If Cisco_IfHighSpeed.DataType = "Gauge32" Then
                    Returnvalue.Status = True
                    ' StatusText carries the value's text on success and "FALSE" otherwise, so
                    ' callers should test Status rather than the text.
                    Returnvalue.StatusText = Cisco_IfHighSpeed.Value.ToString()
                    Returnvalue.Value = Cisco_IfHighSpeed.Value


                Else
                    Returnvalue.Status = False
                    Returnvalue.StatusText = "FALSE"
                End If

            Else
                Returnvalue.Status = False
                Returnvalue.StatusText = "FALSE"
            End If

            Return Returnvalue
        Catch ex As Exception
            ' Exceptions produce the same failure shape as a missing or mistyped reply.
            Returnvalue.Status = False
            Returnvalue.StatusText = "FALSE"
            Return Returnvalue
        Finally
            Cisco_IfHighSpeed = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds an SNMP_IfIndexOperationalStatus by reading twelve columns for one interface with
    ''' separate Gets. Version defaults to 1 and IfInterface to 0.
    ''' </summary>
    Public Function getSNMP_IfIndexStatus(ByVal ipaddress As String, ByVal readcommunity As String, Optional ByVal Version As Integer = 1, Optional ByVal IfInterface As Integer = 0) As SNMP_IfIndexOperationalStatus
        '1.3.6.1.2.1.2.2.1.8
        Try
            ' These are set through the type name, so they change the defaults for every target
            ' created afterwards, not just this call.
            SnmpTarget.DefaultTimeout = _GlobalTimeout
            SnmpTarget.DefaultRetries = _GlobalRetries
            Dim agent As Snmp_pp.Snmp = Nothing
            Try

                Dim CiscoOIDCommands As ArrayList = New ArrayList
                ' List order matters. The last entry's handling below can overwrite NodeSpeed,
                ' which was set by an earlier entry.
                CiscoOIDCommands.Add("1.3.6.1.2.1.2.2.1.1")
                CiscoOIDCommands.Add("1.3.6.1.2.1.2.2.1.2")
                CiscoOIDCommands.Add("1.3.6.1.2.1.2.2.1.3")
                CiscoOIDCommands.Add("1.3.6.1.2.1.2.2.1.4")
                CiscoOIDCommands.Add("1.3.6.1.2.1.2.2.1.5")
                CiscoOIDCommands.Add("1.3.6.1.2.1.2.2.1.6")
                CiscoOIDCommands.Add("1.3.6.1.2.1.2.2.1.7")
                CiscoOIDCommands.Add("1.3.6.1.2.1.2.2.1.8")
                CiscoOIDCommands.Add("1.3.6.1.2.1.2.2.1.9")
                CiscoOIDCommands.Add("1.3.6.1.2.1.31.1.1.1.1")
                CiscoOIDCommands.Add("1.3.6.1.2.1.31.1.1.1.18")
                CiscoOIDCommands.Add("1.3.6.1.2.1.31.1.1.1.15")

                ' The agent is disposed either in the inner Catch or in the Finally, whichever
                ' runs first with it still set.
                agent = New Snmp(False)

                Dim ip_address As New UdpAddress(ipaddress)
                Dim VersionSystem As Snmp_pp.SnmpVersion
                ' Only 1 and 2 are recognised; any other Version, e.g. 3, falls back to Ver1.
                Select Case Version
                    Case 1
                        VersionSystem = Snmp_pp.SnmpVersion.Ver1
                    Case 2
                        VersionSystem = Snmp_pp.SnmpVersion.Ver2
                    Case Else
                        VersionSystem = Snmp_pp.SnmpVersion.Ver1
                End Select
                ' readcommunity is passed for both community arguments of the target.
                Dim target As New CTarget(ip_address, VersionSystem, readcommunity, readcommunity)
                Dim ifNumberOid As New Oid("1.3.6.1.2.1.2.1.0")
                Dim ifNumberPdu As New Pdu(PduType.Get, ifNumberOid)
                Dim result1 As Pdu = Nothing
                Try
                    result1 = agent.Invoke(ifNumberPdu, target)
                Catch ex As Exception
                    Throw
                End Try

                ' The ifNumber Get gates the whole query. If it failed, or its value is not an
                ' SnmpInt32, the Catch below raises ReturnError with that error and returns
                ' Nothing.
                Dim nextVb As Vb = result1.Vbs(0)
                Dim value As SnmpSyntax = nextVb.Value
                Dim numberOfInterfaces As SnmpInt32 = CType(value, SnmpInt32)

                Dim FinalIfIndexDetail As New SNMP_IfIndexOperationalStatus
                FinalIfIndexDetail.InterfaceType = SNMP_InterfaceType.SNMPLegacy
                For x As Integer = 0 To CiscoOIDCommands.Count - 1
                    ' Each column gets the interface index appended, e.g. column
                    ' "1.3.6.1.2.1.2.2.1.2" with IfInterface 5 becomes "1.3.6.1.2.1.2.2.1.2.5".
                    Dim FinalOIDNode As String = CiscoOIDCommands.Item(x) & "." & IfInterface
                    Dim oid2 As New Oid(FinalOIDNode)
                    Dim pdu2 As New Pdu(PduType.Get, oid2)
                    Dim result2 As Pdu
                    Dim Nodevalue As Object = Nothing

                    Try
                        result2 = agent.Invoke(pdu2, target)
                        Dim nextVb2 As Vb = result2.Vbs(0)
                        Dim value2 As SnmpSyntax = nextVb2.Value
                        ' Numeric syntaxes become Int64 or the Int32 value, IpAddress becomes its
                        ' string form, and OctetString is either hex-formatted or converted to
                        ' text.
                        Select Case value2.SmiSyntax
                            Case SmiSyntax.Counter32
                                Dim CiscoNodevalue As Snmp_pp.Counter32
                                CiscoNodevalue = CType(value2, Counter32)
                                Nodevalue = CiscoNodevalue.ValueAsInt64
                            Case SmiSyntax.Counter64
                                Dim CiscoNodevalue As Snmp_pp.Counter64
                                CiscoNodevalue = CType(value2, Counter64)
                                Nodevalue = CiscoNodevalue.ValueAsInt64
                            Case SmiSyntax.Gauge32
                                Dim CiscoNodevalue As Snmp_pp.Gauge32
                                CiscoNodevalue = CType(value2, Gauge32)
                                Nodevalue = CiscoNodevalue.ValueAsInt64
                            Case SmiSyntax.Integer
                                Dim CiscoNodevalue As Snmp_pp.SnmpInt32
                                CiscoNodevalue = CType(value2, SnmpInt32)
                                Nodevalue = CiscoNodevalue.Value
                            Case SmiSyntax.IpAddress
                                Dim CiscoNodevalue As Snmp_pp.IpAddress
                                CiscoNodevalue = CType(value2, IpAddress)
                                Nodevalue = CiscoNodevalue.ToString
                            Case SmiSyntax.OctetString
                                Dim CiscoNodevalue As Snmp_pp.OctetStr
                                CiscoNodevalue = CType(value2, OctetStr)

                                ' For this one column the bytes are rendered as two-digit
                                ' uppercase hex joined by colons; bytes 0A 1B 2C give "0A:1B:2C".
                                If CiscoOIDCommands.Item(x) = "1.3.6.1.2.1.2.2.1.6" Then
                                    Dim b() As Byte = CiscoNodevalue.Bytes
                                    Nodevalue = ""
                                    Dim hexByte As String = ""
                                    If b.Length > 0 Then
                                        For i As Integer = 0 To b.Length - 1
                                            hexByte = Hex(b(i))
                                            ' Hex drops leading zeros, so a byte of 5 gives "5"
                                            ' and is padded to "05".
                                            If hexByte.Length <> 2 Then hexByte = "0" & hexByte
                                            Nodevalue = Nodevalue & hexByte & ":"
                                        Next
                                        ' Removes the trailing colon left by the loop; the Else
                                        ' branch covers a zero-length value, where there is
                                        ' nothing to trim.
                                        Nodevalue = Left(CStr(Nodevalue), Len(Nodevalue) - 1)
                                    Else
                                        Nodevalue = ""
                                    End If
                                Else
                                    Nodevalue = CiscoNodevalue.ToString

                                End If
                            Case SmiSyntax.TimeTicks
                                Dim CiscoNodevalue As Snmp_pp.TimeTicks
                                CiscoNodevalue = CType(value2, TimeTicks)
                                Nodevalue = CiscoNodevalue.ValueAsInt64
                            ' Opaque and NsapAddress leave Nodevalue as Nothing, as does any
                            ' syntax not listed.
                            Case SmiSyntax.Opaque

                            Case SmiSyntax.NsapAddress


                        End Select

                    Catch ex As Exception
                        ' A failed Get for one column does not abort the loop; the column is
                        ' simply treated as having no value.
                        Nodevalue = Nothing
                    End Try
                    ' CType(Nothing, Long) and CType(Nothing, Integer) give 0, but ToString on
                    ' Nothing throws. A missing value for any column read with ToString therefore
                    ' ends in the inner Catch, and the whole call returns Nothing.
                    Select Case CStr(CiscoOIDCommands.Item(x))
                        Case "1.3.6.1.2.1.2.2.1.1"
                            FinalIfIndexDetail.NodeIndex = CType(Nodevalue, Long)
                        Case "1.3.6.1.2.1.2.2.1.2"
                            FinalIfIndexDetail.NodeDescr = Nodevalue.ToString
                        Case "1.3.6.1.2.1.2.2.1.3"
                            FinalIfIndexDetail.NodeType = CType(Nodevalue, Integer)
                        Case "1.3.6.1.2.1.2.2.1.4"
                            FinalIfIndexDetail.NodeMTU = CType(Nodevalue, Integer)
                        Case "1.3.6.1.2.1.2.2.1.5"
                            FinalIfIndexDetail.NodeSpeed = CType(Nodevalue, Long)
                        Case "1.3.6.1.2.1.2.2.1.6"
                            FinalIfIndexDetail.NodePhysAddress = Nodevalue.ToString
                        Case "1.3.6.1.2.1.2.2.1.7"
                            FinalIfIndexDetail.NodeAdminStatus = CType(Nodevalue, Integer)
                        Case "1.3.6.1.2.1.2.2.1.8"
                            FinalIfIndexDetail.NodeOperStatus = CType(Nodevalue, Integer)
                        Case "1.3.6.1.2.1.2.2.1.9"
                            FinalIfIndexDetail.NodeLastChange = Nodevalue.ToString
                        Case "1.3.6.1.2.1.31.1.1.1.1"
                            If Not IsNothing(Nodevalue) Then
                                FinalIfIndexDetail.NodeIfName = CType(Nodevalue, String)
                            Else
                                FinalIfIndexDetail.NodeIfName = ""
                            End If
                        Case "1.3.6.1.2.1.31.1.1.1.18"
                            If Not IsNothing(Nodevalue) Then
                                FinalIfIndexDetail.NodeIfAlias = CType(Nodevalue, String)
                            Else
                                FinalIfIndexDetail.NodeIfAlias = ""
                            End If
                        Case "1.3.6.1.2.1.31.1.1.1.15"
                            ' The reading is in megabits per second and replaces NodeSpeed only
                            ' from 100 upward. For example, 1000 becomes 1,000,000,000, while 40
                            ' leaves the earlier NodeSpeed in place.
                            If CType(Nodevalue, Long) >= 100 Then
                                FinalIfIndexDetail.NodeSpeed = CType(Nodevalue, Long) * 1000000
                            End If

                    End Select
                    ' Cleared so a value from one column cannot leak into the next iteration.
                    Nodevalue = Nothing
                Next

                ifNumberPdu = Nothing
                result1 = Nothing
                nextVb = Nothing
                value = Nothing

                ' The Finally still runs after this Return and disposes the agent.
                Return FinalIfIndexDetail

            Catch ex As Exception
                RaiseEvent ReturnError("Error in getSNMP_IfIndexStatus - SNMP " & ipaddress, ex.Message)

                ' Setting agent to Nothing here keeps the Finally from disposing it a second time.
                If Not IsNothing(agent) Then
                    agent.Dispose()
                    agent = Nothing
                End If

            Finally

                If Not IsNothing(agent) Then
                    agent.Dispose()
                    agent = Nothing
                End If

            End Try
            ' Reached only after the inner Catch has handled an error.
            Return Nothing

        Catch ex As Exception
            ' Catches errors raised outside the inner Try, such as those from setting the target
            ' defaults. It reports them with a "Generel" prefix to tell them apart from SNMP
            ' errors.
            RaiseEvent ReturnError("Error in getSNMP_IfIndexStatus - Generel " & ipaddress, ex.Message)
            Return Nothing
        End Try
    End Function
End Class
