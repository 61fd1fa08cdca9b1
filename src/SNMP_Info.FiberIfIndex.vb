' Builds one SNMP_IfIndexOperationalStatus record per interface index of a device by reading
' standard MIB-II interface columns over SNMP. It first reads ifNumber as a gate, then sends one
' synchronous Get for each column of each index that getSNMP_InterfaceIndexNumber returns. Each
' response is converted by its SMI syntax into a Long, Integer or String and stored in the field
' matching its column. On any request-level failure it raises ReturnError and returns Nothing.
Imports FGGeneral
Imports Org.Snmp.Snmp_pp

Partial Public Class SNMP_Info

#Region "Functions"

    Public Function getSNMP_FiberIfIndex(ipaddress As String, readcommunity As String, writeCommunity As String, Version As Integer) As ArrayList
        Dim snmp As Org.Snmp.Snmp_pp.Snmp = Nothing
        Dim intIfIndex As Integer
        Dim intOid As Integer
        Dim intIndex As Integer
        ' Holds the current column's converted value. Its type depends on the response syntax: a
        ' Long for counters, gauges and ticks, an Integer for integers, and a String for addresses
        ' and octet strings.
        Dim lngValue As Object = Nothing

        Try

            ' These are class-wide defaults on SnmpTarget, set before any target or request is
            ' created.
            SnmpTarget.DefaultTimeout = _GlobalTimeout
            SnmpTarget.DefaultRetries = _GlobalRetries

            Try

                Dim searchlist As ArrayList = Nothing
                Dim ifIndices As New ArrayList

                ' Each item must convert with CInt further down. If this returns Nothing, reading
                ' ifIndices.Count throws, and the Catch below reports it.
                ifIndices = getSNMP_InterfaceIndexNumber(ipaddress, readcommunity, writeCommunity, Version)
                Dim oidlist As New ArrayList

                ' The first nine entries are ifTable columns 1 through 9, from ifIndex to
                ' ifLastChange. The last two are the ifXTable columns ifName and ifAlias. The
                ' Select at the end of the loop matches on these exact strings, so both places
                ' must change together.
                oidlist.Add("1.3.6.1.2.1.2.2.1.1")
                oidlist.Add("1.3.6.1.2.1.2.2.1.2")
                oidlist.Add("1.3.6.1.2.1.2.2.1.3")
                oidlist.Add("1.3.6.1.2.1.2.2.1.4")
                oidlist.Add("1.3.6.1.2.1.2.2.1.5")
                oidlist.Add("1.3.6.1.2.1.2.2.1.6")
                oidlist.Add("1.3.6.1.2.1.2.2.1.7")
                oidlist.Add("1.3.6.1.2.1.2.2.1.8")
                oidlist.Add("1.3.6.1.2.1.2.2.1.9")
                oidlist.Add("1.3.6.1.2.1.31.1.1.1.1")   'Interfacename
                oidlist.Add("1.3.6.1.2.1.31.1.1.1.18")   'Interfacebeskrivelse

                'Create Snmp object for synchronous request
                snmp = New Org.Snmp.Snmp_pp.Snmp(False)

                'Define Oid that is to be the target of the snmp request
                Dim address As New UdpAddress(ipaddress)
                ' The target always uses SNMPv1, whatever value is passed in Version.
                Dim version1 As SnmpVersion = SnmpVersion.Ver1
                Dim target As New CTarget(address, version1, readcommunity, writeCommunity)

                'Perform Synchronous Snmp Get request using SnmpPP request generator logic
                Dim oid2 As New Oid("1.3.6.1.2.1.2.1.0")
                Dim reqPdu As New Pdu(PduType.Get, oid2)

                Dim respPdu As Pdu = Nothing

                Try

                    ' If this request fails, the Catch below reports its error and the function
                    ' returns Nothing.
                    respPdu = snmp.Invoke(reqPdu, target)

                Catch ex As Exception
                    ' A bare Throw keeps the original stack trace for the outer handler.
                    Throw
                End Try

                Dim vb As Vb = respPdu.Vbs(0)

                Dim syntax As SnmpSyntax = vb.Value

                Dim ifNumber As SnmpInt32

                ' This is an implicit cast; a reply that is not an SnmpInt32 throws
                ' InvalidCastException and ends in the Catch below.
                ifNumber = syntax

                ' ifNumber only gates the walk. The number of records comes from ifIndices.Count.
                ' When ifNumber is zero or less, searchlist stays Nothing, so the caller gets
                ' Nothing just as on an error.
                If ifNumber.Value > 0 Then
                    searchlist = New ArrayList

                    For intIfIndex = 0 To ifIndices.Count - 1
                        Dim vFIO As New SNMP_IfIndexOperationalStatus

                        intIndex = CInt(ifIndices(intIfIndex))
                        For intOid = 0 To oidlist.Count - 1

                            ' The instance OID is the column plus the index, so column
                            ' "1.3.6.1.2.1.2.2.1.2" with index 3 gives "1.3.6.1.2.1.2.2.1.2.3".
                            ' Each pair is its own round trip: 24 interfaces cost 264 Gets plus
                            ' the ifNumber Get.
                            Dim strOid As String = oidlist(intOid) & "." & intIndex
                            Dim columnOid As New Oid(strOid)
                            Dim columnPdu As New Pdu(PduType.Get, columnOid)
                            Dim columnResponse As Pdu

                            Try
                                columnResponse = snmp.Invoke(columnPdu, target)
                                Dim columnVb As Vb
                                columnVb = columnResponse.Vbs(0)
                                Dim columnSyntax As SnmpSyntax

                                columnSyntax = columnVb.Value
                                Select Case columnSyntax.SmiSyntax
                                    Case SmiSyntax.Counter32
                                        Dim c32 As Counter32 = columnSyntax
                                        lngValue = c32.ValueAsInt64

                                    Case SmiSyntax.Counter64
                                        Dim c64 As Counter64 = columnSyntax
                                        lngValue = c64.ValueAsInt64

                                    Case SmiSyntax.Gauge32
                                        Dim g32 As Gauge32 = columnSyntax
                                        lngValue = g32.ValueAsInt64

                                    Case SmiSyntax.Integer
                                        Dim i32 As SnmpInt32 = columnSyntax
                                        lngValue = i32.Value


                                    Case SmiSyntax.IpAddress
                                        Dim intIP As IpAddress = columnSyntax
                                        lngValue = intIP.ToString

                                    Case SmiSyntax.OctetString

                                        Dim s As OctetStr = columnSyntax
                                        ' Only ifPhysAddress is rendered as colon-separated hex.
                                        ' Hex gives one digit for values below 16, so the digit is
                                        ' padded. For example, bytes 0x0A, 0x1B and 0x00 give
                                        ' "0A:1B:00:", which is then trimmed.
                                        If (oidlist.Item(intOid) = "1.3.6.1.2.1.2.2.1.6") Then
                                            Dim b() As Byte = s.Bytes
                                            Dim i As Integer
                                            Dim hexOutput As String
                                            lngValue = ""
                                            hexOutput = ""
                                            For i = 0 To b.Length - 1
                                                hexOutput = Hex(b(i))
                                                If hexOutput.Length <> 2 Then
                                                    hexOutput = "0" + hexOutput
                                                End If
                                                lngValue = lngValue & hexOutput & ":"
                                            Next i
                                            ' Drops the colon added after the last byte; an empty
                                            ' address stays "".
                                            If b.Length > 0 Then lngValue = Left(lngValue, Len(lngValue) - 1)
                                        Else
                                            ' All other octet strings, such as ifDescr, ifName and
                                            ' ifAlias, go through OctetStr.ToString.
                                            lngValue = s.ToString
                                        End If
                                    Case SmiSyntax.TimeTicks
                                        Dim ticks As TimeTicks = columnSyntax
                                        lngValue = ticks.ValueAsInt64
                                    ' These cases leave lngValue as the Nothing it was reset to,
                                    ' so the field is assigned Nothing.
                                    Case SmiSyntax.endOfMibView
                                        ' do nothing
                                    Case SmiSyntax.noSuchInstance
                                        ' do nothing
                                End Select


                            Catch ex As Exception
                                ' A failed column does not stop the interface. Its field simply
                                ' receives Nothing.
                                lngValue = Nothing
                            End Try
                            Select Case CStr(oidlist(intOid))
                                Case "1.3.6.1.2.1.2.2.1.1"
                                    vFIO.NodeIndex = lngValue
                                Case "1.3.6.1.2.1.2.2.1.2"
                                    vFIO.NodeDescr = lngValue
                                Case "1.3.6.1.2.1.2.2.1.3"
                                    vFIO.NodeType = lngValue
                                Case "1.3.6.1.2.1.2.2.1.4"
                                    vFIO.NodeMTU = lngValue
                                Case "1.3.6.1.2.1.2.2.1.5"
                                    vFIO.NodeSpeed = lngValue
                                Case "1.3.6.1.2.1.2.2.1.6"
                                    vFIO.NodePhysAddress = lngValue
                                Case "1.3.6.1.2.1.2.2.1.7"
                                    vFIO.NodeAdminStatus = lngValue
                                Case "1.3.6.1.2.1.2.2.1.8"
                                    vFIO.NodeOperStatus = lngValue
                                Case "1.3.6.1.2.1.2.2.1.9"
                                    ' CLng(Nothing) is 0, so a missing ifLastChange is converted
                                    ' as zero ticks. This line runs outside the per-column Try, so
                                    ' a value CLng cannot convert aborts the whole walk through
                                    ' the outer Catch.
                                    vFIO.NodeLastChange = convertSysuptimeToStr(CLng(lngValue))
                                Case "1.3.6.1.2.1.31.1.1.1.1"
                                    ' ifName and ifAlias are the only fields guaranteed
                                    ' non-Nothing; a missing value becomes "".
                                    If Not IsNothing(lngValue) Then
                                        vFIO.NodeIfName = lngValue
                                    Else
                                        vFIO.NodeIfName = ""
                                    End If
                                Case "1.3.6.1.2.1.31.1.1.1.18"
                                    'Interfacebeskrivelse
                                    If Not IsNothing(lngValue) Then
                                        vFIO.NodeIfAlias = lngValue
                                    Else
                                        vFIO.NodeIfAlias = ""
                                    End If
                            End Select

                            ' The reset stops a column that sets nothing from inheriting the
                            ' previous column's value.
                            lngValue = Nothing
                        Next

                        searchlist.Add(vFIO)

                    Next

                End If

                reqPdu = Nothing
                respPdu = Nothing
                vb = Nothing
                syntax = Nothing
                ' Returning from the Try still runs the Finally, which disposes snmp.
                Return searchlist

            Catch ex As Exception

                ' The "SNMP" prefix marks failures during the requests. The "Generel" prefix below
                ' marks failures outside this block.
                RaiseEvent ReturnError("Error in getSNMP_IfIndex - SNMP " & ipaddress, ex.Message)

                ' This sets snmp to Nothing so the Finally block's check skips a second Dispose.
                If Not IsNothing(snmp) Then
                    snmp.Dispose()
                    snmp = Nothing
                End If

            Finally
                If Not IsNothing(snmp) Then
                    snmp.Dispose()
                    snmp = Nothing
                End If

            End Try

            ' This line is reached only after the inner Catch has handled an error.
            Return Nothing

        Catch ex As Exception

            RaiseEvent ReturnError("Error in getSNMP_IfIndex - Generel " & ipaddress, ex.Message)
            Return Nothing

        End Try

    End Function

#End Region

End Class
