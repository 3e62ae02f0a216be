''' <summary>
''' Drives a FileWatcher on a new temp folder: the handler pushes "FullName|IsSpecial" into a
''' blocking collection and NextSaved waits up to five seconds for the next entry. Tests check that
''' temp-file changes raise nothing, that renaming an Office file to a temp name raises a save
''' flagged special for the old path, that files existing before Start and matched by either of two
''' patterns are reported, and that Stop ends events; the last test calls the filters directly.
''' </summary>
Public Class FileWatcherTests
    Private ReadOnly Folder As String = NewFolder()
    Private ReadOnly Saved As New Collections.Concurrent.BlockingCollection(Of String)

    Private Function NewWatcher() As FileWatcher
        Dim Watcher As New FileWatcher(New LogConfig, Folder)
        ' Concatenating the Boolean gives "True" or "False", which the asserts spell out after the
        ' pipe.
        AddHandler Watcher.FileSaved, Sub(FullName, IsSpecial) Saved.Add(FullName & "|" & IsSpecial)
        Return Watcher
    End Function

    Private Function StartWatcher() As FileWatcher
        Dim Watcher = NewWatcher()
        Watcher.Add("*.*")
        Watcher.Start()
        Return Watcher
    End Function

    Private Function NextSaved() As String
        Dim Item As String = Nothing
        ' On timeout TryTake returns False and leaves Item as Nothing, so a missing event fails
        ' the following assert instead of hanging the test.
        Saved.TryTake(Item, 5000)
        Return Item
    End Function

    <Fact>
    Public Sub ChangeRaisesFileSavedExceptForTempFiles()
        Dim Temp = Touch(Folder, "x.tmp")
        Dim Report = Touch(Folder, "report.txt")
        Dim Watcher = StartWatcher()

        IO.File.AppendAllText(Temp, "more")
        IO.File.AppendAllText(Report, "more")

        ' The temp file was changed first, so seeing the report as the first entry shows the x.tmp
        ' change was dropped.
        Assert.Equal(Report & "|False", NextSaved())
        Watcher.Stop()
    End Sub

    <Fact>
    Public Sub RenameOfOfficeFileToTempRaisesSpecialSave()
        Dim Report = Touch(Folder, "report.docx")
        Dim Watcher = StartWatcher()

        IO.File.Move(Report, IO.Path.Combine(Folder, "x.tmp"))

        ' The event names the file before the rename, not the temp name it was moved to.
        Assert.Equal(Report & "|True", NextSaved())
        Watcher.Stop()
    End Sub

    <Fact>
    Public Sub FilesCreatedBeforeStartAndSeenByTwoPatternsAreTracked()
        Dim Watcher = NewWatcher()
        Dim Changed = Touch(Folder, "changed.txt")
        Dim Renamed = Touch(Folder, "renamed.txt")
        Watcher.Add("*.txt")
        Watcher.Add("created.*")
        Watcher.Start()

        IO.File.AppendAllText(Changed, "more")
        ' The rename is not in the expected list; any event it causes is drained by the loop and
        ' ignored, because Remove of an absent item does nothing.
        IO.File.Move(Renamed, IO.Path.Combine(Folder, "moved.txt"))
        Touch(Folder, "created.txt")
        Dim SecondPatternOnly = Touch(Folder, "created.log")
        Dim FirstPatternOnly = Touch(Folder, "last.txt")

        Dim Missing = {Changed, SecondPatternOnly, FirstPatternOnly}.Select(Function(Name) Name & "|False").ToList
        Dim Item As String = Nothing
        ' The loop ends once every expected entry has been seen, or after five seconds with no new
        ' entry, leaving the unseen ones in Missing.
        While Missing.Count > 0 AndAlso Saved.TryTake(Item, 5000)
            Missing.Remove(Item)
        End While
        Assert.Empty(Missing)
        Watcher.Stop()
    End Sub

    <Fact>
    Public Sub StopEndsEvents()
        Dim Report = Touch(Folder, "report.txt")
        StartWatcher().Stop()

        IO.File.AppendAllText(Report, "more")

        ' A full second without any entry is taken as proof that the stopped watcher raised
        ' nothing.
        Assert.False(Saved.TryTake(Nothing, 1000))
    End Sub

    <Fact>
    Public Sub FiltersExcludeTempAndOfficeLockFiles()
        Dim Temp As New FileWatcherFilters.TempFileFilter
        Dim Office As New FileWatcherFilters.OfficeFileFilter
        Dim Changed = Function(Name As String) New IO.FileSystemEventArgs(IO.WatcherChangeTypes.Changed, Folder, Name)

        Assert.True(Temp.ShouldFilter(Changed("x.tmp")))
        Assert.False(Temp.ShouldFilter(Changed("report.txt")))
        Assert.True(Office.ShouldFilter(Changed("~$report.docx")))
        Assert.False(Office.ShouldFilter(Changed("report.docx")))
        ' The arguments give the new name before the old one, so these are renames of report.txt
        ' to x.tmp and of report.docx to final.docx: no Office source in the first, no temp target
        ' in the second, hence no save.
        Assert.False(Office.ShouldRaiseSave(New IO.RenamedEventArgs(IO.WatcherChangeTypes.Renamed, Folder, "x.tmp", "report.txt")))
        Assert.False(Office.ShouldRaiseSave(New IO.RenamedEventArgs(IO.WatcherChangeTypes.Renamed, Folder, "final.docx", "report.docx")))
    End Sub
End Class
