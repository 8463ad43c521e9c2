Imports SiMon_Classes

''' <summary>
''' Module-wide logger for this assembly (the SQL Server counterpart of the Firebird and SQLite
''' backends' modLogWrapperDB); every message goes to the push logger.
''' </summary>
Friend Module modLogWrapperDB
    Private Const _LoggingSystem As String = "SiMonDBSQLServer"

    Private _LogWrapper As clsPushLogger = New clsPushLogger(_LoggingSystem, Nothing, Nothing, True, True, False)

    Public Sub LogError(message As String, Optional pushToClients As Boolean = True, Optional storeAsStartupInformation As Boolean = False)
        _LogWrapper.LogError(message, pushToClients)
    End Sub

    Public Sub LogError(ex As Exception, Optional pushToClients As Boolean = True, Optional storeAsStartupInformation As Boolean = False)
        _LogWrapper.LogError(ex, pushToClients)
    End Sub

    Public Sub LogInfo(info As String, Optional pushToClients As Boolean = True, Optional storeAsStartupInformation As Boolean = False)
        _LogWrapper.LogInfo(info, pushToClients)
    End Sub

End Module
