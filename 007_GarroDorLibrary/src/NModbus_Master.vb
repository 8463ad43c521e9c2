' Runs a Modbus TCP master that builds one shared connection from its configuration and wraps each
' configured read and write address in an item object. Two independent polling loops then drive
' those items. The read loop wakes every configured interval, counts down each read item and, when
' one is due, reads coils, inputs or registers over the shared connection and hands the values to
' the item to store. The write loop wakes once a second and lets each due write item push its
' value. InitializeObject must be called after construction to start both loops, and stopWorkAsync
' halts reading and tears down the connection.
Option Strict On

Imports System.Collections.ObjectModel
Imports SiMon_Classes

Public Class NModbus_Master
    Private readItems As New ObservableCollection(Of clsNModbusReadItem)
    Private writeItems As New ObservableCollection(Of clsNModbusWriteItem)
    ''' <summary>
    ''' Milliseconds slept between read passes, passed to Task.Delay after each full pass over the
    ''' read items.
    ''' </summary>
    Private myReadInterval As Int64
    ''' <summary>
    ''' Cleared by stopWorkAsync and checked by the read loop before each item. The write loop never
    ''' checks it and stops only on cancellation.
    ''' </summary>
    Private BGWmayRun As Boolean = True
    ''' <summary>
    ''' Shared by all read items rather than kept per item, and successful reads do not reset it, so
    ''' failures from any address add up toward the reload threshold.
    ''' </summary>
    Private errorCounterRead As Integer
    Private Systemname As String = "[NModbus_Master]"
    Private MyConfig As clsConfigNModBusMaster = Nothing
    Private MyCancellationToken As System.Threading.CancellationToken = Nothing
    Private MyReadTask As Task = Nothing
    Private MyWriteTask As Task = Nothing
    Private myMBconnection As mbConnection
    Private ReadOnly _Cache As clsCache
    Private ReadOnly _HostModules As IHostModuleFactory

    Public Sub New(cache As clsCache, hostModules As IHostModuleFactory, config As clsConfigNModBusMaster, sysname As String, ctoken As System.Threading.CancellationToken)

        Try
            ' An empty or missing name keeps the default prefix used in every log message.
            If Not String.IsNullOrEmpty(sysname) Then
                Systemname = sysname
            End If
            _Cache = cache
            MyConfig = config
            MyCancellationToken = ctoken
        Catch ex As Exception
            LogError(ex)
        End Try
        _Cache = cache
        _HostModules = hostModules
    End Sub
    ''' <summary>
    ''' Needs MyConfig to be set. Both loops are started but not awaited, so the returned task is
    ''' already complete while they keep running until the token is cancelled.
    ''' </summary>
    Public Function InitializeObject() As Task

        'Connection
        myMBconnection = New mbConnection(Systemname) With {
            .IPAddress = MyConfig.IPadresse,
            .Port = MyConfig.Port,
            .sName = MyConfig.SName
        }
        myReadInterval = MyConfig.Interval
        'Read
        For Each readItem In MyConfig.ReadAddrs
            ' The countdown starts at the full interval. With Cyclesinterval 3, the read loop sees
            ' 3, then 2, then reads on the third pass and resets to 3.
            readItems.Add(New clsNModbusReadItem(_Cache, _HostModules, readItem, MyConfig, Systemname) With {
                                                        .myMBConnection = myMBconnection,
                                                        .CyclesInterval = readItem.Cyclesinterval,
                                                        .CycleCountDown = readItem.Cyclesinterval
                                                        })
        Next
        'Write
        For Each writeItem In MyConfig.WriteAddrs
            ' No countdown is set here. The write loop decrements before testing, so an item whose
            ' counter has just been reset to 5 writes again after five one-second ticks (4, 3, 2,
            ' 1, 0).
            writeItems.Add(New clsNModbusWriteItem(_Cache, _HostModules, writeItem, MyConfig, Systemname) With {
                                                            .myMBConnection = myMBconnection,
                                                            .CyclesIntervalWrite = writeItem.Cyclesinterval
                                                        })
        Next
        If HostSettings.DebugModBus OrElse HostSettings.DebuggerVersion Then LogInfo($"{Systemname} started master {MyConfig.SName} on {MyConfig.IPadresse}:{MyConfig.Port}")
        MyReadTask = ReadAllAsTask(MyCancellationToken)
        MyWriteTask = WriteAll2IOAsTask(MyCancellationToken)
        Return Task.CompletedTask
    End Function
    Public Function stopWorkAsync() As Task
        Try
            ' The flag is cleared first so the read loop stops issuing requests before the
            ' connection underneath it is closed.
            BGWmayRun = False
            For Each w In writeItems
                w.RemoveDKValueChangedHandlers()
            Next
            ' Teardown failures are swallowed so that one failing Close or Dispose does not stop
            ' the method from returning normally.
            Try
                If myMBconnection.myTCPClient IsNot Nothing Then myMBconnection.myTCPClient.Close()
                If myMBconnection.myModBusIPMaster IsNot Nothing Then
                    myMBconnection.myModBusIPMaster.Transport.Dispose()
                    myMBconnection.myModBusIPMaster.Dispose()
                End If
                myMBconnection = Nothing
            Catch

            End Try

        Catch ex As Exception
            LogError(ex)
        End Try
        Return Task.CompletedTask
    End Function
    Private Shared Sub LogInfo(info As String)
        LogInfoAndPush(info, False)
    End Sub
    Private Shared Sub LogError(ex As Exception)
        LogErrorAndPush(ex, False)
    End Sub
    Private Async Function WriteAll2IOAsTask(ctoken As Threading.CancellationToken) As Task
        While Not ctoken.IsCancellationRequested
            Try
                For Each we As clsNModbusWriteItem In writeItems
                    ' Items with an interval of zero or less are never written by this loop.
                    If we.CyclesIntervalWrite > 0 Then
                        we.CycleCountDown -= 1
                        If we.CycleCountDown <= 0 Then
                            we.CycleCountDown = we.CyclesIntervalWrite
                            ' This refills an item whose connection reference has been cleared,
                            ' using the master's shared connection.
                            If we.myMBConnection Is Nothing Then we.myMBConnection = myMBconnection
                            ' Each item gets its own Try, so a failing write is logged and the
                            ' remaining items are still processed in the same tick.
                            Try
                                If Await we.myMBConnection.checkConnectionAsync Then
                                    Await we.WriteValue2IOAsync
                                End If
                            Catch exWrite As Exception
                                LogError(exWrite)
                            End Try
                        End If
                    End If
                Next
            Catch ex As Exception
                LogError(ex)
            End Try
            ' The fixed one-second delay makes CyclesIntervalWrite roughly a count of seconds,
            ' plus the time the writes themselves take.
            Await Task.Delay(1000)
        End While
    End Function

    Private Async Function ReadAllAsTask(ctoken As Threading.CancellationToken) As Task
        Dim readValues() As Boolean
        Dim readValuesUint() As UInt16
        While Not ctoken.IsCancellationRequested
            For Each rd As clsNModbusReadItem In readItems
                If BGWmayRun = True Then
                    ' An interval of 1 or 0 takes the Else branch on every pass, so that item is
                    ' read each time.
                    If rd.CycleCountDown > 1 Then
                        rd.CycleCountDown -= 1
                    Else
                        rd.CycleCountDown = rd.CyclesInterval
                        ' The counter has already been reset, so a failed connection check delays
                        ' this item by a full interval rather than retrying on the next pass.
                        If Await rd.myMBConnection.checkConnectionAsync Then
                            Try
                                ' Coil and discrete-input reads return Boolean arrays and register
                                ' reads return UInt16 arrays. The WriteValues2DB overload is
                                ' picked by that array type. The narrowing conversions throw when
                                ' values are out of range, and that is handled by the Catch below.
                                Select Case rd.FuncType
                                    Case ModbusFunctionType.Coil
                                        readValues = Await rd.myMBConnection.myModBusIPMaster.ReadCoilsAsync(CByte(rd.SlaveId), CUShort(rd.StartAddress), CUShort(rd.NumberOfPoints))
                                        rd.WriteValues2DB(readValues)
                                    Case ModbusFunctionType.DiscreteInput
                                        readValues = Await rd.myMBConnection.myModBusIPMaster.ReadInputsAsync(CByte(rd.SlaveId), CUShort(rd.StartAddress), CUShort(rd.NumberOfPoints))
                                        rd.WriteValues2DB(readValues)
                                    Case ModbusFunctionType.InputRegister
                                        readValuesUint = Await rd.myMBConnection.myModBusIPMaster.ReadInputRegistersAsync(CByte(rd.SlaveId), CUShort(rd.StartAddress), CUShort(rd.NumberOfPoints))
                                        rd.WriteValues2DB(readValuesUint)
                                    Case ModbusFunctionType.HoldingRegister
                                        readValuesUint = Await rd.myMBConnection.myModBusIPMaster.ReadHoldingRegistersAsync(CByte(rd.SlaveId), CUShort(rd.StartAddress), CUShort(rd.NumberOfPoints))
                                        rd.WriteValues2DB(readValuesUint)
                                    Case Else
                                        If HostSettings.DebugModBus Then LogInfo($"{Systemname} can not read: {rd.StartAddress}, slaveID = {rd.SlaveId}, points {rd.NumberOfPoints}. Check address configuration (funcTyp3).")
                                End Select
                            Catch ex As Exception
                                errorCounterRead += 1
                                ' The exception's HResult selects which message is logged. Only
                                ' the not-connected branch logs without DebugModBus being set.
                                If ex.HResult = -2146232800 Then
                                    If HostSettings.DebugModBus Then LogInfo($"{Systemname} can not read: {myMBconnection.IPAddress} {rd.StartAddress}, slaveID = {rd.SlaveId}, points {rd.NumberOfPoints}. Check address configuration. ({errorCounterRead}/5)")
                                ElseIf ex.HResult = -2146233088 Then
                                    If HostSettings.DebugModBus Then LogInfo($"{Systemname} function call not allowed: {myMBconnection.IPAddress} {rd.StartAddress}, slaveID = {rd.SlaveId}, function {rd.FuncType}. Check configuration. ({errorCounterRead}/5)")
                                ElseIf ex.HResult = -2146233079 Then
                                    LogInfo($"{Systemname} not connected: {myMBconnection.IPAddress}:{myMBconnection.Port} ({errorCounterRead}/5)")
                                Else
                                    If HostSettings.DebuggerVersion Then LogError(ex)
                                    If HostSettings.DebugModBus Then LogInfo($"{Systemname} can not read: {myMBconnection.IPAddress} {rd.StartAddress}, slaveID = {rd.SlaveId}, points {rd.NumberOfPoints}. Check address configuration. ({errorCounterRead}/5)")
                                End If
                                ' The check is greater than 5, so the reload happens on the sixth
                                ' accumulated failure even though the messages show n/5. The
                                ' master is disposed and set to Nothing, and the counter restarts
                                ' from zero.
                                If errorCounterRead > 5 Then
                                    myMBconnection.myModBusIPMaster.Dispose()
                                    myMBconnection.myModBusIPMaster = Nothing
                                    errorCounterRead = 0
                                    If HostSettings.DebugModBus Then LogInfo($"{Systemname} reload ModBusMaster")
                                End If
                            End Try
                        End If
                    End If
                Else
                    ' This leaves only the item loop. The outer While keeps sleeping and looping
                    ' until the token is cancelled.
                    Exit For
                End If
            Next
            ' The delay starts after the whole pass, so the real cycle is the interval plus the
            ' time spent reading. CInt requires the configured interval to fit in an Int32.
            Await Task.Delay(CInt(myReadInterval))
        End While
    End Function

End Class
