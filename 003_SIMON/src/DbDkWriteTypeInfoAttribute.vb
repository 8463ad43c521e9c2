''' <summary>
''' Tags fields with a count and which databases, config or history, they target.
''' </summary>
<AttributeUsage(AttributeTargets.Field)>
Public Class DbDkWriteTypeInfoAttribute
    Inherits Attribute
    Public Count As Integer
    Public TargetsConfigDB As Boolean
    Public TargetsHistoryDB As Boolean

End Class
