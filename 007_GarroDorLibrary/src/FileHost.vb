' Runs a periodic background job, but only when the shared cache's global settings name a file
' database. In that case ImportDKValues runs once and then the timer starts. The first tick comes
' almost at once. Each later tick rearms the timer to one minute and hands the work to the
' BackgroundWorker, or tries again after five seconds if the previous run is still busy. Each step
' logs its exceptions instead of rethrowing them.
#Region "Imports"

Imports System.ComponentModel
Imports SiMon_Classes

#End Region

Public Class FileHost

#Region "Declarations and Properties"

    Private ReadOnly _Cache As clsCache
    Private ReadOnly _IniFileService As IDBSettingsService
    Private ReadOnly _TimerFileSimon As New Timers.Timer
    Private ReadOnly _Worker As New BackgroundWorker
    Public Property StartUpSchema As String = ""

#End Region

#Region "Constructor"

    Public Sub New(cache As clsCache, iniFileService As IDBSettingsService)
        _Cache = cache
        _IniFileService = iniFileService
    End Sub

#End Region

#Region "Private Methods"

    Private Sub InitialiseFileSimon()

        With _Cache

            ' One millisecond, so the first tick follows Start almost immediately; the tick
            ' handler then replaces this with the real period.
            _TimerFileSimon.Interval = New TimeSpan(0, 0, 0, 0, 1).TotalMilliseconds
            AddHandler _TimerFileSimon.Elapsed, AddressOf TimerFileSimon_Tick
            AddHandler _Worker.DoWork, AddressOf BWFileSimon_DoWork

            ' An unset or empty schema falls back to "Main"; a value assigned before this call is
            ' kept.
            If String.IsNullOrEmpty(StartUpSchema) Then StartUpSchema = "Main"

            ' Only file starts the timer; for any other type the worker never runs.
            If .xNetDB.FullInitInfo.GLOBAL.DBType = enumDBType.file Then 'INI

                ' Runs once and before the timer starts, so it always precedes the first worker
                ' run.
                ImportDKValues()
                _TimerFileSimon.Start()

            End If

        End With

    End Sub

    Public Sub ImportDKValues()
        Try

        Catch ex As Exception
            LogError(ex, False, False)
        End Try
    End Sub

    Private Sub BWFileSimon_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)

        Try

        Catch ex As Exception
            LogError(ex, False, False)
        End Try
    End Sub

    Private Sub TimerFileSimon_Tick(sender As Object, e As EventArgs)
        Try

            ' Setting Interval on a running timer restarts its countdown, so the next tick comes
            ' one minute from now; ticks keep repeating because AutoReset is left at its default
            ' of True.
            _TimerFileSimon.Interval = New TimeSpan(0, 1, 0).TotalMilliseconds
            If _Worker.IsBusy Then
                ' RunWorkerAsync throws while a run is still in progress, so this tick is skipped
                ' and retried after five seconds rather than a minute.
                _TimerFileSimon.Interval = New TimeSpan(0, 0, 5).TotalMilliseconds
                Exit Sub
            End If

            _Worker.RunWorkerAsync()

        Catch ex As Exception
            LogError(ex, False, False)
        End Try
    End Sub

#End Region

End Class
