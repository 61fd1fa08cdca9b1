' Walks an SNMP subtree with repeated GetNext requests, one binding at a time, and turns each
' returned value into a string entry holding the OID, the type name and the value. Both functions
' share the same loop: each response's binding seeds the next request. The walk stops when an OID
' repeats, when the agent reports endOfMibView, or when the returned OID leaves the requested
' subtree. The first function returns a collection and shows non-printable octet strings as
' colon-separated hex. The second takes a timeout and a port, returns a list, and keeps the raw
' octet bytes next to the text. Each call sets the shared SnmpTarget defaults and disposes its own
' Snmp session when it ends.
Imports Org.Snmp
Imports Org.Snmp.Snmp_pp

Partial Public Class SNMP_Info

    ''' <summary>
    ''' Walks the specified SNMP OID(s)
    ''' </summary>
    ''' <returns>The OIDs of the subtree with their data types and values</returns>
    Public Function WalkSubTree(ByVal ip As String, ByVal community As String, ByVal version As Integer, ByVal OIDSubTree As String) As FGGeneral.SNMPWalkCollection
        ' There are two levels of handlers. Errors inside the walk reach the inner Catch, which
        ' keeps partial results, so these outer handlers see only failures from the setup before
        ' it or from Dispose, and return Nothing after writing to the console.
        Try
            Dim isBinary As Boolean
            ' Holds the last OID received; it stays Nothing until the first response is processed,
            ' which turns off the repeat check on the first round.
            Dim oidPrevious As Oid = Nothing
            Dim ret As New FGGeneral.SNMPWalkCollection
            ' These are assigned on the SnmpTarget type rather than on this call's target, so
            ' every walk overwrites the same shared values.
            SnmpTarget.DefaultTimeout = 5000
            SnmpTarget.DefaultRetries = 2
            ' This is never changed below, so the loop body always runs and the loop ends only
            ' through an Exit Do or an exception.
            Dim loop_contnue As Boolean = True
            Dim target As New Snmp_pp.Snmp(False)
            Try
                Dim targetAddress As Snmp_pp.UdpAddress = New Snmp_pp.UdpAddress(ip)
                ' A version number other than 1, 2 or 3 leaves this at the enum's default value.
                Dim snmp_version As SnmpVersion = Nothing
                ' Snmp.V1 seem to work ok. v2c will fal on a one too many OIDs request but then just choose to do the next one, effectively a walk
                If version = 1 Then
                    snmp_version = SnmpVersion.Ver1
                ElseIf version = 2 Then
                    snmp_version = SnmpVersion.Ver2
                ElseIf version = 3 Then
                    snmp_version = SnmpVersion.Ver3
                End If
                ' The community string is passed for both community arguments.
                Dim Params As New Snmp_pp.CTarget(targetAddress, snmp_version, community, community)
                Dim Oid As New Snmp_pp.Oid(OIDSubTree)
                Dim Binding As New Snmp_pp.Vb(Oid)
                ' GetNext returns the first OID after the one asked for, so starting at the
                ' subtree root yields the root's first descendant.
                Dim request As New Snmp_pp.Pdu(Snmp_pp.PduType.GetNext, Binding)
                Do
                    ' Each round is one request and one response; an exception here leaves the
                    ' loop through the inner Catch, which returns whatever was collected.
                    Dim response As Pdu = target.Invoke(request, Params)
                    If loop_contnue Then

                        ' The request carries a single binding, so only the first binding of the
                        ' response is read.
                        Dim varBind As Vb = response.Vbs(0)
                        Dim obj As SnmpSyntax = varBind.Value
                        Dim value As Object = Nothing
                        ' Each numeric branch adds to value while it is still Nothing, which
                        ' late-bound Visual Basic treats as zero, so a Counter32 of 42 gives just
                        ' 42. Every cast sits in its own Try, so a mismatched syntax leaves value
                        ' as it was.
                        Select Case obj.SmiSyntax
                            Case SmiSyntax.Counter32
                                Try
                                    Dim co32 As Counter32 = obj
                                    value += co32.ValueAsInt64
                                Catch ex As Exception
                                End Try
                            Case SmiSyntax.Counter64
                                Try
                                    Dim co64 As Counter64 = obj
                                    value += co64.ValueAsInt64

                                Catch ex As Exception
                                End Try

                            Case SmiSyntax.Gauge32
                                Try
                                    Dim co32 As Gauge32 = obj
                                    value += co32.ValueAsInt64

                                Catch ex As Exception
                                End Try
                            Case SmiSyntax.Integer
                                Try
                                    Dim int32 As SnmpInt32 = obj
                                    value += int32.Value
                                Catch ex As Exception

                                End Try
                            Case SmiSyntax.IpAddress
                                Try
                                    Dim ipa As IpAddress = obj
                                    ' Concatenating onto Nothing gives just the address text.
                                    value = value & ipa.ToString
                                Catch ex As Exception
                                End Try
                            ' noSuchObject and noSuchInstance go through the same OctetStr cast;
                            ' if that cast fails, the empty Catch leaves value unset.
                            Case SmiSyntax.OctetString,
                                SmiSyntax.noSuchObject,
                                SmiSyntax.noSuchInstance
                                Try
                                    Dim os As OctetStr = obj


                                    For Each b As Byte In os.Bytes
                                        ' A byte below 32 other than line feed (10) or carriage
                                        ' return (13) marks the string as binary; for example,
                                        ' bytes 72, 105 stay text, while 0, 26, 255 count as
                                        ' binary.
                                        If b < 32 And b <> 10 And b <> 13 Then ' Clithing at staws here somewhat
                                            isBinary = True
                                            Exit For
                                        Else
                                            isBinary = False
                                        End If

                                    Next
                                    If isBinary Then
                                        ' Each byte becomes two hex digits followed by a colon;
                                        ' Hex(10) is "A", padded to "0A", so bytes 0, 26, 255 give
                                        ' "00:1A:FF:".
                                        For Each i As Byte In os.Bytes
                                            Dim h = Hex(i)
                                            If h.Length <> 2 Then h = "0" & h
                                            value = value & h & ":"
                                        Next
                                        value = CStr(value)
                                        ' Drops the trailing colon, turning "00:1A:FF:" into
                                        ' "00:1A:FF".
                                        If Len(value) > 0 Then
                                            value = Left(value, Len(value) - 1)
                                        End If
                                    Else
                                        value = os.ToString
                                    End If
                                Catch ex As Exception
                                End Try

                            Case SmiSyntax.TimeTicks
                                Try
                                    Dim ti As TimeTicks = obj
                                    value += ti.ValueAsInt64
                                Catch ex As Exception
                                End Try
                            Case SmiSyntax.ObjectIdentifier
                                Try
                                    Dim objectId As Oid = obj
                                    value = objectId.ToString

                                Catch ex As Exception
                                End Try
                            ' These syntaxes, and any not listed, leave value as Nothing before
                            ' the string conversion.
                            Case SmiSyntax.NsapAddress 'there is no explicit support
                            Case SmiSyntax.Opaque
                            Case SmiSyntax.UInteger32
                            Case SmiSyntax.endOfMibView
                            Case Else
                        End Select

                        ' Converts whatever the branch produced to a string, so the stored value
                        ' has one type.
                        value = CStr(value)

                        ' oidPrevious is Nothing before the first response, so this check only
                        ' applies from the second round on: an agent that answers with the OID
                        ' it was asked after again ends the walk.
                        If Not IsNothing(oidPrevious) Then
                            If varBind.Oid.ToString = oidPrevious.ToString Then
                                Exit Do
                            End If
                        End If
                        ' The entry is built before the end checks but is added only once every
                        ' check passes.
                        Dim wcd As New FGGeneral.SNMP_Walk_Data

                        wcd.OID = varBind.Oid.ToString()
                        wcd.DataType = obj.SmiSyntax.ToString
                        wcd.Value = value

                        ' An endOfMibView entry ends the walk without being added to the result.
                        If obj.SmiSyntax = SmiSyntax.endOfMibView Then
                            Exit Do
                        End If

                        ' The binding just answered becomes the starting point for the next
                        ' GetNext, and its OID is remembered for the repeat check.
                        Binding = response(0)
                        oidPrevious = Binding.Oid
                        ' An OID outside the requested root ends the walk before ret.Add, so that
                        ' first out-of-subtree entry is not returned; for example, when walking
                        ' 1.3.6.1.2.1.1, a reply of 1.3.6.1.2.1.2.1.0 stops here.
                        If Not oidPrevious.StartsWith(Oid) Then
                            Exit Do
                        End If
                        ret.Add(wcd) ' This will return the OID and value unless the OID which is returned before is the same as what we asked for(like 950.4.1 when we request 950.4), which means there is no value there and we have got into another part of the subtree, we have finished the walk
                        ' Clone is given the returned binding, so the next GetNext asks for the
                        ' OID after the one just stored.
                        request = request.Clone(Binding)
                    End If

                Loop
                ' Reached only through an Exit Do; the collection is empty if the first reply
                ' already left the subtree or was endOfMibView.
                Return ret
            Catch ex As Exception
                ' A failure after at least one entry returns the partial walk, and a failure
                ' before any entry returns Nothing, so callers must handle both a shorter result
                ' and Nothing.
                If ret.Count > 0 Then Return ret
                Return Nothing

            Finally
                ' Disposes the session on every way out of the inner Try, including the Return
                ' statements above.
                target.Dispose()
            End Try

        Catch ex As Snmp_pp.SnmpException
            Console.WriteLine("SnmpException:" & vbCrLf & "status : " & ex.ErrorStatus & vbCrLf & _
                "index  : " & ex.ErrorIndex & vbCrLf & "message: " & ex.Message)
            Return Nothing
        Catch ex As Exception
            Console.WriteLine(ex)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Runs the same walk as WalkSubTree, but with a caller-supplied timeout and port (161 by
    ''' default) and a List result. Each entry also carries the raw octet bytes, and octet strings
    ''' are always converted to text with no hex rendering.
    ''' </summary>
    Public Function WalkSubTree2(ByVal ip As String, ByVal community As String, ByVal version As Integer, ByVal OIDSubTree As String, ByVal Timeout As Integer, Optional ByVal Port As Integer = 161) As List(Of FGGeneral.SNMP_Walk_Data)
        Try
            Dim oidPrevious As Oid = Nothing
            Dim ret = New List(Of FGGeneral.SNMP_Walk_Data)
            ' Timeout also goes into the shared SnmpTarget default; this walk's own target takes
            ' it and the retries below directly, so walks running at the same time keep theirs.
            SnmpTarget.DefaultTimeout = Timeout
            SnmpTarget.DefaultRetries = 2
            Dim target As New Snmp_pp.Snmp(False)
            Try
                ' The port is passed here, so agents listening on a port other than 161 can be
                ' walked.
                Dim targetAddress As Snmp_pp.UdpAddress = New Snmp_pp.UdpAddress(ip, Port)
                Dim snmp_version As SnmpVersion = Nothing
                ' Snmp.V1 seem to work ok. v2c will fal on a one too many OIDs request but then just choose to do the next one, effectively a walk
                If version = 1 Then
                    snmp_version = SnmpVersion.Ver1
                ElseIf version = 2 Then
                    snmp_version = SnmpVersion.Ver2
                ElseIf version = 3 Then
                    snmp_version = SnmpVersion.Ver3
                End If
                Dim Params As New Snmp_pp.CTarget(targetAddress, snmp_version, community, community, 2, Timeout)
                Dim Oid As New Snmp_pp.Oid(OIDSubTree)
                Dim Binding As New Snmp_pp.Vb(Oid)
                Dim request As New Snmp_pp.Pdu(Snmp_pp.PduType.GetNext, Binding)
                Do
                    Dim response As Pdu = target.Invoke(request, Params)
                    Dim varBind As Vb = response.Vbs(0)
                    Dim obj As SnmpSyntax = varBind.Value
                    Dim value As Object = Nothing
                    ' Stays Nothing for every syntax except the octet-string group, so Raw is
                    ' filled only for those entries.
                    Dim value_raw() As Byte = Nothing
                    Select Case obj.SmiSyntax
                        Case SmiSyntax.Counter32
                            Try
                                Dim co32 As Counter32 = obj
                                value += co32.ValueAsInt64
                            Catch ex As Exception
                            End Try
                        Case SmiSyntax.Counter64
                            Try
                                Dim co64 As Counter64 = obj
                                value += co64.ValueAsInt64

                            Catch ex As Exception
                            End Try

                        Case SmiSyntax.Gauge32
                            Try
                                Dim co32 As Gauge32 = obj
                                value += co32.ValueAsInt64

                            Catch ex As Exception
                            End Try
                        Case SmiSyntax.Integer
                            Try
                                Dim int32 As SnmpInt32 = obj
                                value += int32.Value
                            Catch ex As Exception

                            End Try
                        Case SmiSyntax.IpAddress
                            Try
                                Dim ipa As IpAddress = obj
                                value = value & ipa.ToString
                            Catch ex As Exception
                            End Try
                        Case SmiSyntax.OctetString,
                            SmiSyntax.noSuchObject,
                            SmiSyntax.noSuchInstance
                            Try
                                Dim os As OctetStr = obj

                                ' There is no printable-byte check here: both the text form and
                                ' the raw bytes are kept, and any hex rendering is left to the
                                ' caller.
                                value = os.ToString
                                value_raw = os.Bytes

                            Catch ex As Exception
                            End Try

                        Case SmiSyntax.TimeTicks
                            Try
                                Dim ti As TimeTicks = obj
                                value += ti.ValueAsInt64
                            Catch ex As Exception
                            End Try
                        Case SmiSyntax.ObjectIdentifier
                            Try
                                Dim objectId As Oid = obj
                                value = objectId.ToString

                            Catch ex As Exception
                            End Try
                        Case SmiSyntax.NsapAddress 'there is no explicit support
                        Case SmiSyntax.Opaque
                        Case SmiSyntax.UInteger32
                        Case SmiSyntax.endOfMibView
                        Case Else
                    End Select

                    value = CStr(value)

                    ' Ends the walk when the agent repeats the last OID, as in WalkSubTree.
                    If Not IsNothing(oidPrevious) Then
                        If varBind.Oid.ToString = oidPrevious.ToString Then
                            Exit Do
                        End If
                    End If
                    Dim wcd As New FGGeneral.SNMP_Walk_Data
                    ' Reads the same first binding as varBind.
                    wcd.OID = response.Vbs(0).Oid.ToString()
                    wcd.DataType = obj.SmiSyntax.ToString
                    wcd.Value = value
                    wcd.Raw = value_raw

                    If obj.SmiSyntax = SmiSyntax.endOfMibView Then
                        Exit Do
                    End If

                    Binding = response(0)
                    oidPrevious = Binding.Oid
                    ' Uses the same subtree test as WalkSubTree: the first entry outside the root
                    ' is dropped rather than added.
                    If Not oidPrevious.StartsWith(Oid) Then
                        Exit Do
                    End If
                    ret.Add(wcd) ' This will return the OID and value unless the OID which is returned before is the same as what we asked for(like 950.4.1 when we request 950.4), which means there is no value there and we have got into another part of the subtree, we have finished the walk
                    request = request.Clone(Binding)

                Loop
                Return ret
            Catch ex As Exception
                ' Returns partial results on failure, or Nothing if no entries were gathered.
                If ret.Count > 0 Then Return ret
                Return Nothing

            Finally
                target.Dispose()
            End Try

        Catch ex As Snmp_pp.SnmpException
            Console.WriteLine("SnmpException:" & vbCrLf & "status : " & ex.ErrorStatus & vbCrLf & _
                "index  : " & ex.ErrorIndex & vbCrLf & "message: " & ex.Message)
            Return Nothing
        Catch ex As Exception
            Console.WriteLine(ex)
            Return Nothing
        End Try

    End Function


End Class
