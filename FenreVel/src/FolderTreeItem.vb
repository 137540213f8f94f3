Imports System.IO

''' <summary>
''' One file or folder of a <see cref="FolderTreeView"/>, with how it stands against its
''' counterpart in another tree after FolderTreeItemList.CompareTo.
''' </summary>
Public Class FolderTreeItem

    Public Enum StatusTypes
        ''' <summary>Not compared yet</summary>
        None
        Newer
        Older
        Match
        NoMatch
    End Enum

    Private ReadOnly _Info As FileSystemInfo

    Public Property Status As StatusTypes = StatusTypes.None

    Public Sub New(ByVal Folder As DirectoryInfo)
        _Info = Folder
    End Sub

    Public Sub New(ByVal File As FileInfo)
        _Info = File
    End Sub

    Public ReadOnly Property IsFolder As Boolean
        Get
            Return TypeOf _Info Is DirectoryInfo
        End Get
    End Property

    ''' <summary>The file, or Nothing for a folder.</summary>
    Public ReadOnly Property FileInfo As FileInfo
        Get
            Return TryCast(_Info, FileInfo)
        End Get
    End Property

    Public ReadOnly Property FullName As String
        Get
            Return _Info.FullName
        End Get
    End Property

    ''' <summary>The last write time, read when the item was made.</summary>
    Public ReadOnly Property DateModified As Date
        Get
            Return _Info.LastWriteTime
        End Get
    End Property

End Class
