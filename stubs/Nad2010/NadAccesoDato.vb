' Replacement of the maker's framework (Nad2010Dato.NadAccesoDato): the one database connection that
' the data classes share. SQLite through Mono.Data.Sqlite stands in for the database server. Values
' go in as parameters @p0, @p1... in the order given.
Namespace Nad2010Dato
    Public Class NadAccesoDato
        Private cnDato As SqliteConnection
        Private trDato As SqliteTransaction

        Public Sub New(ByVal CadenaConexion As String)
            cnDato = New SqliteConnection(CadenaConexion)
            cnDato.Open()
        End Sub

        Private Function CrearComando(ByVal Sql As String, ByVal Valores() As Object) As SqliteCommand
            Dim cmd As New SqliteCommand(Sql, cnDato, trDato)
            For i As Integer = 0 To Valores.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, If(Valores(i), DBNull.Value))
            Next
            Return cmd
        End Function

        Public Function Consultar(ByVal Sql As String, ByVal ParamArray Valores() As Object) As DataTable
            Dim dt As New DataTable
            Llenar(dt, Sql, Valores)
            Return dt
        End Function

        ''' <summary>Fills the caller's table, of whatever DataTable class, with the rows of the query.</summary>
        Public Sub Llenar(ByVal Tabla As DataTable, ByVal Sql As String, ByVal ParamArray Valores() As Object)
            SyncLock Me
                Using da As New SqliteDataAdapter(CrearComando(Sql, Valores))
                    da.Fill(Tabla)
                End Using
            End SyncLock
        End Sub

        ''' <summary>Runs one or more statements; returns the rows they changed.</summary>
        Public Function Ejecutar(ByVal Sql As String, ByVal ParamArray Valores() As Object) As Integer
            SyncLock Me
                Using cmd As SqliteCommand = CrearComando(Sql, Valores)
                    Return cmd.ExecuteNonQuery()
                End Using
            End SyncLock
        End Function

        Public Function UltimoId() As Long
            SyncLock Me
                Using cmd As SqliteCommand = CrearComando("SELECT last_insert_rowid()", New Object() {})
                    Return CLng(cmd.ExecuteScalar())
                End Using
            End SyncLock
        End Function

        Public Sub IniciarTransaccion()
            Threading.Monitor.Enter(Me)
            trDato = cnDato.BeginTransaction()
        End Sub

        Public Sub ConfirmarTransaccion()
            trDato.Commit()
            trDato = Nothing
            Threading.Monitor.Exit(Me)
        End Sub

        Public Sub CancelarTransaccion()
            trDato.Rollback()
            trDato = Nothing
            Threading.Monitor.Exit(Me)
        End Sub
    End Class
End Namespace
