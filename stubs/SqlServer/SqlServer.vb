' Stand-in for the point-of-sale SQL Server, which can't be had here. It speaks the TDS that
' Mono's System.Data.SqlClient uses on 127.0.0.1 (TCP 1433, or the port given as argument),
' answers the SQL Server Browser for the instance SQLEXPRESS on UDP 127.0.0.1:1434, and runs each
' statement on one in-memory SQLite database (Mono.Data.Sqlite), rewriting the T-SQL that the
' project sends where SQLite differs. Infocaja.sql beside it (schema and sample data) is loaded at
' each start.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Mono.Data.Sqlite

Module SqlServer
    Private Db As SqliteConnection
    Private ReadOnly Candado As New Object
    Private ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private ReadOnly Fecha As New Regex("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d(\.\d+)?$")

    Sub Main(args() As String)
        Dim puerto As Integer = If(args.Length > 0, CInt(args(0)), 1433)
        For Each t As Type In {GetType(FnGetDate), GetType(FnDateDiff), GetType(FnCharIndex), GetType(FnObjectId), GetType(FnEncrypt), GetType(FnDecrypt), GetType(FnAvgI)}
            SqliteFunction.RegisterFunction(t)
        Next
        ' The database lives only in memory, so every change the project writes is gone when the
        ' process stops, while SQL Server keeps its data on disk.
        Db = New SqliteConnection("Data Source=:memory:")
        Db.Open()
        Dim datos As String = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Infocaja.sql"))
        Ejecuta(Regex.Replace(datos, "(?m)^\s*--.*$", ""), New Dictionary(Of String, Object))

        Dim hiloNavegador As New Thread(Sub() Navegador(puerto)) With {.IsBackground = True}
        hiloNavegador.Start()
        Dim escucha As New TcpListener(IPAddress.Loopback, puerto)
        escucha.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:" & puerto)
        While True
            Dim cliente As TcpClient = escucha.AcceptTcpClient()
            Dim hilo As New Thread(Sub() Atiende(cliente)) With {.IsBackground = True}
            hilo.Start()
        End While
    End Sub

    ' SQL Server Browser: sends the client on to our TCP port.
    Private Sub Navegador(puerto As Integer)
        ' Any request of type 4 or below gets the same answer, the instance SQLEXPRESS on this
        ' port, whatever instance it names. The SQL Server Browser answers with the instances
        ' actually installed.
        Using udp As New UdpClient(New IPEndPoint(IPAddress.Loopback, 1434))
            While True
                Dim remoto As New IPEndPoint(IPAddress.Any, 0)
                Dim pedido As Byte() = udp.Receive(remoto)
                If pedido.Length = 0 OrElse pedido(0) > 4 Then Continue While
                Dim texto As Byte() = Encoding.ASCII.GetBytes("ServerName;" & Environment.MachineName & ";InstanceName;SQLEXPRESS;IsClustered;No;Version;16.0.1000.6;tcp;" & puerto & ";;")
                Dim respuesta As New List(Of Byte) From {5, CByte(texto.Length And 255), CByte(texto.Length >> 8)}
                respuesta.AddRange(texto)
                udp.Send(respuesta.ToArray(), respuesta.Count, remoto)
            End While
        End Using
    End Sub

    Private Sub Atiende(cliente As TcpClient)
        Try
            Using cliente
                Dim s As NetworkStream = cliente.GetStream()
                While True
                    Dim tipo As Integer
                    Dim cuerpo As Byte() = LeeMensaje(s, tipo)
                    If cuerpo Is Nothing Then Exit While
                    Dim w As New Escritor
                    Select Case tipo
                        Case &H12 : w.Prelogin()
                        ' The login is answered as successful without reading the user, password
                        ' or database in it, unlike SQL Server, which checks them.
                        Case &H10 : w.Login()
                        Case &H1 : Responde(w, Encoding.Unicode.GetString(cuerpo, Encabezados(cuerpo), cuerpo.Length - Encabezados(cuerpo)), New Dictionary(Of String, Object))
                        Case &H3 : Rpc(w, cuerpo)
                        Case &H6 : w.Done(&H20, 0)
                        ' Other message types only get an empty DONE. This includes the
                        ' transaction manager requests that SqlClient sends to begin or commit a
                        ' transaction, so transactions do nothing here.
                        Case Else : w.Done(0, 0)
                    End Select
                    w.Envia(s)
                End While
            End Using
        Catch ex As IOException
        Catch ex As SocketException
        End Try
    End Sub

    Private Function LeeMensaje(s As Stream, ByRef tipo As Integer) As Byte()
        Dim cuerpo As New MemoryStream
        Do
            Dim h As Byte() = LeeExacto(s, 8)
            If h Is Nothing Then Return Nothing
            tipo = h(0)
            Dim parte As Byte() = LeeExacto(s, (CInt(h(2)) << 8 Or h(3)) - 8)
            If parte Is Nothing Then Return Nothing
            cuerpo.Write(parte, 0, parte.Length)
            If (h(1) And 1) = 1 Then Return cuerpo.ToArray()
        Loop
    End Function

    Private Function LeeExacto(s As Stream, n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Dim leidos As Integer = 0
        While leidos < n
            Dim r As Integer = s.Read(b, leidos, n - leidos)
            If r <= 0 Then Return Nothing
            leidos += r
        End While
        Return b
    End Function

    ' Length of ALL_HEADERS at the start of a batch or RPC, 0 when there are none.
    Private Function Encabezados(b As Byte()) As Integer
        If b.Length < 4 Then Return 0
        Dim n As Integer = BitConverter.ToInt32(b, 0)
        Return If(n >= 4 AndAlso n <= 1024 AndAlso n <= b.Length, n, 0)
    End Function

    Private Sub Rpc(w As Escritor, b As Byte())
        Dim p As Integer = Encabezados(b)
        Dim largo As Integer = BitConverter.ToUInt16(b, p)
        p += 2
        If largo = &HFFFF Then p += 2 Else p += largo * 2
        p += 2
        Dim valores As New List(Of KeyValuePair(Of String, Object))
        While p < b.Length
            Dim nombre As String = Encoding.Unicode.GetString(b, p + 1, b(p) * 2)
            p += 1 + b(p) * 2 + 1
            valores.Add(New KeyValuePair(Of String, Object)(nombre, LeeValor(b, p)))
        End While
        Dim parametros As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For i As Integer = 2 To valores.Count - 1
            parametros(valores(i).Key) = valores(i).Value
        Next
        Responde(w, CStr(valores(0).Value), parametros)
    End Sub

    ' Reads a parameter's TYPE_INFO and value; dates become SQLite's text form.
    Private Function LeeValor(b As Byte(), ByRef p As Integer) As Object
        Dim tipo As Integer = b(p)
        p += 1
        Select Case tipo
            Case &HE7, &HA7, &HEF, &HAF
                Dim maximo As Integer = BitConverter.ToUInt16(b, p)
                p += 7
                Dim datos As Byte()
                If maximo = &HFFFF Then
                    Dim total As Long = BitConverter.ToInt64(b, p)
                    p += 8
                    If total = -1 Then Return DBNull.Value
                    Dim ms As New MemoryStream
                    Do
                        Dim trozo As Integer = BitConverter.ToInt32(b, p)
                        p += 4
                        If trozo = 0 Then Exit Do
                        ms.Write(b, p, trozo)
                        p += trozo
                    Loop
                    datos = ms.ToArray()
                Else
                    Dim n As Integer = BitConverter.ToUInt16(b, p)
                    p += 2
                    If n = &HFFFF Then Return DBNull.Value
                    datos = New Byte(n - 1) {}
                    Array.Copy(b, p, datos, 0, n)
                    p += n
                End If
                If tipo = &HE7 OrElse tipo = &HEF Then Return Encoding.Unicode.GetString(datos)
                Return Encoding.GetEncoding(1252).GetString(datos)
            Case Else
                ' INTN, BITN, FLTN, DATETIMEN: max length 1, then a 1-byte length and the value.
                p += 1
                Dim n As Integer = b(p)
                p += 1
                Dim v As Object = DBNull.Value
                If n > 0 Then
                    Select Case tipo
                        Case &H6D : v = If(n = 4, CDbl(BitConverter.ToSingle(b, p)), BitConverter.ToDouble(b, p))
                        Case &H6F
                            If n = 4 Then
                                v = Texto(New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(b, p)).AddMinutes(BitConverter.ToUInt16(b, p + 2)))
                            Else
                                v = Texto(New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b, p)).AddMilliseconds(BitConverter.ToUInt32(b, p + 4) * 10 / 3))
                            End If
                        Case Else
                            v = If(n = 1, CLng(b(p)), If(n = 2, CLng(BitConverter.ToInt16(b, p)), If(n = 4, CLng(BitConverter.ToInt32(b, p)), BitConverter.ToInt64(b, p))))
                    End Select
                End If
                p += n
                Return v
        End Select
    End Function

    Friend Function Texto(d As DateTime) As String
        Return d.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
    End Function

    ' Runs a batch and writes its results; an error stops the batch.
    Private Sub Responde(w As Escritor, sql As String, parametros As Dictionary(Of String, Object))
        Try
            SyncLock Candado
                Dim resultados As List(Of Resultado) = Ejecuta(sql, parametros)
                For i As Integer = 0 To resultados.Count - 1
                    w.Resultado(resultados(i), i < resultados.Count - 1)
                Next
                If resultados.Count = 0 Then w.Done(0, 0)
            End SyncLock
        Catch ex As Exception
            Console.WriteLine("Error: " & ex.Message & " in: " & sql)
            w.Error(ex.Message)
        End Try
    End Sub

    Friend Class Resultado
        Public Columnas As List(Of String)
        Public Filas As New List(Of Object())
        Public Cuenta As Integer = -1
    End Class

    Friend Function Ejecuta(sql As String, parametros As Dictionary(Of String, Object)) As List(Of Resultado)
        Dim resultados As New List(Of Resultado)
        For Each sentencia As String In Sentencias(sql)
            resultados.Add(EjecutaUna(sentencia, parametros))
        Next
        Return resultados
    End Function

    Private Function EjecutaUna(sentencia As String, parametros As Dictionary(Of String, Object)) As Resultado
        Dim si As Match = Regex.Match(sentencia, "^\s*IF\s*\(", RegexOptions.IgnoreCase)
        If si.Success Then
            ' Only IF with a parenthesized condition is handled, and what follows runs as a single
            ' statement. There is no ELSE branch as in T-SQL, and text after the condition that
            ' SQLite can't parse fails.
            Dim fin As Integer = Cierra(sentencia, si.Length - 1)
            Dim condicion As String = sentencia.Substring(si.Length, fin - si.Length)
            Dim r As Resultado = EjecutaUna("SELECT CASE WHEN (" & condicion & ") THEN 1 ELSE 0 END", parametros)
            If CLng(r.Filas(0)(0)) = 1 Then Return EjecutaUna(sentencia.Substring(fin + 1), parametros)
            Return New Resultado
        End If
        ' SET statements are skipped, so options such as SET NOCOUNT change nothing here, unlike
        ' SQL Server.
        If Regex.IsMatch(sentencia, "^\s*SET\s", RegexOptions.IgnoreCase) Then Return New Resultado
        Using cmd As New SqliteCommand(Traduce(sentencia), Db)
            For Each par As KeyValuePair(Of String, Object) In parametros
                If Regex.IsMatch(sentencia, Regex.Escape(par.Key) & "\b", RegexOptions.IgnoreCase) Then cmd.Parameters.Add(New SqliteParameter(par.Key, par.Value))
            Next
            Using rd As SqliteDataReader = cmd.ExecuteReader()
                Dim r As New Resultado
                If rd.FieldCount = 0 Then
                    If Regex.IsMatch(sentencia, "^\s*(INSERT|UPDATE|DELETE)\b", RegexOptions.IgnoreCase) Then r.Cuenta = rd.RecordsAffected
                    Return r
                End If
                r.Columnas = New List(Of String)
                For i As Integer = 0 To rd.FieldCount - 1
                    r.Columnas.Add(rd.GetName(i))
                Next
                While rd.Read()
                    Dim fila(rd.FieldCount - 1) As Object
                    For i As Integer = 0 To rd.FieldCount - 1
                        Try
                            fila(i) = rd.GetValue(i)
                        Catch ex As Exception
                            fila(i) = rd.GetString(i)
                        End Try
                    Next
                    r.Filas.Add(fila)
                End While
                r.Cuenta = r.Filas.Count
                Return r
            End Using
        End Using
    End Function

    ' Position of the parenthesis that closes the one at inicio, skipping string literals.
    Private Function Cierra(s As String, inicio As Integer) As Integer
        Dim nivel As Integer = 0
        Dim enTexto As Boolean = False
        For i As Integer = inicio To s.Length - 1
            If s(i) = "'"c Then enTexto = Not enTexto
            If enTexto Then Continue For
            If s(i) = "("c Then nivel += 1
            If s(i) = ")"c Then nivel -= 1
            If nivel = 0 Then Return i
        Next
        Throw New Exception("Incorrect syntax near 'IF'.")
    End Function

    Private Function Sentencias(sql As String) As List(Of String)
        Dim lista As New List(Of String)
        Dim actual As New StringBuilder
        Dim enTexto As Boolean = False
        For Each c As Char In sql
            If c = "'"c Then enTexto = Not enTexto
            If c = ";"c AndAlso Not enTexto Then
                lista.Add(actual.ToString())
                actual.Clear()
            Else
                actual.Append(c)
            End If
        Next
        lista.Add(actual.ToString())
        lista.RemoveAll(Function(x) x.Trim().Length = 0)
        Return lista
    End Function

    ' T-SQL that SQLite writes otherwise, applied outside string literals.
    Private ReadOnly Reglas As String(,) = {
        {"\bDELETE\s+(?!FROM\b)", "DELETE FROM "},
        {"\bINSERT\s+(?!INTO\b)", "INSERT INTO "},
        {"\(\s*max\s*\)", ""},
        {"\bCLUSTERED\b", ""},
        {"\bON\s+\[PRIMARY\]", ""},
        {"\bsysobjects\b", "sqlite_master"},
        {"\bsys\.columns\b", "(SELECT p.name AS Name, m.name AS Object_ID FROM sqlite_master m, pragma_table_info(m.name) p WHERE m.type IN ('table','view'))"},
        {"\bISNULL\s*\(", "IFNULL("},
        {"\bAVG\s*\(", "AVGI("},
        {"\bDATEDIFF\s*\(\s*(\w+)\s*,", "DATEDIFF('$1',"}}

    Private Function Traduce(sql As String) As String
        Dim partes As New List(Of String)
        Dim ultimo As Integer = 0
        For Each m As Match In Regex.Matches(sql, "'(?:[^']|'')*'")
            partes.Add(sql.Substring(ultimo, m.Index - ultimo))
            partes.Add(m.Value)
            ultimo = m.Index + m.Length
        Next
        partes.Add(sql.Substring(ultimo))
        For i As Integer = 0 To partes.Count - 1 Step 2
            Dim c As String = partes(i)
            If i < partes.Count - 1 Then
                c = Regex.Replace(c, "(?<![\w@#])N$", "")
                c = Regex.Replace(c, "\+\s*$", "|| ")
            End If
            If i > 0 Then c = Regex.Replace(c, "^\s*\+", " ||")
            For r As Integer = 0 To Reglas.GetUpperBound(0)
                c = Regex.Replace(c, Reglas(r, 0), Reglas(r, 1), RegexOptions.IgnoreCase)
            Next
            partes(i) = c
        Next
        Return String.Concat(partes)
    End Function

    ' Builds the reply's tokens and sends them in packets of 4096 bytes.
    Private Class Escritor
        Private ReadOnly m As New MemoryStream

        Private Sub B(ParamArray bytes() As Byte)
            m.Write(bytes, 0, bytes.Length)
        End Sub
        Private Sub U16(v As Integer)
            B(CByte(v And 255), CByte((v >> 8) And 255))
        End Sub
        Private Sub Todo(bytes As Byte())
            m.Write(bytes, 0, bytes.Length)
        End Sub
        Private Sub BVarchar(s As String)
            B(CByte(s.Length))
            Todo(Encoding.Unicode.GetBytes(s))
        End Sub

        Public Sub Prelogin()
            B(0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 4, 4, 0, 38, 0, 1, &HFF)
            B(16, 0, 3, &HE8, 0, 0, 2, 0, 0, 0, 0, 0, 0)
        End Sub

        Public Sub Login()
            Dim d As Byte() = Encoding.Unicode.GetBytes("Infocaja")
            B(&HE3)
            U16(3 + d.Length + 12)
            B(1)
            BVarchar("Infocaja")
            BVarchar("master")
            B(&HE3, 8, 0, 7, 5)
            Todo(Collation)
            B(0)
            Dim nombre As String = "SQL Server stand-in"
            B(&HAD)
            U16(1 + 4 + 1 + nombre.Length * 2 + 4)
            B(1, &H74, 0, 0, 4)
            BVarchar(nombre)
            B(16, 0, 3, &HE8)
            B(&HE3)
            U16(1 + 9 + 9)
            B(4)
            BVarchar("4096")
            BVarchar("4096")
            Done(0, 0)
        End Sub

        Public Sub Done(estado As Integer, cuenta As Long)
            B(&HFD)
            U16(estado)
            U16(0)
            Todo(BitConverter.GetBytes(cuenta))
        End Sub

        Public Sub [Error](mensaje As String)
            Dim servidor As String = "SQLEXPRESS"
            B(&HAA)
            U16(4 + 1 + 1 + 2 + mensaje.Length * 2 + 1 + servidor.Length * 2 + 1 + 4)
            ' Every error is reported with number 50000 and severity 16 whatever failed, while SQL
            ' Server gives each kind of error its own number.
            Todo(BitConverter.GetBytes(50000))
            B(1, 16)
            U16(mensaje.Length)
            Todo(Encoding.Unicode.GetBytes(mensaje))
            BVarchar(servidor)
            B(0)
            Todo(BitConverter.GetBytes(1))
            Done(2, 0)
        End Sub

        ' A column's type comes from its values: integers, reals, dates or text.
        Public Sub Resultado(r As SqlServer.Resultado, hayMas As Boolean)
            Dim mas As Integer = If(hayMas, 1, 0)
            If r.Columnas Is Nothing Then
                If r.Cuenta < 0 Then Done(mas, 0) Else Done(mas Or &H10, r.Cuenta)
                Exit Sub
            End If
            Dim tipos(r.Columnas.Count - 1) As Char
            For c As Integer = 0 To r.Columnas.Count - 1
                Dim t As Char = "?"c
                For Each fila As Object() In r.Filas
                    Dim v As Object = fila(c)
                    If v Is Nothing OrElse IsDBNull(v) Then Continue For
                    Dim este As Char
                    If TypeOf v Is Boolean OrElse TypeOf v Is Byte OrElse TypeOf v Is Short OrElse TypeOf v Is Integer Then
                        este = "i"c
                    ElseIf TypeOf v Is Long Then
                        este = If(CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue, "i"c, "l"c)
                    ElseIf TypeOf v Is Double OrElse TypeOf v Is Single OrElse TypeOf v Is Decimal Then
                        este = "f"c
                    ElseIf TypeOf v Is DateTime OrElse (TypeOf v Is String AndAlso Fecha.IsMatch(CStr(v))) Then
                        este = "d"c
                    Else
                        este = "s"c
                    End If
                    If t = "?"c OrElse t = este Then
                        t = este
                    ElseIf "ilf".Contains(t) AndAlso "ilf".Contains(este) Then
                        t = If(t = "f"c OrElse este = "f"c, "f"c, "l"c)
                    Else
                        t = "s"c
                    End If
                Next
                ' A column with no non-null value, including every column of an empty result, goes
                ' as nvarchar, and a column's type is widened from its values. SQL Server instead
                ' sends each column's declared type.
                tipos(c) = If(t = "?"c, "s"c, t)
            Next
            B(&H81)
            U16(r.Columnas.Count)
            For c As Integer = 0 To r.Columnas.Count - 1
                B(0, 0, 0, 0, 9, 0)
                Select Case tipos(c)
                    Case "i"c : B(&H26, 4)
                    Case "l"c : B(&H26, 8)
                    Case "f"c : B(&H6D, 8)
                    Case "d"c : B(&H6F, 8)
                    Case Else
                        B(&HE7, &H40, &H1F)
                        Todo(Collation)
                End Select
                BVarchar(r.Columnas(c))
            Next
            For Each fila As Object() In r.Filas
                B(&HD1)
                For c As Integer = 0 To fila.Length - 1
                    Dim v As Object = fila(c)
                    Dim nulo As Boolean = v Is Nothing OrElse IsDBNull(v)
                    Select Case tipos(c)
                        Case "i"c
                            If nulo Then B(0) Else B(4) : Todo(BitConverter.GetBytes(CInt(v)))
                        Case "l"c
                            If nulo Then B(0) Else B(8) : Todo(BitConverter.GetBytes(CLng(v)))
                        Case "f"c
                            If nulo Then B(0) Else B(8) : Todo(BitConverter.GetBytes(CDbl(v)))
                        Case "d"c
                            If nulo Then
                                B(0)
                            Else
                                Dim d As DateTime = If(TypeOf v Is DateTime, CDate(v), DateTime.Parse(CStr(v), Globalization.CultureInfo.InvariantCulture))
                                B(8)
                                Todo(BitConverter.GetBytes(CInt((d.Date - New DateTime(1900, 1, 1)).TotalDays)))
                                Todo(BitConverter.GetBytes(CUInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 3 / 10))))
                            End If
                        Case Else
                            If nulo Then
                                U16(&HFFFF)
                            Else
                                Dim texto As Byte() = Encoding.Unicode.GetBytes(If(TypeOf v Is DateTime, SqlServer.Texto(CDate(v)), v.ToString()))
                                U16(texto.Length)
                                Todo(texto)
                            End If
                    End Select
                Next
            Next
            Done(mas Or &H10, r.Filas.Count)
        End Sub

        Public Sub Envia(s As Stream)
            Dim datos As Byte() = m.ToArray()
            Dim p As Integer = 0
            Dim id As Integer = 1
            Do
                Dim n As Integer = Math.Min(4096 - 8, datos.Length - p)
                Dim ultimo As Boolean = p + n >= datos.Length
                Dim h As Byte() = {4, CByte(If(ultimo, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 0, CByte(id And 255), 0}
                s.Write(h, 0, 8)
                s.Write(datos, p, n)
                p += n
                id += 1
                If ultimo Then Exit Do
            Loop
        End Sub
    End Class

    ' ---- T-SQL functions that SQLite lacks ----

    <SqliteFunction(Name:="GETDATE", Arguments:=0, FuncType:=FunctionType.Scalar)>
    Public Class FnGetDate
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            ' Gives text to the whole second, while SQL Server's GETDATE returns a datetime that
            ' keeps milliseconds.
            Return Texto(DateTime.Now)
        End Function
    End Class

    ' DATEDIFF counts the boundaries of the date part crossed between the two dates.
    <SqliteFunction(Name:="DATEDIFF", Arguments:=3, FuncType:=FunctionType.Scalar)>
    Public Class FnDateDiff
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            If IsDBNull(args(1)) OrElse IsDBNull(args(2)) OrElse args(1) Is Nothing OrElse args(2) Is Nothing Then Return DBNull.Value
            Dim a As DateTime = DateTime.Parse(args(1).ToString(), Globalization.CultureInfo.InvariantCulture)
            Dim b As DateTime = DateTime.Parse(args(2).ToString(), Globalization.CultureInfo.InvariantCulture)
            ' Only hour, minute and second are recognized, and any other part throws, while SQL
            ' Server also accepts parts such as day, month and year.
            Select Case args(0).ToString().ToLowerInvariant()
                Case "hh", "hour" : Return CLng((Trunca(b, TimeSpan.TicksPerHour) - Trunca(a, TimeSpan.TicksPerHour)).TotalHours)
                Case "mi", "n", "minute" : Return CLng((Trunca(b, TimeSpan.TicksPerMinute) - Trunca(a, TimeSpan.TicksPerMinute)).TotalMinutes)
                Case "ss", "s", "second" : Return CLng((Trunca(b, TimeSpan.TicksPerSecond) - Trunca(a, TimeSpan.TicksPerSecond)).TotalSeconds)
            End Select
            Throw New Exception("DATEDIFF does not recognize the date part " & args(0).ToString())
        End Function
        Private Shared Function Trunca(d As DateTime, t As Long) As DateTime
            Return New DateTime(d.Ticks - d.Ticks Mod t)
        End Function
    End Class

    <SqliteFunction(Name:="CHARINDEX", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Public Class FnCharIndex
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            If IsDBNull(args(0)) OrElse IsDBNull(args(1)) Then Return DBNull.Value
            ' Takes only two arguments, with no start position, and always ignores case. SQL
            ' Server's CHARINDEX accepts a start position and compares as the collation says.
            Return CLng(args(1).ToString().IndexOf(args(0).ToString(), StringComparison.OrdinalIgnoreCase) + 1)
        End Function
    End Class

    ' An object's id is its name here, as sys.columns gives it.
    <SqliteFunction(Name:="OBJECT_ID", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Public Class FnObjectId
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            ' Never returns NULL, even for a name with no object behind it, while SQL Server's
            ' OBJECT_ID gives NULL then and an integer otherwise.
            Return args(0)
        End Function
    End Class

    ' Own scheme: 4 random salt bytes, then the text XORed with SHA-256 blocks of passphrase,
    ' salt and block number; kept as "0x" and hex.
    Private Function Flujo(frase As String, sal As Byte(), n As Integer) As Byte()
        Dim flujoBytes As New List(Of Byte)
        Using sha As SHA256 = SHA256.Create()
            Dim bloque As Integer = 0
            While flujoBytes.Count < n
                Dim entrada As New List(Of Byte)(Encoding.UTF8.GetBytes(frase))
                entrada.AddRange(sal)
                entrada.AddRange(BitConverter.GetBytes(bloque))
                flujoBytes.AddRange(sha.ComputeHash(entrada.ToArray()))
                bloque += 1
            End While
        End Using
        Return flujoBytes.ToArray()
    End Function

    <SqliteFunction(Name:="EncryptByPassPhrase", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Public Class FnEncrypt
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            If IsDBNull(args(0)) OrElse IsDBNull(args(1)) Then Return DBNull.Value
            Dim sal(3) As Byte
            Using rng As RandomNumberGenerator = RandomNumberGenerator.Create()
                rng.GetBytes(sal)
            End Using
            Dim claro As Byte() = Encoding.UTF8.GetBytes(args(1).ToString())
            Dim k As Byte() = Flujo(args(0).ToString(), sal, claro.Length)
            Dim sb As New StringBuilder("0x" & BitConverter.ToString(sal).Replace("-", ""))
            For i As Integer = 0 To claro.Length - 1
                sb.Append((claro(i) Xor k(i)).ToString("X2"))
            Next
            ' Returns hex text in this scheme rather than SQL Server's varbinary format, so values
            ' encrypted by SQL Server can't be decrypted here, nor these there.
            Return sb.ToString()
        End Function
    End Class

    <SqliteFunction(Name:="DecryptByPassPhrase", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Public Class FnDecrypt
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            If IsDBNull(args(0)) OrElse IsDBNull(args(1)) Then Return DBNull.Value
            Dim hex As String = args(1).ToString()
            ' A wrong passphrase is not detected and gives garbled text, not the NULL that SQL
            ' Server's DecryptByPassPhrase returns. The result here is also text rather than
            ' varbinary.
            If Not Regex.IsMatch(hex, "^0x([0-9A-Fa-f]{2}){4,}$") Then Return DBNull.Value
            Dim datos(hex.Length \ 2 - 2) As Byte
            For i As Integer = 0 To datos.Length - 1
                datos(i) = Convert.ToByte(hex.Substring(2 + i * 2, 2), 16)
            Next
            Dim sal As Byte() = datos.Take(4).ToArray()
            Dim k As Byte() = Flujo(args(0).ToString(), sal, datos.Length - 4)
            Dim claro(datos.Length - 5) As Byte
            For i As Integer = 0 To claro.Length - 1
                claro(i) = datos(i + 4) Xor k(i)
            Next
            Return Encoding.UTF8.GetString(claro)
        End Function
    End Class

    ' AVG of integers gives an integer, truncated, as in SQL Server.
    <SqliteFunction(Name:="AVGI", Arguments:=1, FuncType:=FunctionType.Aggregate)>
    Public Class FnAvgI
        Inherits SqliteFunction
        Private Class Suma
            Public Total As Double
            Public Cuantos As Long
            Public Enteros As Boolean = True
        End Class
        Public Overrides Sub [Step](args() As Object, stepNumber As Integer, ByRef contextData As Object)
            If contextData Is Nothing Then contextData = New Suma
            If IsDBNull(args(0)) OrElse args(0) Is Nothing Then Exit Sub
            Dim s As Suma = CType(contextData, Suma)
            s.Total += Convert.ToDouble(args(0))
            s.Cuantos += 1
            If Not (TypeOf args(0) Is Long OrElse TypeOf args(0) Is Integer) Then s.Enteros = False
        End Sub
        Public Overrides Function Final(contextData As Object) As Object
            Dim s As Suma = CType(contextData, Suma)
            If s Is Nothing OrElse s.Cuantos = 0 Then Return DBNull.Value
            If s.Enteros Then Return CLng(Math.Truncate(s.Total / s.Cuantos))
            Return s.Total / s.Cuantos
        End Function
    End Class
End Module
