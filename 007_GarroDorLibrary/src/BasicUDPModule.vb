' Opens UDP listeners for every active cached UDP job and writes each received datagram, as text,
' into that job's data configuration entries. LoadModuleAsync runs CopiedLoad on a pool task,
' which passes each job with Aktiv = 1 to InitBasicUDP. InitBasicUDP resolves or creates the job's
' main and referenced entries, binds one or more UdpClients and starts one BasicUDPReceive thread
' per client. Those threads loop while the job's Running flag is true. UnloadModuleAsync clears
' the flag and then closes every client, which ends the blocked receives.
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports SiMon_Classes
Imports SiMon_Classes.modNetwork

'' the BasicUDPModule module
Public Class BasicUDPModule


    Inherits SiMonModuleBase

    Public Overrides Property ModuleID As SiMonModuleID = SiMonModuleID.BasicUDP
    Public Overrides Property InitOrderNumber As Long = 27
    Public Overrides Property ShutDownOrderNumber As Long = 2
    Public Overrides Property SystemName As String = "[SiMon_BasicUDP]"

    Public Sub New(ByVal cacheinstance As clsCacheBase)
        MyBase.New(cacheinstance)


    End Sub

    '' UDP-Berreich
    Private Sub CopiedLoad()
        Try
            Dim xCache = HostCacheInstance
            ''------------------------------------------------------
            '' Ports Offen machen
            LogInfoForHostStartUpAndPush($"{SystemName} init")
            For Each UDPJob In (From pair In xCache.CachedBasicUDP
                                Where pair.Aktiv = 1)
                ' Each job gets its own Try, so an exception from one job does not stop the
                ' remaining jobs from being initialised.
                Dim HUDP As clsBasicUDP = UDPJob
                Try
                    InitBasicUDP(HUDP)
                Catch ex As Exception
                End Try
            Next
            LogInfoForHostStartUpAndPush($"{SystemName} init done")
        Catch ex As Exception
            LogErrorForHostStartUpAndPush(ex)
        End Try
    End Sub
    Private Sub CopiedUnLoad()
        Try
            Dim xCache = HostCacheInstance

            LogInfoAndPush("[BasicUDP] Unloading...", False)

            ' Every cached job is visited here, not only the active ones. Running is cleared
            ' before the clients close, so the receive loop exits instead of retrying on a closed
            ' socket.
            For Each MUDP In xCache.CachedBasicUDP
                MUDP.Running = False
                For Each CLt In MUDP.MyClients
                    CLt.Close()
                    CLt.Dispose()
                Next
            Next
        Catch ex As Exception
            LogErrorAndPush(ex, False)
        End Try
    End Sub
    '''' <summary>
    '''' InitBasicUDP
    '''' </summary>
    '''' <param name="MyUDP">Dieser Parameter enthält alle Einstellungen zum UDP-Port der hier bearbeitet wird</param>
    Public Sub InitBasicUDP(ByRef MyUDP As clsBasicUDP)
        Try
            Dim xCache = HostCacheInstance
            Dim xUDPJob As clsBasicUDP = MyUDP

            Dim localips As New List(Of String)

            ' Names containing a colon are skipped, so only IPv4 text ends up in localips. This
            ' list is used only for the broadcast case below.
            For Each adresse In GetLocalIPv4Addresses(xCache.BindingIPs)
                If adresse.ToString().Contains(":") = True Then
                    Continue For
                End If
                localips.Add(adresse.ToString())
            Next

            MyUDP.MainDK = Nothing
            ' Because MainDK is a property passed ByRef, TryGetValue writes the found entry back
            ' into it. When the name is missing, a string-typed entry is created and looked up
            ' again.
            If xCache.NewDKCacheDictionary.TryGetValue(xUDPJob.sName, MyUDP.MainDK) = False Then
                xCache.addRealDataKonfig(MyUDP.sName, MyUDP.sName, 0, 1, clsDataKonfig.DataKonfigTyp._String, "", 0)
                xCache.NewDKCacheDictionary.TryGetValue(xUDPJob.sName, MyUDP.MainDK)
            End If
            If Not IsNothing(MyUDP.RefstringList) Then
                For Each refstring As String In MyUDP.RefstringList
                    Dim MyDK As clsDataKonfig = Nothing
                    If xCache.NewDKCacheDictionary.TryGetValue(refstring, MyDK) = False Then
                        xCache.addRealDataKonfig(refstring, refstring, 0, 1, clsDataKonfig.DataKonfigTyp._String, "", 0)
                        xCache.NewDKCacheDictionary.TryGetValue(refstring, MyDK)
                    End If
                    ' The entry is added even if the second lookup also failed, so RefList can
                    ' hold Nothing. The receive loop skips such entries.
                    MyUDP.RefList.Add(MyDK)
                Next
            End If

            '' ueberprüfen ob IP = 255.255.255.255
            If MyUDP.IP <> "255.255.255.255" Then
                ' The thread is created before its client so that it can carry itself in the
                ' SimpleUDP handed to Start.
                Dim xThread = New Thread(Sub(splittedData As SimpleUDP)
                                             BasicUDPReceive(splittedData)
                                         End Sub)


                Dim udpClient As New UdpClient()
                MyUDP.MyClients.Add(udpClient)
                ''zählt die Hops, wenn verbindungen über Router bestehen  - text 

                udpClient.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.IpTimeToLive, True)


                ' A bad IP or an occupied port throws here and is caught at the end. The client is
                ' already in MyClients, so unload still closes it.
                udpClient.Client.Bind(New System.Net.IPEndPoint(Net.IPAddress.Parse(MyUDP.IP), MyUDP.Port))

                udpClient.EnableBroadcast = True
                udpClient.Client.ReceiveBufferSize = 500000   'noch genauer dimensonieren , versuchen aber 500000 sind 1/2 MB

                MyUDP.MyReadThreads.Add(xThread)

                ' Thread, client and job travel together in one SimpleUDP. The receive method
                ' therefore needs nothing beyond its argument.
                xThread.Start(New SimpleUDP With {._Thread = xThread, ._UDPClient = udpClient, ._Object = MyUDP})

            Else
                For Each Adress In localips
                    Dim xThread = New Thread(Sub(splittedData As SimpleUDP)
                                                 BasicUDPReceive(splittedData)
                                             End Sub)


                    Dim udpClient As New UdpClient()
                    MyUDP.MyClients.Add(udpClient)

                    udpClient.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.IpTimeToLive, True)

                    udpClient.Client.Bind(New System.Net.IPEndPoint(Net.IPAddress.Parse(Adress), MyUDP.Port))

                    udpClient.EnableBroadcast = True
                    udpClient.Client.ReceiveBufferSize = 500000   'noch genauer dimensonieren , versuchen aber 500000 sind 1/2 MB

                    MyUDP.MyReadThreads.Add(xThread)

                    xThread.Start(New SimpleUDP With {._Thread = xThread, ._UDPClient = udpClient, ._Object = MyUDP})
                Next
            End If

            '' dann Objekt UDP übergeben
        Catch ex As Exception
            LogErrorAndPush(ex, False)
        End Try
    End Sub
    '''' <summary>
    '''' BasicUDPReceive - Lokaler Thread Function
    '''' </summary>
    '''' <param name="data">Dieser Parameter enthält alle Einstellungen zum Job der bearbeitet und geprüft wird</param>
    Public Sub BasicUDPReceive(ByVal data As SimpleUDP)
        Try
            Dim xCache = HostCacheInstance

            Dim Werte As String = ""

            ' Receive overwrites this endpoint with the sender's address, but the sender is not
            ' used afterwards.
            Dim endPoint As New System.Net.IPEndPoint(Net.IPAddress.Any, data._Object.Port)
            Dim b As Byte() '' es geht nur Bytes zu empfangen

            While data._Object.Running
                Try 'MyUDP.Running = True, z.B. bei ständig wiederholenden Bedingungen
                    ' Receive blocks until a datagram arrives, so Running is only checked between
                    ' datagrams or after the client is closed.
                    b = data._UDPClient.Receive(endPoint)
                    ' The bytes are decoded as UTF-8 before any decryption.
                    Werte = Encoding.UTF8.GetString(b)
                    If data._Object.Crypt = 1 Then
                        '' Decrypt 
                        Try
                            ' If decryption fails, the error is logged and that datagram is
                            ' dropped, and the loop waits for the next one.
                            Werte = xCache.CryptClient.DecryptString(Werte)
                        Catch dex As Exception
                            LogErrorAndPush(dex, False)
                            Continue While
                        End Try
                    End If
                    '' Nun bearbeiten der Daten anhand der Sollwerte in der clsDataKonfig  

                    '' NUn noch die Referenzenliste abarbeiten
                    If Not IsNothing(data._Object.MainDK) Then
                        ' The same text is written to the main entry and to every non-null
                        ' referenced entry, each stamped with its own Date.Now.
                        xCache.xNetDB.SchreibeDataWert2DB_ByDataKonfig(data._Object.MainDK, data._Object.MainDK.valuetyp, Date.Now, 0, 0, 0.0, Werte, False, False, Nothing, Date.MinValue)
                    End If
                    For Each xDK As clsDataKonfig In data._Object.RefList
                        If Not IsNothing(xDK) Then
                            xCache.xNetDB.SchreibeDataWert2DB_ByDataKonfig(xDK, xDK.valuetyp, Date.Now, 0, 0, 0.0, Werte, False, False, Nothing, Date.MinValue)
                        End If
                    Next
                Catch ex As Exception
                    ' Per-datagram errors are logged and the loop continues. After unload closes
                    ' the client, Receive throws, and the cleared Running flag ends the loop.
                    LogErrorAndPush(ex, False)
                End Try
            End While
        Catch ex As Exception
            LogErrorAndPush(ex, False)
        End Try
    End Sub

    Public Overrides Async Function LoadModuleAsync(ct As CancellationToken) As Task(Of SiMonModuleResult)
        ' The token only prevents the task from starting if it is already cancelled. Errors are
        ' logged inside CopiedLoad, so success is returned either way.
        Await Task.Run(AddressOf CopiedLoad, ct)
        Return SiMonModuleResult.success
    End Function

    Public Overrides Async Function UnloadModuleAsync(ct As CancellationToken) As Task(Of SiMonModuleResult)
        Await Task.Run(AddressOf CopiedUnLoad, ct)
        Await Task.CompletedTask
        Return SiMonModuleResult.success
    End Function

End Class
