Imports System.Net
Imports FGGeneral
Imports Org.Snmp.Snmp_pp
Partial Public Class SNMP_Info

    ''' <summary>
    ''' Reads sysDescr.0 over SNMPv3, registering SNMP_V3User with SHA authentication and DES
    ''' privacy. Any failure, including a reply that is not an octet string, returns Status False
    ''' with the IP address in StatusText instead of throwing.
    ''' </summary>
    Public Function getSNMP_SysDescrV3(ByVal ipaddress As String, ByVal readcommunity As String, ByVal writeCommunity As String, ByVal version As Integer) As SNMP_Data
        Dim TReturn As SNMP_Data = New SNMP_Data
        Try
            ' The timeout and retries come from _GlobalTimeout and _GlobalRetries, not from
            ' arguments.
            Org.Snmp.Snmp_pp.SnmpTarget.DefaultTimeout = _GlobalTimeout
            Org.Snmp.Snmp_pp.SnmpTarget.DefaultRetries = _GlobalRetries
            Dim s As Org.Snmp.Snmp_pp.Snmp = Nothing
            Try
                s = New Org.Snmp.Snmp_pp.Snmp(True)
                ' The user is added to the library's single V3MP instance, so the credentials are
                ' registered there before the target below names the same user.
                Org.Snmp.Snmp_pp.V3MP.Instance.Usm.AddUsmUser(SNMP_V3User, Org.Snmp.Snmp_pp.AuthProtocol.SHA, Org.Snmp.Snmp_pp.PrivProtocol.DES, SNMP_V3AuthPassword, SNMP_V3PrivPassword)

                Dim statusoid As Org.Snmp.Snmp_pp.Oid = New Org.Snmp.Snmp_pp.Oid("1.3.6.1.2.1.1.1.0")

                Dim address = New Org.Snmp.Snmp_pp.UdpAddress(ipaddress)
                Dim target = New Org.Snmp.Snmp_pp.UTarget(address, SNMP_V3User, Org.Snmp.Snmp_pp.SecurityModel.USM)
                Dim requestpdu As Org.Snmp.Snmp_pp.Pdu = New Org.Snmp.Snmp_pp.Pdu(Org.Snmp.Snmp_pp.PduType.Get, statusoid)
                ' AUTH_PRIV needs both the SHA auth password and the DES priv password registered
                ' above.
                requestpdu.SecurityLevel = Org.Snmp.Snmp_pp.SecurityLevel.AUTH_PRIV
                Dim responsepdu As Org.Snmp.Snmp_pp.Pdu = s.Invoke(requestpdu, target)

                Dim data As Org.Snmp.Snmp_pp.SnmpSyntax = responsepdu.Vbs(0).Value

                ' CType throws InvalidCastException when the agent returns another syntax. The
                ' inner Catch turns that into Status False.
                Dim octets As Org.Snmp.Snmp_pp.OctetStr = CType(data, Org.Snmp.Snmp_pp.OctetStr)

                Dim Value As String = octets.ToString
                ' Both CR and LF are dropped without a replacement, so "A" & vbCrLf & "B" becomes
                ' "AB".
                Value = Value.Replace(vbCr, "")
                Value = Value.Replace(vbLf, "")

                TReturn.Status = True
                TReturn.Value = Value
                TReturn.DataType = data.SmiSyntax.ToString

                statusoid = Nothing
                requestpdu = Nothing
                responsepdu = Nothing
                data = Nothing

                Return TReturn
            Catch ex As Exception
                RaiseEvent ReturnError(ipaddress & " get_Sysdescr - generel", ex.Message)
                If Not IsNothing(s) Then
                    s.Dispose()
                    s = Nothing
                End If
                TReturn.Status = False
                TReturn.StatusText = ipaddress & " get_Sysdescr - generel " & ex.Message
                Return TReturn
            Finally
                If Not IsNothing(s) Then
                    s.Dispose()
                    s = Nothing
                End If
            End Try

        Catch ex As Exception
            RaiseEvent ReturnError(ipaddress & " get_Sysdescr - end ", ex.Message)
            TReturn.Status = False
            TReturn.StatusText = ipaddress & " get_Sysdescr - generel " & ex.Message
            Return TReturn
        End Try
    End Function
    ''' <summary>
    ''' Sets NodeIfName on each interface whose NodeIndex equals the last OID sub-identifier of a
    ''' walked ifName row, and returns IfInterfaces. If the walk is Nothing, the list comes back
    ''' unchanged. If the walk is empty, each NodeDescr is trimmed and used instead. Any exception
    ''' returns Nothing.
    ''' </summary>
    Public Function WalkIfNameToInterface(IfInterfaces As List(Of SNMP_IfIndexOperationalStatus), WalkIfName As List(Of SNMP_Walk_Data)) As List(Of SNMP_IfIndexOperationalStatus)
        Try
            If Not IsNothing(WalkIfName) Then
                If WalkIfName.Count > 0 Then
                    For Each IfName As SNMP_Walk_Data In WalkIfName
                        ' Stripping the leading dot keeps Split from producing an empty first
                        ' element. It also rewrites the OID on the walk item itself.
                        If IfName.OID.StartsWith(".") Then
                            IfName.OID = IfName.OID.Remove(0, 1)
                        End If
                        Dim tmpOID() As String = Split(IfName.OID, ".")
                        ' For example, "1.3.6.1.2.1.31.1.1.1.1.5" gives NodeIndex 5. A non-numeric
                        ' last part makes CLng throw, so the whole call returns Nothing.
                        Dim NodeIndex As Long = CLng(tmpOID(tmpOID.Length - 1))
                        ' Find returns the first match. Rows with no matching interface are
                        ' skipped.
                        Dim NodeInterface As SNMP_IfIndexOperationalStatus = IfInterfaces.Find(Function(a) a.NodeIndex = NodeIndex)
                        If Not IsNothing(NodeInterface) Then
                            ' A Nothing Value throws here, and the call returns Nothing.
                            If Not String.IsNullOrEmpty(IfName.Value.ToString) Then
                                NodeInterface.NodeIfName = IfName.Value.ToString
                            Else
                                NodeInterface.NodeIfName = ""
                            End If
                        End If
                    Next
                Else
                    ' This fallback runs only when the walk list exists but has no rows.
                    For Each itm In IfInterfaces
                        If Not String.IsNullOrEmpty(itm.NodeDescr) Then
                            itm.NodeIfName = itm.NodeDescr.Trim
                        End If
                    Next
                End If
                Return IfInterfaces
            Else
                Return IfInterfaces
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
End Class
