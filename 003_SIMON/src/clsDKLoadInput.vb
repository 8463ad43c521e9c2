''' <summary>
''' Load request made of command objects, identifier filters and a sort order per column, and it can
''' only be created within the assembly.
''' </summary>
Public Class clsDKLoadInput
    Inherits clsDBCommandObjects

    Friend Sub New()
    End Sub

    Public Property IdentifierInformation As New clsDBIdentifierInformation
    Public Property OrderIdentifiers As New Dictionary(Of String, DBOrder)
End Class
