' Starts the stand-in for the NAS devices of one network segment: dotnet run -- <port> <devices file>
Option Strict On
Option Explicit On

Module Program
    Sub Main(ByVal args() As String)
        Dim seg As New Segment(CInt(args(0)), args(1))
        Console.WriteLine("NAS stand-in: " & seg.Count & " devices listening on udp 127.0.0.1:" & seg.Port)
        seg.Serve()
    End Sub
End Module
