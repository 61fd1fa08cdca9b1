' Reads single SNMP scalars from a device over UDP: system uptime, system description and system
' object ID. Each query method builds the request the same way: it opens an Snmp session, wraps
' the IP address and communities in a CTarget, sends one Get Pdu, and casts the first varbind to
' the syntax it expects. The uptime and description methods write the shared static
' SnmpTarget.DefaultTimeout and DefaultRetries before sending, while getSNMP_SysObjectID passes
' its limits to the CTarget instead. Exceptions are caught rather than rethrown and are reported
' through the class events or the returned SNMP_Data.
Imports Org.Snmp.Snmp_pp
Imports FGGeneral
Partial Public Class SNMP_Info

    ''' <summary>
    ''' These class-level timeout and retry values are what getSNMP_SysDescr copies into the
    ''' library-wide SnmpTarget defaults. Callers change them through SNMP_TimeOut and SNMP_Retry.
    ''' </summary>
    Private _GlobalTimeout As Integer = 3000
    Private _GlobalRetries As Integer = 3

    ''' <summary>
    ''' VB's Chr and Asc use the ANSI code page 1252, which .NET has only through this provider.
    ''' </summary>
    Shared Sub New()
        System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)
    End Sub

    ' ERROR EVENT
    Public Event ReturnError As ReturnErrorEventHandler

    ''' <summary>
    ''' These are the column OIDs of the MIB-II interface table's inbound and outbound octet
    ''' counters. Appending an interface index selects one interface's row.
    ''' </summary>
    Private IfInOctets As String = "1.3.6.1.2.1.2.2.1.10"
    Private IfOutOctets As String = "1.3.6.1.2.1.2.2.1.16"

    Public Event ReturnSNMPInOut As ReturnSNMPInOutEventHandler
    Public Event ReturnSNMPInOutAllCounters As ReturnSNMPInOutAllCountersEventHandler
    Public Event ReturnSNMPError As ReturnSNMPErrorEventHandler
    Public Event ReturnSNMPUptimeError As ReturnSNMPUptimeErrorEventHandler
    Public Event ReturnSNMPUptime As ReturnSNMPUptimeEventHandler

    ''' <summary>
    ''' Setting this value takes effect at the next getSNMP_SysDescr call, because that method reads
    ''' the field each time it runs.
    ''' </summary>
    Property SNMP_TimeOut() As Integer
        Get
            Return _GlobalTimeout
        End Get
        Set(ByVal value As Integer)
            _GlobalTimeout = value
        End Set
    End Property

    Property SNMP_Retry() As Integer
        Get
            Return _GlobalRetries
        End Get
        Set(ByVal value As Integer)
            _GlobalRetries = value
        End Set
    End Property

    ''' <summary>
    ''' The SNMPv3 user and its SHA and DES passwords that getSNMP_SysDescrV3 sends.
    ''' </summary>
    Property SNMP_V3User As String = "snmpv3user"
    Property SNMP_V3AuthPassword As String = "<auth-password>"
    Property SNMP_V3PrivPassword As String = "<priv-password>"
    ''' <summary>
    ''' Any exception from the enterprise lookup turns into an empty string, so callers should treat
    ''' an empty result as an unknown name.
    ''' </summary>
    Public Function getOIDName(ByVal OID As String) As String
        Try
            Return SNMP_Enterprise_oids.getEnterpriseOIDName(OID)
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Sends an SNMPv1 Get for sysUpTime.0 and returns the agent's TimeTicks as a Long. It also
    ''' raises ReturnError with the measured round-trip time, even on success. On any failure no
    ''' Return runs, so the function yields the Long default of 0.
    ''' </summary>
    Public Function get_snmpuptime(ByVal ipaddress As String, ByVal readcommunity As String, ByVal writeCommunity As String, Optional ByVal Timeout As Integer = 3000, Optional ByVal Retries As Integer = 3) As Long
        Try
            Dim s As Snmp = Nothing
            ' These defaults are static library settings, so they remain in force after this call
            ' for any later request that relies on them.
            SnmpTarget.DefaultTimeout = Timeout
            SnmpTarget.DefaultRetries = Retries
            Try
                s = New Snmp(False)
                Dim u As Address = New UdpAddress(ipaddress)
                Dim vr As SnmpVersion = SnmpVersion.Ver1

                Dim ta As CTarget = New CTarget(u, vr, readcommunity, writeCommunity)

                Dim oid As Oid = New Oid("1.3.6.1.2.1.1.3.0")
                Dim pdu As Pdu = New Pdu(PduType.Get, oid)
                ' The stopwatch brackets only Invoke, so the reported time excludes session and
                ' target setup.
                Dim watch = New System.Diagnostics.Stopwatch()
                watch.Start()

                Dim rp As Pdu = s.Invoke(pdu, ta)
                watch.Stop()

                RaiseEvent ReturnError("RTT SNMP Availability", "Rtt from IP : " & ipaddress & " " & watch.ElapsedMilliseconds.ToString & " ms")

                Dim svb As Vb = rp.Vbs(0)
                Dim syntax As SnmpSyntax = svb.Value
                ' If the agent answers with a different syntax, the cast throws and the general
                ' catch below reports it.
                Dim ticks = DirectCast(syntax, TimeTicks)
                ' TimeTicks count hundredths of a second; for example, 8640000 means the agent has
                ' been up one day.
                Dim uptime As Long = ticks.ValueAsInt64
                oid = Nothing
                pdu = Nothing
                rp = Nothing
                svb = Nothing
                syntax = Nothing

                RaiseEvent ReturnSNMPUptime(uptime)
                Return uptime

            Catch ex As SnmpClassException
                RaiseEvent ReturnSNMPUptimeError()
            Catch ex As Exception
                RaiseEvent ReturnError(ipaddress & " get_snmpuptime ", ex.Message)
            Finally
                ' The session is disposed on every path, including after the successful Return
                ' above.
                If Not IsNothing(s) Then
                    s.Dispose()
                    s = Nothing
                End If
            End Try
        Catch ex As Exception
            RaiseEvent ReturnError(ipaddress & " get_snmpuptime - Generel", ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Performs the same sysUpTime.0 request as get_snmpuptime but packages the outcome in an
    ''' SNMP_Data. On success that holds the tick count, the SMI syntax name and the response time;
    ''' it does not raise the round-trip event. Every failure path sets Status False, Value -1 and
    ''' the exception message.
    ''' </summary>
    Public Function get_SNMPUptimeWithResponse(ByVal ipaddress As String, ByVal readcommunity As String, ByVal writeCommunity As String, Optional ByVal Timeout As Integer = 3000, Optional ByVal Retries As Integer = 3) As SNMP_Data
        Dim ReturnData As New SNMP_Data
        Try
            Dim s As Snmp = Nothing
            SnmpTarget.DefaultTimeout = Timeout
            SnmpTarget.DefaultRetries = Retries
            Try
                s = New Snmp(False)
                Dim u As Address = New UdpAddress(ipaddress)
                Dim vr As SnmpVersion = SnmpVersion.Ver1

                Dim ta As CTarget = New CTarget(u, vr, readcommunity, writeCommunity)

                Dim oid As Oid = New Oid("1.3.6.1.2.1.1.3.0")
                Dim pdu As Pdu = New Pdu(PduType.Get, oid)
                Dim watch = New System.Diagnostics.Stopwatch()
                watch.Start()

                Dim rp As Pdu = s.Invoke(pdu, ta)
                watch.Stop()

                Dim svb As Vb = rp.Vbs(0)
                Dim syntax As SnmpSyntax = svb.Value
                Dim ticks = DirectCast(syntax, TimeTicks)
                Dim uptime As Long = ticks.ValueAsInt64
                RaiseEvent ReturnSNMPUptime(uptime)
                ReturnData.Status = True
                ReturnData.Value = uptime
                ReturnData.DataType = syntax.SmiSyntax.ToString
                ' Only the Invoke call is timed, so ResponseTime reflects network and agent delay,
                ' not local setup.
                ReturnData.ResponseTime = CInt(watch.ElapsedMilliseconds)
                oid = Nothing
                pdu = Nothing
                rp = Nothing
                svb = Nothing
                syntax = Nothing
                Return ReturnData

            Catch ex As SnmpClassException
                ReturnData.Status = False
                ReturnData.Value = -1
                ReturnData.StatusText = ex.Message
                Return ReturnData
            Catch ex As Exception
                RaiseEvent ReturnError(ipaddress & " get_snmpuptime ", ex.Message)
                ReturnData.Status = False
                ReturnData.Value = -1
                ReturnData.StatusText = ex.Message
                Return ReturnData
            Finally
                If Not IsNothing(s) Then
                    s.Dispose()
                    s = Nothing
                End If
            End Try
        Catch ex As Exception
            RaiseEvent ReturnError(ipaddress & " get_snmpuptime - Generel", ex.Message)
            ReturnData.Status = False
            ReturnData.Value = -1
            ReturnData.StatusText = ex.Message
            Return ReturnData
        End Try
    End Function
    ''' <summary>
    ''' Sends an SNMPv1 Get for sysDescr.0 using the class-level timeout and retries, and returns
    ''' the description text. On failure Value is left unset, and StatusText repeats the message
    ''' that ReturnError carries.
    ''' </summary>
    Public Function getSNMP_SysDescr(ByVal ipaddress As String, ByVal readcommunity As String, ByVal writeCommunity As String) As SNMP_Data
        Dim ReturnData As New SNMP_Data

        Try
            SnmpTarget.DefaultTimeout = _GlobalTimeout
            SnmpTarget.DefaultRetries = _GlobalRetries


            Dim s As Snmp = Nothing
            Try
                s = New Snmp(False)
                Dim u As Address = New UdpAddress(ipaddress)
                Dim vr As SnmpVersion = SnmpVersion.Ver1


                Dim ta As CTarget = New CTarget(u, vr, readcommunity, writeCommunity)

                Dim oid As Oid = New Oid("1.3.6.1.2.1.1.1.0")
                Dim pdu As Pdu = New Pdu(PduType.Get, oid)

                Dim rp As Pdu = s.Invoke(pdu, ta)
                Dim svb As Vb = rp.Vbs(0)
                Dim syntax As SnmpSyntax = svb.Value
                Dim octets As OctetStr = DirectCast(syntax, OctetStr)
                Dim Sysdescr As String = octets.ToString
                ' Carriage returns and line feeds are removed without inserting a separator, so a
                ' value of "Line1" CR LF "Line2" becomes "Line1Line2".
                Sysdescr = Sysdescr.Replace(vbCr, "")
                Sysdescr = Sysdescr.Replace(vbLf, "")

                ReturnData.Status = True
                ReturnData.Value = Sysdescr
                ReturnData.DataType = syntax.SmiSyntax.ToString

                oid = Nothing
                pdu = Nothing
                rp = Nothing
                svb = Nothing
                syntax = Nothing
                Return ReturnData
            Catch ex As Exception
                RaiseEvent ReturnError(ipaddress & " get_Sysdescr - generel", ex.Message)
                ' Because s is set to Nothing right after disposal, the Finally check skips it and
                ' the session is not disposed a second time.
                If Not IsNothing(s) Then
                    s.Dispose()
                    s = Nothing
                End If
                ReturnData.Status = False
                ReturnData.StatusText = ipaddress & " get_Sysdescr - generel " & ex.Message
                Return ReturnData
            Finally
                If Not IsNothing(s) Then
                    s.Dispose()
                    s = Nothing
                End If
            End Try
        Catch ex As Exception

            RaiseEvent ReturnError(ipaddress & " get_Sysdescr - end ", ex.Message)

            ReturnData.Status = False
            ReturnData.StatusText = ipaddress & " get_Sysdescr - generel " & ex.Message
            Return ReturnData
        End Try
    End Function

    ''' <summary>
    ''' Sends a Get for sysObjectID.0 and returns the agent's object identifier in dotted form. A
    ''' version of 1 selects SNMPv1 and 2 selects v2c; no other number is mapped. Timeout and retry
    ''' go to the CTarget constructor in the order retry then Timeout, so this method leaves the
    ''' static SnmpTarget defaults as they are.
    ''' </summary>
    Public Function getSNMP_SysObjectID(ByVal ipaddress As String, ByVal readcommunity As String, ByVal writeCommunity As String, ByVal version As Integer, Optional ByVal Timeout As Integer = 3000, Optional ByVal retry As Integer = 3) As SNMP_Data
        Dim ReturnData As New SNMP_Data

        Try


            Dim s As Snmp = Nothing
            Try
                s = New Snmp(False)
                Dim u As Address = New UdpAddress(ipaddress)
                Dim vr As SnmpVersion
                If version = 1 Then
                    vr = SnmpVersion.Ver1
                ElseIf version = 2 Then
                    vr = SnmpVersion.Ver2
                End If

                Dim ta As CTarget = New CTarget(u, vr, readcommunity, writeCommunity, retry, Timeout)

                Dim oid As Oid = New Oid("1.3.6.1.2.1.1.2.0")
                Dim pdu As Pdu = New Pdu(PduType.Get, oid)

                Dim rp As Pdu = s.Invoke(pdu, ta)
                Dim svb As Vb = rp.Vbs(0)
                Dim syntax As SnmpSyntax = svb.Value
                ' The value is itself an OID, so its string form can be passed to getOIDName.
                Dim objectId As Oid = DirectCast(syntax, Oid)


                ReturnData.Status = True
                ReturnData.Value = objectId.ToString
                ReturnData.DataType = syntax.SmiSyntax.ToString
                s.Dispose()
                oid = Nothing
                pdu = Nothing
                rp = Nothing
                svb = Nothing
                syntax = Nothing
                Return ReturnData
            Catch ex As Exception
                RaiseEvent ReturnError(ipaddress & " Error in SNMPSysObjectID - end", ex.Message)
                If Not IsNothing(s) Then
                    s.Dispose()
                    s = Nothing
                End If
                ' Value stays unset on this path; only Status and StatusText describe the failure.
                ReturnData.Status = False
                ReturnData.StatusText = ipaddress & " Error in SNMPSysObjectID - end " & ex.Message
                Return ReturnData
            Finally
                If Not IsNothing(s) Then
                    s.Dispose()
                    s = Nothing
                End If
            End Try
        Catch ex As Exception
            RaiseEvent ReturnError(ipaddress & " Error in SNMPSysObjectID - end", ex.Message)
            ReturnData.Status = False
            ReturnData.StatusText = ipaddress & " Error in SNMPSysObjectID - end " & ex.Message
            Return ReturnData
        End Try
    End Function

End Class
