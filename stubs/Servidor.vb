' Sustituto de SQL Server para pruebas, no es el producto: escucha en 127.0.0.1 (puerto dado),
' habla TDS 7.4 con System.Data.SqlClient y pasa cada sentencia, traducida de T-SQL, a MariaDB.
Module Servidor
    Private Const Conexion As String = "Server=127.0.0.1;User=sent;Password=sent;Database=sent;AllowUserVariables=True"
    Private ReadOnly Colacion() As Byte = {9, 4, &HD0, 0, &H34}

    Sub Main(ByVal args() As String)
        Dim escucha As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        escucha.Start()
        Do
            Dim cliente = escucha.AcceptTcpClient()
            Call New Thread(Sub() Atender(cliente)).Start()
        Loop
    End Sub

#Region "Paquetes"

    Private Sub Atender(ByVal cliente As TcpClient)
        Dim red = cliente.GetStream()
        Try
            Using my As New MySqlConnection(Conexion)
                my.Open()
                Do
                    Dim cab(7) As Byte, datos As New MemoryStream
                    Do
                        If Not Leer(red, cab) Then Exit Sub
                        Dim cuerpo(cab(2) * 256 + cab(3) - 9) As Byte
                        Leer(red, cuerpo)
                        datos.Write(cuerpo, 0, cuerpo.Length)
                    Loop Until (cab(1) And 1) = 1
                    Dim r As New BinaryReader(New MemoryStream(datos.ToArray))
                    Dim s As New MemoryStream, w As New BinaryWriter(s, Encoding.Unicode)
                    If cab(0) = &H12 Then
                        w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 14, 0, 0, 0, 0, 0, 2})
                    ElseIf cab(0) = &H10 Then
                        w.Write(New Byte() {&HAD, 10, 0, 1, &H74, 0, 0, 4, 0, 14, 0, 0, 0, &HE3, 8, 0, 7, 5})
                        w.Write(Colacion) : w.Write(CByte(0)) : Fin(w, 0)
                    Else
                        Responder(my, cab(0), r, w)
                    End If
                    Enviar(red, s.ToArray)
                Loop
            End Using
        Catch
        Finally
            cliente.Close()
        End Try
    End Sub

    Private Function Leer(ByVal red As Stream, ByVal buf() As Byte) As Boolean
        Dim n = 0
        While n < buf.Length
            Dim k = red.Read(buf, n, buf.Length - n)
            If k = 0 Then Return False
            n += k
        End While
        Return True
    End Function

    Private Sub Enviar(ByVal red As Stream, ByVal datos() As Byte)
        Dim i = 0
        Do
            Dim n = Math.Min(4088, datos.Length - i)
            red.Write(New Byte() {4, If(i + n = datos.Length, 1, 0), (n + 8) \ 256, (n + 8) Mod 256, 0, 0, 1, 0}, 0, 8)
            red.Write(datos, i, n)
            i += n
        Loop While i < datos.Length
    End Sub

    Private Sub Fin(ByVal w As BinaryWriter, ByVal estado As Short, Optional ByVal filas As Long = 0)
        w.Write(CByte(&HFD)) : w.Write(estado) : w.Write(0S) : w.Write(filas)
    End Sub

#End Region

