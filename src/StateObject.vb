Option Strict On
Option Explicit On

Imports System
Imports System.Net.Sockets
''' <summary>
''' VB array bounds are upper limits, so buffer holds BufferSize + 1 = 177 bytes.
''' </summary>
Public Class StateObject
    ' Client socket.
    Public workSocket As Socket = Nothing
    ' Size of receive buffer.
    Public Const BufferSize As Integer = &HB0
    ' Receive buffer.
    Public buffer(BufferSize) As Byte

    Public NDev As NASDevice


End Class
