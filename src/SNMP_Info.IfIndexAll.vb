' Reads the interface table of a device over SNMP and returns one SNMP_IfIndexOperationalStatus
' object per interface index. getSNMP_IfIndexAll first gets the index list from
' getSNMP_InterfaceIndexNumber and sends one GetNext probe, whose integer answer must be positive.
' It then issues a separate Get for each of 22 table columns per index, converts each reply by its
' SMI syntax and stores it in the matching property. A failed single Get only affects its own
' field, while any other failure raises ReturnError and yields Nothing.
' getSNMP_rttMonCtrilAdminTable forwards to getSNMP_rttMonCtrlAdminIndex.
Imports Org.Snmp.Snmp_pp


Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets

Imports FGGeneral


Partial Public Class SNMP_Info

    ''' <summary>
    ''' Returns Nothing on any error and also when the probe value is zero or negative; otherwise
    ''' the list holds one entry per index returned by getSNMP_InterfaceIndexNumber, in that order.
    ''' For n indexes the device receives 1 + 22·n requests, each sent and awaited one after
    ''' another.
    ''' </summary>
    Public Function getSNMP_IfIndexAll(ipaddress As String, readcommunity As String, writeCommunity As String, version As Integer) As ArrayList
        Dim SnmpVersion As SnmpVersion

        Try
            ' The class-level timeout and retry settings are copied into SnmpTarget's defaults on
            ' every call, before the target is built below.
            SnmpTarget.DefaultTimeout = _GlobalTimeout
            SnmpTarget.DefaultRetries = _GlobalRetries

            Dim snmp As Snmp = Nothing

            Try
                Dim liste As ArrayList = Nothing
                Dim o As New ArrayList
                ' Each element is later passed through CInt, so every entry must be convertible to
                ' an integer or the outer handler reports the error.
                o = getSNMP_InterfaceIndexNumber(ipaddress, readcommunity, writeCommunity, version)
                Dim ol As New ArrayList

                ' Column prefixes; the interface index is appended to each one to form the full
                ' OID of a single cell. The Select Case further down matches on these exact
                ' strings, so a prefix added here also needs a branch there.
                ol.Add("1.3.6.1.2.1.2.2.1.1")
                ol.Add("1.3.6.1.2.1.2.2.1.2")
                ol.Add("1.3.6.1.2.1.2.2.1.3")
                ol.Add("1.3.6.1.2.1.2.2.1.4")
                ol.Add("1.3.6.1.2.1.2.2.1.5")
                ol.Add("1.3.6.1.2.1.2.2.1.6")
                ol.Add("1.3.6.1.2.1.2.2.1.7")
                ol.Add("1.3.6.1.2.1.2.2.1.8")
                ol.Add("1.3.6.1.2.1.2.2.1.9")
                ol.Add("1.3.6.1.2.1.2.2.1.10")
                ol.Add("1.3.6.1.2.1.2.2.1.11")
                ol.Add("1.3.6.1.2.1.2.2.1.12")
                ol.Add("1.3.6.1.2.1.2.2.1.13")
                ol.Add("1.3.6.1.2.1.2.2.1.14")
                ol.Add("1.3.6.1.2.1.2.2.1.15")
                ol.Add("1.3.6.1.2.1.2.2.1.16")
                ol.Add("1.3.6.1.2.1.2.2.1.17")
                ol.Add("1.3.6.1.2.1.2.2.1.18")
                ol.Add("1.3.6.1.2.1.2.2.1.19")
                ol.Add("1.3.6.1.2.1.2.2.1.20")
                ol.Add("1.3.6.1.2.1.2.2.1.21")
                ol.Add("1.3.6.1.2.1.2.2.1.22")


                Dim target As CTarget
                Dim ep As String


                snmp = New Snmp(False)
                Dim Address As UdpAddress = New UdpAddress(ipaddress)

                ' Any version other than 1, 2 or 3 leaves SnmpVersion at its default value rather
                ' than failing.
                If version = 1 Then
                    SnmpVersion = SnmpVersion.Ver1
                ElseIf version = 2 Then
                    SnmpVersion = SnmpVersion.Ver2
                ElseIf version = 3 Then
                    SnmpVersion = SnmpVersion.Ver3
                End If

                target = New CTarget(Address, SnmpVersion, readcommunity, writeCommunity)


                ' SNMP PDU
                Dim oid As Oid = New Oid("1.3.6.1.2.1.2.1.0")
                Dim request As Pdu = New Pdu(PduType.GetNext, oid)
                Dim response As Pdu = Nothing
                Dim vbx As Vb
                Dim sx As SnmpSyntax
                Dim sx1 As SnmpInt32

                Dim i As Integer

                Try
                    ' If the device does not answer, the outer handler reports that error.
                    response = snmp.Invoke(request, target)
                Catch ex As Exception
                    Throw
                End Try

                ' The cast to SnmpInt32 fails with an exception if the reply carries another
                ' syntax, and the outer Catch then returns Nothing.
                vbx = response.Vbs(0)
                sx = vbx.Value
                sx1 = sx
                ' A zero or negative value skips the loop, and liste stays Nothing, so callers
                ' cannot tell this case from an error by the return value alone.
                If sx1.Value > 0 Then

                    liste = New ArrayList

                    For i = 0 To o.Count - 1
                        ' A new object for each interface; it is added to the list even when every
                        ' Get for it failed.
                        Dim l As New SNMP_IfIndexOperationalStatus
                        Dim intfid As Integer

                        intfid = CInt(o(i))


                        Dim j As Integer
                        For j = 0 To ol.Count - 1
                            ' Builds the cell OID, e.g. prefix "1.3.6.1.2.1.2.2.1.5" with index 3
                            ' gives "1.3.6.1.2.1.2.2.1.5.3".
                            ep = ol(j) & "." & intfid


                            oid = New Oid(ep)
                            request = New Pdu(PduType.Get, oid)

                            Dim value As Object = Nothing

                            Try
                                ' Each column is fetched with its own Get, so one unanswered or
                                ' rejected cell does not stop the remaining columns.
                                response = snmp.Invoke(request, target)
                                vbx = response.Vbs(0)
                                sx = vbx.Value

                                ' Counters, gauges and TimeTicks are read as Int64, so a Counter32
                                ' value up to 4294967295 keeps its full range. Opaque and any
                                ' other syntax leave value Nothing.
                                Select Case sx.SmiSyntax
                                    Case SmiSyntax.Counter32
                                        Dim sxx As Counter32 = sx
                                        value = sxx.ValueAsInt64

                                    Case SmiSyntax.Counter64
                                        Dim sxx As Counter64 = sx
                                        value = sxx.ValueAsInt64

                                    Case SmiSyntax.Gauge32
                                        Dim sxx As Gauge32 = sx
                                        value = sxx.ValueAsInt64

                                    Case SmiSyntax.Integer
                                        Dim sxx As SnmpInt32 = sx
                                        value = sxx.Value

                                    Case SmiSyntax.IpAddress
                                        Dim sxx As Org.Snmp.Snmp_pp.IpAddress = sx
                                        value = sxx.ToString()

                                    Case SmiSyntax.OctetString
                                        Dim sxx As OctetStr = sx

                                        ' Only this column is formatted as colon-separated hex;
                                        ' other octet strings use the library's ToString.
                                        If ol(j) = "1.3.6.1.2.1.2.2.1.6" Then
                                            Dim byt() As Byte = sxx.Bytes
                                            value = ""
                                            Dim k As Integer
                                            Dim tmpstr As String = ""
                                            For k = 0 To byt.Length - 1
                                                ' Hex gives no leading zero, so one-digit results
                                                ' are padded: bytes 0, 26 and 255 become "00", "1A"
                                                ' and "FF", and the whole value "00:1A:FF".
                                                tmpstr = Hex(byt(k))
                                                If tmpstr.Length <> 2 Then
                                                    tmpstr = "0" & tmpstr
                                                End If

                                                value = value & tmpstr & ":"
                                            Next

                                            ' Drops the trailing colon; with zero bytes value stays "".
                                            If byt.Length > 0 Then value = Left(value, Len(value) - 1)
                                        Else
                                            value = sxx.ToString()

                                        End If


                                    Case SmiSyntax.Opaque

                                    Case SmiSyntax.TimeTicks
                                        Dim sxx As TimeTicks = sx
                                        value = sxx.ValueAsInt64

                                End Select


                            Catch ex As Exception
                                ' A failed Get leaves value Nothing, so the conversion below
                                ' stores 0 in numeric fields.
                                value = Nothing
                            End Try

                            ' Conversions follow the property types; NodeLastChange receives a
                            ' TimeTicks Int64 as its decimal string.
                            Select Case CStr(ol(j))

                                Case "1.3.6.1.2.1.2.2.1.1"
                                    l.NodeIndex = CLng(value)

                                Case "1.3.6.1.2.1.2.2.1.2"
                                    l.NodeDescr = CStr(value)

                                Case "1.3.6.1.2.1.2.2.1.3"
                                    l.NodeType = CInt(value)

                                Case "1.3.6.1.2.1.2.2.1.4"
                                    l.NodeMTU = CInt(value)

                                Case "1.3.6.1.2.1.2.2.1.5"
                                    l.NodeSpeed = CLng(value)

                                Case "1.3.6.1.2.1.2.2.1.6"
                                    l.NodePhysAddress = CStr(value)

                                Case "1.3.6.1.2.1.2.2.1.7"
                                    l.NodeAdminStatus = CInt(value)

                                Case "1.3.6.1.2.1.2.2.1.8"
                                    l.NodeOperStatus = CInt(value)

                                Case "1.3.6.1.2.1.2.2.1.9"
                                    l.NodeLastChange = CStr(value)

                                Case "1.3.6.1.2.1.2.2.1.10"
                                    l.NodeIfInOctets = CLng(value)

                                Case "1.3.6.1.2.1.2.2.1.11"
                                    l.NodeIfInUcastPkts = CLng(value)

                                Case "1.3.6.1.2.1.2.2.1.12"
                                    l.NodeIfInNUcastPkts = CLng(value)

                                Case "1.3.6.1.2.1.2.2.1.13"
                                    l.NodeIfInDiscards = CLng(value)

                                Case "1.3.6.1.2.1.2.2.1.14"
                                    l.NodeIfInErrors = CLng(value)

                                Case "1.3.6.1.2.1.2.2.1.15"
                                    l.NodeIfInUnknownProtos = CLng(value)

                                Case "1.3.6.1.2.1.2.2.1.16"
                                    l.NodeIfOutOctets = CLng(value)

                                Case "1.3.6.1.2.1.2.2.1.17"
                                    l.NodeIfOutUcastPkts = CLng(value)

                                Case "1.3.6.1.2.1.2.2.1.18"
                                    l.NodeIfOutNUcastPkts = CLng(value)

                                Case "1.3.6.1.2.1.2.2.1.19"
                                    l.NodeIfOutDiscards = CLng(value)

                                Case "1.3.6.1.2.1.2.2.1.20"
                                    l.NodeIfOutErrors = CLng(value)

                                Case "1.3.6.1.2.1.2.2.1.21"
                                    l.NodeIfOutQlen = CLng(value)

                                Case "1.3.6.1.2.1.2.2.1.22"
                                    l.NodeIfSpecific = CLng(value)

                            End Select

                            ' Clears the value so nothing carries over into the next column.
                            value = Nothing

                        Next


                        ' Added only after all 22 columns have been tried, so each entry is
                        ' complete as far as the device answered.
                        liste.Add(l)

                    Next
                End If


                request = Nothing
                response = Nothing
                vbx = Nothing
                sx = Nothing

                Return liste


            Catch ex As Exception
                ' This handler covers everything from the index lookup to the last Get; the Snmp
                ' object is released here and the flow then falls through to return Nothing.
                RaiseEvent ReturnError("Error in getSNMP_IfIndex - SNMP " & ipaddress, ex.Message)
                If Not IsNothing(snmp) Then
                    snmp.Dispose()
                    ' Setting it to Nothing keeps the Finally block from disposing the same object
                    ' a second time.
                    snmp = Nothing
                End If
            Finally
                ' On the success path the Return still runs this block, so the Snmp object never
                ' outlives the call.
                If Not IsNothing(snmp) Then
                    snmp.Dispose()
                    snmp = Nothing
                End If
            End Try


            getSNMP_IfIndexAll = Nothing
        Catch ex As Exception
            ' Only errors outside the inner Try reach here, such as assigning the SnmpTarget
            ' defaults.
            RaiseEvent ReturnError("Error in getSNMP_IfIndex - Generel " & ipaddress, ex.Message)
            getSNMP_IfIndexAll = Nothing
        End Try


    End Function

    Public Function getSNMP_rttMonCtrilAdminTable(ipaddress As String, readcommunity As String, writeCommunity As String) As ArrayList

        ' Always passes 1 as the third argument and returns that method's result unchanged.
        Return getSNMP_rttMonCtrlAdminIndex(ipaddress, readcommunity, 1)

    End Function


End Class
