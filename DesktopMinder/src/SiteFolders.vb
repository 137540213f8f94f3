' Shows a website's folder tree in a pane that lists only folders, using the LeftOut filter both
' to hide entries and to decide whether a folder can be opened. Reveal marks every ancestor of a
' target folder below FolderPath as open, fills the pane if it is still pending, then selects the
' target's tile and scrolls to it. The pane offers only copy or link when folders are dragged out
' of it, and it refuses every drop.
Imports System.IO

Public Class SiteFolders
    Inherits FileViewer

    ''' <summary>
    ''' Starts empty and the setter turns Nothing into empty, so LeftOut's Any call always has a
    ''' collection to test.
    ''' </summary>
    Private _Parts As IReadOnlyCollection(Of String) = Array.Empty(Of String)()
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Parts As IReadOnlyCollection(Of String)
        Get
            Return _Parts
        End Get
        Set(value As IReadOnlyCollection(Of String))
            _Parts = If(value, Array.Empty(Of String)())
        End Set
    End Property
    Public Sub New()
        ViewMode = PaneView.Tree
        Unwanted = AddressOf LeftOut
    End Sub
    ''' <summary>
    ''' Returns True for entries to hide: non-folders, folders Websites.IsUnlisted flags, and direct
    ''' children of FolderPath not named in Parts. Deeper folders are kept. Any exception hides the
    ''' entry; e.g. with FolderPath C:\S, C:\S\Blog shows only if Parts holds a path equal to it.
    ''' </summary>
    Private Function LeftOut(ByVal Entry As FileSystemInfo) As Boolean
        Try
            If TypeOf (Entry) Is DirectoryInfo = False Then
                Return True
            ElseIf Websites.IsUnlisted(Entry) Then
                Return True
            ElseIf SamePlace(Path.GetDirectoryName(Trimmed(Entry.FullName)), FolderPath) Then
                Return Not _Parts.Any(Function(Part) SamePlace(Part, Entry.FullName))
            Else
                Return False
            End If
        Catch ex As Exception
            Return True
        End Try
    End Function
    Private Shared Function Trimmed(ByVal Folder As String) As String
        Return If(Folder, "").TrimEnd({Path.DirectorySeparatorChar,
                                       Path.AltDirectorySeparatorChar})
    End Function
    ''' <summary>
    ''' Compares ordinally, ignoring case and trailing separators, so "C:\A\" matches "c:\a";
    ''' Nothing counts as "".
    ''' </summary>
    Private Shared Function SamePlace(ByVal A As String,
                                      ByVal B As String) As Boolean
        Return String.Equals(Trimmed(A),
                             Trimmed(B),
                             StringComparison.OrdinalIgnoreCase)
    End Function
    ''' <summary>
    ''' Any stops at the first subfolder that is not hidden and passes LeftOut; a missing or
    ''' unreadable folder gives False.
    ''' </summary>
    Public Function HasFolders(ByVal Folder As String) As Boolean
        Try
            Return New DirectoryInfo(Folder).
              EnumerateDirectories.
              Any(Function(One)
                      Return Not One.Attributes.HasFlag(FileAttributes.Hidden) AndAlso
                        Not LeftOut(One)
                  End Function)
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Uses the same test, so a folder can be opened only when it would show at least one child.
    ''' </summary>
    Protected Overrides Function Opens(ByVal Folder As String) As Boolean
        Return HasFolders(Folder)
    End Function
    ''' <summary>
    ''' Ancestors are added strictly between root and target: root C:\S with target C:\S\a\b\c opens
    ''' C:\S\a\b and C:\S\a. The target itself and FolderPath return False, because neither starts
    ''' with root plus a separator.
    ''' </summary>
    Public Function Reveal(ByVal Folder As String) As Boolean
        Try
            Dim Root As String = Trimmed(FolderPath)
            Dim Wanted As String = Trimmed(Folder)
            If Root = "" OrElse
              Not Wanted.StartsWith(Root & Path.DirectorySeparatorChar,
                                    StringComparison.OrdinalIgnoreCase) Then
                Return False
            End If
            Dim Open As New HashSet(Of String)(OpenFolders,
                                               StringComparer.OrdinalIgnoreCase)
            Dim Up As String = Path.GetDirectoryName(Wanted)
            Do While Up IsNot Nothing AndAlso Up.Length > Root.Length
                Open.Add(Up)
                Up = Path.GetDirectoryName(Up)
            Loop
            ' The whole list is assigned back, and only then is the pane filled, so TileOf can
            ' find the new tile.
            OpenFolders = Open.ToList
            If Pending Then EnsureFilled()
            Dim Tile As FileItemControl = TileOf(Wanted)
            If Tile Is Nothing Then Return False
            Choosing(Tile, False, False)
            ScrollIntoView(Tile)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Chosen As String
        Get
            ' Gives "" for no selection and for a multiple selection.
            Dim Picked As List(Of String) = SelectedPaths()
            If Picked.Count <> 1 Then Return ""
            Return Picked(0)
        End Get
    End Property
    Public Overrides ReadOnly Property CanChangeItems As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides ReadOnly Property DragMay As DragDropEffects
        Get
            Return DragDropEffects.Copy Or DragDropEffects.Link
        End Get
    End Property
    ''' <summary>
    ''' Goes with CanChangeItems being False: every drop is refused with the same message.
    ''' </summary>
    Public Overrides Function WhyNotTake(Load As Handover) As String
        Return "A website's folders are not rearranged here."
    End Function
    Protected Overrides ReadOnly Property ShowsDownloadProgress As Boolean
        Get
            Return False
        End Get
    End Property
End Class
