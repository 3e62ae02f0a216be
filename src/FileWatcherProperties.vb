''' <summary>
''' Holds the timestamps FileWatcher keeps per path; HasChanged turns true once a Changed event sets
''' ChangedAt.
''' </summary>
Public Class FileWatcherProperties
    Public Sub New()
        Me.CreatedAt = DateTime.Now
        Me.ChangedAt = Nothing
    End Sub
    Public Property CreatedAt As DateTime
    Public Property ChangedAt As DateTime
    Public ReadOnly Property HasChanged As Boolean
        Get
            Return ChangedAt <> Nothing
        End Get
    End Property
End Class
