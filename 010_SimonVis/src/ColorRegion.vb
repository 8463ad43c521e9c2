' Describes one value band for the value bar: two bound strings with inclusive flags, and the
' brush to paint when a value falls inside them. Every setter goes through SetProperty, which
' raises PropertyChanged only when the stored value actually changes, so bindings and editors see
' each edit once. The parsed properties convert the bound strings on every read rather than
' caching them.
Option Strict On
Option Explicit On
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows.Media
Imports SiMon_Classes

Public Class ColorRegion
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Parsed with the viewer culture each time it is read; result is seeded with 0 before the
    ''' parse writes to it.
    ''' </summary>
    Public ReadOnly Property ParsedMinValue As Double
        Get
            Dim result As Double = 0
            MinValue.TryParseDoubleForViewerCulture(result)
            Return result
        End Get
    End Property

    Public ReadOnly Property ParsedMaxValue As Double
        Get
            Dim result As Double = 0
            MaxValue.TryParseDoubleForViewerCulture(result)
            Return result
        End Get
    End Property

    Private _MinValue As String
    Public Property MinValue As String
        Get
            Return _MinValue
        End Get
        Set(value As String)
            SetProperty(_MinValue, value)
        End Set
    End Property

    Private _MaxValue As String
    Public Property MaxValue As String
        Get
            Return _MaxValue
        End Get
        Set(value As String)
            SetProperty(_MaxValue, value)
        End Set
    End Property

    ''' <summary>
    ''' Both bounds default to inclusive, so a new region covers the closed range from MinValue to
    ''' MaxValue.
    ''' </summary>
    Private _MinValueIsInclusive As Boolean = True
    Public Property MinValueIsInclusive As Boolean
        Get
            Return _MinValueIsInclusive
        End Get
        Set(value As Boolean)
            SetProperty(_MinValueIsInclusive, value)
        End Set
    End Property

    Private _MaxValueIsInclusive As Boolean = True
    Public Property MaxValueIsInclusive As Boolean
        Get
            Return _MaxValueIsInclusive
        End Get
        Set(value As Boolean)
            SetProperty(_MaxValueIsInclusive, value)
        End Set
    End Property

    Private _Background As Brush
    Public Property Background As Brush
        Get
            Return _Background
        End Get
        Set(value As Brush)
            SetProperty(_Background, value)
        End Set
    End Property

    Private Sub RaisePropertyChanged(<CallerMemberName> Optional propertyName As String = "")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Compares with Object.Equals before assigning, so setting the same value again raises no
    ''' event; propertyName comes from the calling setter through CallerMemberName. Any exception is
    ''' written to debug output and swallowed, so the caller never sees it.
    ''' </summary>
    Protected Sub SetProperty(Of T)(ByRef [property] As T,
                                 value As T,
                                 <CallerMemberName> Optional propertyName As String = "")
        Try
            If Object.Equals([property], value) Then Exit Sub
            [property] = value
            RaisePropertyChanged(propertyName)
        Catch ex As Exception
            System.Diagnostics.Debug.WriteLine(ex)
        End Try
    End Sub
End Class
