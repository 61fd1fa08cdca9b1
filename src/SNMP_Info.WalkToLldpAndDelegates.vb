' Turns the rows of an SNMP walk into LLDP remote-neighbour records and into one
' system-information record, and declares the delegate signatures for error, uptime and
' interface-counter callbacks. WalkToLLDP makes one record per lldpRemChassisIdSubtype row, then
' fills the other columns into the record whose local port number and remote index match the row's
' OID. Because of this, subtype rows must come before the other columns in the walk data; a row
' with no matching record is dropped. Both walk functions catch every exception and return Nothing
' instead of a partial result.
Imports Org.Snmp.Snmp_pp
Imports FGGeneral
Imports System.Text
Imports System.Math

Partial Public Class SNMP_Info

    ''' <summary>
    ''' OIDs are matched exactly as given; unlike WalkToSystemInformation, no leading dot is
    ''' removed, so an OID such as ".1.0.8802..." matches no case and is skipped.
    ''' </summary>
    Public Function WalkToLLDP(WalkData As List(Of SNMP_Walk_Data)) As List(Of SNMP_lldpRemTable)
        Dim lldpList As New List(Of SNMP_lldpRemTable)
        Try
            For Each Item In WalkData
                ' For "1.0.8802.1.1.2.1.4.1.1.4.0.3.1", the last element "1" becomes lldpRemIndex
                ' and the one before it, "3", becomes lldpRemLocalPortNum; the "0" in front of
                ' them is not used.
                Dim o() As String = Split(Item.OID, ".")
                Select Case True
                    ' Only this column creates records. A second subtype row with the same port
                    ' and index adds another record, but Find returns the first match, so later
                    ' columns never reach the second one.
                    Case Item.OID.StartsWith("1.0.8802.1.1.2.1.4.1.1.4.") 'lldpRemChassisIdSubtype
                        Dim aLldp As New SNMP_lldpRemTable
                        aLldp.lldpRemChassisIdSubtype = Item.Value
                        aLldp.lldpRemLocalPortNum = o(o.Length - 2)
                        aLldp.lldpRemIndex = o(o.Length - 1)
                        lldpList.Add(aLldp)
                    Case Item.OID.StartsWith("1.0.8802.1.1.2.1.4.1.1.5.") 'lldpRemChassisId
                        ' The string-to-Long conversion throws if the element is not numeric; the
                        ' Catch then makes the whole call return Nothing.
                        Dim lldpRemIndex As Long = o(o.Length - 1)
                        Dim lldpRemLocalPortNum As Long = o(o.Length - 2)
                        Dim rLldp As SNMP_lldpRemTable = lldpList.Find(Function(p) p.lldpRemIndex = lldpRemIndex And p.lldpRemLocalPortNum = lldpRemLocalPortNum)
                        If Not IsNothing(rLldp) Then
                            If Not String.IsNullOrEmpty(Item.Value) Then
                                ' The subtype stored earlier decides how the chassis ID is
                                ' decoded, which is why the subtype column must be processed
                                ' first.
                                Select Case rLldp.lldpRemChassisIdSubtype
                                    Case LldpChassisIdSubtype.mac_address
                                        ' A MAC address is built from the raw bytes, not from the
                                        ' Value text.
                                        rLldp.lldpRemChassisId = mdSyslogFunctions.ByteToMacAddress(Item.Raw)
                                    Case Else
                                        ' Every other subtype is kept as the text of Value.
                                        rLldp.lldpRemChassisId = Item.Value
                                End Select
                            Else
                                ' Both a Nothing value and an empty value are stored as an empty
                                ' string, never Nothing.
                                rLldp.lldpRemChassisId = ""
                            End If
                        End If
                    Case Item.OID.StartsWith("1.0.8802.1.1.2.1.4.1.1.6.") 'lldpRemPortIdSubtype
                        Dim lldpRemIndex As Long = o(o.Length - 1)
                        Dim lldpRemLocalPortNum As Long = o(o.Length - 2)
                        Dim rLldp As SNMP_lldpRemTable = lldpList.Find(Function(p) p.lldpRemIndex = lldpRemIndex And p.lldpRemLocalPortNum = lldpRemLocalPortNum)
                        ' The port-ID subtype is only stored; the port ID below is kept as text
                        ' whatever its subtype.
                        If Not IsNothing(rLldp) Then rLldp.lldpRemPortIdSubtype = Item.Value
                    Case Item.OID.StartsWith("1.0.8802.1.1.2.1.4.1.1.7.") 'lldpRemPortId
                        Dim lldpRemIndex As Long = o(o.Length - 1)
                        Dim lldpRemLocalPortNum As Long = o(o.Length - 2)
                        Dim rLldp As SNMP_lldpRemTable = lldpList.Find(Function(p) p.lldpRemIndex = lldpRemIndex And p.lldpRemLocalPortNum = lldpRemLocalPortNum)
                        If Not IsNothing(rLldp) Then
                            If Not String.IsNullOrEmpty(Item.Value) Then
                                rLldp.lldpRemPortId = Item.Value
                            Else
                                rLldp.lldpRemPortId = ""
                            End If
                        End If
                    Case Item.OID.StartsWith("1.0.8802.1.1.2.1.4.1.1.8.") 'lldpRemPortDesc
                        Dim lldpRemIndex As Long = o(o.Length - 1)
                        Dim lldpRemLocalPortNum As Long = o(o.Length - 2)
                        Dim rLldp As SNMP_lldpRemTable = lldpList.Find(Function(p) p.lldpRemIndex = lldpRemIndex And p.lldpRemLocalPortNum = lldpRemLocalPortNum)
                        If Not IsNothing(rLldp) Then
                            If Not String.IsNullOrEmpty(Item.Value) Then
                                ' Surrounding spaces are trimmed from the description. The same
                                ' applies to the system name and the system description below.
                                rLldp.lldpRemPortDesc = Trim(Item.Value)
                            Else
                                rLldp.lldpRemPortDesc = ""
                            End If
                        End If
                    Case Item.OID.StartsWith("1.0.8802.1.1.2.1.4.1.1.9.") 'lldpRemSysName
                        Dim lldpRemIndex As Long = o(o.Length - 1)
                        Dim lldpRemLocalPortNum As Long = o(o.Length - 2)
                        Dim rLldp As SNMP_lldpRemTable = lldpList.Find(Function(p) p.lldpRemIndex = lldpRemIndex And p.lldpRemLocalPortNum = lldpRemLocalPortNum)
                        If Not IsNothing(rLldp) Then
                            If Not String.IsNullOrEmpty(Item.Value) Then
                                rLldp.lldpRemSysName = Trim(Item.Value)
                            Else
                                rLldp.lldpRemSysName = ""
                            End If
                        End If
                    Case Item.OID.StartsWith("1.0.8802.1.1.2.1.4.1.1.10.") 'lldpRemSysDesc
                        Dim lldpRemIndex As Long = o(o.Length - 1)
                        Dim lldpRemLocalPortNum As Long = o(o.Length - 2)
                        Dim rLldp As SNMP_lldpRemTable = lldpList.Find(Function(p) p.lldpRemIndex = lldpRemIndex And p.lldpRemLocalPortNum = lldpRemLocalPortNum)
                        If Not IsNothing(rLldp) Then
                            If Not String.IsNullOrEmpty(Item.Value) Then
                                rLldp.lldpRemSysdesc = Trim(Item.Value)
                            Else
                                rLldp.lldpRemSysdesc = ""
                            End If
                        End If
                    Case Item.OID.StartsWith("1.0.8802.1.1.2.1.4.1.1.11.") 'lldpRemSysCapSupported
                        Dim lldpRemIndex As Long = o(o.Length - 1)
                        Dim lldpRemLocalPortNum As Long = o(o.Length - 2)
                        Dim rLldp As SNMP_lldpRemTable = lldpList.Find(Function(p) p.lldpRemIndex = lldpRemIndex And p.lldpRemLocalPortNum = lldpRemLocalPortNum)
                        If Not IsNothing(rLldp) Then
                            If Not String.IsNullOrEmpty(Item.Value) Then
                            Else
                            End If
                        End If

                    Case Item.OID.StartsWith("1.0.8802.1.1.2.1.4.1.1.12.") 'lldpRemSysCapEnabled
                        Dim lldpRemIndex As Long = o(o.Length - 1)
                        Dim lldpRemLocalPortNum As Long = o(o.Length - 2)
                        Dim rLldp As SNMP_lldpRemTable = lldpList.Find(Function(p) p.lldpRemIndex = lldpRemIndex And p.lldpRemLocalPortNum = lldpRemLocalPortNum)
                        If Not IsNothing(rLldp) Then
                            If Not String.IsNullOrEmpty(Item.Value) Then
                            End If
                        End If
                End Select
            Next
            ' Records keep the order in which their subtype rows appeared.
            Return lldpList
        Catch ex As Exception
            ' Any failure throws away every record built so far, so callers must handle Nothing
            ' rather than an empty list.
            Return Nothing
        End Try
    End Function

