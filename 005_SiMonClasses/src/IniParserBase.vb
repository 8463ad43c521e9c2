' Base for settings-file parsers. Subclasses implement ParseIni, and all of them share
' DecryptPasswordString, which passes the text to clsWinEncryption.Decrypt.
Option Explicit On
Option Strict On

Imports SecureStrings

''' <summary>
''' Provides basic-functions for parsing (I)ni-files.
''' </summary>
Public MustInherit Class IniParserBase

    Public MustOverride Function ParseIni(iniPath As String, decryptPasswords As Boolean) As clsIniOutput

    Friend Function DecryptPasswordString(passwordString As String) As String
        Return clsWinEncryption.Decrypt(passwordString)
    End Function
End Class
