''' <summary>
''' The client's store of the keys for database fields that the server hands out at session start,
''' kept in the table ClienteClave. ClaveID and ClaveK are the newest key's id and key.
''' </summary>
Public Class cTClienteClave
    Private NadDato As NadAccesoDato
    Private sMSError As String = ""

    Public Sub New(ByVal Dato As NadAccesoDato)
        NadDato = Dato
    End Sub

    Public ReadOnly Property MSError() As String
        Get
            Return sMSError
        End Get
    End Property

    Private Function UltimaClave() As DataTable
        Return NadDato.Consultar("SELECT CliClaveId, CliClave FROM ClienteClave ORDER BY CliClaveId DESC LIMIT 1")
    End Function

    ''' <summary>0 when no key is stored.</summary>
    Public ReadOnly Property ClaveID() As Integer
        Get
            Dim dt As DataTable = UltimaClave()
            If dt.Rows.Count = 0 Then Return 0
            Return CInt(dt.Rows(0).Item("CliClaveId"))
        End Get
    End Property

    ''' <summary>"" when no key is stored.</summary>
    Public ReadOnly Property ClaveK() As String
        Get
            Dim dt As DataTable = UltimaClave()
            If dt.Rows.Count = 0 Then Return ""
            Return CStr(dt.Rows(0).Item("CliClave"))
        End Get
    End Property

    ''' <summary>The key stored under IdClave, "" when there is none.</summary>
    Public Function ConsClave(ByVal IdClave As Integer) As String
        Dim dt As DataTable = NadDato.Consultar("SELECT CliClave FROM ClienteClave WHERE CliClaveId = @p0", IdClave)
        If dt.Rows.Count = 0 Then Return ""
        Return CStr(dt.Rows(0).Item("CliClave"))
    End Function

    ''' <summary>
    ''' Stores the key of a block: response code (2), key id (6 digits), key (the rest). False, with
    ''' MSError set, when the block is bad.
    ''' </summary>
    Public Function GrabarClave(ByVal Bloque As String) As Boolean
        sMSError = ""
        Try
            Dim sId As String = Mid(Bloque, 3, 6)
            Dim sClave As String = Mid(Bloque, 9)
            If sId.Length <> 6 OrElse Not IsNumeric(sId) OrElse CInt(sId) <= 0 OrElse sClave.Trim = "" Then
                sMSError = "ERROR en Bloque de Clave Recibido"
                Return False
            End If
            NadDato.Ejecutar("INSERT OR REPLACE INTO ClienteClave (CliClaveId, CliClave) VALUES (@p0, @p1)", CInt(sId), sClave)
            Return True
        Catch ex As Exception
            sMSError = "ERROR al Grabar Clave - " & ex.Message
            Return False
        End Try
    End Function
End Class
