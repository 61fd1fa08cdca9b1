' The project's own general data types that the library's files import from FGGeneral, with only
' the members those files use.
Namespace Global.FGGeneral

    ''' <summary>How SNMPSet, SNMPSetArray, SNMPGetArray and SNMPGetNextArray encode a value. Names
    ''' that the code treats as one type share one value.</summary>
    Public Enum SNMP_DataType
        ''' <summary>
        ''' Because several names share each value, the enum cannot tell them apart: SNMP_INT
        ''' compares equal to OBJECT_COUNTER and Int32, and ToString of a shared value may give any
        ''' of its names.
        ''' </summary>
        SNMP_INT = 1
        SNMP_INTEGER32 = 1
        Int32 = 1
        [Integer] = 1
        OBJECT_COUNTER = 1
        SNMP_STR = 2
        SNMP_OCTETSTRING = 2
        [String] = 2
        sNMPString = 2
        OBJECT_STRING = 2
        ASN_OCTET_STR = 2
        Octets = 2
        ''' <summary>
        ''' Timeticks and UInteger32 share value 3 and are encoded alike, while SNMP_GUAGE32 has its
        ''' own value 5.
        ''' </summary>
        SNMP_TIME = 3
        SNMP_TIMETICKS = 3
        UInteger32 = 3
        SNMP_IP = 4
        SNMP_IPADDRESS = 4
        IpAddress = 4
        SNMP_GUAGE32 = 5
        SNMP_IPADDRESS_OBJ = 6
        SNMP_DATE = 7
    End Enum

    ''' <summary>
    ''' A new SNMP_IfIndexOperationalStatus starts as SNMPLegacy because it is 0; the Fibre Channel
    ''' counter read reports FiberChannel in its events.
    ''' </summary>
    Public Enum SNMP_InterfaceType
        SNMPLegacy = 0
        FiberChannel = 1
    End Enum

    ''' <summary>
    ''' Undefined is 0, so a new SNMP_InterfaceTrunkState reads Undefined until TrunkState is set.
    ''' </summary>
    Public Enum Interface_TrunkState
        Undefined = 0
        Trunking = 1
        NotTrunking = 2
    End Enum

    ''' <summary>
    ''' Only one subtype is named here; SNMP_lldpRemTable keeps the subtype as a plain Integer, so
    ''' other subtypes arrive as numbers without a name.
    ''' </summary>
    Public Enum LldpChassisIdSubtype
        mac_address = 4
    End Enum

    ''' <summary>
    ''' Only these three protocols are named; SNMP_rttMonitor.rttMonEchoAdminProtocol has this type,
    ''' so any other protocol number has to be cast into it.
    ''' </summary>
    Public Enum IPSLA_RTT_Monitor_Protocols
        ICMP_Echo_AKA_Ping = 2
        TCP_Connect = 24
        DNS_Lookup_Query = 26
    End Enum

    Public Enum MonitorAgentType
        Device
    End Enum

    Public Enum MonitorType
        _SinglePerfCounter
        _PercentMulti
        SNMPWindowsDHCP5
    End Enum

    ''' <summary>
    ''' Reachable is the only member and is 0, so a new DeviceSettings already reports Reachable
    ''' before anything checks the device.
    ''' </summary>
    Public Enum DeviceStatus
        Reachable
    End Enum

    ''' <summary>The result of one read or write: Value holds whatever the call returns (text, a
    ''' number, an array or a list).</summary>
    Public Class SNMP_Data
        ''' <summary>
        ''' When this is False, Value is not meant to be read; the Fibre Channel counter read
        ''' forwards StatusText as its event status text in that case.
        ''' </summary>
        Public Status As Boolean
        Public StatusText As String
        ''' <summary>
        ''' For SNMPGetArray, Value is indexed in the order the OIDs were added, each element
        ''' carrying its own Value; callers read it late-bound, so a changed element type shows up
        ''' only at run time.
        ''' </summary>
        Public Value As Object
        Public DataType As String
        Public OID As String
        Public ResponseTime As Integer
        Public DataLoss As Integer
    End Class

    ''' <summary>One OID to read or write, with the type to send and the value for a set.</summary>
    Public Class SNMP_Data_Value
        Public OID As String
        Public Datatype As SNMP_DataType
        Public Value As Object

        ''' <summary>
        ''' The parameters share the fields' names, and VB ignores case, so the Me. qualifiers are
        ''' what make these assignments reach the fields. Value defaults to Nothing, which is all a
        ''' read needs.
        ''' </summary>
        Public Sub New(OID As String, Datatype As SNMP_DataType, Optional Value As Object = Nothing)
            Me.OID = OID
            Me.Datatype = Datatype
            Me.Value = Value
        End Sub
    End Class

    ''' <summary>One binding of a walk or get: Value as text, Raw the bytes of an octet string.</summary>
    Public Class SNMP_Walk_Data
        Public OID As String
        Public DataType As String
        Public Value As String
        Public Raw As Byte()
    End Class

    ''' <summary>
    ''' Being a List, it keeps the bindings in the order they were added, which for a walk is the
    ''' order GETNEXT returned them.
    ''' </summary>
    Public Class SNMPWalkCollection
        Inherits List(Of SNMP_Walk_Data)
    End Class

    Public Class DeviceCredential
        Public CommunityRead As String
        Public CommunityWrite As String
        ''' <summary>
        ''' Methods that take a version number map only 1 and 2, and in one case 3; any other value
        ''' leaves the SNMP version at its enum default.
        ''' </summary>
        Public ProtocolVersion As Integer
        Public Timeout As Integer
    End Class

    Public Class DeviceSettings
        Public IPAddress As String
        Public Status As DeviceStatus
        Public CredentialSNMP As DeviceCredential
        Public SNMP_SysObjectID As String
    End Class

    ''' <summary>
    ''' The 32-bit counters are held as Long, which fits the full unsigned 32-bit range, and the HC
    ''' counters as ULong, because a 64-bit counter can exceed Long's maximum.
    ''' </summary>
    Public Class SNMP_IfIndexOperationalStatus
        Public InterfaceType As SNMP_InterfaceType
        Public NodeIndex As Long
        Public NodeDescr As String
        Public NodeType As Integer
        Public NodeMTU As Integer
        ''' <summary>
        ''' The example program prints this as bit/s with thousands separators.
        ''' </summary>
        Public NodeSpeed As Long
        Public NodePhysAddress As String
        Public NodeAdminStatus As Integer
        ''' <summary>
        ''' The example program shows 1 as up and every other value as down.
        ''' </summary>
        Public NodeOperStatus As Integer
        Public NodeLastChange As String
        Public NodeIfName As String
        Public NodeIfAlias As String
        Public NodeIfInOctets As Long
        Public NodeIfInUcastPkts As Long
        ''' <summary>
        ''' The Fibre Channel counter read stores its packet counts in the NUcast fields and leaves
        ''' the Ucast and HC fields at 0.
        ''' </summary>
        Public NodeIfInNUcastPkts As Long
        Public NodeIfInDiscards As Long
        Public NodeIfInErrors As Long
        Public NodeIfInUnknownProtos As Long
        Public NodeIfOutOctets As Long
        Public NodeIfOutUcastPkts As Long
        Public NodeIfOutNUcastPkts As Long
        Public NodeIfOutDiscards As Long
        Public NodeIfOutErrors As Long
        Public NodeIfOutQlen As Long
        Public NodeIfSpecific As Long
        Public NodeIfHCInOctets As ULong
        Public NodeIfHCInUcastPkts As ULong
        Public NodeIfHCInNUcastPkts As ULong
        Public NodeIfHCOutOctets As ULong
        Public NodeIfHCOutUcastPkts As ULong
        Public NodeIfHCOutNUcastPkts As ULong
    End Class

    Public Class SNMP_TrunkVLANS
        Public VLANS As Byte()
        Public VLANS2K As Byte()
        Public VLANS3K As Byte()
        Public VLANS4K As Byte()
    End Class

    Public Class SNMP_InterfaceAccess
        Public IfIndex As Integer
        Public VlaNId As Integer
    End Class

    Public Class SNMP_InterfaceTrunkState
        Public IfIndex As Integer
        Public TrunkState As Interface_TrunkState
    End Class

    ''' <summary>
    ''' Every field keeps its default (0, Nothing or False) until the walk reaches its column, so a
    ''' row that lacks a column on the device keeps that default.
    ''' </summary>
    Public Class SNMP_rttMonCtrlAdminTable
        Public rttMonCtrlAdminIndex As Integer
        Public rttMonCtrlAdminOwner As String
        Public rttMonCtrlAdminTag As String
        Public rttMonCtrlAdminRttType As Integer
        Public rttMonCtrlAdminThreshold As Integer
        Public rttMonCtrlAdminFrequency As Integer
        Public rttMonCtrlAdminTimeout As Integer
        Public rttMonCtrlAdminVerifyData As Boolean
        Public rttMonCtrlAdminStatus As Integer
        Public rttMonCtrlAdminNvgen As Boolean
    End Class

    ''' <summary>The rows of an rttMonCtrlAdminTable. Find gives the position of the row with that
    ''' rttMonCtrlAdminIndex, or -1; the indexed properties set a field of that row.</summary>
    Public Class SNMP_RttAdminCollection
        Inherits ArrayList

        ''' <summary>
        ''' A linear scan where the first match wins, so a later row with the same index is never
        ''' found. DirectCast throws if the ArrayList holds any other object type.
        ''' </summary>
        Public Function Find(index As Integer) As Integer
            For i = 0 To Count - 1
                If DirectCast(Me(i), SNMP_rttMonCtrlAdminTable).rttMonCtrlAdminIndex = index Then Return i
            Next
            Return -1
        End Function

        ''' <summary>
        ''' When Find gives -1, Me(-1) throws, so each setter below needs the row to exist first;
        ''' the admin-table walk adds the row before setting any field.
        ''' </summary>
        Private Function Row(index As Integer) As SNMP_rttMonCtrlAdminTable
            Return DirectCast(Me(Find(index)), SNMP_rttMonCtrlAdminTable)
        End Function

        Public WriteOnly Property CtrlAdminIndex(index As Integer) As Integer
            Set(value As Integer)
                ' Changing the index changes how the row is found, so later calls with the old
                ' index no longer reach it.
                Row(index).rttMonCtrlAdminIndex = value
            End Set
        End Property

        Public WriteOnly Property CtrlAdminOwner(index As Integer) As String
            Set(value As String)
                Row(index).rttMonCtrlAdminOwner = value
            End Set
        End Property

        Public WriteOnly Property CtrlAdminTag(index As Integer) As String
            Set(value As String)
                Row(index).rttMonCtrlAdminTag = value
            End Set
        End Property

        Public WriteOnly Property CtrlAdminRttType(index As Integer) As Integer
            Set(value As Integer)
                Row(index).rttMonCtrlAdminRttType = value
            End Set
        End Property

        Public WriteOnly Property CtrlAdminThreshold(index As Integer) As Integer
            Set(value As Integer)
                Row(index).rttMonCtrlAdminThreshold = value
            End Set
        End Property

        Public WriteOnly Property CtrlAdminFrequency(index As Integer) As Integer
            Set(value As Integer)
                Row(index).rttMonCtrlAdminFrequency = value
            End Set
        End Property

        Public WriteOnly Property CtrlAdminTimeout(index As Integer) As Integer
            Set(value As Integer)
                Row(index).rttMonCtrlAdminTimeout = value
            End Set
        End Property

        Public WriteOnly Property CtrlAdminVerifyData(index As Integer) As Boolean
            Set(value As Boolean)
                Row(index).rttMonCtrlAdminVerifyData = value
            End Set
        End Property

        Public WriteOnly Property CtrlAdminStatus(index As Integer) As Integer
            Set(value As Integer)
                Row(index).rttMonCtrlAdminStatus = value
            End Set
        End Property

        Public WriteOnly Property CtrlAdminNvgen(index As Integer) As Boolean
            Set(value As Boolean)
                Row(index).rttMonCtrlAdminNvgen = value
            End Set
        End Property
    End Class

    ''' <summary>An IP SLA probe to create on a device.</summary>
    Public Class SNMP_rttMonitor
        Public rttMonCtrlAdminIndex As Integer
        Public rttMonCtrlAdminRttType As Integer
        Public rttMonCtrlAdminTag As String
        Public rttMonCtrlAdminFrequency As Integer
        Public rttMonEchoAdminProtocol As IPSLA_RTT_Monitor_Protocols
        Public rttMonEchoAdminTartgetAddress As String
        Public rttMonEchoAdminTartgetAddressString As String
        Public rttMonEchoAdminSourceAddress As String
        Public rttMonEchoAdminTargetPort As Integer
        Public rttMonEchoAdminControlEnable As Integer
        Public rttMonScheduleAdminRttStartTime As Long
        Public rttMonScheduleAdminRttLife As Integer
    End Class

    Public Class SNMP_IPSLAData
        Public Status As Boolean
        Public StatusText As String
        Public IPSLAIndex As Integer
    End Class

    Public Class SNMPMonitorConfiguration
        Public MonAgentType As MonitorAgentType
        Public MonType As MonitorType
        Public OID As String
        Public Description As String
        Public Active As Boolean
    End Class

    Public Class ProcessInfo
        Public ProcessID As Integer
        Public ProcessName As String
    End Class

    Public Class HWInventoryClass
        Public DeviceModel As String
        Public DeviceVendor As String
        Public SerialNumber As String
        Public SoftwareVersion As String
        Public ProductVersion As String
    End Class

    Public Class SNMP_ipnetToMediaTable
        Public ID As String
        Public IfIndex As Integer
        Public PhysAddress As String
        Public IPAddress As String
    End Class

    Public Class SNMP_dot1dBasePortTable
        Public dot1dBasePort As Integer
        Public dot1dBasePortIfIndex As Integer
        Public dot1dBasePortCircuit As String
        Public dot1dBasePortDelayExceededDiscards As Integer
        Public dot1dBasePortMtuExceededDiscards As Integer
    End Class

    Public Class SNMP_BridgeTable
        Public ID As String
        Public dot1dTpFdbAddress As String
        Public dot1dTpFdbPort As Integer
        Public dot1dTpFdbStatus As Integer
    End Class

    Public Class SNMP_lldpLocPortTable
        Public lldpLocPortNum As Integer
        Public lldpLocPortIdSubtype As Integer
        Public lldpLocPortId As String
        Public lldpLocPortDesc As String
    End Class

    Public Class SNMP_lldpRemTable
        Public lldpRemLocalPortNum As Integer
        Public lldpRemIndex As Integer
        Public lldpRemChassisIdSubtype As Integer
        Public lldpRemChassisId As String
        Public lldpRemPortIdSubtype As Integer
        Public lldpRemPortId As String
        Public lldpRemPortDesc As String
        Public lldpRemSysName As String
        Public lldpRemSysdesc As String
    End Class

    Public Class SNMP_lldpRemManAddr
        Public lldpRemLocalPortNum As Integer
        Public lldpRemManAddrSubType As Integer
        Public lldpRemManAddr As String
        Public lldpRemManAddrIfSubtype As Integer
        Public lldpRemManAddrIfId As Integer
        Public lldpRemManAddrOID As String
        Public IpVersion As Integer
    End Class

    ''' <summary>
    ''' SysUptime is kept as text, not as timeticks.
    ''' </summary>
    Public Class SNMP_SystemInfo
        Public SysDescription As String
        Public SysObjectID As String
        Public SysUptime As String
        Public SysContact As String
        Public SysName As String
        Public SysLocation As String
        Public SysServices As String
    End Class

    Public Module mdSyslogFunctions

        ''' <summary>A random whole number from min to max, both included.</summary>
        Public Function getRandomInt(min As Integer, max As Integer) As Integer
            ' Random.Next excludes its upper bound, hence max + 1: for min 1 and max 6, Next(1, 7)
            ' returns 1 to 6. A max of Integer.MaxValue makes max + 1 overflow and throw, and when
            ' max is min - 1, Next(min, min) returns min.
            Return Random.Shared.Next(min, max + 1)
        End Function

        ''' <summary>Bytes as two upper-case hex digits each, joined by colons: "00:1A:2B".</summary>
        Public Function ByteToMacAddress(bytes As Byte()) As String
            ' X2 pads each byte to two digits, so byte 5 becomes "05". Any number of bytes is
            ' accepted: an empty array gives an empty string, and Nothing throws from Select.
            Return String.Join(":", bytes.Select(Function(b) b.ToString("X2")))
        End Function

    End Module

End Namespace