#Region "System Information"

    ''' <summary>
    ''' Returns Nothing when WalkData is Nothing or when any row throws. An empty list gives a
    ''' record whose fields all keep their defaults.
    ''' </summary>
    Public Function WalkToSystemInformation(WalkData As List(Of SNMP_Walk_Data)) As SNMP_SystemInfo
        Dim aInf As New SNMP_SystemInfo
        Dim Item As SNMP_Walk_Data
        Dim o() As String

        Try
            If Not IsNothing(WalkData) Then
                For Each Item In WalkData
                    ' One leading dot is removed so that ".1.3.6.1.2.1.1.5.0" and
                    ' "1.3.6.1.2.1.1.5.0" reach the same case.
                    If Item.OID.StartsWith(".") Then Item.OID = Right(Item.OID, Item.OID.Length - 1)
                    o = Split(Item.OID, ".")

                    ' Matching is by prefix and the first true case wins. If the walk repeats an
                    ' OID, the later row overwrites the earlier value.
                    Select Case True
                        Case Item.OID.StartsWith("1.3.6.1.2.1.1.1.0") 'SysDescription
                            aInf.SysDescription = Item.Value
                        Case Item.OID.StartsWith("1.3.6.1.2.1.1.2.0") 'SysObjectID
                            aInf.SysObjectID = Item.Value
                        Case Item.OID.StartsWith("1.3.6.1.2.1.1.3.0") 'SysUptime
                            ' The value is assigned as it arrives from the walk, with no unit
                            ' conversion.
                            aInf.SysUptime = Item.Value
                        Case Item.OID.StartsWith("1.3.6.1.2.1.1.4.0") 'SysContact
                            aInf.SysContact = Item.Value
                        Case Item.OID.StartsWith("1.3.6.1.2.1.1.5.0") 'SysName
                            aInf.SysName = Item.Value
                        Case Item.OID.StartsWith("1.3.6.1.2.1.1.6.0") 'SysLocation
                            aInf.SysLocation = Item.Value
                        Case Item.OID.StartsWith("1.3.6.1.2.1.1.7.0") 'SysServices
                            aInf.SysServices = Item.Value
                    End Select
                Next
                Return aInf

            Else
                Return Nothing
            End If

        Catch ex As Exception

            Return Nothing

        End Try

    End Function

