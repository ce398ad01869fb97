Public Class SellTradePanel
    Inherits ListPanelBase

    Public Sub New(ByVal canvas As PictureBox)
        MyBase.New(canvas, "", "")
    End Sub
    Public Sub gyx()
    End Sub
End Class
