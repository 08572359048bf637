''' <summary>
''' Exposes a shared Boolean property and keeps a shared integer that starts at -1.
''' </summary>
Class MainWindow
    Public Shared Property HasFramework As Boolean

    Private Shared mnHasFramework As Integer = -1

End Class
