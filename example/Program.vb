' Lists the NAS devices at <address> <port>, or applies name=value settings to the one with <serial>.
Option Strict On
Option Explicit On

Module Program
    ''' <summary>
    ''' Found adds to this list from the socket's receive callback, and Main reads it only after the
    ''' two-second wait and Close.
    ''' </summary>
    Private devices As New List(Of NASDevice)

    Sub Main(ByVal args() As String)
        Dim client As New NASClient()
        client.Address = Net.IPAddress.Parse(args(0))
        client.Port = CInt(args(1))

        ' Discovery is asynchronous: each answering device reaches Found until Close, so the
        ' two-second sleep is the whole window for collecting devices.
        client.Discover(AddressOf Found)
        Threading.Thread.Sleep(2000)
        client.Close()

        ' Without both a serial and a password after address and port, only the listing is
        ' printed.
        If args.Length < 4 Then
            For Each dev As NASDevice In devices
                Console.WriteLine("{0} {1} {2} {3} ip={4} netmask={5} gateway={6} dns={7}", dev, dev.get_hostname(), dev.get_workgroup(), dev.get_method(), dev.get_ip(), dev.get_netmask(), dev.get_gateway(), dev.get_dns())
            Next
            Return
        End If

        Dim target As NASDevice = devices.Find(Function(d) d.get_serial() = args(2))
        If target Is Nothing Then
            Console.WriteLine("No device answered with serial " & args(2))
            Return
        End If
        Try
            For Each setting As String In args.Skip(4)
                Dim value As String = setting.Substring(setting.IndexOf("="c) + 1)
                Select Case setting.Substring(0, Math.Max(setting.IndexOf("="c), 0))
                    Case "hostname" : target.set_hostname(value)
                    Case "workgroup" : target.set_workgroup(value)
                    Case "ip" : target.set_ip(value)
                    Case "netmask" : target.set_netmask(value)
                    Case "gateway" : target.set_gateway(value)
                    Case "dns" : target.set_dns(value)
                    ' CBool("true") selects DHCP, CBool("false") static addressing.
                    Case "dhcp" : target.set_method(CBool(value))
                    Case Else : Throw New NasException("Unknown setting " & setting)
                End Select
            Next
            target.set_password(args(3))
            Dim answer As NASReturn = client.Apply(target)
            ' A retval of 0 is success.
            Console.WriteLine(If(answer.get_retval() = 0, "OK", answer.ToString()))
        Catch e As NasException
            Console.WriteLine(e.Message)
        End Try
    End Sub

    ' Called once for each device that answers.
    Private Sub Found(ByVal ar As IAsyncResult)
        devices.Add(CType(ar.AsyncState, StateObject).NDev)
    End Sub
End Module
