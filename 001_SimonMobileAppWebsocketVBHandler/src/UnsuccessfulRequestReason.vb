''' <summary>
''' Reasons a request did not succeed; Unknown, value zero, is the default.
''' </summary>
Public Enum UnsuccessfulRequestReason
    Unknown
    Timeout
    NoPayload
    Cancelled
End Enum
