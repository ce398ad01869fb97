Public Class FactoryOrderPanel
    Inherits ProductionPanel

    Public Sub New(ByVal canvas As PictureBox)
        MyBase.New(canvas)
    End Sub
End Class
