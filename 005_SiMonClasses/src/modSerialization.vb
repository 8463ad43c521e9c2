Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization

Public Module modSerialization

#Region "Serialize"

  ''' <summary>
  ''' Serializes serializeable elements into a string
  ''' </summary>
  ''' <typeparam name="T">Serializeable classtype</typeparam>
  ''' <param name="value">Object to serialize into String</param>
  ''' <returns></returns>
  Function Serialize(Of T)(value As T) As String
    Dim rtVal = ""
    ' Nothing and a failed serialization both return an empty string, so callers cannot tell them
    ' apart.
    If value Is Nothing Then
      Return String.Empty
    End If
    Dim r As String = Nothing
    If TrySerialize(value, r) Then
      rtVal = r
    End If
    Return rtVal
  End Function

  Function TrySerialize(Of T)(value As T, ByRef result As String) As Boolean
    result = Nothing
    Try

      ' The serializer is built for the static type T. An instance of a derived type passed as T
      ' is serialized only if that type is known to the serializer; otherwise an exception is
      ' logged and False is returned.
      Dim serializer = New XmlSerializer(GetType(T))
      ' An XmlWriter over a StringWriter declares encoding utf-16 in its output.
      Dim writer = New StringWriter()
      Using xmlWriter = System.Xml.XmlWriter.Create(writer)

        serializer.Serialize(xmlWriter, value)
        serializer = Nothing
        result = writer.ToString()
      End Using

    Catch ex As Exception
      LogError(ex, True)
      Return False
    End Try
    ' Whitespace-only output also counts as failure, even when no exception occurred.
    Return Not String.IsNullOrWhiteSpace(result)
  End Function

  ''' <summary>
  ''' Serializes serializeable Types into a string.
  ''' xmlWriteSettings can be used to eleminate the first line:
  ''' <?xml version="1.0" encoding="utf-8"?>
  ''' by setting xmlWriterSettings.OmitXmlDeclaration = True
  ''' </summary>
  ''' <param name="valueType">Type to serialize into String</param>
  ''' <param name="value">Object to serialize into String</param>
  ''' <param name="settings">Optional: Controls the formatting of the output XML</param>
  ''' <returns></returns>
  Function SerializeTyped(valueType As Type, value As Object, Optional settings As XmlWriterSettings = Nothing) As String
    Dim rtVal = ""

    If value Is Nothing Then
      Return String.Empty
    End If

    Try

      Dim serializer = New XmlSerializer(valueType)
      Dim writer = New StringWriter()
      ' With settings left as Nothing, the default writer settings apply.
      Using xmlWriter = System.Xml.XmlWriter.Create(writer, settings)
        serializer.Serialize(xmlWriter, value)
        serializer = Nothing
        Return writer.ToString()
      End Using

    Catch ex As Exception
      LogError(ex, True)
    End Try

    Return rtVal
  End Function

#End Region

#Region "Deserialize"

  Function Deserialize(Of T)(value As String) As T
    ' Any failure, including malformed XML or a null stream, is logged and returns the default of
    ' T.
    Dim rtVal As T = Nothing
    Try
      Dim serializer = New XmlSerializer(GetType(T))
      Using xmlReader = System.Xml.XmlReader.Create(GenerateStreamFromString(value))
        rtVal = CType(serializer.Deserialize(xmlReader), T)
      End Using
      serializer = Nothing
    Catch ex As Exception
      LogError(ex, True)
    End Try
    Return rtVal
  End Function

  Public Function GenerateStreamFromString(s As String) As Stream
    Try
      Dim stream As New MemoryStream()
      ' The text is written as UTF-16 with a byte order mark, which the reader uses to detect the
      ' encoding.
      Dim writer As New StreamWriter(stream, System.Text.Encoding.Unicode)
      writer.Write(s)
      writer.Flush()
      stream.Position = 0
      ' The writer is dropped, not disposed, because disposing it would close the stream being
      ' returned. The stream is rewound to 0 and belongs to the caller.
      writer = Nothing
      Return stream
    Catch ex As Exception
      LogError(ex, True)
    End Try
    Return Nothing
  End Function

  ''' <summary>
  ''' Deserializes a given string into the provided Type.
  ''' </summary>
  ''' <param name="valueType">Class type to deserialize into</param>
  ''' <param name="value">String to be deserialized into the given <see cref="valueType"/></param>
  ''' <returns></returns>
  Function DeserializeTyped(valueType As Type, value As String) As Object
    Dim rtVal = Nothing
    Try
      Dim serializer = New XmlSerializer(valueType)
      Using xmlReader = System.Xml.XmlReader.Create(GenerateStreamFromString(value))
        rtVal = serializer.Deserialize(xmlReader)
      End Using
      serializer = Nothing
    Catch ex As Exception
      LogError(ex, True)
    End Try
    Return rtVal
  End Function

#End Region

End Module
