''' <summary>
''' Point transactions: TransPuntoOFF (alias Tpf) holds the rows not yet posted, TransPunto
''' (alias Tpo) the posted ones. Queries add ConId and TarNombre of the card, so the caller's
''' filters may name ConId; without an order, rows come in the order they were stored.
''' </summary>
Public Class clsTransPunto
    Private NadDato As NadAccesoDato
    Private Const SQL_OFF As String = "SELECT Tpf.*, Tar.ConId, Tar.TarNombre FROM TransPuntoOFF Tpf INNER JOIN Tarjeta Tar ON Tar.TarId = Tpf.TarId"
    Private Const SQL_TRANS As String = "SELECT Tpo.*, Tar.ConId, Tar.TarNombre FROM TransPunto Tpo INNER JOIN Tarjeta Tar ON Tar.TarId = Tpo.TarId"

    Public Sub New(ByVal Dato As NadAccesoDato)
        NadDato = Dato
    End Sub

#Region "Pendientes (Tpf)"
    Public Function CrearTarjetaOFF() As DataTable
        Return Consultar(NadDato, "SELECT * FROM TransPuntoOFF WHERE 1 = 0")
    End Function

    ''' <summary>Inserts the row and sets its new TpfId.</summary>
    Public Function GrabarTarjetaOFF(ByVal Fila As DataRow, ByVal EnTransaccion As Boolean) As Boolean
        Transaccion(NadDato, EnTransaccion, Sub() InsertarFila(NadDato, "TransPuntoOFF", Fila, "TpfId"))
        Return True
    End Function

    Public Function ConsTransOFF(ByVal Filtro As String, ByVal Orden As String) As DataTable
        Return Consultar(NadDato, ArmarConsulta(SQL_OFF, Filtro, Orden, "Tpf.TpfId"))
    End Function

    Public Function ConsTransOFFId(ByVal TpfId As Integer) As DataTable
        Return Consultar(NadDato, SQL_OFF & " WHERE Tpf.TpfId = @p0", TpfId)
    End Function

    ''' <summary>False when no row has that TpfId.</summary>
    Public Function ActualizarEstadoOFF(ByVal TpfId As Integer, ByVal Estado As String, ByVal NroDocumento As String, ByVal EnTransaccion As Boolean) As Boolean
        Return NadDato.Ejecutar("UPDATE TransPuntoOFF SET TpfEstado = @p1, TpfNroDocumento = @p2 WHERE TpfId = @p0", TpfId, Estado, NroDocumento) > 0
    End Function

    ''' <summary>False when no row has that TpfId.</summary>
    Public Function ActualizarTarjetaOFF(ByVal TpfId As Integer, ByVal TransId As Integer, ByVal Ticket As Integer, ByVal Estado As String, ByVal EnTransaccion As Boolean) As Boolean
        Return NadDato.Ejecutar("UPDATE TransPuntoOFF SET TpfTransId = @p1, TpfTicket = @p2, TpfEstado = @p3 WHERE TpfId = @p0", TpfId, TransId, Ticket, Estado) > 0
    End Function

    ''' <summary>Deletes the register's rows still at P (never confirmed).</summary>
    Public Function BorrarTarjetaPendOFF(ByVal Empresa As String, ByVal Caja As String, ByVal EnTransaccion As Boolean) As Boolean
        NadDato.Ejecutar("DELETE FROM TransPuntoOFF WHERE EmpId = @p0 AND CajId = @p1 AND TpfEstado = 'P'", Empresa, Caja)
        Return True
    End Function

    Public Function UltimaTransaccionOFF(ByVal Empresa As String, ByVal Caja As String) As DataTable
        Return Consultar(NadDato, SQL_OFF & " WHERE Tpf.EmpId = @p0 AND Tpf.CajId = @p1 ORDER BY Tpf.TpfId DESC LIMIT 1", Empresa, Caja)
    End Function

    Public Function BorrarTarjetaPuntoOFF(ByVal TpfId As Integer) As Boolean
        Return NadDato.Ejecutar("DELETE FROM TransPuntoOFF WHERE TpfId = @p0", TpfId) > 0
    End Function
#End Region

#Region "Confirmadas (Tpo)"
    Public Function CrearTransaccion() As DataTable
        Return Consultar(NadDato, "SELECT * FROM TransPunto WHERE 1 = 0")
    End Function

    ''' <summary>Inserts the row and sets its new TpoId.</summary>
    Public Function GrabarTarjetaTrans(ByVal Fila As DataRow, ByVal EnTransaccion As Boolean) As Boolean
        Transaccion(NadDato, EnTransaccion, Sub() InsertarFila(NadDato, "TransPunto", Fila, "TpoId"))
        Return True
    End Function

    Public Function ConsTarjetaTrans(ByVal Filtro As String, ByVal Orden As String) As DataTable
        Return Consultar(NadDato, ArmarConsulta(SQL_TRANS, Filtro, Orden, "Tpo.TpoId"))
    End Function

    ''' <summary>Newest first; IdTarjeta 0 means any card.</summary>
    Public Function ConsTarjetaTransId(ByVal Empresa As String, ByVal TransId As Integer, ByVal IdTarjeta As Integer) As DataTable
        Return Consultar(NadDato, SQL_TRANS & " WHERE Tpo.EmpId = @p0 AND Tpo.TpoTransId = @p1 AND (@p2 = 0 OR Tpo.TarId = @p2) ORDER BY Tpo.TpoId DESC", Empresa, TransId, IdTarjeta)
    End Function

    Public Function ConsTransLote(ByVal Empresa As String, ByVal Caja As String, ByVal IDConcentrador As Integer, ByVal Lote As Integer, ByVal IDTerminal As String) As DataTable
        Return Consultar(NadDato, SQL_TRANS & " WHERE Tpo.EmpId = @p0 AND Tpo.CajId = @p1 AND Tar.ConId = @p2 AND Tpo.TpoLote = @p3 AND Tpo.TpoIDTerminal = @p4 ORDER BY Tpo.TpoId",
            Empresa, Caja, IDConcentrador, Lote, IDTerminal)
    End Function

    Public Function UltimaTransaccion(ByVal Empresa As String, ByVal Caja As String) As DataTable
        Return Consultar(NadDato, SQL_TRANS & " WHERE Tpo.EmpId = @p0 AND Tpo.CajId = @p1 ORDER BY Tpo.TpoId DESC LIMIT 1", Empresa, Caja)
    End Function

    ''' <summary>False when the company has no such transaction.</summary>
    Public Function GrabarLoteTrans(ByVal Empresa As String, ByVal TransId As Integer, ByVal Lote As Integer, ByVal FechaCierre As Object) As Boolean
        Return NadDato.Ejecutar("UPDATE TransPunto SET TpoLote = @p2, TpoFechaCierre = @p3 WHERE EmpId = @p0 AND TpoTransId = @p1", Empresa, TransId, Lote, FechaCierre) > 0
    End Function

    ''' <summary>Puts the terminal's lot-0 rows of the concentrator's cards into Lote.</summary>
    Public Function GrabarCierreTrans(ByVal Empresa As String, ByVal Caja As String, ByVal IDConcentrador As Integer, ByVal IDTerminal As String, ByVal Lote As Integer, ByVal FechaCierre As Object) As Boolean
        NadDato.Ejecutar("UPDATE TransPunto SET TpoLote = @p4, TpoFechaCierre = @p5 WHERE EmpId = @p0 AND CajId = @p1 AND TpoIDTerminal = @p3 AND TpoLote = 0" &
            " AND TarId IN (SELECT TarId FROM Tarjeta WHERE ConId = @p2)", Empresa, Caja, IDConcentrador, IDTerminal, Lote, FechaCierre)
        Return True
    End Function

    ''' <summary>
    ''' Fecha gets the date of the oldest lot-0 row of the card (IdTarjeta 0: any card), or
    ''' Date.Now when there is none; the result tells whether there was one.
    ''' </summary>
    Public Function MinFechaLoteCero(ByVal Empresa As String, ByVal Caja As String, ByVal IdTarjeta As Integer, ByRef Fecha As Date) As Boolean
        Dim dt As DataTable = Consultar(NadDato, "SELECT TpoFecha FROM TransPunto WHERE EmpId = @p0 AND CajId = @p1 AND (@p2 = 0 OR TarId = @p2) AND TpoLote = 0 AND TpoFecha IS NOT NULL ORDER BY TpoFecha LIMIT 1",
            Empresa, Caja, IdTarjeta)
        If dt.Rows.Count = 0 Then
            Fecha = Date.Now
            Return False
        End If
        Fecha = CDate(dt.Rows(0).Item("TpoFecha"))
        Return True
    End Function

    ''' <summary>Count and amount of the terminal's Operacion rows in Lote, for the concentrator's cards.</summary>
    Public Sub SumarTotalLote(ByVal Empresa As String, ByVal Caja As String, ByVal IDConcentrador As Integer, ByVal IDTerminal As String, ByVal Operacion As String, ByVal Lote As Integer, ByRef Cantidad As Integer, ByRef Monto As Decimal)
        Sumar(Consultar(NadDato, "SELECT COUNT(*), SUM(ABS(Tpo.TpoMonto)) FROM TransPunto Tpo INNER JOIN Tarjeta Tar ON Tar.TarId = Tpo.TarId" &
            " WHERE Tpo.EmpId = @p0 AND Tpo.CajId = @p1 AND Tar.ConId = @p2 AND Tpo.TpoIDTerminal = @p3 AND Tpo.TpoOpId = @p4 AND Tpo.TpoLote = @p5",
            Empresa, Caja, IDConcentrador, IDTerminal, Operacion, Lote), Cantidad, Monto)
    End Sub

    ''' <summary>Count and amount of the terminal's Operacion rows in Lote, for one card and currency.</summary>
    Public Sub SumarTotalTarjeta(ByVal Empresa As String, ByVal Caja As String, ByVal IdTarjeta As Integer, ByVal IDTerminal As String, ByVal Operacion As String, ByVal Moneda As Integer, ByVal Lote As Integer, ByRef Cantidad As Integer, ByRef Monto As Decimal)
        Sumar(Consultar(NadDato, "SELECT COUNT(*), SUM(ABS(TpoMonto)) FROM TransPunto" &
            " WHERE EmpId = @p0 AND CajId = @p1 AND TarId = @p2 AND TpoIDTerminal = @p3 AND TpoOpId = @p4 AND MonId = @p5 AND TpoLote = @p6",
            Empresa, Caja, IdTarjeta, IDTerminal, Operacion, Moneda, Lote), Cantidad, Monto)
    End Sub

    Private Sub Sumar(ByVal dt As DataTable, ByRef Cantidad As Integer, ByRef Monto As Decimal)
        Cantidad = ValorEntero(dt)
        Monto = If(IsDBNull(dt.Rows(0).Item(1)), 0D, CDec(dt.Rows(0).Item(1)))
    End Sub

    ''' <summary>Highest lot of the card (IdTarjeta 0: any card) and terminal; 0 when none.</summary>
    Public Function MaxLoteConcentradorCaja(ByVal Empresa As String, ByVal Caja As String, ByVal IdTarjeta As Integer, ByVal IDTerminal As String) As Integer
        Return ValorEntero(Consultar(NadDato, "SELECT MAX(TpoLote) FROM TransPunto WHERE EmpId = @p0 AND CajId = @p1 AND (@p2 = 0 OR TarId = @p2) AND TpoIDTerminal = @p3",
            Empresa, Caja, IdTarjeta, IDTerminal))
    End Function

    ''' <summary>One row a terminal (TpoLote, TpoIDTerminal) with its highest closed lot of the concentrator.</summary>
    Public Function MaxLoteConcentradorCaja(ByVal Empresa As String, ByVal Caja As String, ByVal IDConcentrador As Integer) As DataTable
        Return Consultar(NadDato, "SELECT MAX(Tpo.TpoLote) AS TpoLote, Tpo.TpoIDTerminal FROM TransPunto Tpo INNER JOIN Tarjeta Tar ON Tar.TarId = Tpo.TarId" &
            " WHERE Tpo.EmpId = @p0 AND Tpo.CajId = @p1 AND Tar.ConId = @p2 AND Tpo.TpoLote > 0 GROUP BY Tpo.TpoIDTerminal ORDER BY Tpo.TpoIDTerminal",
            Empresa, Caja, IDConcentrador)
    End Function

    ''' <summary>Highest lot of the concentrator's cards on the terminal; 0 when none.</summary>
    Public Function ConsUltimoLoteTarjeta(ByVal Empresa As String, ByVal Caja As String, ByVal IDConcentrador As Integer, ByVal IDTerminal As String) As Integer
        Return ValorEntero(Consultar(NadDato, "SELECT MAX(Tpo.TpoLote) FROM TransPunto Tpo INNER JOIN Tarjeta Tar ON Tar.TarId = Tpo.TarId" &
            " WHERE Tpo.EmpId = @p0 AND Tpo.CajId = @p1 AND Tar.ConId = @p2 AND Tpo.TpoIDTerminal = @p3",
            Empresa, Caja, IDConcentrador, IDTerminal))
    End Function
#End Region
End Class
