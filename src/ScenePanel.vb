' The story scenes: 1 opens a new game, 2 follows game over.
Public Class ScenePanel
    Inherits ScreenBase

    Public Event Finished(ByVal scene As Integer)

    Public Sub New(ByVal canvas As PictureBox)
        MyBase.New(canvas, "", "")
    End Sub
    Public Overloads Sub Open(ByVal scene As Integer)
    End Sub
    Public Sub Tick()
    End Sub
    Public Sub OnKeyDown(ByVal e As KeyEventArgs)
    End Sub
End Class
