' Device stand-in: a pass_persist program for snmpd (see its snmpd.conf(5)) that serves the objects
' of a data file under one subtree and takes sets. It stands in for the Cisco IP SLA (rttMon) and
' configuration-change objects, whose TimeTicks values and row creation override lines can't give.
' Usage: PassTable DATAFILE PREFIX. A data line is "OID TYPE VALUE", TYPE as pass answers it.
Module PassTable

    ''' <summary>Orders OIDs as a walk visits them.</summary>
    Private Class OidOrder
        Implements IComparer(Of UInteger())

        Public Function Compare(x As UInteger(), y As UInteger()) As Integer Implements IComparer(Of UInteger()).Compare
            For i = 0 To Math.Min(x.Length, y.Length) - 1
                If x(i) <> y(i) Then Return x(i).CompareTo(y(i))
            Next
            Return x.Length.CompareTo(y.Length)
        End Function
    End Class

    Private ReadOnly Data As New SortedDictionary(Of UInteger(), String())(New OidOrder)
    ' rttMonCtrlAdminEntry, rttMonEchoAdminEntry, rttMonScheduleAdminEntry, rttMonReactTriggerAdminEntry:
    ' the tables whose rows rttMonCtrlAdminStatus creates (4, 5) and destroys (6).
    Private ReadOnly RowTables As String() = {".1.3.6.1.4.1.9.9.42.1.2.1.1.", ".1.3.6.1.4.1.9.9.42.1.2.2.1.", ".1.3.6.1.4.1.9.9.42.1.2.5.1.", ".1.3.6.1.4.1.9.9.42.1.2.9.1."}
    Private Const RowStatus As String = ".1.3.6.1.4.1.9.9.42.1.2.1.1.9."
    Private Const Owner As String = ".1.3.6.1.4.1.9.9.42.1.2.1.1.2."

    Function Parse(oid As String) As UInteger()
        Return oid.Split("."c, StringSplitOptions.RemoveEmptyEntries).Select(Function(a) UInteger.Parse(a)).ToArray()
    End Function

    Function Text(oid As UInteger()) As String
        Return "." & String.Join(".", oid)
    End Function

    Sub Main(args As String())
        Dim prefix = args(1)
        For Each line In IO.File.ReadAllLines(args(0))
            Dim p = line.Split(" "c, 3)
            If p.Length = 3 AndAlso ("." & p(0).TrimStart("."c)).StartsWith(prefix & ".") Then Data(Parse(p(0))) = {p(1), p(2)}
        Next
        Do
            Dim command = Console.ReadLine()
            If command Is Nothing Then Exit Do
            Select Case command
                Case "PING"
                    Console.WriteLine("PONG")
                Case "get"
                    Dim oid = Console.ReadLine()
                    Dim value As String() = Nothing
                    If Data.TryGetValue(Parse(oid), value) Then
                        Answer(Parse(oid), value)
                    ElseIf RowTables.Any(Function(t) oid.StartsWith(t)) Then
                        ' A column of a row that does not exist yet: a set may create it.
                        Answer(Parse(oid), {"integer", "0"})
                    Else
                        Console.WriteLine("NONE")
                    End If
                Case "getnext"
                    Dim oid = Parse(Console.ReadLine())
                    Dim order As New OidOrder
                    Dim [next] = Data.FirstOrDefault(Function(kv) order.Compare(kv.Key, oid) > 0)
                    If [next].Key Is Nothing Then Console.WriteLine("NONE") Else Answer([next].Key, [next].Value)
                Case "set"
                    Dim oid = Console.ReadLine()
                    Dim typeValue = Console.ReadLine().Split(" "c, 2)
                    Console.WriteLine(Assign(oid, typeValue(0), typeValue(1).Trim(""""c)))
            End Select
            Console.Out.Flush()
        Loop
    End Sub

    Sub Answer(oid As UInteger(), value As String())
        Console.WriteLine(Text(oid))
        Console.WriteLine(value(0))
        Console.WriteLine(value(1))
    End Sub

    ''' <summary>Stores a set value; rttMonCtrlAdminStatus 4 or 5 creates a row (with an empty
    ''' owner), 6 destroys the row in every table.</summary>
    Function Assign(oid As String, type As String, value As String) As String
        Dim known As String() = Nothing
        If Data.TryGetValue(Parse(oid), known) AndAlso known(0) <> type Then Return "wrong-type"
        If oid.StartsWith(RowStatus) Then
            Dim index = oid.Substring(RowStatus.Length)
            If value = "6" Then
                For Each key In Data.Keys.Where(Function(k) RowTables.Any(Function(t) Text(k).StartsWith(t) AndAlso Text(k).EndsWith("." & index))).ToList()
                    Data.Remove(key)
                Next
                Return "DONE"
            End If
            If (value = "4" OrElse value = "5") AndAlso Not Data.ContainsKey(Parse(Owner & index)) Then Data(Parse(Owner & index)) = {"string", ""}
        End If
        Data(Parse(oid)) = {type, value}
        Return "DONE"
    End Function

End Module
