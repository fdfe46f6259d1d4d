''' <summary>
''' Decodes a reply buffer of at least 40 bytes. opr is taken from offset 0, where only the low byte
''' is kept; serial comes from 4–35 with its zero bytes dropped; and a 32-bit result code comes from
''' 36–39 in machine byte order. The parameterless constructor sets only serial. ToString returns a
''' fixed message whatever retval holds, so callers read get_retval for the code.
''' </summary>
Public Class NASReturn
    Private opr As Operation
    Public serial As String
    Private retval As Integer
    Public Sub New()
        serial = "WG302"
    End Sub
    Public Sub New(ByRef b() As Byte)

        Dim oprBytes(3), serialBytes(31), retvalBytes(3) As Byte

        Array.Copy(b, 0, oprBytes, 0, 4)
        opr = BitConverter.ToInt32(oprBytes, 0)

        opr = b(0)
        Array.Copy(b, 4, serialBytes, 0, 32)
        serial = ByteArrayToString(serialBytes)

        Array.Copy(b, 36, retvalBytes, 0, 4)
        retval = BitConverter.ToInt32(retvalBytes, 0)

    End Sub
    Public Function get_serial() As String
        Return serial
    End Function
    Public Function get_retval() As Integer
        Return retval
    End Function
    Overrides Function ToString() As String
        Dim s As String = "Invalid Password"
        Return s
    End Function

    Private Sub finalize()
    End Sub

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
