' Holds one date entered for a diagram: the raw input text and its date range, plus either a fixed
' point in time or a relative start with an offset unit and value. The constructor overload
' decides which of these are taken from arguments. All properties are read-only, so a value is
' fixed once constructed.
Imports System.Windows
Imports SiMon_Classes

Public Class clsDiagramDate
    ''' <summary>
    ''' Only the text and range are set; every other property keeps its type's default.
    ''' </summary>
    Sub New(inputString As String, dateRange As SiMon_Classes.DateRange)
        Me.InputString = inputString
        Me.DateRange = dateRange
    End Sub

    ''' <summary>
    ''' Absolute overload: AbsoluteDateTime is the only extra value taken from the arguments.
    ''' </summary>
    Sub New(inputString As String, dateRange As SiMon_Classes.DateRange, absoluteDateTime As Date)
        Me.InputString = inputString
        Me.DateRange = dateRange
        Me.AbsoluteDateTime = absoluteDateTime
        Me.RelativeStartingTime = RelativeStartingTime
        Me.OffsetUnit = OffsetUnit
        Me.OffsetValue = OffsetValue
    End Sub

    ''' <summary>
    ''' Relative overload: start, unit and value come from the arguments, while AbsoluteDateTime is
    ''' not taken from any argument.
    ''' </summary>
    Sub New(inputString As String, dateRange As SiMon_Classes.DateRange, relativeStartingTime As RelativeStartingTime, offsetUnit As OffsetUnit, offsetValue As Double)
        Me.InputString = inputString
        Me.DateRange = dateRange
        Me.AbsoluteDateTime = AbsoluteDateTime
        Me.RelativeStartingTime = relativeStartingTime
        Me.OffsetUnit = offsetUnit
        Me.OffsetValue = offsetValue
    End Sub

    ' Base properties
    Public ReadOnly Property InputString As String
    Public ReadOnly Property DateRange As SiMon_Classes.DateRange
    Public ReadOnly Property AbsoluteDateTime As Date
    Public ReadOnly Property RelativeStartingTime As RelativeStartingTime
    Public ReadOnly Property OffsetUnit As OffsetUnit
    Public ReadOnly Property OffsetValue As Double
End Class
