Imports System.IO

''' <summary>
''' Class for retrieving DB-Settings from a usual ini-file
''' </summary>
Public Class DBSettingsFileService
    Implements IDBSettingsService


#Region "Constructor"
    ''' <summary>
    ''' Falls back to a TraceLogger, so _Logger is never Nothing.
    ''' </summary>
    Public Sub New(Optional searchForLocalIniFile As Boolean = False, Optional logger As ILogger = Nothing)
        _SearchForLocalIniFile = searchForLocalIniFile
        _Logger = If(logger, New TraceLogger)
    End Sub

#End Region


#Region "Properties"

    ''' <summary>
    ''' Default level-name of the used storage-location
    ''' </summary>
    ''' <example>ProgramData (e.g. windows) / USERPROFILE/Library/Application Support (e.g. macOSn)</example>
    ''' <remarks>Also known as "CommonApplicationData" within .net</remarks>
    Public Const StorageLocationDirectoryName As String = "SiMon"

    ''' <summary>
    ''' Default file name, if none is set within the args
    ''' </summary>
    Public Const DefaultIniName As String = "simon.ini"

    ''' <summary>
    ''' Default json-file name. Used, when searching in pwd (e.g. to call from webapi)
    ''' </summary>
    Public Const DefaultJiniName As String = "simon.jini"

    ''' <summary>
    ''' if True  the file will be searched within the running directory else expected in the common location
    ''' </summary>
    Private ReadOnly _SearchForLocalIniFile As Boolean

    ''' <summary>
    ''' Logger to log misc output on
    ''' </summary>
    Private ReadOnly _Logger As ILogger

#End Region ' Properties

#Region "Methods"

    ''' <summary>
    ''' The same file is tried first as JSON and then as a legacy ini. JSON wins when it parses and
    ''' validates.
    ''' </summary>
    Public Function ReadSettings(path As String, ByRef output As clsIniOutput) As Boolean Implements IDBSettingsService.ReadSettings
        output = Nothing
        _Logger.LogInfo("Attempting to find db-configuration file")
        Dim result As Boolean = TryCheckIniFile(path, IniType.json, output)
        If result AndAlso output IsNot Nothing Then
            _Logger.LogInfo($"Found json-db-configuration file: {path}")
            Return True
        End If

        'Backwards compatibility
        result = TryCheckIniFile(path, IniType.ini, output)
        If result AndAlso output IsNot Nothing Then
            _Logger.LogInfo($"Found legacy-db-configuration file: {path}")
            Return True
        End If

        _Logger.LogInfo("Did not find any file in the provided location")
        ' output may still hold the last parsed but invalid settings when this returns False.
        Return False
    End Function

    ''' <summary>
    ''' Looks for simon.jini before simon.ini in the default location.
    ''' </summary>
    Public Function ReadDefaultSettings(ByRef output As clsIniOutput) As Boolean Implements IDBSettingsService.ReadDefaultSettings
        output = Nothing
        _Logger.LogInfo("Attempting to find db-configuration file in the default location")
        Dim result As Boolean = TryCheckDefaultIniFile(IniType.json, output)
        If result AndAlso output IsNot Nothing Then
            Return True
        End If

        'Backwards compatibility
        result = TryCheckDefaultIniFile(IniType.ini, output)
        If result AndAlso output IsNot Nothing Then
            Return True
        End If

        _Logger.LogInfo("Did not find any db-configuration in the default locations")
        Return False
    End Function

    Friend Function TryCheckDefaultIniFile(checktype As IniType, ByRef result As clsIniOutput) As Boolean

        Dim filename As String
        Dim parser As IniParserBase
        Select Case checktype
            Case IniType.ini
                filename = DefaultIniName
                parser = New IniRegexParser
            Case IniType.json
                filename = DefaultJiniName
                parser = New IniJSONParser
            Case Else
                Return False
        End Select

        Dim iniFilePath As String
        ' Local search uses the assembly directory. Otherwise the common data folder is used, e.g.
        ' C:\ProgramData\SiMon\simon.jini on Windows.
        If _SearchForLocalIniFile Then
            iniFilePath = Path.Combine(AssemblyDirectory, filename)
        Else
            iniFilePath = GetDefaultPathForFile(filename)
        End If
        _Logger.LogInfo($"Trying to find db-config-file at location: {iniFilePath}")

        If String.IsNullOrWhiteSpace(iniFilePath) OrElse Not File.Exists(iniFilePath) Then
            _Logger.LogInfo($"File does not exist or can't be read: {iniFilePath}")
            Return False
        End If

        Return TryParseIniFile(iniFilePath, result, parser)
    End Function

    ''' <summary>
    ''' Helper Method, to get a specific file in the common application data folder
    ''' </summary>
    ''' <param name="fileName">filename und ext</param>
    ''' <returns>Expected path of the file.</returns>
    Protected Overridable Function GetDefaultPathForFile(fileName As String) As String
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), StorageLocationDirectoryName, fileName)
    End Function

    Friend Function TryCheckIniFile(filepath As String, checktype As IniType, ByRef result As clsIniOutput) As Boolean

        ' A missing file returns False without touching result.
        If Not File.Exists(filepath) Then Return False

        Dim parser As IniParserBase

        Select Case checktype
            Case IniType.ini
                parser = New IniRegexParser
            Case IniType.json
                parser = New IniJSONParser
            Case Else
                Return False
        End Select

        Return TryParseIniFile(filepath, result, parser)

    End Function

    Friend Function TryParseIniFile(inputPath As String, ByRef ini As clsIniOutput, ByRef parser As IniParserBase) As Boolean

        ' Cleared first so that an exception leaves ini as Nothing.
        ini = Nothing

        Try
            'Read password only needed, when running on windows
            Dim decryptPW = IsWindows()
            _Logger.LogInfo($"Check if windows: {decryptPW}")

            'Read password and try to get the specific ini-Data
            _Logger.LogInfo($"Tring to parse found ini file: {inputPath}")
            Dim iniOutput = parser.ParseIni(inputPath, decryptPW)
            ' The origin is set here because the parser does not know where the data came from.
            iniOutput.OriginType = DbSettingOrigin.File
            iniOutput.OriginFilePath = inputPath
            _Logger.LogInfo($"Finished parsing: {inputPath}")

            'Return parsed data
            ini = iniOutput
            Return iniOutput.IsValidInit
        Catch ex As Exception
            ' Any read, parse or decryption exception is logged through both _Logger and LogError,
            ' then reported as False instead of being thrown.
            _Logger.LogError(ex)
            LogError(ex, True)
        End Try

        Return False

    End Function

#End Region
End Class
