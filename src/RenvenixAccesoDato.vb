Imports System.Data.SqlClient
Imports Renvenix2010
Imports System.IO
Imports System.Threading

''' <summary>
''' Keeps a single SqlConnection and an optional SqlTransaction in fields, and every command helper
''' below uses them. Conectar sets up the connection first. GetCommand then builds commands bound to
''' it, and the query helpers run those commands, optionally behind a one-at-a-time gate.
''' </summary>
Public Class RenvenixAccesoDato
    ''' <summary>
    ''' Fto is used by GetMaxNumero (CTLng) and FormatValue (NumSQL) to convert numeric values.
    ''' </summary>
    Private Fto As New RenvenixFormato


    ''' <summary>
    ''' Only ParseCxString reads this setting; it decides whether a missing Provider segment is
    ''' prefixed to a connection string.
    ''' </summary>
    Enum TIPO_PROVEEDOR
        tpSQLClient = 1
        tpSQLOLEDB = 2
    End Enum
    ''' <summary>
    ''' Fallback key for GrabarArchivo, LeerArchivo and ConfigurarConexion when PassConexion has not
    ''' been set. The same key must be used to write and to read a file.
    ''' </summary>
    Private Const PassCon As String = "YOUR_CONNECTION_FILE_KEY"

    ''' <summary>
    ''' When set, VerificarConexion reopens the connection with MultipleActiveResultSets on servers
    ''' whose major version is above 8. In that case ParseConexion also switches ControlConcurrencia
    ''' off.
    ''' </summary>
    Private mvarMultipleActiveDataReader As Boolean
    ''' <summary>
    ''' When True, InicioPermiso blocks until the gate event is signalled, so GetTable, GetTableReg
    ''' and Ejecutar run one at a time.
    ''' </summary>
    Private mvarControlConcurrencia As Boolean

    ''' <summary>
    ''' The event starts unsignalled. VerificarConexion and CerrarConexion signal it through
    ''' FinPermiso, so the first InicioPermiso after connecting does not block. Each WaitOne
    ''' consumes the signal again.
    ''' </summary>
    Private mvarPermiso As New AutoResetEvent(False)

    Private mvarConexion As SqlConnection
    Private mvarTrans As SqlTransaction
    Private mvarPedirAccesoDato As Boolean
    ''' <summary>
    ''' Seconds. Copied into each command by GetCommand, so a change affects only commands created
    ''' afterwards.
    ''' </summary>
    Private mvarCommandTimeout As Integer = 60

    ''' <summary>
    ''' Path of the encrypted connection file. When empty, Conectar() tries to fill it from the
    ''' registry.
    ''' </summary>
    Private mvarArchivoConexion As String = ""
    Private mvarRegApNombre As String = ""
    Private mvarNombreArchivo As String = ""
    ''' <summary>
    ''' Last connection string set by LeerArchivo or a Conectar overload, before the Provider
    ''' segment is stripped.
    ''' </summary>
    Private mvarStrConexion As String = ""
    ''' <summary>
    ''' The server, database, user and password fields are filled by GrabarArchivo or LeerArchivo.
    ''' The matching properties return them only while no SqlConnection object exists.
    ''' </summary>
    Private mvarServidor As String = ""
    Private mvarBaseDato As String = ""
    Private mvarUsuario As String = ""
    Private mvarClave As String = ""
    ''' <summary>
    ''' Appended as Application Name to every connection string by ParseConexion.
    ''' </summary>
    Private mvarApNombre As String = "VS2010"

    Private mvarPassConexion As String = ""

    ''' <summary>
    ''' With the default True, the Conectar overloads, ConfigurarConexion and VerificarConexion
    ''' swallow errors and return False. With False they rethrow wrapped. The query helpers always
    ''' rethrow.
    ''' </summary>
    Private mvarControlError As Boolean = True
    Private mvarCxProveedor As TIPO_PROVEEDOR = TIPO_PROVEEDOR.tpSQLClient

    Public Property ProveedorConexion() As TIPO_PROVEEDOR
        Get
            Return mvarCxProveedor
        End Get
        Set(ByVal Value As TIPO_PROVEEDOR)
            mvarCxProveedor = Value
        End Set
    End Property

    Public WriteOnly Property PedirAccesoDato() As Boolean
        Set(ByVal Value As Boolean)
            mvarPedirAccesoDato = Value
        End Set
    End Property

    Public WriteOnly Property SetCommandTimeout() As Integer
        Set(ByVal Value As Integer)
            mvarCommandTimeout = Value
        End Set
    End Property

    Public Property ControlError() As Boolean
        Get
            Return mvarControlError
        End Get
        Set(ByVal Value As Boolean)
            mvarControlError = Value
        End Set
    End Property

    Public Property ControlConcurrencia() As Boolean
        Get
            Return mvarControlConcurrencia
        End Get
        Set(ByVal Value As Boolean)
            mvarControlConcurrencia = Value
        End Set
    End Property

    Public Property MultipleActiveDataReader() As Boolean
        Get
            Return mvarMultipleActiveDataReader
        End Get
        Set(ByVal Value As Boolean)
            mvarMultipleActiveDataReader = Value
        End Set
    End Property


    Public WriteOnly Property PassConexion() As String
        Set(ByVal Value As String)
            mvarPassConexion = Value
        End Set
    End Property

    Public Property ArchivoConexion() As String
        Get
            Return mvarArchivoConexion
        End Get
        Set(ByVal Value As String)
            mvarArchivoConexion = Value
        End Set
    End Property
    Public Property NombreArchivo() As String
        Get
            Return mvarNombreArchivo
        End Get
        Set(ByVal Value As String)
            mvarNombreArchivo = Value
        End Set
    End Property
    Public Property AplicacionNombre() As String
        Get
            Return mvarApNombre
        End Get
        Set(ByVal Value As String)
            mvarApNombre = Value
        End Set
    End Property

    Public Property RegistroAplicacion() As String
        Get
            Return mvarRegApNombre
        End Get
        Set(ByVal Value As String)
            mvarRegApNombre = Value
        End Set
    End Property

    ''' <summary>
    ''' Requires a SqlConnection created by a successful Conectar. After CerrarConexion the field is
    ''' Nothing.
    ''' </summary>
    Public ReadOnly Property VersionSQL() As String
        Get
            Return mvarConexion.ServerVersion
        End Get
    End Property

    ''' <summary>
    ''' Builds an OLE DB style connection string from the four values, encrypts it with the
    ''' connection key and writes it to ArchivoConexion. Returns True or throws; it never returns
    ''' False.
    ''' </summary>
    Public Function GrabarArchivo(ByVal Servidor As String, ByVal BaseDato As String, ByVal Usuario As String, ByVal Clave As String) As Boolean
        Dim Tmp As String
        Dim Encriptar As New RenvenixEncriptar
        Dim ArchivoDest As FileStream = Nothing
        Dim BW As BinaryWriter

        GrabarArchivo = False

        Try
            ' Fails before anything is cached when no target path has been given.
            If mvarArchivoConexion.Trim = "" Then Throw New ApplicationException("Falta Especificar Ruta de Archivo de Conexion a BD")

            ' The cached parts are updated before the write, so they keep the arguments even if
            ' the write fails.
            mvarServidor = Servidor
            mvarBaseDato = BaseDato
            mvarUsuario = Usuario
            mvarClave = Clave

            If mvarPassConexion = "" Then
                mvarPassConexion = PassCon
            End If

            ' The key order matches what LeerArchivo searches for. Data Source comes last and
            ' still ends with a semicolon.
            Tmp = "Provider=SQLOLEDB.1;Password=" & Clave & ";Persist Security Info=True;" & _
                             "User ID=" & Usuario & ";" & _
                             "Initial Catalog=" & BaseDato & ";" & _
                             "Data Source=" & Servidor & ";"


            Tmp = Encriptar.EncriptarRenvenix(Tmp, mvarPassConexion, True)


            ' FileMode.Create replaces any existing file completely.
            ArchivoDest = New FileStream(mvarArchivoConexion, FileMode.Create)
            BW = New BinaryWriter(ArchivoDest)
            ' BinaryWriter.Write(String) puts a length prefix before the text. LeerArchivo later
            ' keeps only the characters 0-9 and A-F from the line it reads.
            BW.Write(Tmp)

            GrabarArchivo = True

        Catch ex As Exception
            Throw New ApplicationException("", ex)
        Finally
            ' Closing the stream here releases the file on both success and failure.
            If Not IsNothing(ArchivoDest) Then ArchivoDest.Close()
        End Try

    End Function

    ''' <summary>
    ''' Decrypts the connection file and splits the result into server, user, password and database.
    ''' Returns False when the file is missing or decrypts to an empty string, and throws, wrapped,
    ''' on read or decryption errors.
    ''' </summary>
    Public Function LeerArchivo() As Boolean
        Dim ArchivoDest As FileStream = Nothing
        Dim Tmp As String
        Dim Encriptar As New RenvenixEncriptar
        Dim y, z As Integer

        ' Everything is reset first, so a missing file leaves empty values rather than those from
        ' an earlier call.
        LeerArchivo = False
        mvarStrConexion = ""

        Try
            If mvarPassConexion = "" Then
                mvarPassConexion = PassCon
            End If

            mvarServidor = ""
            mvarBaseDato = ""
            mvarUsuario = ""
            mvarClave = ""


            If File.Exists(mvarArchivoConexion) Then


                ArchivoDest = New FileStream(mvarArchivoConexion, _
                                      FileMode.Open, _
                                      FileAccess.Read, _
                                      FileShare.Read)

                Dim BR As New StreamReader(ArchivoDest)
                ' Only the first line is used; SacarCarASCII removes line breaks and anything
                ' outside 0-9 and A-F before decryption.
                Tmp = BR.ReadLine()
                Tmp = SacarCarASCII(Tmp)
                mvarStrConexion = Encriptar.DesEncriptarRenvenix(Tmp, mvarPassConexion, True)
            End If

            ' Each key is located with a case-sensitive search. Skipping the key name plus the
            ' equals sign gives the start of the value, which runs to the next semicolon. For
            ' example, in "...;Data Source=SRV1;" y lands on S, z on the final semicolon, and Mid
            ' returns "SRV1".
            If mvarStrConexion.Trim <> "" Then
                y = InStr(1, mvarStrConexion, "Data Source", vbBinaryCompare)
                If y > 0 Then
                    y += Len("Data Source") + 1
                    z = InStr(y, mvarStrConexion, ";", vbBinaryCompare)
                    If z = 0 Then z = Len(mvarStrConexion)
                    If z > y Then
                        mvarServidor = Mid(mvarStrConexion, y, z - y)
                    End If
                End If

                ' Unlike Data Source, these keys have no fallback when no semicolon follows the
                ' value, so the field then stays empty.
                y = InStr(1, mvarStrConexion, "User ID", vbBinaryCompare)
                If y > 0 Then
                    y += Len("User ID") + 1
                    z = InStr(y, mvarStrConexion, ";", vbBinaryCompare)
                    If z > y Then
                        mvarUsuario = Mid(mvarStrConexion, y, z - y)
                    End If
                End If

                ' The first occurrence of "Password" is taken.
                y = InStr(1, mvarStrConexion, "Password", vbBinaryCompare)
                If y > 0 Then
                    y += Len("Password") + 1
                    z = InStr(y, mvarStrConexion, ";", vbBinaryCompare)
                    If z > y Then
                        mvarClave = Mid(mvarStrConexion, y, z - y)
                    End If
                End If


                y = InStr(1, mvarStrConexion, "Initial Catalog", vbBinaryCompare)
                If y > 0 Then
                    y += Len("Initial Catalog") + 1
                    z = InStr(y, mvarStrConexion, ";", vbBinaryCompare)
                    If z > y Then
                        mvarBaseDato = Mid(mvarStrConexion, y, z - y)
                    End If
                End If

                ' True as soon as the decrypted string is non-empty, even if none of the four keys
                ' was found.
                LeerArchivo = True
            End If

        Catch ex As Exception
            Throw New Exception("", ex)
        Finally
            If Not IsNothing(ArchivoDest) Then ArchivoDest.Close()
        End Try
    End Function
    ''' <summary>
    ''' Fills the file path from the registry, but only when no path is set yet and a registry
    ''' application name is given. Errors are ignored, which leaves the path empty, so LeerArchivo
    ''' then finds no file and returns False.
    ''' </summary>
    Private Sub LeerRutaArchivoConexion()
        Dim RegP As RenvenixRegistro = Nothing
        Dim vNomRuta As String = ""

        If Trim(mvarArchivoConexion) <> "" Then Exit Sub
        If Trim(mvarRegApNombre) = "" Then Exit Sub

        Try
            RegP = New RenvenixRegistro()
            RegP.RegistroAplicacion = mvarRegApNombre


            ' Reads the value "Ruta UDL" from the "Acceso a Datos" section into vNomRuta; this is
            ' the same location GrabarRutaArchivoConexion writes.
            RegP.LeerRegApl("Acceso a Datos", "Ruta UDL", vNomRuta, True, "")

            If Trim(vNomRuta) <> "" Then
                mvarArchivoConexion = vNomRuta
            End If
        Catch ex As Exception

        Finally
            RegP = Nothing
        End Try


    End Sub

    ''' <summary>
    ''' Stores the current file path under the same registry value LeerRutaArchivoConexion reads, so
    ''' a later Conectar() finds the file without being given a path. Unlike the read, failures here
    ''' are rethrown.
    ''' </summary>
    Private Sub GrabarRutaArchivoConexion()
        Dim RegP As RenvenixRegistro = Nothing
        Dim vNomRuta As String = ""

        If Trim(mvarArchivoConexion) = "" Then Exit Sub
        If Trim(mvarRegApNombre) = "" Then Exit Sub

        Try
            RegP = New RenvenixRegistro()
            RegP.RegistroAplicacion = mvarRegApNombre
            RegP.GrabarRegApl("Acceso a Datos", "Ruta UDL", mvarArchivoConexion, True)
        Catch ex As Exception
            Throw New ApplicationException("", ex)
        Finally
            RegP = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Trims, drops CRLF pairs, then keeps only the characters 0-9 and upper-case A-F, in order.
    ''' For example " 0a Z1F" gives "01F": the lower-case a is dropped because the comparison is
    ''' binary.
    ''' </summary>
    Private Function SacarCarASCII(ByVal sDato As String) As String
        Dim sCar As String = ""
        Dim i As Long

        sDato = Trim(Replace(sDato, vbCrLf, ""))

        For i = 1 To Len(sDato)
            If InStr(1, "0123456789ABCDEF", Mid(sDato, i, 1), vbBinaryCompare) Then
                sCar = sCar & Mid(sDato, i, 1)
            End If
        Next
        SacarCarASCII = sCar

    End Function

    ''' <summary>
    ''' Uses the same string layout as GrabarArchivo but neither writes nor reads the file. The
    ''' string is stored before it is verified, so it stays even when the connection fails.
    ''' </summary>
    Public Function Conectar(ByVal Servidor As String, ByVal BaseDato As String, ByVal Usuario As String, ByVal Clave As String) As Boolean
        Conectar = False

        Try
            mvarStrConexion = "Provider=SQLOLEDB.1;Password=" & Clave & ";Persist Security Info=True;" & _
                                        "User ID=" & Usuario & ";" & _
                                        "Initial Catalog=" & BaseDato & ";" & _
                                        "Data Source=" & Servidor & ";"


            Conectar = VerificarConexion(mvarStrConexion)

        Catch ex As Exception
            If Not mvarControlError Then Throw New ApplicationException("", ex)
        End Try
    End Function

    ''' <summary>
    ''' The string may carry a Provider segment, since ParseConexion removes it before SqlConnection
    ''' sees it.
    ''' </summary>
    Public Function Conectar(ByVal Conexion As String) As Boolean
        Conectar = False

        Try
            mvarStrConexion = Conexion

            Conectar = VerificarConexion(Conexion)

        Catch ex As Exception
            If Not mvarControlError Then Throw New ApplicationException("", ex)
        End Try

    End Function

    ''' <summary>
    ''' The order matters: resolve the path from the registry, load and decrypt the file, then open.
    ''' A missing or empty file returns False when ControlError is True.
    ''' </summary>
    Public Function Conectar() As Boolean


        Conectar = False

        Try
            LeerRutaArchivoConexion()

            If Not LeerArchivo() Then
                ' This exception is caught by the Catch below and wrapped again.
                If Not mvarControlError Then Throw New Exception("Falta Archivo de Conexion o Archivo No Valido")
                Exit Function
            End If

            Conectar = VerificarConexion(mvarStrConexion)

        Catch ex As Exception
            If Not mvarControlError Then Throw New Exception("", ex)
        End Try

    End Function

    ''' <summary>
    ''' Shows the modal configuration form with the current key, path and file name. Only when the
    ''' form reports bConfigurar does it take back the chosen path and save it to the registry. It
    ''' does not connect.
    ''' </summary>
    Public Function ConfigurarConexion() As Boolean
        Dim Conf As frmAccDatEnc

        ConfigurarConexion = False

        Try
            If mvarPassConexion = "" Then
                mvarPassConexion = PassCon
            End If

            Conf = New frmAccDatEnc()
            Conf.sPassConexion = mvarPassConexion
            Conf.sArchivoConexion = mvarArchivoConexion
            Conf.sNombreArchivo = mvarNombreArchivo

            Conf.ShowDialog()

            If Conf.bConfigurar Then
                mvarArchivoConexion = Conf.sArchivoConexion
                GrabarRutaArchivoConexion()
                ConfigurarConexion = True
            End If

        Catch ex As Exception
            If Not mvarControlError Then Throw New ApplicationException("", ex)
        End Try
    End Function

    ''' <summary>
    ''' Reuses the existing SqlConnection object when there is one, closing it first. It opens once
    ''' without MARS to read ServerVersion, then reopens with MARS if needed.
    ''' </summary>
    Private Function VerificarConexion(ByVal Conexion As String) As Boolean
        VerificarConexion = False

        Try
            ' Signals the gate so a fresh connection never starts with the gate closed.
            FinPermiso()

            If IsNothing(mvarConexion) Then
                mvarConexion = New SqlConnection()
            Else
                If mvarConexion.State = ConnectionState.Open Then mvarConexion.Close()
            End If
            ' The transaction reference is dropped because the connection it belonged to was just
            ' closed.
            mvarTrans = Nothing

            mvarConexion.ConnectionString = ParseConexion(Conexion, True)
            mvarConexion.Open()

            If mvarMultipleActiveDataReader Then
                ' ServerVersion has the form "##.##.####", so the first two characters are the
                ' major version. "10.50.1600" gives 10 and reopens with MARS, while "08.00.2039"
                ' gives 8 and keeps the first connection.
                If CInt(mvarConexion.ServerVersion.Substring(0, 2)) > 8 Then
                    mvarConexion.Close()
                    mvarConexion.ConnectionString = ParseConexion(Conexion, False)
                    mvarConexion.Open()
                End If
            End If

            VerificarConexion = True

        Catch ex As Exception
            If Not mvarControlError Then Throw New Exception("", ex)
        End Try
    End Function

    ''' <summary>
    ''' Removes the first Provider segment through its semicolon and then appends Application Name
    ''' and Pooling=false. MARS is added only on the second, non-initial pass. For
    ''' "Provider=SQLOLEDB.1;Password=p;..." x is 1 and y is 20, Tmp1 is empty, and Tmp2 starts at
    ''' "Password=p".
    ''' </summary>
    Private Function ParseConexion(ByVal Conexion As String, ByVal ConInicial As Boolean) As String
        Dim x, y As Integer, Cx As String

        Cx = Trim(Conexion)

        x = InStr(1, Cx, "Provider", vbBinaryCompare)
        If x > 0 Then
            y = InStr(x, Cx, ";", vbBinaryCompare)
            If y = 0 Then
                y = Len(Cx)
            End If

            If y > x Then
                Dim Tmp1, Tmp2 As String

                Tmp1 = ""
                ' Keeps whatever came before Provider when it is not the first key.
                If x > 1 Then
                    Tmp1 = Mid(Cx, 1, x - 1)
                End If
                Tmp2 = ""
                If y > 1 Then
                    Tmp2 = Mid(Cx, y + 1)
                End If

                Cx = Tmp1 & Tmp2
            End If
        End If

        ' Makes sure a separator precedes the appended keys.
        If Mid(Cx, Len(Cx), 1) <> ";" Then Cx = Cx & ";"
        ' Pooling=false means every Close ends the physical connection instead of returning it to
        ' a pool.
        Cx = Cx & "Application Name=" & mvarApNombre & ";Pooling=false;"

        If ConInicial = False Then
            If mvarMultipleActiveDataReader Then
                Cx = Cx & "MultipleActiveResultSets=True;"
                ' With MARS on, commands may overlap on the connection, so the gate is switched
                ' off.
                mvarControlConcurrencia = False
            End If

        End If

        ParseConexion = Cx

    End Function

    ''' <summary>
    ''' Prefixes "Provider=SQLOLEDB.1;" only when the provider type is tpSQLOLEDB and the string has
    ''' no Provider key. Otherwise the string is returned unchanged.
    ''' </summary>
    Private Function ParseCxString(ByVal Conexion As String) As String
        Dim CxStr As String
        Dim Buscar As Integer

        CxStr = Conexion
        If mvarCxProveedor = TIPO_PROVEEDOR.tpSQLOLEDB Then
            Buscar = InStr(1, CxStr, "Provider", vbBinaryCompare)
            If Buscar = 0 Then
                CxStr = "Provider=SQLOLEDB.1;" & CxStr
            End If
        End If

        ParseCxString = CxStr
    End Function

    ''' <summary>
    ''' Signals the gate, closes, clears the connection's pool and drops the object, ignoring any
    ''' error. Afterwards Servidor and BaseDato fall back to the cached file values, and
    ''' GetConnection and VersionSQL need a new Conectar.
    ''' </summary>
    Public Sub CerrarConexion()
        Try
            FinPermiso()

            If Not IsNothing(mvarConexion) Then
                If mvarConexion.State = ConnectionState.Open Then mvarConexion.Close()
                SqlConnection.ClearPool(mvarConexion)
            End If

        Catch ex As Exception

        End Try

        mvarConexion = Nothing
    End Sub

    ''' <summary>
    ''' Requires a connection object from Conectar. Open=True reopens a closed connection and
    ''' forgets the transaction, since a reopened connection cannot carry it. When a transaction
    ''' exists its own Connection is returned.
    ''' </summary>
    Public Function GetConnection(Optional ByVal Open As Boolean = False) As SqlConnection

        If Open Then
            If mvarConexion.State <> ConnectionState.Open Then
                mvarConexion.Open()
                mvarTrans = Nothing
            End If
        End If


        If mvarTrans Is Nothing Then
            Return mvarConexion
        Else
            Return mvarTrans.Connection
        End If

    End Function

    ''' <summary>
    ''' The current transaction, or Nothing, is always attached. SqlClient refuses to run a command
    ''' on a connection with a pending local transaction unless the command carries that
    ''' transaction.
    ''' </summary>
    Public Function GetCommand() As SqlCommand
        Dim Comando As New SqlCommand

        Comando.Connection = GetConnection(False)
        Comando.CommandTimeout = mvarCommandTimeout
        Comando.Transaction = mvarTrans

        Return Comando
    End Function

    ''' <summary>
    ''' Returns the first result set of the statement as a DataTable. The gate is taken before the
    ''' command is built and released in Finally even on error. A statement that returns no result
    ''' set fails at Tables(0) and is rethrown wrapped.
    ''' </summary>
    Public Function GetTable(ByVal Sentencia As String) As DataTable

        Dim DB As New DataSet
        Dim Comando As SqlCommand
        Dim DA As New SqlDataAdapter

        Try
            InicioPermiso()

            Comando = GetCommand()
            Comando.CommandText = Sentencia

            DA.SelectCommand = Comando
            DA.Fill(DB)

            GetTable = DB.Tables(0)

        Catch ex As Exception

            Throw New Exception("", ex)


        Finally
            DB = Nothing
            DA = Nothing
            Comando = Nothing

            FinPermiso()
        End Try

    End Function

    ''' <summary>
    ''' Like GetTable, but Table is assigned and True returned only when at least one row came back.
    ''' With zero rows the caller's Table is left untouched.
    ''' </summary>
    Public Function GetTableReg(ByVal Sentencia As String, ByRef Table As DataTable) As Boolean

        Dim DB As New DataSet
        Dim Comando As SqlCommand
        Dim DA As New SqlDataAdapter

        GetTableReg = False
        Try
            InicioPermiso()

            Comando = GetCommand()
            Comando.CommandText = Sentencia

            DA.SelectCommand = Comando
            DA.Fill(DB)


            If DB.Tables(0).Rows.Count > 0 Then
                Table = DB.Tables(0)
                GetTableReg = True
            End If

        Catch ex As Exception

            Throw New Exception("", ex)


        Finally
            DB = Nothing
            DA = Nothing
            Comando = Nothing

            FinPermiso()
        End Try

    End Function

    ''' <summary>
    ''' Does nothing while ControlConcurrencia is False; otherwise waits for the event and consumes
    ''' its signal.
    ''' </summary>
    Private Sub InicioPermiso()
        If mvarControlConcurrencia = False Then Exit Sub
        mvarPermiso.WaitOne()
    End Sub

    ''' <summary>
    ''' Signals unconditionally, so the event can already be open when ControlConcurrencia is
    ''' switched on later.
    ''' </summary>
    Private Sub FinPermiso()
        mvarPermiso.Set()

    End Sub

    ''' <summary>
    ''' Builds an INSERT from the row's table name, skipping AutoIncrement and ReadOnly columns.
    ''' Both loops apply the same filter, so names and values line up. For example, Id
    ''' auto-increment, Nombre "O'Hara" and Activo True give "Insert Into Clientes (Nombre,Activo)
    ''' values ('O''Hara',1)".
    ''' </summary>
    Public Function GetInsertSQL(ByVal Fila As DataRow) As String
        Dim X As Integer
        Dim Campos, Table As String

        Campos = ""

        Table = "Insert Into " & Fila.Table.TableName & " ("

        For X = 0 To Fila.Table.Columns.Count - 1
            If Not Fila.Table.Columns(X).AutoIncrement And Not Fila.Table.Columns(X).ReadOnly Then
                Campos = Campos & Fila.Table.Columns(X).ColumnName & ","
            End If
        Next

        ' Strips the trailing comma. At least one writable column is required, because Remove on
        ' an empty string throws.
        Campos = Campos.Remove(Campos.Length - 1, 1)

        Table = Table & Campos & ") values ("
        Campos = ""

        For X = 0 To Fila.Table.Columns.Count - 1
            If Not Fila.Table.Columns(X).AutoIncrement And Not Fila.Table.Columns(X).ReadOnly Then
                Campos = Campos & FormatValue(Fila(X), Fila.Table.Columns(X).ColumnName) & ","
            End If
        Next

        Campos = Campos.Remove(Campos.Length - 1, 1)

        Table = Table & Campos & ")"
        GetInsertSQL = Table
    End Function

    ''' <summary>
    ''' Produces only the SET list with no WHERE clause, for example "Update Clientes Set
    ''' Nombre='Ana',Activo=1". The caller appends the row filter.
    ''' </summary>
    Public Function GetUpdateSQL(ByVal Fila As DataRow) As String
        Dim X As Integer
        Dim Campos, Table As String

        Campos = ""
        Table = "Update " & Fila.Table.TableName & " Set "

        For X = 0 To Fila.Table.Columns.Count - 1
            If Not Fila.Table.Columns(X).AutoIncrement And Not Fila.Table.Columns(X).ReadOnly Then
                Campos = Campos & Fila.Table.Columns(X).ColumnName & "=" _
                       & FormatValue(Fila(X), Fila.Table.Columns(X).ColumnName) & ","
            End If
        Next

        Campos = Campos.Remove(Campos.Length - 1, 1)

        GetUpdateSQL = Table & Campos
    End Function

    ''' <summary>
    ''' Returns the query text only. For example, Tabla "Pedidos" and IdCampo "Id" give "Select Top
    ''' 1 Id From Pedidos Order By Id Desc".
    ''' </summary>
    Public Function GetSQLIdentity(ByVal Tabla As String, ByVal IdCampo As String) As String
        Dim Campos As String
        Campos = "Select Top 1 " & IdCampo & " From " & Tabla & " Order By " & IdCampo & " Desc"

        Return Campos
    End Function

    ''' <summary>
    ''' Returns the next number as MAX+1, optionally filtered, raised to at least Inicio. For
    ''' example, a max of 41 gives 42, but with Inicio 100 it returns 100. With no return type
    ''' declared, the Long comes back as Object.
    ''' </summary>
    Public Function GetMaxNumero(ByVal Tabla As String, ByVal IdCampo As String, Optional Filtro As String = "", Optional Inicio As Integer = 1)

        Dim Comando As SqlCommand
        Dim X As Long

        Comando = GetCommand()
        Comando.CommandText = "Select Max(" & IdCampo & ") + 1 From " & Tabla
        Comando.CommandText &= IIf(Filtro <> "", " Where " & Filtro, "")

        X = Fto.CTLng(Comando.ExecuteScalar())

        If X < Inicio Then X = Inicio

        Return X

    End Function

    ''' <summary>
    ''' Turns a value into SQL literal text. Integers go through CStr, fractional numbers through
    ''' Fto.NumSQL, text is quoted with single quotes doubled, and Booleans become 1 or 0.
    ''' </summary>
    Private Function FormatValue(ByVal Value As Object, ByVal Campo As String) As String
        Dim Resp As String = ""


        Select Case VarType(Value)
            Case VariantType.Integer, VariantType.Long, VariantType.Byte, VariantType.Short
                Resp = CStr(Value)
            Case VariantType.Currency, VariantType.Decimal, VariantType.Single, VariantType.Double
                Resp = Fto.NumSQL(Value)
            Case VariantType.String, VariantType.Char
                Resp = "'" & Replace(Value, "'", "''") & "'"
            ' Dates become 'yyyyMMdd' with the time part dropped. Year 1, the default DateTime
            ' value, is written as '19000101' instead.
            Case VariantType.Date
                If Year(Value) = 1 Then
                    Resp = "'19000101'"
                Else
                    Resp = "'" & Format(Year(Value), "0000") + Format(Month(Value), "00") & Format(Day(Value), "00") & "'"
                End If
            Case VariantType.Boolean
                Resp = IIf(Value, "1", "0")
            ' DBNull values in a DataRow report VariantType.Null and become the SQL keyword Null.
            Case VariantType.Null
                Resp = "Null"
            ' Byte arrays become a parameter name such as "@Foto"; the caller must add a parameter
            ' of that name to the command.
            Case VariantType.Array Or VariantType.Byte
                Resp = "@" & Campo


            Case Else
                ' Nothing becomes an empty string literal; any other unmatched type throws.
                If IsNothing(Value) Then
                    Resp = "''"
                Else
                    Throw New Exception("No se ha encontrado un tipo de datos adecuado para el Valor")
                End If
        End Select

        Return Resp

    End Function

    ''' <summary>
    ''' Runs a statement behind the gate. With Identity True it returns the first column of the
    ''' first row, so the statement should end with a SELECT of the new key. Otherwise it returns
    ''' the affected row count.
    ''' </summary>
    Public Function Ejecutar(ByVal Sentencia As String, Optional ByVal Identity As Boolean = False) As Integer

        Dim Resp As Integer = 0
        Dim Comando As SqlCommand


        Try
            InicioPermiso()
            Comando = GetCommand()
            Comando.CommandText = Sentencia

            If Identity Then
                Resp = Comando.ExecuteScalar
            Else
                Resp = Comando.ExecuteNonQuery()
            End If

        Catch ex As Exception
            Throw New Exception("", ex)
        Finally
            Comando = Nothing
            FinPermiso()
        End Try


        Return Resp

    End Function

    ''' <summary>
    ''' Starts a ReadUncommitted transaction only when none is active; returns False otherwise, so
    ''' nested callers share the outer one. Requires an open connection.
    ''' </summary>
    Public Function IniTrans() As Boolean
        If mvarTrans Is Nothing Then
            mvarTrans = mvarConexion.BeginTransaction(IsolationLevel.ReadUncommitted)
            Return True
        End If
        Return False
    End Function

    Public Function GetTrans() As SqlTransaction
        Return mvarTrans

    End Function

    ''' <summary>
    ''' Commits by default, or rolls back when Confirmar is False. The reference is cleared in both
    ''' cases so the next IniTrans starts a new transaction.
    ''' </summary>
    Public Sub FinTrans(Optional ByVal Confirmar As Boolean = True)

        If Not IsNothing(mvarTrans) Then
            If Confirmar Then
                mvarTrans.Commit()
            Else
                mvarTrans.Rollback()
            End If
        End If
        mvarTrans = Nothing

    End Sub

    ''' <summary>
    ''' ExecuteScalar returns Nothing when no row matches, so any non-null value means the column
    ''' exists. Null arguments become empty strings, which match nothing. Matching is by table name
    ''' only, in any schema.
    ''' </summary>
    Public Function ExisteCampo(ByVal Tabla As String, ByVal Campo As String) As Boolean
        Dim Comando As SqlCommand
        Dim dato
        ExisteCampo = False

        Comando = GetCommand()

        Comando.CommandText = "Select Column_Name From Information_Schema.Columns Where Table_Name = @Tabla And Column_Name = @Campo"
        Comando.Parameters.AddWithValue("@Tabla", If(Tabla, ""))
        Comando.Parameters.AddWithValue("@Campo", If(Campo, ""))

        dato = Comando.ExecuteScalar

        If Not IsNothing(dato) Then
            ExisteCampo = True
        End If

    End Function

    ''' <summary>
    ''' Same pattern as ExisteCampo, against Information_Schema.Tables.
    ''' </summary>
    Public Function ExisteTabla(ByVal Tabla As String) As Boolean
        Dim Comando As SqlCommand
        Dim dato
        ExisteTabla = False

        Comando = GetCommand()

        Comando.CommandText = "Select Table_Name From Information_Schema.Tables Where Table_Name = @Tabla"
        Comando.Parameters.AddWithValue("@Tabla", If(Tabla, ""))

        dato = Comando.ExecuteScalar

        If Not IsNothing(dato) Then
            ExisteTabla = True
        End If

    End Function
    ''' <summary>
    ''' Same pattern as ExisteCampo, matching the constraint name within the named table.
    ''' </summary>
    Public Function ExisteRestriTabla(ByVal Tabla As String, ByVal Restriccion As String) As Boolean
        Dim Comando As SqlCommand
        Dim dato
        ExisteRestriTabla = False

        Comando = GetCommand()

        Comando.CommandText = "Select Constraint_Name from Information_Schema.Table_Constraints " & _
                              "where Table_Name = @Tabla And Constraint_Name = @Restriccion"
        Comando.Parameters.AddWithValue("@Tabla", If(Tabla, ""))
        Comando.Parameters.AddWithValue("@Restriccion", If(Restriccion, ""))

        dato = Comando.ExecuteScalar

        If Not IsNothing(dato) Then
            ExisteRestriTabla = True
        End If

    End Function

    ''' <summary>
    ''' Uses the sysindexes and sysobjects views: the index must be named NomIndice and belong to
    ''' the object named Tabla.
    ''' </summary>
    Public Function ExisteIndice(ByVal Tabla As String, ByVal NomIndice As String) As Boolean
        Dim Comando As SqlCommand
        Dim dato
        ExisteIndice = False

        Comando = GetCommand()

        Comando.CommandText = "SELECT * FROM Sysindexes Where name = @NomIndice And Id=(Select id From Sysobjects Where name=@Tabla)"
        Comando.Parameters.AddWithValue("@NomIndice", If(NomIndice, ""))
        Comando.Parameters.AddWithValue("@Tabla", If(Tabla, ""))

        dato = Comando.ExecuteScalar

        If Not IsNothing(dato) Then
            ExisteIndice = True
        End If

    End Function

    ''' <summary>
    ''' A missing table is not an error. The method returns True without dropping anything, and it
    ''' returns False only by throwing.
    ''' </summary>
    Public Function BorrarTabla(ByVal Tabla As String) As Boolean
        Dim Comando As SqlCommand

        BorrarTabla = False

        Try
            If ExisteTabla(Tabla) Then
                Comando = GetCommand()

                Comando.CommandText = "DROP TABLE " & Tabla

                Comando.ExecuteNonQuery()
            End If

            BorrarTabla = True

        Catch ex As Exception
            Throw New Exception("", ex)
        End Try


    End Function


    ''' <summary>
    ''' Prefers the live connection's DataSource and falls back to the value cached by GrabarArchivo
    ''' or LeerArchivo.
    ''' </summary>
    Public ReadOnly Property Servidor() As String
        Get
            If Not IsNothing(mvarConexion) Then
                Return mvarConexion.DataSource
            Else
                Return mvarServidor
            End If
        End Get
    End Property

    Public ReadOnly Property BaseDato() As String
        Get
            If Not IsNothing(mvarConexion) Then
                Return mvarConexion.Database
            Else
                Return mvarBaseDato
            End If
        End Get
    End Property
    ''' <summary>
    ''' Reads the value after "User ID=" from the live connection string, up to the next semicolon.
    ''' When no semicolon follows, Substring throws and the empty result is returned instead.
    ''' </summary>
    Public ReadOnly Property Usuario() As String
        Get
            Dim Resp As String = ""
            Dim x, y As Integer

            If Not IsNothing(mvarConexion) Then
                Try


                    x = mvarConexion.ConnectionString.IndexOf("User ID=")
                    If x > -1 Then
                        x += Len("User ID=")
                        y = mvarConexion.ConnectionString.IndexOf(";", x)
                        Resp = mvarConexion.ConnectionString.Substring(x, y - x)
                    End If
                Catch ex As Exception

                End Try
                Return Resp
            Else
                Return mvarUsuario
            End If
        End Get

    End Property

    ''' <summary>
    ''' Same extraction as Usuario, for "Password=". The strings built by Conectar and GrabarArchivo
    ''' include Persist Security Info=True, which keeps the password in ConnectionString after Open.
    ''' </summary>
    Public ReadOnly Property Clave() As String
        Get
            Dim Resp As String = ""
            Dim x, y As Integer

            If Not IsNothing(mvarConexion) Then
                Try


                    x = mvarConexion.ConnectionString.IndexOf("Password=")
                    If x > -1 Then
                        x += Len("Password=")
                        y = mvarConexion.ConnectionString.IndexOf(";", x)
                        Resp = mvarConexion.ConnectionString.Substring(x, y - x)
                    End If
                Catch ex As Exception

                End Try
                Return Resp
            Else
                Return mvarClave
            End If
        End Get

    End Property


End Class
