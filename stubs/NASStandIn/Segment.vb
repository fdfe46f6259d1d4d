' Stand-in for the NAS devices of one network segment, since a real device can't be had here.
' It listens on UDP 127.0.0.1, decrypts each packet with the protocol's key, answers a QUERY with
' each device's REPLY and a SETIT with a RETVAL, taking the new settings when the password matches.
Option Strict On
Option Explicit On

Public Class Segment
    ' Each device's 176-byte REPLY, kept up to date by the sets it takes, and its password.
    Private replies As New List(Of Byte())
    Private passwords As New List(Of String)
    Private udp As UdpClient
    Private des As TripleDES = TripleDES.Create()

    ' devicesFile: one device a line, fields split by white space:
    ' serial hostname workgroup hwaddr dhcp|static ip netmask gateway dns password
    Public Sub New(ByVal port As Integer, ByVal devicesFile As String)
        For Each line As String In IO.File.ReadAllLines(devicesFile)
            Dim f() As String = line.Split(CType(Nothing, Char()), StringSplitOptions.RemoveEmptyEntries)
            If f.Length < 10 Then Continue For
            Dim r(175) As Byte
            BitConverter.GetBytes(2).CopyTo(r, 0)
            Encoding.ASCII.GetBytes(f(0)).CopyTo(r, 4)
            Encoding.ASCII.GetBytes(f(1)).CopyTo(r, 36)
            Encoding.ASCII.GetBytes(f(2)).CopyTo(r, 100)
            Convert.FromHexString(f(3).Replace(":", "")).CopyTo(r, 152)
            BitConverter.GetBytes(If(f(4) = "dhcp", 0, 1)).CopyTo(r, 148)
            For i As Integer = 0 To 3
                IPAddress.Parse(f(5 + i)).GetAddressBytes().CopyTo(r, 160 + 4 * i)
            Next
            replies.Add(r)
            passwords.Add(f(9))
        Next
        des.Key = TruncateHash("PASSPHRASE_PLACEHOLDER", 24)
        des.IV = TruncateHash("", 8)
        udp = New UdpClient(New IPEndPoint(IPAddress.Loopback, port))
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(udp.Client.LocalEndPoint, IPEndPoint).Port
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return replies.Count
        End Get
    End Property

    Public Sub Serve()
        Do
            Dim remote As New IPEndPoint(IPAddress.Any, 0)
            Dim packet() As Byte = udp.Receive(remote)
            Dim b() As Byte
            Try
                b = des.CreateDecryptor().TransformFinalBlock(packet, 0, packet.Length)
            Catch e As CryptographicException
                Continue Do
            End Try
            If b.Length = 8 AndAlso BitConverter.ToInt32(b, 0) = 1 Then ' QUERY
                For Each r As Byte() In replies
                    udp.Send(r, r.Length, remote)
                Next
            ElseIf b.Length = 232 AndAlso BitConverter.ToInt32(b, 0) = 3 Then ' SETIT
                TakeSet(b, remote)
            End If
        Loop
    End Sub

    Private Sub TakeSet(ByVal b() As Byte, ByVal remote As IPEndPoint)
        For i As Integer = 0 To replies.Count - 1
            Dim r() As Byte = replies(i)
            If Not r.Skip(4).Take(32).SequenceEqual(b.Skip(4).Take(32)) Then Continue For
            Dim answer(39) As Byte
            BitConverter.GetBytes(4).CopyTo(answer, 0)
            Array.Copy(r, 4, answer, 4, 32)
            Dim pw(63) As Byte
            Encoding.ASCII.GetBytes(passwords(i)).CopyTo(pw, 0)
            If pw.SequenceEqual(b.Skip(168)) Then
                Array.Copy(b, 36, r, 36, 116) ' hostname, workgroup and method stand at the same offsets
                Array.Copy(b, 152, r, 160, 16) ' ip, netmask, gateway, dns
            Else
                BitConverter.GetBytes(1).CopyTo(answer, 36)
            End If
            udp.Send(answer, answer.Length, remote)
        Next
    End Sub

    ' SHA1 of the key in UTF-16LE, cut or zero-padded to length bytes.
    Private Shared Function TruncateHash(ByVal key As String, ByVal length As Integer) As Byte()
        Dim hash() As Byte = SHA1.HashData(Encoding.Unicode.GetBytes(key))
        ReDim Preserve hash(length - 1)
        Return hash
    End Function

End Class
