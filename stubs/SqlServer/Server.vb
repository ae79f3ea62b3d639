' Stand-in for Microsoft SQL Server, for the tests and the example: a TCP server on 127.0.0.1 that speaks
' just enough TDS 7.4 for System.Data.SqlClient 4.9.1 (login, SQL batches, sp_executesql with NVARCHAR
' parameters, transactions) and runs each statement on a SQLite file. It is not SQL Server: no TLS, no
' authentication (any login is taken), no other RPCs, types or T-SQL than RangoComprobante uses. The T-SQL
' rewrites are ISNULL, GETDATE(), CONVERT(VARCHAR(n), x, 103), and + as text concatenation: numeric + is
' not supported.
' Start: SqlServer PORT FILE [SCRIPT.sql ...]
Public Class Server
    Private ReadOnly archivo As String

    ''' <summary>Runs the scripts on the SQLite file; Start then serves it.</summary>
    Public Sub New(archivo As String, ParamArray scripts() As String)
        Me.archivo = archivo
        Using db = Abrir(), cmd = db.CreateCommand()
            For Each s In scripts
                cmd.CommandText = Traducir(File.ReadAllText(s))
                cmd.ExecuteNonQuery()
            Next
        End Using
    End Sub

    Shared Sub Main(args() As String)
        Dim puerto = New Server(args(1), args.Skip(2).ToArray()).Start(CInt(args(0)))
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1," & puerto)
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>Listens on the port (0 takes a free one) and returns it.</summary>
    Public Function Start(puerto As Integer) As Integer
        Dim l As New TcpListener(IPAddress.Loopback, puerto)
        l.Start()
        Dim t As New Thread(Sub()
                                Do
                                    Dim c = l.AcceptTcpClient()
                                    Dim h As New Thread(Sub() Atender(c)) With {.IsBackground = True}
                                    h.Start()
                                Loop
                            End Sub) With {.IsBackground = True}
        t.Start()
        Return CType(l.LocalEndpoint, IPEndPoint).Port
    End Function

    Private Function Abrir() As SqliteConnection
        Dim db As New SqliteConnection("Data Source=" & archivo & ";Pooling=False")
        db.Open()
        Return db
    End Function

    Shared Function Traducir(sql As String) As String
        sql = Regex.Replace(sql, "\bISNULL\(", "IFNULL(", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\bGETDATE\s*\(\)", "datetime('now','localtime')", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\bCONVERT\s*\(\s*VARCHAR\s*\(\d+\)\s*,\s*([\w.]+)\s*,\s*103\s*\)", "strftime('%d/%m/%Y',$1)", RegexOptions.IgnoreCase)
        ' Every + is replaced, including one inside a quoted literal, so 'a+b' reaches SQLite as
        ' 'a||b'. SQL Server leaves literals as written.
        Return sql.Replace("+", "||")
    End Function

    Private Sub Atender(c As TcpClient)
        c.NoDelay = True
        Using s = c.GetStream(), db = Abrir()
            Dim enTx = False
            Try
                Do
                    Dim tipo, estado As Byte
                    Dim m = Leer(s, tipo, estado)
                    Dim r As New Respuesta()
                    If (estado And 8) <> 0 AndAlso enTx Then Ejecutar(db, "ROLLBACK", Nothing, Nothing) : enTx = False
                    Select Case tipo
                        Case &H12 ' PRELOGIN: encryption not supported
                            r.W.Write(New Byte() {1, 0, 6, 0, 1, &HFF, 2})
                        Case &H10 ' LOGIN7
                            r.EnvChange(7, New Byte() {9, 4, &HD0, 0, &H34}, {})
                            Dim prog = Encoding.Unicode.GetBytes("SqlServer")
                            r.W.Write(CByte(&HAD)) : r.W.Write(CShort(10 + prog.Length))
                            r.W.Write(New Byte() {1, &H74, 0, 0, 4, CByte(prog.Length \ 2)})
                            r.W.Write(prog) : r.W.Write(New Byte() {1, 0, 0, 0})
                            r.Done(0, 0)
                        Case &H1 ' SQL batch
                            Dim p = BitConverter.ToInt32(m, 0)
                            Ejecutar(db, Encoding.Unicode.GetString(m, p, m.Length - p), Nothing, r)
                        Case &H3 ' RPC: sp_executesql
                            ' parameter 1 is the statement, 2 the declarations, the rest the values
                            Dim p = BitConverter.ToInt32(m, 0) + 6, i = 0, sql As String = Nothing
                            Dim valores As New Dictionary(Of String, String)
                            While p < m.Length
                                Dim nombre = Encoding.Unicode.GetString(m, p + 1, m(p) * 2)
                                p += 1 + m(p) * 2 + 1 + 8 + 2
                                Dim n = BitConverter.ToUInt16(m, p - 2)
                                Dim v = If(n = &HFFFF, Nothing, Encoding.Unicode.GetString(m, p, n))
                                p += If(n = &HFFFF, 0, n)
                                If i = 0 Then sql = v Else If i > 1 Then valores(nombre) = v
                                i += 1
                            End While
                            Ejecutar(db, sql, valores, r)
                        Case &HE ' transaction manager
                            Dim p = BitConverter.ToInt32(m, 0), op = BitConverter.ToUInt16(m, p)
                            Dim desc = New Byte() {1, 0, 0, 0, 0, 0, 0, 0}
                            If op = 5 Then
                                ' BEGIN IMMEDIATE takes SQLite's write lock on the whole file, so
                                ' no other connection can write while this transaction is open.
                                ' SQL Server locks only what the statements touch.
                                Ejecutar(db, "BEGIN IMMEDIATE", Nothing, Nothing) : enTx = True
                                r.EnvChange(8, desc, {})
                            Else
                                If enTx Then Ejecutar(db, If(op = 7, "COMMIT", "ROLLBACK"), Nothing, Nothing)
                                enTx = False
                                r.EnvChange(If(op = 7, 9, 10), {}, desc)
                            End If
                            r.Done(0, 0)
                    End Select
                    r.Enviar(s)
                Loop
            Catch ex As Exception ' the client has gone
            End Try
        End Using
        c.Dispose()
    End Sub

    ''' <summary>Reads one request, which may span several packets.</summary>
    Private Shared Function Leer(s As Stream, ByRef tipo As Byte, ByRef estado As Byte) As Byte()
        Dim ms As New MemoryStream(), h(7) As Byte
        Do
            s.ReadExactly(h)
            If ms.Length = 0 Then tipo = h(0) : estado = h(1)
            Dim b(h(2) * 256 + h(3) - 9) As Byte
            s.ReadExactly(b)
            ms.Write(b)
        Loop Until (h(1) And 1) = 1
        Return ms.ToArray()
    End Function

    ''' <summary>Runs a statement on SQLite and writes its result, or its error, to r.</summary>
    Private Shared Sub Ejecutar(db As SqliteConnection, sql As String, valores As Dictionary(Of String, String), r As Respuesta)
        Using cmd = db.CreateCommand()
            cmd.CommandText = Traducir(sql)
            If valores IsNot Nothing Then
                For Each kv In valores
                    cmd.Parameters.AddWithValue(kv.Key, If(CObj(kv.Value), DBNull.Value))
                Next
            End If
            If r Is Nothing Then cmd.ExecuteNonQuery() : Return
            Try
                Using rd = cmd.ExecuteReader()
                    Dim filas As New List(Of Object())
                    While rd.Read()
                        Dim f(rd.FieldCount - 1) As Object
                        rd.GetValues(f)
                        filas.Add(f)
                    End While
                    If rd.FieldCount > 0 Then r.Filas(rd, filas)
                    r.Done(&H10, If(rd.FieldCount > 0, filas.Count, Math.Max(rd.RecordsAffected, 0)))
                End Using
            Catch ex As Exception
                ' Every SQLite failure is sent as error 50000 with SQLite's message. SQL Server
                ' sends its own number and text, such as 2627 for a duplicate primary key.
                r.Fallo(50000, ex.Message)
            End Try
        End Using
    End Sub
End Class

''' <summary>A reply's token stream, sent as packets of type 4.</summary>
Class Respuesta
    Private ReadOnly ms As New MemoryStream()
    Public ReadOnly W As New BinaryWriter(ms, Encoding.Unicode)

    Sub EnvChange(tipo As Byte, nuevo() As Byte, viejo() As Byte)
        W.Write(CByte(&HE3)) : W.Write(CShort(3 + nuevo.Length + viejo.Length)) : W.Write(tipo)
        W.Write(CByte(nuevo.Length)) : W.Write(nuevo) : W.Write(CByte(viejo.Length)) : W.Write(viejo)
    End Sub

    Sub Done(estado As Short, filas As Long)
        W.Write(CByte(&HFD)) : W.Write(estado) : W.Write(CShort(0)) : W.Write(filas)
    End Sub

    Sub Fallo(numero As Integer, mensaje As String)
        Dim servidor = "SqlServer"
        W.Write(CByte(&HAA)) : W.Write(CShort(14 + 2 * (mensaje.Length + servidor.Length)))
        W.Write(numero) : W.Write(CByte(1)) : W.Write(CByte(16))
        W.Write(CShort(mensaje.Length)) : W.Write(mensaje.ToCharArray())
        W.Write(CByte(servidor.Length)) : W.Write(servidor.ToCharArray())
        W.Write(CByte(0)) : W.Write(1)
        Done(2, 0)
    End Sub

    ''' <summary>COLMETADATA and ROW tokens; a column's type is taken from its first non-NULL value.</summary>
    Sub Filas(rd As SqliteDataReader, filas As List(Of Object()))
        Dim tipos(rd.FieldCount - 1) As Byte
        W.Write(CByte(&H81)) : W.Write(CShort(rd.FieldCount))
        For i = 0 To rd.FieldCount - 1
            Dim c = i, v = filas.Select(Function(f) f(c)).FirstOrDefault(Function(x) x IsNot DBNull.Value)
            ' The type comes from the values, not the schema. Whole numbers always arrive as
            ' BIGINT (Int64 on the client), and text dates and all-NULL columns arrive as
            ' NVARCHAR. SQL Server sends the declared type, such as int or datetime.
            tipos(i) = If(TypeOf v Is Long, &H26, If(TypeOf v Is Double, &H6D, &HE7))
            W.Write(0) : W.Write(CShort(1)) : W.Write(tipos(i))
            If tipos(i) = &HE7 Then W.Write(CShort(8000)) : W.Write(New Byte() {9, 4, &HD0, 0, &H34}) Else W.Write(CByte(8))
            W.Write(CByte(rd.GetName(i).Length)) : W.Write(rd.GetName(i).ToCharArray())
        Next
        For Each f In filas
            W.Write(CByte(&HD1))
            For i = 0 To f.Length - 1
                If f(i) Is DBNull.Value Then
                    If tipos(i) = &HE7 Then W.Write(&HFFFFUS) Else W.Write(CByte(0))
                ElseIf tipos(i) = &HE7 Then
                    Dim t = Convert.ToString(f(i))
                    W.Write(CUShort(t.Length * 2)) : W.Write(t.ToCharArray())
                Else
                    W.Write(CByte(8))
                    If tipos(i) = &H26 Then W.Write(Convert.ToInt64(f(i))) Else W.Write(Convert.ToDouble(f(i)))
                End If
            Next
        Next
    End Sub

    ''' <summary>Sends the tokens in packets of at most 4096 bytes.</summary>
    Sub Enviar(s As Stream)
        W.Flush()
        Dim datos = ms.ToArray(), p = 0, id As Byte = 1
        Do
            Dim n = Math.Min(4088, datos.Length - p)
            Dim pkt(n + 7) As Byte
            pkt(0) = 4 : pkt(1) = If(p + n = datos.Length, 1, 0)
            pkt(2) = CByte((n + 8) >> 8) : pkt(3) = CByte((n + 8) And &HFF) : pkt(6) = id
            Array.Copy(datos, p, pkt, 8, n)
            s.Write(pkt)
            p += n : id = CByte((id + 1) Mod 256)
        Loop While p < datos.Length
    End Sub
End Class
