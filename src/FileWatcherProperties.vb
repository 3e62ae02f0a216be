Public Class FileWatcherProperties
    Public Sub New()
        Me.CreatedAt = DateTime.Now
        ' Nothing gives DateTime.MinValue, meaning no change has been seen yet.
        Me.ChangedAt = Nothing
        Me._HasChanged = False
    End Sub
    Public Property CreatedAt As DateTime
    Public Property ChangedAt As DateTime
    Public Property HasChanged As Boolean
End Class
