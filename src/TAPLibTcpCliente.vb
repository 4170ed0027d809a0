' Keeps a TCP client link to a remote host and port, reconnecting when it drops, and exchanges
' text framed as STX, a 4-digit length and the payload. Conectar, or a tick of the 200 ms
' connection timer, starts ConectarSocket on its own thread. Once it connects, the timer starts
' the async receive loop (EsperarDatos and LeerDatos), and ProcesoMensaje splits the accumulated
' text into frames and raises NuevoMensaje. The echo timer sends "_CN_" and calls CerrarConexion
' when no reply comes, and CerrarConexion restarts the connection timer. The flags mConectado,
' mInicializando, mCerrando and mDetenida are shared by timer threads, the connect thread and
' socket callbacks, and each step checks them before acting.
Imports TAPISOTXTNad.ISOMsgs
Imports System
Imports System.Threading
Imports System.Timers
Imports System.Net.Sockets
Imports System.Net
Imports System.IO
Imports System.Text
Imports Nad2010Dato
Imports Nad2010
Imports TAPuntoLImpresion
Imports System.IO.Ports

Public Class TAPLibTcpCliente

    ''' <summary>
    ''' Receive state for one socket. LeerDatos compares workSocket with sctCliente to drop
    ''' callbacks from a replaced socket. The VB bound READ_BUFFER_SIZE gives the buffer one byte
    ''' more than BufferSize, and receives only use BufferSize bytes.
    ''' </summary>
    Private Class StateObject
        Public workSocket As Socket = Nothing
        Public BufferSize As Integer = READ_BUFFER_SIZE
        Public buffer() As Byte = New [Byte](READ_BUFFER_SIZE) {}
        Public sb As New StringBuilder
    End Class

    ''' <summary>
    ''' Raised with "Conexión Establecida" or "Conexión Cerrada", often from timer, connect or
    ''' socket threads rather than the caller's thread.
    ''' </summary>
    Public Event EstadoConexion(ByVal Estado As String)

    ''' <summary>
    ''' Carries only the payload, without STX and length, and is raised on the socket callback
    ''' thread.
    ''' </summary>
    Public Event NuevoMensaje(ByVal Mensaje As String)

    Private tmrConexion As New Timers.Timer
    Private tmrECHO As New Timers.Timer

    Private Const READ_BUFFER_SIZE As Integer = 32767
    Private Const PORT_NUM As Integer = 10000
    Private Fto As New NadFormato
    Private sctCliente As Socket
    Private readBuffer(READ_BUFFER_SIZE) As Byte
    Private objLibBase As TAPLibBase

    ''' <summary>
    ''' Both timers start stopped, so nothing connects until Conectar is called. bRespuestaEcho
    ''' starts True so that the first echo tick cannot close a link.
    ''' </summary>
    Sub New()
        tmrConexion = New System.Timers.Timer
        AddHandler tmrConexion.Elapsed, AddressOf TimerConexion
        tmrECHO = New System.Timers.Timer
        AddHandler tmrECHO.Elapsed, AddressOf TimerECHO

        mCerrando = False
        bRespuestaEcho = True
        dTiempoEcho = Date.Now

        tmrConexion.Interval = 200
        tmrConexion.Stop()
        tmrECHO.Interval = 240000       '240 seg
        tmrECHO.Stop()
    End Sub

    ''' <summary>
    ''' Runs every 200 ms while enabled. When disconnected and no attempt is in progress, it starts
    ''' one. Once ConectarSocket has set mInicLeerDatos, it stops itself, starts the echo timer and
    ''' begins the receive loop once.
    ''' </summary>
    Private Sub TimerConexion(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        Try
            If mDetenida = True Then
                Return
            End If
            If mCerrando = True Then
                Return
            End If
            If mConectado = False Then
                If mInicializando Then
                    Return
                End If
                ConectarSocketThread()
            ElseIf mInicLeerDatos = True Then
                ' The timer stops and the flag clears before EsperarDatos, so later ticks cannot
                ' start a second receive on the same socket.
                tmrConexion.Stop()
                If tmrECHO.Enabled = False Then
                    tmrECHO.Start()
                End If
                mInicLeerDatos = False
                EsperarDatos()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs every 240 s and only acts while connected.
    ''' </summary>
    Private Sub TimerECHO(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        Try
            If mDetenida = True Then
                Return
            End If
            If mCerrando = True Then
                Return
            End If
            If mConectado = True Then
                Dim vdif As Int64 = 0
                vdif = DateDiff(DateInterval.Second, dTiempoEcho, Date.Now())
                ' After more than 240 s with no framed traffic, an echo is sent and marked
                ' unanswered. On the next tick, about 240 s later, the else branch closes the
                ' link if no "_CN_" has come back.
                If vdif > 240 Then
                    bRespuestaEcho = False
                    dTiempoEcho = Date.Now()
                    EnviarMensaje("_CN_")
                Else
                    If bRespuestaEcho = False Then
                        CerrarConexion()
                    End If
                End If
            Else
                ' While disconnected the echo state is reset, so a new link starts with no echo
                ' pending.
                dTiempoEcho = Date.Now()
                bRespuestaEcho = True
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The object is used only by NotificarLog.
    ''' </summary>
    Public WriteOnly Property SetLibBase() As TAPLibBase
        Set(ByVal Value As TAPLibBase)
            objLibBase = Value
        End Set
    End Property

    Private mHostRemoto As String

    Public WriteOnly Property HostRemoto() As String
        Set(ByVal Value As String)
            If mHostRemoto <> Value Then
                ' Stored first, so that the reconnect below goes to the new host.
                mHostRemoto = Value
                If mConectado Then
                    ConectarSocket()
                End If
            End If
        End Set
    End Property

    Private mPortRemoto As Integer

    ''' <summary>
    ''' Only the next connect uses this value; unlike HostRemoto, setting it does not reconnect.
    ''' </summary>
    Public WriteOnly Property PortRemoto() As Integer
        Set(ByVal Value As Integer)
            mPortRemoto = Value
        End Set
    End Property

    Private mDetenida As Boolean

    ''' <summary>
    ''' True blocks connect attempts, timer work and the reconnect in CerrarConexion. It does not
    ''' close an open socket.
    ''' </summary>
    Public WriteOnly Property Detener() As Boolean
        Set(ByVal Value As Boolean)
            mDetenida = Value
        End Set
    End Property

    ''' <summary>
    ''' Forces a reconnect. It marks the link closed and starts a connect thread, which closes the
    ''' old socket. It does nothing while stopped or while an attempt is running.
    ''' </summary>
    Public Sub Conectar()
        If mDetenida Then
            Return
        End If
        If mInicializando = False Then
            mConectado = False
            RaiseEvent EstadoConexion("Conexión Cerrada")
            If mConectado = False And mInicializando = False Then
                ConectarSocketThread()
            End If
        End If
    End Sub

    Private mCerrando As Boolean

    Public ReadOnly Property Cerrando() As Boolean
        Get
            Return mCerrando
        End Get
    End Property

    Public ReadOnly Property Estado() As String
        Get
            If mConectado Then
                Return "Conexión Establecida"
            Else
                Return "Conexión Cerrada"
            End If
        End Get
    End Property

    Private mConectado As Boolean

    Public ReadOnly Property Conectado() As Boolean
        Get
            Return mConectado
        End Get
    End Property

    ''' <summary>
    ''' The mCerrando guard turns calls from the echo timer, reader or EsperarDatos into no-ops
    ''' while a close is running. Afterwards it drops any partial frame and restarts the connection
    ''' timer unless stopped, so a reconnect follows at the next 200 ms tick.
    ''' </summary>
    Public Sub CerrarConexion()
        If mCerrando Then
            Return
        End If

        Try
            ' Set so that the echo timer does not close the next link because of a stale
            ' unanswered echo.
            bRespuestaEcho = True
            mCerrando = True
            If Not IsNothing(sctCliente) Then
                sctCliente.Close()
            End If
            mConectado = False
            RaiseEvent EstadoConexion("Conexión Cerrada")
            sctCliente = Nothing
        Catch ex As Exception
        Finally
            sMensaje = ""
            mCerrando = False
        End Try
        Try
            If Not mDetenida Then
                If Not tmrConexion.Enabled() Then
                    tmrConexion.Start()
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The blocking DNS and Connect calls run on a new thread, so timer ticks and callers are not
    ''' held up. Keeping tmrConexion running lets it pick up the result.
    ''' </summary>
    Private Sub ConectarSocketThread()
        Try
            Dim ConectarThread As New Thread(AddressOf ConectarSocket)
            ConectarThread.Name = "ConectarSocketThread"
            ConectarThread.Start()
        Catch ex As Exception
        End Try
        Try
            If Not tmrConexion.Enabled() Then
                tmrConexion.Start()
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private mInicializando As Boolean
    Private mInicLeerDatos As Boolean


    ''' <summary>
    ''' Tries each resolved address in order and keeps the first that connects. On success it sets
    ''' mInicLeerDatos for TimerConexion. On failure it raises the closed state, and the timer
    ''' retries. mInicializando stays True for the whole attempt.
    ''' </summary>
    Private Sub ConectarSocket()
        If mDetenida Then
            Return
        End If

        If mCerrando Then
            Return
        End If
        Try
            mInicializando = True
            mConectado = False
            ' The socket being replaced is closed, so its connection and pending receive end.
            If Not IsNothing(sctCliente) Then
                sctCliente.Close()
            End If
            sctCliente = Nothing
            Dim HostIP() As IPAddress
            ' If both DNS lookups fail, ResolverIPHost throws, the Catch takes it, and Finally
            ' reports the link closed.
            HostIP = CType(ResolverIPHost(Trim(mHostRemoto)), IPAddress())
            If IsNothing(HostIP) Then
                Exit Try
            End If
            For Each ip As IPAddress In HostIP
                If ConectarIPAddress(ip) Then
                    mConectado = True
                    Exit For
                Else
                    Thread.Sleep(10)
                    ' Exit Sub inside Try still runs Finally, so mInicializando is reset and the
                    ' state is raised.
                    If mDetenida Then
                        Exit Sub
                    End If
                    If mCerrando Then
                        Exit Sub
                    End If
                End If
            Next
        Catch ex As Exception
        Finally
            If mConectado Then
                sMensaje = ""
                mInicLeerDatos = True
                RaiseEvent EstadoConexion("Conexión Establecida")
                Thread.Sleep(10)
            Else
                RaiseEvent EstadoConexion("Conexión Cerrada")
            End If
            mInicializando = False
        End Try
    End Sub

    ''' <summary>
    ''' A literal IP address is parsed first. Otherwise Dns.GetHostEntry is tried, then Dns.Resolve,
    ''' which throws if it also fails.
    ''' </summary>
    Private Function ResolverIPHost(ByVal HostIp As String) As Array

        Dim ipep As IPAddress
        Dim sipep() As IPAddress = Nothing
        Dim myIPHE As IPHostEntry = Nothing
        Dim resultIP As Array = Nothing

        Try
            ipep = IPAddress.Parse(HostIp)
            ' Bound 1 gives two slots and the second stays Nothing. If the first address fails,
            ' the loop passes Nothing, and ConectarIPAddress returns False when building the
            ' endpoint throws.
            sipep = New IPAddress(1) {}
            sipep(0) = ipep
            resultIP = sipep
            Return resultIP
        Catch ex As Exception
        End Try
        Try
            myIPHE = Dns.GetHostEntry(Trim(HostIp))
        Catch ex As Exception
        End Try
        If IsNothing(myIPHE) Then
            Try
                myIPHE = Dns.Resolve(HostIp)
            Catch ex As Exception
                Throw New Exception("No se pudo resolver Direccion IP o Nombre del Host")
            End Try
        End If
        If Not IsNothing(myIPHE) Then
            resultIP = myIPHE.AddressList()
        End If
        Return resultIP
    End Function

    ''' <summary>
    ''' A blocking connect. sctCliente is replaced only when the connect succeeds, and any exception
    ''' returns False.
    ''' </summary>
    Private Function ConectarIPAddress(ByVal IPad As IPAddress) As Boolean
        ConectarIPAddress = False
        Try
            Dim EndPoint As New IPEndPoint(IPad, mPortRemoto)
            Dim sct As New Socket(EndPoint.AddressFamily, SocketType.Stream, ProtocolType.Tcp)
            sct.Connect(EndPoint)
            If sct.Connected Then
                sctCliente = sct
                ConectarIPAddress = True
            End If
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Starts one async receive. Without a State it binds a new one to the current sctCliente, and
    ''' LeerDatos passes the same State back to keep reading that socket. Any failure, for example
    ''' after the socket was closed and set to Nothing, closes the link.
    ''' </summary>
    Private Sub EsperarDatos(Optional ByVal State As StateObject = Nothing)
        Try
            If IsNothing(State) Then
                State = New StateObject
                State.workSocket = sctCliente
            End If
            SyncLock sctCliente
                sctCliente.BeginReceive(State.buffer, 0, State.BufferSize, SocketFlags.None, AddressOf LeerDatos, State)
            End SyncLock
        Catch ex As Exception
            CerrarConexion()
        End Try
    End Sub

    Private sMensaje As String

    ''' <summary>
    ''' A socket callback. A read of zero bytes means the remote side closed the link.
    ''' </summary>
    Private Sub LeerDatos(ByVal ar As IAsyncResult)
        Dim bytesRead As Int32
        If mCerrando Then
            Return
        End If
        Try
            Dim State As StateObject = CType(ar.AsyncState, StateObject)
            Dim workSocket As Socket = State.workSocket
            ' The reader of a socket that a reconnect closed and replaced ends here, and leaves
            ' the new link alone.
            If workSocket IsNot sctCliente Then
                Return
            End If
            SyncLock workSocket
                bytesRead = workSocket.EndReceive(ar)
            End SyncLock
            If bytesRead > 0 Then
                ' ASCII decoding turns any byte above 127 into '?'. The text is added to what
                ' is left of a frame that an earlier receive began.
                sMensaje &= System.Text.Encoding.ASCII.GetString(State.buffer, 0, bytesRead)
                ProcesoMensaje(sMensaje)
                EsperarDatos(State)
            Else
                CerrarConexion()
            End If
        Catch ex As Exception
            ' Once stopped, a read error does not start a close and reconnect.
            If Not mDetenida Then
                CerrarConexion()
            End If
            sMensaje = ""
        End Try
    End Sub

    Private bRespuestaEcho As Boolean
    Private dTiempoEcho As Date

    ''' <summary>
    ''' Takes the whole accumulated text. A "_CN_" anywhere marks the echo answered, and the text up
    ''' to it is dropped, as is any text before the first STX. Each frame start refreshes
    ''' dTiempoEcho, which postpones the next echo.
    ''' </summary>
    Private Sub ProcesoMensaje(ByVal Mensaje As String)
        Try
            Dim ID As Integer = InStr(1, Mensaje, "_CN_", vbTextCompare)
            If ID > 0 Then
                Mensaje = Mid(Mensaje, ID + 4)
                bRespuestaEcho = True
            End If
            Dim TamLong As Integer
            Dim PIni As Integer

            PIni = Mensaje.IndexOf(ChrW(2))
            ' With no STX left, nothing is carried over to the next receive.
            sMensaje = ""
            Do While PIni >= 0
                dTiempoEcho = Date.Now
                Mensaje = Mensaje.Substring(PIni + 1)
                ' Frame layout is STX, a 4-digit length, then the payload. For example, STX
                ' "0005HELLO" raises "HELLO". Each whole frame is raised in turn; a frame whose
                ' payload has not all arrived stays in sMensaje for the next receive.
                sMensaje = ChrW(2) & Mensaje
                ' sMensaje already holds the STX remainder. If fewer than four length characters
                ' have arrived, Substring throws, the Catch ignores it, and the partial frame is
                ' kept.
                TamLong = Fto.CTInt(Mensaje.Substring(0, 4))
                ' For example, a length of 5 needs at least 9 characters after STX.
                If Mensaje.Length < TamLong + 4 Then
                    Exit Do
                End If
                sMensaje = ""
                Dim MensajeActual As String = Mensaje.Substring(4, TamLong)
                RaiseEvent NuevoMensaje(MensajeActual)
                Mensaje = Mensaje.Substring(TamLong + 4)
                PIni = Mensaje.IndexOf(ChrW(2))
            Loop
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Frames the text and sends it with a blocking Send. It returns False when disconnected, for
    ''' blank text, or when Send throws. ASCII makes one byte per character, so the length field
    ''' matches the bytes sent. For example, "HELLO" goes out as STX "0005HELLO".
    ''' </summary>
    Public Function EnviarMensaje(Mensaje As String) As Boolean
        EnviarMensaje = False
        If mConectado = False Then
            Return EnviarMensaje
        End If
        If Mensaje.Trim() = "" Then
            Exit Function
        End If
        Try
            ' Any partly received inbound frame held in sMensaje is dropped here.
            sMensaje = ""
            Mensaje = ChrW(2) & Format(Len(Mensaje), "0000") & Mensaje
            Dim data() As Byte = System.Text.Encoding.ASCII.GetBytes(Mensaje)
            sctCliente.Send(data, SocketFlags.None)
            EnviarMensaje = True
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Completes an async send whose state object is the socket, and ignores any error.
    ''' </summary>
    Private Sub ProcesoEnvio(ByVal ar As IAsyncResult)
        Try
            '//Obtiene el objecto
            Dim sctEnv As Socket = CType(ar.AsyncState, Socket)
            '//Pone fin a la operacion asincrona
            sctEnv.EndSend(ar)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Stops and detaches both timers and sets mDetenida, so later CerrarConexion calls skip the
    ''' restart. It does not close the socket.
    ''' </summary>
    Public Sub Liberar()
        Try
            mDetenida = True
            If Not IsNothing(tmrConexion) Then
                tmrConexion.Stop()
                RemoveHandler tmrConexion.Elapsed, AddressOf TimerConexion
            End If
            tmrConexion = Nothing
            If Not IsNothing(tmrECHO) Then
                tmrECHO.Stop()
                RemoveHandler tmrECHO.Elapsed, AddressOf TimerECHO
            End If
            tmrECHO = Nothing
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Forwards to objLibBase. Any failure is ignored, including when no base object was set.
    ''' </summary>
    Private Sub NotificarLog(Proceso As String)
        Try
            objLibBase.NotificarLog(Proceso)
        Catch ex As Exception
        End Try
    End Sub
End Class
