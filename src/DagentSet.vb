Option Strict On
Option Explicit On 
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.VisualBasic
Imports System.Net

<StructLayout(LayoutKind.Sequential, Pack:=1)> Structure DagentSet

    Dim opr As Operation
    Dim serial, hostname, workgroup, password As String
    Dim method As AddrMethod
    Dim ip, netmask, gateway, dns As Net.IPAddress

    ''' <summary>
    ''' Each character becomes one byte from Asc, which uses the system ANSI code page. rc starts
    ''' with one element, so an empty or Nothing string returns a single zero byte, and Serialize
    ''' copies only Len(str) bytes of it.
    ''' </summary>
    Public Shared Function StrToByteArray(ByVal str As String) As Byte()
        Dim rc(0) As Byte
        For i As Integer = 0 To Len(str) - 1
            ReDim Preserve rc(i)
            rc(i) = CByte(Asc(Mid(str, i + 1, 1))) ' Be Sure to Add 1 When Indexing from a MID() Statement
        Next
        Return rc
    End Function


    ''' <summary>
    ''' Fixed plaintext length of 232 bytes, a multiple of the 8-byte TripleDES block; with a 4-byte
    ''' opr, the bytes from 168 onward hold the password and trailing zeros.
    ''' </summary>
    Public Function Size() As Integer
        Return 58 * 4
    End Function

    ' Derive a truncated hash from the passphrase:
    Private Function TruncateHash(ByVal key As String, ByVal length As Integer) As Byte()

        Dim sha1 As New SHA1CryptoServiceProvider
        Dim plaintext As Byte() = Encoding.Unicode.GetBytes(key)
        Dim hash As Byte() = sha1.ComputeHash(plaintext)
        ReDim Preserve hash(length - 1)
        Return hash

    End Function

    Public Function Serialize() As Byte()

        Dim des As New TripleDESCryptoServiceProvider
        Dim msEncrypt As MemoryStream
        Dim csEncrypt As CryptoStream

        Dim ib_opr(), ib_ip(), ib_netmask(), ib_gateway(), ib_dns(), ib_method(), ib_password(), ib_serial(), ib_hostname(), ib_workgroup() As Byte

        ib_opr = BitConverter.GetBytes(CInt(opr))
        ib_serial = StrToByteArray(serial)
        ib_hostname = StrToByteArray(hostname)
        ib_workgroup = StrToByteArray(workgroup)
        ib_password = StrToByteArray(password)
        ib_method = BitConverter.GetBytes(CInt(method))
        ' Every address must be set before Serialize, because a Nothing address throws here; an
        ' IPv4 address gives 4 bytes.
        ib_ip = ip.GetAddressBytes
        ib_netmask = netmask.GetAddressBytes
        ib_gateway = gateway.GetAddressBytes
        ib_dns = dns.GetAddressBytes

        Dim offset As Integer = 0
        Dim buf(Me.Size - 1) As Byte

        Array.Clear(buf, 0, Me.Size - 1)
        Array.Copy(ib_opr, 0, buf, offset, Len(opr))
        offset += Len(opr)
        ' Strings go into fixed slots of 32 bytes for serial, 64 for hostname and 48 for
        ' workgroup. Only Len bytes are copied, but offset moves by the whole slot, so shorter
        ' text is followed by zeros.
        Array.Copy(ib_serial, 0, buf, offset, Len(serial))
        offset += 32
        Array.Copy(ib_hostname, 0, buf, offset, Len(hostname))
        offset += 64
        Array.Copy(ib_workgroup, 0, buf, offset, Len(workgroup))
        offset += 48
        ' method takes 4 bytes, then ip, netmask, gateway and dns follow back to back; with a
        ' 4-byte opr the password starts at 4+32+64+48+4+16 = 168.
        Array.Copy(ib_method, 0, buf, offset, ib_method.Length)
        offset += ib_method.Length
        Array.Copy(ib_ip, 0, buf, offset, ib_ip.Length)
        offset += ib_ip.Length
        Array.Copy(ib_netmask, 0, buf, offset, ib_netmask.Length)
        offset += ib_netmask.Length
        Array.Copy(ib_gateway, 0, buf, offset, ib_gateway.Length)
        offset += ib_gateway.Length
        Array.Copy(ib_dns, 0, buf, offset, ib_dns.Length)
        offset += ib_dns.Length
        Array.Copy(ib_password, 0, buf, offset, Len(password))

        ' Key and IV come from fixed strings, so the same field values always encrypt to the same
        ' bytes, exactly as in DagentQuery.
        des.Key = TruncateHash("PASSPHRASE_PLACEHOLDER", des.KeySize \ 8)
        des.IV = TruncateHash("", des.BlockSize \ 8)

        msEncrypt = New MemoryStream()
        csEncrypt = New CryptoStream(msEncrypt, des.CreateEncryptor(), CryptoStreamMode.Write)

        csEncrypt.Write(buf, 0, buf.Length)
        ' The 232 plain bytes are 29 whole blocks, so PKCS7 padding adds a full block and ToArray
        ' returns 240 bytes.
        csEncrypt.FlushFinalBlock()

        Return (msEncrypt.ToArray)

    End Function

End Structure
