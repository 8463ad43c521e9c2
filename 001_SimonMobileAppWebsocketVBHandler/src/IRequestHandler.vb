''' <summary>
''' Shared base for login handlers, exposing a StatusMessage event with a sender and text.
''' </summary>
Public Interface IRequestHandler

    Event StatusMessage(sender As Object, message As String)

End Interface
