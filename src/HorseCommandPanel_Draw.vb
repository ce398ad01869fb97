' The drawing half of HorseCommandPanel: its six command slots.
Partial Public Class HorseCommandPanel
    Private Sub dep(ByVal arg As Integer)
    End Sub
End Class
