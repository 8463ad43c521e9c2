Public Class HostLoggingItem

    ''' <summary>
    ''' Specify the System with that a HostModule communicates
    ''' <example>Simon.Network.Moxa.NPort6600</example>
    ''' </summary>
    Public ReadOnly Property System As String

    ''' <summary>
    ''' Normal message
    ''' </summary>
    Public ReadOnly Property Message As String = ""

    ''' <summary>
    ''' Exception which should be logged
    ''' </summary>
    Public ReadOnly Property [Error] As Exception

    ''' <summary>
    ''' The message that should be displayed
    ''' If <see cref="IsError"/> is <c>True</c> and the <see cref="Error"/> is set, the exception text is returned
    ''' </summary>
    Public ReadOnly Property DisplayMessage As String
        Get
            ' With IsError True but no exception, the plain Message is shown.
            If Not IsError Then Return Message
            If [Error] Is Nothing Then Return Message
            Return [Error].ToString
        End Get
    End Property

    ''' <summary>
    ''' Flag if this log is an <see cref="System.Exception"/> log
    ''' </summary>
    Public ReadOnly Property IsError As Boolean

    ''' <summary>
    ''' Timestamp to display and log
    ''' </summary>
    Public ReadOnly Property Timestamp As Date

    ''' <summary>
    ''' Message may be set to Nothing here, which replaces the empty default.
    ''' </summary>
    Public Sub New(system As String, message As String, timestamp As Date, Optional isError As Boolean = False)
        Me.System = system
        Me.Message = message
        Me.Timestamp = timestamp
        Me.IsError = isError
    End Sub

    ''' <summary>
    ''' Message keeps its empty default, so DisplayMessage relies on the exception text.
    ''' </summary>
    Public Sub New(system As String, exception As Exception, timestamp As Date)
        Me.System = system
        Me.Error = exception
        Me.Timestamp = timestamp
        Me.IsError = True
    End Sub

End Class
