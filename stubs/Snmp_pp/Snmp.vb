' Stand-in for the SNMP++ .NET wrapper (Org.Snmp.Snmp_pp), which can't be had here: targets, the
' session that sends a request over UDP and waits for its response, and the exceptions.
Imports System.Net
Imports System.Net.Sockets

Namespace Org.Snmp.Snmp_pp

    Public MustInherit Class SnmpTarget
        ''' <summary>Milliseconds a request waits for its answer; a target takes it when it is made.</summary>
        Public Shared Property DefaultTimeout As Integer = 3000
        ''' <summary>How many times a request is sent again after a timeout.</summary>
        Public Shared Property DefaultRetries As Integer = 3
        Friend ReadOnly Address As Address
        Friend ReadOnly Version As SnmpVersion
        Friend Timeout As Integer = DefaultTimeout
        Friend Retries As Integer = DefaultRetries

        Friend Sub New(address As Address, version As SnmpVersion)
            Me.Address = address
            Me.Version = version
        End Sub
    End Class

    ''' <summary>A v1 or v2c agent and its communities.</summary>
    Public Class CTarget
        Inherits SnmpTarget
        Friend ReadOnly ReadCommunity As String
        Friend ReadOnly WriteCommunity As String

        Public Sub New(address As Address, version As SnmpVersion, readCommunity As String, writeCommunity As String)
            MyBase.New(address, version)
            Me.ReadCommunity = readCommunity
            Me.WriteCommunity = writeCommunity
        End Sub

        Public Sub New(address As Address, version As SnmpVersion, readCommunity As String, writeCommunity As String, retries As Integer, timeout As Integer)
            Me.New(address, version, readCommunity, writeCommunity)
            Me.Retries = retries
            Me.Timeout = timeout
        End Sub
    End Class

    ''' <summary>A v3 agent and the USM user to reach it as.</summary>
    Public Class UTarget
        Inherits SnmpTarget
        Friend ReadOnly User As String

        Public Sub New(address As Address, user As String, model As SecurityModel)
            MyBase.New(address, SnmpVersion.Ver3)
            Me.User = user
        End Sub
    End Class

    ''' <summary>An error status in the agent's response (RFC 3416), such as 2 noSuchName or 17 notWritable.</summary>
    Public Class SnmpException
        Inherits Exception
        Public ReadOnly Property ErrorStatus As Integer
        Public ReadOnly Property ErrorIndex As Integer

        Public Sub New(errorStatus As Integer, errorIndex As Integer)
            MyBase.New("SNMP error status " & errorStatus & " at index " & errorIndex)
            Me.ErrorStatus = errorStatus
            Me.ErrorIndex = errorIndex
        End Sub
    End Class

    ''' <summary>A failure of the request itself, such as no answer in time.</summary>
    Public Class SnmpClassException
        Inherits Exception
        Public ReadOnly Property Status As Snmp_ppStatus

        Public Sub New(status As Snmp_ppStatus, message As String)
            MyBase.New(message)
            Me.Status = status
        End Sub
    End Class

    Public Class Snmp
        Implements IDisposable
        Private Shared LastId As Integer = Environment.TickCount And &HFFFFFF

        Public Sub New(v3 As Boolean)
        End Sub

        Friend Shared Function NextId() As Integer
            Return Threading.Interlocked.Increment(LastId) And Integer.MaxValue
        End Function

        ''' <summary>Sends the request and returns the agent's response. Throws SnmpClassException
        ''' (SNMP_CLASS_TIMEOUT) when no answer comes, SnmpException for an error status.</summary>
        Public Function Invoke(pdu As Pdu, target As SnmpTarget) As Pdu
            If TypeOf target Is UTarget Then Return V3MP.Instance.Invoke(pdu, DirectCast(target, UTarget))
            Dim t = DirectCast(target, CTarget)
            Dim community = If(pdu.Type = PduType.set_request, t.WriteCommunity, t.ReadCommunity)
            Dim id = NextId()
            Dim message = Ber.Seq(Ber.Int(t.Version), Ber.Octets(New OctetStr(community).Bytes), Ber.EncodePdu(pdu, id))
            Dim response As Pdu = Nothing
            Exchange(target, message,
                     Function(reply)
                         Dim parts = Ber.Read(reply, 0).Children()
                         Dim rid, status, index As Integer
                         Dim p = Ber.DecodePdu(parts(2), rid, status, index)
                         If rid <> id Then Return False
                         If status <> 0 Then Throw New SnmpException(status, index)
                         response = p
                         Return True
                     End Function)
            Return response
        End Function

        ''' <summary>Sends the message, again after each timeout, until accept takes a reply.</summary>
        Friend Shared Sub Exchange(target As SnmpTarget, message As Byte(), accept As Func(Of Byte(), Boolean))
            Using socket As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
                Dim endpoint As New IPEndPoint(target.Address.Ip, target.Address.Port)
                Dim buffer(65535) As Byte
                For attempt = 0 To Math.Max(0, target.Retries)
                    socket.SendTo(message, endpoint)
                    Dim deadline = Date.UtcNow.AddMilliseconds(target.Timeout)
                    Do
                        Dim left = (deadline - Date.UtcNow).TotalMilliseconds
                        If left <= 0 OrElse Not socket.Poll(CInt(left * 1000), SelectMode.SelectRead) Then Exit Do
                        Dim n = socket.Receive(buffer)
                        If accept(buffer.Take(n).ToArray()) Then Return
                    Loop
                Next
            End Using
            Throw New SnmpClassException(Snmp_ppStatus.SNMP_CLASS_TIMEOUT, "SNMP request to " & target.Address.ToString() & " timed out")
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
