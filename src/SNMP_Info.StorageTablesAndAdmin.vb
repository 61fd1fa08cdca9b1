' Reads storage, memory, load and DHCP scope counters from devices over SNMP, walks the standard
' route, address-translation and bridge tables, and writes interface alias, admin status and
' configuration-copy requests. Single-value readers build a list of SNMP_Data_Value requests and
' send them in one SNMPGetArray call. They then repack the returned Vb array, by position, into an
' ArrayList inside an SNMP_Data whose Status and StatusText report success or the reason for
' failure. Table readers walk a subtree and build a row key from the trailing sub-identifiers of
' each OID. Each row is created when its first column arrives and later columns find that row by
' key, so they depend on the walk returning column 1 before the others. Writers pass one OID and
' value to SNMPSet and return its SNMP_Data, or Nothing when an exception is caught.
Imports Org.Snmp.Snmp_pp
Imports FGGeneral


Partial Public Class SNMP_Info


    ''' <summary>
    ''' Reads two Int32 values from one row of an enterprise table, selected by StorageIndexStr.
    ''' Returns them together with their difference, or a failed SNMP_Data that says why.
    ''' </summary>
    Public Function getEqullogicHostRessourcesStorageUsed(ByVal ipaddress As String, ByVal community As String, ByVal version As String, ByVal StorageIndexStr As String) As SNMP_Data
        Dim result As New SNMP_Data()
        Dim sdvs As New ArrayList
        Dim sdv As SNMP_Data_Value
        Try
            ' Any version other than 2 returns a failed result whose OID is the storage index,
            ' without contacting the device.
            If version <> 2 Then
                result.OID = StorageIndexStr
                result.StatusText = "Equallogic Storage : SNMP Version 2 or 3 Should be used instead of SNMP Version 1"
                result.Status = False
                getEqullogicHostRessourcesStorageUsed = result
                Exit Function
            End If

            ' Both requests use the same row index. Their order matters because the values are
            ' read back as vbs(0) and vbs(1).
            sdv = New SNMP_Data_Value("1.3.6.1.4.1.12740.5.1.7.1.1.8." & StorageIndexStr, SNMP_DataType.Int32, Nothing)
            sdvs.Add(sdv)
            sdv = New SNMP_Data_Value("1.3.6.1.4.1.12740.5.1.7.7.1.13." & StorageIndexStr, SNMP_DataType.Int32, Nothing)
            sdvs.Add(sdv)

            Dim snmpdata1 As SNMP_Data = SNMPGetArray(ipaddress, community, version, sdvs, 10000, 3)
            If Not IsNothing(snmpdata1) Then
                If snmpdata1.Status Then
                    Dim arr1 As New ArrayList
                    Dim vbs As Vb() = snmpdata1.Value
                    arr1.Add(vbs(0).Value.ToString)
                    arr1.Add(vbs(1).Value.ToString)
                    ' The third element is the first value minus the second, stored as a Long
                    ' because the trailing ToString applies to the index that Add returns. For
                    ' example, 1000 and 400 give {"1000", "400", 600}.
                    arr1.Add(CLng(vbs(0).Value.ToString) - CLng(vbs(1).Value.ToString)).ToString()
                    result.OID = StorageIndexStr
                    result.Value = arr1
                    result.StatusText = "OK"
                    result.Status = True
                    getEqullogicHostRessourcesStorageUsed = result
                Else
                    ' A failed SNMPGetArray result is passed through unchanged, so the caller sees
                    ' its own StatusText.
                    getEqullogicHostRessourcesStorageUsed = snmpdata1
                End If
            Else
                result.OID = StorageIndexStr
                result.StatusText = "No data"
                result.Status = False
                getEqullogicHostRessourcesStorageUsed = result
            End If
        Catch ex As Exception
            ' This path is reached when, for example, a value is not numeric for CLng or fewer
            ' than two varbinds come back.
            result.OID = StorageIndexStr
            result.StatusText = "Error in getEqullogicHostRessourcesStorageUsed " & ex.Message
            result.Status = False
            getEqullogicHostRessourcesStorageUsed = result
        Finally
            sdvs = Nothing
            sdv = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the reading converted with CLng, which rounds any fractional part. When the reading
    ''' is not numeric, or an exception occurs, the function ends without assigning a value and so
    ''' returns 0. An exception also raises ReturnError with the device address.
    ''' </summary>
    Public Function getSNMPSynology_CPU_Load5(ByVal IPAddress As String, ByVal readcommunity As String, ByVal version As Integer) As Long
        Try
            Dim strres As String = SNMPGet(IPAddress, readcommunity, version, "1.3.6.1.4.1.2021.10.1.5.2", 5000)
            If IsNumeric(strres) Then
                getSNMPSynology_CPU_Load5 = CLng(strres)
                Exit Function
            End If
        Catch ex As Exception
            RaiseEvent ReturnError("Error in getSNMPSynology_CPU - Generel " & IPAddress, ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Reads two scalar Int32 values and returns them with their difference. Its shape matches the
    ''' storage reader above, except that OID carries a fixed label instead of an index.
    ''' </summary>
    Public Function getSNMPSynologyMemoryUsed(ByVal ipaddress As String, ByVal community As String, ByVal version As Integer) As SNMP_Data
        Dim result As New SNMP_Data()
        Dim sdvs As New ArrayList
        Dim sdv As SNMP_Data_Value

        Try
            ' Only version 2 passes; anything else fails here with no request sent.
            If version <> 2 Then
                result.OID = "1.3.6.1.4.1.2021.4.5"
                result.StatusText = "Synology Memory Used : SNMP Version 2 or 3 Should be used instead of SNMP Version 1"
                result.Status = False
                getSNMPSynologyMemoryUsed = result
                Exit Function
            End If
            sdv = New SNMP_Data_Value("1.3.6.1.4.1.2021.4.5.0", SNMP_DataType.Int32, Nothing)
            sdvs.Add(sdv)
            sdv = New SNMP_Data_Value("1.3.6.1.4.1.2021.4.6.0", SNMP_DataType.Int32, Nothing)
            sdvs.Add(sdv)
            Dim snmpdata1 As SNMP_Data = SNMPGetArray(ipaddress, community, version, sdvs, 10000, 3)
            If Not IsNothing(snmpdata1) Then
                If snmpdata1.Status Then
                    Dim arr1 As New ArrayList
                    Dim vbs As Vb() = snmpdata1.Value
                    arr1.Add(vbs(0).Value.ToString)
                    arr1.Add(vbs(1).Value.ToString)
                    ' The element order is {first, second, first minus second}. For example, 8000
                    ' and 3000 give a third element of 5000, stored as a Long.
                    arr1.Add(CLng(vbs(0).Value.ToString) - CLng(vbs(1).Value.ToString)).ToString()
                    result.OID = "Synology Memory Used"
                    result.Value = arr1
                    result.StatusText = "OK"
                    result.Status = True
                    getSNMPSynologyMemoryUsed = result
                Else
                    getSNMPSynologyMemoryUsed = snmpdata1
                End If
            Else
                result.OID = "Synology Memory Used"
                result.StatusText = "No data"
                result.Status = False
                getSNMPSynologyMemoryUsed = result
            End If
        Catch ex As Exception
            result.OID = "Synology Memory Used"
            result.StatusText = "Error in getSNMPSynologyMemoryUsed " & ex.Message
            result.Status = False
            getSNMPSynologyMemoryUsed = result
        Finally
            sdvs = Nothing
            sdv = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads two unit-bearing size strings for one storage index, converts them to bytes with
    ''' QNAP_StorageValue, and returns the totals as Longs.
    ''' </summary>
    Public Function getQNAPHostRessourcesStorageUsed(ByVal ipaddress As String, ByVal community As String, ByVal version As String, ByVal StorageIndexStr As String) As SNMP_Data
        Dim result As New SNMP_Data()
        Dim sdvs As New ArrayList
        Dim sdv As SNMP_Data_Value

        Try
            If version <> 2 Then
                result.OID = StorageIndexStr
                result.StatusText = "QNAP Storage : SNMP Version 2 or 3 Should be used instead of SNMP Version 1"
                result.Status = False
                getQNAPHostRessourcesStorageUsed = result
                Exit Function
            End If

            ' These are requested as String because the device reports sizes as text with a unit,
            ' for example "2 TB".
            sdv = New SNMP_Data_Value("1.3.6.1.4.1.24681.1.2.17.1.4." & StorageIndexStr, SNMP_DataType.String, Nothing)
            sdvs.Add(sdv)
            sdv = New SNMP_Data_Value("1.3.6.1.4.1.24681.1.2.17.1.5." & StorageIndexStr, SNMP_DataType.String, Nothing)
            sdvs.Add(sdv)

            Dim snmpdata1 As SNMP_Data = SNMPGetArray(ipaddress, community, version, sdvs, 10000, 3)
            Dim Total As Long
            Dim Used As Long

            If Not IsNothing(snmpdata1) Then
                If snmpdata1.Status Then
                    Dim arr1 As New ArrayList
                    Dim vbs As Vb() = snmpdata1.Value
                    ' A string that QNAP_StorageValue cannot parse becomes 0, so the result can
                    ' still show Status True with zero sizes.
                    Total = QNAP_StorageValue(vbs(0).Value.ToString)
                    Used = QNAP_StorageValue(vbs(1).Value.ToString)

                    ' Unlike the other readers, the order here is {Total, Total - Used, Used}, all
                    ' Long. With "2 TB" and "512 GB" this gives {2199023255552, 1649267441664,
                    ' 549755813888}.
                    arr1.Add(Total)
                    Dim arrval As Long = Total - Used
                    arr1.Add(arrval)
                    arr1.Add(Used)
                    result.OID = StorageIndexStr
                    result.Value = arr1
                    result.StatusText = "OK"
                    result.Status = True
                    getQNAPHostRessourcesStorageUsed = result
                Else
                    getQNAPHostRessourcesStorageUsed = snmpdata1
                End If
            Else
                result.OID = StorageIndexStr
                result.StatusText = "No data"
                result.Status = False
                getQNAPHostRessourcesStorageUsed = result
            End If
        Catch ex As Exception
            result.OID = StorageIndexStr
            result.StatusText = "Error in getQNAPHostRessourcesStorageUsed " & ex.Message
            result.Status = False
            getQNAPHostRessourcesStorageUsed = result
        Finally
            sdvs = Nothing
            sdv = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Converts a "number unit" string to bytes using powers of 1024. It returns 0 for an unknown
    ''' unit or any parse failure.
    ''' </summary>
    Public Function QNAP_StorageValue(ByVal StorageVal As String) As Long
        Dim Total As Long = 0
        Try
            ' A dot is swapped for the current culture's decimal separator so CDec can read "1.5"
            ' where the separator is a comma.
            StorageVal = StorageVal.Replace(".", Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator)

            ' Exactly one space must separate number and unit. Without it, StorageArray(1) throws
            ' and the Catch returns 0.
            Dim StorageArray As String() = Split(StorageVal, " ")
            ' Units are matched case-sensitively. Any other unit falls through and leaves Total at
            ' 0.
            Select Case StorageArray(1)
                Case "TB"
                    ' The Decimal product is converted to Long on assignment. For example, "1.5
                    ' GB" gives 1.5 × 1073741824 = 1610612736.
                    Total = CDec(StorageArray(0)) * 1024 * 1024 * 1024 * 1024
                Case "GB"
                    Total = CDec(StorageArray(0)) * 1024 * 1024 * 1024
                Case "MB"
                    Total = CDec(StorageArray(0)) * 1024 * 1024
                Case "KB"
                    Total = CDec(StorageArray(0)) * 1024
            End Select
            Return Total
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Reads three Int32 columns for one DHCP scope index and returns them as strings in request
    ''' order, without any arithmetic.
    ''' </summary>
    Public Function getWindowsDHCPUsage(ByVal ipaddress As String, ByVal community As String, ByVal version As String, ByVal DHCPScope As String) As SNMP_Data
        Dim result As New SNMP_Data()
        Dim sdvs As New ArrayList
        Dim sdv As SNMP_Data_Value

        Dim arr1 As New ArrayList
        Try
            ' DHCPScope is appended as the row index of all three columns, so it must already be
            ' in the index form the device expects.
            sdv = New SNMP_Data_Value("1.3.6.1.4.1.311.1.3.2.1.1.2." & DHCPScope, SNMP_DataType.Int32, Nothing)
            sdvs.Add(sdv)
            sdv = New SNMP_Data_Value("1.3.6.1.4.1.311.1.3.2.1.1.3." & DHCPScope, SNMP_DataType.Int32, Nothing)
            sdvs.Add(sdv)
            sdv = New SNMP_Data_Value("1.3.6.1.4.1.311.1.3.2.1.1.4." & DHCPScope, SNMP_DataType.Int32, Nothing)
            sdvs.Add(sdv)

            Dim snmpdata1 As SNMP_Data = SNMPGetArray(ipaddress, community, version, sdvs, 10000, 3)

            If Not IsNothing(snmpdata1) Then
                If snmpdata1.Status Then
                    Dim vbs As Vb() = snmpdata1.Value

                    ' vbs(0) to vbs(2) line up with the three requests above. Fewer returned
                    ' varbinds throw and lead to the Catch branch.
                    arr1.Add(vbs(0).Value.ToString)
                    arr1.Add(vbs(1).Value.ToString)
                    arr1.Add(vbs(2).Value.ToString)
                    result.OID = DHCPScope
                    result.Value = arr1
                    result.StatusText = "OK"
                    result.Status = True
                    getWindowsDHCPUsage = result
                Else
                    getWindowsDHCPUsage = snmpdata1
                End If
            Else
                result.OID = DHCPScope
                result.StatusText = "No data"
                result.Status = False
                getWindowsDHCPUsage = result
            End If
        Catch ex As Exception
            result.OID = DHCPScope
            result.StatusText = "Error in getWindowsDHCPUsage " & ex.Message
            result.Status = False
            getWindowsDHCPUsage = result
        Finally
            sdvs = Nothing
            sdv = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the raw walk of the routing-table subtree without parsing it. Any exception yields
    ''' Nothing.
    ''' </summary>
    Public Function getSNMPipRoute(ByVal ipaddress As String, ByVal community As String, ByVal version As Integer) As SNMPWalkCollection

        Try
            Return WalkSubTree(ipaddress, community, version, "1.3.6.1.2.1.4.21")
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Walks the address-translation table and merges its columns into one SNMP_ipnetToMediaTable
    ''' object per row.
    ''' </summary>
    Public Function getSNMPipNetToMediaTable(ByVal ipaddress As String, ByVal community As String, ByVal version As Integer) As List(Of SNMP_ipnetToMediaTable)
        Try


            Dim list1 As New List(Of SNMP_ipnetToMediaTable)
            Dim walks As SNMPWalkCollection
            walks = WalkSubTree(ipaddress, community, version, "1.3.6.1.2.1.4.22")

            For Each wdata As SNMP_Walk_Data In walks
                Dim oid As String = wdata.OID
                Dim oids() As String = Split(wdata.OID, ".")
                ' The key is the last five sub-identifiers, that is the interface index plus the
                ' four address octets. For example, 1.3.6.1.2.1.4.22.1.2.3.10.0.0.1 gives
                ' "3.10.0.0.1".
                Dim id As String = oids(oids.Length - 5) & "." & oids(oids.Length - 4) & "." & oids(oids.Length - 3) & "." & oids(oids.Length - 2) & "." & oids(oids.Length - 1)
                ' Select Case True runs the first prefix that matches. The trailing dot stops one
                ' column number from matching another that begins with the same digit. Column 4
                ' has no case and is ignored.
                Select Case True
                    ' The interface-index column creates the row, so it must be seen before the
                    ' other columns of the same key.
                    Case oid.StartsWith("1.3.6.1.2.1.4.22.1.1.")
                        Dim result As New SNMP_ipnetToMediaTable
                        result.IfIndex = CInt(wdata.Value.ToString)
                        result.ID = id
                        list1.Add(result)
                    Case oid.StartsWith("1.3.6.1.2.1.4.22.1.2.")
                        Dim net1 As SNMP_ipnetToMediaTable
                        ' If no row with this key exists yet, Find returns Nothing. The assignment
                        ' then throws and the whole method returns Nothing.
                        net1 = list1.Find(Function(k As SNMP_ipnetToMediaTable) k.ID = id)
                        net1.PhysAddress = wdata.Value.ToString
                    Case oid.StartsWith("1.3.6.1.2.1.4.22.1.3.")
                        Dim net1 As SNMP_ipnetToMediaTable
                        net1 = list1.Find(Function(k As SNMP_ipnetToMediaTable) k.ID = id)
                        net1.IPAddress = wdata.Value.ToString

                End Select
            Next

            Return list1
        Catch ex As Exception
            ' Any failure, including a Nothing from WalkSubTree, discards the partly built list
            ' and returns Nothing.
            Return Nothing
        End Try


    End Function

    ''' <summary>
    ''' Walks the bridge base-port table and returns one SNMP_dot1dBasePortTable per port with its
    ''' interface index, circuit and discard counters.
    ''' </summary>
    Public Function getSNMPdot1dBasePortIfIndex(ByVal ipaddess As String, ByVal community As String, ByVal version As Integer) As List(Of SNMP_dot1dBasePortTable)
        Dim dot1dBasePortList As New List(Of SNMP_Walk_Data)
        Dim dot1dport As New List(Of SNMP_dot1dBasePortTable)
        Try
            ' WalkSubTree2 takes an explicit timeout and port. If it returns Nothing, the loop is
            ' skipped and an empty list is returned instead of Nothing.
            dot1dBasePortList = WalkSubTree2(ipaddess, community, version, "1.3.6.1.2.1.17.1.4.1.", 5000, 161)
            If Not IsNothing(dot1dBasePortList) Then
                For Each sdata As SNMP_Walk_Data In dot1dBasePortList
                    Dim oid As String = sdata.OID
                    Dim aa1() As String = Split(sdata.OID, ".")
                    ' The table is indexed by the port number alone, so the last sub-identifier is
                    ' the key.
                    Dim id As String = aa1(aa1.Length - 1)
                    Select Case True
                        Case oid.StartsWith("1.3.6.1.2.1.17.1.4.1.1")
                            Dim result As New SNMP_dot1dBasePortTable
                            ' The row's own port value becomes the key that the later columns
                            ' search for.
                            result.dot1dBasePort = CInt(sdata.Value)
                            dot1dport.Add(result)
                        Case oid.StartsWith("1.3.6.1.2.1.17.1.4.1.2")
                            ' This looks up the row whose dot1dBasePort equals the trailing
                            ' sub-identifier. If column 1 has not produced that row, result is
                            ' Nothing, the assignment throws, and the method returns Nothing.
                            Dim result As SNMP_dot1dBasePortTable = dot1dport.Find(Function(k As SNMP_dot1dBasePortTable) k.dot1dBasePort = id)
                            result.dot1dBasePortIfIndex = CInt(sdata.Value)
                        Case oid.StartsWith("1.3.6.1.2.1.17.1.4.1.3")
                            Dim result As SNMP_dot1dBasePortTable = dot1dport.Find(Function(k As SNMP_dot1dBasePortTable) k.dot1dBasePort = id)
                            result.dot1dBasePortCircuit = sdata.Value.ToString
                        Case oid.StartsWith("1.3.6.1.2.1.17.1.4.1.4")
                            Dim result As SNMP_dot1dBasePortTable = dot1dport.Find(Function(k As SNMP_dot1dBasePortTable) k.dot1dBasePort = id)
                            result.dot1dBasePortDelayExceededDiscards = CInt(sdata.Value)
                        Case oid.StartsWith("1.3.6.1.2.1.17.1.4.1.5")
                            Dim result As SNMP_dot1dBasePortTable = dot1dport.Find(Function(k As SNMP_dot1dBasePortTable) k.dot1dBasePort = id)
                            result.dot1dBasePortMtuExceededDiscards = CInt(sdata.Value)
                    End Select
                Next
            End If
            Return dot1dport
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Walks the bridge forwarding table and builds one SNMP_BridgeTable per learned address,
    ''' holding its port and status.
    ''' </summary>
    Public Function getSNMPBridgeTable(ByVal ipaddress As String, ByVal community As String, ByVal version As Integer) As List(Of SNMP_BridgeTable)
        Try


            Dim list1 As New List(Of SNMP_BridgeTable)
            Dim walks As SNMPWalkCollection
            walks = WalkSubTree(ipaddress, community, version, "1.3.6.1.2.1.17.4.3.1.")

            For Each wdata As SNMP_Walk_Data In walks
                Dim oid As String = wdata.OID
                Dim oids() As String = Split(wdata.OID, ".")
                ' The key is the last six sub-identifiers, which are the address octets. For
                ' example, ...17.4.3.1.2.0.17.34.51.68.85 gives "0.17.34.51.68.85".
                Dim id As String = oids(oids.Length - 6) & "." & oids(oids.Length - 5) & "." & oids(oids.Length - 4) & "." & oids(oids.Length - 3) & "." & oids(oids.Length - 2) & "." & oids(oids.Length - 1)
                Select Case True
                    ' The address column creates the row, and the port and status columns below
                    ' find it by the same six-part key.
                    Case oid.StartsWith("1.3.6.1.2.1.17.4.3.1.1.")
                        Dim result As New SNMP_BridgeTable
                        result.dot1dTpFdbAddress = wdata.Value.ToString
                        result.ID = id
                        list1.Add(result)
                    Case oid.StartsWith("1.3.6.1.2.1.17.4.3.1.2.")
                        Dim net1 As SNMP_BridgeTable
                        net1 = list1.Find(Function(k As SNMP_BridgeTable) k.ID = id)
                        ' Port and status are parsed with CInt. A non-numeric value throws and
                        ' makes the method return Nothing.
                        net1.dot1dTpFdbPort = CInt(wdata.Value.ToString)
                    Case oid.StartsWith("1.3.6.1.2.1.17.4.3.1.3.")
                        Dim net1 As SNMP_BridgeTable
                        net1 = list1.Find(Function(k As SNMP_BridgeTable) k.ID = id)
                        net1.dot1dTpFdbStatus = CInt(wdata.Value.ToString)


                End Select
            Next

            Return list1
        Catch ex As Exception
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Wraps the tick count in the SNMP library's TimeTicks and returns its text form. Any
    ''' exception, such as a value the constructor rejects, returns Nothing.
    ''' </summary>
    Public Function convertSysuptimeToStr(ByVal Sysuptime As Long) As String

        Try
            Dim ti1 As New TimeTicks(Sysuptime)
            Return ti1.ToString
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Writes IfAlias as a String to the interface-alias column of the interfaces extension table,
    ''' using IfIndex as the row.
    ''' </summary>
    Public Function WriteInterfaceAlias(ByVal IPAddress As String, ByVal WriteCommunity As String, ByVal SNMPVersion As Integer, ByVal IfIndex As Integer, ByVal IfAlias As String) As SNMP_Data
        Dim result1 As SNMP_Data
        Try
            result1 = SNMPSet(IPAddress, WriteCommunity, SNMPVersion, "1.3.6.1.2.1.31.1.1.1.18." & IfIndex, IfAlias, SNMP_DataType.String)
            ' Both branches return exactly what SNMPSet gave, so Nothing means either no result or
            ' a caught exception.
            If Not IsNothing(result1) Then
                Return result1
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            ' Clearing the local variable in Finally does not affect the reference that has
            ' already been returned.
            result1 = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Sets the standard interface admin-status column to 1, which is "up" in the interfaces MIB,
    ''' for the row IfIndex.
    ''' </summary>
    Public Function EnableSNMPInterface(ByVal IPAddress As String, ByVal Writecommunity As String, ByVal SNMPVersion As Integer, ByVal IfIndex As Integer) As SNMP_Data
        Dim result1 As SNMP_Data
        Try
            result1 = SNMPSet(IPAddress, Writecommunity, SNMPVersion, "1.3.6.1.2.1.2.2.1.7." & IfIndex, 1, SNMP_DataType.Int32)
            If Not IsNothing(result1) Then
                Return result1
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            result1 = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Sets the same admin-status column to 2, which is "down", so the interface is disabled
    ''' administratively.
    ''' </summary>
    Public Function DisableSNMPInterface(ByVal IPAddress As String, ByVal Writecommunity As String, ByVal SNMPVersion As Integer, ByVal IfIndex As Integer) As SNMP_Data
        Dim result1 As SNMP_Data
        Try
            result1 = SNMPSet(IPAddress, Writecommunity, SNMPVersion, "1.3.6.1.2.1.2.2.1.7." & IfIndex, 2, SNMP_DataType.Int32)
            If Not IsNothing(result1) Then
                Return result1
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            result1 = Nothing
        End Try

    End Function

    ''' <summary>
    ''' To make Copy of config from cisco switchs to ftp server
    ''' tftp|flash([n/a]|[host://][partition/]path) Nothing here because not mandatory
    ''' URL for the destination running or startup configuration file.
    ''' tftp://servername/directory/filename
    ''' tftp://server.company.com/AS5800-confg
    ''' flash:test/as5850-confg
    ''' host://test/as5800-confg
    ''' </summary>
    ''' <param name="IPAddress"></param>
    ''' <param name="SNMPCred"></param>
    ''' <param name="FTPCredential"></param>
    ''' <param name="TFTPServerIPAddress"></param>
    ''' <param name="ConfigFilename"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CopyCiscoConfigToFTPServer(ByVal IPAddress As String, ByVal SNMPCred As DeviceCredential, ByVal FTPCredential As DeviceCredential, ByVal TFTPServerIPAddress As String, ByVal ConfigFilename As String) As SNMP_Data
        Try
            ' The write community and protocol version come from SNMPCred. The OID is a fixed base
            ' with the server address appended, and the value written is the file name.
            Dim result1 As SNMP_Data = SNMPSet(IPAddress, SNMPCred.CommunityWrite, SNMPCred.ProtocolVersion, "1.3.6.1.4.1.9.2.1.55." & TFTPServerIPAddress, ConfigFilename, SNMP_DataType.String)
            If Not IsNothing(result1) Then
                Return result1
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' To make Copy of config from cisco switchs to tftp server
    ''' tftp|flash([n/a]|[host://][partition/]path) Nothing here because not mandatory
    ''' URL for the destination running or startup configuration file.
    ''' tftp://servername/directory/filename
    ''' tftp://server.company.com/AS5800-confg
    ''' flash:test/as5850-confg
    ''' host://test/as5800-confg
    ''' </summary>
    ''' <param name="IPAddress"></param>
    ''' <param name="WriteCommunity"></param>
    ''' <param name="SNMPVersion"></param>
    ''' <param name="TFTPServerIPAddress"></param>
    ''' <param name="ConfigFilename"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CopyCiscoConfigToTFTPServer(ByVal IPAddress As String, ByVal WriteCommunity As String, ByVal SNMPVersion As Integer, ByVal TFTPServerIPAddress As String, ByVal ConfigFilename As String) As SNMP_Data
        Try
            ' This uses the same OID base and value layout as CopyCiscoConfigToFTPServer, but
            ' takes the community and version as separate arguments.
            Dim result1 As SNMP_Data = SNMPSet(IPAddress, WriteCommunity, SNMPVersion, "1.3.6.1.4.1.9.2.1.55." & TFTPServerIPAddress, ConfigFilename, SNMP_DataType.String)
            If Not IsNothing(result1) Then
                Return result1
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' To Copy Config base file from TFTP server to cisco device
    ''' tftp|flash([n/a]|[host://][partition/]path) Nothing here because not mandatory
    ''' URL for the destination running or startup configuration file.
    ''' tftp://servername/directory/filename       
    ''' tftp://server.company.com/AS5800-confg
    ''' flash:test/as5850-confg
    ''' host://test/as5800-confg
    ''' </summary>
    ''' <param name="IPAddress"></param>
    ''' <param name="WriteCommunity"></param>
    ''' <param name="SNMPVersion"></param>
    ''' <param name="TFTPServerIPAddress"></param>
    ''' <param name="ConfigFilename"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CopyCiscoConfigFromTFTPServer(ByVal IPAddress As String, ByVal WriteCommunity As String, ByVal SNMPVersion As Integer, ByVal TFTPServerIPAddress As String, ByVal ConfigFilename As String) As SNMP_Data
        Try
            ' This uses a different OID base from the two copy-out methods. Only that base decides
            ' the transfer direction, since the address and file-name layout is the same.
            Dim result1 As SNMP_Data = SNMPSet(IPAddress, WriteCommunity, SNMPVersion, "1.3.6.1.4.1.9.2.1.50." & TFTPServerIPAddress, ConfigFilename, SNMP_DataType.String)
            If Not IsNothing(result1) Then
                Return result1
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try

    End Function
End Class
