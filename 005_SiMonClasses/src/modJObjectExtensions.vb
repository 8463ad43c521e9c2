' Reads a JObject property as text: True only when the property exists and its text is not blank;
' a missing property leaves result empty.
Imports System.Runtime.CompilerServices
Imports Newtonsoft.Json.Linq


Public Module modJObjectExtensions

  <Extension>
  Public Function TryGetStringValue(data As JObject, propertyName As String, ByRef result As String) As Boolean
    result = String.Empty
    Dim jToken As JToken = Nothing
    If Not data.TryGetValue(propertyName, jToken) Then Return False
    result = jToken.ToString()
    Return Not String.IsNullOrWhiteSpace(result)
  End Function
End Module
