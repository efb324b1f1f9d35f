#Region "Imports"

Imports System.Data.SqlClient

#End Region

''' <summary>
''' Closes a cash register's ticket sales in one SQL transaction. It totals the matching unclosed
''' sales and records a closing row in CIERRETICKET with the next Z number. It also sets the
''' machine's last ticket in DETPC, links each counted sale to the closing in VENTASCIERRE, writes
''' an audit entry through the same command and commits. Cerrar runs the whole sequence, and the
''' connection, command, reader and transaction are class fields that every call reuses and
''' overwrites. It returns the new closing code, -1 when no sale matches, or -2 after rolling back
''' on an exception.
''' </summary>
Public Class Cierre
#Region "Declaracion de Variables"

    Private ser As New BD.ABD
    Private funcion As New Funcion.Funcion
    Private sql As String
    Private myTrans As SqlTransaction
    Private auditoria As New SentAuditoria.Auditoria
    Private cmd As New SqlCommand
    Private dr As SqlDataReader
    Private cnn As New SqlConnection
    ''' <summary>
    ''' Return code of Cerrar: the new CIERRETICKET code on success, -1 when nothing matches, -2 on
    ''' error.
    ''' </summary>
    Private mensaje As Long
    Private Nro_Zeta As Long
    ''' <summary>
    ''' Holds the highest matching sale number first, then is replaced by the caller's Ultimo before
    ''' it is stored.
    ''' </summary>
    Private nro_ticket As String


#End Region

    Public Function Cerrar(ByVal CodSucursal As Long, ByVal Codusuario As Long, ByVal condicion As String, ByVal codcomprobante As Long, ByVal ipmaquina As Long, ByVal codempresa As Long, ByVal FechaProceso As String, ByVal Ultimo As String, ByVal numcaja As String) As Long

        ser.Abrir(cnn)
        ' Reset so a value from an earlier call never leaks into this closing.
        Nro_Zeta = 0
        ' The name "Cierre" given here is the one passed to Rollback in the Catch block.
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "Cierre")
        cmd.Connection = cnn
        cmd.Transaction = myTrans
        Try
            ' Una caja a la vez
            cmd.CommandText = "SELECT MAX(CODIGO) FROM CIERRETICKET WITH (UPDLOCK, HOLDLOCK)" : cmd.ExecuteScalar()
            ' The Z number is one above the value funcion.Maximo returns for NROZETA in
            ' CIERRETICKET. The lock taken just above is held until commit or rollback, so a
            ' concurrent closing running the same statement waits here.
            Nro_Zeta = funcion.Maximo("NROZETA", "CIERRETICKET") + 1
            ' condicion is appended verbatim after the comprobante filter, so it must be empty or
            ' a fragment that continues the WHERE, such as an AND clause. Every amount is
            ' multiplied by COTIZACION1, so totals come out in the system's main currency. The
            ' joins count only sales that were collected through CAJAFACTURASCOBRADAS and
            ' CAJAINGRESOS.
            sql = "SELECT ISNULL(MIN(V.NUMVENTA),0) AS MINIMO, ISNULL(MAX(V.NUMVENTA),0) AS MAXIMO, ISNULL(COUNT(V.NUMVENTA),0) AS CANTIDAD, ISNULL(SUM(V.TOTALIVA*V.COTIZACION1),0) AS TOTALIVA, ISNULL(SUM(V.TOTALGRAVADA*V.COTIZACION1),0) AS TOTALGRAVADA, ISNULL(SUM(V.TOTALDESCUENTO*V.COTIZACION1),0) AS TOTALDESCUENTO, ISNULL(SUM(V.TOTALEXENTA*V.COTIZACION1),0) AS TOTALEXENTA, ISNULL((ISNULL(SUM(V.TOTALGRAVADA*V.COTIZACION1),0) + ISNULL(SUM(V.TOTALIVA*V.COTIZACION1),0) + ISNULL(SUM(V.TOTALEXENTA*V.COTIZACION1),0) - ISNULL(SUM(V.TOTALDESCUENTO*V.COTIZACION1),0)),0) AS TOTALGENERAL FROM VENTAS V, CAJAINGRESOS CI, CAJAFACTURASCOBRADAS CF WHERE V.CODEMPRESA = " & codempresa & " AND V.CODVENTA = CF.CODVENTA AND CF.CODINGRESO = CI.CODINGRESO AND V.ESTADO = 0 AND V.CODCOMPROBANTE = " & codcomprobante & " " & condicion & " "
            cmd.CommandText = sql
            dr = cmd.ExecuteReader

            If dr.HasRows = False Then
                mensaje = -1
                Exit Try
            Else
                dr.Read()
                ' MAXIMO doubles as the "nothing to close" sentinel: ISNULL makes it 0 when no
                ' sale matches, which is tested below.
                nro_ticket = dr.Item("MAXIMO").trim
                Dim CANTIDAD As String = dr.Item("CANTIDAD")
                ' The amounts become text in the current culture and are later spliced into SQL as
                ' literals. For example, "1234,50" has any group separator removed and its comma
                ' turned into a point, giving "1234.50", which SQL Server accepts as a number.
                Dim miles As String = Globalization.NumberFormatInfo.CurrentInfo.NumberGroupSeparator
                Dim GRAVADAS As String = dr.Item("TOTALGRAVADA")
                GRAVADAS = GRAVADAS.Replace(miles, "")
                GRAVADAS = GRAVADAS.Replace(",", ".")
                Dim EXENTAS As String = dr.Item("TOTALEXENTA")
                EXENTAS = EXENTAS.Replace(miles, "")
                EXENTAS = EXENTAS.Replace(",", ".")
                Dim IVA As String = dr.Item("TOTALIVA")
                IVA = IVA.Replace(miles, "")
                IVA = IVA.Replace(",", ".")
                Dim TOTALGENERAL As String = dr.Item("TOTALGENERAL")
                TOTALGENERAL = TOTALGENERAL.Replace(miles, "")
                TOTALGENERAL = TOTALGENERAL.Replace(",", ".")
                Dim PRIMERNUMERO As String = dr.Item("MINIMO")
                Dim ULTIMONUMERO As String = dr.Item("MAXIMO")
                ' The reader must be closed before the same command runs the next batch.
                dr.Close()

                If nro_ticket = "0" Then
                    mensaje = -1
                    Exit Try
                Else
                    ' The stored ticket number and the DETPC update use the caller's Ultimo, not
                    ' the sales range just read.
                    nro_ticket = Ultimo
                    ' The batch computes the new code as MAX(CODIGO)+1, inserts the closing with
                    ' IMPRESO = 0, updates the machine's DETPC row and then selects the code. Only
                    ' that final SELECT produces a result set for the reader.
                    sql = "DECLARE @CODIGO NUMERIC(18) " & _
                        "SET @CODIGO = (SELECT ISNULL(MAX(CODIGO),0) + 1 FROM CIERRETICKET) " & _
                        "INSERT INTO CIERRETICKET(CODIGO,FECHAPROCESO,HORA, " & _
                        "PRIMERNUMERO,ULTIMONUMERO,CANTIDAD,TOTALGRAVADA,TOTALEXENTA,TOTALIVA,TOTALGENERAL, " & _
                        "NROZETA,CODSUCURSAL,NUMCAJA,CODUSUARIO,CODEMPRESA,IMPRESO,NROTICKET) " & _
                        "VALUES(@CODIGO,@FECHAPROCESO,'" & _
                        Now.ToShortTimeString & "','" & _
                        PRIMERNUMERO.Trim & "','" & _
                        ULTIMONUMERO.Trim & "'," & _
                        CANTIDAD & "," & _
                        GRAVADAS & "," & _
                        EXENTAS & "," & _
                        IVA & "," & _
                        TOTALGENERAL & "," & _
                        Nro_Zeta & "," & _
                        CodSucursal & "," & _
                        "@NUMCAJA," & _
                        Codusuario & "," & _
                        codempresa & ",0," & _
                        "@NROTICKET) " & vbCrLf

                    sql = sql & "UPDATE DETPC SET ULTIMO = @NROTICKET WHERE IP = '" & ipmaquina & "' AND CODEMPRESA = " & codempresa & " AND CODSUCURSAL = " & CodSucursal & " AND CODCOMPROBANTE = " & codcomprobante & " " & vbCrLf

                    sql = sql & "SELECT @CODIGO AS CODIGO "

                    cmd.CommandText = sql
                    ' Clearing is needed because cmd is a field that keeps parameters from earlier
                    ' calls.
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@FECHAPROCESO", If(FechaProceso, ""))
                    cmd.Parameters.AddWithValue("@NUMCAJA", numcaja)
                    cmd.Parameters.AddWithValue("@NROTICKET", nro_ticket.Trim)
                    dr = cmd.ExecuteReader
                    If dr.HasRows Then
                        dr.Read()
                        Dim codigo As Long
                        codigo = dr.Item("CODIGO")
                        dr.Close()
                        cmd.Parameters.Clear()

                        ' The count and the VENTASCIERRE insert repeat the exact filter of the
                        ' totals query, so the linked sales are the same ones that were summed.
                        ' The batch always returns one CONTADOR row, so the unconditional Read
                        ' below finds a value.
                        sql = " DECLARE @CODCIERRE NUMERIC(18) " & _
                            " DECLARE @CONTADOR NUMERIC(18) " & _
                            " SET @CODCIERRE = " & codigo & " " & _
                            " SET @CONTADOR = 0 " & _
                            " SET @CONTADOR = (SELECT COUNT(*) FROM VENTAS V, CAJAINGRESOS CI, CAJAFACTURASCOBRADAS CF " & _
                            " WHERE V.ESTADO = 0 " & _
                            " AND V.CODVENTA = CF.CODVENTA AND CF.CODINGRESO = CI.CODINGRESO " & _
                            " AND V.CODEMPRESA = " & codempresa & " " & _
                            " AND V.CODCOMPROBANTE = " & codcomprobante & " " & condicion & ") " & _
                            " IF @CONTADOR IS NULL " & _
                            " BEGIN " & _
                            " SET @CONTADOR = 0 " & _
                            " END " & _
                            " IF @CONTADOR > 0 " & _
                            " BEGIN " & _
                            " INSERT INTO VENTASCIERRE " & _
                            " SELECT V.CODVENTA AS CODVENTA, @CODCIERRE " & _
                            " FROM VENTAS V, CAJAINGRESOS CI, CAJAFACTURASCOBRADAS CF " & _
                            " WHERE V.ESTADO = 0 " & _
                            " AND V.CODVENTA = CF.CODVENTA AND CF.CODINGRESO = CI.CODINGRESO " & _
                            " AND V.CODEMPRESA = " & codempresa & " " & _
                            " AND V.CODCOMPROBANTE = " & codcomprobante & " " & condicion & " " & _
                            " END " & _
                            " SELECT @CONTADOR AS CONTADOR "

                        cmd.CommandText = sql
                        dr = cmd.ExecuteReader
                        dr.Read()
                        Dim contador As Long
                        contador = dr.Item("CONTADOR")
                        dr.Close()

                        ' AUDITORIA EN BASE DE DATOS
                        auditoria.InsertarMovimiento("Cierre de Ticket", funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", CodSucursal, codempresa), funcion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", codcomprobante, codempresa) & " Cierre de Ticket  ", "Nro Ticket : " & nro_ticket & ", Nro Zeta : " & Nro_Zeta, "Se cierra en la Moneda Principal del Sistema", 0, 0, FechaProceso, Now.ToShortDateString, "Cierre de Ticket ", TOTALGENERAL, contador, 1, 0, 0, Codusuario, codempresa, cmd)

                        ' Nothing is written permanently before this point. Any exception earlier
                        ' undoes the CIERRETICKET, DETPC and VENTASCIERRE changes together.
                        myTrans.Commit()
                        mensaje = codigo

                    End If

                End If


            End If


        Catch ex As Exception
            mensaje = -2
            myTrans.Rollback("Cierre")
            ' The full exception text is shown to the user, and the caller only receives -2.
            MsgBox(ex.ToString)
        Finally
            ' Runs on every exit path, including Exit Try, before the connection is passed to
            ' ser.Cerrar.
            cnn.Close()
            ser.Cerrar(cnn)
        End Try

        Return mensaje

    End Function


End Class
