' Holds redundancy settings and the redundancy client; IsRedundancyMaster returns True only when
' the configuration's lastvaluebool result equals 1, passing 1 as defaultwert.
Imports SiMon_Classes

Public Class RedundancyInformation
    Public Sub New()
        Client = Nothing
    End Sub

    Public Property IPs As String

    Public Property IsRedundancyMasterDK As clsDataKonfig
    Public Property Client As clsWSClient


#Region "Public Methods"

    Public Function IsRedundancyMaster() As Boolean
        Return (1 = Me.IsRedundancyMasterDK.lastvaluebool(IsInitialData:=True, defaultwert:=1))
    End Function

#End Region 'Public Methods

End Class
