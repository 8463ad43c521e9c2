' IPAddress helpers: an extension that hands broadcast-address calculation to modNetwork, and
' ToIP, which returns Nothing for blank or unparsable text instead of throwing.
Imports System.Net


Public Module modIPAddressExtensions

  <System.Runtime.CompilerServices.Extension()>
  Public Function GetBroadcastAddress(address As IPAddress, subnetMaskAddress As IPAddress) As IPAddress
    Return modNetwork.GetBroadcastAddress(address, subnetMaskAddress)
  End Function

  Public Function ToIP(stringAddress As String) As IPAddress
    If String.IsNullOrWhiteSpace(stringAddress) Then Return Nothing
    Dim result As IPAddress = Nothing
    If Not IPAddress.TryParse(stringAddress, result) Then Return Nothing
    Return result
  End Function

End Module
