' Bundles one value to be written together with its timestamp and handling flags. The four
' constructors differ only in the type of their first argument: Double, String, Integer or Date.
' Each one fills just the matching InputValue property and leaves the others at their defaults,
' which are an empty string, 0 or the default Date. normalWriteRoutine is stored as
' IsLastValueDifferentFromNewValue and defaults to True.
Imports WebSockets.Common

Public Class clsWriteAction_Input
    Public Property InputValueString As String = ""
    Public Property InputValueNumeric As Double
    Public Property InputValueIntBool As Integer
    Public Property InputValueDateTime As Date
    Public Property InputDate As Date
    Public Property IsFromUDP As Boolean
    Public Property DontTrigger As Boolean
    Public Property IsLastValueDifferentFromNewValue As Boolean
    ''' <summary>
    ''' Stays Nothing unless a constructor receives a list. The constructor stores the reference it
    ''' is given, so later changes to that list are seen through this property.
    ''' </summary>
    Public Property WebsocketsToIgnore As List(Of WebSocketBase) = Nothing

    ''' <summary>
    ''' The parameters are ByRef, but no constructor assigns to them, so the caller's variables
    ''' never change. The overload is chosen by argument type: New clsWriteAction_Input(1, d, False,
    ''' False) picks the Integer constructor and sets InputValueIntBool to 1, while passing 1.0
    ''' picks this one and sets InputValueNumeric to 1.0.
    ''' </summary>
    Public Sub New(ByRef inputValueNumeric As Double, ByRef inputDate As Date, ByRef isFromUDP As Boolean, ByRef dontTrigger As Boolean, Optional ByRef normalWriteRoutine As Boolean = True, Optional websocketsToIgnore As List(Of WebSocketBase) = Nothing)
        Me.InputValueNumeric = inputValueNumeric

        Me.InputDate = inputDate
        Me.IsFromUDP = isFromUDP
        Me.DontTrigger = dontTrigger
        Me.IsLastValueDifferentFromNewValue = normalWriteRoutine
        Me.WebsocketsToIgnore = websocketsToIgnore
    End Sub

    Public Sub New(ByRef inputValueString As String, ByRef inputDate As Date, ByRef isFromUDP As Boolean, ByRef dontTrigger As Boolean, Optional ByRef normalWriteRoutine As Boolean = True, Optional websocketsToIgnore As List(Of WebSocketBase) = Nothing)
        Me.InputValueString = inputValueString
        Me.InputDate = inputDate
        Me.IsFromUDP = isFromUDP
        Me.DontTrigger = dontTrigger
        Me.IsLastValueDifferentFromNewValue = normalWriteRoutine
        Me.WebsocketsToIgnore = websocketsToIgnore
    End Sub

    Public Sub New(ByRef inputValueIntBool As Integer, ByRef inputDate As Date, ByRef isFromUDP As Boolean, ByRef dontTrigger As Boolean, Optional ByRef normalWriteRoutine As Boolean = True, Optional websocketsToIgnore As List(Of WebSocketBase) = Nothing)
        Me.InputValueIntBool = inputValueIntBool
        Me.InputDate = inputDate
        Me.IsFromUDP = isFromUDP
        Me.DontTrigger = dontTrigger
        Me.IsLastValueDifferentFromNewValue = normalWriteRoutine
        Me.WebsocketsToIgnore = websocketsToIgnore
    End Sub

    Public Sub New(ByRef inputValueDateTime As Date, ByRef inputDate As Date, ByRef isFromUDP As Boolean, ByRef dontTrigger As Boolean, Optional ByRef normalWriteRoutine As Boolean = True, Optional websocketsToIgnore As List(Of WebSocketBase) = Nothing)
        Me.InputValueDateTime = inputValueDateTime
        Me.InputDate = inputDate
        Me.IsFromUDP = isFromUDP
        Me.DontTrigger = dontTrigger
        Me.IsLastValueDifferentFromNewValue = normalWriteRoutine
        Me.WebsocketsToIgnore = websocketsToIgnore
    End Sub

    ''' <summary>
    ''' Starts as False and is not touched by any constructor, so it changes only when it is set
    ''' after construction.
    ''' </summary>
    Property DateIsOld As Boolean = False
End Class
