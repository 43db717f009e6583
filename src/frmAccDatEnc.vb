''' <summary>
''' Settings dialog for the connection file. The caller may set sArchivoConexion, sNombreArchivo and
''' sPassConexion before showing it, then read bConfigurar and sArchivoConexion afterwards.
''' </summary>
Friend Class frmAccDatEnc

    'OBJETOS PUBLICOS / PRIVADOS

    'Archivo de Conexion : Define la Ruta del archivo ADL
    Public sArchivoConexion As String = ""

    'Nombre del Archivo de Conexion
    Public sNombreArchivo As String

    'Password de Encriptacion
    Public sPassConexion As String

    'Cambios en la Definicion del Archivo de Conexion realizadp
    'True -> Si se cargaron Datos de Conexión 
    'False -> No
    Public bConfigurar As Boolean = False

    'OBJETOS PRIVADOS 

    'Objeto de Acceso a Datos (Conexion Temporal para Verificar los Datos Ingresados)
    Private RenvenixAcc As RenvenixAccesoDato

    'Contrasena del Usuario
    Private sContra As String

    'Variable para Evitar peligros con Hacking en la Contrasena
    Private bContra As Boolean

    'Formulario Cargado
    Private bIniciar As Boolean


    Private Sub cmdBuscar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBuscar.Click

        'Buscar la Ruta y Nombre del Archivo de conexion a traves de un cuadro dialogo de Windows 
        'Entrada: Ninguna
        'Salida:  Ninguna

        Try

            'Permitir a Windows crear un Archivo de Conexion
            fldSave.CheckFileExists = False

            'Tipo de Archivo a Buscar
            fldSave.Filter = "Archivo de Conexion (*.Conexion)|*.Conexion"

            'Permiro Grabar sobre el Archivo si previamente existe
            fldSave.OverwritePrompt = False

            'Buscar por ruta del Archivo
            If sArchivoConexion <> "" Then
                ' An existing path preselects that file. Otherwise the suggested name opens in the
                ' root of drive C.
                fldSave.FileName = sArchivoConexion
            Else
                If sNombreArchivo <> "" Then
                    fldSave.InitialDirectory = "C:\"
                    fldSave.FileName = sNombreArchivo
                End If
            End If

            'Llamar a la Caja de Dialogo
            ' Cancel leaves the path and any unsaved edits on screen as they were.
            If fldSave.ShowDialog() <> Windows.Forms.DialogResult.OK Then Exit Sub

            'Verificar Si existe un Archivo para Cargarlos Datos
            txtRutaUDL.Text = fldSave.FileName

            If txtRutaUDL.Text <> "" Then
                'Guardar Ruta del Archivod de Conexion
                Me.sArchivoConexion = txtRutaUDL.Text

                'Cargar Archivo de Conexion
                CargarArchivo()
            Else
                'No se ha Especificado un Archivo de Conexion
                Me.sArchivoConexion = ""
            End If

        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' The path and bConfigurar are set only after validation and the save both succeed. When
    ''' either fails, the form stays open and bConfigurar is unchanged.
    ''' </summary>
    Private Sub cmdAceptar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAceptar.Click

        'Aceptar toda la configuracion de la conexion al Archivo. Donde se verifica 
        'la Clase a Utilizarse para la Conexion
        'Entrada: Ninguna
        'Salida:  Ninguna

        Try

            'Verificar Datos Ingresados
            If ValidarDatos() = False Then Exit Sub

            'Grabar Archivo de Conexion
            If GrabarArchivo() = False Then Exit Sub

            'Guardar Ruta del Archivod de Conexion
            Me.sArchivoConexion = txtRutaUDL.Text

            'Almenos se ha Configurado
            Me.bConfigurar = True

            'Salir del Formulario
            Me.Close()

        Catch ex As Exception

            MsgBox("ERROR al Grabar Archivo de Conexión - " & ex.GetBaseException.Message, MsgBoxStyle.Critical, Application.ProductName)

        End Try

    End Sub

    ''' <summary>
    ''' bConfigurar stays False here. sArchivoConexion may still hold a path chosen through
    ''' cmdBuscar.
    ''' </summary>
    Private Sub cmdCancelar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancelar.Click

        'Salir del Formulario
        'Entrada: Ninguna
        'Salida:  Ninguna

        Me.Close()

    End Sub

    ''' <summary>
    ''' Clicking the button takes focus from the password box, so its LostFocus runs before this and
    ''' sContra is current.
    ''' </summary>
    Private Sub cmdVerificar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdVerificar.Click

        'Verificar la Conexion al Origen de Datos Actual
        'Entrada: Ninguna
        'Salida:  Ninguna

        Try

            'Validar Datos
            If ValidarDatos() = False Then Exit Sub

            'Crear el Objeto de Acceso a Datos
            RenvenixAcc = New RenvenixAccesoDato

            'Pasar los Datos para la Conexion
            RenvenixAcc.PassConexion = sPassConexion
            RenvenixAcc.ControlError = False

            'Conectarlo al Origen de Datos
            If RenvenixAcc.Conectar(txtServidor.Text, txtBase.Text, txtUsuario.Text, sContra) = True Then
                MsgBox("Conexion realizada Satisfactoriamente", MsgBoxStyle.Information, Application.ProductName)
            Else
                MsgBox("ERROR de Conexión a Base de Datos", MsgBoxStyle.Critical, Application.ProductName)
            End If

        Catch ex As Exception

            MsgBox("ERROR de Conexión a Base de Datos - " & ex.GetBaseException.Message, MsgBoxStyle.Critical, Application.ProductName)

        End Try

        ' Cleanup runs whether the connection succeeded or threw. Any error while closing,
        ' including an unset object, is ignored.
        Try

            'Cerrar Conexion
            RenvenixAcc.CerrarConexion()

            'Liberar Objeto
            RenvenixAcc = Nothing

        Catch ex As Exception

            'Si hubiera algun Problema al Cerrar el Objeto

        End Try

    End Sub

    ''' <summary>
    ''' Checks run in screen order and focus the first missing field. The password is not required,
    ''' so an empty password passes.
    ''' </summary>
    Private Function ValidarDatos() As Boolean

        'Verificar si una Textbox ha sido llenada
        'Entrada: Ninguna
        'Salida:  Boolean (Si ha sido llenado es True)

        'Por Defecto Icorrecto
        ValidarDatos = False

        ' Trim only makes blank input count as empty. The values are still passed on untrimmed.
        If Trim(txtRutaUDL.Text) = "" Then
            MsgBox("Falta Especificar Ruta Archivo de Conexion", MsgBoxStyle.Information, Application.ProductName)
            cmdBuscar.Focus()
            Exit Function
        End If

        If Trim(txtServidor.Text) = "" Then
            MsgBox("Falta Especificar Servidor SQL", MsgBoxStyle.Information, Application.ProductName)
            txtServidor.Focus()
            Exit Function
        End If

        If Trim(txtBase.Text) = "" Then
            MsgBox("Falta Especificar Base de Datos", MsgBoxStyle.Information, Application.ProductName)
            txtBase.Focus()
            Exit Function
        End If

        'Nombre de Usuario
        If Trim(txtUsuario.Text) = "" Then
            MsgBox("Falta Especificar Usuario", MsgBoxStyle.Information, Application.ProductName)
            txtUsuario.Focus()
            Exit Function
        End If

        'Datos Validos
        ValidarDatos = True

    End Function

    ''' <summary>
    ''' Fields are cleared first, so a missing or unreadable file leaves a blank form and an empty
    ''' sContra.
    ''' </summary>
    Private Sub CargarArchivo()

        'Cargar los Datos del Archivo de Conexion 
        'Entrada: Ninguna
        'Salida:  Ninguna

        Try
            'Limpiar los Datos de la Pantalla
            txtServidor.Text = ""
            txtBase.Text = ""
            txtUsuario.Text = ""
            txtContra.Text = ""

            'Limpiar password
            sContra = ""

            'Verificar si hay un Archivo de Conexión Especificado
            If sArchivoConexion = "" Then Exit Sub

            'Verificar si el Archivo de Conexión Existe 
            If Not System.IO.File.Exists(sArchivoConexion) Then Exit Sub

            'Crear el Objeto de Acceso a Datos
            RenvenixAcc = New RenvenixAccesoDato

            'Pasar los Datos para la Conexion
            RenvenixAcc.PassConexion = sPassConexion
            RenvenixAcc.ArchivoConexion = sArchivoConexion

            'Leer Archivo de Conexion
            If RenvenixAcc.LeerArchivo() Then
                'Cargar Datos del Archivo Conexion
                With RenvenixAcc
                    txtServidor.Text = .Servidor
                    txtBase.Text = .BaseDato
                    txtUsuario.Text = .Usuario
                    ' The box only shows spaces of the same length as the stored password. The
                    ' real value is kept in sContra, and the connection and save use sContra, not
                    ' the box text.
                    txtContra.Text = Space(Len(.Clave))
                    sContra = .Clave
                End With
            End If

        Catch ex As Exception

            ' While the form is loading, read errors are not shown, so the form opens with empty
            ' fields instead of an error message.
            If Not bIniciar Then
                MsgBox("ERROR al Cargar Archivo de Conexion - " & ex.GetBaseException.Message)
            End If

        End Try

        ' The early Exit Sub lines above leave before this point. Cleanup runs only after a read
        ' attempt or an exception.
        Try

            'Cerrar Conexion
            RenvenixAcc.CerrarConexion()

            'Liberar Objeto
            RenvenixAcc = Nothing

        Catch ex As Exception

            'Si hubiera algun Problema al Cerrar el Objeto

        End Try

    End Sub

    Private Function GrabarArchivo() As Boolean

        'Crear el Archivo de Conexion
        'Entrada: Ninguna
        'Salida:  Boolean (True -> Si se grabo satisfactoriamente)

        GrabarArchivo = False

        Try

            'Verificar si Archivo de Conexión Creado
            If Me.txtRutaUDL.Text = "" Then Exit Function

            'Crear el Objeto de Acceso a Datos
            RenvenixAcc = New RenvenixAccesoDato

            'Pasar los Datos para la Conexion
            RenvenixAcc.PassConexion = sPassConexion
            RenvenixAcc.ArchivoConexion = txtRutaUDL.Text

            'Grabar Archivo de Conexion
            RenvenixAcc.GrabarArchivo(txtServidor.Text, txtBase.Text, txtUsuario.Text, sContra)

            'Archivo Cargado Satisfactoriamente
            GrabarArchivo = True

        Catch ex As Exception

            ' The error is shown here and False is returned, so cmdAceptar stops without closing.
            MsgBox("ERROR al Grabar Archivo de Conexion - " & ex.GetBaseException.Message)

        End Try


        Try

            'Cerrar Conexion
            RenvenixAcc.CerrarConexion()

            'Liberar Objeto
            RenvenixAcc = Nothing

        Catch ex As Exception

            'Si hubiera algun Problema al Cerrar el Objeto

        End Try

    End Function

    ''' <summary>
    ''' bIniciar is True only for the duration of this load, to silence read errors in
    ''' CargarArchivo.
    ''' </summary>
    Private Sub frmAccDatEnc_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'Cargar la Definicion del Archivo de Conexion
        'Entrada: Ninguna
        'Salida:  Ninguna

        bIniciar = True

        'Evitar hacking en el password
        bContra = False

        'Cargar el archivo de conexion pasdo 
        txtRutaUDL.Text = sArchivoConexion

        'Cargar Archivo de Conexion
        CargarArchivo()

        'Posicionarse en el Primer Campo
        If txtServidor.Text <> "" Then txtServidor.Focus()

        bIniciar = False

    End Sub

    Private Sub txtContra_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtContra.LostFocus

        'Cupar el Password a Memoria
        'Entrada: Ninguna
        'Salida:  Ninguna

        'Si hubieran puesto al menos 1 caracter
        If bContra Then
            ' The box text replaces sContra only after a key other than Enter has been typed here
            ' or in the server, database or user boxes. Until then the placeholder spaces never
            ' overwrite the password loaded from the file.
            sContra = txtContra.Text
        End If

    End Sub

    ''' <summary>
    ''' Enter is turned into Tab so it moves to the next field instead of reaching the form.
    ''' </summary>
    Private Sub txtContra_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtContra.KeyPress

        'Cupar el Password a Memoria
        'Entrada: Ninguna
        'Salida:  Ninguna

        'Manejar la Entrada
        'TAB-> 9 Avanza al proximo Campo
        'Enter-> 13 Avanza al proximo Campo

        If e.KeyChar = Chr(Windows.Forms.Keys.Enter) Then
            'Enviar los Mandatos para que se tome como TAB
            SendKeys.Send("{TAB}")

            'Anular el mandato de ENTER
            e.Handled = True

        Else
            ' Tab does not count as typing, so tabbing through the password box does not arm the
            ' copy into sContra.
            If e.KeyChar = Chr(Windows.Forms.Keys.Tab) Then 'Tab
                'No hacer nada
            Else
                'Almenos se cargo un caracter a la variable txtContra
                bContra = True
            End If
        End If

    End Sub

    ''' <summary>
    ''' Any key other than Enter, including Tab and Backspace, sets bContra.
    ''' </summary>
    Private Sub txtServidor_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtServidor.KeyPress

        'Proteger el Password de Hacking
        'Entrada: Ninguna
        'Salida:  Ninguna

        'Manejar la Entrada 
        'TAB-> 9 Avanza al proximo Campo
        'Enter-> 13 Avanza al proximo Campo

        If e.KeyChar = Chr(Windows.Forms.Keys.Enter) Then
            'Enviar los Mandatos para que se tome como TAB
            SendKeys.Send("{TAB}")

            'Anular el mandato de ENTER
            e.Handled = True

        Else
            'Almenos se cargo un caracter a la variable txtContra
            bContra = True
        End If

    End Sub

    Private Sub txtBase_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtBase.KeyPress

        'Proteger el Password de Hacking
        'Entrada: Ninguna
        'Salida:  Ninguna

        'Manejar la Entrada 
        'TAB-> 9 Avanza al proximo Campo
        'Enter-> 13 Avanza al proximo Campo


        If e.KeyChar = Chr(Windows.Forms.Keys.Enter) Then
            'Enviar los Mandatos para que se tome como TAB
            SendKeys.Send("{TAB}")

            'Anular el mandato de ENTER
            e.Handled = True

        Else
            'Almenos se cargo un caracter a la variable txtContra
            bContra = True
        End If

    End Sub

    Private Sub txtUsuario_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtUsuario.KeyPress

        'Proteger el Password de Hacking
        'Entrada: Ninguna
        'Salida:  Ninguna

        'Manejar la Entrada 
        'TAB-> 9 Avanza al proximo Campo
        'Enter-> 13 Avanza al proximo Campo

        If e.KeyChar = Chr(Windows.Forms.Keys.Enter) Then
            'Enviar los Mandatos para que se tome como TAB
            SendKeys.Send("{TAB}")

            'Anular el mandato de ENTER
            e.Handled = True

        Else
            'Almenos se cargo un caracter a la variable txtContra
            bContra = True
        End If

    End Sub

End Class
