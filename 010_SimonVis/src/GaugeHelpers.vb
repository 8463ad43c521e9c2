''' <summary>
''' Maps the value of the gauge's edit slider (0 to 100) to the pointer angle between minAngle and
''' maxAngle, and back.
''' </summary>
Public Module ArcSliderHelper
    Public Function GetAngle(sliderValue As Double, maxAngle As Double, minAngle As Double) As Double
        Return minAngle + sliderValue / 100 * (maxAngle - minAngle)
    End Function

    Public Function GetAngleReverse(angle As Double, maxAngle As Double, minAngle As Double) As Double
        Return (angle - minAngle) / (maxAngle - minAngle) * 100
    End Function
End Module

''' <summary>One coloured range of a gauge scale: from StartValue to EndValue in Color.</summary>
Public Class ActiveColorSegment
    Public Property StartValue As Double
    Public Property EndValue As Double
    Public Property Color As String = ""
End Class

''' <summary>
''' Reads the ActiveColors string of a gauge: segments separated by "|", each "start;end;color",
''' e.g. "0;20;Green|20;80;Yellow|80;100;Red". Malformed segments are skipped.
''' </summary>
Public Module ColorSegmentHelper
    Public Function ParseColorSegments(activeColors As String) As List(Of ActiveColorSegment)
        Dim result As New List(Of ActiveColorSegment)
        For Each part In activeColors.Split("|"c, StringSplitOptions.RemoveEmptyEntries)
            Dim fields = part.Split(";"c)
            Dim startValue, endValue As Double
            If fields.Length < 3 OrElse
               Not Double.TryParse(fields(0), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, startValue) OrElse
               Not Double.TryParse(fields(1), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, endValue) Then Continue For
            result.Add(New ActiveColorSegment With {.StartValue = startValue, .EndValue = endValue, .Color = fields(2).Trim})
        Next
        Return result
    End Function
End Module
