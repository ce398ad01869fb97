Public Class MatingPanel
    Inherits ListPanelBase

    Public Sub New(ByVal canvas As PictureBox)
        MyBase.New(canvas, "", "")
    End Sub
    Public Sub dbb()
    End Sub
End Class
