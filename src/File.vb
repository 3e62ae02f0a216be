Imports System.IO
Imports System.Text.RegularExpressions
Imports SelviRex.Modules.Logging
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' File and path helpers: name cleaning, checksums, versioned names, old-file cleanup, directory
''' creation, and moving or copying.
''' </summary>
Public Class File

#Region "Fields"

    ''' <summary>
    ''' Local logger
    ''' </summary>
    ''' <remarks></remarks>
    Private ReadOnly _Logger As Logger

    ''' <summary>
    ''' LogConfig object to pass loggers when creating new instance of classes
    ''' </summary>
    ''' <remarks></remarks>
    Private ReadOnly _LogConfig As LogConfig

    ''' <summary>
    ''' Set in the constructor from the platform's invalid file name characters and used as a regex
    ''' pattern in GetCleanFilename.
    ''' </summary>
    Private ReadOnly _invalidFilenameChars As String

    Private ReadOnly _invalidPathChars As String

#End Region

#Region "Constants"

    ' Removes invalid expansion characters from a filename
    Private Const REGEX_CLEAN_FILENAME As String = "[\\/:""<>|\b\0\r\n\t]"

    'The cleaning regex for paths is different. colon would be removed in filename or extension only
    Private Const REGEX_CLEAN_PATH As String = "[""<>|\b\0\r\n\t]"

    'Filename too long error starts at a relative path length of 260 characters (thus tempfile needs 4 more chars to avoid the error). 9 chars is a reserve for the version extension
    Private Const MAX_FILE_PATH_LENGTH As Integer = 250

    ''' <summary>
    ''' Any existing file with this name in the tested directory is overwritten and then deleted.
    ''' </summary>
    Private Const FILE_NAME_ACCESS_TEST As String = "accessTest.txt"

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Create a new instance of <see cref="File"/>
    ''' </summary>
    ''' <param name="LogConfig">LogConfig object to pass loggers</param>
    ''' <remarks></remarks>
    Public Sub New(LogConfig As LogConfig)
        _LogConfig = LogConfig
        _Logger = LogConfig.GetLogger
        _invalidFilenameChars = "[" & Regex.Escape(New String(System.IO.Path.GetInvalidFileNameChars)) & "]"
        _invalidPathChars = "[" & Regex.Escape(New String(System.IO.Path.GetInvalidPathChars)) & "]"
    End Sub

