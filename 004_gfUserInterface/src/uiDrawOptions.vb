' Maps points into a rectangle's coordinate space by undoing an offset and then a scale, and in
' that space tests containment or measures the straight-line distance to the rectangle's centre.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports gfInterface.Utils

Public Class uiDrawOptions
  Public ptOffset As Point
  Public ptScale As PointF

  Public Function IsPointInside(ByVal ptPoint As PointF, ByVal rect As RectangleF) As Object
    Return rect.Contains(TransformPtToRectCoords(ptPoint))
  End Function

  Public Function GetDistanceBetween(ByVal ptPoint As PointF, ByVal rect As RectangleF) As Object
    Dim ptMiddle As PointF
    ptPoint = TransformPtToRectCoords(ptPoint)
    ptMiddle = New PointF(rect.Left + rect.Width / 2, rect.Top + rect.Height / 2)
    GetDistanceBetween = Math.Sqrt((Math.Abs(ptMiddle.X - ptPoint.X) ^ 2) + (Math.Abs(ptMiddle.Y - ptPoint.Y) ^ 2))
  End Function

  Public Function TransformPtToRectCoords(ByVal ptPoint As PointF) As PointF
    ' Offset (10,20) with scale (2,2) maps (30,40) to (10,10); a zero scale component yields
    ' infinity or NaN rather than an exception.
    TransformPtToRectCoords = New PointF((ptPoint.X - ptOffset.X) / ptScale.X, (ptPoint.Y - ptOffset.Y) / ptScale.Y)
  End Function

  Public Sub New()
    ptScale = New PointF(1, 1)
    ptOffset = New Point(0, 0)
  End Sub

End Class
