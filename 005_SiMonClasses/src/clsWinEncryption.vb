Imports System.Security.Cryptography
Imports System.Text
Imports SiMon.Logging

Public Class clsWinEncryption

    ''' <summary>
    ''' Decrypt must pass this same array; data protected with different entropy fails to unprotect.
    ''' </summary>
    Private Shared s_additionalEntropy() As Byte = {0, 0, 0, 0, 0}

    ''' <summary>
    ''' On any failure the error is logged and an empty string is returned.
    ''' </summary>
    Public Shared Function Encrypt(ByVal input As String) As String
        Encrypt = ""
        Try
            ' Umwandlung in ein byte array
            Dim data As Byte() = System.Text.Encoding.UTF8.GetBytes(input)

            ' Hier verschlüsselt man die Daten, dabei kann man einen Entropie-Array benutzen
            ' Der ist optional und auch nur zusätzliche Absicherung. Der Array und der Scope, hier User wird
            ' anstatt einem Passwort für die Entschlüsselung benötigt, weswegen der Scope auch sehr spezifisch
            ' gewählt werden sollte
            ' Wichtig: Die Verschlüsselung ist auch von der Windows-Version abhängig, sodass Cross-Platform-Verschlüsselung
            ' nicht gewährleistet ist!
            Dim encrypted As Byte() = ProtectedData.Protect(data, s_additionalEntropy, DataProtectionScope.CurrentUser)

            ' Rückumwandlung in einen String - weil auch nur einer gespeichert werden kann
            Encrypt = System.Convert.ToBase64String(encrypted)

        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Function

    ''' <summary>
    ''' Only the same Windows user that encrypted the text can decrypt it, because both calls use
    ''' CurrentUser scope.
    ''' </summary>
    Public Shared Function Decrypt(ByVal input As String) As String
        Decrypt = ""
        Try
            ' Blank input returns an empty string without logging an error.
            If String.IsNullOrWhiteSpace(input) Then
                Return Decrypt
            End If

            Dim encrypted As Byte() = System.Convert.FromBase64String(input)
            Dim originalData As Byte() = ProtectedData.Unprotect(encrypted, s_additionalEntropy, DataProtectionScope.CurrentUser)
            Decrypt = Encoding.UTF8.GetString(originalData)

        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Function

End Class
