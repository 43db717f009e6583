Imports System.Globalization
Imports System.Threading

Public Class SentenciaSQLTest

    <Fact>
    Public Sub InsertYUpdateDesdeFila()
        Dim Cultura As CultureInfo = Thread.CurrentThread.CurrentCulture
        ' Spanish culture uses a decimal comma, so the expected '1234.5' and '2.5' check that
        ' values are formatted independently of culture.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("es-ES")
        Try
            Dim Tabla As New DataTable("Clientes")
            ' Id is auto-increment, so it appears in neither the column list nor the Set clause.
            Tabla.Columns.Add("Id", GetType(Integer)).AutoIncrement = True
            Tabla.Columns.Add("Numero", GetType(Integer))
            Tabla.Columns.Add("Saldo", GetType(Decimal))
            Tabla.Columns.Add("Tasa", GetType(Double))
            Tabla.Columns.Add("Nombre", GetType(String))
            Tabla.Columns.Add("Alta", GetType(Date))
            Tabla.Columns.Add("Activo", GetType(Boolean))
            Tabla.Columns.Add("Nota", GetType(String))
            Dim Fila As DataRow = Tabla.Rows.Add(1, 7, 1234.5D, 2.5, "D'Arco", New Date(2024, 3, 9), True, DBNull.Value)

            Dim Acc As New RenvenixAccesoDato
            ' The expected text shows the value rules: the quote in D'Arco is doubled, the date
            ' becomes 'yyyyMMdd', True becomes 1 and DBNull becomes Null.
            Assert.Equal("Insert Into Clientes (Numero,Saldo,Tasa,Nombre,Alta,Activo,Nota) values (7,1234.5,2.5,'D''Arco','20240309',1,Null)", Acc.GetInsertSQL(Fila))
            Assert.Equal("Update Clientes Set Numero=7,Saldo=1234.5,Tasa=2.5,Nombre='D''Arco',Alta='20240309',Activo=1,Nota=Null", Acc.GetUpdateSQL(Fila))
            Assert.Equal("Select Top 1 Id From Clientes Order By Id Desc", Acc.GetSQLIdentity("Clientes", "Id"))
        Finally
            ' Restored in Finally so a failed assertion cannot leave Spanish culture on the
            ' thread.
            Thread.CurrentThread.CurrentCulture = Cultura
        End Try
    End Sub

End Class
