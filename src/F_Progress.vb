''' <summary>
''' Progress window shown while the export runs: the bar and the count "n / total".
''' </summary>
Public Class F_Progress

End Class
