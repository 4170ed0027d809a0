' Sends encrypted transaction records over a shared TCP client and waits for the matching reply,
' after first setting up a session key with the server. The constructor subscribes ProcesarMensaje
' and EstadoConexion to the client's events. Each connection event clears the session key and,
' when connected, IniciarSesion sends a request encrypted with the client key. The reply comes
' back through ProcesarMensaje, and MensajeSesion stores the new session key. EnviarMenasaje waits
' for that key, encrypts and sends the record, then polls drResp and MsResp, which ProcesarMensaje
' fills when a transaction reply arrives.
Imports Nad2010
Imports TAPuntoGClave
Imports Nad2010CrypAPI

Public Class TAPLibMensaje

#Region "Declaraciones Clase"
    Public Enum TIPO_MENSAJE
        eTransaccion = 1
        eInicioSesion = 3
        eTALink = 4
    End Enum

    ''' <summary>
    ''' Seconds EnviarMenasaje waits for a reply; the loop exits only when DateDiff exceeds this, so
    ''' the wait is up to about 31 seconds.
    ''' </summary>
    Private Const cTiempoRespuesta As Integer = 30
    ''' <summary>
    ''' Seconds SesionActiva waits for the session key, checked with the same strictly-greater test.
    ''' </summary>
    Private Const cTiempoSesion As Integer = 15
    Private Fto As New NadFormato
    Private NadISO As New TAPISOTXTNad.cTAPISOTXTNad
    Private NadTcp As TAPLibTcpCliente
    Private NadCryp As NadCrypAPI
    Private NadTClave As TAPuntoGClave.cTClienteClave
    Private NadMClave As TAPuntoGClave.cTModuloClave
    Private objLibBase As TAPLibBase
    ''' <summary>
    ''' MsResp and drResp are written by ProcesarMensaje from the TCP event and read and cleared by
    ''' EnviarMenasaje's loop; a reply counts only when both are set.
    ''' </summary>
    Private MsResp As String
    Private drResp As DataRow
    ''' <summary>
    ''' Empty means no session. It is cleared on every connection event, in Liberar and at the start
    ''' of MensajeSesion, and set only when MensajeSesion gets an approval.
    ''' </summary>
    Private sPassSesion As String = ""
    Private sPassCliente As String = "<CLIENT_SESSION_KEY>"

    ''' <summary>
    ''' Caches ComProcesa on the first IniciarSesion call; 0 means not read yet, so a ComProcesa of
    ''' 0 is read again on each call.
    ''' </summary>
    Private nComProcesaIni As Integer = 0
#End Region

    Private bCancelar As Boolean = False
    ''' <summary>
    ''' This property is the only way the flag changes in this class, so it stays set until the
    ''' caller clears it.
    ''' </summary>
    Public WriteOnly Property Cancelar As Boolean
        Set(value As Boolean)
            bCancelar = value
        End Set
    End Property
    ''' <summary>
    ''' Returns False at once when disconnected; otherwise polls every 10 ms until
    ''' EstadoConexion/MensajeSesion supply a session key or the timeout passes.
    ''' </summary>
    Private Function SesionActiva() As Boolean
        Dim HoraInicio As Date
        Dim Diferencia As Long
        Dim lResp As Boolean = False

        'Iniciado las de Cliente Si no existe  conexion
        If NadTcp.Conectado = True Then
            HoraInicio = Date.Now
        Else
            Return False
        End If

        'Esperar Clave del Servidor
        While Trim(sPassSesion) = ""
            Diferencia = DateDiff(DateInterval.Second, HoraInicio, Date.Now)
            If Diferencia > cTiempoSesion Then
                Exit While
            End If
            System.Threading.Thread.Sleep(10)
        End While

        If Trim(sPassSesion) <> "" Then lResp = True

        Return lResp
    End Function

    ''' <summary>
    ''' Returns True with the decrypted reply text in Respuesta. On failure it writes a code into
    ''' drMen ("93" no server, "N1" encryption, "99" cancelled, "96" exception), and the early Exit
    ''' Function paths return False.
    ''' </summary>
    Public Function EnviarMenasaje(ByRef drMen As DataRow, ByRef Respuesta As String) As Boolean
        Dim HoraInicio As Date
        Dim Diferencia As Long
        Dim Mensaje As String
        Dim Resp As Boolean = False

        Try
            'Valido que la Clave esté disponible
            If SesionActiva() = False Then
                drMen.Item("CodRespuesta") = "93"
                drMen.Item("Respuesta") = "El Servidor de Comunicaciones no Responde"
                Exit Function
            End If

            'Inicado varibles
            drMen.Item("Respuesta") = ""
            drMen.Item("CodRespuesta") = ""
            'Encriptar Mensaje
            Mensaje = Encriptar(NadISO.RegistroToTXT(drMen))
            If Mensaje.Trim = "" Then
                drMen.Item("CodRespuesta") = "N1"
                drMen.Item("Respuesta") = "ERROR al Encriptar Mensaje de Transaccion"
                Return False
            End If

            drResp = Nothing
            MsResp = ""
            HoraInicio = Date.Now
            ' Enviar el Mensaje al TA-Punto
            Mensaje = CodigoMensaje(drMen.Item("IdProceso")) & Mensaje
            If NadTcp.EnviarMensaje(Mensaje) = False Then
                drMen.Item("CodRespuesta") = "93"
                drMen.Item("Respuesta") = "El Servidor de Comunicaciones no Responde"
                Exit Function
            End If

            'Esperar Respuesta del TA-Punto Central
            While True
                ' Replies whose IdSolicitud differs from the request are dropped, and the loop
                ' keeps waiting for the right one.
                If IsNothing(drResp) = False AndAlso MsResp.Trim <> "" Then
                    If Fto.CNullStr(drMen.Item("IdSolicitud")).Trim = Fto.CNullStr(drResp.Item("IdSolicitud")).Trim Then
                        Exit While
                    Else
                        drResp = Nothing
                        MsResp = ""
                    End If
                End If

                If NadTcp.Conectado = False Then Exit While

                Diferencia = DateDiff(DateInterval.Second, HoraInicio, Date.Now)
                If Diferencia > cTiempoRespuesta Then
                    Exit While
                End If
                ' Cancellation only ends the wait when the record's TAPunto field is not
                ' "TAPunto", compared case-insensitively.
                If bCancelar = True AndAlso UCase(drMen.Item("TAPunto")) <> UCase("TAPunto") Then
                    Exit While
                End If
                ' DoEvents keeps the UI message loop running while this method blocks the calling
                ' thread.
                Application.DoEvents()
                System.Threading.Thread.Sleep(1)
                Application.DoEvents()
            End While

            If IsNothing(drResp) = False AndAlso MsResp.Trim <> "" Then
                Respuesta = MsResp
                Resp = True
            Else
                If bCancelar = True Then
                    drMen.Item("CodRespuesta") = "99"
                    drMen.Item("Respuesta") = "Operacion Canelada por el Usuario"
                Else
                    drMen.Item("CodRespuesta") = "93"
                    drMen.Item("Respuesta") = "El Servidor TA-Punto Gateway no Responde"
                End If
                Resp = False
            End If

        Catch ex As Exception
            drMen.Item("CodRespuesta") = "96"
            drMen.Item("Respuesta") = ex.GetBaseException.Message
        End Try

        Return Resp
    End Function

    ''' <summary>
    ''' Right-aligns to exactly 10 characters, e.g. "123" becomes 13 characters with padding and Mid
    ''' from position 4 gives 7 spaces plus "123"; longer ids keep their last 10 characters.
    ''' </summary>
    Private Function CodigoMensaje(ByVal IdMensaje As String) As String
        Dim Resp As String
        Resp = "          " & IdMensaje
        Resp = Mid(Resp, (Resp.Length - 10) + 1, 10)
        Return Resp
    End Function
    Private Function Encriptar(ByVal Mensaje As String) As String
        Dim Cyper As String

        Cyper = NadCryp.EncryptData(objLibBase.VersionActual("") & Mensaje, sPassSesion)
        If Cyper.Trim() <> "" Then
            Return "@T" & Cyper
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Texts of 10 characters or fewer are not decrypted and give an empty string.
    ''' </summary>
    Private Function DesEncriptar(ByVal Mensaje As String) As String
        If Mensaje.Length > 10 Then
            Return NadCryp.DecryptData(Mensaje, sPassSesion)
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Any state change forces a new handshake, so sends wait in SesionActiva until the new key
    ''' arrives.
    ''' </summary>
    Private Sub EstadoConexion(ByVal Estado As String)

        sPassSesion = ""
        If IsNothing(NadTcp) = False Then
            If NadTcp.Conectado = True Then
                IniciarSesion()
            End If
        End If
    End Sub

    Private Sub ProcesarMensaje(ByVal Mensaje As String)
        Dim RegResp As Boolean
        Dim TipoMen As TIPO_MENSAJE
        Dim Num As String
        Try

            If Trim(Mensaje) <> "" Then
                TipoMen = TipoMensaje(Mensaje)
                ' The first 10 characters are the process code, and the 2 after them (such as "@T"
                ' or "@P") are skipped. Shorter texts throw here, and the exception is ignored.
                Num = Mensaje.Substring(0, 10)
                Mensaje = Mensaje.Substring(12)

                If TipoMen = TIPO_MENSAJE.eInicioSesion Then
                    MensajeSesion(Mensaje)
                Else
                    Mensaje = DesEncriptar(Mensaje)
                    ' A fresh row is filled, and MsResp is set only when parsing succeeds, so
                    ' EnviarMenasaje never sees a half-built reply.
                    drResp = NadISO.CrearEstructura
                    RegResp = NadISO.TXTToRegistro(Mensaje, drResp)
                    If RegResp = True Then
                        drResp.Item("IdProceso") = Num
                        MsResp = Mensaje
                    End If
                End If
            End If
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Builds version, company and deposit (each right-aligned to 6), date yyyyMMdd, time HH:mm:ss,
    ''' the approval code and a 6-digit key id, then encrypts it all with the client key.
    ''' </summary>
    Private Sub IniciarSesion()
        Dim Resultado As String = ""

        Resultado = objLibBase.VersionActual("") & _
                    Fto.AjustoTexto(objLibBase.Empresa, NadFormato.TIPO_ALINTEXTO.eDerecha, 1, 6) & _
                    Fto.AjustoTexto(objLibBase.Deposito, NadFormato.TIPO_ALINTEXTO.eDerecha, 1, 6)

        Resultado = Resultado & Format(Date.Now, "yyyyMMdd") & Format(Date.Now, "HH:mm:ss")
        If nComProcesaIni = 0 Then
            nComProcesaIni = objLibBase.ComProcesa
        End If
        ' Mode 2 sends "999999" instead of the stored key id.
        If nComProcesaIni = 2 Then
            Resultado &= NadMClave.CodRESPUESTA.crAPROBADO & "999999"
        Else
            Resultado &= NadMClave.CodRESPUESTA.crAPROBADO & Format(NadTClave.ClaveID, "000000")
        End If

        Resultado = NadCryp.EncryptData(Resultado, sPassCliente)

        ' The "_INICIOSESION_" prefix lets TipoMensaje recognise session traffic.
        Resultado = "_INICIOSESION_" & "TSCLIE0010" & "@P" & Resultado

        NadTcp.EnviarMensaje(Resultado)

    End Sub
    ''' <summary>
    ''' Decrypted data layout: character 13 must be 1, characters 14–45 are the 32-character session
    ''' key, and from 46 on comes the key block, whose first 2 characters are the response code.
    ''' </summary>
    Private Sub MensajeSesion(ByVal Data As String)
        Dim ClaveCrip As String
        Dim CodResp As String
        Dim Resp As String

        On Error GoTo FINERROR

        sPassSesion = ""
        Data = NadCryp.DecryptData(Data, sPassCliente)
        If Val(Mid(Data, 13, 1)) = 1 Then
            Dim ClaveStr As String
            ClaveStr = Mid(Data, 14, 32)
            ClaveCrip = Mid(Data, 46)
            CodResp = Mid(ClaveCrip, 1, 2)
            ' Outside mode 2, the key block is saved through GrabarClave first; a "next message"
            ' code asks for another session instead of activating this key.
            If objLibBase.ComProcesa <> 2 Then
                Select Case CodResp
                    Case NadMClave.CodRESPUESTA.crAPROBADO, NadMClave.CodRESPUESTA.crSIGMENSAJE
                        If NadTClave.GrabarClave(ClaveCrip) = False Then
                            Resp = NadTClave.MSError
                            NadTcp.CerrarConexion()
                        Else
                            If CodResp = NadMClave.CodRESPUESTA.crSIGMENSAJE Then
                                'Solicitar Nueva Clave
                                IniciarSesion()
                            Else
                                sPassSesion = ClaveStr
                                Debug.Print("TAPUNTO-Sesion iniciada")
                            End If
                        End If
                    Case Else
                        Resp = NadTClave.MSError
                        If Resp = "" Then Resp = "ERROR en Inicio Sesion"
                        NadTcp.CerrarConexion()
                End Select
            Else
                ' In mode 2 only approval starts the session, and nothing is saved.
                Select Case CodResp
                    Case NadMClave.CodRESPUESTA.crAPROBADO
                        sPassSesion = ClaveStr
                        Debug.Print("TALINK-Sesion iniciada")
                    Case Else
                        NadTcp.CerrarConexion()
                End Select
            End If

        Else
            sPassSesion = ""
            NadTcp.CerrarConexion()
        End If
FINFUNCION:
        On Error GoTo 0
        Exit Sub
' Any runtime error closes the connection, so the next connection event starts a new handshake.
FINERROR:

        NadTcp.CerrarConexion()
        Resp = "ERROR Mensaje Sesion - " & Err.Description
        GoTo FINFUNCION
    End Sub
    ''' <summary>
    ''' Strips a leading "_word_" prefix from Mensaje (ByRef) whatever the word is; only
    ''' "_INICIOSESION_" changes the type, and everything else stays a transaction.
    ''' </summary>
    Private Function TipoMensaje(ByRef Mensaje As String) As TIPO_MENSAJE
        Dim Tipo As TIPO_MENSAJE
        Dim Pos As Long
        Dim Etapa As String
        'Determinar el tipo de Mensaje del la respues a Codigo de Inicio
        Tipo = TIPO_MENSAJE.eTransaccion
        If Mid(Mensaje, 1, 1) = "_" Then
            'Buscar PARAMETROS
            Pos = InStr(2, Mensaje, "_")
            If Pos > 0 Then
                Etapa = Mid(Mensaje, 1, Pos)
                If Etapa = "_INICIOSESION_" Then
                    Tipo = TIPO_MENSAJE.eInicioSesion
                End If
                Mensaje = Mid(Mensaje, Pos + 1)
            End If
        End If
        Return Tipo
    End Function
    Private Sub NotificarLog(ByVal Proceso As String)
        Try
            objLibBase.NotificarLog(Proceso)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Clears the key and detaches both handlers so the shared TCP client stops calling this
    ''' instance; errors are ignored.
    ''' </summary>
    Public Sub Liberar()
        Try
            sPassSesion = ""
            If IsNothing(NadTcp) = False Then
                RemoveHandler NadTcp.NuevoMensaje, AddressOf ProcesarMensaje
                RemoveHandler NadTcp.EstadoConexion, AddressOf EstadoConexion
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Takes the TCP, crypto and key objects from TSLib and subscribes to its events; no session
    ''' starts until EstadoConexion fires.
    ''' </summary>
    Public Sub New(ByRef TSLib As TAPLibBase)

        objLibBase = TSLib
        NadTcp = objLibBase.NadTCPCliente
        NadCryp = objLibBase.NadCrypAPI
        NadTClave = objLibBase.TAPTClienteClave
        NadMClave = objLibBase.TAPTModuloClave
        AddHandler NadTcp.NuevoMensaje, AddressOf ProcesarMensaje
        AddHandler NadTcp.EstadoConexion, AddressOf EstadoConexion
        sPassSesion = ""

    End Sub

End Class
