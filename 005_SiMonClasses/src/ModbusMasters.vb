''' <summary>
''' Wraps a list of clsConfigNModBusMaster entries, initialised empty rather than Nothing.
''' </summary>
Public Class ModbusMasters
    Public Property Masters As New List(Of clsConfigNModBusMaster)
End Class
