''' <summary>
''' Outcome of a password request, with Unknown as the zero default.
''' </summary>
Public Enum PasswordRequestResult
    Unknown = 0
    ValidAnswer = 1
    InvalidPassword = 2
    Cancelled = 3

End Enum
