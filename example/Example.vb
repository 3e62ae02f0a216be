''' <summary>
''' Uses the library on a folder and a password: Example FOLDER PASSWORD
''' </summary>
Module Example

    ''' <summary>
    ''' Args(0) and Args(1) must both be given; with fewer arguments the indexing throws before
    ''' anything runs.
    ''' </summary>
    Sub Main(Args As String())
        Dim Folder = Args(0)
        Dim Password = Args(1)
        Dim LogConfig As New LogConfig
        Dim Files As New File(LogConfig)

        ' GetFiles is not recursive, so only files directly in the folder are listed, each with
        ' its cleaned name and checksum.
        Dim FilePaths = IO.Directory.GetFiles(Folder)
        For Each FilePath In FilePaths
            Console.WriteLine("{0} {1}", Files.GetCleanFilename(IO.Path.GetFileName(FilePath)), Files.GetChecksum(FilePath))
        Next

        ' First throws on an empty array, so the folder must hold at least one file; that file is
        ' the one packed into the container.
        Dim Contents = IO.File.ReadAllBytes(FilePaths.First)
        Dim FileName = IO.Path.GetFileName(FilePaths.First)
        ' Passing the planned name through GetVersionedFilename lets a rerun pick a free name such
        ' as report.pdf.container changed to a ~2 version instead of overwriting the earlier
        ' container.
        Dim ContainerPath = Files.GetVersionedFilename(IO.Path.Combine(Folder, FileName & ".container"))
        Dim Container = FileContainer.Create(LogConfig, Password)
        Container.SetFile(Contents, FileName)
        Container.SaveAs(ContainerPath)

        Dim Loaded = FileContainer.Load(LogConfig, Password, ContainerPath)
        ' SequenceEqual compares byte by byte, so True means the load with the same password gave
        ' back exactly what was stored.
        Console.WriteLine("{0} equal: {1}", Loaded.GetFile.FileName, Loaded.Contents.SequenceEqual(Contents))

        Dim Watcher As New FileWatcher(LogConfig, Folder)
        AddHandler Watcher.FileSaved, Sub(FullName, IsSpecial) Console.WriteLine("FileSaved {0} {1}", FullName, IsSpecial)
        Watcher.Add("*.*")
        Watcher.Start()
        Console.WriteLine("Watching {0}, press Enter to stop", Folder)
        ' ReadLine blocks while the watcher keeps raising FileSaved, so Stop runs only after
        ' Enter.
        Console.ReadLine()
        Watcher.Stop()
    End Sub

End Module
