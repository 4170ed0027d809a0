<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A point-of-sale as the program joins the library: a fresh database from the schema file and the
''' example's rows, the points-server stand-in on a free 127.0.0.1 port, TAPLibBase linked to it and
''' TAPLibPunto on top.
''' </summary>
Public Class Entorno
    Implements IDisposable
    Public Const NRO_TARJETA As String = "6010123456789012"
    Public ReadOnly Base As TAPLibBase
    Public ReadOnly Punto As TAPLibPunto
    Private ReadOnly sDir As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' Each environment gets its own database file in the temp folder, named by a new GUID, so no
    ''' two tests share rows; Dispose deletes it at the end.
    ''' </summary>
    Private ReadOnly sArchivo As String = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString("N") & ".db")
    Private ReadOnly nPuerto As Integer
    Private oServidor As Process

    Public Sub New(Optional ByVal ComProcesa As Integer = 0)
        ' Binding to port 0 lets the system pick a free loopback port. The listener is stopped at
        ' once so the server process can bind that number, which stays in nPuerto so every restart
        ' reuses the same address.
        Dim oLibre As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        oLibre.Start()
        nPuerto = CType(oLibre.LocalEndpoint, Net.IPEndPoint).Port
        oLibre.Stop()
        ' The server has to be listening before Conectar below, or neither the link nor the
        ' session start would succeed.
        IniciarServidor()
        Base = New TAPLibBase("Data Source=" & sArchivo)
        ' The schema and the example rows run as one batch on the empty file, before any of the
        ' properties below are set.
        Base.NadDato.Ejecutar(File.ReadAllText(Path.Combine(sDir, "TAPuntoMCliente.sql")) & File.ReadAllText(Path.Combine(sDir, "ejemplo.sql")))
        Base.Empresa = "1"
        Base.Deposito = "1"
        Base.Caja = "1"
        Base.ParDiaCierre = 7
        Base.PassBD = "prueba"
        Base.Imprime = True
        Base.TipoImpDestino = 2
        ' A test passes ComProcesa 2 to start in link mode, where EsperarSesion waits only for the
        ' connection.
        Base.ComProcesa = ComProcesa
        Base.Conectar("127.0.0.1", nPuerto)
        Punto = New TAPLibPunto(Base)
        ' Every test starts with the link up and, outside link mode, the session keys stored.
        EsperarSesion()
    End Sub

    Public Sub IniciarServidor()
        Dim oInicio As New ProcessStartInfo("mono", """" & Path.Combine(sDir, "TAPuntoServidor.exe") & """ " & nPuerto & " ""<CLIENT_SESSION_KEY>""")
        oInicio.UseShellExecute = False
        oInicio.RedirectStandardOutput = True
        oServidor = Process.Start(oInicio)
        ' ReadLine blocks until the server writes its first line, which is taken as the sign that
        ' it is ready to accept the client.
        oServidor.StandardOutput.ReadLine()
    End Sub

    ''' <summary>Stops the stand-in and waits until the client has seen the link drop.</summary>
    Public Sub DetenerServidor()
        ' WaitForExit lets the process end before a restart can bind the same port again.
        oServidor.Kill()
        oServidor.WaitForExit()
        Esperar(Function() Not Base.NadTCPCliente.Conectado)
    End Sub

    ''' <summary>Stops (or lets go on) the stand-in's process without closing the link.</summary>
    Public Sub PausarServidor(ByVal Pausa As Boolean)
        ' SIGSTOP freezes the process while its socket stays open, so requests get no reply
        ' instead of a closed link; SIGCONT resumes it. It relies on a Unix kill command.
        Process.Start("kill", If(Pausa, "-STOP ", "-CONT ") & oServidor.Id).WaitForExit()
    End Sub

    ''' <summary>Waits for the link and, outside link mode, for the keys of the session.</summary>
    Public Sub EsperarSesion()
        ' In Sesion, a client with no key gets key 1 with "01" and asks again, and only then gets
        ' key 2, so ClaveID = 2 marks a finished key exchange.
        Esperar(Function() Base.NadTCPCliente.Conectado AndAlso (Base.ComProcesa = 2 OrElse Base.TAPTClienteClave.ClaveID = 2))
    End Sub

    Public Shared Sub Esperar(ByVal Condicion As Func(Of Boolean))
        ' Polls every 50 ms and returns after 15 seconds whether or not the condition holds, so
        ' callers assert the outcome themselves.
        Dim dLimite As Date = Date.Now.AddSeconds(15)
        While Not Condicion() AndAlso Date.Now < dLimite
            Threading.Thread.Sleep(50)
        End While
    End Sub

    Public Function Mensaje(ByVal Operacion As String, Optional ByVal Monto As Decimal = 0) As DataRow
        Dim drMen As DataRow = New cTAPISOTXTNad().CrearEstructura()
        drMen("Empresa") = "1"
        drMen("Deposito") = "1"
        drMen("Caja") = "1"
        drMen("IDConcentrador") = If(Operacion = "T", 0, 1)
        drMen("IdTarjeta") = 1
        drMen("Tarjeta") = "Tarjeta Puntos"
        drMen("NroTarjeta") = NRO_TARJETA
        drMen("Operacion") = Operacion
        drMen("Modo") = "L"
        drMen("Monto") = Monto
        ' IdSolicitud comes from the clock at second resolution, so two messages built in the same
        ' second share it.
        drMen("IdSolicitud") = Format(Date.Now, "MMddHHmmss")
        drMen("Hora") = Format(Date.Now, "HH:mm:ss")
        Return drMen
    End Function

    ''' <summary>ProcesarTarjeta and, when approved, ConfirmarTarjeta with the next local document.</summary>
    Public Function Vender(ByVal Operacion As String, ByVal Monto As Decimal, Optional ByVal NroDocOriginal As String = "") As DataRow
        Dim drMen As DataRow = Mensaje(Operacion, Monto)
        drMen("NroDocOriginal") = NroDocOriginal
        If Punto.ProcesarTarjeta(drMen) Then
            Dim nDocumento As Integer
            ' The local counter for company 1, depot 1 gives the document number that
            ' ConfirmarTarjeta needs; a rejected request leaves drMen without one.
            Punto.ActualizarNroDocLocal("1", "1", nDocumento)
            drMen("NroDocumento") = nDocumento.ToString
            Punto.ConfirmarTarjeta(drMen)
        End If
        Return drMen
    End Function

    Public Function Consulta(ByVal Sql As String, ByVal ParamArray Valores() As Object) As DataTable
        Return Base.NadDato.Consultar(Sql, Valores)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The client is released and disconnected before the server is killed, and the database
        ' file goes last.
        Base.NadTCPCliente.Liberar()
        Base.NadTCPCliente.CerrarConexion()
        If Not oServidor.HasExited Then oServidor.Kill()
        File.Delete(sArchivo)
    End Sub
End Class
