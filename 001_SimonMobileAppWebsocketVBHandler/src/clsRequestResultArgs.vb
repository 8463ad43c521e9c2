''' <summary>
''' Either a failure with a reason or a success with the answer; a success leaves UnsuccessfulReason
''' at the enum's default value.
''' </summary>
Public Class clsRequestResultArgs
    ''' <summary>
    ''' gets whether the request was successful and the next steps can be processed
    ''' </summary>
    Public ReadOnly Property WasSuccessful As Boolean

    ''' <summary>
    ''' gets the received text-answer
    ''' </summary>
    Public ReadOnly Property AnswerText As String

    ''' <summary>
    ''' gets the answer item
    ''' </summary>
    Public ReadOnly Property AnswerItem As Newtonsoft.Json.Linq.JObject

    ''' <summary>
    ''' gets the reason why request wasn't successful
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property UnsuccessfulReason As UnsuccessfulRequestReason

    ''' <summary>
    ''' creates a not successfull request result
    ''' </summary>
    ''' <param name="unsuccessfulReason"></param>
    Sub New(unsuccessfulReason As UnsuccessfulRequestReason)
        Me.WasSuccessful = False
        Me.UnsuccessfulReason = unsuccessfulReason
    End Sub
    ''' <summary>
    ''' creates a successfull request result
    ''' </summary>
    ''' <param name="answerText"></param>
    Sub New(answerText As String, answerItem As Newtonsoft.Json.Linq.JObject)
        Me.WasSuccessful = True
        Me.AnswerText = answerText
        ' answerItem is not checked, so WasSuccessful is True even when it is Nothing.
        Me.AnswerItem = answerItem
    End Sub
End Class

''' <summary>
''' specifically used for requesting the init for user or service handshake
''' </summary>
Public Class clsInitRequestResultArgs
    Inherits clsRequestResultArgs

    ''' <summary>
    ''' Adds nothing to the base class; only the type differs, so init handshake results can be told
    ''' apart from other request results.
    ''' </summary>
    Sub New(unsuccessfulReason As UnsuccessfulRequestReason)
        MyBase.New(unsuccessfulReason)
    End Sub

    Sub New(answerText As String, answerItem As Newtonsoft.Json.Linq.JObject)
        MyBase.New(answerText, answerItem)
    End Sub
End Class
