''' <summary>
''' Groups the message type, subtype, state and device-enabled enumerations as nested types. The
''' class itself holds no state, so callers write clsComServer.MSGSTATE.MSGSTATE_ACK and so on.
''' </summary>
Public Class clsComServer

    Public Enum MSGTYPE
        MSGTYPE_UNKNOWN = 0
        MSGTYPE_ERROR = 1
        MSGTYPE_STATISTIC = 2
        MSGTYPE_USERMESSAGE = 3
        MSGTYPE_ALIVE = 4
    End Enum

    Public Enum MSGSUBTYPE
        MSGTYPE_ERROR_REPORT = 0
        MSGTYPE_ERROR_CLEARED = 1
        MSGTYPE_ERROR_ALLCLEARED = 2
    End Enum

    Public Enum MSGSTATE
        MSGSTATE_WAITING = 0
        MSGSTATE_RETRY = 1
        MSGSTATE_PROCESSING = 2
        MSGSTATE_ERROR = 3
        MSGSTATE_ACK = 4
        MSGSTATE_IGNORED = 5
        MSGSTATE_CLEARED = 6
    End Enum

    ''' <summary>
    ''' Starts at 1, so a field left at its default of 0 matches neither member.
    ''' </summary>
    Public Enum DEV_ENABLED
        DEV_ONLINE = 1
        DEV_OFFLINE = 2
    End Enum

End Class
