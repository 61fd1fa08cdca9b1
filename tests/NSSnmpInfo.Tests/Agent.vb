Imports System.IO

' The tests share one agent, and some write to it, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Where the device stand-in (stubs/agent) answers, and this machine's own facts that its
''' standard objects are checked against.</summary>
Module Agent
    Public Const Ip As String = "127.0.0.1"
    ''' <summary>A loopback address where nothing listens on port 161.</summary>
    Public Const Silent As String = "127.0.0.2"
    Public Const Read As String = "public"
    Public Const Write As String = "private"

    Function Cred(Optional version As Integer = 1) As DeviceCredential
        Return New DeviceCredential With {.CommunityRead = Read, .CommunityWrite = Write, .ProtocolVersion = version, .Timeout = 3000}
    End Function

    ''' <summary>ifIndex to name of this machine's interfaces.</summary>
    Function Interfaces() As SortedDictionary(Of Integer, String)
        Dim result As New SortedDictionary(Of Integer, String)
        For Each folder In Directory.GetDirectories("/sys/class/net")
            result.Add(CInt(File.ReadAllText(Path.Combine(folder, "ifindex")).Trim()), Path.GetFileName(folder))
        Next
        Return result
    End Function

    Function LoopbackIndex() As Integer
        Return Interfaces().First(Function(i) i.Value = "lo").Key
    End Function

    ''' <summary>A /proc/meminfo field in kB.</summary>
    Function MemInfoKb(field As String) As Long
        Dim line = File.ReadAllLines("/proc/meminfo").First(Function(l) l.StartsWith(field & ":"))
        Return CLng(line.Split(" "c, StringSplitOptions.RemoveEmptyEntries)(1))
    End Function
End Module
