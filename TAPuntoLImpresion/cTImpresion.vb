' Receipt (voucher) of a points transaction or a lot close, 40 columns.
' TipoImpDestino: 1 prints, 2 fills TextoImpresion, 3 fills ListaImprime.
' For destination 1 a file named by NombreImpresora stands in for the printer device:
' the ESC/POS bytes go to the serial port PuertoSerial when it is set (> 0), else that path is
' opened as a file and the bytes appended, as paper piles up in a printer.
Public Class cTImpresion
    ''' <summary>
    ''' Centro truncates to this width, Par aligns to it, and each separator line has this many
    ''' dashes.
    ''' </summary>
    Private Const ANCHO As Integer = 40

    Public Property TipoImpDestino As Integer
    Public Property TipoImpresora As Integer
    Public Property ModImpresora As Integer
    Public Property NombreImpresora As String = ""
    ' Serial port number, 0 = none: COMn on Windows, /dev/ttyS(n-1) elsewhere.
    Public Property PuertoSerial As Integer
    ''' <summary>
    ''' Values below 1 are printed as one copy.
    ''' </summary>
    Public Property Copias As Integer = 1
    Public Property Comercio As String = ""
    Public Property DirTel As String = ""
    Public Property RUC As String = ""
    Public Property Tarjeta As String = ""
    Public Property CodComercio As String = ""
    Public Property IDTerminal As String = ""
    Public Property Lote As Integer
    Public Property Fecha As Date
    Public Property Hora As String = ""
    Public Property Operacion As String = ""
    ' Object: a message row's FechaCierre may be DBNull.
    Public Property FechaCierre As Object
    ' Used from index 1; TotalCierre(i) holds the totals string of TarjetaCierre(i).
    Public Property TarjetaCierre As String()
    Public Property TotalCierre As String()
    Public Property Titular As String = ""
    Public Property NroTarjeta As String = ""
    Public Property CI As String = ""
    Public Property Vencimiento As String = ""
    Public Property Moneda As Short
    Public Property Monto As Decimal
    Public Property Ticket As Integer
    Public Property Autorizacion As String = ""
    Public Property Cuotas As Integer
    Public Property Plan As Integer
    Public Property TipoPlan As Integer
    Public Property Modo As String = ""
    Public Property Puntos As Integer
    Public Property NroFactura As String = ""
    Public Property PlanVenta As String = ""
    Public Property TextoAdicional As String = ""
    Public Property NroDocumento As String = ""
    Public Property ModoLecturaTexto As String = ""
    Public Property TextoImpresion As String = ""
    Public Property ListaImprime As String()

    ''' <summary>
    ''' The lines of one copy, rebuilt by each ImprimirVoucher; Imprimir reads them, so it runs only
    ''' after they are built.
    ''' </summary>
    Private lLin As List(Of String)

    Public Sub ImprimirVoucher()
        ' Both outputs are cleared first, so a destination other than 2 or 3 leaves them empty
        ' rather than holding an earlier receipt.
        TextoImpresion = ""
        ListaImprime = New String() {}
        lLin = New List(Of String)
        Dim sSep As String = New String("-"c, ANCHO)
        ' Centro drops blank text, so an empty Comercio or DirTel adds no line.
        Centro(Comercio) : Centro(DirTel)
        If Trim(RUC) <> "" Then Centro("RUC: " & Trim(RUC))
        lLin.Add(sSep)
        Centro(UCase(Trim(Tarjeta)))
        Par("COMERCIO: " & CodComercio, "TERMINAL: " & IDTerminal)
        Par("LOTE: " & Lote, Format(Fecha, "dd/MM/yyyy") & " " & Hora)
        lLin.Add(sSep)
        If Operacion = "T" Then
            Centro("CIERRE DE LOTE")
            ' IsDate is False for DBNull or Nothing, so the line is left out.
            If IsDate(FechaCierre) Then Par("FECHA CIERRE:", Format(CDate(FechaCierre), "dd/MM/yyyy HH:mm"))
            Dim i As Integer
            If Not IsNothing(TarjetaCierre) And Not IsNothing(TotalCierre) Then
                ' Index 0 is skipped, and the loop stops at the shorter array's end: with lengths
                ' 5 and 3 it runs i = 1 and 2.
                For i = 1 To Math.Min(TarjetaCierre.Length, TotalCierre.Length) - 1
                    Dim s As String = Trim(TotalCierre(i) & "")
                    ' Three 16-character groups start at 1, 17 and 33, and the net total takes the
                    ' rest from 49, so 63 is the shortest string that gives it at least 15
                    ' characters.
                    If Len(s) >= 63 Then
                        ' Odd entries hold the pesos totals, even ones the dollars (SumarTotalTarjeta's Moneda 0 / 1).
                        Dim sMon As String = IIf(i Mod 2 = 1, "$", "U$S")
                        lLin.Add(Trim(TarjetaCierre(i)) & " " & sMon)
                        ' The group "0003000000012500" gives count 3 and amount 12500 cents,
                        ' printed as 125.00.
                        Total("CANJES", s, 1, 16)
                        Total("DEV. CANJE", s, 17, 16)
                        Total("ANUL. CANJE", s, 33, 16)
                        Total("TOTAL NETO", s, 49, Len(s) - 48)
                    End If
                Next
            End If
        Else
            Centro(NombreOperacion(Operacion))
            Par("TARJETA:", Mascara(NroTarjeta))
            If Trim(Titular) <> "" Then Par("TITULAR:", Trim(Titular))
            If Trim(CI) <> "" Then Par("CI:", Trim(CI))
            Par("VENCE: " & Vencimiento, ModoLecturaTexto)
            ' The balance query V prints no amount; Moneda 1 is shown as dollars.
            If Operacion <> "V" Then Par("MONTO:", IIf(Moneda = 1, "U$S ", "$ ") & Format(Monto, "0.00"))
            Par(IIf(Operacion = "V", "SALDO PUNTOS:", "PUNTOS:"), Puntos.ToString)
            Par("TICKET: " & Ticket, "AUT: " & Autorizacion)
            If Cuotas > 0 Then Par("CUOTAS:", Cuotas.ToString)
            If Plan > 0 Then Par("PLAN:", Plan.ToString)
            If Trim(PlanVenta) <> "" Then Par("PLAN VENTA:", Trim(PlanVenta))
            If Trim(NroFactura) <> "" Then Par("FACTURA:", Trim(NroFactura))
            If Trim(NroDocumento) <> "" Then Par("DOCUMENTO:", Trim(NroDocumento))
            If Trim(TextoAdicional) <> "" Then Centro(Trim(TextoAdicional))
        End If
        lLin.Add("")
        Dim nCop As Integer = Math.Max(Copias, 1)
        Dim lTodo As New List(Of String)
        Dim c As Integer
        ' lTodo repeats the copy for destinations 2 and 3; destination 1 writes lLin itself nCop
        ' times.
        For c = 1 To nCop
            lTodo.AddRange(lLin)
        Next
        Select Case TipoImpDestino
            Case 1
                Imprimir(nCop)
            Case 2
                TextoImpresion = String.Join(vbCrLf, lTodo.ToArray) & vbCrLf
            Case 3
                ListaImprime = lTodo.ToArray
        End Select
    End Sub

    Private Function NombreOperacion(ByVal Op As String) As String
        Select Case Op
            Case "A" : Return "ACREDITACION PUNTOS"
            Case "C" : Return "CANJE PUNTOS"
            Case "E" : Return "ANULACION ACREDITACION"
            Case "F" : Return "ANULACION CANJE"
            Case "D" : Return "DEVOLUCION ACREDITACION"
            Case "G" : Return "DEVOLUCION CANJE"
            Case "V" : Return "CONSULTA SALDO"
            Case "L" : Return "VINCULACION TARJETA"
        End Select
        Return "OPERACION " & Op
    End Function

    Private Function Mascara(ByVal Numero As String) As String
        Numero = Trim(Numero & "")
        ' Four digits are padded to a full 16-character mask: "1234" becomes "************1234".
        ' Longer numbers keep only their last four digits: "123456789" becomes "*****6789".
        If Numero.Length = 4 Then Return Numero.PadLeft(16, "*"c)
        If Numero.Length < 4 Then Return Numero
        Return New String("*"c, Numero.Length - 4) & Right(Numero, 4)
    End Function

    ' A group of the totals string: count (4 digits) then amount in cents (the rest).
    Private Sub Total(ByVal Titulo As String, ByVal s As String, ByVal Ini As Integer, ByVal Largo As Integer)
        ' Mid is 1-based. A non-numeric group makes CInt or Decimal.Parse throw out of
        ' ImprimirVoucher.
        Dim nCant As Integer = CInt(Mid(s, Ini, 4))
        Dim dMonto As Decimal = Decimal.Parse(Mid(s, Ini + 4, Largo - 4), CultureInfo.InvariantCulture) / 100
        Par(" " & Titulo & " " & nCant.ToString("0000"), Format(dMonto, "0.00"))
    End Sub

    Private Sub Centro(ByVal Texto As String)
        Texto = Trim(Texto & "")
        If Texto = "" Then Exit Sub
        If Texto.Length > ANCHO Then Texto = Left(Texto, ANCHO)
        ' The left margin is half the free space, rounded down: 11 characters get (40 - 11) \ 2 =
        ' 14 spaces.
        lLin.Add(Space((ANCHO - Texto.Length) \ 2) & Texto)
    End Sub

    ' Left text, right text aligned to the right edge; on a line of its own when they do not fit.
    Private Sub Par(ByVal Izq As String, ByVal Der As String)
        ' Izq is not trimmed, so the leading space that Total adds indents its line.
        Izq = Izq & "" : Der = Trim(Der & "")
        ' The +1 keeps at least one space between the two texts. Izq of 30 and Der of 10 need 41
        ' characters, so they go on two lines.
        If Izq.Length + Der.Length + 1 > ANCHO Then
            lLin.Add(Izq)
            lLin.Add(Der.PadLeft(ANCHO))
        Else
            lLin.Add(Izq & Der.PadLeft(ANCHO - Izq.Length))
        End If
    End Sub

    ' ESC @, then per copy the text, a feed (ESC d 4) and a cut (GS V 1).
    Private Sub Imprimir(ByVal nCop As Integer)
        ' Code page 28591 writes each character up to U+00FF as one byte, so accented letters take
        ' a single byte. Characters outside that range are replaced.
        Dim enc As Encoding = Encoding.GetEncoding(28591)
        Dim ms As New MemoryStream
        ' ESC @ resets the printer once, before all the copies.
        ms.Write(New Byte() {27, 64}, 0, 2)
        Dim b() As Byte = enc.GetBytes(String.Join(vbLf, lLin.ToArray) & vbLf)
        Dim c As Integer
        For c = 1 To nCop
            ms.Write(b, 0, b.Length)
            ms.Write(New Byte() {27, 100, 4, 29, 86, 1}, 0, 6)
        Next
        Dim aDat() As Byte = ms.ToArray
        If PuertoSerial > 0 Then
            ' PuertoSerial 1 opens "COM1" on Windows and "/dev/ttyS0" elsewhere.
            Dim sPuerto As String = IIf(Path.DirectorySeparatorChar = "\"c, "COM" & PuertoSerial, "/dev/ttyS" & (PuertoSerial - 1))
            ' The port runs at 9600 baud, 8N1. It is opened for each print, and Using closes it
            ' even when the write fails.
            Using sp As New SerialPort(sPuerto, 9600, Parity.None, 8, StopBits.One)
                sp.Open()
                sp.Write(aDat, 0, aDat.Length)
            End Using
        Else
            ' Append creates the file if it is missing and keeps the bytes of earlier prints.
            Using fs As New FileStream(NombreImpresora, FileMode.Append, FileAccess.Write)
                fs.Write(aDat, 0, aDat.Length)
            End Using
        End If
    End Sub
End Class
