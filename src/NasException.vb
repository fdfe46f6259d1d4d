''' <summary>
''' Exception type the NASDevice setters throw when they reject input.
''' </summary>
Public Class NasException : Inherits ApplicationException
    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub
End Class
