Friend Module modDato
    Friend Function Consultar(ByVal Dato As NadAccesoDato, ByVal Sql As String, ByVal ParamArray Valores() As Object) As DataTable
        Dim dt As New DataTable
        Dato.Llenar(dt, Sql, Valores)
        Return dt
    End Function

    Friend Function ArmarConsulta(ByVal Sql As String, ByVal Filtro As String, ByVal Orden As String, Optional ByVal OrdenDefecto As String = "") As String
        If Filtro <> "" Then Sql &= " WHERE " & Filtro
        If Orden = "" Then Orden = OrdenDefecto
        If Orden <> "" Then Sql &= " ORDER BY " & Orden
        Return Sql
    End Function

    ''' <summary>
    ''' Inserts the row's non-null values of the columns Tabla has, so unset columns take their
    ''' defaults. With ColumnaId, that column is left to the database and the new id is read
    ''' back into the row: call it inside a transaction then.
    ''' </summary>
    Friend Sub InsertarFila(ByVal Dato As NadAccesoDato, ByVal Tabla As String, ByVal Fila As DataRow, Optional ByVal ColumnaId As String = "")
        Dim dtTabla As DataTable = Consultar(Dato, "SELECT * FROM " & Tabla & " WHERE 1 = 0")
        Dim aCampos As New List(Of String)
        Dim aParam As New List(Of String)
        Dim aValores As New List(Of Object)
        For Each dc As DataColumn In Fila.Table.Columns
            If dc.ColumnName <> ColumnaId AndAlso dtTabla.Columns.Contains(dc.ColumnName) AndAlso Not Fila.IsNull(dc) Then
                aParam.Add("@p" & aCampos.Count)
                aCampos.Add(dc.ColumnName)
                aValores.Add(Fila.Item(dc))
            End If
        Next
        Dato.Ejecutar("INSERT INTO " & Tabla & " (" & String.Join(", ", aCampos) & ") VALUES (" & String.Join(", ", aParam) & ")", aValores.ToArray())
        If ColumnaId <> "" Then Fila.Item(ColumnaId) = Dato.UltimoId()
    End Sub

    ''' <summary>Runs Accion in a transaction of its own when EnTransaccion is True.</summary>
    Friend Sub Transaccion(ByVal Dato As NadAccesoDato, ByVal EnTransaccion As Boolean, ByVal Accion As Action)
        If Not EnTransaccion Then
            Accion()
            Return
        End If
        Dato.IniciarTransaccion()
        Try
            Accion()
            Dato.ConfirmarTransaccion()
        Catch
            Dato.CancelarTransaccion()
            Throw
        End Try
    End Sub

    Friend Function ValorEntero(ByVal dt As DataTable) As Integer
        If dt.Rows.Count = 0 OrElse IsDBNull(dt.Rows(0).Item(0)) Then Return 0
        Return CInt(dt.Rows(0).Item(0))
    End Function
End Module
