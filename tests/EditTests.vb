''' <summary>
''' Checks, on a fresh NASDevice, that each setter stores a valid value readable through its getter
''' and throws NasException on an invalid one.
''' </summary>
Public Class EditTests

    ' Each setter takes a good value and rejects a bad one with NasException.
    <Fact>
    Public Sub EditSettings_ChecksEachValue()
        Dim dev As New NASDevice()

        dev.set_hostname("nas-1.home")
        Assert.Equal("nas-1.home", dev.get_hostname())
        ' A hostname may not start with a digit.
        Assert.Throws(Of NasException)(Sub() dev.set_hostname("1nas"))

        dev.set_workgroup("OFFICE")
        Assert.Equal("OFFICE", dev.get_workgroup())
        Assert.Throws(Of NasException)(Sub() dev.set_workgroup("OFF ICE"))
        Assert.Throws(Of NasException)(Sub() dev.set_workgroup("a/b"))

        dev.set_ip("10.0.0.254")
        Assert.Equal("10.0.0.254", dev.get_ip())
        Assert.Throws(Of NasException)(Sub() dev.set_ip("0.1.2.3"))
        Assert.Throws(Of NasException)(Sub() dev.set_ip("10.0.0.255"))
        Assert.Throws(Of NasException)(Sub() dev.set_ip("10.0.0"))

        dev.set_netmask("255.255.240.0")
        Assert.Equal("255.255.240.0", dev.get_netmask())
        Assert.Throws(Of NasException)(Sub() dev.set_netmask("255.255.253.0"))
        Assert.Throws(Of NasException)(Sub() dev.set_netmask("255.0.255.0"))

        dev.set_gateway("10.0.0.1")
        Assert.Equal("10.0.0.1", dev.get_gateway())
        Assert.Throws(Of NasException)(Sub() dev.set_gateway("0.0.0.1"))
        dev.set_gateway("")
        Assert.Equal("0.0.0.0", dev.get_gateway())

        dev.set_dns("10.0.0.255")
        Assert.Equal("10.0.0.255", dev.get_dns())
        Assert.Throws(Of NasException)(Sub() dev.set_dns("10.0.0.256"))
        dev.set_dns("")
        Assert.Equal("", dev.get_dns())

        ' True selects DHCP, False static addressing.
        dev.set_method(True)
        Assert.Equal(AddrMethod.DHCPADDR, dev.get_method())
        dev.set_method(False)
        Assert.Equal(AddrMethod.STATICADDR, dev.get_method())
    End Sub

End Class