#End Region


    ''' <summary>
    ''' Cleaning file names necessary to prevent security threads
    ''' </summary>
    ''' <param name="FileName">Original file name</param>
    ''' <returns>Cleaned file name</returns>
    ''' <remarks></remarks>
    Public Function GetCleanFilename(FileName As String) As String

        _Logger.Debug("Filename before cleaning: [{0}]", FileName)

        Dim CleanFilename As String = FileName
        CleanFilename = Regex.Replace(CleanFilename, _invalidFilenameChars, String.Empty)
        ' Removes both path separators and the colon, so the result can't point into another
        ' directory or drive.
        CleanFilename = Regex.Replace(CleanFilename, REGEX_CLEAN_FILENAME, String.Empty, RegexOptions.Singleline)
        ' Runs of whitespace become one space, e.g. "a   b" becomes "a b".
        CleanFilename = Regex.Replace(CleanFilename, "\s{2,}", " ")
        ' Runs of dots become one dot, after separators are gone: "..\report..pdf" becomes
        ' ".report.pdf".
        CleanFilename = Regex.Replace(CleanFilename, "\.{2,}", ".")

        _Logger.Debug("Filename after cleaning: [{0}]", CleanFilename)

        Return CleanFilename

    End Function

    ''' <summary>
    ''' Cleaning file paths necessary to prevent security threads
    ''' </summary>
    ''' <param name="FilePath">Original file path</param>
    ''' <returns>Cleaned file path</returns>
    ''' <remarks></remarks>
    Public Function GetCleanPath(FilePath As String) As String

        _Logger.Debug("Path before cleaning: [{0}]", FilePath)

        Dim CleanPath As String = FilePath
        CleanPath = Regex.Replace(CleanPath, _invalidPathChars, String.Empty)
        ' Unlike the file name rules, backslash, slash and colon are kept here so that separators
        ' and drive letters survive.
        CleanPath = Regex.Replace(CleanPath, REGEX_CLEAN_PATH, String.Empty, RegexOptions.Singleline)

        _Logger.Debug("Path after cleaning: [{0}]", CleanPath)

        Return CleanPath

    End Function

    ''' <summary>
    ''' Get a checksum of a file
    ''' </summary>
    ''' <param name="FilePath">File Path</param>
    ''' <returns>SHA256 Checksum</returns>
    ''' <remarks></remarks>
    Public Function GetChecksum(FilePath As String) As String
        Try
            Using stream = System.IO.File.OpenRead(FilePath)
                ' The 1,200,000-byte buffer only reduces the number of reads; the hash does not
                ' depend on it.
                Using bs = New BufferedStream(stream, 1200000)
                    ' Gives 64 uppercase hex characters for the 32-byte SHA-256 hash.
                    Return FormatHash(SHA256.Create().ComputeHash(bs))
                End Using
            End Using

        Catch ex As Exception
            ' Errors such as a missing or locked file are logged and return Nothing instead of an
            ' exception, so callers must check for Nothing.
            _Logger.Error(ex)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Get a checksum of a string
    ''' </summary>
    ''' <param name="pStringToCheck">String for checksum</param>
    ''' <returns>checksum</returns>
    ''' <remarks></remarks>
    Public Function GetChecksumFromString(pStringToCheck As String) As String

        ' UTF-8 makes the same text give the same hash everywhere. A Nothing string makes GetBytes
        ' throw.
        Dim bytes() = Encoding.UTF8.GetBytes(pStringToCheck)
        Dim sha As SHA256 = SHA256.Create()
        Dim bytesHash = sha.ComputeHash(bytes)

        Return FormatHash(bytesHash)

    End Function

    Private Function FormatHash(pChecksum) As Object

        ' BitConverter gives "AB-01"; removing the dashes gives "AB01".
        Return BitConverter.ToString(pChecksum).Replace("-", String.Empty)

    End Function

    ''' <summary>
    ''' If a destination file already exists add string to file name
    ''' </summary>
    ''' <param name="Destination">Original destination path with filename and extension</param>
    ''' <returns>Destination path</returns>
    ''' <remarks></remarks>
    Public Function GetVersionedFilename(Destination As String) As String
        Try
            Dim currentDestinationFile As String = Destination
            Dim destinationPath As String = Path.GetDirectoryName(Destination)
            Dim extension As String = Path.GetExtension(Destination)
            Dim versionSeparator As Char = "~"c
            Dim fileVersion As Integer = 0
            Dim filename As String = Path.GetFileNameWithoutExtension(Destination)
            ' Splitting on "~" detects an existing version suffix: "report~3" gives "report" and
            ' "3".
            Dim parts As List(Of String) = filename.Split(versionSeparator).ToList

            'Check if the original file already is versioned
            If parts.Count > 1 Then
                Dim version As Integer = 1
                Try
                    ' When the last part parses, numbering resumes at that version; otherwise the
                    ' version is 1 and the name keeps its tildes.
                    version = Integer.Parse(parts.Last)
                    filename = String.Join(versionSeparator, parts.Take(parts.Count - 1))
                Catch ex As Exception
                Finally
                    fileVersion = version
                End Try
            Else
                fileVersion = 1
            End If

            ' The check uses the full path, but only the bare file name is cut, once. A
            ' 41-character name keeps 20 characters, because CInt rounds 20.5 to even.
            If Destination.Length > MAX_FILE_PATH_LENGTH Then
                'Is filename too long? In applications with 100+ documents the "version name addition" could cause a overflow
                _Logger.Info("Filename is too long. Filename will be cut to prevent further errors.")
                _Logger.Info("Original Filename is: {0}", filename)
                Dim halfLength As Integer = CInt(filename.Length / 2)
                Dim shorterFilename As String = filename.Substring(0, halfLength)
                _Logger.Info("New Filename will be: {0}", shorterFilename)
                filename = shorterFilename
            End If

            ' Runs at least once. With report.pdf and report~2.pdf present, it stops at
            ' report~3.pdf.
            Do
                currentDestinationFile = Path.Combine(destinationPath, GetFilenameWithVersion(filename, versionSeparator, fileVersion, extension))
                _Logger.Debug("Intermediate Filename is {0}", currentDestinationFile)
                _Logger.Debug("File version: {0}", fileVersion)
                ' The increment comes after the name is built, so the tested path always matches
                ' currentDestinationFile.
                fileVersion += 1

            Loop While System.IO.File.Exists(currentDestinationFile)

            _Logger.Debug("Final Filename is {0}", currentDestinationFile)

            Return currentDestinationFile

        Catch ex As Exception
            ' Any exception returns the input unchanged, which may be a path that already exists.
            _Logger.Warn("Filename {0} could not be versioned. Original filename will be returned!", Destination)
            _Logger.Error(ex)
            Return Destination

        End Try

    End Function

    Public Function GetAppDataPath(CompanyName As String, ProductName As String)
        ' Points under the local, non-roaming application data folder. The directory is not
        ' created here.
        Dim AppDataPath As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        Return Path.Combine(AppDataPath, CompanyName, ProductName)
    End Function

    ''' <summary>
    ''' Brings together a filename, version separator and version to a versioned filename
    ''' </summary>
    ''' <param name="FileNameWithoutExtension">Filename</param>
    ''' <param name="VersionSeparator">Version separator character</param>
    ''' <param name="FileVersion">Version</param>
    ''' <param name="Extension">Extension</param>
    ''' <returns>Versioned Filename with extension</returns>
    ''' <remarks></remarks>
    Private Function GetFilenameWithVersion(FileNameWithoutExtension As String, VersionSeparator As Char, FileVersion As Integer, Extension As String) As String

        ' Version 1 is the plain name: "report" with ".pdf" gives "report.pdf"; version 2 gives
        ' "report~2.pdf".
        If FileVersion > 1 Then 'First file has no version
            Return String.Format("{0}{1}{2}{3}", FileNameWithoutExtension, VersionSeparator, FileVersion, Extension)
        Else
            Return String.Format("{0}{1}", FileNameWithoutExtension, Extension)
        End If

    End Function

    ''' <summary>
    ''' Remove all temporary files (time_stamp.FileExtension) and other files found in a working directory starting with ./[BaseFileName]
    ''' </summary>
    ''' <param name="Path">Path of the file tree root</param>
    ''' <param name="FileKeepTime">The number of days that a file is allowed to exist in file system if FileBaseName = "log"</param>
    ''' <param name="FileBaseName">One part of file name</param>
    ''' <param name="FileExtension">Each file extension. If FileBaseName = "log" then only e.g. "log" possible</param>
    ''' <param name="ContinueOnError">Delete all possible files or stop deleting with the first error.</param>
    ''' <returns>File(s) removed or not?</returns>
    ''' <remarks></remarks>
    Public Function RemoveFiles(Path As String, FileKeepTime As Integer, FileBaseName As String, Optional FileExtension As String = "log", Optional ContinueOnError As Boolean = True) As Boolean

        ' A missing path already fails here with ArgumentException.
        If Not TestPathIsDirectory(Path) Then Throw New ArgumentException(String.Format("Path {0} is not a directory!", Path))
        If Not Directory.Exists(Path) Then Throw New DirectoryNotFoundException(String.Format("Path {0} does not exist!", Path))
        ' Zero days makes every matching file written before now a candidate.
        If FileKeepTime < 0 Or FileKeepTime > 1000 Then Throw New ArgumentOutOfRangeException("FileKeepTime must be an integer between 0 and 1000!")

        Dim RemoveErrors = 0 ' Counts all files that where tried to delete but do not removed successful
        Dim DirectoryInfo As New DirectoryInfo(Path)
        ' With 30 days, files written within the last 30 days are kept.
        Dim FileDate = Date.Now.AddDays(-FileKeepTime)
        ' The leading dot is dropped so "log" and ".log" behave the same; Nothing only matches
        ' files without an extension.
        Dim NormalizedExtension As String = If(FileExtension, String.Empty).TrimStart("."c)
        ' "*name*" matches the base name anywhere in the file name, in the top directory only. The
        ' list is built in full before any file is deleted.
        Dim FileListToRemove = DirectoryInfo.EnumerateFiles(String.Format("*{0}*", FileBaseName)) _
                               .Where(Function(oFileInfo) (oFileInfo.Extension.TrimStart("."c) = NormalizedExtension) And (oFileInfo.LastWriteTime < FileDate)).ToList

        'stop here with success because nothing to do?
        If FileListToRemove.Count = 0 Then
            _Logger.Debug("No files found that match the criterias.")
            Return True
        End If

        _Logger.Debug("Deleting old files (Found {0}).", FileListToRemove.Count)

        For Each oFileToRemove In FileListToRemove
            Try
                oFileToRemove.Delete()

            Catch ex As Exception
                'stop the loop
                If ContinueOnError = False Then
                    _Logger.Warn("Deleting files was aborted at file {0}.", oFileToRemove.FullName)
                    Return False
                End If
                RemoveErrors += 1
                _Logger.Warn("File {0} could not be deleted!", oFileToRemove.FullName)
            End Try
        Next

        If RemoveErrors > 0 Then _Logger.Debug("Old files partially removed. {0} files could not be removed.", RemoveErrors) Else _Logger.Debug("Old files removed.")

        ' Also True when some deletions failed; the failure count is only logged.
        Return True

    End Function

    ''' <summary>
    ''' Move a file to a directory, keeping its name
    ''' </summary>
    ''' <param name="FilePath">Path of the file to move</param>
    ''' <param name="Directory">Target directory</param>
    ''' <remarks></remarks>
    <DebuggerStepThrough>
    Public Sub MoveTo(FilePath As String, Directory As String)
        Dim oFileInfo As New FileInfo(FilePath)
        ' The target keeps the source name. File.Move throws if that target already exists.
        System.IO.File.Move(FilePath, Path.Combine(Directory, oFileInfo.Name))
    End Sub

    ''' <summary>
    ''' Move a file to a directory under a new name
    ''' </summary>
    ''' <param name="FilePath">Path of the file to move</param>
    ''' <param name="NewFileName">New file name</param>
    ''' <param name="Directory">Target directory</param>
    ''' <remarks></remarks>
    <DebuggerStepThrough>
    Public Sub MoveTo(FilePath As String, NewFileName As String, Directory As String)
        ' NewFileName is used exactly as given; it is not cleaned here.
        System.IO.File.Move(FilePath, Path.Combine(Directory, NewFileName))
    End Sub

    ''' <summary>
    ''' Copy all files of a directory to a new location
    ''' </summary>
    ''' <param name="SourceDirName">Parent directory</param>
    ''' <param name="DestDirName">Target directory</param>
    ''' <param name="CopySubDirs">Copy all subdirectories?</param>
    ''' <exception cref="DirectoryNotFoundException">If the source directory does not exists</exception>
    ''' <remarks></remarks>
    Public Sub CopyDirectory(SourceDirName As String, DestDirName As String, CopySubDirs As Boolean)

        ' Get the subdirectories for the specified directory.
        Dim dir As DirectoryInfo = New DirectoryInfo(SourceDirName)

        If Not dir.Exists Then
            Throw New DirectoryNotFoundException("Source directory does not exist or could not be found: " & SourceDirName)
        End If

        ' Subdirectories are listed before the destination is created. This way a destination
        ' inside the source is not copied into itself.
        Dim dirs As DirectoryInfo() = dir.GetDirectories()

        ' If the destination directory doesn't exist, create it.
        Directory.CreateDirectory(DestDirName)

        ' Get the files in the directory and copy them to the new location. 
        Dim files As FileInfo() = dir.GetFiles()

        For Each tempfile In files
            Dim tempPath As String = Path.Combine(DestDirName, tempfile.Name)
            ' Overwrite is off, so an existing target file throws. The files copied before it stay
            ' in place.
            tempfile.CopyTo(tempPath, False)
        Next

        ' If copying subdirectories, copy them and their contents to new location. 
        If CopySubDirs Then
            For Each tempdirectory In dirs
                Dim tempPath As String = Path.Combine(DestDirName, tempdirectory.Name)
                ' Recursion depth follows the depth of the directory tree.
                CopyDirectory(tempdirectory.FullName, tempPath, CopySubDirs)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Will try to create a directory with the given path and will test if the directory is writable
    ''' </summary>
    ''' <param name="DirectoryPath">Path to the directory that needs to be created</param>
    ''' <param name="TestWriteAccess">Optional: Will test write access if set to true</param>
    ''' <returns>Path that can be used</returns>
    ''' <remarks></remarks>
    Public Function CreateDirectory(DirectoryPath As String, Optional TestWriteAccess As Boolean = True) As String

        Dim usablePath As String

        If Directory.Exists(DirectoryPath) Then
            _Logger.Debug("Directory {0} already exists. Skipping.", DirectoryPath)
            usablePath = DirectoryPath
        Else
            Try
                Directory.CreateDirectory(DirectoryPath)
                usablePath = DirectoryPath
            Catch ex As Exception
                _Logger.Error(ex)
                _Logger.Warn("Directory {0} could not be created. Temp path will be used instead.", DirectoryPath)
                ' If creating the directory fails, the system temp path is returned instead of an
                ' exception.
                usablePath = Path.GetTempPath
            End Try
        End If

        ' If the write test on the requested path fails, the temp path is used as well.
        If TestWriteAccess AndAlso Not TestPathIsWritable(DirectoryPath) Then
            _Logger.Warn("Directory {0} is not writable. Temp path will be used instead.", DirectoryPath)
            usablePath = Path.GetTempPath
        End If

        _Logger.Debug("Using path {0}", usablePath)

        Return usablePath

    End Function

    ''' <summary>
    ''' Will test write access in directories
    ''' </summary>
    ''' <param name="DirectoryPath">Path to test</param>
    ''' <returns>True if writable / False if not</returns>
    ''' <remarks>The method will create a txt file, write into it and delete after completion. If no exception occurs, we have write access.</remarks>
    Public Function TestPathIsWritable(DirectoryPath As String) As Boolean

        Try

            Dim FilePath As String = Path.Combine(DirectoryPath, FILE_NAME_ACCESS_TEST)

            ' Writes one zero byte and then deletes the file. Any exception along the way means
            ' False.
            Using fs = System.IO.File.Create(FilePath)
                fs.WriteByte(New Byte)
            End Using

            System.IO.File.Delete(FilePath)

            'no exception? success!
            Return True

        Catch ex As Exception
            'return false
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Is Path a directory?
    ''' </summary>
    ''' <param name="Path">The Path to test</param>
    ''' <returns>Yes or no?</returns>
    ''' <remarks></remarks>
    Public Function TestPathIsDirectory(Path As String) As Boolean
        If Not Directory.Exists(Path) Then Return False
        Return (System.IO.File.GetAttributes(Path) And FileAttributes.Directory) = FileAttributes.Directory
    End Function

End Class
