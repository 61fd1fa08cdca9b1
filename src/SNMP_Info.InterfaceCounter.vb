' Reads one interface's row of the standard SNMP interfaces table from a device. It fetches speed,
' admin and operational status, last change, and the octet, packet, discard and error counters,
' sending one Get request per column over SNMP v1 or v2. Each reply is converted by its SMI syntax
' into a plain value and stored in an SNMP_IfIndexOperationalStatus record. The filled record is
' then handed to listeners through the ReturnSNMPInOutAllCounters event, with a failure flag and
' error text if any request failed. Problems are reported through ReturnError events rather than
' thrown, the SNMP session is disposed on both the error and normal paths, and the function
' returns Nothing on every path.
Imports FGGeneral
Imports Org.Snmp
Imports Org.Snmp.Snmp_pp
Imports System.Net
Imports Microsoft.VisualBasic
Imports System.Threading
Partial Public Class SNMP_Info


    ''' <summary>
    ''' ipaddress goes straight into a UdpAddress and Version picks the protocol. MonitorTime and
    ''' InterfaceType are not used in any request; they are only echoed into the result event so
    ''' listeners can tie the counters to a poll time and an interface kind. OldUptime is not read
    ''' anywhere in this method.
    ''' </summary>
    Public Function getSNMP_IfInterfaceCounter(ByVal ipaddress As String, ByVal readcommunity As String, ByVal writeCommunity As String, ByVal Ifinterface As Integer, ByVal MonitorTime As Date, ByVal Version As Integer, Optional ByVal OldUptime As Long = 0, Optional ByVal InterfaceType As Integer = 0) As String

        ' The outer handler catches anything that escapes the inner one, including a failure
        ' during the inner Finally's disposal, and reports it under a "Generel" source text.
        Try
            Dim _SnmpVersion As SnmpVersion
            Dim _snmpclass As Snmp_pp.Snmp
            Dim oidstr As String = ""
            Dim ErrorMessage As String = ""

            ' These are shared defaults on SnmpTarget, not settings on one target, so they affect
            ' every target created afterwards in the process. They must be set before the CTarget
            ' below is built.
            Snmp_pp.SnmpTarget.DefaultTimeout = _GlobalTimeout
            Snmp_pp.SnmpTarget.DefaultRetries = _GlobalRetries
            ' The session starts as Nothing so that both the Catch and the Finally can tell
            ' whether construction got far enough to create it.
            _snmpclass = Nothing
            Try
                Dim AddressArray As ArrayList
                ' Set by either catch below and never reset. A single failed column therefore
                ' marks the whole result as failed.
                Dim OidFailed As Boolean = False
                Dim OidArray As New ArrayList
                ' These are column OIDs of the interfaces table; the interface index is appended
                ' per request. For interface 3, for example, ifInOctets becomes
                ' 1.3.6.1.2.1.2.2.1.10.3.
                OidArray.Add("1.3.6.1.2.1.2.2.1.5")   'ifSpeed
                OidArray.Add("1.3.6.1.2.1.2.2.1.7")   'ifAdminStatus
                OidArray.Add("1.3.6.1.2.1.2.2.1.8")   'ifOperStatus
                OidArray.Add("1.3.6.1.2.1.2.2.1.9")   'ifLastChange
                OidArray.Add("1.3.6.1.2.1.2.2.1.10")   'ifInOctets
                OidArray.Add("1.3.6.1.2.1.2.2.1.11")   'ifInUcastPkts
                OidArray.Add("1.3.6.1.2.1.2.2.1.12")   'ifInNUcastPkts
                OidArray.Add("1.3.6.1.2.1.2.2.1.13")   'ifInDiscards
                OidArray.Add("1.3.6.1.2.1.2.2.1.14")   'ifInErrors
                OidArray.Add("1.3.6.1.2.1.2.2.1.16")   'ifOutOctets
                OidArray.Add("1.3.6.1.2.1.2.2.1.17")   'ifOutUcastPkts
                OidArray.Add("1.3.6.1.2.1.2.2.1.18")   'ifOutNUcastPkts
                OidArray.Add("1.3.6.1.2.1.2.2.1.19")   'ifOutDiscards
                OidArray.Add("1.3.6.1.2.1.2.2.1.20")   'ifOutErrors
                OidArray.Add("1.3.6.1.2.1.2.2.1.22") 'ifSpecific
                Dim _SNMP_IfIndexOperationalStatus As SNMP_IfIndexOperationalStatus

                Dim TempIfIndex As Integer
                _snmpclass = New Snmp_pp.Snmp(False)
                Dim add As New UdpAddress(ipaddress)
                Select Case Version
                    Case 1
                        _SnmpVersion = Snmp_pp.SnmpVersion.Ver1
                    Case 2
                        _SnmpVersion = Snmp_pp.SnmpVersion.Ver2
                End Select
                ' One target is built here and reused for every request in the loop below.
                Dim ctarget As New CTarget(add, _SnmpVersion, readcommunity, writeCommunity)
                AddressArray = New ArrayList
                Dim pos As Integer
                _SNMP_IfIndexOperationalStatus = New SNMP_IfIndexOperationalStatus
                TempIfIndex = Ifinterface

                ' Each of the 15 columns gets its own synchronous Get. On an unreachable device,
                ' every column waits out its own timeout and retries before the loop moves on.
                For pos = 0 To OidArray.Count - 1
                    oidstr = OidArray.Item(pos) & "." & TempIfIndex.ToString

                    Dim ObjectIdentifier As New Snmp_pp.Oid(oidstr)

                    Dim RetrivePDU As New Pdu(Snmp_pp.PduType.Get, ObjectIdentifier)
                    Dim VarValue As Object = Nothing
                    Try

                        ' Only the first varbind is read, because each request carries exactly one
                        ' OID.
                        Dim ReceivePDU As Pdu = _snmpclass.Invoke(RetrivePDU, ctarget)
                        Dim ReceiveVB As Snmp_pp.Vb = ReceivePDU.Vbs(0)
                        Dim ReceiveValue As Snmp_pp.SnmpSyntax = ReceiveVB.Value
                        ' Opaque, NsapAddress and any syntax not listed leave VarValue as Nothing.
                        Select Case ReceiveValue.SmiSyntax
                            Case Snmp_pp.SmiSyntax.Counter32
                                Dim TypedValue As Snmp_pp.Counter32 = ReceiveValue
                                ' Counter32, Counter64 and Gauge32 are all widened to Int64, so
                                ' the later CLng conversions into the record treat them alike.
                                VarValue = TypedValue.ValueAsInt64
                            Case Snmp_pp.SmiSyntax.Counter64
                                Dim TypedValue As Snmp_pp.Counter64 = ReceiveValue
                                VarValue = TypedValue.ValueAsInt64
                            Case Snmp_pp.SmiSyntax.Gauge32
                                Dim TypedValue As Snmp_pp.Gauge32 = ReceiveValue
                                VarValue = TypedValue.ValueAsInt64

                            Case Snmp_pp.SmiSyntax.Integer
                                Dim TypedValue As Snmp_pp.SnmpInt32 = ReceiveValue
                                ' Enumerated columns such as ifAdminStatus and ifOperStatus arrive
                                ' with this syntax and are later stored with CInt.
                                VarValue = TypedValue.Value

                            Case Snmp_pp.SmiSyntax.IpAddress
                                Dim TypedValue As Snmp_pp.IpAddress = ReceiveValue
                                VarValue = TypedValue.ToString

                            Case Snmp_pp.SmiSyntax.OctetString
                                Dim TypedValue As Snmp_pp.OctetStr = ReceiveValue
                                ' In this branch the bytes become colon-separated two-digit hex,
                                ' and Left trims the trailing colon. For example, bytes 0, 26, 43
                                ' give "00:1A:2B:" and then "00:1A:2B".
                                If OidArray(pos) = "1.3.6.1.2.1.2.2.1.6" Then
                                    Dim oct() As Byte
                                    VarValue = ""
                                    Dim tempVarValue As String = ""
                                    oct = TypedValue.Bytes

                                    Dim x As Integer = 0
                                    For x = 0 To oct.Length - 1
                                        ' Hex adds no leading zero, so byte values below 16 come
                                        ' back as one digit and are padded to two.
                                        tempVarValue = Hex(oct(x))
                                        If tempVarValue.Length <> 2 Then
                                            tempVarValue = "0" & tempVarValue
                                        End If
                                        VarValue = VarValue & tempVarValue & ":"
                                    Next x
                                    VarValue = Left(CStr(VarValue), Len(VarValue) - 1)
                                Else
                                    VarValue = TypedValue.ToString
                                End If
                            Case Snmp_pp.SmiSyntax.TimeTicks
                                Dim TypedValue As Snmp_pp.TimeTicks = ReceiveValue
                                ' TimeTicks are kept as the raw count of hundredths of a second.
                                ' ifLastChange arrives this way and is stored in the record as
                                ' that number in string form via CStr.
                                VarValue = TypedValue.ValueAsInt64
                            Case Snmp_pp.SmiSyntax.Opaque

                            Case Snmp_pp.SmiSyntax.NsapAddress

                        End Select

                    Catch ex As Snmp_pp.SnmpClassException
                        ' A timeout is reported as such. Every other status passes the library's
                        ' own message through.
                        If ex.Status = Snmp_pp.Snmp_ppStatus.SNMP_CLASS_TIMEOUT Then
                            ' Each failure raises two events: the first gives the cause, and the
                            ' second names the OID being fetched, so a listener can tell which
                            ' column failed.
                            RaiseEvent ReturnError("Error in getSNMP_IfInterfaceCounter -" & ipaddress, "Timeout - Check the configuration for the device, the community name is wrong or the server is not allowed to query the device " & ex.Message)
                            RaiseEvent ReturnError("Error in getSNMP_IfInterfaceCounter -" & ipaddress, "OID = " & oidstr)
                            ErrorMessage = "Check the configuration for the device, the community name is wrong or the server is not allowed to query the device " & ex.Message
                        Else
                            ErrorMessage = ex.Message
                            RaiseEvent ReturnError("Error in getSNMP_IfInterfaceCounter -" & ipaddress, ex.Message)
                            RaiseEvent ReturnError("Error in getSNMP_IfInterfaceCounter -" & ipaddress, "OID = " & oidstr)
                        End If
                        ' Any failed OID sets OidFailed, so the result goes out with the error text
                        ' and that field converted from Nothing.
                        OidFailed = True
                        VarValue = Nothing
                    Catch ex As Exception

                        ' Non-SNMP exceptions take this path, such as a failed cast of the reply
                        ' or a reply without a varbind. The same error-text and flag handling
                        ' applies as for SNMP errors.
                        RaiseEvent ReturnError("Error in getSNMP_IfInterfaceCounter -" & ipaddress, ex.Message)
                        RaiseEvent ReturnError("Error in getSNMP_IfInterfaceCounter -" & ipaddress, "OID = " & oidstr)
                        ErrorMessage = ex.Message
                        OidFailed = True
                    End Try
                    ' Each value is stored in the record field that matches its OID string. VB
                    ' converts Nothing to 0 with CLng and CInt, so a numeric column whose request
                    ' failed is stored as 0 rather than raising an error here. Columns that appear
                    ' in this table but were never requested are simply never matched.
                    Select Case CStr(OidArray.Item(pos))
                        Case "1.3.6.1.2.1.2.2.1.1"   'ifIndex
                            _SNMP_IfIndexOperationalStatus.NodeIndex = CLng(VarValue)
                        Case "1.3.6.1.2.1.2.2.1.2"   'ifDescr
                            _SNMP_IfIndexOperationalStatus.NodeDescr = CStr(VarValue)
                        Case "1.3.6.1.2.1.2.2.1.3"   'ifType
                            _SNMP_IfIndexOperationalStatus.NodeType = CInt(VarValue)
                        Case "1.3.6.1.2.1.2.2.1.4"   'ifMtu
                            _SNMP_IfIndexOperationalStatus.NodeMTU = CInt(VarValue)
                        Case "1.3.6.1.2.1.2.2.1.5"   'ifSpeed
                            _SNMP_IfIndexOperationalStatus.NodeSpeed = CLng(VarValue)
                        Case "1.3.6.1.2.1.2.2.1.6"  'ifPhysAddress
                            _SNMP_IfIndexOperationalStatus.NodePhysAddress = CStr(VarValue)
                        Case "1.3.6.1.2.1.2.2.1.7"   'ifAdminStatus
                            _SNMP_IfIndexOperationalStatus.NodeAdminStatus = CInt(VarValue)
                        Case "1.3.6.1.2.1.2.2.1.8"   'ifOperStatus
                            _SNMP_IfIndexOperationalStatus.NodeOperStatus = CInt(VarValue)
                        Case "1.3.6.1.2.1.2.2.1.9"   'ifLastChange
                            _SNMP_IfIndexOperationalStatus.NodeLastChange = CStr(VarValue)
                        Case "1.3.6.1.2.1.2.2.1.10"   'ifInOctets
                            _SNMP_IfIndexOperationalStatus.NodeIfInOctets = CLng(VarValue)
                        Case "1.3.6.1.2.1.2.2.1.11"   'ifInUcastPkts
                            _SNMP_IfIndexOperationalStatus.NodeIfInUcastPkts = CLng(VarValue)
                        Case "1.3.6.1.2.1.2.2.1.12"   'ifInNUcastPkts
                            _SNMP_IfIndexOperationalStatus.NodeIfInNUcastPkts = CLng(VarValue)
                        Case "1.3.6.1.2.1.2.2.1.13"   'ifInDiscards
                            _SNMP_IfIndexOperationalStatus.NodeIfInDiscards = CLng(VarValue)
                        Case "1.3.6.1.2.1.2.2.1.14"   'ifInErrors
                            _SNMP_IfIndexOperationalStatus.NodeIfInErrors = CLng(VarValue)
                        Case "1.3.6.1.2.1.2.2.1.15"   'ifInUnknownProtos
                            _SNMP_IfIndexOperationalStatus.NodeIfInUnknownProtos = CLng(VarValue)
                        Case "1.3.6.1.2.1.2.2.1.16"   'ifOutOctets
                            _SNMP_IfIndexOperationalStatus.NodeIfOutOctets = CLng(VarValue)
                        Case "1.3.6.1.2.1.2.2.1.17"   'ifOutUcastPkts
                            _SNMP_IfIndexOperationalStatus.NodeIfOutUcastPkts = CLng(VarValue)
                        Case "1.3.6.1.2.1.2.2.1.18"   'ifOutNUcastPkts
                            _SNMP_IfIndexOperationalStatus.NodeIfOutNUcastPkts = CLng(VarValue)
                        Case "1.3.6.1.2.1.2.2.1.19"   'ifOutDiscards
                            _SNMP_IfIndexOperationalStatus.NodeIfOutDiscards = CLng(VarValue)
                        Case "1.3.6.1.2.1.2.2.1.20"   'ifOutErrors
                            _SNMP_IfIndexOperationalStatus.NodeIfOutErrors = CLng(VarValue)
                        Case "1.3.6.1.2.1.2.2.1.21"   'ifOutQlen
                            _SNMP_IfIndexOperationalStatus.NodeIfOutQlen = CLng(VarValue)
                        Case "1.3.6.1.2.1.2.2.1.22"   'ifSpecific
                            _SNMP_IfIndexOperationalStatus.NodeIfSpecific = CLng(VarValue)
                    End Select


                    VarValue = Nothing
                Next


                ' Both branches raise the same event with the same counters and status fields.
                ' They differ only in the flag argument and in the message text.
                If OidFailed = False Then
                    ' NodeIfInUnknownProtos, NodeIfOutQlen and the NodeIfHC fields are passed on
                    ' but never fetched by this method. "Ok" and False mark a run in which no
                    ' OID failed.
                    RaiseEvent ReturnSNMPInOutAllCounters(MonitorTime, ipaddress, Ifinterface, _SNMP_IfIndexOperationalStatus.NodeIfInOctets, _SNMP_IfIndexOperationalStatus.NodeIfOutOctets, _SNMP_IfIndexOperationalStatus.NodeIfInUcastPkts, _SNMP_IfIndexOperationalStatus.NodeIfInNUcastPkts, _SNMP_IfIndexOperationalStatus.NodeIfInDiscards, _SNMP_IfIndexOperationalStatus.NodeIfInErrors, _SNMP_IfIndexOperationalStatus.NodeIfInUnknownProtos, _SNMP_IfIndexOperationalStatus.NodeIfOutUcastPkts, _SNMP_IfIndexOperationalStatus.NodeIfOutNUcastPkts, _SNMP_IfIndexOperationalStatus.NodeIfOutDiscards, _SNMP_IfIndexOperationalStatus.NodeIfOutErrors, _SNMP_IfIndexOperationalStatus.NodeIfOutQlen, False, 0, 0, 1, _SNMP_IfIndexOperationalStatus.NodeIfHCInOctets, _SNMP_IfIndexOperationalStatus.NodeIfHCInUcastPkts, _SNMP_IfIndexOperationalStatus.NodeIfHCInNUcastPkts, _SNMP_IfIndexOperationalStatus.NodeIfHCOutOctets, _SNMP_IfIndexOperationalStatus.NodeIfHCOutUcastPkts, _SNMP_IfIndexOperationalStatus.NodeIfHCOutNUcastPkts, _SNMP_IfIndexOperationalStatus.NodeAdminStatus, _SNMP_IfIndexOperationalStatus.NodeOperStatus, _SNMP_IfIndexOperationalStatus.NodeLastChange, "Ok", InterfaceType, _SNMP_IfIndexOperationalStatus.NodeSpeed)

                Else
                    If OidFailed = True Then

                        ' ErrorMessage is overwritten on each failure, so when several columns
                        ' fail only the last failure's text reaches listeners. The detail for each
                        ' failure has already gone out through ReturnError.
                        RaiseEvent ReturnSNMPInOutAllCounters(MonitorTime, ipaddress, Ifinterface, _SNMP_IfIndexOperationalStatus.NodeIfInOctets, _SNMP_IfIndexOperationalStatus.NodeIfOutOctets, _SNMP_IfIndexOperationalStatus.NodeIfInUcastPkts, _SNMP_IfIndexOperationalStatus.NodeIfInNUcastPkts, _SNMP_IfIndexOperationalStatus.NodeIfInDiscards, _SNMP_IfIndexOperationalStatus.NodeIfInErrors, _SNMP_IfIndexOperationalStatus.NodeIfInUnknownProtos, _SNMP_IfIndexOperationalStatus.NodeIfOutUcastPkts, _SNMP_IfIndexOperationalStatus.NodeIfOutNUcastPkts, _SNMP_IfIndexOperationalStatus.NodeIfOutDiscards, _SNMP_IfIndexOperationalStatus.NodeIfOutErrors, _SNMP_IfIndexOperationalStatus.NodeIfOutQlen, True, 0, 0, 1, _SNMP_IfIndexOperationalStatus.NodeIfHCInOctets, _SNMP_IfIndexOperationalStatus.NodeIfHCInUcastPkts, _SNMP_IfIndexOperationalStatus.NodeIfHCInNUcastPkts, _SNMP_IfIndexOperationalStatus.NodeIfHCOutOctets, _SNMP_IfIndexOperationalStatus.NodeIfHCOutUcastPkts, _SNMP_IfIndexOperationalStatus.NodeIfHCOutNUcastPkts, _SNMP_IfIndexOperationalStatus.NodeAdminStatus, _SNMP_IfIndexOperationalStatus.NodeOperStatus, _SNMP_IfIndexOperationalStatus.NodeLastChange, ErrorMessage, InterfaceType, _SNMP_IfIndexOperationalStatus.NodeSpeed)

                    End If
                End If
            Catch ex As Exception
                ' This path is reached for failures outside the per-OID handler, such as a
                ' malformed address or OID string. No counter event is raised then, so listeners
                ' receive only this ReturnError pair. oidstr names the last OID built, or is empty
                ' if the failure came before the loop.
                RaiseEvent ReturnError("Error in getSNMP_IfInterfaceCounter - SNMP " & ipaddress, ex.Message)
                RaiseEvent ReturnError("Error in getSNMP_IfInterfaceCounter - SNMP " & ipaddress, " Oid = " & oidstr)
                ' The session is disposed here and the variable cleared, so the Finally below
                ' skips a second Dispose.
                If Not IsNothing(_snmpclass) Then
                    _snmpclass.Dispose()
                    _snmpclass = Nothing
                End If
            Finally

                ' On the normal path this is the only cleanup. It runs after the event handlers
                ' have returned, because RaiseEvent calls them synchronously.
                If Not IsNothing(_snmpclass) Then
                    _snmpclass.Dispose()
                    _snmpclass = Nothing
                End If
            End Try
            ' Results are delivered only through events. Callers get Nothing whether or not the
            ' poll succeeded.
            Return Nothing
        Catch ex As Exception
            ' This handler's return value is also Nothing, so the caller cannot tell from the
            ' return value which level of failure occurred.
            RaiseEvent ReturnError("Error in getSNMP_IfInterfaceCounter - Generel " & ipaddress, ex.Message)
            Return Nothing
        End Try
    End Function

End Class
