' Collects SNMP interface counters, interface index lists and rttMon control-table rows from
' network devices, and hands results back mostly through the ReturnSNMPInOutAllCounters and
' ReturnError events of SNMP_Info. Counter results reach the event in one of two ways: a network
' agent forwards an SNMP_IfIndexOperationalStatus it has already filled, or a fibre channel port
' is read here in one SNMPGetArray call. The index and rttMon functions each open their own
' Snmp_pp session. They may first read ifNumber, then walk a table with GetNext requests until a
' returned OID leaves the starting subtree, and then dispose the session. Before building a target
' they copy _GlobalTimeout and _GlobalRetries into the shared Snmp_pp defaults, so those fields
' must be set before any call. Failures raise ReturnError and the functions return Nothing or the
' Integer default instead of throwing.
Imports FGGeneral
Imports Org.Snmp

Partial Public Class SNMP_Info

    ''' <summary>
    ''' Procedure used by NetworkAgents to return their results
    ''' </summary>
    ''' <param name="ipaddress"></param>
    ''' <param name="ifinterface"></param>
    ''' <param name="monitortime"></param>
    ''' <param name="NetworkInterface"></param>
    ''' <param name="SNMPQueryFailed"></param>
    Public Sub ReturnSNMPInOutAllCountersNetworkAgent(ByVal ipaddress As String, ByVal ifinterface As Integer, ByVal monitortime As DateTime, ByVal NetworkInterface As SNMP_IfIndexOperationalStatus, ByVal SNMPQueryFailed As Boolean, ByVal InterfaceType As Integer, ByVal StatusText As String)
        ' Any exception is swallowed with no event raised, so a caller that sees neither a result
        ' nor an error cannot tell which happened.
        Try
            With NetworkInterface
                ' The two branches differ only in the failure flag and the status text: a success
                ' always reports "Ok", while a failure passes on whatever text the agent supplied.
                ' All counters come straight from NetworkInterface in both cases.
                If SNMPQueryFailed = False Then
                    RaiseEvent ReturnSNMPInOutAllCounters(monitortime, ipaddress, ifinterface,
                                                               .NodeIfInOctets, .NodeIfOutOctets,
                                                               .NodeIfInUcastPkts, .NodeIfInNUcastPkts,
                                                               .NodeIfInDiscards, .NodeIfInErrors,
                                                               .NodeIfInUnknownProtos, .NodeIfOutUcastPkts,
                                                               .NodeIfOutNUcastPkts, .NodeIfOutDiscards,
                                                               .NodeIfOutErrors, .NodeIfOutQlen,
                                                               False, 0, 0, 2,
                                                               .NodeIfHCInOctets, .NodeIfHCInUcastPkts, .NodeIfHCInNUcastPkts, .NodeIfHCOutOctets,
                                                               .NodeIfHCOutUcastPkts, .NodeIfHCOutNUcastPkts,
                                                               .NodeAdminStatus, .NodeOperStatus, .NodeLastChange, "Ok", InterfaceType, .NodeSpeed)
                ElseIf SNMPQueryFailed = True Then
                    ' On failure the counters are still taken from NetworkInterface, so listeners
                    ' must check the True flag rather than trust the values.
                    RaiseEvent ReturnSNMPInOutAllCounters(monitortime, ipaddress, ifinterface,
                                                               .NodeIfInOctets, .NodeIfOutOctets,
                                                               .NodeIfInUcastPkts, .NodeIfInNUcastPkts,
                                                               .NodeIfInDiscards, .NodeIfInErrors,
                                                               .NodeIfInUnknownProtos, .NodeIfOutUcastPkts,
                                                               .NodeIfOutNUcastPkts, .NodeIfOutDiscards,
                                                               .NodeIfOutErrors, .NodeIfOutQlen,
                                                               True, 0, 0, 2,
                                                               .NodeIfHCInOctets, .NodeIfHCInUcastPkts, .NodeIfHCInNUcastPkts, .NodeIfHCOutOctets,
                                                               .NodeIfHCOutUcastPkts, .NodeIfHCOutNUcastPkts,
                                                               .NodeAdminStatus, .NodeOperStatus, .NodeLastChange, StatusText, InterfaceType, .NodeSpeed)
                End If

            End With


        Catch ex As Exception

        End Try

    End Sub

    ' '' Brocade SNMP Stuff

    ''' <summary>
    ''' Returns values for a specific FiberChannelInterface
    ''' </summary>
    ''' <param name="ipaddress">IP-Adress</param>
    ''' <param name="readcommunity">Public</param>
    ''' <param name="writeCommunity">Private</param>
    ''' <param name="Ifinterface">The Interface to request its valu</param>
    ''' <remarks></remarks>
    Public Sub getSNMP_IfFibreChannelInterfaceCounter(ByVal ipaddress As String, ByVal readcommunity As String, ByVal writeCommunity As String, ByVal Ifinterface As Integer, ByVal MonitorTime As Date, _
    Optional ByVal OldUptime As Long = 0, Optional ByVal InterfaceType As Integer = 0)

        Try

            ' The values SNMPGetArray returns are read back by position, so the order of Add calls
            ' below fixes which index holds which column. Inserting an OID shifts every Value(n)
            ' read further down.
            Dim oids As New ArrayList
            Dim onevalue As SNMP_Data_Value
            '1.3.6.1.4.1.1588.2.1.1.1.6.2.1.1.<ifindex>   = Name
            '1.3.6.1.4.1.1588.2.1.1.1.6.2.1.4.<ifindex>   = ifOperStatus
            '1.3.6.1.4.1.1588.2.1.1.1.6.2.1.5.<ifindex>   = ifAdminStatus
            '1.3.6.1.4.1.1588.2.1.1.1.6.2.1.12.<ifindex>  = Octets recived
            '1.3.6.1.4.1.1588.2.1.1.1.6.2.1.11.<ifindex>  = Octets sent
            '1.3.6.1.4.1.1588.2.1.1.1.6.2.1.18.<ifindex>  = packets recived
            '1.3.6.1.4.1.1588.2.1.1.1.6.2.1.30.<ifindex>  = packets sent

            ' Get the Description via array, because there are maybe gaps in the interfaces
            onevalue = New SNMP_Data_Value("1.3.6.1.4.1.1588.2.1.1.1.6.2.1.1." & Ifinterface, SNMP_DataType.OBJECT_STRING, Nothing) ' Description
            ' Each OID is the column OID with the interface number appended, for example
            ' Ifinterface 3 gives "...6.2.1.1.3".
            oids.Add(onevalue)

            onevalue = New SNMP_Data_Value("1.3.6.1.4.1.1588.2.1.1.1.6.2.1.4." & Ifinterface, SNMP_DataType.OBJECT_STRING, Nothing) ' oper status
            oids.Add(onevalue)

            onevalue = New SNMP_Data_Value("1.3.6.1.4.1.1588.2.1.1.1.6.2.1.5." & Ifinterface, SNMP_DataType.OBJECT_STRING, Nothing) ' admin status
            oids.Add(onevalue)

            onevalue = New SNMP_Data_Value("1.3.6.1.4.1.1588.2.1.1.1.6.2.1.12." & Ifinterface, SNMP_DataType.OBJECT_COUNTER, Nothing) ' recived data in Octets
            oids.Add(onevalue)

            onevalue = New SNMP_Data_Value("1.3.6.1.4.1.1588.2.1.1.1.6.2.1.11." & Ifinterface, SNMP_DataType.OBJECT_COUNTER, Nothing) ' sent data in Octets
            oids.Add(onevalue)

            onevalue = New SNMP_Data_Value("1.3.6.1.4.1.1588.2.1.1.1.6.2.1.18." & Ifinterface, SNMP_DataType.OBJECT_COUNTER, Nothing) ' recived packets
            oids.Add(onevalue)

            onevalue = New SNMP_Data_Value("1.3.6.1.4.1.1588.2.1.1.1.6.2.1.30." & Ifinterface, SNMP_DataType.OBJECT_COUNTER, Nothing) ' sent packets
            oids.Add(onevalue)

            Dim bc As New SNMP_Data
            ' The OIDs go out as one request. With a Nothing result no event is raised at all.
            ' With Status False the failure event carries bc.StatusText.
            bc = SNMPGetArray(ipaddress, readcommunity, 1, oids, 3000, 3)

            Dim ifindextemp As New SNMP_IfIndexOperationalStatus

            If IsNothing(bc) = False Then
                If bc.Status = True Then
                    ' Extract the values
                    ifindextemp.NodeDescr = "Data Port-" & bc.Value(0).Value.ToString
                    ' Admin status is Value(2) and oper status is Value(1), which matches the
                    ' order in which the OIDs were added, not the order of these assignments.
                    ifindextemp.NodeAdminStatus = CInt(bc.Value(2).Value.ToString)
                    ifindextemp.NodeOperStatus = CInt(bc.Value(1).Value.ToString)
                    ifindextemp.NodeIfInOctets = CLng(bc.Value(3).Value.ToString)
                    ifindextemp.NodeIfOutOctets = CLng(bc.Value(4).Value.ToString)
                    ' The packet counts are stored in the NUcast fields. The Ucast, discard,
                    ' error, queue-length and HC fields are never set here and go out as a new
                    ' SNMP_IfIndexOperationalStatus leaves them.
                    ifindextemp.NodeIfInNUcastPkts = CLng(bc.Value(5).Value.ToString)
                    ifindextemp.NodeIfOutNUcastPkts = CLng(bc.Value(6).Value.ToString)

                    ' The interface type argument is always SNMP_InterfaceType.FiberChannel, and
                    ' the numeric argument after the flag is 1, where the network-agent path
                    ' passes 2.
                    RaiseEvent ReturnSNMPInOutAllCounters(MonitorTime, ipaddress, Ifinterface,
                                                               ifindextemp.NodeIfInOctets, ifindextemp.NodeIfOutOctets,
                                                               ifindextemp.NodeIfInUcastPkts, ifindextemp.NodeIfInNUcastPkts,
                                                               ifindextemp.NodeIfInDiscards, ifindextemp.NodeIfInErrors,
                                                               ifindextemp.NodeIfInUnknownProtos, ifindextemp.NodeIfOutUcastPkts,
                                                               ifindextemp.NodeIfOutNUcastPkts, ifindextemp.NodeIfOutDiscards,
                                                               ifindextemp.NodeIfOutErrors, ifindextemp.NodeIfOutQlen,
                                                               False, 0, 0, 1,
                                                               ifindextemp.NodeIfHCInOctets, ifindextemp.NodeIfHCInUcastPkts, ifindextemp.NodeIfHCInNUcastPkts, ifindextemp.NodeIfHCOutOctets,
                                                               ifindextemp.NodeIfHCOutUcastPkts, ifindextemp.NodeIfHCOutNUcastPkts,
                                                               ifindextemp.NodeAdminStatus, ifindextemp.NodeOperStatus, ifindextemp.NodeLastChange, "OK", SNMP_InterfaceType.FiberChannel, ifindextemp.NodeSpeed)

                Else
                    ' Nothing was copied into ifindextemp on this path, so every counter carries
                    ' the object's initial values and only the True flag and bc.StatusText hold
                    ' real information.
                    RaiseEvent ReturnSNMPInOutAllCounters(MonitorTime, ipaddress, Ifinterface,
                                                               ifindextemp.NodeIfInOctets, ifindextemp.NodeIfOutOctets,
                                                               ifindextemp.NodeIfInUcastPkts, ifindextemp.NodeIfInNUcastPkts,
                                                               ifindextemp.NodeIfInDiscards, ifindextemp.NodeIfInErrors,
                                                               ifindextemp.NodeIfInUnknownProtos, ifindextemp.NodeIfOutUcastPkts,
                                                               ifindextemp.NodeIfInNUcastPkts, ifindextemp.NodeIfOutDiscards,
                                                               ifindextemp.NodeIfOutErrors, ifindextemp.NodeIfOutQlen,
                                                               True, 0, 0, 1,
                                                               ifindextemp.NodeIfHCInOctets, ifindextemp.NodeIfHCInUcastPkts, ifindextemp.NodeIfHCInNUcastPkts, ifindextemp.NodeIfHCOutOctets,
                                                               ifindextemp.NodeIfHCOutUcastPkts, ifindextemp.NodeIfHCOutNUcastPkts,
                                                               ifindextemp.NodeAdminStatus, ifindextemp.NodeOperStatus, ifindextemp.NodeLastChange, bc.StatusText, SNMP_InterfaceType.FiberChannel, ifindextemp.NodeSpeed)
                End If
            End If

        Catch ex As Exception
            ' A conversion failure also lands here, for example a non-numeric status string given
            ' to CInt. No counter event is raised in that case.
            RaiseEvent ReturnError("Error in getSNMP_IfFibreInterfaceCounter - SNMP " & ipaddress, ex.Message)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Returns the number of available interfaces of a given node
    ''' </summary>
    ''' <remarks></remarks>
    ''' <returns></returns>
    Public Function getSNMP_InterfaceCount(ByVal ipaddress As String, ByVal readcommunity As String, ByVal writecommunity As String) As Integer

        Try

            ' DefaultTimeout and DefaultRetries are accessed on the SnmpTarget type, so they are
            ' shared settings: they apply to targets created afterwards by any caller, not just
            ' this one.
            Snmp_pp.SnmpTarget.DefaultTimeout = _GlobalTimeout
            Snmp_pp.SnmpTarget.DefaultRetries = _GlobalRetries

            ' Decalre Adapter object
            Dim SnmpToolkit As Snmp_pp.Snmp = Nothing
            ' The session is created outside the inner Try. If the constructor throws, the outer
            ' handler reports it and the function returns 0.
            SnmpToolkit = New Snmp_pp.Snmp(False)


            Try

                Dim target As Snmp_pp.Address = New Snmp_pp.UdpAddress(ipaddress)
                Dim version As Snmp_pp.SnmpVersion = Snmp_pp.SnmpVersion.Ver1
                ' An SNMPv1 target is always used here, whatever the device supports. The write
                ' community is passed but only Get and GetNext requests are sent.
                Dim comTarget As Snmp_pp.SnmpTarget = New Snmp_pp.CTarget(target, version, readcommunity, writecommunity)

                Dim oid As Snmp_pp.Oid = New Snmp_pp.Oid("1.3.6.1.2.1.2.1.0")

                ' Get count of Ifinterfaces
                Dim vb As New Snmp_pp.Vb(oid)
                ' The first request is a single Get of ifNumber.0. Its value is put into
                ' valuesnmpint32 and is the return value only if the walk below reads no row.
                Dim pdu As New Snmp_pp.Pdu(Snmp_pp.PduType.Get, oid)
                Dim result As Snmp_pp.Pdu = SnmpToolkit.Invoke(pdu, comTarget)
                Dim vbstc As Snmp_pp.Vb = result.Vbs(0)
                Dim valuesnmpstr = vbstc.Value
                Dim valuesnmpint32 = CType(valuesnmpstr, Snmp_pp.SnmpInt32)

                ' Here a walk because there are maybe gaps in the interface table
                oid = New Snmp_pp.Oid("1.3.6.1.2.1.2.2.1.1")
                vb = New Snmp_pp.Vb(oid)
                ' GetNext on the ifIndex column OID returns the first row after it. The loop then
                ' feeds each returned binding back as the next request.
                pdu = New Snmp_pp.Pdu(Snmp_pp.PduType.GetNext, oid)

                ' The walk stops at the first returned OID that no longer starts with the ifIndex
                ' column OID, that is, once the agent has moved past the table.
                Do
                    result = SnmpToolkit.Invoke(pdu, comTarget)


                    vbstc = result.Vbs(0)

                    If Not vbstc.Oid.StartsWith(oid) Then
                        Exit Do
                    End If

                    valuesnmpstr = vbstc.Value
                    ' Each row overwrites valuesnmpint32, so after the loop it holds the last
                    ' ifIndex read. Example: rows with indexes 1, 2 and 5 make the function return
                    ' 5 even when ifNumber is 3.
                    valuesnmpint32 = CType(valuesnmpstr, Snmp_pp.SnmpInt32)

                    vb = result(0)

                    If Not vb.Oid.StartsWith(oid) Then
                        Exit Do
                    End If


                    ' Clone(vb) builds the next GetNext from the OID just returned, which moves
                    ' the walk one row forward each pass.
                    pdu = pdu.Clone(vb)

                Loop

                ' The session is disposed before the return so the socket is released on the
                ' success path. The catch below does the same on failure.
                SnmpToolkit.Dispose()
                SnmpToolkit = Nothing
                vb = Nothing
                pdu = Nothing
                result = Nothing
                vbstc = Nothing
                valuesnmpstr = Nothing

                Return valuesnmpint32.Value

            Catch ex As Exception
                ' Exit Try falls out of the function without a Return statement, so a failed
                ' request yields the Integer default 0. Callers cannot tell that from a device
                ' with no interfaces except through the ReturnError event.
                RaiseEvent ReturnError("getSNMP_InterfaceCount - SNMP " & ipaddress, ex.Message)
                If IsNothing(SnmpToolkit) = False Then
                    SnmpToolkit.Dispose()
                    SnmpToolkit = Nothing
                End If
                Exit Try
            End Try
        Catch ex As Exception
            ' Reached only if setting the defaults or creating the session throws. The function
            ' then also returns 0.
            RaiseEvent ReturnError("getSNMP_InterfaceCount - Generel " & ipaddress, ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns the Interfaces
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getSNMP_InterfaceIndexNumber(ByVal ipaddress As String, ByVal readcommunity As String, ByVal writecommunity As String, ByVal version As Integer) As ArrayList

        Try

            Snmp_pp.SnmpTarget.DefaultTimeout = _GlobalTimeout
            Snmp_pp.SnmpTarget.DefaultRetries = _GlobalRetries


            ' Decalre Adapter object
            Dim SnmpToolkit As Snmp_pp.Snmp = Nothing
            Dim SNMPVersion As Snmp_pp.SnmpVersion
            ' Collects the ifIndex values in walk order. The list is returned only after the walk
            ' ends normally.
            Dim result3 As New ArrayList

            Try
                SnmpToolkit = New Snmp_pp.Snmp(False)
                ' 2 Session defines
                Dim target As Snmp_pp.Address = New Snmp_pp.UdpAddress(ipaddress)
                ' Only 1, 2 and 3 choose a version. Any other number leaves SNMPVersion at its
                ' default enum value. The communities are passed to the target for any version.
                If version = 1 Then
                    SNMPVersion = Snmp_pp.SnmpVersion.Ver1
                ElseIf version = 2 Then
                    SNMPVersion = Snmp_pp.SnmpVersion.Ver2
                ElseIf version = 3 Then
                    SNMPVersion = Snmp_pp.SnmpVersion.Ver3
                End If

                Dim comTarget As Snmp_pp.SnmpTarget = New Snmp_pp.CTarget(target, SNMPVersion, readcommunity, writecommunity)

                Dim oid As Snmp_pp.Oid = New Snmp_pp.Oid("1.3.6.1.2.1.2.1.0")

                ' Get count of Ifinterfaces
                Dim vb As Snmp_pp.Vb = New Snmp_pp.Vb(oid)
                Dim pdu As Snmp_pp.Pdu = New Snmp_pp.Pdu(Snmp_pp.PduType.Get, oid)
                Dim result As Snmp_pp.Pdu = SnmpToolkit.Invoke(pdu, comTarget)
                Dim vbstc As Snmp_pp.Vb = result.Vbs(0)
                Dim valuesnmpstr = vbstc.Value
                Dim valuesnmpint32 = CType(valuesnmpstr, Snmp_pp.SnmpInt32)
                ' The ifNumber value is read into rettmp but takes no part in the result. The list
                ' comes only from the walk, which also handles index gaps, for example a list of
                ' 1, 2, 5.
                Dim rettmp As Integer = valuesnmpint32.Value


                ' Here a walk because there are maybe gaps in the interface table
                oid = New Snmp_pp.Oid("1.3.6.1.2.1.2.2.1.1")
                vb = New Snmp_pp.Vb(oid)
                pdu = New Snmp_pp.Pdu(Snmp_pp.PduType.GetNext, oid)

                Do
                    result = SnmpToolkit.Invoke(pdu, comTarget)

                    vbstc = result.Vbs(0)
                    valuesnmpstr = vbstc.Value

                    ' The subtree test comes before the cast, so a binding from beyond the table
                    ' never reaches the SnmpInt32 conversion.
                    If Not vbstc.Oid.StartsWith(oid) Then
                        Exit Do
                    End If

                    valuesnmpint32 = CType(valuesnmpstr, Snmp_pp.SnmpInt32)

                    ' Save it somewhere
                    result3.Add(valuesnmpint32.Value)

                    ' The returned binding is checked a second time before it seeds the next
                    ' request. An OID outside the subtree ends the loop without another Invoke.
                    vb = result(0)


                    If Not vb.Oid.StartsWith(oid) Then
                        Exit Do
                    End If

                    pdu = pdu.Clone(vb)

                Loop

                SnmpToolkit.Dispose()
                SnmpToolkit = Nothing
                vb = Nothing
                pdu = Nothing
                result = Nothing
                vbstc = Nothing
                valuesnmpstr = Nothing


                ' With no rows in the table the walk ends on the first pass and an empty list is
                ' returned, not Nothing.
                Return result3
            Catch ex As Exception
                ' Any failure during the session discards the rows already collected: the function
                ' returns Nothing rather than a partial list.
                RaiseEvent ReturnError("getSNMP_InterfaceIndexNumber - SNMP " & ipaddress, ex.Message)
                SnmpToolkit.Dispose()
                SnmpToolkit = Nothing
                Exit Try
            End Try

            Return Nothing
        Catch ex As Exception
            RaiseEvent ReturnError("getSNMP_InterfaceIndexNumber - Generel " & ipaddress, ex.Message)
            Return Nothing
        End Try


    End Function

#Region "Implementation of IP SLA Responsetime measurment"

    ''' <summary>
    ''' Gets the Administrativ Indexes on the Ipslaagents
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getSNMP_rttMonCtrlAdminIndex(ByVal ipaddress As String, ByVal readcommunity As String, ByVal version As Integer) As SNMP_RttAdminCollection

        Try

            Snmp_pp.SnmpTarget.DefaultTimeout = _GlobalTimeout
            Snmp_pp.SnmpTarget.DefaultRetries = _GlobalRetries

            ' Decalre Adapter object
            Dim SnmpToolkit As Snmp_pp.Snmp = Nothing
            Dim SNMPVersion As Snmp_pp.SnmpVersion

            Try
                ' One SNMP_RttAdminCollection entry is built per rttMon row index. Each column
                ' value found by the walk is filed into the entry for its row.
                Dim rttadmincoll As New SNMP_RttAdminCollection

                SnmpToolkit = New Snmp_pp.Snmp(False)
                ' 2 Session defines

                Dim target As Snmp_pp.Address = New Snmp_pp.UdpAddress(ipaddress)
                ' Only versions 1 and 2 are mapped. Any other value leaves the enum default.
                If version = 1 Then
                    SNMPVersion = Snmp_pp.SnmpVersion.Ver1
                ElseIf version = 2 Then
                    SNMPVersion = Snmp_pp.SnmpVersion.Ver2
                End If

                ' The read community is passed in both community slots, since this function only
                ' reads.
                Dim comTarget As Snmp_pp.SnmpTarget = New Snmp_pp.CTarget(target, SNMPVersion, readcommunity, readcommunity)
                Dim oid As Snmp_pp.Oid = New Snmp_pp.Oid("1.3.6.1.4.1.9.9.42.1.2.1.1") 'rttMonCtrlAdminIndex
                Dim vb As Snmp_pp.Vb = New Snmp_pp.Vb(oid)
                ' The walk starts at the entry OID rather than a single column. GetNext therefore
                ' visits every column in turn, row by row, until it leaves the entry subtree.
                Dim pdu As Snmp_pp.Pdu = New Snmp_pp.Pdu(Snmp_pp.PduType.GetNext, oid)
                Dim result As Snmp_pp.Pdu
                Dim vbstc As Snmp_pp.Vb
                Dim valsnmp As Snmp_pp.SnmpSyntax

                Dim strsplit1() As String
                Dim splitstr As String
                Dim splitstr2 As String

                Do
                    result = SnmpToolkit.Invoke(pdu, comTarget)
                    vbstc = result.Vbs(0)
                    valsnmp = vbstc.Value

                    If Not vbstc.Oid.StartsWith(oid) Then
                        Exit Do
                    End If

                    splitstr2 = vbstc.Oid.ToString

                    ' The last dotted part of the returned OID is taken as the row index. For
                    ' example, "1.3.6.1.4.1.9.9.42.1.2.1.1.4.17" gives "17".
                    strsplit1 = Split(vbstc.Oid.ToString, ".")
                    splitstr = strsplit1(strsplit1.Length - 1)

                    ' A row is added the first time its index is seen, that is, when Find returns
                    ' -1. Later columns of the same index reuse it, so the collection holds one
                    ' entry per row, not per column.
                    If rttadmincoll.Find(CInt(splitstr)) = -1 Then
                        Dim onertt As New SNMP_rttMonCtrlAdminTable
                        onertt.rttMonCtrlAdminIndex = CInt(splitstr)
                        rttadmincoll.Add(onertt)

                    End If

                    ' The CInt conversions below throw on a non-numeric value, which ends the
                    ' whole walk and makes the function return Nothing. A TruthValue is True
                    ' only for 1; 2 is false.
                    If splitstr2.Contains("1.3.6.1.4.1.9.9.42.1.2.1.1.1.") Then
                        ' rttMonCtrlAdminIndex
                        rttadmincoll.CtrlAdminIndex(CInt(splitstr)) = CInt(valsnmp.ToString)
                    ElseIf splitstr2.Contains("1.3.6.1.4.1.9.9.42.1.2.1.1.2") Then
                        ' rttMonCtrlAdminOwner
                        rttadmincoll.CtrlAdminOwner(CInt(splitstr)) = valsnmp.ToString
                    ElseIf splitstr2.Contains("1.3.6.1.4.1.9.9.42.1.2.1.1.3") Then
                        ' rttMonCtrlAdminTag
                        rttadmincoll.CtrlAdminTag(CInt(splitstr)) = valsnmp.ToString
                    ElseIf splitstr2.Contains("1.3.6.1.4.1.9.9.42.1.2.1.1.4") Then
                        ' rttMonCtrlAdminRttType
                        rttadmincoll.CtrlAdminRttType(CInt(splitstr)) = CInt(valsnmp.ToString)

                    ElseIf splitstr2.Contains("1.3.6.1.4.1.9.9.42.1.2.1.1.5") Then
                        ' rttMonCtrlAdminThreshold
                        rttadmincoll.CtrlAdminThreshold(CInt(splitstr)) = CInt(valsnmp.ToString)

                    ElseIf splitstr2.Contains("1.3.6.1.4.1.9.9.42.1.2.1.1.6") Then
                        ' rttMonCtrlAdminFrequency
                        rttadmincoll.CtrlAdminFrequency(CInt(splitstr)) = CInt(valsnmp.ToString)

                    ElseIf splitstr2.Contains("1.3.6.1.4.1.9.9.42.1.2.1.1.7") Then
                        ' rttMonCtrlAdminTimeout
                        rttadmincoll.CtrlAdminTimeout(CInt(splitstr)) = CInt(valsnmp.ToString)
                    ElseIf splitstr2.Contains("1.3.6.1.4.1.9.9.42.1.2.1.1.8") Then
                        ' rttMonCtrlAdminVerifyData
                        rttadmincoll.CtrlAdminVerifyData(CInt(splitstr)) = (CInt(valsnmp.ToString) = 1)
                    ElseIf splitstr2.Contains("1.3.6.1.4.1.9.9.42.1.2.1.1.9") Then
                        ' rttMonCtrlAdminStatus
                        rttadmincoll.CtrlAdminStatus(CInt(splitstr)) = CInt(valsnmp.ToString)
                    ElseIf splitstr2.Contains("1.3.6.1.4.1.9.9.42.1.2.1.1.10") Then
                        ' rttMonCtrlAdminNvgen
                        rttadmincoll.CtrlAdminNvgen(CInt(splitstr)) = (CInt(valsnmp.ToString) = 1)
                    End If



                    ' The same subtree test as above is repeated on the binding that seeds the
                    ' next request.
                    vb = result(0)


                    If Not vb.Oid.StartsWith(oid) Then
                        Exit Do
                    End If


                    ' Each new request is cloned from the binding just returned, so the agent's
                    ' lexicographic order drives the walk from column 1 of every row through the
                    ' last column.
                    pdu = pdu.Clone(vb)

                Loop

                SnmpToolkit.Dispose()
                SnmpToolkit = Nothing
                vb = Nothing
                pdu = Nothing
                result = Nothing
                vbstc = Nothing
                valsnmp = Nothing

                ' The collection is returned even if it is empty, for example when the agent has
                ' no rttMon rows.
                Return rttadmincoll

            Catch ex As Exception
                ' Any exception in the walk, including a failed CInt on a column value, drops
                ' every row read so far. The function then returns Nothing, as the error text
                ' comments above note.
                RaiseEvent ReturnError("getSNMP_InterfaceIndexNumber - SNMP " & ipaddress, ex.Message)
                SnmpToolkit.Dispose()
                SnmpToolkit = Nothing
                Exit Try
            End Try

            Return Nothing
        Catch ex As Exception
            ' Reached only if the defaults cannot be set. The function then returns Nothing.
            RaiseEvent ReturnError("getSNMP_InterfaceIndexNumber - Generel " & ipaddress, ex.Message)
            Return Nothing
        End Try

    End Function


#End Region


End Class
