Imports SelviRex.Modules.Encryption
Imports SelviRex.Modules.Logging
Imports ProtoBuf
Imports System.IO

''' <summary>
''' Stores one FileContainerInner on disk. Saving serializes it with protobuf-net, compresses, then
''' encrypts; loading undoes these steps in reverse order.
''' </summary>
Public Class FileContainer

#Region "Private Members"

    ''' <summary>
    ''' Encryption handler
    ''' </summary>
    ''' <remarks></remarks>
    Private _crypto As Encryption.Encryption

    ''' <summary>
    ''' Compression handler
    ''' </summary>
    ''' <remarks></remarks>
    Private _compression As Encryption.Compression

    ''' <summary>
    ''' The inner contents of the file container
    ''' </summary>
    Private _inner As FileContainerInner

    ''' <summary>
    ''' Local logger
    ''' </summary>
    ''' <remarks></remarks>
    Private _logger As Logger

    ''' <summary>
    ''' Logging configuration
    ''' </summary>
    ''' <remarks></remarks>
    Private _logConfig As LogConfig

#End Region

#Region "Public Members"

    ''' <summary>
    ''' Contents of the inner file
    ''' </summary>
    Public Property Contents As Byte()
        Get
            Return _inner.Contents
        End Get
        Set(value As Byte())
            ' Unlike SetFile, this setter leaves UpdatedAt and FileName unchanged.
            _inner.Contents = value
        End Set
    End Property

    ''' <summary>
    ''' Immutable ID of the file
    ''' </summary>
    Public ReadOnly Property ContainerId As String
        Get
            ' Comes from the inner FileId, which is a new GUID for a fresh container and the
            ' stored value after loading.
            Return _inner.FileId
        End Get
    End Property

    ''' <summary>
    ''' Date created
    ''' </summary>
    Public ReadOnly Property CreatedAt As String
        Get
            ' The inner DateTime is converted to a string on every read.
            Return _inner.CreatedAt
        End Get
    End Property

    ''' <summary>
    ''' Date updated
    ''' </summary>
    Public ReadOnly Property UpdatedAt As String
        Get
            Return _inner.UpdatedAt
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Create a new file
    ''' </summary>
    ''' <param name="LogConfig">Logging configuration</param>
    ''' <param name="Password">Encryption key</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Create(LogConfig As LogConfig, Password As String) As FileContainer
        ' No path is stored, so Save throws until a path is given; use SaveAs instead.
        Return New FileContainer(LogConfig, Password)
    End Function

    ''' <summary>
    ''' Load a new file from the specified <paramref name="Path"/>
    ''' </summary>
    ''' <param name="LogConfig">Logging configuration</param>
    ''' <param name="Password">Encryption key</param>
    ''' <param name="Path">Path of the file</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Load(LogConfig As LogConfig, Password As String, Path As String) As FileContainer
        Dim ofc As FileContainer = New FileContainer(LogConfig, Password, Path)
        ' The file is read right away. Read, decrypt, decompress or deserialize errors are logged
        ' and rethrown here.
        ofc.Load()
        Return ofc
    End Function

    ''' <summary>
    ''' Create a new <see cref="FileContainer"/> instance
    ''' </summary>
    ''' <param name="LogConfig"></param>
    ''' <param name="Password"></param>
    ''' <remarks></remarks>
    Public Sub New(LogConfig As LogConfig, Password As String)
        _logger = LogConfig.GetLogger
        _crypto = New Encryption.Encryption(LogConfig, Password)
        _compression = New Encryption.Compression(LogConfig)
        ' The fresh inner object gets a new GUID and the current time as CreatedAt and UpdatedAt.
        ' Loading replaces it completely.
        _inner = New FileContainerInner
    End Sub

    ''' <summary>
    ''' Create a new <see cref="FileContainer"/> instance
    ''' </summary>
    ''' <param name="LogConfig"></param>
    ''' <param name="Password"></param>
    ''' <remarks></remarks>
    Public Sub New(LogConfig As LogConfig, Password As String, Path As String)
        Me.New(LogConfig, Password)
        ' Only the path is kept; nothing is read until Load is called.
        _path = Path
    End Sub
