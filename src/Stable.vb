' The stable: the carriage horses of the town.
Public Class Stable
End Class
