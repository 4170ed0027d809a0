''' <summary>
''' Reads and writes a register's setup through the NadAccesoDato passed to the constructor: Caja,
''' its terminals per concentrator in TarjetaCaja, the cards' merchant codes in TarjetaCajaPlan, and
''' CajaLectura rows. The Crear methods return empty tables (WHERE 1 = 0) with the stored columns,
''' for the caller to fill and pass to the matching Grabar method. GrabarTarjetaCaja writes the
''' terminal row, then the plan row, with INSERT OR REPLACE, so an existing key is overwritten. In
''' ConsTarjetaCajaCierre the LEFT JOIN gives terminals without plans TarId 0, unless a non-zero
''' IdTarjeta filters them out.
''' </summary>
Public Class clsCaja
    Private NadDato As NadAccesoDato

    Public Sub New(ByVal Dato As NadAccesoDato)
        NadDato = Dato
    End Sub

    Public Function ConsCaja(ByVal Empresa As String, ByVal Caja As String) As DataTable
        Return Consultar(NadDato, "SELECT * FROM Caja WHERE EmpId = @p0 AND CajId = @p1", Empresa, Caja)
    End Function

    ''' <summary>
    ''' One row a terminal of the register (EmpId, CajId, ConId, TarId, TrcIDTerminal); TarId is
    ''' the lowest card set up for it. IDConcentrador 0 and IdTarjeta 0 mean all.
    ''' </summary>
    Public Function ConsTarjetaCajaCierre(ByVal Empresa As String, ByVal Caja As String, ByVal IDConcentrador As Integer, ByVal IdTarjeta As Integer) As DataTable
        Return Consultar(NadDato, "SELECT Trc.EmpId, Trc.CajId, Trc.ConId, COALESCE(MIN(Tcp.TarId), 0) AS TarId, Trc.TrcIDTerminal" &
            " FROM TarjetaCaja Trc LEFT JOIN TarjetaCajaPlan Tcp ON Tcp.EmpId = Trc.EmpId AND Tcp.CajId = Trc.CajId AND Tcp.ConId = Trc.ConId" &
            " WHERE Trc.EmpId = @p0 AND Trc.CajId = @p1 AND (@p2 = 0 OR Trc.ConId = @p2) AND (@p3 = 0 OR Tcp.TarId = @p3)" &
            " GROUP BY Trc.EmpId, Trc.CajId, Trc.ConId, Trc.TrcIDTerminal ORDER BY Trc.ConId", Empresa, Caja, IDConcentrador, IdTarjeta)
    End Function

    Public Function ConsTarjetaCaja(ByVal Empresa As String, ByVal Caja As String, ByVal IDConcentrador As Integer, ByVal IdTarjeta As Integer) As DataTable
        Return Consultar(NadDato, "SELECT Trc.*, Tcp.TarId, Tcp.TcpCodComercio, Tcp.TcpCodComDolar" &
            " FROM TarjetaCaja Trc INNER JOIN TarjetaCajaPlan Tcp ON Tcp.EmpId = Trc.EmpId AND Tcp.CajId = Trc.CajId AND Tcp.ConId = Trc.ConId" &
            " WHERE Trc.EmpId = @p0 AND Trc.CajId = @p1 AND Trc.ConId = @p2 AND Tcp.TarId = @p3", Empresa, Caja, IDConcentrador, IdTarjeta)
    End Function

    Public Function CrearTarjetaCaja() As DataTable
        Return Consultar(NadDato, "SELECT * FROM TarjetaCaja WHERE 1 = 0")
    End Function

    ''' <summary>The plan columns plus TrcIDTerminal, which the caller fills too.</summary>
    Public Function CrearTarjetaCajaPlan() As DataTable
        Return Consultar(NadDato, "SELECT Tcp.*, Trc.TrcIDTerminal FROM TarjetaCajaPlan Tcp, TarjetaCaja Trc WHERE 1 = 0")
    End Function

    ''' <summary>
    ''' Inserts or overwrites the terminal row and the card's plan row, each with its own company,
    ''' register and concentrator.
    ''' </summary>
    Public Function GrabarTarjetaCaja(ByVal Terminal As DataRow, ByVal Plan As DataRow) As Boolean
        Transaccion(NadDato, True,
            Sub()
                NadDato.Ejecutar("INSERT OR REPLACE INTO TarjetaCaja (EmpId, CajId, ConId, TrcIDTerminal, TrcCodComCierre) VALUES (@p0, @p1, @p2, @p3, @p4)",
                    Terminal.Item("EmpId"), Terminal.Item("CajId"), Terminal.Item("ConId"), Terminal.Item("TrcIDTerminal"), Terminal.Item("TrcCodComCierre"))
                NadDato.Ejecutar("INSERT OR REPLACE INTO TarjetaCajaPlan (EmpId, CajId, ConId, TarId, TcpCodComercio, TcpCodComDolar) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)",
                    Plan.Item("EmpId"), Plan.Item("CajId"), Plan.Item("ConId"), Plan.Item("TarId"), Plan.Item("TcpCodComercio"), Plan.Item("TcpCodComDolar"))
            End Sub)
        Return True
    End Function

    Public Function CrearCajaLectura() As DataTable
        Return Consultar(NadDato, "SELECT * FROM CajaLectura WHERE 1 = 0")
    End Function

    ''' <summary>Inserts the row and sets its LecId.</summary>
    Public Function GrabarCajaLectura(ByVal Fila As DataRow) As Boolean
        Transaccion(NadDato, True, Sub() InsertarFila(NadDato, "CajaLectura", Fila, "LecId"))
        Return True
    End Function

    Public Function ConsCajaLectura(ByVal LecId As Integer) As DataTable
        Return Consultar(NadDato, "SELECT * FROM CajaLectura WHERE LecId = @p0", LecId)
    End Function
End Class
