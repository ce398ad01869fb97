' A panel over the town (or over another panel): a picture the size of its parent, hidden until it is
' opened. It draws on its own image (GetGraphics: the parent as it was when opened, dimmed, with the
' lines of textList), has an OK button (btOK, raising Commit) and shows modal messages (ShowPopup).
' When it closes it raises Closed (and PanelClosed, the same for the panels that listen under that name);
' after a committed action (Refresh_Menu) it raises Changed too. A right-click closes it.
Public Class ScreenBase
    Inherits PictureBox

    Public Event Commit()
    Public Event OkClicked()
    Public Event Closed()
    Public Event PanelClosed()
    Public Event Changed()
    Public Event DialogOpening()
    Public Event DialogClosing()

    Public WithEvents btOK As ActionButton
    ' The panel's own lines, drawn by GetGraphics; lines tagged "fix" stay when the panel is reset.
    Public textList As New Collection
    ' Scratch lines for ShowPopup.
    Public popupList As New Collection
    ' True: a right-click closes the panel at once and the panel's own mouse handlers never see it.
    ' False: the panel's handlers see right-clicks first, and the panel closes only when they
    ' showed no message and opened no child panel.
    Protected CloseOnRightClick As Boolean = True

    Private ReadOnly host As PictureBox
    Private background As Bitmap
    Private popupCount As Integer
    Private popupOpen As Boolean

    Public Sub New(ByVal parent As PictureBox, ByVal caption As String, ByVal note As String)
        host = parent
        Location = New Point(0, 0)
        Size = parent.ClientSize
        Visible = False
        Image = Dice.CreateBitmap(Size)
        btOK = New ActionButton
        With btOK
            .Text = "OK"
            .Size = New Size(120, 22)
            .Visible = False
        End With
        btOK.Location = New Point(Width - btOK.Width - 20, Height - btOK.Height - 10)
        Controls.Add(btOK)
        If caption <> "" Then Notifier.AddLine(textList, caption, -10000, "", "", 20, 20, 300, 20, StringAlignment.Near, UiTheme.TitleFont, "fix")
        If note <> "" Then Notifier.AddLine(textList, note, -10000, "", "", 20, Height - 40, 600, 20, StringAlignment.Near, UiTheme.ItemFont, "fix")
        parent.Controls.Add(Me)
    End Sub

    ' Shows the panel: drops the lines not tagged "fix", takes the parent's picture as background and
    ' draws the panel afresh.
    Public Sub draw_init()
        For i As Integer = textList.Count To 1 Step -1
            If CType(textList(i), Notifier.Line).Tag <> "fix" Then textList.Remove(i)
        Next
        If background IsNot Nothing Then background.Dispose()
        background = Nothing
        If host.Image IsNot Nothing Then background = New Bitmap(host.Image)
        Using GetGraphics(True, 50)
        End Using
        Visible = True
        BringToFront()
    End Sub

    ' Opens the panel (panels with work to do on opening override or overload this).
    Public Overridable Sub Open()
        draw_init()
        Refresh()
    End Sub

    ' A Graphics on the panel's image (the caller disposes it). clear: the image is first set to the
    ' background darkened by alpha percent, with the lines of textList drawn on it.
    Public Function GetGraphics(ByVal clear As Boolean, ByVal alpha As Integer) As Graphics
        Dim g As Graphics = Graphics.FromImage(Image)
        If clear Then
            g.Clear(Color.Black)
            If background IsNot Nothing Then g.DrawImage(background, 0, 0)
            Dice.FillPanel(g, Point.Empty, Size, Color.Black, alpha)
            For Each l As Notifier.Line In textList
                Notifier.DrawLine(g, l.Text(), l.FontOr(UiTheme.LabelFont), l.Bounds(0, 0, 0, 0), l.TextColor(), l.Alignment, False)
            Next
        End If
        Return g
    End Function

    ' A modal message of the lines in list: OK only, or OK and Cancel when okCancel.
    Public Function ShowPopup(ByVal list As Collection, ByVal okCancel As Boolean, ByVal okText As String) As DialogResult
        popupCount += 1
        RaiseEvent DialogOpening()
        ' The panel stays enabled, so that the mouse does not fall through to the town below it;
        ' its controls are disabled and its own mouse events are dropped while the message is up.
        Dim wasEnabled As New Dictionary(Of Control, Boolean)
        For Each c As Control In Controls
            wasEnabled.Add(c, c.Enabled)
        Next
        For Each c As Control In wasEnabled.Keys
            c.Enabled = False
        Next
        popupOpen = True
        Dim box As New DialogPanel(Game.MainCanvas)
        box.SetBackground(Me)
        box.ButtonMode = okCancel
        box.OkText = okText
        box.MoveCursor = CBool(Game.Settings("movecursol"))
        box.SetItems(list)
        ShowPopup = box.Result
        box.Close()
        popupOpen = False
        For Each p As KeyValuePair(Of Control, Boolean) In wasEnabled
            p.Key.Enabled = p.Value
        Next
        RaiseEvent DialogClosing()
    End Function
    ' The same for a text (lines split at line breaks); append: after the lines already in popupList.
    Public Function ShowPopup(ByVal text As String, ByVal okCancel As Boolean, ByVal okText As String, ByVal append As Boolean) As DialogResult
        Dim list As Collection = popupList
        If Not append Then list = New Collection
        For Each s As String In text.Replace(vbCrLf, vbLf).Split(CChar(vbLf))
            Notifier.AddLine(list, s, -10000, "", "", 0, 0, 300, 20, StringAlignment.Near, Nothing, "")
        Next
        Return ShowPopup(list, okCancel, okText)
    End Function

    ' Hides the panel and tells its owner (Closed, PanelClosed).
    Public Sub ClosePanel()
        Visible = False
        RaiseEvent Closed()
        RaiseEvent PanelClosed()
    End Sub

    ' A committed action is done: the panel closes and its owner redraws (Changed, Closed, PanelClosed).
    Public Sub Refresh_Menu()
        Visible = False
        RaiseEvent Changed()
        RaiseEvent Closed()
        RaiseEvent PanelClosed()
    End Sub

    ' Tells the owner to redraw (Changed) while the panel stays open.
    Public Sub RaiseChanged()
        RaiseEvent Changed()
    End Sub

    Private Sub btOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btOK.Click
        RaiseEvent Commit()
        RaiseEvent OkClicked()
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        If Not popupOpen Then MyBase.OnMouseMove(e)
    End Sub
    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        If Not popupOpen Then MyBase.OnMouseDown(e)
    End Sub
    Protected Overrides Sub OnMouseClick(ByVal e As MouseEventArgs)
        If popupOpen Then
            Exit Sub
        ElseIf e.Button <> MouseButtons.Right Then
            MyBase.OnMouseClick(e)
        ElseIf CloseOnRightClick Then
            ClosePanel()
        Else
            Dim shown As Integer = popupCount
            MyBase.OnMouseClick(e)
            Dim panelShown As Boolean = False
            For Each c As Control In Controls
                If TypeOf c Is ScreenBase AndAlso c.Visible Then panelShown = True
            Next
            If Visible AndAlso popupCount = shown AndAlso Not panelShown Then ClosePanel()
        End If
    End Sub
End Class
