' Builds the text of a SQLite INSERT ... ON CONFLICT DO UPDATE statement for one table. Callers
' create the builder with the table name, register columns through AddParameter or AddParameters,
' and then call Build. Build checks the registered set and writes the statement. A column's value
' defaults to a named placeholder, so the resulting text expects parameters bound under those
' names.
Imports System.Text

Public Class SQLiteUpsertBuilder

    Private ReadOnly _TableName As String
    ''' <summary>
    ''' Keeps the order of registration, and Build writes columns, values and updates in that order.
    ''' </summary>
    Private ReadOnly _ParameterCollection As List(Of SQLiteUpsertParameter)

    Public Sub New(tableName As String)
        Me._TableName = tableName
        Me._ParameterCollection = New List(Of SQLiteUpsertParameter)()
    End Sub

    ''' <summary>
    ''' Registers each name with its default placeholder, as a non-key column that is part of the
    ''' insert. If a name is a duplicate, the throw stops the loop, and the names before it stay
    ''' added.
    ''' </summary>
    Public Sub AddParameters(ParamArray columnNames As String())
        For Each columnName In columnNames
            AddParameter(columnName)
        Next
    End Sub
    Public Sub AddParameter(columnName As String, Optional parameterValue As String = Nothing,
                                                  Optional isKeyParameter As Boolean = False,
                                                  Optional omitFromInsertColumns As Boolean = False)

        ' Names are compared without regard to case, so Id and ID count as the same column.
        If _ParameterCollection.Any(Function(x) x.ColumnName.Equals(columnName, StringComparison.InvariantCultureIgnoreCase)) Then
            Throw New InvalidOperationException("Cannot add the same column multiple times")
        End If

        ' For a column named Name with no value given, the value becomes @Name.
        parameterValue = If(parameterValue, $"@{columnName}")

        Dim param = New SQLiteUpsertParameter(columnName, parameterValue, isKeyParameter, omitFromInsertColumns)
        _ParameterCollection.Add(param)

    End Sub

    Public Function Build() As String

        ' This list also includes omitted columns, but it is used only to check that at least one
        ' column was registered.
        Dim insertColumns = _ParameterCollection.Select(Function(x) x.ColumnName)
        ' These are the names written into the INSERT column list. Omitted columns appear only in
        ' the update list.
        Dim insertValues = _ParameterCollection.Where(Function(x) Not x.OmitFromInsertColumns).Select(Function(x) x.ColumnName)
        Dim keyColumns = _ParameterCollection.Where(Function(x) x.IsKeyParameter).Select(Function(x) x.ColumnName)
        ' Key columns are never overwritten on conflict. Each other column takes the value the
        ' insert proposed, read through excluded, or its own parameter value if omitted from the insert.
        Dim updateColumns = _ParameterCollection.Where(Function(x) Not x.IsKeyParameter).Select(Function(x) x.ColumnName)
        Dim updates = _ParameterCollection.Where(Function(x) Not x.IsKeyParameter).Select(Function(x) If(x.OmitFromInsertColumns, $"{x.ColumnName}={x.ParameterValue}", $"{x.ColumnName}=excluded.{x.ColumnName}"))
        Dim values = _ParameterCollection.Where(Function(x) Not x.OmitFromInsertColumns).Select(Function(x) x.ParameterValue)

        ' The checks run in this order, so the first rule that fails decides which message is
        ' thrown.
        If String.IsNullOrWhiteSpace(_TableName) Then
            Throw New InvalidOperationException("No or invalid table name set")

        ElseIf Not insertColumns.Any() Then
            Throw New InvalidOperationException("No columns set")

        ElseIf Not insertValues.Any() Then
            Throw New InvalidOperationException("No insert columns set")

        ElseIf Not keyColumns.Any() Then
            Throw New InvalidOperationException("No key columns set")

        ElseIf Not updateColumns.Any() Then
            Throw New InvalidOperationException("No update columns set")
        End If

        Dim sql = New StringBuilder()

        'header
        sql.Append("INSERT INTO ").Append(Me._TableName).AppendLine()

        'columns
        sql.AppendTabs(1, False).Append("("c)
        sql.AppendMultiple(insertValues, ", ")
        sql.Append(")"c).AppendLine()

        'values
        sql.AppendTabs(1, False).Append("VALUES").AppendLine()
        sql.AppendTabs(1, False).Append("("c)
        sql.AppendMultiple(values, ", ")
        sql.Append(")"c).AppendLine()

        'upsert
        sql.Append("ON CONFLICT (")
        sql.AppendMultiple(keyColumns, ", ")
        sql.Append(") DO UPDATE SET").AppendLine()
        ' For example, with key Id, column Name, and column Count omitted with the value Count+1,
        ' the insert uses (Id, Name) and the update clause is Name=excluded.Name, Count=Count+1.
        sql.AppendMultiple(updates, ", ").AppendLine()

        Return sql.ToString()

    End Function

End Class
