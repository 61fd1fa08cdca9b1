' Stand-in for the SNMP++ .NET wrapper (Org.Snmp.Snmp_pp), which can't be had here: the value
' types. Each knows its tag and its BER content octets.
Imports System.Text

Namespace Org.Snmp.Snmp_pp

    Public MustInherit Class SnmpSyntax
        Public MustOverride ReadOnly Property SmiSyntax As SmiSyntax
        ''' <summary>The BER content octets, without tag and length.</summary>
        Friend MustOverride Function Content() As Byte()
    End Class

    Public Class Oid
        Inherits SnmpSyntax
        Friend ReadOnly Arcs As UInteger()

        ''' <summary>Dotted text; a leading or trailing dot is ignored.</summary>
        Public Sub New(oid As String)
            Arcs = oid.Split("."c, StringSplitOptions.RemoveEmptyEntries).Select(Function(a) UInteger.Parse(a)).ToArray()
        End Sub

        Friend Sub New(arcs As UInteger())
            Me.Arcs = arcs
        End Sub

        Public Function StartsWith(prefix As Oid) As Boolean
            Return Arcs.Length >= prefix.Arcs.Length AndAlso Arcs.Take(prefix.Arcs.Length).SequenceEqual(prefix.Arcs)
        End Function

        Public Overrides ReadOnly Property SmiSyntax As SmiSyntax
            Get
                Return SmiSyntax.ObjectIdentifier
            End Get
        End Property

        Friend Overrides Function Content() As Byte()
            Return Ber.OidContent(Arcs)
        End Function

        Public Overrides Function ToString() As String
            Return String.Join(".", Arcs)
        End Function
    End Class

    ''' <summary>Bytes; text goes in and out as code page 1252, one byte a character.</summary>
    Public Class OctetStr
        Inherits SnmpSyntax
        Private Shared ReadOnly Ansi As Encoding = CodePagesEncodingProvider.Instance.GetEncoding(1252)
        Public ReadOnly Property Bytes As Byte()

        Public Sub New(text As String)
            Bytes = Ansi.GetBytes(text)
        End Sub

        Public Sub New(bytes As Byte())
            Me.Bytes = bytes
        End Sub

        Public ReadOnly Property Length As Integer
            Get
                Return Bytes.Length
            End Get
        End Property

        Public Overrides ReadOnly Property SmiSyntax As SmiSyntax
            Get
                Return SmiSyntax.OctetString
            End Get
        End Property

        Friend Overrides Function Content() As Byte()
            Return Bytes
        End Function

        Public Overrides Function ToString() As String
            Return Ansi.GetString(Bytes)
        End Function

        Public Shared Narrowing Operator CType(value As OctetStr) As String
            Return value.ToString()
        End Operator
    End Class

    Public Class SnmpInt32
        Inherits SnmpSyntax
        Public ReadOnly Property Value As Integer

        Public Sub New(value As Integer)
            Me.Value = value
        End Sub

        Public Overrides ReadOnly Property SmiSyntax As SmiSyntax
            Get
                Return SmiSyntax.Integer
            End Get
        End Property

        Friend Overrides Function Content() As Byte()
            Return Ber.SignedContent(Value)
        End Function

        Public Overrides Function ToString() As String
            Return Value.ToString()
        End Function
    End Class

    ''' <summary>An unsigned 32-bit value (Unsigned32); the counters, gauges and ticks derive from it.</summary>
    Public Class SnmpUInt32
        Inherits SnmpSyntax
        Public ReadOnly Property ValueAsInt64 As Long

        Public Sub New(value As Long)
            ValueAsInt64 = value And UInteger.MaxValue
        End Sub

        Public Overrides ReadOnly Property SmiSyntax As SmiSyntax
            Get
                Return SmiSyntax.UInteger32
            End Get
        End Property

        Friend Overrides Function Content() As Byte()
            Return Ber.UnsignedContent(CULng(ValueAsInt64))
        End Function

        Public Overrides Function ToString() As String
            Return ValueAsInt64.ToString()
        End Function
    End Class

    Public Class Counter32
        Inherits SnmpUInt32

        Public Sub New(value As Long)
            MyBase.New(value)
        End Sub

        Public Overrides ReadOnly Property SmiSyntax As SmiSyntax
            Get
                Return SmiSyntax.Counter32
            End Get
        End Property
    End Class

    Public Class Gauge32
        Inherits SnmpUInt32

        Public Sub New(value As Long)
            MyBase.New(value)
        End Sub

        Public Overrides ReadOnly Property SmiSyntax As SmiSyntax
            Get
                Return SmiSyntax.Gauge32
            End Get
        End Property
    End Class

    ''' <summary>Hundredths of a second.</summary>
    Public Class TimeTicks
        Inherits SnmpUInt32

        Public Sub New(value As Long)
            MyBase.New(value)
        End Sub

        Public Overrides ReadOnly Property SmiSyntax As SmiSyntax
            Get
                Return SmiSyntax.TimeTicks
            End Get
        End Property

        ''' <summary>For example 9012345 gives "1 days 1:02:03.45".</summary>
        Public Overrides Function ToString() As String
            Dim t = TimeSpan.FromMilliseconds(ValueAsInt64 * 10)
            Return String.Format("{0} days {1}:{2:00}:{3:00}.{4:00}", t.Days, t.Hours, t.Minutes, t.Seconds, t.Milliseconds \ 10)
        End Function
    End Class

    Public Class Counter64
        Inherits SnmpSyntax
        Public ReadOnly Property Value As ULong

        Public Sub New(value As ULong)
            Me.Value = value
        End Sub

        Public ReadOnly Property ValueAsInt64 As Long
            Get
                Return BitConverter.ToInt64(BitConverter.GetBytes(Value), 0)
            End Get
        End Property

        Public Overrides ReadOnly Property SmiSyntax As SmiSyntax
            Get
                Return SmiSyntax.Counter64
            End Get
        End Property

        Friend Overrides Function Content() As Byte()
            Return Ber.UnsignedContent(Value)
        End Function

        Public Overrides Function ToString() As String
            Return Value.ToString()
        End Function
    End Class

    ''' <summary>An IPv4 address; also what a target is sent to.</summary>
    Public MustInherit Class Address
        Inherits SnmpSyntax
        Friend Ip As Global.System.Net.IPAddress
        Friend Port As Integer = 161

        Public Overrides ReadOnly Property SmiSyntax As SmiSyntax
            Get
                Return SmiSyntax.IpAddress
            End Get
        End Property

        Friend Overrides Function Content() As Byte()
            Return Ip.GetAddressBytes()
        End Function

        Public Overrides Function ToString() As String
            Return Ip.ToString()
        End Function
    End Class

    Public Class IpAddress
        Inherits Address

        Public Sub New(address As String)
            Ip = Global.System.Net.IPAddress.Parse(address)
        End Sub

        Friend Sub New(bytes As Byte())
            Ip = New Global.System.Net.IPAddress(bytes)
        End Sub
    End Class

    ''' <summary>An agent's address: port 161 unless another is given.</summary>
    Public Class UdpAddress
        Inherits Address

        Public Sub New(address As String)
            Me.New(address, 161)
        End Sub

        Public Sub New(address As String, port As Integer)
            Ip = Global.System.Net.IPAddress.Parse(address)
            Me.Port = port
        End Sub
    End Class

    ''' <summary>NULL, the v2c exceptions (noSuchObject, noSuchInstance, endOfMibView) and any tag
    ''' this library does not decode; ToString gives the name of the tag, or "" for NULL.</summary>
    Friend Class NullValue
        Inherits SnmpSyntax
        Private ReadOnly Tag As SmiSyntax

        Friend Sub New(tag As SmiSyntax)
            Me.Tag = tag
        End Sub

        Public Overrides ReadOnly Property SmiSyntax As SmiSyntax
            Get
                Return Tag
            End Get
        End Property

        Friend Overrides Function Content() As Byte()
            Return Array.Empty(Of Byte)()
        End Function

        Public Overrides Function ToString() As String
            Return If(Tag = SmiSyntax.Null, "", Tag.ToString())
        End Function
    End Class

End Namespace
