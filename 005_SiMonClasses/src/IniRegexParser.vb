' Reads database connection settings and a logging directory from INI text by searching the whole
' text with one regular expression per key, ignoring sections and line structure. ParseIni loads
' the file and hands the text to ParseIniContent, which calls each Get function and packs the
' results into a clsIniOutput under its GLOBAL data. Each Get function takes the first uncommented
' match of its key, trims the captured rest of the line, and falls back to a default when the key
' is absent. Password values and the Crypt value also pass through DecryptPasswordString.
Imports System.IO
Imports System.Security
Imports System.Text.RegularExpressions

Public Class IniRegexParser
    Inherits IniParserBase

    Private Const _StringDefaultValue As String = ""

    ''' <summary>
    ''' Each pattern is case-insensitive and unanchored. The negative lookbehind skips a key
    ''' preceded by '#' plus optional whitespace, so in "# DBC=old" followed later by "DBC=new", the
    ''' second one wins. The (.*) capture stops at a newline but keeps a trailing carriage return,
    ''' which the Get functions remove with Trim.
    ''' </summary>
    Private Shared ReadOnly _DBTypeRegex As New Regex("(?<!\s*#\s*)DBTYPE=([125]{1})", RegexOptions.IgnoreCase)
    Private Shared ReadOnly _DBSubTypeRegex As New Regex("(?<!\s*#\s*)DBSUBTYPE=(.*)", RegexOptions.IgnoreCase)
    Private Shared ReadOnly _DBServerCRegex As New Regex("(?<!\s*#\s*)DBSERVERC=(.*)", RegexOptions.IgnoreCase)
    Private Shared ReadOnly _DBServerHRegex As New Regex("(?<!\s*#\s*)DBSERVERH=(.*)", RegexOptions.IgnoreCase)
    Private Shared ReadOnly _DBServerDRegex As New Regex("(?<!\s*#\s*)DBSERVERD=(.*)", RegexOptions.IgnoreCase)
    Private Shared ReadOnly _DBCRegex As New Regex("(?<!\s*#\s*)DBC=(.*)", RegexOptions.IgnoreCase)
    Private Shared ReadOnly _DBHRegex As New Regex("(?<!\s*#\s*)DBH=(.*)", RegexOptions.IgnoreCase)
    Private Shared ReadOnly _DBDRegex As New Regex("(?<!\s*#\s*)DBD=(.*)", RegexOptions.IgnoreCase)
    Private Shared ReadOnly _DBUserCRegex As New Regex("(?<!\s*#\s*)DBUserC=(.*)", RegexOptions.IgnoreCase)
    Private Shared ReadOnly _DBUserHRegex As New Regex("(?<!\s*#\s*)DBUserH=(.*)", RegexOptions.IgnoreCase)
    Private Shared ReadOnly _DBUserDRegex As New Regex("(?<!\s*#\s*)DBUserD=(.*)", RegexOptions.IgnoreCase)
    Private Shared ReadOnly _DBPassCRegex As New Regex("(?<!\s*#\s*)DBPassC=(.*)", RegexOptions.IgnoreCase)
    Private Shared ReadOnly _DBPassHRegex As New Regex("(?<!\s*#\s*)DBPassH=(.*)", RegexOptions.IgnoreCase)
    Private Shared ReadOnly _DBPassDRegex As New Regex("(?<!\s*#\s*)DBPassD=(.*)", RegexOptions.IgnoreCase)
    Private Shared ReadOnly _DBCryptRegex As New Regex("(?<!\s*#\s*)Crypt=(.*)", RegexOptions.IgnoreCase)
    Private Shared ReadOnly _LoggingLocationRegex As New Regex("(?<!\s*#\s*)LoggingDirectory=(.*)", RegexOptions.IgnoreCase)

    ''' <summary>
    ''' A missing file yields an empty clsIniOutput. An existing file whose text is blank yields
    ''' Nothing from ParseIniContent, so callers see two different results for having no settings.
    ''' </summary>
    Public Overrides Function ParseIni(iniPath As String, decryptPasswords As Boolean) As clsIniOutput
        If Not File.Exists(iniPath) Then
            Return New clsIniOutput()
        Else
            Dim content As String = File.ReadAllText(iniPath)
            Return ParseIniContent(content, decryptPasswords)
        End If
    End Function

    ''' <summary>
    ''' With decryptPasswords False, the three DBPass values stay exactly as written in the text,
    ''' while the Crypt value is decrypted either way. CryptPW is assigned only when a Crypt key was
    ''' found; otherwise it keeps the value clsIniOutput starts with.
    ''' </summary>
    Friend Function ParseIniContent(iniContent As String, decryptPasswords As Boolean) As clsIniOutput
        If String.IsNullOrWhiteSpace(iniContent) Then Return Nothing

        Dim dbType As enumDBType = GetDBType(iniContent)
        Dim dbSubType As String = GetDBSubType(iniContent)
        Dim serverC As String = GetDBServerC(iniContent)
        Dim serverH As String = GetDBServerH(iniContent)
        Dim serverD As String = GetDBServerD(iniContent)
        Dim nameC As String = GetDBNameC(iniContent)
        Dim nameH As String = GetDBNameH(iniContent)
        Dim nameD As String = GetDBNameD(iniContent)
        Dim userC As String = GetDBUserC(iniContent)
        Dim userH As String = GetDBUserH(iniContent)
        Dim userD As String = GetDBUserD(iniContent)
        Dim passC As String = GetDBPassC(iniContent, decryptPasswords)
        Dim passH As String = GetDBPassH(iniContent, decryptPasswords)
        Dim passD As String = GetDBPassD(iniContent, decryptPasswords)
        Dim cryptPassword As SecureString = GetCrypt(iniContent)
        Dim loggingDirectory As String = GetLoggingDirectory(iniContent)

        Dim output As New clsIniOutput() With {
            .[GLOBAL] = New clsIniOutputData() With {
                .DBType = dbType,
                .DBSubType = dbSubType,
                .DBServerC = serverC,
                .DBServerH = serverH,
                .DBServerD = serverD,
                .DBUserC = userC,
                .DBUserH = userH,
                .DBUserD = userD,
                .DBPassC = passC,
                .DBPassH = passH,
                .DBPassD = passD,
                .DBNameC = nameC,
                .DBNameH = nameH,
                .DBNameD = nameD,
                .LoggingDirectory = loggingDirectory
            }
        }
        If cryptPassword IsNot Nothing Then output.CryptPW = cryptPassword
        Return output
    End Function

    ''' <summary>
    ''' Maps the single captured digit to a database type: "DBTYPE=2" gives sqlserver and "DBTYPE=5"
    ''' gives sqlite. Other digits fail the pattern, so "DBTYPE=3" alone returns unknown.
    ''' "DBTYPE=12" still matches but reads only the leading 1, giving firebird.
    ''' </summary>
    Friend Function GetDBType(iniContent As String) As enumDBType
        Dim result As enumDBType = enumDBType.unknown
        Dim match As Match = _DBTypeRegex.Match(iniContent)
        If Not match.Success Then Return result
        If Not match.Groups.Count > 1 Then Return result

        Dim value As String = match.Groups(1).Value
        Dim foundType As enumDBType = result
        Select Case value
            Case "1"
                foundType = enumDBType.firebird
            Case "2"
                foundType = enumDBType.sqlserver
            Case "5"
                foundType = enumDBType.sqlite
        End Select
        Return foundType
    End Function

    ''' <summary>
    ''' A key followed only by spaces after '=' returns the default.
    ''' </summary>
    Friend Function GetDBSubType(iniContent As String) As String
        Dim result As String = _StringDefaultValue
        Dim match As Match = _DBSubTypeRegex.Match(iniContent)
        If Not match.Success Then Return result
        If Not match.Groups.Count > 1 Then Return result

        Dim value As String = match.Groups(1).Value
        If String.IsNullOrWhiteSpace(value) Then Return result
        Return value.Trim()
    End Function

    ''' <summary>
    ''' Trim strips spaces and the carriage return that a Windows line ending leaves in the capture,
    ''' so "DBSERVERC= srv1 " followed by CRLF yields "srv1". The plain string getters below repeat
    ''' these same steps.
    ''' </summary>
    Friend Function GetDBServerC(iniContent As String) As String
        Dim result As String = _StringDefaultValue
        Dim match As Match = _DBServerCRegex.Match(iniContent)
        If Not match.Success Then Return result
        If Not match.Groups.Count > 1 Then Return result

        Dim value As String = match.Groups(1).Value
        Return value.Trim()
    End Function

    Friend Function GetDBServerH(iniContent As String) As String
        Dim result As String = _StringDefaultValue
        Dim match As Match = _DBServerHRegex.Match(iniContent)
        If Not match.Success Then Return result
        If Not match.Groups.Count > 1 Then Return result

        Dim value As String = match.Groups(1).Value
        Return value.Trim()
    End Function

    Friend Function GetDBServerD(iniContent As String) As String
        Dim result As String = _StringDefaultValue
        Dim match As Match = _DBServerDRegex.Match(iniContent)
        If Not match.Success Then Return result
        If Not match.Groups.Count > 1 Then Return result

        Dim value As String = match.Groups(1).Value
        Return value.Trim()
    End Function

    ''' <summary>
    ''' The DBC, DBH and DBD keys feed DBNameC, DBNameH and DBNameD in ParseIniContent.
    ''' </summary>
    Friend Function GetDBNameC(iniContent As String) As String
        Dim result As String = _StringDefaultValue
        Dim match As Match = _DBCRegex.Match(iniContent)
        If Not match.Success Then Return result
        If Not match.Groups.Count > 1 Then Return result

        Dim value As String = match.Groups(1).Value
        Return value.Trim()
    End Function

    Friend Function GetDBNameH(iniContent As String) As String
        Dim result As String = _StringDefaultValue
        Dim match As Match = _DBHRegex.Match(iniContent)
        If Not match.Success Then Return result
        If Not match.Groups.Count > 1 Then Return result

        Dim value As String = match.Groups(1).Value
        Return value.Trim()
    End Function

    Friend Function GetDBNameD(iniContent As String) As String
        Dim result As String = _StringDefaultValue
        Dim match As Match = _DBDRegex.Match(iniContent)
        If Not match.Success Then Return result
        If Not match.Groups.Count > 1 Then Return result

        Dim value As String = match.Groups(1).Value
        Return value.Trim()
    End Function

    Friend Function GetDBUserC(iniContent As String) As String
        Dim result As String = _StringDefaultValue
        Dim match As Match = _DBUserCRegex.Match(iniContent)
        If Not match.Success Then Return result
        If Not match.Groups.Count > 1 Then Return result

        Dim value As String = match.Groups(1).Value
        Return value.Trim()
    End Function

    Friend Function GetDBUserH(iniContent As String) As String
        Dim result As String = _StringDefaultValue
        Dim match As Match = _DBUserHRegex.Match(iniContent)
        If Not match.Success Then Return result
        If Not match.Groups.Count > 1 Then Return result

        Dim value As String = match.Groups(1).Value
        Return value.Trim()
    End Function

    Friend Function GetDBUserD(iniContent As String) As String
        Dim result As String = _StringDefaultValue
        Dim match As Match = _DBUserDRegex.Match(iniContent)
        If Not match.Success Then Return result
        If Not match.Groups.Count > 1 Then Return result

        Dim value As String = match.Groups(1).Value
        Return value.Trim()
    End Function

    ''' <summary>
    ''' Decryption runs on the trimmed text, so surrounding spaces in the file never reach
    ''' DecryptPasswordString. An absent key returns the default without any decryption call.
    ''' </summary>
    Friend Function GetDBPassC(iniContent As String, decryptPassword As Boolean) As String
        Dim result As String = _StringDefaultValue
        Dim match As Match = _DBPassCRegex.Match(iniContent)
        If Not match.Success Then Return result
        If Not match.Groups.Count > 1 Then Return result

        Dim value As String = match.Groups(1).Value
        Dim trimmed As String = value.Trim()
        Return If(decryptPassword, DecryptPasswordString(trimmed), trimmed)
    End Function

    Friend Function GetDBPassH(iniContent As String, decryptPassword As Boolean) As String
        Dim result As String = _StringDefaultValue
        Dim match As Match = _DBPassHRegex.Match(iniContent)
        If Not match.Success Then Return result
        If Not match.Groups.Count > 1 Then Return result

        Dim value As String = match.Groups(1).Value
        Dim trimmed As String = value.Trim()
        Return If(decryptPassword, DecryptPasswordString(trimmed), trimmed)
    End Function

    Friend Function GetDBPassD(iniContent As String, decryptPassword As Boolean) As String
        Dim result As String = _StringDefaultValue
        Dim match As Match = _DBPassDRegex.Match(iniContent)
        If Not match.Success Then Return result
        If Not match.Groups.Count > 1 Then Return result

        Dim value As String = match.Groups(1).Value
        Dim trimmed As String = value.Trim()
        Return If(decryptPassword, DecryptPasswordString(trimmed), trimmed)
    End Function

    ''' <summary>
    ''' Returns Nothing when the key is absent, which ParseIniContent uses to decide whether to set
    ''' CryptPW. Otherwise the value is always decrypted before being wrapped in a SecureString.
    ''' </summary>
    Friend Function GetCrypt(iniContent As String) As SecureString
        Dim result As SecureString = Nothing
        Dim match As Match = _DBCryptRegex.Match(iniContent)
        If Not match.Success Then Return result
        If Not match.Groups.Count > 1 Then Return result

        Dim value As String = match.Groups(1).Value
        Dim trimmed As String = value.Trim()
        Dim decrypted As String = DecryptPasswordString(trimmed)
        Return Global.SecureStrings.ConvertToSecureString(decrypted)
    End Function

    ''' <summary>
    ''' The trimmed path is returned as written, with no check that the directory exists.
    ''' </summary>
    Friend Function GetLoggingDirectory(iniContent As String) As String
        Dim result As String = _StringDefaultValue
        Dim match As Match = _LoggingLocationRegex.Match(iniContent)
        If Not match.Success Then Return result
        If Not match.Groups.Count > 1 Then Return result

        Dim value As String = match.Groups(1).Value
        Return value.Trim()
    End Function
End Class
