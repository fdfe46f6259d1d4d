Option Strict On
Option Explicit On 
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.IO
Imports System.Text
Imports Microsoft.VisualBasic

<StructLayout(LayoutKind.Sequential)> Structure DagentQuery
    Public opr As Operation
    Public ifindex As Integer

    ''' <summary>
    ''' Plain byte length, the sum of what Len reports for opr and ifindex; Serialize sizes its
    ''' buffer by it and places ifindex right after opr.
    ''' </summary>
    Public Function Size() As Integer
        Return Len(Me.opr) + Len(Me.ifindex)
    End Function

    ''' <summary>
    ''' Returns the SHA-1 digest of the UTF-16 bytes of key, resized by ReDim Preserve to length
    ''' bytes: the 20-byte digest is cut to 8 for a block-sized IV, or extended with zero bytes to
    ''' 24 for the default TripleDES key.
    ''' </summary>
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

        Dim ib_opr(), ib_ifindex() As Byte

        ' Both integers are laid out in the machine's byte order, opr first, then ifindex.
        ib_opr = BitConverter.GetBytes(CInt(Me.opr))
        ib_ifindex = BitConverter.GetBytes(Me.ifindex)

        Dim offset As Integer = 0
        Dim buf(Me.Size - 1) As Byte

        Array.Copy(ib_opr, 0, buf, offset, Len(opr))
        offset += Len(opr)

        Array.Copy(ib_ifindex, 0, buf, offset, Len(Me.ifindex))

        des.Key = TruncateHash("PASSPHRASE_PLACEHOLDER", des.KeySize \ 8)
        des.IV = TruncateHash("", des.BlockSize \ 8)

        msEncrypt = New MemoryStream()
        csEncrypt = New CryptoStream(msEncrypt, des.CreateEncryptor(), CryptoStreamMode.Write)

        csEncrypt.Write(buf, 0, buf.Length)
        ' Pads and writes the last block; msEncrypt holds the complete ciphertext only after this
        ' call.
        csEncrypt.FlushFinalBlock()

        Return (msEncrypt.ToArray)

    End Function

End Structure
