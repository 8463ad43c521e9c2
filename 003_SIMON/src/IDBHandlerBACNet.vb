' Declares storage for three BACnet configuration kinds: properties, transports and server
' properties. Each kind has its own readConfig, writeConfig and DeleteSingle member. There is also
' a read of server BBMD entries as plain strings.
Imports System.Collections.ObjectModel

Public Interface IDBHandlerBACNet

    ''' <summary>
    ''' Of the reads, only this one takes an _onlyActive flag, which defaults to False.
    ''' </summary>
    Function readConfigBACnetPropfromDB(Optional _onlyActive As Boolean = False) As ObservableCollection(Of SiMon_Classes.clsBACnetProperty)
    Function writeConfigBACnetProptoDB(BACnetProperty As SiMon_Classes.clsBACnetProperty) As Integer

    Function readConfigBACnetTransportfromDB() As ObservableCollection(Of SiMon_Classes.clsBACnetTransport)
    Function writeConfigBACnetTransporttoDB(BACnetTransport As SiMon_Classes.clsBACnetTransport) As Integer

    Function readConfigBACnetServerPropfromDB() As ObservableCollection(Of SiMon_Classes.clsBACnetServerProperty)
    Function writeConfigBACnetServerProptoDB(BACnetServerProperty As SiMon_Classes.clsBACnetServerProperty) As Integer
    ''' <summary>
    ''' Unlike the other reads, this one returns a List(Of String) rather than an
    ''' ObservableCollection.
    ''' </summary>
    Function readConfigBACnetServerBBMDfromDB() As List(Of String)

    Function DeleteSingleBACnetServerPropFromDB(ServerProp As SiMon_Classes.clsBACnetServerProperty) As Integer
    Function DeleteSingleBACnetPropFromDB(Prop As SiMon_Classes.clsBACnetProperty) As Integer
    Function DeleteSingleBACnetTransportFromDB(Transport As SiMon_Classes.clsBACnetTransport) As Integer
End Interface
