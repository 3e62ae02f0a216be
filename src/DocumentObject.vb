' Pairs a container id and numeric document id with a file name; fields are read-only once
' constructed.
Imports System.Runtime.Serialization

<Serializable>
Public Class DocumentObject

    <DataMember(Name:="FileName")>
    Public ReadOnly FileName As String
    <DataMember(Name:="ContainerId")>
    Public ReadOnly ContainerId As String
    <DataMember(Name:="DocumentId")>
    Public ReadOnly DocumentId As Long

    ''' <summary>
    ''' Arguments are stored as given, without null or range checks.
    ''' </summary>
    Public Sub New(ContainerId As String, DocumentId As Long, FileName As String)
        Me.ContainerId = ContainerId
        Me.DocumentId = DocumentId
        Me.FileName = FileName
    End Sub
End Class
