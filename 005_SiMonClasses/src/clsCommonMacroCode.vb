''' <summary>
''' Shared macro entry identified solely by Name, both as its identifier and as its unique property.
''' Name and Code default to empty strings rather than Nothing.
''' </summary>
Public Class clsCommonMacroCode
    Implements IDevOpsChangeable

    Public Property Name As String = String.Empty
    Public Property Code As String = String.Empty

    ''' <summary>
    ''' Ignores its arguments because the identifier is Name itself.
    ''' </summary>
    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
        'NOP
    End Sub

    ''' <summary>
    ''' Gibt die eindeutige Kennung für die Instanz zurück.
    ''' </summary>
    ''' <returns>Die eindeutige Kennung für die Instanz.</returns>
    ''' <remarks>Diese Methode ist Teil des Schnittstellenvertrags IDevOpsChangeable und dient als Identifier in DevOps.</remarks>
    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return Name
    End Function

    ''' <summary>
    ''' Gibt den DevOpsSaveType der Klasse clsCommonMacroCode zurück.
    ''' </summary>
    ''' <returns>Der DevOpsSaveType der Klasse clsCommonMacroCode.</returns>
    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.CommonMacroCode
    End Function

    ''' <summary>
    ''' Gets the property names that serve as unique identifiers.
    ''' </summary>
    ''' <returns>An IEnumerable of <see cref="String"/> containing the property names used as unique identifiers.</returns>
    Public Function GetIdentifierProperties() As IEnumerable(Of String) Implements IDevOpsChangeable.GetIdentifierProperties
        Return New List(Of String) From {NameOf(Name)}
    End Function
End Class
