Imports System.Xml.Serialization

''' <summary>A container class for xml serialisation of schema and data for creating 'GridCustomPanel' controls based on the given xml schema.</summary>
Public Class WebsocketDataContainer

    <XmlElement> Public Property Label As String
    <XmlElement> Public Property Data As String

    Public Sub New(label As String, data As String)

        Me.Label = label
        Me.Data = data

    End Sub

    ''' <summary>
    ''' XmlSerializer needs a public parameterless constructor to create instances when reading.
    ''' </summary>
    Public Sub New()

    End Sub

End Class
