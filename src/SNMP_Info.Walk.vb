' Walks an SNMP agent's MIB subtree with repeated GetNext requests and returns one SNMP_Walk_Data
' row (OID, syntax name, value as text) per varbind. Walk starts at the fixed OID 1.3.6 and writes
' setup failures to the console. Walk2 takes the start OID, port and timeout from the caller and
' reports every failure through the ReturnError event. Both set the shared SnmpTarget defaults
' before opening a session, so the last call's values stay in force for any later use. A failure
' during the walk returns the rows collected so far, or Nothing when there are none.
Imports Org.Snmp.Snmp_pp
Imports FGGeneral

Partial Public Class SNMP_Info

#Region "Snmp_Functions"

	''' <summary>
	''' version selects SNMP v1, v2 or v3; any other number leaves ver at its enum default.
	''' </summary>
	Public Function Walk(ByVal ip As String, ByVal community As String, version As Integer) As SNMPWalkCollection
		'version = 1, 2 or 3

		Try
			' After the loop below, dic holds "1.3.6"->"system", Oid(1.3.6)->"system" and
			' "system"->Oid(1.3.6); only the "system" entry is read later.
			Dim dic As New Hashtable
			Dim Key As Object
			dic.Add("1.3.6", "system")

			Dim CompleteTable = New SNMPWalkCollection()

			' The keys of a clone are enumerated because adding to a Hashtable while enumerating
			' its own Keys throws.
			For Each key In CType(dic.Clone(), Hashtable).Keys
				Dim val = dic(key)
				Dim tempKey As New Oid(key.ToString())
				dic.Add(tempKey, val)
				dic.Add(val, tempKey)
			Next

			'set default Timeout and Reties
			SnmpTarget.DefaultTimeout = 5000
			' These are set on the type, not on this target, so 5000 and 2 remain the defaults
			' after this call returns.
			SnmpTarget.DefaultRetries = 2

			' FirstPass is never set to False in this method, so every response goes through the
			' conversion below.
			Dim FirstPass As Boolean = True
			Using snmp = New Org.Snmp.Snmp_pp.Snmp(False)
				Try
					Dim target As New UdpAddress(ip)
					Dim ver As SnmpVersion
					If version = 1 Then
						ver = SnmpVersion.Ver1
					ElseIf version = 2 Then
						ver = SnmpVersion.Ver2
					ElseIf version = 3 Then
						ver = SnmpVersion.Ver3
					End If
					' The same community string fills both community arguments.
					Dim ctarget As New CTarget(target, ver, community, community)
					' Lookup by name yields the Oid built from "1.3.6" above; it is also the
					' prefix that ends the walk.
					Dim oid2 As Oid = dic.Item("system")
					Dim vb As New Vb(oid2)
					' GetNext returns the first varbind after the given OID, so the walk reports
					' what follows the start OID, not the start OID itself.
					Dim pdu As New Pdu(PduType.GetNext, vb)

					Do
						' An exception from this request ends the walk in the Catch below, keeping
						' the rows gathered so far.
						Dim p As Pdu = snmp.Invoke(pdu, ctarget)

						'Check First Pass for paging of elements required to  get correct walk returns.
						If FirstPass Then
							' Only the first varbind is read, since each request carries a single
							' varbind.
							Dim resultPair = p.Vbs(0)
							If IsNothing(resultPair.Value) = False Then
								Dim typ As SnmpSyntax = resultPair.Value
								Dim val As Object = Nothing
								' A failed cast inside a case leaves val as Nothing, and syntaxes
								' with empty cases are stored with no value.
								Select Case typ.SmiSyntax
									Case SmiSyntax.OctetString
										' Every octet string stops at this first case and keeps no value; the
										' OctetString case further down is reached by UInteger32 only.
									Case SmiSyntax.Counter32
										Try
											Dim x As Counter32 = typ
											val = x.ValueAsInt64
										Catch ex As Exception

										End Try
									Case SmiSyntax.Counter64
										Try
											Dim x As Counter64 = typ
											val = x.ValueAsInt64
										Catch ex As Exception

										End Try
									Case SmiSyntax.Gauge32
										Try
											Dim x As Gauge32 = typ
											val = x.ValueAsInt64
										Catch ex As Exception

										End Try
									Case SmiSyntax.Integer
										Try

											Dim x As SnmpInt32 = typ
											val = x.Value
										Catch ex As Exception

										End Try

									Case SmiSyntax.IpAddress
										Try
											Dim x As IpAddress = typ
											val = x.ToString
										Catch ex As Exception

										End Try

									Case SmiSyntax.OctetString, SmiSyntax.UInteger32
										Try
											Dim oct As OctetStr = typ

											Dim bSplitHex As Boolean

											' bSplitHex ends True only if some byte is a control
											' character other than LF (10) or CR (13), because the
											' loop stops at the first such byte; an empty byte
											' array stays False and goes to ToString.
											For Each diBytes As Byte In oct.Bytes
												If diBytes < 32 And diBytes <> 10 And diBytes <> 13 Then
													bSplitHex = True
													Exit For
												Else
													bSplitHex = False
												End If
											Next diBytes
											' Bytes become two-digit upper-case hex joined by
											' colons: bytes 0, 26, 255 give "00:1A:FF:", and the
											' trailing colon is cut off two lines down.
											If bSplitHex Then
												Dim x As String
												For Each bByte As Byte In oct.Bytes
													x = Hex(bByte)
													If x.Length <> 2 Then
														x = "0" + x
													End If
													val = val & x & ":"
												Next

												val = CType(val, String)
												If Len(val) > 0 Then val = Left(val, Len(val) - 1)
											Else
												val = oct.ToString
											End If
										Catch ex As Exception

										End Try
									Case SmiSyntax.TimeTicks
										Try
											Dim x As TimeTicks = typ
											val = x.ValueAsInt64
										Catch ex As Exception

										End Try
									Case SmiSyntax.ObjectIdentifier
										Try
											Dim x As Oid = typ

											val = x.ToString

										Catch ex As Exception

										End Try
									Case SmiSyntax.SMI_BINARY
									Case SmiSyntax.Opaque
									Case SmiSyntax.Null
									Case SmiSyntax.SMI_VOID
								End Select
								' Numbers become their string form here; a val left as Nothing
								' stays Nothing, so such rows carry no value.
								val = CType(val, String)

								Dim newWalkData As New SNMP_Walk_Data
								newWalkData.OID = resultPair.Oid.ToString()
								newWalkData.DataType = typ.SmiSyntax.ToString
								newWalkData.Value = val
								CompleteTable.Add(newWalkData)

								' The endOfMibView row has already been added, so the last row can
								' carry that syntax name.
								If typ.SmiSyntax = SmiSyntax.endOfMibView Then
									Exit Do
								End If
							End If
						End If
						' The prefix check comes after the row was stored, so the first OID past
						' the subtree is still in the result; a reply with no value adds no row
						' but the walk goes on.
						vb = p(0)
						Dim myOid As Oid = vb.Oid
						If Not myOid.StartsWith(oid2) Then
							Exit Do
						End If
						' Building the next request from the returned varbind moves GetNext past
						' it on the following pass.
						pdu = pdu.Clone(vb)
					Loop
					Walk = CompleteTable
				Catch ex As Exception
					RaiseEvent ReturnError("Walk", "Error : " & ex.Message.ToString)
					' ReturnError has already carried the message; partial rows are kept rather
					' than discarded.
					If CompleteTable.Count > 0 Then
						Walk = CompleteTable
					Else
						Walk = Nothing
					End If
				End Try
			End Using
		Catch ex As SnmpException
			' Reached by failures outside the inner Try, such as building the table or creating or
			' disposing the session; these go to the console, not to ReturnError.
			Console.WriteLine("SnmpException:" & vbCrLf & "status : " & ex.ErrorStatus & vbCrLf & "index  : " & ex.ErrorIndex & vbCrLf & "message: " & ex.Message)
			Walk = Nothing
		Catch ex As Exception
			Console.WriteLine(ex)
			Walk = Nothing
		End Try
	End Function
	''' <summary>
	''' Same walk as Walk, from the caller's OID, with the port and timeout set by the caller.
	''' Failures are reported through ReturnError instead of the console.
	''' </summary>
	Public Function Walk2(ByVal ip As String, ByVal community As String, OID As String, version As Integer, Timeout As Integer, Optional Port As Integer = 161) As List(Of SNMP_Walk_Data)
		'version = 1, 2 or 3

		Try
			' ReturnError is raised on every call, even on a normal start, with "Starting" as the
			' message.
			RaiseEvent ReturnError("Walk2", "Starting")
			Dim CompleteTable As New List(Of SNMP_Walk_Data)

			'set default Timeout and Reties
			SnmpTarget.DefaultTimeout = Timeout 'default should be 2000
			' The caller's timeout overwrites the shared default and stays in effect after this
			' call returns.
			SnmpTarget.DefaultRetries = 2

			Dim FirstPass As Boolean = True
			Using snmp = New Org.Snmp.Snmp_pp.Snmp(False)
				Try
					' Port defaults to 161, the standard SNMP agent port.
					Dim target As New UdpAddress(ip, Port)
					Dim ver As SnmpVersion
					If version = 1 Then
						ver = SnmpVersion.Ver1
					ElseIf version = 2 Then
						ver = SnmpVersion.Ver2
					ElseIf version = 3 Then
						ver = SnmpVersion.Ver3
					End If
					Dim ctarget As New CTarget(target, ver, community, community)

					' The caller's start OID is also the prefix whose end stops the walk.
					Dim oid2 As Oid = New Oid(OID)
					Dim vb As New Vb(oid2)
					Dim pdu As New Pdu(PduType.GetNext, vb)

					Do
						Dim p As Pdu = snmp.Invoke(pdu, ctarget)

						'Check First Pass for paging of elements required to  get correct walk returns.
						If FirstPass Then
							Dim resultPair = p.Vbs(0)
							If IsNothing(resultPair.Value) = False Then
								Dim typ As SnmpSyntax = resultPair.Value
								Dim val As Object = Nothing
								Select Case typ.SmiSyntax
									Case SmiSyntax.OctetString
										' Every octet string stops at this first case and keeps no value; the
										' OctetString case further down is reached by UInteger32 only.
									Case SmiSyntax.Counter32
										Try
											Dim x As Counter32 = typ
											val = x.ValueAsInt64
										Catch ex As Exception

										End Try
									Case SmiSyntax.Counter64
										Try
											Dim x As Counter64 = typ
											val = x.ValueAsInt64
										Catch ex As Exception

										End Try
									Case SmiSyntax.Gauge32
										Try
											Dim x As Gauge32 = typ
											val = x.ValueAsInt64
										Catch ex As Exception

										End Try
									Case SmiSyntax.Integer
										Try

											Dim x As SnmpInt32 = typ
											val = x.Value
										Catch ex As Exception

										End Try

									Case SmiSyntax.IpAddress
										Try
											Dim x As IpAddress = typ
											val = x.ToString
										Catch ex As Exception

										End Try

									Case SmiSyntax.OctetString, SmiSyntax.UInteger32
										Try
											Dim oct As OctetStr = typ

											Dim bSplitHex As Boolean

											For Each diBytes As Byte In oct.Bytes
												If diBytes < 32 And diBytes <> 10 And diBytes <> 13 Then
													bSplitHex = True
													Exit For
												Else
													bSplitHex = False
												End If
											Next diBytes
											If bSplitHex Then
												Dim x As String
												For Each bByte As Byte In oct.Bytes
													x = Hex(bByte)
													If x.Length <> 2 Then
														x = "0" + x
													End If
													val = val & x & ":"
												Next

												val = CType(val, String)
												If Len(val) > 0 Then val = Left(val, Len(val) - 1)
											Else
												val = oct.ToString
											End If
										Catch ex As Exception

										End Try
									Case SmiSyntax.TimeTicks
										Try
											Dim x As TimeTicks = typ
											val = x.ValueAsInt64
										Catch ex As Exception

										End Try
									Case SmiSyntax.ObjectIdentifier
										Try
											Dim x As Oid = typ

											val = x.ToString

										Catch ex As Exception

										End Try
									Case SmiSyntax.SMI_BINARY
									Case SmiSyntax.Opaque
									Case SmiSyntax.Null
									Case SmiSyntax.SMI_VOID
								End Select
								val = CType(val, String)


								Dim newWalkData As New SNMP_Walk_Data
								newWalkData.OID = resultPair.Oid.ToString()
								newWalkData.DataType = typ.SmiSyntax.ToString
								newWalkData.Value = val
								CompleteTable.Add(newWalkData)

								If typ.SmiSyntax = SmiSyntax.endOfMibView Then
									Exit Do
								End If
							End If
						End If
						vb = p(0)
						Dim myOid As Oid = vb.Oid
						' As in Walk, the row for the first OID past the prefix is already in
						' CompleteTable when this check exits.
						If Not myOid.StartsWith(oid2) Then
							Exit Do
						End If
						pdu = pdu.Clone(vb)
					Loop
					Walk2 = CompleteTable
				Catch ex As Exception
					RaiseEvent ReturnError("Walk2", "Error : " & ex.Message.ToString)
					' As in Walk, partial rows are returned after an error.
					If CompleteTable.Count > 0 Then
						Walk2 = CompleteTable
					Else
						Walk2 = Nothing
					End If
				End Try
			End Using
		Catch ex As SnmpException
			' Failures outside the inner Try also go through ReturnError here, always with Nothing
			' as the result.
			RaiseEvent ReturnError("Walk2", "Error SNMP Exception : " & ex.Message.ToString)
			Walk2 = Nothing
		Catch ex As Exception
			RaiseEvent ReturnError("Walk2", "Error : " & ex.Message.ToString)
			Walk2 = Nothing
		End Try
	End Function

#End Region
End Class
