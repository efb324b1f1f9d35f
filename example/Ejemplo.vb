' Cierra con: sucursal usuario condicion comprobante ip empresa fecha ultimo caja
Module Ejemplo
    Sub Main(ByVal args() As String)
        Console.WriteLine(New SentCierreTicket.Cierre().Cerrar(args(0), args(1), args(2), args(3), args(4), args(5), args(6), args(7), args(8)))
    End Sub
End Module
