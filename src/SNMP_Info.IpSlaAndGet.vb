' Creates, deletes and reads IP SLA monitor rows on a network device over SNMP, and also provides
' single-value Get helpers and a few table reads. setSNMP_IPSLA_Monitor first asks
' getNextIPSLAIndex for a free row number. It then builds one batch of varbinds keyed by that
' number for the chosen protocol, sends the batch through SNMPSetArray, writes the row's control
' column in a separate set and calls CiscoSaveRunningConfig. clearSNMP_IPSLA_Monitor undoes a row
' with three single sets on the same index. SNMPGet, SNMPGetData and SNMPGetTimeticks each open
' their own Snmp session, send one Get PDU and dispose the session, turning any failure into an
' empty string, Nothing or 0. The remaining functions pass base OIDs to SNMPGetNextArray.
Imports Org.Snmp.Snmp_pp
Imports System.Threading

Partial Public Class SNMP_Info

    ''' <summary>
    ''' Returns a SNMP_IPSLAData whose Status is True and IPSLAIndex is set only when both the batch
    ''' set and the follow-up control-column set succeed. Otherwise StatusText carries the device's
    ''' text, or a fixed message if an exception was thrown.
    ''' </summary>
    Public Function setSNMP_IPSLA_Monitor(ByVal ipaddress As String, ByVal readcommunity As String, ByVal writecommunity As String, ByVal Version As Integer, ByVal IPSLA_Monitor As FGGeneral.SNMP_rttMonitor) As FGGeneral.SNMP_IPSLAData
        Dim result As New FGGeneral.SNMP_IPSLAData
        Try
            Dim data As New FGGeneral.SNMP_Data
            Dim datavaluelist As New ArrayList
            Dim datavalue As FGGeneral.SNMP_Data_Value
            ' getNextIPSLAIndex returns -1 when its walk throws, so only a positive row number
            ' leads to any varbinds being built.
            Dim indexnr As Integer = getNextIPSLAIndex(ipaddress, readcommunity, Version)
            If (indexnr > 0) Then
                ' The chosen row number is stored on IPSLA_Monitor, so every OID below, the later
                ' control set and the returned IPSLAIndex all use the same row.
                IPSLA_Monitor.rttMonCtrlAdminIndex = indexnr
                ' Three protocol branches build different column sets. A protocol value matching
                ' none of them leaves datavaluelist empty.
                If (IPSLA_Monitor.rttMonEchoAdminProtocol = FGGeneral.IPSLA_RTT_Monitor_Protocols.ICMP_Echo_AKA_Ping) Then
                    ' Each branch writes 5 to the row's column ending in .9 as its first varbind.
                    ' The same column is written again with 1, in its own request, only after the
                    ' whole batch has been accepted.
                    datavalue = New FGGeneral.SNMP_Data_Value("1.3.6.1.4.1.9.9.42.1.2.1.1.9." & IPSLA_Monitor.rttMonCtrlAdminIndex, FGGeneral.SNMP_DataType.Integer, 5)
                    datavaluelist.Add(datavalue)
                    ' Each OID is a column prefix with the row number appended. For row 7, this
                    ' one becomes 1.3.6.1.4.1.9.9.42.1.2.1.1.4.7.
                    datavalue = New FGGeneral.SNMP_Data_Value("1.3.6.1.4.1.9.9.42.1.2.1.1.4." & IPSLA_Monitor.rttMonCtrlAdminIndex, FGGeneral.SNMP_DataType.Integer, IPSLA_Monitor.rttMonCtrlAdminRttType)
                    datavaluelist.Add(datavalue)
                    datavalue = New FGGeneral.SNMP_Data_Value("1.3.6.1.4.1.9.9.42.1.2.2.1.1." & IPSLA_Monitor.rttMonCtrlAdminIndex, FGGeneral.SNMP_DataType.Integer, IPSLA_Monitor.rttMonEchoAdminProtocol)
                    datavaluelist.Add(datavalue)
                    ' ICMP gives the target as an IpAddress value under column .2. The DNS branch
                    ' instead sends the target as a string under column .11.
                    datavalue = New FGGeneral.SNMP_Data_Value("1.3.6.1.4.1.9.9.42.1.2.2.1.2." & IPSLA_Monitor.rttMonCtrlAdminIndex, FGGeneral.SNMP_DataType.IpAddress, IPSLA_Monitor.rttMonEchoAdminTartgetAddress)
                    datavaluelist.Add(datavalue)
                    datavalue = New FGGeneral.SNMP_Data_Value("1.3.6.1.4.1.9.9.42.1.2.1.1.3." & IPSLA_Monitor.rttMonCtrlAdminIndex, FGGeneral.SNMP_DataType.String, IPSLA_Monitor.rttMonCtrlAdminTag)
                    datavaluelist.Add(datavalue)
                    ' The source address is optional. The nested checks add it only when it is not
                    ' Nothing and not empty, and test Nothing before reading Length.
                    If Not IsNothing(IPSLA_Monitor.rttMonEchoAdminSourceAddress) Then
                        If (IPSLA_Monitor.rttMonEchoAdminSourceAddress.Length > 0) Then
                            datavalue = New FGGeneral.SNMP_Data_Value("1.3.6.1.4.1.9.9.42.1.2.2.1.6." & IPSLA_Monitor.rttMonCtrlAdminIndex, FGGeneral.SNMP_DataType.IpAddress, IPSLA_Monitor.rttMonEchoAdminSourceAddress)
                            datavaluelist.Add(datavalue)
                        End If
                    End If
                    ' The start time is sent typed as UInteger32, unlike the Integer columns
                    ' around it.
                    datavalue = New FGGeneral.SNMP_Data_Value("1.3.6.1.4.1.9.9.42.1.2.5.1.2." & IPSLA_Monitor.rttMonCtrlAdminIndex, FGGeneral.SNMP_DataType.UInteger32, IPSLA_Monitor.rttMonScheduleAdminRttStartTime)
                    datavaluelist.Add(datavalue)
                    ' ICMP and TCP end their batch by writing 1 to column .10. The DNS branch does
                    ' not write this column.
                    datavalue = New FGGeneral.SNMP_Data_Value("1.3.6.1.4.1.9.9.42.1.2.1.1.10." & IPSLA_Monitor.rttMonCtrlAdminIndex, FGGeneral.SNMP_DataType.Integer, 1)
                    datavaluelist.Add(datavalue)
                ElseIf (IPSLA_Monitor.rttMonEchoAdminProtocol = FGGeneral.IPSLA_RTT_Monitor_Protocols.DNS_Lookup_Query) Then
                    ' Compared with ICMP, the DNS branch has no IpAddress target and adds
                    ' frequency and life columns.
                    datavalue = New FGGeneral.SNMP_Data_Value("1.3.6.1.4.1.9.9.42.1.2.1.1.9." & IPSLA_Monitor.rttMonCtrlAdminIndex, FGGeneral.SNMP_DataType.Integer, 5)
                    datavaluelist.Add(datavalue)
                    datavalue = New FGGeneral.SNMP_Data_Value("1.3.6.1.4.1.9.9.42.1.2.1.1.4." & IPSLA_Monitor.rttMonCtrlAdminIndex, FGGeneral.SNMP_DataType.Integer, IPSLA_Monitor.rttMonCtrlAdminRttType)
                    datavaluelist.Add(datavalue)
                    datavalue = New FGGeneral.SNMP_Data_Value("1.3.6.1.4.1.9.9.42.1.2.2.1.1." & IPSLA_Monitor.rttMonCtrlAdminIndex, FGGeneral.SNMP_DataType.Integer, IPSLA_Monitor.rttMonEchoAdminProtocol)
                    datavaluelist.Add(datavalue)
                    datavalue = New FGGeneral.SNMP_Data_Value("1.3.6.1.4.1.9.9.42.1.2.1.1.3." & IPSLA_Monitor.rttMonCtrlAdminIndex, FGGeneral.SNMP_DataType.String, IPSLA_Monitor.rttMonCtrlAdminTag)
                    datavaluelist.Add(datavalue)
                    datavalue = New FGGeneral.SNMP_Data_Value("1.3.6.1.4.1.9.9.42.1.2.2.1.11." & IPSLA_Monitor.rttMonCtrlAdminIndex, FGGeneral.SNMP_DataType.String, IPSLA_Monitor.rttMonEchoAdminTartgetAddressString)
                    datavaluelist.Add(datavalue)
                    If Not IsNothing(IPSLA_Monitor.rttMonEchoAdminSourceAddress) Then
                        If (IPSLA_Monitor.rttMonEchoAdminSourceAddress.Length > 0) Then
                            datavalue = New FGGeneral.SNMP_Data_Value("1.3.6.1.4.1.9.9.42.1.2.2.1.6." & IPSLA_Monitor.rttMonCtrlAdminIndex, FGGeneral.SNMP_DataType.IpAddress, IPSLA_Monitor.rttMonEchoAdminSourceAddress)
                            datavaluelist.Add(datavalue)
                        End If
                    End If
                    datavalue = New FGGeneral.SNMP_Data_Value("1.3.6.1.4.1.9.9.42.1.2.1.1.6." & IPSLA_Monitor.rttMonCtrlAdminIndex, FGGeneral.SNMP_DataType.Integer, IPSLA_Monitor.rttMonCtrlAdminFrequency)
                    datavaluelist.Add(datavalue)
                    datavalue = New FGGeneral.SNMP_Data_Value("1.3.6.1.4.1.9.9.42.1.2.5.1.2." & IPSLA_Monitor.rttMonCtrlAdminIndex, FGGeneral.SNMP_DataType.UInteger32, IPSLA_Monitor.rttMonScheduleAdminRttStartTime)
                    datavaluelist.Add(datavalue)
                    datavalue = New FGGeneral.SNMP_Data_Value("1.3.6.1.4.1.9.9.42.1.2.5.1.1." & IPSLA_Monitor.rttMonCtrlAdminIndex, FGGeneral.SNMP_DataType.Integer, IPSLA_Monitor.rttMonScheduleAdminRttLife)
                    datavaluelist.Add(datavalue)
                ElseIf (IPSLA_Monitor.rttMonEchoAdminProtocol = FGGeneral.IPSLA_RTT_Monitor_Protocols.TCP_Connect) Then
                    ' The TCP branch has the longest list: the IpAddress target, target port and
                    ' control-enable columns, plus frequency, life and column .10.
                    datavalue = New FGGeneral.SNMP_Data_Value("1.3.6.1.4.1.9.9.42.1.2.1.1.9." & IPSLA_Monitor.rttMonCtrlAdminIndex, FGGeneral.SNMP_DataType.Integer, 5)
                    datavaluelist.Add(datavalue)
                    datavalue = New FGGeneral.SNMP_Data_Value("1.3.6.1.4.1.9.9.42.1.2.1.1.4." & IPSLA_Monitor.rttMonCtrlAdminIndex, FGGeneral.SNMP_DataType.Integer, IPSLA_Monitor.rttMonCtrlAdminRttType)
                    datavaluelist.Add(datavalue)
                    datavalue = New FGGeneral.SNMP_Data_Value("1.3.6.1.4.1.9.9.42.1.2.2.1.1." & IPSLA_Monitor.rttMonCtrlAdminIndex, FGGeneral.SNMP_DataType.Integer, IPSLA_Monitor.rttMonEchoAdminProtocol)
                    datavaluelist.Add(datavalue)
                    datavalue = New FGGeneral.SNMP_Data_Value("1.3.6.1.4.1.9.9.42.1.2.1.1.3." & IPSLA_Monitor.rttMonCtrlAdminIndex, FGGeneral.SNMP_DataType.String, IPSLA_Monitor.rttMonCtrlAdminTag)
                    datavaluelist.Add(datavalue)
                    If Not IsNothing(IPSLA_Monitor.rttMonEchoAdminSourceAddress) Then
                        If (IPSLA_Monitor.rttMonEchoAdminSourceAddress.Length > 0) Then
                            datavalue = New FGGeneral.SNMP_Data_Value("1.3.6.1.4.1.9.9.42.1.2.2.1.6." & IPSLA_Monitor.rttMonCtrlAdminIndex, FGGeneral.SNMP_DataType.IpAddress, IPSLA_Monitor.rttMonEchoAdminSourceAddress)
                            datavaluelist.Add(datavalue)
                        End If
                    End If
                    datavalue = New FGGeneral.SNMP_Data_Value("1.3.6.1.4.1.9.9.42.1.2.2.1.2." & IPSLA_Monitor.rttMonCtrlAdminIndex, FGGeneral.SNMP_DataType.IpAddress, IPSLA_Monitor.rttMonEchoAdminTartgetAddress)
                    datavaluelist.Add(datavalue)
                    datavalue = New FGGeneral.SNMP_Data_Value("1.3.6.1.4.1.9.9.42.1.2.2.1.5." & IPSLA_Monitor.rttMonCtrlAdminIndex, FGGeneral.SNMP_DataType.Integer, IPSLA_Monitor.rttMonEchoAdminTargetPort)
                    datavaluelist.Add(datavalue)
                    datavalue = New FGGeneral.SNMP_Data_Value("1.3.6.1.4.1.9.9.42.1.2.2.1.8." & IPSLA_Monitor.rttMonCtrlAdminIndex, FGGeneral.SNMP_DataType.Integer, IPSLA_Monitor.rttMonEchoAdminControlEnable)
                    datavaluelist.Add(datavalue)
                    datavalue = New FGGeneral.SNMP_Data_Value("1.3.6.1.4.1.9.9.42.1.2.1.1.6." & IPSLA_Monitor.rttMonCtrlAdminIndex, FGGeneral.SNMP_DataType.Integer, IPSLA_Monitor.rttMonCtrlAdminFrequency)
                    datavaluelist.Add(datavalue)
                    datavalue = New FGGeneral.SNMP_Data_Value("1.3.6.1.4.1.9.9.42.1.2.5.1.2." & IPSLA_Monitor.rttMonCtrlAdminIndex, FGGeneral.SNMP_DataType.UInteger32, IPSLA_Monitor.rttMonScheduleAdminRttStartTime)
                    datavaluelist.Add(datavalue)
                    datavalue = New FGGeneral.SNMP_Data_Value("1.3.6.1.4.1.9.9.42.1.2.5.1.1." & IPSLA_Monitor.rttMonCtrlAdminIndex, FGGeneral.SNMP_DataType.Integer, IPSLA_Monitor.rttMonScheduleAdminRttLife)
                    datavaluelist.Add(datavalue)
                    datavalue = New FGGeneral.SNMP_Data_Value("1.3.6.1.4.1.9.9.42.1.2.1.1.10." & IPSLA_Monitor.rttMonCtrlAdminIndex, FGGeneral.SNMP_DataType.Integer, 1)
                    datavaluelist.Add(datavalue)
                End If
            End If
            ' All collected varbinds travel in one set request, so the device receives the row's
            ' columns together rather than one by one.
            data = SNMPSetArray(ipaddress, writecommunity, Version, datavaluelist)
            If (data.Status = True) Then
                ' This second request runs only when the batch succeeded. If the batch failed, the
                ' control column stays as the batch left it, or is never touched.
                Dim setdata As FGGeneral.SNMP_Data = SNMPSet(ipaddress, writecommunity, Version, "1.3.6.1.4.1.9.9.42.1.2.1.1.9." & IPSLA_Monitor.rttMonCtrlAdminIndex, 1, FGGeneral.SNMP_DataType.Integer)
                If (setdata.Status) Then
                    ' The return value of CiscoSaveRunningConfig is not inspected, so Status
                    ' reflects only the two sets.
                    CiscoSaveRunningConfig(ipaddress, readcommunity, writecommunity, Version)
                    result.Status = True
                    result.IPSLAIndex = IPSLA_Monitor.rttMonCtrlAdminIndex
                Else
                    result.Status = False
                    result.StatusText = setdata.StatusText
                End If
            Else
                ' A batch failure passes the status and text from SNMPSetArray straight through,
                ' and IPSLAIndex is left unset.
                result.Status = data.Status
                result.StatusText = data.StatusText
            End If
            Return result
        Catch ex As Exception
            ' Any exception, including one from building a value, yields the same fixed message
            ' and discards the exception text.
            result.Status = False
            result.StatusText = "Failed to Add IP SLA Monitor"
            Return result
        End Try

    End Function

    ''' <summary>
    ''' Walks column .2 of the row table and reads each returned OID's last element as a row number
    ''' in use. It returns the lowest number from 1 to 255 not yet used, and 1 when the walk returns
    ''' nothing. For example, rows 1, 2 and 4 give 3. A last element that is not numeric throws and
    ''' yields -1.
    ''' </summary>
    Public Function getNextIPSLAIndex(ByVal ipaddress As String, ByVal readCommunity As String, ByVal version As Integer) As Integer
        Try
            Dim indexlist As New SortedList
            Dim oids As String() = Nothing
            Dim data As FGGeneral.SNMPWalkCollection = WalkSubTree(ipaddress, readCommunity, version, "1.3.6.1.4.1.9.9.42.1.2.1.1.2")
            If (data.Count > 0) Then
                For Each item As FGGeneral.SNMP_Walk_Data In data
                    oids = Split(item.OID, ".")
                    ' The row number serves as both key and value, since the list is only queried
                    ' with Contains.
                    indexlist.Add(CType(oids(oids.Length - 1), Integer), CType(oids(oids.Length - 1), Integer))
                Next
                For index As Integer = 1 To 255
                    If Not indexlist.Contains(index) Then
                        Return index
                    End If
                Next
            Else
                Return 1
            End If
        Catch ex As Exception
            Return -1
        End Try

    End Function


    ''' <summary>
    ''' Deletes monitor row monitorIndex with three sets in a fixed order. A column in the table
    ''' ending .9.1.10 is set to 3, then the row's .9 column is set to 2 and then to 6. Only after
    ''' that last set succeeds is the configuration saved.
    ''' </summary>
    Public Function clearSNMP_IPSLA_Monitor(ByVal ipaddress As String, ByVal readCommunity As String, ByVal writeCommunity As String, ByVal version As Integer, ByVal monitorIndex As Integer) As Boolean
        Try
            SNMPSet(ipaddress, writeCommunity, version, "1.3.6.1.4.1.9.9.42.1.2.9.1.10." & monitorIndex, 3, FGGeneral.SNMP_DataType.Integer)
            SNMPSet(ipaddress, writeCommunity, version, "1.3.6.1.4.1.9.9.42.1.2.1.1.9." & monitorIndex, 2, FGGeneral.SNMP_DataType.Integer)
            If Not SNMPSet(ipaddress, writeCommunity, version, "1.3.6.1.4.1.9.9.42.1.2.1.1.9." & monitorIndex, 6, FGGeneral.SNMP_DataType.Integer).Status Then Return False
            CiscoSaveRunningConfig(ipaddress, readCommunity, writeCommunity, version)
            ' True means the device took the destroy set. The results of the first two sets and
            ' of the save are not inspected.
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads one OID and returns its value as text through SnmpSyntax.ToString. It returns an empty
    ''' string on any failure, so callers cannot tell an empty value from an error. Timeout defaults
    ''' to 5000 and is passed to CTarget.
    ''' </summary>
    Public Function SNMPGet(ByVal ipaddress As String, ByVal readcommunity As String, ByVal version As Integer, ByVal OID As String, Optional ByVal Timeout As Integer = 5000) As String
        Dim snmpSession As Snmp = Nothing
        Try
            snmpSession = New Snmp(False)
            Dim adres As New UdpAddress(ipaddress)
            Dim target As CTarget
            Dim o As Oid
            Dim requestPdu As Pdu

            Dim responsePdu As Pdu
            Dim val As String
            Dim snmpVer As SnmpVersion

            ' Only versions 1 and 2 are mapped to an SnmpVersion.
            If (version = 1) Then
                snmpVer = SnmpVersion.Ver1
            ElseIf (version = 2) Then
                snmpVer = SnmpVersion.Ver2
            End If

            target = New CTarget(adres, snmpVer, readcommunity, "", 3, Timeout)
            o = New Oid(OID)
            requestPdu = New Pdu(PduType.Get, o)
            responsePdu = snmpSession.Invoke(requestPdu, target)
            ' Only the first varbind of the response is read, matching the single OID in the
            ' request.
            Dim vbc As Vb = responsePdu.Vbs(0)
            Dim snmptag As SnmpSyntax = vbc.Value
            val = snmptag.ToString()
            ' The session is disposed as soon as the value is in hand, and then set to Nothing
            ' below.
            snmpSession.Dispose()

            snmpSession = Nothing
            o = Nothing
            requestPdu = Nothing
            responsePdu = Nothing
            vbc = Nothing
            snmptag = Nothing

            Return val
        Catch ex As Exception
            ' The session is disposed here only if it was created before the exception.
            If Not IsNothing(snmpSession) Then snmpSession.Dispose()
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Performs the same single Get as SNMPGet, but returns the first entry produced by
    ''' SNMPValToWalkData instead of a string, or Nothing on failure.
    ''' </summary>
    Public Function SNMPGetData(ByVal ipaddress As String, ByVal readcommunity As String, ByVal version As Integer, ByVal OID As String, Optional ByVal Timeout As Integer = 5000) As FGGeneral.SNMP_Walk_Data
        Dim datalist As List(Of FGGeneral.SNMP_Walk_Data) = New List(Of FGGeneral.SNMP_Walk_Data)
        Dim snmpSession As Snmp
        Try
            snmpSession = New Snmp(False)
            Dim adres As UdpAddress = New UdpAddress(ipaddress), target As CTarget, o As Oid, requestPdu As Pdu, responsePdu As Pdu
            Dim snmpVer As SnmpVersion
            If (version = 1) Then
                snmpVer = SnmpVersion.Ver1
            ElseIf (version = 2) Then
                snmpVer = SnmpVersion.Ver2
            End If
            target = New CTarget(adres, snmpVer, readcommunity, "", 3, Timeout)
            o = New Oid(OID)
            requestPdu = New Pdu(PduType.Get, o)
            responsePdu = snmpSession.Invoke(requestPdu, target)
            ' SNMPValToWalkData converts the response varbinds into SNMP_Walk_Data entries,
            ' keeping more than the plain text value.
            datalist = SNMPValToWalkData(responsePdu.Vbs)
            snmpSession.Dispose()

            ' Clearing the reference after disposing makes the Finally block skip a second Dispose
            ' on the success path.
            snmpSession = Nothing
            o = Nothing
            requestPdu = Nothing
            responsePdu = Nothing

            ' An empty list throws here, and the Catch turns that into Nothing.
            Return datalist(0)
        Catch ex As Exception
            Return Nothing
        Finally
            If Not IsNothing(snmpSession) Then snmpSession.Dispose()
            snmpSession = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the value as a Long only when the device answers with TimeTicks syntax. Any other
    ''' syntax, or any failure, gives 0.
    ''' </summary>
    Public Function SNMPGetTimeticks(ByVal ipaddress As String, ByVal readcommunity As String, ByVal version As Integer, ByVal OID As String, Optional ByVal Timeout As Integer = 5000) As Long
        Dim val As Long = 0
        Dim snmpSession As Snmp
        Try
            snmpSession = New Snmp(False)
            Dim adres As UdpAddress = New UdpAddress(ipaddress), target As CTarget, o As Oid, requestPdu As Pdu, responsePdu As Pdu
            Dim snmpVer As SnmpVersion
            If version = 1 Then snmpVer = SnmpVersion.Ver1 Else If version = 2 Then snmpVer = SnmpVersion.Ver2
            target = New CTarget(adres, snmpVer, readcommunity, "", 3, Timeout)
            o = New Oid(OID)
            requestPdu = New Pdu(PduType.Get, o)
            responsePdu = snmpSession.Invoke(requestPdu, target)
            Dim vbc As Vb = responsePdu.Vbs(0)
            Dim snmptag As SnmpSyntax = vbc.Value
            ' The syntax is checked before the DirectCast, so a non-TimeTicks value leaves val at
            ' 0 instead of throwing.
            If (snmptag.SmiSyntax = SmiSyntax.TimeTicks) Then
                Dim ticks As TimeTicks = DirectCast(snmptag, TimeTicks)
                val = ticks.ValueAsInt64
            End If
            snmpSession.Dispose()

            snmpSession = Nothing
            o = Nothing
            requestPdu = Nothing
            responsePdu = Nothing
            vbc = Nothing
            snmptag = Nothing

            Return val
        Catch ex As Exception
            If Not IsNothing(snmpSession) Then snmpSession.Dispose()
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Reads the latest result of one probe, its status and its value, once.
    ''' </summary>
    Public Function readLatestIPSLA_MonitorValue(ByVal ipaddress As String, ByVal readcommunity As String, ByVal version As Integer, ByVal MonitorIndex As Integer) As FGGeneral.SNMP_Data
        Dim result As New FGGeneral.SNMP_Data
        Try
            ' The sense and the value come from two separate Get requests and can reflect
            ' different probe runs. SNMPGet returns an empty string rather than throwing, so a
            ' failed read reaches the Else branch with an empty StatusText.
            Dim LatestMonitorSense As String = SNMPGet(ipaddress, readcommunity, version, "1.3.6.1.4.1.9.9.42.1.2.10.1.2." & MonitorIndex)
            Dim LatestMonitorValue As String = SNMPGet(ipaddress, readcommunity, version, "1.3.6.1.4.1.9.9.42.1.2.10.1.1." & MonitorIndex)
            ' Only a sense of "1" counts as success. For example, sense "1" with value "12" gives
            ' Status True, Value "12" and DataLoss 0. Any other sense gives Status False, DataLoss
            ' 100 and the raw sense as StatusText.
            If (LatestMonitorSense = "1") Then
                With result
                    .OID = "1.3.6.1.4.1.9.9.42.1.2.10.1.1." & MonitorIndex
                    .Status = True
                    .StatusText = "ok"
                    .Value = LatestMonitorValue
                    .DataLoss = 0
                End With
            Else
                With result
                    .OID = "1.3.6.1.4.1.9.9.42.1.2.10.1.1." & MonitorIndex
                    .Status = False
                    ' The raw sense string is kept as the status text, so callers see the device's
                    ' code rather than a message.
                    .StatusText = LatestMonitorSense
                    .Value = LatestMonitorValue
                    .DataLoss = 100
                End With
            End If
            Return result
        Catch ex As Exception
            With result
                ' DataType is set only on this exception path. The normal paths leave it at
                ' whatever SNMP_Data starts with.
                .DataType = "integer"
                .OID = "1.3.6.1.4.1.9.9.42.1.2.10.1.1." & MonitorIndex
                .Status = False
                .StatusText = ex.Message
                .Value = Nothing
            End With
            Return result
        End Try

    End Function

    'cisco port security
    Public Function getCiscoPortSecurityStatus(ByVal ip As String, ByVal community As String, ByVal version As Integer) As FGGeneral.SNMPWalkCollection
        ' Requests two tables in one SNMPGetNextArray call and flattens every returned row into
        ' one collection. It returns Nothing on any exception.
        Try
            Dim dataparts As FGGeneral.SNMP_Data_Value
            Dim snmpgetdatalist As New ArrayList
            ' The value Nothing is passed because only the OID and type matter in a read request.
            dataparts = New FGGeneral.SNMP_Data_Value("1.3.6.1.4.1.9.9.46.1.6.1.1.14", FGGeneral.SNMP_DataType.Integer, Nothing)
            snmpgetdatalist.Add(dataparts)
            dataparts = New FGGeneral.SNMP_Data_Value("1.3.6.1.4.1.9.9.68.1.2.2.1.1", FGGeneral.SNMP_DataType.Integer, Nothing)
            snmpgetdatalist.Add(dataparts)
            Dim snmpwalkdata As New ArrayList

            snmpwalkdata = SNMPGetNextArray(ip, community, version, snmpgetdatalist)

            Dim rows As New FGGeneral.SNMPWalkCollection
            ' Each element returned by SNMPGetNextArray is treated as a Vb array holding one row.
            ' SNMPValToWalkData converts that row before it is appended.
            For Each row As Vb() In snmpwalkdata
                rows.AddRange(SNMPValToWalkData(row))
            Next
            Return rows
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads one table through SNMPGetNextArray and returns its rows unconverted, in the Vb array
    ''' form that getCiscoPortSecurityStatus converts. It returns Nothing on any exception.
    ''' </summary>
    Public Function getCiscoVlanMemberShipUntagged(ByVal ip As String, ByVal community As String, ByVal version As Integer) As ArrayList
        Try
            Dim dataparts As FGGeneral.SNMP_Data_Value
            Dim snmpgetdatalist As New ArrayList

            dataparts = New FGGeneral.SNMP_Data_Value("1.3.6.1.4.1.9.9.68.1.2.2.1.1", FGGeneral.SNMP_DataType.Integer, Nothing)
            snmpgetdatalist.Add(dataparts)

            Dim snmpwalkdata As New ArrayList

            snmpwalkdata = SNMPGetNextArray(ip, community, version, snmpgetdatalist)

            Return snmpwalkdata
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the first table used by getCiscoPortSecurityStatus and returns its rows unconverted.
    ''' It returns Nothing on any exception.
    ''' </summary>
    Public Function getCiscoVlanTrunkStatus(ByVal ip As String, ByVal community As String, ByVal version As Integer) As ArrayList
        Dim dataparts As FGGeneral.SNMP_Data_Value
        Dim snmpgetdatalist As New ArrayList

        Try
            dataparts = New FGGeneral.SNMP_Data_Value("1.3.6.1.4.1.9.9.46.1.6.1.1.14", FGGeneral.SNMP_DataType.Integer, Nothing)
            snmpgetdatalist.Add(dataparts)

            Dim snmpwalkdata As New ArrayList

            snmpwalkdata = SNMPGetNextArray(ip, community, version, snmpgetdatalist)
            Return snmpwalkdata
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
