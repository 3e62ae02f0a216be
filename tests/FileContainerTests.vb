''' <summary>
''' Round-trips one short text through FileContainer, each test on a new temp folder since a fresh
''' instance is built per test. SaveReport creates a container under the password "secret", sets the
''' bytes as report.txt and writes it to ContainerPath; the tests then load it back to compare
''' contents, name and id, check that the plain text is absent from the saved bytes, that Save needs
''' a path and that a wrong password fails.
''' </summary>
Public Class FileContainerTests
    Private ReadOnly LogConfig As New LogConfig
    Private ReadOnly ContainerPath As String = IO.Path.Combine(NewFolder(), "report.container")
    Private ReadOnly Contents As Byte() = Text.Encoding.UTF8.GetBytes("plain report text")

    Private Function SaveReport() As FileContainer
        Dim Container = FileContainer.Create(LogConfig, "secret")
        Container.SetFile(Contents, "report.txt")
        Container.SaveAs(ContainerPath)
        Return Container
    End Function

    <Fact>
    Public Sub SavedContainerLoadsWithItsContents()
        Dim Container = SaveReport()

        Dim Loaded = FileContainer.Load(LogConfig, "secret", ContainerPath)

        Assert.Equal(Contents, Loaded.Contents)
        Assert.Equal("report.txt", Loaded.GetFile.FileName)
        Assert.Equal(Container.ContainerId, Loaded.ContainerId)
        ' Latin1 maps every byte to one character, so if the UTF-8 bytes of the text were stored
        ' as they are, the string would contain it.
        Assert.DoesNotContain("plain report text", Text.Encoding.Latin1.GetString(IO.File.ReadAllBytes(ContainerPath)))
    End Sub

    <Fact>
    Public Sub SaveNeedsAPath()
        ' The path given to the constructor is what lets the plain Save below succeed, while a
        ' container from Create has none and must throw.
        Dim Container As New FileContainer(LogConfig, "secret", ContainerPath)
        Container.SetFile(Contents, "report.txt")
        Container.Save()
        Assert.Equal(Contents, FileContainer.Load(LogConfig, "secret", ContainerPath).Contents)

        Assert.Throws(Of ArgumentException)(Sub() FileContainer.Create(LogConfig, "secret").Save())
    End Sub

    <Fact>
    Public Sub WrongPasswordFailsToLoad()
        SaveReport()

        ' ThrowsAny also accepts types derived from CryptographicException, so whichever subclass
        ' the failed decryption raises still passes.
        Assert.ThrowsAny(Of Security.Cryptography.CryptographicException)(Function() FileContainer.Load(LogConfig, "wrong", ContainerPath))
    End Sub
End Class
