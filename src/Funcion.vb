Namespace Funcion
    Public Class Funcion
        Private ser As New BD.ABD

        ''' <summary>
        ''' Gives 0 for an empty table, since ISNULL replaces the NULL that MAX returns; campo and
        ''' tabla go into the SQL text as they are, so they must be plain column and table names.
        ''' </summary>
        Public Function Maximo(ByVal campo As String, ByVal tabla As String) As Long
            Return Consultar("SELECT ISNULL(MAX(" & campo & "),0) FROM " & tabla)
        End Function

        Public Function Descripcion_Tabla(ByVal campo As String, ByVal tabla As String, ByVal campoCodigo As String, ByVal codigo As Long, ByVal codempresa As Long) As String
            Return Consultar("SELECT " & campo & " FROM " & tabla & " WHERE " & campoCodigo & " = @CODIGO AND CODEMPRESA = @CODEMPRESA", codigo, codempresa)
        End Function

        ''' <summary>
        ''' Opens a connection of its own for each call and returns the first column of the first
        ''' row, or Nothing when no row matches; both parameters are always bound, and Maximo's
        ''' query leaves them unused.
        ''' </summary>
        Private Function Consultar(ByVal sql As String, Optional ByVal codigo As Long = 0, Optional ByVal codempresa As Long = 0) As Object
            Dim cnn As New SqlConnection, cmd As New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@CODIGO", codigo)
            cmd.Parameters.AddWithValue("@CODEMPRESA", codempresa)
            ser.Abrir(cnn)
            Consultar = cmd.ExecuteScalar
            ser.Cerrar(cnn)
        End Function

    End Class
End Namespace
