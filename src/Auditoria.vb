Namespace SentAuditoria
    ''' <summary>
    ''' Writes one AUDITORIA row through a command the caller owns, so the insert joins whatever
    ''' connection and transaction that command already carries.
    ''' </summary>
    Public Class Auditoria

        ' Graba el movimiento con el comando dado, dentro de su transaccion
        Public Sub InsertarMovimiento(ByVal Modulo As String, ByVal Sucursal As String, ByVal Comprobante As String, ByVal Detalle As String, ByVal Observacion As String, ByVal CodMoneda As Long, ByVal Cotizacion As Long, ByVal FechaProceso As String, ByVal Fecha As String, ByVal Accion As String, ByVal Monto As String, ByVal Cantidad As Long, ByVal Tipo As Long, ByVal CodCliente As Long, ByVal CodProveedor As Long, ByVal CodUsuario As Long, ByVal CodEmpresa As Long, ByVal cmd As SqlCommand)
            ' Each name is both a column and a parameter name, and its position must match
            ' valores, which holds the arguments in the same order.
            Dim campos() As String = "MODULO,SUCURSAL,COMPROBANTE,DETALLE,OBSERVACION,CODMONEDA,COTIZACION,FECHAPROCESO,FECHA,ACCION,MONTO,CANTIDAD,TIPO,CODCLIENTE,CODPROVEEDOR,CODUSUARIO,CODEMPRESA".Split(","c)
            Dim valores() As Object = {Modulo, Sucursal, Comprobante, Detalle, Observacion, CodMoneda, Cotizacion, FechaProceso, Fecha, Accion, Monto, Cantidad, Tipo, CodCliente, CodProveedor, CodUsuario, CodEmpresa}
            For i As Integer = 0 To campos.Length - 1
                cmd.Parameters.AddWithValue("@" & campos(i), valores(i))
            Next
            ' Joining with ",@" after a leading "@" turns MODULO,SUCURSAL,... into
            ' @MODULO,@SUCURSAL,..., one placeholder per column.
            cmd.CommandText = "INSERT INTO AUDITORIA(" & String.Join(",", campos) & ") VALUES(@" & String.Join(",@", campos) & ")"
            cmd.ExecuteNonQuery()
        End Sub

    End Class
End Namespace
