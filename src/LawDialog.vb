' The list of laws to enact in an empty slot.
Public Class LawDialog
    Inherits ListPanelBase

    Public Event ire(ByVal lawId As Integer)

    Public Sub New(ByVal canvas As PictureBox)
        MyBase.New(canvas, "", "")
    End Sub
    Public Sub heo(ByVal selectedLaws() As Integer)
    End Sub
End Class
