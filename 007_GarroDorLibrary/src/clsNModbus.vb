' Maps configured Modbus items, each a block of coils or registers on one slave, to an ordered
' list of data points taken from the cache. The base constructor fills in item settings from the
' master's defaults where needed, builds the point list from the pipe-separated names and works
' out how many registers each point and the whole block take. The read item receives raw values
' from a poll and passes them, point by point, to the converter module for storage. The write item
' subscribes to value changes on its points and sends the current values to the slave, connecting
' first if no transport exists.
Imports System.Collections.ObjectModel
Imports System.Runtime.CompilerServices
Imports SiMon_Classes

Public Class clsNModbusItem
    ''' <summary>
    ''' One entry per name segment, in register order; names that are empty or not found become
    ''' placeholders whose sName is "", so positions and offsets stay aligned.
    ''' </summary>
    Public DKs As New Collection(Of clsDataKonfig)
    Public DKNames As String
    Public FuncType As ModbusFunctionType
    Public DataType As ModbusDataType
    Public StartAddress As Integer
    Public NumberOfPoints As Integer
    ''' <summary>
    ''' Registers per point: 2 for 32-bit types, 4 for 64-bit types, the configured count for
    ''' BoolCoded, otherwise 1.
    ''' </summary>
    Public NumberOfWords As Integer
    Public RegDataFormat As ModbusDataFormat
    Public CrossRegDataFormat As ModbusDataFormat
    Public SlaveId As Integer

    Public Faktor As Double
    Friend SystemName As String = "[clsNModbusItem]"


    Public Property myMBConnection As mbConnection
    Protected Friend ReadOnly _Cache As clsCache
    Protected Friend ReadOnly _HostModules As IHostModuleFactory

    ''' <summary>
    ''' The cache must already hold the named points, because lookups happen only here; points added
    ''' later are not picked up.
    ''' </summary>
    Public Sub New(cache As clsCache, hostModules As IHostModuleFactory, configItem As clsConfigNModbusItem, configModbus As clsConfigNModBusMaster, _systemname As String)
        _Cache = cache
        _HostModules = hostModules

        Me.DKNames = configItem.DKNames
        Me.FuncType = configItem.FuncType
        ' ConfigDefault on the item means the master's setting is used. SlaveId uses 0 the same
        ' way.
        Me.RegDataFormat = If(configItem.RegDataFormat = ModbusDataFormat.ConfigDefault, configModbus.RegDataFormat, configItem.RegDataFormat)
        Me.CrossRegDataFormat = If(configItem.CrossRegDataFormat = ModbusDataFormat.ConfigDefault, configModbus.CrossRegDataFormat, configItem.CrossRegDataFormat)
        Me.SlaveId = If(configItem.SlaveId = 0, configModbus.SlaveId, configItem.SlaveId)
        Me.DataType = configItem.DataType
        Me.StartAddress = configItem.StartAddress
        Me.Faktor = configItem.Faktor

        If Not String.IsNullOrEmpty(_systemname) Then
            Me.SystemName = _systemname
        End If

        ' Splitting an empty string gives one empty segment, so DKs always has at least one entry
        ' and the divisions below cannot be by zero.
        Dim _DKNames As String() = configItem.DKNames.Split("|")

        ' The check reads the master's cross-register format, not the resolved item value. When it
        ' is little-endian, the point order is reversed: "A|B" is stored as B then A.
        If configModbus.CrossRegDataFormat = ModbusDataFormat.LittleEndian Then
            Array.Reverse(_DKNames)
        End If

        For Each dkname In _DKNames
            If dkname = "" Then
                Dim tmp As clsDataKonfig = New clsDataKonfig
                tmp.sName = ""
                Me.DKs.Add(tmp)
            Else
                Dim tmp As clsDataKonfig = Nothing
                ' Missing names get a fresh placeholder that is never added to the cache.
                If Not cache.NewDKCacheDictionary.TryGetValue(dkname, tmp) Then
                    tmp = New clsDataKonfig
                    tmp.sName = ""
                End If
                Me.DKs.Add(tmp)
            End If
        Next

        ' Example: "A|B|C" as Float gives 3 points, NumberOfPoints 6 and NumberOfWords 2, covering
        ' registers StartAddress to StartAddress+5.
        Select Case configItem.DataType
            Case ModbusDataType.Float, ModbusDataType.Int32, ModbusDataType.UInt32
                Me.NumberOfPoints = 2 * DKs.Count
                Me.NumberOfWords = 2
            Case ModbusDataType.Float64, ModbusDataType.Int64, ModbusDataType.UInt64
                Me.NumberOfPoints = 4 * DKs.Count
                Me.NumberOfWords = 4
            ' Example: 2 points with a configured NumberOfPoints of 16 give 32 in total and 16
            ' words per point.
            Case ModbusDataType.BoolCoded
                Me.NumberOfPoints = configItem.NumberOfPoints * DKs.Count
                ' When no count is configured, each point falls back to a single register.
                If Me.NumberOfPoints = 0 Then Me.NumberOfPoints = DKs.Count
                Me.NumberOfWords = Me.NumberOfPoints \ DKs.Count
            Case Else
                Me.NumberOfPoints = DKs.Count
                Me.NumberOfWords = 1
        End Select
    End Sub
