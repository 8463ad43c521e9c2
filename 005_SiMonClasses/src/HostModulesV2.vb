''' <summary>
''' An inteeraction invokes an action in a module
''' It is different from a command, as it has a feedback
''' </summary>
''' <remarks>
''' Also, it should be directed to a URL
''' </remarks>
Public Class HostModuleRequest


  Public Property Request As String = String.Empty
  Public Property Description As String = String.Empty
  ''' <summary>
  ''' Starts as an empty list so arguments can be added without a null check.
  ''' </summary>
  Public Property Arguments As List(Of HostModuleInteractionArgument) = New List(Of HostModuleInteractionArgument)

End Class

Public Class HostModuleInteractionArgument
  Public Property Name As String = String.Empty
  Public Property Description As String = String.Empty

  Public Property ArgumentType As HostModuleInteractionArgumentType
  ''' <summary>
  ''' The value is typed Object, so nothing here checks it against ArgumentType.
  ''' </summary>
  Public Property DefaultValue As Object

  Public Property Choices As List(Of HostModuleInteractionArgumentChoice) = New List(Of HostModuleInteractionArgumentChoice)

End Class

Public Class HostModuleInteractionArgumentChoice
  Public Property Description As String = String.Empty
  Public Property ArgumentType As HostModuleInteractionArgumentType
  Public Property Value As Object

End Class

''' <summary>
''' Pairs a supplied value with an argument Name. Value is untyped like DefaultValue.
''' </summary>
Public Class HostModuleInteractionArgumentValue

  Public Property Name As String = String.Empty
  Public Property ArgumentType As HostModuleInteractionArgumentType
  Public Property Value As Object

End Class
