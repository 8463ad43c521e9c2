Imports System.ComponentModel

Public Class clsConfigEvistCalc
    Implements INotifyPropertyChanged
    Implements IDevOpsChangeable
    '
    ' Dieses Assembly kann benötigt werden
    '
    Public CalcAssembly As Type
    '
    ' Ende CalcAssembly
    '
    Private Sub NotifyPropertyChanged(Optional info As String = Nothing)
        ' Called without a name, so listeners receive a null PropertyName, which by convention
        ' means every property may have changed. Only nextRun, is_running, aktiv and lastRun raise
        ' it.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private _nextRun As Date = CDate("01.01.2014 00:00")
    Public Property nextRun As Date
        Get
            Return _nextRun
        End Get
        Set(value As Date)
            _nextRun = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private _is_running As Integer = 0
    Public Property is_running As Integer
        Get
            Return _is_running
        End Get
        Set(value As Integer)
            _is_running = value
            NotifyPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' Moves nextRun to the first point on a grid of wdhPar1-sized steps that is not before
    ''' Date.Now. The grid starts from whichever is later, nextRun or wdhStart; monthly steps are
    ''' always counted from wdhStart and never before the later of the two. Example: wdhStart
    ''' 08:00, wdhTyp Minute, wdhPar1 15 and Date.Now 08:40 step through 08:15 and 08:30 to 08:45,
    ''' so nextRun becomes 08:45. Any exception is swallowed and nextRun keeps its old value,
    ''' because it is assigned only as the last step.
    ''' </summary>
    Public Sub berechneNextRun()
        Dim tmpTime As Date
        Dim DI As PortingFromFramework.DateInterval
        Dim NewRuntimeMenge As Integer
        Try
            '
            ' Diese Abfrage verhindert <> einer eventuellen falschen Einstellung Wdhstart 
            ' und soll für das Timerhandling sicherstellen, daß eine Neuberechnung nach dem Wdhstart stattfindet.
            ' der Start ist
            If nextRun < wdhStart Then
                tmpTime = wdhStart
            Else
                tmpTime = nextRun
            End If

            Select Case wdhTyp
                ' For einmalig the result is always wdhStart, even when nextRun lies later or
                ' wdhStart is already in the past.
                Case CalcWdhTyp.einmalig
                    NewRuntimeMenge = 0
                    tmpTime = wdhStart
                Case CalcWdhTyp.Minute
                    DI = PortingFromFramework.DateInterval.Minute
                    NewRuntimeMenge = wdhPar1
                Case CalcWdhTyp.Tag
                    DI = PortingFromFramework.DateInterval.Day
                    NewRuntimeMenge = wdhPar1
                Case CalcWdhTyp.Monat
                    DI = PortingFromFramework.DateInterval.Month
                    NewRuntimeMenge = wdhPar1
            End Select
            '
            ' Das Zeitintervall wird hier zu Fuß berechnet, da die Funktion Dateadd nicht mit den großen Mengen
            ' klarkommt, wenn man in die Vergangenheit zurückrechnet.
            ' 
            ' wenn die Wiederholung einmalig oder NewRuntimeMenge 0 ist, entfällt eine Berechnung
            If NewRuntimeMenge >= 1 Then
                Dim baseTime As Date = If(wdhTyp = CalcWdhTyp.Monat, wdhStart, tmpTime)
                Dim minTime As Date = tmpTime
                Dim stepCount As Integer = 0
                tmpTime = baseTime
                Do While tmpTime < minTime OrElse tmpTime < Date.Now
                    stepCount += 1
                    tmpTime = PortingFromFramework.DateAdd(DI, NewRuntimeMenge * stepCount, baseTime)
                Loop
            End If
            nextRun = tmpTime
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The numeric id is the whole identity; for id 42 this returns "42".
    ''' </summary>
    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return id.ToString()
    End Function

    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier

    End Sub

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.EvistCalc
    End Function

    Public Function GetIdentifierProperties() As IEnumerable(Of String) Implements IDevOpsChangeable.GetIdentifierProperties
        Return {NameOf(id)}
    End Function


    Public Property id As Integer
    Private _aktiv As Integer
    Public Property aktiv As Integer
        Get
            Return _aktiv
        End Get
        Set(value As Integer)
            _aktiv = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private _lastRun As Date
    Public Property lastRun As Date
        Get
            Return _lastRun
        End Get
        Set(value As Date)
            _lastRun = value
            NotifyPropertyChanged()
        End Set
    End Property

    Public Property TargetDataConfigID As Integer
    Public Property TargetDataKonfigBez As String
    Public Property TargetDataValuetyp As Integer
    Public Property Interval As Integer
    Public Property v1 As CalcMethode
    Public Property v2 As CalcAggregationsstufe
    Public Property v3 As Integer
    Public Property v3Valuetyp As Integer
    Public Property v4 As Integer
    Private _s1 As String = ""
    Public Property s1 As String
        Get
            Return _s1
        End Get
        Set(value As String)
            _s1 = value
        End Set
    End Property
    Private _s2 As String = ""
    Public Property s2 As String
        Get
            Return _s2
        End Get
        Set(value As String)
            _s2 = value
        End Set
    End Property
    Private _s3 As String = ""
    Public Property s3 As String
        Get
            Return _s3
        End Get
        Set(value As String)
            _s3 = value
        End Set
    End Property
    Private _s4 As String = ""
    Public Property s4 As String
        Get
            Return _s4
        End Get
        Set(value As String)
            _s4 = value
        End Set
    End Property
    Public Property f1 As String
    Public Property gruppe As String
    Private _preCalc As String = ""
    Public Property preCalc As String
        Get
            Return _preCalc
        End Get
        Set(value As String)
            _preCalc = value
        End Set
    End Property
    'Wiederholung und Start
    Public Property wdhStart As Date
    Public Property wdhTyp As CalcWdhTyp
    Public Property wdhPar1 As Integer
    Public Property wdhPar2 As Integer
    Public Property wdhEnde As Date

    'Weitere Properties
    Public Property refSName As String
    Public Enum CalcWdhTyp
        einmalig = 0
        Minute = 1
        Tag = 2
        Monat = 3
    End Enum
    Public Enum CalcMethode
        Summe = 1
        Minimum = 2
        Maximum = 3
        Durchschnitt = 4
        ''' <summary>
        ''' Each "_mehrere" value is its single counterpart plus 10, for example Summe 1 and
        ''' Summe_mehrere 11.
        ''' </summary>
        Summe_mehrere = 11
        Minimum_mehrere = 12
        Maximum_mehrere = 13
        Durchschnitt_mehrere = 14
        setDataKonfig = 50
        letzterTagesverlauf = 100
        letzterTagesverlaufProzentual = 101
        TagesverlaufZukunft = 102 'wird aktuell nicht verwendet
        TagesverlaufZukunftProzentual = 103 'würde aktuell nicht verwendet
        Quellcode = 998
        Funktion = 999
    End Enum
    'Aggregationsstufe der Werte
    Public Enum CalcAggregationsstufe
        ''' <summary>
        ''' The values do not follow duration order: Minute is 6, after Jahr 5, while Minuten15 is
        ''' 1.
        ''' </summary>
        Minuten15 = 1
        Stunde = 2
        Tag = 3
        Monat = 4
        Jahr = 5
        Minute = 6
    End Enum
End Class
