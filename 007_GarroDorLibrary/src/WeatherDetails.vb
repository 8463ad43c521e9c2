' Stand-in for the weather forecast source: the code names no provider, and the host talks to
' no outside address, so GetWeather delivers no forecasts.

''' <summary>
''' One forecast entry; the values are texts as a provider delivers them.
''' </summary>
Public Class WeatherDetails
    Public Property RealDate As Date
    Public Property Weather As String
    Public Property MinTemperature As String
    Public Property MaxTemperature As String
    Public Property Humidity As String
    Public Property Pressure As String
    Public Property WindSpeed As String
End Class

Public Module WeatherSource
    Public Function GetWeather(latitude As String, longitude As String) As List(Of WeatherDetails)
        Return New List(Of WeatherDetails)
    End Function
End Module
