Public Class ChangeNameDialog
    Inherits ListPanelBase

    Public Sub New(ByVal canvas As PictureBox)
        MyBase.New(canvas, "", "")
    End Sub
    Public Sub gvy()
    End Sub
End Class
