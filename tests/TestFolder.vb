''' <summary>
''' Gives each test a new, empty folder under the temp path, and files in it
''' </summary>
Module TestFolder
    Function NewFolder() As String
        Return IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath, "filesystem-tests", Guid.NewGuid.ToString)).FullName
    End Function

    Function Touch(Folder As String, Name As String, Optional Text As String = "text") As String
        Dim FilePath = IO.Path.Combine(Folder, Name)
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(FilePath))
        IO.File.WriteAllText(FilePath, Text)
        Return FilePath
    End Function
End Module
