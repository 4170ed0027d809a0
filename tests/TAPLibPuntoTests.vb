''' <summary>One test a job of TAPLibPunto, through TAPLibBase and the points-server stand-in.</summary>
Public Class TAPLibPuntoTests
    <Fact>
    Public Sub AcreditacionConfirmadaQuedaAsentada()
        Using e As New Entorno
            Dim drMen As DataRow = e.Vender("A", 250.75D)
            Assert.True(drMen("Aprobado"), drMen("Respuesta"))
            ' 250.75 yields 250 points, not 251, so the fraction is dropped rather than rounded.
            Assert.Equal(250, CInt(drMen("Puntos")))
            Dim dt As DataTable = e.Consulta("SELECT * FROM TransPunto")
            Assert.Equal(1, dt.Rows.Count)
            Assert.Equal(250.75D, CDec(dt.Rows(0)("TpoMonto")))
            ' Only the last four digits of the card number are stored in the row.
            Assert.Equal("9012", dt.Rows(0)("TpoNroTarjeta"))
            Assert.Equal(CStr(drMen("NroDocumento")), dt.Rows(0)("TpoNroDocumento"))
            Assert.True(CInt(drMen("Transaccion")) > 0)
            ' The transaction id from the server's reply is what TransPunto keeps in TpoTransId.
            Assert.Equal(CInt(drMen("Transaccion")), CInt(dt.Rows(0)("TpoTransId")))
            ' A confirmed sale leaves nothing behind in the pending queue.
            Assert.Equal(0, e.Consulta("SELECT * FROM TransPuntoOFF").Rows.Count)
            ' The terminal and merchant code that the reply brought are kept for the register.
            Assert.Equal(1, e.Consulta("SELECT * FROM TarjetaCajaPlan WHERE CajId = '1' AND ConId = 1 AND TarId = 1").Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub CanjeConfirmadoYRechazadoSinSaldo()
        Using e As New Entorno
            ' Accruing 100 gives a balance of 100 points; redeeming 60 leaves 40.
            e.Vender("A", 100D)
            Dim drMen As DataRow = e.Vender("C", 60D)
            Assert.True(drMen("Aprobado"), drMen("Respuesta"))
            Assert.Equal(60, CInt(drMen("Puntos")))
            Assert.Equal(2, e.Consulta("SELECT * FROM TransPunto").Rows.Count)
            ' With 40 points left, a redemption of 500 exceeds the balance and is rejected with
            ' code 51; the message is never confirmed, so TransPunto still holds two rows.
            drMen = e.Mensaje("C", 500D)
            Assert.False(e.Punto.ProcesarTarjeta(drMen))
            Assert.Equal("51", drMen("CodRespuesta"))
        End Using
    End Sub

    <Fact>
    Public Sub AnulacionDeLoteAbiertoDevolucionTrasElCierreYParametroApagado()
        Using e As New Entorno
            Dim sDocumento As String = e.Vender("A", 80D)("NroDocumento")
            ' An annulment (E) for a sale in the still-open batch keeps its operation code E.
            Dim drMen As DataRow = e.Mensaje("E", 80D)
            drMen("NroDocOriginal") = sDocumento
            Assert.True(e.Punto.ProcesarTarjeta(drMen), drMen("Respuesta"))
            Assert.Equal("E", drMen("Operacion"))
            ' IDConcentrador is 0 for "T" messages, as Mensaje builds them.
            Assert.True(e.Punto.ProcesarCierre(e.Mensaje("T")))
            drMen = e.Mensaje("E", 80D)
            drMen("NroDocOriginal") = sDocumento
            ' The same annulment after the batch closed is turned into a refund, D, by
            ' ProcesarTarjeta.
            Assert.True(e.Punto.ProcesarTarjeta(drMen), drMen("Respuesta"))
            Assert.Equal("D", drMen("Operacion"))
            sDocumento = e.Vender("A", 30D)("NroDocumento")
            ' Parameter 27 set to 0 forbids annulling accruals, so the third annulment is rejected
            ' on that rule.
            e.Base.NadDato.Ejecutar("UPDATE TarjetaParametro SET ParTarValor = 0 WHERE ParTarId = 27")
            drMen = e.Mensaje("E", 30D)
            drMen("NroDocOriginal") = sDocumento
            Assert.False(e.Punto.ProcesarTarjeta(drMen))
            Assert.Contains("No Permite Anualcion Acreditacion", drMen("Respuesta"))
        End Using
    End Sub

    <Fact>
    Public Sub AnulacionSinOriginalOParcialEsRechazada()
        Using e As New Entorno
            Dim sDocumento As String = e.Vender("A", 80D)("NroDocumento")
            ' Annulling 40 of an 80 sale is a partial return, which this card refuses.
            Dim drMen As DataRow = e.Mensaje("E", 40D)
            drMen("NroDocOriginal") = sDocumento
            Assert.False(e.Punto.ProcesarTarjeta(drMen))
            Assert.Equal("Tarjeta no Acepta Devoluciones Parciales", drMen("Respuesta"))
            ' F with the accrual's document number finds no original to match and is rejected
            ' before sending.
            drMen = e.Mensaje("F", 80D)
            drMen("NroDocOriginal") = sDocumento
            Assert.False(e.Punto.ProcesarTarjeta(drMen))
            Assert.Equal("No se encontro TransPunto Original", drMen("Respuesta"))
        End Using
    End Sub

    <Fact>
    Public Sub DevolucionesDirectasSeEnvianSinBuscarOriginal()
        Using e As New Entorno
            e.Vender("A", 50D)
            For Each sOperacion As String In {"D", "G"}
                ' D and G carry no NroDocOriginal, yet both are approved and keep their own
                ' operation code.
                Dim drMen As DataRow = e.Mensaje(sOperacion, 20D)
                Assert.True(e.Punto.ProcesarTarjeta(drMen), drMen("Respuesta"))
                Assert.Equal(sOperacion, drMen("Operacion"))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ConsultaDeSaldoDaLosPuntos()
        Using e As New Entorno
            ' 120.9 accrues 120 points, so the balance query reports 120.
            e.Vender("A", 120.9D)
            Dim drMen As DataRow = e.Mensaje("V")
            Assert.True(e.Punto.ProcesarTarjeta(drMen), drMen("Respuesta"))
            Assert.Equal(120, CInt(drMen("Puntos")))
            ' A balance query leaves no row in the queue.
            Assert.Equal(0, e.Consulta("SELECT * FROM TransPuntoOFF").Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub TALinkEnModoVinculoSinClaves()
        Using e As New Entorno(ComProcesa:=2)
            Dim drMen As DataRow = e.Mensaje("L", 10D)
            ' In link mode ProcesarTALink answers with code 00.
            Assert.True(e.Punto.ProcesarTALink(drMen), drMen("Respuesta"))
            Assert.Equal("00", drMen("CodRespuesta"))
            ' The test expects no key to have been stored during the link-mode session start.
            Assert.Equal(0, e.Base.TAPTClienteClave.ClaveID)
        End Using
    End Sub

    <Fact>
    Public Sub SesionGuardaLasDosClaves()
        Using e As New Entorno
            ' After the two rounds of the session start, ClaveID is 2 and key 1 is also kept.
            Assert.Equal(2, e.Base.TAPTClienteClave.ClaveID)
            Assert.NotEqual("", e.Base.TAPTClienteClave.ConsClave(1))
            ' Sesion derives each key from the client key and its id through SHA-256, so key 1 and
            ' key 2 differ.
            Assert.NotEqual(e.Base.TAPTClienteClave.ConsClave(1), e.Base.TAPTClienteClave.ClaveK)
        End Using
    End Sub

    <Fact>
    Public Sub VentaOffLineSeEnviaAntesDeLaSiguienteYSeAsienta()
        Using e As New Entorno
            Dim drMen As DataRow = e.Mensaje("A", 40D)
            ' Modo and Estado "F" plus a document number and track data make this an offline sale
            ' to be queued.
            drMen("Modo") = "F"
            drMen("Estado") = "F"
            drMen("NroDocumento") = "OFF1"
            drMen("TrackII") = Entorno.NRO_TARJETA & "=2912"
            Assert.True(e.Punto.GrabarTransOFF(drMen))
            ' The track data is stored encrypted, so the column differs from the text written.
            Assert.NotEqual(drMen("TrackII"), e.Consulta("SELECT TpfTrackII FROM TransPuntoOFF").Rows(0)(0))
            ' While the sale is only queued, the reprint takes it from the queue.
            e.Punto.ReImprimirTicket("A")
            Assert.Contains("ACREDITACION PUNTOS", e.Punto.TextoImpresion)
            ' The next online sale first sends the queued one, which is why the queued sale
            ' appears in TransPunto afterwards.
            Assert.True(e.Vender("A", 10D)("Aprobado"))
            Dim dt As DataTable = e.Consulta("SELECT * FROM TransPunto WHERE TpoNroDocumento = 'OFF1'")
            Assert.Equal(1, dt.Rows.Count)
            ' The queued sale gets a server transaction id once sent, keeps its amount of 40, and
            ' leaves the queue.
            Assert.True(CInt(dt.Rows(0)("TpoTransId")) > 0)
            Assert.Equal(40D, CDec(dt.Rows(0)("TpoMonto")))
            Assert.Equal(0, e.Consulta("SELECT * FROM TransPuntoOFF").Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub CierreDeLoteYSusRecuperaciones98Y95()
        Using e As New Entorno
            Dim nCierre As Integer, nBatch As Integer
            AddHandler e.Punto.ProcesoCierre, Sub() nCierre += 1
            ' Transactions with operation "X" are counted as batch uploads sent during a close.
            AddHandler e.Punto.ProcesoTransaccion, Sub(sEmp As String, sCaja As String, sTar As String, sOp As String, nP As Integer, nT As Integer, sCod As String, sProc As String)
                                                         If sOp = "X" Then nBatch += 1
                                                     End Sub
            ' After these two sales the server agrees with the local batch, so the first close
            ' needs no upload.
            e.Vender("A", 300D)
            e.Vender("C", 100D)
            Dim drMen As DataRow = e.Mensaje("T")
            Assert.True(e.Punto.ProcesarCierre(drMen), drMen("Respuesta"))
            Assert.Equal(1, CInt(drMen("Lote")))
            Assert.True(nCierre > 0)
            Assert.Equal(0, nBatch)
            ' Both sales are stamped with batch 1 and a close date.
            Assert.Equal(2, e.Consulta("SELECT * FROM TransPunto WHERE TpoLote = 1 AND TpoFechaCierre IS NOT NULL").Rows.Count)
            ' 98: the restarted stand-in knows only the sale made after it came back.
            e.Vender("G", 20D)
            e.DetenerServidor()
            e.IniciarServidor()
            e.EsperarSesion()
            e.Vender("A", 10D)
            drMen = e.Mensaje("T")
            Assert.True(e.Punto.ProcesarCierre(drMen), drMen("Respuesta"))
            Assert.True(nBatch > 0)
            ' After the recovery, no sale is left in the open batch 0.
            Assert.Equal(0, e.Consulta("SELECT * FROM TransPunto WHERE TpoLote = 0").Rows.Count)
            ' 95: it knows none of the open sales.
            nBatch = 0
            ' This time the restart comes right after the only open sale, so the server knows none
            ' of them when the close arrives.
            e.Vender("G", 15D)
            e.DetenerServidor()
            e.IniciarServidor()
            e.EsperarSesion()
            drMen = e.Mensaje("T")
            Assert.True(e.Punto.ProcesarCierre(drMen), drMen("Respuesta"))
            Assert.True(nBatch > 0)
            Assert.Equal(0, e.Consulta("SELECT * FROM TransPunto WHERE TpoLote = 0").Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub TicketATextoYALineas()
        Using e As New Entorno
            Dim drMen As DataRow = e.Vender("A", 250D)
            e.Punto.TextoImpresion = ""
            e.Punto.ImprimirTicket(drMen)
            ' The card is printed masked to its last four digits.
            Assert.Contains("************9012", e.Punto.TextoImpresion)
            ' The amount is formatted with two decimals, 250 as "250.00".
            Assert.Contains(Format(250D, "0.00"), e.Punto.TextoImpresion)
            Assert.Contains("TICKET: " & drMen("Ticket"), e.Punto.TextoImpresion)
            ' Destination 3 produces the ticket as a list of lines instead of text.
            e.Base.TipoImpDestino = 3
            e.Punto.ImprimirTicket(drMen)
            Assert.Contains(e.Punto.ListaImpresion, Function(l) l.Contains("************9012"))
            ' With printing turned off, ImprimirTicket writes nothing even to the text
            ' destination.
            e.Base.Imprime = False
            e.Punto.TextoImpresion = ""
            e.Base.TipoImpDestino = 2
            e.Punto.ImprimirTicket(drMen)
            Assert.Equal("", e.Punto.TextoImpresion)
        End Using
    End Sub

    <Fact>
    Public Sub ReimpresionDeLaUltimaVentaYDelCierre()
        Using e As New Entorno
            e.Vender("A", 300D)
            Dim drMen As DataRow = e.Vender("C", 70D)
            ' Reprinting "C" takes the last redemption, with its ticket number.
            e.Punto.ReImprimirTicket("C")
            Assert.Contains("CANJE PUNTOS", e.Punto.TextoImpresion)
            Assert.Contains("TICKET: " & drMen("Ticket"), e.Punto.TextoImpresion)
            Assert.True(e.Punto.ProcesarCierre(e.Mensaje("T")))
            ' The close of batch 1 is reprinted by number and lists the 70.00 redemption.
            e.Punto.ReImprimirTicket("T", 1)
            Assert.Contains("CIERRE DE LOTE", e.Punto.TextoImpresion)
            Assert.Contains(Format(70D, "0.00"), e.Punto.TextoImpresion)
        End Using
    End Sub

    <Fact>
    Public Sub ConsultaDeTransaccionPorDocumentoYPorId()
        Using e As New Entorno
            e.Vender("A", 300D)
            Dim drMen As DataRow = e.Vender("C", 70D)
            ' The lookup by document number and operation returns the same transaction, its
            ' amount, batch 1 and the card name.
            Dim drCons As DataRow = e.Punto.ConsultaTransaccion("1", "1", drMen("NroDocumento"), "C")
            Assert.Equal(CInt(drMen("Transaccion")), CInt(drCons("Transaccion")))
            Assert.Equal(70D, CDec(drCons("Monto")))
            Assert.Equal(1, CInt(drCons("Lote")))
            Assert.Equal("Tarjeta Puntos", drCons("Tarjeta"))
            ' The lookup by transaction id leads back to the same document number.
            drCons = e.Punto.ConsultaTransaccionId("1", drMen("Transaccion"), 0)
            Assert.Equal(CStr(drMen("NroDocumento")), drCons("NroDocumento"))
            ' The test expects no row for transaction id 1 in this database.
            Assert.Null(e.Punto.ConsultaTransaccionId("1", 1, 0))
        End Using
    End Sub

    <Fact>
    Public Sub BuscoTarjetaEligeElRangoMasLargo()
        Using e As New Entorno
            ' Card 2 gets the range 601012 to 601012 with length 16, narrower than the range of
            ' card 1.
            e.Base.NadDato.Ejecutar("INSERT INTO Tarjeta (TarId, ConId, TarNombre) VALUES (2, 1, 'Tarjeta Oro');" &
                                    "INSERT INTO TarjetaRango (TarId, TarRanDesde, TarRanHasta, TarRanLargo) VALUES (2, '601012', '601012', 16)")
            Dim nCon As Short, nTar As Short, sNombre As String = ""
            ' The test card number falls in both ranges, and the longer, more specific prefix
            ' wins, giving card 2.
            Assert.True(e.Punto.BuscoTarjeta(Entorno.NRO_TARJETA, nCon, nTar, sNombre))
            Assert.Equal(2S, nTar)
            Assert.Equal("Tarjeta Oro", sNombre)
            ' 6011000000000000 is outside card 2's range, so it falls back to card 1.
            Assert.True(e.Punto.BuscoTarjeta("6011000000000000", nCon, nTar, sNombre))
            Assert.Equal(1S, nTar)
            ' A 12-digit number fails the length of 16, so no card is found.
            Assert.False(e.Punto.BuscoTarjeta("601012345678", nCon, nTar, sNombre))
        End Using
    End Sub

    <Fact>
    Public Sub ParametrosDeTarjetaDeLoMasCercanoALoGeneral()
        Using e As New Entorno
            ' Three rows for card 5: parameter 27 at company level (group 0); 28 general in group
            ' 1; 37 general in group 0.
            e.Base.NadDato.Ejecutar("INSERT INTO TarjetaParametro (EmpId, DepId, TarId, GrpId, ParTarId, ParTarValor) VALUES ('1', '', 5, 0, 27, 1), ('', '', 5, 1, 28, 1), ('', '', 5, 0, 37, 1)")
            Dim dtPar As System.Data.DataTable = Nothing
            e.Punto.BuscoParamTarjeta("1", "1", 1, dtPar)
            ' Parameter 38 is enabled for card 1 by the example data.
            Assert.True(e.Punto.HabilitarParametro(38, dtPar))
            e.Punto.BuscoParamTarjeta("1", "1", 5, dtPar)
            Assert.True(e.Punto.HabilitarParametro(27, dtPar))
            ' While a company row exists for card 5, only that level is read, so 28, set only at
            ' the general level, reads as off.
            Assert.False(e.Punto.HabilitarParametro(28, dtPar))
            e.Base.NadDato.Ejecutar("DELETE FROM TarjetaParametro WHERE TarId = 5 AND EmpId = '1'")
            e.Punto.BuscoParamTarjeta("1", "1", 5, dtPar)
            ' Once the company row is gone, the general group-1 row is used and 28 is on.
            Assert.True(e.Punto.HabilitarParametro(28, dtPar))
            e.Base.NadDato.Ejecutar("DELETE FROM TarjetaParametro WHERE TarId = 5 AND GrpId = 1")
            e.Punto.BuscoParamTarjeta("1", "1", 5, dtPar)
            ' With group 1 gone, the general group-0 row gives 37; a parameter with no row at all,
            ' 99, reads as off.
            Assert.True(e.Punto.HabilitarParametro(37, dtPar))
            Assert.False(e.Punto.HabilitarParametro(99, dtPar))
        End Using
    End Sub

    <Fact>
    Public Sub ParametrosDelPinPad()
        Using e As New Entorno
            e.Punto.CargarParamISO("1", "1", "1")
            ' The example data gives pin-pad port 0, model 1 and terminal type 8.
            Assert.Equal({0, 1, 8}, {e.Punto.PPPuerto, e.Punto.PPModelo, e.Punto.TipoTerminal})
            e.Base.NadDato.Ejecutar("UPDATE Caja SET CajPPPuerto = 3, CajPPModelo = 2")
            e.Punto.CargarParamISO("1", "1", "1")
            ' Port 3 and model 2 switch the terminal type to 9.
            Assert.Equal({3, 2, 9}, {e.Punto.PPPuerto, e.Punto.PPModelo, e.Punto.TipoTerminal})
            e.Base.ApWEB = True
            e.Punto.CargarParamISO("1", "1", "1")
            ' ApWEB forces terminal type 8 whatever the pin-pad settings are.
            Assert.Equal(8, e.Punto.TipoTerminal)
            e.Base.NadDato.Ejecutar("UPDATE Caja SET CajPPPuerto = -1")
            e.Punto.CargarParamISO("1", "1", "1")
            ' Port -1 makes the model read as -1.
            Assert.Equal(-1, e.Punto.PPModelo)
        End Using
    End Sub

    <Fact>
    Public Sub LecturaDeBandaGuardadaCifrada()
        Using e As New Entorno
            Const BANDA As String = "%B6010123456789012^PRUEBA/UNO^2912?"
            Dim nId As Integer = e.Punto.GrabarCajaLectura(BANDA)
            Assert.True(nId > 0)
            ' The magnetic stripe is stored encrypted and read back in clear by its id.
            Assert.NotEqual(BANDA, e.Consulta("SELECT LecTexto FROM CajaLectura").Rows(0)(0))
            Assert.Equal(BANDA, e.Punto.LeerRegistroBanda(nId))
            ' An id with no row gives an empty string.
            Assert.Equal("", e.Punto.LeerRegistroBanda(nId + 1))
        End Using
    End Sub

    <Fact>
    Public Sub NumeradorLocalDeDocumentos()
        Using e As New Entorno
            Dim nUno As Integer, nDos As Integer, nOtro As Integer
            Assert.True(e.Punto.ActualizarNroDocLocal("1", "1", nUno))
            e.Punto.ActualizarNroDocLocal("1", "1", nDos)
            e.Punto.ActualizarNroDocLocal("1", "2", nOtro)
            ' Each depot has its own counter: two calls for depot 1 give 1 and 2, and the first
            ' call for depot 2 gives 1.
            Assert.Equal({1, 2, 1}, {nUno, nDos, nOtro})
        End Using
    End Sub

    <Fact>
    Public Sub MascaraYUltimosCuatro()
        Using e As New Entorno
            Assert.Equal("************9012", e.Punto.MascaraNroTarjeta(Entorno.NRO_TARJETA))
            ' The mask always pads to 16 characters, so even four digits come out as twelve
            ' asterisks plus 9012.
            Assert.Equal("************9012", e.Punto.MascaraNroTarjeta("9012"))
            ' NroTarjeta4 trims the spaces before taking the last four digits, and gives "" for
            ' Nothing.
            Assert.Equal("9012", e.Punto.NroTarjeta4(" " & Entorno.NRO_TARJETA & " "))
            Assert.Equal("", e.Punto.NroTarjeta4(Nothing))
        End Using
    End Sub

    <Fact>
    Public Sub EnlaceCaidoDa93YSeRecupera()
        Using e As New Entorno
            e.DetenerServidor()
            Dim drMen As DataRow = e.Mensaje("V")
            ' With the server gone, the request fails with code 93 instead of waiting.
            Assert.False(e.Punto.ProcesarTarjeta(drMen))
            Assert.Equal("93", drMen("CodRespuesta"))
            e.IniciarServidor()
            ' A restart on the same port is picked up by the client without any action from the
            ' test.
            e.EsperarSesion()
            drMen = e.Mensaje("V")
            Assert.True(e.Punto.ProcesarTarjeta(drMen), drMen("Respuesta"))
        End Using
    End Sub

    <Fact>
    Public Sub CancelarCortaLaEsperaConCodigo99()
        Using e As New Entorno
            Dim drMen As DataRow = e.Mensaje("V")
            e.PausarServidor(True)
            Try
                ' Cancellation is raised from another thread after 1.5 seconds, while
                ' ProcesarTarjeta waits on the frozen server.
                Task.Delay(1500).ContinueWith(Sub() e.Base.NadMensaje.Cancelar = True)
                Dim dInicio As Date = Date.Now
                Assert.False(e.Punto.ProcesarTarjeta(drMen))
                Assert.Equal("99", drMen("CodRespuesta"))
                ' The wait ends soon after cancellation, between 1 and 10 seconds, with code 99.
                Assert.InRange((Date.Now - dInicio).TotalSeconds, 1, 10)
            Finally
                ' Both are reset so the flag does not affect Dispose and the server can be killed
                ' while running.
                e.Base.NadMensaje.Cancelar = False
                e.PausarServidor(False)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub OperacionesRechazadasPorValidacion()
        Using e As New Entorno
            ' Operation Z is rejected by validation before anything is sent.
            Dim drMen As DataRow = e.Mensaje("Z")
            Assert.False(e.Punto.ProcesarTarjeta(drMen))
            Assert.Equal("Operación Especificada no es Válida", drMen("Respuesta"))
            Dim sMsg As String = ""
            ' Marking company 1, register 1 as "P" makes the next request fail with an "in
            ' progress" message.
            Assert.True(e.Base.InTranEmpCaja("1", "1", "P", sMsg))
            drMen = e.Mensaje("V")
            Assert.False(e.Punto.ProcesarTarjeta(drMen))
            Assert.Contains("en Proceso", drMen("Respuesta"))
            e.Vender("A", 10D)
            ' Moving every sale three days back with ParDiaCierre set to 2 puts the batch past its
            ' close deadline, so requests are refused until it is closed.
            e.Base.NadDato.Ejecutar("UPDATE TransPunto SET TpoFecha = @p0", Date.Now.AddDays(-3))
            e.Base.ParDiaCierre = 2
            drMen = e.Mensaje("V")
            Assert.False(e.Punto.ProcesarTarjeta(drMen))
            Assert.Contains("Debe Realizar Cierre de Lote", drMen("Respuesta"))
        End Using
    End Sub

    <Fact>
    Public Sub VentaSinConfirmarSeDescartaEnLaSiguiente()
        Using e As New Entorno
            Dim drMen As DataRow = e.Mensaje("A", 10D)
            Assert.True(e.Punto.ProcesarTarjeta(drMen))
            ' An approved but unconfirmed sale stays in the queue with state 'P'.
            Assert.Equal(1, e.Consulta("SELECT * FROM TransPuntoOFF WHERE TpfEstado = 'P'").Rows.Count)
            ' The next request discards it, so confirming it later finds no original.
            Assert.True(e.Punto.ProcesarTarjeta(e.Mensaje("V")))
            Assert.Equal(0, e.Consulta("SELECT * FROM TransPuntoOFF").Rows.Count)
            Assert.False(e.Punto.ConfirmarTarjeta(drMen))
            Assert.Equal("No se Encontro TransPunto Orginal", drMen("Respuesta"))
        End Using
    End Sub
End Class

''' <summary>The rules of the parts that the jobs rest on: message text, keys, field encryption, printer.</summary>
Public Class PartesTests
    <Fact>
    Public Sub MensajeEnTextoYDeVuelta()
        Dim oIso As New cTAPISOTXTNad
        Dim drMen As DataRow = oIso.CrearEstructura()
        Assert.True(drMen.IsNull("FechaCierre"))
        ' A new structure has every column filled except FechaCierre.
        Assert.DoesNotContain(drMen.Table.Columns.Cast(Of DataColumn), Function(c) c.ColumnName <> "FechaCierre" AndAlso drMen.IsNull(c))
        drMen("Monto") = 1234.56D
        drMen("Aprobado") = True
        drMen("Respuesta") = "Saldo & Puntos = 10 ñ"
        drMen("Fecha") = #12/31/2026 23:59:58#
        Dim drVuelta As DataRow = oIso.CrearEstructura()
        ' Text with "&", "=" and ñ survives the round trip, and both rows give the same text.
        Assert.True(oIso.TXTToRegistro(oIso.RegistroToTXT(drMen), drVuelta))
        Assert.Equal(oIso.RegistroToTXT(drMen), oIso.RegistroToTXT(drVuelta))
        Assert.Equal(1234.56D, drVuelta("Monto"))
        ' Empty text, text without pairs, a non-numeric amount and an unknown field are each
        ' rejected.
        For Each sTexto As String In {"", "sin pares", "Monto=uno", "NoExiste=1"}
            Assert.False(oIso.TXTToRegistro(sTexto, drVuelta), sTexto)
        Next
    End Sub

    <Fact>
    Public Sub ClavesYCamposCifrados()
        Using e As New Entorno
            Dim oClave As TAPuntoGClave.cTClienteClave = e.Base.TAPTClienteClave
            ' A key block too short to read fails and leaves MSError set.
            Assert.False(oClave.GrabarClave("00"))
            Assert.NotEqual("", oClave.MSError)
            ' A well-formed but rejected block leaves ClaveID at 2.
            Assert.False(oClave.GrabarClave("00ABCDEF" & New String("K"c, 32)))
            Assert.Equal(2, oClave.ClaveID)
            ' Id 0 uses the database password, "prueba" as set in Entorno, and id 2 uses the
            ' current session key.
            Assert.Equal("x", e.Base.DesEncCampoBD(e.Base.EncCampoBD("x", "prueba"), 0))
            Assert.Equal("x", e.Base.DesEncCampoBD(e.Base.EncCampoBD("x", oClave.ClaveK), 2))
            ' Decrypting with the wrong id gives "", as do plain text and an empty string with an
            ' unknown id.
            Assert.Equal("", e.Base.DesEncCampoBD(e.Base.EncCampoBD("x", oClave.ClaveK), 1))
            Assert.Equal("", e.Base.DesEncCampoBD("9012", 2))
            Assert.Equal("", e.Base.DesEncCampoBD("", 7))
        End Using
    End Sub

    <Fact>
    Public Sub EnlaceArmaCadaTramaYCambiaDeHost()
        Dim oViejo As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        oViejo.Start()
        Dim nPuerto As Integer = CType(oViejo.LocalEndpoint, Net.IPEndPoint).Port
        Dim oNuevo As New Net.Sockets.TcpListener(Net.IPAddress.Parse("127.0.0.2"), nPuerto)
        oNuevo.Start()
        Dim oTcp As New TAPLibTcpCliente
        Dim aRecibidos As New Concurrent.ConcurrentQueue(Of String)
        AddHandler oTcp.NuevoMensaje, Sub(sMensaje) aRecibidos.Enqueue(sMensaje)
        Try
            oTcp.HostRemoto = "127.0.0.1"
            oTcp.PortRemoto = nPuerto
            oTcp.Conectar()
            Dim oStream As Net.Sockets.NetworkStream = oViejo.AcceptTcpClient().GetStream()
            ' Two frames in one read, then one frame split over two reads.
            For Each sParte As String In {ChrW(2) & "0003ABC" & ChrW(2) & "0003DEF" & ChrW(2) & "0005HE", "LLO"}
                Threading.Thread.Sleep(500)
                oStream.Write(Text.Encoding.ASCII.GetBytes(sParte), 0, sParte.Length)
            Next
            Entorno.Esperar(Function() aRecibidos.Count = 3)
            Assert.Equal({"ABC", "DEF", "HELLO"}, aRecibidos.ToArray())
            ' A new host while connected: the link moves to it, and the old socket is closed.
            oTcp.HostRemoto = "127.0.0.2"
            Assert.True(oNuevo.Pending())
            oStream.ReadTimeout = 5000
            ' A read of 0 bytes shows the old socket was closed from the client side when the host
            ' changed.
            Assert.Equal(0, oStream.Read(New Byte(0) {}, 0, 1))
            ' The new link stays up: the old socket's reader does not close it, so no second
            ' connection follows.
            Dim oNuevaConexion As Net.Sockets.TcpClient = oNuevo.AcceptTcpClient()
            Threading.Thread.Sleep(1000)
            ' Nothing pending after a second shows the client did not connect again.
            Assert.False(oNuevo.Pending())
        Finally
            oTcp.Liberar()
            oTcp.CerrarConexion()
            oViejo.Stop()
            oNuevo.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub TicketALaImpresoraEsUnArchivo()
        Using e As New Entorno
            Dim drMen As DataRow = e.Vender("A", 250D)
            e.Base.TipoImpDestino = 1
            ' Destination 1 writes to the printer name as a path, so a temp file receives the raw
            ' bytes.
            e.Base.NombreImpresora = Path.GetTempFileName
            e.Punto.ImprimirTicket(drMen)
            ' Code page 28591 maps each byte to one character, so the control bytes read back
            ' unchanged.
            Dim sImpreso As String = File.ReadAllText(e.Base.NombreImpresora, Text.Encoding.GetEncoding(28591))
            File.Delete(e.Base.NombreImpresora)
            ' The ticket opens with ESC @, the ESC/POS printer reset, and ends with GS V 1, a
            ' paper cut.
            Assert.StartsWith(ChrW(27) & "@", sImpreso)
            Assert.Contains("************9012", sImpreso)
            Assert.EndsWith(ChrW(29) & "V" & ChrW(1), sImpreso)
        End Using
    End Sub
End Class
