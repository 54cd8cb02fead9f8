' Stand-in for SQL Server: a small server on 127.0.0.1 that speaks as much TDS as RepPdv's
' SqlClient sends (prelogin without encryption, login, SQL batches, attention) and runs each
' batch on one SQLite database, loaded at start from the SQL files given after the port.
' Usage: SqlServer <port> <file.sql> [<file.sql> ...]   (batches split on GO lines)

Module Program

    Private ReadOnly base As New SqliteConnection("Data Source=:memory:")

    Sub Main(args As String())
        base.Open()
        For Each archivo In args.Skip(1)
            For Each lote In Regex.Split(File.ReadAllText(archivo), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                If lote.Trim() <> "" Then
                    Using cmd As New SqliteCommand(lote, base)
                        cmd.ExecuteNonQuery()
                    End Using
                End If
            Next
        Next
        Dim escucha As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        escucha.Start()
        Console.WriteLine("Escuchando en 127.0.0.1," & args(0))
        Do
            Dim cliente = escucha.AcceptTcpClient()
            Dim hilo As New Thread(Sub() Atender(cliente)) With {.IsBackground = True}
            hilo.Start()
        Loop
    End Sub

    Private Sub Atender(cliente As TcpClient)
        Using cliente
            Dim red = cliente.GetStream()
            Try
                Do
                    Dim tipo As Byte
                    Dim mensaje = LeerMensaje(red, tipo)
                    If mensaje Is Nothing Then Return
                    ' Only these four message types get an answer. Any other, such as an RPC
                    ' request, is read and then dropped with no reply, whereas SQL Server answers
                    ' them.
                    Select Case tipo
                        Case &H12 ' PRELOGIN: VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS
                            Enviar(red, {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 4, 4, 0, 38, 0, 1, &HFF,
                                         15, 0, 0, 0, 0, 0, 2, 0, 0, 0, 0, 0, 0})
                        ' Any login is accepted without checking the user or the password, unlike
                        ' SQL Server, which rejects bad credentials.
                        Case &H10 ' LOGIN7
                            Dim s As New MemoryStream, w As New BinaryWriter(s)
                            Dim nombre = Encoding.Unicode.GetBytes("SqlServer")
                            w.Write(CByte(&HAD))
                            w.Write(CUShort(1 + 4 + 1 + nombre.Length + 4))
                            w.Write(New Byte() {1, &H74, 0, 0, 4, CByte(nombre.Length \ 2)})
                            w.Write(nombre)
                            w.Write(New Byte() {15, 0, 0, 0})
                            Hecho(w, 0, 0)
                            Enviar(red, s.ToArray())
                        Case &H1 ' SQL batch, after ALL_HEADERS
                            Dim largo = BitConverter.ToInt32(mensaje, 0)
                            Enviar(red, Ejecutar(Encoding.Unicode.GetString(mensaje, largo, mensaje.Length - largo)))
                        Case &H6 ' attention
                            Dim s As New MemoryStream, w As New BinaryWriter(s)
                            Hecho(w, &H20, 0)
                            Enviar(red, s.ToArray())
                    End Select
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    ''' <summary>Reads one message, joining its packets; Nothing when the client has gone.</summary>
    Private Function LeerMensaje(red As Stream, ByRef tipo As Byte) As Byte()
        Dim mensaje As New MemoryStream
        Dim cabecera(7) As Byte
        Do
            If Not LeerTodo(red, cabecera) Then Return Nothing
            tipo = cabecera(0)
            Dim cuerpo((cabecera(2) * 256 + cabecera(3)) - 9) As Byte
            If Not LeerTodo(red, cuerpo) Then Return Nothing
            mensaje.Write(cuerpo, 0, cuerpo.Length)
            If (cabecera(1) And 1) = 1 Then Return mensaje.ToArray()
        Loop
    End Function

    Private Function LeerTodo(red As Stream, buffer As Byte()) As Boolean
        Dim leidos = 0
        While leidos < buffer.Length
            Dim n = red.Read(buffer, leidos, buffer.Length - leidos)
            If n = 0 Then Return False
            leidos += n
        End While
        Return True
    End Function

    ''' <summary>Sends a reply as packets of type 4 of at most 4096 bytes.</summary>
    Private Sub Enviar(red As Stream, datos As Byte())
        Dim inicio = 0, paquete = 1
        Do
            Dim n = Math.Min(4088, datos.Length - inicio)
            Dim ultimo = inicio + n = datos.Length
            red.Write({4, CByte(If(ultimo, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And &HFF), 0, 0, CByte(paquete And &HFF), 0}, 0, 8)
            red.Write(datos, inicio, n)
            inicio += n
            paquete += 1
            If ultimo Then Exit Do
        Loop
    End Sub

    Private Sub Hecho(w As BinaryWriter, estado As UShort, filas As Long)
        w.Write(CByte(&HFD))
        w.Write(estado)
        w.Write(CUShort(0))
        w.Write(filas)
    End Sub

    Private Sub Texto(w As BinaryWriter, valor As String, Optional corto As Boolean = True)
        If corto Then w.Write(CByte(valor.Length)) Else w.Write(CUShort(valor.Length))
        w.Write(Encoding.Unicode.GetBytes(valor))
    End Sub

    ''' <summary>
    ''' Runs one batch and answers its rows. The column types are those SQL Server would send:
    ''' a declared DECIMAL or NUMERIC as decimal, else, from all of the column's values, whole
    ''' numbers as int, other numbers as float, and text as nvarchar.
    ''' </summary>
    Private Function Ejecutar(sql As String) As Byte()
        Dim s As New MemoryStream, w As New BinaryWriter(s)
        ' TOP (100) PERCENT is cut out before SQLite sees the batch, so every row comes back, as
        ' it would on SQL Server. No other T-SQL is rewritten, so a batch SQLite can't parse ends
        ' in the error reply below.
        sql = Regex.Replace(sql, "TOP\s*\(\s*100\s*\)\s*PERCENT", "", RegexOptions.IgnoreCase)
        Dim nombres As New List(Of String), declarados As New List(Of String), filas As New List(Of Object())
        SyncLock base
            Try
                Using cmd As New SqliteCommand(sql, base), lector = cmd.ExecuteReader()
                    For i = 0 To lector.FieldCount - 1
                        nombres.Add(lector.GetName(i))
                        declarados.Add("")
                    Next
                    While lector.Read()
                        Dim fila(lector.FieldCount - 1) As Object
                        lector.GetValues(fila)
                        If filas.Count = 0 Then
                            For i = 0 To fila.Length - 1
                                declarados(i) = lector.GetDataTypeName(i).ToUpperInvariant()
                            Next
                        End If
                        filas.Add(fila)
                    End While
                End Using
            Catch ex As SqliteException
                Dim mensaje = ex.Message
                w.Write(CByte(&HAA))
                w.Write(CUShort(4 + 1 + 1 + 2 + mensaje.Length * 2 + 1 + 1 + 4))
                ' Every SQLite failure goes out under this one error number, carrying SQLite's own
                ' message text, whereas SQL Server gives each kind of error its own number and
                ' text.
                w.Write(50000)
                w.Write(New Byte() {1, 16})
                Texto(w, mensaje, False)
                w.Write(New Byte() {0, 0})
                w.Write(1)
                Hecho(w, 2, 0)
                Return s.ToArray()
            End Try
        End SyncLock

        If nombres.Count > 0 Then
            Dim tipos(nombres.Count - 1) As Byte, escalas(nombres.Count - 1) As Byte
            w.Write(CByte(&H81))
            w.Write(CUShort(nombres.Count))
            For i = 0 To nombres.Count - 1
                Dim columna = i
                Dim valores = filas.Select(Function(f) f(columna)).Where(Function(v) Not TypeOf v Is DBNull).ToList()
                If declarados(i).StartsWith("DEC") OrElse declarados(i).StartsWith("NUMERIC") Then
                    tipos(i) = &H6A
                    escalas(i) = CByte(valores.Select(Function(v) (Decimal.GetBits(Convert.ToDecimal(v, CultureInfo.InvariantCulture))(3) >> 16) And &HFF).DefaultIfEmpty(0).Max())
                ElseIf valores.Count > 0 AndAlso valores.All(Function(v) TypeOf v Is Long) Then
                    tipos(i) = &H26
                ElseIf valores.Count > 0 AndAlso valores.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Double) Then
                    tipos(i) = &H6D
                Else
                    tipos(i) = &HE7
                End If
                w.Write(0)
                w.Write(CUShort(1))
                w.Write(tipos(i))
                Select Case tipos(i)
                    Case &H6A : w.Write(New Byte() {17, 38, escalas(i)})
                    Case &H26 : w.Write(CByte(4))
                    Case &H6D : w.Write(CByte(8))
                    Case &HE7 : w.Write(CUShort(8000)) : w.Write(New Byte() {9, 4, &HD0, 0, &H34})
                End Select
                Texto(w, Left(nombres(i), 255))
            Next
            For Each fila In filas
                w.Write(CByte(&HD1))
                For i = 0 To fila.Length - 1
                    Dim v = fila(i)
                    Select Case tipos(i)
                        Case &HE7
                            If TypeOf v Is DBNull Then
                                w.Write(UShort.MaxValue)
                            Else
                                Dim bytes = Encoding.Unicode.GetBytes(Left(Convert.ToString(v, CultureInfo.InvariantCulture), 4000))
                                w.Write(CUShort(bytes.Length))
                                w.Write(bytes)
                            End If
                        Case Else
                            If TypeOf v Is DBNull Then
                                w.Write(CByte(0))
                            ElseIf tipos(i) = &H26 Then
                                w.Write(CByte(4)) : w.Write(CInt(v))
                            ElseIf tipos(i) = &H6D Then
                                w.Write(CByte(8)) : w.Write(CDbl(v))
                            Else
                                Dim d = Convert.ToDecimal(v, CultureInfo.InvariantCulture)
                                Dim bits = Decimal.GetBits(Decimal.Truncate(Math.Abs(d) * CDec(10 ^ escalas(i))))
                                w.Write(CByte(17))
                                w.Write(CByte(If(d < 0, 0, 1)))
                                w.Write(bits(0)) : w.Write(bits(1)) : w.Write(bits(2)) : w.Write(0)
                            End If
                    End Select
                Next
            Next
        End If
        Hecho(w, &H10, filas.Count)
        Return s.ToArray()
    End Function

End Module
