' Lines of text for panels and message boxes, popup notices and random changes of a value.
Partial Public Module Notifier
    Public Class Line
        Public Content As String
        Public X, Y, Width, Height As Single
        Public Alignment As StringAlignment
        Public Font As Font
        Public Tag As String
        Public Function Text() As String
            Return Content
        End Function
        Public Function Bounds(ByVal x As Single, ByVal y As Single, ByVal w As Single, ByVal h As Single) As RectangleF
            If w <= 0 Then w = Width
            If h <= 0 Then h = Height
            Return New RectangleF(Me.X + x, Me.Y + y, w, h)
        End Function
        ' The line's font, or fallback where it has none.
        Public Function FontOr(ByVal fallback As Font) As Font
            If Font Is Nothing Then Return fallback
            Return Font
        End Function
        Public Function TextColor() As Color
            Return Color.White
        End Function
    End Class

    ' Adds a line; the word "value" in the text is replaced by value unless value is -10000.
    ' Lines tagged "fix" stay when a panel is reset.
    Public Sub AddLine(ByVal list As Collection, ByVal text As String, ByVal value As Integer, ByVal s1 As String, ByVal s2 As String, ByVal x As Single, ByVal y As Single, ByVal w As Single, ByVal h As Single, ByVal align As StringAlignment, ByVal font As Font, ByVal tag As String)
        If value <> -10000 Then text = text.Replace("value", CStr(value))
        Dim l As New Line
        With l
            .Content = text
            .X = x
            .Y = y
            .Width = w
            .Height = h
            .Alignment = align
            .Font = font
            .Tag = tag
        End With
        list.Add(l)
    End Sub
    ' Queues a popup notice.
    Public Sub Push(ByVal popups As Collection, ByVal text As String, ByVal kind As Integer, ByVal count As Integer)
        For i As Integer = 1 To count
            popups.Add(text)
        Next
    End Sub
    ' value raised by lo% to hi% at random (at least 1 when atLeastOne).
    Public Function RaiseByPercent(ByVal value As Integer, ByVal lo As Integer, ByVal hi As Integer, ByVal atLeastOne As Boolean) As Integer
        Dim d As Integer = CInt(Math.Floor(value * Dice.Roll(lo, hi) / 100.0))
        If atLeastOne AndAlso d < 1 Then d = 1
        Return value + d
    End Function
    ' value lowered by lo% to hi% at random (at least 1 when atLeastOne).
    Public Function LowerByPercent(ByVal value As Integer, ByVal lo As Integer, ByVal hi As Integer, ByVal atLeastOne As Boolean) As Integer
        Dim d As Integer = CInt(Math.Floor(value * Dice.Roll(lo, hi) / 100.0))
        If atLeastOne AndAlso d < 1 Then d = 1
        Return value - d
    End Function
End Module
