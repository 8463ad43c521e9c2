''' <summary>
''' Wraps a list of clsConfigBeckhoffNet entries, initialised empty rather than Nothing.
''' </summary>
Public Class BeckhoffInstances
    Public Property Instances As New List(Of clsConfigBeckhoffNet)
End Class
