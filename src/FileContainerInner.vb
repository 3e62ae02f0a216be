Imports ProtoBuf

''' <summary>
''' The ProtoMember numbers identify the fields in saved containers. Renumbering or reusing them
''' breaks reading containers already on disk.
''' </summary>
<Serializable>
<ProtoContract>
Public Class FileContainerInner

    ''' <summary>
    ''' Immutable ID of the FileContainer
    ''' </summary>
    <ProtoMember(1)>
    Public FileId As String = Guid.NewGuid.ToString


    ''' <summary>
    ''' File contents
    ''' </summary>
    <ProtoMember(2)>
    Public Contents As Byte()

    ''' <summary>
    ''' Date and time the file was created
    ''' </summary>
    ''' <remarks></remarks>
    <ProtoMember(3)>
    Public CreatedAt As DateTime = DateTime.Now

    ''' <summary>
    ''' Date and time the file was last updated
    ''' </summary>
    ''' <remarks></remarks>
    <ProtoMember(4)>
    Public UpdatedAt As DateTime = DateTime.Now

    ''' <summary>
    ''' Original file name
    ''' </summary>
    ''' <remarks></remarks>
    <ProtoMember(5)>
    Public FileName As String

End Class
