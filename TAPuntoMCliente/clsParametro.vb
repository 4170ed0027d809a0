Public Class clsParametro
    Private NadDato As NadAccesoDato

    Public Sub New(ByVal Dato As NadAccesoDato)
        NadDato = Dato
    End Sub

    ''' <summary>
    ''' The card's parameters (ParTarId, ParTarValor) stored for exactly this company, depot and
    ''' group; "" and 0 are the wider rows.
    ''' </summary>
    Public Function ConsTarjetaParam(ByVal Empresa As String, ByVal Local As String, ByVal IdTarjeta As Integer, ByVal IdGrupo As Integer) As DataTable
        Return Consultar(NadDato, "SELECT ParTarId, ParTarValor FROM TarjetaParametro WHERE EmpId = @p0 AND DepId = @p1 AND TarId = @p2 AND GrpId = @p3 ORDER BY ParTarId",
            Empresa, Local, IdTarjeta, IdGrupo)
    End Function
End Class
