' Builds lists of SNMP monitor configurations and reads process and hardware details from a device
' over SNMP. The discovery functions share one pattern: they collect column OIDs in an ArrayList,
' fetch rows with SNMPGetNextArray or a subtree walk, and turn each returned Vb() row into an
' SNMPMonitorConfiguration. Within a row, the code reads each value by its position, in the order
' its OID was added to the request list. Failures are mostly swallowed and turned into a Nothing
' result, and some functions also raise ReturnError. The process functions layer on each other:
' getProcessInfo calls getHostRessourcesProcesses, which walks the process-name column and parses
' each row's index.
Imports FGGeneral
Imports Org.Snmp.Snmp_pp

Partial Public Class SNMP_Info


#Region "Host Resources CPU"

    ''' <summary>
    ''' Walks the per-processor column of the Host Resources MIB processor table, so the result has
    ''' one entry per processor the agent reports. Any exception gives Nothing rather than an empty
    ''' collection.
    ''' </summary>
    Public Function getHostRessources_CPU_OIDS(ipaddress As String, Community As String, Version As Integer) As SNMPWalkCollection

        Try
            Dim STyps As New SNMPWalkCollection
            ' The empty collection created above is discarded and replaced by the walk result.
            STyps = WalkSubTree(ipaddress, Community, Version, "1.3.6.1.2.1.25.3.3.1.2")

            Return STyps
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Combines processor monitors from the CPU walk with storage monitors from the Host Resources
    ''' storage table. If the storage query returns Nothing or anything throws, the whole result is
    ''' Nothing, and any CPU monitors already built are lost.
    ''' </summary>
    Public Function DiscoverHostResouces(IPAddress As String, Community As String, Version As Integer) As ArrayList

        Try


            Dim Mons As New ArrayList

            ' If the walk failed and returned Nothing, the For Each below throws, and the catch
            ' turns that into a Nothing result.
            Dim CPUMon As SNMPWalkCollection = Me.getHostRessources_CPU_OIDS(IPAddress, Community, Version)


            ' Starts at 0, so two processor rows are described as "CPU 0" and "CPU 1".
            Dim CPUNumber As Integer
            For Each STyp1 As SNMP_Walk_Data In CPUMon


                Dim sic As New SNMPMonitorConfiguration
                sic.MonAgentType = MonitorAgentType.Device
                sic.MonType = MonitorType._SinglePerfCounter
                sic.OID = STyp1.OID
                sic.Description = "CPU " & CPUNumber.ToString
                sic.Active = True

                Mons.Add(sic)
                CPUNumber = CPUNumber + 1
            Next

            Dim val As SNMP_Data_Value
            Dim cd As New ArrayList


            ' Storage table columns, requested in a fixed order. The loop below relies on that
            ' order: index 0 becomes the monitor OID, index 1 is compared against a storage type,
            ' and index 2 becomes the description.
            val = New SNMP_Data_Value("1.3.6.1.2.1.25.2.3.1.1", SNMP_DataType.String, Nothing)
            cd.Add(val)

            val = New SNMP_Data_Value("1.3.6.1.2.1.25.2.3.1.2", SNMP_DataType.String, Nothing)
            cd.Add(val)

            val = New SNMP_Data_Value("1.3.6.1.2.1.25.2.3.1.3", SNMP_DataType.String, Nothing)
            cd.Add(val)

            val = New SNMP_Data_Value("1.3.6.1.2.1.25.2.3.1.4", SNMP_DataType.String, Nothing)
            cd.Add(val)

            val = New SNMP_Data_Value("1.3.6.1.2.1.25.2.3.1.5", SNMP_DataType.String, Nothing)
            cd.Add(val)

            val = New SNMP_Data_Value("1.3.6.1.2.1.25.2.3.1.6", SNMP_DataType.String, Nothing)
            cd.Add(val)

            Dim vbcoll As ArrayList = SNMPGetNextArray(IPAddress, Community, Version, cd)


            If Not IsNothing(vbcoll) Then


                For Each vbs As Vb() In vbcoll
                    Dim sic As New SNMPMonitorConfiguration
                    sic.MonAgentType = MonitorAgentType.Device
                    sic.MonType = MonitorType._PercentMulti
                    sic.OID = vbs(0).Value.ToString
                    sic.Description = vbs(2).Value.ToString

                    ' Only rows whose type column equals this storage-type OID are switched on.
                    ' Every other row is still added, but Active keeps the default
                    ' SNMPMonitorConfiguration gives it.
                    If vbs(1).Value.ToString = "1.3.6.1.2.1.25.2.1.4" Then
                        sic.Active = True
                    End If

                    Mons.Add(sic)
                Next

                Return Mons
            Else
                Return Nothing


            End If

        Catch ex As Exception
            Return Nothing

        End Try

    End Function

