' Runs card points operations (accrual, redemption, their annulments and returns, balance queries)
' and batch closes for one company and register, exchanging message rows with an authorizer
' through the host library and keeping pending and off-line records in the database. Every
' outgoing message is a DataRow from NadISO.CrearEstructura; EnviarMensaje sends it, parses the
' reply into a second row, copies reply values back and checks that echoed fields match.
' ProcesarTarjeta and ProcesarCierre first replay the stored off-line queue through
' ProcesarOffLine, and a new message goes out only once that queue is empty. Call the constructor
' before anything else, then CargarParamISO; ConfirmarTarjeta completes a row that ProcesarTarjeta
' stored. Vouchers are built by ImprimirTicket and collected in TextoImpresion or ListaImpresion.
Imports TAPuntoMCliente
Imports TAPuntoGClave
Imports Nad2010
Imports Nad2010Dato
Imports TAPISOTXTNad
Imports TAPuntoLImpresion
Public Class TAPLibPunto
    ''' <summary>
    ''' Formatting helper used throughout for tolerant conversions (CTInt, CNullStr) and for the
    ''' fixed-width fields built in CodigoProceso.
    ''' </summary>
    Private Fto As New NadFormato
    ''' <summary>
    ''' Builds the shared column layout for every message row (CrearEstructura) and parses reply
    ''' text into that layout (TXTToRegistro), so request and reply rows have the same columns and
    ''' can be compared field by field.
    ''' </summary>
    Private NadISO As New cTAPISOTXTNad
    ''' <summary>
    ''' Source of the current encryption key text and key id (ClaveK, ClaveID), taken from the host
    ''' in the constructor and read each time card data is stored.
    ''' </summary>
    Private NadTClave As cTClienteClave
    Private NadDato As NadAccesoDato
    ''' <summary>
    ''' Created on the first ImprimirTicket call and reused by later calls, so printer settings are
    ''' copied onto it again each time.
    ''' </summary>
    Private NadImp As cTImpresion

    ''' <summary>
    ''' Host library, shared for the object's lifetime. It provides message transport, the
    ''' per-register transaction lock, field encryption, print settings and the current Empresa,
    ''' Caja and Deposito.
    ''' </summary>
    Private objLibBase As TAPLibBase
    Private objCaj As clsCaja
    Private objTar As clsTarjeta
    Private objTra As clsTransPunto
    Private objParam As clsParametro
    Private objEmp As clsEmpresa

    ''' <summary>
    ''' Filled only by CargarParamISO and exposed through the read-only PPPuerto, PPModelo and
    ''' TipoTerminal properties. They stay 0 until that method runs.
    ''' </summary>
    Private nCajPPPuerto As Integer
    Private nCajPPModelo As Integer
    Private nCajTipoTerminal As Integer
    ''' <summary>
    ''' Voucher text buffer. ProcesarTarjeta, ProcesarTALink, ProcesarCierre, ReImprimirTicket and
    ''' CargarParamISO clear it, and ImprimirTicket appends to it when the print destination is 2,
    ''' so one close can add several vouchers.
    ''' </summary>
    Private sTextoImpresion As String
    ''' <summary>
    ''' Replaced whole, not appended, by ImprimirTicket when the print destination is 3.
    ''' </summary>
    Private aListaImpresion() As String

    Public Enum TIPO_TARJETA
        TipTarjeta = 1
        TipTelefonia = 3
        TipCredito = 4
        TipDebito = 5
        TipBPS = 6
        TipPUNTO = 8
    End Enum

    ''' <summary>
    ''' Value 0 selects the peso merchant-code columns in CargarCajaTerminal and GrabarCajaTerminal;
    ''' every other value uses the dollar columns. ProcesarCierre always sets Pesos.
    ''' </summary>
    Public Enum TIPO_MONEDA
        Pesos = 0
        Dolares = 1
    End Enum

    'Tipos de Terminal
    Public Enum TIPO_TERMINAL
        ''' <summary>
        ''' CargarParamISO starts from LectorBanda and switches to LectorChip only for the chip
        ''' pinpad model when the host is not a web application.
        ''' </summary>
        SinLector = 0
        LectorBanda = 8
        LectorChip = 9
    End Enum

    'Modelos de Terminales
    Public Enum TIPO_PPMODELO
        ''' <summary>
        ''' CargarParamISO sets ppNo when the register's configured pinpad port is negative.
        ''' </summary>
        ppNo = -1
        ppVFVX800 = 1
        ppVFVX800CHIP = 2
    End Enum

    'Tipos de Lectores
    Public Enum TIPO_MODOLECTURA
        ''' <summary>
        ''' ImprimirTicket maps these values to the printed read-mode text. LecCOMELECTRONICO and
        ''' any unlisted value print as "Banda".
        ''' </summary>
        LecMANUAL = 1
        LecBANDA = 2
        LecCHIP = 5
        LecCOMELECTRONICO = 81
    End Enum

    'Tipos de Modos de Operacion
    Public Structure TIPO_MODOOPERACION
        ''' <summary>
        ''' Holds only string constants; the private field is there because a Visual Basic Structure
        ''' must declare at least one instance member.
        ''' </summary>
        Private x As Object
        Const OnLinea As String = "L"
        Const OffLinea As String = "F"
    End Structure


    'Tipos de Operaciones por Modalidad
    Public Structure TIPO_OPERACION
        Private x As Object
        ''' <summary>
        ''' Public names for the single-letter operation codes that the Select Case blocks in this
        ''' class test as literals ("A", "C", "E", "F", "D", "G", "V", "T", "L").
        ''' </summary>
        Const AcreditarPunto As String = "A"
        Const AnulAcreditarPunto As String = "E"
        Const DevAcreditarPunto As String = "D"
        Const CanjePunto As String = "C"
        Const AnulCanjePunto As String = "F"
        Const DevCanjePunto As String = "G"
        Const Consulta As String = "V"
        Const Cierre As String = "T"
        Const TALink As String = "L"
    End Structure

    ''' <summary>
    ''' Adds the internal codes X (confirmation), B (batch item) and U (close after card batch).
    ''' SumarTotalLote and SumarTotalTarjeta pass the C, G and F members to the totals queries.
    ''' </summary>
    Private Structure OPERACION_TARJETA
        Private x As Object
        Const AcreditarPunto As String = "A"
        Const AnulAcreditarPunto As String = "E"
        Const DevAcreditarPunto As String = "D"
        Const CanjePunto As String = "C"
        Const AnulCanjePunto As String = "F"
        Const DevCanjePunto As String = "G"
        Const Consulta As String = "V"
        Const Confirmacion As String = "X"
        Const Cierre As String = "T"
        Const Batch As String = "B"
        Const CierreBatch As String = "U"
    End Structure

    ''' <summary>
    ''' The TpfEstado values handled for stored records: ConfirmarTarjeta branches on P and X, and
    ''' ProcesarOffLine resends F and confirms X.
    ''' </summary>
    Public Structure TRANS_ESTADO
        Private x As Object
        Const OffLinea As String = "F"
        Const Confirmar As String = "X"
        Const Pendiente As String = "P"
    End Structure

    Public Structure CODIGO_RESPUESTA 'Estados de Solicitud de Transaccion. Se toman los que corresponden a Resp=2
        Private x As Object
        Const TimeOutError As String = "97"
        ''' <summary>
        ''' ProcesarCierre stops looping over the remaining register configurations when a close
        ''' comes back with this code.
        ''' </summary>
        Const ServidorApagado As String = "93"
        Const TransNoCompleta As String = "99"
        Const ErrorDelSistema As String = "96"
        Const NegarTrans As String = "N1"
        Const Procesando As String = "N2"
        Const Procesado As String = "N3"
        Const ProcTransIni As String = "N5"

        Const ProcTrans As String = "N6"
        Const ProcTransFin As String = "N7"
        Const AutorizarOFF As String = "N9"

        Const Aprobado As String = "00"
        ''' <summary>
        ''' When a close answer carries 95, ProcesarCierre unloads the batch as B messages and then
        ''' sends a "U" close.
        ''' </summary>
        Const BatchTarjeta As String = "95"
        ''' <summary>
        ''' When a close answer carries 98, ProcesarCierre unloads the batch as X confirmations and
        ''' then repeats the "T" close with CodProceso "01".
        ''' </summary>
        Const BatchServidor As String = "98"

        Const TarjetaVencida As String = "54"
        Const PINIncorrecto As String = "55"

    End Structure


    ''' <summary>
    ''' Raised through NotificarProceso once per replayed or unloaded record with its position and
    ''' the total, then once more with CodProceso "N7" when the loop ends.
    ''' </summary>
    Public Event ProcesoTransaccion(ByVal Empresa As String, ByVal Caja As String, ByVal Tarjeta As String, ByVal Operacion As String, ByVal TraProceso As Integer, ByVal TraTotal As Integer, ByVal CodProceso As String, ByVal Proceso As String)
    ''' <summary>
    ''' Raised through NotificarCierre before and during each close with the counts and amounts from
    ''' CrearCierre, and always at the end with "N7" and zero totals.
    ''' </summary>
    Public Event ProcesoCierre(ByVal Empresa As String, ByVal Caja As String, ByVal Tarjeta As String, ByVal Operacion As String, ByVal TotCompra As Integer, ByVal TotDevolucion As Integer, ByVal TotAnulacion As Integer, ByVal MontCompra As Decimal, ByVal MontDevolucion As Decimal, ByVal MontAnulacion As Decimal, ByVal CodProceso As String, ByVal Proceso As String)

    ''' <summary>
    ''' Reports the pinpad port read by CargarParamISO, 0 before that call.
    ''' </summary>
    Public ReadOnly Property PPPuerto() As Integer
        Get
            Return nCajPPPuerto
        End Get
    End Property
    Public ReadOnly Property PPModelo() As Integer
        Get
            Return nCajPPModelo
        End Get
    End Property
    Public ReadOnly Property TipoTerminal() As Integer
        Get
            Return nCajTipoTerminal
        End Get
    End Property

    Public Property TextoImpresion() As String
        Set(ByVal value As String)
            sTextoImpresion = value
        End Set
        Get
            Return sTextoImpresion
        End Get
    End Property

    Public Property ListaImpresion() As String()
        Set(ByVal value As String())
            aListaImpresion = value
        End Set
        Get
            Return aListaImpresion
        End Get
    End Property

    ''' <summary>
    ''' Sends drMen and merges the reply into it. The return value only says whether a reply
    ''' arrived, parsed and matched the request's echoed fields; the authorizer's verdict is the
    ''' Aprobado column, so callers read that and mostly ignore the return.
    ''' </summary>
    Private Function EnviarMensaje(ByRef drMen As System.Data.DataRow) As Boolean
        EnviarMensaje = False
        Dim sRespuesta As String
        Try
            ' Cleared before sending. If the transport returns False, the row keeps Aprobado False
            ' and whatever CodRespuesta and Respuesta the caller preset (for example "N1" from
            ' ProcesarTarjeta or CrearConfirmar).
            drMen.Item("Aprobado") = False
            If objLibBase.NadMensaje.EnviarMenasaje(drMen, sRespuesta) Then
                Dim drRespISO As DataRow = NadISO.CrearEstructura
                If NadISO.TXTToRegistro(sRespuesta, drRespISO) Then
                    ' Reply values are copied before the check, so when verification fails the row
                    ' already holds the reply's values and only Aprobado, CodRespuesta and
                    ' Respuesta are overwritten below.
                    CargarRespuesta(drMen, drRespISO)
                    ' Which fields must match depends on the operation; see VerificaRespuesta.
                    If VerificaRespuesta(drMen, drRespISO) Then
                        EnviarMensaje = True
                    Else
                        drMen.Item("Aprobado") = False
                        drMen.Item("CodRespuesta") = "N1"
                        drMen.Item("Respuesta") = "ERROR en Mensaje Recibido - No Corresponden los Valores"
                    End If
                Else
                    drMen.Item("Aprobado") = False
                    drMen.Item("CodRespuesta") = "N1"
                    drMen.Item("Respuesta") = "ERROR en Mensaje Recibido"
                End If
            End If
        Catch ex As Exception
            drMen.Item("Aprobado") = False
            drMen.Item("CodRespuesta") = "N1"
            drMen.Item("Respuesta") = ex.GetBaseException.Message
        End Try
    End Function

    ''' <summary>
    ''' Main entry for a card operation. It presets a failure answer, validates the operation,
    ''' checks that the batch is not overdue, locks the register, loads the terminal configuration,
    ''' replays the off-line queue, sends the new message and, for approved non-query operations,
    ''' stores a pending record for ConfirmarTarjeta. The result is the row's Aprobado value.
    ''' </summary>
    Public Function ProcesarTarjeta(ByRef drMen As System.Data.DataRow) As Boolean
        Dim Msg As String
        Try
            ' Every early Exit Try leaves these presets in place except Respuesta, which the
            ' failing step overwrites.
            sTextoImpresion = ""
            drMen.Item("Procesada") = False
            drMen.Item("Aprobado") = False
            drMen.Item("CodRespuesta") = "N1"
            drMen.Item("Respuesta") = "ERROR al Procesar TransPunto"
            ' Builds the process id from "T", the company and the register; see CodigoProceso.
            drMen.Item("IdProceso") = CodigoProceso("T", drMen.Item("Empresa"), drMen.Item("Caja"))
            ' A and C go straight through. E, F, D and G go through ValidarDevolAnula, which can
            ' rewrite Operacion to another of these four codes. V is a query. Any other code is
            ' rejected with its own message.
            Select Case drMen.Item("Operacion")
                Case "A", "C"
                Case "E", "F", "D", "G"
                    If Not ValidarDevolAnula(drMen) Then Exit Try
                Case "V"
                Case Else
                    drMen.Item("Respuesta") = "Operación Especificada no es Válida"
                    Exit Try
            End Select
            ' Fails when the open batch has been open longer than the host's ParDiaCierre days;
            ' see ValidarCierreLote.
            If Not ValidarCierreLote(drMen.Item("Empresa"), drMen.Item("Caja"), drMen.Item("IdTarjeta"), Msg) Then
                drMen.Item("Respuesta") = Msg
                Exit Try
            End If
            ' Claims the register for a "P" operation; the Finally block below calls
            ' FinTranEmpCaja for the same company and register.
            If Not objLibBase.InTranEmpCaja(drMen.Item("Empresa"), drMen.Item("Caja"), "P", Msg) Then
                drMen.Item("Respuesta") = Msg
                Exit Try
            End If
            ' Fills CodComercio and IdTerminal from the register's card configuration and resets
            ' ModRegTerminal, which CargarRespuesta may later set.
            CargarCajaTerminal(drMen)
            ' Called for this company and register before the off-line queue is read.
            objTra.BorrarTarjetaPendOFF(drMen.Item("Empresa"), drMen.Item("Caja"), True)

            ' The new message is sent only after the whole off-line queue has been sent and
            ' confirmed. On the first failure drMen carries that record's error and nothing new is
            ' sent.
            If ProcesarOffLine(drMen) Then
                EnviarMensaje(drMen)
                ' Saves merchant code and terminal only when CargarRespuesta marked them new or
                ' changed; otherwise it returns at once.
                GrabarCajaTerminal(drMen)
                ' Approved non-query operations are stored with Estado "P". GrabarTarjetaOFF
                ' writes the new record id into IdTarjetaOFF, which the caller later passes to
                ' ConfirmarTarjeta.
                If drMen.Item("Aprobado") AndAlso (drMen.Item("Operacion") <> "V") Then
                    drMen.Item("Estado") = "P"
                    GrabarTarjetaOFF(drMen)
                End If
            End If
            ProcesarTarjeta = drMen.Item("Aprobado")
        Catch ex As Exception
            drMen.Item("Aprobado") = False
            drMen.Item("CodRespuesta") = "N1"
            drMen.Item("Respuesta") = ex.GetBaseException.Message
        Finally
            ' Runs on every path, including validation failures, success and exceptions.
            objLibBase.FinTranEmpCaja(drMen.Item("Empresa"), drMen.Item("Caja"))
        End Try
    End Function

    ''' <summary>
    ''' Sends drMen as given, with no operation check, lock request or off-line replay, and returns
    ''' the reply's Aprobado. The Finally still calls FinTranEmpCaja for the row's company and
    ''' register.
    ''' </summary>
    Public Function ProcesarTALink(ByRef drMen As System.Data.DataRow) As Boolean
        ProcesarTALink = False
        Try
            sTextoImpresion = ""
            drMen.Item("Procesada") = False
            drMen.Item("Aprobado") = False
            drMen.Item("CodRespuesta") = "N1"
            drMen.Item("Respuesta") = "ERROR al Procesar TALink"
            drMen.Item("IdProceso") = CodigoProceso("T", drMen.Item("Empresa"), drMen.Item("Caja"))

            EnviarMensaje(drMen)
            ProcesarTALink = drMen.Item("Aprobado")
        Catch ex As Exception
            drMen.Item("Aprobado") = False
            drMen.Item("CodRespuesta") = "N1"
            drMen.Item("Respuesta") = ex.GetBaseException.Message
        Finally
            objLibBase.FinTranEmpCaja(drMen.Item("Empresa"), drMen.Item("Caja"))
        End Try
    End Function

    ''' <summary>
    ''' Completes an operation stored by ProcesarTarjeta or GrabarTransOFF. The stored record is
    ''' reloaded by IdTarjetaOFF and drMen is rebuilt from it. State X is already confirmed and
    ''' returns at once. State P in off-line mode "F" is marked F for later replay. State P in
    ''' on-line mode is marked X and then confirmed with the authorizer.
    ''' </summary>
    Public Function ConfirmarTarjeta(ByRef drMen As System.Data.DataRow) As Boolean
        Dim drOFF As System.Data.DataRow
        ConfirmarTarjeta = False
        Try
            ' IdTarjetaOFF is the TpfId that GrabarTarjetaOFF wrote back to the caller's row.
            Dim dtOff As System.Data.DataTable = objTra.ConsTransOFF("TpfId = " & drMen.Item("IdTarjetaOFF"), "")
            If dtOff.Rows.Count > 0 Then
                drOFF = dtOff.Rows(0)
                ' The caller's document number replaces the stored one before the rebuild, so the
                ' rebuilt row and the ActualizarEstadoOFF calls carry the final document number.
                drOFF.Item("TpfNroDocumento") = drMen.Item("NroDocumento")
                ' Kept aside because TransOFFMensaje overwrites InfAdicionalC59 with the stored
                ' value; the caller's value is restored right after.
                Dim sTextoAdicional As String = drMen.Item("InfAdicionalC59")
                ' drMen is ByRef, so the caller receives this new row and not the one it passed
                ' in.
                drMen = TransOFFMensaje(drOFF)
                drMen.Item("InfAdicionalC59") = sTextoAdicional
                drMen.Item("Aprobado") = True
                drMen.Item("CodRespuesta") = "00"
                drMen.Item("Respuesta") = "TransPunto Confirmada con Exito"
                Select Case drOFF.Item("TpfEstado")
                    Case "X"
                        ' When the stored lote is 0, the voucher lote becomes the highest lote for
                        ' this company, register, card and terminal plus one; for example 41
                        ' becomes 42.
                        If Fto.CTInt(drMen.Item("Lote")) = 0 Then drMen.Item("Lote") = objTra.MaxLoteConcentradorCaja(drMen.Item("Empresa"), drMen.Item("Caja"), drMen.Item("IdTarjeta"), drMen.Item("IdTerminal")) + 1
                        drMen.Item("Aprobado") = True
                        drMen.Item("CodRespuesta") = "00"
                        drMen.Item("Respuesta") = "Aprobado"
                        ConfirmarTarjeta = True
                        Exit Function
                    Case "P"
                        If Fto.CTInt(drMen.Item("Lote")) = 0 Then drMen.Item("Lote") = objTra.MaxLoteConcentradorCaja(drMen.Item("Empresa"), drMen.Item("Caja"), drMen.Item("IdTarjeta"), drMen.Item("IdTerminal")) + 1
                        ' Off-line mode: the record is only moved to state F and success is
                        ' returned; ProcesarOffLine sends it on a later operation.
                        If drOFF.Item("TpfModo") = "F" Then
                            If Not objTra.ActualizarEstadoOFF(drOFF.Item("TpfId"), "F", drOFF.Item("TpfNroDocumento"), True) Then
                                drMen.Item("Aprobado") = False
                                drMen.Item("CodRespuesta") = "96"
                                drMen.Item("Respuesta") = "ERROR al Actualizar TransPunto a Confirmar"
                                ConfirmarTarjeta = False
                                Exit Function
                            End If
                            ConfirmarTarjeta = True
                            Exit Function
                        Else
                            ' On-line mode: the record moves to X and execution leaves the Select
                            ' to send the confirmation below.
                            If Not objTra.ActualizarEstadoOFF(drOFF.Item("TpfId"), "X", drOFF.Item("TpfNroDocumento"), True) Then
                                drMen.Item("Aprobado") = False
                                drMen.Item("CodRespuesta") = "96"
                                drMen.Item("Respuesta") = "ERROR al Actualizar TransPunto a Confirmar"
                                ConfirmarTarjeta = False
                                Exit Function
                            End If
                        End If
                    Case Else
                        drMen.Item("Aprobado") = False
                        drMen.Item("CodRespuesta") = "N1"
                        drMen.Item("Respuesta") = "No se Encontro TransPunto Orginal"
                        ConfirmarTarjeta = False
                        Exit Function
                End Select
            Else
                drMen.Item("Aprobado") = False
                drMen.Item("CodRespuesta") = "N1"
                drMen.Item("Respuesta") = "No se Encontro TransPunto Orginal"
                ConfirmarTarjeta = False
                Exit Function
            End If
        Catch ex As Exception
            drMen.Item("Aprobado") = False
            drMen.Item("CodRespuesta") = "N1"
            drMen.Item("Respuesta") = ex.GetBaseException.Message
            ConfirmarTarjeta = False
            Exit Function
        End Try
        ' Sends the X confirmation for the reloaded record. Any failure or exception here is
        ' swallowed and success is still returned; ProcesarOffLine confirms records whose
        ' TpfEstado is X on later operations.
        Try
            Dim sCod As String = ""
            Dim sResp As String = ""
            ProcesarConfirmar(drOFF, sCod, sResp)
        Catch ex As Exception
        End Try
        drMen.Item("Aprobado") = True
        ConfirmarTarjeta = True
    End Function

    ''' <summary>
    ''' Stores an operation as an off-line record without contacting the authorizer. Queries (V)
    ''' return True and store nothing. A lote of 0 is replaced by the next lote number before
    ''' saving.
    ''' </summary>
    Public Function GrabarTransOFF(ByRef drMen As System.Data.DataRow) As Boolean
        GrabarTransOFF = False
        Try
            If drMen.Item("Operacion") = "V" Then Return True
            If Fto.CTInt(drMen.Item("Lote")) = 0 Then drMen.Item("Lote") = objTra.MaxLoteConcentradorCaja(drMen.Item("Empresa"), drMen.Item("Caja"), drMen.Item("IdTarjeta"), drMen.Item("IdTerminal")) + 1
            GrabarTransOFF = GrabarTarjetaOFF(drMen)
        Catch ex As Exception
            drMen.Item("Aprobado") = False
            drMen.Item("CodRespuesta") = "N1"
            drMen.Item("Respuesta") = ex.GetBaseException.Message
        End Try
    End Function

    'Busca Nombre de Tarjeta y el Id segun el Nro de Tarjeta
    Public Function BuscoTarjeta(ByVal TarNro As String, ByRef TarIdConcentrador As System.Int16, ByRef TarIdTarjeta As System.Int16, ByRef TarNom As System.String) As Boolean
        ' Finds the card type whose number range best matches TarNro. For each range the prefix
        ' length is the trimmed length of TarRanHasta. The prefix's numeric value must lie between
        ' TarRanDesde and TarRanHasta, and the trimmed number's length must equal TarRanLargo. The
        ' longest matching prefix wins, and on equal lengths the first row read is kept. Example:
        ' a 16-digit number starting 4512 matches a range 45–45 (length 2) and a range 4512–4512
        ' (length 4); the second one fills the ByRef outputs.
        BuscoTarjeta = False
        Dim dtTar As System.Data.DataTable = objTar.ConsTarjetaRango("", "")
        If dtTar.Rows.Count > 0 Then
            Dim drFil As System.Data.DataRow
            Dim nLen As Integer
            Dim nMaxLen As Integer = 0
            For Each drFil In dtTar.Rows
                nLen = Len(Microsoft.VisualBasic.Trim(drFil.Item("TarRanHasta")))
                If Microsoft.VisualBasic.Val(Microsoft.VisualBasic.Left(TarNro, nLen)) >= Microsoft.VisualBasic.Val(drFil.Item("TarRanDesde")) And
                Microsoft.VisualBasic.Val(Microsoft.VisualBasic.Left(TarNro, nLen)) <= Microsoft.VisualBasic.Val(drFil.Item("TarRanHasta")) And
                Microsoft.VisualBasic.Len(Microsoft.VisualBasic.Trim(TarNro)) = Microsoft.VisualBasic.Val(drFil.Item("TarRanLargo")) Then
                    If nLen > nMaxLen Then
                        nMaxLen = nLen
                        TarIdTarjeta = drFil.Item("TarId")
                        TarIdConcentrador = drFil.Item("ConId")
                        TarNom = drFil.Item("TarNombre")
                        BuscoTarjeta = True
                    End If
                End If
            Next
        Else
            BuscoTarjeta = False
            Exit Function
        End If
        ' The ByRef outputs are written only when a range matches; otherwise they keep the
        ' caller's values and the result is False.
        dtTar = Nothing

    End Function

    ''' <summary>
    ''' Looks up card parameters from most specific to least specific, stopping at the first query
    ''' that returns rows: company and local, then company only, then the company's group
    ''' (EmgGrpId), then the global rows with group 0. dtParam always ends holding the last query's
    ''' result, which may be empty.
    ''' </summary>
    Public Sub BuscoParamTarjeta(ByVal Empresa As String, ByVal Local As String, ByVal IdTar As Integer, ByRef dtParam As System.Data.DataTable)
        Dim oEmp As New clsEmpresa(objLibBase.NadDato)
        dtParam = objParam.ConsTarjetaParam(Empresa, Local, IdTar, 0)
        If dtParam.Rows.Count = 0 Then
            dtParam = objParam.ConsTarjetaParam(Empresa, "", IdTar, 0)
            If dtParam.Rows.Count = 0 Then
                Dim dtEmp As DataTable = oEmp.ConsEmpId(Empresa)
                Dim nGrpId As Integer
                If dtEmp.Rows.Count > 0 Then
                    ' A company that is not found uses group 0, which makes the group query the
                    ' same as the final global query.
                    nGrpId = dtEmp(0).Item("EmgGrpId")
                Else
                    nGrpId = 0
                End If
                dtParam = objParam.ConsTarjetaParam("", "", IdTar, nGrpId)
                If dtParam.Rows.Count = 0 Then
                    dtParam = objParam.ConsTarjetaParam("", "", IdTar, 0)
                End If
            End If
        End If
    End Sub

    Private Function TarjetaTipoOFF(ByVal IdTarjeta As Int16, ByVal TipoPlan As System.Int16) As Boolean
        TarjetaTipoOFF = True
        If TipoPlan = 0 Then Exit Function
        Dim dtTar As System.Data.DataTable = objTar.ConsTarjetaTipo("TarId = " & IdTarjeta, "")
        If dtTar.Rows.Count > 0 Then
            TarjetaTipoOFF = dtTar.Rows(0).Item("TarTipoNombre")
        End If
    End Function

    ''' <summary>
    ''' Masks a card number for display. A 4-character input is treated as the last four digits and
    ''' padded to 16 characters. Otherwise every character except the last four becomes "*".
    ''' Example: "4512345678901234" gives twelve asterisks followed by "1234". Inputs of 1 to 3
    ''' characters come back unmasked, and an empty input gives "".
    ''' </summary>
    Public Function MascaraNroTarjeta(ByVal Numero As String) As String
        Numero = Microsoft.VisualBasic.Trim(Numero)
        If Numero.Length = 4 Then
            Return MascaraLargoTarjeta(Numero, 16)
        End If
        MascaraNroTarjeta = ""
        Dim i As Integer
        For i = 1 To Microsoft.VisualBasic.Len(Numero)
            If i <= Microsoft.VisualBasic.Len(Numero) - 4 Then
                MascaraNroTarjeta &= "*"
            Else
                ' Appends the last four characters in one step and stops the loop.
                MascaraNroTarjeta &= Microsoft.VisualBasic.Mid(Numero, i, 4)
                Exit For
            End If
        Next
    End Function
    ''' <summary>
    ''' Pads on the left with "*"; for example "1234" with the default length 16 gives twelve
    ''' asterisks and "1234". Inputs already at or above Largo come back unchanged.
    ''' </summary>
    Public Function MascaraLargoTarjeta(ByVal NroTarjeta4 As String, Optional ByVal Largo As Int16 = 16) As String
        Return NroTarjeta4.PadLeft(Largo, "*")
    End Function

    ''' <summary>
    ''' Builds and prints a voucher from a message row. Close operations (T, U) list totals for each
    ''' card of the concentrator; every other operation prints the transaction fields. Depending on
    ''' the print destination, the result is appended to TextoImpresion or replaces ListaImpresion.
    ''' </summary>
    Public Sub ImprimirTicket(ByRef drMen As System.Data.DataRow)
        Dim Msg() As String
        Dim sTot() As String
        ' Nothing is printed and no buffer changes when the host has printing turned off.
        If Not objLibBase.Imprime Then Exit Sub
        If IsNothing(NadImp) Then NadImp = New cTImpresion
        Dim oImp As cTImpresion = NadImp

        oImp.TipoImpDestino = objLibBase.TipoImpDestino
        oImp.TipoImpresora = objLibBase.TipoImpresora
        oImp.ModImpresora = objLibBase.ModImpresora
        oImp.NombreImpresora = objLibBase.NombreImpresora
        oImp.PuertoSerial = objLibBase.PuertoSerial
        oImp.Copias = objLibBase.Copias
        oImp.Comercio = objLibBase.Comercio
        oImp.DirTel = objLibBase.DirTel
        oImp.RUC = objLibBase.RUC
        oImp.Tarjeta = drMen.Item("Tarjeta")
        oImp.CodComercio = drMen.Item("CodComercio")
        oImp.IDTerminal = drMen.Item("IdTerminal")
        oImp.Lote = drMen.Item("Lote")
        oImp.Fecha = drMen.Item("Fecha")
        oImp.Hora = drMen.Item("Hora")
        Select Case drMen.Item("Operacion")
            ' Close voucher: for each card of the row's concentrator, two total strings are
            ' computed. They differ only in the fifth argument, 0 then 1, and both use the row's
            ' terminal and lote.
            Case "T", "U"
                oImp.Operacion = "T"
                oImp.FechaCierre = drMen.Item("FechaCierre")
                Dim dtTar As DataTable = objTar.ConsTarjeta("ConId = " & drMen.Item("IDConcentrador"), "")
                Dim drTar As DataRow
                Dim i As Integer = 1
                Dim j As Integer = 1
                For Each drTar In dtTar.Rows
                    'Compra
                    Dim TotComp As String = SumarTotalTarjeta(drMen.Item("Empresa"), drMen.Item("Caja"), drTar.Item("TarId"), drMen.Item("IdTerminal"), 0, drMen.Item("Lote"))
                    'Devol
                    Dim TotDev As String = SumarTotalTarjeta(drMen.Item("Empresa"), drMen.Item("Caja"), drTar.Item("TarId"), drMen.Item("IdTerminal"), 1, drMen.Item("Lote"))
                    ' A card with neither string empty-free is skipped, so only cards with
                    ' movements appear on the voucher.
                    If TotComp <> "" Or TotDev <> "" Then
                        ' Arrays grow to index j*2 and are filled at i and i+1 with i = 2j-1, so
                        ' index 0 is never used. After two cards both arrays have length 5 and
                        ' hold items 1 to 4.
                        ReDim Preserve Msg(j * 2)
                        ReDim Preserve sTot(j * 2)
                        Msg(i) = UCase(drTar.Item("TarNombre")) & " "
                        Msg(i + 1) = UCase(drTar.Item("TarNombre")) & " "
                        sTot(i) = TotComp
                        sTot(i + 1) = TotDev
                        i = i + 2
                        j = j + 1
                    End If
                Next
                ' When no card had totals the arrays were never created and no close voucher is
                ' printed.
                If IsNothing(Msg) Then Exit Sub
                oImp.TarjetaCierre = Msg
                oImp.TotalCierre = sTot
            Case Else
                oImp.Operacion = drMen.Item("Operacion")
                ' A transaction still in the open batch prints the next lote, which is the last
                ' closed lote for the concentrator and terminal plus one.
                If drMen.Item("Lote") = 0 Then
                    oImp.Lote = objTra.ConsUltimoLoteTarjeta(drMen.Item("Empresa"), drMen.Item("Caja"), drMen.Item("IDConcentrador"), drMen.Item("IdTerminal")) + 1
                End If
                oImp.Titular = drMen.Item("Titular")
                oImp.NroTarjeta = drMen.Item("NroTarjeta")
                oImp.CI = drMen.Item("CI")
                ' The expiry is always printed masked.
                oImp.Vencimiento = "****"
                oImp.Moneda = drMen.Item("Moneda")
                oImp.Monto = drMen.Item("Monto")
                oImp.Ticket = drMen.Item("Ticket")
                oImp.Autorizacion = Fto.CNullStr(drMen.Item("Autorizacion"))
                oImp.Cuotas = drMen.Item("Cuotas")
                oImp.Plan = drMen.Item("Plan")
                oImp.TipoPlan = drMen.Item("TipoPlan")
                oImp.Modo = drMen.Item("Modo")
                oImp.Puntos = drMen.Item("Puntos")
                ' The invoice number is characters 3 to 14 of InfAdicionalC59, trimmed;
                ' MensajeTransOFF cuts TpfFactura from the same positions.
                oImp.NroFactura = Mid(drMen.Item("InfAdicionalC59"), 3, 12).Trim
                oImp.PlanVenta = ""
                ' The plan name is printed only when a plan id is set. Plans are filtered by
                ' company and card, and then the view is narrowed to the plan id.
                If Fto.CTInt(drMen.Item("IDTarjetaPlan")) > 0 Then

                    Dim dtPla As DataTable = objTar.ConsTarjetaPlan("EmpId = '" & TextoFiltro(drMen.Item("Empresa")) & "' And TarId = " & drMen.Item("IdTarjeta"), "")
                    dtPla.DefaultView.RowFilter = "CodTarjetaPlan = " & drMen.Item("IDTarjetaPlan")
                    If dtPla.DefaultView.Count > 0 Then
                        oImp.PlanVenta = dtPla.DefaultView.Item(0).Item("TipoPlan")
                    End If
                End If
                oImp.TextoAdicional = Fto.CNullStr(drMen.Item("TextoAdicional"))
                oImp.NroDocumento = drMen.Item("NroDocumento")
                Dim dMod As Double
                ' Val accepts a numeric or text read mode; for example "5" prints "Chip", and an
                ' empty value becomes 0 and prints "Banda".
                dMod = Val(drMen.Item("ModoLectura"))
                If dMod = TIPO_MODOLECTURA.LecMANUAL Then
                    oImp.ModoLecturaTexto = "Manual"
                ElseIf dMod = TIPO_MODOLECTURA.LecBANDA Then
                    oImp.ModoLecturaTexto = "Banda"
                ElseIf dMod = TIPO_MODOLECTURA.LecCHIP Then
                    oImp.ModoLecturaTexto = "Chip"
                Else
                    oImp.ModoLecturaTexto = "Banda"
                End If
        End Select

        oImp.ImprimirVoucher() 'Imprimir Voucher en Esc/Pos
        ' Destination 2 accumulates text across calls, while destination 3 keeps only the last
        ' voucher's line list. Any other destination leaves both buffers unchanged.
        If objLibBase.TipoImpDestino = 2 Then
            sTextoImpresion &= oImp.TextoImpresion
        ElseIf objLibBase.TipoImpDestino = 3 Then
            aListaImpresion = oImp.ListaImprime
        End If
        oImp = Nothing
    End Sub

    ''' <summary>
    ''' Reprints the latest voucher. For "T" it prints one close voucher per batch row returned for
    ''' the given concentrator. Otherwise it prints the last transaction, taken from the transaction
    ''' table first and then from the off-line table. It throws TAPError when no record exists. The
    ''' function's return value is never assigned.
    ''' </summary>
    Public Function ReImprimirTicket(ByVal Operacion As String, Optional ByVal IDConcentrador As Integer = 0) As Boolean
        sTextoImpresion = ""
        Dim drMen As System.Data.DataRow
        Dim dtTra As System.Data.DataTable
        Dim dtCon As System.Data.DataTable
        Dim dtTar As System.Data.DataTable

        If Not objLibBase.Imprime Then Exit Function
        If Operacion = "T" Then
            ' This overload takes three arguments and returns a table of the latest lote per
            ' terminal; each row gives TpoLote and TpoIDTerminal.
            Dim dtIdc As DataTable = objTra.MaxLoteConcentradorCaja(objLibBase.Empresa, objLibBase.Caja, IDConcentrador)
            If dtIdc.Rows.Count = 0 Then
                Throw New TAPError("No Existe Registro de Cierre de Lote para Tarjeta Caja", Nothing)
            End If
            dtCon = objTar.ConsConcentrador("Con.ConId = " & IDConcentrador, "")
            For Each drIdc As DataRow In dtIdc.Rows
                ' Only the first transaction of each lote is used, as the template for that close
                ' voucher.
                dtTra = objTra.ConsTransLote(objLibBase.Empresa, objLibBase.Caja, IDConcentrador, drIdc.Item("TpoLote"), drIdc.Item("TpoIDTerminal"))
                If dtTra.Rows.Count > 0 Then
                    drMen = TransMensaje(dtTra.Rows(0))
                    drMen.Item("Operacion") = "T"
                    drMen.Item("IDConcentrador") = dtCon.Rows(0).Item("ConId")
                    ' The voucher marks itself as a reprint through TextoAdicional.
                    drMen.Item("TextoAdicional") = "REIMPRESION"
                    ' Reloads the close merchant code and terminal configuration, because
                    ' Operacion is now "T".
                    CargarCajaTerminal(drMen)
                    ImprimirTicket(drMen)
                End If
            Next
        Else
            dtTra = objTra.UltimaTransaccion(objLibBase.Empresa, objLibBase.Caja)
            If dtTra.Rows.Count = 0 Then
                dtTra = objTra.UltimaTransaccionOFF(objLibBase.Empresa, objLibBase.Caja)
                If dtTra.Rows.Count = 0 Then
                    Throw New TAPError("No Existe Registro de TransPunto", Nothing)
                End If
                ' Rows rebuilt from the off-line table carry lote 0, so ImprimirTicket prints the
                ' next lote number.
                drMen = TransOFFMensaje(dtTra.Rows(0))
            Else
                drMen = TransMensaje(dtTra.Rows(0))
            End If
            dtTar = objTar.ConsTarjeta("TarId = " & drMen.Item("IdTarjeta"), "")
            If dtTar.Rows.Count = 0 Then
                Throw New TAPError("No Existe Registro de Tarjeta Seleccionada", Nothing)
            End If
            ' The card name is looked up by card id, because the row from the transaction queries
            ' may not carry the name needed for printing.
            drMen.Item("Tarjeta") = dtTar.Rows(0).Item("TarNombre")
            drMen.Item("TextoAdicional") = ""
            ImprimirTicket(drMen)
        End If
    End Function

    Public Function ConsultaConcentrador() As DataTable
        Return objTar.ConsConcentrador("", "")
    End Function

    Public Function ConsultaTarjeta() As DataTable
        Return objTar.ConsTarjeta("", "")
    End Function

    ''' <summary>
    ''' Finds the latest original for a document number. "C" looks for redemptions. "F" and "G" look
    ''' for operation codes D or A. The transaction table is searched first, newest TpoTransId
    ''' first, and then the off-line table. The result is Nothing when neither has a match.
    ''' </summary>
    Public Function ConsultaTransaccion(ByVal Empresa As String, ByVal Caja As String, ByVal NroDocumento As String, ByVal Operacion As String) As DataRow
        Dim sOpe As String
        Select Case Operacion
            Case "C"
                sOpe = " In ('C')"
            Case "F", "G"
                sOpe = " In ('D','A')"
        End Select
        Dim sFiltro As String
        ' Quotes are doubled by TextoFiltro so a document number containing an apostrophe cannot
        ' break the filter text.
        sFiltro = "EmpId = '" & TextoFiltro(Empresa) & "' And "
        sFiltro &= "CajId = '" & TextoFiltro(Caja) & "' And "
        sFiltro &= "TpoNroDocumento = '" & TextoFiltro(NroDocumento) & "' And "
        sFiltro &= "TpoOpId" & sOpe
        Dim dtT As DataTable = objTra.ConsTarjetaTrans(sFiltro, "TpoTransId Desc")
        If dtT.Rows.Count = 0 Then
            sFiltro = "EmpId = '" & TextoFiltro(Empresa) & "' And "
            sFiltro &= "CajId = '" & TextoFiltro(Caja) & "' And "
            sFiltro &= "TpfNroDocumento = '" & TextoFiltro(NroDocumento) & "' And "
            sFiltro &= "TpoOpId" & sOpe
            dtT = objTra.ConsTransOFF(sFiltro, "TpfId Desc")
            If dtT.Rows.Count > 0 Then
                ConsultaTransaccion = TransOFFMensaje(dtT.Rows(0))
            End If
        Else
            ConsultaTransaccion = TransMensaje(dtT.Rows(0))
        End If
        If dtT.Rows.Count > 0 Then
            ' Open-batch rows report the next lote (last closed lote plus one) instead of 0.
            If ConsultaTransaccion.Item("Lote") = 0 Then
                ConsultaTransaccion.Item("Lote") = objTra.ConsUltimoLoteTarjeta(ConsultaTransaccion.Item("Empresa"), ConsultaTransaccion.Item("Caja"), ConsultaTransaccion.Item("IDConcentrador"), ConsultaTransaccion.Item("IdTerminal")) + 1
            End If
            Dim dtTar As DataTable = objTar.ConsTarjeta("TarId = " & ConsultaTransaccion.Item("IdTarjeta"), "")
            If dtTar.Rows.Count > 0 Then
                ConsultaTransaccion.Item("Tarjeta") = dtTar.Rows(0).Item("TarNombre")
            Else
                ConsultaTransaccion.Item("Tarjeta") = ""
            End If
        End If
    End Function

    ''' <summary>
    ''' Loads a transaction by transaction-table id, falling back to the off-line id when TransId
    ''' finds nothing, or using only the off-line id when TransId is 0 or less. When both ids are 0
    ''' or less, dtT stays Nothing and the function returns Nothing.
    ''' </summary>
    Public Function ConsultaTransaccionId(ByVal Empresa As String, ByVal TransId As Integer, ByVal TransPendId As Integer) As DataRow
        Dim dtT As DataTable
        If TransId > 0 Then
            dtT = objTra.ConsTarjetaTransId(Empresa, TransId, 0)
            If dtT.Rows.Count > 0 Then
                ConsultaTransaccionId = TransMensaje(dtT.Rows(0))
            Else
                If TransPendId > 0 Then
                    dtT = objTra.ConsTransOFFId(TransPendId)
                    If dtT.Rows.Count > 0 Then
                        ConsultaTransaccionId = TransOFFMensaje(dtT.Rows(0))
                    End If
                End If
            End If
        ElseIf TransPendId > 0 Then
            dtT = objTra.ConsTransOFFId(TransPendId)
            If dtT.Rows.Count > 0 Then
                ConsultaTransaccionId = TransOFFMensaje(dtT.Rows(0))
            End If
        End If
        ' The lote and card-name fix-ups match ConsultaTransaccion.
        If dtT IsNot Nothing AndAlso dtT.Rows.Count > 0 Then
            If ConsultaTransaccionId.Item("Lote") = 0 Then
                ConsultaTransaccionId.Item("Lote") = objTra.ConsUltimoLoteTarjeta(ConsultaTransaccionId.Item("Empresa"), ConsultaTransaccionId.Item("Caja"), ConsultaTransaccionId.Item("IDConcentrador"), ConsultaTransaccionId.Item("IdTerminal")) + 1
            End If
            Dim dtTar As DataTable = objTar.ConsTarjeta("TarId = " & ConsultaTransaccionId.Item("IdTarjeta"), "")
            If dtTar.Rows.Count > 0 Then
                ConsultaTransaccionId.Item("Tarjeta") = dtTar.Rows(0).Item("TarNombre")
            Else
                ConsultaTransaccionId.Item("Tarjeta") = ""
            End If
        End If
    End Function

    ''' <summary>
    ''' Loads the register's pinpad settings into the fields behind PPPuerto, PPModelo and
    ''' TipoTerminal, and clears the voucher buffer. Defaults are port 0, model 0 and terminal type
    ''' LectorBanda. Example: port 1 with model 2 on a non-web host gives TipoTerminal 9. A negative
    ''' port gives model -1 and keeps LectorBanda.
    ''' </summary>
    Public Sub CargarParamISO(ByVal Empresa As String, ByVal Deposito As String, ByVal Caja As String)
        Dim oEmp As New clsEmpresa(NadDato)
        sTextoImpresion = ""
        nCajPPPuerto = 0
        nCajPPModelo = 0
        nCajTipoTerminal = TIPO_TERMINAL.LectorBanda
        Dim dtC As System.Data.DataTable = objCaj.ConsCaja(Empresa, Caja)
        If dtC.Rows.Count > 0 Then
            nCajPPPuerto = dtC.Rows(0).Item("CajPPPuerto")
            nCajPPModelo = dtC.Rows(0).Item("CajPPModelo")

            If nCajPPPuerto >= 0 Then
                If Not objLibBase.ApWEB Then
                    If nCajPPModelo = TIPO_PPMODELO.ppVFVX800CHIP Then nCajTipoTerminal = TIPO_TERMINAL.LectorChip
                End If
            Else
                nCajPPModelo = TIPO_PPMODELO.ppNo
            End If
        End If
    End Sub

