''' <summary>
''' Holds one data write together with its prepared SQL statement and parameter list, and measures
''' the combined size of the data and the parameter text.
''' </summary>
Public Class DBStackStatementAufbereitet

    Public data As DbDkWriteArgs = Nothing
    Public statement As String = ""
    Public params As New List(Of (String, Object, String))
    Public Sub New(data As DbDkWriteArgs, statement As String, params As List(Of (String, Object, String)))
        Me.data = data
        Me.statement = statement
        Me.params = params
    End Sub


    Public Function getParamsString() As String
        Dim erg = ""
        params.ForEach(Sub(x) erg &= $"{x.Item1} {x.Item3}=?,")
        ' Drops the trailing comma, so ("a", 1, "INT") gives "a INT=?"; with no params erg is
        ' empty and Remove(-1, 1) throws ArgumentOutOfRangeException.
        Return erg.Remove(erg.Length - 1, 1)
    End Function

    Public Function GetFullLength() As Long
        Return data.GetDataLength + getParamsString.Length
    End Function

End Class
