Namespace [Class].Panel

    ''' <summary>
    ''' Three quarters of a circle drawn with BorderBrush at BorderThickness.Left over Background;
    ''' turning it is left to the RenderTransform the host sets.
    ''' </summary>
    Public Class LoadingRing
        Inherits Control

        Protected Overrides Sub OnRender(drawingContext As DrawingContext)
            Dim thickness = BorderThickness.Left
            Dim radius = Math.Max(0.0, Math.Min(ActualWidth, ActualHeight) / 2 - thickness / 2)
            Dim center As New Point(ActualWidth / 2, ActualHeight / 2)

            If Background IsNot Nothing Then
                drawingContext.DrawEllipse(Background, Nothing, center, radius, radius)
            End If
            If BorderBrush Is Nothing OrElse radius <= 0 Then Return

            Dim figure As New PathFigure With {.StartPoint = New Point(center.X, center.Y - radius)}
            figure.Segments.Add(New ArcSegment(New Point(center.X - radius, center.Y), New Size(radius, radius), 0, True, SweepDirection.Clockwise, True))
            Dim geometry As New PathGeometry()
            geometry.Figures.Add(figure)
            drawingContext.DrawGeometry(Nothing, New Pen(BorderBrush, thickness), geometry)
        End Sub
    End Class
End Namespace
