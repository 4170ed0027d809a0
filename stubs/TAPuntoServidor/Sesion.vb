' Stand-in for the points server (not the real one): session start. The request, decrypted with the
' client key, is version (10) + Empresa (6) + Deposito (6) + yyyyMMdd + HH:mm:ss + "00" + ClaveID (6).
' The reply is Empresa + Deposito + "1" + session key (32) + key block, encrypted with the client key.
Public Class Sesion
    Private ReadOnly sClaveCliente As String
    Private ReadOnly oCryp As New NadCrypAPI

    Public Sub New(ByVal ClaveCliente As String)
        sClaveCliente = ClaveCliente
    End Sub

    ''' <summary>
    ''' The encrypted reply, and a new session key for this link in ClaveSesion; "" for a request it
    ''' cannot read.
    ''' </summary>
    Public Function Responder(ByVal sCifra As String, ByRef ClaveSesion As String) As String
        Dim sTexto As String = oCryp.DecryptData(sCifra, sClaveCliente)
        If sTexto.Length < 46 Then Return ""
        sTexto = sTexto.Substring(10)
        Dim sClaveId As String = sTexto.Substring(30, 6)
        If Not sClaveId.All(AddressOf Char.IsDigit) Then Return ""
        ' Link mode gets only the code. A client with no key gets key 1 and "01" (ask again); any
        ' other gets key 2, the last one, with "00".
        Dim sBloque As String
        If sClaveId = "999999" Then
            sBloque = "00"
        ElseIf CInt(sClaveId) = 0 Then
            sBloque = "01" & "000001" & Clave(1)
        Else
            sBloque = "00" & "000002" & Clave(2)
        End If
        ClaveSesion = ClaveAzar()
        Return oCryp.EncryptData(sTexto.Substring(0, 12) & "1" & ClaveSesion & sBloque, sClaveCliente)
    End Function

    ''' <summary>Key nId, derived from the client key so that a restart gives the same one.</summary>
    Private Function Clave(ByVal nId As Integer) As String
        Using oSha As SHA256 = SHA256.Create()
            Dim aHash() As Byte = oSha.ComputeHash(Encoding.UTF8.GetBytes(sClaveCliente & "|" & nId))
            Return BitConverter.ToString(aHash).Replace("-", "").Substring(0, 32)
        End Using
    End Function

    ''' <summary>32 random letters and digits.</summary>
    Private Function ClaveAzar() As String
        Const LETRAS As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789"
        Dim aAzar(31) As Byte
        Using oRng As RandomNumberGenerator = RandomNumberGenerator.Create()
            oRng.GetBytes(aAzar)
        End Using
        Dim sClave As New StringBuilder
        For Each b As Byte In aAzar
            sClave.Append(LETRAS(b Mod LETRAS.Length))
        Next
        Return sClave.ToString
    End Function
End Class
