' Finds the host's local IPv4 addresses and sends pipe-delimited, encrypted UDP messages from each
' of them. Address lookup depends on the platform. Outside Linux it reads the DNS host entry. On
' Linux, which IsLinux also reports for FreeBSD, it takes the output of the ifconfig and ip tools
' through Cli. A hello broadcast flows BroadcastHelloRequest → BroadcastUDP → SendUDP, and SendUDP
' sends one datagram per address from GetLocalIPv4Addresses. The two flags are module-wide state
' that outlives single calls. Errors are logged and swallowed, so lookups return empty lists
' rather than throwing.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public Module modNetwork

#Region "PropertiesProperty"
  ''' <summary>
  ''' Set to True the first time Cli.TestIpCommand reports the tool missing. This module never
  ''' clears it, so every later Linux lookup skips both the test and the ip call.
  ''' </summary>
  Public Property IpCommandIsDisabled As Boolean
  ''' <summary>
  ''' Same rule as the ip flag, but for ifconfig: once set here, ifconfig is no longer tested or
  ''' run.
  ''' </summary>
  Public Property IfConfigCommandIsDisabled As Boolean
#End Region

  Sub BroadcastHelloRequest(senderName As String, encryption As CryptoLib.ICrypt, Optional port As Integer = 18977)
    Try
      Dim data As New List(Of String) From
      {
        "@requesthello",
        "SiMon"
      }
      BroadcastUDP(senderName, clsSiMonInstanz.InstanzTyp._Viewer, port, data, encryption)
    Catch ex As Exception
      LogError(ex, True)
    End Try
  End Sub

  Sub BroadcastUDP(senderName As String, senderType As clsSiMonInstanz.InstanzTyp, port As Integer, data As List(Of String), encryption As CryptoLib.ICrypt)
    Try
      SendUDP(senderName, senderType, IPAddress.Broadcast, port, data, encryption)
    Catch ex As Exception
      LogError(ex, True)
    End Try
  End Sub

  ''' <summary>
  ''' Builds the payload, encrypts it and sends one datagram from each local IPv4 address. With no
  ''' local addresses nothing is sent. A failure on one address is logged and the loop goes on with
  ''' the next.
  ''' </summary>
  Sub SendUDP(senderName As String, senderType As clsSiMonInstanz.InstanzTyp, ip As IPAddress, port As Integer,
              data As List(Of String), encryption As CryptoLib.ICrypt)

    Dim encoder As New ASCIIEncoding()
    ' Separator written before every part after the sender name.
    Dim EndpointStr As String = "|"

    Try

      For Each localIp In GetLocalIPv4Addresses()
        Try

          ' Binding to the local address with port 0 lets the OS pick a free port and makes the
          ' datagram leave from that address.
          Using uClient = New UdpClient(New IPEndPoint(localIp, 0))
            ' 20200510: Following additional SetSocketOptions are needed to activate the broadcast tranmission on Linux!!!
            uClient.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.Broadcast, 1)
            uClient.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.DontRoute, 1)
            uClient.Client.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.IpTimeToLive, True)
            uClient.EnableBroadcast = True

            ' Prepare payload
            Dim sb As New StringBuilder()
            sb.Append(senderName).Append(EndpointStr)
            sb.Append(senderType.ToString())

            ' With an empty data list only "name|type" is sent.
            If data.Count > 0 Then
              ' When the first item is @hello, any further items are ignored and the fixed pair
              ' "@hello|SiMon" is appended.
              If data(0) = "@hello" Then
                ' Hello response format: @hello|SiMon
                sb.Append(EndpointStr).Append("@hello")
                sb.Append(EndpointStr).Append("SiMon")

              Else
                ' All other request formats, defined as
                ' callerName | callerType [ | @Command | param 1 | ... | param N (| ...)]
                For Each item In data
                  ' The first null, empty or whitespace item ends the payload, so the items after
                  ' it are dropped. For example, {"@cmd", "", "x"} gives "name|type|@cmd".
                  If String.IsNullOrWhiteSpace(item) Then
                    Exit For
                  End If
                  sb.Append(EndpointStr).Append(item)
                Next
              End If
            End If

            Dim text As String = sb.ToString()
            ' This runs inside the address loop, so the same text is encrypted once for every
            ' local address.
            Dim encryptedText As String = encryption.Encrypt(text)

            ' ASCIIEncoding turns any non-ASCII character into '?', so the encrypted text only
            ' survives intact if Encrypt yields ASCII.
            Dim buffer As Byte() = encoder.GetBytes(encryptedText)
            uClient.Send(buffer, buffer.Length, New IPEndPoint(ip, port))

          End Using

        Catch ex As Exception
          LogError(ex, True)
        End Try
      Next

    Catch ex As Exception
      LogError(ex, True)
    End Try

  End Sub

#Region "Broadcast Addresses"

  ''' <summary>
  ''' Returns list of local IPv4 addresses
  ''' that can be bound to and all subnets
  ''' directed broadcast.
  ''' </summary>
  ''' <returns></returns>
  Function GetBroadcastAddressInformation() As List(Of IPAddressInfo)

    ' On Windows the entries carry no subnet mask and use the limited broadcast address. On Linux
    ' they come from the command-line tools.
    Dim allAddresses = New List(Of IPAddressInfo)

    If IsLinux() Then
      Dim addresses = GetLocalIPv4AddressInfoForLinux()
      allAddresses.AddRange(addresses)
    Else
      Dim addresses = GetLocalIPv4AddressInfoForWindows()
      allAddresses.AddRange(addresses)
    End If

    Return allAddresses
  End Function

#End Region

#Region "Interface IP Addresses"

  ''' <summary>
  ''' Returns list of IP addresses applicable
  ''' for listening to incoming connections
  ''' or sending requests on the network.
  ''' </summary>
  ''' <param name="ipFilter">
  ''' - a single IP address
  ''' -or Null/empty for all.
  ''' </param>
  ''' <returns></returns>
  Function GetLocalIPv4Addresses(ipFilter As String) As List(Of IPAddress)

    ' A null, empty or whitespace filter means no filtering at all.
    If String.IsNullOrWhiteSpace(ipFilter) Then
      Return GetLocalIPv4Addresses()
    End If

    Return GetLocalIPv4Addresses(New List(Of String) From {ipFilter})

  End Function

  Function GetLocalIPv4Addresses(Optional ipFilter As IEnumerable(Of String) = Nothing) As List(Of IPAddress)

    Dim resultList = New List(Of IPAddress)

    Try

      Dim allAddresses = New List(Of IPAddress)

      If IsLinux() Then
        Dim addresses = GetLocalIPv4AddressesForLinux()
        allAddresses.AddRange(addresses)
      Else
        Dim addresses = GetLocalIPv4AddressesForWindows()
        allAddresses.AddRange(addresses)
      End If

      Dim selectResult = If(ipFilter Is Nothing,
                            allAddresses,
                            allAddresses.Where(Function(ip) ipFilter.Contains(ip.ToString())))

      If selectResult?.Any() Then
        resultList.AddRange(selectResult)
      End If

    Catch ex As Exception
      LogError(ex, True)
    End Try

    ' Results are copied only after the lookup and the filter succeed, so any exception leaves
    ' this list empty.
    Return resultList
  End Function

  Function GetLocalIPv4AddressesForWindows() As List(Of IPAddress)

    Dim resultList = New List(Of IPAddress)

    Try

      Dim hostName = Dns.GetHostName()
      Dim host = Dns.GetHostEntry(hostName)

      ' Keeps only the IPv4 entries that are not loopback from the addresses the host name
      ' resolves to.
      Dim ipAddresses = host?.AddressList?.
        Where(Function(ip)
                Return ip.AddressFamily = AddressFamily.InterNetwork AndAlso
                       Not Net.IPAddress.IsLoopback(ip)
              End Function)

      If ipAddresses?.Any() Then
        resultList.AddRange(ipAddresses)
      End If

    Catch ex As Exception
      LogError(ex, True)
    End Try

    Return resultList
  End Function

  Function GetLocalIPv4AddressesForLinux() As List(Of IPAddress)

    Dim addresses = New List(Of IPAddress)

    Try

      ' Returns an empty list outside Linux, so callers can call this without checking the
      ' platform.
      If Not IsLinux() Then
        Return addresses
      End If

      Dim addressInfo = GetLocalIPv4AddressInfoForLinux()
      ' Only the IP of each entry is kept; mask and broadcast data are dropped.
      Dim ipAddresses = addressInfo.Select(Function(x) x.IP)

      If ipAddresses?.Any() Then
        addresses.AddRange(ipAddresses)
      End If

      Return addresses

    Catch ex As Exception
      LogError(ex, True)
    End Try

    Return addresses
  End Function

  Function GetLocalIPv4AddressInfoForLinux() As List(Of IPAddressInfo)

    Dim addressInfo = New List(Of IPAddressInfo)

    Try

      If Not IsLinux() Then
        Return addressInfo
      End If

      ' ifconfig results come first, then ip results. Both are appended unchanged, so an address
      ' reported by both tools appears twice.
      Dim addressInfoIfConfig As New List(Of IPAddressInfo)
      If TryGetLocalIPv4AddressInfoForLinuxUsingIfconfigCommand(addressInfoIfConfig) Then
        addressInfo.AddRange(addressInfoIfConfig)
      End If

      Dim addressInfoIp As New List(Of IPAddressInfo)
      If TryGetLocalIPv4AddressInfoForLinuxUsingIpCommand(addressInfoIp) Then
        addressInfo.AddRange(addressInfoIp)
      End If

    Catch ex As Exception
      LogError(ex, True)
    End Try

    Return addressInfo
  End Function

  ''' <summary>
  ''' Appends to the caller's list and creates it only when it is Nothing. Returns False when the
  ''' tool is disabled, missing or throws.
  ''' </summary>
  Private Function TryGetLocalIPv4AddressInfoForLinuxUsingIpCommand(ByRef addresses As List(Of IPAddressInfo)) As Boolean

    If addresses Is Nothing Then
      addresses = New List(Of IPAddressInfo)
    End If

    Try

      If IpCommandIsDisabled Then
        Return False
      End If

      ' First, check whether the "ip" command exists
      Dim ipCommandExists = Cli.TestIpCommand()
      ' The existence test runs again on each call until it fails once. After that the flag check
      ' above returns early.
      If Not ipCommandExists Then
        IpCommandIsDisabled = True
        LogInfo(String.Format("[Unix] '{0}' does not exist on the host system and calls targeting it will be disabled", "ip"), True)
      End If

      If IpCommandIsDisabled Then
        Return False
      End If

      ' Execute: ip address show
      Dim cliResult = Cli.ExecuteIpAddressShow()

      ' Dump IPs not matching our criteria
      Dim selectResult = cliResult.
                        Where(Function(x)
                                ' No address-family filter is applied here; only loopback entries
                                ' are removed.
                                Return Not Net.IPAddress.IsLoopback(x.IP)
                              End Function)

      If selectResult.Any() Then
        addresses.AddRange(selectResult)
      End If

      Return True

    Catch ex As Exception
      LogError(ex, True)
      Return False
    End Try

  End Function

  ''' <summary>
  ''' Unlike the ip variant, this always replaces the caller's list with a new one before filling
  ''' it.
  ''' </summary>
  Private Function TryGetLocalIPv4AddressInfoForLinuxUsingIfconfigCommand(ByRef addresses As List(Of IPAddressInfo)) As Boolean

    addresses = New List(Of IPAddressInfo)

    Try

      If IfConfigCommandIsDisabled Then
        Return False
      End If

      ' First, check whether the "ifconfig" command exists
      Dim ifconfigCommandExists = Cli.TestIfConfigCommand()
      If Not ifconfigCommandExists Then
        IfConfigCommandIsDisabled = True
        LogInfo(String.Format("[Unix] '{0}' does not exist on the host system and calls targeting it will be disabled", "ifconfig"), True)
      End If

      If IfConfigCommandIsDisabled Then
        Return False
      End If

      ' Execute: ifconfig
      Dim cliResult = Cli.ExecuteIfConfig()

      ' Dump IPs not matching our criteria
      Dim selectResult = cliResult.
                        Where(Function(x)
                                Return Not Net.IPAddress.IsLoopback(x.IP)
                              End Function)

      If selectResult.Any() Then
        addresses.AddRange(selectResult)
      End If

      Return True

    Catch ex As Exception
      LogError(ex, True)
      Return False
    End Try

  End Function

  ''' <summary>
  ''' The DNS lookup gives no mask, so each entry has a Nothing subnet mask and the limited
  ''' broadcast address.
  ''' </summary>
  Function GetLocalIPv4AddressInfoForWindows() As List(Of IPAddressInfo)

    Dim resultList = New List(Of IPAddressInfo)

    Try

      Dim ipAddresses = GetLocalIPv4AddressesForWindows()
      For Each ip In ipAddresses
        Dim info = New IPAddressInfo(ip, Nothing, IPAddress.Broadcast)
        resultList.Add(info)
      Next

    Catch ex As Exception
      LogError(ex, True)
    End Try

    Return resultList
  End Function

#End Region

  ''' <summary>
  ''' Attempts to determine the current IP address through a trick;
  '''  - determines the IP address utilized to send a UDP package to Google DNS
  ''' Use it to retrieve the default network interface's IP address.
  ''' </summary>
  ''' <returns>IP address or Nothing</returns>
  Function GetLocalIPv4AddressesUsingGoogleDNS() As IPAddress

    Dim ipAddress As IPAddress = Nothing

    Try

      ' Connecting a datagram socket sends no packet. It only makes the OS choose the local
      ' address routed toward the remote host, which LocalEndPoint then shows. If no route exists,
      ' the error is logged and Nothing is returned.
      Using socket = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.IP)
        socket.Connect("8.8.8.8", 65530)
        Dim ipEndpoint = CType(socket.LocalEndPoint, IPEndPoint)
        Return ipEndpoint.Address
      End Using

    Catch ex As Exception
      LogError(ex, True)
    End Try

    Return ipAddress
  End Function

  Function GetBroadcastAddress(address As IPAddress, subnetMask As IPAddress) As IPAddress

    Dim ipAdressBytes As Byte() = address.GetAddressBytes()
    Dim subnetMaskBytes As Byte() = subnetMask.GetAddressBytes()

    ' An IPv4 address with an IPv6 mask (4 bytes against 16) throws here instead of being
    ' combined.
    If ipAdressBytes.Length <> subnetMaskBytes.Length Then
      Throw New ArgumentException("Lengths of IP address and subnet mask do not match.")
    End If

    Dim broadcastAddress As Byte() = New Byte(ipAdressBytes.Length - 1) {}
    For i As Integer = 0 To broadcastAddress.Length - 1
      broadcastAddress(i) = CType(ipAdressBytes(i) Or
                              (subnetMaskBytes(i) Xor 255), Byte)
    Next
    Return New IPAddress(broadcastAddress)
  End Function

End Module
