''' <summary>
''' Diagram settings where the name defaults to the current date-time text, X is synced and Y is
''' not.
''' </summary>
Public Class clsValueViewerDiagramConfig
    Public Property Name As String = Date.Now.ToString
    Public Property SyncX As Boolean = True
    Public Property SyncY As Boolean = False


    Public Property DKs As List(Of clsDataKonfigIdentifier) = New List(Of clsDataKonfigIdentifier)
End Class
