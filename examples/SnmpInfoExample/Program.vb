' Reads a device with SNMP_Info and prints what a monitoring program shows of it.
' Usage: dotnet run --project examples/SnmpInfoExample -- ADDRESS COMMUNITY
Imports NSSnmpInfo

Module Program
    Sub Main(args As String())
        Dim address = args(0)
        Dim community = args(1)
        Dim info As New SNMP_Info
        Console.WriteLine("Name:     " & CStr(info.getSNMP_SysName(address, community, "").Value))
        Console.WriteLine("System:   " & CStr(info.getSNMP_SysDescr(address, community, "").Value))
        Console.WriteLine("Vendor:   " & info.getOIDName(CStr(info.getSNMP_SysObjectID(address, community, "", 1).Value)))
        Console.WriteLine("Uptime:   " & info.convertSysuptimeToStr(info.get_snmpuptime(address, community, "")))
        Dim interfaces = info.getSNMP_IfIndex2(address, community, "")
        If interfaces Is Nothing Then Return
        Console.WriteLine("Interfaces:")
        For Each i In interfaces
            Console.WriteLine(String.Format("  {0,-12} {1,15:N0} bit/s  {2}", i.NodeIfName, i.NodeSpeed, If(i.NodeOperStatus = 1, "up", "down")))
        Next
    End Sub
End Module
