Imports Newtonsoft.Json.Linq

''' <summary>
''' Provides the parameters for a progress change event.
''' </summary>
Public Class ProgressArgs
    ''' <summary>
    ''' Gets the type of the progress.
    ''' </summary>
    ''' <value>
    ''' The type of the progress.
    ''' </value>
    Public ReadOnly Property Type As ProgressType
    ''' <summary>
    ''' Gets a value indicating whether the progress has a message.
    ''' </summary>
    ''' <value>
    ''' <see langword="true" /> if the progress has a message; otherwise, <see langword="false" />.
    ''' </value>
    Public ReadOnly Property HasMessage As Boolean
    ''' <summary>
    ''' Gets the message
    ''' </summary>
    ''' <value>
    ''' The message.
    ''' </value>
    Public ReadOnly Property Message As String
    ''' <summary>
    ''' Gets the json result of a progress.
    ''' </summary>
    ''' <value>
    ''' The json result.
    ''' </value>
    Public ReadOnly Property JsonResult As Newtonsoft.Json.Linq.JToken
    ''' <summary>
    ''' Gets the error container.
    ''' </summary>
    ''' <value>
    ''' The error container.
    ''' </value>
    Public ReadOnly Property [Error] As Exception

    ''' <summary>
    ''' Gets the timestamp of this instance.
    ''' </summary>
    ''' <value>
    ''' The timestamp.
    ''' </value>
    Public ReadOnly Property Timestamp As Date

    ''' <summary>
    ''' Initializes a new instance of the <see cref="ProgressArgs"/> class with a string for an info message.
    ''' </summary>
    ''' <param name="message">The message.</param>
    Private Sub New(ByVal message As String)
        ' A Nothing message becomes empty, so Message is never Nothing. Text with only whitespace
        ' counts as no message.
        _Message = If(message, "")
        _HasMessage = Not String.IsNullOrWhiteSpace(Me.Message)
        _Type = ProgressType.Info
        ' The timestamp is the local time at construction, not the time the reported event
        ' happened.
        _Timestamp = Date.Now
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="ProgressArgs" /> class with a json token as a result and an optional string for an info message.
    ''' </summary>
    ''' <param name="result">The json result.</param>
    ''' <param name="message">The optional message.</param>
    Private Sub New(ByVal result As JToken, Optional ByVal message As String = "")
        ' The token is stored without a check, so Nothing is accepted, and later changes to the
        ' token show up here.
        _JsonResult = result
        _Message = If(message, "")
        _HasMessage = Not String.IsNullOrWhiteSpace(Me.Message)
        _Type = ProgressType.JsonResult
        _Timestamp = Date.Now
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="ProgressArgs"/> class with an error and a string for an info message.
    ''' </summary>
    ''' <param name="error">The error.</param>
    ''' <param name="message">The optional message.</param>
    Private Sub New(ByVal [error] As Exception, Optional ByVal message As String = "")
        _Error = [error]
        _Message = If(message, "")
        _HasMessage = Not String.IsNullOrWhiteSpace(Me.Message)
        _Type = ProgressType.[Error]
        _Timestamp = Date.Now
    End Sub

    ''' <summary>
    ''' Creates a new instance of the <see cref="ProgressArgs" /> class using the <see cref="ProgressType.Info" /> progress type.
    ''' </summary>
    ''' <param name="message">The message.</param>
    Public Shared Function InfoMessage(ByVal message As String) As ProgressArgs
        ' The constructors are private, so these factories are the only way to create instances,
        ' and each one fixes the progress type.
        Return New ProgressArgs(message)
    End Function

    ''' <summary>
    ''' Creates a new instance of the <see cref="ProgressArgs" /> class using the <see cref="ProgressType.JsonResult" /> progress type.
    ''' </summary>
    ''' <param name="jsonToken">The json token.</param>
    ''' <param name="message">The message.</param>
    Public Shared Function JsonMessage(ByVal jsonToken As JToken, Optional ByVal message As String = "") As ProgressArgs
        Return New ProgressArgs(jsonToken, message)
    End Function

    ''' <summary>
    ''' Creates a new instance of the <see cref="ProgressArgs" /> class using the <see cref="ProgressType.[Error]" /> progress type.
    ''' </summary>
    ''' <param name="error">The error.</param>
    ''' <param name="message">The message.</param>
    Public Shared Function [ErrorMessage](ByVal [error] As Exception, Optional ByVal message As String = "") As ProgressArgs
        Return New ProgressArgs([error], message)
    End Function


    ''' <summary>
    ''' Returns a <see cref="System.String" /> that represents this instance.
    ''' </summary>
    ''' <returns>
    ''' A <see cref="System.String" /> that represents this instance.
    ''' </returns>
    Public Overrides Function ToString() As String
        ' A JsonResult progress has no case here and falls back to the type name, so its token is
        ' never printed.
        Select Case Type
            Case ProgressType.Info
                ' With the message "Connected" this gives "[Progress][INF] Connected (", then the
                ' timestamp formatted with the current culture, then ")".
                Return String.Format("[Progress][INF] {0} ({1})", Message, Timestamp)
            Case ProgressType.Error
                ' The error is shown through the exception's ToString, so the stack trace is
                ' included. A Nothing error leaves that slot empty.
                Return String.Format("[Progress][ERR] {0} (Message: {1}) ({2})", [Error], Message, Timestamp)
            Case Else
                Return MyBase.ToString
        End Select
    End Function


End Class
