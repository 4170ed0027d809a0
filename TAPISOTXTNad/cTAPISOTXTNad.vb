''' <summary>
''' The message row that client and server exchange, and its one text form: Name=Value pairs joined
''' by "&amp;", each value escaped as a URI data string and written in the invariant culture.
''' </summary>
Public Class cTAPISOTXTNad
    ''' <summary>
    ''' Each row pairs a field name with its .NET type. The row order sets the column order of
    ''' CrearEstructura's table, and with it the order of the pairs RegistroToTXT writes. Both sides
    ''' must list the same names, because TXTToRegistro rejects any name it does not find among the
    ''' columns.
    ''' </summary>
    Private Shared ReadOnly aCampos(,) As Object = {
        {"AcredEmp", GetType(Decimal)}, {"Aprobado", GetType(Boolean)}, {"Autorizacion", GetType(String)},
        {"CI", GetType(String)}, {"Caja", GetType(String)}, {"CodComercio", GetType(String)},
        {"CodProceso", GetType(String)}, {"CodRespuesta", GetType(String)}, {"Cuotas", GetType(Integer)},
        {"Deposito", GetType(String)}, {"Empresa", GetType(String)}, {"Estado", GetType(String)},
        {"Fecha", GetType(Date)}, {"FechaCierre", GetType(Date)}, {"Hora", GetType(String)},
        {"IDConcentrador", GetType(Integer)}, {"IDTarjetaPlan", GetType(Integer)}, {"IdProceso", GetType(String)},
        {"IdSolicitud", GetType(String)}, {"IdTarjeta", GetType(Short)}, {"IdTarjetaOFF", GetType(Integer)},
        {"IdTerminal", GetType(String)}, {"InfAdicionalC59", GetType(String)}, {"Lote", GetType(Integer)},
        {"ModRegTerminal", GetType(Integer)}, {"Modo", GetType(String)}, {"ModoLectura", GetType(String)},
        {"Moneda", GetType(Short)}, {"Monto", GetType(Decimal)}, {"MontoAcred", GetType(Decimal)},
        {"NroDocOriginal", GetType(String)}, {"NroDocumento", GetType(String)}, {"NroTarjeta", GetType(String)},
        {"Operacion", GetType(String)}, {"Plan", GetType(Integer)}, {"Procesada", GetType(Boolean)},
        {"Puntos", GetType(Integer)}, {"RRN", GetType(String)}, {"Respuesta", GetType(String)},
        {"TAPunto", GetType(String)}, {"Tarjeta", GetType(String)}, {"TextoAdicional", GetType(String)},
        {"Ticket", GetType(Integer)}, {"TipoPlan", GetType(Integer)}, {"TipoTerminal", GetType(Integer)},
        {"Titular", GetType(String)}, {"TrackI", GetType(String)}, {"TrackII", GetType(String)},
        {"Transaccion", GetType(Integer)}, {"UsuCI", GetType(String)}, {"Vencimiento", GetType(String)}}

    ''' <summary>A new row: numbers 0, texts "", flags False, Fecha now; only FechaCierre is DBNull.</summary>
    Public Function CrearEstructura() As DataRow
        ' Each call builds a new table, so every row it returns has a table of its own, with
        ' columns in aCampos order.
        Dim dt As New DataTable("Mensaje")
        For i As Integer = 0 To aCampos.GetUpperBound(0)
            Dim dc As DataColumn = dt.Columns.Add(aCampos(i, 0), aCampos(i, 1))
            ' With no default set, FechaCierre starts as DBNull. RegistroToTXT writes it as an
            ' empty value, and TXTToRegistro turns that empty value back into DBNull.
            If dc.ColumnName = "FechaCierre" Then Continue For
            If dc.DataType Is GetType(String) Then
                dc.DefaultValue = ""
            ElseIf dc.DataType Is GetType(Boolean) Then
                dc.DefaultValue = False
            ElseIf dc.DataType Is GetType(Date) Then
                ' Date.Now is read once, while the column is built, and NewRow follows right
                ' after, so Fecha holds the moment the row was created.
                dc.DefaultValue = Date.Now
            Else
                ' DefaultValue must match the column's type, so the zero is converted to it: 0D
                ' for Decimal, a Short 0 for Short, an Integer 0 for Integer.
                dc.DefaultValue = Convert.ChangeType(0, dc.DataType)
            End If
        Next
        Dim dr As DataRow = dt.NewRow
        ' The row is added to its table, so the caller can reach the columns through drMen.Table.
        dt.Rows.Add(dr)
        Return dr
    End Function

    Public Function RegistroToTXT(ByVal drMen As DataRow) As String
        Dim sTxt As New Text.StringBuilder
        For Each dc As DataColumn In drMen.Table.Columns
            Dim sValor As String = ""
            If Not drMen.IsNull(dc) Then
                If dc.DataType Is GetType(Date) Then
                    ' Dates are written down to the second, dropping fractions, in the same
                    ' pattern that TXTToRegistro parses with ParseExact.
                    sValor = CDate(drMen(dc)).ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture)
                Else
                    ' The invariant culture keeps "." as the decimal point: Monto 12.5 becomes
                    ' "12.5". Booleans become "True" or "False".
                    sValor = Convert.ToString(drMen(dc), CultureInfo.InvariantCulture)
                End If
            End If
            If sTxt.Length > 0 Then sTxt.Append("&")
            ' Escaping turns "&" and "=" inside a value into %26 and %3D, so "A&B" becomes
            ' "A%26B". Splitting on "&" and on the first "=" then stays unambiguous. Names are
            ' written unescaped, since they come from aCampos.
            sTxt.Append(dc.ColumnName).Append("=").Append(Uri.EscapeDataString(sValor))
        Next
        Return sTxt.ToString
    End Function

    ''' <summary>
    ''' Fills drMen from the text form and returns True; False for text it cannot read ("" included):
    ''' a pair without "=", an unknown field or a value of the wrong kind.
    ''' </summary>
    Public Function TXTToRegistro(ByVal Texto As String, ByRef drMen As DataRow) As Boolean
        If String.IsNullOrEmpty(Texto) Then Return False
        Try
            For Each sPar As String In Texto.Split("&"c)
                Dim nPos As Integer = sPar.IndexOf("="c)
                ' nPos -1 (no "=") and nPos 0 (empty name) both fail. A trailing "&" leaves an
                ' empty piece that also fails. On an early False, fields set earlier stay changed
                ' in drMen, and a name that repeats keeps its last value.
                If nPos < 1 OrElse Not drMen.Table.Columns.Contains(sPar.Substring(0, nPos)) Then Return False
                Dim dc As DataColumn = drMen.Table.Columns(sPar.Substring(0, nPos))
                Dim sValor As String = Uri.UnescapeDataString(sPar.Substring(nPos + 1))
                ' Text fields take the value as it comes, so they never become DBNull.
                If dc.DataType Is GetType(String) Then
                    drMen(dc) = sValor
                ElseIf sValor = "" Then
                    drMen(dc) = DBNull.Value
                ElseIf dc.DataType Is GetType(Date) Then
                    drMen(dc) = Date.ParseExact(sValor, "yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture)
                Else
                    ' "12.5" becomes Decimal 12.5, and "True" or "False" becomes a Boolean. Text
                    ' that does not parse, or a number too large for its type (Cuotas beyond
                    ' Integer), throws into the Catch.
                    drMen(dc) = Convert.ChangeType(sValor, dc.DataType, CultureInfo.InvariantCulture)
                End If
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
