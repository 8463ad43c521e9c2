''' <summary>
''' Container class to hold a module configuration
''' </summary>
Public Class ModuleConfigurationContainer
    ''' <summary>
    ''' Typed as Object so any module configuration fits; readers must cast it back to the expected
    ''' type.
    ''' </summary>
    Public Property Configuration As Object
End Class
