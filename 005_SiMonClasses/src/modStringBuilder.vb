Imports System.Text
Imports System.Reflection

Module modStringBuilder

#Region "Extensions"

  ''' <summary>
  ''' Calls ToString() on each property whose name results from formatting paramNameFormat with 1 to maxParamCount.
  '''
  ''' example: GetFormattedParamValues(objNetzwerkConfig, "Param{0}", 20) would call ToString() on every property
  ''' of type clsNetzwerkConfig with propertyNames "Param1" to "Param20"
  ''' </summary>
  ''' <returns></returns>
  <Runtime.CompilerServices.Extension>
  Public Function GetFormattedParamValues(item As IParamName,
                                          paramNameFormat As String, maxParamCount As Integer) As String

    ' Names are left-aligned and padded to 20 characters, so "Param1" with value 5 gives "Param1"
    ' plus 14 spaces, then ": 5".
    Dim stringBuilder As New StringBuilder()
    Dim formatString As String = "{0, -20}: {1}"

    ' Get the type of item
    Dim t As Type = item.GetType()
    If t Is Nothing Then
      Return ""
    End If

    ' Property names are probed from 1 to maxParamCount. A number with no matching property is
    ' skipped, so gaps in the numbering produce no line.
    For i = 1 To maxParamCount

      Dim fieldName As String = String.Format(paramNameFormat, i)
      Dim info As PropertyInfo = t.GetProperty(fieldName)

      If info IsNot Nothing Then
        Dim obj = info.GetValue(item)
        Dim objDescription As String = If(obj?.ToString(), "")
        ' A null value, or one whose text is empty or whitespace, still gets a line and shows "<no
        ' value>".
        Dim displayValue = If(String.IsNullOrWhiteSpace(objDescription), "<no value>", objDescription)
        stringBuilder.AppendFormat(formatString, fieldName, displayValue).AppendLine()
      End If
    Next

    Return stringBuilder.ToString()
  End Function

#End Region

End Module
