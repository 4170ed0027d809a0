''' <summary>
''' What the point-of-sale program creates first: its settings, and the parts that TAPLibPunto,
''' TAPLibMensaje and TAPLibTcpCliente share (database, encryption, key store, link, messages).
''' </summary>
Public Class TAPLibBase
    Public Enum ModRegistro
        MRNo = 0
        MRAlta = 1
        MRModifica = 2
    End Enum

    Private Fto As New NadFormato
    Private dTranEmpCaja As New Dictionary(Of String, String)

    Public Property Empresa As String = ""
    Public Property Deposito As String = ""
    Public Property Caja As String = ""
    ' 2: link mode, the session asks for no keys.
    Public Property ComProcesa As Integer
    ' Days that a lot may stay open before new operations are refused.
    Public Property ParDiaCierre As Integer
    Public Property ApWEB As Boolean
    Public Property PassBD As String = ""
    Public Property Imprime As Boolean
    ' 1 printer, 2 TextoImpresion, 3 ListaImpresion.
    Public Property TipoImpDestino As Integer
    Public Property TipoImpresora As Integer
    Public Property ModImpresora As Integer
    Public Property NombreImpresora As String = ""
    Public Property PuertoSerial As Integer
    Public Property Copias As Integer = 1
    Public Property Comercio As String = ""
    Public Property DirTel As String = ""
    Public Property RUC As String = ""

    Public ReadOnly Property NadDato As NadAccesoDato
    Public ReadOnly Property NadCrypAPI As New NadCrypAPI
    Public ReadOnly Property TAPTClienteClave As cTClienteClave
    Public ReadOnly Property TAPTModuloClave As New cTModuloClave
    Public ReadOnly Property NadTCPCliente As New TAPLibTcpCliente
    Public ReadOnly Property NadMensaje As TAPLibMensaje

    Public Sub New(ByVal CadenaConexion As String)
        NadDato = New NadAccesoDato(CadenaConexion)
        TAPTClienteClave = New cTClienteClave(NadDato)
        NadTCPCliente.SetLibBase = Me
        ' Created before the link opens, so that it hears the first connect and starts the session.
        NadMensaje = New TAPLibMensaje(Me)
    End Sub

    ''' <summary>Opens the link to the points server; it reconnects on its own after a drop.</summary>
    Public Sub Conectar(ByVal Host As String, ByVal Puerto As Integer)
        NadTCPCliente.HostRemoto = Host
        NadTCPCliente.PortRemoto = Puerto
        NadTCPCliente.Conectar()
    End Sub

    ''' <summary>Always 10 characters: the server strips it from every request.</summary>
    Public Function VersionActual(ByVal Modulo As String) As String
        Return Fto.AjustoTexto(Modulo & GetType(TAPLibBase).Assembly.GetName.Version.ToString, NadFormato.TIPO_ALINTEXTO.eDerecha, 1, 10)
    End Function

    Public Sub NotificarLog(ByVal Proceso As String)
        Trace.WriteLine(Format(Date.Now, "yyyy-MM-dd HH:mm:ss") & " TAPUNTO " & Proceso)
    End Sub

    ''' <summary>One operation at a time per company and register: False, with a message, while one runs.</summary>
    Public Function InTranEmpCaja(ByVal Empresa As String, ByVal Caja As String, ByVal Proceso As String, ByRef Msg As String) As Boolean
        SyncLock dTranEmpCaja
            If dTranEmpCaja.ContainsKey(Empresa & "|" & Caja) Then
                Msg = "Caja " & Caja & " con Operacion en Proceso, Intente Nuevamente"
                Return False
            End If
            dTranEmpCaja.Add(Empresa & "|" & Caja, Proceso)
        End SyncLock
        Return True
    End Function

    Public Sub FinTranEmpCaja(ByVal Empresa As String, ByVal Caja As String)
        SyncLock dTranEmpCaja
            dTranEmpCaja.Remove(Empresa & "|" & Caja)
        End SyncLock
    End Sub

    Public Function EncCampoBD(ByVal Texto As String, ByVal Clave As String) As String
        Return NadCrypAPI.EncryptData(Texto, Clave)
    End Function

    ''' <summary>
    ''' Key id 0 is PassBD, any other a key stored by TAPTClienteClave. Never throws: "" when the text
    ''' does not decrypt.
    ''' </summary>
    Public Function DesEncCampoBD(ByVal Texto As String, ByVal IDClave As Integer) As String
        Try
            Return NadCrypAPI.DecryptData(Texto, If(IDClave = 0, PassBD, TAPTClienteClave.ConsClave(IDClave)))
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Function ExTablaCampo(ByVal Tabla As DataTable, ByVal Campo As String) As Boolean
        Return Tabla.Columns.Contains(Campo)
    End Function
End Class
