' The close-up of one district: its plots and their buildings.
Public Class AreaPanel
    Inherits ScreenBase

    Public Sub New(ByVal canvas As PictureBox)
        MyBase.New(canvas, "", "")
    End Sub
    Public Overloads Sub Open(ByVal section As Integer, ByVal block As Integer)
    End Sub
    Public Sub OnKeyDown(ByVal e As KeyEventArgs)
    End Sub
End Class
