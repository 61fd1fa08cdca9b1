' Stand-in for the SNMP++ .NET wrapper (Org.Snmp.Snmp_pp), which can't be had here: the BER
' encoding of SNMP messages (X.690 definite lengths, as RFC 3416 uses them).
Namespace Org.Snmp.Snmp_pp

    Friend Module Ber

        Function Tlv(tag As Integer, content As Byte()) As Byte()
            Dim len As Byte()
            If content.Length < 128 Then
                len = {CByte(content.Length)}
            Else
                Dim n = BitConverter.GetBytes(content.Length).Reverse().SkipWhile(Function(b) b = 0).ToArray()
                len = New Byte() {CByte(&H80 Or n.Length)}.Concat(n).ToArray()
            End If
            Return New Byte() {CByte(tag)}.Concat(len).Concat(content).ToArray()
        End Function

        Function Seq(ParamArray parts As Byte()()) As Byte()
            Return Tlv(&H30, parts.SelectMany(Function(p) p).ToArray())
        End Function

        Function Int(value As Long) As Byte()
            Return Tlv(2, SignedContent(value))
        End Function

        Function Octets(value As Byte()) As Byte()
            Return Tlv(4, value)
        End Function

        Function Encode(value As SnmpSyntax) As Byte()
            Return Tlv(value.SmiSyntax, value.Content())
        End Function

        ''' <summary>Shortest two's complement, big-endian.</summary>
        Function SignedContent(value As Long) As Byte()
            Dim b = BitConverter.GetBytes(value).Reverse().ToList()
            While b.Count > 1 AndAlso ((b(0) = 0 AndAlso b(1) < &H80) OrElse (b(0) = &HFF AndAlso b(1) >= &H80))
                b.RemoveAt(0)
            End While
            Return b.ToArray()
        End Function

        ''' <summary>Shortest big-endian form with a leading zero where the top bit is set.</summary>
        Function UnsignedContent(value As ULong) As Byte()
            Dim b = BitConverter.GetBytes(value).Reverse().SkipWhile(Function(x) x = 0).ToList()
            If b.Count = 0 OrElse b(0) >= &H80 Then b.Insert(0, 0)
            Return b.ToArray()
        End Function

        Function OidContent(arcs As UInteger()) As Byte()
            Dim out As New List(Of Byte)
            Dim values = New ULong() {CULng(arcs(0)) * 40UL + If(arcs.Length > 1, arcs(1), 0UI)}.Concat(arcs.Skip(2).Select(Function(a) CULng(a)))
            For Each v In values
                Dim groups As New List(Of Byte) From {CByte(v And &H7FUL)}
                v >>= 7
                While v > 0
                    groups.Insert(0, CByte((v And &H7FUL) Or &H80UL))
                    v >>= 7
                End While
                out.AddRange(groups)
            Next
            Return out.ToArray()
        End Function

        ''' <summary>One TLV read from a buffer: its tag and where its content lies.</summary>
        Structure Element
            Public Tag As Integer
            Public Data As Byte()
            Public Start As Integer
            Public Length As Integer

            Function Bytes() As Byte()
                Return Data.Skip(Start).Take(Length).ToArray()
            End Function

            ''' <summary>The TLVs inside this one, for a SEQUENCE or a PDU.</summary>
            Function Children() As List(Of Element)
                Dim list As New List(Of Element)
                Dim pos = Start
                While pos < Start + Length
                    Dim e = Read(Data, pos)
                    list.Add(e)
                    pos = e.Start + e.Length
                End While
                Return list
            End Function

            Function AsLong() As Long
                Dim v As Long = If(Length > 0 AndAlso Data(Start) >= &H80, -1L, 0L)
                For i = Start To Start + Length - 1
                    v = (v << 8) Or Data(i)
                Next
                Return v
            End Function

            Function AsULong() As ULong
                Dim v As ULong = 0
                For i = Start To Start + Length - 1
                    v = (v << 8) Or Data(i)
                Next
                Return v
            End Function
        End Structure

        ''' <summary>
        ''' This reads only BER's one-byte tag form, so a tag in the multi-byte form for tag numbers
        ''' of 31 or more is misread. A length byte of exactly &amp;H80 is BER's indefinite form,
        ''' where content runs to an end-of-contents marker; here it gives n = 0 and so an empty
        ''' content.
        ''' </summary>
        Function Read(data As Byte(), pos As Integer) As Element
            Dim e As New Element With {.Data = data, .Tag = data(pos)}
            Dim len As Integer = data(pos + 1)
            pos += 2
            If len >= &H80 Then
                Dim n = len And &H7F
                len = 0
                For i = 1 To n
                    len = (len << 8) Or data(pos)
                    pos += 1
                Next
            End If
            If pos + len > data.Length Then Throw New FormatException("BER length past the end of the message")
            e.Start = pos
            e.Length = len
            Return e
        End Function

        Function Decode(e As Element) As SnmpSyntax
            Select Case CType(e.Tag, SmiSyntax)
                Case SmiSyntax.Integer
                    ' CInt throws OverflowException when the INTEGER content lies outside the
                    ' 32-bit range of SNMP's Integer32, where a full BER reader would keep the
                    ' value.
                    Return New SnmpInt32(CInt(e.AsLong()))
                Case SmiSyntax.OctetString
                    Return New OctetStr(e.Bytes())
                Case SmiSyntax.ObjectIdentifier
                    Dim arcs As New List(Of UInteger)
                    Dim v As ULong = 0
                    For i = e.Start To e.Start + e.Length - 1
                        v = (v << 7) Or (e.Data(i) And &H7FUL)
                        If e.Data(i) < &H80 Then
                            If arcs.Count = 0 Then
                                Dim first = Math.Min(2UL, v \ 40UL)
                                arcs.Add(CUInt(first))
                                arcs.Add(CUInt(v - first * 40UL))
                            Else
                                arcs.Add(CUInt(v))
                            End If
                            v = 0
                        End If
                    Next
                    Return New Oid(arcs.ToArray())
                Case SmiSyntax.IpAddress
                    Return New IpAddress(e.Bytes())
                Case SmiSyntax.Counter32
                    Return New Counter32(CLng(e.AsULong()))
                Case SmiSyntax.Gauge32
                    Return New Gauge32(CLng(e.AsULong()))
                Case SmiSyntax.TimeTicks
                    Return New TimeTicks(CLng(e.AsULong()))
                Case SmiSyntax.UInteger32
                    Return New SnmpUInt32(CLng(e.AsULong()))
                Case SmiSyntax.Counter64
                    Return New Counter64(e.AsULong())
                ' Null, Opaque, NsapAddress, the v2c exception tags and any unknown tag keep only
                ' their tag here. Their content octets, such as an Opaque's data, are dropped.
                Case Else
                    Return New NullValue(CType(e.Tag, SmiSyntax))
            End Select
        End Function

        ''' <summary>A PDU with its bindings; a Get or GetNext sends NULL values.</summary>
        Function EncodePdu(pdu As Pdu, requestId As Integer) As Byte()
            Dim vbs = pdu.Bindings.Where(Function(v) v IsNot Nothing).Select(
                Function(v) Seq(Encode(v.Oid), If(pdu.Type = PduType.set_request, Encode(v.Value), Tlv(5, Array.Empty(Of Byte)())))).ToArray()
            Return Tlv(pdu.Type, Int(requestId).Concat(Int(0)).Concat(Int(0)).Concat(Seq(vbs)).ToArray())
        End Function

        ''' <summary>Reads a PDU: its request id, error status, error index and bindings.</summary>
        Function DecodePdu(e As Element, ByRef requestId As Integer, ByRef errorStatus As Integer, ByRef errorIndex As Integer) As Pdu
            Dim parts = e.Children()
            requestId = CInt(parts(0).AsLong())
            errorStatus = CInt(parts(1).AsLong())
            errorIndex = CInt(parts(2).AsLong())
            Dim vbs = parts(3).Children().Select(Function(vb)
                                                     Dim pair = vb.Children()
                                                     Return New Vb(DirectCast(Decode(pair(0)), Oid), Decode(pair(1)))
                                                 End Function).ToArray()
            Return New Pdu(CType(e.Tag, PduType), vbs)
        End Function

    End Module

End Namespace
