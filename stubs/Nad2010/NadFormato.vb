' Replacement of the maker's framework (Nad2010.NadFormato): the conversions and the text fitting
' that the project calls, nothing more.
Namespace Nad2010
    Public Class NadFormato
        Public Enum TIPO_ALINTEXTO
            eDerecha = 2
        End Enum

        ''' <summary>"" for Nothing or DBNull, else the value as text.</summary>
        Public Function CNullStr(ByVal Valor As Object) As String
            If IsNothing(Valor) OrElse IsDBNull(Valor) Then Return ""
            Return CStr(Valor)
        End Function

        ''' <summary>0 for Nothing, DBNull or text that is not a number, else the whole number.</summary>
        Public Function CTInt(ByVal Valor As Object) As Integer
            If IsNothing(Valor) OrElse IsDBNull(Valor) OrElse Not IsNumeric(Valor) Then Return 0
            Return CInt(Fix(CDbl(Valor)))
        End Function

        ''' <summary>
        ''' Fits a text into exactly Largo characters: blank-filled on the left when right-aligned
        ''' (eDerecha), on the right otherwise; a longer text keeps the characters on its aligned
        ''' side. Relleno is the fill kind; callers pass 1, a blank fill.
        ''' </summary>
        Public Function AjustoTexto(ByVal Texto As String, ByVal Alineacion As TIPO_ALINTEXTO, ByVal Relleno As Integer, ByVal Largo As Integer) As String
            Texto = CNullStr(Texto)
            If Alineacion = TIPO_ALINTEXTO.eDerecha Then
                Texto = Texto.PadLeft(Largo)
                Return Texto.Substring(Texto.Length - Largo)
            End If
            Return Texto.PadRight(Largo).Substring(0, Largo)
        End Function
    End Class
End Namespace
