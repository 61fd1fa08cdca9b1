' Reads numeric and status values from network devices over SNMP, each method asking for one fixed
' OID or one OID plus a caller-given row index. The plain getters return a Long, report exceptions
' through the ReturnError event, and otherwise fall through to the Long default 0. The
' hardware-health getters take a DeviceCredential and an index and never raise events; they always
' return an SNMP_Data whose Status and StatusText carry success or the failure reason. Two further
' methods aggregate: one averages a walked collection of per-processor values, the other sends its
' own GET through the Snmp_pp library using the shared _GlobalTimeout and _GlobalRetries fields.
Imports System.Net
Imports System.Threading

Partial Public Class SNMP_Info

#Region "Events"

#End Region

    ''' <summary>
    ''' Returns the timeticks reading at the fixed OID as a Long. If the reply is not numeric,
    ''' control reaches End Function and the result is the Long default 0. If an exception is
    ''' thrown, ReturnError is raised and the result is also 0, so callers cannot tell a real 0 from
    ''' a failure by the value alone.
    ''' </summary>
    Function getSNMPCiscoStartupLastChanged(ByVal IPAddress As String, ByVal readcommunity As String, ByVal version As Integer) As Long
        'http://www.webnms.com/snmp/help/snmpapi/snmpv2/sysmgt/cfgmgt.html

        Try
            Dim strRet As String
            ' 1.3.6.1.4.1.9.9.43.1.1.3.0
            strRet = CStr(SNMPGetTimeticks(IPAddress, readcommunity, version, "1.3.6.1.4.1.9.9.43.1.1.3.0", 5000))
            ' IsNumeric guards CLng, so a textual or empty reply never throws a conversion error
            ' here; it just falls through to the default 0.
            If IsNumeric(strRet) Then
                Return CLng(strRet)
            End If
        Catch ex As Exception
            ' The event carries the IP address so that listeners can tell which device failed when
            ' several are polled.
            RaiseEvent ReturnError("Error in getSNMPCiscoStartupLastChanged - Generel " & IPAddress, ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Same pattern as the timeticks getter, but it uses SNMPGet with a 5000 timeout and the fixed
    ''' scalar OID ending in .0. The result is the parsed Long, or 0 on a non-numeric reply or an
    ''' exception.
    ''' </summary>
    Function getSNMPHpCPU(ByVal IPAddress As String, ByVal readcommunity As String, ByVal version As Integer) As Long

        Try
            Dim strRet As String
            ' The reply is treated as text, and only its numeric form is used.
            strRet = SNMPGet(IPAddress, readcommunity, version, "1.3.6.1.4.1.11.2.14.11.5.1.9.6.1.0", 5000)
            ' A reply such as "17" becomes 17. A reply that IsNumeric rejects skips the Return,
            ' and the function yields 0.
            If IsNumeric(strRet) Then
                Return CLng(strRet)
            End If
        Catch ex As Exception
            RaiseEvent ReturnError("Error in getSNMPHpCPU - Generel " & IPAddress, ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' One of three sibling getters that each send their own separate SNMPGet for one column of the
    ''' same table row, whose index is fixed at 1. They are independent requests, so the three
    ''' values are read at slightly different moments.
    ''' </summary>
    Function getSNMPHpMemTotal(ByVal IPAddress As String, ByVal readcommunity As String, ByVal version As Integer) As Long

        Try
            Dim strRet As String
            ' The trailing .1 selects row 1 only, so any other rows of this table are never read
            ' by this method.
            strRet = SNMPGet(IPAddress, readcommunity, version, "1.3.6.1.4.1.11.2.14.11.5.1.1.2.1.1.1.5.1", 5000)
            If IsNumeric(strRet) Then
                Return CLng(strRet)
            End If
        Catch ex As Exception
            RaiseEvent ReturnError("Error in getSNMPHpMemTotal - Generel " & IPAddress, ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Identical in flow to the total getter; only the column number in the OID differs (6 instead
    ''' of 5).
    ''' </summary>
    Function getSNMPHpMemFree(ByVal IPAddress As String, ByVal readcommunity As String, ByVal version As Integer) As Long

        Try
            Dim strRet As String
            strRet = SNMPGet(IPAddress, readcommunity, version, "1.3.6.1.4.1.11.2.14.11.5.1.1.2.1.1.1.6.1", 5000)
            If IsNumeric(strRet) Then
                Return CLng(strRet)
            End If
        Catch ex As Exception
            RaiseEvent ReturnError("Error in getSNMPHpMemFree - Generel " & IPAddress, ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Identical in flow to the total and free getters, reading column 7 of the same row. A failed
    ''' read returns 0 just like a real zero value.
    ''' </summary>
    Function getSNMPHpMemUsed(ByVal IPAddress As String, ByVal readcommunity As String, ByVal version As Integer) As Long

        Try
            Dim strRet As String
            strRet = SNMPGet(IPAddress, readcommunity, version, "1.3.6.1.4.1.11.2.14.11.5.1.1.2.1.1.1.7.1", 5000)
            If IsNumeric(strRet) Then
                Return CLng(strRet)
            End If
        Catch ex As Exception
            RaiseEvent ReturnError("Error in getSNMPHpMemUsed - Generel " & IPAddress, ex.Message)
        End Try

    End Function

#Region "SNMP Hardware Health"

    ''' <summary>
    ''' Builds the OID from a fixed base plus the caller's index text and fetches one value with
    ''' SNMPGetData, using the credential's read community, protocol version and timeout. Unlike
    ''' most siblings, the base here ends at "...1100.30.1.5.", so the index text supplies
    ''' everything after it; an index "1.2" requests "...1100.30.1.5.1.2". On every path an
    ''' SNMP_Data is returned rather than an exception.
    ''' </summary>
    Function getSNMPHWH_Dell_iDrac_CPU(IPAddress As String, ByVal Cred As FGGeneral.DeviceCredential, MemIndex As String) As FGGeneral.SNMP_Data
        Dim SnmpWalkRet As FGGeneral.SNMP_Walk_Data
        Try
            ' A zero timeout is replaced by 10000 before the request, so the call below never
            ' receives 0.
            If Cred.Timeout = 0 Then Cred.Timeout = 10000
            ' The index is concatenated without validation. An empty index leaves the trailing dot
            ' in place, and whatever SNMPGetData does with that OID decides the outcome.
            SnmpWalkRet = Me.SNMPGetData(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.674.10892.5.4.1100.30.1.5." & MemIndex, Cred.Timeout)
            ' A Nothing result is the only failure signal checked here; a non-Nothing result
            ' counts as success whatever its value.
            If Not IsNothing(SnmpWalkRet) Then
                Dim retData As New FGGeneral.SNMP_Data
                ' On success, Status True and StatusText "TRUE" are set together, and DataType,
                ' Value and OID are copied from the walk result. Callers may test either flag.
                retData.Status = True
                retData.DataType = SnmpWalkRet.DataType
                retData.Value = SnmpWalkRet.Value
                retData.OID = SnmpWalkRet.OID
                retData.StatusText = "TRUE"
                Return retData
            Else
                ' The failure object carries only Status and StatusText; DataType, Value and OID
                ' are left at their defaults.
                Dim retData As New FGGeneral.SNMP_Data
                retData.Status = False
                retData.StatusText = "Failed to get Dell iDrac CPU Health"
                Return retData
            End If
        Catch ex As Exception
            ' Any exception, including one from SNMPGetData, becomes a failed SNMP_Data whose
            ' StatusText is the exception message, so nothing propagates to the caller.
            Return New FGGeneral.SNMP_Data With {.Status = False, .StatusText = ex.Message}
        Finally
            ' Runs after the Return value has already been built, so clearing the local does not
            ' affect what the caller receives.
            SnmpWalkRet = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same flow as the CPU lookup. Here the base already ends in "...50.1.5.1.", so the index is
    ''' only the last component: index "3" reads "...1100.50.1.5.1.3".
    ''' </summary>
    Function getSNMPHWH_Dell_iDrac_Mem(IPAddress As String, ByVal Cred As FGGeneral.DeviceCredential, MemIndex As String) As FGGeneral.SNMP_Data
        Dim SnmpWalkRet As FGGeneral.SNMP_Walk_Data
        Try
            If Cred.Timeout = 0 Then Cred.Timeout = 10000
            ' The fixed "1." before the index means only entries under that sub-identifier can be
            ' reached through this method.
            SnmpWalkRet = Me.SNMPGetData(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.674.10892.5.4.1100.50.1.5.1." & MemIndex, Cred.Timeout)
            If Not IsNothing(SnmpWalkRet) Then
                Dim retData As New FGGeneral.SNMP_Data
                retData.Status = True
                retData.DataType = SnmpWalkRet.DataType
                retData.Value = SnmpWalkRet.Value
                retData.OID = SnmpWalkRet.OID
                retData.StatusText = "TRUE"
                Return retData
            Else
                Dim retData As New FGGeneral.SNMP_Data
                retData.Status = False
                retData.StatusText = "Failed to get Dell iDrac Memory Health"
                Return retData
            End If
        Catch ex As Exception
            Return New FGGeneral.SNMP_Data With {.Status = False, .StatusText = ex.Message}
        Finally
            SnmpWalkRet = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same flow. Like the CPU lookup, the base ends at "...4.1.24.", so the index text supplies
    ''' all further sub-identifiers.
    ''' </summary>
    Function getSNMPHWH_Dell_iDrac_Disk(IPAddress As String, ByVal Cred As FGGeneral.DeviceCredential, DiskIndex As String) As FGGeneral.SNMP_Data
        Dim SnmpWalkRet As FGGeneral.SNMP_Walk_Data
        Try
            If Cred.Timeout = 0 Then Cred.Timeout = 10000
            ' This base sits under a different subtree (5.5) than the other lookups of this group
            ' (5.4), so the index format the caller passes may differ from theirs.
            SnmpWalkRet = Me.SNMPGetData(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.674.10892.5.5.1.20.130.4.1.24." & DiskIndex, Cred.Timeout)
            If Not IsNothing(SnmpWalkRet) Then
                Dim retData As New FGGeneral.SNMP_Data
                retData.Status = True
                retData.DataType = SnmpWalkRet.DataType
                retData.Value = SnmpWalkRet.Value
                retData.OID = SnmpWalkRet.OID
                retData.StatusText = "TRUE"
                Return retData
            Else
                Dim retData As New FGGeneral.SNMP_Data
                retData.Status = False
                retData.StatusText = "Failed to get Dell iDrac Disk Health"
                Return retData
            End If
        Catch ex As Exception
            Return New FGGeneral.SNMP_Data With {.Status = False, .StatusText = ex.Message}
        Finally
            SnmpWalkRet = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same flow as the memory lookup: the base ends in "...12.1.5.1.", and the parameter named
    ''' DiskIndex is simply the last OID component.
    ''' </summary>
    Function getSNMPHWH_Dell_iDrac_PSU(IPAddress As String, ByVal Cred As FGGeneral.DeviceCredential, DiskIndex As String) As FGGeneral.SNMP_Data
        Dim SnmpWalkRet As FGGeneral.SNMP_Walk_Data
        Try
            If Cred.Timeout = 0 Then Cred.Timeout = 10000
            ' Index "2" gives "...600.12.1.5.1.2".
            SnmpWalkRet = Me.SNMPGetData(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.674.10892.5.4.600.12.1.5.1." & DiskIndex, Cred.Timeout)
            If Not IsNothing(SnmpWalkRet) Then
                Dim retData As New FGGeneral.SNMP_Data
                retData.Status = True
                retData.DataType = SnmpWalkRet.DataType
                retData.Value = SnmpWalkRet.Value
                retData.OID = SnmpWalkRet.OID
                retData.StatusText = "TRUE"
                Return retData
            Else
                Dim retData As New FGGeneral.SNMP_Data
                retData.Status = False
                retData.StatusText = "Failed to get Dell iDrac PSU Health"
                Return retData
            End If
        Catch ex As Exception
            Return New FGGeneral.SNMP_Data With {.Status = False, .StatusText = ex.Message}
        Finally
            SnmpWalkRet = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same flow as the memory lookup, appending the index after "...700.20.1.5.1.".
    ''' </summary>
    Function getSNMPHWH_Dell_iDrac_Temp(IPAddress As String, ByVal Cred As FGGeneral.DeviceCredential, TempIndex As String) As FGGeneral.SNMP_Data
        Dim SnmpWalkRet As FGGeneral.SNMP_Walk_Data
        Try
            If Cred.Timeout = 0 Then Cred.Timeout = 10000
            SnmpWalkRet = Me.SNMPGetData(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.674.10892.5.4.700.20.1.5.1." & TempIndex, Cred.Timeout)
            If Not IsNothing(SnmpWalkRet) Then
                Dim retData As New FGGeneral.SNMP_Data
                retData.Status = True
                retData.DataType = SnmpWalkRet.DataType
                retData.Value = SnmpWalkRet.Value
                retData.OID = SnmpWalkRet.OID
                retData.StatusText = "TRUE"
                Return retData
            Else
                Dim retData As New FGGeneral.SNMP_Data
                retData.Status = False
                retData.StatusText = "Failed to get Dell iDrac Temp Health"
                Return retData
            End If
        Catch ex As Exception
            Return New FGGeneral.SNMP_Data With {.Status = False, .StatusText = ex.Message}
        Finally
            SnmpWalkRet = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same flow as the memory lookup, appending the parameter named DiskIndex after
    ''' "...700.12.1.5.1.". It differs from the CPU, memory, disk, PSU and temperature lookups only
    ''' in also setting DataLoss on success.
    ''' </summary>
    Function getSNMPHWH_Dell_iDrac_FAN(IPAddress As String, ByVal Cred As FGGeneral.DeviceCredential, DiskIndex As String) As FGGeneral.SNMP_Data
        Dim SnmpWalkRet As FGGeneral.SNMP_Walk_Data
        Try
            If Cred.Timeout = 0 Then Cred.Timeout = 10000
            SnmpWalkRet = Me.SNMPGetData(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.674.10892.5.4.700.12.1.5.1." & DiskIndex, Cred.Timeout)
            If Not IsNothing(SnmpWalkRet) Then
                Dim retData As New FGGeneral.SNMP_Data
                retData.Status = True
                retData.DataType = SnmpWalkRet.DataType
                retData.Value = SnmpWalkRet.Value
                retData.OID = SnmpWalkRet.OID
                ' DataLoss is set to 0 only on the success path; the failure and exception objects
                ' leave it at its default.
                retData.DataLoss = 0
                retData.StatusText = "TRUE"
                Return retData
            Else
                Dim retData As New FGGeneral.SNMP_Data
                retData.Status = False
                retData.StatusText = "Failed to get Dell iDrac FAN Health"
                Return retData
            End If
        Catch ex As Exception
            Return New FGGeneral.SNMP_Data With {.Status = False, .StatusText = ex.Message}
        Finally
            SnmpWalkRet = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same flow as the fan lookup, including DataLoss = 0 on success, with the base
    ''' "...600.20.1.5.1." and the parameter named DiskIndex as the last component.
    ''' </summary>
    Function getSNMPHWH_Dell_iDrac_Voltage(IPAddress As String, ByVal Cred As FGGeneral.DeviceCredential, DiskIndex As String) As FGGeneral.SNMP_Data
        Dim SnmpWalkRet As FGGeneral.SNMP_Walk_Data
        Try
            If Cred.Timeout = 0 Then Cred.Timeout = 10000
            SnmpWalkRet = Me.SNMPGetData(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.674.10892.5.4.600.20.1.5.1." & DiskIndex, Cred.Timeout)
            If Not IsNothing(SnmpWalkRet) Then
                Dim retData As New FGGeneral.SNMP_Data
                retData.Status = True
                retData.DataType = SnmpWalkRet.DataType
                retData.Value = SnmpWalkRet.Value
                retData.OID = SnmpWalkRet.OID
                retData.DataLoss = 0
                retData.StatusText = "TRUE"
                Return retData
            Else
                Dim retData As New FGGeneral.SNMP_Data
                retData.Status = False
                retData.StatusText = "Failed to get Dell iDrac Voltage Health"
                Return retData
            End If
        Catch ex As Exception
            Return New FGGeneral.SNMP_Data With {.Status = False, .StatusText = ex.Message}
        Finally
            SnmpWalkRet = Nothing
        End Try
    End Function

#Region "IBM Hardware"

    ''' <summary>
    ''' Same request-and-wrap flow as the lookups above, against a different base OID. The index
    ''' follows "...21.1.8." directly. This is the only method in this region that does not set
    ''' DataLoss on success.
    ''' </summary>
    Function getSNMPHWH_IBM_IMM_Mem(IPAddress As String, ByVal Cred As FGGeneral.DeviceCredential, MemIndex As String) As FGGeneral.SNMP_Data
        Dim SnmpWalkRet As FGGeneral.SNMP_Walk_Data
        Try
            If Cred.Timeout = 0 Then Cred.Timeout = 10000
            SnmpWalkRet = Me.SNMPGetData(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.2.3.51.3.1.5.21.1.8." & MemIndex, Cred.Timeout)
            If Not IsNothing(SnmpWalkRet) Then
                Dim retData As New FGGeneral.SNMP_Data
                retData.Status = True
                retData.DataType = SnmpWalkRet.DataType
                retData.Value = SnmpWalkRet.Value
                retData.OID = SnmpWalkRet.OID
                retData.StatusText = "TRUE"
                Return retData
            Else
                Dim retData As New FGGeneral.SNMP_Data
                retData.Status = False
                retData.StatusText = "Failed to get IBM IMM Memory Health"
                Return retData
            End If
        Catch ex As Exception
            Return New FGGeneral.SNMP_Data With {.Status = False, .StatusText = ex.Message}
        Finally
            SnmpWalkRet = Nothing
        End Try
    End Function

    ''' <summary>
    ''' The parameter named VoltageIndex is just the row index appended to "...12.2.1.3."; the same
    ''' parameter name recurs in the PSU, fan, temperature and voltage methods below for their own
    ''' tables.
    ''' </summary>
    Function getSNMPHWH_IBM_IMM_Disk(IPAddress As String, ByVal Cred As FGGeneral.DeviceCredential, VoltageIndex As String) As FGGeneral.SNMP_Data
        Dim SnmpWalkRet As FGGeneral.SNMP_Walk_Data
        Try
            If Cred.Timeout = 0 Then Cred.Timeout = 10000
            ' Index "4" requests "1.3.6.1.4.1.2.3.51.3.1.12.2.1.3.4".
            SnmpWalkRet = Me.SNMPGetData(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.2.3.51.3.1.12.2.1.3." & VoltageIndex, Cred.Timeout)
            If Not IsNothing(SnmpWalkRet) Then
                Dim retData As New FGGeneral.SNMP_Data
                retData.Status = True
                retData.DataType = SnmpWalkRet.DataType
                retData.Value = SnmpWalkRet.Value
                retData.OID = SnmpWalkRet.OID
                retData.DataLoss = 0
                retData.StatusText = "TRUE"
                Return retData
            Else
                Dim retData As New FGGeneral.SNMP_Data
                retData.Status = False
                retData.StatusText = "Failed to get IBM IMM Disk Health"
                Return retData
            End If
        Catch ex As Exception
            Return New FGGeneral.SNMP_Data With {.Status = False, .StatusText = ex.Message}
        Finally
            SnmpWalkRet = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same flow, reading column 6 of the table under "...11.2.1.". On success DataLoss is set to 0
    ''' as well.
    ''' </summary>
    Function getSNMPHWH_IBM_IMM_PSU(IPAddress As String, ByVal Cred As FGGeneral.DeviceCredential, VoltageIndex As String) As FGGeneral.SNMP_Data
        Dim SnmpWalkRet As FGGeneral.SNMP_Walk_Data
        Try
            If Cred.Timeout = 0 Then Cred.Timeout = 10000
            SnmpWalkRet = Me.SNMPGetData(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.2.3.51.3.1.11.2.1.6." & VoltageIndex, Cred.Timeout)
            If Not IsNothing(SnmpWalkRet) Then
                Dim retData As New FGGeneral.SNMP_Data
                retData.Status = True
                retData.DataType = SnmpWalkRet.DataType
                retData.Value = SnmpWalkRet.Value
                retData.OID = SnmpWalkRet.OID
                retData.DataLoss = 0
                retData.StatusText = "TRUE"
                Return retData
            Else
                Dim retData As New FGGeneral.SNMP_Data
                retData.Status = False
                retData.StatusText = "Failed to get IBM IMM PSU Health"
                Return retData
            End If
        Catch ex As Exception
            Return New FGGeneral.SNMP_Data With {.Status = False, .StatusText = ex.Message}
        Finally
            SnmpWalkRet = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same flow, reading column 10 of the table under "...3.2.1." for the given row.
    ''' </summary>
    Function getSNMPHWH_IBM_IMM_Fan(IPAddress As String, ByVal Cred As FGGeneral.DeviceCredential, VoltageIndex As String) As FGGeneral.SNMP_Data
        Dim SnmpWalkRet As FGGeneral.SNMP_Walk_Data
        Try
            If Cred.Timeout = 0 Then Cred.Timeout = 10000
            SnmpWalkRet = Me.SNMPGetData(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.2.3.51.3.1.3.2.1.10." & VoltageIndex, Cred.Timeout)
            If Not IsNothing(SnmpWalkRet) Then
                Dim retData As New FGGeneral.SNMP_Data
                retData.Status = True
                retData.DataType = SnmpWalkRet.DataType
                retData.Value = SnmpWalkRet.Value
                retData.OID = SnmpWalkRet.OID
                retData.DataLoss = 0
                retData.StatusText = "TRUE"
                Return retData
            Else
                Dim retData As New FGGeneral.SNMP_Data
                retData.Status = False
                retData.StatusText = "Failed to get IBM IMM Fan Health"
                Return retData
            End If
        Catch ex As Exception
            Return New FGGeneral.SNMP_Data With {.Status = False, .StatusText = ex.Message}
        Finally
            SnmpWalkRet = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same flow, reading column 11 of the table under "...1.2.1.". The failure text differs from
    ''' the Dell temperature lookup, so callers can tell the two apart.
    ''' </summary>
    Function getSNMPHWH_IBM_IMM_Temp(IPAddress As String, ByVal Cred As FGGeneral.DeviceCredential, VoltageIndex As String) As FGGeneral.SNMP_Data
        Dim SnmpWalkRet As FGGeneral.SNMP_Walk_Data
        Try
            If Cred.Timeout = 0 Then Cred.Timeout = 10000
            SnmpWalkRet = Me.SNMPGetData(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.2.3.51.3.1.1.2.1.11." & VoltageIndex, Cred.Timeout)
            If Not IsNothing(SnmpWalkRet) Then
                Dim retData As New FGGeneral.SNMP_Data
                retData.Status = True
                retData.DataType = SnmpWalkRet.DataType
                retData.Value = SnmpWalkRet.Value
                retData.OID = SnmpWalkRet.OID
                retData.DataLoss = 0
                retData.StatusText = "TRUE"
                Return retData
            Else
                Dim retData As New FGGeneral.SNMP_Data
                retData.Status = False
                retData.StatusText = "Failed to get IBM IMM Temperature Health"
                Return retData
            End If
        Catch ex As Exception
            Return New FGGeneral.SNMP_Data With {.Status = False, .StatusText = ex.Message}
        Finally
            SnmpWalkRet = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same flow, reading column 11 of the table under "...2.2.1.". Only the table number (2
    ''' instead of 1) separates it from the temperature lookup.
    ''' </summary>
    Function getSNMPHWH_IBM_IMM_Voltage(IPAddress As String, ByVal Cred As FGGeneral.DeviceCredential, VoltageIndex As String) As FGGeneral.SNMP_Data
        Dim SnmpWalkRet As FGGeneral.SNMP_Walk_Data
        Try
            If Cred.Timeout = 0 Then Cred.Timeout = 10000
            SnmpWalkRet = Me.SNMPGetData(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.2.3.51.3.1.2.2.1.11." & VoltageIndex, Cred.Timeout)
            If Not IsNothing(SnmpWalkRet) Then
                Dim retData As New FGGeneral.SNMP_Data
                retData.Status = True
                retData.DataType = SnmpWalkRet.DataType
                retData.Value = SnmpWalkRet.Value
                retData.OID = SnmpWalkRet.OID
                retData.DataLoss = 0
                retData.StatusText = "TRUE"
                Return retData
            Else
                Dim retData As New FGGeneral.SNMP_Data
                retData.Status = False
                retData.StatusText = "Failed to get IBM IMM Voltage Health"
                Return retData
            End If
        Catch ex As Exception
            Return New FGGeneral.SNMP_Data With {.Status = False, .StatusText = ex.Message}
        Finally
            SnmpWalkRet = Nothing
        End Try
    End Function

#End Region

#End Region

    ''' <summary>
    ''' Averages the values of every entry returned by getHostRessources_CPU_OIDS into one Long.
    ''' writecommunity is accepted but not passed on. A Nothing collection or any exception yields
    ''' 0.
    ''' </summary>
    Function getSNMPWindowsCPU1Min(ByVal IPAddress As String, ByVal readcommunity As String, ByVal writecommunity As String, ByVal version As Integer) As Long
        Try
            Dim cpuTotal As Long
            Dim ReadCol As FGGeneral.SNMPWalkCollection
            ' Each entry's Value is summed, so all entries are expected to hold numeric load
            ' figures; a non-numeric Value throws during the addition and ends in the Catch.
            ReadCol = getHostRessources_CPU_OIDS(IPAddress, readcommunity, version)
            If Not IsNothing(ReadCol) Then
                For Each S As FGGeneral.SNMP_Walk_Data In ReadCol
                    ' cpuTotal starts at the Long default 0, so no explicit reset is needed before
                    ' the loop.
                    cpuTotal += S.Value
                Next
                ' The / operator divides as Double, and CLng then rounds half to even: readings 40
                ' and 55 give 95 / 2 = 47.5, which becomes 48. With three readings 10, 30 and 50,
                ' the result is 90 / 3 = 30. An empty but non-Nothing collection gives 0 / 0 =
                ' NaN, CLng throws, and the Catch returns 0.
                cpuTotal = CLng(cpuTotal / ReadCol.Count)
                Return cpuTotal
            Else
                ' Nothing from the helper and a true 0% average both produce 0.
                Return 0
            End If
        Catch ex As Exception
            ' Unlike the hardware-health getters, this one reports through the event and then
            ' returns 0.
            RaiseEvent ReturnError("Error in getSNMPWindowsCPU1Min - Generel " & IPAddress, ex.Message)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Sends one SNMPv1 GET for a fixed OID through Snmp_pp, expects an octet string such as "12.5
    ''' %", and converts it to an Integer. The OID parameter is not used in building the request.
    ''' Errors are reported through ReturnError, and the function then reaches End Function,
    ''' returning the Integer default 0.
    ''' </summary>
    Function getSNMPQNAPCPUUsage(IPAddress As String, ByVal readcommunity As String, ByVal writecommunity As String, OID As String) As Integer

        Try
            ' DefaultTimeout and DefaultRetries are accessed on the type, so they are shared
            ' settings that also apply to every later target created through this library in the
            ' process.
            Org.Snmp.Snmp_pp.SnmpTarget.DefaultTimeout = _GlobalTimeout
            Org.Snmp.Snmp_pp.SnmpTarget.DefaultRetries = _GlobalRetries

            Dim snmp As Org.Snmp.Snmp_pp.Snmp = Nothing

            Try
                ' Created inside the inner Try so that its Catch can dispose it when a later step
                ' fails.
                snmp = New Org.Snmp.Snmp_pp.Snmp(False)

                Dim target_addr As Org.Snmp.Snmp_pp.UdpAddress = New Org.Snmp.Snmp_pp.UdpAddress(IPAddress)
                Dim target_ver As Org.Snmp.Snmp_pp.SnmpVersion
                ' The version is fixed at v1 regardless of any version setting elsewhere in this
                ' class.
                target_ver = Org.Snmp.Snmp_pp.SnmpVersion.Ver1
                Dim SnmpTarget As Org.Snmp.Snmp_pp.CTarget = New Org.Snmp.Snmp_pp.CTarget(target_addr, target_ver, readcommunity, writecommunity)

                ' Make a SNMP request (GET).
                Dim o As Org.Snmp.Snmp_pp.Oid = New Org.Snmp.Snmp_pp.Oid("1.3.6.1.4.1.24681.1.2.1.0")
                Dim pdu As Org.Snmp.Snmp_pp.Pdu = New Org.Snmp.Snmp_pp.Pdu(Org.Snmp.Snmp_pp.PduType.Get, o)
                ' Invoke blocks until a response arrives or the timeout and retries set above run
                ' out.
                Dim response As Org.Snmp.Snmp_pp.Pdu = snmp.Invoke(pdu, SnmpTarget)

                'https://stackoverflow.com/questions/57943184/direct-casting-from-snmpsyntax-to-string
                Dim resultVb As Org.Snmp.Snmp_pp.Vb = response.Vbs(0)
                ' Only the first variable binding is read, matching the single OID in the request.
                Dim syntax As Org.Snmp.Snmp_pp.SnmpSyntax = resultVb.Value
                ' If the agent returns something other than an octet string, for example an
                ' integer or a noSuchObject value, this cast throws, and the inner Catch handles
                ' it.
                Dim octets As Org.Snmp.Snmp_pp.OctetStr = CType(syntax, Org.Snmp.Snmp_pp.OctetStr)
                Dim usage As String = CType(octets, String)

                'Remove percent sign and replace dots with the culture's decimal separator
                usage = usage.Replace(" %", "")
                ' CInt parses with the current culture. For example, "12.5 %" becomes 12.5, which
                ' CInt rounds to 12.
                usage = usage.Replace(".", Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator)

                ' Disposed on the success path before returning; the inner Catch covers the
                ' failure path, so each path releases the session once.
                snmp.Dispose()
                snmp = Nothing

                o = Nothing
                pdu = Nothing
                response = Nothing
                resultVb = Nothing
                syntax = Nothing
                ' CInt throws on text it cannot parse, such as an empty reply; that is caught by
                ' the inner Catch and the result is 0.
                Return CInt(usage)


            Catch ex As Exception
                ' The message prefix differs from the outer Catch, so listeners can tell a request
                ' or parse failure from a failure while applying the shared settings.
                RaiseEvent ReturnError("getSNMPQNAPCPUUsage - SNMP " & IPAddress, ex.Message)
                ' snmp is still Nothing if construction itself failed, and this check avoids
                ' calling Dispose on it.
                If Not IsNothing(snmp) Then
                    snmp.Dispose()
                    snmp = Nothing
                End If

            End Try

        Catch ex As Exception
            ' Reached only by failures outside the inner Try, mainly when applying the shared
            ' timeout and retry settings; no session exists yet at that point, so there is nothing
            ' to dispose.
            RaiseEvent ReturnError("Error in getSNMPQNAPCPUUsage - Generel " & IPAddress, ex.Message)
        End Try

    End Function


End Class
