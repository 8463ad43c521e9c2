Imports System.Security
Imports System.Security.Cryptography

''' <summary>
''' Encryption of stored texts (macro code, passwords, system values) with CryptWithSalt. Without a
''' salt the password is used as salt. Nothing and empty texts pass unchanged.
''' </summary>
Public NotInheritable Class BasicSiMonCrypt

    Public Shared Function EncryptWithParameters(text As String, password As SecureString, Optional salt As SecureString = Nothing) As String
        If String.IsNullOrEmpty(text) Then Return text
        Return New CryptWithSalt(password, If(salt, password)).Encrypt(text)
    End Function

    Public Shared Function DecryptWithParameters(text As String, password As SecureString, Optional salt As SecureString = Nothing) As String
        If String.IsNullOrEmpty(text) Then Return text
        Return New CryptWithSalt(password, If(salt, password)).Decrypt(text)
    End Function
End Class

''' <summary>Password hashing for users: PBKDF2 (SHA-256) with a random salt.</summary>
Public NotInheritable Class SiMonUserCrypt

    Public Shared Function GenerateSalt(length As Integer) As Byte()
        Return RandomNumberGenerator.GetBytes(length)
    End Function

    Public Shared Function GenerateHash(password As Byte(), salt As Byte(), iterations As Integer, length As Integer) As Byte()
        Return Rfc2898DeriveBytes.Pbkdf2(password, salt, iterations, HashAlgorithmName.SHA256, length)
    End Function
End Class
