' 工房: the workshop's production queue (Maker 2: the crafts), as the factory's (FactoryOrderPanel).
Public Class WorkshopOrderPanel
    Inherits FactoryOrderPanel

    Public Sub New(ByVal canvas As PictureBox)
        MyBase.New(canvas, "工房", 2)
    End Sub
End Class
