' Stand-in for the game's sound output: there is no audio device here, so Play plays nothing.
Public Class SoundPlayer
    Public Sub Play(ByVal name As String)
    End Sub
End Class
