''' <summary>
''' Mutable event data: time stamp, ReloadType, success flag and Exception, all left at defaults by
''' the constructor.
''' </summary>
Public Class ReloadEventArgs
    Inherits EventArgs

    Public Property TimeStamp As DateTime
    Public Property ReloadType As ReloadType
    Public Property Success As Boolean
    Public Property Exception As Exception

    Public Sub New()

    End Sub
End Class
