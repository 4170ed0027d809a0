Public Class cTModuloClave
    'Codigos del bloque de claves que envia el servidor al iniciar la sesion
    Public Structure CODIGO_RESPUESTA
        Private x As Object
        Const crAPROBADO As String = "00"
        Const crSIGMENSAJE As String = "01"
    End Structure

    Public CodRESPUESTA As CODIGO_RESPUESTA
End Class
