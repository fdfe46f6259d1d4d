''' <summary>
''' Holds one device's settings and moves them between a raw reply buffer and validated user input.
''' The byte-array constructor reads fields at fixed offsets: opr at 0, serial at 4–35, hostname at
''' 36–99, workgroup at 100–147, method at 148–151, hardware address at 152–157 and four IPv4
''' addresses at 160–175. The set_ methods check text with a regular expression plus per-octet range
''' rules, and they throw NasException on rejection, leaving the field unchanged. The get_ methods
''' format the stored fields, and the address getters need their address decoded or set first.
''' </summary>
Public Class NASDevice

#Region " Public Properties "
    Public serial As String

#End Region

#Region " Private Properties "

    Private opr As Operation
    Private hostname As String = "MicroNASTest"
    Private workgroup As String
    ''' <summary>
    ''' Stays all 0xFF until the byte-array constructor replaces it, so ToString on a parameterless
    ''' instance shows FF:FF:FF:FF:FF:FF.
    ''' </summary>
    Private hwaddr() As Byte = {&HFF, &HFF, &HFF, &HFF, &HFF, &HFF}
    Private method As AddrMethod
    Private ip As Net.IPAddress
    Private netmask As Net.IPAddress
    Private gateway As Net.IPAddress
    Private dns As Net.IPAddress
    Private password As String

    ''' <summary>
    ''' Only serial is set here; ip, netmask, gateway and dns stay Nothing, and their getters throw
    ''' until the matching setter runs.
    ''' </summary>
    Public Sub New()
        serial = "WG302"

    End Sub
    ''' <summary>
    ''' b must hold at least 158 bytes, or an Array.Copy outside the Try throws. With fewer than 176
    ''' bytes the address reads fail inside the Try, which only logs, so some addresses stay
    ''' Nothing.
    ''' </summary>
    Public Sub New(ByRef b() As Byte)

        Dim oprBytes(3), serialBytes(31), hostnameBytes(63), workgroupBytes(47), methodBytes(3) As Byte

        Array.Copy(b, 0, oprBytes, 0, 4)
        opr = CType(BitConverter.ToInt32(oprBytes, 0), Operation)

        ' The stored opr comes from b(0) alone and replaces the 32-bit value read just above; on a
        ' little-endian machine the two agree when bytes 1 to 3 are zero.
        opr = CType(b(0), Operation)
        Array.Copy(b, 4, serialBytes, 0, 32)
        serial = ByteArrayToString(serialBytes)

        Array.Copy(b, 36, hostnameBytes, 0, 64)
        hostname = ByteArrayToString(hostnameBytes)

        Array.Copy(b, 100, workgroupBytes, 0, 48)
        workgroup = ByteArrayToString(workgroupBytes)

        Array.Copy(b, 148, methodBytes, 0, 4)
        ' Offset 148 and BitConverter byte order match where DagentSet.Serialize places method.
        method = CType(BitConverter.ToInt32(methodBytes, 0), AddrMethod)

        ' A fresh 6-byte array replaces the default, and bytes 158 and 159 are never read.
        hwaddr = New Byte(5) {}
        Array.Copy(b, 152, hwaddr, 0, 6)

        Try
            ' Each octet is rebuilt as decimal text and parsed. A byte is always 0–255, so the
            ' only failure is b being too short, which is caught below.
            ip = Net.IPAddress.Parse(CStr(b(160)) & "." & CStr(b(161)) & "." & CStr(b(162)) & "." & CStr(b(163)))
            netmask = Net.IPAddress.Parse(CStr(b(164)) & "." & CStr(b(165)) & "." & CStr(b(166)) & "." & CStr(b(167)))
            gateway = Net.IPAddress.Parse(CStr(b(168)) & "." & CStr(b(169)) & "." & CStr(b(170)) & "." & CStr(b(171)))
            dns = Net.IPAddress.Parse(CStr(b(172)) & "." & CStr(b(173)) & "." & CStr(b(174)) & "." & CStr(b(175)))
        Catch e As Exception
            Console.WriteLine("Error Create IP Information")
        End Try

    End Sub
    Public Function get_serial() As String
        Return serial

    End Function
    Public Function get_hostname() As String
        Return hostname

    End Function
    Public Function get_workgroup() As String
        Return workgroup

    End Function
    Public Function get_hwaddr() As String
        ' Prints six upper-case two-digit hex bytes, so 0x0A prints as 0A, not A.
        Return String.Format("{0}:{1}:{2}:{3}:{4}:{5}", hwaddr(0).ToString("X2"), hwaddr(1).ToString("X2"), hwaddr(2).ToString("X2"), hwaddr(3).ToString("X2"), hwaddr(4).ToString("X2"), hwaddr(5).ToString("X2"))

    End Function
    Public Function get_ip() As String
        Return ip.ToString

    End Function
    Public Function get_netmask() As String
        Return netmask.ToString

    End Function
    Public Function get_gateway() As String
        Return gateway.ToString

    End Function
    Public Function get_dns() As String
        If dns.ToString = "0.0.0.0" Then
            Return ""
        End If
        Return dns.ToString

    End Function
    Public Function get_password() As String
        Return password

    End Function
    Public Function get_method() As AddrMethod
        Return method

    End Function

#End Region

#Region " Public Methods "

    Public Function set_hostname(ByRef h As String) As String

        ' The pattern needs a leading letter and at least one more word character, dot or hyphen:
        ' "a" fails and "nas-1.lan" passes.
        Dim r As New System.Text.RegularExpressions.Regex("^[a-zA-Z][\w\.-]+$")
        Dim m As System.Text.RegularExpressions.Match

        m = r.Match(h)

        If (m.Success) Then
            hostname = h
        Else
            Throw (New NasException("Invalid Hostname Specified" & vbCrLf & "Hostnames must contain only alphanumeric characters, begining with a letter"))
        End If

    End Function

    Public Function set_workgroup(ByRef h As String) As String

        ' Rejects the name if any listed punctuation or whitespace occurs anywhere in it; an empty
        ' name passes and is stored.
        Dim r As New System.Text.RegularExpressions.Regex("[\/\\\[\]\""\:\;\|\<\>\+\=\,\?\*\s]")
        Dim m As System.Text.RegularExpressions.Match

        m = r.Match(h)

        If (m.Success) Then
            Throw (New NasException("Invalid Workgroup Name Specified" & vbCrLf & "Workgroups cannot contain spaces or the following characters: /\[]" & ChrW(34) & ":;|<>+=,?*"))
        Else
            workgroup = h

        End If

    End Function
    Public Function set_password(ByRef h As String) As String
        ' VB treats Nothing as equal to "", so both Nothing and an empty string store "".
        If h = Nothing Then
            password = ""
        Else
            password = h
        End If
    End Function

    Public Function set_ip(ByRef val As String) As String


        ' The pattern admits four groups of one to three digits, so an octet can reach 999; the
        ' loop below enforces the real range.
        Dim r As New System.Text.RegularExpressions.Regex("^([\d]{1,3})\.([\d]{1,3})\.([\d]{1,3})\.([\d]{1,3})$")
        Dim m As System.Text.RegularExpressions.Match
        Dim i, j As Integer
        Dim c As System.Text.RegularExpressions.CaptureCollection
        Dim e As Integer

        m = r.Match(val)

        If Not (m.Success) Then
            Throw (New NasException("Invalid IP Address : Enter IP Addresses in dot-quad notation"))
        End If

        ' Group 0 is the whole match, at least seven characters long, so the e < 4 test skips it.
        ' Index Groups.Count lies past the last group, and its empty Value ends the loop.
        For i = 0 To m.Groups.Count
            If m.Groups(i).Value = "" Then
                Exit For
            End If

            c = m.Groups(i).Captures

            For j = 0 To c.Count - 1
                e = c(j).Length


                If e < 4 Then

                    If (CDbl(c(j).Value) > 254) Or (CDbl(c(j).Value) < 0) Then
                        Throw (New NasException("Invalid IP Address : Enter a valid IP Addresses in dot-quad notation"))
                    End If

                    If i = 1 And CDbl(c(j).Value) < 1 Then
                        Throw (New NasException("Invalid IP Address : Enter a valid IP Addresses in dot-quad notation"))
                    End If

                End If
            Next
        Next

        ip = Net.IPAddress.Parse(val)

    End Function
    Public Function set_netmask(ByRef val As String) As String
        Dim lastval As Integer
        Dim valid As Short

        Dim r As New System.Text.RegularExpressions.Regex("^([\d]{1,3})\.([\d]{1,3})\.([\d]{1,3})\.([\d]{1,3})$")
        Dim m As System.Text.RegularExpressions.Match
        Dim i, j As Integer
        Dim c As System.Text.RegularExpressions.CaptureCollection
        Dim e As Integer

        m = r.Match(val)

        If Not (m.Success) Then
            Throw (New NasException("Invalid Subnet Mask : Enter Subnet Mask in dot-quad notation"))
        End If

        i = 0
        ' lastval starts at 255, so the first octet only needs to be a legal mask byte.
        lastval = 255

        While m.Groups(i).Value <> ""

            c = m.Groups(i).Captures
            For j = 0 To c.Count - 1
                e = c(j).Length

                If e < 4 Then

                    If (CDbl(c(j).Value) > 255) Or (CDbl(c(j).Value) < 0) Then
                        Throw (New NasException("Invalid Subnet Mask : Enter a valid Subnet Mask in dot-quad notation"))
                    End If

                    ' The only legal mask octets are the nine byte values whose set bits are all
                    ' contiguous from the top.
                    If (CDbl(c(j).Value) = 255) Or (CDbl(c(j).Value) = 254) Or (CDbl(c(j).Value) = 252) Or (CDbl(c(j).Value) = 248) Or (CDbl(c(j).Value) = 240) Or (CDbl(c(j).Value) = 224) Or (CDbl(c(j).Value) = 192) Or (CDbl(c(j).Value) = 128) Or (CDbl(c(j).Value) = 0) Then
                        valid = 0
                    Else
                        Throw (New NasException("Invalid Subnet Mask : Enter a valid Subnet Mask in dot-quad notation"))

                    End If
                    If lastval < CDbl(c(j).Value) Or (lastval < 255 And CDbl(c(j).Value) <> 0) Then
                        Throw (New NasException("Invalid Subnet Mask : Enter a valid Subnet Mask in dot-quad notation"))
                    End If

                    lastval = CInt(c(j).Value)

                End If
            Next
            i += 1
        End While

        netmask = Net.IPAddress.Parse(val)

    End Function
    Public Function set_gateway(ByRef val As String) As String


        ' Empty input means no gateway and is stored as 0.0.0.0.
        If val = "" Then
            gateway = Net.IPAddress.Parse("0.0.0.0")
            Return ""
        End If

        Dim r As New System.Text.RegularExpressions.Regex("^([\d]{1,3})\.([\d]{1,3})\.([\d]{1,3})\.([\d]{1,3})$")
        Dim m As System.Text.RegularExpressions.Match

        Dim i, j As Integer
        Dim c As System.Text.RegularExpressions.CaptureCollection
        Dim e As Integer
        Dim leadingZero As Boolean


        m = r.Match(val)

        If Not (m.Success) Then
            Throw (New NasException("Invalid Gateway : Enter Gateway in dot-quad notation"))
        End If

        leadingZero = False
        i = 0
        While m.Groups(i).Value <> ""

            c = m.Groups(i).Captures
            For j = 0 To c.Count - 1
                e = c(j).Length

                If e < 4 Then
                    ' Each octet must be 1–254 or exactly 0.
                    If (CDbl(c(j).Value) > 254) Or (CDbl(c(j).Value) < 1) Then
                        If Not (CDbl(c(j).Value) = 0) Then
                            Throw (New NasException("Invalid Gateway : Enter a valid Gateway in dot-quad notation"))
                        End If
                    End If

                    If leadingZero And Not (CDbl(c(j).Value) = 0) Then
                        Throw (New NasException("Invalid Gateway : Enter a valid Gateway in dot-quad notation"))
                    End If

                    If Not CDbl(c(j).Value) = 0 Then
                        leadingZero = False
                    End If

                    If i = 1 And CDbl(c(j).Value) = 0 Then
                        leadingZero = True
                    End If

                End If
            Next
            i += 1
        End While


        gateway = Net.IPAddress.Parse(val)

    End Function
    Public Function set_dns(ByRef val As String) As String

        ' Empty input clears the DNS server to 0.0.0.0.
        If val = "" Then
            dns = Net.IPAddress.Parse("0.0.0.0")
            Return ""
        End If


        Dim r As New System.Text.RegularExpressions.Regex("^([\d]{1,3})\.([\d]{1,3})\.([\d]{1,3})\.([\d]{1,3})$")
        Dim m As System.Text.RegularExpressions.Match
        Dim i, j As Integer
        Dim c As System.Text.RegularExpressions.CaptureCollection
        Dim e As Integer

        m = r.Match(val)
        If Not (m.Success) Then
            Throw (New NasException("Invalid DNS Address : Enter DNS Address in dot-quad notation"))
        End If

        i = 0
        While m.Groups(i).Value <> ""

            c = m.Groups(i).Captures
            For j = 0 To c.Count - 1
                e = c(j).Length

                If e < 4 Then

                    If (CDbl(c(j).Value) > 255) Or (CDbl(c(j).Value) < 0) Then
                        Throw (New NasException("Invalid DNS Address : Enter a valid DNS Address in dot-quad notation"))
                    End If

                End If
            Next
            i += 1
        End While

        dns = Net.IPAddress.Parse(val)

    End Function
    ''' <summary>
    ''' True selects DHCPADDR and False selects STATICADDR; the stored addresses are kept either
    ''' way.
    ''' </summary>
    Public Function set_method(ByRef dhcp As Boolean) As Operation

        If dhcp = True Then
            method = AddrMethod.DHCPADDR
        Else
            method = AddrMethod.STATICADDR
        End If

    End Function

#End Region

    Overrides Function ToString() As String
        ' Shows the serial and then the hardware address, e.g. "WG302 [FF:FF:FF:FF:FF:FF]" for a
        ' parameterless instance.
        Return String.Format("{0} [{1}:{2}:{3}:{4}:{5}:{6}]", serial, hwaddr(0).ToString("X2"), hwaddr(1).ToString("X2"), hwaddr(2).ToString("X2"), hwaddr(3).ToString("X2"), hwaddr(4).ToString("X2"), hwaddr(5).ToString("X2"))
    End Function

    Private Sub finalize()
    End Sub

    ''' <summary>
    ''' Drops every zero byte, not only trailing padding, and decodes each remaining byte on its own
    ''' with the system default code page, so bytes 0x41, 0, 0x42 give "AB".
    ''' </summary>
    Private Function ByteArrayToString(ByVal ByteArray As System.Array) As String
        Dim sReturn As String = ""
        Dim b As Byte

        For i As Integer = 0 To ByteArray.Length - 1
            b = CByte(ByteArray(i))
            If (b <> 0) Then
                sReturn &= System.Text.Encoding.Default.GetString(ByteArray, i, 1)
            End If
        Next
        Return sReturn
    End Function

End Class
