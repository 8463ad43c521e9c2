''' <summary>
''' Wraps a list of clsConfigNModbusSlave entries, initialised empty rather than Nothing.
''' </summary>
Public Class ModbusSlaves
    Public Property Slaves As New List(Of clsConfigNModbusSlave)
End Class
