' Stand-in for the ElementIT.FileMetadata library, which can't be had here. The named metadata
' of a file or folder are its extended attributes in the user namespace: the entry "author" is
' the attribute "user.author". '\' in a path is read as a folder separator.
Imports Mono.Unix.Native

Public Enum StreamType
    Data = 1
    ExternalData
    SecurityData
    AlternateData
    Link
    PropertyData
    ObjectID
    ReparseData
    SparseDock
End Enum

Public Class FileMetadata
    Inherits System.Collections.ObjectModel.KeyedCollection(Of String, MetadataItem)

    Friend Const Prefix As String = "user."
    Public ReadOnly MaxMetadataName As Integer = 255 - Prefix.Length
    Friend ReadOnly FilePath As String

    Public Sub New(ByVal path As String)
        FilePath = path.Replace("\"c, "/"c)
        Dim names As String() = Nothing
        Check(Syscall.listxattr(FilePath, names))
        For Each name As String In names
            If name.StartsWith(Prefix) Then Add(name.Substring(Prefix.Length))
        Next
    End Sub

    Public Overloads Function IndexOf(ByVal name As String) As Integer
        If Not Contains(name) Then Return -1
        Return IndexOf(Me(name))
    End Function

    Public Overloads Function Add(ByVal name As String) As MetadataItem
        If Not Contains(name) Then Add(New MetadataItem(Me, name))
        Return Me(name)
    End Function

    Protected Overrides Function GetKeyForItem(ByVal item As MetadataItem) As String
        Return item.Name
    End Function

    Friend Shared Sub Check(ByVal result As Long)
        If result < 0 Then Throw New System.IO.IOException(Syscall.strerror(Syscall.GetLastError()))
    End Sub
End Class

Public Class MetadataItem
    Private ReadOnly owner As FileMetadata
    Public ReadOnly Name As String
    Public ReadOnly Type As StreamType = StreamType.AlternateData

    Friend Sub New(ByVal owner As FileMetadata, ByVal name As String)
        Me.owner = owner
        Me.Name = name
    End Sub

    Public ReadOnly Property Size() As Long
        Get
            Return GetValue().Length
        End Get
    End Property

    Public Function GetStringValue(ByVal encoding As System.Text.Encoding) As String
        Return encoding.GetString(GetValue())
    End Function

    Public Sub SetStringValue(ByVal value As String, ByVal encoding As System.Text.Encoding)
        FileMetadata.Check(Syscall.setxattr(owner.FilePath, FileMetadata.Prefix & Name, encoding.GetBytes(value)))
    End Sub

    Public Sub Delete(ByVal removeFromList As Boolean)
        FileMetadata.Check(Syscall.removexattr(owner.FilePath, FileMetadata.Prefix & Name))
        If removeFromList Then owner.Remove(Me)
    End Sub

    Private Function GetValue() As Byte()
        Dim size As Long = Syscall.getxattr(owner.FilePath, FileMetadata.Prefix & Name, Nothing, 0)
        FileMetadata.Check(size)
        Dim value(size - 1) As Byte
        FileMetadata.Check(Syscall.getxattr(owner.FilePath, FileMetadata.Prefix & Name, value, size))
        Return value
    End Function
End Class
