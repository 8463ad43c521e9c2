Imports Newtonsoft.Json.Linq

''' <summary>
''' Event data that pairs a request identifier with its JSON answer.
''' </summary>
Public Class RequestResultWithAnswerEventArgs
    Inherits EventArgs

    Public Property RequestId As String
    ''' <summary>
    ''' Stays Nothing until whoever raises the event assigns it.
    ''' </summary>
    Public Property Answer As JObject

End Class
