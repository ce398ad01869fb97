' The game's parts live in one global module, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The user's hand on the controls the program creates: the pointer moved onto a point and a click
' there, a click on a button, a key pressed on the window.
Public Class User
    Private Shared ReadOnly flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

    Public Shared Sub ClickAt(ByVal c As Control, ByVal x As Integer, ByVal y As Integer)
        Dim e As New MouseEventArgs(MouseButtons.Left, 1, x, y, 0)
        GetType(Control).GetMethod("OnMouseMove", flags).Invoke(c, New Object() {e})
        GetType(Control).GetMethod("OnMouseClick", flags).Invoke(c, New Object() {e})
    End Sub

    ' A drag with the left button from one point to another.
    Public Shared Sub Drag(ByVal c As Control, ByVal x As Integer, ByVal y As Integer, ByVal toX As Integer, ByVal toY As Integer)
        GetType(Control).GetMethod("OnMouseDown", flags).Invoke(c, New Object() {New MouseEventArgs(MouseButtons.Left, 1, x, y, 0)})
        GetType(Control).GetMethod("OnMouseMove", flags).Invoke(c, New Object() {New MouseEventArgs(MouseButtons.Left, 0, toX, toY, 0)})
        GetType(Control).GetMethod("OnMouseUp", flags).Invoke(c, New Object() {New MouseEventArgs(MouseButtons.Left, 1, toX, toY, 0)})
    End Sub

    Public Shared Sub Click(ByVal c As Control)
        GetType(Control).GetMethod("OnClick", flags).Invoke(c, New Object() {EventArgs.Empty})
    End Sub

    Public Shared Sub Press(ByVal c As Control, ByVal key As Keys)
        GetType(Control).GetMethod("OnKeyDown", flags).Invoke(c, New Object() {New KeyEventArgs(key)})
    End Sub
End Class

' Answers OK to each message box (DialogPanel) that shows on Game.MainCanvas, keeping the number of
' lines each one had.
Public Class Messages
    Public ReadOnly Lines As New List(Of Integer)
    Private WithEvents timer As New Timer

    Public Sub New()
        timer.Interval = 20
        timer.Start()
    End Sub

    Public Sub [Stop]()
        timer.Stop()
        timer.Dispose()
    End Sub

    Private Sub OnTick(ByVal sender As Object, ByVal e As EventArgs) Handles timer.Tick
        For Each c As Control In Game.MainCanvas.Controls
            If TypeOf c Is DialogPanel AndAlso CType(c, DialogPanel).Result = DialogResult.None Then
                Lines.Add((c.Height - 70) \ 20)
                CType(c, DialogPanel).Result = DialogResult.OK
            End If
        Next
    End Sub
End Class
