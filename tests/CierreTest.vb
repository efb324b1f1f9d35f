''' <summary>
''' Calls Cierre.Cerrar with fixed arguments except the extra sale condition, and inspects the
''' database through Consulta, which joins every value of every row with spaces so one string covers
''' a whole result. The first test expects code 9 and checks that row of CIERRETICKET, the three
''' sales linked in VENTASCIERRE, DETPC's last number and the AUDITORIA row. Two closes then run at
''' once and must get codes 10 and 11 with zeta numbers 6 and 7, so they must not share a number.
''' The second test expects -1 when no sale matches, and expects the table counts and DETPC's last
''' number to stay the same.
''' </summary>
Public Class CierreTest

    ' Sobre los datos de example/datos.sql, en una maquina con punto decimal
    Private Function Cerrar(ByVal condicion As String) As Long
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
        Return New SentCierreTicket.Cierre().Cerrar(1, 7, condicion, 1, 100, 1, "2026-12-16", "0000110", "2")
    End Function

    Private Function Consulta(ByVal sql As String) As String
        Dim cnn As New SqlConnection, valores As New List(Of String)
        Call New SentCierreTicket.BD.ABD().Abrir(cnn)
        Dim dr = New SqlCommand(sql, cnn).ExecuteReader
        While dr.Read
            For i = 0 To dr.FieldCount - 1
                valores.Add(dr(i))
            Next
        End While
        cnn.Close()
        Return String.Join(" ", valores)
    End Function

    <Fact>
    Public Sub CierraLasVentasCobradasDelComprobante()
        Assert.Equal(9, Cerrar(""))
        Assert.Equal("0000101 0000103 3 40000 3500.5 4000 46500.5 5 2 7 0000110", Consulta("SELECT PRIMERNUMERO, ULTIMONUMERO, CANTIDAD, TOTALGRAVADA, TOTALEXENTA, TOTALIVA, TOTALGENERAL, NROZETA, NUMCAJA, CODUSUARIO, NROTICKET FROM CIERRETICKET WHERE CODIGO = 9"))
        Assert.Equal("1 9 2 9 3 9", Consulta("SELECT * FROM VENTASCIERRE ORDER BY CODVENTA"))
        Assert.Equal("0000110", Consulta("SELECT ULTIMO FROM DETPC"))
        Assert.Equal("Central|Ticket Cierre de Ticket  |Nro Ticket : 0000110, Nro Zeta : 5|46500.50|3", Consulta("SELECT CONCAT_WS('|', SUCURSAL, COMPROBANTE, DETALLE, MONTO, CANTIDAD) FROM AUDITORIA"))
        Task.WaitAll(Task.Run(Function() Cerrar("")), Task.Run(Function() Cerrar("")))
        Assert.Equal("8 4 9 5 10 6 11 7", Consulta("SELECT CODIGO, NROZETA FROM CIERRETICKET ORDER BY 1"))
    End Sub

    <Fact>
    Public Sub SinVentasNoEscribeNada()
        Dim estado = "SELECT COUNT(*), (SELECT COUNT(*) FROM VENTASCIERRE), (SELECT COUNT(*) FROM AUDITORIA), (SELECT ULTIMO FROM DETPC) FROM CIERRETICKET"
        Dim antes = Consulta(estado)
        Assert.Equal(-1, Cerrar(" AND V.CODVENTA > 100"))
        Assert.Equal(antes, Consulta(estado))
    End Sub

End Class
