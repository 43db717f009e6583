Imports System.Windows.Forms

Public Class DialogoTest

    ''' <summary>
    ''' Under Xvfb: the dialog opens on a file with an old server, the server is changed, the browse
    ''' dialog cancelled and Aceptar pressed; the next Conectar() finds the file through the registry
    ''' and reads it with the same key and the new server.
    ''' </summary>
    <Fact>
    Public Sub AceptarGrabaArchivoYRuta()
        Dim Archivo As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".Conexion")
        Dim Registro As String = "SyveLor Prueba " & Guid.NewGuid().ToString()
        Call New RenvenixAccesoDato With {.ArchivoConexion = Archivo, .PassConexion = "llave7"}.GrabarArchivo("viejo", BaseDato, Usuario, Clave)

        Dim Reloj As New Timer With {.Interval = 100}
        Dim Cierre As New Timer With {.Interval = 100}
        AddHandler Cierre.Tick, Sub()
                                    If Application.OpenForms.Count > 1 Then Cierre.Stop() : Application.OpenForms(1).Close()
                                End Sub
        AddHandler Reloj.Tick, Sub()
                                   Dim Dialogo As Form = Application.OpenForms.OfType(Of Form)().FirstOrDefault()
                                   If Dialogo Is Nothing Then Return
                                   Reloj.Stop()
                                   Dialogo.Controls.Find("txtServidor", True)(0).Text = Nombre
                                   Cierre.Start()
                                   CType(Dialogo.Controls.Find("cmdBuscar", True)(0), Button).PerformClick()
                                   CType(Dialogo.Controls.Find("cmdAceptar", True)(0), Button).PerformClick()
                               End Sub
        Reloj.Start()
        Assert.True(New RenvenixAccesoDato With {.ArchivoConexion = Archivo, .PassConexion = "llave7", .RegistroAplicacion = Registro}.ConfigurarConexion())

        Dim Acc As New RenvenixAccesoDato With {.PassConexion = "llave7", .RegistroAplicacion = Registro}
        Assert.True(Acc.Conectar())
        Assert.Equal(Nombre, Acc.Servidor)
        Acc.CerrarConexion()
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("Software\" & Registro)
    End Sub

End Class
