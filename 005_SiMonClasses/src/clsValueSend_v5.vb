Imports System.Xml.Serialization

''' <summary>
''' Sendeparameter für Abfrage-Wert und Schreib-Wert.
''' </summary>
<Serializable>
Public Class clsValueSend_v5
    Inherits clsValueSend_v4

    ''' <summary>
    ''' Serializable field name. Renaming it changes the binary layout shared by sender and
    ''' host.
    ''' </summary>
    Private _MigType() As Integer

    ''' <summary>
    ''' Holt oder setzt die Migrationstypen, welche das Host ausführen kann:
    ''' 0 - GetMeasurements
    ''' 1 - GetMeasurementsByName
    ''' 2 - GetLatestMeasurements
    ''' 3 - GetLatestMeasurementsByName
    ''' 4 - GetLatestMeasurementsByValueBounds
    ''' 5 - GetLatestMeasurementsByValueBoundsDescending
    ''' 6 - GetMeasurementsByPeriod
    ''' 7 - GetMeasurementsByPeriodByName
    ''' </summary>
    ''' <returns></returns>
    Public Property MigType() As Integer()
        Get
            Return _MigType
        End Get
        Set(value As Integer())
            ' Stores the caller's array reference. Values outside the documented 0 to 7 are
            ' not rejected here.
            _MigType = value
        End Set
    End Property

End Class
