Imports Microsoft.Extensions.Configuration

''' <summary>
''' Class for retrieving DB-Settings from a usual Configuration object
''' </summary>
Public Class ConfigurationDBSettingsService
    Implements IDBSettingsService

#Region "Constructor"
    Public Sub New(configuration As IConfiguration)
        _Configuration = configuration
    End Sub

#End Region

#Region "Properties"
    ''' <summary>
    ''' Default file name used to lookup the ini-file 
    ''' </summary>
    ''' <remarks>
    ''' This mechanism is kept for backwards compatibility.
    ''' This should be kept in synch with "DBSettingsFileService.DefaultIniName"
    ''' </remarks>
    Public Const DefaultSectionName As String = "DbSettings"

    Private ReadOnly _Configuration As IConfiguration

#End Region

#Region "Methods"

    Public Function ReadDefaultSettings(ByRef output As clsIniOutput) As Boolean Implements IDBSettingsService.ReadDefaultSettings
        Return TryReadSettingsFromSection(DefaultSectionName, output)
    End Function

    ''' <summary>
    ''' The path is used as a configuration section key, not as a file path.
    ''' </summary>
    Public Function ReadSettings(path As String, ByRef output As clsIniOutput) As Boolean Implements IDBSettingsService.ReadSettings
        Return TryReadSettingsFromSection(path, output)
    End Function

    ''' <summary>
    ''' Unlike DBSettingsFileService, this path runs no IsValidInit check and no password
    ''' decryption.
    ''' </summary>
    Private Function TryReadSettingsFromSection(sectionName As String, ByRef output As clsIniOutput) As Boolean
        Dim data As clsIniOutputData = Nothing
        Dim section = _Configuration.GetSection(sectionName)
        If ReadSettingsFromSection(section, data) Then
            ' output is only assigned when binding produced data. Otherwise the caller's reference
            ' is left unchanged.
            output = New clsIniOutput(data) With {.OriginType = DbSettingOrigin.Configuration}
            Return output IsNot Nothing
        End If
        Return False
    End Function

    Private Function ReadSettingsFromSection(section As IConfigurationSection, ByRef data As clsIniOutputData) As Boolean
        ' Get returns Nothing when the section has no values, so a missing section reports False
        ' rather than empty settings.
        data = section.Get(Of clsIniOutputData)
        Return data IsNot Nothing
    End Function

#End Region
End Class
