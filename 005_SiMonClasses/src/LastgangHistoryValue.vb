''' <summary>
''' Holds one Double value together with a weekday and an hour. All three are plain read/write
''' properties with backing fields, with no range checks and no change notification, so any integer
''' is accepted for Weekday and Hour.
''' </summary>
Public Class LastgangHistoryValue
    Private _weekday As Integer
    Public Property Weekday() As Integer
        Get
            Return _weekday
        End Get
        Set(value As Integer)
            _weekday = value
        End Set
    End Property

    Private _hour As Integer
    Public Property Hour() As Integer
        Get
            Return _hour
        End Get
        Set(value As Integer)
            _hour = value
        End Set
    End Property

    Private _value As Double
    Public Property Value() As Double
        Get
            Return _value
        End Get
        Set(value As Double)
            _value = value
        End Set
    End Property
End Class
