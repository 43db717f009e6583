' SQL Server stand-in for SyveLor's tests and example; it is not SQL Server. It listens on loopback,
' speaks enough of the TDS protocol (PRELOGIN, LOGIN7, SQL batches, RPC sp_executesql, transaction
' manager requests, MARS session headers) to System.Data.SqlClient and hands every statement on to
' PostgreSQL through Npgsql: one PostgreSQL session for each client connection, opened with the user,
' password and database of the client's login. Every result comes from PostgreSQL.
' Settings: SYVELOR_SQL_PORT (1433), PGHOST (localhost), PGPORT (5432).
Imports System.Globalization
Imports System.Net
Imports System.Net.Sockets
Imports System.Numerics
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Npgsql

Module Programa

    Sub Main()
        Dim Puerto As Integer = CInt(If(Environment.GetEnvironmentVariable("SYVELOR_SQL_PORT"), "1433"))
        Dim Oyente As New TcpListener(IPAddress.Loopback, Puerto)
        Oyente.Start()
        Console.WriteLine("SQL Server stand-in on loopback port " & Puerto)
        Do
            Dim Cliente As New Sesion(Oyente.AcceptTcpClient())
            Call New Thread(AddressOf Cliente.Atender) With {.IsBackground = True}.Start()
        Loop
    End Sub

End Module

