' A panel with a table (Table) of ListItem rows under a column layout (ColumnLayouts.Layout).
' LayoutName names the layout; ShowEmpty resets the panel, ShowRows fills the table, ResetScreen empties it.
' Events: CellClicked(row, column) for a click on a cell button and for a click on a row, RowClicked(row, column)
' for a click on a row, ChecksChanged when the checked row changed. column counts the layout's columns
' without the check column; a click on the check column itself gives -1.
Public Class ListPanelBase
    Inherits ScreenBase

    Public Event CellClicked(ByVal row As Integer, ByVal column As Integer)
    Public Event RowClicked(ByVal row As Integer, ByVal column As Integer)
    Public Event ChecksChanged()

    Public LayoutName As String = ""
    ' Where the table sits on the panel.
    Public TableLeft As Integer = 20
    Public TableTop As Integer = 60
    Public WithEvents Table As ListTable

    Public Sub New(ByVal parent As PictureBox, ByVal caption As String, ByVal note As String)
        MyBase.New(parent, caption, note)
        Table = New ListTable
        With Table
            .Location = New Point(TableLeft, TableTop)
            .Size = New Size(Width - TableLeft * 2, 420)
            .Visible = False
        End With
        Controls.Add(Table)
    End Sub

    ' Shows the panel afresh with an empty table.
    Public Sub ShowEmpty()
        Table.Clear()
        Table.Visible = False
        draw_init()
    End Sub

    ' Fills the table with rows (ListItem) under layout.
    Public Sub ShowRows(ByVal rows As ArrayList, ByVal layout As ColumnLayouts.Layout)
        Table.SetRows(rows, layout)
        Table.Visible = True
    End Sub

    ' Shows rows under a layout with a prompt, or the line none when there is nothing to choose;
    ' the OK button waits for a choice.
    Protected Overloads Sub ShowStep(ByVal layout As String, ByVal rows As ArrayList, ByVal prompt As String, ByVal none As String)
        LayoutName = layout
        ShowEmpty()
        If rows.Count = 0 Then prompt = none
        Notifier.AddLine(textList, prompt, -10000, "", "", 20, 500, 600, 20, StringAlignment.Near, UiTheme.LabelFont, "")
        Using GetGraphics(True, 50)
        End Using
        If rows.Count > 0 Then ShowRows(rows, Game.Columns.GetLayout(LayoutName))
        btOK.Visible = True
        btOK.Enabled = False
        Refresh()
    End Sub

    ' Empties the table (after a committed action).
    Public Sub ResetScreen()
        Table.Clear()
    End Sub

    Private Sub OnRowClicked(ByVal row As Integer, ByVal column As Integer) Handles Table.RowClicked
        RaiseEvent RowClicked(row, column)
        RaiseEvent CellClicked(row, column)
    End Sub
    Private Sub OnButtonClicked(ByVal row As Integer, ByVal column As Integer) Handles Table.ButtonClicked
        RaiseEvent CellClicked(row, column)
    End Sub
    Private Sub OnChecksChanged() Handles Table.ChecksChanged
        RaiseEvent ChecksChanged()
    End Sub
    Private Sub OnTableRightClick() Handles Table.RightClicked
        ClosePanel()
    End Sub
End Class

