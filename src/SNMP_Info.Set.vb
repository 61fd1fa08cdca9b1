Imports FGGeneral
Imports Org.Snmp
Imports Org.Snmp.Snmp_pp
Imports System.Net

Partial Public Class SNMP_Info

    ''' <summary>
    ''' Sets sysLocation (MIB-II 1.3.6.1.2.1.1.6.0) on the device, always over SNMPv1. Any exception
    ''' becomes Status False, with the message appended.
    ''' </summary>
    Public Function WriteSNMPLocation(IPAddress As String, readCommunity As String, WriteCommunity As String, Value As String) As SNMP_Data
        Try
            ' Each call builds its own session, address, target and PDU, so the three Write
            ' methods share no state and can be called in any order.
            Dim snmpSession As New Snmp_pp.Snmp(False)
            Dim Address As New UdpAddress(IPAddress)
            Dim version As SnmpVersion = SnmpVersion.Ver1
            Dim target As New CTarget(Address, version, readCommunity, WriteCommunity)
            ' The trailing .0 selects the single instance of this scalar object, and the value
            ' always goes out as an octet string built from Value.
            Dim setOid As New Snmp_pp.Oid("1.3.6.1.2.1.1.6.0")
            Dim octet As New Snmp_pp.OctetStr(Value)
            Dim varBind As New Snmp_pp.Vb(setOid, octet)
            Dim Pdu As New Snmp_pp.Pdu(Snmp_pp.PduType.set_request, varBind)
            ' Invoke throws on an error status in the response, so success means the device took
            ' the value.
            Dim Result As Snmp_pp.Pdu = snmpSession.Invoke(Pdu, target)
            ' Result is never inspected: reaching this line after Invoke is what counts as
            ' success.
            Dim R As New SNMP_Data()
            R.StatusText = "SNMP Set Succesfully"
            R.Status = True
            Return R
        Catch ex As Exception
            Dim R As New SNMP_Data()
            ' The exception text is appended directly, so a message "Timeout" yields "SNMP Failed
            ' to set value on device Timeout".
            R.StatusText = "SNMP Failed to set value on device " & ex.Message
            R.Status = False
            Return R
        End Try

    End Function

    ''' <summary>
    ''' Same as WriteSNMPLocation, but writes sysContact (1.3.6.1.2.1.1.4.0).
    ''' </summary>
    Public Function WriteSNMPContact(IPAddress As String, readCommunity As String, WriteCommunity As String, Value As String) As SNMP_Data
        Try
            Dim snmpSession As New Snmp_pp.Snmp(False)
            Dim Address As New UdpAddress(IPAddress)
            Dim version As SnmpVersion = SnmpVersion.Ver1
            Dim target As New CTarget(Address, version, readCommunity, WriteCommunity)
            ' Only this OID differs from WriteSNMPLocation. The version is fixed at 1, and both
            ' communities go into the target the same way.
            Dim setOid As New Snmp_pp.Oid("1.3.6.1.2.1.1.4.0")
            Dim octet As New Snmp_pp.OctetStr(Value)
            Dim varBind As New Snmp_pp.Vb(setOid, octet)
            Dim Pdu As New Snmp_pp.Pdu(Snmp_pp.PduType.set_request, varBind)
            Dim Result As Snmp_pp.Pdu = snmpSession.Invoke(Pdu, target)
            Dim R As New SNMP_Data()
            R.StatusText = "SNMP Set Succesfully"
            R.Status = True
            Return R
        Catch ex As Exception
            Dim R As New SNMP_Data()
            R.StatusText = "SNMP Failed to set value on device " & ex.Message
            R.Status = False
            Return R
        End Try

    End Function
    ''' <summary>
    ''' Same as WriteSNMPLocation, but writes sysName (1.3.6.1.2.1.1.5.0).
    ''' </summary>
    Public Function WriteSNMPSysName(IPAddress As String, readCommunity As String, WriteCommunity As String, Value As String) As SNMP_Data
        Try
            Dim snmpSession As New Snmp_pp.Snmp(False)
            Dim Address As New UdpAddress(IPAddress)
            Dim version As SnmpVersion = SnmpVersion.Ver1
            Dim target As New CTarget(Address, version, readCommunity, WriteCommunity)
            ' Only this OID differs from the other two Write methods, so any change to the request
            ' shape must be made in all three.
            Dim setOid As New Snmp_pp.Oid("1.3.6.1.2.1.1.5.0")
            Dim octet As New Snmp_pp.OctetStr(Value)
            Dim varBind As New Snmp_pp.Vb(setOid, octet)
            Dim Pdu As New Snmp_pp.Pdu(Snmp_pp.PduType.set_request, varBind)
            Dim Result As Snmp_pp.Pdu = snmpSession.Invoke(Pdu, target)
            Dim R As New SNMP_Data()
            R.StatusText = "SNMP Set Succesfully"
            R.Status = True
            Return R
        Catch ex As Exception
            Dim R As New SNMP_Data()
            R.StatusText = "SNMP Failed to set value on device " & ex.Message
            R.Status = False
            Return R
        End Try

    End Function
    ''' <summary>
    ''' Converts Value to the SNMP type named by snmpValue and sends it as a single set request.
    ''' Failures from CInt, CLng or CStr land in the Catch, with the message as StatusText.
    ''' </summary>
    Public Function SNMPSet(ipaddress As String, writecommunity As String, version As Integer, OID As String, Value As Object, snmpValue As SNMP_DataType) As SNMP_Data
        ' R is created before the Try so the Catch can fill in and return the same object.
        Dim R As New SNMP_Data()
        Dim snmpVer As SnmpVersion

        Try
            Dim Snmp As New Snmp_pp.Snmp(False)
            Dim Address As New UdpAddress(ipaddress)
            ' Any other version number leaves snmpVer at the enum's default value.
            If version = 1 Then
                snmpVer = SnmpVersion.Ver1

            ElseIf version = 2 Then
                snmpVer = SnmpVersion.Ver2
            End If
            ' varBind stays Nothing when snmpValue matches none of the cases below.
            Dim varBind As Snmp_pp.Vb = Nothing

            ' Only a set is sent, so the read community is left empty.
            Dim target As New CTarget(Address, snmpVer, "", writecommunity)
            Dim OID1 As New Snmp_pp.Oid(OID)
            Select Case snmpValue
                Case SNMP_DataType.SNMP_INTEGER32
                    ' CInt rounds halves to even and throws on text or out-of-range numbers. 2.5
                    ' gives 2 and 3.5 gives 4, while "abc" or 3000000000 lands in the Catch.
                    Dim SNMPInteger32 As New Snmp_pp.SnmpInt32(CInt(Value))
                    varBind = New Vb(OID1, SNMPInteger32)
                Case SNMP_DataType.SNMP_OCTETSTRING
                    Dim SNMPOctetSTR As New Snmp_pp.OctetStr(CStr(Value))
                    varBind = New Vb(OID1, SNMPOctetSTR)
                Case SNMP_DataType.SNMP_TIMETICKS
                    ' CLng rounds the same way as CInt but accepts the full Long range before
                    ' TimeTicks receives the value.
                    Dim SNMPTimeTicks As New Snmp_pp.TimeTicks(CLng(Value))
                    varBind = New Snmp_pp.Vb(OID1, SNMPTimeTicks)
                Case SNMP_DataType.SNMP_IPADDRESS
                    Dim Value1(3) As Byte
                    Dim parts() As String = Split(CStr(Value), ".")
                    Value1(0) = CByte(parts(0))
                    Value1(1) = CByte(parts(1))
                    Value1(2) = CByte(parts(2))
                    Value1(3) = CByte(parts(3))
                    Dim Ipobject As New Snmp_pp.OctetStr(Value1)
                    varBind = New Snmp_pp.Vb(OID1, Ipobject)
                Case SNMP_DataType.SNMP_GUAGE32
                    varBind = New Snmp_pp.Vb(OID1, New Snmp_pp.Gauge32(CLng(Value)))
                ' Unlike SNMP_IPADDRESS, this uses the library's IpAddress type rather than an
                ' octet string.
                Case SNMP_DataType.SNMP_IPADDRESS_OBJ
                    Dim SNMPIPAddress As New Snmp_pp.IpAddress(CStr(Value))
                    varBind = New Snmp_pp.Vb(OID1, SNMPIPAddress)
            End Select
            ' With no matching type nothing is sent, yet control still reaches Status True below.
            If Not IsNothing(varBind) Then
                Dim Pdu As New Snmp_pp.Pdu(Snmp_pp.PduType.set_request, varBind)
                Dim Result As Snmp_pp.Pdu = Snmp.Invoke(Pdu, target)
            End If

            Snmp = Nothing
            R.Status = True
            ' The success texts differ between the methods in this class, so callers should test
            ' Status rather than compare StatusText.
            R.StatusText = "SNMP Set Succesfull"
            Return R
        Catch ex As Exception
            R.Status = False
            R.StatusText = ex.Message
            Return R

        End Try

    End Function
    ''' <summary>
    ''' Builds one set request holding every value, so the device receives the whole batch in a
    ''' single PDU.
    ''' </summary>
    Public Function SNMPSetArray(ipaddress As String, writecommunity As String, version As Integer, snmpValues As ArrayList) As SNMP_Data
        Dim R As New SNMP_Data()
        Dim snmpVer As SnmpVersion

        Try
            Dim Snmp As New Snmp_pp.Snmp(False)
            Dim Address As New UdpAddress(ipaddress)
            If version = 1 Then
                snmpVer = SnmpVersion.Ver1

            ElseIf version = 2 Then
                snmpVer = SnmpVersion.Ver2
            End If
            ' VB array bounds are upper bounds, so a list of 3 values gives slots 0 to 2.
            Dim varBinds(snmpValues.Count - 1) As Snmp_pp.Vb

            Dim target As New CTarget(Address, snmpVer, "", writecommunity)
            Dim i1 As Integer = 0
            ' i1 advances for every item, including ones whose conversion failed. Each slot in
            ' varBinds therefore matches the item's position in the list, and a failed item leaves
            ' its slot Nothing.
            For Each s As SNMP_Data_Value In snmpValues
                ' The Oid is built outside the per-type Try blocks, so a bad OID string in any
                ' item throws to the outer Catch and nothing from the batch is sent.
                Dim OID1 As New Snmp_pp.Oid(s.OID)
                ' A Datatype that matches no case also leaves its slot Nothing.
                Select Case s.Datatype
                    Case SNMP_DataType.SNMP_INTEGER32
                        ' A failed conversion is swallowed here so the rest of the batch is still
                        ' built.
                        Try
                            Dim SNMPInteger32 As New Snmp_pp.SnmpInt32(CInt(s.Value))
                            varBinds(i1) = New Vb(OID1, SNMPInteger32)
                        Catch ex As Exception

                        End Try
                    Case SNMP_DataType.SNMP_OCTETSTRING
                        Try
                            Dim SNMPOctetSTR As New Snmp_pp.OctetStr(CStr(s.Value))
                            varBinds(i1) = New Vb(OID1, SNMPOctetSTR)
                        Catch ex As Exception
                        End Try


                    Case SNMP_DataType.SNMP_TIMETICKS
                        Try
                            Dim SNMPTimeTicks As New Snmp_pp.TimeTicks(CLng(s.Value))
                            varBinds(i1) = New Snmp_pp.Vb(OID1, SNMPTimeTicks)
                        Catch ex As Exception

                        End Try
                    Case SNMP_DataType.SNMP_IPADDRESS
                        Try
                            Dim Value1(3) As Byte
                            Dim IPHex As String = ""
                            Dim parts() As String = Split(CStr(s.Value), ".")
                            ' IPAddress.Parse throws on text that is not an address, which sends
                            ' the item to the inner Catch before any characters are built.
                            Value1 = System.Net.IPAddress.Parse(s.Value.ToString).GetAddressBytes()
                            IPHex = Chr(CInt(parts(0)))
                            IPHex += Chr(CInt(parts(1)))
                            IPHex += Chr(CInt(parts(2)))
                            IPHex += Chr(CInt(parts(3)))
                            Dim Ipobject As New Snmp_pp.OctetStr(IPHex)
                            varBinds(i1) = New Snmp_pp.Vb(OID1, Ipobject)
                        Catch ex As Exception
                        End Try
                    Case SNMP_DataType.SNMP_GUAGE32
                        Try
                            varBinds(i1) = New Snmp_pp.Vb(OID1, New Snmp_pp.Gauge32(CLng(s.Value)))
                        Catch ex As Exception
                        End Try
                    Case SNMP_DataType.SNMP_IPADDRESS_OBJ
                        Try
                            varBinds(i1) = New Snmp_pp.Vb(OID1, New Snmp_pp.IpAddress(CStr(s.Value)))
                        Catch ex As Exception
                        End Try
                End Select
                i1 += 1
            Next
            ' varBinds is always dimensioned above, so this test is always true. An empty list
            ' gives a zero-length array.
            If Not IsNothing(varBinds) Then
                Dim Pdu As New Snmp_pp.Pdu(Snmp_pp.PduType.set_request, varBinds)
                Dim Result As Snmp_pp.Pdu = Snmp.Invoke(Pdu, target)
            End If

            Snmp = Nothing
            R.Status = True
            R.StatusText = "SNMP SetArray succesfull"
            Return R
        Catch ex As Exception
            R.Status = False
            R.StatusText = ex.Message
            Return R

        End Try

    End Function
    ''' <summary>
    ''' Takes the same inputs as SNMPSetArray and sends one PDU for the batch, but its per-type
    ''' conversions match SNMPSet, including the byte-array IP address. A failure is also written to
    ''' the console.
    ''' </summary>
    Public Function SNMPSetArray2(ipaddress As String, writecommunity As String, version As Integer, snmpValues As ArrayList) As SNMP_Data
        Dim R As New SNMP_Data()
        Dim snmpVer As SnmpVersion

        Try
            Dim Snmp As New Snmp_pp.Snmp(False)
            Dim Address As New UdpAddress(ipaddress)
            If version = 1 Then
                snmpVer = SnmpVersion.Ver1

            ElseIf version = 2 Then
                snmpVer = SnmpVersion.Ver2
            End If
            Dim varBinds(snmpValues.Count - 1) As Snmp_pp.Vb

            Dim target As New CTarget(Address, snmpVer, "", writecommunity)
            Dim i1 As Integer = 0
            ' Unlike SNMPSetArray, a conversion failure on any item throws to the outer Catch, so
            ' nothing from the batch is sent.
            For Each s As SNMP_Data_Value In snmpValues
                Dim OID1 As New Snmp_pp.Oid(s.OID)
                Select Case s.Datatype
                    Case SNMP_DataType.SNMP_INTEGER32
                        Dim SNMPInteger32 As New Snmp_pp.SnmpInt32(CInt(s.Value))
                        varBinds(i1) = New Vb(OID1, SNMPInteger32)
                    Case SNMP_DataType.SNMP_OCTETSTRING
                        Dim SNMPOctetSTR As New Snmp_pp.OctetStr(CStr(s.Value))
                        varBinds(i1) = New Vb(OID1, SNMPOctetSTR)
                    Case SNMP_DataType.SNMP_TIMETICKS
                        Dim SNMPTimeTicks As New Snmp_pp.TimeTicks(CLng(s.Value))
                        varBinds(i1) = New Snmp_pp.Vb(OID1, SNMPTimeTicks)
                    Case SNMP_DataType.SNMP_IPADDRESS
                        Dim Value1(3) As Byte
                        Dim parts() As String = Split(CStr(s.Value), ".")
                        Value1(0) = CByte(parts(0))
                        Value1(1) = CByte(parts(1))
                        Value1(2) = CByte(parts(2))
                        Value1(3) = CByte(parts(3))
                        Dim Ipobject As New Snmp_pp.OctetStr(Value1)
                        varBinds(i1) = New Snmp_pp.Vb(OID1, Ipobject)
                    Case SNMP_DataType.SNMP_GUAGE32
                        varBinds(i1) = New Snmp_pp.Vb(OID1, New Snmp_pp.Gauge32(CLng(s.Value)))
                    Case SNMP_DataType.SNMP_IPADDRESS_OBJ
                        Dim SNMPIPAddress As New Snmp_pp.IpAddress(CStr(s.Value))
                        varBinds(i1) = New Snmp_pp.Vb(OID1, SNMPIPAddress)
                End Select
                ' i1 moves with the list position, so item n of snmpValues always fills slot n.
                i1 += 1
            Next
            If Not IsNothing(varBinds) Then
                Dim Pdu As New Snmp_pp.Pdu(Snmp_pp.PduType.set_request, varBinds)
                Dim Result As Snmp_pp.Pdu = Snmp.Invoke(Pdu, target)
            End If

            Snmp = Nothing
            R.Status = True
            R.StatusText = "SNMP SetArray succesfull"
            Return R
        Catch ex As Exception
            Console.WriteLine("Error in SNMPSet " & ex.Message)
            R.Status = False
            R.StatusText = ex.Message
            Return R

        End Try

    End Function

    ''' <summary>
    ''' Sends one set request per value, in list order, through SNMPSet. The caller gets the first
    ''' failed value's outcome, else the last one's, and an empty list returns a new, untouched
    ''' SNMP_Data.
    ''' </summary>
    Public Function SNMPSetArrayList(IPAddress As String, SNMPValues As List(Of SNMP_Data_Value), Cred As DeviceCredential, Timeout As Integer) As SNMP_Data
        Dim R As New SNMP_Data()
        Try
            Dim SNMP As New SNMP_Info
            Dim Failed As SNMP_Data = Nothing
            For Each sValue In SNMPValues
                ' Each value is a separate session and request, so values set before a failing one
                ' stay applied on the device. ProtocolVersion is passed as SNMPSet's version
                ' number.
                R = SNMP.SNMPSet(IPAddress, Cred.CommunityWrite, Cred.ProtocolVersion, sValue.OID, sValue.Value, sValue.Datatype)
                ' Failed keeps only the first failure. Outcomes OK, fail A, fail B return A, while
                ' OK, OK return the second OK.
                If Not R.Status AndAlso IsNothing(Failed) Then Failed = R
            Next
            Return If(Failed, R)
        Catch ex As Exception
            ' Cred is only read inside the loop, so a Nothing Cred throws here only when the list
            ' has items. A Nothing list also lands here.
            R.Status = False
            R.StatusText = ex.Message
            Return R
        End Try
    End Function

    Private Function iptohex(IpAddress As String) As String
        Try
            Dim Value1(3) As Byte
            Dim IPHex As String = ""

            ' Any exception, such as fewer than four parts, is swallowed, and the function falls
            ' off its end and returns Nothing.
            Try
                Dim parts() As String = Split(IpAddress, ".")
                For i1 As Integer = 0 To 3
                    Dim s1 As String = ""
                    s1 = Hex(parts(i1))
                    ' Hex drops leading zeros, so single-digit results are padded to two digits.
                    ' Values above 255 still give more digits.
                    If s1.Length = 1 Then
                        s1 = "0" & s1
                    End If
                    ' Every pair, the last one included, is followed by a space.
                    IPHex += s1 & " "
                Next
                Return IPHex
            Catch ex As Exception

            End Try
        Catch ex As Exception

        End Try

    End Function

End Class
