' Wraps the OneSignal REST client as a host module that sends push notifications. LoadModuleAsync
' builds the client on a thread-pool task, and UnloadModuleAsync clears it. SendNotification
' therefore reaches OneSignal only between those two calls. Outside that window, the call on the
' missing client throws inside its Try block and the method returns False. SendSimpleNotification
' takes the target network from the websocket cache's router information and passes it to
' SendNotification as a single tag filter, which the two filter classes at the end express as
' JSON.
Imports System.Threading
Imports SiMon_Classes
Imports OneSignal.RestAPIv3.Client
Imports OneSignal.RestAPIv3.Client.Resources.Notifications
Imports Newtonsoft.Json
Imports System.Threading.Tasks
Imports Simon_MobileAppWebsocketVBHandler

Public Class OneSignalModule
    Inherits SiMonModuleBase

    Private ReadOnly _System As String = "OneSignal"
    Private ReadOnly _WebsocketCache As IHostWebsocketCache
    ''' <summary>
    ''' Set by CopiedLoad and reset to Nothing by CopiedUnLoad; SendNotification uses it without a
    ''' null check and relies on its Try block instead.
    ''' </summary>
    Private _MyOneSignalClient As OneSignal.RestAPIv3.Client.OneSignalClient

    Public Sub New(cacheinstance As clsCacheBase, websocketCache As IHostWebsocketCache)
        MyBase.New(cacheinstance)
        Me.ModuleID = SiMonModuleID.OneSignal
        Me.InitOrderNumber = 3
        Me.ShutDownOrderNumber = 19
        Me.SystemName = "[OneSignal]"
        _WebsocketCache = websocketCache

    End Sub

    Public Overrides Property ModuleID As SiMonModuleID
    Public Overrides Property InitOrderNumber As Long
    Public Overrides Property ShutDownOrderNumber As Long

    Public Overrides Property SystemName As String

    ''' <summary>
    ''' Runs through Task.Run from LoadModuleAsync; a failure while building the client is only
    ''' logged, so loading still reports success and the client stays Nothing.
    ''' </summary>
    Private Sub CopiedLoad()
        Try
            LogInfoForHostStartUpAndPush(String.Format("{0} init", SystemName))
            _MyOneSignalClient = New OneSignal.RestAPIv3.Client.OneSignalClient("YOUR_ONESIGNAL_API_KEY", "https://onesignal.com/api/v1")
            LogInfoForHostStartUpAndPush(String.Format("{0} init done", SystemName))
        Catch ex As Exception
            LogErrorForHostStartUpAndPush(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Called from UnloadModuleAsync; after it runs, SendNotification returns False until the
    ''' module is loaded again.
    ''' </summary>
    Private Sub CopiedUnLoad()
        Try
            LogInfoAndPush(String.Format("{0} Unloading...", SystemName), False)
            _MyOneSignalClient = Nothing
        Catch ex As Exception
            LogErrorAndPush(ex, False)
        End Try
    End Sub

    Public Function SendNotification(Headers As Dictionary(Of String, String), Contents As Dictionary(Of String, String), Optional Tags As List(Of String) = Nothing, Optional Users As List(Of String) = Nothing, Optional Segments As List(Of String) = Nothing) As Boolean
        Try
            ' In silent mode nothing is sent, and the caller sees False, the same result as a
            ' failed send.
            If HostSettings.SilentMode Then Return False
            ' Stays Nothing when Tags is Nothing, so the options carry no filter list; an empty
            ' Tags list instead yields an empty filter list.
            Dim filters As List(Of OneSignal.RestAPIv3.Client.Resources.Notifications.INotificationFilter) = Nothing

            If Tags IsNot Nothing Then
                filters = New List(Of OneSignal.RestAPIv3.Client.Resources.Notifications.INotificationFilter)
                For Each Tag As String In Tags
                    ' An OR operator is placed between consecutive tag filters, never before the
                    ' first: Tags {"A","B"} gives [tag A exists, OR, tag B exists], so a device
                    ' carrying any one of the tags qualifies.
                    If filters.Count > 0 Then filters.Add(New clsMyTagOperatorFilter)
                    filters.Add(New clsMyTagNotificationFilter With {.key = Tag})
                Next
            End If

            Dim opt As New OneSignal.RestAPIv3.Client.Resources.Notifications.NotificationCreateOptions With {.AppId = New Guid("00000000-0000-0000-0000-000000000000"),
                .Filters = filters,
                .IncludePlayerIds = Users,
                .IncludedSegments = Segments,
                .ContentAvailable = True,
                .IosCategory = "myPushCategory",
                .IosBadgeType = IosBadgeTypeEnum.Increase,
                .IosBadgeCount = 1
            }

            'Add Headers
            For Each heading As KeyValuePair(Of String, String) In Headers
                opt.Headings.Add(heading.Key, heading.Value)
            Next
            'Add Contents
            For Each content As KeyValuePair(Of String, String) In Contents
                opt.Contents.Add(content.Key, content.Value)
            Next

            ' Any exception here or above, including from a Nothing Headers or Contents
            ' dictionary, lands in the Catch block, which logs it and returns False; reaching
            ' Return True means Create returned without throwing.
            Dim Result As OneSignal.RestAPIv3.Client.Resources.Notifications.NotificationCreateResult = _MyOneSignalClient.Notifications.Create(opt)
            Return True
        Catch ex As Exception
            LogErrorAndPush(ex, False)
            Return False
        End Try
    End Function

    Public Function SendSimpleNotification(Headers As Dictionary(Of String, String), Contents As Dictionary(Of String, String)) As Boolean
        ' Send push notification from the websocket handler, 
        ' 1. Read the target network out of the websocket handler routing information
        ' 2. Filter notifications against this tag
        Dim _Router As RouterInformation
        Dim _Tag As String

        With _WebsocketCache
            _Router = .RouterInfo
            With _Router
                _Tag = .TargetNetwork
            End With
        End With
        ' With no target network there is no tag to filter on, so nothing is sent and False is
        ' returned.
        If String.IsNullOrEmpty(_Tag) Then Return False

        ' A single tag produces the filter list [tag exists] with no operator entry.
        Return SendNotification(Headers, Contents, New List(Of String) From {_Tag})

    End Function

    Public Overrides Async Function LoadModuleAsync(ct As CancellationToken) As Task(Of SiMonModuleResult)

        ' The result is success even when CopiedLoad caught and logged an error.
        Await Task.Run(Sub() CopiedLoad())
        Return SiMonModuleResult.success

    End Function

    Public Overrides Async Function UnloadModuleAsync(ct As CancellationToken) As Task(Of SiMonModuleResult)

        Await Task.Run(Sub() CopiedUnLoad())
        Return SiMonModuleResult.success

    End Function

End Class

''' <summary>
''' Serialized by Newtonsoft under its JsonProperty names as a filter that matches devices having a
''' tag named by key; field and relation are fixed.
''' </summary>
Class clsMyTagNotificationFilter
    Implements OneSignal.RestAPIv3.Client.Resources.Notifications.INotificationFilter

    <JsonProperty("field")>
    Public ReadOnly Property field As String = "tag"

    <JsonProperty("key")>
    Public Property key As String = ""

    <JsonProperty("relation")>
    Public ReadOnly Property relation As String = "exists"

End Class

''' <summary>
''' Serializes to an operator entry whose OR value joins the filter before it with the filter after
''' it in the list.
''' </summary>
Class clsMyTagOperatorFilter
    Implements OneSignal.RestAPIv3.Client.Resources.Notifications.INotificationFilter

    <JsonProperty("operator")>
    Public ReadOnly Property myoperator As String = "OR"

End Class
