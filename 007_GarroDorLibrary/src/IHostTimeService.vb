' Contract for the host's clock service. Reload handling is split into OnReload and FinishReload.
' Startup triggers and time-based triggers each start and stop separately. The time values are
' registered as clsDataKonfig items and exposed one per property.
Imports SiMon_Classes

Public Interface IHostTimeService

    Sub OnReload()
    Sub FinishReload()
    Sub RegisterTimeDK(Optional dk As clsDataKonfig = Nothing)
    Sub StartOnStartupTriggers()
    Function CancelOnStartupTriggers() As Boolean
    Sub StartTimeBasedTriggers()
    Sub StopTimeBasedTriggers()
    ''' <summary>
    ''' The single Object sender matches the System.Threading.TimerCallback signature, so this
    ''' method can serve directly as a threading-timer callback.
    ''' </summary>
    Sub ThreadingTimerDate_Tick(ByVal sender As Object)
    Sub UnregisterTimeDK()
    '' time related
    ReadOnly Property JahrDK As clsDataKonfig
    ReadOnly Property MonatDK As clsDataKonfig
    ReadOnly Property TagDK As clsDataKonfig
    ReadOnly Property StundeDK As clsDataKonfig
    ReadOnly Property MinuteDK As clsDataKonfig
    ReadOnly Property SekundeDK As clsDataKonfig
    ReadOnly Property MillisecondsDK As clsDataKonfig
    ReadOnly Property DatumDK As clsDataKonfig
    ReadOnly Property UhrzeitMinuteDK As clsDataKonfig
    ReadOnly Property UhrzeitSekundeDK As clsDataKonfig
    ReadOnly Property TicksDK As clsDataKonfig
    ReadOnly Property MinutenTicksDK As clsDataKonfig
    ReadOnly Property DateTimeDK As clsDataKonfig

    ' Zeittrigger gesperrt Input ++++++++++++
    ReadOnly Property TimeTriggerActiveDK As clsDataKonfig

End Interface
