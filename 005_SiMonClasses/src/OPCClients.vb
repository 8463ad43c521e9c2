''' <summary>
''' Holds one list of clsConfigOPCClient objects, created empty with each instance.
''' </summary>
Public Class OPCClients
    ''' <summary>
    ''' The public setter can replace the list, including with Nothing.
    ''' </summary>
    Public Property Clients As New List(Of clsConfigOPCClient)
End Class