#Region "Manejo de Transacciones Off-Line"

    ''' <summary>
    ''' Sends the X confirmation for one stored off-line record. When it is approved,
    ''' GrabarTarjetaTrans moves the record into the transaction table and deletes the off-line row.
    ''' When it is not, the reply's code and text come back through the ByRef arguments.
    ''' </summary>
    Private Function ProcesarConfirmar(ByVal drOFF As DataRow, Optional ByRef CodResp As String = "", Optional ByRef Resp As String = "") As Boolean
        ProcesarConfirmar = False
        ' The stored amount may be signed; its absolute value is sent. The record's key id is
        ' passed so CrearConfirmar can check the card data.
        Dim drMC As DataRow = CrearConfirmar(drOFF.Item("EmpId"), objLibBase.Deposito, drOFF.Item("CajId"), drOFF.Item("ConId"), drOFF.Item("TarId"), drOFF.Item("TpfNroTarjeta"), drOFF.Item("TpfModo"), drOFF.Item("MonId"), Math.Abs(drOFF.Item("TpfMonto")), drOFF.Item("TpfTransId"), drOFF.Item("TpfNroDocumento"), drOFF.Item("TpfIDTerminal"), drOFF.Item("TpfCodComercio"), drOFF.Item("TpfIDClave"))
        EnviarMensaje(drMC)
        If drMC.Item("Aprobado") Then
            GrabarTarjetaTrans(drOFF)
            ProcesarConfirmar = True
        Else
            CodResp = drMC.Item("CodRespuesta")
            Resp = drMC.Item("Respuesta")
        End If
    End Function

    ''' <summary>
    ''' Replays every stored off-line record for the row's company, register and concentrator, in
    ''' the order the query returns them. State X records are only confirmed. State F records are
    ''' first sent as new messages, then marked X with the returned transaction and ticket, then
    ''' confirmed. Replay stops at the first failure and writes that record's error into drMen. An
    ''' empty queue counts as approved.
    ''' </summary>
    Private Function ProcesarOffLine(ByRef drMen As System.Data.DataRow) As Boolean
        ProcesarOffLine = False
        Dim nProceso As Integer = 0
        Dim sMsg As String
        Try
            Dim dtOff As Data.DataTable
            Dim drOff As Data.DataRow
            Dim sFil As String
            Dim drMO As Data.DataRow
            Dim sCod As String
            Dim sResp As String

            sFil = "EmpId = '" & TextoFiltro(drMen.Item("Empresa")) & "'"
            sFil &= " And CajId = '" & TextoFiltro(drMen.Item("Caja")) & "'"
            sFil &= " And ConId = " & drMen.Item("IDConcentrador")
            dtOff = objTra.ConsTransOFF(sFil, "")
            If dtOff.Rows.Count > 0 Then
                Dim i As Int32 = 1
                nProceso = dtOff.Rows.Count
                ' Aprobado is held False while replaying, so any early return reports failure to
                ' the caller.
                drMen.Item("Aprobado") = False
                drMen.Item("TextoAdicional") = ""
                For Each drOff In dtOff.Rows
                    ' Each item costs at least 250 ms: 150 in NotificarProceso and 100 in the
                    ' sleep below. Ten records therefore take at least 2.5 seconds before the
                    ' caller's own message is sent.
                    sMsg = "Procesando OFF, TransPunto " & i.ToString & " de " & nProceso.ToString
                    NotificarProceso(drMen.Item("Empresa"), drMen.Item("Deposito"), drMen.Item("Caja"), drMen.Item("Tarjeta"), "F", i, nProceso, "00", sMsg)
                    If drOff.Item("TpfEstado") = "X" Then
                        If Not ProcesarConfirmar(drOff, sCod, sResp) Then
                            drMen.Item("CodRespuesta") = sCod
                            drMen.Item("Respuesta") = "OFF Line NO Procesada - " & sResp
                            Return False
                        End If
                    ElseIf drOff.Item("TpfEstado") = "F" Then
                        drMO = TransOFFMensaje(drOff)
                        EnviarMensaje(drMO)
                        If drMO.Item("Aprobado") Then
                            ' Stores the authorizer's transaction and ticket and moves the record
                            ' to X before confirming. If the confirmation then fails, the next
                            ' replay only confirms it instead of sending it again.
                            If objTra.ActualizarTarjetaOFF(drOff.Item("TpfId"), drMO.Item("Transaccion"), drMO.Item("Ticket"), "X", True) Then
                                ' The in-memory row is updated as well, because CrearConfirmar
                                ' reads TpfTransId from it.
                                drOff.Item("TpfTransId") = drMO.Item("Transaccion")
                                drOff.Item("TpfTicket") = drMO.Item("Ticket")
                                If Not ProcesarConfirmar(drOff, sCod, sResp) Then
                                    drMen.Item("CodRespuesta") = sCod
                                    drMen.Item("Respuesta") = "OFF Line NO Procesada - " & sResp
                                    Return False
                                End If
                            Else
                                drMen.Item("CodRespuesta") = CODIGO_RESPUESTA.TransNoCompleta
                                drMen.Item("Respuesta") = "OFF Line NO Procesada - ERROR al Actualizar Datos"
                                Return False
                            End If
                        Else
                            drMen.Item("CodRespuesta") = drMO.Item("CodRespuesta")
                            drMen.Item("Respuesta") = "OFF Line NO Procesada - " & drMO.Item("Respuesta")
                            drMen.Item("TextoAdicional") = drMO.Item("TextoAdicional")
                            Return False
                        End If
                    Else
                        ' Any other state, such as P, halts the replay with N1, so the new message
                        ' is not sent.
                        drMen.Item("CodRespuesta") = CODIGO_RESPUESTA.NegarTrans
                        drMen.Item("Respuesta") = "OFF Line NO Procesada - Estado de la Transaccion Incorrecto"
                        Return False
                    End If
                    Threading.Thread.Sleep(100)
                    i += 1
                Next
                drMen.Item("Aprobado") = True
            Else
                drMen.Item("Aprobado") = True
            End If
            ProcesarOffLine = drMen.Item("Aprobado")
        Catch ex As Exception
            drMen.Item("Aprobado") = False
            drMen.Item("Respuesta") = "ERROR al Procesar OFF Line. " & ex.GetBaseException.Message
            drMen.Item("CodRespuesta") = CODIGO_RESPUESTA.ErrorDelSistema
        Finally
            ' The closing "N7" notification is raised only when there was something to replay; it
            ' repeats the last progress text.
            If nProceso > 0 Then
                NotificarProceso(drMen.Item("Empresa"), drMen.Item("Deposito"), drMen.Item("Caja"), drMen.Item("Tarjeta"), "F", nProceso, nProceso, "N7", sMsg)
            End If
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Closes batches for each card-register configuration of the concentrator. For each row it
    ''' replays off-line records, sends a "T" close with totals, handles the two batch-upload
    ''' answers (98 and 95), stamps the closed transactions with the lote and may print a voucher.
    ''' drMen ends with the values and answer of the last configuration processed.
    ''' </summary>
    Public Function ProcesarCierre(ByRef drMen As System.Data.DataRow) As Boolean
        ProcesarCierre = False
        Dim nTc As Integer
        Dim nTd As Integer
        Dim nTa As Integer
        Dim dMc As Double
        Dim dMd As Double
        Dim dMa As Double
        Dim drCie As System.Data.DataRow
        Try
            sTextoImpresion = ""
            drMen.Item("Aprobado") = False
            drMen.Item("Tarjeta") = ""
            drMen.Item("Respuesta") = "No Existe Registro de Tarjetas"
            drMen.Item("CodRespuesta") = CODIGO_RESPUESTA.TransNoCompleta

            ' The concentrator list gives the card name printed for each configuration, chosen by
            ' filtering its DefaultView on ConId.
            Dim dtTar As System.Data.DataTable = objTar.ConsConcentrador("", "")
            If dtTar.Rows.Count = 0 Then
                drMen.Item("Respuesta") = "No Existe Registro de Tarjetas"
                drMen.Item("CodRespuesta") = CODIGO_RESPUESTA.TransNoCompleta
                Exit Try
            End If
            ' Each returned row drives one close. Its register, concentrator, card and terminal
            ' overwrite drMen, so ProcesarOffLine and CrearCierre work on that configuration.
            Dim dtCaj As System.Data.DataTable = objCaj.ConsTarjetaCajaCierre(drMen.Item("Empresa"), drMen.Item("Caja"), drMen.Item("IDConcentrador"), 0)
            If dtCaj.Rows.Count = 0 Then
                drMen.Item("Respuesta") = "No Existen Registro de Tarjeta Caja"
                drMen.Item("CodRespuesta") = CODIGO_RESPUESTA.TransNoCompleta
                Exit Try
            End If
            Dim drTar As System.Data.DataRow
            For Each drTar In dtCaj.Rows
                objTra.BorrarTarjetaPendOFF(drTar.Item("EmpId"), drTar.Item("CajId"), True)

                drMen.Item("Caja") = drTar.Item("CajId")
                drMen.Item("Deposito") = objLibBase.Deposito
                drMen.Item("IDConcentrador") = drTar.Item("ConId")
                drMen.Item("IdTarjeta") = drTar.Item("TarId")
                drMen.Item("IdTerminal") = drTar.Item("TrcIDTerminal")
                drMen.Item("Moneda") = TIPO_MONEDA.Pesos
                drMen.Item("Aprobado") = False
                dtTar.DefaultView.RowFilter = "ConId = " & drTar.Item("ConId")
                drMen.Item("Tarjeta") = dtTar.DefaultView(0).Row.Item("TarNombre")

                Dim bConDetalle As Boolean = False
                ' Counts are sent as zeros here because they are computed only after the off-line
                ' queue is empty.
                NotificarCierre(drMen.Item("Empresa"), drMen.Item("Deposito"), drMen.Item("Caja"), drMen.Item("Tarjeta"), "T", 0, 0, 0, 0, 0, 0, "00", "Verificando si hay Transacciones Off Line a ser Enviadas")
                ' A configuration whose off-line replay fails is not closed, and drMen keeps the
                ' replay error. The loop still goes on to the next row unless that error is code
                ' 93.
                If ProcesarOffLine(drMen) Then
                    ' CrearCierre fills nTc, nTd, nTa and dMc, dMd, dMa through ByRef and puts the
                    ' 48-character totals string in TextoAdicional. An empty string means no
                    ' movements, so no voucher is printed for this row.
                    drCie = CrearCierre(drMen.Item("Empresa"), drTar.Item("CajId"), drMen.Item("Deposito"), drTar.Item("ConId"), drMen.Item("IdTarjeta"), drTar.Item("TrcIDTerminal"), drMen.Item("Tarjeta"), "T", "00", 0, nTc, nTd, nTa, dMc, dMd, dMa)
                    bConDetalle = Trim(drCie.Item("TextoAdicional")) <> ""
                    NotificarCierre(drMen.Item("Empresa"), drMen.Item("Deposito"), drMen.Item("Caja"), drMen.Item("Tarjeta"), "T", nTc, nTd, nTa, dMc, dMd, dMa, "00", "PROCESANDO CIERRE CAJA")
                    Threading.Thread.Sleep(100)
                    EnviarMensaje(drCie)
                    ' Answer 98: every open-batch transaction is sent as an X confirmation, then
                    ' the close is rebuilt with CodProceso "01" and sent again.
                    If Not drCie.Item("Aprobado") AndAlso drCie.Item("CodRespuesta") = CODIGO_RESPUESTA.BatchServidor Then
                        ProcesarBatchUnload(True, drCie)
                        If drCie.Item("Aprobado") Then
                            drCie = CrearCierre(drMen.Item("Empresa"), drTar.Item("CajId"), drMen.Item("Deposito"), drTar.Item("ConId"), drMen.Item("IdTarjeta"), drTar.Item("TrcIDTerminal"), drMen.Item("Tarjeta"), "T", "01", 0, nTc, nTd, nTa, dMc, dMd, dMa)
                            NotificarCierre(drMen.Item("Empresa"), drMen.Item("Deposito"), drMen.Item("Caja"), drMen.Item("Tarjeta"), "T", nTc, nTd, nTa, dMc, dMd, dMa, "00", "PROCESANDO CIERRE CAJA")
                            EnviarMensaje(drCie)
                            If drCie.Item("Aprobado") Then
                                ' After the repeated close is approved, the lote is read back with
                                ' the four-argument overload, and a positive lote marks the
                                ' voucher as a reprint.
                                drCie.Item("Lote") = objTra.MaxLoteConcentradorCaja(drCie.Item("Empresa"), drCie.Item("Caja"), drCie.Item("IdTarjeta"), drCie.Item("IdTerminal"))
                                If drCie.Item("Lote") > 0 Then
                                    drCie.Item("TextoAdicional") = "REIMPRESION"
                                End If
                            End If
                        End If
                    End If
                    ' Answer 95: the open batch is sent as B items and the close is rebuilt and
                    ' sent as "U".
                    If Not drCie.Item("Aprobado") AndAlso drCie.Item("CodRespuesta") = CODIGO_RESPUESTA.BatchTarjeta Then
                        ProcesarBatchUnload(False, drCie)
                        If drCie.Item("Aprobado") Then
                            drCie = CrearCierre(drMen.Item("Empresa"), drTar.Item("CajId"), drMen.Item("Deposito"), drTar.Item("ConId"), drMen.Item("IdTarjeta"), drTar.Item("TrcIDTerminal"), drMen.Item("Tarjeta"), "U", "00", 0, nTc, nTd, nTa, dMc, dMd, dMa)
                            NotificarCierre(drMen.Item("Empresa"), drMen.Item("Deposito"), drMen.Item("Caja"), drMen.Item("Tarjeta"), "T", nTc, nTd, nTa, dMc, dMd, dMa, "00", "PROCESANDO CIERRE CAJA")
                            EnviarMensaje(drCie)
                        End If
                    End If
                    ' Closed transactions are stamped with lote and close date only for an
                    ' approved close that returned a positive lote.
                    If drCie.Item("Aprobado") AndAlso Fto.CTInt(drCie.Item("Lote")) > 0 Then
                        objTra.GrabarCierreTrans(drCie.Item("Empresa"), drCie.Item("Caja"), drCie.Item("IDConcentrador"), drCie.Item("IdTerminal"), drCie.Item("Lote"), drCie.Item("FechaCierre"))
                    End If
                    drMen.Item("Aprobado") = drCie.Item("Aprobado")
                    drMen.Item("CodRespuesta") = drCie.Item("CodRespuesta")
                    drMen.Item("Respuesta") = drCie.Item("Respuesta")
                    drMen.Item("Lote") = drCie.Item("Lote")
                End If
                ' A voucher prints only when this configuration had movements, the close was
                ' approved, printing is on and the lote is positive.
                If bConDetalle Then
                    If drMen.Item("Aprobado") Then
                        If objLibBase.Imprime AndAlso Fto.CTInt(drMen.Item("Lote")) > 0 Then ImprimirTicket(drCie)
                    End If
                End If
                ' Code 93 skips all remaining configurations and the result is False.
                If drMen.Item("CodRespuesta") = CODIGO_RESPUESTA.ServidorApagado Then
                    ProcesarCierre = False
                    Exit Try
                End If
            Next

            ProcesarCierre = drMen.Item("Aprobado")
        Catch ex As Exception
            ' Aprobado is not touched here, so it keeps whatever value the last completed step
            ' left.
            drMen.Item("Respuesta") = "ERROR al Procesar Cierre de Lote - " & ex.GetBaseException.Message
            drMen.Item("CodRespuesta") = CODIGO_RESPUESTA.ErrorDelSistema
        Finally
            ' Always raised, even when the first checks fail, with an empty card name and code
            ' "N7".
            NotificarCierre(drMen.Item("Empresa"), drMen.Item("Deposito"), drMen.Item("Caja"), "", "T", 0, 0, 0, 0, 0, 0, "N7", "FIN PROCESO CIERRE")
        End Try
    End Function