#Region "Netapp Monitors"
    ''' <summary>
    ''' Builds one fixed CPU monitor and then one percent monitor per row of the volume table.
    ''' Unlike DiscoverHostResouces, it reports failures through the ReturnError event before
    ''' returning Nothing.
    ''' </summary>
    Public Function DiscoverHostResoucesNetApp(IPAddress As String, Community As String, Version As Integer) As ArrayList

        Dim Mons As ArrayList
        Dim CPUMon As SNMPMonitorConfiguration
        Dim val As SNMP_Data_Value
        Dim cd As ArrayList
        Dim vbcoll As ArrayList
        Try


            Mons = New ArrayList

            ' CPU
            CPUMon = New SNMPMonitorConfiguration
            CPUMon.MonAgentType = MonitorAgentType.Device
            CPUMon.MonType = MonitorType._SinglePerfCounter
            ' A scalar instance (trailing .0), so no walk is needed. It is added before the volume
            ' query, but it is dropped if that query returns Nothing.
            CPUMon.OID = "1.3.6.1.4.1.789.1.2.1.3.0"
            CPUMon.Description = "CPU"
            CPUMon.Active = True
            Mons.Add(CPUMon)

            'Volumes
            cd = New ArrayList


            val = New SNMP_Data_Value("1.3.6.1.4.1.789.1.5.4.1.1", SNMP_DataType.String, Nothing) 'volName Octets
            cd.Add(val)

            val = New SNMP_Data_Value("1.3.6.1.4.1.789.1.5.4.1.2", SNMP_DataType.String, Nothing) 'volID Integer32
            cd.Add(val)


            val = New SNMP_Data_Value("1.3.6.1.4.1.789.1.5.4.1.23", SNMP_DataType.String, Nothing) 'Capacity Percent
            cd.Add(val)

            val = New SNMP_Data_Value("1.3.6.1.4.1.789.1.5.4.1.20", SNMP_DataType.String, Nothing) 'Capacity Total
            cd.Add(val)

            val = New SNMP_Data_Value("1.3.6.1.4.1.789.1.5.4.1.29", SNMP_DataType.String, Nothing) 'Capacity Used
            cd.Add(val)

            val = New SNMP_Data_Value("1.3.6.1.4.1.789.1.5.4.1.30", SNMP_DataType.String, Nothing) 'Capacity Available
            cd.Add(val)

            val = New SNMP_Data_Value("1.3.6.1.4.1.789.1.5.4.1.31", SNMP_DataType.String, Nothing)
            cd.Add(val)

            vbcoll = SNMPGetNextArray(IPAddress, Community, Version, cd)


            If Not IsNothing(vbcoll) Then


                ' Every volume row is added as active. The monitor OID takes the first column's
                ' value and the description takes the second, following the order of cd above.
                For Each vbs As Vb() In vbcoll
                    Dim sic As New SNMPMonitorConfiguration
                    sic.MonAgentType = MonitorAgentType.Device
                    sic.MonType = MonitorType._PercentMulti
                    sic.OID = vbs(0).Value.ToString
                    sic.Description = vbs(1).Value.ToString
                    sic.Active = True

                    Mons.Add(sic)
                Next

                Return Mons
            Else
                Return Nothing


            End If
        Catch ex As Exception
            RaiseEvent ReturnError("DiscoverHostResoucesNetApp", ex.Message.ToString())
            Return Nothing

        Finally
            ' Clearing the locals in Finally does not affect the caller: the reference to Mons was
            ' already captured by Return before Finally runs.
            Mons = Nothing
            CPUMon = Nothing
            val = Nothing
            cd = Nothing
            vbcoll = Nothing
        End Try

    End Function
#End Region

#Region "Monitors SNMP_Windows_DHCP"
    ''' <summary>
    ''' Unlike the other discovery functions, this one always returns the list, even when the query
    ''' fails or an exception is caught. Callers therefore get an empty list rather than Nothing on
    ''' failure. The error is reported under the label "DiscoverHostResoucesWindowsDHCP".
    ''' </summary>
    Public Function DiscoverHostResoucesSNMPWindowsDHCP(IPAddress As String, Community As String, Version As Integer) As ArrayList

        Dim Mons As New ArrayList
        Dim sic As SNMPMonitorConfiguration
        Dim val As SNMP_Data_Value
        Dim cd As ArrayList
        Dim vbcoll As ArrayList
        Try

            cd = New ArrayList

            'Monitor Disabled scopes in DHCP 
            val = New SNMP_Data_Value("1.3.6.1.4.1.311.1.3.2.1.1.1", SNMP_DataType.Octets, Nothing) ' Address column value
            cd.Add(val)

            val = New SNMP_Data_Value("1.3.6.1.4.1.311.1.3.2.1.1.2", SNMP_DataType.String, Nothing) ' Address state
            cd.Add(val)

            val = New SNMP_Data_Value("1.3.6.1.4.1.311.1.3.2.1.1.3", SNMP_DataType.String, Nothing) ' description
            cd.Add(val)

            vbcoll = SNMPGetNextArray(IPAddress, Community, Version, cd)

            If Not IsNothing(vbcoll) Then

                For Each vbs As Vb() In vbcoll
                    sic = New SNMPMonitorConfiguration
                    sic.MonAgentType = MonitorAgentType.Device
                    sic.MonType = MonitorType.SNMPWindowsDHCP5
                    sic.OID = vbs(0).Value.ToString
                    sic.Description = "DHCP Scope - " & vbs(0).Value.ToString
                    sic.Active = True

                    Mons.Add(sic)
                Next

                Return Mons
            Else
                Return Mons

            End If
        Catch ex As Exception
            RaiseEvent ReturnError("DiscoverHostResoucesWindowsDHCP", ex.Message.ToString())
            Return Mons

        Finally
            ' Mons was declared with New, so the early Return statements hand back a real list.
            ' Setting the local to Nothing here does not clear what was returned.
            Mons = Nothing
            sic = Nothing
            val = Nothing
            cd = Nothing
            vbcoll = Nothing
        End Try

    End Function
