''' <summary>
''' The host's shared string encryption (used for encrypted BasicUDP values), keyed with the
''' host AES password and salt.
''' </summary>
Public Class CryptSingleton
    Public Shared ReadOnly Property Instance As New CryptSingleton

    Private ReadOnly _Crypt As CryptoLib.ICrypt = New CryptoLib.CryptWithSalt(clsCacheBase.AES_Pass, clsCacheBase.AES_Salt)

    Private Sub New()
    End Sub

    Public Function EncryptString(value As String) As String
        Return _Crypt.Encrypt(value)
    End Function

    Public Function DecryptString(value As String) As String
        Return _Crypt.Decrypt(value)
    End Function
End Class
