Public Class HorseRemovePanel
    Inherits ListPanelBase

    Public Sub New(ByVal canvas As PictureBox)
        MyBase.New(canvas, "", "")
    End Sub
    Public Sub gxm()
    End Sub
End Class
