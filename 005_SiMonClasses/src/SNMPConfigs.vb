''' <summary>
''' Holds a list of clsConfigSNMPManager entries, created empty at construction.
''' </summary>
Public Class SNMPConfigs
    Public Property Configs As New List(Of clsConfigSNMPManager)
End Class
