' Reads device status values over SNMP: the IP SLA control table, the inbound and outbound octet
' counters of one interface, CPU load for several device families, wireless controller memory
' figures and configuration change times. Five methods set the SnmpTarget default timeout and
' retries from the class's global settings, open a short-lived Snmp session, send Get requests for
' fixed OIDs and cast each reply to the syntax they expect, disposing the session afterwards. The
' others delegate to the class's WalkSubTree2, SNMPGet or SNMPGetTimeticks helpers and parse what
' comes back. Errors are caught and reported through the ReturnError event, after which methods
' return Nothing or 0. Interface octet counts reach callers only through the ReturnSNMPInOut
' event.
Option Explicit On

Imports Org.Snmp.Snmp_pp

Imports FGGeneral

Partial Public Class SNMP_Info

#Region "IP SLA"

    ''' <summary>
    ''' Walks the IP SLA control admin table on one device and builds one SNMP_rttMonCtrlAdminTable
    ''' per row, keyed by the row index at the end of each returned OID. Only owner column entries
    ''' create rows, and every later column looks its row up by index, so owner entries must arrive
    ''' before the other columns for the same index. Any exception, including a column entry whose
    ''' row was never created, is reported through ReturnError, and the function then returns
    ''' Nothing.
    ''' </summary>
    Public Function getSNMP_rttMonCtrlAdminIndex2(ipaddress As String, readcommunity As String, version As Integer) As List(Of SNMP_rttMonCtrlAdminTable)

        Dim Result As New List(Of SNMP_rttMonCtrlAdminTable)
        Dim Data As List(Of SNMP_Walk_Data)

        Data = New List(Of SNMP_Walk_Data)

        Try

            ' The version argument is passed through unchanged, with a timeout argument of 5000
            ' and port 161.
            Data = WalkSubTree2(ipaddress, readcommunity, version, "1.3.6.1.4.1.9.9.42.1.2.1.1", 5000, 161)

            ' A Nothing or empty walk result skips parsing and returns an empty list rather than
            ' Nothing.
            If Not IsNothing(Data) Then
                If Data.Count > 0 Then

                    For Each entry As SNMP_Walk_Data In Data

                        Dim Index1 As Long
                        Dim oidString As String

                        oidString = entry.OID
                        Dim parts As String() = Split(entry.OID, ".")
                        ' The last OID component is the row index: for
                        ' "1.3.6.1.4.1.9.9.42.1.2.1.1.2.7" the split yields "7" and Index1 becomes
                        ' 7. The text is converted to Long implicitly, so a non-numeric last part
                        ' throws and ends the walk in the Catch.
                        Index1 = parts(parts.Length - 1)

                        ' Select Case True runs the first Case whose test is true. The column 1
                        ' prefix ends with a dot so that column 10 OIDs such as "...1.2.1.1.10.7"
                        ' do not match it and reach their own Case.
                        Select Case True
                            Case oidString.StartsWith("1.3.6.1.4.1.9.9.42.1.2.1.1.1.")
                                'Do Nothing, do not want this information (not currently at least....

                            Case oidString.StartsWith("1.3.6.1.4.1.9.9.42.1.2.1.1.2") 'rttMonCtrlAdminOwner
                                ' Only this column adds rows; a repeated owner entry for the same
                                ' index would add a second row, and Find below would keep
                                ' returning the first.
                                Dim item As New SNMP_rttMonCtrlAdminTable
                                item.rttMonCtrlAdminIndex = Index1
                                item.rttMonCtrlAdminOwner = entry.Value.ToString
                                Result.Add(item)

                            Case oidString.StartsWith("1.3.6.1.4.1.9.9.42.1.2.1.1.3") 'rttMonCtrlAdminTag
                                Index1 = parts(parts.Length - 1)
                                Dim item As SNMP_rttMonCtrlAdminTable
                                ' Find returns the first row with this index, or Nothing if no
                                ' owner entry created one, in which case the assignment below
                                ' throws into the Catch.
                                item = Result.Find(Function(x) x.rttMonCtrlAdminIndex = Index1)
                                ' The tag is a DisplayString and is kept as the text of the value.
                                item.rttMonCtrlAdminTag = entry.Value.ToString
                            Case oidString.StartsWith("1.3.6.1.4.1.9.9.42.1.2.1.1.4") 'rttMonCtrlAdminRttType
                                Index1 = parts(parts.Length - 1)
                                Dim item As SNMP_rttMonCtrlAdminTable
                                item = Result.Find(Function(x) x.rttMonCtrlAdminIndex = Index1)
                                item.rttMonCtrlAdminRttType = entry.Value.ToString
                            Case oidString.StartsWith("1.3.6.1.4.1.9.9.42.1.2.1.1.5") 'rttMonCtrlAdminThreshold
                                Index1 = parts(parts.Length - 1)
                                Dim item As SNMP_rttMonCtrlAdminTable
                                item = Result.Find(Function(x) x.rttMonCtrlAdminIndex = Index1)
                                item.rttMonCtrlAdminThreshold = entry.Value.ToString
                            Case oidString.StartsWith("1.3.6.1.4.1.9.9.42.1.2.1.1.6") 'rttMonCtrlAdminFrequency
                                Index1 = parts(parts.Length - 1)
                                Dim item As SNMP_rttMonCtrlAdminTable
                                item = Result.Find(Function(x) x.rttMonCtrlAdminIndex = Index1)
                                item.rttMonCtrlAdminFrequency = entry.Value.ToString
                            Case oidString.StartsWith("1.3.6.1.4.1.9.9.42.1.2.1.1.7") 'rttMonCtrlAdminTimeout
                                Index1 = parts(parts.Length - 1)
                                Dim item As SNMP_rttMonCtrlAdminTable
                                item = Result.Find(Function(x) x.rttMonCtrlAdminIndex = Index1)
                                item.rttMonCtrlAdminTimeout = entry.Value.ToString
                            Case oidString.StartsWith("1.3.6.1.4.1.9.9.42.1.2.1.1.8") 'rttMonCtrlAdminVerifyData
                                Index1 = parts(parts.Length - 1)
                                Dim item As SNMP_rttMonCtrlAdminTable
                                item = Result.Find(Function(x) x.rttMonCtrlAdminIndex = Index1)
                                ' TruthValue: 1 is true, 2 is false.
                                item.rttMonCtrlAdminVerifyData = (CInt(entry.Value.ToString) = 1)
                            Case oidString.StartsWith("1.3.6.1.4.1.9.9.42.1.2.1.1.9") 'rttMonCtrlAdminStatus
                                Index1 = parts(parts.Length - 1)
                                Dim item As SNMP_rttMonCtrlAdminTable
                                item = Result.Find(Function(x) x.rttMonCtrlAdminIndex = Index1)
                                item.rttMonCtrlAdminStatus = entry.Value.ToString
                            Case oidString.StartsWith("1.3.6.1.4.1.9.9.42.1.2.1.1.10") 'rttMonCtrlAdminNvgen
                                Index1 = parts(parts.Length - 1)
                                Dim item As SNMP_rttMonCtrlAdminTable
                                item = Result.Find(Function(x) x.rttMonCtrlAdminIndex = Index1)
                                ' Any value other than 1, such as 2, stores False; text that CInt
                                ' cannot convert throws into the Catch.
                                item.rttMonCtrlAdminNvgen = (CInt(entry.Value.ToString) = 1)

                        End Select

                    Next
                End If
            End If

            ' Rows are returned in the order their owner entries arrived in the walk.
            Return (Result)

        Catch ex As Exception
            ' No Return follows, so after the event the function ends with Nothing.
            RaiseEvent ReturnError("getSNMP_InterfaceIndexNumber - SNMP " & ipaddress, ex.Message)
        End Try

    End Function

