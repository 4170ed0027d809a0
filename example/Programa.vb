' The point-of-sale's part, in one short run: it creates TAPLibBase and TAPLibPunto, opens the link
' and runs a card lookup, a balance query, an accrual and a redemption with their confirmations, and
' a lot close, printing each result and receipt.
' Start: Ejemplo.exe [host] [port] (default 127.0.0.1 9750), under xvfb-run.
Module Programa
    ''' <summary>
    ''' The card number that BuscoTarjeta looks up and that every message row built by Mensaje
    ''' carries.
    ''' </summary>
    Private Const NRO_TARJETA As String = "6010123456789012"
    Private oPunto As TAPLibPunto
    ''' <summary>
    ''' Read by Mensaje for every message row; Main passes them to BuscoTarjeta before it builds the
    ''' first message.
    ''' </summary>
    Private nConcentrador As Short, nTarjeta As Short, sTarjeta As String = ""

    Sub Main(ByVal aArgs() As String)
        Dim sDir As String = AppDomain.CurrentDomain.BaseDirectory
        Dim sBase As String = Path.Combine(sDir, "ejemplo.db")
        ' Checked before TAPLibBase opens the SQLite connection, which creates the file, so the
        ' two scripts run only on a first start.
        Dim bNueva As Boolean = Not File.Exists(sBase)
        Dim oBase As New TAPLibBase("Data Source=" & sBase)
        If bNueva Then oBase.NadDato.Ejecutar(File.ReadAllText(Path.Combine(sDir, "TAPuntoMCliente.sql")) & File.ReadAllText(Path.Combine(sDir, "ejemplo.sql")))
        oBase.Empresa = "1"
        oBase.Deposito = "1"
        oBase.Caja = "1"
        oBase.ParDiaCierre = 7
        oBase.PassBD = "ejemplo"
        oBase.Imprime = True
        ' Mode 2 sends receipts to TextoImpresion, which Mostrar prints and then clears.
        oBase.TipoImpDestino = 2
        oBase.Comercio = "COMERCIO DE EJEMPLO"
        oBase.Conectar(If(aArgs.Length > 0, aArgs(0), "127.0.0.1"), If(aArgs.Length > 1, CInt(aArgs(1)), 9750))
        oPunto = New TAPLibPunto(oBase)
        ' The first message waits for the session key itself; the link must be up before it.
        Dim dLimite As Date = Date.Now.AddSeconds(10)
        ' Waits at most 10 seconds in 100 ms steps; if the link is still down, the run goes on
        ' anyway.
        While Not oBase.NadTCPCliente.Conectado AndAlso Date.Now < dLimite
            Threading.Thread.Sleep(100)
        End While

        Console.WriteLine("BuscoTarjeta " & NRO_TARJETA & ": " & oPunto.BuscoTarjeta(NRO_TARJETA, nConcentrador, nTarjeta, sTarjeta) & " " & sTarjeta)
        Dim drMen As DataRow = Mensaje("V", 0)
        oPunto.ProcesarTarjeta(drMen)
        Mostrar("Consulta de saldo", drMen)
        ' Accrues 250, then redeems 100; the stub server turns the whole part of Monto into points
        ' and refuses a redemption above the balance with code 51.
        For Each sOperacion As String In {"A", "C"}
            drMen = Mensaje(sOperacion, If(sOperacion = "A", 250D, 100D))
            oPunto.ProcesarTarjeta(drMen)
            Mostrar(If(sOperacion = "A", "Acreditacion", "Canje"), drMen)
            ' Only an approved operation gets a document number, a confirmation and a ticket.
            If Not drMen("Aprobado") Then Continue For
            Dim nDocumento As Integer
            oPunto.ActualizarNroDocLocal("1", "1", nDocumento)
            drMen("NroDocumento") = nDocumento.ToString
            oPunto.ConfirmarTarjeta(drMen)
            ' Drops any text left before the ticket, so that Mostrar shows only the ticket.
            oPunto.TextoImpresion = ""
            oPunto.ImprimirTicket(drMen)
            Mostrar("Confirmacion, documento " & nDocumento, drMen)
        Next
        drMen = Mensaje("T", 0)
        oPunto.ProcesarCierre(drMen)
        Mostrar("Cierre de lote", drMen)
        oBase.NadTCPCliente.Liberar()
        oBase.NadTCPCliente.CerrarConexion()
    End Sub

    Private Function Mensaje(ByVal sOperacion As String, ByVal nMonto As Decimal) As DataRow
        Dim drMen As DataRow = New cTAPISOTXTNad().CrearEstructura()
        drMen("Empresa") = "1"
        drMen("Deposito") = "1"
        drMen("Caja") = "1"
        ' The lot close is sent with concentrator 0; every other operation uses the one from the
        ' card lookup.
        drMen("IDConcentrador") = If(sOperacion = "T", 0, nConcentrador)
        drMen("IdTarjeta") = nTarjeta
        drMen("Tarjeta") = sTarjeta
        drMen("NroTarjeta") = NRO_TARJETA
        drMen("Operacion") = sOperacion
        drMen("Modo") = "L"
        drMen("ModoLectura") = "1"
        drMen("Monto") = nMonto
        ' Built from the clock to the second, for example 0315142530, so two messages in the same
        ' second share it.
        drMen("IdSolicitud") = Format(Date.Now, "MMddHHmmss")
        drMen("Hora") = Format(Date.Now, "HH:mm:ss")
        Return drMen
    End Function

    Private Sub Mostrar(ByVal sTitulo As String, ByVal drMen As DataRow)
        Console.WriteLine(sTitulo & ": Aprobado " & drMen("Aprobado") & ", CodRespuesta " & drMen("CodRespuesta") & ", " & drMen("Respuesta") &
                          ", Puntos " & drMen("Puntos") & ", Lote " & drMen("Lote"))
        If oPunto.TextoImpresion <> "" Then Console.WriteLine(oPunto.TextoImpresion)
        ' Cleared so that the next step's output starts empty.
        oPunto.TextoImpresion = ""
    End Sub
End Module
