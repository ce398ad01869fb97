' The modal message box: a dark box in the middle of its host with the lines of a message and an OK
' button (ButtonMode True: OK and Cancel). SetItems shows it and returns when it is answered
' (click, Enter = OK, Escape = Cancel); Result holds the answer.
Public Class DialogPanel
    Inherits PictureBox

    Public Event Closed()

    Public ButtonMode As Boolean
    Public MoveCursor As Boolean
    Public OkText As String = "OK"
    Public Result As DialogResult = DialogResult.None

    Private ReadOnly host As Control
    Private background As PictureBox
    Private WithEvents okButton As New ActionButton
    Private WithEvents cancelButton As New ActionButton
    Private keySource As Form

    Public Sub New(ByVal host As Control)
        cancelButton.Text = "キャンセル"
        Me.host = host
        Visible = False
        Controls.Add(okButton)
        Controls.Add(cancelButton)
        host.Controls.Add(Me)
    End Sub

    ' The picture the box is laid over: the box shows it darkened through.
    Public Sub SetBackground(ByVal pic As PictureBox)
        background = pic
    End Sub

    ' Shows the lines (Notifier.Line) and waits for the answer.
    Public Sub SetItems(ByVal lines As Collection)
        Dim font As Font = UiTheme.LabelFont
        Dim width As Integer = 300
        Using m As Graphics = CreateGraphics()
            For Each l As Notifier.Line In lines
                width = Math.Max(width, CInt(m.MeasureString(l.Text(), l.FontOr(font)).Width) + 40)
            Next
        End Using
        Size = New Size(width, lines.Count * 20 + 70)
        Location = New Point((host.ClientSize.Width - Width) \ 2, (host.ClientSize.Height - Height) \ 2)

        Dim bmp As Bitmap = Dice.CreateBitmap(Size)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.Black)
            If background IsNot Nothing AndAlso background.Image IsNot Nothing Then
                Dim p As Point = background.PointToClient(host.PointToScreen(Location))
                g.DrawImage(background.Image, New Rectangle(Point.Empty, Size), New Rectangle(p, Size), GraphicsUnit.Pixel)
            End If
            Dice.FillPanel(g, Point.Empty, Size, Color.Black, 70)
            g.DrawRectangle(Pens.White, 0, 0, Width - 1, Height - 1)
            Dim i As Integer = 0
            For Each l As Notifier.Line In lines
                Notifier.DrawLine(g, l.Text(), l.FontOr(font), New RectangleF(20, 15 + i * 20, Width - 40, 20), l.TextColor(), l.Alignment, False)
                i += 1
            Next
        End Using
        Image = bmp

        okButton.Text = OkText
        okButton.Size = New Size(100, 22)
        cancelButton.Size = okButton.Size
        cancelButton.Visible = ButtonMode
        Dim y As Integer = Height - 35
        If ButtonMode Then
            okButton.Location = New Point(Width \ 2 - 110, y)
            cancelButton.Location = New Point(Width \ 2 + 10, y)
        Else
            okButton.Location = New Point((Width - okButton.Width) \ 2, y)
        End If

        Result = DialogResult.None
        Visible = True
        BringToFront()
        ' Under Mono the control clicked to open the message keeps the mouse: taking it and letting go frees it.
        Capture = True
        Capture = False
        If MoveCursor Then Cursor.Position = okButton.PointToScreen(New Point(okButton.Width \ 2, okButton.Height \ 2))
        keySource = host.FindForm()
        If keySource IsNot Nothing Then AddHandler keySource.KeyDown, AddressOf OnKey
        Do While Result = DialogResult.None AndAlso Not host.IsDisposed
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
        If keySource IsNot Nothing Then RemoveHandler keySource.KeyDown, AddressOf OnKey
    End Sub

    ' Takes the box away.
    Public Sub Close()
        Visible = False
        host.Controls.Remove(Me)
        Dispose()
        RaiseEvent Closed()
    End Sub

    Private Sub OnKey(ByVal sender As Object, ByVal e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then Result = DialogResult.OK
        If e.KeyCode = Keys.Escape Then Result = DialogResult.Cancel
    End Sub
    Private Sub OkButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles okButton.Click
        Result = DialogResult.OK
    End Sub
    Private Sub CancelButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cancelButton.Click
        Result = DialogResult.Cancel
    End Sub
End Class
