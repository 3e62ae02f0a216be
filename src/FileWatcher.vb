Imports SelviRex.Modules.Logging

''' <summary>
''' Tracks the files in one folder by full path and raises FileSaved for changes that no filter
''' excludes.
''' </summary>
Public Class FileWatcher
    Public Delegate Sub FileSavedEventHandler(FullName As String, IsSpecial As Boolean)
    Public Event FileSaved As FileSavedEventHandler
    Private ReadOnly _Logger As Logger
    Private ReadOnly _Watchers As List(Of IO.FileSystemWatcher)
    Private ReadOnly _Files As Dictionary(Of String, FileWatcherProperties)
    Private ReadOnly _Filters As List(Of FileWatcherFilters.BaseFileFilter)
    Private _Path As String
    ''' <summary>
    ''' Watches a directory for changed files
    ''' </summary>
    ''' <param name="LogConfig">Log Configuration</param>
    ''' <param name="Path">Path to directory you want to watch</param>
    ''' <param name="Filters">FileFilter-List you want to use</param>
    ''' <remarks>You can write your own filter or use one of the FileFilters provided between that class (Derive them from FileWatcherFilters.BaseFileFilter)</remarks>
    Public Sub New(LogConfig As LogConfig, Path As String, Optional Filters As List(Of FileWatcherFilters.BaseFileFilter) = Nothing)
        _Logger = LogConfig.GetLogger
        _Files = New Dictionary(Of String, FileWatcherProperties)
        _Watchers = New List(Of IO.FileSystemWatcher)
        _Filters = IIf(IsNothing(Filters), GetDefaultFilters, Filters)
        _Path = Path
        For Each File In IO.Directory.EnumerateFiles(_Path)
            Try
                If IO.File.Exists(File) Then
                    Me._Files.Add(File, New FileWatcherProperties With {.CreatedAt = DateTime.Now, .ChangedAt = Nothing})
                End If
            Catch ex As Exception
                _Logger.Error(ex)
                _Logger.Warn("File {0} cannot be watched!", File)
            End Try
        Next
    End Sub
    ''' <summary>
    ''' Each pattern gets its own watcher. Call this before Start, because Start only enables
    ''' watchers that are already in the list.
    ''' </summary>
    Public Sub Add(Filter As String)
        _Watchers.Add(CreateWatcher(Filter))
    End Sub
    Public Sub Start()
        For Each Watcher In _Watchers
            Watcher.EnableRaisingEvents = True
        Next
    End Sub
    ''' <summary>
    ''' Watchers are disposed but stay in the list, so a later Start would act on disposed watchers.
    ''' </summary>
    Public Sub [Stop]()
        For Each Watcher In _Watchers
            If Not IsNothing(Watcher) Then
                Watcher.EnableRaisingEvents = False
                Watcher.Dispose()
            End If
        Next
    End Sub
    Private Function GetDefaultFilters()
        Dim Filters As New List(Of FileWatcherFilters.BaseFileFilter)
        Filters.Add(New FileWatcherFilters.TempFileFilter)
        Filters.Add(New FileWatcherFilters.OfficeFileFilter)

        Return Filters
    End Function
    Private Function CreateWatcher(Filter As String)
        Dim Watcher = New IO.FileSystemWatcher With {
            .Path = _Path,
            .Filter = Filter,
            .NotifyFilter = IO.NotifyFilters.FileName Or IO.NotifyFilters.Attributes Or IO.NotifyFilters.Size Or
            IO.NotifyFilters.LastWrite Or IO.NotifyFilters.LastAccess
        }
        AddHandler Watcher.Created, AddressOf HandleFileCreated
        AddHandler Watcher.Changed, AddressOf HandleFileChanged
        AddHandler Watcher.Deleted, AddressOf HandleFileDeleted
        AddHandler Watcher.Renamed, AddressOf HandleFileRenamed
        Return Watcher
    End Function
    Private Sub HandleFileCreated(sender As Object, e As IO.FileSystemEventArgs)
        ' Each watcher whose pattern matches raises Created, so the path may be tracked already.
        SyncLock _Files
            _Files.TryAdd(e.FullPath, New FileWatcherProperties)
        End SyncLock
        _Logger.Debug("[Created] " + e.FullPath)
    End Sub
    Private Sub HandleFileChanged(sender As Object, e As IO.FileSystemEventArgs)
        ' A path created between construction and Start has raised no Created event and is tracked
        ' from its first change.
        SyncLock _Files
            _Files.TryAdd(e.FullPath, New FileWatcherProperties)
            _Files(e.FullPath).ChangedAt = DateTime.Now
        End SyncLock
        _Logger.Debug("[Changed] " + e.FullPath)
        ' A change is reported only when no filter excludes it, so writes to temp and lock files
        ' raise nothing.
        If Not _Filters.Any(Function(oFilter) oFilter.ShouldFilter(e)) Then
            RaiseEvent FileSaved(e.FullPath, False)
        End If
    End Sub
    Private Sub HandleFileDeleted(sender As Object, e As IO.FileSystemEventArgs)
        SyncLock _Files
            _Files.Remove(e.FullPath)
        End SyncLock
        _Logger.Debug("[Removed] " + e.FullPath)
    End Sub
    Private Sub HandleFileRenamed(sender As Object, e As IO.RenamedEventArgs)
        ' The properties move to the new key so that CreatedAt and ChangedAt survive the rename. An
        ' untracked old path, or a second watcher's event for the same rename, moves nothing.
        Dim FileProperties As FileWatcherProperties = Nothing
        SyncLock _Files
            If _Files.Remove(e.OldFullPath, FileProperties) Then _Files(e.FullPath) = FileProperties
            _Files.TryAdd(e.FullPath, New FileWatcherProperties)
        End SyncLock
        If _Filters.Any(Function(oFilter) oFilter.ShouldRaiseSave(e)) Then
            ' The old path is reported because it carries the office extension, while the new name
            ' is the temp file.
            RaiseEvent FileSaved(e.OldFullPath, True)
        End If
        _Logger.Debug("[Renamed] {0} --> {1}", e.OldFullPath, e.FullPath)
    End Sub
End Class
