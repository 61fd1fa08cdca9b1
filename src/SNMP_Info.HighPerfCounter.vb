' Polls one interface of an SNMPv2 device for its status, speed and 64-bit traffic and error
' counters, and hands the results back through events rather than a return value. A single session
' sends one GET per OID. Each reply is converted by its SMI type into a plain value, which is then
' copied into an SNMP_IfIndexOperationalStatus record according to its OID string. After the loop,
' the speed may be replaced by a second query through getSNMP_IfHighSpeed, and the whole record is
' raised in one ReturnSNMPInOutAllCounters event. Failures are reported through ReturnError and
' through a status text in that final event, and the function always returns Nothing.
Imports Org.Snmp.Snmp_pp

Partial Public Class SNMP_Info


    ''' <summary>
    ''' Ifinterface is appended as the instance suffix of every OID, so it has to be the interface's
    ''' index on the device. MonitorTime and InterfaceType are passed through unchanged to the
    ''' result event.
    ''' </summary>
    Public Function getSNMP_IfInterfaceHighPerfCounter(ByVal ipaddress As String, ByVal readcommunity As String, ByVal writeCommunity As String, Ifinterface As Integer, ByVal MonitorTime As Date, Optional ByVal OldUptime As Long = 0, Optional InterfaceType As Integer = 0) As String

        Try
            ' Timeout and retry defaults come from class-level settings and are assigned before
            ' the target below is created.
            SnmpTarget.DefaultTimeout = _GlobalTimeout

            SnmpTarget.DefaultRetries = _GlobalRetries
            Dim oSnmp As Snmp = Nothing
            ' Holds the full OID currently being queried. It is declared outside the inner Try so
            ' that every catch block, including the outer one, can name the OID that was in
            ' flight.
            Dim sy As String = ""
            ' Keeps only the most recent error message, which becomes the status text of the
            ' result event when any OID failed.
            Dim errseen As String = ""

            Try

                ' Set by any failed OID and never cleared, so one failure marks the whole poll as
                ' failed while the loop still queries the remaining OIDs.
                Dim ErrorHappend As Boolean = False
                ' Column OIDs without an instance suffix. Values are routed later by OID string,
                ' not by position, so the order only decides the sequence of requests.
                Dim SnmpString As New ArrayList
                SnmpString.Add("1.3.6.1.2.1.2.2.1.5")       'IfSpeed
                SnmpString.Add("1.3.6.1.2.1.2.2.1.7")       'IfAdminStatus
                SnmpString.Add("1.3.6.1.2.1.2.2.1.8")       'IfOperStatus
                SnmpString.Add("1.3.6.1.2.1.2.2.1.9")       'IfLastChange
                SnmpString.Add("1.3.6.1.2.1.31.1.1.1.6")    'IfHCInOctets
                SnmpString.Add("1.3.6.1.2.1.31.1.1.1.7")    'IfHCInUcastPkts
                SnmpString.Add("1.3.6.1.2.1.31.1.1.1.9")    'IfHCInBroadcastPkts
                SnmpString.Add("1.3.6.1.2.1.2.2.1.13")      'IfInDiscards
                SnmpString.Add("1.3.6.1.2.1.2.2.1.14")      'IfInErrors
                SnmpString.Add("1.3.6.1.2.1.31.1.1.1.10")   'IfHCOutOctets
                SnmpString.Add("1.3.6.1.2.1.31.1.1.1.11")   'IfHCOutUcastPkts
                SnmpString.Add("1.3.6.1.2.1.31.1.1.1.13")   'IfHCOutBroadcastPkts
                SnmpString.Add("1.3.6.1.2.1.2.2.1.19")      'IfOutDiscards
                SnmpString.Add("1.3.6.1.2.1.2.2.1.20")      'IfOutErrors
                SnmpString.Add("1.3.6.1.2.1.2.2.1.22")      'IfSpecific

                oSnmp = New Snmp(False)

                Dim peerAddress As Address
                peerAddress = New UdpAddress(ipaddress)
                Dim ver As SnmpVersion
                ver = SnmpVersion.Ver2
                ' SNMPv2 target carrying both communities; every GET in the loop goes through it.
                Dim sParams As CTarget = New CTarget(peerAddress, ver, readcommunity, writeCommunity)

                Dim SnmpResults As New ArrayList


                Dim i As Integer
                ' Collects the converted values. Fields whose OIDs are not in SnmpString are never
                ' written by this method.
                Dim SnmpMib As New FGGeneral.SNMP_IfIndexOperationalStatus
                Dim y As Integer = Ifinterface
                For i = 0 To SnmpString.Count - 1
                    ' Example: with Ifinterface 3, the first request is for 1.3.6.1.2.1.2.2.1.5.3.
                    sy = SnmpString(i) & "." & y
                    Dim snmpOid As Oid
                    snmpOid = New Oid(sy)

                    Dim snmpVb As Vb
                    snmpVb = New Vb(snmpOid)
                    Dim pdu As Pdu
                    ' Each OID gets its own single-varbind GET, so an error costs only that OID's
                    ' value and the loop carries on.
                    pdu = New Pdu(PduType.Get, snmpOid)
                    Dim Result As Pdu
                    Dim SnmpDaten As Vb
                    Dim SnmpData As SnmpSyntax
                    ' Declared with an initializer inside the loop, so it starts as Nothing on
                    ' every pass and stays Nothing when no branch below assigns it.
                    Dim WertALL As Object = Nothing
                    Try
                        'snmp Daten einsammeln
                        Result = oSnmp.Invoke(pdu, sParams)
                        ' Only the first varbind is read, matching the single OID placed in the
                        ' request.
                        SnmpDaten = Result.Vbs(0)
                        SnmpData = SnmpDaten.Value

                        ' Unsigned 32-bit types are widened with ValueAsInt64 so the later CLng
                        ' cannot overflow, while Counter64 keeps its raw value for CULng. Opaque,
                        ' NsapAddress and any unlisted syntax leave WertALL as Nothing.
                        Select Case SnmpData.SmiSyntax
                            Case SmiSyntax.Counter32
                                Dim number As Counter32 = SnmpData
                                WertALL = number.ValueAsInt64

                            Case SmiSyntax.Counter64
                                Dim number As Counter64 = SnmpData
                                WertALL = number.Value

                            Case SmiSyntax.Gauge32
                                Dim number As Gauge32 = SnmpData
                                WertALL = number.ValueAsInt64

                            Case SmiSyntax.Integer
                                Dim number As SnmpInt32 = SnmpData
                                WertALL = number.Value

                            Case SmiSyntax.IpAddress
                                Dim number As IpAddress = SnmpData
                                WertALL = number.ToString

                            Case SmiSyntax.OctetString
                                Dim number As OctetStr = SnmpData
                                ' Byte-wise formatting applies only to the IfPhysAddress column.
                                ' For example, bytes 0x0A, 0x1B and 0xFF build "0A:1B:FF:", and
                                ' the trailing colon is cut afterwards.
                                If SnmpString(i) = "1.3.6.1.2.1.2.2.1.6" Then
                                    Dim myByte As Byte() = number.Bytes
                                    WertALL = ""
                                    Dim mystring As String = ""
                                    For by As Integer = 0 To myByte.Length - 1
                                        mystring = Hex(myByte(by))
                                        ' Hex drops leading zeros, so a single-digit result such
                                        ' as "A" is padded to "0A".
                                        If mystring.Length <> 2 Then mystring = "0" & mystring
                                        WertALL = WertALL & mystring & ":"
                                    Next
                                    ' Removes the final colon appended by the loop.
                                    WertALL = Left(CStr(WertALL), Len(WertALL) - 1)
                                Else
                                    WertALL = number.ToString
                                End If
                            Case SmiSyntax.TimeTicks
                                Dim number As TimeTicks = SnmpData
                                WertALL = number.ValueAsInt64
                            Case SmiSyntax.Opaque
                                'used to provide the capability to pass arbitrary ASN.1 syntax.
                                'The encoded value is an octet string.

                            Case SmiSyntax.NsapAddress

                        End Select
                    Catch exx As SnmpClassException
                        ' A timeout is reported with the community and access hint. Every other
                        ' status is reported with the library message only.
                        If exx.Status = Snmp_ppStatus.SNMP_CLASS_TIMEOUT Then
                            RaiseEvent ReturnError("Error in getSNMP_IfInterfaceHighPerfCounter -" & ipaddress, "Check the configuration for the device, the community name is wrong or the server is not allowed to query the device " & exx.Message)
                            RaiseEvent ReturnError("Error in getSNMP_IfInterfaceHighPerfCounter -" & ipaddress, "OID = " & sy)

                            ' Only the last error survives here; earlier OID errors are visible
                            ' only through the ReturnError events.
                            errseen = "Check the configuration for the device, the community name is wrong or the server is not allowed to query the device " & exx.Message
                        Else
                            RaiseEvent ReturnError("Error in getSNMP_IfInterfaceHighPerfCounter -" & ipaddress, exx.Message)
                            RaiseEvent ReturnError("Error in getSNMP_IfInterfaceHighPerfCounter -" & ipaddress, "OID = " & sy)
                            errseen = exx.Message

                        End If

                        ErrorHappend = True
                        ' Reset so the routing step below converts Nothing into a default rather
                        ' than a partial value.
                        WertALL = Nothing
                    Catch ex As Exception
                        ' Any other exception, such as a failed cast of the reply value, is
                        ' reported the same way and also marks the poll as failed.
                        RaiseEvent ReturnError("Error in getSNMP_IfInterfaceHighPerfCounter -" & ipaddress, ex.Message)
                        RaiseEvent ReturnError("Error in getSNMP_IfInterfaceHighPerfCounter -" & ipaddress, "OID = " & sy)
                        errseen = ex.Message
                        ErrorHappend = True

                    End Try

                    ' Routes the value into the record by OID string. CLng, CInt and CULng turn
                    ' Nothing into 0, and CStr turns it into Nothing, so a failed OID stores a
                    ' default instead of throwing. Cases whose OIDs are not in SnmpString never
                    ' match on this path.
                    Select Case SnmpString(i)
                        Case "1.3.6.1.2.1.2.2.1.1"  'ifIndex
                            SnmpMib.NodeIndex = CLng(WertALL)
                        Case "1.3.6.1.2.1.2.2.1.2"  'IfDescr
                            SnmpMib.NodeDescr = CStr(WertALL)
                        Case "1.3.6.1.2.1.2.2.1.3"  'ifType
                            SnmpMib.NodeType = CInt(WertALL)
                        Case "1.3.6.1.2.1.2.2.1.4"      'ifMtu  -  size of the largest packet which can be sent/received on the interface, specified in octets
                            SnmpMib.NodeMTU = CInt(WertALL)
                        Case "1.3.6.1.2.1.2.2.1.5"  'IfSpeed
                            SnmpMib.NodeSpeed = CLng(WertALL)
                        Case "1.3.6.1.2.1.2.2.1.6"  'IfPhysAddress
                            SnmpMib.NodePhysAddress = CStr(WertALL)
                        Case "1.3.6.1.2.1.2.2.1.7"  'ifAdminStatus
                            SnmpMib.NodeAdminStatus = CInt(WertALL)
                        Case "1.3.6.1.2.1.2.2.1.8"  'IfOperStatus
                            SnmpMib.NodeOperStatus = CInt(WertALL)
                        Case "1.3.6.1.2.1.2.2.1.9"  'IfLastChange
                            ' Stored as text of the TimeTicks count; for example, 123456 becomes
                            ' "123456".
                            SnmpMib.NodeLastChange = CStr(WertALL)
                        Case "1.3.6.1.2.1.2.2.1.10"    'IfInOctets
                            SnmpMib.NodeIfInOctets = CLng(WertALL)
                        Case "1.3.6.1.2.1.2.2.1.11"    'IfInUcastPkts
                            SnmpMib.NodeIfInUcastPkts = CLng(WertALL)
                        Case "1.3.6.1.2.1.2.2.1.12"    'IfInNUcastPkts
                            SnmpMib.NodeIfInNUcastPkts = CLng(WertALL)
                        Case "1.3.6.1.2.1.2.2.1.13"
                            SnmpMib.NodeIfInDiscards = CLng(WertALL)
                        Case "1.3.6.1.2.1.2.2.1.14"
                            SnmpMib.NodeIfInErrors = CLng(WertALL)
                        Case "1.3.6.1.2.1.2.2.1.15"
                            SnmpMib.NodeIfInUnknownProtos = CLng(WertALL)
                        Case "1.3.6.1.2.1.2.2.1.16"    'IfOutOctets
                            SnmpMib.NodeIfOutOctets = CLng(WertALL)
                        Case "1.3.6.1.2.1.2.2.1.17"    'IfOutUcastPkts
                            SnmpMib.NodeIfOutUcastPkts = CLng(WertALL)
                        Case "1.3.6.1.2.1.2.2.1.18"    'IfOutNUcastPkts
                            SnmpMib.NodeIfOutNUcastPkts = CLng(WertALL)
                        Case "1.3.6.1.2.1.2.2.1.19"
                            SnmpMib.NodeIfOutDiscards = CLng(WertALL)
                        Case "1.3.6.1.2.1.2.2.1.20"
                            SnmpMib.NodeIfOutErrors = CLng(WertALL)

                        Case "1.3.6.1.2.1.2.2.1.21"
                            SnmpMib.NodeIfOutQlen = CLng(WertALL)

                        Case "1.3.6.1.2.1.2.2.1.22"
                            SnmpMib.NodeIfSpecific = CLng(WertALL)

                        Case "1.3.6.1.2.1.31.1.1.1.6"   'IfHCInOctets  
                            ' CULng keeps 64-bit counter values above Long.MaxValue intact.
                            SnmpMib.NodeIfHCInOctets = CULng(WertALL)

                        Case "1.3.6.1.2.1.31.1.1.1.7"   'IfHCInUcastPkts
                            SnmpMib.NodeIfHCInUcastPkts = CULng(WertALL)

                        Case "1.3.6.1.2.1.31.1.1.1.8"   'IfHCInMulticastPkts
                            SnmpMib.NodeIfHCInNUcastPkts = CULng(WertALL)

                        Case "1.3.6.1.2.1.31.1.1.1.9"   'IfHCInBroadcastPkts
                            ' The multicast and broadcast cases write the same non-unicast field.
                            ' Only the broadcast OID is requested, so this field ends up holding
                            ' the broadcast count.
                            SnmpMib.NodeIfHCInNUcastPkts = CULng(WertALL)

                        Case "1.3.6.1.2.1.31.1.1.1.10"  'IfHCOutOctets
                            SnmpMib.NodeIfHCOutOctets = CULng(WertALL)

                        Case "1.3.6.1.2.1.31.1.1.1.11"  'IfHCOutUcastPkts
                            SnmpMib.NodeIfHCOutUcastPkts = CULng(WertALL)

                        Case "1.3.6.1.2.1.31.1.1.1.12"  'IfHCOutMulticastPkts
                            SnmpMib.NodeIfHCOutNUcastPkts = CULng(WertALL)

                        Case "1.3.6.1.2.1.31.1.1.1.13"  'IfHCOutBroadcastPkts
                            ' As on the inbound side, only the broadcast OID is requested, so the
                            ' outbound non-unicast field holds the broadcast count.
                            SnmpMib.NodeIfHCOutNUcastPkts = CULng(WertALL)


                    End Select
                    WertALL = Nothing
                Next
                Dim checkspeed As FGGeneral.SNMP_Data
                ' Runs only when ifSpeed exceeds 100, so a failed ifSpeed read, which leaves the
                ' field at 0, skips the extra query.
                If SnmpMib.NodeSpeed > 100 Then
                    checkspeed = Me.getSNMP_IfHighSpeed(ipaddress, readcommunity, 2, Ifinterface, _GlobalTimeout)
                    If Not IsNothing(checkspeed) Then
                        ' A reply of at least 100 replaces the speed with that value times
                        ' 1,000,000; for example, 10000 gives 10,000,000,000. A smaller or missing
                        ' reply keeps the ifSpeed reading.
                        If CLng(checkspeed.Value) >= 100 Then
                            SnmpMib.NodeSpeed = CLng(checkspeed.Value) * 1000000
                        End If
                    End If
                End If

                With SnmpMib
                    ' The two raises differ only in the status text: "Ok" when every OID
                    ' succeeded, otherwise the last captured error. The 32-bit counter fields are
                    ' passed as well, but this method never fills them, so they carry the record's
                    ' starting values.
                    If ErrorHappend = False Then
                        RaiseEvent ReturnSNMPInOutAllCounters(MonitorTime, ipaddress, Ifinterface, .NodeIfInOctets, .NodeIfOutOctets, .NodeIfInUcastPkts, .NodeIfInNUcastPkts, .NodeIfInDiscards, .NodeIfInErrors, .NodeIfInUnknownProtos, .NodeIfOutUcastPkts, .NodeIfOutNUcastPkts, .NodeIfOutDiscards, .NodeIfOutErrors, .NodeIfOutQlen, ErrorHappend, 0, 0, 2, .NodeIfHCInOctets, .NodeIfHCInUcastPkts, .NodeIfHCInNUcastPkts, .NodeIfHCOutOctets, .NodeIfHCOutUcastPkts, .NodeIfHCOutNUcastPkts, .NodeAdminStatus, .NodeOperStatus, .NodeLastChange, "Ok", InterfaceType, .NodeSpeed)
                    ElseIf ErrorHappend = True Then
                        RaiseEvent ReturnSNMPInOutAllCounters(MonitorTime, ipaddress, Ifinterface, .NodeIfInOctets, .NodeIfOutOctets, .NodeIfInUcastPkts, .NodeIfInNUcastPkts, .NodeIfInDiscards, .NodeIfInErrors, .NodeIfInUnknownProtos, .NodeIfOutUcastPkts, .NodeIfOutNUcastPkts, .NodeIfOutDiscards, .NodeIfOutErrors, .NodeIfOutQlen, ErrorHappend, 0, 0, 2, .NodeIfHCInOctets, .NodeIfHCInUcastPkts, .NodeIfHCInNUcastPkts, .NodeIfHCOutOctets, .NodeIfHCOutUcastPkts, .NodeIfHCOutNUcastPkts, .NodeAdminStatus, .NodeOperStatus, .NodeLastChange, errseen, InterfaceType, .NodeSpeed)
                    End If
                End With


            Catch ex As Exception
                ' Reached for failures outside the per-OID handling, such as building the address
                ' or target or the speed check. No result event is raised on this path.
                RaiseEvent ReturnError("Error in getSNMP_IfInterfaceHighPerfCounter - SNMP " & ipaddress, ex.Message)
                RaiseEvent ReturnError("Error in getSNMP_IfInterfaceHighPerfCounter - SNMP " & ipaddress, " Oid = " & sy)
                If Not IsNothing(oSnmp) Then
                    ' Disposed and set to Nothing here so that the Finally block does not dispose
                    ' the session a second time.
                    oSnmp.Dispose()
                    oSnmp = Nothing
                End If
            Finally
                ' Releases the session on the success path.
                If Not IsNothing(oSnmp) Then
                    oSnmp.Dispose()
                    oSnmp = Nothing
                End If
            End Try
            ' Results travel only through events; this and the outer handler both return Nothing.
            Return Nothing
        Catch ex As Exception
            ' Catches anything outside the inner Try, including the timeout and retry assignments.
            RaiseEvent ReturnError("Error in getSNMP_IfInterfaceHighPerfCounter - Generel " & ipaddress, ex.Message)
            Return Nothing
        End Try
    End Function
End Class
