Imports Microsoft.Win32

Namespace Global.Renvenix2010

    ''' <summary>
    ''' Valores de la aplicacion en el registro, bajo Software\RegistroAplicacion\Seccion.
    ''' Usuario True: del usuario actual; False: de la maquina.
    ''' </summary>
    Public Class RenvenixRegistro

        Private mvarRegApNombre As String = ""

        Public Property RegistroAplicacion() As String
            Get
                Return mvarRegApNombre
            End Get
            Set(ByVal Value As String)
                mvarRegApNombre = Value
            End Set
        End Property

        ''' <summary>
        ''' Opens Software\&lt;RegistroAplicacion&gt;\&lt;Seccion&gt; under the chosen hive and
        ''' creates any missing part of the path, so even a read leaves the key behind. Under
        ''' LocalMachine, CreateSubKey needs write access and throws without it, for reads as well.
        ''' </summary>
        Private Function Llave(ByVal Seccion As String, ByVal Usuario As Boolean) As RegistryKey
            Dim Raiz As RegistryKey = If(Usuario, Registry.CurrentUser, Registry.LocalMachine)
            Return Raiz.CreateSubKey("Software\" & mvarRegApNombre & "\" & Seccion)
        End Function

        Public Sub LeerRegApl(ByVal Seccion As String, ByVal Clave As String, ByRef Valor As String, ByVal Usuario As Boolean, ByVal Defecto As String)
            Using Reg As RegistryKey = Llave(Seccion, Usuario)
                ' A missing value gives Defecto, and a stored value that is not a string comes
                ' back through CStr.
                Valor = CStr(Reg.GetValue(Clave, Defecto))
            End Using
        End Sub

        Public Sub GrabarRegApl(ByVal Seccion As String, ByVal Clave As String, ByVal Valor As String, ByVal Usuario As Boolean)
            Using Reg As RegistryKey = Llave(Seccion, Usuario)
                ' A String is stored as REG_SZ and replaces any earlier value of that name.
                Reg.SetValue(Clave, Valor)
            End Using
        End Sub

    End Class

End Namespace
