' Stand-in for the SNMP++ .NET wrapper (Org.Snmp.Snmp_pp), which can't be had here: the codes and
' names its callers use.
Namespace Org.Snmp.Snmp_pp

    ''' <summary>ASN.1/BER tag of a value; the other names are the spellings the callers use. The
    ''' members stand in value order, and the name ToString prints (its binary search lands there) is
    ''' the one the tag has in RFC 2578: Gauge32, TimeTicks...</summary>
    Public Enum SmiSyntax
        SMI_VOID = 0
        SMI_BINARY = 1
        Integer32 = 2
        SMI_INTEGER = 2
        SMI_INT32 = 2
        SMI_SYNTAX_INT32 = 2
        ASN_INTEGER = 2
        [Integer] = 2
        SMI_SYNTAX_BITS = 3
        OCTET_STR = 4
        OCTET_STRING = 4
        SMI_OCTET_STRING = 4
        SMI_STRING = 4
        SMI_SYNTAX_OCTETS = 4
        ASN_OCTET_STR = 4
        OctetString = 4
        SMI_NULL = 5
        Null = 5
        SMI_OID = 6
        ObjectIdentifier = 6
        SMI_SYNTAX_OID = 6
        IP_ADDRESS = 64
        SMI_IPADDRESS = 64
        IpAddress = 64
        SMI_IP_ADDRESS = 64
        SMI_SYNTAX_IPADD = 64
        ASN_APP_IPADDRESS = 64
        Counter32 = 65
        SMI_COUNTER32 = 65
        SMI_SYNTAX_CNTR32 = 65
        ASN_APP_COUNTER = 65
        SMI_GAUGE32 = 66
        Gauge32 = 66
        SMI_SYNTAX_GAUGE32 = 66
        ASN_APP_GAUGE = 66
        TIME_TICKS = 67
        TimeTicks = 67
        SMI_TIMETICKS = 67
        SMI_SYNTAX_TIMETICKS = 67
        ASN_TIMETICKS = 67
        Opaque = 68
        SMI_OPAQUE = 68
        SMI_SYNTAX_OPAQUE = 68
        ASN_OPAQUE = 68
        NsapAddress = 69
        NSAP_ADDRESS = 69
        Nsap = 69
        SMI_NSAPADDRESS = 69
        Counter64 = 70
        SMI_COUNTER64 = 70
        SMI_SYNTAX_CNTR64 = 70
        ASN_APP_COUNTER64 = 70
        UInteger32 = 71
        SMI_UINT32 = 71
        SMI_UINTEGER_32 = 71
        SMI_NOSUCHOBJECT = 128
        noSuchObject = 128
        SMI_NOSUCHINSTANCE = 129
        SMI_NO_SUCH_INSTANCE = 129
        SMI_SYNTAX_NOSUCHINSTANCE = 129
        noSuchInstance = 129
        SMI_ENDOFMIBVIEW = 130
        endOfMibView = 130
        SMI_END_OF_MIB_VIEW = 130
        SMI_SYNTAX_EOM = 130
    End Enum

    ''' <summary>The PDU tags.</summary>
    Public Enum PduType
        [Get] = &HA0
        SNMP_PDU_GET = &HA0
        GetNext = &HA1
        SNMP_PDU_GETNEXT = &HA1
        set_request = &HA3
        Report = &HA8
    End Enum

    ''' <summary>The version numbers as they go on the wire.</summary>
    Public Enum SnmpVersion
        Ver1 = 0
        One = 0
        V1 = 0
        SNMPv1 = 0
        Ver2 = 1
        Two = 1
        V2 = 1
        v2c = 1
        Ver2C = 1
        Ver3 = 3
        V3 = 3
    End Enum

    ''' <summary>Failures of the library itself, as opposed to error statuses of the agent.</summary>
    Public Enum Snmp_ppStatus
        SNMP_CLASS_TIMEOUT = -5
    End Enum

    Public Enum AuthProtocol
        SHA = 2
    End Enum

    Public Enum PrivProtocol
        DES = 2
    End Enum

    Public Enum SecurityModel
        USM = 3
    End Enum

    ''' <summary>The msgFlags bits of RFC 3412: 1 authentication, 2 privacy.</summary>
    Public Enum SecurityLevel
        AUTH_PRIV = 3
    End Enum

End Namespace

Namespace Org.Snmp.Smi

    ''' <summary>The same tags as SmiSyntax, under the names of the SMI enumeration.</summary>
    Public Enum SMI_ENUMS
        SMI_INT = 2
        SMI_STRING = 4
        SMI_IPADDRESS = 64
        SMI_COUNTER = 65
        SMI_GAUGE = 66
        SMI_TIMETICKS = 67
        SMI_OPAQUE = 68
        SMI_NSAP = 69
        SMI_COUNTER64 = 70
    End Enum

End Namespace
