' The goods picker for one shelf slot of a shop.
Public Class ShopListView
    Inherits ListPanelBase

    Public Event ApplyChange(ByVal itemId As Integer, ByVal value As Integer)

    Public Sub New(ByVal canvas As PictureBox)
        MyBase.New(canvas, "", "")
    End Sub
    Public Sub Start(ByVal mode As GameEnums.ShopMode, ByVal budget As Integer, ByVal current As Collection, ByVal x As Integer, ByVal y As Integer, ByVal slotNo As Integer)
    End Sub
End Class