#Region "Mensajes Batch"

    ''' <summary>
    ''' Sends every open-batch transaction (TpoLote 0) of the row's company, register, concentrator
    ''' and terminal. With BatchCajaServidor each item goes as X with CodProceso "01". Otherwise
    ''' each goes as B, and only the last item carries "00". Example: three transactions are sent as
    ''' 01, 01, 00. An empty batch returns True.
    ''' </summary>
    Private Function ProcesarBatchUnload(ByVal BatchCajaServidor As Boolean, ByRef drMen As System.Data.DataRow) As Boolean
        Dim dtTpo As System.Data.DataTable
        Dim drTpo As System.Data.DataRow
        Dim sFil As String
        Dim sMsg As String
        Dim drMC As DataRow
        Dim nProceso As Integer = 0

        Try
            sFil = "EmpId = '" & TextoFiltro(drMen.Item("Empresa")) & "' And "
            sFil &= "CajId = '" & TextoFiltro(drMen.Item("Caja")) & "' And "
            sFil &= "ConId = " & drMen.Item("IDConcentrador") & " And "
            sFil &= "TpoIDTerminal = '" & TextoFiltro(drMen.Item("IdTerminal")) & "' And "
            sFil &= "TpoLote =0"
            dtTpo = objTra.ConsTarjetaTrans(sFil, "")
            Dim i As Int32 = 1
            nProceso = dtTpo.Rows.Count
            For Each drTpo In dtTpo.Rows
                sMsg = "Procesando Batch, TransPunto " & i.ToString & " de " & nProceso.ToString
                NotificarProceso(drMen.Item("Empresa"), drMen.Item("Deposito"), drMen.Item("Caja"), drMen.Item("Tarjeta"), "X", i, nProceso, "00", sMsg)
                ' Key id 0 is passed, so CrearConfirmar checks only that the stored card number is
                ' not blank.
                drMC = CrearConfirmar(drTpo.Item("EmpId"), objLibBase.Deposito, drTpo.Item("CajId"), drTpo.Item("ConId"), drTpo.Item("TarId"), drTpo.Item("TpoNroTarjeta"), drTpo.Item("TpoModo"), drTpo.Item("MonId"), Math.Abs(drTpo.Item("TpoMonto")), drTpo.Item("TpoTransId"), drTpo.Item("TpoNroDocumento"), drTpo.Item("TpoIDTerminal"), drTpo.Item("TpoCodComercio"), 0)
                If BatchCajaServidor Then
                    drMC.Item("Operacion") = "X"
                    drMC.Item("CodProceso") = "01"
                Else
                    drMC.Item("Operacion") = "B"
                    If i = nProceso Then
                        drMC.Item("CodProceso") = "00"
                    Else
                        drMC.Item("CodProceso") = "01"
                    End If
                End If
                EnviarMensaje(drMC)
                ' In X mode a rejected item whose reply still carries a positive lote is treated
                ' as already closed: its lote is stored and the loop continues. Any other
                ' rejection stops the upload and is copied into drMen.
                If Not drMC.Item("Aprobado") Then
                    If drMC.Item("Lote") > 0 AndAlso BatchCajaServidor Then
                        objTra.GrabarLoteTrans(drMC.Item("Empresa"), drMC.Item("Transaccion"), drMC.Item("Lote"), drMC.Item("FechaCierre"))
                    Else
                        drMen.Item("Aprobado") = False
                        drMen.Item("CodRespuesta") = drMC.Item("CodRespuesta")
                        drMen.Item("Respuesta") = drMC.Item("Respuesta")
                        Return False
                    End If
                End If
                i += 1
                Threading.Thread.Sleep(100)
            Next
            drMen.Item("Aprobado") = True
            Return True
        Catch ex As Exception
            drMen.Item("Aprobado") = False
            drMen.Item("CodRespuesta") = CODIGO_RESPUESTA.ErrorDelSistema
            drMen.Item("Respuesta") = "ERROR Lib ProcesarBatchUnload : " & ex.GetBaseException.Message
            Return False
        Finally
            If nProceso > 0 Then
                ' The final notification is raised only when the batch was not empty.
                NotificarProceso(drMen.Item("Empresa"), drMen.Item("Deposito"), drMen.Item("Caja"), drMen.Item("Tarjeta"), "X", nProceso, nProceso, "N7", "Fin Proceso")
            End If
        End Try
    End Function

