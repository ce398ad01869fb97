' Random numbers and small string helpers; the drawing helpers sit in Dice_Drawing.vb.
Partial Public Module Dice
    Private rng As New Random()

    ' A whole number from lo to hi, both included.
    Public Function Roll(ByVal lo As Integer, ByVal hi As Integer) As Integer
        If hi < lo Then Return lo
        Return rng.Next(lo, hi + 1)
    End Function
    ' Seeds the generator, so that what follows is the same for the same seed.
    Public Sub Reseed(ByVal mode As Integer, ByVal lo As Integer, ByVal hi As Integer, ByVal seed As Integer)
        rng = New Random(seed)
    End Sub
    ' Drops the last character (the separator after the last entry).
    Public Function CutLast(ByVal s As String) As String
        If String.IsNullOrEmpty(s) Then Return ""
        Return s.Substring(0, s.Length - 1)
    End Function
    ' Adds a line to a text, with a line break where the text is not empty.
    Public Function AppendLine(ByVal text As String, ByVal line As String) As String
        If String.IsNullOrEmpty(text) Then Return line
        Return text & vbCrLf & line
    End Function
    ' Reports a value the code did not expect.
    Public Sub ShowError(ByVal s1 As String, ByVal s2 As String, ByVal s3 As String, ByVal s4 As String, ByVal b1 As Boolean, ByVal b2 As Boolean)
        Console.Error.WriteLine("error: " & String.Join(" ", New String() {s1, s2, s3, s4}).Trim())
    End Sub
End Module