' The table of a list panel: a header of the layout's titles, then one row per ListItem (cell i under
' column i; hidden columns are not drawn). A check column shows Game.Columns.CheckImage where the cell
' is "1"; a click on a row checks it and unchecks the others (a second click unchecks it). Columns
' titled "<<…" or ">>…" are buttons. Cell colours come from ListItem.CellColor ("rrggbb").
' Rows past the bottom scroll with the mouse wheel or the ▲/▼ strip at the right.
Public Class ListTable
    Inherits PictureBox

    Public Event RowClicked(ByVal row As Integer, ByVal column As Integer)
    Public Event ButtonClicked(ByVal row As Integer, ByVal column As Integer)
    Public Event ChecksChanged()
    Public Event RightClicked()

    Private Const RowHeight As Integer = 20
    Private Const StripWidth As Integer = 20
    Private ReadOnly rows As New List(Of ListItem)
    Private Shadows layout As ColumnLayouts.Layout
    Private firstRow As Integer
    Private updating As Boolean

    Public Sub New()
        BackColor = Color.Transparent
        SetStyle(ControlStyles.Selectable, True)
    End Sub

    ' True when row is checked.
    Default Public ReadOnly Property RowChecked(ByVal row As Integer) As Boolean
        Get
            Return HasCheck() AndAlso rows(row).Cell(0) = "1"
        End Get
    End Property

    ' The text of row's cell under the column titled name.
    Public Function CellText(ByVal row As Integer, ByVal name As String) As String
        Return rows(row).Cell(layout.IndexOf(name))
    End Function

    ' The index of the last row (-1 when empty).
    Public ReadOnly Property LastRow As Integer
        Get
            Return rows.Count - 1
        End Get
    End Property

    ' Begin / end a batch of changes: the table redraws once at the end.
    Public Sub BeginUpdate()
        updating = True
    End Sub
    Public Sub EndUpdate()
        updating = False
        Redraw()
    End Sub

    ' Moves n (at most what fromCol holds) from the number in fromCol to the number in toCol.
    Public Sub MoveAmount(ByVal row As Integer, ByVal fromCol As String, ByVal toCol As String, ByVal n As Integer)
        Dim item As ListItem = rows(row)
        Dim a As Integer = layout.IndexOf(fromCol)
        Dim b As Integer = layout.IndexOf(toCol)
        Dim have As Integer = CInt(Val(item.Cell(a)))
        If n > have Then n = have
        SetCell(item, a, CStr(have - n))
        SetCell(item, b, CStr(CInt(Val(item.Cell(b))) + n))
        If Not updating Then Redraw()
    End Sub

    Public Sub SetRows(ByVal list As ArrayList, ByVal layout As ColumnLayouts.Layout)
        rows.Clear()
        For Each item As ListItem In list
            rows.Add(item)
        Next
        Me.layout = layout
        firstRow = 0
        Dim w As Integer = StripWidth
        For Each c As ColumnLayouts.Column In layout.Columns
            If Not c.Hidden Then w += c.Width
        Next
        Width = Math.Min(w, Parent.ClientSize.Width - Left)
        Redraw()
    End Sub

    Public Sub Clear()
        rows.Clear()
        layout = Nothing
        firstRow = 0
        Redraw()
    End Sub

    Private Function HasCheck() As Boolean
        Return layout IsNot Nothing AndAlso layout.Columns.Count > 0 AndAlso layout.Columns(0).IsCheck
    End Function
    Private Shared Function IsButton(ByVal c As ColumnLayouts.Column) As Boolean
        Return c.Title.StartsWith("<<") OrElse c.Title.StartsWith(">>")
    End Function
    Private ReadOnly Property VisibleRows As Integer
        Get
            Return Height \ RowHeight - 1
        End Get
    End Property
    ' Sets a cell and keeps its colour.
    Private Shared Sub SetCell(ByVal item As ListItem, ByVal i As Integer, ByVal v As String)
        Dim c As String = item.CellColor(i)
        item.Cell(i) = v
        item.CellColor(i) = c
    End Sub
    Private Shared Function CellColor(ByVal rgb As String) As Color
        If String.IsNullOrEmpty(rgb) Then Return Color.White
        Return Color.FromArgb(255, Color.FromArgb(Convert.ToInt32(rgb, 16)))
    End Function

    Private Sub Redraw()
        If Image IsNot Nothing Then Image.Dispose()
        Dim bmp As Bitmap = Dice.CreateBitmap(Math.Max(Width, 1), Math.Max(Height, 1))
        Using g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.FromArgb(150, 0, 0, 0))
            If layout IsNot Nothing Then DrawTable(g)
        End Using
        Image = bmp
    End Sub

    Private Sub DrawTable(ByVal g As Graphics)
        Dim x As Integer = 0
        For Each c As ColumnLayouts.Column In layout.Columns
            If c.Hidden Then Continue For
            Dice.DrawText(g, c.Title, UiTheme.SmallFont, New RectangleF(x, 0, c.Width, RowHeight), Color.Aqua, c.Align, StringAlignment.Center, False)
            x += c.Width
        Next
        g.DrawLine(Pens.Gray, 0, RowHeight - 1, x, RowHeight - 1)
        For r As Integer = firstRow To Math.Min(rows.Count, firstRow + VisibleRows) - 1
            Dim y As Integer = (r - firstRow + 1) * RowHeight
            If RowChecked(r) Then Dice.FillPanel(g, New Point(0, y), New Size(x, RowHeight), Color.Aqua, 25)
            Dim cx As Integer = 0
            For i As Integer = 0 To layout.Columns.Count - 1
                Dim c As ColumnLayouts.Column = layout.Columns(i)
                If c.Hidden Then Continue For
                If c.IsCheck Then
                    g.DrawRectangle(Pens.White, cx + (c.Width - 16) \ 2, y + 2, 15, 15)
                    If rows(r).Cell(i) = "1" Then g.DrawImage(Game.Columns.CheckImage, New Rectangle(cx + (c.Width - 16) \ 2, y + 2, 16, 16))
                ElseIf IsButton(c) Then
                    g.DrawRectangle(Pens.White, cx + 2, y + 2, c.Width - 5, RowHeight - 5)
                    Dice.DrawText(g, c.Title, UiTheme.SmallFont, New RectangleF(cx, y, c.Width, RowHeight), Color.White, StringAlignment.Center, StringAlignment.Center, False)
                Else
                    Dice.DrawText(g, rows(r).Cell(i), UiTheme.SmallFont, New RectangleF(cx, y, c.Width, RowHeight), CellColor(rows(r).CellColor(i)), c.Align, StringAlignment.Center, False)
                End If
                cx += c.Width
            Next
        Next
        If rows.Count > VisibleRows Then
            Dice.DrawText(g, "▲", UiTheme.SmallFont, New RectangleF(Width - StripWidth, RowHeight, StripWidth, RowHeight), Color.White, StringAlignment.Center, StringAlignment.Center, False)
            Dice.DrawText(g, "▼", UiTheme.SmallFont, New RectangleF(Width - StripWidth, Height - RowHeight, StripWidth, RowHeight), Color.White, StringAlignment.Center, StringAlignment.Center, False)
        End If
    End Sub

    Private Sub ScrollBy(ByVal n As Integer)
        Dim top As Integer = Math.Max(0, Math.Min(firstRow + n, rows.Count - VisibleRows))
        If top = firstRow Then Return
        firstRow = top
        Redraw()
    End Sub

    ' The wheel reaches the focused control: the table takes the focus when the pointer comes on it.
    Protected Overrides Sub OnMouseEnter(ByVal e As EventArgs)
        MyBase.OnMouseEnter(e)
        Focus()
    End Sub
    Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        ScrollBy(-Math.Sign(e.Delta) * 3)
    End Sub

    Protected Overrides Sub OnMouseClick(ByVal e As MouseEventArgs)
        MyBase.OnMouseClick(e)
        If e.Button = MouseButtons.Right Then
            RaiseEvent RightClicked()
            Return
        End If
        If layout Is Nothing OrElse e.Button <> MouseButtons.Left Then Return
        If rows.Count > VisibleRows AndAlso e.X >= Width - StripWidth Then
            If e.Y < Height \ 2 Then
                ScrollBy(-(VisibleRows - 1))
            Else
                ScrollBy(VisibleRows - 1)
            End If
            Return
        End If
        Dim r As Integer = e.Y \ RowHeight - 1 + firstRow
        If e.Y < RowHeight OrElse r >= rows.Count Then Return
        Dim x As Integer = 0
        For i As Integer = 0 To layout.Columns.Count - 1
            Dim c As ColumnLayouts.Column = layout.Columns(i)
            If c.Hidden Then Continue For
            If e.X < x + c.Width Then
                Dim column As Integer = i
                If HasCheck() Then column = i - 1
                If IsButton(c) Then
                    RaiseEvent ButtonClicked(r, column)
                Else
                    If HasCheck() Then
                        Dim check As Boolean = Not RowChecked(r)
                        For k As Integer = 0 To rows.Count - 1
                            SetCell(rows(k), 0, "0")
                        Next
                        If check Then SetCell(rows(r), 0, "1")
                        Redraw()
                        RaiseEvent ChecksChanged()
                    End If
                    RaiseEvent RowClicked(r, column)
                End If
                Return
            End If
            x += c.Width
        Next
    End Sub
End Class
