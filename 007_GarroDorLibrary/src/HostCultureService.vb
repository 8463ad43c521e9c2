' Supplies one fixed de-DE culture, shared by all instances, and parses date strings with it,
' falling back to a default the caller supplies.
Imports System.Globalization
Imports SiMon_Classes


Public Class HostCultureService
    Implements SiMon_Classes.IHostCultureService

    Private Const _CultureIdentifier As String = "de-DE"
    Private Shared ReadOnly _HostCulture As CultureInfo = New CultureInfo(_CultureIdentifier)

    Public ReadOnly Property HostCulture As CultureInfo Implements IHostCultureService.HostCulture
        Get
            Return _HostCulture
        End Get
    End Property

    Public Function ConvertToDate(dateString As String, defaultValue As Date) As Date Implements SiMon_Classes.IHostCultureService.ConvertToDate
        Dim result As Date
        ' Parsing follows de-DE conventions, so numeric dates are read day before month.
        ' Unparsable or Nothing input returns defaultValue.
        If Date.TryParse(dateString, _HostCulture, result) Then
            Return result
        Else
            Return defaultValue
        End If
    End Function
End Class
