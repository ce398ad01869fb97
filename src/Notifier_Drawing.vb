' The drawing half of Notifier: one line of a message or panel, and the pairs a production
' request carries.
Partial Public Module Notifier
    ' One line of text in rect, aligned across (and centred down); shadow as in Dice.DrawText.
    Public Sub DrawLine(ByVal g As Graphics, ByVal text As String, ByVal font As Font, ByVal rect As RectangleF, ByVal fore As Color, ByVal align As StringAlignment, ByVal shadow As Boolean)
        Dice.DrawText(g, text, font, rect, fore, align, StringAlignment.Center, shadow)
    End Sub

    ' Adds the pair (key, value), e.g. (item id, amount), as a KeyValuePair(Of Integer, Integer).
    Public Sub AddPair(ByVal list As Collection, ByVal key As Integer, ByVal value As Integer)
        list.Add(New KeyValuePair(Of Integer, Integer)(key, value))
    End Sub
End Module
