Namespace BD
    ''' <summary>Opens and closes the connections of the data-access classes.</summary>
    Public Class ABD
        ''' <summary>The connection string, a setting taken from the environment variable BD_CONEXION.</summary>
        Public Shared Conexion As String = Environment.GetEnvironmentVariable("BD_CONEXION")

        Public Sub Abrir(ByVal sqlc As SqlConnection)
            sqlc.ConnectionString = Conexion
            sqlc.Open()
        End Sub

        ''' <summary>Closing returns the connection to the pool.</summary>
        Public Sub Cerrar(ByVal sqlc As SqlConnection)
            sqlc.Close()
        End Sub
    End Class
End Namespace
