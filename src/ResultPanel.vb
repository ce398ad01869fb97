' The end of a turn: runs the turn through the model and shows its report.
Public Class ResultPanel
    Inherits ScreenBase

    Public Event Cancelled()
    Public Event AutoSaveRequested()
    Public Event GameOver()

    Public Sub New(ByVal canvas As PictureBox)
        MyBase.New(canvas, "", "")
    End Sub
End Class
