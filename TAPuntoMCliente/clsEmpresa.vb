''' <summary>
''' Looks up a company's group and hands out per-depot local document numbers through the
''' NadAccesoDato passed to the constructor. ActualizarNroDocLocal creates the DocumentoLocal row at
''' 0 when missing, then increments it and reads it back, all within one Transaccion call. The
''' number read back is passed out through NroDocLocal.
''' </summary>
Public Class clsEmpresa
    Private NadDato As NadAccesoDato

    Public Sub New(ByVal Dato As NadAccesoDato)
        NadDato = Dato
    End Sub

    Public Function ConsEmpId(ByVal Empresa As String) As DataTable
        Return Consultar(NadDato, "SELECT EmpId, EmgGrpId FROM EmpresaGrupo WHERE EmpId = @p0", Empresa)
    End Function

    ''' <summary>Takes the next local document number of the company and depot: 1, 2, 3...</summary>
    Public Function ActualizarNroDocLocal(ByVal Empresa As String, ByVal Deposito As String, ByRef NroDocLocal As Integer) As Boolean
        Dim nNro As Integer
        Transaccion(NadDato, True,
            Sub()
                NadDato.Ejecutar("INSERT OR IGNORE INTO DocumentoLocal (EmpId, DepId, DocNroLocal) VALUES (@p0, @p1, 0)", Empresa, Deposito)
                NadDato.Ejecutar("UPDATE DocumentoLocal SET DocNroLocal = DocNroLocal + 1 WHERE EmpId = @p0 AND DepId = @p1", Empresa, Deposito)
                nNro = ValorEntero(Consultar(NadDato, "SELECT DocNroLocal FROM DocumentoLocal WHERE EmpId = @p0 AND DepId = @p1", Empresa, Deposito))
            End Sub)
        NroDocLocal = nNro
        Return True
    End Function
End Class
