' Holds database connection settings read from JSON, ini or configuration sources, and decides
' whether they are complete enough to use. clsIniOutput wraps a clsIniOutputData under GLOBAL, the
' only property marked as a data holder, so the JSON parser's reflective decryption visits only
' that property. The IniOutput attributes on clsIniOutputData flag the three DBPass fields as
' decryptable. Properties marked JsonIgnore are never read from the file; the parsers and services
' set them afterwards. Callers use IsValidInit to check loaded settings before accepting them.
#Region "Namespaces"

Option Explicit On

Imports System.Security
Imports Newtonsoft.Json
Imports SecureStrings

#End Region ' Namespaces

#Region "Classes"

#Region "Namespace"

#Region "clsIniOutput"

<Serializable>
Public Class clsIniOutput

#Region "Properties"

    <IniOutputDataHolder>
    Public Property [GLOBAL] As New clsIniOutputData

    <JsonIgnore>
    Public Property CryptPW As SecureString

    <JsonIgnore>
    Public Property IgnoreVersionMismatch As Boolean

#End Region '  Properties

    Public Sub New()
        ' Every instance starts with a fixed default CryptPW. The JSON parser replaces it only
        ' when GLOBAL.Crypt is non-empty.
        CryptPW = ConvertToSecureString("<CRYPT_PASSWORD>")
    End Sub

    Public Sub New(data As clsIniOutputData)
        [GLOBAL] = data
        CryptPW = ConvertToSecureString("<CRYPT_PASSWORD>")
    End Sub

    <JsonIgnore>
    Public Property OriginFilePath As String

    <JsonIgnore>
    Public Property OriginType As DbSettingOrigin

    Public Function IsValidInit(Optional logger As ILogger = Nothing) As Boolean

        Dim Ini = [GLOBAL]

        If Ini.DBType = enumDBType.unknown Then
            Return False
        End If

        Return CheckDatabaseRequirements(Ini, logger)

    End Function

    Private Function CheckDatabaseRequirements(iniData As clsIniOutputData, Optional logger As ILogger = Nothing) As Boolean
        ' firebird and sqlserver need all eight server, name, user and password fields for both
        ' the C and H sets. sqlite needs only the two names, and memory needs nothing. The D
        ' fields are never checked.
        Select Case [GLOBAL].DBType
            Case enumDBType.firebird, enumDBType.sqlserver
                Return CheckFullRequirements(iniData, logger)
            Case enumDBType.sqlite
                Return CheckMinimalRequirements(iniData, logger)
            Case enumDBType.memory
                Return True 'Extention: Allow for memory deployment
            Case Else
                Return False
        End Select
    End Function

    Private Function CheckFullRequirements(iniData As clsIniOutputData, Optional logger As ILogger = Nothing)

        ' Checks stop at the first gap, so each call reports only one missing property. For
        ' example, a sqlserver setup that lacks both DBServerH and DBUserC logs only DBServerH.
        If Not PropertyIsSet("DBServerC", iniData.DBServerC, logger) Then Return False
        If Not PropertyIsSet("DBServerH", iniData.DBServerH, logger) Then Return False
        If Not PropertyIsSet("DBNameC", iniData.DBNameC, logger) Then Return False
        If Not PropertyIsSet("DBNameH", iniData.DBNameH, logger) Then Return False
        If Not PropertyIsSet("DBUserC", iniData.DBUserC, logger) Then Return False
        If Not PropertyIsSet("DBUserH", iniData.DBUserH, logger) Then Return False
        If Not PropertyIsSet("DBPassC", iniData.DBPassC, logger) Then Return False
        If Not PropertyIsSet("DBPassH", iniData.DBPassH, logger) Then Return False

        Return True
    End Function

    Private Function CheckMinimalRequirements(iniData As clsIniOutputData, Optional logger As ILogger = Nothing)

        If Not PropertyIsSet("DBNameC", iniData.DBNameC, logger) Then Return False
        If Not PropertyIsSet("DBNameH", iniData.DBNameH, logger) Then Return False
        Return True

    End Function

    Private Function PropertyIsSet(propertyName As String, propertyValue As String, Optional logger As ILogger = Nothing) As Boolean
        ' Whitespace-only values count as unset. Without a logger the message goes to Trace as a
        ' warning. With a logger it is logged as an error wrapped in an Exception.
        If Not String.IsNullOrWhiteSpace(propertyValue) Then
            Return True
        Else
            Dim message As String = $"DB-Init property '{propertyName}' is required, but not set"
            If logger Is Nothing Then
                Trace.TraceWarning(message)
            Else
                logger.LogError(New Exception(message))
            End If
            Return False
        End If
    End Function

End Class

#End Region '  clsIniOutput

#Region "clsIniOutputData"

Public Class clsIniOutputData
    #Region "Properties"

    <IniOutput()>
    Public Property DBType As enumDBType

    <IniOutput()>
    Public Property DBSubType As String

    <IniOutput()>
    Public Property Crypt As String

    <IniOutput()>
    Public Property DBServerC As String

    <IniOutput()>
    Public Property DBServerH As String

    <IniOutput()>
    Public Property DBServerD As String

    <IniOutput()>
    Public Property DBNameC As String

    <IniOutput()>
    Public Property DBNameH As String

    <IniOutput()>
    Public Property DBNameD As String

    <IniOutput()>
    Public Property DBUserH As String

    <IniOutput()>
    Public Property DBUserC As String

    <IniOutput()>
    Public Property DBUserD As String

    ''' <summary>
    ''' True marks these passwords for decryption by IniJSONParser when it runs with
    ''' decryptPasswords.
    ''' </summary>
    <IniOutput(True)>
    Public Property DBPassH As String

    <IniOutput(True)>
    Public Property DBPassC As String

    <IniOutput(True)>
    Public Property DBPassD As String

    <IniOutput()>
    Public Property LoggingDirectory As String

#End Region ' Properties
End Class

#End Region '  clsIniOutputData

#End Region ' Namespace

#End Region ' Classes