#Region "Content handler"

    ''' <summary>
    ''' Set the file content
    ''' </summary>
    ''' <param name="FileName">Original file name</param>
    ''' <param name="Contents">File contents</param>
    ''' <remarks></remarks>
    Public Sub SetFile(Contents As Byte(), FileName As String)
        _inner.Contents = Contents
        _inner.UpdatedAt = DateTime.Now
        _inner.FileName = FileName
    End Sub

    ''' <summary>
    ''' Return the inner contents of the file container
    ''' </summary>
    ''' <returns>Inner container content object <see cref="FileContainerInner"/></returns>
    ''' <remarks></remarks>
    Public Function GetFile() As FileContainerInner
        ' This is the instance held by the container, so changes made through it are included in
        ' the next save.
        Return _inner
    End Function

#End Region

#Region "Save / Load data to / from file"

    ''' <summary>
    ''' Store the path
    ''' </summary>
    ''' <remarks></remarks>
    Private _path As String

    ''' <summary>
    ''' Save the FileContainer contents to the disk
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Save()
        ' Needs a path from the three-argument constructor or Load; containers from Create have
        ' none.
        If IsNothing(_path) Then
            Throw New ArgumentException("Path not set")
        End If
        SaveAs(_path)
    End Sub

    ''' <summary>
    ''' Save the FileContainer contents to the disk
    ''' </summary>
    ''' <param name="Path">File path to save to</param>
    ''' <remarks></remarks>
    Public Sub SaveAs(Path As String)
        Try
            ' A failure in any step is logged and rethrown, so the caller always sees the
            ' exception.
            Call WriteBytesToFile(TransformToBytes(_inner), Path)
        Catch ex As Exception
            _logger.Error(ex)
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Load the FileContainer contents from the disk
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Load()
        If IsNothing(_path) Then
            Throw New ArgumentException("Path not set")
        End If
        LoadFrom(_path)
    End Sub

    ''' <summary>
    ''' Loads the FileContainer contents from the disk
    ''' </summary>
    ''' <param name="Path">File path to load from</param>
    ''' <remarks></remarks>
    Public Sub LoadFrom(Path As String)
        Try
            ' _inner is only replaced once every step has succeeded; on failure the previous
            ' contents stay in place.
            _inner = TransformToObject(ReadBytesFromFile(Path))
        Catch ex As Exception
            _logger.Error(ex)
            Throw ex
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Convert an inner container object <see cref="FileContainerInner"/> to the correct bytes
    ''' </summary>
    ''' <param name="InnerData">Container content object <see cref="FileContainerInner"/></param>
    ''' <returns>Bytes to be stored in the disk</returns>
    ''' <remarks></remarks>
    Private Function TransformToBytes(InnerData As FileContainerInner) As Byte()
        Dim bytes As Byte() = Serialize(InnerData)
        ' Compression has to happen before encryption, because encrypted output barely compresses.
        ' TransformToObject depends on this exact order.
        Dim compressed As Byte() = _compression.Compress(bytes)
        Return _crypto.Encrypt(compressed)
    End Function

    ''' <summary>
    ''' Convert a container bytes to the inner container object
    ''' </summary>
    ''' <param name="Bytes">Bytes from the disk</param>
    ''' <returns>Container contents <see cref="FileContainerInner"/></returns>
    ''' <remarks></remarks>
    Private Function TransformToObject(Bytes As Byte()) As FileContainerInner
        ' Must mirror TransformToBytes in reverse: decrypt, then decompress, then deserialize.
        Dim decrypted As Byte() = _crypto.Decrypt(Bytes)
        Dim decompressed As Byte() = _compression.Decompress(decrypted)
        Return Deserialize(decompressed)
    End Function

    ''' <summary>
    ''' Convert the <see cref="FileContainerInner"/> to bytes
    ''' </summary>
    ''' <param name="InnerData"><see cref="FileContainerInner"/> contents</param>
    ''' <returns>Serialized bytes</returns>
    ''' <remarks></remarks>
    Private Function Serialize(InnerData As FileContainerInner) As Byte()
        Using ms As New System.IO.MemoryStream()
            Serializer.Serialize(Of FileContainerInner)(ms, InnerData)
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Convert the bytes to the <see cref="FileContainerInner"/>
    ''' </summary>
    ''' <param name="InnerData">Deserialized <see cref="FileContainerInner"/> contents</param>
    ''' <returns><see cref="FileContainerInner"/></returns>
    ''' <remarks></remarks>
    Private Function Deserialize(InnerData As Byte()) As FileContainerInner
        Using ms As New System.IO.MemoryStream(InnerData)
            Return Serializer.Deserialize(Of FileContainerInner)(ms)
        End Using
    End Function

    ''' <summary>
    ''' Write the bytes to the disk
    ''' </summary>
    ''' <param name="Data">Contents of the disk</param>
    ''' <param name="FilePath">File path</param>
    ''' <remarks></remarks>
    Private Sub WriteBytesToFile(Data As Byte(), FilePath As String)
        ' FileMode.Create truncates an existing file, and FileShare.None blocks other access while
        ' the write is in progress.
        Using fs As New FileStream(FilePath, FileMode.Create, FileAccess.Write, FileShare.None)
            fs.Write(Data, 0, Data.Length)
            fs.Flush()
        End Using
    End Sub

    ''' <summary>
    ''' Read the contents of the file from the disk
    ''' </summary>
    ''' <param name="FilePath">File path</param>
    ''' <returns>Contents of the disk</returns>
    ''' <remarks></remarks>
    Private Function ReadBytesFromFile(FilePath As String) As Byte()
        Using fs As New FileStream(FilePath, FileMode.Open, FileAccess.Read, FileShare.Read, 4096)
            ' The buffer is sized from the file length. An empty file gives an empty array, and
            ' files of 2 GiB or more make CInt throw an OverflowException.
            Dim bytes As Byte() = New Byte(CInt(fs.Length - 1)) {}
            fs.Read(bytes, 0, CInt(fs.Length))
            fs.Close()
            Return bytes
        End Using
    End Function

End Class
