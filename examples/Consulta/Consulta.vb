''' <summary>
''' SyveLor's example: connects through the connection file recorded for this application, or through
''' the connection dialog when there is none yet, then prints the rows of the query on the command line.
''' </summary>
Module Consulta

    Function Main(ByVal Args As String()) As Integer
        Dim Acc As New RenvenixAccesoDato With {.RegistroAplicacion = "SyveLor Consulta", .NombreArchivo = "SyveLor.Conexion"}

        If Not Acc.Conectar() Then
            If Not Acc.ConfigurarConexion() OrElse Not Acc.Conectar() Then
                Console.WriteLine("Sin conexion a la base de datos")
                Return 1
            End If
        End If

        For Each Fila As DataRow In Acc.GetTable(String.Join(" ", Args)).Rows
            Console.WriteLine(String.Join(vbTab, Fila.ItemArray))
        Next
        Acc.CerrarConexion()
        Return 0
    End Function

End Module
