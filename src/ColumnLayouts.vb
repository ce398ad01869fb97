' The column layouts of the list tables, declared by ColumnLayoutBuilder.BuildAllColumns at start and
' looked up by name (Game.Columns).
Public Class ColumnLayouts
    ''' <summary>
    ''' A hidden column has only a title and width 0; a check column has the width CheckWidth held
    ''' when it was added.
    ''' </summary>
    Public Class Column
        Public Title As String
        Public Width As Integer
        Public Align As StringAlignment
        Public IsCheck As Boolean
        Public Hidden As Boolean
    End Class
    Public Class Layout
        Public Columns As New List(Of Column)
        ' The index of the column titled name, or -1.
        Public Function IndexOf(ByVal name As String) As Integer
            ' With duplicate titles, the first match wins.
            For i As Integer = 0 To Columns.Count - 1
                If Columns(i).Title = name Then Return i
            Next
            Return -1
        End Function
    End Class

    ''' <summary>
    ''' Layouts by name; BeginLayout with a name already used replaces the old layout.
    ''' </summary>
    Private ReadOnly layouts As New Dictionary(Of String, Layout)
    ''' <summary>
    ''' The layout the Add calls append to, so BeginLayout must come before them.
    ''' </summary>
    Private current As Layout
    Public CheckImage As Bitmap
    Public CheckWidth As Integer

    ''' <summary>
    ''' Call this before AddCheckColumn, which copies CheckWidth at the moment it is called.
    ''' </summary>
    Public Sub SetCheckImage(ByVal image As Bitmap, ByVal width As Integer)
        CheckImage = image
        CheckWidth = width
    End Sub
    Public Sub BeginLayout(ByVal name As String)
        current = New Layout
        layouts(name) = current
    End Sub
    Public Sub AddCheckColumn()
        AddColumn("", CheckWidth, StringAlignment.Center)
        current.Columns(current.Columns.Count - 1).IsCheck = True
    End Sub
    Public Sub AddColumn(ByVal title As String, ByVal width As Integer, ByVal align As StringAlignment)
        Dim c As New Column
        With c
            .Title = title
            .Width = width
            .Align = align
        End With
        current.Columns.Add(c)
    End Sub
    Public Sub AddHiddenColumn(ByVal title As String)
        Dim c As New Column
        c.Title = title
        c.Hidden = True
        current.Columns.Add(c)
    End Sub
    ' The layout declared under name, or Nothing.
    Public Function GetLayout(ByVal name As String) As Layout
        Dim l As Layout = Nothing
        ' For an unknown name, l stays Nothing.
        layouts.TryGetValue(name, l)
        Return l
    End Function
End Class
