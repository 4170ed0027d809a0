''' <summary>
''' Card setup. Filtro and Orden are SQL written by the caller; without an order, joined
''' queries keep the ids' order.
''' </summary>
Public Class clsTarjeta
    Private NadDato As NadAccesoDato

    Public Sub New(ByVal Dato As NadAccesoDato)
        NadDato = Dato
    End Sub

    ''' <summary>TarjetaRango (alias Ran) with ConId and TarNombre of its card.</summary>
    Public Function ConsTarjetaRango(ByVal Filtro As String, ByVal Orden As String) As DataTable
        Return Consultar(NadDato, ArmarConsulta("SELECT Ran.*, Tar.ConId, Tar.TarNombre FROM TarjetaRango Ran INNER JOIN Tarjeta Tar ON Tar.TarId = Ran.TarId", Filtro, Orden, "Ran.TarRanId"))
    End Function

    Public Function ConsTarjeta(ByVal Filtro As String, ByVal Orden As String) As DataTable
        Return Consultar(NadDato, ArmarConsulta("SELECT * FROM Tarjeta", Filtro, Orden, "TarId"))
    End Function

    Public Function ConsTarjetaTipo(ByVal Filtro As String, ByVal Orden As String) As DataTable
        Return Consultar(NadDato, ArmarConsulta("SELECT * FROM TarjetaTipo", Filtro, Orden))
    End Function

    Public Function ConsTarjetaPlan(ByVal Filtro As String, ByVal Orden As String) As DataTable
        Return Consultar(NadDato, ArmarConsulta("SELECT * FROM TarjetaPlan", Filtro, Orden))
    End Function

    ''' <summary>One row a card of each concentrator (alias Con): Con.* with TarId and TarNombre.</summary>
    Public Function ConsConcentrador(ByVal Filtro As String, ByVal Orden As String) As DataTable
        Return Consultar(NadDato, ArmarConsulta("SELECT Con.*, Tar.TarId, Tar.TarNombre FROM Concentrador Con INNER JOIN Tarjeta Tar ON Tar.ConId = Con.ConId", Filtro, Orden, "Con.ConId, Tar.TarId"))
    End Function
End Class
