' The drawing helpers of Dice: text in a box, translucent panels, new bitmaps.
' Text may hold parts written <color rrggbb>…</color>, which are drawn in that colour.
Partial Public Module Dice
    Private ReadOnly ColorTag As New System.Text.RegularExpressions.Regex("<color ([0-9a-fA-F]{6})>(.*?)</color>")

    ' Text in the box x, y, w, h: in fore when state is 0, else in hoverColor.
    Public Sub DrawString(ByVal g As Graphics, ByVal text As String, ByVal font As Font, ByVal state As Integer, ByVal x As Single, ByVal y As Single, ByVal w As Single, ByVal h As Single, ByVal fore As Color, ByVal hoverColor As Color, ByVal hAlign As StringAlignment, ByVal vAlign As StringAlignment)
        If state <> 0 Then fore = hoverColor
        DrawText(g, text, font, New RectangleF(x, y, w, h), fore, hAlign, vAlign, False)
    End Sub

    ' Text in a rectangle, aligned; shadow draws a black copy one pixel down and right first.
    Public Sub DrawText(ByVal g As Graphics, ByVal text As String, ByVal font As Font, ByVal rect As RectangleF, ByVal fore As Color, ByVal hAlign As StringAlignment, ByVal vAlign As StringAlignment, ByVal shadow As Boolean)
        If shadow Then DrawParts(g, text, font, New RectangleF(rect.X + 1, rect.Y + 1, rect.Width, rect.Height), Color.Black, hAlign, vAlign, True)
        DrawParts(g, text, font, rect, fore, hAlign, vAlign, False)
    End Sub

    ' Draws text, each <color> part in its own colour (all in fore when oneColor).
    Private Sub DrawParts(ByVal g As Graphics, ByVal text As String, ByVal font As Font, ByVal rect As RectangleF, ByVal fore As Color, ByVal hAlign As StringAlignment, ByVal vAlign As StringAlignment, ByVal oneColor As Boolean)
        If String.IsNullOrEmpty(text) Then Return
        If Not ColorTag.IsMatch(text) Then
            Using f As New StringFormat, b As New SolidBrush(fore)
                f.Alignment = hAlign
                f.LineAlignment = vAlign
                g.DrawString(text, font, b, rect, f)
            End Using
            Return
        End If
        ' The parts: plain runs in fore, tagged runs in their own colour, laid out on one line.
        Dim parts As New List(Of KeyValuePair(Of String, Color))
        Dim pos As Integer = 0
        For Each m As System.Text.RegularExpressions.Match In ColorTag.Matches(text)
            If m.Index > pos Then parts.Add(New KeyValuePair(Of String, Color)(text.Substring(pos, m.Index - pos), fore))
            Dim c As Color = fore
            If Not oneColor Then c = Color.FromArgb(255, Color.FromArgb(Convert.ToInt32(m.Groups(1).Value, 16)))
            parts.Add(New KeyValuePair(Of String, Color)(m.Groups(2).Value, c))
            pos = m.Index + m.Length
        Next
        If pos < text.Length Then parts.Add(New KeyValuePair(Of String, Color)(text.Substring(pos), fore))
        Using f As StringFormat = CType(StringFormat.GenericTypographic.Clone(), StringFormat)
            f.FormatFlags = f.FormatFlags Or StringFormatFlags.MeasureTrailingSpaces
            Dim total As Single = 0
            For Each p As KeyValuePair(Of String, Color) In parts
                total += g.MeasureString(p.Key, font, PointF.Empty, f).Width
            Next
            Dim x As Single = rect.X
            If hAlign = StringAlignment.Center Then x += (rect.Width - total) / 2
            If hAlign = StringAlignment.Far Then x += rect.Width - total
            Dim y As Single = rect.Y
            If vAlign = StringAlignment.Center Then y += (rect.Height - font.GetHeight(g)) / 2
            If vAlign = StringAlignment.Far Then y += rect.Height - font.GetHeight(g)
            For Each p As KeyValuePair(Of String, Color) In parts
                Using b As New SolidBrush(p.Value)
                    g.DrawString(p.Key, font, b, x, y, f)
                End Using
                x += g.MeasureString(p.Key, font, PointF.Empty, f).Width
            Next
        End Using
    End Sub

    ' Fills a rectangle with fore at alpha percent (0 = clear, 100 = solid).
    Public Sub FillPanel(ByVal g As Graphics, ByVal location As Point, ByVal size As Size, ByVal fore As Color, ByVal alpha As Integer)
        Using b As New SolidBrush(Color.FromArgb(alpha * 255 \ 100, fore))
            g.FillRectangle(b, New Rectangle(location, size))
        End Using
    End Sub

    ' A new transparent 32-bit bitmap.
    Public Function CreateBitmap(ByVal size As Size) As Bitmap
        Return New Bitmap(size.Width, size.Height, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
    End Function
    Public Function CreateBitmap(ByVal width As Integer, ByVal height As Integer) As Bitmap
        Return New Bitmap(width, height, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
    End Function
End Module
