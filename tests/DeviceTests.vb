' Discovering, reading and applying through NASClient, against the stand-in with its shipped devices on a free loopback port.
Public Class DeviceTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own Segment and starts from
    ''' the devices file.
    ''' </summary>
    Private ReadOnly client As New NASClient()

    Public Sub New()
        ' Port 0 lets the system pick a free loopback port, read back through seg.Port.
        Dim seg As New NASStandIn.Segment(0, IO.Path.Combine(AppContext.BaseDirectory, "devices.txt"))
        Dim serving As New Threading.Thread(AddressOf seg.Serve)
        ' Serve never returns, so a background thread keeps it from holding the test process open.
        serving.IsBackground = True
        serving.Start()
        client.Address = Net.IPAddress.Loopback
        client.Port = seg.Port
    End Sub

    Private Function Discover() As List(Of NASDevice)
        Dim found As New List(Of NASDevice)
        client.Discover(Sub(ar) found.Add(CType(ar.AsyncState, StateObject).NDev))
        ' Waits until both shipped devices answer or five seconds pass; sorting by serial puts
        ' NAS0001 at index 0 and NAS0002 at 1.
        Threading.SpinWait.SpinUntil(Function() found.Count = 2, 5000)
        client.Close()
        Return found.OrderBy(Function(d) d.get_serial()).ToList()
    End Function

    <Fact>
    Public Sub Discover_FindsEachDeviceWithItsSettings()
        Dim found As List(Of NASDevice) = Discover()

        Assert.Equal(2, found.Count)
        Dim s As NASDevice = found(0)
        Assert.Equal("NAS0001 [00:11:22:33:44:01]", s.ToString())
        Assert.Equal("00:11:22:33:44:01", s.get_hwaddr())
        Assert.Equal(New String() {"storage1", "WORKGROUP", "192.168.1.20", "255.255.255.0", "192.168.1.1", "192.168.1.1"},
                     {s.get_hostname(), s.get_workgroup(), s.get_ip(), s.get_netmask(), s.get_gateway(), s.get_dns()})
        Assert.Equal(AddrMethod.STATICADDR, s.get_method())
        Dim d As NASDevice = found(1)
        Assert.Equal(New String() {"NAS0002", "storage2", "OFFICE", "192.168.1.57", ""},
                     {d.get_serial(), d.get_hostname(), d.get_workgroup(), d.get_ip(), d.get_dns()})
        Assert.Equal(AddrMethod.DHCPADDR, d.get_method())
    End Sub

    <Fact>
    Public Sub Apply_WithThePassword_IsShownByTheNextDiscovery()
        ' NAS0002's password is admin2, which the next test shows NAS0001 does not accept.
        Dim dev As NASDevice = Discover()(1)
        dev.set_hostname("vault7")
        dev.set_ip("10.1.2.3")
        dev.set_method(False)
        dev.set_password("admin2")

        Assert.Equal(0, client.Apply(dev).get_retval())

        ' Discover can run again after Close because it opens a new socket.
        Dim again As NASDevice = Discover()(1)
        Assert.Equal(New String() {"vault7", "10.1.2.3", ""}, {again.get_hostname(), again.get_ip(), again.get_dns()})
        Assert.Equal(AddrMethod.STATICADDR, again.get_method())
    End Sub

    <Fact>
    Public Sub Apply_WithAWrongPassword_ChangesNothing()
        Dim dev As NASDevice = Discover()(0)
        dev.set_hostname("vault7")
        dev.set_password("admin2")

        Dim answer As NASReturn = client.Apply(dev)

        Assert.NotEqual(0, answer.get_retval())
        Assert.Equal("Invalid Password", answer.ToString())
        Assert.Equal("storage1", Discover()(0).get_hostname())
    End Sub

    <Fact>
    Public Sub Apply_WithNoAnswer_ThrowsNasException()
        Dim dev As NASDevice = Discover()(0)
        dev.serial = "NAS0404"
        dev.set_password("admin1")

        Assert.Throws(Of NasException)(Function() client.Apply(dev))
    End Sub

End Class
