' Stand-in for the weather forecast source: the code names no provider, and the host talks to
' no outside address, so GetWeather reads the forecasts from the file weather.csv in the host's
' working folder, one forecast a line: date;weather;min temperature;max temperature;humidity;pressure;wind speed
' (date as yyyy-MM-dd HH:mm, the values as texts as a provider delivers them). No file, no forecasts.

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
    ''' <summary>The same forecasts for any coordinates: the file stands for the host's own location.</summary>
    Public Function GetWeather(latitude As String, longitude As String) As List(Of WeatherDetails)
        Dim result As New List(Of WeatherDetails)
        If Not IO.File.Exists("weather.csv") Then Return result
        For Each line In IO.File.ReadAllLines("weather.csv").Where(Function(x) Not String.IsNullOrWhiteSpace(x))
            Dim f = line.Split(";"c)
            result.Add(New WeatherDetails With {.RealDate = Date.Parse(f(0), Globalization.CultureInfo.InvariantCulture), .Weather = f(1),
                       .MinTemperature = f(2), .MaxTemperature = f(3), .Humidity = f(4), .Pressure = f(5), .WindSpeed = f(6)})
        Next
        Return result
    End Function
End Module
