''' <summary>
''' Lets DevOps code get or set an item's identifier, save type and identifying property names.
''' </summary>
Public Interface IDevOpsChangeable

    Function GetIdentifier() As String
    Sub SetIdentifier(ParamArray identifierValues() As String)
    Function GetDevOpsSaveType() As DevOpsSaveType
    Function GetIdentifierProperties() As IEnumerable(Of String)
End Interface