#End Region

#Region "Validaciones"

    ''' <summary>
    ''' Blocks new operations while the batch is overdue. MinFechaLoteCero fills dFecha for the
    ''' company, register and card, and the check fails when more calendar days than ParDiaCierre
    ''' have passed since then. Example: ParDiaCierre 3 and dFecha five days ago gives 5 &gt; 3, so
    ''' the operation is refused.
    ''' </summary>
    Private Function ValidarCierreLote(ByVal Empresa As String, ByVal Caja As String, ByVal IdTarjeta As System.Int16, ByRef SError As String) As Boolean
        ValidarCierreLote = True
        Dim dFecha As DateTime
        objTra.MinFechaLoteCero(Empresa, Caja, IdTarjeta, dFecha)
        If DateDiff("d", dFecha, Date.Now) > objLibBase.ParDiaCierre Then
            SError = "Debe Realizar Cierre de Lote, Comunicarse con Administración"
            Return False
        End If
    End Function

    ''' <summary>
    ''' Checks an annulment or return against its original and can change the operation code. D and
    ''' G pass without checks. E and F look up the original by document number, card and last four
    ''' digits. The currency must match and the amount must match in full. Then the code is set from
    ''' the original: an accrual (A) becomes E if its batch is still open and D if closed; a
    ''' redemption (C) becomes F or G the same way. Finally the card's parameters must allow the
    ''' resulting code.
    ''' </summary>
    Private Function ValidarDevolAnula(ByRef drMs As System.Data.DataRow) As Boolean
        ValidarDevolAnula = False
        Dim sOp As String
        Dim dtTpo As DataTable

        Dim sFil As String
        Dim drTpo As DataRow
        Select Case drMs.Item("Operacion")
            Case "D", "G"
                Return True
            Case Else
                ' At this point the code is E or F. F looks for an original redemption (C) and E
                ' for an original accrual (A).
                If drMs.Item("Operacion") = "F" Or drMs.Item("Operacion") = "G" Then
                    sOp = "C"
                Else
                    sOp = "A"
                End If
                sFil = "EmpId = '" & TextoFiltro(drMs.Item("Empresa")) & "' And TpoOpId = '" & sOp & "' And TpoNroDocumento = '" & TextoFiltro(drMs.Item("NroDocOriginal")) & "'"
                ' Matches TpoNroTarjeta against only the last four digits of the presented card.
                sFil &= " And Tpo.TarId = " & drMs.Item("IdTarjeta") & " And TpoNroTarjeta = '" & TextoFiltro(NroTarjeta4(drMs.Item("NroTarjeta"))) & "'"
                ' Newest transaction first, so the most recent original wins when a document
                ' number repeats.
                dtTpo = objTra.ConsTarjetaTrans(sFil, "TpoTransId Desc")
                If dtTpo.Rows.Count > 0 Then
                    drTpo = dtTpo.Rows(0)
                    If drTpo.Item("MonId") <> drMs.Item("Moneda") Then
                        drMs.Item("Respuesta") = "Moneda No Coincide con TransPunto Original"
                        Exit Function
                    End If
                    ' Only full returns are accepted. Example: an original of 100.00 with a
                    ' request of 40.00 is refused with the partial-return message.
                    If drTpo.Item("TpoMonto") = drMs.Item("Monto") Then
                        If drTpo.Item("TpoOpId") = "A" Then
                            If drTpo.Item("TpoLote") = 0 Then
                                drMs.Item("Operacion") = "E"
                            Else
                                ' An E request whose original batch is already closed becomes D,
                                ' so the D permission is checked below.
                                drMs.Item("Operacion") = "D"
                            End If
                        Else
                            If drTpo.Item("TpoLote") = 0 Then
                                drMs.Item("Operacion") = "F"
                            Else
                                drMs.Item("Operacion") = "G"
                            End If
                        End If
                    Else
                        drMs.Item("Respuesta") = "Tarjeta no Acepta Devoluciones Parciales"
                        Exit Function
                    End If
                Else
                    ' An original found only among stored off-line records is refused with its own
                    ' message, and so is one found nowhere.
                    sFil = "EmpId = '" & TextoFiltro(drMs.Item("Empresa")) & "' And TpfNroDocumento = '" & TextoFiltro(drMs.Item("NroDocOriginal")) & "'"
                    sFil &= " And Tpf.TarId = " & drMs.Item("IdTarjeta") & " And TpfNroTarjeta = '" & TextoFiltro(NroTarjeta4(drMs.Item("NroTarjeta"))) & "'"
                    dtTpo = objTra.ConsTransOFF(sFil, "")
                    If dtTpo.Rows.Count > 0 Then
                        drTpo = dtTpo.Rows(0)
                        drMs.Item("Respuesta") = "Falta Definir Anulacion para Operacion OFF"
                        Exit Function
                    Else
                        drMs.Item("Respuesta") = "No se encontro TransPunto Original"
                        Exit Function
                    End If
                End If

        End Select
        Dim dtPar As DataTable
        ' Parameters are read for the host's company and deposit, not the row's Empresa.
        BuscoParamTarjeta(objLibBase.Empresa, objLibBase.Deposito, drMs.Item("IdTarjeta"), dtPar)
        If drMs.Item("Operacion") = "E" Then
            ' Parameter ids 27, 28, 37 and 38 gate E, D, F and G respectively. A parameter row
            ' that is missing counts as not allowed.
            If HabilitarParametro(27, dtPar) = False Then
                drMs.Item("Respuesta") = "Tarjeta " & drMs.Item("Tarjeta") & " No Permite Anualcion Acreditacion"
                Exit Function
            End If
        ElseIf drMs.Item("Operacion") = "D" Then
            If HabilitarParametro(28, dtPar) = False Then
                drMs.Item("Respuesta") = "Tarjeta " & drMs.Item("Tarjeta") & " No Permite Devolucion Acreditacion"
                Exit Function
            End If
        End If
        If drMs.Item("Operacion") = "F" Then
            If HabilitarParametro(37, dtPar) = False Then
                drMs.Item("Respuesta") = "Tarjeta " & drMs.Item("Tarjeta") & " No Permite Anualcion Canje"
                Exit Function
            End If
        ElseIf drMs.Item("Operacion") = "G" Then
            If HabilitarParametro(38, dtPar) = False Then
                drMs.Item("Respuesta") = "Tarjeta " & drMs.Item("Tarjeta") & " No Permite Devolucion Canje"
                Exit Function
            End If
        End If

        Return True
    End Function