#End Region

#Region "getHostRessourcesTotalMem"
    ''' <summary>
    ''' Requests fan and power-supply columns and creates one active percent monitor per returned
    ''' row. The monitor OID is not a column value: it is the row index cut from the first varbind's
    ''' instance OID.
    ''' </summary>
    Public Function DiscoverHostResoucesEquallogic(IPAddress As String, Community As String, Version As Integer) As ArrayList

        Dim Mons As ArrayList
        Dim sic As SNMPMonitorConfiguration
        Dim val As SNMP_Data_Value
        Dim cd As ArrayList
        Dim vbcoll As ArrayList
        Try

            Mons = New ArrayList

            cd = New ArrayList

            'Monitor Faild fans in Equallogic
            val = New SNMP_Data_Value("1.3.6.1.4.1.12740.5.1.7.1.1.4", SNMP_DataType.String, Nothing)
            cd.Add(val)

            val = New SNMP_Data_Value("1.3.6.1.4.1.12740.5.1.7.1.1.8", SNMP_DataType.String, Nothing)
            cd.Add(val)

            'Monitor failed Power supplies in Equallogic
            val = New SNMP_Data_Value("1.3.6.1.4.1.12740.5.1.7.7.1.13", SNMP_DataType.String, Nothing)
            cd.Add(val)


            vbcoll = SNMPGetNextArray(IPAddress, Community, Version, cd)


            If Not IsNothing(vbcoll) Then


                For Each vbs As Vb() In vbcoll
                    sic = New SNMPMonitorConfiguration
                    sic.MonAgentType = MonitorAgentType.Device
                    sic.MonType = MonitorType._PercentMulti
                    ' Uses vbs(0).Oid, the full instance OID, not its value. For example,
                    ' "1.3.6.1.4.1.12740.5.1.7.1.1.4.1.2" becomes "1.2".
                    sic.OID = getStorageID_EQUALLOGIC(vbs(0).Oid.ToString())
                    sic.Description = vbs(0).Value.ToString
                    sic.Active = True

                    Mons.Add(sic)
                Next

                Return Mons
            Else
                Return Nothing


            End If
        Catch ex As Exception
            RaiseEvent ReturnError("DiscoverHostResoucesEqualogic", ex.Message.ToString())
            Return Nothing

        Finally
            Mons = Nothing
            sic = Nothing
            val = Nothing
            cd = Nothing
            vbcoll = Nothing
        End Try

    End Function


    ''' <summary>
    ''' Removes every occurrence of the fan column prefix and then drops the first remaining
    ''' character, which is the separating dot. If the OID equals the prefix exactly, the length
    ''' becomes -1 and Right throws, so the catch returns an empty string.
    ''' </summary>
    Private Function getStorageID_EQUALLOGIC(Oid As String) As String
        Try
            Dim eDiskID As String = ""


            eDiskID = Replace(Oid, "1.3.6.1.4.1.12740.5.1.7.1.1.4", "")
            eDiskID = Right(eDiskID, eDiskID.Length - 1)

            Return eDiskID

        Catch ex As Exception
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Same index extraction as getStorageID_EQUALLOGIC, but for the QNAP column prefix.
    ''' "1.3.6.1.4.1.24681.1.2.17.1.2.3" yields "3".
    ''' </summary>
    Private Function getStorageID_QNAP(Oid As String) As String
        Try
            Dim eDiskID As String = ""


            eDiskID = Replace(Oid, "1.3.6.1.4.1.24681.1.2.17.1.2", "")
            eDiskID = Right(eDiskID, eDiskID.Length - 1)

            Return eDiskID

        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Three columns are requested per row. Only the first is read: its instance OID becomes the
    ''' monitor OID via getStorageID_QNAP, and its value becomes the description.
    ''' </summary>
    Public Function DiscoverHostResoucesQNAP(IPAddress As String, Community As String, Version As Integer) As ArrayList

        Dim Mons As ArrayList
        Dim sic As SNMPMonitorConfiguration
        Dim val As SNMP_Data_Value
        Dim cd As ArrayList
        Dim vbcoll As ArrayList
        Try

            Mons = New ArrayList

            cd = New ArrayList

            val = New SNMP_Data_Value("1.3.6.1.4.1.24681.1.2.17.1.2", SNMP_DataType.String, Nothing)
            cd.Add(val)

            val = New SNMP_Data_Value("1.3.6.1.4.1.24681.1.2.17.1.4", SNMP_DataType.String, Nothing)
            cd.Add(val)

            val = New SNMP_Data_Value("1.3.6.1.4.1.24681.1.2.17.1.5", SNMP_DataType.String, Nothing)
            cd.Add(val)


            vbcoll = SNMPGetNextArray(IPAddress, Community, Version, cd)


            If Not IsNothing(vbcoll) Then


                For Each vbs As Vb() In vbcoll
                    sic = New SNMPMonitorConfiguration
                    sic.MonAgentType = MonitorAgentType.Device
                    sic.MonType = MonitorType._PercentMulti
                    sic.OID = getStorageID_QNAP(vbs(0).Oid.ToString())
                    sic.Description = vbs(0).Value.ToString
                    sic.Active = True

                    Mons.Add(sic)
                Next

                Return Mons
            Else
                Return Nothing


            End If
        Catch ex As Exception
            RaiseEvent ReturnError("DiscoverHostResoucesQNAP", ex.Message.ToString())
            Return Nothing

        Finally
            Mons = Nothing
            sic = Nothing
            val = Nothing
            cd = Nothing
            vbcoll = Nothing
        End Try

    End Function


    Public Function getHostRessourcesTotalMem(ipAddress As String, Community As String, Version As Integer) As Long


        Try
            ' The community string is passed for both of the two string parameters after the
            ' address.
            Return getSNMPWindowsMemTotal(ipAddress, Community, Community, Version)

        Catch ex As Exception
        End Try

    End Function
