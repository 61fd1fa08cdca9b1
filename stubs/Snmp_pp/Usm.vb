' Stand-in for the SNMP++ .NET wrapper (Org.Snmp.Snmp_pp), which can't be had here: SNMPv3 with
' the user-based security model of RFC 3414 (engine discovery, SHA keys, HMAC-SHA-96, DES-CBC).
Imports System.Security.Cryptography

Namespace Org.Snmp.Snmp_pp

    Public Class V3MP
        Public Shared ReadOnly Property Instance As New V3MP
        Public ReadOnly Property Usm As New USM
        Private Shared Salt As Integer = Environment.TickCount

        ''' <summary>Discovers the agent's engine by a report, then sends the request at the PDU's
        ''' security level (authPriv) and returns the decrypted response.</summary>
        Friend Function Invoke(pdu As Pdu, target As UTarget) As Pdu
            Dim user = Usm.Users(target.User)
            Dim engineId = Array.Empty(Of Byte)()
            Dim boots, time As Integer
            Dim discovery = Message(New Pdu(PduType.Get, Array.Empty(Of Vb)()), &H4, engineId, 0, 0, "", Nothing, Nothing)
            Dim report As Pdu = Nothing
            Snmp.Exchange(target, discovery, Function(reply) Receive(reply, Nothing, report, engineId, boots, time))

            Dim authKey = Localize(user.AuthKey, engineId)
            Dim privKey = Localize(user.PrivKey, engineId)
            Dim saltBytes = BitConverter.GetBytes(boots).Reverse().Concat(BitConverter.GetBytes(Threading.Interlocked.Increment(Salt)).Reverse()).ToArray()
            Dim request = Message(pdu, &H4 Or pdu.SecurityLevel, engineId, boots, time, target.User,
                                  Function(scoped) DesCbc(privKey, saltBytes, scoped.Concat(Enumerable.Repeat(CByte(0), (8 - scoped.Length Mod 8) Mod 8)).ToArray(), True),
                                  saltBytes)
            Dim mac = New HMACSHA1(authKey).ComputeHash(request).Take(12).ToArray()
            Array.Copy(mac, 0, request, AuthenticationParametersAt(request), 12)
            Dim response As Pdu = Nothing
            Snmp.Exchange(target, request, Function(reply) Receive(reply, New Tuple(Of Byte(), Byte())(authKey, privKey), response, engineId, boots, time))
            If response.Type = PduType.Report Then Throw New Exception("SNMPv3 report " & response(0).ToString())
            Return response
        End Function

        ''' <summary>A v3 message; the authentication parameters are 12 zero bytes until signed.</summary>
        Private Function Message(pdu As Pdu, flags As Integer, engineId As Byte(), boots As Integer, time As Integer, user As String,
                                 protect As Func(Of Byte(), Byte()), salt As Byte()) As Byte()
            Dim scoped = Ber.Seq(Ber.Octets(engineId), Ber.Octets(Array.Empty(Of Byte)()), Ber.EncodePdu(pdu, Snmp.NextId()))
            Dim security = Ber.Seq(Ber.Octets(engineId), Ber.Int(boots), Ber.Int(time), Ber.Octets(New OctetStr(user).Bytes),
                                   Ber.Octets(If(salt Is Nothing, Array.Empty(Of Byte)(), New Byte(11) {})), Ber.Octets(If(salt, Array.Empty(Of Byte)())))
            Dim data = If(salt Is Nothing, scoped, Ber.Octets(protect(scoped)))
            Return Ber.Seq(Ber.Int(3), Ber.Seq(Ber.Int(Snmp.NextId()), Ber.Int(65507), Ber.Octets({CByte(flags)}), Ber.Int(3)), Ber.Octets(security), data)
        End Function

        Private Shared Function AuthenticationParametersAt(message As Byte()) As Integer
            Dim parts = Ber.Read(message, 0).Children()
            Dim inner = Ber.Read(message, parts(2).Start).Children()
            Return inner(4).Start
        End Function

        ''' <summary>Takes a reply: checks its digest when keys are given, decrypts it and reads
        ''' the engine, its boots and time and the PDU.</summary>
        Private Shared Function Receive(reply As Byte(), keys As Tuple(Of Byte(), Byte()), ByRef pdu As Pdu, ByRef engineId As Byte(),
                                        ByRef boots As Integer, ByRef time As Integer) As Boolean
            Dim parts = Ber.Read(reply, 0).Children()
            Dim flags = parts(1).Children()(2).Bytes()(0)
            Dim security = Ber.Read(reply, parts(2).Start).Children()
            engineId = security(0).Bytes()
            boots = CInt(security(1).AsLong())
            time = CInt(security(2).AsLong())
            Dim scoped = parts(3)
            If keys IsNot Nothing AndAlso (flags And 1) = 1 Then
                Dim digest = security(4).Bytes()
                Dim blank = CType(reply.Clone(), Byte())
                Array.Clear(blank, security(4).Start, 12)
                If Not New HMACSHA1(keys.Item1).ComputeHash(blank).Take(12).SequenceEqual(digest) Then Return False
                If (flags And 2) = 2 Then
                    Dim plain = DesCbc(keys.Item2, security(5).Bytes(), scoped.Bytes(), False)
                    scoped = Ber.Read(plain, 0)
                End If
            End If
            Dim rid, status, index As Integer
            pdu = Ber.DecodePdu(scoped.Children()(2), rid, status, index)
            If status <> 0 Then Throw New SnmpException(status, index)
            Return True
        End Function

        ''' <summary>DES-CBC of RFC 3414 8.1.1: the key is the first 8 bytes, the IV the pre-IV XOR the salt.</summary>
        Private Shared Function DesCbc(privKey As Byte(), salt As Byte(), data As Byte(), encrypt As Boolean) As Byte()
            Dim iv = Enumerable.Range(0, 8).Select(Function(i) CByte(privKey(8 + i) Xor salt(i))).ToArray()
            Using d = DES.Create()
                d.Key = privKey.Take(8).ToArray()
                Return If(encrypt, d.EncryptCbc(data, iv, PaddingMode.None), d.DecryptCbc(data, iv, PaddingMode.None))
            End Using
        End Function

        ''' <summary>Key localisation of RFC 3414 A.2.2: SHA-1 of key, engine ID, key.</summary>
        Private Shared Function Localize(key As Byte(), engineId As Byte()) As Byte()
            Return SHA1.HashData(key.Concat(engineId).Concat(key).ToArray())
        End Function
    End Class

    Public Class USM
        Friend ReadOnly Users As New Dictionary(Of String, UsmUser)

        ''' <summary>
        ''' The auth and priv arguments are ignored here: every user gets keys from SHA-1 password
        ''' hashing and is later used with HMAC-SHA-96 and DES. SNMP++, by contrast, derives keys
        ''' and picks its algorithms from the protocols passed.
        ''' </summary>
        Public Sub AddUsmUser(name As String, auth As AuthProtocol, priv As PrivProtocol, authPassword As String, privPassword As String)
            Users(name) = New UsmUser With {.AuthKey = PasswordToKey(authPassword), .PrivKey = PasswordToKey(privPassword)}
        End Sub

        ''' <summary>Password to key of RFC 3414 A.2.2: SHA-1 over the password repeated to 1 MB.</summary>
        Private Shared Function PasswordToKey(password As String) As Byte()
            Dim p = New OctetStr(password).Bytes
            Dim expanded(1048575) As Byte
            For i = 0 To expanded.Length - 1
                expanded(i) = p(i Mod p.Length)
            Next
            Return SHA1.HashData(expanded)
        End Function
    End Class

    Friend Class UsmUser
        Public AuthKey As Byte()
        Public PrivKey As Byte()
    End Class

End Namespace
