''' <summary>
''' Klasse um Daten für Text(Diagram) dieses Meters auszuwählen und entsprechende Beschreibungstexte anzuzeigen
''' </summary>
''' <remarks></remarks>
Public Class clsMeterNameDescriptionPair

#Region "fields"

    ''' <summary>
    ''' Both names default to an empty string rather than Nothing.
    ''' </summary>
    Public Property SourceSName() As String = ""    'Name des Meters aus dem die Daten entnommen werden

    Public Property DescriptionSName() As String = ""    'Name des Meters aus dem die Beschreibung des Textes (DESC) entnommen werden soll

#End Region

End Class
