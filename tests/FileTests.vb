''' <summary>
''' Checks the File helper class against real files in a new temp folder per test, building each
''' fixture with Touch. Name and path cleaning, checksums and versioned names are checked as pure
''' string results; removal, moving, copying and directory creation are checked by looking at what
''' is left on disk afterwards. Several tests also pin the failure behaviour: Nothing for a missing
''' file, exceptions for wrong arguments, and the temp path as fallback.
''' </summary>
Public Class FileTests
    Private ReadOnly Files As New File(New LogConfig)
    Private ReadOnly Folder As String = NewFolder()

    <Fact>
    Public Sub CleanFilenameDropsSeparatorsColonAndRuns()
        ' Backslash and colon are removed and runs collapse: "..\re:po  rt..pdf" loses \ and : to
        ' become "..repo  rt..pdf", then ".." and the double space shrink to one each, giving
        ' ".repo rt.pdf".
        Assert.Equal(".repo rt.pdf", Files.GetCleanFilename("..\re:po  rt..pdf"))
        Assert.Equal("dirreport.pdf", Files.GetCleanFilename("dir/report.pdf"))
    End Sub

    <Fact>
    Public Sub CleanPathKeepsSeparatorsAndDropsQuotesAndBrackets()
        ' Unlike the file name, the path keeps both slash kinds and the drive colon, while the
        ' quotes, angle brackets and pipe are dropped.
        Assert.Equal("C:\dir/report.pdf", Files.GetCleanPath("C:\dir/""re<p>o|rt"".pdf"))
    End Sub

    <Fact>
    Public Sub ChecksumOfFileEqualsChecksumOfItsText()
        Dim FilePath = Touch(Folder, "abc.txt", "abc")
        ' The checksum is uppercase hex and equals the one computed from the same text, so file
        ' and string hashing must read identical bytes; a missing file gives Nothing, not an
        ' exception.
        Assert.Equal("BA7816BF8F01CFEA414140DE5DAE2223B00361A396177A9CB410FF61F20015AD", Files.GetChecksum(FilePath))
        Assert.Equal(Files.GetChecksumFromString("abc"), Files.GetChecksum(FilePath))
        Assert.Null(Files.GetChecksum(IO.Path.Combine(Folder, "missing.txt")))
    End Sub

    <Fact>
    Public Sub VersionedFilenameTakesNextFreeVersion()
        Dim Report = IO.Path.Combine(Folder, "report.pdf")
        Dim Report3 = IO.Path.Combine(Folder, "report~3.pdf")
        ' Free names come back unchanged, even one already carrying a ~3 version.
        Assert.Equal(Report, Files.GetVersionedFilename(Report))
        Assert.Equal(Report3, Files.GetVersionedFilename(Report3))
        Touch(Folder, "report.pdf")
        Touch(Folder, "report~2.pdf")
        ' With report.pdf and report~2.pdf both taken, the next free version for report.pdf is
        ' report~3.pdf.
        Assert.Equal(Report3, Files.GetVersionedFilename(Report))
    End Sub

    <Fact>
    Public Sub AppDataPathIsUnderLocalApplicationData()
        Dim LocalAppData = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        Assert.Equal(IO.Path.Combine(LocalAppData, "Company", "Product"), CStr(Files.GetAppDataPath("Company", "Product")))
    End Sub

    <Fact>
    Public Sub RemoveFilesDeletesOnlyOldFilesWithBaseNameAndExtension()
        ' Each kept file misses one rule: app2.txt is old with base name app but a different
        ' extension, other.log is old with the extension but a different base name, and app3.log
        ' is new; only app1.log matches all three.
        Dim Old = {Touch(Folder, "app1.log"), Touch(Folder, "app2.txt"), Touch(Folder, "other.log")}
        For Each FilePath In Old
            IO.File.SetLastWriteTime(FilePath, Date.Now.AddDays(-10))
        Next
        Dim Recent = Touch(Folder, "app3.log")

        Assert.True(Files.RemoveFiles(Folder, 5, "app"))

        Assert.False(IO.File.Exists(Old(0)))
        Assert.True(IO.File.Exists(Old(1)))
        Assert.True(IO.File.Exists(Old(2)))
        Assert.True(IO.File.Exists(Recent))
    End Sub

    <Fact>
    Public Sub RemoveFilesRejectsFileAndKeepTimeOutOfRange()
        ' A file passed as the folder is an ArgumentException, and keep times of 1001 and -1 days
        ' are both out of range.
        Assert.Throws(Of ArgumentException)(Function() Files.RemoveFiles(Touch(Folder, "app.log"), 5, "app"))
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() Files.RemoveFiles(Folder, 1001, "app"))
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() Files.RemoveFiles(Folder, -1, "app"))
    End Sub

    <Fact>
    Public Sub MoveToKeepsOrChangesTheName()
        Dim Target = IO.Directory.CreateDirectory(IO.Path.Combine(Folder, "target")).FullName
        Files.MoveTo(Touch(Folder, "a.txt"), Target)
        Files.MoveTo(Touch(Folder, "b.txt"), "c.txt", Target)
        ' The two-argument MoveTo keeps the name and the three-argument one renames; Order makes
        ' the check independent of listing order.
        Assert.Equal({"a.txt", "c.txt"}, IO.Directory.GetFiles(Target).Select(Function(FilePath) IO.Path.GetFileName(FilePath)).Order)
        ' GetFiles is not recursive, so the target subfolder is not counted and an empty source
        ' proves the files were moved, not copied.
        Assert.Empty(IO.Directory.GetFiles(Folder))
    End Sub

    <Fact>
    Public Sub CopyDirectoryCopiesSubfoldersOnlyWhenAsked()
        Dim Source = IO.Path.GetDirectoryName(Touch(Folder, IO.Path.Combine("source", "a.txt")))
        Touch(Folder, IO.Path.Combine("source", "sub", "b.txt"))
        Dim Flat = IO.Path.Combine(Folder, "flat")
        Dim Deep = IO.Path.Combine(Folder, "deep")

        Files.CopyDirectory(Source, Flat, False)
        Files.CopyDirectory(Source, Deep, True)

        Assert.True(IO.File.Exists(IO.Path.Combine(Flat, "a.txt")))
        Assert.False(IO.Directory.Exists(IO.Path.Combine(Flat, "sub")))
        Assert.True(IO.File.Exists(IO.Path.Combine(Deep, "sub", "b.txt")))
        ' A missing source throws even though the target from the deep copy exists.
        Assert.Throws(Of IO.DirectoryNotFoundException)(Sub() Files.CopyDirectory(IO.Path.Combine(Folder, "missing"), Deep, True))
    End Sub

    <Fact>
    Public Sub CreateDirectoryFallsBackToTempPath()
        Dim Nested = IO.Path.Combine(Folder, "a", "b")
        Assert.Equal(Nested, Files.CreateDirectory(Nested))
        Assert.True(IO.Directory.Exists(Nested))
        ' When a file sits where a parent folder should be, creation cannot succeed and the call
        ' returns the temp path instead of throwing.
        Assert.Equal(IO.Path.GetTempPath, Files.CreateDirectory(IO.Path.Combine(Touch(Folder, "file.txt"), "sub")))
    End Sub

    <Fact>
    Public Sub TestPathTellsWritableDirectories()
        Dim FilePath = Touch(Folder, "file.txt")
        Assert.True(Files.TestPathIsWritable(Folder))
        Assert.False(Files.TestPathIsWritable(IO.Path.Combine(Folder, "missing")))
        Assert.True(Files.TestPathIsDirectory(Folder))
        Assert.False(Files.TestPathIsDirectory(FilePath))
    End Sub
End Class