#Region "Pedidos"

    Private Sub Responder(ByVal my As MySqlConnection, ByVal tipo As Byte, ByVal r As BinaryReader, ByVal w As BinaryWriter)
        r.ReadBytes(r.ReadInt32() - 4)
        Try
            If tipo = &HE Then
                Dim t = r.ReadInt16()
                Call New MySqlCommand(If(t = 5, "START TRANSACTION", If(t = 7, "COMMIT", "ROLLBACK")), my).ExecuteNonQuery()
                If t = 5 Then
                    w.Write(New Byte() {&HE3, 11, 0, 8, 8}) : w.Write(1L) : w.Write(CByte(0))
                Else
                    w.Write(New Byte() {&HE3, 3, 0, If(t = 7, 9, 10), 0, 0})
                End If
                Fin(w, 0)
            ElseIf tipo = 1 Then
                Ejecutar(New MySqlCommand(Traducir(Encoding.Unicode.GetString(r.ReadBytes(CInt(r.BaseStream.Length)))), my), w)
            Else
                ' sp_executesql: la sentencia, sus declaraciones y los valores
                r.ReadBytes(6)
                Dim c As New MySqlCommand("", my), n = 0
                While r.BaseStream.Position < r.BaseStream.Length
                    Dim nombre = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
                    r.ReadByte()
                    Dim v = Valor(r)
                    If n = 0 Then c.CommandText = Traducir(v) Else If n > 1 Then c.Parameters.AddWithValue(nombre, v)
                    n += 1
                End While
                Ejecutar(c, w)
            End If
        Catch ex As Exception
            Dim m = ex.Message
            w.Write(CByte(&HAA)) : w.Write(CShort(14 + m.Length * 2)) : w.Write(50000) : w.Write(CByte(1)) : w.Write(CByte(16))
            w.Write(CShort(m.Length)) : w.Write(m.ToCharArray) : w.Write(0S) : w.Write(0)
            Fin(w, 2)
        End Try
    End Sub

    Private Function Valor(ByVal r As BinaryReader) As Object
        If r.ReadByte() = &H26 Then
            r.ReadByte()
            If r.ReadByte() = 0 Then Return DBNull.Value
            Return r.ReadInt64()
        End If
        r.ReadBytes(7)
        Dim largo = r.ReadUInt16()
        If largo = &HFFFF Then Return DBNull.Value
        Return Encoding.Unicode.GetString(r.ReadBytes(largo))
    End Function

    ' T-SQL a MariaDB: ISNULL, DECLARE, IF ... BEGIN ... END y el ';' entre sentencias
    Private Function Traducir(ByVal sql As String) As String
        sql = Regex.Replace(sql, "DECLARE\s+(@\w+)\s+\w+(\(\d+\))?", "SET $1 = NULL")
        Dim sb As New StringBuilder, nivel = 0, previo = "", sentencia = ""
        For Each m As Match In Regex.Matches(sql, "'[^']*'|\w+|[()]|[^\w'()]+")
            Dim t = m.Value, p = t.ToUpper, antes = sb.ToString.Trim
            If p = "(" Then nivel += 1
            If p = ")" Then nivel -= 1
            If p = "ISNULL" Then t = "IFNULL"
            If p = "BEGIN" Then t = "THEN"
            If nivel = 0 AndAlso Array.IndexOf({"SET", "IF", "END", "INSERT", "UPDATE", "DELETE", "SELECT"}, p) >= 0 AndAlso
                Not (p = "SET" And sentencia = "UPDATE") AndAlso Not (p = "SELECT" And sentencia = "INSERT") Then
                If antes <> "" AndAlso Not antes.EndsWith(";") AndAlso previo <> "BEGIN" Then sb.Append(";")
                sentencia = p
            End If
            If p = "END" Then t = "END IF"
            If Char.IsLetterOrDigit(p(0)) Then previo = p
            sb.Append(t)
        Next
        Return sb.ToString
    End Function

#End Region

#Region "Resultados"

    ' 0 texto (NVARCHAR), 1 entero (INTN 8), 2 decimal (FLTN 8)
    Private Function Tipo(ByVal lector As MySqlDataReader, ByVal i As Integer) As Integer
        Dim t = lector.GetFieldType(i)
        If t Is GetType(String) Then Return 0
        If t Is GetType(Decimal) OrElse t Is GetType(Double) Then Return 2
        Return 1
    End Function

    Private Sub Ejecutar(ByVal c As MySqlCommand, ByVal w As BinaryWriter)
        Using lector = c.ExecuteReader()
            Do
                If lector.FieldCount > 0 Then
                    w.Write(CByte(&H81)) : w.Write(CShort(lector.FieldCount))
                    For i = 0 To lector.FieldCount - 1
                        w.Write(0) : w.Write(1S)
                        w.Write(Choose(Tipo(lector, i) + 1, New Byte() {&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34}, New Byte() {&H26, 8}, New Byte() {&H6D, 8}))
                        w.Write(CByte(lector.GetName(i).Length)) : w.Write(lector.GetName(i).ToCharArray)
                    Next
                    Dim filas = 0L
                    While lector.Read()
                        w.Write(CByte(&HD1))
                        For i = 0 To lector.FieldCount - 1
                            Dim v = lector.GetValue(i), t = Tipo(lector, i)
                            If t = 0 Then
                                If IsDBNull(v) Then w.Write(&HFFFFUS) Else w.Write(CUShort(v.Length * 2)) : w.Write(CStr(v).ToCharArray)
                            ElseIf IsDBNull(v) Then
                                w.Write(CByte(0))
                            Else
                                w.Write(CByte(8))
                                If t = 1 Then w.Write(CLng(v)) Else w.Write(CDbl(v))
                            End If
                        Next
                        filas += 1
                    End While
                    Fin(w, &H11, filas)
                End If
            Loop While lector.NextResult()
        End Using
        Fin(w, 0)
    End Sub

#End Region

End Module