#End Region


    ''' <summary>
    ''' Reads the inbound and outbound octet counters of one interface with two SNMPv1 Gets and
    ''' passes both to listeners through ReturnSNMPInOut with the error flag False. The return value
    ''' is always Nothing. When the inner request block fails, ReturnError is raised first and then
    ''' ReturnSNMPInOut fires with zero counts and the flag True.
    ''' </summary>
    Public Function getSNMP_InOutBytes(ByVal ipaddress As String, ByVal readcommunity As String, ByVal writeCommunity As String, ByVal IfInterface As Integer) As String

        Try

            ' The SnmpTarget defaults are refreshed from the class's global timeout and retries on
            ' every call, so changes to those settings apply from the next request.
            SnmpTarget.DefaultTimeout = _GlobalTimeout
            SnmpTarget.DefaultRetries = _GlobalRetries

            Dim snmpSession As Org.Snmp.Snmp_pp.Snmp = Nothing

            Try
                ' Each call opens its own session, and the Finally disposes it whether the
                ' requests succeed or fail.
                snmpSession = New Org.Snmp.Snmp_pp.Snmp(False)
                Dim targetAddress = New UdpAddress(ipaddress)
                Dim version As SnmpVersion = SnmpVersion.Ver1
                ' The protocol is fixed at version 1 here, and both community strings go into the
                ' target.
                Dim Target = New CTarget(targetAddress, version, readcommunity, writeCommunity)

                Dim _bytesInOid As Oid
                Dim _bytesOutOid As Oid

                ' The interface number is appended as the instance suffix, so IfInterface 3
                ' requests IfInOctets & ".3" and IfOutOctets & ".3".
                _bytesInOid = New Oid(IfInOctets & "." & IfInterface)
                _bytesOutOid = New Oid(IfOutOctets & "." & IfInterface)


                Dim requestPdu As New Pdu(PduType.Get, _bytesInOid)
                Dim requestPdu2 As New Pdu(PduType.Get, _bytesOutOid)

                ' All other properties for the target are set to default values.

                Dim response As Pdu = snmpSession.Invoke(requestPdu, Target)
                ' The two counters are fetched in separate round trips, so they are read at
                ' slightly different moments, and a failure of the second discards the first.
                Dim response2 As Pdu = snmpSession.Invoke(requestPdu2, Target)

                Dim responseVb = response.Vbs(0)
                Dim responseVb2 = response2.Vbs(0)

                Dim mySnmpSyntax = responseVb.Value
                Dim mySnmpSyntax2 = responseVb2.Value

                ' CType requires each reply value to be a Counter32; any other syntax throws
                ' InvalidCastException and takes the zero-count error path.
                Dim mySnmpCounter32 = CType(mySnmpSyntax, Counter32)
                Dim mySnmpCounter322 = CType(mySnmpSyntax2, Counter32)

                ' The timestamp is taken after both replies have arrived, not when the requests
                ' were sent.
                RaiseEvent ReturnSNMPInOut(Date.Now, ipaddress, IfInterface, mySnmpCounter32.ValueAsInt64, mySnmpCounter322.ValueAsInt64, False)

                requestPdu = Nothing
                requestPdu2 = Nothing
                response = Nothing
                response2 = Nothing
                responseVb = Nothing
                responseVb2 = Nothing
                mySnmpSyntax = Nothing
                mySnmpSyntax2 = Nothing
                mySnmpCounter32 = Nothing
                mySnmpCounter322 = Nothing

            Catch ex As Exception
                RaiseEvent ReturnError("getSNMP_InOutBytes - SNMP " & ipaddress, ex.Message)
                ' Zero counts with the flag True let listeners tell a failed poll from a real
                ' reading.
                RaiseEvent ReturnSNMPInOut(Date.Now, ipaddress, IfInterface, 0, 0, True)
                ' The Finally still disposes the session before this Return completes.
                Return Nothing
            Finally
                If Not IsNothing(snmpSession) Then snmpSession.Dispose()
                snmpSession = Nothing
            End Try

            ' Success also returns Nothing, because the counts go out only through the event.
            Return Nothing
        Catch ex As Exception
            ' Reached only by failures outside the inner Try, such as setting the defaults; no
            ' ReturnSNMPInOut is raised on this path.
            RaiseEvent ReturnError("getSNMP_InOutBytes - Generel " & ipaddress, ex.Message)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Reads one Gauge32 at a fixed OID over SNMPv1 and returns it as Long. Return Nothing in a
    ''' Long function gives 0, so a failed read and a real reading of 0 look the same to the caller,
    ''' and only the ReturnError event separates them.
    ''' </summary>
    Public Function getSNMPCiscoCPU5Min(IPAddress As String, readcommunity As String, writecommunity As String, OID As String) As Long


        Try
            SnmpTarget.DefaultTimeout = _GlobalTimeout
            SnmpTarget.DefaultRetries = _GlobalRetries

            Dim snmpSession As Org.Snmp.Snmp_pp.Snmp = Nothing

            Try
                snmpSession = New Org.Snmp.Snmp_pp.Snmp(False)
                Dim targetAddress = New UdpAddress(IPAddress)
                Dim version As SnmpVersion = SnmpVersion.Ver1
                Dim Target = New CTarget(targetAddress, version, readcommunity, writecommunity)

                Dim _CiscoCPUOav As Oid


                _CiscoCPUOav = New Oid("1.3.6.1.4.1.9.9.109.1.1.1.1.5.1")


                Dim requestPdu As New Pdu(PduType.Get, _CiscoCPUOav)


                ' All other properties for the target are set to default values.

                Dim response As Pdu = snmpSession.Invoke(requestPdu, Target)

                Dim responseVb = response.Vbs(0)
                Dim mySnmpSyntax = responseVb.Value
                ' The reply must hold a Gauge32; any other syntax makes the cast throw, and the
                ' method reports the error and returns 0.
                Dim mySnmpGauge32 = CType(mySnmpSyntax, Gauge32)
                ' The value is already extracted, so the session can be disposed before returning;
                ' there is no Finally here, so the Catch repeats the disposal for the failure
                ' path.
                snmpSession.Dispose()
                snmpSession = Nothing
                _CiscoCPUOav = Nothing
                requestPdu = Nothing
                response = Nothing
                responseVb = Nothing
                mySnmpSyntax = Nothing
                Return mySnmpGauge32.ValueAsInt64
            Catch ex As Exception
                RaiseEvent ReturnError("getSNMPCiscoCPU5Min - SNMP " & IPAddress, ex.Message)
                If Not IsNothing(snmpSession) Then
                    snmpSession.Dispose()
                    snmpSession = Nothing
                End If
            End Try

        Catch ex As Exception
            RaiseEvent ReturnError("Error in getSNMPCiscoCPU5Min - Generel " & IPAddress, ex.Message)
        End Try

        ' Reached only after an error, where Nothing becomes 0 for the Long return type.
        Return Nothing

    End Function

    ''' <summary>
    ''' Reads a single SnmpInt32 at a fixed OID and returns it, or returns 0 after raising
    ''' ReturnError on any failure. Unlike the other direct reads, it takes the protocol version
    ''' from its argument and gives the target an empty write community.
    ''' </summary>
    Public Function getSNMPNetappCPU(IPAddress As String, readcommunity As String, Version As Integer) As Integer

        ' Locals are declared outside the Try so the Finally can reach the session and clear them,
        ' whichever way the Try ends.
        Dim snmpSession As Org.Snmp.Snmp_pp.Snmp = Nothing
        Dim targetAddress As UdpAddress
        Dim versionNumber As SnmpVersion
        Dim Target As CTarget
        Dim _NetappCPUOav As Oid
        Dim requestPdu As Pdu
        Dim response As Pdu
        Dim responseVb As Vb
        Dim mySnmpSyntax As SnmpSyntax

        Try
            SnmpTarget.DefaultTimeout = _GlobalTimeout
            SnmpTarget.DefaultRetries = _GlobalRetries

            snmpSession = New Org.Snmp.Snmp_pp.Snmp(False)
            targetAddress = New UdpAddress(IPAddress)
            ' 1 maps to Ver1 and 2 to Ver2; any other number, such as 0 or 3, falls to Ver3.
            If Version = 1 Then
                versionNumber = SnmpVersion.Ver1
            ElseIf Version = 2 Then
                versionNumber = SnmpVersion.Ver2
            Else
                versionNumber = SnmpVersion.Ver3
            End If
            Target = New CTarget(targetAddress, versionNumber, readcommunity, "")

            _NetappCPUOav = New Oid("1.3.6.1.4.1.789.1.2.1.3.0")


            requestPdu = New Pdu(PduType.Get, _NetappCPUOav)

            ' All other properties for the target are set to default values.

            response = snmpSession.Invoke(requestPdu, Target)

            responseVb = response.Vbs(0)
            mySnmpSyntax = responseVb.Value
            ' The cast requires an SnmpInt32 reply; a different syntax throws and ends in the
            ' Catch, which returns 0.
            Dim mySnmpInt32 = CType(mySnmpSyntax, SnmpInt32)
            Return mySnmpInt32.Value
        Catch ex As Exception
            RaiseEvent ReturnError("getSNMPNetappCPU - SNMP " & IPAddress, ex.Message)
            Return 0
        Finally
            ' The Finally runs after the return value has been computed, so disposing here does
            ' not change the number returned.
            If Not IsNothing(snmpSession) Then
                snmpSession.Dispose()
                snmpSession = Nothing
            End If
            _NetappCPUOav = Nothing
            requestPdu = Nothing
            response = Nothing
            responseVb = Nothing
            mySnmpSyntax = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Follows the same steps as getSNMPCiscoCPU5Min with a different fixed OID: one SNMPv1 Get, a
    ''' Gauge32 reply, disposal on both paths, and 0 after any error.
    ''' </summary>
    Public Function getSNMPFortinetCPU(IPAddress As String, readcommunity As String, writecommunity As String, OID As String) As Long


        Try
            SnmpTarget.DefaultTimeout = _GlobalTimeout
            SnmpTarget.DefaultRetries = _GlobalRetries

            Dim snmpSession As Org.Snmp.Snmp_pp.Snmp = Nothing

            Try
                snmpSession = New Org.Snmp.Snmp_pp.Snmp(False)
                Dim targetAddress = New UdpAddress(IPAddress)
                Dim version As SnmpVersion = SnmpVersion.Ver1
                Dim Target = New CTarget(targetAddress, version, readcommunity, writecommunity)

                Dim _FortinetCPUOav As Oid


                _FortinetCPUOav = New Oid("1.3.6.1.4.1.12356.1.8.0")


                Dim requestPdu As New Pdu(PduType.Get, _FortinetCPUOav)


                ' All other properties for the target are set to default values.

                Dim response As Pdu = snmpSession.Invoke(requestPdu, Target)

                Dim responseVb = response.Vbs(0)
                Dim mySnmpSyntax = responseVb.Value
                ' Any reply syntax other than Gauge32 throws here and leads to the 0 result.
                Dim mySnmpGauge32 = CType(mySnmpSyntax, Gauge32)
                snmpSession.Dispose()
                snmpSession = Nothing
                _FortinetCPUOav = Nothing
                requestPdu = Nothing
                response = Nothing
                responseVb = Nothing
                mySnmpSyntax = Nothing
                Return mySnmpGauge32.ValueAsInt64
            Catch ex As Exception
                RaiseEvent ReturnError("getSNMPFortinetCPU - SNMP " & IPAddress, ex.Message)
                If Not IsNothing(snmpSession) Then
                    snmpSession.Dispose()
                    snmpSession = Nothing
                End If
            End Try


        Catch ex As Exception
            RaiseEvent ReturnError("Error in getSNMPFortinetCPU - Generel " & IPAddress, ex.Message)
        End Try

        ' Reached only after an error, giving 0 for Long.
        Return Nothing

    End Function

    ''' <summary>
    ''' Follows the getSNMPCiscoCPU5Min steps but expects an SnmpInt32 reply, whose Value is widened
    ''' to Long on return.
    ''' </summary>
    Public Function getSNMPCiscoOldCPU5Min(IPAddress As String, readcommunity As String, writecommunity As String, OID As String) As Long


        Try
            SnmpTarget.DefaultTimeout = _GlobalTimeout
            SnmpTarget.DefaultRetries = _GlobalRetries

            Dim snmpSession As Org.Snmp.Snmp_pp.Snmp = Nothing

            Try
                snmpSession = New Org.Snmp.Snmp_pp.Snmp(False)
                Dim targetAddress = New UdpAddress(IPAddress)
                Dim version As SnmpVersion = SnmpVersion.Ver1
                Dim Target = New CTarget(targetAddress, version, readcommunity, writecommunity)

                Dim _CiscoOldCPUOav As Oid


                _CiscoOldCPUOav = New Oid("1.3.6.1.4.1.9.2.1.58.0")


                Dim requestPdu As New Pdu(PduType.Get, _CiscoOldCPUOav)


                ' All other properties for the target are set to default values.

                Dim response As Pdu = snmpSession.Invoke(requestPdu, Target)

                Dim responseVb = response.Vbs(0)
                Dim mySnmpSyntax = responseVb.Value
                ' A reply that is not an SnmpInt32 throws here, is reported, and leads to the 0
                ' result.
                Dim mySnmpInt32 = CType(mySnmpSyntax, SnmpInt32)
                snmpSession.Dispose()
                snmpSession = Nothing
                _CiscoOldCPUOav = Nothing
                requestPdu = Nothing
                response = Nothing
                responseVb = Nothing
                mySnmpSyntax = Nothing
                Return mySnmpInt32.Value
            Catch ex As Exception
                RaiseEvent ReturnError("getSNMPCiscoOldCPU5Min - SNMP " & IPAddress, ex.Message)
                If Not IsNothing(snmpSession) Then
                    snmpSession.Dispose()
                    snmpSession = Nothing
                End If
            End Try

        Catch ex As Exception
            RaiseEvent ReturnError("Error in getSNMPCiscoOldCPU5Min - Generel " & IPAddress, ex.Message)
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Delegates to SNMPGet for one fixed OID with a timeout argument of 5000 and parses the
    ''' returned text. Non-numeric text skips the Return, and the function reaches End Function,
    ''' which yields the default Long value 0. The same 0 follows a caught exception.
    ''' </summary>
    Public Function getSNMPCiscoWLC_CPU(ByVal IPAddress As String, ByVal readcommunity As String, ByVal version As Integer) As Long


        Try
            Dim s As String

            s = SNMPGet(IPAddress, readcommunity, version, "1.3.6.1.4.1.14179.1.1.5.1.0", 5000)

            If IsNumeric(s) Then
                ' CLng rounds fractional text to a whole number, so "12.7" gives 13, and numeric
                ' text beyond the range of Long throws into the Catch.
                Return CLng(s)
            End If

        Catch ex As Exception
            RaiseEvent ReturnError("Error in getSNMPCiscoWLC_CPU - Generel " & IPAddress, ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Uses the same SNMPGet call and numeric parsing as getSNMPCiscoWLC_CPU with a different fixed
    ''' OID, returning 0 for non-numeric text or an error.
    ''' </summary>
    Public Function getSNMPCiscoWLC_TotalMem(ByVal IPAddress As String, ByVal readcommunity As String, ByVal version As Integer) As Long


        Try
            Dim s As String

            s = SNMPGet(IPAddress, readcommunity, version, "1.3.6.1.4.1.14179.1.1.5.2.0", 5000)

            If IsNumeric(s) Then
                Return CLng(s)
            End If

        Catch ex As Exception
            RaiseEvent ReturnError("Error in getSNMPCiscoWLC_TotalMem - Generel " & IPAddress, ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Uses the same SNMPGet call and numeric parsing as getSNMPCiscoWLC_CPU with a different fixed
    ''' OID, returning 0 for non-numeric text or an error.
    ''' </summary>
    Public Function getSNMPCiscoWLC_FreeMem(ByVal IPAddress As String, ByVal readcommunity As String, ByVal version As Integer) As Long


        Try
            Dim s As String

            s = SNMPGet(IPAddress, readcommunity, version, "1.3.6.1.4.1.14179.1.1.5.3.0", 5000)

            If IsNumeric(s) Then
                Return CLng(s)
            End If

        Catch ex As Exception
            RaiseEvent ReturnError("Error in getSNMPCiscoWLC_FreeMem - Generel " & IPAddress, ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Gets a value through SNMPGetTimeticks, converts it to text with CStr and back with CLng, and
    ''' returns 0 when the text is not numeric or the helper throws.
    ''' </summary>
    Public Function getSNMPCiscoRunningLastSaved(ByVal IPAddress As String, ByVal readcommunity As String, ByVal version As Integer) As Long


        Try
            Dim s As String

            ' Together with the IsNumeric check, the CStr conversion makes any result that does
            ' not read as a number yield 0 instead of an exception.
            s = CStr(SNMPGetTimeticks(IPAddress, readcommunity, version, "1.3.6.1.4.1.9.9.43.1.1.2.0", 5000))

            If IsNumeric(s) Then
                Return CLng(s)
            End If

        Catch ex As Exception
            RaiseEvent ReturnError("Error in getSNMPCiscoRunningLastSaved - Generel " & IPAddress, ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Works like getSNMPCiscoRunningLastSaved with a different fixed OID, including the 0 result
    ''' for non-numeric text or an error.
    ''' </summary>
    Public Function getSNMPCiscoRunningLastChanged(ByVal IPAddress As String, ByVal readcommunity As String, ByVal version As Integer) As Long


        Try
            Dim s As String

            s = CStr(SNMPGetTimeticks(IPAddress, readcommunity, version, "1.3.6.1.4.1.9.9.43.1.1.1.0", 5000))

            If IsNumeric(s) Then
                Return CLng(s)
            End If

        Catch ex As Exception
            RaiseEvent ReturnError("Error in getSNMPCiscoRunningLastChanged - Generel " & IPAddress, ex.Message)
        End Try

    End Function

End Class
