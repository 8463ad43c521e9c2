''' <summary>
''' Datentransferobjekt für <see cref="clsDataKonfig"/>-Objekte.
''' </summary>
Public Class DataKonfigDto

    ''' <summary>
    ''' Technischer Name des Datenobjekts.
    ''' </summary>
    Public Property Name As String

    ''' <summary>
    ''' Beschreibung des Datenobjekts.
    ''' </summary>
    Public Property Description As String

    ''' <summary>
    ''' Wert des Datenobjekts.
    ''' </summary>
    Public Property Value As String

    ''' <summary>
    ''' Zeitstempel des letzten Updates.
    ''' </summary>
    Public Property Update As Date

    ''' <summary>
    ''' Datentyp des Datenobjekts, z.B. Integer, Boolean, Numeric, String, Blob, Date.
    ''' </summary>
    Public Property DataType As String ' (Integer, Boolean, Numeric, String, Blob, Date)

    ''' <summary>
    ''' Flag, ob für dieses Datenobjekt eine Historie geführt wird.
    ''' </summary>
    Public Property HasHistory As String

    ''' <summary>
    ''' Liste der Zielnetzwerke, semikolon-separiert.
    ''' </summary>
    Public Property TargetNetworks As String

End Class
