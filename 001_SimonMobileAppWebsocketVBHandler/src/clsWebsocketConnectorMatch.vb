Imports SiMon_Classes

''' <summary>
''' Is used to convert a persistent saved clsHostWebsocketConnector to an active one by adding a websocket client reference
''' </summary>
Public Class clsWebsocketConnectorMatch
    Inherits clsHostWebsocketConnector

    ''' <summary>
    ''' Creates a new object
    ''' </summary>
    ''' <param name="connectorInfo"></param>
    Sub New(connectorInfo As clsHostWebsocketConnector)
        'copy prop
        Active = connectorInfo.Active
        ' Together with Active above, every saved setting is copied field by field; a property
        ' added to clsHostWebsocketConnector stays at its default here unless it is added to this
        ' list.
        Channel = connectorInfo.Channel
        ForceRouter = connectorInfo.ForceRouter
        ID = connectorInfo.ID
        IsRemoteConnection = connectorInfo.IsRemoteConnection
        Network = connectorInfo.Network
        Port = connectorInfo.Port
        sName = connectorInfo.sName
        Target = connectorInfo.Target

        ' Each entry is rebuilt as a new clsHostWebsocketRead instead of adding the saved
        ' instance.
        For Each itm In connectorInfo.Reads
            Dim wsread As New clsHostWebsocketRead() With {
                .Active = itm.Active,
                .DKNewName = itm.DKNewName,
                .refDKSName = itm.refDKSName,
                .ID = itm.ID
            }
            wsread.RefDK = itm.RefDK
            wsread.refHost = itm.refHost

            Reads.Add(wsread)
        Next

        ' Writes are rebuilt the same way as Reads, as new clsHostWebsocketWrite objects.
        For Each itm In connectorInfo.Writes
            Dim wswrite As New clsHostWebsocketWrite() With {
                .Active = itm.Active,
                .DKNewName = itm.DKNewName,
                .refDKSName = itm.refDKSName,
                .ID = itm.ID
            }
            wswrite.RefDK = itm.RefDK
            wswrite.refHost = itm.refHost

            Writes.Add(wswrite)
        Next
    End Sub

    ''' <summary>
    ''' shared apikey to send to host
    ''' </summary>
    Private ReadOnly _ApiKey As String = Guid.Parse("00000000-0000-0000-0000-000000000000").ToString()

    ''' <summary>
    ''' gets or sets the websocket connection to this host
    ''' </summary>
    <Xml.Serialization.XmlIgnore>
    Public Property WebsocketClient As clsWSClient

''' <summary>
''' gets Apikey
''' </summary>
''' <remarks>shared apikey to send to host</remarks>
    Public ReadOnly Property ApiKey As String
        Get
            ' Fixed when the object is created and the same for every instance; it is not taken
            ' from connectorInfo.
            Return _ApiKey
        End Get
    End Property
End Class
