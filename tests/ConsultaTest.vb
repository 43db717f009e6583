''' <summary>
''' Exercises queries, statements, numbering and transactions on a live connection. Each test drops
''' and recreates its own table so that a run starts clean.
''' </summary>
Public Class ConsultaTest

    <Fact>
    Public Sub ConsultarEjecutarYNumerar()
        Dim Acc As RenvenixAccesoDato = Conectado()
        Acc.BorrarTabla("consulta")
        Acc.Ejecutar("Create Table consulta (id serial primary key, nombre varchar(40), saldo numeric(12,2), alta timestamp, activo boolean, grupo int)")
        Dim Tabla As DataTable = Nothing
        Assert.False(Acc.GetTableReg("Select * From consulta", Tabla))
        ' On an empty table GetMaxNumero gives the number passed last, here 5.
        Assert.Equal(5, Acc.GetMaxNumero("consulta", "id", "", 5))

        Assert.Equal(2, Acc.Ejecutar("Insert Into consulta (nombre, saldo, alta, activo, grupo) Values ('Ana', 10.5, '2024-03-09 10:30:00', true, 1), ('Luis', null, null, false, 2)"))
        ' With True, Ejecutar returns the batch's result instead of the row count: lastval() is 3
        ' after the third insert.
        Assert.Equal(3, Acc.Ejecutar("Insert Into consulta (nombre, grupo) Values ('Eva', 1); Select lastval()", True))

        Acc.ControlConcurrencia = True
        Assert.True(Acc.GetTableReg("Select * From consulta Order By id", Tabla))
        Assert.Equal(3, Tabla.Rows.Count)
        Dim Ana As DataRow = Tabla.Rows(0)
        Assert.Equal({1, "Ana", 10.5D, New Date(2024, 3, 9, 10, 30, 0), True}, {Ana("id"), Ana("nombre"), Ana("saldo"), Ana("alta"), Ana("activo")})
        Assert.True(IsDBNull(Tabla.Rows(1)("saldo")))
        ' GetSQLIdentity builds a query whose first cell is the last id given, here 3.
        Assert.Equal(3, Acc.GetTable(Acc.GetSQLIdentity("consulta", "id")).Rows(0)(0))

        ' With ids 1 to 3 the next number is 4. With the filter only Luis (id 2) counts, giving 3.
        Assert.Equal(4, Acc.GetMaxNumero("consulta", "id"))
        Assert.Equal(3, Acc.GetMaxNumero("consulta", "id", "grupo = 2"))
        Assert.Equal(2, Acc.Ejecutar("Update consulta Set grupo = 3 Where grupo = 1"))
        Assert.ThrowsAny(Of Exception)(Function() Acc.GetTable("Select * From no_existe"))
        Acc.BorrarTabla("consulta")
        Acc.CerrarConexion()
    End Sub

    <Fact>
    Public Sub Transacciones()
        Dim Acc As RenvenixAccesoDato = Conectado()
        Acc.BorrarTabla("transaccion")
        Acc.Ejecutar("Create Table transaccion (id int)")
        Acc.SetCommandTimeout = 5

        Assert.True(Acc.IniTrans())
        ' A second IniTrans while one is open returns False.
        Assert.False(Acc.IniTrans())
        Assert.Same(Acc.GetTrans(), Acc.GetCommand().Transaction)
        Assert.Same(Acc.GetTrans().Connection, Acc.GetConnection())
        Assert.Equal(5, Acc.GetCommand().CommandTimeout)
        Acc.Ejecutar("Insert Into transaccion Values (1)")
        ' FinTrans(False) undoes the first insert, so after the commit below the table holds only
        ' the 2.
        Acc.FinTrans(False)
        Assert.Null(Acc.GetTrans())

        Acc.IniTrans()
        Acc.Ejecutar("Insert Into transaccion Values (2)")
        Acc.FinTrans(True)
        Assert.Equal(2, Acc.GetTable("Select id From transaccion").Rows(0)(0))
        Assert.Equal(1, Acc.GetTable("Select Count(*) From transaccion").Rows(0)(0))

        Acc.IniTrans()
        ' Closing with a transaction open and reconnecting must leave the committed row, so the
        ' count is still one.
        Acc.CerrarConexion()
        Acc.Conectar(Nombre, BaseDato, Usuario, Clave)
        Assert.Equal(1, Acc.GetTable("Select Count(*) From transaccion").Rows(0)(0))
        Acc.BorrarTabla("transaccion")
        Acc.CerrarConexion()
    End Sub

End Class
