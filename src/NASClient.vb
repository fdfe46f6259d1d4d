Option Strict On
Option Explicit On

''' <summary>
''' Discovers the NAS devices at Address and Port and applies a device's edited settings.
''' On a real network Address is the broadcast address.
''' </summary>
Public Class NASClient

#Region " Public Properties "
    ' UDP port the NAS devices listen on.
    Public Const DevicePort As Integer = 8097
    ' Milliseconds to wait for a device's answer to a set.
    Public Const AnswerTimeout As Integer = 2000

    Public Address As Net.IPAddress = Net.IPAddress.Broadcast
    Public Port As Integer = DevicePort

#End Region

#Region " Private Properties "

    Private sock As Net.Sockets.Socket
    Private callback As DiscoReceiveCallback

#End Region

#Region " Public Methods "

    ' Sends the query; each device that answers reaches cb, with its NASDevice in the StateObject
    ' given as ar.AsyncState, until Close.
    Public Sub Discover(ByVal cb As DiscoReceiveCallback)
        Dim q As DagentQuery

        q.opr = Operation.QUERY
        q.ifindex = 0
        callback = cb
        sock = OpenSocket()
        sock.SendTo(q.Serialize(), New Net.IPEndPoint(Address, Port))
        BeginReceive()

    End Sub

    Public Sub Close()
        sock.Close()
    End Sub

    ' Sends the device's settings with its password and returns the device's answer.
    Public Function Apply(ByVal dev As NASDevice) As NASReturn
        Dim s As DagentSet
        Dim answer(39) As Byte

        s.opr = Operation.SETIT
        s.serial = dev.get_serial()
        s.hostname = dev.get_hostname()
        s.workgroup = dev.get_workgroup()
        s.password = dev.get_password()
        s.method = dev.get_method()
        s.ip = Net.IPAddress.Parse(dev.get_ip())
        s.netmask = Net.IPAddress.Parse(dev.get_netmask())
        s.gateway = Net.IPAddress.Parse(dev.get_gateway())
        s.dns = Net.IPAddress.Parse(If(dev.get_dns() = "", "0.0.0.0", dev.get_dns()))

        Using setSock As Net.Sockets.Socket = OpenSocket()
            setSock.ReceiveTimeout = AnswerTimeout
            setSock.SendTo(s.Serialize(), New Net.IPEndPoint(Address, Port))
            Try
                setSock.Receive(answer)
            Catch e As Net.Sockets.SocketException
                Throw (New NasException("No answer from " & dev.ToString() & " : check that the device is on and reachable"))
            End Try
        End Using

        Return New NASReturn(answer)

    End Function

#End Region

    Private Function OpenSocket() As Net.Sockets.Socket
        Dim s As New Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Dgram, Net.Sockets.ProtocolType.Udp)
        s.EnableBroadcast = True
        Return s
    End Function

    Private Sub BeginReceive()
        Dim state As New StateObject
        Dim remote As Net.EndPoint = New Net.IPEndPoint(Net.IPAddress.Any, 0)

        state.workSocket = sock
        sock.BeginReceiveFrom(state.buffer, 0, StateObject.BufferSize, Net.Sockets.SocketFlags.None, remote, New AsyncCallback(AddressOf ReceiveCallback), state)

    End Sub

    ' An AsyncCallback, and the same IAsyncResult goes on to the caller's DiscoReceiveCallback.
    Private Sub ReceiveCallback(ByVal ar As IAsyncResult)
        Dim state As StateObject = CType(ar.AsyncState, StateObject)
        Dim remote As Net.EndPoint = New Net.IPEndPoint(Net.IPAddress.Any, 0)

        Try
            state.workSocket.EndReceiveFrom(ar, remote)
            If CType(BitConverter.ToInt32(state.buffer, 0), Operation) = Operation.REPLY Then
                state.NDev = New NASDevice(state.buffer)
                callback(ar)
            End If
            BeginReceive()
        Catch e As ObjectDisposedException
            ' Closed by the caller: discovery is over.
        Catch e As Net.Sockets.SocketException
        End Try

    End Sub

End Class
