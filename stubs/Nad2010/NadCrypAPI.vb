' Replacement of the maker's framework (Nad2010CrypAPI.NadCrypAPI): symmetric encryption keyed by a
' text key. AES with the SHA-256 of the key and a random IV; the result is Base64, so it survives
' the ASCII wire.
Namespace Nad2010CrypAPI
    Public Class NadCrypAPI
        Private Function CrearAes(ByVal Clave As String) As Aes
            Dim oAes As Aes = Aes.Create()
            Using oSha As SHA256 = SHA256.Create()
                oAes.Key = oSha.ComputeHash(Encoding.UTF8.GetBytes(If(Clave, "")))
            End Using
            Return oAes
        End Function

        ''' <summary>Base64 of IV + cipher text; "" for "".</summary>
        Public Function EncryptData(ByVal Texto As String, ByVal Clave As String) As String
            If String.IsNullOrEmpty(Texto) Then Return ""
            Using oAes As Aes = CrearAes(Clave)
                oAes.GenerateIV()
                Dim aTexto() As Byte = Encoding.UTF8.GetBytes(Texto)
                Dim aCifra() As Byte = oAes.CreateEncryptor().TransformFinalBlock(aTexto, 0, aTexto.Length)
                Dim aSalida(oAes.IV.Length + aCifra.Length - 1) As Byte
                oAes.IV.CopyTo(aSalida, 0)
                aCifra.CopyTo(aSalida, oAes.IV.Length)
                Return Convert.ToBase64String(aSalida)
            End Using
        End Function

        ''' <summary>The plain text; "" for "" and for anything that does not decrypt with this key.</summary>
        Public Function DecryptData(ByVal Texto As String, ByVal Clave As String) As String
            Try
                Dim aEntrada() As Byte = Convert.FromBase64String(Texto)
                If aEntrada.Length < 32 OrElse aEntrada.Length Mod 16 <> 0 Then Return ""
                Using oAes As Aes = CrearAes(Clave)
                    Dim aIV(15) As Byte
                    Array.Copy(aEntrada, aIV, 16)
                    oAes.IV = aIV
                    Dim aTexto() As Byte = oAes.CreateDecryptor().TransformFinalBlock(aEntrada, 16, aEntrada.Length - 16)
                    Return New UTF8Encoding(False, True).GetString(aTexto)
                End Using
            Catch ex As Exception
                Return ""
            End Try
        End Function
    End Class
End Namespace
