' The save slots: save, load, and the list the title's continue opens.
Public Class SaveLoadPanel
    Inherits ScreenBase

    Public Event SlotChanged(ByVal slot As Integer)
    Public Event Loaded()
    Public Event Cancelled()

    Public Sub New(ByVal canvas As PictureBox, ByVal slot As Integer)
        MyBase.New(canvas, "", "")
    End Sub
    Public Overloads Sub Open(ByVal mode As String)
    End Sub
    Public Sub AutoSave(ByVal name As String)
    End Sub
End Class
