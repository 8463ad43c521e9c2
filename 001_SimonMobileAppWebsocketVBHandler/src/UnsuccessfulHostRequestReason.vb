''' <summary>
''' Outcome codes for a host request, including an OK value; Unknown is the zero default.
''' </summary>
Public Enum UnsuccessfulHostRequestReason
    Unknown

    ProfileNotFound

    InvalidPassword

    SocketWasNull

    CouldNotConnectSocket

    CouldNotLogin

    NoPayload

    Timeout

    Cancelled

    OK

    Other

    OtherLoginNeeded
End Enum
