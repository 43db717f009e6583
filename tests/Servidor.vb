''' <summary>
''' The SQL Server that the tests connect to (the stand-in in stubs/SqlServer, unless the
''' SYVELOR_SERVIDOR, SYVELOR_BASE, SYVELOR_USUARIO and SYVELOR_CLAVE settings say otherwise).
''' </summary>
Module Servidor

    Public ReadOnly Nombre As String = If(Environment.GetEnvironmentVariable("SYVELOR_SERVIDOR"), "localhost")
    Public ReadOnly BaseDato As String = If(Environment.GetEnvironmentVariable("SYVELOR_BASE"), "syvelor")
    Public ReadOnly Usuario As String = If(Environment.GetEnvironmentVariable("SYVELOR_USUARIO"), "syvelor")
    Public ReadOnly Clave As String = If(Environment.GetEnvironmentVariable("SYVELOR_CLAVE"), "syvelor")

    Public Function Conectado() As RenvenixAccesoDato
        Dim Acc As New RenvenixAccesoDato With {.ControlError = False}
        Acc.Conectar(Nombre, BaseDato, Usuario, Clave)
        Return Acc
    End Function

End Module
