''' <summary>
''' A write request with separate identifier, data information and returning field per operation
''' kind. OrderOfOperations starts empty.
''' </summary>
Public Class clsDKWriteInput
    Inherits clsDBCommandObjects
    ''' <summary>
    ''' Each operation kind gets its own identifier object, created when the instance is built, so
    ''' none of these four starts as Nothing.
    ''' </summary>
    Property IdentifierInformationInsert As New clsDBIdentifierInformation
    Property IdentifierInformationUpdate As New clsDBIdentifierInformation
    Property IdentifierInformationUpsert As New clsDBIdentifierInformation
    Property IdentifierInformationDelete As New clsDBIdentifierInformation
    Property OrderOfOperations As New List(Of DBOperationsWriting)
    ''' <summary>
    ''' Delete has no data-information setting; the other three default to unknown until a caller
    ''' sets them.
    ''' </summary>
    Property DataInformationInsert As DBDKWriteDataInformation = DBDKWriteDataInformation.unknown
    Property DataInformationUpdate As DBDKWriteDataInformation = DBDKWriteDataInformation.unknown
    Property DataInformationUpsert As DBDKWriteDataInformation = DBDKWriteDataInformation.unknown
    Property ReloadCache As Boolean = False


    ''' <summary>
    ''' All four returning fields, Delete included, start as an empty string rather than Nothing.
    ''' </summary>
    Property ReturningFieldDelete As String = ""
    Property ReturningFieldInsert As String = ""
    Property ReturningFieldUpdate As String = ""
    Property ReturningFieldUpsert As String = ""

    ''' <summary>
    ''' Has no body; the property initializers above set every default.
    ''' </summary>
    Public Sub New()
    End Sub

End Class
