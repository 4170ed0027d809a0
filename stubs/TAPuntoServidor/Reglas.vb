' Stand-in for the points server (not the real one): its own small rules, all state in memory.
' Every reply starts from the request row, so it echoes what the client compares, and only the
' fields below are set.
Public Class Reglas
    Private Class Transaccion
        Public Id As Integer
        Public Terminal As String       ' Empresa|Caja|IdTerminal
        Public Operacion As String
        Public Monto As Decimal
        Public Confirmada As Boolean
        Public Lote As Integer          ' 0 while open
        Public FechaCierre As Date
    End Class

    Private ReadOnly oIso As New TAPISOTXTNad.cTAPISOTXTNad
    Private ReadOnly dSaldo As New Dictionary(Of String, Long)
    Private ReadOnly dTrans As New Dictionary(Of Integer, Transaccion)
    Private ReadOnly dLote As New Dictionary(Of String, Integer)
    ' Seeded from the clock in tenths of a second (wrapping every 6 years), so that ids do not repeat
    ' after a restart unless a run handed out more than ten a second.
    Private nUltimoId As Integer = CInt(Date.Now.Ticks \ 1000000 Mod 2000000000)
    Private nUltimoTicket As Integer = 0

    ''' <summary>The reply row; Nothing when the text is not a message row.</summary>
    Public Function Responder(ByVal sTexto As String) As DataRow
        Dim dr As DataRow = oIso.CrearEstructura()
        If Not oIso.TXTToRegistro(sTexto, dr) Then Return Nothing
        SyncLock Me
            Aplicar(dr)
        End SyncLock
        Return dr
    End Function

    Private Sub Aplicar(ByVal dr As DataRow)
        ' A register that sends no terminal or merchant code gets ones made from Empresa and Caja,
        ' so it keeps them, also across a restart.
        Dim sEmpresa As String = Trim(dr("Empresa")), sCaja As String = Trim(dr("Caja"))
        If Trim(dr("IdTerminal")) = "" Then dr("IdTerminal") = "T" & sEmpresa & "-" & sCaja
        If Trim(dr("CodComercio")) = "" OrElse Trim(dr("CodComercio")) = "0" Then dr("CodComercio") = "C" & sEmpresa
        Dim sTerminal As String = sEmpresa & "|" & sCaja & "|" & Trim(dr("IdTerminal"))
        Dim sTarjeta As String = Trim(dr("NroTarjeta"))
        ' An offline sale carries only the last four digits in NroTarjeta: its card is the one in TrackII.
        Dim sPista As String = Trim(dr("TrackII")).TrimStart(";"c).Split("="c)(0)
        If sPista <> "" AndAlso sPista.All(AddressOf Char.IsDigit) Then sTarjeta = sPista
        Dim sProceso As String = Trim(dr("CodProceso"))
        Dim nId As Integer = dr("Transaccion")
        Dim oTra As Transaccion = Nothing
        dTrans.TryGetValue(nId, oTra)

        dr("Lote") = 0
        dr("FechaCierre") = DBNull.Value
        Negar(dr, "12", "Operacion no Valida")
        Select Case UCase(Trim(dr("Operacion")))
            Case "A", "C", "D", "E", "F", "G"
                If sTarjeta = "" Then Negar(dr, "14", "Tarjeta no Valida") : Exit Select
                Dim sOp As String = UCase(Trim(dr("Operacion")))
                Dim nPuntos As Long = CLng(Fix(Math.Abs(CDec(dr("Monto")))))
                Dim nSaldo As Long = Saldo(sTarjeta)
                If sOp = "C" AndAlso nPuntos > nSaldo Then Negar(dr, "51", "Saldo Insuficiente") : Exit Select
                dSaldo(sTarjeta) = nSaldo + If(sOp = "A" OrElse sOp = "F" OrElse sOp = "G", nPuntos, -nPuntos)
                nId = Registrar(0, sTerminal, sOp, dr("Monto"), False).Id
                nUltimoTicket += 1
                dr("Transaccion") = nId
                dr("Ticket") = nUltimoTicket
                dr("Autorizacion") = Format(nId Mod 1000000, "000000")
                dr("Puntos") = nPuntos
                Aprobar(dr, "Aprobado")
            Case "V"
                If sTarjeta = "" Then Negar(dr, "14", "Tarjeta no Valida") : Exit Select
                dr("Puntos") = Saldo(sTarjeta)
                Aprobar(dr, "Saldo " & Saldo(sTarjeta) & " Puntos")
            Case "X"
                If nId <= 0 Then Exit Select
                If sProceso = "00" Then
                    If oTra Is Nothing Then Negar(dr, "25", "Transaccion Inexistente") : Exit Select
                    oTra.Confirmada = True
                    Aprobar(dr, "Transaccion Confirmada")
                ElseIf sProceso = "01" Then
                    ' Resent after a 98: a closed one is refused carrying its lot.
                    If oTra IsNot Nothing AndAlso oTra.Lote > 0 Then
                        Negar(dr, "94", "Transaccion ya Cerrada en Lote " & oTra.Lote)
                        dr("Lote") = oTra.Lote
                        dr("FechaCierre") = oTra.FechaCierre
                        Exit Select
                    End If
                    If oTra Is Nothing Then oTra = Registrar(nId, sTerminal, "", dr("Monto"), True)
                    oTra.Confirmada = True
                    Aprobar(dr, "Transaccion Confirmada")
                End If
            Case "B"
                ' Batch after a 95: record each one (01, the last 00).
                If nId <= 0 OrElse (sProceso <> "00" AndAlso sProceso <> "01") Then Exit Select
                If oTra Is Nothing Then oTra = Registrar(nId, sTerminal, "", dr("Monto"), True)
                oTra.Confirmada = True
                Aprobar(dr, "Transaccion Recibida")
            Case "T"
                If sProceso = "01" Then
                    Cerrar(dr, sTerminal)
                ElseIf sProceso = "00" Then
                    If Trim(dr("TextoAdicional")) = Totales(sTerminal) Then
                        Cerrar(dr, sTerminal)
                    ElseIf Abiertas(sTerminal).Count = 0 Then
                        Negar(dr, "95", "Enviar Batch de Transacciones")
                    Else
                        Negar(dr, "98", "Totales no Coinciden, Enviar Transacciones")
                    End If
                End If
            Case "U"
                Cerrar(dr, sTerminal)
            Case "L"
                Aprobar(dr, "Aprobado")
        End Select
    End Sub

    Private Function Saldo(ByVal sTarjeta As String) As Long
        Dim nSaldo As Long = 0
        dSaldo.TryGetValue(sTarjeta, nSaldo)
        Return nSaldo
    End Function

    ''' <summary>Records a transaction; nId 0 takes the next id.</summary>
    Private Function Registrar(ByVal nId As Integer, ByVal sTerminal As String, ByVal sOp As String, ByVal nMonto As Decimal, ByVal bConfirmada As Boolean) As Transaccion
        If nId = 0 Then
            nUltimoId += 1
            nId = nUltimoId
        End If
        Dim oTra As New Transaccion With {.Id = nId, .Terminal = sTerminal, .Operacion = sOp, .Monto = Math.Abs(nMonto), .Confirmada = bConfirmada}
        dTrans(nId) = oTra
        Return oTra
    End Function

    ''' <summary>The terminal's confirmed transactions not yet in a lot.</summary>
    Private Function Abiertas(ByVal sTerminal As String) As List(Of Transaccion)
        Return dTrans.Values.Where(Function(t) t.Terminal = sTerminal AndAlso t.Confirmada AndAlso t.Lote = 0).ToList
    End Function

    ''' <summary>
    ''' As the client's close sends them: for C, G and F a 4-digit count and a 12-digit amount in
    ''' cents; "" when all counts are 0.
    ''' </summary>
    Private Function Totales(ByVal sTerminal As String) As String
        Dim sTotales As String = "", nCuenta As Integer = 0
        For Each sOp As String In {"C", "G", "F"}
            Dim lTra As List(Of Transaccion) = Abiertas(sTerminal).Where(Function(t) t.Operacion = sOp).ToList
            Dim nMonto As Decimal = lTra.Sum(Function(t) t.Monto)
            nCuenta += lTra.Count
            sTotales &= Format(lTra.Count, "0000") & Format(nMonto * 100, "000000000000")
        Next
        Return If(nCuenta = 0, "", sTotales)
    End Function

    ''' <summary>Puts the terminal's open transactions into its next lot and approves the close.</summary>
    Private Sub Cerrar(ByVal dr As DataRow, ByVal sTerminal As String)
        Dim nLote As Integer = 0
        dLote.TryGetValue(sTerminal, nLote)
        nLote += 1
        dLote(sTerminal) = nLote
        Dim dFecha As Date = Date.Now
        dFecha = dFecha.AddTicks(-(dFecha.Ticks Mod TimeSpan.TicksPerSecond))
        For Each oTra As Transaccion In Abiertas(sTerminal)
            oTra.Lote = nLote
            oTra.FechaCierre = dFecha
        Next
        dr("Lote") = nLote
        dr("FechaCierre") = dFecha
        Aprobar(dr, "Cierre Aprobado, Lote " & nLote)
    End Sub

    Private Sub Aprobar(ByVal dr As DataRow, ByVal sTexto As String)
        dr("Aprobado") = True
        dr("CodRespuesta") = "00"
        dr("Respuesta") = sTexto
    End Sub

    Private Sub Negar(ByVal dr As DataRow, ByVal sCodigo As String, ByVal sTexto As String)
        dr("Aprobado") = False
        dr("CodRespuesta") = sCodigo
        dr("Respuesta") = sTexto
    End Sub
End Class
