''' <summary>
''' Members have no explicit values, so they are numbered 0 to 9 in declaration order. Unknown is 0
''' and is the default of an unset field. Reordering renumbers every later member. Each Description
''' holds the status text to display.
''' </summary>
Public Enum enumConnectionInformation
    ''' <summary>
    ''' Connection status is either unknown or not defined
    ''' </summary>
    <ComponentModel.Description("Unknown status")>
    wsConnInfo_unknown

    ''' <summary>
    ''' Disconnected (no connection)
    ''' </summary>
    <ComponentModel.Description("Disconnected")>
    wsConnInfo_disconnected

    ''' <summary>
    ''' Successfully connected
    ''' </summary>
    <ComponentModel.Description("Connected")>
    wsConnInfo_connected

    ''' <summary>
    ''' Successfully connected with router
    ''' </summary>
    <ComponentModel.Description("Connected via router")>
    wsConnInfo_connectedRouter

    ''' <summary>
    ''' Successfully connected on local network
    ''' </summary>
    <ComponentModel.Description("Connected locally")>
    wsConnInfo_connectedLocal

    ''' <summary>
    ''' Successfully connected to another peer
    ''' </summary>
    <ComponentModel.Description("Connected peer-to-peer")>
    wsConnInfo_connectedPunchThrough

    ''' <summary>
    ''' Connection is in init state
    ''' </summary>
    <ComponentModel.Description("Connection init")>
    wsConnInfo_inInit

    ''' <summary>
    ''' Connection is trying to connect
    ''' </summary>
    <ComponentModel.Description("Trying to connect to router")>
    wsConnInfo_tryingToConnectToRouter

    ''' <summary>
    ''' Trying to connect with client or host via LAN
    ''' </summary>
    <ComponentModel.Description("Trying to connect locally")>
    wsConnInfo_tryingToConnectLocal

    ''' <summary>
    ''' Trying to connect with client or host in peer-to-peer way
    ''' </summary>
    <ComponentModel.Description("Trying to connect peer-to-peer")>
    wsConnInfo_tryingToConnectPunchThrough
End Enum
