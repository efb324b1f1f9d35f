Namespace BD
    Public Class ABD

        ' Abre la conexion con la cadena "Conexion" del App.config del programa
        Public Sub Abrir(ByVal cnn As SqlConnection)
            cnn.ConnectionString = ConfigurationManager.ConnectionStrings("Conexion").ConnectionString
            cnn.Open()
        End Sub

        Public Sub Cerrar(ByVal cnn As SqlConnection)
            cnn.Close()
        End Sub

    End Class
End Namespace
