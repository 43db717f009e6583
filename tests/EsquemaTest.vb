''' <summary>
''' Creates a table with a named primary key and an index, asserts each existence query true for
''' those names and false for unknown ones, then drops the table.
''' </summary>
Public Class EsquemaTest

    <Fact>
    Public Sub ExistenciaYBorrado()
        Dim Acc As RenvenixAccesoDato = Conectado()
        ' Clears any table left by an earlier run; the result goes unchecked since none may exist.
        Acc.BorrarTabla("esquema")
        Assert.False(Acc.ExisteTabla("esquema"))
        Acc.Ejecutar("Create Table esquema (id int Constraint pk_esquema Primary Key, codigo int); Create Index ix_codigo On esquema (codigo)")

        Assert.True(Acc.ExisteTabla("esquema"))
        Assert.True(Acc.ExisteCampo("esquema", "codigo"))
        Assert.False(Acc.ExisteCampo("esquema", "nombre"))
        Assert.True(Acc.ExisteRestriTabla("esquema", "pk_esquema"))
        Assert.False(Acc.ExisteRestriTabla("esquema", "pk_otra"))
        Assert.True(Acc.ExisteIndice("esquema", "ix_codigo"))
        Assert.False(Acc.ExisteIndice("esquema", "ix_otro"))

        Assert.True(Acc.BorrarTabla("esquema"))
        Assert.False(Acc.ExisteTabla("esquema"))
        Acc.CerrarConexion()
    End Sub

End Class