#End Region

    ''' <summary>
    ''' Sets RowFilter on the caller's table, which stays filtered after the call, and converts the
    ''' first match's ParTarValor to Boolean. Returns False when the parameter is absent.
    ''' </summary>
    Public Function HabilitarParametro(ByVal ParId As Integer, ByVal dtTarParam As System.Data.DataTable) As Boolean
        dtTarParam.DefaultView.RowFilter = "ParTarId = " & ParId
        If dtTarParam.DefaultView.Count > 0 Then
            Return dtTarParam.DefaultView(0).Item("ParTarValor")
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Loads the register's card configuration into the row and resets ModRegTerminal to MRNo, so
    ''' GrabarCajaTerminal saves only what a later CargarRespuesta marks. When no configuration
    ''' exists, CodComercio and IdTerminal stay as they were.
    ''' </summary>
    Private Sub CargarCajaTerminal(ByRef drMen As System.Data.DataRow)
        drMen.Item("ModRegTerminal") = TAPLibBase.ModRegistro.MRNo
        Dim dtTct As System.Data.DataTable
        Dim drTct As System.Data.DataRow
        dtTct = objCaj.ConsTarjetaCaja(drMen.Item("Empresa"), drMen.Item("Caja"), drMen.Item("IDConcentrador"), drMen.Item("IdTarjeta"))
        If dtTct.Rows.Count > 0 Then
            drTct = dtTct.Rows(0)
            If drMen.Item("Moneda") = TIPO_MONEDA.Pesos Then
                drMen.Item("CodComercio") = drTct.Item("TcpCodComercio")
            Else
                ' Non-peso operations use the dollar merchant code unless it is empty or "0", in
                ' which case the peso code is used.
                If drTct.Item("TcpCodComDolar") <> "" AndAlso drTct.Item("TcpCodComDolar") <> "0" Then
                    drMen.Item("CodComercio") = drTct.Item("TcpCodComDolar")
                Else
                    drMen.Item("CodComercio") = drTct.Item("TcpCodComercio")
                End If
            End If
            Select Case drMen.Item("Operacion")
                ' Closes (T, U) use the close merchant code when it is set to something other than
                ' empty or "0". Because of this, CrearCierre must set Operacion before calling
                ' here.
                Case "T", "U"
                    If drTct.Item("TrcCodComCierre") <> "" AndAlso drTct.Item("TrcCodComCierre") <> "0" Then
                        drMen.Item("CodComercio") = drTct.Item("TrcCodComCierre")
                    End If
            End Select
            drMen.Item("IdTerminal") = drTct.Item("TrcIDTerminal")
        End If
    End Sub

    ''' <summary>
    ''' Persists the merchant code and terminal that the authorizer returned, as one register row
    ''' and one card plan row. Only the column for the row's currency gets the code; the other stays
    ''' "0". Any error is ignored, so the operation's result does not depend on this save.
    ''' </summary>
    Private Sub GrabarCajaTerminal(ByRef drMen As System.Data.DataRow)
        Try
            If drMen.Item("ModRegTerminal") = TAPLibBase.ModRegistro.MRNo Then Exit Sub
            Dim drTct As System.Data.DataRow
            drTct = objCaj.CrearTarjetaCaja.NewRow
            drTct.Item("EmpId") = drMen.Item("Empresa")
            drTct.Item("CajId") = drMen.Item("Caja")
            drTct.Item("TrcIDTerminal") = drMen.Item("IdTerminal")
            drTct.Item("ConId") = drMen.Item("IDConcentrador")
            drTct.Item("TrcCodComCierre") = "0"
            Dim drTcp As System.Data.DataRow
            drTcp = objCaj.CrearTarjetaCajaPlan.NewRow
            drTcp.Item("EmpId") = drMen.Item("Empresa")
            drTcp.Item("CajId") = drMen.Item("Caja")
            drTcp.Item("TrcIDTerminal") = drMen.Item("IdTerminal")
            drTcp.Item("ConId") = drMen.Item("IDConcentrador")
            drTcp.Item("TarId") = drMen.Item("IdTarjeta")
            drTcp.Item("TcpCodComercio") = "0"
            drTcp.Item("TcpCodComDolar") = "0"
            If drMen.Item("Moneda") = TIPO_MONEDA.Pesos Then
                drTcp.Item("TcpCodComercio") = Trim(drMen.Item("CodComercio"))
            Else
                drTcp.Item("TcpCodComDolar") = Trim(drMen.Item("CodComercio"))
            End If
            objCaj.GrabarTarjetaCaja(drTct, drTcp)
        Catch ex As Exception
            'Nada
        End Try
    End Sub

