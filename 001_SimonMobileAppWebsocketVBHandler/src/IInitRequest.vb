''' <summary>
''' Contract for sending an init request, with or without string parameters, and waiting for its
''' result either blocking or as a task.
''' </summary>
Public Interface IInitRequest

    Function SendAndWaitForInitRequest() As clsInitRequestResultArgs
    Function SendAndWaitForAnswer(requestParameters As Dictionary(Of String, String)) As clsInitRequestResultArgs

    Function SendAndWaitForInitRequestAsync() As Task(Of clsInitRequestResultArgs)
    Function SendAndWaitForInitRequestAsync(requestParameters As Dictionary(Of String, String)) As Task(Of clsInitRequestResultArgs)

End Interface
