Public Class SettingPanel
    Inherits ScreenBase

    Public Sub New(ByVal canvas As PictureBox)
        MyBase.New(canvas, "", "")
    End Sub
End Class
