''' <summary>
''' Filters judge each watcher event: ShouldFilter true suppresses a change, and ShouldRaiseSave
''' true reports a rename as a save. The base returns false for both, so a subclass overrides only
''' what it needs. FileWatcher checks every filter with Any, so one match is enough.
''' </summary>
Public Class FileWatcherFilters
    MustInherit Class BaseFileFilter
        Public TempFiles As List(Of String) = New List(Of String) From {".tmp", ""}
        Public Overridable Function ShouldFilter(e As IO.FileSystemEventArgs) As Boolean
            Return False
        End Function
        Public Overridable Function ShouldRaiseSave(e As IO.RenamedEventArgs) As Boolean
            Return False
        End Function
    End Class
    Class TempFileFilter
        Inherits BaseFileFilter
        Public Overrides Function ShouldFilter(e As IO.FileSystemEventArgs) As Boolean
            Dim File As New IO.FileInfo(e.FullPath)
            ' FileInfo.Extension keeps the leading dot, so it matches entries such as ".tmp".
            Return TempFiles.Contains(File.Extension)
        End Function
    End Class
    Class OfficeFileFilter
        Inherits BaseFileFilter
        Public OfficeFiles As List(Of String) = New List(Of String) From {".docx", ".pptx", ".xlsx"}
        Public Overrides Function ShouldFilter(e As IO.FileSystemEventArgs) As Boolean
            Dim File As New IO.FileInfo(e.FullPath)
            ' For example, changes to "~report.docx" are suppressed, while changes to
            ' "report.docx" pass.
            Return OfficeFiles.Contains(File.Extension) And File.Name.StartsWith("~")
        End Function
        ''' <summary>
        ''' For example, renaming "a.docx" to "a.tmp" matches.
        ''' </summary>
        Public Overrides Function ShouldRaiseSave(e As IO.RenamedEventArgs) As Boolean
            '~$*.* --> *.tmp
            Return OfficeFiles.Any(Function(Extension) e.OldName.EndsWith(Extension)) And
                TempFiles.Contains(IO.Path.GetExtension(e.Name))
        End Function
    End Class
End Class
