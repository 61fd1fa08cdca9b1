' Reads three LLDP tables from a device over SNMP (local ports, remote neighbours, and remote
' management addresses) and turns each walk into a list of typed row objects. Each function walks
' one subtree with WalkSubTree2 on UDP port 161. It then routes every returned varbind by its
' column prefix: one column creates a row, and later columns find that row by the index parsed
' from the tail of the OID and fill in its fields. This depends on the walk returning OIDs column
' by column, so creating and subtype columns arrive before the columns that read them. A function
' returns Nothing when the walk returns Nothing or any step throws; otherwise it returns a list,
' which may be empty.
Imports FGGeneral
Imports System.Net
Imports System.Text

Partial Public Class SNMP_Info

#Region "LLDP"
    ''' <summary>
    ''' Builds one SNMP_lldpLocPortTable per local port, keyed by the port number in the last OID
    ''' component, passing a fixed 5000 timeout to the walk. A Nothing result covers both a walk
    ''' that returned Nothing and any exception while parsing rows, so callers cannot tell those
    ''' cases apart.
    ''' </summary>
    Public Function getLLDPLocal(ipaddress As String, readCommunity As String, version As Integer) As List(Of SNMP_lldpLocPortTable)
        ' 1.0.8802.1.1.2.1.3.7

        Dim subtreer As New List(Of SNMP_Walk_Data)
        Dim LLDPLocalPortTable As New List(Of SNMP_lldpLocPortTable)

        Try 'OK

            subtreer = WalkSubTree2(ipaddress, readCommunity, version, "1.0.8802.1.1.2.1.3.7", 5000, 161)

            If IsNothing(subtreer) Then Return Nothing

            For Each onerow As SNMP_Walk_Data In subtreer

                Dim PortNum As Long
                Dim result() As String
                ' The last component of the split OID is the port index, e.g.
                ' 1.0.8802.1.1.2.1.3.7.1.3.5 yields port 5, which the implicit conversion turns
                ' into a Long for the lookups below.
                result = Split(onerow.OID, ".")

                ' Select Case True runs only the first Case whose StartsWith test is true; the
                ' trailing dot in each prefix stops a column number from matching a longer column
                ' number with the same leading digits.
                Select Case True

                    Case onerow.OID.StartsWith("1.0.8802.1.1.2.1.3.7.1.1.")

                        Dim lldpLocalPort As New SNMP_lldpLocPortTable
                        lldpLocalPort.lldpLocPortNum = onerow.Value
                        ' The port number from the OID index overwrites the value just taken from
                        ' Value, so the row key always comes from the OID.
                        lldpLocalPort.lldpLocPortNum = result(result.Length - 1)
                        LLDPLocalPortTable.Add(lldpLocalPort)

                    Case onerow.OID.StartsWith("1.0.8802.1.1.2.1.3.7.1.2.")

                        ' Rows are created by column 1, or by column 2 for a port that column 1
                        ' did not list; columns 3 and 4 only fill rows that already exist.
                        PortNum = result(result.Length - 1)
                        ' Find compares each stored port number with the one parsed from this OID
                        ' and returns the first match, or Nothing.
                        Dim lldpLocalPort As SNMP_lldpLocPortTable = LLDPLocalPortTable.Find(Function(x) x.lldpLocPortNum = PortNum)
                        If IsNothing(lldpLocalPort) Then
                            lldpLocalPort = New SNMP_lldpLocPortTable
                            lldpLocalPort.lldpLocPortNum = result(result.Length - 1)
                            LLDPLocalPortTable.Add(lldpLocalPort)
                        End If
                        lldpLocalPort.lldpLocPortIdSubtype = onerow.Value

                    Case onerow.OID.StartsWith("1.0.8802.1.1.2.1.3.7.1.3.")
                        PortNum = result(result.Length - 1)
                        Dim lldpLocalPort As SNMP_lldpLocPortTable = LLDPLocalPortTable.Find(Function(x) x.lldpLocPortNum = PortNum)
                        ' This assignment requires that column 1 or 2 already created the row for
                        ' this port; if Find returns Nothing, the assignment throws and the Catch
                        ' makes the whole call return Nothing.
                        lldpLocalPort.lldpLocPortId = onerow.Value.ToString

                    Case onerow.OID.StartsWith("1.0.8802.1.1.2.1.3.7.1.4.")
                        PortNum = result(result.Length - 1)
                        Dim lldpLocalPort As SNMP_lldpLocPortTable = LLDPLocalPortTable.Find(Function(x) x.lldpLocPortNum = PortNum)
                        ' Same precondition as column 3: the row must already exist for this port.
                        lldpLocalPort.lldpLocPortDesc = onerow.Value.ToString

                End Select

            Next

            Return LLDPLocalPortTable

        Catch E As Exception
            Return Nothing
        Finally
            subtreer = Nothing
            ' Return evaluates the list before Finally runs, so clearing the local variable here
            ' does not affect the list handed to the caller.
            LLDPLocalPortTable = Nothing
        End Try

    End Function


    ''' <summary>
    ''' Builds one SNMP_lldpRemTable per neighbour, keyed by the last two OID components: the
    ''' second-to-last is the local port and the last is the remote index. Earlier index components
    ''' are not kept. Column 4 creates rows, and every other column only updates a row matching both
    ''' keys, skipping OIDs that have no match.
    ''' </summary>
    Public Function getLLDPRemote(ipaddress As String, readCommunity As String, version As Integer) As List(Of SNMP_lldpRemTable)
        ' 1.0.8802.1.1.2.1.4.1

        Dim subtreer As New List(Of SNMP_Walk_Data)
        Dim LLDPRemoteTable As New List(Of SNMP_lldpRemTable)

        Try

            subtreer = WalkSubTree2(ipaddress, readCommunity, version, "1.0.8802.1.1.2.1.4.1", 5000, 161)

            If IsNothing(subtreer) Then Return Nothing

            For Each onerow As SNMP_Walk_Data In subtreer

                Dim RemIndex As Long
                Dim LocalPortNum As Long
                Dim result() As String
                result = Split(onerow.OID, ".")

                Select Case True

                    Case onerow.OID.StartsWith("1.0.8802.1.1.2.1.4.1.1.4.")

                        Dim lldpRemTbl As New SNMP_lldpRemTable
                        lldpRemTbl.lldpRemChassisIdSubtype = onerow.Value
                        ' For 1.0.8802.1.1.2.1.4.1.1.4.0.12.3 the new row gets local port 12 and
                        ' remote index 3, plus the chassis subtype from Value.
                        lldpRemTbl.lldpRemLocalPortNum = result(result.Length - 2)
                        lldpRemTbl.lldpRemIndex = result(result.Length - 1)
                        LLDPRemoteTable.Add(lldpRemTbl)

                    Case onerow.OID.StartsWith("1.0.8802.1.1.2.1.4.1.1.5.")
                        RemIndex = result(result.Length - 1)
                        LocalPortNum = result(result.Length - 2)
                        ' Because only port and index are compared, rows that differ only in an
                        ' earlier index component share a key, and Find updates just the first of
                        ' them.
                        Dim lldpRemTbl As SNMP_lldpRemTable = LLDPRemoteTable.Find(Function(x) x.lldpRemLocalPortNum = LocalPortNum AndAlso x.lldpRemIndex = RemIndex)
                        If Not IsNothing(lldpRemTbl) Then
                            If Not String.IsNullOrEmpty(onerow.Value) Then
                                ' Subtype 4 holds raw MAC octets; the other subtypes are kept as
                                ' the text of Value.
                                Select Case lldpRemTbl.lldpRemChassisIdSubtype
                                    ' The choice depends on the subtype stored by column 4, which
                                    ' the walk returns before column 5.
                                    Case LldpChassisIdSubtype.mac_address
                                        lldpRemTbl.lldpRemChassisId = ByteToMacAddress(onerow.Raw)
                                    Case Else
                                        lldpRemTbl.lldpRemChassisId = CStr(onerow.Value)
                                End Select
                            Else
                                ' An empty value stores an empty string rather than leaving the
                                ' field unset, so later code sees text for every matched row.
                                lldpRemTbl.lldpRemChassisId = ""
                            End If
                        End If

                    Case onerow.OID.StartsWith("1.0.8802.1.1.2.1.4.1.1.6.")
                        RemIndex = result(result.Length - 1)
                        LocalPortNum = result(result.Length - 2)
                        Dim lldpRemTbl As SNMP_lldpRemTable = LLDPRemoteTable.Find(Function(x) x.lldpRemLocalPortNum = LocalPortNum AndAlso x.lldpRemIndex = RemIndex)
                        If Not IsNothing(lldpRemTbl) Then lldpRemTbl.lldpRemPortIdSubtype = onerow.Value

                    Case onerow.OID.StartsWith("1.0.8802.1.1.2.1.4.1.1.7.")
                        RemIndex = result(result.Length - 1)
                        LocalPortNum = result(result.Length - 2)
                        Dim lldpRemTbl As SNMP_lldpRemTable = LLDPRemoteTable.Find(Function(x) x.lldpRemLocalPortNum = LocalPortNum AndAlso x.lldpRemIndex = RemIndex)
                        If Not IsNothing(lldpRemTbl) Then
                            ' The port-ID subtype comes from column 6, which the walk returns
                            ' first. Subtype 3 is converted from the Raw bytes in the same way as
                            ' a MAC chassis ID; any other subtype keeps the text of Value.
                            Select Case lldpRemTbl.lldpRemPortIdSubtype
                                Case 3
                                    If Not String.IsNullOrEmpty(onerow.Value) Then
                                        lldpRemTbl.lldpRemPortId = ByteToMacAddress(onerow.Raw)
                                    Else
                                        lldpRemTbl.lldpRemPortId = ""
                                    End If
                                Case Else
                                    If Not String.IsNullOrEmpty(onerow.Value) Then
                                        lldpRemTbl.lldpRemPortId = CStr(onerow.Value)
                                    Else
                                        lldpRemTbl.lldpRemPortId = ""
                                    End If

                            End Select
                        End If

                    Case onerow.OID.StartsWith("1.0.8802.1.1.2.1.4.1.1.8.")
                        RemIndex = result(result.Length - 1)
                        LocalPortNum = result(result.Length - 2)
                        Dim lldpRemTbl As SNMP_lldpRemTable = LLDPRemoteTable.Find(Function(x) x.lldpRemLocalPortNum = LocalPortNum AndAlso x.lldpRemIndex = RemIndex)
                        If Not IsNothing(lldpRemTbl) Then
                            If Not String.IsNullOrEmpty(onerow.Value) Then
                                ' Trim removes leading and trailing spaces from the description;
                                ' columns 9 and 10 follow the same pattern for system name and
                                ' system description, each storing an empty string when Value is
                                ' empty.
                                lldpRemTbl.lldpRemPortDesc = Trim(CStr(onerow.Value))
                            Else
                                lldpRemTbl.lldpRemPortDesc = ""
                            End If
                        End If

                    Case onerow.OID.StartsWith("1.0.8802.1.1.2.1.4.1.1.9.")
                        RemIndex = result(result.Length - 1)
                        LocalPortNum = result(result.Length - 2)
                        Dim lldpRemTbl As SNMP_lldpRemTable = LLDPRemoteTable.Find(Function(x) x.lldpRemLocalPortNum = LocalPortNum AndAlso x.lldpRemIndex = RemIndex)
                        If Not IsNothing(lldpRemTbl) Then
                            If Not String.IsNullOrEmpty(onerow.Value) Then
                                lldpRemTbl.lldpRemSysName = Trim(CStr(onerow.Value))
                            Else
                                lldpRemTbl.lldpRemSysName = ""
                            End If
                        End If

                    Case onerow.OID.StartsWith("1.0.8802.1.1.2.1.4.1.1.10.")
                        RemIndex = result(result.Length - 1)
                        LocalPortNum = result(result.Length - 2)
                        Dim lldpRemTbl As SNMP_lldpRemTable = LLDPRemoteTable.Find(Function(x) x.lldpRemLocalPortNum = LocalPortNum AndAlso x.lldpRemIndex = RemIndex)
                        If Not IsNothing(lldpRemTbl) Then
                            If Not String.IsNullOrEmpty(onerow.Value) Then
                                lldpRemTbl.lldpRemSysdesc = Trim(CStr(onerow.Value))
                            Else
                                lldpRemTbl.lldpRemSysdesc = ""
                            End If
                        End If

                    Case onerow.OID.StartsWith("1.0.8802.1.1.2.1.4.1.1.11.")
                        RemIndex = result(result.Length - 1)
                        LocalPortNum = result(result.Length - 2)
                        Dim lldpRemTbl As SNMP_lldpRemTable = LLDPRemoteTable.Find(Function(x) x.lldpRemLocalPortNum = LocalPortNum AndAlso x.lldpRemIndex = RemIndex)
                        If Not IsNothing(lldpRemTbl) Then
                            If Not String.IsNullOrEmpty(onerow.Value) Then
                            Else
                            End If
                        End If

                    Case onerow.OID.StartsWith("1.0.8802.1.1.2.1.4.1.1.12.")
                        RemIndex = result(result.Length - 1)
                        LocalPortNum = result(result.Length - 2)
                        Dim lldpRemTbl As SNMP_lldpRemTable = LLDPRemoteTable.Find(Function(x) x.lldpRemLocalPortNum = LocalPortNum AndAlso x.lldpRemIndex = RemIndex)
                        If Not IsNothing(lldpRemTbl) Then
                            If Not String.IsNullOrEmpty(onerow.Value) Then
                            End If
                        End If

                End Select

            Next

            Return LLDPRemoteTable

        Catch E As Exception
            Return Nothing
        Finally
            subtreer = Nothing
            ' As in getLLDPLocal, the returned list has already been evaluated, so clearing this
            ' variable leaves the caller's result intact.
            LLDPRemoteTable = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Takes the read community and SNMP version from Cred and passes Timeout straight to the walk.
    ''' Rows are created from column 3 and keyed by local port number and address string; columns 4
    ''' and 5 then add the interface ID and the OID to the row with the same keys.
    ''' </summary>
    Public Function getLLDPRemoteManAddr(ByVal IPAddress As String, ByVal Cred As DeviceCredential, ByVal Timeout As Integer) As List(Of SNMP_lldpRemManAddr)
        'https://www.cisco.com/c/en/us/td/docs/switches/lan/catalyst3750/software/release/12-2_55_se/command/reference/3750_Book/3750_lldp.pdf
        'Store the mapping between local port and behind host (with remote managed address) that learned from LLDP protocol. 
        '1.0.8802.1.1.2.1.4.2
        Dim subtreer As New List(Of SNMP_Walk_Data)
        Dim LLDPRemoteManAddrTable As New List(Of SNMP_lldpRemManAddr)
        Try

            subtreer = WalkSubTree2(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.0.8802.1.1.2.1.4.2.1", Timeout, 161)

            If IsNothing(subtreer) Then Return Nothing

            For Each onerow As SNMP_Walk_Data In subtreer

                ' An OID with a leading dot would fail every StartsWith prefix and Replace below;
                ' the dot is stripped on the walk row itself, so the row stays changed in
                ' subtreer.
                If onerow.OID.StartsWith(".") Then onerow.OID = Right(onerow.OID, onerow.OID.Length - 1)

                Dim result() As String
                result = Split(onerow.OID, ".")

                Select Case True

                ' Columns
                    Case onerow.OID.StartsWith("1.0.8802.1.1.2.1.4.2.1.1.")
                        Dim lldpRemManAddrTbl As New SNMP_lldpRemManAddr
                        lldpRemManAddrTbl.lldpRemManAddrSubType = onerow.Value
                        ' Rows made here take the address from the second-to-last OID component as
                        ' an integer and the interface subtype from the last, and they do not set
                        ' lldpRemLocalPortNum, which the later Find calls match on.
                        lldpRemManAddrTbl.lldpRemManAddr = CInt(result(result.Length - 2))
                        lldpRemManAddrTbl.lldpRemManAddrIfSubtype = result(result.Length - 1)
                        LLDPRemoteManAddrTable.Add(lldpRemManAddrTbl)

                    Case onerow.OID.StartsWith("1.0.8802.1.1.2.1.4.2.1.3.")
                        'lldpRemLocalPortNum(1) . lldpRemManAddrSubtype(4) . lldpRemManAddr(172 . 16 . 31 . 239)
                        Dim lldpRemManAddrTbl As New SNMP_lldpRemManAddr
                        ' Removing the column prefix leaves only the index, e.g.
                        ' 0.12.1.1.4.192.168.9.250; after splitting, element 1 (12) becomes the
                        ' local port and element 4 (4) selects the IPv4 branch.
                        Dim currentOid As String = onerow.OID.Replace("1.0.8802.1.1.2.1.4.2.1.3.", "")
                        Dim result_managedAddress() As String
                        Dim address As String = ""
                        result_managedAddress = Split(currentOid, ".")
                        Dim list_result_managedAddress As New List(Of String)(result_managedAddress)
                        lldpRemManAddrTbl.lldpRemManAddrIfSubtype = onerow.Value
                        lldpRemManAddrTbl.lldpRemLocalPortNum = CInt(result_managedAddress(1))
                        ' The comparison converts the OID text to a number. For any value other
                        ' than 4 or 16, the address stays empty and IpVersion is not set, but the
                        ' row is still added.
                        Select Case result_managedAddress(4)
                            Case 4 ' for IP4 value 4 (8 bytes)
                                ' RemoveRange(0, 5) drops the five leading index components, so
                                ' the example yields 192.168.9.250.
                                list_result_managedAddress.RemoveRange(0, 5)
                                address = String.Join(".", list_result_managedAddress.ToArray)
                                lldpRemManAddrTbl.IpVersion = 4
                                lldpRemManAddrTbl.lldpRemManAddr = address
                            Case 16 ' for IP6 value 16 (20 bytes)
                                list_result_managedAddress.RemoveRange(0, 5)
                                ' An IPv6 address is stored as its 16 octets written as
                                ' dot-separated decimals, not in colon-hex notation, so lookups
                                ' must use this same form.
                                address = String.Join(".", list_result_managedAddress.ToArray)
                                lldpRemManAddrTbl.IpVersion = 6
                                lldpRemManAddrTbl.lldpRemManAddr = address
                        End Select
                        LLDPRemoteManAddrTable.Add(lldpRemManAddrTbl)

                    Case onerow.OID.StartsWith("1.0.8802.1.1.2.1.4.2.1.4.")
                        ' ODI: 1.0.8802.1.1.2.1.4.2.1.4.4.192.168.9.250.25
                        Dim currentOid As String = onerow.OID.Replace("1.0.8802.1.1.2.1.4.2.1.4.", "")
                        Dim result_managedAddress() As String
                        Dim address As String = "", remote_result As SNMP_lldpRemManAddr
                        result_managedAddress = Split(currentOid, ".")
                        Dim list_result_managedAddress As New List(Of String)(result_managedAddress)
                        ' This parsing is identical to the column 3 branch, so the address string
                        ' and port rebuilt here equal the keys stored on that branch's row.
                        Select Case result_managedAddress(4)
                            Case 4 ' for IP4 value 4 (8 bytes)
                                list_result_managedAddress.RemoveRange(0, 5)
                                address = String.Join(".", list_result_managedAddress.ToArray)
                            Case 16
                                list_result_managedAddress.RemoveRange(0, 5)
                                address = String.Join(".", list_result_managedAddress.ToArray)
                        End Select
                        ' Matching is by local port and address, so an address listed for several
                        ' ports updates each port's row.
                        remote_result = LLDPRemoteManAddrTable.Find(Function(x) x.lldpRemManAddr = address AndAlso x.lldpRemLocalPortNum = CInt(result_managedAddress(1)))
                        ' CInt throws if Value is not numeric, and the Catch then discards the
                        ' whole table by returning Nothing.
                        If Not IsNothing(remote_result) Then remote_result.lldpRemManAddrIfId = CInt(onerow.Value)

                    Case onerow.OID.StartsWith("1.0.8802.1.1.2.1.4.2.1.5.")

                        Dim currentOid As String = onerow.OID.Replace("1.0.8802.1.1.2.1.4.2.1.5.", "")
                        Dim result_managedAddress() As String
                        Dim remote_result As SNMP_lldpRemManAddr
                        result_managedAddress = Split(currentOid, ".")
                        Dim address As String = ""
                        Dim list_result_managedAddress As New List(Of String)(result_managedAddress)
                        Select Case result_managedAddress(4)
                            Case 4 ' for IP4 value 4 (8 bytes)
                                list_result_managedAddress.RemoveRange(0, 5)
                                address = String.Join(".", list_result_managedAddress.ToArray)
                            Case 16 ' for IP6 value 16 (20 bytes)
                                list_result_managedAddress.RemoveRange(0, 5)
                                address = String.Join(".", list_result_managedAddress.ToArray)
                        End Select
                        ' Matches the row on the same address and port keys as column 4; no row is
                        ' updated when column 3 produced no row with these keys.
                        remote_result = LLDPRemoteManAddrTable.Find(Function(x) x.lldpRemManAddr = address AndAlso x.lldpRemLocalPortNum = CInt(result_managedAddress(1)))
                        If Not IsNothing(remote_result) Then remote_result.lldpRemManAddrOID = onerow.Value.ToString

                End Select

            Next

            Return LLDPRemoteManAddrTable

        Catch E As Exception
            Return Nothing
        Finally
            subtreer = Nothing
            ' The returned list has already been evaluated, so clearing this variable does not
            ' empty the caller's result.
            LLDPRemoteManAddrTable = Nothing
        End Try

    End Function

#End Region

End Class
