''' <summary>
''' Name-value filter pairs, joined by And unless the connector is changed.
''' </summary>
Public Class clsDBIdentifierInformation
    Public Property Identifiers As New List(Of (Identifier As String, Value As Object))
    Public Property IdentifiersConnector As DBQueryConnector = DBQueryConnector.And
End Class
