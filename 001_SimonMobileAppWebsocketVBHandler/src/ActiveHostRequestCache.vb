Imports System.Threading
Imports Newtonsoft.Json.Linq
Imports WebSockets.Common

''' <summary>Caches active requests from the app to the host and triggers events when answers were received</summary>
Public Class ActiveHostRequestCache
    Implements IActiveHostRequestCache

    ''' <summary>Contains all pending/active requests</summary>
    Private ReadOnly _ActiveRequests As HashSet(Of String) = New HashSet(Of String)

    ''' <summary>Needed to synchronise access to requests</summary>
    Private ReadOnly _RequestSemaphore As SemaphoreSlim = New SemaphoreSlim(1, 1)

    ''' <summary>Event that forwards answers from the host to app</summary>
    Public Event RequestHasBeenAnswered As EventHandler(Of RequestResultWithAnswerEventArgs) Implements IActiveHostRequestCache.RequestHasBeenAnswered

    ''' <summary>Registers the request and returns if the initiall registering was successful</summary>
    ''' <param name="requestId">Unique identifier of the request</param>
    ''' <returns>True if the request was successfully registered, false otherwise</returns>
    Public Function RegisterRequest(requestId As String) As Boolean Implements IActiveHostRequestCache.RegisterRequest
        ' Returns False when the ID is already registered, so a duplicate ID is not tracked
        ' twice and one DismissRequest removes it.
        Try
            _RequestSemaphore.Wait()
            Return _ActiveRequests.Add(requestId)
        Finally
            _RequestSemaphore.Release()
        End Try
    End Function

    ''' <summary>Request is no longer active</summary>
    ''' <param name="requestId">Unique identifier of the request</param>
    Public Sub DismissRequest(requestId As String) Implements IActiveHostRequestCache.DismissRequest
        Try
            _RequestSemaphore.Wait()
            ' Removing an unknown ID does nothing, so dismissing twice is harmless.
            _ActiveRequests.Remove(requestId)
        Finally
            _RequestSemaphore.Release()
        End Try
    End Sub

    ''' <summary>Answers the request from the host</summary>
    ''' <param name="requestId">Unique identifier of the request</param>
    ''' <param name="answerData">Answer from the host</param>
    Public Sub AnswerRequest(requestId As String, answerData As JObject) Implements IActiveHostRequestCache.AnswerRequest
        ' Answers for unknown or dismissed IDs are dropped silently. An answer does not remove
        ' the ID, so every further answer raises the event again until DismissRequest is
        ' called.
        Try
            _RequestSemaphore.Wait()
            If _ActiveRequests.Contains(requestId) = False Then
                Return
            End If
            ' Handlers run while the semaphore is held. SemaphoreSlim is not reentrant, so a
            ' handler that calls back into this cache blocks forever.
            RaiseEvent RequestHasBeenAnswered(Me, New RequestResultWithAnswerEventArgs With {.Answer = answerData, .RequestId = requestId})
        Finally
            _RequestSemaphore.Release()
        End Try
    End Sub

End Class
