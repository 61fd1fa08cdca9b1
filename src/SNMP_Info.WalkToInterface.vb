' Turns the rows of an SNMP walk of the IF-MIB interface table into one
' SNMP_IfIndexOperationalStatus object per interface. The walk items are scanned once, in order.
' Each ifIndex row creates a new entry, and each row for another column is matched to its entry by
' the index at the end of its OID, which then receives the converted value. Entries come only from
' ifIndex rows, so those rows must come before the other columns for the same interface, as they
' do in a lexicographic walk of the table. Conversion failures in most columns are reported
' through the ReturnError event and skipped, while other failures abandon the whole result.
Imports System.Text
Imports FGGeneral
Partial Public Class SNMP_Info

#Region "Events"

#End Region

#Region "Properties"

#End Region

    ''' <summary>
    ''' Returns a new list built from WalkData. The list is empty when WalkData is empty, and the
    ''' function returns Nothing when an exception escapes the per-column handlers, so callers must
    ''' check for Nothing before using the result. Rows whose OID matches none of the column
    ''' prefixes below, such as rows from other tables, are passed over without any report.
    ''' </summary>
    Public Function WalkToInterface(ByVal WalkData As List(Of SNMP_Walk_Data)) As List(Of SNMP_IfIndexOperationalStatus)
        'WalkToInterface: Procedure to get Interface Information
        'Walk OID's: Reference: http://www.oidview.com/mibs/0/IF-MIB.html
        'Contains the iftable with multiple interfaces on the device

        Try
            ' Entries are appended in the order their ifIndex rows arrive, so the returned list
            ' follows the order of the walk rather than sorting by index.
            Dim SNMP_InterfaceList As List(Of SNMP_IfIndexOperationalStatus) = New List(Of SNMP_IfIndexOperationalStatus)
            For Each SNMPData As SNMP_Walk_Data In WalkData
                ' Holds the index parsed from the current OID; the Find lambdas below capture this
                ' variable, so it must be assigned before each lookup. The ifIndex case does not
                ' assign it because it builds the entry from the row's value instead.
                Dim NodeIndex As Long
                'Parse the incoming OID to get the variables within the OID string
                If SNMPData.OID.StartsWith(".") Then SNMPData.OID = SNMPData.OID.Remove(0, 1)
                ' The last part of this split is the interface index: 1.3.6.1.2.1.2.2.1.2.5 splits
                ' into eleven parts, and the last one, 5, is the key used for the lookup.
                Dim VarStruct() As String = Split(SNMPData.OID, ".")

                ' Select Case True runs only the first Case whose test is true. Every prefix ends
                ' in a dot so that no column can capture another column's rows:
                ' 1.3.6.1.2.1.2.2.1.10.3 (ifInOctets) does not start with 1.3.6.1.2.1.2.2.1.1.
                ' because the character after that 1 is a 0, not a dot.
                Select Case True
                    Case SNMPData.OID.StartsWith("1.3.6.1.2.1.2.2.1.1.") 'ifIndex
                        Dim FGInterface As SNMP_IfIndexOperationalStatus = New SNMP_IfIndexOperationalStatus
                        ' The ifIndex value becomes the key that every other column is matched
                        ' against. A repeated index adds a second entry, but Find returns only the
                        ' first match, so later columns fill only the earlier of the two.
                        FGInterface.NodeIndex = SNMPData.Value
                        SNMP_InterfaceList.Add(FGInterface)
                    Case SNMPData.OID.StartsWith("1.3.6.1.2.1.2.2.1.2.") 'ifDescr 
                        NodeIndex = CLng(VarStruct(VarStruct.Length - 1))
                        ' Find returns Nothing when no ifIndex row with this index has been seen
                        ' yet, and in that case the description is dropped without any report; the
                        ' same holds for every column below.
                        Dim FGInterface As SNMP_IfIndexOperationalStatus = SNMP_InterfaceList.Find(Function(S As SNMP_IfIndexOperationalStatus) S.NodeIndex = NodeIndex)
                        If Not IsNothing(FGInterface) Then
                            ' A null or empty value is stored as an empty string, so a matched
                            ' description row never leaves NodeDescr as Nothing.
                            If Not String.IsNullOrEmpty(SNMPData.Value) Then
                                FGInterface.NodeDescr = SNMPData.Value.ToString
                            Else
                                FGInterface.NodeDescr = ""
                            End If
                        End If
                    Case SNMPData.OID.StartsWith("1.3.6.1.2.1.2.2.1.3.") 'ifType 
                        NodeIndex = CLng(VarStruct(VarStruct.Length - 1))
                        Dim FGInterface As SNMP_IfIndexOperationalStatus = SNMP_InterfaceList.Find(Function(S As SNMP_IfIndexOperationalStatus) S.NodeIndex = NodeIndex)
                        If Not IsNothing(FGInterface) Then
                            ' ifType is an IF-MIB enumeration, such as 6 for an Ethernet-like
                            ' interface, and is kept as its plain integer code.
                            FGInterface.NodeType = CInt(SNMPData.Value)
                        End If

                    Case SNMPData.OID.StartsWith("1.3.6.1.2.1.2.2.1.4.") 'ifMTU 
                        ' Each remaining column has its own Try. A value that fails to convert
                        ' raises ReturnError with the column's name, and the loop goes on to the
                        ' next row; the interface keeps whatever that field held before.
                        Try
                            NodeIndex = CLng(VarStruct(VarStruct.Length - 1))
                            Dim FGInterface As SNMP_IfIndexOperationalStatus = SNMP_InterfaceList.Find(Function(S As SNMP_IfIndexOperationalStatus) S.NodeIndex = NodeIndex)
                            If Not IsNothing(FGInterface) Then
                                ' CInt rounds fractional text and raises on text that is not
                                ' numeric or falls outside the Int32 range, which sends control to
                                ' the Catch below.
                                FGInterface.NodeMTU = CInt(SNMPData.Value)
                            End If
                        Catch ex As Exception
                            RaiseEvent ReturnError("Error in WalkToInterface - MTU ", ex.Message)
                        End Try
                    Case SNMPData.OID.StartsWith("1.3.6.1.2.1.2.2.1.5.") 'ifSpeed
                        Try
                            NodeIndex = CLng(VarStruct(VarStruct.Length - 1))
                            Dim FGInterface As SNMP_IfIndexOperationalStatus = SNMP_InterfaceList.Find(Function(S As SNMP_IfIndexOperationalStatus) S.NodeIndex = NodeIndex)
                            If Not IsNothing(FGInterface) Then
                                ' IF-MIB defines ifSpeed as an unsigned 32-bit gauge, so values
                                ' above 2147483647, up to 4294967295, need the Long conversion
                                ' rather than CInt.
                                FGInterface.NodeSpeed = CLng(SNMPData.Value)
                            End If
                        Catch ex As Exception
                            RaiseEvent ReturnError("Error in WalkToInterface - ifSpeed", ex.Message)
                        End Try
                    Case SNMPData.OID.StartsWith("1.3.6.1.2.1.2.2.1.6.") 'ifPhysAddress
                        Try
                            NodeIndex = CLng(VarStruct(VarStruct.Length - 1))
                            Dim FGInterface As SNMP_IfIndexOperationalStatus = SNMP_InterfaceList.Find(Function(S As SNMP_IfIndexOperationalStatus) S.NodeIndex = NodeIndex)
                            If Not IsNothing(FGInterface) Then
                                ' Value is used only to test for emptiness; the address stored is
                                ' built from the row's Raw bytes by ByteToMacAddress.
                                If Not String.IsNullOrEmpty(SNMPData.Value) Then
                                    Dim StrMac As String = ""
                                    StrMac = ByteToMacAddress(SNMPData.Raw)
                                    FGInterface.NodePhysAddress = StrMac
                                Else
                                    ' An empty reported address is stored as an empty string
                                    ' rather than passed to ByteToMacAddress.
                                    FGInterface.NodePhysAddress = ""
                                End If
                            End If
                        Catch ex As Exception
                            RaiseEvent ReturnError("Error in WalkToInterface - NodePhysAddress ", ex.Message)
                        End Try
                    Case SNMPData.OID.StartsWith("1.3.6.1.2.1.2.2.1.7.") 'ifAdminStatus
                        Try
                            NodeIndex = CLng(VarStruct(VarStruct.Length - 1))
                            Dim FGInterface As SNMP_IfIndexOperationalStatus = SNMP_InterfaceList.Find(Function(S As SNMP_IfIndexOperationalStatus) S.NodeIndex = NodeIndex)
                            If Not IsNothing(FGInterface) Then
                                ' IF-MIB encodes admin status as an enumeration, for example 1 for
                                ' up, 2 for down and 3 for testing, and the integer code is stored
                                ' as is.
                                FGInterface.NodeAdminStatus = CInt(SNMPData.Value)
                            End If
                        Catch ex As Exception
                            RaiseEvent ReturnError("Error in WalkToInterface - AdminStatus ", ex.Message)
                        End Try
                    Case SNMPData.OID.StartsWith("1.3.6.1.2.1.2.2.1.8.") 'ifOperStatus
                        Try
                            NodeIndex = CLng(VarStruct(VarStruct.Length - 1))
                            Dim FGInterface As SNMP_IfIndexOperationalStatus = SNMP_InterfaceList.Find(Function(S As SNMP_IfIndexOperationalStatus) S.NodeIndex = NodeIndex)
                            If Not IsNothing(FGInterface) Then
                                ' Operational status uses the same IF-MIB encoding, so 1 is up and
                                ' 2 is down, with further codes for states such as dormant.
                                FGInterface.NodeOperStatus = CInt(SNMPData.Value)
                            End If
                        Catch ex As Exception
                            RaiseEvent ReturnError("Error in WalkToInterface - OperStatus ", ex.Message)
                        End Try
                    Case SNMPData.OID.StartsWith("1.3.6.1.2.1.2.2.1.9.") 'ifLastChange
                        Try
                            NodeIndex = CLng(VarStruct(VarStruct.Length - 1))
                            Dim FGInterface As SNMP_IfIndexOperationalStatus = SNMP_InterfaceList.Find(Function(S As SNMP_IfIndexOperationalStatus) S.NodeIndex = NodeIndex)
                            If Not IsNothing(FGInterface) Then
                                ' Parsing through CLng first means that text which is not numeric
                                ' raises and is reported. The number is then stored as its decimal
                                ' string, so a value of 12345 becomes "12345".
                                FGInterface.NodeLastChange = CStr(CLng(SNMPData.Value))
                            End If
                        Catch ex As Exception
                            RaiseEvent ReturnError("Error in WalkToInterface - NodeLastChange ", ex.Message)
                        End Try
                    Case SNMPData.OID.StartsWith("1.3.6.1.2.1.2.2.1.10.") 'ifInOctets
                        Try
                            NodeIndex = CLng(VarStruct(VarStruct.Length - 1))
                            Dim FGInterface As SNMP_IfIndexOperationalStatus = SNMP_InterfaceList.Find(Function(S As SNMP_IfIndexOperationalStatus) S.NodeIndex = NodeIndex)
                            If Not IsNothing(FGInterface) Then
                                ' Counter32 columns such as this one count up to 4294967295 before
                                ' wrapping, which is beyond the Int32 range, so each counter
                                ' column below converts with CLng.
                                FGInterface.NodeIfInOctets = CLng(SNMPData.Value)
                            End If
                        Catch ex As Exception
                            RaiseEvent ReturnError("Error in WalkToInterface - IfinOctets ", ex.Message)
                        End Try
                    Case SNMPData.OID.StartsWith("1.3.6.1.2.1.2.2.1.11.") 'ifInUcastPkts
                        Try
                            NodeIndex = CLng(VarStruct(VarStruct.Length - 1))
                            Dim FGInterface As SNMP_IfIndexOperationalStatus = SNMP_InterfaceList.Find(Function(S As SNMP_IfIndexOperationalStatus) S.NodeIndex = NodeIndex)
                            If Not IsNothing(FGInterface) Then
                                FGInterface.NodeIfInUcastPkts = CLng(SNMPData.Value)
                            End If
                        Catch ex As Exception
                            RaiseEvent ReturnError("Error in WalkToInterface - IfInUcastPkts ", ex.Message)
                        End Try
                    Case SNMPData.OID.StartsWith("1.3.6.1.2.1.2.2.1.12.") 'ifInNUcastPkts
                        Try
                            NodeIndex = CLng(VarStruct(VarStruct.Length - 1))
                            Dim FGInterface As SNMP_IfIndexOperationalStatus = SNMP_InterfaceList.Find(Function(S As SNMP_IfIndexOperationalStatus) S.NodeIndex = NodeIndex)
                            If Not IsNothing(FGInterface) Then
                                ' This column and the other counters store the raw count, so a
                                ' rate needs two walks and the difference of their values,
                                ' allowing for a counter that wrapped in between.
                                FGInterface.NodeIfInNUcastPkts = CLng(SNMPData.Value)
                            End If
                        Catch ex As Exception
                            RaiseEvent ReturnError("Error in WalkToInterface - IfInNUcastPkts ", ex.Message)
                        End Try
                    Case SNMPData.OID.StartsWith("1.3.6.1.2.1.2.2.1.13.") 'ifInDiscards
                        Try
                            NodeIndex = CLng(VarStruct(VarStruct.Length - 1))
                            Dim FGInterface As SNMP_IfIndexOperationalStatus = SNMP_InterfaceList.Find(Function(S As SNMP_IfIndexOperationalStatus) S.NodeIndex = NodeIndex)
                            If Not IsNothing(FGInterface) Then
                                FGInterface.NodeIfInDiscards = CLng(SNMPData.Value)
                            End If
                        Catch ex As Exception
                            RaiseEvent ReturnError("Error in WalkToInterface - IfinDiscards ", ex.Message)
                        End Try
                    Case SNMPData.OID.StartsWith("1.3.6.1.2.1.2.2.1.14.") 'ifInErrors
                        Try
                            NodeIndex = CLng(VarStruct(VarStruct.Length - 1))
                            Dim FGInterface As SNMP_IfIndexOperationalStatus = SNMP_InterfaceList.Find(Function(S As SNMP_IfIndexOperationalStatus) S.NodeIndex = NodeIndex)
                            If Not IsNothing(FGInterface) Then
                                FGInterface.NodeIfInErrors = CLng(SNMPData.Value)
                            End If
                        Catch ex As Exception
                            RaiseEvent ReturnError("Error in WalkToInterface - IfInErrors ", ex.Message)
                        End Try
                    Case SNMPData.OID.StartsWith("1.3.6.1.2.1.2.2.1.15.") 'ifInUnknownProto
                        Try
                            NodeIndex = CLng(VarStruct(VarStruct.Length - 1))
                            Dim FGInterface As SNMP_IfIndexOperationalStatus = SNMP_InterfaceList.Find(Function(S As SNMP_IfIndexOperationalStatus) S.NodeIndex = NodeIndex)
                            If Not IsNothing(FGInterface) Then
                                FGInterface.NodeIfInUnknownProtos = CLng(SNMPData.Value)
                            End If
                        Catch ex As Exception
                            RaiseEvent ReturnError("Error in WalkToInterface - IfInUnknownErrors ", ex.Message)
                        End Try
                    Case SNMPData.OID.StartsWith("1.3.6.1.2.1.2.2.1.16.") 'ifOutOctets (Int)
                        Try
                            NodeIndex = CLng(VarStruct(VarStruct.Length - 1))
                            Dim FGInterface As SNMP_IfIndexOperationalStatus = SNMP_InterfaceList.Find(Function(S As SNMP_IfIndexOperationalStatus) S.NodeIndex = NodeIndex)
                            If Not IsNothing(FGInterface) Then
                                FGInterface.NodeIfOutOctets = CLng(SNMPData.Value)
                            End If
                        Catch ex As Exception
                            RaiseEvent ReturnError("Error in WalkToInterface - IfOutOctets ", ex.Message)
                        End Try
                    Case SNMPData.OID.StartsWith("1.3.6.1.2.1.2.2.1.17.") 'ifOutUcastPkts
                        Try
                            NodeIndex = CLng(VarStruct(VarStruct.Length - 1))
                            Dim FGInterface As SNMP_IfIndexOperationalStatus = SNMP_InterfaceList.Find(Function(S As SNMP_IfIndexOperationalStatus) S.NodeIndex = NodeIndex)
                            If Not IsNothing(FGInterface) Then
                                FGInterface.NodeIfOutUcastPkts = CLng(SNMPData.Value)
                            End If
                        Catch ex As Exception
                            RaiseEvent ReturnError("Error in WalkToInterface - IfOutUcastPkts ", ex.Message)
                        End Try
                    Case SNMPData.OID.StartsWith("1.3.6.1.2.1.2.2.1.18.") 'ifOutNUcastPkts
                        Try
                            NodeIndex = CLng(VarStruct(VarStruct.Length - 1))
                            Dim FGInterface As SNMP_IfIndexOperationalStatus = SNMP_InterfaceList.Find(Function(S As SNMP_IfIndexOperationalStatus) S.NodeIndex = NodeIndex)
                            If Not IsNothing(FGInterface) Then
                                FGInterface.NodeIfOutNUcastPkts = CLng(SNMPData.Value)
                            End If
                        Catch ex As Exception
                            RaiseEvent ReturnError("Error in WalkToInterface - IfOutNUcastPkts ", ex.Message)
                        End Try
                    Case SNMPData.OID.StartsWith("1.3.6.1.2.1.2.2.1.19.") 'ifOutDiscards
                        Try
                            NodeIndex = CLng(VarStruct(VarStruct.Length - 1))
                            Dim FGInterface As SNMP_IfIndexOperationalStatus = SNMP_InterfaceList.Find(Function(S As SNMP_IfIndexOperationalStatus) S.NodeIndex = NodeIndex)
                            If Not IsNothing(FGInterface) Then
                                FGInterface.NodeIfOutDiscards = CLng(SNMPData.Value)
                            End If
                        Catch ex As Exception
                            RaiseEvent ReturnError("Error in WalkToInterface - IfOutDiscards ", ex.Message)
                        End Try
                    Case SNMPData.OID.StartsWith("1.3.6.1.2.1.2.2.1.20.") 'ifOutErrors
                        Try
                            NodeIndex = CLng(VarStruct(VarStruct.Length - 1))
                            Dim FGInterface As SNMP_IfIndexOperationalStatus = SNMP_InterfaceList.Find(Function(S As SNMP_IfIndexOperationalStatus) S.NodeIndex = NodeIndex)
                            If Not IsNothing(FGInterface) Then
                                FGInterface.NodeIfOutErrors = CLng(SNMPData.Value)
                            End If
                        Catch ex As Exception
                            RaiseEvent ReturnError("Error in WalkToInterface - IfOutErrors ", ex.Message)
                        End Try
                    Case SNMPData.OID.StartsWith("1.3.6.1.2.1.2.2.1.21.") 'ifOutQLen
                        Try
                            NodeIndex = CLng(VarStruct(VarStruct.Length - 1))
                            Dim FGInterface As SNMP_IfIndexOperationalStatus = SNMP_InterfaceList.Find(Function(S As SNMP_IfIndexOperationalStatus) S.NodeIndex = NodeIndex)
                            If Not IsNothing(FGInterface) Then
                                ' ifOutQLen is a gauge of the packets waiting in the output queue,
                                ' converted with CLng like the counters above.
                                FGInterface.NodeIfOutQlen = CLng(SNMPData.Value)
                            End If
                        Catch ex As Exception
                            RaiseEvent ReturnError("Error in WalkToInterface - IfOutQlen ", ex.Message)
                        End Try
                    Case SNMPData.OID.StartsWith("1.3.6.1.2.1.2.2.1.22.") 'ifSpecific
                        Try
                            NodeIndex = CLng(VarStruct(VarStruct.Length - 1))
                            Dim FGInterface As SNMP_IfIndexOperationalStatus = SNMP_InterfaceList.Find(Function(S As SNMP_IfIndexOperationalStatus) S.NodeIndex = NodeIndex)
                            If Not IsNothing(FGInterface) Then
                                FGInterface.NodeIfSpecific = CLng(SNMPData.Value)
                            End If
                        Catch ex As Exception
                            RaiseEvent ReturnError("Error in WalkToInterface - NodeIfSpecific ", ex.Message)
                        End Try

                End Select

            Next
            ' Fields whose rows never arrived for an interface keep their default values, so a
            ' zero cannot be told apart from a missing column.
            Return SNMP_InterfaceList
        Catch ex As Exception
            ' Any exception outside the per-column Try blocks discards every interface gathered so
            ' far and is reported through ReturnError. Such exceptions include a null WalkData or
            ' OID, or a failed parse in the ifDescr or ifType cases.
            RaiseEvent ReturnError("Error in WalkToInterface ", ex.Message)
            Return Nothing
        End Try
    End Function

End Class
