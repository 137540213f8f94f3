Option Strict On

''' <summary>
'''     One thing named in a bulk renaming, a file or folder as it is
'''     found, with where it sits, what it starts named, and the times
'''     that are kept with it.
''' </summary>
Public NotInheritable Class BulkItem

    ''' <summary>
    '''     What it is named now.
    ''' </summary>
    Public Name As String

    ''' <summary>
    '''     True for a folder.
    ''' </summary>
    Public IsFolder As Boolean

    ''' <summary>
    '''     The folder it is in.
    ''' </summary>
    Public Parent As String

    ''' <summary>
    '''     When it was made.
    ''' </summary>
    Public Created As DateTime

    ''' <summary>
    '''     When it was last changed.
    ''' </summary>
    Public Modified As DateTime

    ''' <summary>
    '''     When it was last used.
    ''' </summary>
    Public Accessed As DateTime

    ''' <summary>
    '''     True when it is hidden; off by default.
    ''' </summary>
    Public Hidden As Boolean

    ''' <summary>
    '''     A thing at a place, named. A stand-in for a file or folder.
    ''' </summary>
    ''' <param name="NewName">
    '''     What it is named.
    ''' </param>
    ''' <param name="NewParent">
    '''     The folder it is in.
    ''' </param>
    ''' <param name="NewIsFolder">
    '''     True for a folder, default not.
    ''' </param>
    Public Sub New(NewName As String, NewParent As String,
                   Optional NewIsFolder As Boolean = False)
        ' Created, Modified and Accessed stay at DateTime.MinValue, and Hidden stays False,
        ' until they are set after construction.
        Name = NewName
        Parent = NewParent
        IsFolder = NewIsFolder
    End Sub

    ''' <summary>
    '''     Where the thing is now, with the folder it is within.
    ''' </summary>
    Public ReadOnly Property FullPath As String
        Get
            ' Built with BulkRenamer.Join, as BulkChange.NewPath is, so the old and new paths
            ' are joined the same way.
            Return BulkRenamer.Join(Parent, Name)
        End Get
    End Property

End Class
