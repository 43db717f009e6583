''' <summary>
''' Checks that a connection file written with one PassConexion hides every value it holds, yet
''' reads back whole with the same key. Also checks that writing without a file name, or reading a
''' missing file, fails.
''' </summary>
Public Class ArchivoConexionTest

    Private Function NuevoArchivo() As String
        Return Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".Conexion")
    End Function

    <Fact>
    Public Sub GrabarYLeerArchivo()
        Dim Archivo As String = NuevoArchivo()
        Dim Acc As New RenvenixAccesoDato With {.ArchivoConexion = Archivo, .PassConexion = "llave"}
        Assert.True(Acc.GrabarArchivo("servidor1", "base1", "usuario1", "clave1"))

        Dim Texto As String = File.ReadAllText(Archivo)
        For Each Dato As String In {"servidor1", "base1", "usuario1", "clave1", "Data Source"}
            ' Even the "Data Source" keyword must be absent, so the file cannot be a plain
            ' connection string.
            Assert.DoesNotContain(Dato, Texto)
        Next

        Dim Lector As New RenvenixAccesoDato With {.ArchivoConexion = Archivo, .PassConexion = "llave"}
        Assert.True(Lector.LeerArchivo())
        Assert.Equal({"servidor1", "base1", "usuario1", "clave1"}, {Lector.Servidor, Lector.BaseDato, Lector.Usuario, Lector.Clave})

        Dim Otro As New RenvenixAccesoDato With {.ArchivoConexion = Archivo, .PassConexion = "otra"}
        ' A different key may throw or may decode to something else. The test accepts either, as
        ' long as the result is not the real password.
        If Record.Exception(Function() Otro.LeerArchivo()) Is Nothing Then Assert.NotEqual("clave1", Otro.Clave)
    End Sub

    <Fact>
    Public Sub ArchivoVacioOAusente()
        Assert.Throws(Of ApplicationException)(Function() New RenvenixAccesoDato().GrabarArchivo("s", "b", "u", "c"))
        Assert.False(New RenvenixAccesoDato With {.ArchivoConexion = NuevoArchivo()}.LeerArchivo())
    End Sub

End Class
