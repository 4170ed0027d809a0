' Stand-in for the points server (not the real one): listens on 127.0.0.1, one thread a connection.
' Start: mono TAPuntoServidor.exe <port> <client key>. Runs until stopped.
Public Module Programa
    Public Function Main(ByVal aArgs() As String) As Integer
        Dim nPuerto As Integer
        If aArgs.Length <> 2 OrElse Not Integer.TryParse(aArgs(0), nPuerto) OrElse nPuerto < 1 OrElse nPuerto > 65535 OrElse aArgs(1) = "" Then
            Console.Error.WriteLine("Uso: mono TAPuntoServidor.exe <puerto> <clave cliente>")
            Return 1
        End If
        Dim oReglas As New Reglas
        Dim oSesion As New Sesion(aArgs(1))
        Dim oEscucha As New TcpListener(IPAddress.Loopback, nPuerto)
        oEscucha.Start()
        Console.WriteLine("TAPuntoServidor escuchando en 127.0.0.1:" & nPuerto)
        Do
            Dim oConexion As New Conexion(oEscucha.AcceptSocket(), oSesion, oReglas)
            Dim oHilo As New Thread(AddressOf oConexion.Atender)
            oHilo.IsBackground = True
            oHilo.Start()
        Loop
    End Function
End Module

''' <summary>
''' One client link: reads frames (STX + 4-digit length + payload, ASCII; several in one receive or
''' one split across receives), answers each, and closes on anything it cannot read.
''' </summary>
Public Class Conexion
    Private Const INICIO As String = "_INICIOSESION_"
    Private ReadOnly oSocket As Socket
    Private ReadOnly oSesion As Sesion
    Private ReadOnly oReglas As Reglas
    Private ReadOnly oCryp As New NadCrypAPI
    Private ReadOnly oIso As New TAPISOTXTNad.cTAPISOTXTNad
    Private sClaveSesion As String = ""

    Public Sub New(ByVal Socket As Socket, ByVal Sesion As Sesion, ByVal Reglas As Reglas)
        oSocket = Socket
        oSesion = Sesion
        oReglas = Reglas
    End Sub

    Public Sub Atender()
        Dim aBuffer(8191) As Byte
        Dim sPendiente As String = ""
        Dim sCarga As String = ""
        Try
            Do
                Dim nLeidos As Integer = oSocket.Receive(aBuffer)
                If nLeidos <= 0 Then Exit Do
                sPendiente &= Encoding.ASCII.GetString(aBuffer, 0, nLeidos)
                While TomarTrama(sPendiente, sCarga)
                    Dim sRespuesta As String = Responder(sCarga)
                    If sRespuesta = "" Then Exit Try
                    Dim aDatos() As Byte = Encoding.ASCII.GetBytes(ChrW(2) & Format(sRespuesta.Length, "0000") & sRespuesta)
                    oSocket.Send(aDatos, SocketFlags.None)
                End While
            Loop
        Catch ex As Exception
        Finally
            oSocket.Close()
        End Try
    End Sub

    ''' <summary>Takes the first whole frame out of sPendiente; False while none is complete.</summary>
    Private Function TomarTrama(ByRef sPendiente As String, ByRef sCarga As String) As Boolean
        Do
            Dim nPos As Integer = sPendiente.IndexOf(ChrW(2))
            If nPos < 0 Then
                sPendiente = ""
                Return False
            End If
            sPendiente = sPendiente.Substring(nPos)
            If sPendiente.Length < 5 Then Return False
            Dim sLargo As String = sPendiente.Substring(1, 4)
            If Not sLargo.All(AddressOf Char.IsDigit) Then
                sPendiente = sPendiente.Substring(1)
                Continue Do
            End If
            Dim nLargo As Integer = CInt(sLargo)
            If sPendiente.Length < 5 + nLargo Then Return False
            sCarga = sPendiente.Substring(5, nLargo)
            sPendiente = sPendiente.Substring(5 + nLargo)
            Return True
        Loop
    End Function

    ''' <summary>The reply payload; "" closes the link (unreadable request).</summary>
    Private Function Responder(ByVal sCarga As String) As String
        If sCarga = "_CN_" Then Return "_CN_"
        If sCarga.StartsWith(INICIO) Then
            Dim sResto As String = sCarga.Substring(INICIO.Length)
            If sResto.Length <= 12 OrElse sResto.Substring(10, 2) <> "@P" Then Return ""
            Dim sCifra As String = oSesion.Responder(sResto.Substring(12), sClaveSesion)
            If sCifra = "" Then Return ""
            Return INICIO & sResto.Substring(0, 10) & "@P" & sCifra
        End If
        If sClaveSesion = "" OrElse sCarga.Length <= 12 OrElse sCarga.Substring(10, 2) <> "@T" Then Return ""
        ' The request carries the client's version (10 characters) before the row; the reply does not.
        Dim sTexto As String = oCryp.DecryptData(sCarga.Substring(12), sClaveSesion)
        If sTexto.Length <= 10 Then Return ""
        Dim drRespuesta As DataRow = oReglas.Responder(sTexto.Substring(10))
        If drRespuesta Is Nothing Then Return ""
        Return sCarga.Substring(0, 12) & oCryp.EncryptData(oIso.RegistroToTXT(drRespuesta), sClaveSesion)
    End Function
End Class
