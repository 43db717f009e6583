''' <summary>
''' Connects RenvenixAccesoDato to a live server with the class's Nombre, BaseDato, Usuario and
''' Clave, using separate values, an OLE DB style connection string, or a connection file. It also
''' opens several readers on one connection. Failures return False while ControlError keeps its
''' default, and escape as exceptions when it is False.
''' </summary>
Public Class ConexionTest

    <Fact>
    Public Sub ConectarConDatos()
        Dim Acc As New RenvenixAccesoDato
        Assert.True(Acc.Conectar(Nombre, BaseDato, Usuario, Clave))
        Assert.Equal({Nombre, BaseDato, Usuario, Clave}, {Acc.Servidor, Acc.BaseDato, Acc.Usuario, Acc.Clave})
        ' The first two characters of VersionSQL are read as the major version, so "16.0" gives
        ' 16, which must exceed 8.
        Assert.True(CInt(Acc.VersionSQL.Substring(0, 2)) > 8)
        Acc.CerrarConexion()
        ' Closing clears the stored server name.
        Assert.Equal("", Acc.Servidor)
    End Sub

    <Fact>
    Public Sub ClaveErronea()
        Assert.False(New RenvenixAccesoDato().Conectar(Nombre, BaseDato, Usuario, "mala"))
        Assert.ThrowsAny(Of Exception)(Function() New RenvenixAccesoDato With {.ControlError = False}.Conectar(Nombre, BaseDato, Usuario, "mala"))
    End Sub

    <Fact>
    Public Sub ConectarConCadena()
        Dim Acc As New RenvenixAccesoDato
        ' The Provider entry of the OLE DB form is accepted, and BaseDato is taken from Initial
        ' Catalog.
        Assert.True(Acc.Conectar("Provider=SQLOLEDB.1;Data Source=" & Nombre & ";Initial Catalog=" & BaseDato & ";User ID=" & Usuario & ";Password=" & Clave))
        Assert.Equal(BaseDato, Acc.BaseDato)
        Acc.CerrarConexion()
    End Sub

    <Fact>
    Public Sub ConectarDesdeArchivo()
        Dim Archivo As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".Conexion")
        ' The file is written without PassConexion and read back below also without it.
        Call New RenvenixAccesoDato With {.ArchivoConexion = Archivo}.GrabarArchivo(Nombre, BaseDato, Usuario, Clave)

        Dim Acc As New RenvenixAccesoDato With {.ArchivoConexion = Archivo}
        Assert.True(Acc.Conectar())
        Assert.Equal(Usuario, Acc.Usuario)
        Acc.CerrarConexion()

        Assert.False(New RenvenixAccesoDato With {.ArchivoConexion = Archivo & ".no"}.Conectar())
        Assert.ThrowsAny(Of Exception)(Function() New RenvenixAccesoDato With {.ArchivoConexion = Archivo & ".no", .ControlError = False}.Conectar())
    End Sub

    <Fact>
    Public Sub VariosLectoresActivos()
        Dim Acc As New RenvenixAccesoDato With {.MultipleActiveDataReader = True}
        Assert.True(Acc.Conectar(Nombre, BaseDato, Usuario, Clave))
        Assert.Contains("MultipleActiveResultSets=True", Acc.GetConnection().ConnectionString)

        Dim Primero As SqlClient.SqlCommand = Acc.GetCommand()
        Primero.CommandText = "Select 1 Union All Select 2"
        Using Lector1 As IDataReader = Primero.ExecuteReader()
            Assert.True(Lector1.Read())
            ' The second command runs while Lector1 is still open, which the connection allows
            ' only with MultipleActiveResultSets.
            Dim Segundo As SqlClient.SqlCommand = Acc.GetCommand()
            Segundo.CommandText = "Select 'dos'"
            Using Lector2 As IDataReader = Segundo.ExecuteReader()
                Assert.True(Lector2.Read())
                Assert.Equal("dos", Lector2.GetString(0))
            End Using
            Assert.True(Lector1.Read())
            Assert.Equal(2, Lector1.GetInt32(0))
        End Using
        Acc.CerrarConexion()
    End Sub

End Class
