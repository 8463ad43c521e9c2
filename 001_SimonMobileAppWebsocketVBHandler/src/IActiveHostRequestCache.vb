' Contract for tracking pending host requests by ID: register them, answer them with JSON or
' dismiss them, with an event for answered requests.
Imports Newtonsoft.Json.Linq
Imports SiMon_Classes

Public Interface IActiveHostRequestCache
    Event RequestHasBeenAnswered As EventHandler(Of RequestResultWithAnswerEventArgs)

    Sub AnswerRequest(requestId As String, answerData As JObject)

    Sub DismissRequest(requestId As String)

    Function RegisterRequest(requestId As String) As Boolean
End Interface
