' The drawing half of ProductionPanel: its reservation rows.
Partial Public Class ProductionPanel
    Private Sub hdh(ByVal e As Object)
    End Sub
End Class
