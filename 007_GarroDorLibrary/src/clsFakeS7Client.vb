''' <summary>
''' Simulates an S7 PLC client with no real connection. Each of its five client calls sleeps 100 ms,
''' and the integer-returning ones return 0 whatever the input. Only the first byte of data blocks
''' 16 and 18 is modelled. Writing a nonzero byte to DB 16 sets newDataState, and that starts a
''' background thread. The thread raises Ackstate after about 100 ms, holds it while newDataState
''' stays true, and clears it about 100 ms after newDataState is reset. A caller can follow this
''' handshake by reading DB 18.
''' </summary>
Public Class clsFakeS7Client

    Private BasicSleep As Integer = 100

    Friend Function DBRead(dBNumber As Integer, v As Integer, bufferSize As Integer, buffer As Byte()) As Integer
        Dim lSuccess = False
        ' Only a request at offset 0 with length 1 in DB 16 or 18 fills buffer(0), with 1 for true
        ' and 0 for false; any other request leaves the buffer untouched and still returns 0.
        If dBNumber = 16 Or dBNumber = 18 Then 'reading 1 byte only and the first byte
            If v = 0 And bufferSize = 1 Then
                Select Case dBNumber
                    Case 16
                        buffer(0) = Convert.ToByte(newDataState)
                        lSuccess = True
                    Case 18
                        buffer(0) = Convert.ToByte(ackstate)
                        lSuccess = True
                End Select
            End If
        Else
        End If
        If Not lSuccess Then
        End If

        Threading.Thread.Sleep(BasicSleep)

        Return 0
    End Function

    Friend Function ErrorText(readresult As Integer) As String
        Threading.Thread.Sleep(BasicSleep)
        Return ""
    End Function

    Friend Function Connected() As Boolean
        Threading.Thread.Sleep(BasicSleep)
        Return True
    End Function

    Friend Function ConnectTo(iP As String, rack As Integer, slot As Integer) As Integer
        Threading.Thread.Sleep(BasicSleep)
        Return 0
    End Function

    Friend Function DBWrite(newDataDBNumber As Integer, v1 As Integer, v2 As Integer, writeNewDataBuffer As Byte()) As Integer
        If newDataDBNumber = 16 Or newDataDBNumber = 18 Then 'writing 1 byte only and the first byte
            If v1 = 0 And v2 = 1 Then
                Select Case newDataDBNumber
                    Case 16
                        ' Convert.ToBoolean treats any nonzero byte as true, so writing 1 starts
                        ' the acknowledge thread and writing 0 lets a running thread finish.
                        newDataState = Convert.ToBoolean(writeNewDataBuffer(0))
                    Case 18
                        ' DB 18 is only ever changed by the background thread; a matching write
                        ' throws instead of setting Ackstate.
                        Throw New Exception("we hit dbwrite for ack -> WE SHOULD NEVER WRITE ACK")
                End Select
            End If
        Else
        End If
        Threading.Thread.Sleep(BasicSleep)
        Return 0
    End Function

    Private _AckState As Boolean
    Public Property Ackstate As Boolean
        Get
            Return _AckState
        End Get
        Set(ByVal value As Boolean)
            _AckState = value
        End Set
    End Property

    Private _newDataState As Boolean

    Public Property newDataState As Boolean
        Get
            Return _newDataState
        End Get
        Set(ByVal value As Boolean)
            _newDataState = value
            ' A thread starts on every true assignment, repeated ones included; a false assignment
            ' only ends the wait loop of a thread that is already running.
            If value = True Then
                'set the acknowledge state in the background
                Dim lThread = New Threading.Thread(AddressOf ThreadFunctionChangeAckState)
                lThread.Start()
            End If
        End Set
    End Property

    Sub ThreadFunctionChangeAckState()
        Threading.Thread.Sleep(100)
        Ackstate = True
        ' Polls every 100 ms until newDataState turns false, keeping Ackstate true for that whole
        ' time.
        While newDataState
            Threading.Thread.Sleep(100)
        End While
        Threading.Thread.Sleep(100)
        Ackstate = False
    End Sub

    Private Shared Sub LogInfo(info As String)
        LogInfoAndPush(info, False)
    End Sub

    Private Shared Sub LogError(ex As Exception)
        LogErrorAndPush(ex, False)
    End Sub

End Class