#End Region

    ''' <summary>
    ''' Signature for reporting a failure, passing the name of the routine and a message text.
    ''' </summary>
    Public Delegate Sub ReturnErrorEventHandler(SubRoutine As String, Message As String)

    ''' <summary>
    ''' Signature for reporting a failure as a Snmp_ppStatus code from the SNMP library.
    ''' </summary>
    Public Delegate Sub ReturnSNMPErrorEventHandler(ErrorType As Snmp_ppStatus)

    ''' <summary>
    ''' Signature for returning an uptime value as a Long.
    ''' </summary>
    Public Delegate Sub ReturnSNMPUptimeEventHandler(Uptime As Long)

    ''' <summary>
    ''' Signature, with no arguments, for signalling that an uptime request failed.
    ''' </summary>
    Public Delegate Sub ReturnSNMPUptimeErrorEventHandler()

    ''' <summary>
    ''' Signature for one reading of an interface's in and out octet counters on a given address,
    ''' with a time stamp and a Failed flag.
    ''' </summary>
    Public Delegate Sub ReturnSNMPInOutEventHandler(DateTime As Date, ipaddress As String, interfaceid As Integer, InOctets As Long, OutOctets As Long, Failed As Boolean)

    ''' <summary>
    ''' Carries the 32-bit counters as Long and the 64-bit high-capacity counters as UInt64,
    ''' together with the new and old uptime and the SNMP version. A receiver can use these to
    ''' compare the reading with the previous one.
    ''' </summary>
    Public Delegate Sub ReturnSNMPInOutAllCountersEventHandler(DateTime As Date, ipaddress As String, interfaceid As Integer, InOctets As Long, OutOctets As Long, IfInUcastPkts As Long, IfInNUcastPkts As Long, IfInDiscards As Long, IfInErrors As Long, IfInUnknownProtos As Long, IfOutUcastPkts As Long, IfOutNUcastPkts As Long, IfOutDiscards As Long, IfOutErrors As Long, IfOutQLen As Long, Failed As Boolean, newUptime As Long, oldUptime As Long, SNMPVersion As Integer, ifHCInOctets As UInt64, ifHCInUcastPkts As UInt64, ifHCInNucastPkts As UInt64, ifHCOutOctets As UInt64, ifHCOutUcastPkts As UInt64, ifHCOutNucastPkts As UInt64, ifAdminStatus As Integer, ifOperStatus As Integer, ifLAstChange As String, StatusText As String, InterfaceType As Integer, InterfaceSpeed As Long)

End Class
