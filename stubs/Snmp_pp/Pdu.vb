' Stand-in for the SNMP++ .NET wrapper (Org.Snmp.Snmp_pp), which can't be had here: variable
' bindings and PDUs.
Namespace Org.Snmp.Snmp_pp

    Public Class Vb
        Public ReadOnly Property Oid As Oid
        Public Property Value As SnmpSyntax

        Public Sub New(oid As Oid)
            Me.New(oid, New NullValue(SmiSyntax.Null))
        End Sub

        Public Sub New(oid As Oid, value As SnmpSyntax)
            Me.Oid = oid
            Me.Value = value
        End Sub

        Public Overrides Function ToString() As String
            Return Oid.ToString() & " = " & Value.ToString()
        End Function
    End Class

    ''' <summary>The bindings of a PDU: indexes like an array, offers Item and converts to Vb().</summary>
    Public Class VbList
        Private ReadOnly Items As Vb()

        Friend Sub New(items As Vb())
            Me.Items = items
        End Sub

        Default Public ReadOnly Property Item(index As Integer) As Vb
            Get
                Return Items(index)
            End Get
        End Property

        Public Shared Widening Operator CType(list As VbList) As Vb()
            Return list.Items
        End Operator
    End Class

    Public Class Pdu
        Public ReadOnly Property Type As PduType
        Friend ReadOnly Bindings As Vb()
        Public Property SecurityLevel As SecurityLevel

        Public Sub New(type As PduType, oid As Oid)
            Me.New(type, New Vb(oid))
        End Sub

        Public Sub New(type As PduType, vb As Vb)
            Me.New(type, New Vb() {vb})
        End Sub

        ''' <summary>Empty slots (Nothing) are left out of the request.</summary>
        Public Sub New(type As PduType, vbs As Vb())
            Me.Type = type
            Bindings = vbs
        End Sub

        Public ReadOnly Property Vbs As VbList
            Get
                Return New VbList(Bindings)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return Bindings.Length
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As Vb
            Get
                Return Bindings(index)
            End Get
        End Property

        ''' <summary>A PDU of the same type and security level with other bindings, as a walk's next step.</summary>
        Public Function Clone(vb As Vb) As Pdu
            Return Clone(New Vb() {vb})
        End Function

        Public Function Clone(vbs As Vb()) As Pdu
            Return New Pdu(Type, vbs) With {.SecurityLevel = SecurityLevel}
        End Function
    End Class

End Namespace