#Region "Creacion de Registros de Mensajes y Tablas"
    ''' <summary>
    ''' Rebuilds a message row from a stored off-line record. The tracks are decrypted with the
    ''' record's key id. Amount and points become absolute values, the lote is 0, and the row starts
    ''' unapproved with code "99". A new request id is stamped, so a resent record is matched
    ''' against a fresh id.
    ''' </summary>
    Private Function TransOFFMensaje(ByVal drOFF As DataRow) As DataRow
        TransOFFMensaje = NadISO.CrearEstructura
        TransOFFMensaje.Item("Empresa") = drOFF.Item("EmpId")
        TransOFFMensaje.Item("Caja") = drOFF.Item("CajId")
        TransOFFMensaje.Item("Transaccion") = drOFF.Item("TpfTransId")
        TransOFFMensaje.Item("IdTarjeta") = drOFF.Item("TarId")
        TransOFFMensaje.Item("Tarjeta") = drOFF.Item("TarNombre")
        TransOFFMensaje.Item("IDConcentrador") = drOFF.Item("ConId")
        TransOFFMensaje.Item("Operacion") = drOFF.Item("TpoOpId")
        TransOFFMensaje.Item("TrackI") = objLibBase.DesEncCampoBD(drOFF.Item("TpfTrackI"), drOFF.Item("TpfIDClave"))
        TransOFFMensaje.Item("TrackII") = objLibBase.DesEncCampoBD(drOFF.Item("TpfTrackII"), drOFF.Item("TpfIDClave"))
        TransOFFMensaje.Item("NroTarjeta") = drOFF.Item("TpfNroTarjeta")
        TransOFFMensaje.Item("Vencimiento") = drOFF.Item("TpfVencimiento")
        TransOFFMensaje.Item("CI") = Microsoft.VisualBasic.Trim(drOFF.Item("TpfCI"))
        TransOFFMensaje.Item("Modo") = drOFF.Item("TpfModo")
        TransOFFMensaje.Item("Moneda") = drOFF.Item("MonId")
        TransOFFMensaje.Item("Monto") = Math.Abs(drOFF.Item("TpfMonto"))
        TransOFFMensaje.Item("Cuotas") = drOFF.Item("TpfCuotas")
        TransOFFMensaje.Item("Plan") = drOFF.Item("TpfPlan")
        TransOFFMensaje.Item("Puntos") = Math.Abs(drOFF.Item("TpfPunto"))
        TransOFFMensaje.Item("TipoPlan") = drOFF.Item("TpfTipoPlan")
        TransOFFMensaje.Item("Fecha") = drOFF.Item("TpfFecha")
        TransOFFMensaje.Item("Hora") = drOFF.Item("TpfHora")
        TransOFFMensaje.Item("Autorizacion") = drOFF.Item("TpfAutoriz")
        TransOFFMensaje.Item("Ticket") = Fto.CTInt(drOFF.Item("TpfTicket"))
        TransOFFMensaje.Item("Lote") = 0
        TransOFFMensaje.Item("NroDocumento") = drOFF.Item("TpfNroDocumento")
        TransOFFMensaje.Item("NroDocOriginal") = drOFF.Item("TpfNroDocOriginal")
        TransOFFMensaje.Item("IdTarjetaOFF") = drOFF.Item("TpfId")
        TransOFFMensaje.Item("Estado") = drOFF.Item("TpfEstado")
        TransOFFMensaje.Item("Aprobado") = False
        TransOFFMensaje.Item("CodRespuesta") = "99"
        TransOFFMensaje.Item("Respuesta") = ""
        ' Ten digits (month, day, hour, minute, second) taken from the clock. The reply must echo
        ' this value (CompararCampos field 11), and two rows built within the same second get the
        ' same id.
        TransOFFMensaje.Item("IdSolicitud") = Format(Date.Now, "MMddHHmmss")
        TransOFFMensaje.Item("IdProceso") = CodigoProceso("T", TransOFFMensaje.Item("Empresa"), TransOFFMensaje.Item("Caja"))
        TransOFFMensaje.Item("IdTerminal") = drOFF.Item("TpfIDTerminal")
        TransOFFMensaje.Item("CodComercio") = drOFF.Item("TpfCodComercio")
        TransOFFMensaje.Item("TipoTerminal") = drOFF.Item("TpfTipoTerminal")
        TransOFFMensaje.Item("ModoLectura") = drOFF.Item("TpfModoLectura")
        TransOFFMensaje.Item("TextoAdicional") = drOFF.Item("TpfTextoAdicional")
        TransOFFMensaje.Item("InfAdicionalC59") = drOFF.Item("TpfInfAdicional")
    End Function

    ''' <summary>
    ''' Rebuilds a message row from a transaction-table record for queries and reprints. The row
    ''' counts as approved with code "00". Holder name, expiry and document id are left blank, while
    ''' lote and close date are copied.
    ''' </summary>
    Private Function TransMensaje(ByVal drTra As DataRow) As DataRow
        TransMensaje = NadISO.CrearEstructura
        TransMensaje.Item("Empresa") = drTra.Item("EmpId")
        TransMensaje.Item("Caja") = drTra.Item("CajId")
        TransMensaje.Item("Transaccion") = drTra.Item("TpoTransId")
        TransMensaje.Item("Tarjeta") = drTra.Item("TarNombre")
        TransMensaje.Item("IDConcentrador") = drTra.Item("ConId")
        TransMensaje.Item("IdTarjeta") = drTra.Item("TarId")
        TransMensaje.Item("Operacion") = drTra.Item("TpoOpId")
        TransMensaje.Item("NroTarjeta") = drTra.Item("TpoNroTarjeta")
        TransMensaje.Item("Titular") = ""
        TransMensaje.Item("Vencimiento") = ""
        TransMensaje.Item("CI") = ""
        TransMensaje.Item("Modo") = drTra.Item("TpoModo")
        TransMensaje.Item("Moneda") = drTra.Item("MonId")
        ' Amounts and points are returned as absolute values, as in TransOFFMensaje.
        TransMensaje.Item("Monto") = Math.Abs(drTra.Item("TpoMonto"))
        TransMensaje.Item("Puntos") = Math.Abs(drTra.Item("TpoPunto"))
        TransMensaje.Item("Cuotas") = drTra.Item("TpoCuotas")
        TransMensaje.Item("Plan") = drTra.Item("TpoPlan")
        TransMensaje.Item("TipoPlan") = drTra.Item("TpoTipoPlan")
        TransMensaje.Item("Autorizacion") = drTra.Item("TpoAutoriz")
        TransMensaje.Item("Ticket") = drTra.Item("TpoTicket")
        TransMensaje.Item("Lote") = drTra.Item("TpoLote")
        TransMensaje.Item("FechaCierre") = drTra.Item("TpoFechaCierre")
        TransMensaje.Item("Fecha") = drTra.Item("TpoFecha")
        TransMensaje.Item("Hora") = drTra.Item("TpoHora")
        TransMensaje.Item("NroDocumento") = drTra.Item("TpoNroDocumento")
        TransMensaje.Item("NroDocOriginal") = drTra.Item("TpoNroDocOriginal")
        TransMensaje.Item("Estado") = drTra.Item("TpoEstado")
        TransMensaje.Item("Aprobado") = True
        TransMensaje.Item("CodRespuesta") = "00"
        TransMensaje.Item("Respuesta") = ""
        TransMensaje.Item("IdSolicitud") = Format(Date.Now, "MMddHHmmss")
        TransMensaje.Item("IdProceso") = CodigoProceso("T", TransMensaje.Item("Empresa"), TransMensaje.Item("Caja"))
        TransMensaje.Item("IdTerminal") = drTra.Item("TpoIDTerminal")
        TransMensaje.Item("CodComercio") = drTra.Item("TpoCodComercio")
        TransMensaje.Item("TipoTerminal") = drTra.Item("TpoTipoTerminal")
        TransMensaje.Item("ModoLectura") = drTra.Item("TpoModoLectura")
        TransMensaje.Item("TextoAdicional") = drTra.Item("TpoTextoAdicional")
        TransMensaje.Item("InfAdicionalC59") = drTra.Item("TpoInfAdicional")
    End Function

    ''' <summary>
    ''' Builds an X confirmation row for a stored transaction, preset as unapproved with code "N1",
    ''' CodProceso "00" and Estado "X". ProcesarBatchUnload overwrites Operacion and CodProceso
    ''' after this call.
    ''' </summary>
    Private Function CrearConfirmar(ByVal Empresa As String, ByVal Deposito As String, ByVal Caja As String, ByVal IDConcentrador As Integer, ByVal IdTarjeta As System.Int16, ByVal NroTarjeta As String, ByVal Modo As String, ByVal Moneda As System.Int16, ByVal Monto As System.Decimal, ByVal Transaccion As Integer, ByVal NroDocumento As String, ByVal IDTerminal As String, ByVal CodComercio As String, ByVal IDClave As Integer) As DataRow
        CrearConfirmar = NadISO.CrearEstructura
        CrearConfirmar.Item("Empresa") = Empresa
        CrearConfirmar.Item("Caja") = Caja
        CrearConfirmar.Item("Deposito") = Deposito
        CrearConfirmar.Item("Operacion") = "X"
        CrearConfirmar.Item("IdTarjeta") = IdTarjeta
        CrearConfirmar.Item("IDConcentrador") = IDConcentrador
        CrearConfirmar.Item("Modo") = Modo
        CrearConfirmar.Item("Fecha") = Date.Now
        CrearConfirmar.Item("Hora") = Format(Date.Now, "HH:mm:ss")
        CrearConfirmar.Item("Moneda") = Moneda
        CrearConfirmar.Item("Monto") = Monto
        CrearConfirmar.Item("NroDocumento") = NroDocumento
        CrearConfirmar.Item("Transaccion") = Transaccion
        CrearConfirmar.Item("IdSolicitud") = Format(Date.Now, "MMddHHmmss")
        CrearConfirmar.Item("IdProceso") = CodigoProceso("T", Empresa, Caja)
        CrearConfirmar.Item("Aprobado") = False
        CrearConfirmar.Item("CodRespuesta") = "N1"
        CrearConfirmar.Item("CodProceso") = "00"
        CrearConfirmar.Item("Respuesta") = "ERROR al Confirmar TransPunto"
        CrearConfirmar.Item("TextoAdicional") = ""
        CrearConfirmar.Item("Estado") = "X"
        CrearConfirmar.Item("IdTerminal") = IDTerminal
        CrearConfirmar.Item("CodComercio") = CodComercio
        CrearConfirmar.Item("NroTarjeta") = NroTarjeta
        objLibBase.DesEncCampoBD(NroTarjeta, IDClave)
        ' A blank card number aborts with TAPError, and the message names the key id.
        If Trim(CrearConfirmar.Item("NroTarjeta")) = "" Then
            Throw New TAPError("ERROR al DesEncriptar Datos BD - IDClave : " & IDClave.ToString, Nothing)
        End If
    End Function

    ''' <summary>
    ''' Builds a close row. SumarTotalLote runs first so the ByRef counts and amounts are ready for
    ''' the caller's notifications, and its 48-character string goes into TextoAdicional.
    ''' CargarCajaTerminal runs last, after Operacion is set, so "T" and "U" pick up the close
    ''' merchant code.
    ''' </summary>
    Private Function CrearCierre(ByVal Empresa As String, ByVal Caja As String, ByVal Deposito As String, ByVal ConId As Integer, ByVal TarId As Integer, ByVal IDTerminal As String, ByVal Tarjeta As String, ByVal TipoCierre As String, ByVal CodProceso As String, ByVal Moneda As Byte, ByRef Tc As Integer, ByRef Td As Integer, ByRef Ta As Integer, ByRef Mc As Decimal, ByRef Md As Decimal, ByRef Ma As Decimal) As DataRow
        Dim sCad As String
        sCad = SumarTotalLote(Empresa, Caja, ConId, IDTerminal, Moneda, 0, Tc, Td, Ta, Mc, Md, Ma)
        CrearCierre = NadISO.CrearEstructura
        CrearCierre.Item("Empresa") = Empresa
        CrearCierre.Item("Caja") = Caja
        CrearCierre.Item("Deposito") = Deposito
        CrearCierre.Item("IDConcentrador") = ConId
        CrearCierre.Item("IdTarjeta") = TarId
        CrearCierre.Item("Tarjeta") = Tarjeta
        CrearCierre.Item("Operacion") = UCase(TipoCierre)
        CrearCierre.Item("Modo") = "L"
        CrearCierre.Item("Fecha") = Date.Now
        CrearCierre.Item("Hora") = Format(Date.Now, "HH:mm:ss")
        CrearCierre.Item("FechaCierre") = Date.Now
        CrearCierre.Item("Moneda") = Moneda
        CrearCierre.Item("CodProceso") = CodProceso
        CrearCierre.Item("TextoAdicional") = sCad
        CrearCierre.Item("IdSolicitud") = Format(Date.Now, "MMddHHmmss")
        CrearCierre.Item("IdProceso") = CodigoProceso("T", Empresa, Caja)
        CrearCierre.Item("Aprobado") = False
        CrearCierre.Item("CodRespuesta") = "N1"
        CrearCierre.Item("Respuesta") = "ERROR al Procesar Cierre"
        CrearCierre.Item("CodComercio") = ""
        CrearCierre.Item("IdTerminal") = IDTerminal
        CargarCajaTerminal(CrearCierre)
    End Function

    ''' <summary>
    ''' Concatenates the process letter with the company fitted to 6 characters and the register
    ''' fitted to 3, both passed to AjustoTexto with right alignment; the result is 10 characters
    ''' long.
    ''' </summary>
    Private Function CodigoProceso(ByVal Proceso As String, ByVal Empresa As String, ByVal Caja As String) As String
        Return Proceso & Fto.AjustoTexto(Empresa, NadFormato.TIPO_ALINTEXTO.eDerecha, 1, 6) & Fto.AjustoTexto(Caja, NadFormato.TIPO_ALINTEXTO.eDerecha, 1, 3)
    End Function

    ' Moneda 0 Pesos 1 Dolares
    Private Function SumarTotalLote(ByVal Empresa As String, ByVal Caja As String, ByVal IDConcentrador As Integer, ByVal IDTerminal As String, ByVal Moneda As Byte, ByVal Lote As Integer, ByRef Tc As Integer, ByRef Td As Integer, ByRef Ta As Integer, ByRef Mc As Decimal, ByRef Md As Decimal, ByRef Ma As Decimal) As String
        ' Counts and sums redemptions (C), redemption returns (G) and redemption annulments (F) in
        ' the open batch. When any count is non-zero the result is three blocks of a 4-digit count
        ' plus a 12-digit amount in cents. Example: 3 redemptions of 150.25 in total and nothing
        ' else give "0003000000015025" followed by two blocks of 16 zeros, 48 characters in all.
        ' All counts zero give "".
        SumarTotalLote = ""
        Tc = 0
        Td = 0
        Ta = 0
        Mc = 0
        Md = 0
        Ma = 0
        objTra.SumarTotalLote(Empresa, Caja, IDConcentrador, IDTerminal, OPERACION_TARJETA.CanjePunto, 0, Tc, Mc)
        objTra.SumarTotalLote(Empresa, Caja, IDConcentrador, IDTerminal, OPERACION_TARJETA.DevCanjePunto, 0, Td, Md)
        objTra.SumarTotalLote(Empresa, Caja, IDConcentrador, IDTerminal, OPERACION_TARJETA.AnulCanjePunto, 0, Ta, Ma)
        If Tc <> 0 Or Td <> 0 Or Ta <> 0 Then
            SumarTotalLote = Format(Tc, "0000") & Format(Mc * 100, "000000000000") & Format(Td, "0000") & Format(Md * 100, "000000000000") & Format(Ta, "0000") & Format(Ma * 100, "000000000000")
        End If
    End Function

    ''' <summary>
    ''' Per-card version used on the close voucher. It adds a fourth block with the combined count
    ''' and the net amount C − (G + F). Example: 2 redemptions worth 100.00, 1 return worth 30.00
    ''' and no annulments give blocks "0002000000010000", "0001000000003000", 16 zeros, and
    ''' "0003000000007000".
    ''' </summary>
    Private Function SumarTotalTarjeta(ByVal Empresa As String, ByVal Caja As String, ByVal IDTarjeta As System.Int16, ByVal IDTerminal As String, ByVal Moneda As Byte, ByVal Lote As Integer) As String
        Dim Mc As Decimal
        Dim Md As Decimal
        Dim Ma As Decimal
        Dim sCad As String
        sCad = ""
        Dim nT As Int32
        Dim nD As Int32
        Dim nA As Int32

        nT = 0
        nD = 0
        nA = 0
        Mc = 0
        Md = 0
        Ma = 0
        objTra.SumarTotalTarjeta(Empresa, Caja, IDTarjeta, IDTerminal, OPERACION_TARJETA.CanjePunto, Moneda, Lote, nT, Mc)
        objTra.SumarTotalTarjeta(Empresa, Caja, IDTarjeta, IDTerminal, OPERACION_TARJETA.DevCanjePunto, Moneda, Lote, nD, Md)
        objTra.SumarTotalTarjeta(Empresa, Caja, IDTarjeta, IDTerminal, OPERACION_TARJETA.AnulCanjePunto, Moneda, Lote, nA, Ma)

        If nT <> 0 Or nD <> 0 Or nA <> 0 Then
            Dim nC As Int32
            Dim mNet As Decimal

            nC = nT + nD + nA
            mNet = Mc - (Md + Ma)
            ' Adds a combined count and the net C - (G + F). Zero and positives use 12 digits
            ' and negatives 11, so a negative net keeps 12 characters with its sign. For
            ' example, a net of -5.00 gives "-00000000500".
            sCad = Format(nT, "0000") & Format(Mc * 100, "000000000000") & Format(nD, "0000") & Format(Md * 100, "000000000000") & Format(nA, "0000") & Format(Ma * 100, "000000000000") & Format(nC, "0000") & Format(mNet * 100, IIf(mNet >= 0, "000000000000", "00000000000"))
        End If
        Return sCad
    End Function
#End Region

#Region "Carga de Repuestas y Verificaciones"

    ''' <summary>
    ''' Merges a reply into the request row. Transaction, ticket, authorization, amount, points and
    ''' accrual fields are copied only when the reply has a non-zero or non-empty value, so an
    ''' omitted value keeps the request's. Lote, Aprobado, codes, RRN and text are always copied,
    ''' with nulls turned into empty text or 0.
    ''' </summary>
    Private Function CargarRespuesta(ByRef drTra As DataRow, ByVal drResp As DataRow) As Boolean
        drTra.Item("Procesada") = True
        If drResp.Item("Transaccion") > 0 Then
            drTra.Item("Transaccion") = drResp.Item("Transaccion")
        End If
        If drResp.Item("Ticket") > 0 Then
            drTra.Item("Ticket") = drResp.Item("Ticket")
        End If
        If drResp.Item("Autorizacion") <> "" Then
            drTra.Item("Autorizacion") = drResp.Item("Autorizacion")
        End If
        If drResp.Item("Monto") <> 0 Then
            drTra.Item("Monto") = drResp.Item("Monto")
        End If
        If drResp.Item("Puntos") <> 0 Then
            drTra.Item("Puntos") = drResp.Item("Puntos")
        End If
        If drResp.Item("MontoAcred") <> 0 Then
            drTra.Item("MontoAcred") = drResp.Item("MontoAcred")
        End If
        If drResp.Item("AcredEmp") <> 0 Then
            drTra.Item("AcredEmp") = drResp.Item("AcredEmp")
        End If

        If Not drResp.IsNull("FechaCierre") Then
            drTra.Item("FechaCierre") = drResp.Item("FechaCierre")
        End If

        drTra.Item("Lote") = Fto.CTInt(drResp.Item("Lote"))
        drTra.Item("Aprobado") = drResp.Item("Aprobado")
        drTra.Item("CodRespuesta") = Fto.CNullStr(drResp.Item("CodRespuesta"))
        drTra.Item("Respuesta") = Fto.CNullStr(drResp.Item("Respuesta"))

        drTra.Item("RRN") = Fto.CNullStr(drResp.Item("RRN"))
        drTra.Item("TextoAdicional") = Fto.CNullStr(drResp.Item("TextoAdicional"))
        ' On-line mode only: a reply with a usable merchant code (not empty and not "0") and a
        ' non-empty terminal replaces the row's values. It also flags MRAlta when the row had no
        ' code, or MRModifica when the code or terminal differs, which GrabarCajaTerminal later
        ' saves.
        If drTra.Item("Modo") = "L" Then

            If Fto.CNullStr(drResp.Item("CodComercio")).Trim = "" OrElse Fto.CNullStr(drResp.Item("CodComercio")).Trim = "0" OrElse Fto.CNullStr(drResp.Item("IdTerminal")).Trim = "" Then
            Else
                If drTra.Item("CodComercio") = "" Then
                    drTra.Item("ModRegTerminal") = TAPLibBase.ModRegistro.MRAlta
                Else
                    If drTra.Item("CodComercio") <> drResp.Item("CodComercio") Then
                        drTra.Item("ModRegTerminal") = TAPLibBase.ModRegistro.MRModifica
                    End If
                End If
                If drTra.Item("ModRegTerminal") = TAPLibBase.ModRegistro.MRNo Then
                    If drTra.Item("IdTerminal") <> drResp.Item("IdTerminal") Then
                        drTra.Item("ModRegTerminal") = TAPLibBase.ModRegistro.MRModifica
                    End If
                End If
                drTra.Item("CodComercio") = drResp.Item("CodComercio")
                drTra.Item("IdTerminal") = drResp.Item("IdTerminal")
            End If
        End If
        CargarRespuesta = True
    End Function

    ''' <summary>
    ''' Decides which echoed fields must match by operation. Every case checks the operation (1) and
    ''' the request id (11). Closes add the card id (9), confirmations and batch items add the
    ''' transaction (10), queries add the card number (2), and every other operation adds card
    ''' number, amount and currency (2, 4, 5).
    ''' </summary>
    Private Function VerificaRespuesta(ByVal drTra As DataRow, ByVal drResp As DataRow) As Boolean
        Select Case drTra.Item("Operacion")
            Case "T", "U"
                VerificaRespuesta = CompararCampos(drTra, drResp, 1) And CompararCampos(drTra, drResp, 9) And CompararCampos(drTra, drResp, 11)
            Case "X", "B"
                VerificaRespuesta = CompararCampos(drTra, drResp, 1) And CompararCampos(drTra, drResp, 10) And CompararCampos(drTra, drResp, 11)
            Case "V"
                VerificaRespuesta = CompararCampos(drTra, drResp, 1) And CompararCampos(drTra, drResp, 2) And CompararCampos(drTra, drResp, 11)
            Case Else
                'Parte Comun
                VerificaRespuesta = CompararCampos(drTra, drResp, 1) And CompararCampos(drTra, drResp, 2) And CompararCampos(drTra, drResp, 4) And CompararCampos(drTra, drResp, 5) And CompararCampos(drTra, drResp, 11)
        End Select
    End Function

    ''' <summary>
    ''' Compares one numbered field between request and reply. Field numbers with no case (6, 7 and
    ''' above 11) return False, and a comparison that throws, for example on a null value, also
    ''' counts as a mismatch.
    ''' </summary>
    Private Function CompararCampos(ByVal drTra As DataRow, ByVal drResp As DataRow, ByVal Campo As Integer) As Boolean
        CompararCampos = False
        Try
            Select Case Campo
                Case 1 : CompararCampos = drTra.Item("Operacion") = drResp.Item("Operacion")
                Case 2 : CompararCampos = Fto.CNullStr(drTra.Item("NroTarjeta")).Trim = Fto.CNullStr(drResp.Item("NroTarjeta")).Trim
                Case 3 : CompararCampos = Trim(drTra.Item("Empresa")) = Trim(drResp.Item("Empresa"))
                Case 4 : CompararCampos = drTra.Item("Monto") = drResp.Item("Monto")
                Case 5 : CompararCampos = drTra.Item("Moneda") = drResp.Item("Moneda")
                Case 8 : CompararCampos = drTra.Item("Deposito") = drResp.Item("Deposito")
                Case 9 : CompararCampos = drTra.Item("IdTarjeta") = drResp.Item("IdTarjeta")
                Case 10 : CompararCampos = drTra.Item("Transaccion") = drResp.Item("Transaccion")
                Case 11 : CompararCampos = drTra.Item("IdSolicitud") = drResp.Item("IdSolicitud")
            End Select

        Catch ex As Exception
            CompararCampos = False
        End Try
    End Function

