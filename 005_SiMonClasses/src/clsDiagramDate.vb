''' <summary>
''' Describes a diagram date either as an absolute date or as a relative starting time plus an
''' offset; all values are fixed at construction.
''' </summary>
Public Class clsDiagramDate
''' <summary>
''' Properties not passed here keep their type defaults.
''' </summary>
Public Sub New(inputString As String, dateRange As DateRange)
_InputString = inputString
_DateRange = dateRange
End Sub

Public Sub New(inputString As String, dateRange As DateRange, absoluteDateTime As Date)
_InputString = inputString
_DateRange = dateRange
_AbsoluteDateTime = absoluteDateTime
_RelativeStartingTime = RelativeStartingTime
_OffsetUnit = OffsetUnit
_OffsetValue = OffsetValue
End Sub

Public Sub New(inputString As String, dateRange As DateRange, relativeStartingTime As RelativeStartingTime, offsetUnit As OffsetUnit, offsetValue As Double)
_InputString = inputString
_DateRange = dateRange
_AbsoluteDateTime = AbsoluteDateTime
_RelativeStartingTime = relativeStartingTime
_OffsetUnit = offsetUnit
_OffsetValue = offsetValue
End Sub


Public ReadOnly Property InputString As String

Public ReadOnly Property DateRange As DateRange

Public ReadOnly Property AbsoluteDateTime As Date

Public ReadOnly Property RelativeStartingTime As RelativeStartingTime

Public ReadOnly Property OffsetUnit As OffsetUnit

Public ReadOnly Property OffsetValue As Double

End Class
