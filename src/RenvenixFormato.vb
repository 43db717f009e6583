Imports System.Globalization

Namespace Global.Renvenix2010

    ''' <summary>
    ''' Conversiones de valores para el texto SQL.
    ''' </summary>
    Public Class RenvenixFormato

        ''' <summary>
        ''' Nothing y DBNull (un Max sobre una tabla vacia) dan 0.
        ''' </summary>
        Public Function CTLng(ByVal Valor As Object) As Long
            If IsNothing(Valor) OrElse IsDBNull(Valor) Then Return 0
            Return CLng(Valor)
        End Function

        ''' <summary>
        ''' Numero con punto decimal, cualquiera que sea la cultura de la maquina.
        ''' </summary>
        Public Function NumSQL(ByVal Valor As Object) As String
            Return Convert.ToString(Valor, CultureInfo.InvariantCulture)
        End Function

    End Class

End Namespace
