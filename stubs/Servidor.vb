' Sustituto de SQL Server para pruebas, no es el producto: escucha en 127.0.0.1 (puerto dado),
' habla TDS 7.4 con System.Data.SqlClient y pasa cada sentencia, traducida de T-SQL, a MariaDB.
Module Servidor

    Sub Main(ByVal args() As String)
        Dim escucha As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, args(0))
        escucha.Start()
        Do
            Dim cliente = escucha.AcceptTcpClient()
            Call New Threading.Thread(Sub() Atender(cliente)).Start()
        Loop
    End Sub

    Private Sub Atender(ByVal cliente As Net.Sockets.TcpClient)
        Dim red = cliente.GetStream(), lee As New BinaryReader(red)
        Dim my As New MySqlConnection("Server=127.0.0.1;User=sent;Password=sent;Database=sent;AllowUserVariables=True")
        Try
            my.Open()
            Do
                Dim cab() As Byte, datos As New MemoryStream, s As New MemoryStream
                Do
                    cab = lee.ReadBytes(8)
                    If cab.Length < 8 Then Exit Sub
                    Dim b = lee.ReadBytes(cab(2) * 256 + cab(3) - 8)
                    datos.Write(b, 0, b.Length)
                Loop Until (cab(1) And 1) = 1
                Responder(my, cab(0), New BinaryReader(New MemoryStream(datos.ToArray)), New BinaryWriter(s, Encoding.Unicode))
                red.Write(New Byte() {4, 1, (s.Length + 8) \ 256, (s.Length + 8) Mod 256, 0, 0, 1, 0}, 0, 8)
                s.WriteTo(red)
            Loop
        Catch
        Finally
            my.Close()
            cliente.Close()
        End Try
    End Sub

    Private Sub Fin(ByVal w As BinaryWriter, ByVal estado As Short)
        w.Write(CByte(&HFD)) : w.Write(estado) : w.Write(0S) : w.Write(0L)
    End Sub

    Private Sub Responder(ByVal my As MySqlConnection, ByVal tipo As Byte, ByVal r As BinaryReader, ByVal w As BinaryWriter)
        If tipo = &H12 Then w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 14, 0, 0, 0, 0, 0, 2}) : Return
        ' LOGINACK y la colacion, sin la cual SqlClient no manda parametros
        If tipo = &H10 Then w.Write(New Byte() {&HAD, 10, 0, 1, &H74, 0, 0, 4, 0, 14, 0, 0, 0, &HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0}) : Fin(w, 0) : Return
        r.ReadBytes(r.ReadInt32() - 4)
        Try
            Dim c As New MySqlCommand("", my), n = 0
            If tipo = &HE Then
                Dim t = r.ReadInt16()
                c.CommandText = Choose(t - 4, "START TRANSACTION", "", "COMMIT", "ROLLBACK")
                w.Write(If(t = 5, New Byte() {&HE3, 11, 0, 8, 8, 1, 0, 0, 0, 0, 0, 0, 0, 0}, New Byte() {&HE3, 3, 0, t + 2, 0, 0}))
            End If
            If tipo = 1 Then c.CommandText = Encoding.Unicode.GetString(r.ReadBytes(r.BaseStream.Length))
            If tipo = 3 Then
                ' sp_executesql: la sentencia, sus declaraciones y los valores
                r.ReadBytes(6)
                While r.BaseStream.Position < r.BaseStream.Length
                    Dim nombre = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2)), v As Object
                    r.ReadByte()
                    If r.ReadByte() = &H26 Then
                        r.ReadBytes(2)
                        v = r.ReadInt64()
                    Else
                        r.ReadBytes(7)
                        v = Encoding.Unicode.GetString(r.ReadBytes(r.ReadUInt16()))
                    End If
                    If n = 0 Then c.CommandText = v Else If n > 1 Then c.Parameters.AddWithValue(nombre, v)
                    n += 1
                End While
            End If
            c.CommandText = Traducir(c.CommandText)
            Ejecutar(c, w)
        Catch ex As Exception
            Dim m = ex.Message
            w.Write(CByte(&HAA)) : w.Write(CShort(14 + m.Length * 2)) : w.Write(50000) : w.Write(&H1001S)
            w.Write(CShort(m.Length)) : w.Write(m.ToCharArray) : w.Write(0S) : w.Write(0)
            Fin(w, 2)
        End Try
    End Sub

    ' T-SQL a MariaDB: DECLARE, ';' entre sentencias, IF ... BEGIN ... END, ISNULL y UPDLOCK
    Private Function Traducir(ByVal sql As String) As String
        sql = Regex.Replace(sql.Trim, "DECLARE\s+(@\w+)\s+\w+(\(\d+\))?", "SET $1 = NULL")
        sql = Regex.Replace(sql, "\s(?=SET @|IF @|END\b|INSERT\b|UPDATE\b|SELECT @)", ";")
        Return Regex.Replace(sql.Replace("ISNULL(", "IFNULL(").Replace("WITH (UPDLOCK, HOLDLOCK)", "FOR UPDATE"), "BEGIN\s*;|\bEND\b", Function(m) If(m.Value = "END", "END IF", "THEN "))
    End Function

    ' Resultados: texto NVARCHAR, enteros INTN 8, decimales FLTN 8
    Private Sub Ejecutar(ByVal c As MySqlCommand, ByVal w As BinaryWriter)
        Using lector = c.ExecuteReader()
            Do
                Dim k = lector.FieldCount, tipos(k) As Integer
                If k > 0 Then
                    w.Write(CByte(&H81)) : w.Write(CShort(k))
                    For i = 0 To k - 1
                        Dim t = lector.GetFieldType(i), nombre = lector.GetName(i)
                        ' Decimal columns are sent as 8-byte floats, so readers get Double where
                        ' SQL Server would return Decimal.
                        tipos(i) = If(t Is GetType(String), 0, If(t Is GetType(Decimal), 2, 1))
                        w.Write(0) : w.Write(1S)
                        w.Write(Choose(tipos(i) + 1, New Byte() {&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34}, New Byte() {&H26, 8}, New Byte() {&H6D, 8}))
                        w.Write(CByte(nombre.Length)) : w.Write(nombre.ToCharArray)
                    Next
                    While lector.Read()
                        w.Write(CByte(&HD1))
                        For i = 0 To k - 1
                            Dim v = lector.GetValue(i)
                            If tipos(i) = 0 Then
                                w.Write(CUShort(v.Length * 2)) : w.Write(CStr(v).ToCharArray)
                            Else
                                w.Write(CByte(8))
                                If tipos(i) = 1 Then w.Write(CLng(v)) Else w.Write(CDbl(v))
                            End If
                        Next
                    End While
                    Fin(w, 1)
                End If
            Loop While lector.NextResult()
        End Using
        Fin(w, 0)
    End Sub

End Module
