' Keeps one Modbus TCP master connected to a configured host and port. checkConnectionAsync
' creates the TcpClient on first use and replaces it with a fresh client when the connection has
' dropped. It builds a new ModbusIpMaster on each client it connects, so callers should await it
' before using myModBusIPMaster. Failures are logged and returned as False rather than thrown.
Imports Modbus

Public Class mbConnection

#Region "Properties"

    Public Property IPAddress As String = ""
    ''' <summary>
    ''' 502 is the standard Modbus TCP port; MyTimeout becomes the socket ReceiveTimeout in
    ''' milliseconds.
    ''' </summary>
    Public Property Port As Integer = 502
    Public Property MyTimeout As Integer = 1000
    Public Property sName As String = ""
    Private SystemName As String = "[mbConnection]"

    Public Property myTCPClient As Net.Sockets.TcpClient
    Public Property myModBusIPMaster As Modbus.Device.ModbusIpMaster

#End Region

    ''' <summary>
    ''' A null or empty sysname keeps the default log prefix.
    ''' </summary>
    Public Sub New(sysname As String)
        If Not String.IsNullOrEmpty(sysname) Then SystemName = sysname
    End Sub

#Region "Methods"

    Public Async Function checkConnectionAsync() As Task(Of Boolean)
        Try
            If myTCPClient Is Nothing Then
                ' Connect errors are swallowed here, and an unconnected client then falls through
                ' to the reconnect branch below.
                Try
                    myTCPClient = New Net.Sockets.TcpClient
                    myTCPClient.ReceiveTimeout = MyTimeout
                    Await myTCPClient.ConnectAsync(IPAddress, Port)
                Catch ex As Exception

                End Try

                If myTCPClient IsNot Nothing AndAlso myTCPClient.Connected Then
                    myModBusIPMaster = Modbus.Device.ModbusIpMaster.CreateIp(myTCPClient)
                    If HostSettings.DebugModBus Then LogInfo($"{SystemName} Host:{sName} TCPIP set")
                End If
            End If

            If myTCPClient IsNot Nothing Then
                If Not myTCPClient.Connected Then
                    ' The dropped client is disposed and replaced, and the master is rebuilt so it
                    ' wraps the new socket.
                    myTCPClient.Dispose()
                    myTCPClient = New Net.Sockets.TcpClient
                    myTCPClient.ReceiveTimeout = MyTimeout
                    Await myTCPClient.ConnectAsync(IPAddress, Port)

                    myModBusIPMaster = Modbus.Device.ModbusIpMaster.CreateIp(myTCPClient)
                    If HostSettings.DebugModBus Then LogInfo($"{SystemName} Host:{sName} TCPIP set")

                    ' The loop makes at most three further attempts, because the counter reaches 3
                    ' on the third pass.
                    Dim myretryCounter As Integer = 0
                    While Not myTCPClient.Connected
                        Try
                            Await myTCPClient.ConnectAsync(IPAddress, Port)
                            Await Task.Delay(5)
                        Catch ex As Exception
                        End Try
                        myretryCounter += 1
                        If myretryCounter > 2 Then
                            Exit While
                        End If
                    End While
                End If
            End If
            If myTCPClient Is Nothing OrElse (Not myTCPClient.Connected) Then
                LogInfo($"{SystemName} can not connect to: {IPAddress}:{Port.ToString}")
                Return False
            End If
            Return True
        Catch ex As Exception
            ' This HResult is logged as an unreachable host, while other exceptions are logged in
            ' full.
            If ex.HResult = -2147467259 Then
                LogInfo($"{SystemName} can not connect to: {IPAddress}:{Port.ToString}")
            Else
                LogError(ex)
            End If
            Return False
        End Try
    End Function

#End Region

End Class
