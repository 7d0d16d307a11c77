' Stand-in for SQL Server: speaks enough TDS 7.4 for Mono's SqlClient (PRELOGIN without
' encryption, LOGIN7, SQL batches and RPC sp_executesql) and hands the SQL to SQLite, one file
' per catalog in the data folder. It maps only the T-SQL that Movil's SQL uses and SQLite lacks.
' Use: SqlServer <port> <data folder> [<catalog> <script.sql> ...]; with a catalog, that catalog
' is made anew from the scripts (batches separated by GO lines) before it listens on 127.0.0.1.
Module Servidor
    Private carpeta As String
    ' Latin1_General_CI_AS: LCID 0x0409, code page 1252.
    Private ReadOnly collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Sub Main(args As String())
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        carpeta = args(1)
        Directory.CreateDirectory(carpeta)
        If args.Length > 2 Then
            Dim archivo As String = Path.Combine(carpeta, args(2) & ".db")
            File.Delete(archivo)
            Using conn As SqliteConnection = Abre(args(2), SqliteOpenMode.ReadWriteCreate), cmd As SqliteCommand = conn.CreateCommand()
                cmd.CommandText = "PRAGMA journal_mode = WAL"
                cmd.ExecuteNonQuery()
                For Each script As String In args.Skip(3)
                    For Each lote As String In Regex.Split(File.ReadAllText(script), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                        cmd.CommandText = Traduce(lote)
                        cmd.ExecuteNonQuery()
                    Next
                Next
            End Using
        End If
        Dim escucha As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        escucha.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:" & args(0) & ", data in " & carpeta)
        Do
            Dim cliente As TcpClient = escucha.AcceptTcpClient()
            Dim hilo As New Threading.Thread(Sub() Atiende(cliente)) With {.IsBackground = True}
            hilo.Start()
        Loop
    End Sub

    Private Function Abre(catalogo As String, modo As SqliteOpenMode) As SqliteConnection
        Dim conn As New SqliteConnection(New SqliteConnectionStringBuilder With {
            .DataSource = Path.Combine(carpeta, catalogo & ".db"), .Mode = modo, .ForeignKeys = True}.ToString())
        conn.Open()
        ' Returns local time as text in the form yyyy-MM-dd HH:mm:ss.fff. SQL Server's GETDATE
        ' returns a datetime, so columns filled by it come back here as strings.
        conn.CreateFunction("GETDATE", Function() DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff"))
        conn.CreateFunction("CHARINDEX", Function(buscado As String, texto As String) As Object
                                             If buscado Is Nothing OrElse texto Is Nothing Then Return Nothing
                                             Return texto.IndexOf(buscado, StringComparison.OrdinalIgnoreCase) + 1
                                         End Function)
        ' The bytes come out in a different format from SQL Server's own EncryptByPassPhrase
        ' output. Values encrypted by a real server won't decrypt here, and values encrypted here
        ' won't decrypt on a real server.
        conn.CreateFunction(Of String, String, Byte())("EncryptByPassPhrase", AddressOf Cifra)
        conn.CreateFunction(Of String, Byte(), String)("DecryptByPassPhrase", AddressOf Descifra)
        Return conn
    End Function

    ' EncryptByPassPhrase/DecryptByPassPhrase: AES with the SHA-256 of the passphrase as the key
    ' and a random IV ahead of the cipher text.
    Private Function Cifra(frase As String, texto As String) As Byte()
        If frase Is Nothing OrElse texto Is Nothing Then Return Nothing
        Using aes As Aes = Aes.Create()
            aes.Key = SHA256.HashData(Encoding.UTF8.GetBytes(frase))
            Return aes.IV.Concat(aes.EncryptCbc(Encoding.UTF8.GetBytes(texto), aes.IV)).ToArray()
        End Using
    End Function

    Private Function Descifra(frase As String, datos As Byte()) As String
        If frase Is Nothing OrElse datos Is Nothing OrElse datos.Length < 32 Then Return Nothing
        Using aes As Aes = Aes.Create()
            aes.Key = SHA256.HashData(Encoding.UTF8.GetBytes(frase))
            Try
                Return Encoding.UTF8.GetString(aes.DecryptCbc(datos.Skip(16).ToArray(), datos.Take(16).ToArray()))
            Catch ex As CryptographicException
                Return Nothing
            End Try
        End Using
    End Function

    ''' <summary>The T-SQL forms that SQLite lacks; quoted strings pass untouched.</summary>
    Public Function Traduce(sql As String) As String
        Return Regex.Replace(sql, "'(?:[^']|'')*'|\bINSERT\s+(?!INTO\b)|\bDELETE\s+(?!FROM\b)|\bINT\s+IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)|\b\d+(?=[A-Z_])",
            Function(m As Match) As String
                Dim t As String = m.Value.ToUpperInvariant()
                If t.StartsWith("'") Then Return m.Value
                If t.StartsWith("INSERT") Then Return "INSERT INTO "
                If t.StartsWith("DELETE") Then Return "DELETE FROM "
                If t.StartsWith("INT") Then Return "INTEGER"
                Return m.Value & " "
            End Function, RegexOptions.IgnoreCase)
    End Function

    ' ---- TDS ----

    Private Class Sesion
        Public Red As NetworkStream
        Public Tamano As Integer = 4096
        Public Conn As SqliteConnection
    End Class

    Private Sub Atiende(cliente As TcpClient)
        Dim s As New Sesion With {.Red = cliente.GetStream()}
        Try
            Dim tipo As Byte
            Do
                Dim datos As Byte() = LeeMensaje(s.Red, tipo)
                If datos Is Nothing Then Exit Do
                Select Case tipo
                    Case &H12 : Envia(s, Prelogin())
                    Case &H10 : If Not Login(s, datos) Then Exit Do
                    Case &H1 : Envia(s, Ejecuta(s, Encoding.Unicode.GetString(datos, SaltaEncabezados(datos), datos.Length - SaltaEncabezados(datos)), Nothing))
                    Case &H3 : Envia(s, Rpc(s, datos))
                    ' Attention gets a DONE with the attention flag set. Any other request type,
                    ' such as a transaction manager request to begin, commit or roll back, gets
                    ' only an empty DONE and nothing is done for it, unlike SQL Server.
                    Case Else : Envia(s, Done(&HFD, If(tipo = &H6, &H20, 0), 0, 0))
                End Select
            Loop
        Catch ex As IOException
        Finally
            s.Conn?.Dispose()
            cliente.Dispose()
        End Try
    End Sub

    ''' <summary>A whole message: the packets up to the one marked end of message.</summary>
    Private Function LeeMensaje(red As Stream, ByRef tipo As Byte) As Byte()
        Dim datos As New MemoryStream
        Dim h(7) As Byte
        Do
            Try
                red.ReadExactly(h)
            Catch ex As EndOfStreamException
                Return Nothing
            End Try
            tipo = h(0)
            Dim cuerpo((h(2) * 256 + h(3)) - 9) As Byte
            red.ReadExactly(cuerpo)
            datos.Write(cuerpo)
        Loop Until (h(1) And 1) <> 0
        Return datos.ToArray()
    End Function

    ''' <summary>Sends a reply in packets of the negotiated size.</summary>
    Private Sub Envia(s As Sesion, datos As Byte())
        Dim pos As Integer = 0, numero As Integer = 1
        Do
            Dim n As Integer = Math.Min(s.Tamano - 8, datos.Length - pos)
            Dim fin As Byte = If(pos + n >= datos.Length, 1, 0)
            s.Red.Write({&H4, fin, CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 0, CByte(numero And 255), 0})
            s.Red.Write(datos, pos, n)
            pos += n
            numero += 1
        Loop While pos < datos.Length
    End Sub

    Private Function Prelogin() As Byte()
        ' VERSION, ENCRYPTION (2: not supported), INSTOPT, THREADID, MARS; then their data.
        Return {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 4, 4, 0, 38, 0, 1, &HFF,
                11, 0, 12, 56, 0, 0, 2, 0, 0, 0, 0, 0, 0}
    End Function

    ''' <summary>
    ''' Only the catalog is read from LOGIN7; the user name and password are never checked, while
    ''' SQL Server authenticates the login. An empty catalog falls back to master rather than to the
    ''' login's default database.
    ''' </summary>
    Private Function Login(s As Sesion, d As Byte()) As Boolean
        Dim catalogo As String = Encoding.Unicode.GetString(d, BitConverter.ToUInt16(d, 68), 2 * BitConverter.ToUInt16(d, 70))
        If catalogo = "" Then catalogo = "master"
        Dim w As New BinaryWriter(New MemoryStream)
        Try
            s.Conn = Abre(catalogo, SqliteOpenMode.ReadWrite)
        Catch ex As SqliteException
            Errores(w, 4060, "Cannot open database """ & catalogo & """ requested by the login. " & ex.Message)
            w.Write(Done(&HFD, 2, 0, 0))
            Envia(s, CType(w.BaseStream, MemoryStream).ToArray())
            Return False
        End Try
        Dim pedido As Integer = BitConverter.ToInt32(d, 8)
        EnvChange(w, 1, BVarChar(catalogo), BVarChar("master"))
        EnvChange(w, 7, New Byte() {5}.Concat(collation).ToArray(), New Byte() {0})
        Dim nombre As Byte() = BVarChar("SQL Server stand-in")
        w.Write(CByte(&HAD))
        w.Write(CUShort(1 + 4 + nombre.Length + 4))
        w.Write(New Byte() {1, &H74, 0, 0, 4})
        w.Write(nombre)
        w.Write(New Byte() {11, 0, 12, 56})
        EnvChange(w, 4, BVarChar(pedido.ToString()), BVarChar(s.Tamano.ToString()))
        w.Write(Done(&HFD, 0, 0, 0))
        Envia(s, CType(w.BaseStream, MemoryStream).ToArray())
        s.Tamano = pedido
        Return True
    End Function

    Private Function BVarChar(texto As String) As Byte()
        Return {CByte(texto.Length)}.Concat(Encoding.Unicode.GetBytes(texto)).ToArray()
    End Function

    Private Sub EnvChange(w As BinaryWriter, tipo As Byte, nuevo As Byte(), viejo As Byte())
        w.Write(CByte(&HE3))
        w.Write(CUShort(1 + nuevo.Length + viejo.Length))
        w.Write(tipo)
        w.Write(nuevo)
        w.Write(viejo)
    End Sub

    Private Function Done(token As Byte, estado As Integer, comando As Integer, filas As Long) As Byte()
        Return {token}.Concat(BitConverter.GetBytes(CUShort(estado))).Concat(BitConverter.GetBytes(CUShort(comando))).Concat(BitConverter.GetBytes(filas)).ToArray()
    End Function

    Private Sub Errores(w As BinaryWriter, numero As Integer, mensaje As String)
        Dim servidor As Byte() = BVarChar("127.0.0.1")
        w.Write(CByte(&HAA))
        w.Write(CUShort(4 + 1 + 1 + 2 + mensaje.Length * 2 + servidor.Length + 1 + 4))
        w.Write(numero)
        w.Write(CByte(1))
        w.Write(CByte(16))
        w.Write(CUShort(mensaje.Length))
        w.Write(Encoding.Unicode.GetBytes(mensaje))
        w.Write(servidor)
        w.Write(CByte(0))
        w.Write(1)
    End Sub

    Private Function SaltaEncabezados(d As Byte()) As Integer
        Return BitConverter.ToInt32(d, 0)
    End Function

    ''' <summary>RPC sp_executesql: the statement, its declarations, then the typed parameters.</summary>
    Private Function Rpc(s As Sesion, d As Byte()) As Byte()
        Dim r As New BinaryReader(New MemoryStream(d))
        r.BaseStream.Position = SaltaEncabezados(d)
        Dim largo As UShort = r.ReadUInt16()
        If largo = &HFFFF Then r.ReadUInt16() Else r.ReadBytes(largo * 2)
        r.ReadUInt16()
        Dim parametros As New List(Of SqliteParameter)
        Do While r.BaseStream.Position < d.Length
            Dim nombre As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            r.ReadByte()
            parametros.Add(New SqliteParameter(nombre, If(LeeValor(r), DBNull.Value)))
        Loop
        Return Ejecuta(s, CStr(parametros(0).Value), parametros.Skip(2).ToList())
    End Function

    ''' <summary>One parameter's TYPE_INFO and value, as .NET reads it.</summary>
    Private Function LeeValor(r As BinaryReader) As Object
        Dim tipo As Byte = r.ReadByte()
        Select Case tipo
            Case &H26, &H68, &H6D, &H6E, &H6F ' INTN, BITN, FLTN, MONEYN, DATETIMEN
                r.ReadByte()
                Dim n As Byte = r.ReadByte()
                If n = 0 Then Return Nothing
                Dim b As Byte() = r.ReadBytes(n)
                Select Case tipo
                    Case &H26 : Return If(n = 1, b(0), If(n = 2, BitConverter.ToInt16(b), If(n = 4, BitConverter.ToInt32(b), BitConverter.ToInt64(b))))
                    Case &H68 : Return b(0) <> 0
                    Case &H6D : Return If(n = 4, BitConverter.ToSingle(b), BitConverter.ToDouble(b))
                    ' MONEY, and DECIMAL or NUMERIC below, are turned into Double. They lose the
                    ' exact decimal value that SQL Server keeps.
                    Case &H6E : Return If(n = 4, BitConverter.ToInt32(b), (CLng(BitConverter.ToInt32(b)) << 32) Or BitConverter.ToUInt32(b, 4)) / 10000.0
                    Case Else
                        If n = 4 Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(b)).AddMinutes(BitConverter.ToUInt16(b, 2))
                        Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b)).AddMilliseconds(BitConverter.ToUInt32(b, 4) * 10 / 3.0)
                End Select
            Case &H6A, &H6C ' DECIMALN, NUMERICN
                r.ReadBytes(2)
                Dim escala As Byte = r.ReadByte()
                Dim n As Byte = r.ReadByte()
                If n = 0 Then Return Nothing
                Dim signo As Byte = r.ReadByte()
                Dim b(15) As Byte
                r.ReadBytes(n - 1).CopyTo(b, 0)
                Return CDbl(New Decimal(BitConverter.ToInt32(b, 0), BitConverter.ToInt32(b, 4), BitConverter.ToInt32(b, 8), signo = 0, escala))
            Case &HE7, &HA7, &HEF, &HAF, &HA5, &HAD ' NVARCHAR, VARCHAR, NCHAR, CHAR, VARBINARY, BINARY
                Dim maximo As UShort = r.ReadUInt16()
                Dim cotejo As Byte() = If(tipo = &HA5 OrElse tipo = &HAD, Nothing, r.ReadBytes(5))
                Dim b As Byte()
                If maximo = &HFFFF Then ' PLP: total length, then chunks up to a zero one
                    If r.ReadUInt64() = ULong.MaxValue Then Return Nothing
                    Dim todo As New MemoryStream
                    Dim trozo As Integer = r.ReadInt32()
                    Do While trozo > 0
                        todo.Write(r.ReadBytes(trozo))
                        trozo = r.ReadInt32()
                    Loop
                    b = todo.ToArray()
                Else
                    Dim n As UShort = r.ReadUInt16()
                    If n = &HFFFF Then Return Nothing
                    b = r.ReadBytes(n)
                End If
                If cotejo Is Nothing Then Return b
                If tipo = &HE7 OrElse tipo = &HEF Then Return Encoding.Unicode.GetString(b)
                Return Encoding.GetEncoding(1252).GetString(b)
            Case Else
                ' Parameter types outside this list, such as uniqueidentifier, date or datetime2,
                ' are not read here, while SQL Server accepts them.
                Throw New NotSupportedException("Tipo de parámetro TDS no soportado: " & tipo)
        End Select
    End Function

    ''' <summary>Runs the batch and answers its result sets, row counts and errors.</summary>
    Private Function Ejecuta(s As Sesion, sql As String, parametros As List(Of SqliteParameter)) As Byte()
        Dim w As New BinaryWriter(New MemoryStream)
        Dim dentro As Byte = If(parametros Is Nothing, &HFD, &HFF)
        Dim fin As Integer = 0, afectadas As Integer = -1
        Try
            Using cmd As SqliteCommand = s.Conn.CreateCommand()
                cmd.CommandText = Traduce(sql)
                If parametros IsNot Nothing Then cmd.Parameters.AddRange(parametros)
                Using rd As SqliteDataReader = cmd.ExecuteReader()
                    Do
                        If rd.FieldCount > 0 Then w.Write(Done(dentro, &H11, &HC1, Resultado(w, rd)))
                    Loop While rd.NextResult()
                    afectadas = rd.RecordsAffected
                End Using
            End Using
        Catch ex As Exception
            ' Every failure is reported as error 50000 with severity 16 and SQLite's message. Code
            ' that checks SqlException.Number sees only 50000, not SQL Server's own error numbers.
            Errores(w, 50000, ex.Message)
            fin = 2
        End Try
        ' A single row count covers the whole batch, taken from SQLite's RecordsAffected after all
        ' statements. SQL Server sends a count for each statement.
        If afectadas >= 0 Then w.Write(Done(dentro, &H11, 0, afectadas))
        If parametros IsNot Nothing Then
            w.Write(CByte(&H79))
            w.Write(0)
            w.Write(Done(&HFE, fin, 0, 0))
        Else
            w.Write(Done(&HFD, fin, 0, 0))
        End If
        Return CType(w.BaseStream, MemoryStream).ToArray()
    End Function

    ''' <summary>COLMETADATA and ROWs of one result set, typed by the declared column types or,
    ''' for expressions, by the values; gives the number of rows.</summary>
    Private Function Resultado(w As BinaryWriter, rd As SqliteDataReader) As Integer
        Dim declarados(rd.FieldCount - 1) As String
        For i As Integer = 0 To rd.FieldCount - 1
            Try
                declarados(i) = rd.GetDataTypeName(i).ToUpperInvariant()
            Catch ex As InvalidOperationException
                declarados(i) = ""
            End Try
        Next
        Dim filas As New List(Of Object())
        Do While rd.Read()
            Dim f(rd.FieldCount - 1) As Object
            rd.GetValues(f)
            filas.Add(f)
        Loop
        w.Write(CByte(&H81))
        w.Write(CUShort(rd.FieldCount))
        Dim tipos(rd.FieldCount - 1) As Char
        For i As Integer = 0 To rd.FieldCount - 1
            Dim declarado As String = declarados(i), columna As Integer = i
            Dim valores = filas.Select(Function(f) f(columna)).Where(Function(v) Not IsDBNull(v)).ToList()
            ' Columns only ever go out as bit, int, bigint, float, varbinary or nvarchar. DECIMAL,
            ' NUMERIC and MONEY columns arrive as float and dates as strings, where SQL Server
            ' would send decimal, money and datetime types.
            If {"", "INTEGER", "REAL", "TEXT", "BLOB"}.Contains(declarado) Then ' an expression: typed by its values
                declarado = If(valores.Count = 0, "TEXT", If(valores.All(Function(v) TypeOf v Is Byte()), "BINARY",
                    If(valores.All(Function(v) TypeOf v Is Long), "INT", If(valores.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Double), "FLOAT", "TEXT"))))
            End If
            If declarado.Contains("BIT") Then
                tipos(i) = "B"c
            ElseIf declarado.Contains("INT") Then
                tipos(i) = If(valores.All(Function(v) Convert.ToInt64(v) >= Integer.MinValue AndAlso Convert.ToInt64(v) <= Integer.MaxValue), "I"c, "L"c)
            ElseIf {"MONEY", "DEC", "NUM", "FLOAT", "REAL"}.Any(Function(t) declarado.Contains(t)) Then
                tipos(i) = "F"c
            ElseIf declarado.Contains("BINARY") Then
                tipos(i) = "X"c
            Else
                tipos(i) = "S"c
            End If
            w.Write(0)
            w.Write(CUShort(1))
            Select Case tipos(i)
                Case "B"c : w.Write({CByte(&H68), CByte(1)})
                Case "I"c : w.Write({CByte(&H26), CByte(4)})
                Case "L"c : w.Write({CByte(&H26), CByte(8)})
                Case "F"c : w.Write({CByte(&H6D), CByte(8)})
                Case "X"c : w.Write(CByte(&HA5)) : w.Write(CUShort(8000))
                Case Else : w.Write(CByte(&HE7)) : w.Write(CUShort(8000)) : w.Write(collation)
            End Select
            w.Write(BVarChar(rd.GetName(i)))
        Next
        For Each f As Object() In filas
            w.Write(CByte(&HD1))
            For i As Integer = 0 To f.Length - 1
                Dim v As Object = f(i)
                Select Case tipos(i)
                    Case "B"c, "I"c, "L"c, "F"c
                        If IsDBNull(v) Then
                            w.Write(CByte(0))
                        ElseIf tipos(i) = "B"c Then
                            w.Write({CByte(1), CByte(If(Convert.ToInt64(v) <> 0, 1, 0))})
                        ElseIf tipos(i) = "I"c Then
                            w.Write(CByte(4)) : w.Write(Convert.ToInt32(v))
                        ElseIf tipos(i) = "L"c Then
                            w.Write(CByte(8)) : w.Write(Convert.ToInt64(v))
                        Else
                            w.Write(CByte(8)) : w.Write(Convert.ToDouble(v))
                        End If
                    Case Else
                        If IsDBNull(v) Then
                            w.Write(CUShort(&HFFFF))
                        Else
                            Dim b As Byte() = If(tipos(i) = "X"c, CType(v, Byte()), Encoding.Unicode.GetBytes(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)))
                            w.Write(CUShort(b.Length))
                            w.Write(b)
                        End If
                End Select
            Next
        Next
        Return filas.Count
    End Function
End Module
