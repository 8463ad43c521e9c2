Imports System.Runtime.InteropServices

Public Module modOSPlatform

  Function IsWindows() As Boolean
    Return RuntimeInformation.IsOSPlatform(OSPlatform.Windows)
  End Function

  Function IsLinux() As Boolean
    ' FreeBSD also counts as Linux here, so the ip and ifconfig code paths run there too.
    If (RuntimeInformation.IsOSPlatform(OSPlatform.Linux)) Then
      Return True
    Else
      Return IsFreeBSD()
    End If
  End Function

  ''' <summary>
  ''' There is not yet the OSPlatform.FreeBSD - returning value of linux
  ''' Last change:
  ''' https://github.com/dotnet/coreclr/commit/0de6bcbe82d40536a0e02a9882a3d992bf437c49
  ''' </summary>
  ''' <returns></returns>
  Function IsFreeBSD() As Boolean
    ' Detected by searching the OS description text, because OSPlatform offers no FreeBSD value to
    ' test.
    Return RuntimeInformation.OSDescription.ContainsInvariant("FreeBSD")
  End Function

  Function IsMacOS() As Boolean
    Return RuntimeInformation.IsOSPlatform(OSPlatform.OSX)
  End Function

End Module
