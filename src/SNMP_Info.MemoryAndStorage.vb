' Reads memory and storage figures from network devices over SNMP and returns them either as byte
' counts or as raw strings. Most device-specific functions share one pattern: set the shared
' SnmpTarget timeout and retry defaults, send a single SNMPv1 Get for a fixed OID, cast the first
' returned variable binding to the expected syntax type, and dispose the Snmp object. When one of
' these fails, it raises ReturnError and yields 0. The Windows functions instead go through
' SNMPGet and getHostRessourcesMemForProc. The storage functions batch three OIDs through
' SNMPGetArray and return an SNMP_Data whose Status and StatusText report the outcome.
Imports Org.Snmp.Snmp_pp
Imports Org.Snmp
Imports FGGeneral

Partial Public Class SNMP_Info

#Region "Members"
#End Region

    ''' <summary>
    ''' Returns total memory in bytes, parsed from a text value that ends in " MB". The Double
    ''' result is narrowed to Long on return. If either Catch runs, the function ends without a
    ''' Return and the caller receives 0, the default Long.
    ''' </summary>
    Public Function getSNMPQNAPMemTotal(IPAddress As String, readcommunity As String, writecommunity As String, OID As String) As Long
        Try
            ' DefaultTimeout and DefaultRetries are set on the SnmpTarget type, not on a target
            ' instance. They must be assigned before the CTarget below is built, and they remain
            ' set after this call returns.
            SnmpTarget.DefaultTimeout = _GlobalTimeout
            SnmpTarget.DefaultRetries = _GlobalRetries
            Dim SnmpObj As Snmp_pp.Snmp = Nothing
            Try
                SnmpObj = New Snmp_pp.Snmp(False)
                Dim SNMP_udp As UdpAddress = New UdpAddress(IPAddress)
                ' The protocol version is fixed to SNMPv1 here, whatever version the rest of the
                ' program uses.
                Dim Version As SnmpVersion = SnmpVersion.Ver1
                Dim snmp_Target As CTarget = New CTarget(SNMP_udp, Version, readcommunity, writecommunity)
                Dim snmp_Oid As Oid = New Oid("1.3.6.1.4.1.24681.1.2.2.0")
                Dim PDU As Pdu = New Pdu(Snmp_pp.PduType.Get, snmp_Oid)
                Dim result As Pdu = SnmpObj.Invoke(PDU, snmp_Target)
                ' Only the first variable binding is read, because exactly one OID was requested.
                ' An empty Vbs list throws and is handled by the inner Catch.
                Dim snmp_value As Snmp_pp.Vb = result.Vbs.Item(0)
                Dim retval As SnmpSyntax
                Dim value As Snmp_pp.OctetStr
                retval = snmp_value.Value
                ' This is an implicit narrowing cast from SnmpSyntax. If the agent answers with
                ' another syntax type, it throws InvalidCastException, which the inner Catch
                ' reports.
                value = retval
                Dim sValue As String = value.ToString
                ' Worked example: an agent string of "2048 MB" becomes "2048", so MemTotal is 2048
                ' * 1024 * 1024.0 = 2147483648 bytes.
                sValue = sValue.Replace(" MB", "")
                ' CInt parses with the current culture, so the dot becomes its decimal separator
                ' and a fractional figure like "3.5" is read as 3.5; CInt then rounds to whole MB.
                sValue = sValue.Replace(".", Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator)
                Dim MemTotal As Double = 0
                MemTotal = CInt(sValue) * 1024 * 1024.0
                ' Dispose runs here on the success path, and the Catch below disposes when an
                ' exception interrupts before this point, so the Snmp object is released either
                ' way.
                SnmpObj.Dispose()
                SnmpObj = Nothing
                snmp_Oid = Nothing
                PDU = Nothing
                result = Nothing
                snmp_value = Nothing
                retval = Nothing
                Return MemTotal
            Catch e As Exception
                ' Reports the device address and message through ReturnError. No value is returned
                ' afterwards, so the function yields 0.
                RaiseEvent ReturnError("getSNMPQNAPMemTotal - SNMP " & IPAddress, e.Message)
                If Not IsNothing(SnmpObj) Then
                    SnmpObj.Dispose()
                    SnmpObj = Nothing
                End If
            End Try
        Catch ex As Exception
            ' Reached only by errors outside the inner Try, such as assigning the SnmpTarget
            ' defaults or an exception thrown inside the inner handler itself.
            RaiseEvent ReturnError("Error in getSNMPQNAPMemTotal - Generel " & IPAddress, ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Same flow as getSNMPQNAPMemTotal, including the " MB" parsing and scaling to bytes, but
    ''' against the free-memory OID. The local named MemTotal here holds free bytes.
    ''' </summary>
    Public Function getSNMPQNAPMemFree(IPAddress As String, readcommunity As String, writecommunity As String, OID As String) As Long
        Try
            SnmpTarget.DefaultTimeout = _GlobalTimeout
            SnmpTarget.DefaultRetries = _GlobalRetries
            Dim SnmpObj As Snmp_pp.Snmp = Nothing
            Try
                SnmpObj = New Snmp_pp.Snmp(False)
                Dim SNMP_udp As UdpAddress = New UdpAddress(IPAddress)
                Dim Version As SnmpVersion = SnmpVersion.Ver1
                Dim snmp_Target As CTarget = New CTarget(SNMP_udp, Version, readcommunity, writecommunity)
                Dim snmp_Oid As Oid = New Oid("1.3.6.1.4.1.24681.1.2.3.0") ' Free memory
                Dim PDU As Pdu = New Pdu(PduType.Get, snmp_Oid)
                Dim result As Pdu = SnmpObj.Invoke(PDU, snmp_Target)
                Dim snmp_value As Vb = result.Vbs.Item(0)
                Dim retval As SnmpSyntax
                Dim value As OctetStr
                retval = snmp_value.Value
                value = retval
                Dim sValue As String = value.ToString
                sValue = sValue.Replace(" MB", "")
                sValue = sValue.Replace(".", Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator)
                Dim MemTotal As Double = 0
                MemTotal = CInt(sValue) * 1024 * 1024.0

                SnmpObj.Dispose()
                SnmpObj = Nothing
                snmp_Oid = Nothing
                PDU = Nothing
                result = Nothing
                snmp_value = Nothing
                retval = Nothing
                Return MemTotal
            Catch e As Exception
                RaiseEvent ReturnError("getSNMPQNAPMemFree - SNMP " & IPAddress, e.Message)
                If Not IsNothing(SnmpObj) Then
                    SnmpObj.Dispose()
                    SnmpObj = Nothing
                End If
            End Try
        Catch ex As Exception
            RaiseEvent ReturnError("Error in getSNMPQNAPMemFree - Generel " & IPAddress, ex.Message)

        End Try
    End Function
    ''' <summary>
    ''' Reads a Gauge32 and returns it without any unit conversion. ValueAsInt64 keeps the full
    ''' unsigned 32-bit range, up to 4294967295, inside the Long result.
    ''' </summary>
    Public Function getSNMPCiscoMemUsed(IPAddress As String, readcommunity As String, writecommunity As String, OID As String) As Long
        Try
            SnmpTarget.DefaultTimeout = _GlobalTimeout
            SnmpTarget.DefaultRetries = _GlobalRetries
            Dim SnmpObj As Snmp_pp.Snmp = Nothing
            Try
                SnmpObj = New Snmp_pp.Snmp(False)
                Dim SNMP_udp As UdpAddress = New UdpAddress(IPAddress)
                Dim Version As SnmpVersion = SnmpVersion.Ver1
                Dim snmp_Target As CTarget = New CTarget(SNMP_udp, Version, readcommunity, writecommunity)
                ' The reply must be Gauge32 for the cast below to succeed. Any other syntax throws
                ' into the inner Catch and the function yields 0.
                Dim snmp_Oid As Oid = New Oid("1.3.6.1.4.1.9.9.48.1.1.1.5.1") ' Used Memory
                Dim PDU As Pdu = New Pdu(PduType.Get, snmp_Oid)
                Dim result As Pdu = SnmpObj.Invoke(PDU, snmp_Target)
                Dim snmp_value As Vb = result.Vbs.Item(0)
                Dim retval As SnmpSyntax
                Dim value As Gauge32
                retval = snmp_value.Value
                value = retval
                SnmpObj.Dispose()
                SnmpObj = Nothing
                snmp_Oid = Nothing
                PDU = Nothing
                result = Nothing
                snmp_value = Nothing
                retval = Nothing
                Return value.ValueAsInt64
            Catch e As Exception
                RaiseEvent ReturnError("getSNMPCiscoMemUsed - SNMP " & IPAddress, e.Message)
                If Not IsNothing(SnmpObj) Then
                    SnmpObj.Dispose()
                    SnmpObj = Nothing
                End If
            End Try
        Catch ex As Exception
            RaiseEvent ReturnError("Error in getSNMPCiscoMemUsed - Generel " & IPAddress, ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Expects an SnmpInt32 reply and returns its Value unscaled. If the agent answers with another
    ''' syntax, the cast throws, ReturnError is raised and the function yields 0.
    ''' </summary>
    Public Function getSNMPCiscoOldMemFree(IPAddress As String, readcommunity As String, writecommunity As String, OID As String) As Long
        Try
            SnmpTarget.DefaultTimeout = _GlobalTimeout
            SnmpTarget.DefaultRetries = _GlobalRetries
            Dim SnmpObj As Snmp_pp.Snmp = Nothing
            Try
                SnmpObj = New Snmp_pp.Snmp(False)
                Dim SNMP_udp As UdpAddress = New UdpAddress(IPAddress)
                Dim Version As SnmpVersion = SnmpVersion.Ver1
                Dim snmp_Target As CTarget = New CTarget(SNMP_udp, Version, readcommunity, writecommunity)
                Dim snmp_Oid As Oid = New Oid("1.3.6.1.4.1.9.2.1.8.0")
                Dim PDU As Pdu = New Pdu(PduType.Get, snmp_Oid)
                Dim result As Pdu = SnmpObj.Invoke(PDU, snmp_Target)
                Dim snmp_value As Vb = result.Vbs.Item(0)
                Dim retval As SnmpSyntax
                Dim value As SnmpInt32
                retval = snmp_value.Value
                value = retval
                SnmpObj.Dispose()
                SnmpObj = Nothing
                snmp_Oid = Nothing
                PDU = Nothing
                result = Nothing
                snmp_value = Nothing
                retval = Nothing
                Return value.Value
            Catch e As Exception
                RaiseEvent ReturnError("getSNMPCiscoOldMemFree - SNMP " & IPAddress, e.Message)
                If Not IsNothing(SnmpObj) Then
                    SnmpObj.Dispose()
                    SnmpObj = Nothing
                End If
            End Try
        Catch ex As Exception
            RaiseEvent ReturnError("Error in getSNMPCiscoOldMemFree - Generel " & IPAddress, ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Same pattern as getSNMPCiscoOldMemFree, for a different fixed OID. Both return the raw
    ''' integer with no scaling, unlike the QNAP functions.
    ''' </summary>
    Public Function getSNMPCiscoOldMemTotal(IPAddress As String, readcommunity As String, writecommunity As String, OID As String) As Long
        Try
            SnmpTarget.DefaultTimeout = _GlobalTimeout
            SnmpTarget.DefaultRetries = _GlobalRetries
            Dim SnmpObj As Snmp_pp.Snmp = Nothing
            Try
                SnmpObj = New Snmp_pp.Snmp(False)
                Dim SNMP_udp As UdpAddress = New UdpAddress(IPAddress)
                Dim Version As SnmpVersion = SnmpVersion.Ver1
                Dim snmp_Target As CTarget = New CTarget(SNMP_udp, Version, readcommunity, writecommunity)
                Dim snmp_Oid As Oid = New Oid("1.3.6.1.4.1.9.3.6.6.0")
                Dim PDU As Pdu = New Pdu(PduType.Get, snmp_Oid)
                Dim result As Pdu = SnmpObj.Invoke(PDU, snmp_Target)
                Dim snmp_value As Vb = result.Vbs.Item(0)
                Dim retval As SnmpSyntax
                Dim value As SnmpInt32
                retval = snmp_value.Value
                value = retval
                SnmpObj.Dispose()
                SnmpObj = Nothing
                snmp_Oid = Nothing
                PDU = Nothing
                result = Nothing
                snmp_value = Nothing
                retval = Nothing
                Return value.Value
            Catch e As Exception
                RaiseEvent ReturnError("getSNMPCiscoOldMemTotal - SNMP " & IPAddress, e.Message)
                If Not IsNothing(SnmpObj) Then
                    SnmpObj.Dispose()
                    SnmpObj = Nothing
                End If
            End Try
        Catch ex As Exception
            RaiseEvent ReturnError("Error in getSNMPCiscoOldMemTotal - Generel " & IPAddress, ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' Totals the per-entry memory figures returned by getHostRessourcesMemForProc and scales the
    ''' sum by 1024. Worked example: entries "2048", "4096" and "n/a" skip the non-numeric one,
    ''' giving (2048 + 4096) * 1024 = 6291456.
    ''' </summary>
    Public Function getSNMPWindowsMemUsed(IPAddress As String, readcommunity As String, writecommunity As String, Version As Integer) As Long

        ' This new collection is replaced by the call result below; only the returned reference is
        ' checked.
        Dim GetMem As New SNMPWalkCollection
        Dim greturn As Long
        Try
            GetMem = getHostRessourcesMemForProc(IPAddress, readcommunity, Version)


            ' A Nothing result returns 0 without raising ReturnError.
            If Not IsNothing(GetMem) Then
                For Each Entry As SNMP_Walk_Data In GetMem
                    ' The empty Then branch skips non-numeric entries. Numeric ones are
                    ' accumulated with CLng, which rounds any fractional text to a whole number.
                    If Not IsNumeric(Entry.Value) Then
                    Else
                        greturn = greturn + CLng(Entry.Value)
                    End If

                Next
                Return greturn * 1024
            Else
                Return 0
            End If
        Catch ex As Exception
            RaiseEvent ReturnError("Error in getSNMPWindowsMemUsed - Generel " & IPAddress, ex.Message)
            Return 0
        End Try

    End Function
    ''' <summary>
    ''' Reads the host memory size, which HOST-RESOURCES-MIB reports in kilobytes, hence the factor
    ''' of 1024. Example: a reply of "8388608" returns 8589934592 bytes.
    ''' </summary>
    Public Function getSNMPWindowsMemTotal(IPAddress As String, readcommunity As String, writecommunity As String, Version As Integer) As Long
        Try
            Dim returnData As String = SNMPGet(IPAddress, readcommunity, Version, "1.3.6.1.2.1.25.2.2.0", 5000)
            If IsNumeric(returnData) Then
                Return CLng(returnData) * 1024
            Else
                ' A non-numeric first reply triggers one retry with the timeout raised from 5000
                ' to 10000. A second non-numeric reply returns 0 without raising ReturnError.
                returnData = SNMPGet(IPAddress, readcommunity, Version, "1.3.6.1.2.1.25.2.2.0", 10000)
                If IsNumeric(returnData) Then
                    Return CLng(returnData) * 1024
                Else
                    Return 0
                End If
            End If

        Catch ex As Exception
            RaiseEvent ReturnError("Error in getSNMPWindowsMemTotal - Generel " & IPAddress, ex.Message)
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Same flow as getSNMPCiscoMemUsed, differing only in the OID. The Gauge32 value is returned
    ''' as is, with no scaling.
    ''' </summary>
    Public Function getSNMPCiscoMemFree(IPAddress As String, readcommunity As String, writecommunity As String, OID As String) As Long
        Try
            SnmpTarget.DefaultTimeout = _GlobalTimeout
            SnmpTarget.DefaultRetries = _GlobalRetries
            Dim SnmpObj As Snmp_pp.Snmp = Nothing
            Try
                SnmpObj = New Snmp_pp.Snmp(False)
                Dim SNMP_udp As UdpAddress = New UdpAddress(IPAddress)
                Dim Version As SnmpVersion = SnmpVersion.Ver1
                Dim snmp_Target As CTarget = New CTarget(SNMP_udp, Version, readcommunity, writecommunity)
                Dim snmp_Oid As Oid = New Oid("1.3.6.1.4.1.9.9.48.1.1.1.6.1") ' Free Memory
                Dim PDU As Pdu = New Pdu(PduType.Get, snmp_Oid)
                Dim result As Pdu = SnmpObj.Invoke(PDU, snmp_Target)
                Dim snmp_value As Vb = result.Vbs.Item(0)
                Dim retval As SnmpSyntax
                Dim value As Gauge32
                retval = snmp_value.Value
                value = retval
                SnmpObj.Dispose()
                SnmpObj = Nothing
                snmp_Oid = Nothing
                PDU = Nothing
                result = Nothing
                snmp_value = Nothing
                retval = Nothing
                Return value.ValueAsInt64
            Catch e As Exception
                RaiseEvent ReturnError("getSNMPCiscoMemFree - SNMP " & IPAddress, e.Message)
                If Not IsNothing(SnmpObj) Then
                    SnmpObj.Dispose()
                    SnmpObj = Nothing
                End If
            End Try
        Catch ex As Exception
            RaiseEvent ReturnError("Error in getSNMPCiscoMemFree - Generel " & IPAddress, ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' Fetches three columns of one HOST-RESOURCES-MIB storage table row in a single request:
    ''' allocation units, size and used, selected by StorageIndex. On success, Value holds an
    ''' ArrayList of their three strings in that order. A caller can get bytes used as item 2 times
    ''' item 0; for example, 4096 units and 1000 used give 4096000 bytes.
    ''' </summary>
    Public Function getHostRessourcesStorageUsed(ipaddress As String, community As String, version As String, StorageIndex As Integer) As SNMP_Data

        Dim return_Data As New SNMP_Data
        Try

            Dim oidsVariable As New ArrayList
            ' Each OID is built by appending the index; for example, StorageIndex 3 gives
            ' 1.3.6.1.2.1.25.2.3.1.4.3.
            Dim vDatao As New SNMP_Data_Value("1.3.6.1.2.1.25.2.3.1.4." & StorageIndex, SNMP_DataType.ASN_OCTET_STR, _
                                              Nothing)
            oidsVariable.Add(vDatao)
            vDatao = New SNMP_Data_Value("1.3.6.1.2.1.25.2.3.1.5." & StorageIndex, SNMP_DataType.ASN_OCTET_STR, _
                                         Nothing)
            oidsVariable.Add(vDatao)
            vDatao = New SNMP_Data_Value("1.3.6.1.2.1.25.2.3.1.6." & StorageIndex, SNMP_DataType.ASN_OCTET_STR, _
                                         Nothing)
            oidsVariable.Add(vDatao)

            Dim Data As SNMP_Data
            ' version arrives as a string and CInt converts it. A non-numeric value throws and
            ' ends in the Catch, which puts the exception text into StatusText.
            Data = SNMPGetArray(ipaddress, community, CInt(version), oidsVariable, 10000, 3)

            If Not IsNothing(Data) Then
                If Data.Status Then

                    Dim values As New ArrayList
                    'Cast the ArrayList of SNMP_Data_Value in an array of Vb
                    Dim oids1() As Vb
                    ' Data.Value is assigned to a Vb array by implicit conversion. Indexes 0 to 2
                    ' map to the three OIDs in the order they were added above, and a reply with
                    ' fewer bindings throws into the Catch.
                    oids1 = Data.Value
                    values.Add(oids1(0).Value.ToString())
                    values.Add(oids1(1).Value.ToString())
                    values.Add(oids1(2).Value.ToString())
                    return_Data.OID = StorageIndex
                    return_Data.Value = values
                    return_Data.StatusText = "OK"
                    return_Data.Status = True

                    Return return_Data


                Else
                    ' A failed SNMPGetArray result is passed through unchanged, so its OID and
                    ' StatusText come from that call rather than from StorageIndex.
                    Return Data
                End If

            Else
                ' A Nothing result becomes a failed SNMP_Data with "No data". Together with the
                ' other branches, this means the function returns an object on every path.
                return_Data.OID = StorageIndex
                return_Data.StatusText = "No data"
                return_Data.Status = False
                Return return_Data
            End If

        Catch ex As Exception

            ' The exception message is appended to StatusText, so the caller sees the cause while
            ' Status stays False.
            return_Data.OID = StorageIndex
            return_Data.StatusText = "Error in getHostRessourvesStorageUsed " & ex.Message
            return_Data.Status = False
            Return return_Data

        End Try

    End Function


    ''' <summary>
    ''' Uses the same three-OID request and three-string result layout as
    ''' getHostRessourcesStorageUsed, but reads a row of a vendor storage table selected by
    ''' StorageIndex.
    ''' </summary>
    Public Function getNetappHostRessourcesStorageUsed(ipaddress As String, community As String, version As String, StorageIndex As Integer) As SNMP_Data

        Dim return_Data As New SNMP_Data
        Dim oidsVariable As New ArrayList
        Dim vDatao As SNMP_Data_Value

        Try
            ' Only a version that parses to exactly 2 continues. Any other number returns Status
            ' False with the explanatory text, and non-numeric text makes CDbl throw into the
            ' Catch.
            If Not CDbl(version) = 2 Then
                return_Data.OID = StorageIndex
                return_Data.StatusText = "NetApp StorrageUdes : SNMP Version 2 or 3 Should be used instead of SNMP Version 1"
                return_Data.Status = False
                Return return_Data
            End If


            ' Example: StorageIndex 5 requests columns 29, 30 and 31 of row 5, and the results
            ' land at positions 0, 1 and 2 of the returned ArrayList.
            vDatao = New SNMP_Data_Value("1.3.6.1.4.1.789.1.5.4.1.29." & StorageIndex, SNMP_DataType.ASN_OCTET_STR, _
                                              Nothing)
            oidsVariable.Add(vDatao)
            vDatao = New SNMP_Data_Value("1.3.6.1.4.1.789.1.5.4.1.30." & StorageIndex, SNMP_DataType.ASN_OCTET_STR, _
                                         Nothing)
            oidsVariable.Add(vDatao)
            vDatao = New SNMP_Data_Value("1.3.6.1.4.1.789.1.5.4.1.31." & StorageIndex, SNMP_DataType.ASN_OCTET_STR, _
                                         Nothing)
            oidsVariable.Add(vDatao)

            Dim Data As SNMP_Data
            Data = SNMPGetArray(ipaddress, community, CInt(version), oidsVariable, 10000, 3)

            If Not IsNothing(Data) Then
                If Data.Status Then

                    Dim values As New ArrayList
                    'Cast the ArrayList of SNMP_Data_Value in an array of Vb
                    Dim oids1() As Vb
                    oids1 = Data.Value
                    values.Add(oids1(0).Value.ToString())
                    values.Add(oids1(1).Value.ToString())
                    values.Add(oids1(2).Value.ToString())
                    return_Data.OID = StorageIndex
                    return_Data.Value = values
                    return_Data.StatusText = "OK"
                    return_Data.Status = True

                    Return return_Data


                Else
                    ' As in the host-resources version, a failed SNMPGetArray result is returned
                    ' unchanged, keeping its own OID and StatusText.
                    Return Data
                End If

            Else
                return_Data.OID = StorageIndex
                return_Data.StatusText = "No data"
                return_Data.Status = False
                Return return_Data
            End If

        Catch ex As Exception

            return_Data.OID = StorageIndex
            return_Data.StatusText = "Error in getNetappHostRessourcesStorageUsed " & ex.Message
            return_Data.Status = False
            Return return_Data

        Finally
            ' Finally runs on every Return path, including the early version check, clearing the
            ' request list and the last value object.
            oidsVariable = Nothing
            vDatao = Nothing
        End Try


    End Function


End Class
