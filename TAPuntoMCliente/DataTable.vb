''' <summary>
''' The tables that the data layer returns: a DataTable whose rows can also be reached by index,
''' dt(0), as TAPLibPunto reads them.
''' </summary>
Public Class DataTable
    Inherits System.Data.DataTable

    Default Public ReadOnly Property Item(ByVal Indice As Integer) As DataRow
        Get
            Return Rows(Indice)
        End Get
    End Property
End Class
