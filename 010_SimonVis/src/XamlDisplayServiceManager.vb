Imports SiMon_Classes
Imports SiMon_Common.Interfaces.Services

''' <summary>
''' Responsible for holding the most important services, that a simonViewerDisplayControl could need for running program seamlessly.
''' </summary>
''' <remarks>
''' When creating services in code, that are more advanced than what is shown here, try to ensure to set the VariableProvider and XamlReplacer in every case.
''' </remarks>
Public Class XamlDisplayServiceManager
    ''' <summary>
    ''' Gets or sets the dialog service used in Simon Classes. 
    ''' </summary>
    ''' <returns></returns>
    Public Property DialogService As ISimonDialogService = Nothing

    ''' <summary>
    ''' Gets or sets the XamlReplacer used in Simon Classes.
    ''' </summary>
    ''' <returns></returns>
    Public Property XamlReplacer As IXamlReplacer = Nothing

    ''' <summary>
    ''' Gets or sets the XamlSchemaProvider which is primarily used to read schemas into the XamlContent property.
    ''' </summary>
    ''' <returns></returns>
    Public Property XamlSchemaProvider As XamlSchemaProvider = Nothing

    ''' <summary>
    ''' Gets or sets the DatakonfigProvider used to determine the datakonfigs to be displayed by a schema or which a user is allowed to see.
    ''' </summary>
    ''' <returns></returns>
    Public Property DatakonfigProvider As DatakonfigProvider = Nothing

End Class
