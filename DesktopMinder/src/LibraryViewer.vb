Imports System.ComponentModel

''' <summary>
''' A virtual-folder listing on a music library path. Artists lists every
''' artist and Albums lists every album, each tagged with its own folder.
''' The list is built from the library, not by scanning the folders.
''' </summary>
Public Class LibraryViewer
    Inherits FileViewer

    Public Enum Lists
        Artists
        Albums
    End Enum

    Public Overrides ReadOnly Property HelpTopic As String
        Get
            Return "Documents/30.Audio#MusicLibraries"
        End Get
    End Property

    ''' <summary>The library root — what the listing is built from.</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Root As String = ""

    ''' <summary>Which listing this instance shows — Artists or Albums.</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Listing As Lists = Lists.Artists

    ''' <summary>Re-point at a library path and one of its lists,
    ''' re-render.</summary>
    Public Sub Point(NewRoot As String, What As Lists)
        Root = NewRoot
        Listing = What
        ' Nothing is rebuilt here; Pending only marks the listing as stale.
        Pending = True
    End Sub

    Public Overrides ReadOnly Property FolderPath As String
        Get
            Return Root
        End Get
    End Property

    Public Overrides ReadOnly Property Branches As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property ParentFolder As String
        Get
            Return ""
        End Get
    End Property

    ''' <summary>Repopulate from the library — artists or albums
    ''' according to <see cref="Listing"/>, each tagged with its own
    ''' folder.</summary>
    Public Overrides Sub Rebuild()
        Using New FenreVel.Busy(False)
            Restarting()

            SuspendLayout()
            ClearItems()

            ' Point sets Pending to ask for this rebuild, and it is cleared before building rather
            ' than after.
            Pending = False

            ' Flow per the view's memory — down the column or across
            ' the rows.
            FlowDirection = If(FlowsDown(ViewMode), Windows.Forms.FlowDirection.TopDown, Windows.Forms.FlowDirection.LeftToRight)
            WrapContents = True

            Dim Layout = LayoutForView()

            ' Any failure finding or listing the library leaves the view empty, because the items
            ' were already cleared. Layout still resumes below.
            Try
                Dim Book = Libraries.For_(Root)

                ' Shelve takes item factories, so each already-built item is wrapped in a function
                ' that returns it. Nothing is shelved when no library is found for Root, which
                ' leaves the view empty.
                If Book IsNot Nothing Then Shelve(Items(Book).Select(Function(Made As FileItem) As Func(Of FileItem)
                                                                          Return Function() Made
                                                                      End Function), Layout, Nothing)
            Catch E As Exception

            End Try

            ResumeLayout()
        End Using
    End Sub

    Private Function Items(Book As FenreVel.MusicLibrary) As List(Of FileItem)
        Dim Made As New List(Of FileItem)

        Select Case Listing
            Case Lists.Artists
                For Each Who In Book.Artists
                    Try
                        ' Titles come from the library's names, not from the folder names.
                        Made.Add(New FileItem(New IO.DirectoryInfo(Who.Folder)) With {.Title = Who.Name})
                    Catch Ex As Exception
                        ' One unlistable folder doesn't sink the view
                    End Try
                Next

            Case Lists.Albums
                For Each Disc In Book.Albums(0)
                    ' As with artists, an album whose folder can't be wrapped is skipped and the
                    ' rest are still listed.
                    Try
                        Made.Add(New FileItem(New IO.DirectoryInfo(Disc.Folder)) With {.Title = Disc.Title})
                    Catch Ex As Exception

                    End Try
                Next
        End Select

        Return Made
    End Function

End Class
