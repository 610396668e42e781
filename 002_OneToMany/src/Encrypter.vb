''' <summary>
''' Encrypts the messages between the programs with DES. The eight-character key serves as both
''' DES key and IV, and the cipher text travels as Base64 so that it stays plain ASCII.
''' </summary>
Public Class Encrypter
    Private key As Byte()

    Public Sub New(ByVal key As String)
        Me.key = System.Text.Encoding.ASCII.GetBytes(key)
    End Sub

    Public Function enCrypt(ByVal text As String) As String
        Dim data As Byte() = System.Text.Encoding.ASCII.GetBytes(text)
        Dim des As New System.Security.Cryptography.DESCryptoServiceProvider
        Return Convert.ToBase64String(des.CreateEncryptor(key, key).TransformFinalBlock(data, 0, data.Length))
    End Function

    ''' <summary>
    ''' Returns "" for text that is no message encrypted with this key, so the caller's checks
    ''' reject it instead of an exception ending the receiving thread.
    ''' </summary>
    Public Function deCrypt(ByVal text As String) As String
        Try
            Dim data As Byte() = Convert.FromBase64String(text)
            Dim des As New System.Security.Cryptography.DESCryptoServiceProvider
            Return System.Text.Encoding.ASCII.GetString(des.CreateDecryptor(key, key).TransformFinalBlock(data, 0, data.Length))
        Catch ex As Exception
            Return ""
        End Try
    End Function
End Class
