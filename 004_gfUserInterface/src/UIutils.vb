' Draws connector arrows and their text labels with GDI+, and holds a few small UI helpers.
' drawArrow and labelArrow both classify the end points with GetArrowDirection, so an arrow and
' its label agree on its shape: a straight horizontal or vertical line, or a diagonal with short
' horizontal tags at each end. labelArrow measures and wraps the text, places it through a
' temporary transform on the Graphics, and leaves the drawing to DrawStringOutlined.
Imports gfInterface.Utils
Imports Microsoft.Win32

Public Class UIutils

  Private Enum arrow_direction
    horizontal
    vertical
    diagonal
  End Enum

  ''' <summary>
  ''' The caller's pen is changed by this call: its end cap is left as NoAnchor, on the diagonal
  ''' path its start cap is left Round, and anti-aliasing is switched off on the Graphics when done.
  ''' </summary>
  Public Shared Sub drawArrow(ByVal g As Graphics, ByVal mpt1 As PointF, _
      ByVal mpt2 As PointF, ByVal oPen As Pen, ByVal iTagWidth As Integer, Optional ByVal bShadow As Boolean = False)
    Dim penShadow As Pen
    Dim ptOffset As New PointF(1, 1)
    Dim direction As arrow_direction

    ' The shadow is the same arrow drawn first, one pixel right and down, with a 3-wide dark gray
    ' pen, so the real arrow lands on top of it.
    If bShadow Then
      penShadow = New Pen(Color.DarkGray, 3)
      drawArrow(g, OffsetPoint(mpt1, ptOffset), OffsetPoint(mpt2, ptOffset), penShadow, iTagWidth, False)
    End If

    direction = GetArrowDirection(mpt1, mpt2)

    g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

    oPen.EndCap = System.Drawing.Drawing2D.LineCap.ArrowAnchor

    ' For mpt1 (0,0), mpt2 (100,50) and tag width 10, the end tag (90,50)-(100,50) carries the
    ' arrowhead, then (0,0)-(10,0) and the slanted (10,0)-(90,50) are drawn without one.
    If direction = arrow_direction.diagonal Then
      oPen.StartCap = System.Drawing.Drawing2D.LineCap.Round
      oPen.EndCap = System.Drawing.Drawing2D.LineCap.ArrowAnchor

      g.DrawLine(oPen, mpt2.X - iTagWidth, mpt2.Y, mpt2.X, mpt2.Y)
      oPen.EndCap = Drawing2D.LineCap.NoAnchor
      g.DrawLine(oPen, mpt1.X, mpt1.Y, mpt1.X + iTagWidth, mpt1.Y)
      g.DrawLine(oPen, mpt1.X + iTagWidth, mpt1.Y, mpt2.X - iTagWidth, mpt2.Y)
    Else
      g.DrawLine(oPen, mpt1.X, mpt1.Y, mpt2.X, mpt2.Y)
      oPen.EndCap = Drawing2D.LineCap.NoAnchor
    End If

    g.SmoothingMode = Drawing2D.SmoothingMode.None
  End Sub

  ''' <summary>
  ''' Horizontal is tested first, so points close on both axes count as horizontal; coordinates are
  ''' rounded to integers and compared with a tolerance argument of 10.
  ''' </summary>
  Private Shared Function GetArrowDirection(ByVal mpt1 As PointF, ByVal mpt2 As PointF) As arrow_direction
    If FuzzyEquals(CInt(mpt1.Y), CInt(mpt2.Y), 10) Then
      GetArrowDirection = arrow_direction.horizontal
    ElseIf FuzzyEquals(CInt(mpt1.X), CInt(mpt2.X), 10) Then
      GetArrowDirection = arrow_direction.vertical
    Else
      GetArrowDirection = arrow_direction.diagonal
    End If
  End Function

  Public Shared Sub labelArrow(ByVal g As Graphics, ByVal mpt1 As PointF, ByVal mpt2 As PointF, _
          ByVal sText As String, ByVal oBrush As Brush, ByVal penOutliner As Pen, ByVal font As Font, ByVal iTagWidth As Integer)
    Dim direction As arrow_direction
    Dim rcText As RectangleF
    Dim rcTextBounds As RectangleF
    Dim rcSize As Size
    Dim rectLineBounds As RectangleF
    Dim mt As System.Drawing.Drawing2D.Matrix
    Dim eHorizonalAlign As StringAlignment
    Dim iLineWidth As Integer
    Dim fLeft As Single
    Dim fTop As Single
    Dim pt As PointF

    If sText.Length > 0 Then
      direction = GetArrowDirection(mpt1, mpt2)

      eHorizonalAlign = StringAlignment.Center

      If direction = arrow_direction.diagonal Then
        sText = sText & "  "
      End If

      rectLineBounds = PointsToRectangle(mpt1, mpt2)

      ' iLineWidth is the room the text may use: the full box width when horizontal, zero when
      ' vertical, and for a diagonal the slanted segment's length, e.g. a 100 by 50 box with tag
      ' 10 gives sqrt(80² + 50²), about 94.
      Select Case direction
        Case arrow_direction.horizontal
          iLineWidth = CInt(rectLineBounds.Width)

        Case arrow_direction.vertical
          iLineWidth = 0

        Case arrow_direction.diagonal
          iLineWidth = CInt(Math.Sqrt(Math.Pow(rectLineBounds.Width - (iTagWidth * 2), 2) + Math.Pow(rectLineBounds.Height, 2)))
          eHorizonalAlign = StringAlignment.Far

      End Select

      Dim szText As SizeF = g.MeasureString(sText, font)
      Dim fHeight As Single = szText.Height

      ' The re-measures keep the line width but allow two, then three, single-line heights, so a
      ' long label grows downward.
      If szText.Width > iLineWidth Then
        'string is too long, try wrapping to 2 lines
        szText = g.MeasureString(sText, font, New SizeF(iLineWidth, fHeight * 2))
      End If
      If szText.Width > iLineWidth Then
        'string is still too long, try wrapping to 3 lines
        szText = g.MeasureString(sText, font, New SizeF(iLineWidth, fHeight * 3))
      End If
      ' fLeft centres the text on the first iLineWidth pixels from mpt1; fTop centres it on the
      ' box height, then lowers it by half a line.
      fLeft = CSng(mpt1.X + (iLineWidth / 2) - (szText.Width / 2))
      fTop = CSng(mpt1.Y + (rectLineBounds.Height / 2) - (szText.Height / 2) + (fHeight / 2))

      rcTextBounds = New RectangleF(0, 0, szText.Width, szText.Height)

      rectLineBounds.Width = iLineWidth


      rcTextBounds.Offset(fLeft, fTop)
      rcText = RectangleF.Union(rectLineBounds, rcTextBounds)

      mt = g.Transform.Clone()

      Select Case direction
        Case arrow_direction.horizontal
          ' Horizontal labels are lifted by the text height so they sit above the line.
          g.TranslateTransform(0, -szText.Height)
          g.TranslateTransform(rcText.X, rcText.Y)

        Case arrow_direction.vertical
          g.TranslateTransform(rcText.X, rcText.Y)

        Case arrow_direction.diagonal
          ' Diagonal labels rotate about the start of the slanted segment, using that segment's
          ' own offsets for the angle, then shift up by the union's mid height and half the text
          ' height.
          g.TranslateTransform(mpt1.X + iTagWidth, mpt1.Y)
          g.RotateTransform(90 - calculateLineAngleDeg(CInt(mpt2.X - mpt1.X - (iTagWidth * 2)), CInt(mpt2.Y - mpt1.Y)))
          pt = GetMidPoint(rcText)
          g.TranslateTransform(0, -pt.Y - szText.Height / 2)

      End Select

      'used to ofset txt to below tag
      ' The position now lives in the transform, so the rectangle is moved back to the origin.
      rcText = New RectangleF(0, 0, rcText.Width, rcText.Height)
      DrawStringOutlined(sText, rcText, g, oBrush, penOutliner, font, eHorizonalAlign, StringAlignment.Center)
      g.Transform = mt
    End If

  End Sub

  Public Shared Sub DrawStringOutlined(ByVal sText As String, ByVal oRect As RectangleF, _
      ByVal oCanvas As Graphics, ByVal oBrush As Brush, _
      ByVal penOutliner As Pen, ByVal drawFont As Font, _
      ByVal eHorizonalAlign As StringAlignment, ByVal eVerticalAlignment As StringAlignment)
    Dim myFormat As StringFormat
    Dim path As New System.Drawing.Drawing2D.GraphicsPath()

    myFormat = New StringFormat()
    myFormat.Alignment = eHorizonalAlign
    myFormat.LineAlignment = eVerticalAlignment
    ' The outline is drawn round the text's path first, and the text is filled over it.
    If Not penOutliner Is Nothing Then
      ' Path text takes an em size in pixels, so points are scaled by DpiY / 72: a 12 pt font at
      ' 96 dpi becomes 16.
      path.AddString(sText, drawFont.FontFamily, CInt(drawFont.Style), oCanvas.DpiY * drawFont.SizeInPoints / 72, oRect, myFormat)
      oCanvas.DrawPath(penOutliner, path)
    End If
    oCanvas.DrawString(sText, drawFont, oBrush, oRect, myFormat)
  End Sub

  Public Shared Function GetDefaultImage(ByVal width As Integer, ByVal height As Integer) As Image
    Dim bitmap As New Bitmap(width, height)
    Dim g As Graphics = Graphics.FromImage(bitmap)
    g.DrawEllipse(Pens.Red, 0, 0, width, height)
    GetDefaultImage = bitmap
  End Function

  Public Shared Sub SendEmail(ByVal sToAddress As String, ByVal sSubject As String, ByVal sBody As String, Optional ByVal sAttachment As String = Nothing)
    ' Subject and body are escaped, so an "&", "#", space or line break in them stays in its field.
    ' An empty attachment parameter is still appended when none is passed.
    Process.Start("Mailto:" + sToAddress + "?subject=" & Uri.EscapeDataString(sSubject) & "&body=" & Uri.EscapeDataString(sBody) + "&attachment=" + sAttachment)
  End Sub

  Public Shared Sub CreateStartUpShortCut(ByVal sApp As String)

  End Sub
  
End Class