#End Region

#Region "Almacenamiento de Transaccion Off-Line"

    ''' <summary>
    ''' Maps a message row onto a new off-line record row, the reverse of TransOFFMensaje. Card data
    ''' is still in clear here; GrabarTarjetaOFF encrypts it before saving.
    ''' </summary>
    Private Function MensajeTransOFF(ByVal drMen As DataRow) As DataRow
        MensajeTransOFF = objTra.CrearTarjetaOFF.NewRow
        MensajeTransOFF.Item("EmpId") = drMen.Item("Empresa")
        MensajeTransOFF.Item("CajId") = drMen.Item("Caja")
        MensajeTransOFF.Item("TpfNroTarjeta") = drMen.Item("NroTarjeta")
        MensajeTransOFF.Item("TarId") = drMen.Item("IdTarjeta")
        MensajeTransOFF.Item("TpfTrackI") = drMen.Item("TrackI")
        MensajeTransOFF.Item("TpfTrackII") = drMen.Item("TrackII")
        MensajeTransOFF.Item("TpfVencimiento") = drMen.Item("Vencimiento")
        MensajeTransOFF.Item("TpfPlan") = drMen.Item("Plan")
        MensajeTransOFF.Item("TpfTipoPlan") = drMen.Item("TipoPlan")
        MensajeTransOFF.Item("TpfCuotas") = drMen.Item("Cuotas")
        MensajeTransOFF.Item("TpfCI") = drMen.Item("CI")
        MensajeTransOFF.Item("TpfModo") = drMen.Item("Modo")
        MensajeTransOFF.Item("TpoOpId") = drMen.Item("Operacion")
        MensajeTransOFF.Item("MonId") = drMen.Item("Moneda")
        MensajeTransOFF.Item("TpfMonto") = drMen.Item("Monto")
        MensajeTransOFF.Item("TpfMontoAcred") = drMen.Item("MontoAcred")
        MensajeTransOFF.Item("TpfFecha") = drMen.Item("Fecha")
        MensajeTransOFF.Item("TpfHora") = drMen.Item("Hora")
        MensajeTransOFF.Item("TpfTransId") = drMen.Item("Transaccion")
        MensajeTransOFF.Item("TpfTicket") = Fto.CTInt(drMen.Item("Ticket"))
        MensajeTransOFF.Item("TpfAutoriz") = Fto.CNullStr(drMen.Item("Autorizacion"))
        MensajeTransOFF.Item("TpfIDTerminal") = Fto.CNullStr(drMen.Item("IdTerminal"))
        MensajeTransOFF.Item("TpfCodComercio") = Fto.CNullStr(drMen.Item("CodComercio"))
        MensajeTransOFF.Item("TpfPunto") = drMen.Item("Puntos")
        MensajeTransOFF.Item("TpfNroDocumento") = drMen.Item("NroDocumento")
        MensajeTransOFF.Item("TpfNroDocOriginal") = drMen.Item("NroDocOriginal")
        MensajeTransOFF.Item("TpfEstado") = drMen.Item("Estado")
        MensajeTransOFF.Item("TpfId") = drMen.Item("IdTarjetaOFF")
        MensajeTransOFF.Item("TpfTipoTerminal") = drMen.Item("TipoTerminal")
        MensajeTransOFF.Item("TpfModoLectura") = drMen.Item("ModoLectura")
        MensajeTransOFF.Item("TpfTextoAdicional") = drMen.Item("TextoAdicional")
        MensajeTransOFF.Item("TpfAcredEmp") = drMen.Item("AcredEmp")
        MensajeTransOFF.Item("TpfUsuCI") = drMen.Item("UsuCI")
        MensajeTransOFF.Item("TpfLote") = drMen.Item("Lote")
        ' Invoice number taken from characters 3 to 14 of InfAdicionalC59, trimmed, as
        ' ImprimirTicket does.
        MensajeTransOFF.Item("TpfFactura") = Trim(Mid(drMen.Item("InfAdicionalC59"), 3, 12))
        MensajeTransOFF.Item("TpfInfAdicional") = drMen.Item("InfAdicionalC59")
    End Function

    ''' <summary>
    ''' Saves a message as an off-line record with the card data encrypted, and writes the assigned
    ''' TpfId back into drMen's IdTarjetaOFF. Every error, including a missing key, is rethrown as
    ''' TAPError.
    ''' </summary>
    Private Function GrabarTarjetaOFF(ByRef drMen As System.Data.DataRow) As Boolean
        Dim drOFF As System.Data.DataRow
        GrabarTarjetaOFF = False
        Try

            drOFF = MensajeTransOFF(drMen)

            Dim sClave As String
            Dim nIdC As Integer
            sClave = NadTClave.ClaveK
            nIdC = NadTClave.ClaveID
            ' Storing without a client key or key id is refused.
            If nIdC = 0 Or sClave = "" Then Throw New TAPError("ERROR en Claves de Encriptacion de Datos BD", Nothing)
            ' On-line records keep no tracks. Off-line records keep tracks cut to 80 and 40
            ' characters and encrypted, because TransOFFMensaje decrypts them when the record is
            ' resent.
            If drMen.Item("Modo") = "L" Then
                drOFF.Item("TpfTrackI") = ""
                drOFF.Item("TpfTrackII") = ""
            Else
                drOFF.Item("TpfTrackI") = objLibBase.EncCampoBD(Mid(drOFF.Item("TpfTrackI"), 1, 80), sClave)
                drOFF.Item("TpfTrackII") = objLibBase.EncCampoBD(Mid(drOFF.Item("TpfTrackII"), 1, 40), sClave)
            End If
            ' The full number, up to 25 characters, is kept only in encrypted form; the clear
            ' column below is reduced to its last four digits.
            drOFF.Item("TpfNroTarEnc") = objLibBase.EncCampoBD(Mid(drOFF.Item("TpfNroTarjeta"), 1, 25), sClave)
            drOFF.Item("TpfVencimiento") = objLibBase.EncCampoBD(drOFF.Item("TpfVencimiento"), sClave)

            drOFF.Item("TpfNroTarjeta") = NroTarjeta4(drOFF.Item("TpfNroTarjeta"))

            ' The key id is stored with the record so DesEncCampoBD can pick the right key when it
            ' is read back.
            drOFF.Item("TpfIDClave") = nIdC
            If Fto.CNullStr(drOFF.Item("TpfNroTarEnc")).Trim = "" Then
                Throw New TAPError("ERROR al Encriptar Datos de Tarjeta", Nothing)
            End If

            GrabarTarjetaOFF = objTra.GrabarTarjetaOFF(drOFF, True)
            drMen.Item("IdTarjetaOFF") = drOFF.Item("TpfId")
        Catch ex As Exception
            Throw New TAPError(ex, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Moves a confirmed off-line record into the transaction table. Each Tpf column except TpfId
    ''' is copied to the Tpo column with the same suffix when that column exists; for example
    ''' TpfMonto goes to TpoMonto. Key columns are copied by name. Estado is set to "N" and lote to
    ''' 0. The off-line row is deleted only after the insert succeeds.
    ''' </summary>
    Private Function GrabarTarjetaTrans(ByVal drOFF As DataRow) As Boolean
        GrabarTarjetaTrans = False
        Try
            'Copia a Tabla Trans
            Dim drTra As System.Data.DataRow
            Dim dcC As System.Data.DataColumn
            Dim sCmp As String
            drTra = objTra.CrearTransaccion.NewRow
            For Each dcC In drOFF.Table.Columns
                sCmp = dcC.ColumnName
                If sCmp <> "TpfId" AndAlso Mid(sCmp, 1, 3) = "Tpf" Then
                    If objLibBase.ExTablaCampo(drTra.Table, "Tpo" & Mid(dcC.ColumnName, 4)) Then
                        sCmp = Mid(dcC.ColumnName, 4)
                        drTra.Item("Tpo" & sCmp) = drOFF.Item("Tpf" & sCmp)
                    End If
                Else
                    If sCmp = "EmpId" Or sCmp = "CajId" Or sCmp = "TarId" Or sCmp = "MonId" Or sCmp = "TpoOpId" Then
                        drTra.Item(sCmp) = drOFF.Item(sCmp)
                    End If
                End If
            Next
            drTra.Item("TpoEstado") = "N"
            drTra.Item("TpoLote") = 0
            If Not objTra.GrabarTarjetaTrans(drTra, True) Then Exit Function
            objTra.BorrarTarjetaPuntoOFF(drOFF.Item("TpfId"))
            Return True
        Catch ex As Exception
            Throw New TAPError(ex, NadDato)
        End Try

    End Function

#End Region

#Region "SubRutinas para Acceso a Tabla CajaLectura"
    ''' <summary>
    ''' Stores a swipe encrypted with the client key, or with the host's database password and key
    ''' id 0 when no client key is set. Returns the new LecId, or 0 when anything fails.
    ''' </summary>
    Public Function GrabarCajaLectura(ByVal sBanda As String) As Integer
        GrabarCajaLectura = 0
        Try
            Dim sClave As String
            Dim nIdC As Integer
            sClave = NadTClave.ClaveK
            nIdC = NadTClave.ClaveID
            If nIdC = 0 Or sClave = "" Then
                nIdC = 0
                sClave = objLibBase.PassBD
            End If
            Dim drLec As DataRow

            drLec = objCaj.CrearCajaLectura.NewRow
            drLec.Item("LecTexto") = objLibBase.EncCampoBD(sBanda, sClave)
            drLec.Item("LecIDClave") = nIdC
            drLec.Item("LecEmpId") = objLibBase.Empresa
            drLec.Item("LecCajId") = objLibBase.Caja
            objCaj.GrabarCajaLectura(drLec)
            GrabarCajaLectura = drLec.Item("LecId")
        Catch ex As Exception
            'No lo tomamos como error
        End Try
    End Function

    ''' <summary>
    ''' Reads back a stored swipe and decrypts it with its stored key id. Returns "" when the id is
    ''' unknown or decryption throws.
    ''' </summary>
    Public Function LeerRegistroBanda(ByVal IdLec As Integer) As String

        LeerRegistroBanda = ""
        Try
            Dim dtLec As DataTable
            Dim drLec As DataRow
            dtLec = objCaj.ConsCajaLectura(IdLec)
            If dtLec.Rows.Count > 0 Then
                drLec = dtLec(0)
            Else
                Exit Function
            End If
            LeerRegistroBanda = objLibBase.DesEncCampoBD(drLec.Item("LecTexto"), drLec.Item("LecIDClave"))
        Catch ex As Exception
            'No lo tomamos como error
        End Try

    End Function
#End Region

#Region "Numerador Local de Documentos"
    ''' <summary>
    ''' Delegates to the company data class. NroDocLocal is ByRef, so the caller receives the number
    ''' that ActualizarNroDocLocal leaves in it.
    ''' </summary>
    Public Function ActualizarNroDocLocal(ByVal Empresa As String, ByVal Deposito As String, ByRef NroDocLocal As Integer) As Boolean
        Dim oEmp As New clsEmpresa(NadDato)
        Return oEmp.ActualizarNroDocLocal(Empresa, Deposito, NroDocLocal)
    End Function
#End Region

    ''' <summary>
    ''' Returns the last four characters of the trimmed number; for example "4512345678901234" gives
    ''' "1234". A shorter value is returned whole, and any conversion error gives "".
    ''' </summary>
    Public Function NroTarjeta4(ByVal NroTarjeta As Object) As String
        NroTarjeta4 = ""
        Try
            NroTarjeta = Fto.CNullStr(NroTarjeta).Trim
            NroTarjeta4 = Microsoft.VisualBasic.Right(NroTarjeta, 4)
        Catch ex As Exception
        End Try
    End Function

    'Duplica las comillas simples de un valor de texto incluido en un filtro
    Private Function TextoFiltro(ByVal Valor As Object) As String
        ' For example a value of 12'3 becomes 12''3, which stays one literal inside a
        ' single-quoted filter.
        Return Replace(Fto.CNullStr(Valor), "'", "''")
    End Function

    ''' <summary>
    ''' Deposito is accepted but not forwarded to the event. Each call adds a 150 ms pause after
    ''' raising it.
    ''' </summary>
    Private Sub NotificarProceso(ByVal Empresa As String, ByVal Deposito As String, ByVal Caja As String, ByVal Tarjeta As String, ByVal Operacion As String, ByVal TraProceso As Integer, ByVal TraTotal As Integer, ByVal CodProceso As String, ByVal Proceso As String)
        RaiseEvent ProcesoTransaccion(Empresa, Caja, Tarjeta, Operacion, TraProceso, TraTotal, CodProceso, Proceso)
        Threading.Thread.Sleep(150)
    End Sub

    Private Sub NotificarCierre(ByVal Empresa As String, ByVal Deposito As String, ByVal Caja As String, ByVal Tarjeta As String, ByVal Operacion As String, ByVal TotCompra As Integer, ByVal TotDevolucion As Integer, ByVal TotAnulacion As Integer, ByVal MontCompra As Decimal, ByVal MontDevolucion As Decimal, ByVal MontAnulacion As Decimal, ByVal CodProceso As String, ByVal Proceso As String)
        RaiseEvent ProcesoCierre(Empresa, Caja, Tarjeta, Operacion, TotCompra, TotDevolucion, TotAnulacion, MontCompra, MontDevolucion, MontAnulacion, CodProceso, Proceso)
    End Sub

    ''' <summary>
    ''' All data classes share the host's data access, and the key source comes from the host, so
    ''' the host must be fully set up before this object is built.
    ''' </summary>
    Public Sub New(ByRef TSLib As TAPLibBase)
        objLibBase = TSLib
        NadDato = TSLib.NadDato
        NadTClave = TSLib.TAPTClienteClave
        objTar = New clsTarjeta(NadDato)
        objTra = New clsTransPunto(NadDato)
        objCaj = New clsCaja(NadDato)
        objParam = New clsParametro(NadDato)
    End Sub

    ''' <summary>
    ''' Drops the transaction, card and register data objects; any later call that uses them fails.
    ''' </summary>
    Public Sub Liberar()
        Try
            objTra = Nothing
            objTar = Nothing
            objCaj = Nothing
        Catch ex As Exception
        End Try
    End Sub

End Class