''' <summary>
''' One client connection: its TDS messages, per MARS session when MARS is on, and its PostgreSQL session.
''' </summary>
Class Sesion

    Private Const TamPaquete As Integer = 4096
    ' Latin1_General_CI_AS
    Private Shared ReadOnly Colacion As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly Top As New Regex("^\s*select\s+top\s+(\d+)\s+(.*?);?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
    Private Shared ReadOnly Niveles As String() = {"", " ISOLATION LEVEL READ UNCOMMITTED", " ISOLATION LEVEL READ COMMITTED",
                                                   " ISOLATION LEVEL REPEATABLE READ", " ISOLATION LEVEL SERIALIZABLE", " ISOLATION LEVEL REPEATABLE READ"}

    Private ReadOnly Red As NetworkStream
    Private Pg As NpgsqlConnection
    Private Mars, MarsPedido As Boolean
    ' Per MARS session: the message being received, and the sequence numbers sent and received.
    Private ReadOnly Mensajes As New Dictionary(Of Integer, MemoryStream)
    Private ReadOnly Enviados As New Dictionary(Of Integer, Integer)
    Private ReadOnly Recibidos As New Dictionary(Of Integer, Integer)
    Private Transaccion As Long

    Public Sub New(Cliente As TcpClient)
        Red = Cliente.GetStream()
    End Sub

    Public Sub Atender()
        Try
            Do
                Dim Sid As Integer = 0
                If Mars Then
                    Dim Smp As Byte() = Leer(16)
                    Sid = BitConverter.ToUInt16(Smp, 2)
                    If Smp(1) = &H1 Then Enviados(Sid) = 0 : Recibidos(Sid) = 0
                    If Smp(1) <> &H8 Then Continue Do
                    Recibidos(Sid) = BitConverter.ToInt32(Smp, 8)
                    EnviarSmp(Sid, &H2, {})
                End If
                Dim Cabecera As Byte() = Leer(8)
                If Not Mensajes.ContainsKey(Sid) Then Mensajes(Sid) = New MemoryStream()
                Mensajes(Sid).Write(Leer(Cabecera(2) * 256 + Cabecera(3) - 8))
                If (Cabecera(1) And 1) = 0 Then Continue Do
                Dim Mensaje As Byte() = Mensajes(Sid).ToArray()
                Mensajes(Sid).SetLength(0)
                If Not Responder(Sid, Cabecera(0), Mensaje) Then Exit Do
            Loop
        Catch ex As EndOfStreamException
        Catch ex As IOException
        Finally
            Pg?.Dispose()
            Red.Dispose()
        End Try
    End Sub

    Private Function Leer(Cantidad As Integer) As Byte()
        Dim Datos(Cantidad - 1) As Byte
        Red.ReadExactly(Datos)
        Return Datos
    End Function

    ''' <summary>
    ''' Answers one client message; False ends the connection.
    ''' </summary>
    Private Function Responder(Sid As Integer, Tipo As Byte, M As Byte()) As Boolean
        Dim Resp As New MemoryStream()
        Dim W As New BinaryWriter(Resp, Encoding.Unicode)
        Dim Inicio As Integer = If(Tipo = &H1 OrElse Tipo = &H3 OrElse Tipo = &HE, BitConverter.ToInt32(M, 0), 0)
        Select Case Tipo
            Case &H12
                Dim P As Integer = 0
                Do While M(P) <> &HFF
                    If M(P) = 4 Then MarsPedido = M(M(P + 1) * 256 + M(P + 2)) = 1
                    P += 5
                Loop
                ' VERSION, ENCRYPTION (not supported), INSTOPT, MARS
                W.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                                    15, 0, 0, 0, 0, 0, 2, 0, CByte(If(MarsPedido, 1, 0))})
            Case &H10
                ' MARS session headers start after the login.
                Dim Ingreso As Boolean = Ingresar(W, M)
                Enviar(Sid, Resp.ToArray())
                Mars = MarsPedido
                Return Ingreso
            Case &H1
                Ejecutar(W, Encoding.Unicode.GetString(M, Inicio, M.Length - Inicio), New List(Of NpgsqlParameter), &HFD)
            Case &H3
                LlamarRpc(W, M, Inicio)
            Case &HE
                Transaccionar(W, M, Inicio)
            Case &H6
                ' Attention is acknowledged only after the batch before it has run to its end,
                ' because messages are handled one at a time. SQL Server cancels the running batch
                ' instead.
                Done(W, &HFD, &H20, 0, 0)
        End Select
        Enviar(Sid, Resp.ToArray())
        Return True
    End Function

    Private Function Ingresar(W As BinaryWriter, M As Byte()) As Boolean
        Dim Usuario As String = Texto(M, 40)
        Dim Clave(BitConverter.ToUInt16(M, 46) * 2 - 1) As Byte
        For i As Integer = 0 To Clave.Length - 1
            Dim B As Integer = M(BitConverter.ToUInt16(M, 44) + i) Xor &HA5
            Clave(i) = CByte(((B << 4) Or (B >> 4)) And &HFF)
        Next
        Dim BaseDato As String = Texto(M, 68)
        Try
            Pg = New NpgsqlConnection(New NpgsqlConnectionStringBuilder With {
                .Host = If(Environment.GetEnvironmentVariable("PGHOST"), "localhost"),
                .Port = CInt(If(Environment.GetEnvironmentVariable("PGPORT"), "5432")),
                .Username = Usuario, .Password = Encoding.Unicode.GetString(Clave),
                .Database = If(BaseDato = "", Nothing, BaseDato), .Pooling = False}.ConnectionString)
            Pg.Open()
        Catch ex As Exception
            Pg = Nothing
            ' Here the login error carries PostgreSQL's own message after the usual text, unlike
            ' SQL Server, whose message for error 18456 gives no reason.
            ErrorTds(W, 18456, 14, "Login failed for user '" & Usuario & "'. " & ex.Message)
            Done(W, &HFD, &H2, 0, 0)
            Return False
        End Try
        ' These sysobjects and sysindexes views hold only id and name, taken from PostgreSQL's
        ' catalogs, unlike SQL Server's, which have many more columns such as xtype.
        Using Vistas As New NpgsqlCommand("CREATE TEMP VIEW sysobjects AS SELECT c.oid::int AS id, c.relname::text AS name " &
                                          "FROM pg_class c WHERE pg_table_is_visible(c.oid); " &
                                          "CREATE TEMP VIEW sysindexes AS SELECT i.indrelid::int AS id, c.relname::text AS name " &
                                          "FROM pg_index i JOIN pg_class c ON c.oid = i.indexrelid", Pg)
            Vistas.ExecuteNonQuery()
        End Using
        Env(W, 1, BVar(Pg.Database), BVar(""))
        Env(W, 7, BBin(Colacion), BBin({}))
        ' The packet size is fixed at 4096 whatever the login asked for, unlike SQL Server, which
        ' takes the size the client requests.
        Env(W, 4, BVar(CStr(TamPaquete)), BVar(CStr(TamPaquete)))
        Dim Acuse As New MemoryStream()
        Acuse.WriteByte(1)
        Acuse.Write({&H74, 0, 0, 4})
        Acuse.Write(BVar("SyveLor SQL Server stand-in"))
        ' The version in LOGINACK is the PostgreSQL server's major and minor, not a SQL Server
        ' version.
        Acuse.Write({CByte(Pg.PostgreSqlVersion.Major), CByte(Math.Max(0, Pg.PostgreSqlVersion.Minor)), 0, 0})
        W.Write(CByte(&HAD))
        W.Write(CUShort(Acuse.Length))
        W.Write(Acuse.ToArray())
        Done(W, &HFD, 0, 0, 0)
        Return True
    End Function

    Private Shared Function Texto(M As Byte(), Pos As Integer) As String
        Return Encoding.Unicode.GetString(M, BitConverter.ToUInt16(M, Pos), BitConverter.ToUInt16(M, Pos + 2) * 2)
    End Function

    ''' <summary>
    ''' sp_executesql: the statement, the declarations, then the parameters, which Npgsql binds by their @names.
    ''' </summary>
    Private Sub LlamarRpc(W As BinaryWriter, M As Byte(), P As Integer)
        Dim Nombre As Integer = BitConverter.ToUInt16(M, P)
        Dim Proc As String = If(Nombre = &HFFFF, CStr(BitConverter.ToUInt16(M, P + 2)), Encoding.Unicode.GetString(M, P + 2, Nombre * 2))
        P += If(Nombre = &HFFFF, 4, 2 + Nombre * 2) + 2
        Dim Parametros As New List(Of NpgsqlParameter)
        Do While P < M.Length
            Dim NomParam As String = Encoding.Unicode.GetString(M, P + 1, M(P) * 2)
            P += 1 + M(P) * 2 + 1
            Parametros.Add(New NpgsqlParameter(NomParam, LeerValor(M, P)))
        Loop
        ' Only sp_executesql, by name or as procedure ID 10, is served. SQL Server also serves
        ' sp_prepare, sp_execute and the other special procedure IDs, which get error 2812 here.
        If Proc <> "10" AndAlso Not Proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            ErrorTds(W, 2812, 16, "Could not find stored procedure '" & Proc & "'.")
            Done(W, &HFE, &H2, 0, 0)
            Return
        End If
        ' The declarations in the second parameter are skipped, so each parameter's type comes
        ' from the value sent, unlike SQL Server, which uses the declared types.
        Ejecutar(W, CStr(Parametros(0).Value), Parametros.Skip(2).ToList(), &HFE)
    End Sub

    ''' <summary>
    ''' A parameter's TYPE_INFO and value: integers and Unicode text, PLP or not.
    ''' </summary>
    Private Shared Function LeerValor(M As Byte(), ByRef P As Integer) As Object
        Dim Tipo As Byte = M(P)
        Select Case Tipo
            Case &H26
                Dim Largo As Byte = M(P + 2)
                P += 3 + Largo
                Select Case Largo
                    Case 0 : Return DBNull.Value
                    Case 1 : Return CShort(M(P - 1))
                    Case 2 : Return BitConverter.ToInt16(M, P - 2)
                    Case 4 : Return BitConverter.ToInt32(M, P - 4)
                    Case Else : Return BitConverter.ToInt64(M, P - 8)
                End Select
            Case &HE7, &HEF
                Dim Maximo As Integer = BitConverter.ToUInt16(M, P + 1)
                P += 8
                If Maximo <> &HFFFF Then
                    Dim Largo As Integer = BitConverter.ToUInt16(M, P)
                    P += 2
                    If Largo = &HFFFF Then Return DBNull.Value
                    P += Largo
                    Return Encoding.Unicode.GetString(M, P - Largo, Largo)
                End If
                If BitConverter.ToInt64(M, P) = -1 Then P += 8 : Return DBNull.Value
                P += 8
                Dim Valor As New StringBuilder()
                Do
                    Dim Trozo As Integer = BitConverter.ToInt32(M, P)
                    Valor.Append(Encoding.Unicode.GetString(M, P + 4, Trozo))
                    P += 4 + Trozo
                    If Trozo = 0 Then Return Valor.ToString()
                Loop
        End Select
        Throw New NotSupportedException("Parameter type 0x" & Tipo.ToString("X2") & " is not served by the stand-in")
    End Function

    ''' <summary>
    ''' TM_BEGIN_XACT with its isolation level, TM_COMMIT_XACT and TM_ROLLBACK_XACT.
    ''' </summary>
    Private Sub Transaccionar(W As BinaryWriter, M As Byte(), P As Integer)
        Dim Pedido As Integer = BitConverter.ToUInt16(M, P)
        Dim Descriptor As Byte() = BitConverter.GetBytes(Transaccion)
        Try
            Select Case Pedido
                Case 5
                    ' Snapshot (level 5) becomes PostgreSQL's REPEATABLE READ, and PostgreSQL runs
                    ' read uncommitted as read committed, so neither behaves exactly as in SQL
                    ' Server.
                    Comando("BEGIN" & Niveles(M(P + 2)))
                    Transaccion += 1
                    Env(W, 8, BBin(BitConverter.GetBytes(Transaccion)), BBin({}))
                Case 7
                    Comando("COMMIT")
                    Env(W, 9, BBin({}), BBin(Descriptor))
                Case 8
                    Comando("ROLLBACK")
                    Env(W, 10, BBin({}), BBin(Descriptor))
            End Select
            Done(W, &HFD, 0, 0, 0)
        Catch ex As Exception
            ' Here and in Ejecutar, every PostgreSQL error goes out as number 50000, class 16,
            ' whatever its cause, unlike SQL Server's own error numbers.
            ErrorTds(W, 50000, 16, ex.Message)
            Done(W, &HFD, &H2, 0, 0)
        End Try
    End Sub

    Private Sub Comando(Sentencia As String)
        Using Cmd As New NpgsqlCommand(Sentencia, Pg)
            Cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Runs a batch on PostgreSQL and writes each of its results: rows with their DONE, or the count of
    ''' rows affected; PostgreSQL's error as an ERROR token. Select Top N is rewritten to Limit N.
    ''' </summary>
    Private Sub Ejecutar(W As BinaryWriter, Sentencia As String, Parametros As List(Of NpgsqlParameter), Fin As Byte)
        Try
            ' Only a batch that is a single Select Top n statement, with n a plain number, is
            ' rewritten. Any other T-SQL syntax reaches PostgreSQL unchanged and fails there if
            ' PostgreSQL lacks it.
            Using Cmd As New NpgsqlCommand(Top.Replace(Sentencia, "select $2 limit $1"), Pg)
                Cmd.Parameters.AddRange(Parametros.ToArray())
                Using Lector As NpgsqlDataReader = Cmd.ExecuteReader()
                    Dim Afectadas As Integer = 0
                    Do
                        If Lector.FieldCount > 0 Then
                            Done(W, &HFF, &H11, &HC1, Filas(W, Lector))
                        Else
                            Done(W, &HFF, &H11, 0, Math.Max(0, Lector.RecordsAffected) - Afectadas)
                        End If
                        Afectadas = Math.Max(0, Lector.RecordsAffected)
                    Loop While Lector.NextResult()
                End Using
            End Using
            Done(W, Fin, 0, 0, 0)
        Catch ex As Exception
            ErrorTds(W, 50000, 16, ex.Message)
            Done(W, Fin, &H2, 0, 0)
        End Try
    End Sub

    ''' <summary>
    ''' COLMETADATA and ROW tokens for one result; returns its row count. Booleans, integers, floats,
    ''' numerics (precision 38, the largest scale among the rows) and dates keep their types; the rest
    ''' goes as nvarchar(max) text.
    ''' </summary>
    Private Shared Function Filas(W As BinaryWriter, Lector As NpgsqlDataReader) As Integer
        Dim Lista As New List(Of Object())
        Do While Lector.Read()
            Dim Valores(Lector.FieldCount - 1) As Object
            Lector.GetValues(Valores)
            Lista.Add(Valores)
        Loop
        Dim Tipos(Lector.FieldCount - 1) As TypeCode
        Dim Escalas(Lector.FieldCount - 1) As Integer
        W.Write(CByte(&H81))
        W.Write(CUShort(Lector.FieldCount))
        For i As Integer = 0 To Lector.FieldCount - 1
            Tipos(i) = Type.GetTypeCode(Lector.GetFieldType(i))
            W.Write(0)
            W.Write(CUShort(1))
            Select Case Tipos(i)
                Case TypeCode.Boolean : W.Write(New Byte() {&H68, 1})
                Case TypeCode.Int16 : W.Write(New Byte() {&H26, 2})
                Case TypeCode.Int32 : W.Write(New Byte() {&H26, 4})
                Case TypeCode.Int64 : W.Write(New Byte() {&H26, 8})
                Case TypeCode.Single : W.Write(New Byte() {&H6D, 4})
                Case TypeCode.Double : W.Write(New Byte() {&H6D, 8})
                Case TypeCode.DateTime : W.Write(New Byte() {&H6F, 8})
                Case TypeCode.Decimal
                    For Each Fila As Object() In Lista
                        If Not IsDBNull(Fila(i)) Then Escalas(i) = Math.Max(Escalas(i), Decimal.GetBits(CDec(Fila(i)))(3) >> 16 And &HFF)
                    Next
                    W.Write(New Byte() {&H6A, 17, 38, CByte(Escalas(i))})
                Case Else
                    Tipos(i) = TypeCode.String
                    W.Write(CByte(&HE7))
                    W.Write(UShort.MaxValue)
                    W.Write(Colacion)
            End Select
            W.Write(BVar(Lector.GetName(i)))
        Next
        For Each Fila As Object() In Lista
            W.Write(CByte(&HD1))
            For i As Integer = 0 To Fila.Length - 1
                Valor(W, Tipos(i), Escalas(i), Fila(i))
            Next
        Next
        Return Lista.Count
    End Function

    Private Shared Sub Valor(W As BinaryWriter, Tipo As TypeCode, Escala As Integer, V As Object)
        If IsDBNull(V) Then
            If Tipo = TypeCode.String Then W.Write(ULong.MaxValue) Else W.Write(CByte(0))
            Return
        End If
        Select Case Tipo
            Case TypeCode.Boolean : W.Write(CByte(1)) : W.Write(CBool(V))
            Case TypeCode.Int16 : W.Write(CByte(2)) : W.Write(CShort(V))
            Case TypeCode.Int32 : W.Write(CByte(4)) : W.Write(CInt(V))
            Case TypeCode.Int64 : W.Write(CByte(8)) : W.Write(CLng(V))
            Case TypeCode.Single : W.Write(CByte(4)) : W.Write(CSng(V))
            Case TypeCode.Double : W.Write(CByte(8)) : W.Write(CDbl(V))
            Case TypeCode.DateTime
                Dim Fecha As Date = CDate(V)
                W.Write(CByte(8))
                W.Write((Fecha.Date - New Date(1900, 1, 1)).Days)
                ' Times keep only 1/300 s. A time in the last 1/600 s of a day is held at
                ' 25919999: 23:59:59.999 gives 25919999.7, which rounds to 25920000 and is capped
                ' to 23:59:59.997. SQL Server's datetime rolls such a time into the next day
                ' instead.
                W.Write(CUInt(Math.Min(25919999, Math.Round(Fecha.TimeOfDay.Ticks * 300.0 / TimeSpan.TicksPerSecond))))
            Case TypeCode.Decimal
                Dim Magnitud(15) As Byte
                Dim Cifras As Byte() = BigInteger.Parse(Math.Abs(CDec(V)).ToString("F" & Escala, CultureInfo.InvariantCulture).Replace(".", "")).ToByteArray()
                Array.Copy(Cifras, Magnitud, Math.Min(16, Cifras.Length))
                W.Write(CByte(17))
                W.Write(CByte(If(CDec(V) < 0, 0, 1)))
                W.Write(Magnitud)
            Case Else
                Dim Bytes As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(V, CultureInfo.InvariantCulture))
                W.Write(CULng(Bytes.Length))
                If Bytes.Length > 0 Then W.Write(Bytes.Length) : W.Write(Bytes)
                W.Write(0)
        End Select
    End Sub

    Private Shared Function BVar(S As String) As Byte()
        Return BBin(Encoding.Unicode.GetBytes(S), S.Length)
    End Function

    Private Shared Function BBin(B As Byte(), Optional Largo As Integer = -1) As Byte()
        Return New Byte() {CByte(If(Largo < 0, B.Length, Largo))}.Concat(B).ToArray()
    End Function

    Private Shared Sub Env(W As BinaryWriter, Tipo As Byte, Nuevo As Byte(), Viejo As Byte())
        W.Write(CByte(&HE3))
        W.Write(CUShort(1 + Nuevo.Length + Viejo.Length))
        W.Write(Tipo)
        W.Write(Nuevo)
        W.Write(Viejo)
    End Sub

    Private Shared Sub Done(W As BinaryWriter, Token As Byte, Estado As Integer, Comando As Integer, Filas As Long)
        W.Write(Token)
        W.Write(CUShort(Estado))
        W.Write(CUShort(Comando))
        W.Write(Filas)
    End Sub

    Private Shared Sub ErrorTds(W As BinaryWriter, Numero As Integer, Clase As Byte, Mensaje As String)
        Dim Cuerpo As New MemoryStream()
        Dim C As New BinaryWriter(Cuerpo, Encoding.Unicode)
        C.Write(Numero)
        C.Write(New Byte() {1, Clase})
        C.Write(CUShort(Mensaje.Length))
        C.Write(Encoding.Unicode.GetBytes(Mensaje))
        C.Write(BVar("SyveLor"))
        C.Write(BVar(""))
        C.Write(1)
        W.Write(CByte(&HAA))
        W.Write(CUShort(Cuerpo.Length))
        W.Write(Cuerpo.ToArray())
    End Sub

    ''' <summary>
    ''' A tabular result in TDS packets, each in an SMP DATA packet when MARS is on.
    ''' </summary>
    Private Sub Enviar(Sid As Integer, Datos As Byte())
        Dim Pos As Integer = 0
        Do
            Dim Trozo As Integer = Math.Min(TamPaquete - 8, Datos.Length - Pos)
            Dim Paquete As Byte() = New Byte() {4, CByte(If(Pos + Trozo = Datos.Length, 1, 0)), CByte((Trozo + 8) >> 8), CByte((Trozo + 8) And &HFF), 0, 0, 1, 0}.
                Concat(Datos.Skip(Pos).Take(Trozo)).ToArray()
            If Mars Then
                Enviados(Sid) += 1
                EnviarSmp(Sid, &H8, Paquete)
            Else
                Red.Write(Paquete)
            End If
            Pos += Trozo
        Loop While Pos < Datos.Length
    End Sub

    ''' <summary>
    ''' SMP header: the receive window always lets the client send four more packets.
    ''' </summary>
    Private Sub EnviarSmp(Sid As Integer, Banderas As Byte, Datos As Byte())
        Dim Smp As New MemoryStream()
        Dim S As New BinaryWriter(Smp)
        S.Write(New Byte() {&H53, Banderas})
        S.Write(CUShort(Sid))
        S.Write(16 + Datos.Length)
        S.Write(Enviados(Sid))
        S.Write(Recibidos(Sid) + 4)
        S.Write(Datos)
        Red.Write(Smp.ToArray())
    End Sub

End Class
