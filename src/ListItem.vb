' One row of a list: its cells in order (the first is the check state where the layout has a check column)
' and a colour for each cell.
Public Class ListItem
    Private ReadOnly cells As New List(Of String)
    Private ReadOnly colors As New List(Of String)
    Private nextColor As String = ""

    Public Sub New(ByVal columns As Integer, ByVal flag As Boolean)
        cells.Capacity = Math.Max(columns, 1)
    End Sub

    ' Cell = x appends the next cell; Cell(i) = x sets cell i.
    Public Property Cell(Optional ByVal index As Integer = -1) As String
        Get
            If index < 0 Then index = cells.Count - 1
            If index >= 0 AndAlso index < cells.Count Then Return cells(index)
            Return ""
        End Get
        Set(ByVal v As String)
            If index < 0 Then index = cells.Count
            While cells.Count <= index
                cells.Add("")
                colors.Add(nextColor)
            End While
            cells(index) = v
            colors(index) = nextColor
            nextColor = ""
        End Set
    End Property
    ' CellColor = c colours the next cell appended; CellColor(i) = c colours cell i.
    Public Property CellColor(Optional ByVal index As Integer = -1) As String
        Get
            If index >= 0 AndAlso index < colors.Count Then Return colors(index)
            Return nextColor
        End Get
        Set(ByVal v As String)
            If index < 0 OrElse index >= colors.Count Then
                nextColor = v
            Else
                colors(index) = v
            End If
        End Set
    End Property
    Public Sub SetValue(ByVal index As Integer, ByVal v As Object)
        Cell(index) = CStr(v)
    End Sub
    Public ReadOnly Property Count As Integer
        Get
            Return cells.Count
        End Get
    End Property
End Class
