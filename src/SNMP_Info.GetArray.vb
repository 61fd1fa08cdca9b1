' Sends SNMP requests through the Org.Snmp Snmp_pp library and turns the replies into the
' FGGeneral data types. SNMPGetArray sends one Get request for a list of OIDs.
' SNMPGetArrayToWalkData passes the returned varbinds to SNMPValToWalkData, which turns each one
' into an OID, type name and string value. SNMPGetNextArray walks table columns with repeated
' GetNext requests, and DiscoverFibreChanelPorts builds port records from the rows it collects.
' CiscoSaveRunningConfig writes three values into one table row, waits, then reads a status from
' that row. The timeout and retry that SNMPGetArray writes to SnmpTarget's shared defaults stay in
' effect for later requests, including SNMPGetNextArray, which never sets them.
Imports Org.Snmp
Imports System.Net


Partial Public Class SNMP_Info

    ''' <summary>
    ''' Builds a single Get request with one varbind per entry in snmpValues, kept in list order,
    ''' and sends it to the agent at ipaddress. It returns an SNMP_Data whose Value is the reply's
    ''' Vb array. It never throws: any exception sets Status to False and puts the exception message
    ''' in StatusText.
    ''' </summary>
    Public Function SNMPGetArray(ByVal ipaddress As String, ByVal writecommunity As String, ByVal version As Integer, ByVal snmpValues As ArrayList, Optional ByVal timeout As Integer = 3000, Optional ByVal retry As Integer = 3) As FGGeneral.SNMP_Data
        Dim pcArray As FGGeneral.SNMP_Data = New FGGeneral.SNMP_Data
        ' These are shared defaults on SnmpTarget rather than settings on this request, so the
        ' values stay in force for every target created afterwards.
        Org.Snmp.Snmp_pp.SnmpTarget.DefaultTimeout = timeout
        Org.Snmp.Snmp_pp.SnmpTarget.DefaultRetries = retry
        Dim snmp As Org.Snmp.Snmp_pp.Snmp = Nothing
        Try
            snmp = New Org.Snmp.Snmp_pp.Snmp(False)

            Dim Addr As Org.Snmp.Snmp_pp.UdpAddress
            Addr = New Org.Snmp.Snmp_pp.UdpAddress(ipaddress)

            Dim strCommunity As String
            Dim variety As Org.Snmp.Snmp_pp.SnmpVersion
            strCommunity = writecommunity

            ' Only 1 and 2 are mapped to a protocol version.
            If (version = 1) Then
                variety = Snmp_pp.SnmpVersion.Ver1
            ElseIf version = 2 Then
                variety = Snmp_pp.SnmpVersion.Ver2
            End If

            ' The array holds one slot per requested value, and intCount keeps each varbind at the
            ' same position as its entry in snmpValues.
            Dim vars(snmpValues.Count - 1) As Org.Snmp.Snmp_pp.Vb
            ' The one community string fills both community arguments of the target.
            Dim targ = New Org.Snmp.Snmp_pp.CTarget(Addr, variety, strCommunity, strCommunity)
            Dim intCount As Integer = 0
            For Each snmpVal As FGGeneral.SNMP_Data_Value In snmpValues
                Dim oid = New Org.Snmp.Snmp_pp.Oid(snmpVal.OID)
                Select Case snmpVal.Datatype
                    Case FGGeneral.SNMP_DataType.SNMP_INT
                        Dim oInt As Org.Snmp.Snmp_pp.SnmpInt32 = New Org.Snmp.Snmp_pp.SnmpInt32(CInt(snmpVal.Value))
                        vars(intCount) = New Org.Snmp.Snmp_pp.Vb(oid, oInt)
                    Case FGGeneral.SNMP_DataType.SNMP_STR
                        Dim oStr As Org.Snmp.Snmp_pp.OctetStr = New Org.Snmp.Snmp_pp.OctetStr("")
                        vars(intCount) = New Org.Snmp.Snmp_pp.Vb(oid, oStr)
                    Case FGGeneral.SNMP_DataType.SNMP_TIME
                        Dim oTime As Org.Snmp.Snmp_pp.TimeTicks = New Org.Snmp.Snmp_pp.TimeTicks(CLng(snmpVal.Value))
                        vars(intCount) = New Org.Snmp.Snmp_pp.Vb(oid, oTime)
                    Case FGGeneral.SNMP_DataType.SNMP_IP
                        Dim addrInBytes As Byte() = New Byte(3) {}
                        Dim strIPsplit As String() = Split(CStr(snmpVal.Value), ".")
                        addrInBytes(0) = CByte(strIPsplit(0))
                        addrInBytes(1) = CByte(strIPsplit(1))
                        addrInBytes(2) = CByte(strIPsplit(2))
                        addrInBytes(3) = CByte(strIPsplit(3))
                        Dim ipOct As Org.Snmp.Snmp_pp.OctetStr = New Org.Snmp.Snmp_pp.OctetStr(addrInBytes)
                        vars(intCount) = New Org.Snmp.Snmp_pp.Vb(oid, ipOct)
                    Case FGGeneral.SNMP_DataType.SNMP_DATE
                End Select
                intCount += 1
            Next

            If Not IsNothing(vars) Then
                Dim parms As Org.Snmp.Snmp_pp.Pdu
                parms = New Org.Snmp.Snmp_pp.Pdu(Snmp_pp.PduType.Get, vars)
                Dim response As Org.Snmp.Snmp_pp.Pdu
                ' Invoke waits for the reply within the shared timeout and retries. A transport or
                ' timeout error arrives as an exception and is handled by the Catch below.
                response = snmp.Invoke(parms, targ)

                Dim vbArray As Org.Snmp.Snmp_pp.Vb() = Nothing
                ' If the reply has no varbinds, Value stays Nothing even though Status is True.
                If response.Count > 0 Then
                    vbArray = response.Vbs 'arrays of VBs
                End If

                pcArray.Status = True
                pcArray.StatusText = "SNMP GetArray succesfull"
                pcArray.Value = vbArray
            Else
                pcArray.Status = False
                pcArray.StatusText = "SNMP GetArray Failed"
            End If

            Return pcArray
        Catch ex As Exception
            pcArray.Status = False
            pcArray.StatusText = ex.Message
            Return pcArray
        Finally
            ' The session is disposed whether the method returns normally or through the Catch.
            If Not IsNothing(snmp) Then snmp.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Runs SNMPGetArray and, when its Status is True, converts the Vb array into walk records. A
    ''' failed Get gives an empty list. An exception gives Nothing, because the empty Catch lets the
    ''' function end without a return value.
    ''' </summary>
    Public Function SNMPGetArrayToWalkData(ByVal ipaddress As String, ByVal writecommunity As String, ByVal version As Integer, ByVal snmpValues As ArrayList, Optional ByVal timeout As Integer = 3000, Optional ByVal retry As Integer = 3) As List(Of FGGeneral.SNMP_Walk_Data)
        Dim snmpData As FGGeneral.SNMP_Data
        Dim snmpWalk As List(Of FGGeneral.SNMP_Walk_Data) = New List(Of FGGeneral.SNMP_Walk_Data)
        Try
            snmpData = SNMPGetArray(ipaddress, writecommunity, version, snmpValues, timeout, retry)
            If snmpData.Status Then
                snmpWalk = SNMPValToWalkData(CType(snmpData.Value, Org.Snmp.Snmp_pp.Vb()))
            End If
            Return snmpWalk
        Catch ex As Exception

        Finally
            ' Clearing snmpWalk here does not change the value already returned, because the
            ' Return expression is evaluated before Finally runs.
            snmpData = Nothing
            snmpWalk = Nothing
        End Try

    End Function


    ''' <summary>
    ''' Turns each varbind into an SNMP_Walk_Data record holding the OID text, the SmiSyntax name,
    ''' and the value as a string. Records keep the input order. Nothing input, or any error outside
    ''' the per-type casts, makes the whole method return Nothing and drop the records already
    ''' built.
    ''' </summary>
    Public Function SNMPValToWalkData(ByVal Data As Org.Snmp.Snmp_pp.Vb()) As List(Of FGGeneral.SNMP_Walk_Data)


        Dim pcArray As List(Of FGGeneral.SNMP_Walk_Data) = New List(Of FGGeneral.SNMP_Walk_Data)
        Try
            Dim index As Integer
            For index = 0 To Data.Length - 1
                Dim local_oid As Org.Snmp.Snmp_pp.Vb
                local_oid = Data(index)
                Dim syntax As Org.Snmp.Snmp_pp.SnmpSyntax
                syntax = local_oid.Value  ' Get Value
                Dim objuint As Object = Nothing
                Dim byteArray() As Byte = Nothing
                ' Numeric syntaxes are read as 64-bit values, except Integer, which is read as
                ' Int32. Addresses, strings and OIDs are read as text. A failed cast inside a case
                ' is swallowed, so that record's value is left unset.
                Select Case syntax.SmiSyntax
                    Case Snmp_pp.SmiSyntax.Counter32 'UINT32 CounterSmi

                        Try
                            Dim vCount32 As Org.Snmp.Snmp_pp.Counter32 = syntax
                            objuint = vCount32.ValueAsInt64
                        Catch ex As Exception

                        End Try

                    Case Snmp_pp.SmiSyntax.Counter64 'UINT64 CounterSmi
                        Try
                            Dim vCount64 As Org.Snmp.Snmp_pp.Counter64 = syntax
                            objuint = vCount64.ValueAsInt64
                        Catch ex As Exception

                        End Try
                    Case Snmp_pp.SmiSyntax.Gauge32
                        Try
                            Dim vTemp As Org.Snmp.Snmp_pp.Gauge32 = syntax
                            objuint = vTemp.ValueAsInt64
                        Catch ex As Exception

                        End Try
                    Case Snmp_pp.SmiSyntax.Integer
                        Try
                            Dim vTemp As Org.Snmp.Snmp_pp.SnmpInt32 = syntax
                            objuint = vTemp.Value
                        Catch ex As Exception

                        End Try
                    Case Snmp_pp.SmiSyntax.IpAddress
                        Try
                            Dim vTemp As Org.Snmp.Snmp_pp.IpAddress = syntax
                            objuint = vTemp.ToString()
                        Catch ex As Exception

                        End Try
                    ' This is the only case that fills Raw, so the original bytes remain available
                    ' when the text form cannot show them.
                    Case Snmp_pp.SmiSyntax.OctetString
                        Try
                            Dim vtemp As Org.Snmp.Snmp_pp.OctetStr = syntax
                            objuint = vtemp.ToString()
                            byteArray = vtemp.Bytes
                        Catch ex As Exception

                        End Try
                    Case Snmp_pp.SmiSyntax.TimeTicks
                        Try
                            Dim vTemp As Org.Snmp.Snmp_pp.TimeTicks = syntax
                            objuint = vTemp.ValueAsInt64
                        Catch ex As Exception

                        End Try
                    Case Snmp_pp.SmiSyntax.ObjectIdentifier
                        Try
                            Dim vTemp As Org.Snmp.Snmp_pp.Oid = syntax
                            objuint = vTemp.ToString
                        Catch ex As Exception

                        End Try
                    ' These syntaxes, and any syntax without a case, are not converted, so their
                    ' record has no value.
                    Case Snmp_pp.SmiSyntax.SMI_SYNTAX_BITS
                    Case Snmp_pp.SmiSyntax.endOfMibView
                    Case Snmp_pp.SmiSyntax.noSuchInstance
                    Case Snmp_pp.SmiSyntax.Opaque
                End Select
                ' Every converted value is stored as a string; for example, a TimeTicks value of
                ' 12345 is stored as "12345".
                objuint = CStr(objuint)

                Dim swdata As FGGeneral.SNMP_Walk_Data = New FGGeneral.SNMP_Walk_Data
                swdata.OID = local_oid.Oid.ToString()
                ' DataType holds the enum member name, such as "Counter32", not its number.
                swdata.DataType = syntax.SmiSyntax.ToString
                swdata.Value = objuint
                swdata.Raw = byteArray
                pcArray.Add(swdata)
            Next
            Return pcArray
        Catch ex As Exception

            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Runs a Get for six fixed OIDs against one fixed address. The result is discarded and any
    ''' exception is ignored.
    ''' </summary>
    Public Sub testGetArray()
        Try
            Dim snmp_vals As ArrayList = New ArrayList

            Dim snmpVal As FGGeneral.SNMP_Data_Value
            snmpVal = New FGGeneral.SNMP_Data_Value("1.3.6.1.2.1.1.1.0", FGGeneral.SNMP_DataType.SNMP_STR)
            snmp_vals.Add(snmpVal)
            snmpVal = New FGGeneral.SNMP_Data_Value("1.3.6.1.2.1.1.2.0", FGGeneral.SNMP_DataType.SNMP_STR)
            snmp_vals.Add(snmpVal)
            snmpVal = New FGGeneral.SNMP_Data_Value("1.3.6.1.2.1.1.3.0", FGGeneral.SNMP_DataType.SNMP_STR)
            snmp_vals.Add(snmpVal)
            snmpVal = New FGGeneral.SNMP_Data_Value("1.3.6.1.2.1.1.4.0", FGGeneral.SNMP_DataType.SNMP_STR)
            snmp_vals.Add(snmpVal)
            snmpVal = New FGGeneral.SNMP_Data_Value("1.3.6.1.2.1.1.5.0", FGGeneral.SNMP_DataType.SNMP_STR)
            snmp_vals.Add(snmpVal)
            snmpVal = New FGGeneral.SNMP_Data_Value("1.3.6.1.2.1.1.6.0", FGGeneral.SNMP_DataType.SNMP_STR)
            snmp_vals.Add(snmpVal)

            SNMPGetArray("10.1.101.201", "public", 1, snmp_vals)

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Walks five table columns in a single pass and builds one SNMP_IfIndexOperationalStatus per
    ''' row, in the order the rows arrive. It returns Nothing if the walk fails or any row cannot be
    ''' parsed, for example when a value is not numeric.
    ''' </summary>
    Public Function DiscoverFibreChanelPorts(ByVal ipaddress As String, ByVal Community As String, ByVal Version As Short) As ArrayList
        Dim snmpPorts As ArrayList
        Dim snmpVals = New ArrayList
        Try


            snmpPorts = New ArrayList

            Dim snmpVal As FGGeneral.SNMP_Data_Value
            snmpVal = New FGGeneral.SNMP_Data_Value("1.3.6.1.4.1.1588.2.1.1.1.6.2.1.1", FGGeneral.SNMP_DataType.SNMP_STR)
            snmpVals.Add(snmpVal)
            snmpVal = New FGGeneral.SNMP_Data_Value("1.3.6.1.4.1.1588.2.1.1.1.6.2.1.2", FGGeneral.SNMP_DataType.SNMP_STR)
            snmpVals.Add(snmpVal)
            snmpVal = New FGGeneral.SNMP_Data_Value("1.3.6.1.4.1.1588.2.1.1.1.6.2.1.4", FGGeneral.SNMP_DataType.SNMP_STR)
            snmpVals.Add(snmpVal)
            snmpVal = New FGGeneral.SNMP_Data_Value("1.3.6.1.4.1.1588.2.1.1.1.6.2.1.5", FGGeneral.SNMP_DataType.SNMP_STR)
            snmpVals.Add(snmpVal)
            snmpVal = New FGGeneral.SNMP_Data_Value("1.3.6.1.4.1.1588.2.1.1.1.7.2.1.4", FGGeneral.SNMP_DataType.SNMP_STR)
            snmpVals.Add(snmpVal)


            ' Each item in the returned list is the Vb array for one row, with its columns in the
            ' same order as snmpVals.
            Dim retData As ArrayList = SNMPGetNextArray(ipaddress, Community, Version, snmpVals)
            If Not IsNothing(retData) Then
                Dim ports As New ArrayList
                Dim retval As Org.Snmp.Snmp_pp.Vb() = Nothing

                For Each retval In retData
                    Dim snmpIfInd As New FGGeneral.SNMP_IfIndexOperationalStatus()

                    snmpIfInd.InterfaceType = FGGeneral.SNMP_InterfaceType.FiberChannel
                    ' Positions 0 to 4 match the five OIDs added above in order. The first four
                    ' must hold values that CInt can parse.
                    snmpIfInd.NodeIndex = CInt(retval(0).Value.ToString())
                    snmpIfInd.NodeDescr = "Data Port-" + retval(0).Value.ToString()

                    snmpIfInd.NodeAdminStatus = CInt(retval(3).Value.ToString())
                    snmpIfInd.NodeOperStatus = CInt(retval(2).Value.ToString())

                    snmpIfInd.NodeType = CInt(retval(1).Value.ToString())

                    Dim addr As Org.Snmp.Snmp_pp.OctetStr
                    ' The physical address is filled only when the fifth column is a non-empty
                    ' OctetString; otherwise NodePhysAddress is left unset.
                    If retval(4).Value.SmiSyntax() = Snmp_pp.SmiSyntax.OctetString Then
                        addr = CType(retval(4).Value, Org.Snmp.Snmp_pp.OctetStr)
                        If addr.Length > 0 Then
                            ' Retrieve bytes
                            Dim rawA() As Byte = addr.Bytes
                            Dim wwn As String = ""
                            Dim strHex As String = ""
                            For x As Integer = 0 To rawA.Length - 1
                                ' Hex drops leading zeros, so the single digit is padded. For
                                ' example, bytes {16, 0, 5} give "10:", "00:", "05:", and then
                                ' "10:00:05" once the last colon is removed.
                                strHex = Hex(rawA(x))
                                If strHex.Length <> 2 Then
                                    strHex = "0" + strHex
                                End If
                                wwn += strHex + ":"

                            Next
                            wwn = Left(wwn, Len(wwn) - 1)
                            snmpIfInd.NodePhysAddress = wwn
                        End If
                    End If

                    ports.Add(snmpIfInd)

                Next

                Return ports
            Else
                ' A Nothing result from the walk is passed on as Nothing, not as an empty list.
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Walks table columns with GetNext and returns an ArrayList with one Vb array per row. Every
    ''' call starts from the OIDs in snmpValues and feeds each reply back in as the next request. It
    ''' returns Nothing on any exception, including an empty snmpValues, because Item(0) then
    ''' throws.
    ''' </summary>
    Public Function SNMPGetNextArray(ByVal ipaddress As String, ByVal writecommunity As String, ByVal version As Integer, ByVal snmpValues As ArrayList) As ArrayList
        Dim snmp As Org.Snmp.Snmp_pp.Snmp = Nothing
        Try
            snmp = New Org.Snmp.Snmp_pp.Snmp(False)




            Dim pcArray As ArrayList = New ArrayList

            Dim Addr As Org.Snmp.Snmp_pp.UdpAddress
            Addr = New Org.Snmp.Snmp_pp.UdpAddress(ipaddress)

            Dim strCommunity As String
            Dim variety As Org.Snmp.Snmp_pp.SnmpVersion
            strCommunity = writecommunity

            If (version = 1) Then
                variety = Snmp_pp.SnmpVersion.Ver1
            ElseIf version = 2 Then
                variety = Snmp_pp.SnmpVersion.Ver2
            End If

            Dim vars(snmpValues.Count - 1) As Org.Snmp.Snmp_pp.Vb
            ' Only the first entry's OID serves as the prefix that decides when the walk ends.
            Dim snmpVal As FGGeneral.SNMP_Data_Value = CType(snmpValues.Item(0), FGGeneral.SNMP_Data_Value)
            Dim first As New Org.Snmp.Snmp_pp.Oid(snmpVal.OID)
            Dim last As Org.Snmp.Snmp_pp.Oid = Nothing
            Dim targ = New Org.Snmp.Snmp_pp.CTarget(Addr, variety, strCommunity, strCommunity)
            Dim intCount As Integer = 0
            For Each snmpVal2 As FGGeneral.SNMP_Data_Value In snmpValues
                Dim oid = New Org.Snmp.Snmp_pp.Oid(snmpVal2.OID)
                Select Case snmpVal2.Datatype
                    Case FGGeneral.SNMP_DataType.SNMP_INT
                        ' GetNext only needs the OIDs, so integer columns are sent with a zero
                        ' placeholder value.
                        Dim oInt As Org.Snmp.Snmp_pp.SnmpInt32 = New Org.Snmp.Snmp_pp.SnmpInt32(0)
                        vars(intCount) = New Org.Snmp.Snmp_pp.Vb(oid, oInt)
                    Case FGGeneral.SNMP_DataType.SNMP_STR
                        Dim oStr As Org.Snmp.Snmp_pp.OctetStr = New Org.Snmp.Snmp_pp.OctetStr("")
                        vars(intCount) = New Org.Snmp.Snmp_pp.Vb(oid, oStr)
                    Case FGGeneral.SNMP_DataType.SNMP_TIME
                        Dim oTime As Org.Snmp.Snmp_pp.TimeTicks = New Org.Snmp.Snmp_pp.TimeTicks(CLng(snmpVal2.Value))
                        vars(intCount) = New Org.Snmp.Snmp_pp.Vb(oid, oTime)
                    Case FGGeneral.SNMP_DataType.SNMP_IP
                        Dim addrInBytes As Byte() = New Byte(3) {}
                        Dim strIPsplit As String() = Split(CStr(snmpVal2.Value), ".")
                        addrInBytes(0) = CByte(strIPsplit(0))
                        addrInBytes(1) = CByte(strIPsplit(1))
                        addrInBytes(2) = CByte(strIPsplit(2))
                        addrInBytes(3) = CByte(strIPsplit(3))
                        Dim ipOct As Org.Snmp.Snmp_pp.OctetStr = New Org.Snmp.Snmp_pp.OctetStr(addrInBytes)
                        vars(intCount) = New Org.Snmp.Snmp_pp.Vb(oid, ipOct)
                    Case FGGeneral.SNMP_DataType.SNMP_DATE
                End Select
                intCount += 1
            Next


            Dim parms As Org.Snmp.Snmp_pp.Pdu
            parms = New Org.Snmp.Snmp_pp.Pdu(Snmp_pp.PduType.GetNext, vars)

            ' Each pass advances every column by one row. For example, with prefix x.1, the
            ' replies x.1.1 and then x.1.2 are kept, and the first reply outside x.1 ends the loop
            ' without being stored.
            While (True)
                Dim response As Org.Snmp.Snmp_pp.Pdu = snmp.Invoke(parms, targ)
                Dim vbArray As Org.Snmp.Snmp_pp.Vb() = Nothing
                ' This stops the walk when the first returned OID repeats the previous one, which
                ' keeps the loop from running forever if the agent stops advancing.
                If Not IsNothing(last) Then
                    If response(0).Oid.ToString() = last.ToString() Then
                        Exit While
                    End If
                End If
                Dim tempOID As Org.Snmp.Snmp_pp.Oid = response(0).Oid
                ' Only the first column is checked against the prefix, so rows are cut off when
                ' that column ends, whatever the other columns hold.
                If Not tempOID.StartsWith(first) Then
                    Exit While
                End If
                last = response(0).Oid
                If response.Count > 0 Then
                    vbArray = response.Vbs 'arrays of VBs
                    pcArray.Add(vbArray)
                End If
                ' Clone builds the next request from the OIDs just returned, which is what moves
                ' every column forward by one row.
                parms = parms.Clone(response.Vbs)
            End While


            Return pcArray
        Catch ex As Exception

            Return Nothing
        Finally
            If Not IsNothing(snmp) Then snmp.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Walks seven fixed columns against one fixed address. The result is discarded and any
    ''' exception is ignored.
    ''' </summary>
    Public Sub testgetNextArray()
        Try
            Dim snmp_vals As ArrayList = New ArrayList

            Dim snmpVal As FGGeneral.SNMP_Data_Value
            snmpVal = New FGGeneral.SNMP_Data_Value("1.3.6.1.2.1.25.2.3.1.1", FGGeneral.SNMP_DataType.SNMP_INT)
            snmp_vals.Add(snmpVal)
            snmpVal = New FGGeneral.SNMP_Data_Value("1.3.6.1.2.1.25.2.3.1.2", FGGeneral.SNMP_DataType.SNMP_INT)
            snmp_vals.Add(snmpVal)
            snmpVal = New FGGeneral.SNMP_Data_Value("1.3.6.1.2.1.25.2.3.1.3", FGGeneral.SNMP_DataType.SNMP_INT)
            snmp_vals.Add(snmpVal)
            snmpVal = New FGGeneral.SNMP_Data_Value("1.3.6.1.2.1.25.2.3.1.4", FGGeneral.SNMP_DataType.SNMP_INT)
            snmp_vals.Add(snmpVal)
            snmpVal = New FGGeneral.SNMP_Data_Value("1.3.6.1.2.1.25.2.3.1.5", FGGeneral.SNMP_DataType.SNMP_INT)
            snmp_vals.Add(snmpVal)
            snmpVal = New FGGeneral.SNMP_Data_Value("1.3.6.1.2.1.25.2.3.1.6", FGGeneral.SNMP_DataType.SNMP_INT)
            snmp_vals.Add(snmpVal)
            snmpVal = New FGGeneral.SNMP_Data_Value("1.3.6.1.2.1.25.2.3.1.7", FGGeneral.SNMP_DataType.SNMP_INT)
            snmp_vals.Add(snmpVal)
            SNMPGetNextArray("10.1.101.201", "public", 1, snmp_vals)

        Catch ex As Exception

        End Try


    End Sub
    ''' <summary>
    ''' Returns True only if all three sets succeed and the value read back after the wait equals 3.
    ''' A failed set returns False at once, skipping the later steps. An exception is swallowed, and
    ''' the function then ends with its default value of False.
    ''' </summary>
    Public Function CiscoSaveRunningConfig(ByVal device As String, ByVal readCommunity As String, ByVal writeCommunity As String, ByVal Version As Integer) As Boolean
        Try
            ' The same random row index is appended to all four OIDs, so the three sets and the
            ' final read all address one row.
            Dim getRand As Integer = FGGeneral.mdSyslogFunctions.getRandomInt(1, 254)
            'Return true if success
            If Not SNMPSet(device, writeCommunity, Version, "1.3.6.1.4.1.9.9.96.1.1.1.1.3." & getRand.ToString, 4, FGGeneral.SNMP_DataType.SNMP_INT).Status Then Return False
            If Not SNMPSet(device, writeCommunity, Version, "1.3.6.1.4.1.9.9.96.1.1.1.1.4." & getRand.ToString, 3, FGGeneral.SNMP_DataType.SNMP_INT).Status Then Return False


            If Not SNMPSet(device, writeCommunity, Version, "1.3.6.1.4.1.9.9.96.1.1.1.1.14." & getRand.ToString, 1, FGGeneral.SNMP_DataType.SNMP_INT).Status Then Return False
            ' The wait is a fixed three seconds followed by a single read. If the row has not
            ' reached 3 by then, the result is False.
            System.Threading.Thread.Sleep(3000)
            Dim snmpInfo As FGGeneral.SNMP_Data
            ' Both community strings are passed, the read uses the row's column 10, and this
            ' column's value decides the result.
            snmpInfo = getSNMP_Data(device, readCommunity, writeCommunity, "1.3.6.1.4.1.9.9.96.1.1.1.1.10." & getRand.ToString, Version)
            ' True means the copy state reads successful (3); it is also printed.
            If snmpInfo.Status AndAlso CInt(snmpInfo.Value) = 3 Then
                Console.WriteLine("Return Val " + snmpInfo.Value.ToString())
                Return True
            Else
                Return False
            End If

        Catch ex As Exception

        End Try
    End Function

End Class
