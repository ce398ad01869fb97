' The program's window: the title, and the town screen that plays the game.
Public Class MainForm
    Inherits Form

    Private WithEvents screen As CityScreen
    Private WithEvents timer As New Timer With {.Interval = 50}
    Private ReadOnly title As New Panel With {.Dock = DockStyle.Fill, .BackColor = Color.Black}

    <STAThread>
    Public Shared Sub Main()
        Application.EnableVisualStyles()
        Application.Run(New MainForm)
    End Sub

    Public Sub New()
        Text = "王国行政官"
        ClientSize = New Size(1280, 720)
        FormBorderStyle = FormBorderStyle.FixedSingle
        MaximizeBox = False
        KeyPreview = True
        Game.MainCanvas = Me
        Call New ColumnLayoutBuilder().BuildAllColumns()
        screen = New CityScreen(Me)

        Dim caption As New Label With {.Text = "王国行政官", .Font = UiTheme.TitleFont, .ForeColor = Color.White, .AutoSize = True, .Location = New Point(560, 240)}
        Dim newGame As New Button With {.Text = "はじめから", .Font = UiTheme.LabelFont, .ForeColor = Color.White, .Size = New Size(200, 40), .Location = New Point(540, 360)}
        Dim continueGame As New Button With {.Text = "つづきから", .Font = UiTheme.LabelFont, .ForeColor = Color.White, .Size = New Size(200, 40), .Location = New Point(540, 420)}
        AddHandler newGame.Click, Sub()
                                      title.Visible = False
                                      screen.StartGame()
                                  End Sub
        AddHandler continueGame.Click, Sub()
                                           title.Visible = False
                                           screen.ShowTitle()
                                       End Sub
        title.Controls.AddRange(New Control() {caption, newGame, continueGame})
        Controls.Add(title)
        title.BringToFront()
        timer.Start()
    End Sub

    Private Sub Screen_Cancelled() Handles screen.Cancelled
        title.Visible = True
        title.BringToFront()
    End Sub

    Private Sub MainForm_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        If Not title.Visible Then screen.OnKeyDown(e)
    End Sub

    Private Sub Timer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles timer.Tick
        screen.Tick()
    End Sub
End Class
