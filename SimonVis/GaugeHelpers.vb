Imports System.Globalization

''' <summary>
''' Converts between a position on the gauge's arc (degrees from its start) and the needle angle
''' between minAngle and maxAngle.
''' </summary>
Public Module ArcSliderHelper

    ''' <summary>
    ''' The angle of a position, limited to the arc: position 0 gives minAngle.
    ''' </summary>
    Public Function GetAngle(position As Double, maxAngle As Double, minAngle As Double) As Double
        Return Math.Clamp(minAngle + position, Math.Min(minAngle, maxAngle), Math.Max(minAngle, maxAngle))
    End Function

    ''' <summary>
    ''' Limits a position to the arc (0 to maxAngle - minAngle). The gauge's edit slider works on
    ''' positions, so its value is the gauge position limited this way.
    ''' </summary>
    Public Function GetAngleReverse(position As Double, maxAngle As Double, minAngle As Double) As Double
        Return Math.Clamp(position, 0, Math.Abs(maxAngle - minAngle))
    End Function

End Module

''' <summary>
''' A value range of the gauge and the colour it is shown in.
''' </summary>
Public Class ActiveColorSegment
    Public Property StartValue As Double
    Public Property EndValue As Double
    Public Property Color As String
End Class

''' <summary>
''' Reads SimonGauge's ActiveColors: segments separated by "|", each "start;end;colour" with the
''' numbers in the viewer input culture, e.g. "0;50;Green|50;80;Orange|80;100;Red". A segment that
''' does not read is skipped.
''' </summary>
Public Module ColorSegmentHelper

    Public Function ParseColorSegments(input As String) As List(Of ActiveColorSegment)
        Dim segments As New List(Of ActiveColorSegment)
        If String.IsNullOrWhiteSpace(input) Then Return segments

        For Each part In input.Split("|"c, StringSplitOptions.RemoveEmptyEntries Or StringSplitOptions.TrimEntries)
            Dim fields = part.Split(";"c, StringSplitOptions.TrimEntries)
            If fields.Length < 3 Then Continue For
            Dim startValue, endValue As Double
            If Not Double.TryParse(fields(0), NumberStyles.Any, SimonControlBase._ViewerInputCulture, startValue) Then Continue For
            If Not Double.TryParse(fields(1), NumberStyles.Any, SimonControlBase._ViewerInputCulture, endValue) Then Continue For
            segments.Add(New ActiveColorSegment With {.StartValue = startValue, .EndValue = endValue, .Color = fields(2)})
        Next

        Return segments
    End Function

End Module
