Imports Newtonsoft.Json.Linq
Imports System.IO
Imports System.Text



''' <summary>
''' Represents the result of a web socket request
''' </summary>
Public Class WebsocketSendingResult
    ''' <summary>
    ''' Gets or sets a value indicating whether the requested operation was successful.
    ''' </summary>
    ''' <value>
    ''' <c>true</c> if the requested operation was successful; otherwise, <c>false</c>.
    ''' </value>
    ''' <remarks>
    ''' Use the <see cref="Message"/> property to set or read a special message in case of success.<br/>
    ''' <see cref="ErrorMessage" /> will always be used in case of failure.
    ''' </remarks>
    Public Property Success As Boolean

    ''' <summary>
    ''' Gets or sets a human-readable message with information about the success of the operation.
    ''' </summary>
    ''' <value>
    ''' The human readable message.
    ''' </value>
    ''' <remarks>
    ''' In case of failure, use the <see cref="ErrorMessage"/> property instead.
    ''' </remarks>
    Public Property Message As String = String.Empty

    ''' <summary>
    ''' Gets or sets a human-readable error message containing information in case of a failure.
    ''' </summary>
    ''' <value>
    ''' The error message.
    ''' </value>
    ''' <remarks>
    '''Use the <see cref="Message"/> property instead of the <see cref="ErrorMessage"/> property in case of success.
    ''' </remarks>
    Public Property ErrorMessage As String = String.Empty


    ''' <summary>
    ''' Gets or sets a value indicating whether the sent message has received an answer within a given time.
    ''' </summary>
    ''' <value>
    ''' <c>true</c> if the request received an answer; otherwise, <c>false</c>.
    ''' </value>
    ''' <remarks>
    ''' Use the <see cref="Answer"/> property to read the answer.
    ''' </remarks>
    Public Property ReceivedAnswer As Boolean

    ''' <summary>
    ''' Gets or sets the answer as json-object of a successful message sending.
    ''' </summary>
    ''' <value>
    ''' The answer as Json token.
    ''' </value>
    ''' <remarks>
    ''' Use <see cref="ReceivedAnswer"/> to check if an answer was received.<br/>
    ''' The content of the <see cref="Answer"/> property is always based on the content <see cref="AnswerString"/> property containing the answer parsed to json format.
    ''' </remarks>
    <System.Xml.Serialization.XmlIgnore>
    <Newtonsoft.Json.JsonIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    Public Property Answer As JToken
        Get
            ' Each read parses AnswerString again, so it returns a new token and edits to it do
            ' not change the stored answer. Read it only when an answer was set, because parsing
            ' the default empty string throws. This property is ignored by all three serializers,
            ' so only AnswerString is transferred.
            Return JToken.Parse(AnswerString)
        End Get
        Set(ByVal value As JToken)
            ' The answer is kept as text so that AnswerString stays the single value the
            ' serializers see.
            AnswerString = WriteJToken(value)
        End Set
    End Property

    ''' <summary>
    ''' Writes the token as compact JSON text. Any failure is traced instead of thrown, and whatever
    ''' text was written so far is returned, which may be empty.
    ''' </summary>
    Private Function WriteJToken(ByVal jtoken As Newtonsoft.Json.Linq.JToken) As String
        Dim sb As New StringBuilder
        Try
            Using sw = New StringWriter(sb)
                Using writer As New Newtonsoft.Json.JsonTextWriter(sw)
                    jtoken.WriteTo(writer)
                End Using
            End Using
        Catch ex As Exception
            Trace.TraceError(ex.ToString)
        End Try
        Return sb.ToString
    End Function
    ''' <summary>
    ''' Gets or sets the answer received as string from a successful sending of a web socket message.
    ''' </summary>
    ''' <value>
    ''' The answer message string.
    ''' </value>
    ''' <remarks>
    ''' Use the property <see cref="Answer"/> as json-result object.<br/>
    ''' </remarks>
    Public Property AnswerString As String = String.Empty

    ''' <summary>
    ''' Gets or sets the type of the result, either <see cref="WebsocketSendingResultType.Single"/> for a result of a single request, or <see cref="WebsocketSendingResultType.Multiple"/> for a result of multiple requests.
    ''' </summary>
    ''' <value>
    ''' The type of the result.
    ''' </value>
    ''' <remarks>
    ''' In the case a multiple result type, please use the <see cref="MultiRequestDetails"/> collection property to get the results.
    ''' </remarks>
    Public Property ResultType As WebsocketSendingResultType = WebsocketSendingResultType.Single

    ''' <summary>
    ''' Gets or sets a collection holding the results of multiple requests.
    ''' </summary>
    ''' <value>
    ''' The collection of multi request details.
    ''' </value>
    ''' <remarks>
    ''' Each item contains the id of a request and its created result.
    ''' </remarks>
    Public Property MultiRequestDetails As New List(Of WebsocketSendingResultDetail)

    ''' <summary>
    ''' Creates a new result that holds the results of multiple requests.
    ''' </summary>
    ''' <param name="typeOfId">The type of the entity identifier, like FritzDeviceTerminals.</param>
    ''' <param name="idsAndResults">The identifiers and their results.</param>
    ''' <returns>
    ''' A multi request result.
    ''' </returns>
    Public Shared Function AsMultiRequest(ByVal typeOfId As String, ByVal idsAndResults As IEnumerable(Of (String, WebsocketSendingResult))) As WebsocketSendingResult
        Dim result As New WebsocketSendingResult() With {
            .ResultType = WebsocketSendingResultType.Multiple
        }
        ' Every detail gets the same typeOfId, and the sequence is enumerated once here.
        result.MultiRequestDetails.AddRange(idsAndResults.Select(
                Function(tuple)
                    Return New WebsocketSendingResultDetail() With {
                        .TypeOfId = typeOfId,
                        .Id = tuple.Item1,
                        .Result = tuple.Item2
                    }
                End Function
                ))

        ' True only when no detail failed, so an empty sequence yields success. Every tuple needs
        ' a result, because a Nothing result throws here.
        result.Success = Not result.MultiRequestDetails.Any(Function(x) Not x.Result.Success)
        Return result
    End Function

    ''' <summary>
    ''' Creates a successful result without an answer.
    ''' </summary>
    ''' <param name="message">The optional message with further information.</param>
    ''' <returns>
    ''' A successful result.
    ''' </returns>
    Public Shared Function AsSuccess(Optional ByVal message As String = "") As WebsocketSendingResult
        Dim result As New WebsocketSendingResult() With {
        .Message = message,
        .Success = True
        }
        Return result
    End Function

    ''' <summary>
    ''' Creates a successful result with an answer.
    ''' </summary>
    ''' <param name="answer">The answer json-token.</param>
    ''' <param name="message">The optional message with further information.</param>
    ''' <returns>A successful result containing a json answer.</returns>
    Public Shared Function AsSuccessWithAnswer(ByVal answer As JToken, Optional ByVal message As String = "") As WebsocketSendingResult
        ' ReceivedAnswer depends only on the null check, so a Nothing answer still gives a
        ' success, just without an answer.
        Dim result As New WebsocketSendingResult() With {
            .Message = message,
            .Success = True,
            .ReceivedAnswer = answer IsNot Nothing,
            .Answer = answer
        }
        Return result
    End Function

    ''' <summary>
    ''' Creates a failed result with an error message and an optional exception.
    ''' </summary>
    ''' <param name="message">The message.</param>
    ''' <param name="exception">The exception.</param>
    Public Shared Function AsFailure(ByVal message As String, Optional ByVal exception As Exception = Nothing) As WebsocketSendingResult
        ' The message goes to Message. ErrorMessage holds the full exception text including the
        ' stack trace, or stays empty without an exception.
        Dim result As New WebsocketSendingResult() With {
            .ErrorMessage = If(exception?.ToString, String.Empty),
            .Message = message,
            .Success = False
        }
        Return result
    End Function

    ''' <summary>
    ''' Gets a human-readable string of the status and the message or the error, depending on the success state.
    ''' </summary>
    ''' <returns>
    ''' A <see cref="System.String" /> that represents the status of this instance.
    ''' </returns>
    ''' <remarks>
    ''' This method does not include neither the <see cref="Answer"/> nor the <see cref="AnswerString"/> information.
    ''' </remarks>
    Public Overrides Function ToString() As String
        ' Any type other than Single is written as a multiple result.
        Select Case ResultType
            Case WebsocketSendingResultType.Single
                Return BuildSingleResultString()
            Case Else
                Return BuildMultipleResultString()
        End Select
    End Function

    Private Function BuildSingleResultString() As String
        Dim result As New StringBuilder

        If Success Then
            result.Append("OK")
            ' Only a success can end here with just "OK". A failure always appends the separator
            ' and the message, even an empty one, giving "FAIL - ".
            If String.IsNullOrWhiteSpace(Message) Then
                Return result.ToString
            End If
        Else
            result.Append("FAIL")
        End If

        result.Append(" - ")
        result.Append(Message)

        ' For example, a failure with Message "timeout" and ErrorMessage "x" gives "FAIL - timeout
        ' - Error: x".
        If String.IsNullOrWhiteSpace(ErrorMessage) Then
            Return result.ToString
        End If

        result.Append(" - Error: ")
        result.Append(ErrorMessage)

        Return result.ToString
    End Function

    Private Function BuildMultipleResultString() As String
        Dim result As New StringBuilder

        For Each e In MultiRequestDetails
            ' Entries are joined without a separator, and each nested result formats itself, so
            ' nested multiple results expand. For example: "[a]: OK[b]: FAIL - x".
            result.Append("["c).Append(e.Id).Append("]: ").Append(e.Result.ToString())
        Next

        Return result.ToString
    End Function

End Class

''' <summary>
''' Represents the result of a web socket request to a specific client for one entity, for example a fritz device terminal.
''' </summary>
Public Class WebsocketSendingResultDetail
    ''' <summary>
    ''' Gets or sets the type of the identifier.
    ''' </summary>
    ''' <value>
    ''' The type of the identifier.
    ''' </value>
    Public Property TypeOfId As String
    ''' <summary>
    ''' Gets or sets the identifier of the entity.
    ''' </summary>
    ''' <value>
    ''' The identifier of the entity.
    ''' </value>
    Public Property Id As String

    ''' <summary>
    ''' Gets or sets the result of the entity's request.
    ''' </summary>
    ''' <value>
    ''' The result of this request.
    ''' </value>
    Public Property Result As WebsocketSendingResult
End Class
