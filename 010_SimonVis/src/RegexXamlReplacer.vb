Imports SiMon_Classes

''' <summary>
''' The replacer of the viewer: XamlReplacer's regular-expression replacement of data-point,
''' include, version, platform and replace tags, over the viewer's data-point and schema providers.
''' </summary>
Public Class RegexXamlReplacer
    Inherits XamlReplacer

    Public Sub New(cache As clsCacheBase, userTag As String, datakonfigProvider As IDatakonfigProvider, schemaProvider As XamlSchemaProvider, settings As XamlReplacerSettings)
        MyBase.New(cache, userTag, datakonfigProvider, schemaProvider, False, settings)
    End Sub
End Class
