' Exposes the host's CultureInfo and converts date strings, taking a caller-supplied default
' value.
Imports System.Globalization

Public Interface IHostCultureService
    ReadOnly Property HostCulture As CultureInfo
    Function ConvertToDate(dateString As String, defaultValue As Date) As Date

End Interface
