' Reads single SNMP values from a device over UDP. Each public function builds a Get or GetNext
' request for one object, sends it and waits for the reply, then packs the answer into an
' SNMP_Data with Status, StatusText, Value and DataType. Every function first writes the
' SnmpTarget default timeout and retry count, then creates its own Snmp session, a CTarget holding
' the address, version and both community strings, and a Pdu for one OID. The three system-group
' readers ask for fixed scalar objects over SNMPv1 and expect a string back. getSNMP_Data and
' getNextSNMP_Data take any OID and convert the answer by its SMI syntax, and every failure comes
' back as Status False after raising ReturnError.
Option Strict Off
Option Explicit On
Imports Org.Snmp
Imports Org.Snmp.Snmp_pp
Imports FGGeneral

Partial Public Class SNMP_Info

    ''' <summary>
    ''' Fetches the device's contact string, the MIB-II scalar sysContact.0, over SNMPv1 using the
    ''' class-wide timeout and retry values; returns Status True with the text in Value, or Status
    ''' False with an error text.
    ''' </summary>
    Public Function getSNMP_Syscontact(ByVal ipaddress As String, ByVal readcommunity As String, ByVal writeCommunity As String) As SNMP_Data
        Dim mySNMPValue As New SNMP_Data
        Try
            ' DefaultTimeout and DefaultRetries belong to the SnmpTarget type rather than to one
            ' target, so they are written before the CTarget below is built and stay in effect
            ' until the next call overwrites them.
            SnmpTarget.DefaultTimeout = _GlobalTimeout
            SnmpTarget.DefaultRetries = _GlobalRetries
            Dim snmp As Snmp_pp.Snmp = Nothing
            Try
                ' A fresh session for each call; whichever of the Catch or the Finally below
                ' disposes it first sets snmp to Nothing, so the other skips the Dispose.
                snmp = New Snmp_pp.Snmp(False)
                ' The address string is parsed here, so a malformed address throws inside this Try
                ' and ends in the inner Catch.
                Dim targetAddress As UdpAddress = New UdpAddress(ipaddress)
                Dim Version As Snmp_pp.SnmpVersion = SnmpVersion.Ver1
                Dim ctarget As New CTarget(targetAddress, Version, readcommunity, writeCommunity)
                ' The trailing .0 selects the single instance of the scalar object, which is what
                ' a Get must name to receive a value.
                Dim strSNMP_Oid As Oid = New Oid("1.3.6.1.2.1.1.4.0")
                Dim TargetPdu As Pdu = New Pdu(Snmp_pp.PduType.Get, strSNMP_Oid)
                ' Invoke returns the response Pdu, waiting for it within the timeout and retries
                ' set above; anything it throws is handled by the inner Catch.
                Dim resultPdu As Pdu = snmp.Invoke(TargetPdu, ctarget)
                ' Only one varbind was requested, so the answer is the first entry.
                Dim resultVb As Vb = resultPdu.Vbs(0)
                'the next line converts to snmpsyntax
                Dim s As Snmp_pp.SnmpSyntax = resultVb.Value
                ' sysContact is a text object, so the value is expected as an OctetStr; any other
                ' syntax makes this cast throw and the call return Status False.
                Dim oct As OctetStr = CType(s, OctetStr)
                mySNMPValue.Status = True
                mySNMPValue.Value = oct.ToString
                ' DataType holds the syntax name reported in the reply, e.g. OctetString.
                mySNMPValue.DataType = s.SmiSyntax.ToString
                ' Clearing these locals does not change the result; the session itself is disposed
                ' by the Finally once the Return value has been taken.
                strSNMP_Oid = Nothing
                TargetPdu = Nothing
                resultPdu = Nothing
                resultVb = Nothing
                s = Nothing
                Return mySNMPValue
            Catch ex As Exception
                ' Reports the failure to ReturnError subscribers with the device address in the
                ' text, then disposes the session early; setting snmp to Nothing keeps the Finally
                ' from disposing it a second time.
                RaiseEvent ReturnError(ipaddress & " Error in getSNMP_Syscontact - generel", ex.Message)
                If Not IsNothing(snmp) Then
                    snmp.Dispose()
                    snmp = Nothing
                End If
                mySNMPValue.Status = False
                mySNMPValue.StatusText = ipaddress & " Error in getSNMP_Syscontact - generel" & ex.Message
                Return mySNMPValue
            Finally
                If Not IsNothing(snmp) Then
                    snmp.Dispose()
                    snmp = Nothing
                End If
            End Try
        Catch ex As Exception
            ' Reached only when something outside the inner Try throws, such as writing the
            ' SnmpTarget defaults; no session exists at that point, so nothing is disposed.
            RaiseEvent ReturnError(ipaddress & " Error in getSNMP_Syscontact - end", ex.Message)
            mySNMPValue.Status = False
            mySNMPValue.StatusText = ipaddress & " Error in getSNMP_Syscontact - generel" & ex.Message
            Return mySNMPValue
        End Try
    End Function

    ''' <summary>
    ''' Same request flow as getSNMP_Syscontact but for sysName.0, with carriage returns stripped
    ''' from the returned name.
    ''' </summary>
    Public Function getSNMP_SysName(ByVal ipaddress As String, ByVal readcommunity As String, ByVal writeCommunity As String) As SNMP_Data
        Dim mySNMPValue As New SNMP_Data
        Try
            SnmpTarget.DefaultTimeout = _GlobalTimeout
            SnmpTarget.DefaultRetries = _GlobalRetries
            Dim snmp As Snmp_pp.Snmp = Nothing
            Try
                snmp = New Snmp_pp.Snmp(False)
                Dim targetAddress As UdpAddress = New UdpAddress(ipaddress)
                Dim Version As Snmp_pp.SnmpVersion = SnmpVersion.Ver1
                Dim ctarget As New CTarget(targetAddress, Version, readcommunity, writeCommunity)
                Dim strSNMP_Oid As Oid = New Oid("1.3.6.1.2.1.1.5.0")
                Dim TargetPdu As Pdu = New Pdu(Snmp_pp.PduType.Get, strSNMP_Oid)
                Dim resultPdu As Pdu = snmp.Invoke(TargetPdu, ctarget)
                Dim resultVb As Vb = resultPdu.Vbs(0)
                'the next line converts to snmpsyntax
                Dim s As Snmp_pp.SnmpSyntax = resultVb.Value
                Dim oct As OctetStr = CType(s, OctetStr)
                Dim Val As String = oct.ToString
                ' Only vbCr is removed: a reply of "core-sw1" followed by a carriage return comes
                ' back as "core-sw1", while any line feed stays in the value.
                Val = Val.Replace(vbCr, "")
                mySNMPValue.Status = True
                mySNMPValue.Value = Val
                mySNMPValue.DataType = s.SmiSyntax.ToString
                strSNMP_Oid = Nothing
                TargetPdu = Nothing
                resultPdu = Nothing
                resultVb = Nothing
                s = Nothing
                Return mySNMPValue
            Catch ex As Exception
                ' Same reporting and early Dispose as in getSNMP_Syscontact; the Finally then sees
                ' snmp as Nothing.
                RaiseEvent ReturnError(ipaddress & " Error in getSNMP_SysName - generel", ex.Message)
                If Not IsNothing(snmp) Then
                    snmp.Dispose()
                    snmp = Nothing
                End If
                mySNMPValue.Status = False
                mySNMPValue.StatusText = ipaddress & " Error in getSNMP_SysName - generel" & ex.Message
                Return mySNMPValue
            Finally
                If Not IsNothing(snmp) Then
                    snmp.Dispose()
                    snmp = Nothing
                End If
            End Try
        Catch ex As Exception
            RaiseEvent ReturnError(ipaddress & " Error in getSNMP_SysName - end", ex.Message)
            mySNMPValue.Status = False
            mySNMPValue.StatusText = ipaddress & " Error in getSNMP_SysName - generel" & ex.Message
            Return mySNMPValue
        End Try
    End Function

    ''' <summary>
    ''' Reads sysLocation.0 over SNMPv1. Unlike the other readers it takes the timeout and retry
    ''' count from its own parameters, 3000 and 3 by default, and releases the session without a
    ''' Finally block.
    ''' </summary>
    Public Function getSNMP_SysLocation(ByVal ipaddress As String, ByVal readcommunity As String, ByVal writeCommunity As String, Optional ByVal Timeout As Integer = 3000, Optional ByVal Retries As Integer = 3) As SNMP_Data
        Dim mySNMPValue As New SNMP_Data
        Try
            ' These values go into the type-wide defaults, so they remain set after this call;
            ' every other function here overwrites both with the class-wide values before sending.
            SnmpTarget.DefaultTimeout = Timeout
            SnmpTarget.DefaultRetries = Retries
            Dim snmp As Snmp_pp.Snmp = Nothing
            Try
                snmp = New Snmp_pp.Snmp(False)
                Dim targetAddress As UdpAddress = New UdpAddress(ipaddress)
                Dim Version As Snmp_pp.SnmpVersion = SnmpVersion.Ver1
                Dim ctarget As New CTarget(targetAddress, Version, readcommunity, writeCommunity)
                Dim strSNMP_Oid As Oid = New Oid("1.3.6.1.2.1.1.6.0")
                Dim TargetPdu As Pdu = New Pdu(Snmp_pp.PduType.Get, strSNMP_Oid)
                Dim resultPdu As Pdu = snmp.Invoke(TargetPdu, ctarget)
                Dim resultVb As Vb = resultPdu.Vbs(0)
                'the next line converts to snmpsyntax
                Dim s As Snmp_pp.SnmpSyntax = resultVb.Value
                Dim oct As OctetStr = CType(s, OctetStr)
                ' With no Finally, the session is disposed here on success, once the OctetStr and
                ' its syntax have been taken from the reply and before the result is filled in.
                snmp.Dispose()
                snmp = Nothing

                mySNMPValue.Status = True
                mySNMPValue.Value = oct.ToString
                mySNMPValue.DataType = s.SmiSyntax.ToString
                strSNMP_Oid = Nothing
                TargetPdu = Nothing
                resultPdu = Nothing
                resultVb = Nothing
                s = Nothing
                Return mySNMPValue
            Catch ex As Exception
                ' The event and StatusText here carry only the function name and message, not the
                ' device address.
                RaiseEvent ReturnError("getSNMP_SysLocation - SNMP", ex.Message)
                ' Disposes the session when the failure came before the explicit Dispose above;
                ' after that point snmp is already Nothing and this is skipped.
                If Not IsNothing(snmp) Then
                    snmp.Dispose()
                    snmp = Nothing
                End If
                mySNMPValue.Status = False
                mySNMPValue.StatusText = "getSNMP_SysLocation - SNMP " & ex.Message

                Return mySNMPValue
            End Try
        Catch ex As Exception
            ' Reached only when writing the SnmpTarget defaults or another step outside the inner
            ' Try throws; no session has been created yet.
            RaiseEvent ReturnError("getSNMP_SysLocation - Generel", ex.Message)
            mySNMPValue.Status = False
            mySNMPValue.StatusText = "getSNMP_SysLocation - SNMP " & ex.Message
            Return mySNMPValue
        End Try
    End Function

    ''' <summary>
    ''' Gets the value at any OID and converts it by its SMI syntax; on success the result echoes
    ''' OID as passed and StatusText is "OK".
    ''' </summary>
    Public Function getSNMP_Data(ByVal ipaddress As String, ByVal readcommunity As String, ByVal writeCommunity As String, ByVal OID As String, Optional ByVal version As Integer = 1) As SNMP_Data
        Dim mySNMPValue As New SNMP_Data
        Try
            SnmpTarget.DefaultTimeout = _GlobalTimeout
            SnmpTarget.DefaultRetries = _GlobalRetries
            Dim snmp As Snmp_pp.Snmp = Nothing
            Try
                snmp = New Snmp_pp.Snmp(False)
                Dim targetAddress As UdpAddress = New UdpAddress(ipaddress)
                Dim theversion As Snmp_pp.SnmpVersion
                ' Only 1 and 2 are mapped; any other number matches no case and theversion keeps
                ' the value it was declared with.
                Select Case version
                    Case 1
                        theversion = SnmpVersion.Ver1
                    Case 2
                        theversion = SnmpVersion.Ver2
                End Select
                Dim ctarget As New CTarget(targetAddress, theversion, readcommunity, writeCommunity)
                ' An OID string that cannot be parsed throws here and the call returns Status
                ' False.
                Dim strSNMP_Oid As Oid = New Oid(OID)
                Dim TargetPdu As Pdu = New Pdu(Snmp_pp.PduType.Get, strSNMP_Oid)
                Dim resultPdu As Pdu = snmp.Invoke(TargetPdu, ctarget)
                Dim resultVb As Vb = resultPdu.Vbs(0)
                Dim flValue As Object = Nothing
                Dim s As Snmp_pp.SnmpSyntax = resultVb.Value
                ' Each case stores the syntax name in DataType and a converted value in flValue:
                ' counters, gauges and time ticks through ValueAsInt64, Integer through its Value,
                ' IpAddress and OctetString as text.
                Select Case s.SmiSyntax
                    Case Snmp_pp.SmiSyntax.Counter32
                        mySNMPValue.DataType = SmiSyntax.Counter32.ToString
                        Dim val As Snmp_pp.Counter32 = CType(s, Snmp_pp.Counter32)
                        ' Going through Int64 keeps unsigned 32-bit counts above Int32.MaxValue,
                        ' such as 3,000,000,000, positive.
                        flValue = val.ValueAsInt64
                    Case Snmp_pp.SmiSyntax.Counter64
                        mySNMPValue.DataType = SmiSyntax.Counter64.ToString
                        Dim val As Snmp_pp.Counter64 = CType(s, Snmp_pp.Counter64)
                        flValue = val.ValueAsInt64
                    Case Snmp_pp.SmiSyntax.Gauge32
                        mySNMPValue.DataType = SmiSyntax.Gauge32.ToString
                        Dim val As Snmp_pp.Gauge32 = CType(s, Snmp_pp.Gauge32)
                        flValue = val.ValueAsInt64
                    Case Snmp_pp.SmiSyntax.Integer
                        mySNMPValue.DataType = SmiSyntax.Integer.ToString
                        Dim val As Snmp_pp.SnmpInt32 = CType(s, Snmp_pp.SnmpInt32)
                        flValue = val.Value
                    Case Snmp_pp.SmiSyntax.IpAddress
                        mySNMPValue.DataType = SmiSyntax.IpAddress.ToString
                        Dim val As Snmp_pp.IpAddress = CType(s, Snmp_pp.IpAddress)
                        flValue = val.ToString
                    Case Snmp_pp.SmiSyntax.OctetString
                        mySNMPValue.DataType = SmiSyntax.OctetString.ToString
                        Dim val As Snmp_pp.OctetStr = CType(s, Snmp_pp.OctetStr)
                        flValue = val.ToString
                    Case Snmp_pp.SmiSyntax.TimeTicks
                        mySNMPValue.DataType = SmiSyntax.TimeTicks.ToString
                        Dim val As Snmp_pp.TimeTicks = CType(s, Snmp_pp.TimeTicks)
                        ' TimeTicks count hundredths of a second, so a raw 360000 is one hour; the
                        ' number is passed on unscaled.
                        flValue = val.ValueAsInt64
                    ' Opaque and NsapAddress, like any syntax not listed, set neither DataType nor
                    ' flValue, yet the call still ends with Status True and a Value of Nothing.
                    Case Snmp_pp.SmiSyntax.Opaque
                    Case Snmp_pp.SmiSyntax.NsapAddress
                End Select
                strSNMP_Oid = Nothing
                TargetPdu = Nothing
                resultPdu = Nothing
                resultVb = Nothing
                s = Nothing
                'return value
                mySNMPValue.Value = flValue
                mySNMPValue.OID = OID
                mySNMPValue.Status = True
                mySNMPValue.StatusText = "OK"
                Return mySNMPValue
            Catch ex As Exception
                ' StatusText here is the bare exception message; the device address appears only
                ' in the ReturnError text.
                RaiseEvent ReturnError(ipaddress & " getSNMP_Data - generel", ex.Message)
                If Not IsNothing(snmp) Then
                    snmp.Dispose()
                    snmp = Nothing
                End If
                mySNMPValue.Status = False
                mySNMPValue.StatusText = ex.Message
                Return mySNMPValue
            Finally
                ' Runs after either Return above; on the failure path the Catch has already set
                ' snmp to Nothing.
                If Not IsNothing(snmp) Then
                    snmp.Dispose()
                    snmp = Nothing
                End If
            End Try
        Catch ex As Exception
            ' Covers failures before the session exists, such as writing the SnmpTarget defaults.
            RaiseEvent ReturnError(ipaddress & " getSNMP_Data - end ", ex.Message)
            mySNMPValue.Status = False
            mySNMPValue.StatusText = ex.Message
            Return mySNMPValue
        End Try
    End Function

    ''' <summary>
    ''' GetNext counterpart of getSNMP_Data. The agent answers with the first object after OID in
    ''' MIB order; the result's OID names that object.
    ''' </summary>
    Public Function getNextSNMP_Data(ByVal ipaddress As String, ByVal readcommunity As String, ByVal writeCommunity As String, ByVal OID As String, Optional ByVal version As Integer = 1) As SNMP_Data
        ' Apart from the GetNext request type and the returned OID, the flow, version choice and
        ' syntax conversion follow getSNMP_Data.
        Dim mySNMPValue As New SNMP_Data
        Try
            SnmpTarget.DefaultTimeout = _GlobalTimeout
            SnmpTarget.DefaultRetries = _GlobalRetries
            Dim snmp As Snmp_pp.Snmp = Nothing
            Try
                snmp = New Snmp_pp.Snmp(False)
                Dim targetAddress As UdpAddress = New UdpAddress(ipaddress)
                ' version 2 selects Ver2; any other number sends SNMPv1.
                Dim theversion As Snmp_pp.SnmpVersion = If(version = 2, SnmpVersion.Ver2, SnmpVersion.Ver1)
                Dim ctarget As New CTarget(targetAddress, theversion, readcommunity, writeCommunity)
                Dim strSNMP_Oid As Oid = New Oid(OID)
                ' Passing a subtree prefix such as 1.3.6.1.2.1.1 yields its first instance,
                ' 1.3.6.1.2.1.1.1.0, and passing each returned OID back in steps through the MIB
                ' in order.
                Dim TargetPdu As Pdu = New Pdu(Snmp_pp.PduType.GetNext, strSNMP_Oid)
                Dim resultPdu As Pdu = snmp.Invoke(TargetPdu, ctarget)
                Dim resultVb As Vb = resultPdu.Vbs(0)
                ' The result names the object the agent answered with, not the OID asked after.
                OID = resultVb.Oid.ToString
                Dim flValue As Object = Nothing
                Dim s As Snmp_pp.SnmpSyntax = resultVb.Value
                ' This Select matches the one in getSNMP_Data case for case; changing only one
                ' would make the two functions return different types for the same syntax.
                Select Case s.SmiSyntax
                    Case Snmp_pp.SmiSyntax.Counter32
                        mySNMPValue.DataType = SmiSyntax.Counter32.ToString
                        Dim val As Snmp_pp.Counter32 = CType(s, Snmp_pp.Counter32)
                        flValue = val.ValueAsInt64
                    Case Snmp_pp.SmiSyntax.Counter64
                        mySNMPValue.DataType = SmiSyntax.Counter64.ToString
                        Dim val As Snmp_pp.Counter64 = CType(s, Snmp_pp.Counter64)
                        flValue = val.ValueAsInt64
                    Case Snmp_pp.SmiSyntax.Gauge32
                        mySNMPValue.DataType = SmiSyntax.Gauge32.ToString
                        Dim val As Snmp_pp.Gauge32 = CType(s, Snmp_pp.Gauge32)
                        flValue = val.ValueAsInt64
                    Case Snmp_pp.SmiSyntax.Integer
                        mySNMPValue.DataType = SmiSyntax.Integer.ToString
                        Dim val As Snmp_pp.SnmpInt32 = CType(s, Snmp_pp.SnmpInt32)
                        flValue = val.Value
                    Case Snmp_pp.SmiSyntax.IpAddress
                        mySNMPValue.DataType = SmiSyntax.IpAddress.ToString
                        Dim val As Snmp_pp.IpAddress = CType(s, Snmp_pp.IpAddress)
                        flValue = val.ToString
                    Case Snmp_pp.SmiSyntax.OctetString
                        mySNMPValue.DataType = SmiSyntax.OctetString.ToString
                        Dim val As Snmp_pp.OctetStr = CType(s, Snmp_pp.OctetStr)
                        flValue = val.ToString
                    Case Snmp_pp.SmiSyntax.TimeTicks
                        mySNMPValue.DataType = SmiSyntax.TimeTicks.ToString
                        Dim val As Snmp_pp.TimeTicks = CType(s, Snmp_pp.TimeTicks)
                        flValue = val.ValueAsInt64
                    Case Snmp_pp.SmiSyntax.Opaque
                    Case Snmp_pp.SmiSyntax.NsapAddress
                End Select
                strSNMP_Oid = Nothing
                TargetPdu = Nothing
                resultPdu = Nothing
                resultVb = Nothing
                s = Nothing
                'return value
                mySNMPValue.Value = flValue
                ' Because OID was overwritten from the reply, a caller walking a table can hand
                ' this value straight to the next call.
                mySNMPValue.OID = OID
                mySNMPValue.Status = True
                mySNMPValue.StatusText = "OK"
                Return mySNMPValue
            Catch ex As Exception
                ' As in getSNMP_Data, StatusText gets the bare message and the address goes only
                ' into the event text.
                RaiseEvent ReturnError(ipaddress & " getNextSNMP_Data - generel", ex.Message)
                If Not IsNothing(snmp) Then
                    snmp.Dispose()
                    snmp = Nothing
                End If
                mySNMPValue.Status = False
                mySNMPValue.StatusText = ex.Message
                Return mySNMPValue
            Finally
                ' On the success path this is where the session is released after the Return value
                ' has been taken.
                If Not IsNothing(snmp) Then
                    snmp.Dispose()
                    snmp = Nothing
                End If
            End Try
        Catch ex As Exception
            ' Covers failures before the session exists; the result then still carries the default
            ' OID of a new SNMP_Data.
            RaiseEvent ReturnError(ipaddress & " getNextSNMP_Data - end ", ex.Message)
            mySNMPValue.Status = False
            mySNMPValue.StatusText = ex.Message
            Return mySNMPValue
        End Try

    End Function

End Class
