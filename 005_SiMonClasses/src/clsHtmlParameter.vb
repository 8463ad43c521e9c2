''' <summary>
''' Two immutable result types whose values are set once in their constructors: IncludeResult pairs
''' a schema string with a replaces string, and SimonButtonClickData carries a schema name, a target
''' grid and an array of replace strings.
''' </summary>
Public Class IncludeResult

#Region "Properties"

    Public ReadOnly Property Schema As String
    Public ReadOnly Property Replaces As String

#End Region

#Region "Con-/Destructor"

    Public Sub New(schema As String,
                   replaces As String)

        Me.Schema = schema
        Me.Replaces = replaces

    End Sub

#End Region

End Class

Public Class SimonButtonClickData

    Public ReadOnly Property SchemaName As String
    Public ReadOnly Property TargetGrid As String
    Public ReadOnly Property Replaces As String()

#Region "Con-/Destructor"

    Public Sub New(schemaName As String,
                   targetGrid As String,
                   replaces As String())

        Me.SchemaName = schemaName
        Me.TargetGrid = targetGrid
        Me.Replaces = replaces

    End Sub

    Public Overrides Function ToString() As String

        ' Replaces must not be Nothing here, since String.Join rejects a null array; for example,
        ' {"a","b"} is shown as 'a|b'.
        Return $"TargetSchema: '{SchemaName}', TargetGrid: '{TargetGrid}', Replaces: '{String.Join("|", Replaces)}'"

    End Function

#End Region

End Class