End Class

Friend Class clsNModbusReadItem
    Inherits clsNModbusItem

    Public CyclesInterval As Integer
    Public CycleCountDown As Integer

    Public Sub New(cache As clsCache, hostModules As IHostModuleFactory, configItem As clsConfigNModbusItem, configModbus As clsConfigNModBusMaster, _sysname As String)
        MyBase.New(cache, hostModules, configItem, configModbus, _sysname)
    End Sub

    ''' <summary>
    ''' Coil values are matched to points by position only, so values() needs at least DKs.Count
    ''' entries. Placeholders also receive their value.
    ''' </summary>
    Public Sub WriteValues2DB(values() As Boolean)
        Dim j = 0
        For Each myDK In Me.DKs
            DirectCast(Me._HostModules.Modules_TryGetSingle(SiMonModuleID.IO_NModbusConverter), IO_NModbus_ConverterModule).WriteValue2DB(myDK, values(j), Me.Faktor)
            j += 1
        Next
    End Sub

    ''' <summary>
    ''' Each point decodes NumberOfWords registers starting at offset j.
    ''' </summary>
    Public Sub WriteValues2DB(values() As UShort)
        Dim result As Object
        Dim j = 0
        For Each myDK In Me.DKs
            '*** DK-Value auslesen ***
            If myDK.sName = "" Then
            Else
                result = DirectCast(Me._HostModules.Modules_TryGetSingle(SiMonModuleID.IO_NModbusConverter), IO_NModbus_ConverterModule).BytesToValue(values, Me.RegDataFormat, Me.CrossRegDataFormat, Me.DataType, Me.NumberOfWords, j)
                DirectCast(Me._HostModules.Modules_TryGetSingle(SiMonModuleID.IO_NModbusConverter), IO_NModbus_ConverterModule).WriteValue2DB(myDK, result, Me.Faktor)
            End If
            ' The offset advances even for skipped placeholders. Example: with 2 words and 3
            ' points where the second is a placeholder, the decoded offsets are 0 and 4.
            j += Me.NumberOfWords
        Next
    End Sub
End Class

Friend Class clsNModbusWriteItem 'für Masterklasse
    Inherits clsNModbusItem

    Public Property CyclesIntervalWrite As Integer
    Public Property CycleCountDown As Integer

    ''' <summary>
    ''' Declaring this property again hides the inherited one. WriteValue2IOAsync reads this
    ''' property, so the connection must be set through a reference of this type.
    ''' </summary>
    Public Property myMBConnection As mbConnection

    ''' <summary>
    ''' Placeholders are subscribed too. Any failure while subscribing is swallowed, which can leave
    ''' some points without a handler.
    ''' </summary>
    Public Sub New(cache As clsCache, hostModules As IHostModuleFactory, configItem As clsConfigNModbusItem, configModbus As clsConfigNModBusMaster, _sysname As String)
        MyBase.New(cache, hostModules, configItem, configModbus, _sysname)
        Try
            For Each dk In Me.DKs
                AddHandler dk.ValueChanged, AddressOf HandleDKValueChanged
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Pairs with the constructor's subscriptions and must run before the item is discarded, or the
    ''' points keep it alive and keep triggering writes.
    ''' </summary>
    Public Sub RemoveDKValueChangedHandlers()
        For Each dk In Me.DKs
            RemoveHandler dk.ValueChanged, AddressOf HandleDKValueChanged
        Next
    End Sub

    ''' <summary>
    ''' Every change starts a full write of the whole item on the thread pool without awaiting it,
    ''' so quick changes can produce overlapping writes.
    ''' </summary>
    Private Sub HandleDKValueChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        Task.Run(AddressOf WriteValue2IOAsync)
    End Sub

    Public Async Function WriteValue2IOAsync() As Task
        Try
            Dim _hostModules As IHostModuleFactory = Me._HostModules

            ' A missing master or transport means there is no link yet, so a connection attempt is
            ' made first.
            If Me.myMBConnection.myModBusIPMaster Is Nothing OrElse
                Me.myMBConnection.myModBusIPMaster.Transport Is Nothing Then 'überprüfen ob Verbindung zum Server aufgebaut ist(Transport definiert)
                Await Me.myMBConnection.checkConnectionAsync
            End If

            ' This check repeats the first one because the connection attempt may have failed.
            If Me.myMBConnection.myModBusIPMaster IsNot Nothing AndAlso
                Me.myMBConnection.myModBusIPMaster.Transport IsNot Nothing Then 'überprüfen ob Verbindung zum Server aufgebaut ist

                Dim myAddress As Integer = Me.StartAddress
                If Me.FuncType = ModbusFunctionType.WriteMultipleRegister Then
                    Dim myLen As Integer = 0
                    Dim tmpValues As UShort() = Nothing
                    Dim tmpValue As UShort()

                    ' The register arrays of all points are joined in order into one block written
                    ' at StartAddress. A point that returns Nothing adds no registers and leaves
                    ' no gap.
                    For Each myDK In Me.DKs

                        tmpValue = DirectCast(_hostModules.Modules_TryGetSingle(SiMonModuleID.IO_NModbusConverter), IO_NModbus_ConverterModule).DKValueToBytes(myDK, Me.RegDataFormat, Me.CrossRegDataFormat, Me.DataType, Me.Faktor, True)

                        If tmpValue Is Nothing Then
                        ElseIf tmpValues Is Nothing Then
                            tmpValues = tmpValue
                        Else
                            ' The array grows by the new length, then it is filled from the end
                            ' backwards. Example: [a,b] plus [c,d] becomes [a,b,c,d], with index
                            ' 3=d set first, then index 2=c.
                            ReDim Preserve tmpValues(tmpValues.Count - 1 + tmpValue.Count)
                            For i As Integer = 0 To tmpValue.Length - 1
                                tmpValues(tmpValues.Count - 1 - i) = tmpValue(tmpValue.Count - 1 - i)
                            Next
                        End If
                    Next

                    Try
                        ' A block of exactly one register uses the single-register function code.
                        ' Nothing is sent when no point produced data.
                        If tmpValues IsNot Nothing Then
                            If tmpValues.Length = 1 Then
                                Await Me.myMBConnection.myModBusIPMaster.WriteSingleRegisterAsync(CByte(Me.SlaveId), CUShort(myAddress), tmpValues(0))
                            Else
                                Await Me.myMBConnection.myModBusIPMaster.WriteMultipleRegistersAsync(CByte(Me.SlaveId), CUShort(myAddress), tmpValues)
                            End If
                        End If

                        ' The countdown is reset after any attempt that did not throw, including
                        ' one where nothing was sent.
                        Me.CycleCountDown = Me.CyclesIntervalWrite
                    Catch ex As Exception
                        LogError(ex, False, False)
                    End Try
                Else
                    ' Here each point is written on its own at a running address. Function types
                    ' not listed below send nothing.
                    For Each myDK In Me.DKs

                        Select Case Me.FuncType
                            Case ModbusFunctionType.Coil, ModbusFunctionType.WriteSingleCoil
                                Try
                                    Await Me.myMBConnection.myModBusIPMaster.WriteSingleCoilAsync(CByte(Me.SlaveId), CUShort(myAddress), CBool(myDK.lastvaluebool(True, 1)))
                                Catch ex As Exception
                                    LogError(ex, False, False)
                                End Try
                                ' The address advances even if the write failed, so later points
                                ' still land on their configured registers.
                                myAddress += Me.NumberOfWords
                            Case ModbusFunctionType.HoldingRegister, ModbusFunctionType.WriteSingleRegister
                                Try
                                    Dim tmpValue As UShort() = DirectCast(_hostModules.Modules_TryGetSingle(SiMonModuleID.IO_NModbusConverter), IO_NModbus_ConverterModule).DKValueToBytes(myDK, Me.RegDataFormat, Me.CrossRegDataFormat, Me.DataType, Me.Faktor, True)
                                    If tmpValue IsNot Nothing Then
                                        If tmpValue.Length = 1 Then
                                            Await Me.myMBConnection.myModBusIPMaster.WriteSingleRegisterAsync(CByte(Me.SlaveId), CUShort(myAddress), tmpValue(0))
                                        Else
                                            Await Me.myMBConnection.myModBusIPMaster.WriteMultipleRegistersAsync(CByte(Me.SlaveId), CUShort(myAddress), tmpValue)
                                        End If
                                    End If

                                    Me.CycleCountDown = Me.CyclesIntervalWrite
                                Catch ex As Exception
                                    LogError(ex, False, False)
                                End Try
                                ' The step is the fixed NumberOfWords, not the length actually
                                ' returned, which keeps each point on its configured register.
                                myAddress += Me.NumberOfWords
                        End Select
                    Next
                End If
            Else
                If HostSettings.DebugModBus Then LogInfo($"{SystemName} write connection not available.", False, False)
                ' Clearing the master makes the next call try to connect again.
                Me.myMBConnection.myModBusIPMaster = Nothing
            End If
        Catch ex As Exception
            LogError(ex, False, False)
            ' After any unexpected failure the master is dropped, so the next write starts with a
            ' new connection attempt.
            Me.myMBConnection.myModBusIPMaster = Nothing
        End Try
    End Function
End Class
