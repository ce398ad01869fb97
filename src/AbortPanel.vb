Public Class AbortPanel
    Inherits ListPanelBase

    Public Sub New(ByVal canvas As PictureBox)
        MyBase.New(canvas, "", "")
    End Sub
    Public Sub gqk()
    End Sub
End Class
