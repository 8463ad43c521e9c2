Imports WebSockets.Common
Imports WebSockets.Common.Punchthrough

''' <summary>
''' Represents an active punch through.
''' </summary>
Public Class clsActivePunchThrough
    ''' <summary>
    ''' Gets or sets the helper.
    ''' </summary>
    ''' <value>
    ''' The punch through helper.
    ''' </value>
    Public Property PunchThroughInfo As clsPunchThroughHelper
    ''' <summary>
    ''' Gets or sets the initialization information.
    ''' </summary>
    ''' <value>
    ''' The web socket initialization information.
    ''' </value>
    Public Property WSInitInfo As clsWSInitInfo
    ''' <summary>
    ''' Gets or sets the client associated to the punch through request.
    ''' </summary>
    ''' <value>
    ''' The WebSocket client.
    ''' </value>
    Public Property PunchClient As clsWSHostClient

    ''' <summary>
    ''' Creates a new instance of the <see cref="clsActivePunchThrough" /> class.
    ''' </summary>
    ''' <param name="mPunchThroughInfo">The punch through information.</param>
    Public Sub New(ByVal mPunchThroughInfo As clsPunchThroughHelper)
        ' Only the helper is set here, without a null check. WSInitInfo and PunchClient stay
        ' Nothing until the caller assigns them, so check them before use.
        Me.PunchThroughInfo = mPunchThroughInfo
    End Sub
End Class
