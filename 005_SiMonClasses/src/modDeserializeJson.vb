' Wraps Newtonsoft's JsonConvert to turn a JSON string into an instance of the requested type.
Imports Newtonsoft.Json

''' <summary>Contains serialisation/deserialisation methods for <c>json</c>.</summary>
Public Module modDeserializeJson

    Public Function DeserializeJson(Of TOut)(value As String) As TOut

        Dim Output = JsonConvert.DeserializeObject(Of TOut)(value)

        Return Output

    End Function

End Module
