''' <summary>
''' The library's exception: a message, or the exception it wraps. The connection in use (or Nothing)
''' is handed in by the thrower.
''' </summary>
Public Class TAPError
    Inherits Exception

    Public Sub New(ByVal Mensaje As String, ByVal Dato As NadAccesoDato)
        MyBase.New(Mensaje)
    End Sub

    Public Sub New(ByVal Interna As Exception, ByVal Dato As NadAccesoDato)
        MyBase.New(Interna.Message, Interna)
    End Sub
End Class
