' The list of buildings that can be built on an empty plot.
Public Class ConstructPanel
    Inherits ScreenBase

    Public Sub New(ByVal canvas As PictureBox)
        MyBase.New(canvas, "", "")
    End Sub
    Public Overloads Sub Open(ByVal section As Integer, ByVal block As Integer)
    End Sub
End Class
