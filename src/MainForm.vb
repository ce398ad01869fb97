' The program's window: the title, and the town screen that plays the game.
Public Class MainForm
    Inherits Form

    ''' <summary>
    ''' The town screen does the play once the title is hidden: it gets every timer tick, and it
    ''' gets key presses only while the title panel is not visible.
    ''' </summary>
    Private WithEvents screen As CityScreen
    ''' <summary>
    ''' The timer runs from the end of the constructor at 50 ms, and each tick calls screen.Tick
    ''' even while the title is showing.
    ''' </summary>
    Private WithEvents timer As New Timer
    Private ReadOnly title As New Panel

    <STAThread>
    Public Shared Sub Main()
        Application.EnableVisualStyles()
        Application.Run(New MainForm)
    End Sub

    Public Sub New()
        timer.Interval = 50
        title.Dock = DockStyle.Fill
        title.BackColor = Color.Black
        Text = "王国行政官"
        ClientSize = New Size(1280, 720)
        FormBorderStyle = FormBorderStyle.FixedSingle
        MaximizeBox = False
        KeyPreview = True
        Game.MainCanvas = Me
        ' The column layouts are built once here, before the town screen is constructed.
        Call New ColumnLayoutBuilder().BuildAllColumns()
        screen = New CityScreen(Me)

        Dim caption As New Label
        With caption
            .Text = "王国行政官"
            .Font = UiTheme.TitleFont
            .ForeColor = Color.White
            .AutoSize = True
            .Location = New Point(560, 240)
        End With
        Dim newGame As Button = TitleButton("はじめから", 360)
        Dim continueGame As Button = TitleButton("つづきから", 420)
        AddHandler newGame.Click, AddressOf NewGame_Click
        AddHandler continueGame.Click, AddressOf ContinueGame_Click
        title.Controls.AddRange(New Control() {caption, newGame, continueGame})
        ' The title panel is added last and brought to the front, so it covers the town screen
        ' until one of its buttons hides it.
        Controls.Add(title)
        title.BringToFront()
        timer.Start()
    End Sub

    ' A button of the title at height top.
    Private Function TitleButton(ByVal text As String, ByVal top As Integer) As Button
        Dim b As New Button
        With b
            .Text = text
            .Font = UiTheme.LabelFont
            .ForeColor = Color.White
            .Size = New Size(200, 40)
            .Location = New Point(540, top)
        End With
        Return b
    End Function
    Private Sub NewGame_Click(ByVal sender As Object, ByVal e As EventArgs)
        title.Visible = False
        screen.StartGame()
    End Sub
    Private Sub ContinueGame_Click(ByVal sender As Object, ByVal e As EventArgs)
        title.Visible = False
        screen.ShowTitle()
    End Sub

    ''' <summary>
    ''' A cancel from the town screen shows the title again on top, which also stops key forwarding.
    ''' </summary>
    Private Sub Screen_Cancelled() Handles screen.Cancelled
        title.Visible = True
        title.BringToFront()
    End Sub

    ''' <summary>
    ''' KeyPreview is on, so the form sees keys before its child controls.
    ''' </summary>
    Private Sub MainForm_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        If Not title.Visible Then screen.OnKeyDown(e)
    End Sub

    Private Sub Timer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles timer.Tick
        screen.Tick()
    End Sub
End Class
