''' <summary>
''' EventArgs for close requests. No data needed at the moment.
''' </summary>
Public Class WantsToCloseEventArgs
    Inherits EventArgs

End Class
