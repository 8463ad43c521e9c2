''' <summary>
''' Wraps a list of clsConfigKNXNet entries, initialised empty rather than Nothing.
''' </summary>
Public Class KNXNets
    Public Property Nets As New List(Of clsConfigKNXNet)
End Class
