' The parts of the global module that the screens use.
Partial Public Module Game
    Public Columns As New ColumnLayouts
    Public Images As New ImageStore
    Public Settings As New SettingsFile(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "settings.txt"))
    Public Sound As New SoundPlayer
    Public MainCanvas As Control

    ' The town's status line: money, food, materials, orders left and the turn.
    Public Sub DrawOverlay(ByVal g As Graphics)
        Dim text As String = Ledger.FormatTurnLabel(CStr(Ledger.Turn)) & "   金 " & Ledger.Money & "   食料 " & Ledger.Food & "   資源 " & Ledger.Materials & "   命令書 " & (Ledger.Prestige - Ledger.Workers) & "/" & Ledger.Prestige
        Dice.FillPanel(g, New Point(0, 0), New Size(1280, 30), Color.Black, 50)
        Dice.DrawText(g, text, UiTheme.LabelFont, New RectangleF(10, 5, 1260, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
    End Sub
End Module

' The pictures of the game, listed as ImageDescriptor entries in Data/images.txt (Kind, Name, Arguments).
' No art ships: a listed file that is missing gives a flat bitmap of the listed size, lighter for the
' hover variants (names ending in 2). The masksection masks are made from the plot layout of each plan:
' the red channel is the plot number under the pixel, 255 elsewhere.
Public Class ImageStore
    Private ReadOnly cache As New Dictionary(Of String, Bitmap)
    Private descriptors As Dictionary(Of String, ImageDescriptor)

    Public Function GetImage(ByVal name As String) As Bitmap
        Dim bmp As Bitmap = Nothing
        If cache.TryGetValue(name, bmp) Then Return bmp
        If descriptors Is Nothing Then
            descriptors = New Dictionary(Of String, ImageDescriptor)
            For Each d As ImageDescriptor In Catalog.LoadTable(Of ImageDescriptor)("images", "")
                descriptors(d.Name) = d
            Next
        End If
        If name.StartsWith("masksection") Then
            bmp = MakeMask(CInt(name.Substring("masksection".Length)))
        Else
            Dim d As ImageDescriptor = Nothing
            Dim w As Integer = 40, h As Integer = 40
            If descriptors.TryGetValue(name, d) Then
                Dim file As String = IO.Path.Combine(Catalog.DataFolder, "images", d.GetArgument(0))
                If IO.File.Exists(file) Then
                    bmp = New Bitmap(file)
                Else
                    w = d.GetWidth()
                    h = d.GetHeight()
                End If
            End If
            If bmp Is Nothing Then bmp = MakePlaceholder(name, w, h)
        End If
        cache(name) = bmp
        Return bmp
    End Function

    Private Function MakePlaceholder(ByVal name As String, ByVal w As Integer, ByVal h As Integer) As Bitmap
        Dim bmp As Bitmap = Dice.CreateBitmap(Math.Max(w, 1), Math.Max(h, 1))
        Dim hover As Boolean = name.EndsWith("2") AndAlso name.Length > 1 AndAlso Not Char.IsDigit(name(name.Length - 2))
        Dim baseName As String = name
        Dim shade As Integer = 0
        If hover Then
            baseName = name.Substring(0, name.Length - 1)
            shade = 80
        End If
        Dim hash As Integer = 0
        For Each c As Char In baseName
            hash = (hash * 31 + AscW(c)) And &HFFFFFF
        Next
        Dim color As Color = Color.FromArgb(Math.Min(255, 60 + (hash And &H7F) + shade), Math.Min(255, 60 + ((hash >> 8) And &H7F) + shade), Math.Min(255, 60 + ((hash >> 16) And &H7F) + shade))
        Using g As Graphics = Graphics.FromImage(bmp)
            If w = 2 * h - 20 OrElse w = 2 * h Then
                ' a map tile: a diamond
                Using b As New SolidBrush(color)
                    g.FillPolygon(b, New Point() {New Point(w \ 2, 0), New Point(0, h \ 2), New Point(w \ 2, h), New Point(w, h \ 2)})
                End Using
            Else
                g.Clear(color)
            End If
        End Using
        Return bmp
    End Function

    ' The plot diamonds of a plan, as CityScreen draws them inside a 640×320 section.
    Private Function MakeMask(ByVal plan As Integer) As Bitmap
        Dim bmp As Bitmap = Dice.CreateBitmap(640, 320)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.FromArgb(255, 255, 255, 255))
            For Each r As UpgradeRule In Game.Catalog.UpgradeRules
                If r.hyo <> plan Then Continue For
                Dim x As Integer = 240 + 20 * r.Column - 20 * r.Row
                Dim y As Integer = 10 * r.Column + 10 * r.Row
                Using b As New SolidBrush(Color.FromArgb(255, r.hyp, 0, 0))
                    g.FillPolygon(b, New Point() {New Point(x + 80, y), New Point(x, y + 40), New Point(x + 80, y + 80), New Point(x + 160, y + 40)})
                End Using
            Next
        End Using
        Return bmp
    End Function
End Class

' The settings, kept in a plain file beside the program (key=value lines); every key has a default.
Public Class SettingsFile
    Private ReadOnly path As String
    Private ReadOnly values As New Dictionary(Of String, String)

    Public Sub New(ByVal path As String)
        values("savelist") = "1"
        values("alertmoney") = "0"
        values("alertorder") = "0"
        values("alerthorse") = "0"
        values("alertstorage") = "0"
        values("alertunit") = "0"
        values("alertimprovement") = "0"
        values("alertfood") = "0"
        values("movecursol") = "False"
        values("autosaveswitch") = "0"
        Me.path = path
        If IO.File.Exists(path) Then
            For Each line As String In IO.File.ReadAllLines(path, Text.Encoding.UTF8)
                Dim i As Integer = line.IndexOf("="c)
                If i > 0 Then values(line.Substring(0, i)) = line.Substring(i + 1)
            Next
        End If
    End Sub

    Default Public Property Item(ByVal key As String) As String
        Get
            Dim v As String = Nothing
            If values.TryGetValue(key, v) Then Return v
            Return ""
        End Get
        Set(ByVal value As String)
            values(key) = value
            Dim lines As New List(Of String)
            For Each p As KeyValuePair(Of String, String) In values
                lines.Add(p.Key & "=" & p.Value)
            Next
            IO.File.WriteAllLines(path, lines, Text.Encoding.UTF8)
        End Set
    End Property
End Class
