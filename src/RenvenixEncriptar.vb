Imports System.Security.Cryptography
Imports System.Text

Namespace Global.Renvenix2010

    ''' <summary>
    ''' Cifrado AES del texto con una clave derivada de la contrasena (PBKDF2). El resultado lleva
    ''' delante el vector inicial, que tambien sirve de sal. Hexadecimal True: texto hexadecimal en
    ''' mayusculas; False: Base64.
    ''' </summary>
    Public Class RenvenixEncriptar

        Private Function CrearAes(ByVal Clave As String, ByVal Vector As Byte()) As Aes
            Dim Cifrado As Aes = Aes.Create()
            Using Derivar As New Rfc2898DeriveBytes(Clave, Vector, 10000)
                Cifrado.Key = Derivar.GetBytes(32)
            End Using
            Cifrado.IV = Vector
            Return Cifrado
        End Function

        Public Function EncriptarRenvenix(ByVal Texto As String, ByVal Clave As String, ByVal Hexadecimal As Boolean) As String
            Dim Vector(15) As Byte
            Dim Datos As Byte() = Encoding.UTF8.GetBytes(Texto)

            Using Azar As RandomNumberGenerator = RandomNumberGenerator.Create()
                Azar.GetBytes(Vector)
            End Using
            Using Cifrado As Aes = CrearAes(Clave, Vector), Cifrador As ICryptoTransform = Cifrado.CreateEncryptor()
                Dim Salida As Byte() = Vector.Concat(Cifrador.TransformFinalBlock(Datos, 0, Datos.Length)).ToArray()
                If Hexadecimal Then Return BitConverter.ToString(Salida).Replace("-", "")
                Return Convert.ToBase64String(Salida)
            End Using
        End Function

        ''' <summary>
        ''' Una clave distinta de la usada al cifrar lanza CryptographicException.
        ''' </summary>
        Public Function DesEncriptarRenvenix(ByVal Texto As String, ByVal Clave As String, ByVal Hexadecimal As Boolean) As String
            Dim Entrada As Byte()

            If Hexadecimal Then
                ReDim Entrada(Texto.Length \ 2 - 1)
                For i As Integer = 0 To Entrada.Length - 1
                    Entrada(i) = Convert.ToByte(Texto.Substring(i * 2, 2), 16)
                Next
            Else
                Entrada = Convert.FromBase64String(Texto)
            End If
            Using Cifrado As Aes = CrearAes(Clave, Entrada.Take(16).ToArray()), Descifrador As ICryptoTransform = Cifrado.CreateDecryptor()
                Return Encoding.UTF8.GetString(Descifrador.TransformFinalBlock(Entrada, 16, Entrada.Length - 16))
            End Using
        End Function

    End Class

End Namespace
