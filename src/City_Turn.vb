' City's part of the end of a turn (ResultPanel): every build or renovation (hrq) and every plot
' development (hrr) under way comes one turn nearer to done.
Partial Public Class City
    Public Sub AdvanceConstruction()
        For Each f As Facility In facilityList
            If f.hrq > 0 Then f.hrq -= 1
            If f.hrr > 0 Then f.hrr -= 1
        Next
    End Sub
End Class
