''' <summary>
''' One upsert column: its name, the SQL text for its value, whether it is a conflict key, whether
''' the insert skips it.
''' </summary>
Public Class SQLiteUpsertParameter

#Region "Public Properties"

    Public ReadOnly Property ColumnName As String
    ''' <summary>
    ''' This is SQL text placed into the statement as written.
    ''' </summary>
    Public ReadOnly Property ParameterValue As String
    Public ReadOnly Property IsKeyParameter As Boolean
    ''' <summary>
    ''' In some situation there is an insert value or sequence that should not be an column name in insert statement
    ''' </summary>
    Public ReadOnly Property OmitFromInsertColumns As Boolean

#End Region

#Region "Public Contructor"

    Public Sub New(columnName As String, parameterValue As String, isKeyParameter As Boolean, omitFromInsertColumns As Boolean)

        Me.ColumnName = columnName
        Me.ParameterValue = parameterValue
        Me.IsKeyParameter = isKeyParameter
        Me.OmitFromInsertColumns = omitFromInsertColumns

    End Sub

#End Region

End Class
