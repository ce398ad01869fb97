' Small controls and records of the panels: the text button, hit rectangles, the shop's slot grid,
' the production rows, the dialog callback type and the point-in-polygon test.

' A text button: white text in a thin frame that turns aqua under the pointer; greyed when disabled.
Public Class ActionButton
    Inherits Label

    Private hot As Boolean

    Public Sub New()
        AutoSize = False
        TextAlign = ContentAlignment.MiddleCenter
        BackColor = Color.Transparent
        ForeColor = Color.White
        Font = UiTheme.LabelFont
    End Sub

    ' Drops the hover look (after the panel under the button changed).
    Public Sub Reset()
        hot = False
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseEnter(ByVal e As EventArgs)
        MyBase.OnMouseEnter(e)
        hot = True
        Invalidate()
    End Sub
    Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
        MyBase.OnMouseLeave(e)
        Reset()
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim fore As Color = ForeColor
        If Not Enabled Then
            fore = Color.Gray
        ElseIf hot Then
            fore = Color.Aqua
        End If
        Dim h As StringAlignment = StringAlignment.Center
        If TextAlign = ContentAlignment.TopLeft OrElse TextAlign = ContentAlignment.MiddleLeft OrElse TextAlign = ContentAlignment.BottomLeft Then h = StringAlignment.Near
        Using p As New Pen(fore)
            e.Graphics.DrawRectangle(p, 0, 0, Width - 1, Height - 1)
        End Using
        Dice.DrawText(e.Graphics, Text, Font, New RectangleF(2, 0, Width - 4, Height), fore, h, StringAlignment.Center, False)
    End Sub
End Class

' A rectangle on a panel that the pointer can be over (X, Y, Width, Height), with its Number.
Public Class Slot
    Public X, Y, Width, Height, Number As Integer

    Public ReadOnly Property Bounds As Rectangle
        Get
            Return New Rectangle(X, Y, Width, Height)
        End Get
    End Property
    Public Function Contains(ByVal e As MouseEventArgs) As Boolean
        Return Bounds.Contains(e.Location)
    End Function
End Class

