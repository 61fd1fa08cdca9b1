' Stand-in for the SNMP++ .NET wrapper (Org.Snmp.Snmp_pp), which can't be had here: the codes
' its callers use.
Namespace Org.Snmp.Snmp_pp

    ''' <summary>ASN.1/BER tag of a value.</summary>
    Public Enum SmiSyntax
        SMI_VOID = 0
        SMI_BINARY = 1
        [Integer] = 2
        SMI_SYNTAX_BITS = 3
        OctetString = 4
        Null = 5
        ObjectIdentifier = 6
        IpAddress = 64
        Counter32 = 65
        Gauge32 = 66
        TimeTicks = 67
        Opaque = 68
        NsapAddress = 69
        Counter64 = 70
        UInteger32 = 71
        noSuchObject = 128
        noSuchInstance = 129
        endOfMibView = 130
    End Enum

    ''' <summary>The PDU tags.</summary>
    Public Enum PduType
        [Get] = &HA0
        GetNext = &HA1
        set_request = &HA3
        Report = &HA8
    End Enum

    ''' <summary>The version numbers as they go on the wire.</summary>
    Public Enum SnmpVersion
        Ver1 = 0
        Ver2 = 1
        Ver3 = 3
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