#End Region

    ''' <summary>
    ''' Walks the per-process memory column of the Host Resources running-software performance
    ''' table. Returns Nothing on any exception.
    ''' </summary>
    Public Function getHostRessourcesMemForProc(ipaddress As String, Community As String, version As Integer) As SNMPWalkCollection

        Try

            Dim mem As New SNMPWalkCollection


            mem = WalkSubTree(ipaddress, Community, version, "1.3.6.1.2.1.25.5.1.1.2")

            Return mem

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Walks the process-name column with explicit arguments 5000 and 161, the standard SNMP agent
    ''' port. It returns an empty list when the walk yields Nothing, and Nothing if an exception is
    ''' thrown.
    ''' </summary>
    Public Function getHostRessourcesProcesses(ipaddress As String, Community As String, version As Integer) As List(Of ProcessInfo)

        Dim Processes As New List(Of ProcessInfo)
        Dim processescol As List(Of SNMP_Walk_Data)

        Try
            processescol = WalkSubTree2(ipaddress, Community, version, "1.3.6.1.2.1.25.4.2.1.2", 5000, 161)

            If Not IsNothing(processescol) Then
                For Each Process As SNMP_Walk_Data In processescol
                    Dim PInfo As New ProcessInfo
                    ' The process ID is the last OID component. For example, "…25.4.2.1.2.4312"
                    ' gives "4312", and a trailing dot gives an empty string.
                    Dim pID As String = Process.OID.Substring(Process.OID.LastIndexOf(".") + 1)
                    If Not String.IsNullOrEmpty(pID) Then
                        ' Non-numeric or empty indexes become 0. A numeric index too large for
                        ' Integer makes CInt throw, which discards the whole list.
                        If IsNumeric(pID) Then
                            PInfo.ProcessID = CInt(pID)
                        Else
                            PInfo.ProcessID = 0
                        End If
                    Else
                        PInfo.ProcessID = 0
                    End If

                    PInfo.ProcessName = Process.Value.ToString

                    Processes.Add(PInfo)
                Next
            End If

            Return Processes

        Catch ex As Exception
            Return Nothing
        Finally
            processescol = Nothing
            ' Runs after the return value is captured, so the returned list is unaffected.
            Processes = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Performs a fresh process walk on every call and returns the first entry whose name equals
    ''' ProcessName. Later duplicates are ignored, and Nothing means there was no match or the walk
    ''' failed.
    ''' </summary>
    Public Function getProcessInfo(ipaddress As String, Community As String, version As Integer, ProcessName As String) As ProcessInfo

        Dim Processes As List(Of ProcessInfo)
        Try

            Processes = getHostRessourcesProcesses(ipaddress, Community, version)

            If Not IsNothing(Processes) Then
                For Each Process As ProcessInfo In Processes
                    If Process.ProcessName = ProcessName Then
                        Return Process
                    End If
                Next
            End If
            Return Nothing

        Catch ex As Exception
            Return Nothing
        Finally
            Processes = Nothing
        End Try

    End Function

    Public Function ConfigDeviceForIPSLA_Monitoring(ipaddress As String, readcommunity As String, Writecommunity As String, version As Integer) As Boolean

        Try

        Catch ex As Exception
        End Try

    End Function


    ''' <summary>
    ''' Fills a HWInventoryClass from three scalar reads, but only when the device is marked
    ''' Reachable. Otherwise every field stays an empty string, and ProductVersion is always empty.
    ''' An exception, for example from a missing credential object, returns Nothing.
    ''' </summary>
    Public Function HWInventoryNetscaler(device As DeviceSettings) As HWInventoryClass

        Dim HWInv As New HWInventoryClass
        Dim DeviceModel, DeviceSN, DeviceVendor, SoftwareVersion As String
        DeviceModel = ""
        DeviceSN = ""
        DeviceVendor = ""
        SoftwareVersion = ""
        Try

            If device.Status = DeviceStatus.Reachable Then

                Dim SnmpHWD As New SNMP_Data


                ' Each read passes an empty string and version 2. A Nothing result or a false
                ' Status leaves the field as an empty string.
                SnmpHWD = getSNMP_Data(device.IPAddress, device.CredentialSNMP.CommunityRead, "", "1.3.6.1.4.1.5951.4.1.1.11.0", 2)
                If Not IsNothing(SnmpHWD) Then
                    If SnmpHWD.Status Then
                        DeviceModel = CStr(SnmpHWD.Value)
                    Else
                        DeviceModel = ""
                    End If
                Else
                    DeviceModel = ""
                End If

                SnmpHWD = getSNMP_Data(device.IPAddress, device.CredentialSNMP.CommunityRead, "", "1.3.6.1.4.1.5951.4.1.1.14.0", 2)
                If Not IsNothing(SnmpHWD) Then
                    If SnmpHWD.Status Then
                        DeviceSN = CStr(SnmpHWD.Value)
                    Else
                        DeviceSN = ""
                    End If
                Else
                    DeviceSN = ""
                End If

                SnmpHWD = getSNMP_Data(device.IPAddress, device.CredentialSNMP.CommunityRead, "", "1.3.6.1.4.1.5951.4.1.1.1.0", 2)
                If Not IsNothing(SnmpHWD) Then
                    If SnmpHWD.Status Then
                        SoftwareVersion = CStr(SnmpHWD.Value)
                    Else
                        SoftwareVersion = ""
                    End If
                Else
                    SoftwareVersion = ""
                End If

                ' The vendor comes from the device's stored sysObjectID, not from an SNMP query.
                DeviceVendor = SNMP_Enterprise_oids.getEnterpriseOIDName(device.SNMP_SysObjectID)
            End If

            HWInv.DeviceModel = DeviceModel
            HWInv.DeviceVendor = DeviceVendor
            HWInv.SerialNumber = DeviceSN
            HWInv.SoftwareVersion = SoftwareVersion
            HWInv.ProductVersion = ""
            Return HWInv

        Catch ex As Exception
            Return Nothing
        End Try

    End Function


End Class
