Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Xml.Serialization

Public Interface IParamName

    ''' <summary>
    ''' liefert eine Kopie des intern gespeicherten Expression Strings
    ''' </summary>
    Function GetParamValue(paramID As Integer) As String

    ''' <summary>
    ''' Counterpart to GetParamValue, addressed by the same paramID.
    ''' </summary>
    Sub SetParamValue(paramID As Integer, paramValue As String)

End Interface
