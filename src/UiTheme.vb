' The fonts of the screens.
' The family has Japanese glyphs on Linux (Debian package fonts-droid-fallback); where it is missing,
' the system's default family is used.
Public Module UiTheme
    Private Const Family As String = "Droid Sans Fallback"

    ' Panel titles.
    Public ReadOnly TitleFont As New Font(Family, 20, FontStyle.Bold, GraphicsUnit.Pixel)
    ' Buttons and summary lines.
    Public ReadOnly LabelFont As New Font(Family, 15, FontStyle.Regular, GraphicsUnit.Pixel)
    ' Item names and note lines.
    Public ReadOnly ItemFont As New Font(Family, 14, FontStyle.Regular, GraphicsUnit.Pixel)
    ' Detail lines in slots.
    Public ReadOnly DetailFont As New Font(Family, 13, FontStyle.Regular, GraphicsUnit.Pixel)
    ' Table cells and the town's info box.
    Public ReadOnly SmallFont As New Font(Family, 12, FontStyle.Regular, GraphicsUnit.Pixel)
End Module
