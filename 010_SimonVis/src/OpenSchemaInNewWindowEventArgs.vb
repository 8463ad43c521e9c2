''' <summary>
''' This class contains the information for a request for a new main window control with a certain schema.
''' </summary>
Public Class OpenSchemaInNewWindowEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Only the schema name is required. Replaces and login data default to Nothing, and
    ''' EditReplaces defaults to False.
    ''' </summary>
    Public Sub New(schemaName As String, Optional replaces As String() = Nothing, Optional editReplaces As Boolean = False, Optional loginInformation As clsSiMonLoginData = Nothing)
        Me.SchemaName = schemaName
        Me.Replaces = replaces
        Me.EditReplaces = editReplaces
        Me.LoginInformation = loginInformation
    End Sub

    Public ReadOnly Property EditReplaces As Boolean
    Public ReadOnly Property SchemaName As String
    Public ReadOnly Property Replaces As String()
    Public ReadOnly Property LoginInformation As clsSiMonLoginData
End Class
