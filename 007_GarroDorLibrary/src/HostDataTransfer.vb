' Message payloads the host reads from or writes to its websocket clients as JSON.

''' <summary>
''' Payload of "modifycacheitems": per item type, the identifiers to remove and the compressed
''' list of items to add or update.
''' </summary>
Public Class clsModifyCacheItemsArgs
    Public Property Items As New List(Of clsModifyCacheItem)
End Class

Public Class clsModifyCacheItem
    Public Property ItemType As DevOpsSaveType
    Public Property RemoveIdentifier As New List(Of String)
    Public Property AddOrUpdate As String
End Class

''' <summary>
''' Identifies a schema to delete by its name.
''' </summary>
Public Class clsSchema
    Public Property sName As String
End Class

''' <summary>
''' Tells clients which property of which user has changed.
''' </summary>
Public Class clsUserChangedInfo
    Public Property UserName As String
    Public Property PropertyName As String

    Public Sub New(userName As String, propertyName As String)
        Me.UserName = userName
        Me.PropertyName = propertyName
    End Sub
End Class
