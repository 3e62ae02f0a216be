''' <summary>
''' Gives each test a new, empty folder under the temp path
''' </summary>
Module TestFolder
    Function NewFolder() As String
        Return IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath, "filesystem-tests", Guid.NewGuid.ToString)).FullName
    End Function
End Module
