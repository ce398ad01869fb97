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

    ' A click on the button with this text among c's controls; of several, the top left one.
    Public Shared Sub ClickButton(ByVal c As Control, ByVal text As String)
        Dim button As Control = Nothing
        For Each b As Control In c.Controls
            If b.Text = text Then
                If button Is Nothing OrElse b.Top < button.Top OrElse b.Top = button.Top AndAlso b.Left < button.Left Then button = b
            End If
        Next
        Click(button)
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

' Counts the times an event is raised: AddHandler panel.Closed, AddressOf closed.Add.
Public Class Tally
    Public Count As Integer

    Public Sub Add()
        Count += 1
    End Sub
End Class

' The game as the tests find it, and the cells and lines they read.
Public Module TestSetup
    ' A new game as CityScreen.StartGame makes it (seed 1): an HQ and a full house of 10 residents,
    ' 5000 money, one order a turn; with the column layouts the lists read. Returns a canvas for the
    ' panels, made Game.MainCanvas, where their message boxes show too.
    Public Function NewGame() As PictureBox
        Game.Units.ImportAllies()
        Game.Ledger.StartGame(1)
        Game.TradeRoutes.Initialize()
        Game.CityMap.StartNewGame()
        Game.Populace.Initialize()
        Game.Stable.Initialize()
        Game.AreaMap.Initialize()
        Game.Land.Initialize()
        Game.Staff.Initialize()
        Call New ColumnLayoutBuilder().BuildAllColumns()
        Dim canvas As New PictureBox
        canvas.Size = New Size(1280, 720)
        Game.MainCanvas = canvas
        Return canvas
    End Function

    ' A finished building on an empty plot, paid for.
    Public Function BuildFinished(ByVal sec As Integer, ByVal plot As Integer, ByVal id As Integer) As Facility
        Game.CityMap.ConstructBuilding(sec, plot, id, True)
        Game.CityMap.GetFacilityAt(sec, plot).BuildTurnsLeft = 0
        Return Game.CityMap.GetFacilityAt(sec, plot)
    End Function

    Public Function Cell(ByVal row As Object, ByVal i As Integer) As String
        Return CType(row, ListItem).Cell(i)
    End Function

    ' Cell i of each row of a list.
    Public Function Column(ByVal rows As IEnumerable, ByVal i As Integer) As List(Of String)
        Dim cells As New List(Of String)
        For Each row As Object In rows
            cells.Add(Cell(row, i))
        Next
        Return cells
    End Function

    ' The texts of a list of lines (Notifier.Line).
    Public Function Texts(ByVal lines As Collection) As String()
        Dim result As New List(Of String)
        For Each l As Notifier.Line In lines
            result.Add(l.Text())
        Next
        Return result.ToArray()
    End Function

    ' The panel shown among parent's controls, or Nothing.
    Public Function Opened(ByVal parent As Control) As ScreenBase
        For Each c As Control In parent.Controls
            If TypeOf c Is ScreenBase AndAlso c.Visible Then Return CType(c, ScreenBase)
        Next
        Return Nothing
    End Function
End Module