' A grid of cols x rows slots of w x h, filled column by column; the owner draws each slot's content
' (DrawSlot). Left click selects a slot (SelectSlot), right click on a slot asks to empty it
' (RemoveSlot), right click elsewhere asks to leave (RefreshRequested).
Public Class SlotGrid
    Inherits PictureBox

    Public Event DrawSlot(ByRef g As Graphics, ByVal n As Integer, ByVal pic As Integer, ByVal selected As Boolean, ByVal left As Integer, ByVal top As Integer, ByVal width As Integer, ByVal height As Integer)
    Public Event SelectSlot(ByVal n As Integer, ByVal checked As Boolean)
    Public Event RemoveSlot(ByVal n As Integer, ByVal checked As Boolean)
    Public Event RefreshRequested()

    Public SlotSpacing As Integer
    Public AllowRemove As Boolean
    Public AllowSelect As Boolean

    Private ReadOnly cols, rows, slotWidth, slotHeight As Integer
    Private items() As Integer = {}
    Private selected() As Boolean = {}
    Private hover As Integer = -1

    Public Sub New(ByVal cols As Integer, ByVal rows As Integer, ByVal w As Integer, ByVal h As Integer)
        Me.cols = cols
        Me.rows = rows
        slotWidth = w
        slotHeight = h
        Size = New Size(cols * w, rows * h)
        BackColor = Color.Transparent
    End Sub

    ' Shows one slot for each number in list (slot numbers, drawn in this order), none selected.
    Public Sub SetItem(ByVal list As Integer())
        items = list
        ReDim selected(list.Length - 1)
        Size = New Size(cols * (slotWidth + SlotSpacing), rows * (slotHeight + SlotSpacing))
        Redraw()
    End Sub

    ' Unselects slot n and redraws.
    Public Sub UnCheck(ByVal n As Integer, ByVal mode As Integer)
        Dim k As Integer = Array.IndexOf(items, n)
        If k >= 0 Then selected(k) = False
        Redraw()
    End Sub

    Private Function SlotRect(ByVal k As Integer) As Rectangle
        Return New Rectangle((k \ rows) * (slotWidth + SlotSpacing), (k Mod rows) * (slotHeight + SlotSpacing), slotWidth, slotHeight)
    End Function
    Private Function HitSlot(ByVal p As Point) As Integer
        For k As Integer = 0 To items.Length - 1
            If SlotRect(k).Contains(p) Then Return k
        Next
        Return -1
    End Function

    Private Sub Redraw()
        If Image IsNot Nothing Then Image.Dispose()
        Dim bmp As Bitmap = Dice.CreateBitmap(Math.Max(Width, 1), Math.Max(Height, 1))
        Dim g As Graphics = Graphics.FromImage(bmp)
        For k As Integer = 0 To items.Length - 1
            Dim r As Rectangle = SlotRect(k)
            RaiseEvent DrawSlot(g, items(k), k, selected(k), r.Left, r.Top, r.Width, r.Height)
            If selected(k) OrElse k = hover Then g.DrawRectangle(Pens.Aqua, r.Left, r.Top, r.Width - 1, r.Height - 1)
        Next
        g.Dispose()
        Image = bmp
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        Dim k As Integer = HitSlot(e.Location)
        If k <> hover Then
            hover = k
            Redraw()
        End If
    End Sub
    Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
        MyBase.OnMouseLeave(e)
        If hover >= 0 Then
            hover = -1
            Redraw()
        End If
    End Sub

    Protected Overrides Sub OnMouseClick(ByVal e As MouseEventArgs)
        MyBase.OnMouseClick(e)
        Dim k As Integer = HitSlot(e.Location)
        If e.Button = MouseButtons.Left AndAlso k >= 0 AndAlso AllowSelect Then
            selected(k) = True
            Redraw()
            RaiseEvent SelectSlot(items(k), True)
        ElseIf e.Button = MouseButtons.Right AndAlso k >= 0 AndAlso AllowRemove Then
            RaiseEvent RemoveSlot(items(k), selected(k))
        ElseIf e.Button = MouseButtons.Right AndAlso k < 0 Then
            RaiseEvent RefreshRequested()
        End If
    End Sub
End Class

