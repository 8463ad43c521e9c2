Imports System.Net
Imports System.Text.RegularExpressions

''' <summary>An IPv4 address of this machine with its subnet mask (may be Nothing) and broadcast address.</summary>
Public Class IPAddressInfo
    Public ReadOnly Property IP As IPAddress
    Public ReadOnly Property Mask As IPAddress
    Public ReadOnly Property Broadcast As IPAddress

    Public Sub New(ip As IPAddress, mask As IPAddress, broadcast As IPAddress)
        Me.IP = ip
        Me.Mask = mask
        Me.Broadcast = broadcast
    End Sub
End Class

''' <summary>
''' Runs the Unix network tools "ip" and "ifconfig" and reads the IPv4 addresses from their output.
''' </summary>
Public NotInheritable Class Cli

    Private Shared Function Run(fileName As String, arguments As String) As String
        Dim psi As New ProcessStartInfo(fileName, arguments) With {.RedirectStandardOutput = True, .RedirectStandardError = True, .UseShellExecute = False}
        Using p = Process.Start(psi)
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output
        End Using
    End Function

    Private Shared Function CommandExists(fileName As String, arguments As String) As Boolean
        Try
            Run(fileName, arguments)
            Return True
        Catch ex As ComponentModel.Win32Exception
            Return False
        End Try
    End Function

    Public Shared Function TestIpCommand() As Boolean
        Return CommandExists("ip", "-V")
    End Function

    Public Shared Function TestIfConfigCommand() As Boolean
        Return CommandExists("ifconfig", "-a")
    End Function

    ''' <summary>"ip -4 -o address show": lines like "inet 192.168.1.5/24 brd 192.168.1.255".</summary>
    Public Shared Function ExecuteIpAddressShow() As List(Of IPAddressInfo)
        Dim result As New List(Of IPAddressInfo)
        For Each m As Match In Regex.Matches(Run("ip", "-4 -o address show"), "inet (\d+\.\d+\.\d+\.\d+)/(\d+)(?: brd (\d+\.\d+\.\d+\.\d+))?")
            Dim prefix = Integer.Parse(m.Groups(2).Value)
            Dim maskBits As UInteger = If(prefix = 0, 0UI, UInteger.MaxValue << (32 - prefix))
            Dim mask = New IPAddress(BitConverter.GetBytes(maskBits).Reverse().ToArray())
            Dim broadcast = If(m.Groups(3).Success, IPAddress.Parse(m.Groups(3).Value), IPAddress.Broadcast)
            result.Add(New IPAddressInfo(IPAddress.Parse(m.Groups(1).Value), mask, broadcast))
        Next
        Return result
    End Function

    ''' <summary>"ifconfig": lines like "inet 192.168.1.5  netmask 255.255.255.0  broadcast 192.168.1.255".</summary>
    Public Shared Function ExecuteIfConfig() As List(Of IPAddressInfo)
        Dim result As New List(Of IPAddressInfo)
        For Each m As Match In Regex.Matches(Run("ifconfig", "-a"), "inet (?:addr:)?(\d+\.\d+\.\d+\.\d+)\s+(?:netmask |Mask:)?(\d+\.\d+\.\d+\.\d+)?(?:\s+(?:broadcast |Bcast:)(\d+\.\d+\.\d+\.\d+))?")
            Dim mask = If(m.Groups(2).Success, IPAddress.Parse(m.Groups(2).Value), Nothing)
            Dim broadcast = If(m.Groups(3).Success, IPAddress.Parse(m.Groups(3).Value), IPAddress.Broadcast)
            result.Add(New IPAddressInfo(IPAddress.Parse(m.Groups(1).Value), mask, broadcast))
        Next
        Return result
    End Function
End Class

''' <summary>
''' Finds data points by name in the cache; names not in the cache go to the provider function
''' (when given), whose result is added to the cache.
''' </summary>
Public Class DatakonfigProvider
    Implements IDatakonfigProvider

    Private ReadOnly _Cache As clsCacheBase
    Private ReadOnly _ProviderFunction As Func(Of String, clsDataKonfig)

    Public Sub New(cache As clsCacheBase, Optional providerFunction As Func(Of String, clsDataKonfig) = Nothing)
        _Cache = cache
        _ProviderFunction = providerFunction
    End Sub

    Public Function GetDatakonfig(name As String) As clsDataKonfig Implements IDatakonfigProvider.GetDatakonfig
        If String.IsNullOrEmpty(name) Then Return Nothing
        Dim dk As clsDataKonfig = Nothing
        If _Cache?.NewDKCacheDictionary IsNot Nothing AndAlso _Cache.NewDKCacheDictionary.TryGetValue(name, dk) Then Return dk
        If _ProviderFunction Is Nothing Then Return Nothing
        Return _ProviderFunction(name)
    End Function
End Class
