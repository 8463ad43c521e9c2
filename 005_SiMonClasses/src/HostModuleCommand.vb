''' <summary>
''' Holds one host module command: its name, description text and argument list.
''' </summary>
Public Class HostModuleCommand

    Public Property Command As String = String.Empty

    Public Property Description As String = String.Empty

    Public Property Arguments As New List(Of HostModuleInteractionArgument)

End Class