' One row of the production queue on its owner panel: a frame (aqua under the pointer) and the small
' buttons 上にあげる (MoveForwardClicked), 下げる (MoveBackwardClicked), 消す (RemoveClicked) and 破棄 (ClearClicked) at its right. A left click on the row
' raises Selected; the pointer coming onto the row raises Hovered. Every event passes the row number Number.
' The owner draws the row's content on its own image.
Public Class ReservationSlot
    Public Event Selected(ByVal e As Object)
    Public Event ClearClicked(ByVal e As Object)
    Public Event MoveForwardClicked(ByVal e As Object)
    Public Event MoveBackwardClicked(ByVal e As Object)
    Public Event RemoveClicked(ByVal e As Object)
    Public Event Hovered(ByVal e As Object)

    Public Number As Integer
    Private ReadOnly owner As ScreenBase
    Private ReadOnly buttons(3) As ActionButton
    Private x, y, w, h As Integer
    Private hot As Boolean

    Public Sub New(ByVal owner As ScreenBase)
        Me.owner = owner
        Dim names() As String = {"上にあげる", "下げる", "消す", "破棄"}
        For i As Integer = 0 To 3
            buttons(i) = New ActionButton
            With buttons(i)
                .Text = names(i)
                .Font = UiTheme.SmallFont
                .Size = New Size(80, 18)
                .Tag = i
            End With
            AddHandler buttons(i).Click, AddressOf OnButton
            owner.Controls.Add(buttons(i))
        Next
        AddHandler owner.MouseClick, AddressOf OnOwnerClick
        AddHandler owner.MouseMove, AddressOf OnOwnerMove
        AddHandler owner.Paint, AddressOf OnOwnerPaint
    End Sub

    Public Property Left As Integer
        Get
            Return x
        End Get
        Set(ByVal v As Integer)
            x = v
            Place()
        End Set
    End Property
    Public Property Top As Integer
        Get
            Return y
        End Get
        Set(ByVal v As Integer)
            y = v
            Place()
        End Set
    End Property
    Public Property Width As Integer
        Get
            Return w
        End Get
        Set(ByVal v As Integer)
            w = v
            Place()
        End Set
    End Property
    Public Property Height As Integer
        Get
            Return h
        End Get
        Set(ByVal v As Integer)
            h = v
            Place()
        End Set
    End Property

    Private ReadOnly Property Bounds As Rectangle
        Get
            Return New Rectangle(x, y, w, h)
        End Get
    End Property

    Private Sub Place()
        For i As Integer = 0 To 3
            buttons(i).Location = New Point(x + w - buttons(i).Width - 4, y + 2 + i * (buttons(i).Height + 2))
        Next
    End Sub

    Private Sub OnButton(ByVal sender As Object, ByVal e As EventArgs)
        Select Case CInt(CType(sender, ActionButton).Tag)
            Case 0
                RaiseEvent MoveForwardClicked(Number)
            Case 1
                RaiseEvent MoveBackwardClicked(Number)
            Case 2
                RaiseEvent RemoveClicked(Number)
            Case 3
                RaiseEvent ClearClicked(Number)
        End Select
    End Sub
    Private Sub OnOwnerClick(ByVal sender As Object, ByVal e As MouseEventArgs)
        If e.Button = MouseButtons.Left AndAlso Bounds.Contains(e.Location) Then RaiseEvent Selected(Number)
    End Sub
    Private Sub OnOwnerMove(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim inside As Boolean = Bounds.Contains(e.Location)
        If inside = hot Then Return
        hot = inside
        owner.Invalidate(New Rectangle(x, y, w + 1, h + 1))
        If hot Then RaiseEvent Hovered(Number)
    End Sub
    Private Sub OnOwnerPaint(ByVal sender As Object, ByVal e As PaintEventArgs)
        If Not owner.Visible Then Return
        If hot Then
            e.Graphics.DrawRectangle(Pens.Aqua, Bounds)
        Else
            e.Graphics.DrawRectangle(Pens.White, Bounds)
        End If
    End Sub
End Class

' A queued production order: ItemId item id (0 = empty), OrderCount quantity, iiv, iiw and iit the rest of its
' state (kept and swapped with it by ProductionPanel).
Public Class ReservationEntry
    Private ReadOnly key As String
    Public ItemId As Integer
    Public OrderCount As Integer
    Public iiv As Integer
    Public iiw As Integer
    Public iit As Integer

    Public Sub New(ByVal key As String)
        Me.key = key
    End Sub
End Class

' The callback type of a dialog answered later: the answer and a tag.
Public Class DialogRequest
    Public Delegate Sub ResultHandler(ByVal result As DialogResult, ByVal tag As String)
End Class

Public NotInheritable Class Geometry
    ' True when pt lies inside the polygon of the first n points of poly (even-odd rule).
    Public Shared Function Contains(ByVal poly As Point(), ByVal n As Long, ByVal pt As Point) As Boolean
        Dim inside As Boolean = False
        Dim j As Long = n - 1
        For i As Long = 0 To n - 1
            If (poly(i).Y > pt.Y) <> (poly(j).Y > pt.Y) AndAlso
               pt.X < (poly(j).X - poly(i).X) * (pt.Y - poly(i).Y) / (poly(j).Y - poly(i).Y) + poly(i).X Then
                inside = Not inside
            End If
            j = i
        Next
        Return inside
    End Function
End Class
