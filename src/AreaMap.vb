' The area map (Game.AreaMap): where each unit stands (section = area, block = place in it) and how far
' each tile of each area is explored, with the running counts of explored tiles and forest tiles.
Public Class AreaMap
    Public Const Areas As Integer = 30
    Public Const Side As Integer = 10
    Public Const Blocks As Integer = Side * Side

    Private ReadOnly positions As New Dictionary(Of Integer, Integer())
    Private cells(Areas, Side - 1, Side - 1) As MapCell
    Public ExploredTiles As Integer
    Public ForestTiles As Integer

    Public Sub New()
        Initialize()
    End Sub

    Public Sub Initialize()
        positions.Clear()
        For a As Integer = 0 To Areas
            For y As Integer = 0 To Side - 1
                For x As Integer = 0 To Side - 1
                    cells(a, y, x) = New MapCell
                Next
            Next
        Next
        ExploredTiles = 0
        ForestTiles = 0
    End Sub

    ' Where the unit stands; 0, 0 when it is not on the map.
    Public Sub GetUnitPosition(ByVal unitId As Integer, ByRef section As Integer, ByRef block As Integer)
        section = 0
        block = 0
        If positions.ContainsKey(unitId) Then
            section = positions(unitId)(0)
            block = positions(unitId)(1)
        End If
    End Sub

    ' Puts the unit at (section, block), taking off whoever stood there; unit 0 only clears it.
    Public Sub PlaceUnit(ByVal section As Integer, ByVal block As Integer, ByVal unitId As Integer)
        For Each id As Integer In New List(Of Integer)(positions.Keys)
            If positions(id)(0) = section AndAlso positions(id)(1) = block Then positions.Remove(id)
        Next
        If unitId > 0 Then positions(unitId) = New Integer() {section, block}
    End Sub

    ' The first free block (1 to Blocks) of a section, or 0 when all are taken.
    Public Function FindFreeBlock(ByVal section As Integer, ByVal flag As Boolean) As Integer
        For block As Integer = 1 To Blocks
            Dim taken As Boolean = False
            For Each p As Integer() In positions.Values
                If p(0) = section AndAlso p(1) = block Then taken = True
            Next
            If Not taken Then Return block
        Next
        Return 0
    End Function

    Public Function GetCell(ByVal region As Integer, ByVal y As Integer, ByVal x As Integer) As MapCell
        Return cells(region, y, x)
    End Function

    ' The name of an area.
    Public Function GetAreaName(ByVal id As Integer) As String
        Return Game.Catalog.GetStage(id).Name
    End Function

    ' Fields joined by "|": unit places (unit,section,block;…), explored tiles (area,y,x,value;…), ExploredTiles, ForestTiles.
    Public Function Serialize() As String
        Dim places As New List(Of String)
        For Each kv As KeyValuePair(Of Integer, Integer()) In positions
            places.Add(kv.Key & "," & kv.Value(0) & "," & kv.Value(1))
        Next
        Dim explored As New List(Of String)
        For a As Integer = 0 To Areas
            For y As Integer = 0 To Side - 1
                For x As Integer = 0 To Side - 1
                    If cells(a, y, x).Exploration <> 0 Then explored.Add(a & "," & y & "," & x & "," & cells(a, y, x).Exploration)
                Next
            Next
        Next
        Return String.Join(";", places) & "|" & String.Join(";", explored) & "|" & ExploredTiles & "|" & ForestTiles
    End Function

    Public Sub Deserialize(ByVal code As String)
        Initialize()
        Dim parts() As String = code.Split("|"c)
        For Each s As String In parts(0).Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim f() As String = s.Split(","c)
            positions(CInt(f(0))) = New Integer() {CInt(f(1)), CInt(f(2))}
        Next
        For Each s As String In parts(1).Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim f() As String = s.Split(","c)
            cells(CInt(f(0)), CInt(f(1)), CInt(f(2))).Exploration = CInt(f(3))
        Next
        ExploredTiles = CInt(parts(2))
        ForestTiles = CInt(parts(3))
    End Sub
End Class
