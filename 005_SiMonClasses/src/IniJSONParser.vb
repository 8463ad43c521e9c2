' Turns a JSON settings file into a clsIniOutput with Newtonsoft.Json, can decrypt the flagged
' password fields through reflection, then derives CryptPW from the GLOBAL Crypt value. A missing
' file or JSON that deserializes to Nothing yields a fresh empty clsIniOutput, which leaves the
' validity check to the caller.
Option Explicit On
Option Strict On

Imports System.IO
Imports System.Reflection
Imports Newtonsoft.Json
Imports SecureStrings

''' <summary>
''' Provides ini-file parsing based on json
''' </summary>
Public Class IniJSONParser
    Inherits IniParserBase

    Public Overrides Function ParseIni(iniPath As String, decryptPasswords As Boolean) As clsIniOutput
        If Not File.Exists(iniPath) Then Return New clsIniOutput()

        Dim jsonContent As String = File.ReadAllText(iniPath)

        Return ParseFromJSON(jsonContent, decryptPasswords)
    End Function

    Private Function ParseFromJSON(iniContent As String, decryptPasswords As Boolean) As clsIniOutput

        Dim iniOutput As clsIniOutput = JsonConvert.DeserializeObject(Of clsIniOutput)(iniContent)

        If iniOutput Is Nothing Then Return New clsIniOutput()

        If decryptPasswords Then TryDecryptPasswords(iniOutput)

        ' Crypt is decrypted whether or not decryptPasswords is set. An empty or absent value
        ' keeps the constructor's default CryptPW.
        If Not String.IsNullOrEmpty(iniOutput.[GLOBAL].Crypt) Then
            iniOutput.CryptPW = ConvertToSecureString(DecryptPasswordString(iniOutput.[GLOBAL].Crypt))
        End If

        Return iniOutput
    End Function

    Private Sub TryDecryptPasswords(iniOutput As clsIniOutput)
        Dim subTypes = iniOutput.GetType.GetProperties
        For Each prop In subTypes
            ' Only clsIniOutput properties marked IniOutputDataHolder, such as GLOBAL, are walked.
            ' Within them, only IniOutput properties built with True (the DBPass fields) are
            ' decrypted in place.
            If Not Attribute.IsDefined(prop, GetType(IniOutputDataHolderAttribute)) Then Continue For

            Dim props = prop.PropertyType.GetProperties
            For Each prep In props
                If Not Attribute.IsDefined(prep, GetType(IniOutputAttribute)) Then Continue For

                Dim details = prep.GetCustomAttribute(Of IniOutputAttribute)
                If Not details.CouldBeDecrypted Then Continue For

                Dim subtypeObj = prop.GetValue(iniOutput)
                Dim encryptedString = CStr(prep.GetValue(subtypeObj))
                prep.SetValue(subtypeObj, DecryptPasswordString(encryptedString))
            Next
        Next
    End Sub
End Class
